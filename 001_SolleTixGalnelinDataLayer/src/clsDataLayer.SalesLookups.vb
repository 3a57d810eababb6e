' Runs the sales lookups and the reminder and reminder-user maintenance for clsDataLayer, one
' stored procedure per method, over the shared conn connection. Callers first set the class
' fields, such as the bill, document, item, account and company values, or the reminder values
' through the Reminder properties. They then call a method, which reads those fields instead of
' taking arguments. Every method opens conn through fnAttachConnection when it is closed, choosing
' the User or Master database, and closes it again in Finally. Failures are caught rather than
' thrown: lookups return Nothing, 0, an empty string or an error text, and most reminder writes
' log through FnLogDlError, roll back and return False.
Imports System.Data.SqlClient
Imports libMessages
Imports libMessages.clsMessages
Imports System.Security
Imports libDAAB
Imports libDAAB.SqlHelper

Partial Public Class clsDataLayer

#Region "Members"
#End Region

#Region "Functions"
    ''' <summary>
    ''' Asks Usp_IsBillNoDuplicate about strBillNo for the logged company and intDocID, also passing
    ''' strTransNo and an empty last argument. It returns the first column of the first row as text,
    ''' and what that text means is decided by the procedure. A caller must tell the error case
    ''' apart by the exact text "Error..", which any exception produces, including a failed open.
    ''' </summary>
    Public Function fnIsDuplicateBill() As String
        Try
            ' The open step runs only when conn is closed, so a caller that left it open keeps
            ' using it, though Finally still closes it at the end.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            ' Numbers are concatenated as they are, and each single quote in the bill and
            ' transaction numbers is doubled so the value stays inside its quoted literal. A bill
            ' number B'12 is sent as 'B''12'.
            strSql = "Execute USP_IsBillNoDuplicate " & intLoggedCompanyID & "," & intDocID & ",'" & Replace(strBillNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',''"
            fnIsDuplicateBill = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnIsDuplicateBill = "Error.."
        Finally
            ' Runs after success and failure alike, so conn ends closed even when it was already
            ' open before the call.
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the rate for strItemName and strACName through Usp_GetRate, sending both as
    ''' parameters, with a Nothing name sent as an empty string.
    ''' </summary>
    Public Function fnGetItemRate() As Double
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim objRate As Object = SqlHelper.ExecuteScalar(conn, CommandType.Text, "Execute Usp_GetRate @ItemName, @ACName", New SqlParameter("@ItemName", If(strItemName, "")), New SqlParameter("@ACName", If(strACName, "")))
            ' No rate row reads as 0, the same as a failure.
            Return If(objRate Is Nothing OrElse IsDBNull(objRate), 0, CDbl(objRate))
        Catch ex As Exception
            Return 0
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table from Usp_getRateOfLastBill for the item, account, date and company.
    ''' It returns Nothing on any exception, so callers must test for Nothing before reading rows.
    ''' </summary>
    Public Function fnGetItemRateOfLastBill() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Date1 goes as a yyyyMMdd number and the company is CompanyId, as the caller sets them.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute Usp_getRateOfLastBill @ItemName, @ACName, @Date, @CompanyID",
                New SqlParameter("@ItemName", If(strItemName, "")), New SqlParameter("@ACName", If(strACName, "")),
                New SqlParameter("@Date", CInt(Format(dtdate, "yyyyMMdd"))), New SqlParameter("@CompanyID", intCompanyId)).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fetches every result table that Usp_GetAllDataSourcesForSales returns for the logged
    ''' company, period and intDocID in one round trip. They are kept in one DataSet, so the caller
    ''' picks each table by index in the order the procedure emits them.
    ''' </summary>
    Public Function fnGetAllSalesComboData() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            strSql = "Execute Usp_GetAllDataSourcesForSales " & intLoggedCompanyID & "," & intLoggedPeriodID & ", " & intDocID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            fnGetAllSalesComboData = ds
        Catch ex As Exception
            ' On failure the caller gets Nothing, not the empty DataSet created above.
            fnGetAllSalesComboData = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first column of the first row from Usp_GetCashHead for the logged company as
    ''' text, or an empty string when anything throws.
    ''' </summary>
    Public Function fngetCashHead() As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            strSql = "Execute Usp_GetCashHead " & intLoggedCompanyID
            fngetCashHead = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fngetCashHead = ""
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses no input fields, since Usp_GetLatestCC runs without arguments. Its scalar result comes
    ''' back as text, or an empty string on failure. strSql here is the class-level field, shared
    ''' with the reminder methods below.
    ''' </summary>
    Public Function fnGetLatestCC() As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetLatestCC "
            fnGetLatestCC = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetLatestCC = ""
        Finally
            conn.Close()
        End Try
    End Function


