' Builds SQL text that runs stored procedures for cost-center reports, master-table copying
' between databases, company-id lookups and a share transfer, all on the shared connection conn.
' Callers first set class fields through the properties here, such as FromDB, ToDb, Coidfortrnf,
' IsCompanyId, UpdateMasterTbl and CompanyNames, and then call a fn method, which reads those
' fields when composing its command. Each method opens conn when it is closed and closes it before
' returning, so no connection stays open between calls. Read methods return a table, or Nothing on
' any exception; write methods return a Boolean and put error text in StrMsg. fnTranceFerShares
' renames the target database to Copy around a transaction and renames it back afterwards,
' including from its error handler.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Math
Imports libDAAB
Imports libDAAB.SqlHelper
Imports libMessages.clsMessages
Imports SolleTix.Galnelin.mod1


Partial Public Class clsDataLayer

    ''' <summary>
    ''' Sends dtpSdate and dtpEDate as unquoted eight-digit yyyyMMdd numbers and strCriteria as a
    ''' quoted literal, so the command has the form Execute proc 20xxMMdd,20xxMMdd,'criteria'.
    ''' </summary>
    Public Function fnGetReportSourceForCostCenterStatementDetail() As DataTable
        Try
            ' An already open connection is reused, but Finally closes it anyway, so a caller's
            ' open connection is closed when this returns.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Doubling single quotes keeps the criteria inside one literal: a value ab'c is sent
            ' as 'ab''c'.
            strSql = "Execute usp_GetReportsourceforCostCenterDetailRep " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            ' Open failures and procedure errors both end here, so callers must test for Nothing
            ' before reading Rows.
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Same arguments and handling as the detail method; only the procedure name differs.
    ''' </summary>
    Public Function fnGetReportSourceForCostCenterStatementSummary() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute usp_GetReportsourceforCostCenterSummRep " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' The properties below are plain wrappers over class fields that the fn methods read when
    ''' building SQL; setting one has no other effect. strcoid is sent by fnGetMasterTableForInsert,
    ''' fnGetMasterTableForInsertNew and fnGetAcMasterOnTrfToCheck.
    ''' </summary>
    Public Property Coidfortrnf() As String
        Get
            Return strcoid
        End Get
        Set(ByVal value As String)
            strcoid = value
        End Set
    End Property

    Public Property Join1() As String
        Get
            Return strjoin1
        End Get
        Set(ByVal value As String)
            strjoin1 = value
        End Set
    End Property
    Public Property Join() As String
        Get
            Return strjoin
        End Get
        Set(ByVal value As String)
            strjoin = value
        End Set
    End Property
    Public Property FinalCriteria() As String
        Get
            Return strFinalCriteria
        End Get
        Set(ByVal value As String)
            strFinalCriteria = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as 1 or 0 to the ForInsertNew and OnTrfToCheck procedures.
    ''' </summary>
    Public Property IsCompanyId() As Boolean
        Get
            Return blnIsCompanyId
        End Get
        Set(ByVal value As Boolean)
            blnIsCompanyId = value
        End Set
    End Property
    Public Property MasterTables() As DataTable
        Get
            Return dtMasterTables
        End Get
        Set(ByVal value As DataTable)
            dtMasterTables = value
        End Set
    End Property
    ''' <summary>
    ''' strfromdb is read by the ForUpdate, ForInsert, ForInsertNew, OnTrfToCheck and
    ''' fnGetCoidforMasterTrf calls.
    ''' </summary>
    Public Property FromDB() As String
        Get
            Return strfromdb
        End Get
        Set(ByVal value As String)
            strfromdb = value
        End Set
    End Property
    ''' <summary>
    ''' strtodb is read by the same calls as FromDB except fnGetCoidforMasterTrf, and also by
    ''' fnGetComidfrmDestDB.
    ''' </summary>
    Public Property ToDb() As String
        Get
            Return strtodb
        End Get
        Set(ByVal value As String)
            strtodb = value
        End Set
    End Property

    ''' <summary>
    ''' strcoln is sent only by fnGetMasterTableForUpdate; the insert and check methods send
    ''' strcolname, a different field, so setting ColN does not change them.
    ''' </summary>
    Public Property ColN() As String
        Get
            Return strcoln
        End Get
        Set(ByVal value As String)
            strcoln = value
        End Set
    End Property
    Public Property SetCol() As String
        Get
            Return strsetCol
        End Get
        Set(ByVal value As String)
            strsetCol = value
        End Set
    End Property
    ''' <summary>
    ''' fnUpdateMasterTable reads its Name and Set columns, fnInsertMasterTable reads Name, and
    ''' fnInsertMasterTableNew reads the first seven columns by position.
    ''' </summary>
    Public Property UpdateMasterTbl() As DataTable
        Get
            Return dtUpdatemastertbl
        End Get
        Set(ByVal value As DataTable)
            dtUpdatemastertbl = value
        End Set
    End Property
    Public Property Pid() As String
        Get
            Return strpid
        End Get
        Set(ByVal value As String)
            strpid = value
        End Set
    End Property
    Public Property Cri1() As String
        Get
            Return strcri1
        End Get
        Set(ByVal value As String)
            strcri1 = value
        End Set
    End Property
    Public Property Cri2() As String
        Get
            Return strcri2
        End Get
        Set(ByVal value As String)
            strcri2 = value
        End Set
    End Property
    Public Property Fieldname() As String
        Get
            Return strfieldname
        End Get
        Set(ByVal value As String)
            strfieldname = value
        End Set
    End Property
    Public Property TypeCode() As String
        Get
            Return strtypecode
        End Get
        Set(ByVal value As String)
            strtypecode = value
        End Set
    End Property
    ''' <summary>
    ''' Chooses which branch of fnInsertMasterTable runs and so which insert procedure is called.
    ''' </summary>
    Public Property IsCompany() As Boolean
        Get
            Return blnisCompany
        End Get
        Set(ByVal value As Boolean)
            blnisCompany = value
        End Set
    End Property
    ''' <summary>
    ''' Passed only by the company branch of fnInsertMasterTable.
    ''' </summary>
    Public Property companyDb() As String
        Get
            Return strcompanydb
        End Get
        Set(ByVal value As String)
            strcompanydb = value
        End Set
    End Property

    ''' <summary>
    ''' Attaches with DataBaseType.Master, unlike the other methods here, which use User. The result
    ''' goes to the function name, and Close follows the Try block, so it runs after both the
    ''' success and the failure path.
    ''' </summary>
    Public Function fnGetMasterTable() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If

            strSql = "Execute USP_GetAllMaster"
            fnGetMasterTable = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetMasterTable = Nothing
        End Try
        conn.Close()

    End Function
    ''' <summary>
    ''' Sends strfromdb, strtodb and strcoln as three quoted literals and returns the first result
    ''' table.
    ''' </summary>
    Public Function fnGetMasterTableForUpdate() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetMasterTablesForUpdate '" & Replace(strfromdb, "'", "''") & "','" & Replace(strtodb, "'", "''") & "' ,'" & Replace(strcoln, "'", "''") & "'  "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Runs one update procedure call per row of dtUpdatemastertbl. The return value reports only
    ''' whether the loop could run, not whether each row succeeded. If dtUpdatemastertbl is Nothing,
    ''' .Rows throws and the outer Catch returns False with the message.
    ''' </summary>
    Public Function fnUpdateMasterTable() As Boolean
        StrMsg = Nothing

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            With dtUpdatemastertbl
                For intRowCtr As Integer = 0 To .Rows.Count - 1
                    ' A failing row is skipped silently and the loop goes on to the next row.
                    Try
                        strSql = "Execute Usp_UpdateMasterTables  '" & Replace(.Rows(intRowCtr).Item("Name"), "'", "''") & "','" & Replace(.Rows(intRowCtr).Item("Set"), "'", "''") & "'  "
                        SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                    Catch ex As Exception
                    End Try

                Next intRowCtr
            End With

            Return True
        Catch ex As Exception
            fnUpdateMasterTable = False
            StrMsg = ex.Message
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Like fnGetMasterTableForUpdate, but sends strcolname and strcoid as well.
    ''' </summary>
    Public Function fnGetMasterTableForInsert() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetMasterTablesforAcMaster     '" & Replace(strfromdb, "'", "''") & "','" & Replace(strtodb, "'", "''") & "' ,'" & Replace(strcolname, "'", "''") & "' , '" & Replace(strcoid, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    Public Function fnGetMasterTableForInsertNew() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The Boolean becomes an unquoted 1 or 0, appended as the fifth argument after the
            ' four quoted strings.
            strSql = "Execute Usp_GetMasterTablesforAcMasterNew     '" & Replace(strfromdb, "'", "''") & "','" & Replace(strtodb, "'", "''") & "' ,'" & Replace(strcolname, "'", "''") & "' , '" & Replace(strcoid, "'", "''") & "'," & IIf(blnIsCompanyId = True, 1, 0)
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Returns the whole DataSet, so callers can read every result set the procedure produces.
    ''' </summary>
    Public Function fnGetAcMasterOnTrfToCheck() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetAcMasterOnTrfToCheck '" & Replace(strfromdb, "'", "''") & "','" & Replace(strtodb, "'", "''") & "' ,'" & Replace(strcolname, "'", "''") & "' , '" & Replace(strcoid, "'", "''") & "'," & IIf(blnIsCompanyId = True, 1, 0)
            ' intCompanyId is appended as a sixth, unquoted numeric argument.
            strSql = strSql & "," & intCompanyId
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Each row's Name column holds statement text. Before the statement is passed as one quoted
    ''' argument to an insert procedure, a Script_Master statement has its first value replaced by
    ''' the next script id. Per-row errors are discarded, so True means only that the loop finished.
    ''' </summary>
    Public Function fnInsertMasterTable() As Boolean
        Dim strMstScriptId As String
        StrMsg = Nothing
        Dim strName(3) As String
        Dim strscriptID(100) As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            Dim dtMaster As DataTable = dtUpdatemastertbl


            ' The non-company branch calls Usp_InsertMasterTables; the company branch calls
            ' Usp_InsertMasterTablesforcompany with strcompanydb.
            If Not (blnisCompany) Then

                With dtMaster
                    For intRowCtr As Integer = 0 To .Rows.Count - 1
                        Try
                            Dim sbInsert As String = .Rows(intRowCtr).Item("Name")

                            If sbInsert.Contains("Script_Master") Then

                                strSql = "Execute Usp_GetMaxScriptID "
                                ' Reads the first cell returned by Usp_GetMaxScriptID and adds 1,
                                ' so a maximum of 16 gives "17". A DBNull cell fails the Integer
                                ' conversion, and the inner Catch skips that row.
                                strMstScriptId = Convert.ToString(CType(SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows(0).Item(0), Integer) + 1)
                                ' For text "... values (5,'x')", splitting on " values" gives "
                                ' (5,'x')", and the piece before the first comma is " (5". The
                                ' comparison is case-sensitive, so text with VALUES in capitals
                                ' has no element (1), the split throws, and the row is skipped.
                                Dim arrTempStr As String = Split(sbInsert, " values", , vbBinaryCompare)(1)
                                Dim arrTempStr1 As String = arrTempStr.Split(",")(0)
                                strMstScriptId = " (" & strMstScriptId
                                ' With id 17, " (5" becomes " (17", giving "... values (17,'x')".
                                ' Replace changes every match of that piece in the statement, not
                                ' just the first.
                                sbInsert = Replace(sbInsert, arrTempStr1, strMstScriptId, , , vbBinaryCompare)

                            End If
                            ' The whole statement goes to the procedure as one literal, with its
                            ' own quotes doubled.
                            strSql = "Execute Usp_InsertMasterTables '" & Replace(sbInsert, "'", "''") & "'  "
                            Dim intRecsAff As Integer = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                        Catch ex As Exception
                        End Try
                    Next intRowCtr
                End With

            Else
                With dtMaster
                    For intRowCtr As Integer = 0 To .Rows.Count - 1
                        Try
                            Dim sbInsert As String = .Rows(intRowCtr).Item("Name")
                            If sbInsert.Contains("Script_Master") Then
                                ' This company branch uses the next free ID, the maximum plus
                                ' 1. It also splits on "values" without a leading
                                ' space, so the piece replaced is "(17", not " (17".
                                strSql = "Execute Usp_GetMaxScriptID "
                                strMstScriptId = Convert.ToString(CType(SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows(0).Item(0), Integer) + 1)
                                Dim strArr As String = Split(sbInsert, "values", , vbBinaryCompare)(1)
                                Dim strArr1 As String = strArr.Split(",")(0)
                                strMstScriptId = "(" & strMstScriptId
                                sbInsert = Replace(sbInsert, strArr1, strMstScriptId, , , vbBinaryCompare)

                            End If
                            ' Same quoting as the other branch, with the company database name as
                            ' the second argument.
                            strSql = "Execute Usp_InsertMasterTablesforcompany '" & Replace(sbInsert, "'", "''") & "', '" & Replace(strcompanydb, "'", "''") & "'  "
                            Dim intRecsAff As Integer = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

                        Catch ex As Exception
                        End Try
                    Next intRowCtr
                End With
            End If

            Return True
        Catch ex As Exception
            fnInsertMasterTable = False
            StrMsg = ex.Message
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Reads seven row values by position, with DBNull mapped to "" or 0. There is no per-row Try,
    ''' so the first failure stops the loop, and rows already sent are not undone. intRowCtr is
    ''' declared outside the loop so the Catch can record the failing row.
    ''' </summary>
    Public Function fnInsertMasterTableNew() As Boolean
        Dim intRowCtr As Integer
        StrMsg = Nothing
        Dim strName(3) As String
        Dim strscriptID(100) As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strCaption, strEntryType, strSourceDBName, strCountryName As String
            Dim intIsSingleUserDB, intCheck, intCountryId As Integer
            For intRowCtr = 0 To dtUpdatemastertbl.Rows.Count - 1
                strCaption = IIf(IsDBNull(dtUpdatemastertbl.Rows(intRowCtr).Item(0)), "", dtUpdatemastertbl.Rows(intRowCtr).Item(0))
                strEntryType = IIf(IsDBNull(dtUpdatemastertbl.Rows(intRowCtr).Item(1)), "", dtUpdatemastertbl.Rows(intRowCtr).Item(1))
                strSourceDBName = IIf(IsDBNull(dtUpdatemastertbl.Rows(intRowCtr).Item(2)), "", dtUpdatemastertbl.Rows(intRowCtr).Item(2))
                strCountryName = IIf(IsDBNull(dtUpdatemastertbl.Rows(intRowCtr).Item(3)), "", dtUpdatemastertbl.Rows(intRowCtr).Item(3))
                ' Under Option Strict Off, a non-numeric value in columns 4 to 6 fails the Integer
                ' conversion and jumps to the outer Catch.
                intIsSingleUserDB = IIf(IsDBNull(dtUpdatemastertbl.Rows(intRowCtr).Item(4)), 0, dtUpdatemastertbl.Rows(intRowCtr).Item(4))
                intCheck = IIf(IsDBNull(dtUpdatemastertbl.Rows(intRowCtr).Item(5)), 0, dtUpdatemastertbl.Rows(intRowCtr).Item(5))
                intCountryId = IIf(IsDBNull(dtUpdatemastertbl.Rows(intRowCtr).Item(6)), 0, dtUpdatemastertbl.Rows(intRowCtr).Item(6))

                strSql = "Execute Usp_InsertMasterTablesNew '" & Replace(strCaption, "'", "''") & "', '" & Replace(strEntryType, "'", "''") & "','" & Replace(strSourceDBName, "'", "''") & "','" & Replace(strCountryName, "'", "''") & "'," & intIsSingleUserDB & "," & intCheck & "," & intCountryId

                Dim intRecsAff As Integer = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                ' A call that affects no rows adds a note to StrMsg but neither stops the loop nor
                ' changes the True result. StrMsg starts as Nothing, which & treats as empty.
                If intRecsAff = 0 Then
                    StrMsg = StrMsg & " Company short name is different for Company " & strCountryName & " in transfer year "
                End If
            Next intRowCtr

            Return True

        Catch ex As Exception
            fnInsertMasterTableNew = False
            StrMsg = StrMsg + ex.Message
            ' Leaves the index of the failing row in intTrfIndex for the caller.
            intTrfIndex = intRowCtr
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends only the source database name and returns the first table.
    ''' </summary>
    Public Function fnGetCoidforMasterTrf() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetComIdforMasterTrf '" & Replace(strfromdb, "'", "''") & "'  "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Sends strComShortName, a field no property in this file sets.
    ''' </summary>
    Public Function fnGetCompanyIdForTransfer() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetCompanyIdForTransfer '" & Replace(strComShortName, "'", "''") & "'  "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Sends only the destination database name and returns the first table.
    ''' </summary>
    Public Function fnGetComidfrmDestDB() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetComidfrmDestDB  '" & Replace(strtodb, "'", "''") & "'  "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Read by fnTranceFerShares and fnGetSourceCompanyId.
    ''' </summary>
    Public Property CompanyNames() As String
        Get
            Return strCompanyNames
        End Get
        Set(ByVal value As String)
            strCompanyNames = value
        End Set
    End Property

    ''' <summary>
    ''' Sequence: force strNewDbName to single-user and rename it to Copy; make Copy multi-user;
    ''' reconnect; run Usp_TrfBalanceShares2 inside a named transaction; rename Copy back; restore
    ''' multi-user; then pass both connections to fnResetConnection. blnRenamedToCopy records
    ''' whether the rename back is still pending, so the outer Catch knows to restore the name.
    ''' </summary>
    Public Function fnTranceFerShares() As DataSet
        blnResult = True
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, True)
            conn.Open()
        End If
        Dim connection As New SqlConnection(conn.ConnectionString)
        Dim blnRenamedToCopy As Boolean = False
        Try
            Dim appSettings As New AppSettingsReader()

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, True)
                conn.Open()
            End If

            ' ROLLBACK IMMEDIATE ends other sessions' open work so single-user mode can take
            ' effect at once. A ] in the name is doubled so it stays one bracketed identifier,
            ' while the rename argument doubles single quotes instead.
            strSql = " ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET SINGLE_USER with ROLLBACK IMMEDIATE  " & vbCrLf
            strSql = strSql & " exec Sp_ReNameDb '" & Replace(strNewDbName, "'", "''") & "','Copy'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            ' Set only after the rename batch returns, so a failure before this point leaves
            ' nothing to restore.
            blnRenamedToCopy = True

            strSql = " ALTER DATABASE Copy SET multi_USER  " & vbCrLf
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            conn.Close()
            ' conn is replaced by a new object before fnAttachConnection and Open, so the
            ' transaction does not run on the object used for the rename.
            conn = New SqlConnection
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, True)
                conn.Open()
            End If

            Dim mTrans As SqlTransaction
            mTrans = conn.BeginTransaction("Transfer Share")

            Try
                strSql = " exec Usp_TrfBalanceShares2 '" & Replace(strUserID, "'", "''") & "'," & intDMID & ",'" & Replace(strCompanyNames, "'", "''") & "'"
                ' ExecuteDataset with the transaction runs on that transaction's connection. The
                ' DataSet becomes the function result only on this success path.
                fnTranceFerShares = SqlHelper.ExecuteDataset(mTrans, CommandType.Text, strSql)
                mTrans.Commit()
                blnResult = True
            Catch sqlEx As SqlException
                FnLogDlError(sqlEx, strSql, "clsDataLayer.fnTranceFerShares")

                ' blnScript is raised when the error text names this constraint, so callers can
                ' tell this failure apart from others.
                If (sqlEx.ToString.Contains("FKScript_Master_OP_ShhdrEntry_No58")) Then
                    blnScript = True
                End If
                mTrans.Rollback()

                ' After a rollback the method still renames Copy back, but it returns Nothing as
                ' its DataSet.
                blnResult = False
            End Try

            ' Mirrors the earlier rename in reverse; the flag is cleared only after it succeeds,
            ' so the Catch will not repeat it.
            strSql = " ALTER DATABASE Copy SET SINGLE_USER " & vbCrLf
            strSql = strSql & " exec Sp_ReNameDb 'Copy','" & Replace(strNewDbName, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            blnRenamedToCopy = False


            strSql = " ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET multi_USER  " & vbCrLf
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Dim str1 As Object
            ' Replace swaps every occurrence of DBName in the connection string for strNewDbName,
            ' and the password text is appended to the end.
            str1 = conn.ConnectionString.Replace(DBName, strNewDbName)
            str1 = str1 + (" password=" & DbPassword)
            Dim conNewConnectionString As New SqlConnection(str1)
            fnResetConnection(conNewConnectionString)
            fnResetConnection(conn)

        Catch ex As Exception
            blnResult = False
            StrMsg = ex.Message
            ' Tries once to put the original name back. The empty inner Catch discards any second
            ' error, so StrMsg keeps the first error's message.
            If blnRenamedToCopy Then
                Try
                    conn.Close()
                    fnAttachConnection(DataBaseType.User, True)
                    conn.Open()
                    strSql = " ALTER DATABASE Copy SET SINGLE_USER " & vbCrLf
                    strSql = strSql & " exec Sp_ReNameDb 'Copy','" & Replace(strNewDbName, "'", "''") & "'"
                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                    strSql = " ALTER DATABASE [" & Replace(strNewDbName, "]", "]]") & "] SET multi_USER  " & vbCrLf
                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                Catch
                End Try
            End If
        Finally
            ' Runs even after the restore attempt, so conn is closed on every exit.
            conn.Close()
        End Try

    End Function
    Public Property NewYrEndDate() As String
        Get
            Return strNewYrEndDate
        End Get
        Set(ByVal value As String)
            strNewYrEndDate = value
        End Set
    End Property
    Public Property Ex() As DataTable
        Get
            Return dtEx
        End Get
        Set(ByVal value As DataTable)
            dtEx = value
        End Set
    End Property
    Public Property ACNameTable() As DataTable
        Get
            Return dtACName
        End Get
        Set(ByVal value As DataTable)
            dtACName = value
        End Set
    End Property
    Public Property SourceComId() As Integer
        Get
            Return intSourceComId
        End Get
        Set(ByVal value As Integer)
            intSourceComId = value
        End Set
    End Property
    ''' <summary>
    ''' Read only by fnGetSourceCompanyId.
    ''' </summary>
    Public Property SourceDBName() As String
        Get
            Return strSourceDBName
        End Get
        Set(ByVal value As String)
            strSourceDBName = value
        End Set
    End Property
    ''' <summary>
    ''' Attaches through fnAttachNewDBConnection instead of fnAttachConnection.
    ''' </summary>
    Public Function fnGetSourceCompanyId() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachNewDBConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The command text has no Execute, which SQL Server allows when a procedure name is
            ' the first statement of a batch.
            Dim strQuery As String = "Usp_GetGourceComId '" & Replace(strSourceDBName, "'", "''") & "','" & Replace(strCompanyNames, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

End Class
