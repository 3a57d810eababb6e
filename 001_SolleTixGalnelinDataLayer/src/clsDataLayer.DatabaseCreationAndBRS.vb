' Runs SQL Server stored procedures and scripts over the shared connection conn, covering period
' and data-master setup, new-database creation, bank reconciliation (BRS) and insurance and
' dividend report sources. Nearly every method follows one pattern: it opens conn through
' fnAttachConnection if it is closed, builds a command from class fields set beforehand, runs it
' through SqlHelper, and closes conn in Finally. Methods take no arguments, so fields such as
' strNewDbName, strCriteria, strACName and the period dates must be set before the call.
' fnCreateNewDataBase is the long path. It creates the database as sa, adds users and schemas, and
' runs a GO-separated setup script. It then renames the database to Copy while one transaction
' records the period, and renames it back afterwards.
Option Strict Off
Imports System.Data.SqlClient
Imports libDAAB
Imports System.IO
Imports System.Configuration

Partial Public Class clsDataLayer

#Region "Periodic Master Variables"
#End Region
#Region "datamaster variables"
#End Region
#Region "daybook variables"
#End Region
#Region "Property"
    ''' <summary>
    ''' Passes strCriteria to Usp_GetPolicyReponDblclick as one quoted text argument, with each
    ''' single quote doubled so the value stays inside the literal. Returns the first result table,
    ''' or Nothing on any failure.
    ''' </summary>
    Public Function fnShowPolicyReponDblClick() As DataTable
        Try
            ' conn is shared class state. It is opened only when closed, and the Finally closes it
            ' on every path, so each call leaves it closed.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetPolicyReponDblclick '" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The start and end dates go in unquoted as yyyyMMdd, an eight-digit number with year, month
    ''' and day run together. The quoted, quote-doubled criteria follow them.
    ''' </summary>
    Public Function fnGetReportSourceForInsPremiumPayReAnalysis() As DataTable

        Try

            If conn.State = ConnectionState.Closed Then

                fnAttachConnection(DataBaseType.User, False)

                conn.Open()

            End If

            strSql = "Execute Usp_GetReportsourceForInsPremiumPayReAnalysis " & _
                Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & _
                ",'" & Replace(strCriteria, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Has the same shape and argument order as the premium-pay source, but calls
    ''' Usp_GetReportsourceForInsDividendAnalysis.
    ''' </summary>
    Public Function fnGetReportSourceForInsDividendAnalysis() As DataTable


        Try

            If conn.State = ConnectionState.Closed Then

                fnAttachConnection(DataBaseType.User, False)

                conn.Open()

            End If

            strSql = "Execute Usp_GetReportsourceForInsDividendAnalysis " & _
                    Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & _
                ",'" & Replace(strCriteria, "'", "''") & "'"


            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnGetDatasourceforcostCenter() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This local strSql shadows the class field, so this call leaves the shared strSql as
            ' it was.
            Dim strSql As String
            ' The text holds only the procedure name. SQL Server runs a lone procedure name as an
            ' EXEC when it is the first statement of the batch.
            strSql = " usp_GetCostCenterforDivInanalysis  "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally

            conn.Close()
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Backs strentity, which fnCreateNewDataBase passes to Usp_SavePeriod and Usp_SavePeriod_New,
    ''' and fnUpdateDataMaster passes to Usp_UpDateDataMaster.
    ''' </summary>
    Public Property Entity() As String
        Get
            Entity = strentity
        End Get
        Set(ByVal Value As String)
            strentity = Value
        End Set
    End Property
    ''' <summary>
    ''' Backs intDMID, which fnCreateNewDataBase fills from the period-save result and then passes
    ''' to the balance-transfer procedures.
    ''' </summary>
    Public Property DMID() As Integer
        Get
            DMID = intDMID
        End Get
        Set(ByVal Value As Integer)
            intDMID = Value
        End Set
    End Property
    ''' <summary>
    ''' Backs strinitial, which fnIsNewDb sends as the first argument of UspISNewDB.
    ''' </summary>
    Public Property initial() As String
        Get
            initial = strinitial
        End Get
        Set(ByVal Value As String)
            strinitial = Value
        End Set
    End Property
    ''' <summary>
    ''' In fnCreateNewDataBase this flag picks the new-company path (the company is added and
    ''' nothing is carried forward) or the existing-company path (balances are transferred and
    ''' identity seeds are raised).
    ''' </summary>
    Public Property IsNewDB() As Boolean
        Get
            IsNewDB = blnIsNewDB
        End Get
        Set(ByVal Value As Boolean)
            blnIsNewDB = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the whole DataSet from Usp_GetDataSourceForPeriod, so callers receive every result
    ''' table, not only the first.
    ''' </summary>
    Public Function fnGetDataSourceForPeriod() As DataSet
        Dim dtb As New DataTable
        Dim ds As New DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetDataSourceForPeriod "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Wraps a name in brackets for use as an SQL identifier. Each ] is doubled, so a]b becomes
    ''' [a]]b], which SQL Server reads back as the name a]b.
    ''' </summary>
    Private Function fnQuoteName(ByVal value As String) As String
        Return "[" & Replace(value, "]", "]]") & "]"
    End Function

    Private Function fnUserIdParam() As SqlParameter
        Return New SqlParameter("@UserID", strUserID)
    End Function

    ''' <summary>
    ''' Drops the half-made database that a failed fnCreateNewDataBase leaves behind. It runs on
    ''' the master database as sa; a failure here is ignored, as the create already failed.
    ''' </summary>
    Private Sub prcCleanUpDatabase(ByVal strDbName As String)
        ' Uses its own master connection, so the shared conn and its altered connection string are
        ' left alone.
        Dim cnMaster As SqlConnection = fnGetmasterDBConnection()
        Try
            ' The drop runs as dynamic SQL built with QUOTENAME, and only if DB_ID still finds the
            ' database. SINGLE_USER WITH ROLLBACK IMMEDIATE ends other sessions first; DROP
            ' DATABASE would fail while they remain.
            strSql = "DECLARE @s nvarchar(max) = 'ALTER DATABASE ' + QUOTENAME(@DbName) + ' SET SINGLE_USER WITH ROLLBACK IMMEDIATE; DROP DATABASE ' + QUOTENAME(@DbName)" & vbCrLf & "IF DB_ID(@DbName) IS NOT NULL EXEC(@s)"
            SqlHelper.ExecuteNonQuery(cnMaster, CommandType.Text, strSql, New SqlParameter("@DbName", strDbName))
        Catch ex As Exception
        Finally
            cnMaster.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the period transaction commits. It returns False with StrMsg set when
    ''' that transaction hits a SqlException (the rename back still runs) or when any other step
    ''' throws.
    ''' </summary>
    Public Function fnCreateNewDataBase() As Boolean
        Dim newConn As New SqlConnection(conn.ConnectionString)
        Dim strUser As String
        Dim strScriptPath As String
        Dim blnCreated As Boolean = False
        Try
            Dim ts As SqlTransaction
            Dim Result As Boolean
            Dim mycnfg As New AppSettingsReader
            Dim ds As DataSet

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, True)
                conn.Open()
            End If

            Dim strTemp As String
            ' Keeps the current database name before the connection strings change. It is sent as
            ' the last argument of Usp_SavePeriod.
            strTemp = strdbname

            ' Saves the caller's login so it can be restored for the script run after the steps
            ' that run as sa.
            strUser = User
            If conn.State = ConnectionState.Open Then conn.Close()
            ' Switches to sa by a plain text replace of the user name in the connection string,
            ' with the password appended as an extra key.
            conn.ConnectionString = Replace(conn.ConnectionString, User, "sa") & " password=" & DbPassword

            If conn.State = ConnectionState.Closed Then conn.Open()
            If IsNewDB Then
                ' Only a new company with a nonempty strLoc gets explicit files, strLoc\name.mdf
                ' and strLoc\name.ldf, and that branch sets no collation. Every other case uses
                ' the server's default file locations and SQL_Latin1_General_CP1_CI_AS.
                If strLoc = "" Then
                    strSql = "Create Database " & fnQuoteName(strNewDbName) & vbCrLf & "COLLATE SQL_Latin1_General_CP1_CI_AS"
                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                Else
                    strSql = "Create Database " & fnQuoteName(strNewDbName) & vbCrLf

                    ' The logical name is bracketed as an identifier, while the file path goes
                    ' inside a string literal with its single quotes doubled.
                    strSql = strSql & "ON      ( NAME = " & fnQuoteName(strNewDbName) & ", FILENAME = '" & Replace(strLoc & "\" & strNewDbName & ".mdf", "'", "''") & "')" & vbCrLf

                    strSql = strSql & "LOG ON  ( NAME = " & fnQuoteName(strNewDbName & "_log") & ", FILENAME = '" & Replace(strLoc & "\" & strNewDbName & ".ldf", "'", "''") & "')" & vbCrLf

                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                End If
            Else
                strSql = "Create Database " & fnQuoteName(strNewDbName) & vbCrLf & "COLLATE SQL_Latin1_General_CP1_CI_AS"
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            End If
            ' Set only once CREATE DATABASE succeeded, so a failure before it drops nothing.
            blnCreated = True
            If conn.State = ConnectionState.Open Then conn.Close()

            ' Points the sa connection at the new database by replacing strdbname with
            ' strNewDbName in the connection string text.
            conn.ConnectionString = Replace(conn.ConnectionString, strdbname, strNewDbName) & " password=" & DbPassword

            If conn.State = ConnectionState.Closed Then conn.Open()

            ' Each of the two logins gets a user, a schema of its own and membership in the
            ' reader, writer, DDL-admin and owner roles. CREATE SCHEMA must be the only statement
            ' in its batch, so it runs as a separate call.
            strSql = "CREATE USER [appuser] FOR LOGIN [appuser] With DEFAULT_SCHEMA = [appuser]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [appuser] AUTHORIZATION [appuser]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "exec sp_addrolemember db_datareader, appuser " & vbCrLf
            strSql = strSql & "exec sp_addrolemember db_dataWriter, appuser " & vbCrLf
            strSql = strSql & "exec sp_addrolemember db_ddladmin, appuser " & vbCrLf
            strSql = strSql & "exec sp_addrolemember db_owner, appuser "
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            strSql = "CREATE USER [sbMaster] FOR LOGIN [sbMaster] With DEFAULT_SCHEMA = [sbMaster]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [sbMaster] AUTHORIZATION [sbMaster]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "exec sp_addrolemember db_datareader, sbMaster " & vbCrLf
            strSql = strSql & "exec sp_addrolemember db_dataWriter, sbMaster " & vbCrLf
            strSql = strSql & "exec sp_addrolemember db_ddladmin, sbMaster " & vbCrLf
            strSql = strSql & "exec sp_addrolemember db_owner, sbMaster "
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            If conn.State = ConnectionState.Open Then conn.Close()

            ' Rebuilt through SqlConnectionStringBuilder so the user id and password are set as
            ' keys. The setup script below therefore runs under the caller's login against the new
            ' database.
            Dim csb As New SqlConnectionStringBuilder(conn.ConnectionString)
            csb.UserID = strUser
            csb.Password = DbPassword
            conn.ConnectionString = csb.ConnectionString
            If conn.State = ConnectionState.Closed Then conn.Open()

            ' Reads the script path from the scriptPath app setting. A missing key makes GetValue
            ' throw, which reaches the outer Catch and drops the new database.
            strScriptPath = CStr(mycnfg.GetValue("scriptPath", GetType(System.String)))
            Dim FileInfo As New FileInfo(strScriptPath)
            Dim strData As Object
            ' Every line that holds only "GO" becomes a fixed marker so the split below happens only
            ' at batch separators, not at a GO that ends a longer line, as in "CARGO".
            Using reader As StreamReader = FileInfo.OpenText()
                ' The appended CRLF lets a closing GO with no line break after it match too. For
                ' example, X CRLF GO CRLF Y becomes X CRLF CRLF GO CRLF Y CRLF, with the marker's
                ' spaces around GO, and the split yields X CRLF and Y CRLF. The pattern needs GO
                ' followed directly by CRLF.
                strData = System.Text.RegularExpressions.Regex.Replace(reader.ReadToEnd() & vbCrLf, "^[ \t]*GO\r\n", vbCrLf & " GO " & vbCrLf, System.Text.RegularExpressions.RegexOptions.Multiline)
            End Using
            strData = Split(strData, vbCrLf & " GO " & vbCrLf)

            ' Every piece runs, the last one too, whether or not a GO follows it.
            For i As Integer = 0 To UBound(strData)
                strSql = CStr(strData(i))

                ' Blank pieces, from consecutive GO lines or after the closing GO, are skipped. A
                ' batch that fails ends the create with False, through the Catch below, which
                ' cleans up the new database.
                If strSql.Trim() <> "" Then
                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                End If
            Next
            If conn.State = ConnectionState.Open Then conn.Close()

            ' Reattaches conn through fnAttachConnection before the rename, replacing the sa
            ' connection that points at the new database.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, True)
                conn.Open()
            End If


            ' Puts the new database in single-user mode, ending other sessions, and renames it
            ' Copy. It keeps that name until the period transaction below ends, and the renames
            ' near the end restore strNewDbName.
            strSql = " ALTER DATABASE " & fnQuoteName(strNewDbName) & " SET SINGLE_USER with ROLLBACK IMMEDIATE  " & vbCrLf
            strSql = strSql & " exec Sp_ReNameDb '" & Replace(strNewDbName, "'", "''") & "','Copy'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = " ALTER DATABASE Copy SET multi_USER  " & vbCrLf
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)


            ' conn is replaced by a new, closed SqlConnection, so the check below always goes
            ' through fnAttachConnection.
            conn = New SqlConnection

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, True)
                conn.Open()
            End If

            ' All period writes share this named transaction. A SqlException rolls them all back
            ' and sets Result to False. Any other exception skips the rename back and reaches the
            ' outer Catch.
            ts = conn.BeginTransaction("Period Master")

            Try
                If blnIsNewDB = False Then
                    ' On the existing-company path, the dates go as invariant dd-MMM-yyyy text and
                    ' the user as the @UserID parameter. The IIf here always yields 0, since this
                    ' branch runs only when blnIsNewDB is False. The last argument is the old
                    ' database name kept in strTemp.
                    strSql = "exec Usp_SavePeriod " & intLoggedCompanyID & ",'" & Replace(strNewDbName, "'", "''") & "','" & dtPeriodStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtPeriodEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strFinancialYear, "'", "''") & "','" & Replace(strAsseementYear, "'", "''") & "','C:\',@UserID,'" & Replace(server, "'", "''") & "'," & IIf(blnIsNewDB = True, 1, 0) & ",'" & Replace(strentity, "'", "''") & "','" & Replace(strTemp, "'", "''") & "'"

                Else
                    ' usp_AddNewCompany_NewDB takes a long fixed positional list, mostly blanks
                    ' and zeros, around the name, short name, period start and user. Its scalar
                    ' result is stored in intId and becomes the first argument of
                    ' Usp_SavePeriod_New.
                    strSql = "Execute usp_AddNewCompany_NewDB '" & Replace(strName, "'", "''") & "', '" & Replace(strShortName, "'", "''") & "', '', '', '', '', '', '', '', ''"
                    strSql = strSql & ",Null,'', '', '', '', '', '', '', 1,0, '" & Format(dtPeriodStartDate, "yyyyMMdd") & "',1, "
                    strSql = strSql & "Null,1, '" & Replace(strUserID, "'", "''") & "', '','','','',0,'','','', ''"
                    strSql = strSql & ",0,0,'','','','','','','','','','','','','','',0,0,0,0,0,'','','','','','','','' "
                    strSql = strSql & "," & intLoggedCompanyID
                    intId = SqlHelper.ExecuteScalar(ts, CommandType.Text, strSql)
                    strSql = "exec Usp_SavePeriod_New " & intId & ",'" & Replace(strNewDbName, "'", "''") & "','" & dtPeriodStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtPeriodEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strFinancialYear, "'", "''") & "','" & Replace(strAsseementYear, "'", "''") & "','C:\',@UserID,'" & Replace(server, "'", "''") & "','" & Replace(strentity, "'", "''") & "'," & intLoggedCompanyID
                End If
                ' Both branches end here. The first cell of the first table becomes intDMID. An
                ' empty result throws an exception that is not a SqlException, so it reaches the
                ' outer Catch.
                ds = SqlHelper.ExecuteDataset(ts, CommandType.Text, strSql, fnUserIdParam())
                intDMID = ds.Tables(0).Rows(0).Item(0)


                ' Only an existing company runs the five transfer procedures, in this order, each
                ' in the same transaction and each with a new @UserID parameter.
                If blnIsNewDB = False Then
                    strSql = " exec Usp_TrfBalancesAc @UserID"
                    Result = (SqlHelper.ExecuteNonQuery(ts, CommandType.Text, strSql, fnUserIdParam()))
                    strSql = " exec Usp_TrfBalancesBRS @UserID," & intDMID
                    Result = (SqlHelper.ExecuteNonQuery(ts, CommandType.Text, strSql, fnUserIdParam()))

                    ' DMID reads intDMID, so this call gets the same id as the calls before and
                    ' after it.
                    strSql = " exec Usp_TrfBalanceShares @UserID," & DMID
                    Result = (SqlHelper.ExecuteNonQuery(ts, CommandType.Text, strSql, fnUserIdParam()))

                    strSql = " exec usp_TransferOPPol @UserID "
                    SqlHelper.ExecuteNonQuery(ts, CommandType.Text, strSql, fnUserIdParam())

                    strSql = " exec Usp_TrfBalancesOsForFirst @UserID," & intDMID

                    SqlHelper.ExecuteNonQuery(ts, CommandType.Text, strSql, fnUserIdParam())
                End If
                ts.Commit()

                Result = True
            Catch eprob As SqlException
                ts.Rollback()
                StrMsg = eprob.Message
                Result = False
            End Try

            ' The rename back runs whether the transaction committed or rolled back, so
            ' strNewDbName is restored in both cases.
            strSql = " ALTER DATABASE Copy SET SINGLE_USER " & vbCrLf
            strSql = strSql & " exec Sp_ReNameDb 'Copy','" & Replace(strNewDbName, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            strSql = " ALTER DATABASE " & fnQuoteName(strNewDbName) & " SET multi_USER  " & vbCrLf
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            ' Builds a connection string for the new database by replacing DBName in conn's text
            ' and appending the password.
            Dim connectionstr = conn.ConnectionString.Replace(DBName, strNewDbName)

            connectionstr += " password=" & DbPassword

            Dim newconns As New SqlConnection(connectionstr)

            fnResetConnection(newconns)
            ' Only the existing-company path runs usp_IdentitySeedIncrease. It runs on the
            ' new-database connection, with the name and user passed as parameters.
            If blnIsNewDB = False Then
                strSql = " exec usp_IdentitySeedIncrease @DbName,@UserID"
                SqlHelper.ExecuteNonQuery(newconns, CommandType.Text, strSql, New SqlParameter("@DbName", strNewDbName), fnUserIdParam())
            End If
            fnResetConnection(conn)

            Return Result

        Catch ex As Exception
            ' Any other failure after the create passes the new database name to prcCleanUpDatabase.
            StrMsg = ex.Message
            fnCreateNewDataBase = False
            If blnCreated Then prcCleanUpDatabase(strNewDbName)
            Exit Function

        Finally
            conn.Close()

        End Try

    End Function
    ''' <summary>
    ''' Returns True when DB_ID gives NULL, that is, when no database named strNewDbName exists. It
    ''' returns False when one exists or when the query fails.
    ''' </summary>
    Public Function fnChkDbExist() As Boolean
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If


            strSql = "Select DB_ID('" & Replace(strNewDbName, "'", "''") & "')"
            ' The query runs twice, because IIf evaluates both of its branches before choosing
            ' one.
            If CStr(IIf(IsDBNull(SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)), "", SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql))) = "" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        Finally

            conn.Close()

        End Try
    End Function
