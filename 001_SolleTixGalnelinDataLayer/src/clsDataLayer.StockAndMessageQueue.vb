' Runs stock, database-maintenance and message-queue operations for clsDataLayer against SQL
' Server by building Transact-SQL text and passing it to the SqlHelper Execute methods. Methods
' that query through the shared conn field first attach and open it through fnAttachConnection
' when it is closed, choosing the Master or User database; some close it in Finally, others leave
' it open. Most inputs come from class fields set beforehand (dates, criteria, memo, queue
' properties, Dt_Opening) rather than parameters, so callers set those fields before calling.
' String values are embedded with single quotes doubled, while numbers and flags are concatenated
' unquoted. Most methods report failure by returning Nothing, False or 0; the queue readers and
' parameter readers rethrow instead.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports System.Data.DataRow
Imports SolleTix.Galnelin.libDL

Partial Public Class clsDataLayer

#Region "Private Variables Declaration"
#End Region
#Region "Que Variables"

    #End Region

    ''' <summary>
    ''' Attaches to the Master database only when conn is closed; if conn is already open on another
    ''' database, the procedure runs there. Both arguments have their single quotes doubled, so ab'c
    ''' is sent as 'ab''c'. Returns the first result table, or Nothing on any failure, and closes
    ''' conn in Finally even if it was open before the call.
    ''' </summary>
    Public Function fnGetDataBasePrev() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Usp_GetPrevDatabase '" & Replace(strinitial, "'", "''") & "','" & Replace(strLoginDatabase, "'", "''") & "'"
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure's scalar as text and also leaves it in the StrMsg field; any failure
    ''' sets both to Nothing. The company id is concatenated unquoted, so it reaches SQL as a bare
    ''' number.
    ''' </summary>
    Public Function fnCheckCompanyExist() As String
        Try
            Dim strQuery As String = ""
            strQuery = "Execute Usp_LoginCompanyExist " & intLoggedCompanyID
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            StrMsg = CStr(ExecuteScalar(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            StrMsg = Nothing
        Finally
            conn.Close()
        End Try
        Return StrMsg
    End Function

    ''' <summary>
    ''' Detaches the database named by strBackupDBName in two phases: it first ends the other user
    ''' sessions on that database, then detaches it through the master database. Returns True only
    ''' when both phases run without error.
    ''' </summary>
    Public Function fnDetachSbyMaster() As Boolean
        Dim strQuery As String = ""
        Dim dsSessions As DataSet
        Dim masterConn As New SqlConnection
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            masterConn = fnGetmasterDBConnection()
            masterConn.Open()
            ' Builds one 'kill' line per user session connected to the target database, excluding
            ' this connection's own session (@@spid); sp_detach_db fails while other sessions are
            ' using the database.
            strQuery = " select   'kill ' + convert(char(10), session_id) + ' '  from sys.dm_exec_sessions  where   db_name(database_id) = '" & Replace(strBackupDBName, "'", "''") & "' and  database_id <> 0 and  session_id <> @@spid and is_user_process = 1 "
            dsSessions = ExecuteDataset(masterConn, CommandType.Text, strQuery)
            If dsSessions.Tables(0).Rows.Count > 0 Then
                strQuery = ""
                ' The kill lines are joined with CRLF into a single batch, so one ExecuteNonQuery
                ' ends every listed session; when no rows come back, the batch is skipped.
                For i As Integer = 0 To dsSessions.Tables(0).Rows.Count - 1
                    strQuery = strQuery + (dsSessions.Tables(0).Rows(i)(0) & vbCrLf)
                Next
                ExecuteNonQuery(masterConn, CommandType.Text, strQuery)
            End If
            masterConn.Close()
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            conn.Dispose()
            ' strdbname stays "master" after this method returns, so a later fnAttachdatabase
            ' would use that name unless strdbname is set again.
            strdbname = "master"
            fnAttachConnection(DataBaseType.Master, False)
            conn.ConnectionString = Replace(conn.ConnectionString, "SbyMaster", "master")
            conn.ConnectionString = Replace(conn.ConnectionString, "sbmaster", "sa")
            conn.Open()
            ' The database name is sent as an N'' Unicode literal with its single quotes doubled.
            strQuery = "EXEC sp_detach_db @dbname = N'" & Replace(strBackupDBName, "'", "''") & "', @keepfulltextindexfile=N'true'"
            ExecuteNonQuery(conn, CommandType.Text, strQuery)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Attaches an existing pair of data and log files as a new database named by strdbname, using
    ''' its own master connection so that conn is left closed. A ] in the name is doubled to keep it
    ''' inside the brackets, so a]b becomes [a]]b]; quotes in the two file paths are doubled.
    ''' Returns False on any error, and only masterConn is closed in Finally.
    ''' </summary>
    Public Function fnAttachdatabase() As Boolean
        Dim strQuery As String = ""
        Dim masterConn As New SqlConnection
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            masterConn = fnGetmasterDBConnection()
            masterConn.Open()
            strQuery = " CREATE DATABASE [" & Replace(strdbname, "]", "]]") & "] ON ( FILENAME = N'" & Replace(strRestoreDbMdfPath, "'", "''") & "' ),( FILENAME = N'" & Replace(strRestoreDbDLdfPath, "'", "''") & "' ) For Attach"
            ExecuteNonQuery(masterConn, CommandType.Text, strQuery)
            Return True
        Catch ex As Exception
            ex.ToString()
            Return False
        Finally
            masterConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forces conn closed first, so it is always reattached to the Master database even if it was
    ''' open on the User database. Reads every column of sbMaster.Data_Master and returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function fnGetDataMaster() As DataTable
        Dim dtMaster As New DataTable
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = " select * from sbMaster.Data_Master"
            dtMaster = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dtMaster = Nothing
        Finally
            conn.Close()
        End Try
        Return dtMaster
    End Function

    ''' <summary>
    ''' Runs Usp_GetItemDetailsStk with no arguments and returns the whole DataSet, or Nothing on
    ''' failure; conn is closed in Finally.
    ''' </summary>
    Public Function fnGetItemForStock() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = " Usp_GetItemDetailsStk "
            Return ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads dtStartDate, dtEndDate, strMemo and strCriteria from fields, so they must be set
    ''' first. Sends five arguments in order: the unquoted company id, the start and end dates, the
    ''' memo and the criteria.
    ''' </summary>
    Public Function fnGetReportSourceForStockReg() As DataSet
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strQuery = "Execute Usp_GetReportSourceForStockReg "
            strQuery = strQuery & " " & intLoggedCompanyID & ","
            ' The dd-MMM-yyyy pattern with the invariant culture always gives a three-letter
            ' English month abbreviation, whatever the thread culture is.
            strQuery = strQuery & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strQuery = strQuery & "'" & Replace(strMemo, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'"
            Return ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Chooses the procedure by exact text: only a strFormType equal to "Stock Statement" runs the
    ''' stock statement procedure, and any other value, including Nothing, runs
    ''' Usp_GetReportSourceForTag. Both procedures receive the same five arguments.
    ''' </summary>
    Public Function fnGetReportSourceForStockStatement() As DataSet
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            If strFormType = "Stock Statement" Then
                strQuery = "Execute Usp_GetReportSourceForStockStatement "
            Else
                strQuery = "Execute Usp_GetReportSourceForTag"
            End If
            strQuery = strQuery & " " & intLoggedCompanyID & ","
            ' Only the end date is sent. blnIgnoreOpBal becomes '1' or '0' inside quotes, a string
            ' rather than a bare number.
            strQuery = strQuery & "'" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & IIf(blnIgnoreOpBal, 1, 0) & "',"
            strQuery = strQuery & "'" & Replace(strMemo, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'"
            Return ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Backing table for fnSaveOpStock. fnGetOpeningBalStk returns its result without storing it
    ''' here, so the caller assigns this property before saving.
    ''' </summary>
    Public Property OpeningDt() As DataTable
        Get
            Return Dt_Opening
        End Get
        Set(ByVal value As DataTable)
            Dt_Opening = value
        End Set
    End Property

    ''' <summary>
    ''' Any failure is swallowed, and the initial Nothing in dtOpening is returned.
    ''' </summary>
    Public Function fnGetOpeningBalStk() As DataTable
        Dim dtOpening As DataTable = Nothing
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strQuery = "Execute Usp_GetDataForOpStock "
            strQuery = strQuery & " " & intLoggedCompanyID
            dtOpening = ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)
        Catch ex As Exception
        Finally
            conn.Close()
        End Try
        Return dtOpening
    End Function

    ''' <summary>
    ''' Saves every row of Dt_Opening inside one transaction, so if any row fails, all earlier rows
    ''' are rolled back and False is returned. An empty table commits nothing and returns True. The
    ''' connection is opened before Try, so a failed open propagates to the caller instead of
    ''' returning False.
    ''' </summary>
    Public Function fnSaveOpStock() As Boolean
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Dim trans As SqlTransaction = conn.BeginTransaction("Opening Stock")
        Try
            ' If Dt_Opening is Nothing, the error is thrown inside Try and is logged and rolled
            ' back like a failed row.
            For i As Integer = 0 To Dt_Opening.Rows.Count - 1
                ' Im_Name goes through CStr, so a DBNull name throws and fails the whole batch,
                ' just as a bad number does.
                With Dt_Opening.Rows(i)
                    ' OP_Qty and OP_Value go in unquoted, so they must convert to valid numeric
                    ' literals. A null value makes fnSqlNumber throw and the batch fails.
                    strSql = "Execute Usp_SaveOpening_BalanceSTK '" & Replace(CStr(.Item("Im_Name")), "'", "''") & "', " & fnSqlNumber(.Item("OP_Qty")) & ","
                    strSql = strSql & fnSqlNumber(.Item("OP_Value")) & ",  " & intLoggedCompanyID & ",'" & Replace(strUserID, "'", "''") & "'"
                End With
                ExecuteScalar(trans, CommandType.Text, strSql)
            Next
            trans.Commit()
            Return True
        Catch ex As Exception
            ' The log receives the statement for the failing row, because strSql is rebuilt on
            ' each pass.
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSaveOpStock")
            trans.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The queue properties below only store values in fields; FnAddToQue and fnUpdateMessageQue
    ''' read those fields when they build their commands.
    ''' </summary>
    Public Property QueMsg() As String
        Get
            Return strQueMsg
        End Get
        Set(ByVal value As String)
            strQueMsg = value
        End Set
    End Property

    Public Property MsgTo() As String
        Get
            Return strQueTo
        End Get
        Set(ByVal value As String)
            strQueTo = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to both queue procedures as the bare number 1 or 0.
    ''' </summary>
    Public Property Status() As Boolean
        Get
            Return blnQueStatus
        End Get
        Set(ByVal value As Boolean)
            blnQueStatus = value
        End Set
    End Property

    ''' <summary>
    ''' FnAddToQue writes this value as an unquoted 14-digit number in yyyyMMddHHmmss order.
    ''' </summary>
    Public Property QueInTime() As Date
        Get
            Return dtQueIn
        End Get
        Set(ByVal value As Date)
            dtQueIn = value
        End Set
    End Property

    Public Property QueOutTime() As Date
        Get
            Return dtQueOut
        End Get
        Set(ByVal value As Date)
            dtQueOut = value
        End Set
    End Property

    ''' <summary>
    ''' Written into the update command through fnSqlNumber, in the invariant culture.
    ''' </summary>
    Public Property QueOut() As Double
        Get
            Return intQueOut
        End Get
        Set(ByVal value As Double)
            intQueOut = value
        End Set
    End Property

    Public Property FailedMsg() As String
        Get
            Return strQueFailedMsg
        End Get
        Set(ByVal value As String)
            strQueFailedMsg = value
        End Set
    End Property

    Public Property MessageType() As Integer
        Get
            Return intMessageType
        End Get
        Set(ByVal value As Integer)
            intMessageType = value
        End Set
    End Property

    Public Property Sent() As Boolean
        Get
            Return blnQueSent
        End Get
        Set(ByVal value As Boolean)
            blnQueSent = value
        End Set
    End Property

    Public Property HasAtt() As Boolean
        Get
            Return blnQueHasAtt
        End Get
        Set(ByVal value As Boolean)
            blnQueHasAtt = value
        End Set
    End Property

    Public Property AttchPath() As String
        Get
            Return strQueAttchPath
        End Get
        Set(ByVal value As String)
            strQueAttchPath = value
        End Set
    End Property

    Public Property MessagePriority() As Integer
        Get
            Return intPriority
        End Get
        Set(ByVal value As Integer)
            intPriority = value
        End Set
    End Property

    Public Property Workstation() As String
        Get
            Return strWorkstation
        End Get
        Set(ByVal value As String)
            strWorkstation = value
        End Set
    End Property

    Public Property Retry() As Integer
        Get
            Return intRetry
        End Get
        Set(ByVal value As Integer)
            intRetry = value
        End Set
    End Property

    ''' <summary>
    ''' Passed unquoted as the last argument of usp_addTomessageQueue.
    ''' </summary>
    Public Property Ref() As Integer
        Get
            Return intRef
        End Get
        Set(ByVal value As Integer)
            intRef = value
        End Set
    End Property

    Public Property dtTable() As DataTable
        Get
            Return dTable
        End Get
        Set(ByVal value As DataTable)
            dTable = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the scalar through DirectCast, which succeeds only when the procedure returns a
    ''' boxed Integer. Any error is rethrown as a new Exception that carries only the message, so
    ''' the original type and stack trace are lost. conn is left open.
    ''' </summary>
    Public Function FnGetMessageQueCount() As Integer
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Try
            strSql = "exec usp_sh_getQueDataCount ''"
            Return DirectCast(ExecuteScalar(conn, CommandType.Text, strSql), Integer)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same pattern as the count: the procedure gets an empty-string argument, errors
    ''' are rethrown with the message only, and conn stays open.
    ''' </summary>
    Public Function FnGetMessageQue() As DataSet
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Try
            strSql = "exec usp_sh_getQueData ''"
            Return ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Updates the queue row whose id is held in intId with the status, out value, failure text,
    ''' sent flag and the blnRetry argument; booleans go as 1 or 0. Returns False on error without
    ''' rethrowing, and conn is left open.
    ''' </summary>
    Public Function fnUpdateMessageQue(ByVal blnRetry As Boolean) As Boolean
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Try
            strSql = "exec usp_sh_updatemsg " & intId & "," & IIf(blnQueStatus, 1, 0) & "," & fnSqlNumber(intQueOut) & ",'" & Replace(strQueFailedMsg, "'", "''") & "'," & IIf(blnQueSent, 1, 0) & "," & IIf(blnRetry, 1, 0)
            ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Inserts one message built from the queue fields inside a transaction and returns CInt of the
    ''' first cell of the first result table. On failure it logs the statement and returns 0. conn
    ''' is left open.
    ''' </summary>
    Public Function FnAddToQue() As Integer
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Dim trans As SqlTransaction = Nothing
        Try
            ' Text values are quoted with single quotes doubled and flags become 1 or 0. The in
            ' time goes as a bare yyyyMMddHHmmss number, while the out time is a fixed constant.
            ' The workstation comes from conn.WorkstationId, not from the Workstation property.
            strSql = "Execute usp_addTomessageQueue '" & Replace(strQueMsg, "'", "''") & "', '" & Replace(strQueTo, "'", "''") & "', " & IIf(blnQueStatus, 1, 0) & ", " & Format(dtQueIn, "yyyyMMddHHmmss") & ", 19000101000000, '" & Replace(strQueFailedMsg, "'", "''") & "', " & intMessageType & ", " & IIf(blnQueSent, 1, 0) & ", " & IIf(blnQueHasAtt, 1, 0) & ", '" & Replace(strQueAttchPath, "'", "''") & "', '" & Replace(strSubject, "'", "''") & "', " & intPriority & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(conn.WorkstationId, "'", "''") & "'," & intRef
            ' The transaction starts only after the command text is built, so if building throws,
            ' trans is still Nothing and the rollback below is skipped.
            trans = conn.BeginTransaction("Que")
            Dim dsQue As DataSet = ExecuteDataset(trans, CommandType.Text, strSql)
            trans.Commit()
            Return CInt(dsQue.Tables(0).Rows(0)(0))
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.FnAddToQue")
            ' Rollback runs only when a transaction exists and still has a connection. After
            ' Commit, Connection is Nothing, so a failure while reading the result is not rolled
            ' back.
            If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then
                trans.Rollback()
            End If
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The intMessageType parameter hides the field of the same name, so the argument, not the
    ''' MessageType property, is sent.
    ''' </summary>
    Public Function FnGetReportForMessage(ByVal StartDate As Date, ByVal EndDate As Date, ByVal blnAllMachine As Boolean, ByVal intMessageType As Integer, ByVal strcrit As String) As DataTable
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Dim strCond As String = ""
        Try
            Dim strMachine As String = ""
            ' When blnAllMachine is False, a workstation filter is appended to strcrit; when it is
            ' True, no filter is added and strMachine stays empty.
            If Not blnAllMachine Then
                strMachine = conn.WorkstationId
            End If
            If strMachine <> "" Then
                strCond = strcrit & " And Que_Workstation = '" & strMachine & "'"
            Else
                strCond = strcrit
            End If
            ' When strcrit is empty, strCond can start with And, and Trim plus Mid(...,4) drops
            ' those three letters. For example, " And Que_Workstation = 'PC1'" becomes "
            ' Que_Workstation = 'PC1'". If strCond is also empty, Mid returns an empty string.
            If strcrit = "" Then
                strCond = Mid(Trim(strCond), 4)
            End If
            ' In both Format patterns only yyyyMMdd reads the date, and the six digits after it
            ' are copied as literal text. The condition is then sent as one quoted string with its
            ' quotes doubled.
            strSql = "exec Usp_getReportForMessage  " & Format(StartDate, "yyyyMMdd000000") & "," & Format(EndDate, "yyyyMMdd246099") & ",'" & Replace(strMachine, "'", "''") & "'," & intMessageType & ",'" & Replace(strCond, "'", "''") & "'"
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' If the query fails, the error is ignored and the empty DataSet created above remains, so
    ''' Nothing is returned.
    ''' </summary>
    Public Function fnGetAccountListForSMSNew() As DataTable
        Dim strQuery As String = ""
        Dim dsAccounts As New DataSet
        ' The connection is opened outside Try, so a connection failure propagates to the caller.
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        strQuery = "Execute usp_GetAccountListForSMS"
        Try
            dsAccounts = ExecuteDataset(conn, CommandType.Text, strQuery)
        Catch ex As Exception
        End Try
        conn.Close()
        If dsAccounts.Tables.Count = 0 Then
            Return Nothing
        End If
        Return dsAccounts.Tables(0)
    End Function

    ''' <summary>
    ''' Turns each account row into up to three contact rows, one for each non-empty mobile number
    ''' column, all sharing the account name. For example, a row with numbers only in CPMobileNo1
    ''' and CPMobileNo3 produces two rows. Every new row starts with Select set to False.
    ''' </summary>
    Public Function fnGetAccountDetailsForSMS() As DataTable
        Dim strQuery As String = ""
        Dim dsAccounts As New DataSet
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        ' The company id comes from intLoggedInCompanyId and is concatenated unquoted.
        strQuery = "Execute usp_GetAccountDetailsForSMS " & intLoggedInCompanyId
        Try
            dsAccounts = ExecuteDataset(conn, CommandType.Text, strQuery)
            ' conn is closed right after the read, but only on the success path; if the query
            ' throws, conn stays open and Nothing is returned.
            conn.Close()
            Dim dtContacts As New DataTable
            dtContacts.Columns.Add("Select", GetType(Boolean))
            dtContacts.Columns.Add("Account Name", GetType(String))
            dtContacts.Columns.Add("Contact Person Name", GetType(String))
            dtContacts.Columns.Add("No", GetType(String))
            Dim drRow1, drRow2, drRow3 As DataRow
            For i As Integer = 0 To dsAccounts.Tables(0).Rows.Count - 1
                With dsAccounts.Tables(0).Rows(i)
                    If .Item("CPMobileNo1") <> "" Then
                        drRow1 = dtContacts.NewRow()
                        ' DataTable column lookup falls back to a case-insensitive match, so
                        ' "select" sets the Select column.
                        drRow1("select") = False
                        drRow1("Contact Person Name") = .Item("ContPerson1")
                        drRow1("Account Name") = .Item("AC Name")
                        drRow1("No") = .Item("CPMobileNo1")
                        dtContacts.Rows.Add(drRow1)
                    End If
                    If .Item("CPMobileNo2") <> "" Then
                        drRow2 = dtContacts.NewRow()
                        drRow2("select") = False
                        drRow2("Contact Person Name") = .Item("ContPerson2")
                        drRow2("Account Name") = .Item("AC Name")
                        drRow2("No") = .Item("CPMobileNo2")
                        dtContacts.Rows.Add(drRow2)
                    End If
                    If .Item("CPMobileNo3") <> "" Then
                        drRow3 = dtContacts.NewRow()
                        drRow3("select") = False
                        drRow3("Contact Person Name") = .Item("ContPerson3")
                        drRow3("Account Name") = .Item("AC Name")
                        drRow3("No") = .Item("CPMobileNo3")
                        dtContacts.Rows.Add(drRow3)
                    End If
                End With
            Next
            Return dtContacts
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns par_value from the first row for the 'SMS' parameter. With no row, Rows(0) throws
    ''' and the error is rethrown with the message only. conn is left open.
    ''' </summary>
    Public Function fnGetSMSLink() As String
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Try
            strSql = "exec usp_getProjectParameter 'SMS'"
            Return CStr(ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows(0)("par_value"))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike fnGetSMSLink, a missing parameter row returns an empty string instead of throwing,
    ''' and conn is closed in Finally. A DBNull par_value makes CStr throw, and that error is
    ''' rethrown.
    ''' </summary>
    Public Function fnGetCessHeCessCutoffDate() As String
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Try
            strSql = "exec usp_getProjectParameter 'CessHeCessCutoffDate'"
            Dim dsParam As DataSet = ExecuteDataset(conn, CommandType.Text, strSql)
            If dsParam.Tables(0).Rows.Count < 1 Then
                Return ""
            End If
            Return CStr(dsParam.Tables(0).Rows(0)("par_value"))
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

End Class