#Region "Reminder Properties"
    ''' <summary>
    ''' These properties only wrap the class fields that the reminder methods read, so setting them
    ''' is how a caller supplies values for the next save, update, check or delete. OldReminderUser
    ''' and NewReminderUser feed fnUpdateReminderUserAll.
    ''' </summary>
    Public Property OldReminderUser() As String
        Get
            Return strOldReminderUser
        End Get
        Set(ByVal value As String)
            strOldReminderUser = value
        End Set
    End Property

    Public Property NewReminderUser() As String
        Get
            Return strNewReminderUser
        End Get
        Set(ByVal value As String)
            strNewReminderUser = value
        End Set
    End Property

    ''' <summary>
    ''' ReminderUserId is read by fnUpdateReminderUser and fnCheckReminderUserExistInReminder.
    ''' </summary>
    Public Property ReminderUserId() As Integer
        Get
            Return intReminderUserId
        End Get
        Set(ByVal value As Integer)
            intReminderUserId = value
        End Set
    End Property
    Public Property RmDate() As DateTime
        Get
            Return dtpRmDate
        End Get
        Set(ByVal value As DateTime)
            dtpRmDate = value
        End Set
    End Property

    Public Property RmDays() As Integer
        Get
            Return intRMDays
        End Get
        Set(ByVal value As Integer)
            intRMDays = value
        End Set
    End Property
    Public Property RmReminder() As String
        Get
            Return strreminder
        End Get
        Set(ByVal value As String)
            strreminder = value
        End Set
    End Property

    ''' <summary>
    ''' RmId names the reminder for fnUpdateReminder, fnUpdateReminderTime and fnDeleteReminder.
    ''' </summary>
    Public Property RmId() As Integer
        Get
            Return intRmId
        End Get
        Set(ByVal value As Integer)
            intRmId = value
        End Set
    End Property
    Public Property ReminderUser() As String
        Get
            Return strReminderUser
        End Get
        Set(ByVal value As String)
            strReminderUser = value
        End Set
    End Property
    Public Property ReminderRole() As String
        Get
            Return strReminderRole
        End Get
        Set(ByVal value As String)
            strReminderRole = value
        End Set
    End Property

    Public Property RmHours() As Integer
        Get
            Return intRMHours
        End Get
        Set(ByVal value As Integer)
            intRMHours = value
        End Set
    End Property

    Public Property Priority() As String
        Get
            Return strPriority
        End Get
        Set(ByVal value As String)
            strPriority = value
        End Set
    End Property
    Public Property AssignTo() As String
        Get
            Return strAssignTo
        End Get
        Set(ByVal value As String)
            strAssignTo = value
        End Set
    End Property

    Public Property Closed() As String
        Get
            Return blnClosed
        End Get
        Set(ByVal value As String)
            blnClosed = value
        End Set
    End Property
    Public Property ClosedRemark() As String
        Get
            Return strClosedRemark
        End Get
        Set(ByVal value As String)
            strClosedRemark = value
        End Set
    End Property
    ''' <summary>
    ''' ReminderTable supplies the rows fnUpdateReminderFromPopUp writes back, so its column names
    ''' must match the ones that method reads, such as RM_Id, Date, Snooze1 and Closed Remark.
    ''' </summary>
    Public Property ReminderTable() As DataTable
        Get
            Return dtReminder
        End Get
        Set(ByVal value As DataTable)
            dtReminder = value
        End Set
    End Property
    Public Property RmTime() As Integer
        Get
            Return intRMTime
        End Get
        Set(ByVal value As Integer)
            intRMTime = value
        End Set
    End Property
    Public Property UserMobNo() As String
        Get
            Return strUserMobNo
        End Get
        Set(ByVal value As String)
            strUserMobNo = value
        End Set
    End Property

#End Region

#Region "Reminder Functions"
    ''' <summary>
    ''' Inserts strReminderUser with strReminderRole on the Master database inside a transaction. It
    ''' returns True only after the commit; on failure it logs the statement, returns False and
    ''' rolls back.
    ''' </summary>
    Function fnSaveReminderUser() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            ' The transaction starts only after the open, because it needs an open connection. If
            ' the open throws, tran stays Nothing, which is why the rollback in Catch tests it
            ' first.
            tran = conn.BeginTransaction("ReminderUser")
            strSql = "Execute Usp_InsertReminderUser  '" & Replace(strReminderUser, "'", "''") & "','" & Replace(strReminderRole, "'", "''") & "' "
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            fnSaveReminderUser = True
        Catch ex As Exception
            ' strSql is the class-level field, so if the failure comes before it is set, the
            ' logged text is whatever statement ran last.
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveReminderUser")
            fnSaveReminderUser = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as fnSaveReminderUser, with intReminderUserId sent as a third, unquoted
    ''' argument after the name and role.
    ''' </summary>
    Function fnUpdateReminderUser() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("ReminderUser")
            strSql = "Execute Usp_UpdateReminderUser  '" & Replace(strReminderUser, "'", "''") & "','" & Replace(strReminderRole, "'", "''") & "'," & intReminderUserId
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            fnUpdateReminderUser = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnUpdateReminderUser")
            fnUpdateReminderUser = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes the new name first and the old name second to Usp_UpdateReminderUserAll, directly on
    ''' conn, with no transaction and no logging. Any exception just yields False.
    ''' </summary>
    Function fnUpdateReminderUserAll() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute Usp_UpdateReminderUserAll  '" & Replace(strNewReminderUser, "'", "''") & "','" & Replace(strOldReminderUser, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnUpdateReminderUserAll = True
        Catch ex As Exception
            fnUpdateReminderUserAll = False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns True when USPCheckDuplicateReminderUser gives at least one row for strReminderUser,
    ''' and False for an empty table. An exception raised before the commit also gives False, so
    ''' False alone does not prove the name is unused.
    ''' </summary>
    Function fnCheckDuplicateReminderUser() As Boolean
        Dim ds As DataSet
        Dim Dt_Check As DataTable
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("ReminderUser")
            strSql = "Execute USPCheckDuplicateReminderUser  '" & Replace(strReminderUser, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(tran, CommandType.Text, strSql)
            ' The commit comes before the rows are counted, so the answer is read from the DataSet
            ' after the transaction has ended.
            tran.Commit()

            Dt_Check = ds.Tables(0)
            ' When Dt_Check is Nothing, neither branch runs and the function returns its default
            ' value, False.
            If Not Dt_Check Is Nothing Then
                If Dt_Check.Rows.Count > 0 Then
                    fnCheckDuplicateReminderUser = True
                Else : fnCheckDuplicateReminderUser = False

                End If
            End If
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnCheckDuplicateReminderUser")
            fnCheckDuplicateReminderUser = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same row-count test as fnCheckDuplicateReminderUser, but also passes intReminderUserId after
    ''' the quoted user name.
    ''' </summary>
    Function fnCheckReminderUserExistInReminder() As Boolean
        Dim ds As DataSet
        Dim Dt_Check As DataTable
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("ReminderUser")
            strSql = "Execute USPCheckRemindertUserExistInReminder  '" & Replace(strReminderUser, "'", "''") & "'," & intReminderUserId
            ds = SqlHelper.ExecuteDataset(tran, CommandType.Text, strSql)
            tran.Commit()

            Dt_Check = ds.Tables(0)
            If Not Dt_Check Is Nothing Then
                If Dt_Check.Rows.Count > 0 Then
                    fnCheckReminderUserExistInReminder = True
                Else : fnCheckReminderUserExistInReminder = False

                End If
            End If
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnCheckReminderUserExistInReminder")
            fnCheckReminderUserExistInReminder = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same row-count test, but it attaches to the User database instead of Master and passes only
    ''' the user name.
    ''' </summary>
    Function fnCheckReminderUserExistInMaster() As Boolean
        Dim ds As DataSet
        Dim Dt_Check As DataTable
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("ReminderUser")
            strSql = "Execute USPCheckRemindertUserExistInMaster  '" & Replace(strReminderUser, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(tran, CommandType.Text, strSql)
            tran.Commit()

            Dt_Check = ds.Tables(0)
            If Not Dt_Check Is Nothing Then
                If Dt_Check.Rows.Count > 0 Then
                    fnCheckReminderUserExistInMaster = True
                Else : fnCheckReminderUserExistInMaster = False

                End If
            End If
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnCheckReminderUserExistInMaster")
            fnCheckReminderUserExistInMaster = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes by strReminderUser within a transaction on the Master database and returns True only
    ''' after the commit.
    ''' </summary>
    Function fnDeleteReminderUser() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("ReminderUser")
            strSql = "Execute USPDeleteReminderUser '" & Replace(strReminderUser, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            fnDeleteReminderUser = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteReminderUser")
            fnDeleteReminderUser = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    Function fnSaveReminder() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Account")
            strSql = "Execute Usp_InsertReminder  @RmDate,@RmTime,@RmDays,@RmHours,@Reminder,@Priority,@AssignTo,@Closed,@Remark,@ClosedRemark,@UserID "
            Dim prms As SqlParameter() = { _
                New SqlParameter("@RmDate", Format(dtpRmDate, "yyyyMMdd")), _
                New SqlParameter("@RmTime", intRMTime), _
                New SqlParameter("@RmDays", intRMDays), _
                New SqlParameter("@RmHours", intRMHours), _
                New SqlParameter("@Reminder", If(strreminder, String.Empty)), _
                New SqlParameter("@Priority", If(strPriority, String.Empty)), _
                New SqlParameter("@AssignTo", If(strAssignTo, String.Empty)), _
                New SqlParameter("@Closed", blnClosed), _
                New SqlParameter("@Remark", If(strremark, String.Empty)), _
                New SqlParameter("@ClosedRemark", If(strClosedRemark, String.Empty)), _
                New SqlParameter("@UserID", CObj(strUserID))}
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, prms)
            tran.Commit()
            fnSaveReminder = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveReminder")
            fnSaveReminder = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends the same parameters as fnSaveReminder with intRmId placed first. The full set of
    ''' values goes for that reminder, not just the changed ones, so every field must be loaded
    ''' before the call.
    ''' </summary>
    Function fnUpdateReminder() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Account")
            strSql = "Execute Usp_UpdateReminder  @RmId,@RmDate,@RmTime,@RmDays,@RmHours,@Reminder,@Priority,@AssignTo,@Closed,@Remark,@ClosedRemark,@UserID "
            Dim prms As SqlParameter() = { _
                New SqlParameter("@RmId", intRmId), _
                New SqlParameter("@RmDate", Format(dtpRmDate, "yyyyMMdd")), _
                New SqlParameter("@RmTime", intRMTime), _
                New SqlParameter("@RmDays", intRMDays), _
                New SqlParameter("@RmHours", intRMHours), _
                New SqlParameter("@Reminder", If(strreminder, String.Empty)), _
                New SqlParameter("@Priority", If(strPriority, String.Empty)), _
                New SqlParameter("@AssignTo", If(strAssignTo, String.Empty)), _
                New SqlParameter("@Closed", blnClosed), _
                New SqlParameter("@Remark", If(strremark, String.Empty)), _
                New SqlParameter("@ClosedRemark", If(strClosedRemark, String.Empty)), _
                New SqlParameter("@UserID", CObj(strUserID))}
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, prms)
            tran.Commit()
            fnUpdateReminder = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnUpdateReminder")
            fnUpdateReminder = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Writes back each row of dtReminder through Usp_UpdateReminder within one transaction, so one
    ''' failing row also undoes the rows already sent. A Nothing or empty table sends nothing, yet
    ''' still commits and returns True.
    ''' </summary>
    Function fnUpdateReminderFromPopUp() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Account")
            If Not dtReminder Is Nothing AndAlso dtReminder.Rows.Count > 0 Then
                For I As Integer = 0 To dtReminder.Rows.Count - 1
                    Dim prms As SqlParameter()
                    With dtReminder.Rows(I)
                        Dim objHours As Object
                        ' Snooze1 takes priority over Reminder After Hrs whenever its numeric
                        ' value is non-zero. For example, Snooze1 2 with Reminder After Hrs 4
                        ' sends 2 as @RmHours, while Snooze1 0 sends 4.
                        If Val(.Item("Snooze1")) <> 0 Then
                            objHours = .Item("Snooze1")
                        Else
                            objHours = .Item("Reminder After Hrs")
                        End If
                        strSql = "Execute Usp_UpdateReminder  @RmId,@RmDate,@RmTime,@RmDays,@RmHours,@Reminder,@Priority,@AssignTo,@Closed,@Remark,@ClosedRemark,@UserID"
                        ' Most column values go as read from the row. The text columns pass
                        ' through CStr, Priority through ToString, and Date is formatted to
                        ' yyyyMMdd as in fnSaveReminder.
                        prms = New SqlParameter() { _
                            New SqlParameter("@RmId", .Item("RM_Id")), _
                            New SqlParameter("@RmDate", Format(.Item("Date"), "yyyyMMdd")), _
                            New SqlParameter("@RmTime", .Item("RM_Time")), _
                            New SqlParameter("@RmDays", .Item("Reminder Before Days")), _
                            New SqlParameter("@RmHours", objHours), _
                            New SqlParameter("@Reminder", CStr(.Item("Reminder"))), _
                            New SqlParameter("@Priority", .Item("Priority").ToString), _
                            New SqlParameter("@AssignTo", CStr(.Item("Assigned To"))), _
                            New SqlParameter("@Closed", .Item("Closed")), _
                            New SqlParameter("@Remark", CStr(.Item("Remark"))), _
                            New SqlParameter("@ClosedRemark", CStr(.Item("Closed Remark"))), _
                            New SqlParameter("@UserID", CObj(strUserID))}
                    End With
                    ' Every row runs on the same tran, so all statements share the one open
                    ' connection and are committed together after the loop.
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql, prms)
                Next
            End If

            tran.Commit()
            fnUpdateReminderFromPopUp = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnUpdateReminderFromPopUp")
            fnUpdateReminderFromPopUp = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sets the time of reminder intRmId to intRMTime. Both are integers concatenated into the
    ''' statement, so they need no quoting.
    ''' </summary>
    Function fnUpdateReminderTime() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Account")
            strSql = "Execute usp_UpdateReminderTime  " & intRmId & "," & intRMTime
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            fnUpdateReminderTime = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnUpdateReminderTime")
            fnUpdateReminderTime = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes reminder intRmId. The transaction covers only this one statement, and True is
    ''' returned only after its commit.
    ''' </summary>
    Function fnDeleteReminder() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Account")
            strSql = "Execute Usp_DeleteReminder  " & intRmId & " "
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            fnDeleteReminder = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteReminder")
            fnDeleteReminder = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table Usp_GetReminder gives, with no filter taken from the class fields,
    ''' or Nothing on failure. Finally still closes conn after the Return inside Try.
    ''' </summary>
    Function fnGetReminder() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            Dim ds As DataSet
            strSql = "Execute Usp_GetReminder "
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds.Tables(0)
        Catch ex As Exception
            fnGetReminder = Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region


#End Region
End Class
