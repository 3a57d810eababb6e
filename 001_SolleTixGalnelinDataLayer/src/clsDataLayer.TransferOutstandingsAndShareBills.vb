' Carries account, bank-reconciliation and stock balances forward, and loads data for share-bill
' screens. fnTranceFerOS calls one stored procedure per account name inside a single transaction
' and merges its two result tables into a fixed-column table. fnTransferBalanceforAccandBRS first
' renames the source database to Copy in single-user mode. It then runs the procedure chosen by
' strType in a transaction, and finally restores the name and multi-user access.
' prcExecuteDbRenameDdl retries rename statements on a master connection when the login is
' refused. The other functions share the class-level conn and strSql: each opens conn if it is
' closed, runs one procedure and closes conn in Finally.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports libDAAB


Partial Public Class clsDataLayer
#Region " Transfer Balance of Outstanding and Cheque  "

    ''' <summary>
    ''' Returns one row per result row of USP_TRFBALANCESOSDURINGYEAR, which is called once for each
    ''' row of dtACName. If any call fails, all calls are rolled back and Nothing is returned
    ''' instead of a partial table.
    ''' </summary>
    Public Function fnTranceFerOS() As DataTable
        Dim ds As DataSet
        Dim dt As New DataTable
        blnResult = True
        ' Closing first means the branch below always attaches a new connection before opening it,
        ' so the transaction never starts on a connection left open by an earlier call.
        conn.Close()
        ' Rows are copied into these columns by position, not by name. Each procedure result set
        ' must therefore list its columns in this order and have no more than nine. The date
        ' columns are typed Double, so the incoming date values must convert to Double.
        With dt.Columns
            .Add("ac_name", GetType(System.String))
            .Add("op_transno", GetType(System.String))
            .Add("Op_transdate", GetType(Double))
            .Add("Op_BillNo", GetType(String))
            .Add("Op_Billdate", GetType(Double))
            .Add("op_BillAmt", GetType(Double))
            .Add("Op_BalAmt", GetType(Double))
            .Add("Op_DRCR", GetType(String))
            .Add("remark", GetType(String))
        End With

        Dim conTemp As New System.Data.SqlClient.SqlConnection(conn.ConnectionString)
        Dim tran As SqlClient.SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachNewDBConnection(DataBaseType.User, True)
                conn.Open()
            End If
            ' A single named transaction covers every per-account call, so a failure on the last
            ' account undoes the work already done for the first ones.
            tran = conn.BeginTransaction("Trf.OS")
            If True Then
                Dim dtTemp As DataTable
                For index As Integer = 0 To dtACName.Rows.Count - 1
                    ' The account name is passed to the procedure as a quoted, escaped SQL
                    ' literal, not as plain text. For Smith the argument is '''Smith''', which the
                    ' procedure receives as 'Smith'.
                    Dim strQuoted As String = "'"
                    strQuoted = strQuoted & dtACName.Rows(index).Item("Ac_Name") & "'"
                    ' The database name is a plain string argument, so only its apostrophes are
                    ' doubled.
                    strSql = "EXECUTE USP_TRFBALANCESOSDURINGYEAR  '" & Replace(strdbname, "'", "''") & "',"
                    Dim strInner As String
                    strInner = Mid(strQuoted, 2, strQuoted.Length - 2)
                    ' For a name with an apostrophe, such as O'Hara, the inner quote is quadrupled
                    ' and the whole is wrapped in doubled quotes. That builds '''O''''Hara''',
                    ' which reaches the procedure as 'O''Hara': a literal whose own quote is
                    ' already escaped.
                    If Mid(strQuoted, 2, strQuoted.Length - 2).Contains("'") Then
                        Dim strEscaped As String
                        strEscaped = Replace(Mid(strQuoted, 2, strQuoted.Length - 2), "'", "''''")
                        strInner = Replace(strInner, "'", "''")
                        strQuoted = "''" & strEscaped & "''"
                        ' The source and logged company ids are appended unquoted as numbers after
                        ' the name literal.
                        strSql = strSql & "'" & strQuoted & "'," & intSourceComId & "," & intLoggedCompanyID
                        strEscaped = ""
                    Else
                        strSql = strSql & "'" & Replace(strQuoted, "'", "''") & "'," & intSourceComId & "," & intLoggedCompanyID
                    End If

                    ' Running on tran puts every call on the same connection and inside the same
                    ' transaction.
                    ds = SqlHelper.ExecuteDataset(tran, CommandType.Text, strSql)
                    strQuoted = ""
                    If ds IsNot Nothing Then
                        ' Rows from the first result table are appended before rows from the
                        ' second, so the output keeps that order within each account.
                        dtTemp = ds.Tables(0)
                        Dim row As DataRow
                        Dim i As Integer, j As Integer
                        For i = 0 To dtTemp.Rows.Count - 1
                            row = dt.NewRow()
                            For j = 0 To dtTemp.Columns.Count - 1
                                row(j) = dtTemp.Rows(i)(j)
                            Next
                            dt.Rows.Add(row)
                        Next

                        ' A second result table must exist. If it does not, the index throws and
                        ' the catch handler rolls back the whole run.
                        dtTemp = ds.Tables(1)
                        For i = 0 To dtTemp.Rows.Count - 1
                            Dim row1 As DataRow = dt.NewRow()
                            For j = 0 To dtTemp.Columns.Count - 1
                                row1(j) = dtTemp.Rows(i)(j)
                            Next
                            dt.Rows.Add(row1)
                        Next
                    End If
                Next
            End If
            ' The commit happens only after every account has been processed.
            tran.Commit()
        Catch e As Exception
            ' The logged SQL is the text for the account that failed, because strSql is rebuilt on
            ' every pass.
            modDlErrorLog.FnLogDlError(e, strSql, "clsDataLayer.fnTranceFerOS")
            If tran IsNot Nothing Then tran.Rollback()
            conn.Close()
            ' Setting dt to Nothing makes the caller receive Nothing rather than the rows gathered
            ' before the failure.
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Calls Usp_GetCompany with the new database name and the company-name string, both with their
    ''' quotes doubled. It returns the first result table, or Nothing on any error; errors are not
    ''' logged.
    ''' </summary>
    Public Function fnGetMissingCompany() As DataTable
        Dim ds As DataSet
        Dim dtMissing As DataTable
        ' This strSql is local, so this call does not overwrite the class-level strSql read by the
        ' logging in other methods.
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetCompany '" & Replace(strNewDbName, "'", "''") & "','" & Replace(strCompanyNames, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtMissing = ds.Tables(0)
        Catch ex As Exception
            dtMissing = Nothing
        Finally
            conn.Close()
        End Try
        Return dtMissing
    End Function
    ''' <summary>
    ''' Returns the first table of usp_GetCompanyListWithShortName, or Nothing on any error. The
    ''' local strSql leaves the shared field untouched.
    ''' </summary>
    Public Function fnGetCompanyListWithShortName() As DataTable
        Dim ds As DataSet
        Dim dt As DataTable
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "exec usp_GetCompanyListWithShortName  "

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            dt = ds.Tables(0)

        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function

    ' Executes a database-rename DDL on the current connection.
    ' If the SQL login is denied permission, retries on the master-database connection.
    Private Sub prcExecuteDbRenameDdl(ByVal strDdl As String)
        ' Callers may pass control with conn closed, as the restore path does after the transfer
        ' closes it.
        If conn.State = ConnectionState.Closed Then conn.Open()

        Try
            ' Only the four listed SqlException numbers lead to the retry. Any other SqlException
            ' or other exception leaves this method unchanged.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strDdl)
        Catch sex As System.Data.SqlClient.SqlException When _
           sex.Number = 5011 OrElse sex.Number = 5069 OrElse sex.Number = 15247 OrElse sex.Number = 262
            ' Permission errors raised by ALTER DATABASE / renaming the database
            Dim connMaster = fnGetmasterDBConnection()
            Try
                ' Runs the same DDL through the master-database connection, which may have rights
                ' the user connection lacks.
                connMaster.Open()
                SqlHelper.ExecuteNonQuery(connMaster, CommandType.Text, strDdl)
            Catch
                ' Neither connection may rename the database; report an actionable error.
                Throw New Exception(
                    "Transfer Balance could not rename the database because the SQL login does not have " &
                    "permission to rename a database." & vbCrLf & vbCrLf &
                    "Ask your administrator to run this once on the SQL instance:" & vbCrLf &
                    "    ALTER SERVER ROLE dbcreator ADD MEMBER [" & user & "];" & vbCrLf & vbCrLf &
                    "Original error: " & sex.Message, sex)
            Finally
                ' The master connection is closed whether the retry succeeded or failed. The
                ' retry's own exception is dropped; the message carries the first error and sex is
                ' kept as the inner exception.
                If connMaster.State <> ConnectionState.Closed Then connMaster.Close()
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: rename the source to Copy, run the transfer in a
    ''' transaction, then restore the name. A rename failure is undone and rethrown. A SqlException
    ''' in the transfer gives False. Any other exception escapes after the restore has run. True
    ''' means the commit was reached and any needed restore succeeded.
    ''' </summary>
    Public Function fnTransferBalanceforAccandBRS() As Boolean
        Dim returnValue As Boolean
        Dim trSql As SqlClient.SqlTransaction
        Dim dsresult As DataSet
        Dim dt As DataTable, intCo_id As Integer
        Dim ar As Array
        Dim blnCopyRenamed As Boolean = False
        If conn.State = ConnectionState.Closed Then
            Call fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Dim conTemp As New System.Data.SqlClient.SqlConnection(conn.ConnectionString)
        Dim rd As New System.Configuration.AppSettingsReader
        Dim strValue As Object

        ' -- Rename the source database to Copy while it is in single-user mode.
        Try
            ' ROLLBACK IMMEDIATE ends other sessions and rolls back their open work, so the rename
            ' can take the database alone. The name is bracket-escaped for the identifier and
            ' quote-escaped for the rename argument, and both statements go in one batch.
            strSql = " ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET SINGLE_USER with ROLLBACK IMMEDIATE  " & vbCrLf
            strSql = strSql & " exec Sp_ReNameDb '" & Replace(strNewDbName, "'", "''") & "','Copy'"
            prcExecuteDbRenameDdl(strSql)
            ' The flag is set only after the rename batch returns. The undo and restore paths use
            ' it to know whether the database is currently named Copy.
            blnCopyRenamed = True

            strSql = " ALTER DATABASE Copy SET multi_USER  "
            prcExecuteDbRenameDdl(strSql)
        Catch ex As Exception
            ' Undo a partial rename and give the source database back its multi-user access.
            Try
                ' If the rename worked but the later multi-user step failed, the name is changed
                ' back first. Then multi-user access is set under the original name either way.
                If blnCopyRenamed Then
                    prcExecuteDbRenameDdl(" ALTER DATABASE Copy SET SINGLE_USER " & vbCrLf &
                                          " exec Sp_ReNameDb 'Copy','" & Replace(strNewDbName, "'", "''") & "'")
                End If
                prcExecuteDbRenameDdl(" ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET multi_USER ")
            Catch
                ' Best-effort; original exception is more important to the user.
            End Try
            blnCopyRenamed = False
            conn.Close()
            ' The original exception is rethrown with its stack intact, and the remaining steps of
            ' the method do not run.
            Throw
        End Try


        Dim conTemp1 As SqlClient.SqlConnection
        conn.Close()
        ' A fresh SqlConnection is always Closed, so the branch below always runs
        ' fnAttachConnection to set it up before opening.
        conn = New SqlClient.SqlConnection

        Try
            Try
                If conn.State = ConnectionState.Closed Then
                    Call fnAttachConnection(DataBaseType.User, False)
                    conn.Open()
                End If
                trSql = conn.BeginTransaction("Trf. Utiliy")

                ' strType chooses the transfer. "A" and "B" each run one procedure, and "S" runs
                ' one per company short name. Any other value runs nothing, still commits, and
                ' returns True.
                If strType = "A" Then

                    strSql = "exec Usp_TrfBalancesAc2 '" & Replace(strUserID, "'", "''") & "','" & Replace(strCompanyNames, "'", "''") & "'"
                    ' This count is overwritten by True after the commit. The method's result
                    ' reflects whether the commit was reached and the database name restored.
                    returnValue = SqlHelper.ExecuteNonQuery(trSql, CommandType.Text, strSql)

                ElseIf strType = "B" Then
                    ' intDMID is inserted unquoted as a number between the two quoted strings.
                    strSql = "exec Usp_TrfBalancesBRS2 '" & Replace(strUserID, "'", "''") & "'," & intDMID & ",'" & Replace(strCompanyNames, "'", "''") & "'"
                    returnValue = SqlHelper.ExecuteNonQuery(trSql, CommandType.Text, strSql)

                ElseIf strType = "S" Then
                    ' These steps strip a filter clause down to a short-name list, and they change
                    ' strCompanyNames for later callers. For example, WHERE  CO_ShortName in
                    ' ('AB','CD') becomes " AB,CD", which splits into " AB" and "CD". Trim below
                    ' then removes the leading space.
                    strCompanyNames = Replace(strCompanyNames, "WHERE  CO_ShortName in", "")
                    strCompanyNames = Replace(strCompanyNames, "(", "")
                    strCompanyNames = Replace(strCompanyNames, ")", "")
                    strCompanyNames = Replace(strCompanyNames, "'", "")
                    ar = Split(strCompanyNames, ",")
                    If Not ar Is Nothing Then
                        If ar.Length > 0 Then
                            For index As Integer = 0 To ar.Length - 1
                                strSql = "Select Co_Id " & _
                                           " from  brarevo.Company_Master" & _
                                        " where Co_Shortname='" & Trim(ar(index)) & "'"

                                ' The lookup runs inside the transfer transaction. A short name
                                ' with no matching Company_Master row is skipped without error.
                                dsresult = SqlHelper.ExecuteDataset(trSql, CommandType.Text, strSql)
                                If Not dsresult Is Nothing Then
                                    dt = dsresult.Tables(0)
                                    If Not dt Is Nothing Then
                                        If dt.Rows.Count > 0 Then
                                            intCo_id = dt.Rows(0)("Co_Id")

                                            ' Each matched company gets its own Usp_TrfBalancesStk
                                            ' call, using strdbname rather than the renamed
                                            ' database name.
                                            strSql = "exec Usp_TrfBalancesStk '" & Replace(strdbname, "'", "''") & "','" & Replace(strUserID, "'", "''") & "'," & intCo_id
                                            returnValue = SqlHelper.ExecuteNonQuery(trSql, CommandType.Text, strSql)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
                ' Nothing is kept unless this commit is reached. The procedure results assigned to
                ' returnValue above are replaced by True here.
                trSql.Commit()
                returnValue = True
            Catch sqlex As SqlClient.SqlException
                fnLogDlError(sqlex, strSql, "clsDataLayer.fnTransferBalanceforAccandBRS")
                ' Errors from the rollback are swallowed so the logged SqlException decides the
                ' result.
                Try : trSql.Rollback() : Catch : End Try
                returnValue = False
            Finally
                ' conn is closed before the restore, so the restore block reopens it through
                ' fnAttachConnection.
                conn.Close()
            End Try
        Finally
            ' -- Restore the source DB's original name and put it back to multi_user, regardless of
            ' whether the transfer succeeded or failed. blnCopyRenamed is only set True once the
            ' rename itself completed.
            If blnCopyRenamed Then
                Try
                    If conn.State = ConnectionState.Closed Then
                        Call fnAttachConnection(DataBaseType.User, False)
                        conn.Open()
                    End If
                    ' This SINGLE_USER has no ROLLBACK IMMEDIATE clause, so sessions still open on
                    ' Copy are not forcibly ended before the rename back.
                    strSql = " ALTER DATABASE Copy SET SINGLE_USER " & vbCrLf
                    strSql = strSql & " exec Sp_ReNameDb 'Copy','" & Replace(strNewDbName, "'", "''") & "'"
                    prcExecuteDbRenameDdl(strSql)
                    strSql = " ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET multi_USER  "
                    prcExecuteDbRenameDdl(strSql)
                Catch ex As Exception
                    ' A failed restore is logged and the method returns False. The database can then stay named Copy, and
                    ' the next transfer will fail at its own rename.
                    fnLogDlError(ex, strSql, "clsDataLayer.fnTransferBalanceforAccandBRS - restore db name")
                    returnValue = False
                End Try
            End If
        End Try
        ' The connection string for the restored database is made by replacing every occurrence of
        ' the DBName text with strNewDbName and then appending the password. fnResetConnection
        ' then receives both the shared conn and this new connection.
        strValue = conn.ConnectionString.Replace(DBName, strNewDbName)
        strValue += " password=" & DbPassword
        Call fnResetConnection(conn)
        conTemp1 = New System.Data.SqlClient.SqlConnection(CStr(strValue))
        Call fnResetConnection(conTemp1)
        ' conn is left closed when the method returns, matching the other methods that close it in
        ' Finally.
        If conn.State <> ConnectionState.Closed Then
            conn.Close()
        End If
        Return returnValue
    End Function

#End Region

#Region "Structures and Any Constants"


    ''' <summary>
    ''' The properties below are plain field accessors with no checks. The field behind Trade_SettNo
    ''' is read by fnIsDuplicateSetNo.
    ''' </summary>
    Public Property Trade_SettNo() As String
        Get
            Return strTrade_SettNo
        End Get
        Set(ByVal Value As String)
            strTrade_SettNo = Value

        End Set
    End Property

    Public Property Trade_BillNo() As String
        Get
            Return strTrade_BillNo
        End Get
        Set(ByVal Value As String)
            strTrade_BillNo = Value

        End Set
    End Property

    Public Property Trade_TradingGain() As Double
        Get
            Return dblTrade_TradingGain
        End Get
        Set(ByVal Value As Double)
            dblTrade_TradingGain = Value

        End Set
    End Property

    Public Property Trade_TradingLoss() As Double
        Get
            Return dblTrade_TradingLoss
        End Get
        Set(ByVal Value As Double)
            dblTrade_TradingLoss = Value

        End Set
    End Property

    Public Property Broker() As String
        Get
            Return strBroker
        End Get
        Set(ByVal Value As String)
            strBroker = Value

        End Set
    End Property

    Public Property BrokerhHD() As String
        Get
            Return strBrokerhHD
        End Get
        Set(ByVal Value As String)
            strBrokerhHD = Value

        End Set
    End Property

    Public Property GainLoss() As Double
        Get
            Return dblGainLoss
        End Get
        Set(ByVal Value As Double)
            dblGainLoss = Value

        End Set
    End Property

    Public Property TradingGL() As String
        Get
            Return strTradingGL
        End Get
        Set(ByVal Value As String)
            strTradingGL = Value

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Tax, BrokerBill and ScriptMapping hand out the stored DataTable objects themselves, so
    ''' changes a caller makes are seen through the class fields.
    ''' </summary>
    Public Property Tax() As DataTable
        Get
            Return dtTax
        End Get
        Set(ByVal value As DataTable)
            dtTax = value
        End Set
    End Property

    Public Property deletedstring() As String
        Get
            Return (strDeleted)
        End Get
        Set(ByVal value As String)
            strDeleted = value
        End Set
    End Property

    Public Property UsedLot() As String
        Get
            Return (strUsedLot)
        End Get
        Set(ByVal value As String)
            strUsedLot = value
        End Set
    End Property

    Public Property UsedScript() As String
        Get
            Return (strUsedScript)
        End Get
        Set(ByVal value As String)
            strUsedScript = value
        End Set
    End Property

    Public Property BrokerBill() As DataTable
        Get
            Return dtBrokerbill
        End Get
        Set(ByVal Value As DataTable)
            dtBrokerbill = Value
        End Set
    End Property

    Public Property ScriptMapping() As DataTable
        Get
            Return dtScriptMapping
        End Get
        Set(ByVal Value As DataTable)
            dtScriptMapping = Value
        End Set
    End Property

    ''' <summary>
    ''' The sales and purchase figures here and below are stored exactly as assigned; no totals are
    ''' kept between them.
    ''' </summary>
    Public Property TradingSales() As Double
        Get
            Return dbl_TradingSales
        End Get
        Set(ByVal Value As Double)
            dbl_TradingSales = Value
        End Set
    End Property

    Public Property TradingPurchase() As Double
        Get
            Return dbl_TradingPurchase
        End Get
        Set(ByVal Value As Double)
            dbl_TradingPurchase = Value
        End Set
    End Property
    Public Property CurrencySales() As Double
        Get
            Return dbl_CurrencySales
        End Get
        Set(ByVal Value As Double)
            dbl_CurrencySales = Value
        End Set
    End Property

    Public Property CurrencyPurchase() As Double
        Get
            Return dbl_CurrencyPurchase
        End Get
        Set(ByVal Value As Double)
            dbl_CurrencyPurchase = Value
        End Set
    End Property
    Public Property CommoditySales() As Double
        Get
            Return dbl_CommoditySales
        End Get
        Set(ByVal Value As Double)
            dbl_CommoditySales = Value
        End Set
    End Property

    Public Property CommodityPurchase() As Double
        Get
            Return dbl_CommodityPurchase
        End Get
        Set(ByVal Value As Double)
            dbl_CommodityPurchase = Value
        End Set
    End Property

    Public Property FOSales() As Double
        Get
            Return dbl_FOSales
        End Get
        Set(ByVal Value As Double)
            dbl_FOSales = Value
        End Set
    End Property

    Public Property FOPurchase() As Double
        Get
            Return dbl_FOPurchase
        End Get
        Set(ByVal Value As Double)
            dbl_FOPurchase = Value
        End Set
    End Property

    Public Property CurrencySpecAccount() As String
        Get
            Return str_currencySpecAccount
        End Get
        Set(ByVal Value As String)
            str_currencySpecAccount = Value
        End Set
    End Property
    Public Property CommoditySpecAccount() As String
        Get
            Return str_CommoditySpecAccount
        End Get
        Set(ByVal Value As String)
            str_CommoditySpecAccount = Value
        End Set
    End Property
    Public Property FoSpecAccount() As String
        Get
            Return str_FoSpecAccount
        End Get
        Set(ByVal Value As String)
            str_FoSpecAccount = Value
        End Set
    End Property
    ''' <summary>
    ''' AllPerson, AllBroker and EquityMaster are plain flags; nothing in this class reads them.
    ''' </summary>
    Public Property AllPerson() As Boolean
        Get
            Return blnAllPerson
        End Get
        Set(ByVal value As Boolean)
            blnAllPerson = value
        End Set
    End Property

    Public Property AllBroker() As Boolean
        Get
            Return blnAllBroker
        End Get
        Set(ByVal value As Boolean)
            blnAllBroker = value
        End Set
    End Property
    Public Property EquityMaster() As Boolean
        Get
            Return blnEquityMaster
        End Get
        Set(ByVal value As Boolean)
            blnEquityMaster = value
        End Set
    End Property
    ''' <summary>
    ''' Passes the logged company id unquoted, the two dates as text and the account name and
    ''' criteria with quotes doubled. It returns the whole DataSet, or Nothing on any error without
    ''' logging it.
    ''' </summary>
    Public Function fngetDataSourceForShareBillGridGrid() As DataSet
        Dim dsReasultset As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The month abbreviation comes from the invariant culture. The SQL Server session
            ' language must be able to parse it.
            strSql = "Usp_GetShareBillGrid " & intLoggedCompanyID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strACName, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'"
            dsReasultset = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            dsReasultset = Nothing
        Finally
            conn.Close()
        End Try
        Return dsReasultset
    End Function
    ''' <summary>
    ''' Returns every result table of Usp_getComboDataForShareBill for the logged company, or
    ''' Nothing on error.
    ''' </summary>
    Public Function fngetDataSourceShareBillCombo() As DataSet
        Dim dsReasultset As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_getComboDataForShareBill " & intLoggedCompanyID

            dsReasultset = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            dsReasultset = Nothing
        Finally
            conn.Close()
        End Try
        Return dsReasultset
    End Function
    ''' <summary>
    ''' Returns the lots for the date range and escId, or Nothing when the first result table is
    ''' empty. The early Return still passes through Finally, so conn is closed.
    ''' </summary>
    Public Function fngetLotForShareBill(ByVal startdate As DateTime, ByVal Enddate As DateTime, ByVal strScript As String, ByVal escId As String) As DataTable
        Dim dsReasultset As DataSet

        Dim dt1 As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The dates use the invariant "dd MMM yyyy" format, so 5 March 2024 is sent as '05 Mar
            ' 2024'. The company id comes from intLoggedInCompanyId.
            strSql = "Execute Usp_getLotForShareBill  '" & startdate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Enddate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ," & intLoggedInCompanyId & ",'" & Replace(escId, "'", "''") & "'"

            dsReasultset = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dt1 = dsReasultset.Tables(0)
            If dsReasultset.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If

        Catch ex As Exception
            ' The error is rethrown as a plain Exception carrying only the message, so callers
            ' cannot catch SqlException from this method.
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
        Return dt1
    End Function

    ''' <summary>
    ''' Reads the first cell of Usp_ValidatSetNo's first row as a string, checking strTransNo and
    ''' strTrade_SettNo for intCompanyId. On return it converts to Boolean: "1" or "True" gives
    ''' True, "0" or "False" gives False. If no row comes back, indexing throws and the error is
    ''' rethrown.
    ''' </summary>
    Public Function fnIsDuplicateSetNo() As Boolean
        Dim strResult As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_ValidatSetNo  '" & Replace(strTransNo, "'", "''") & "','" & Replace(strTrade_SettNo, "'", "''") & "'," & intCompanyId & ""
            strResult = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows(0).Item(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
        Return strResult
    End Function
End Class