#Region "DataMaster"
    ''' <summary>
    ''' Sends strNewDbName, the lock and active flags as 1 or 0, and strentity to
    ''' Usp_UpDateDataMaster. Returns True if the call completed and False on any error.
    ''' </summary>
    Public Function fnUpdateDataMaster() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            strSql = "Usp_UpDateDataMaster '" & Replace(strNewDbName, "'", "''") & "'," & IIf(blnLock_Status, 1, 0) & "," & IIf(blnActive_Status, 1, 0) & ",'" & Replace(strentity, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            Return True

        Catch ex As Exception
            Return False
        Finally

            conn.Close()

        End Try

    End Function
#End Region
#Region "To check new Db"
    ''' <summary>
    ''' Unlike most members here, errors reach the caller. The scalar from UspISNewDB is returned as
    ''' Object, and Option Strict Off lets it convert to Boolean.
    ''' </summary>
    Public Function fnIsNewDb() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            ' The period start is sent as dd-MMM-yyyy text. The month abbreviation comes from the
            ' invariant culture, so it is English whatever the current culture.
            strSql = "exec UspISNewDB '" & Replace(strinitial, "'", "''") & "','" & dtPeriodStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)


        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Splits on lines that hold only GO, so a GO word inside a batch stays in it. The first
    ''' failing batch stops the run and is rethrown with its message only.
    ''' </summary>
    Public Function fnRunScriptAfterCreate(ByVal scriptpath As String) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim FileInfo As New FileInfo(scriptpath)
            Dim strData As Object
            Using reader As StreamReader = FileInfo.OpenText()
                ' The pattern also accepts spaces or tabs after GO and either CRLF or LF endings.
                ' The line break stays with the pieces: A CRLF GO CRLF B splits into A CRLF and LF
                ' B, and both pieces run.
                strData = System.Text.RegularExpressions.Regex.Split(reader.ReadToEnd(), "^[ \t]*GO[ \t]*\r?$", System.Text.RegularExpressions.RegexOptions.Multiline)
            End Using
            For i As Integer = 0 To UBound(strData)
                strSql = CStr(strData(i))
                If strSql.Trim() <> "" Then SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Next
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

    End Function
