' Data access for group, policy, sector and related masters. It batch-deletes the names listed in
' strAcNames, runs lookups that return DataSets or DataTables, and inserts rows at two group
' levels from property values set beforehand. Every method shares the class connection conn: it
' attaches and opens it only when it is closed, and closes it in Finally, so conn is closed on
' return even if the caller had opened it. The insert and read methods take their inputs from
' class fields, so callers must set GroupName, Remarks, the Int16 flags and the IT fields through
' the properties first. Most failures come back as False, Nothing or zero rather than as an
' exception.
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports SolleTix.Galnelin.Common
Imports System.Text.RegularExpressions

Partial Public Class clsDataLayer

#Region "Variables of clsDataLayer class"

    'Group master
    'Added on 01.12.2005
    'Final Account master

#End Region

#Region "Properties of clsDataLayer class"
    ''' <summary>
    ''' Deletes every name in strAcNames inside one transaction. It returns True only if every call
    ''' came back with an empty result and the commit ran. Otherwise the whole batch is rolled back,
    ''' so a failure on the third name also undoes the first two.
    ''' </summary>
    Public Function fnDeleteUnUsedDP() As Boolean
        Dim trnDeleteUnusedDp As SqlTransaction
        Dim strSql As String
        strSql = ""
        Dim blnResult As Boolean
        blnResult = False
        Try

            ' Attaches and opens the connection only when it is closed, so an already open
            ' connection is reused. The Finally block still closes it either way.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strErrorString As String
            strErrorString = ""

            ' The transaction is not assigned until this point, so an exception raised earlier
            ' reaches the Catch with it still Nothing. That is why the rollback there is guarded.
            trnDeleteUnusedDp = conn.BeginTransaction("Random Delete Dp Name")

            ' With an empty strAcNames the loop does nothing, the error string stays empty, and
            ' the method commits an empty transaction and returns True.
            For j As Integer = 0 To strAcNames.length - 1
                ' Empty entries are skipped rather than sent to the procedure, so gaps in the
                ' array do no harm.
                If strAcNames(j) <> "" Then
                    Dim strActualName As String
                    strActualName = Trim(strAcNames(j))

                    ' Drops the first and last characters, one on each side, after trimming. For
                    ' example, "'Cash'" becomes "Cash". Every non-empty entry must be at least two
                    ' characters long after trimming; a single-character entry raises an
                    ' exception, which the Catch turns into a rollback and a False result.
                    strActualName = strActualName.Substring(1, strActualName.Length - 2)
                    strSql = "Execute Usp_DeleteUnUsedDP_Master" & " @Name"
                    ' The procedure's scalar is treated as an error message. Under Visual Basic
                    ' string comparison a Nothing result equals "", so a procedure that returns no
                    ' row counts as success.
                    strErrorString = ExecuteScalar(trnDeleteUnusedDp, CommandType.Text, strSql, New SqlParameter("@Name", strActualName))

                    ' Stops at the first error so no later names are attempted. The text is left
                    ' in strErrorString, which decides the rollback below.
                    If strErrorString <> "" Then
                        Exit For
                    End If

                End If
            Next
            ' Commits only when the loop finished without an error string. That covers both the
            ' case where every name was processed and the case where none was present.
            If strErrorString = "" Then
                trnDeleteUnusedDp.Commit()
                blnResult = True
            Else
                trnDeleteUnusedDp.Rollback()
                blnResult = False
            End If
        Catch ex As Exception
            ' Logs the statement last built, so the log shows the procedure call that was running
            ' when the exception occurred.
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteUnUsedDP")
            If Not trnDeleteUnusedDp Is Nothing Then
                trnDeleteUnusedDp.Rollback()
            End If
            blnResult = False
        Finally
            ' Runs on success, failure and exception alike, which is why callers never get the
            ' connection back open.
            conn.Close()
        End Try

        Return blnResult
    End Function
    ''' <summary>
    ''' Same batch pattern as fnDeleteUnUsedDP, but each call also passes the logged-in company so
    ''' the procedure deletes only within that company.
    ''' </summary>
    Public Function fnDeleteUnUsedGroup() As Boolean
        Dim trnDeleteUnusedGroup As SqlTransaction
        Dim strSql As String
        strSql = ""
        Dim blnResult As Boolean
        blnResult = False
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strErrorString As String
            strErrorString = ""

            trnDeleteUnusedGroup = conn.BeginTransaction("Random Delete Group Master")

            For j As Integer = 0 To strAcNames.length - 1
                If strAcNames(j) <> "" Then
                    Dim strActualName As String
                    strActualName = Trim(strAcNames(j))

                    strActualName = strActualName.Substring(1, strActualName.Length - 2)
                    ' The company ID is joined into the statement as the second positional
                    ' argument. The name goes through the @Name parameter, so its quotes and other
                    ' characters are not parsed as SQL.
                    strSql = "Execute Usp_DeleteUnUsedGroup_Master" & " @Name," & intLoggedCompanyID & " "
                    strErrorString = ExecuteScalar(trnDeleteUnusedGroup, CommandType.Text, strSql, New SqlParameter("@Name", strActualName))

                    ' The first non-empty result ends the loop, and the rollback below undoes the
                    ' deletions already made.
                    If strErrorString <> "" Then
                        Exit For
                    End If

                End If
            Next
            If strErrorString = "" Then
                trnDeleteUnusedGroup.Commit()
                blnResult = True
            Else
                trnDeleteUnusedGroup.Rollback()
                blnResult = False
            End If
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteUnUsedGroup")
            If Not trnDeleteUnusedGroup Is Nothing Then
                trnDeleteUnusedGroup.Rollback()
            End If
            blnResult = False
        Finally
            conn.Close()
        End Try

        Return blnResult
    End Function
    'Function to Delete Unused Policy
    Public Function fnDeleteUnUsedPolicy() As Boolean
        Dim trnDeleteUnusedPolicy As SqlTransaction
        Dim strSql As String
        strSql = ""
        Dim blnResult As Boolean
        blnResult = False
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strErrorString As String
            strErrorString = ""

            ' Same batch pattern as fnDeleteUnUsedDP against the policy procedure. Only the name
            ' is passed, with no company argument.
            trnDeleteUnusedPolicy = conn.BeginTransaction("Random Delete Policy Master")

            For j As Integer = 0 To strAcNames.length - 1
                If strAcNames(j) <> "" Then
                    Dim strActualName As String
                    strActualName = Trim(strAcNames(j))

                    ' Each non-empty entry loses one character from each end, for example "'Gold'"
                    ' becomes "Gold". The same two-character minimum applies.
                    strActualName = strActualName.Substring(1, strActualName.Length - 2)
                    strSql = "Execute Usp_DeleteUnUsedPolicy_Master" & " @Name"
                    strErrorString = ExecuteScalar(trnDeleteUnusedPolicy, CommandType.Text, strSql, New SqlParameter("@Name", strActualName))

                    If strErrorString <> "" Then
                        Exit For
                    End If

                End If
            Next
            ' All names are committed together or none are.
            If strErrorString = "" Then
                trnDeleteUnusedPolicy.Commit()
                blnResult = True
            Else
                trnDeleteUnusedPolicy.Rollback()
                blnResult = False
            End If
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteUnUsedPolicy")
            If Not trnDeleteUnusedPolicy Is Nothing Then
                trnDeleteUnusedPolicy.Rollback()
            End If
            blnResult = False
        Finally
            conn.Close()
        End Try

        Return blnResult
    End Function

    'Function to Delete Unused Sector
    Public Function fnDeleteUnUsedSector() As Boolean
        Dim trnDeleteUnusedSector As SqlTransaction
        Dim strSql As String
        strSql = ""
        Dim blnResult As Boolean
        blnResult = False
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strErrorString As String
            strErrorString = ""

            ' Same batch pattern as fnDeleteUnUsedDP against the sector procedure, with one
            ' transaction for the whole list.
            trnDeleteUnusedSector = conn.BeginTransaction("Random Delete Sector Master")

            For j As Integer = 0 To strAcNames.length - 1
                If strAcNames(j) <> "" Then
                    Dim strActualName As String
                    strActualName = Trim(strAcNames(j))

                    strActualName = strActualName.Substring(1, strActualName.Length - 2)
                    strSql = "Execute Usp_DeleteUnUsedSector_Master" & " @Name"
                    ' Any non-empty text returned by the procedure is read as a failure and stops
                    ' the loop.
                    strErrorString = ExecuteScalar(trnDeleteUnusedSector, CommandType.Text, strSql, New SqlParameter("@Name", strActualName))

                    If strErrorString <> "" Then
                        Exit For
                    End If

                End If
            Next
            If strErrorString = "" Then
                trnDeleteUnusedSector.Commit()
                blnResult = True
            Else
                trnDeleteUnusedSector.Rollback()
                blnResult = False
            End If
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteUnUsedSector")
            If Not trnDeleteUnusedSector Is Nothing Then
                trnDeleteUnusedSector.Rollback()
            End If
            blnResult = False
        Finally
            conn.Close()
        End Try

        Return blnResult
    End Function
    'This function is used to get the party heads like sundry debtors upto two levels of hierarchy
    Public Function fnGetPartyHeadForaccount_Dtl() As DataTable
        ' Returns the first table of the procedure's result for the logged-in company. It returns
        ' Nothing on any failure, including a result with no tables, and nothing is logged.
        Dim strSql As String
        strSql = ""
        Dim ds As New DataSet
        Dim dtResult As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The company ID is the only argument, joined into the statement text.
            strSql = "Execute Usp_GetPartyHdforAccount_Dtl" & " " & intLoggedCompanyID & ""
            ds = ExecuteDataset(conn, CommandType.Text, strSql)
            dtResult = ds.Tables(0)
        Catch ex As Exception
            dtResult = Nothing
        Finally
            conn.Close()
        End Try
        Return dtResult
    End Function
    ''' <summary>
    ''' Returns the first table from the accounts procedure, scoped by the logged-in company and
    ''' period.
    ''' </summary>
    Public Function fnGetAccountsName() As DataTable
        Dim strSql As String
        strSql = ""
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetAccountsName" & " " & intLoggedCompanyID & ", " & intLoggedPeriodID & ""
            ds = ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            ' Clearing ds here makes the check after the Try return Nothing instead of reading a
            ' table from a failed call.
            ds = Nothing
        Finally
            conn.Close()
        End Try
        If ds Is Nothing Then
            Return Nothing
        End If
        Return ds.Tables(0)
    End Function
    '=================Below added on 01.12.2005==================

    Public Function fnGetAllCombosData() As DataSet
        Dim strSql As String
        strSql = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetAllCombosDataForAcDtl "

            ' Returning from inside Try still runs the Finally block, so the connection is closed
            ' after the DataSet is filled.
            Return ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' The properties in this region are plain wrappers over class fields. The insert and read
    ''' methods below read those fields directly, so the values set here persist between calls until
    ''' changed.
    ''' </summary>
    Public Property OrgName() As String
        Get
            Return strOrgName
        End Get
        Set(ByVal Value As String)
            strOrgName = Value
        End Set
    End Property
    Public Property OrderNo() As Integer
        Get
            Return intOrderNo
        End Get
        Set(ByVal Value As Integer)
            intOrderNo = Value
        End Set
    End Property
    ''' <summary>
    ''' The insert methods read this flag and the other Int16 flags as -1 for yes. Exactly -1 is
    ''' sent as 1 and any other value as 0, so for example a value of 1 is stored as 0.
    ''' </summary>
    Public Property IsScheduled() As Int16
        Get
            Return intScheduled
        End Get
        Set(ByVal Value As Int16)
            intScheduled = Value
        End Set
    End Property
    Public Property IsSnapShot() As Int16
        Get
            Return intSnapShot
        End Get
        Set(ByVal Value As Int16)
            intSnapShot = Value
        End Set
    End Property
    Public Property AskContactDetails() As Int16
        Get
            Return intContDtl
        End Get
        Set(ByVal Value As Int16)
            intContDtl = Value
        End Set
    End Property
    Public Property AskTaxDetails() As Int16
        Get
            Return intTaxDtl
        End Get
        Set(ByVal Value As Int16)
            intTaxDtl = Value
        End Set
    End Property
    Public Property AskAgingDetails() As Int16
        Get
            Return intAgDtl
        End Get
        Set(ByVal Value As Int16)
            intAgDtl = Value
        End Set
    End Property
    Public Property AskFlatDetails() As Int16
        Get
            Return intFlatDtl
        End Get
        Set(ByVal Value As Int16)
            intFlatDtl = Value
        End Set
    End Property
    ''' <summary>
    ''' An empty string here is sent to the level-one insert as a database null rather than an empty
    ''' value. IT_Schedule and Disallow_Section behave the same way.
    ''' </summary>
    Public Property IT_Head() As String
        Get
            Return strIT_Head
        End Get
        Set(ByVal Value As String)
            strIT_Head = Value
        End Set
    End Property
    Public Property IT_Schedule() As String
        Get
            Return strIT_Schedule
        End Get
        Set(ByVal Value As String)
            strIT_Schedule = Value
        End Set
    End Property
    Public Property Is_Disallow() As Boolean
        Get
            Return blnIs_Disallow
        End Get
        Set(ByVal Value As Boolean)
            blnIs_Disallow = Value
        End Set
    End Property
    Public Property Disallow_Section() As String
        Get
            Return strDisallow_Section
        End Get
        Set(ByVal Value As String)
            strDisallow_Section = Value
        End Set
    End Property
    Public Property AC_IT_Override() As Boolean
        Get
            Return blnAC_IT_Override
        End Get
        Set(ByVal Value As Boolean)
            blnAC_IT_Override = Value
        End Set
    End Property
    Public Property AC_IT_Head() As String
        Get
            Return strAC_IT_Head
        End Get
        Set(ByVal Value As String)
            strAC_IT_Head = Value
        End Set
    End Property
    Public Property AC_Is_Disallow() As Boolean
        Get
            Return blnAC_Is_Disallow
        End Get
        Set(ByVal Value As Boolean)
            blnAC_Is_Disallow = Value
        End Set
    End Property
    Public Property AC_Is_Exempt() As Boolean
        Get
            Return blnAC_Is_Exempt
        End Get
        Set(ByVal Value As Boolean)
            blnAC_Is_Exempt = Value
        End Set
    End Property
    Public Property GroupName() As String
        Get
            Return strGroupName
        End Get
        Set(ByVal Value As String)
            strGroupName = Value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(ByVal Value As String)
            strRemarks = Value
        End Set
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Runs the groups procedure for the logged-in company and returns its full DataSet, or Nothing
    ''' on failure. It writes the class-level strSql, not a local variable, so the last statement
    ''' stays visible to other members.
    ''' </summary>
    Public Function fnRetrieveAllDetails() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "UspGroups " & CStr(intLoggedCompanyID)
            ds = ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Function fnRetrieveDetailsOfLevelOne() As DataTable
        ' The initial empty table is replaced by the query result and becomes Nothing on failure,
        ' so callers must test for Nothing rather than for an empty table.
        Dim dtResult As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Reads the level-one rows for the current GroupName and company through the
            ' class-level strSql.
            strSql = "Usp_SelectGroupDetailLevel1 " & "@GroupName" & "," & intLoggedCompanyID
            ds = ExecuteDataset(conn, CommandType.Text, strSql, New SqlParameter("@GroupName", If(strGroupName, "")))
            dtResult = ds.Tables(0)
        Catch ex As Exception
            dtResult = Nothing
        Finally
            conn.Close()
        End Try
        Return dtResult
    End Function

    Public Function fnRetrieveDetailsOfLevelTwo() As DataTable
        Dim dtResult As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Same as the level-one read but calls the level-two procedure, again filtered by
            ' GroupName and company.
            strSql = "Usp_SelectGroupDetailLevel2 " & "@GroupName" & "," & intLoggedCompanyID
            ds = ExecuteDataset(conn, CommandType.Text, strSql, New SqlParameter("@GroupName", If(strGroupName, "")))
            dtResult = ds.Tables(0)
        Catch ex As Exception
            dtResult = Nothing
        Finally
            conn.Close()
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' Returns the group types for the logged-in company.
    ''' </summary>
    Public Function fnGetGroupTypes() As DataSet
        Dim strSql As String
        Dim ds As New DataSet
        strSql = ""


        Try
            'User defined function to open connection to database.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute UspGetGroupTypes " & intLoggedCompanyID

            ' On failure the error is shown in a message box and the method returns the empty
            ' DataSet created above, not Nothing. Callers should therefore check the table count.
            ds = ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            'error
            MsgBox(ex.Message)
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Inserts one level-one group row built from the class fields. It returns True once the
    ''' statement runs and False on any exception, without logging.
    ''' </summary>
    Public Function fnInsertDataInLevel1() As Boolean
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Arguments are positional, so this order must match the procedure's parameter list:
            ' name, type, remarks, order number, group name, the scheduled and contact flags, lock
            ' status, user, snapshot flag, company, group company, aging flag, IT head, IT
            ' schedule, disallow flag and disallow section.
            strSql = "Execute UspInsertInGroupMasterLevel1 " & "@Name, "
            strSql = strSql & "@Type, "
            strSql = strSql & "@Remarks, "
            strSql = strSql & CStr(intOrderNo) & ", "
            strSql = strSql & "@GroupName, "
            ' The flags become 1 only for -1. For example, IsScheduled = -1 and AskContactDetails
            ' = 0 produce "1, 0, " here.
            strSql = strSql & IIf(intScheduled = -1, 1, 0) & ", " & IIf(intContDtl = -1, 1, 0) & ", "
            strSql = strSql & IIf(blnLock_Status = True, 1, 0) & ", @UserID"
            strSql = strSql & "," & IIf(intSnapShot = -1, 1, 0) & "," & intLoggedCompanyID & "," & intGrpCoId
            strSql = strSql & "," & IIf(intAgDtl = -1, 1, 0)
            strSql = strSql & ",@ITHead"
            strSql = strSql & ",@ITSchedule"
            strSql = strSql & "," & IIf(blnIs_Disallow = True, 1, 0)
            strSql = strSql & ",@DisallowSection"

            ' Text values go in as parameters; numbers and flags are joined into the statement
            ' text. Nothing strings become empty strings, while empty IT fields become database
            ' nulls.
            Dim sqlParams() As SqlParameter = { _
                New SqlParameter("@Name", If(strName, "")), _
                New SqlParameter("@Type", If(strType, "")), _
                New SqlParameter("@Remarks", If(strRemarks, "")), _
                New SqlParameter("@GroupName", If(strGroupName, "")), _
                New SqlParameter("@UserID", If(strUserID, "")), _
                New SqlParameter("@ITHead", IIf(strIT_Head = "", DBNull.Value, strIT_Head)), _
                New SqlParameter("@ITSchedule", IIf(strIT_Schedule = "", DBNull.Value, strIT_Schedule)), _
                New SqlParameter("@DisallowSection", IIf(strDisallow_Section = "", DBNull.Value, strDisallow_Section))}

            ExecuteNonQuery(conn, CommandType.Text, strSql, sqlParams)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function


    'Below function is used to insert the data in accountmaster 
    Public Function fnInsertDataInLevel2() As Boolean
        ' Inserts one level-two row under GroupName. It returns True or False the same way as the
        ' level-one insert, with fewer arguments: name, group name, remarks, order number, lock
        ' status, user, company and group company.
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute UspInsertInGroupMasterLevel2 " & "@Name"
            strSql = strSql & "," & "@GroupName"
            strSql = strSql & ", @Remarks, " & CStr(intOrderNo) & ", "
            strSql = strSql & IIf(blnLock_Status = True, 1, 0) & ", @UserID"
            ' The company and group company IDs are converted to text and appended as the last two
            ' positional arguments.
            strSql = strSql & "," & CStr(intLoggedCompanyID) & "," & CStr(intGrpCoId)

            Dim sqlParams() As SqlParameter = { _
                New SqlParameter("@Name", If(strName, "")), _
                New SqlParameter("@GroupName", strGroupName), _
                New SqlParameter("@Remarks", If(strRemarks, "")), _
                New SqlParameter("@UserID", If(strUserID, ""))}

            ExecuteNonQuery(conn, CommandType.Text, strSql, sqlParams)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function


    '8-6-2005-1:55--Function to get the New order no.
    Public Function fnGetOrderNoforGroupMaster() As Integer
        ' Asks the order-number procedure for the next display order in the group master, filtered
        ' to the logged-in company.
        Dim strSql As String
        strSql = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The filter is passed as a literal string such as " GP_CoId=5", with the leading
            ' space inside the quotes, and the procedure applies it.
            strSql = "Execute  Usp_GenerateOrderNo" & " 'Group_Master', 'GP_DisplayOrder',' GP_CoId=" & intLoggedCompanyID & "'"
            ' CInt turns a Nothing result into 0. A database null raises an exception, which the
            ' Catch logs, and 0 is returned. So 0 means either no result or a failure.
            Return CInt(ExecuteScalar(conn, CommandType.Text, strSql))
        Catch ex As Exception
            'error
            FnLogDlError(ex, strSql, "clsDataLayer.fnGetOrderNoforGroupMaster")
            Return 0
        Finally
            conn.Close()
        End Try
    End Function

    '8-6-2006-1:55--Function to get the New order no. for final account master
    Public Function fnGetOrderNoforFAMaster() As Integer
        ' Same as the group master version, but for the final account master's display order and
        ' company column.
        Dim strSql As String
        strSql = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_GenerateOrderNo" & " 'FinalAccount_Master', 'FA_DisplayOrder',' Fa_CoId=" & intLoggedCompanyID & "'"
            ' As above, a 0 return is ambiguous between no result and a logged failure.
            Return CInt(ExecuteScalar(conn, CommandType.Text, strSql))
        Catch ex As Exception
            'error
            FnLogDlError(ex, strSql, "clsDataLayer.fnGetOrderNoforFAMaster")
            Return 0
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetITHeadScheduleData() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            'Table 0: IT Head
            'Table 1: IT Schedule
            Dim strQuery As String = _
            "SELECT IT_Head_Code, IT_Head_Name " + _
            "FROM brarevo.IT_Head_Master " + _
            "WHERE Is_Active=1 " + _
            "ORDER BY Display_Order;" + _
            "SELECT IT_Schedule_Code, IT_Schedule_Name, IT_Head_Code " + _
            "FROM brarevo.IT_Schedule_Master " + _
            "WHERE Is_Active=1 " + _
            "ORDER BY IT_Head_Code, Display_Order"
            ' Both SELECT statements run in one batch, so the DataSet holds two tables. The
            ' schedule table is ordered by head code first, which keeps each head's schedules
            ' together for filtering by the selected head.
            ds = ExecuteDataset(Me.conn, CommandType.Text, strQuery)
        Catch ex As Exception
            ds = Nothing
        Finally
            ' Closed here like every other method. Callers get a disconnected DataSet, or Nothing
            ' if the query failed.
            conn.Close()
        End Try
        Return ds
    End Function
#End Region

End Class