#End Region
#Region "Daybook Payment and Receipt"
    Public Property Summary() As Boolean
        Get
            Summary = blnsummary
        End Get
        Set(ByVal Value As Boolean)
            blnsummary = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the command before connecting. The account name, start and end dates as invariant
    ''' dd-MMM-yyyy text, strType and the company id go to Usp_GetBrsDetails. Returns the first
    ''' table, or Nothing on error.
    ''' </summary>
    Public Function fnGetTransForBRS() As DataTable
        Dim dtb As New DataTable
        Dim ds As New DataSet
        Dim strSql As String = "Usp_GetBrsDetails " & _
                                "  '" & Replace(strACName, "'", "''") & "','" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                              "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strType, "'", "''") & "'," & intLoggedCompanyID & " "

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dtb = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return dtb
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Records a cheque's clearing date and, for numeric cheque numbers, updates cheque numbers,
    ''' both in one transaction. On error it logs the failing SQL through FnLogDlError and returns
    ''' False.
    ''' </summary>
    Public Function fnSaveTransForBRS() As Boolean
        Dim ts As SqlTransaction
        Dim ds As New DataSet
        fnSaveTransForBRS = False

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ts = conn.BeginTransaction("Daybook Transaction")

            strSql = "Usp_UpdateClearingDate " & intTrhID & ",'" & Replace(strTransNo, "'", "''") & "',"

            ' An empty value sends SQL NULL and clears the date. Otherwise CDate parses the text
            ' under the current culture, and the date is re-sent as invariant dd-MMM-yyyy.
            If dtChqClDate = "" Then
                strSql = strSql & "NULL"
            Else
                strSql = strSql & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If

            strSql = strSql & ",'" & Replace(strChequeNo, "'", "''") & "', " & intLoggedCompanyID & ""

            SqlHelper.ExecuteNonQuery(ts, CommandType.Text, strSql)
            ' Only numeric cheque numbers reach Usp_UpdateChqNosinBRS. For example, 004512 runs
            ' the update and CASH does not.
            If IsNumeric(strChequeNo) Then
                strSql = "Usp_UpdateChqNosinBRS " & intLoggedCompanyID & ",'" & Replace(strChequeNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(ts, CommandType.Text, strSql)
            End If
            fnSaveTransForBRS = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveTransForBRS")
            If ts IsNot Nothing Then ts.Rollback()
            Return False
        Finally
            ' The commit happens in Finally. After a rollback, ts.Connection is Nothing, so the
            ' commit is skipped; after success it commits here.
            If ts IsNot Nothing AndAlso ts.Connection IsNot Nothing Then ts.Commit()
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the scalar from Usp_CalulateBalanceAsOn for the account, company, end date and
    ''' strMemo. On error, Return Nothing in a Double function yields 0, so callers cannot tell a
    ''' failure from a zero balance.
    ''' </summary>
    Public Function fnCalculateClsBalanceBRS() As Double
        Dim ds As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_CalulateBalanceAsOn '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & ""
            strSql = strSql & ",'" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strMemo, "'", "''") & "'"

            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)


        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Takes the same arguments as fnGetTransForBRS but calls the report procedure. The returned
    ''' table is named BRS.
    ''' </summary>
    Public Function fnGetReportSourceForBRS() As DataTable
        Dim dtb As New DataTable
        Dim ds As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "USP_GETBRSDETAILSForReport '" & Replace(strACName, "'", "''") & "','" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & _
                              "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strType, "'", "''") & "'," & intLoggedCompanyID & ""


            dtb = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            dtb.TableName = "BRS"

            Return dtb
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

#End Region
#Region "Abstract Of Files( Lic Policies,Unit Linked Polices"
#End Region
    Public Property GroupBy() As String
        Get
            GroupBy = strGroupBy
        End Get
        Set(ByVal Value As String)
            strGroupBy = Value
        End Set
    End Property
    Public Property frmType() As String
        Get
            frmType = strfrmtype
        End Get
        Set(ByVal Value As String)
            strfrmtype = Value
        End Set
    End Property
End Class
