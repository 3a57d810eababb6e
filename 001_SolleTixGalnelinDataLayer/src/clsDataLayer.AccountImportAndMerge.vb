' Imports account rows from a DataTable, merges one account or item into another, lists unused
' masters, and deletes the entries a caller picked, all on the shared conn of clsDataLayer. Each
' database method opens conn through fnAttachConnection when it is closed and closes it again in
' Finally. Inputs mostly come from instance state set before the call: strACName with ToAccount
' and TableName for merging, AccountList for the delete methods, and the company ids and strUserID
' for imports. The import and the three delete methods run all their statements in one
' SqlTransaction, so a failure undoes every earlier statement.
Imports libDAAB
Imports System.Data.SqlClient
Imports SolleTix.Galnelin.DataLayer.clsDataLayer

Partial Public Class clsDataLayer
    ''' <summary>
    ''' Backing field for AccountList, typed Object so it is used late-bound as an array of strings
    ''' by fnDeleteAccounts, fnDeleteUnUsedScripts and fnDeleteUnUsedShareBroker.
    ''' </summary>
    Private strAcNames As Object

    ''' <summary>
    ''' Saves imported accounts and returns the same table, with the Error column set on rows that
    ''' were not saved. Rows are read in order, and a type 3 row only sets the group used by the
    ''' account rows after it. For example, rows (type 3, Group "Debtors"), (Account "A", AcName
    ''' empty) and (Account "B", AcName "Bee") insert A under Debtors with its address detail, but
    ''' for B only rename its display name to "Bee".
    ''' </summary>
    Public Function fnSaveAccountImport(ByVal dt As DataTable) As DataTable
        Dim strDisplayName As String
        Dim tran As SqlTransaction
        Dim CoGroupId As Integer
        Dim strAdd1 As String
        Dim strAdd2 As String
        ' A null or empty table is returned at once, without opening the connection.
        If dt Is Nothing Then
            Return dt
        Else
            If dt.Rows.Count = 0 Then
                Return dt
            Else
            End If
        End If
        ' The address variables persist across loop iterations, but every account row overwrites
        ' them before they are used.
        strAdd1 = ""
        strAdd2 = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' One transaction covers the whole table. Any exception undoes every insert and
            ' rename, and dt is still returned with every row's Error flag set, as no row was saved.
            tran = conn.BeginTransaction("Account")
            For i As Integer = 0 To dt.Rows.Count - 1
                With dt.Rows(i)
                    ' DBNull values become empty strings here and in the lines below, so the SQL
                    ' further down never sees a DBNull.
                    If CInt(IIf(IsDBNull(.Item("type")), "", .Item("type"))) = 3 Then
                        ' strGroup is an instance field, so an account row that comes before any
                        ' type 3 row uses whatever group the instance already held.
                        strGroup = IIf(IsDBNull(.Item("Group")), "", .Item("Group"))
                        Continue For
                    Else
                        strName = IIf(IsDBNull(.Item("Account")), "", .Item("Account"))
                        strInterestType = IIf(IsDBNull(.Item("AcType")), "", .Item("AcType"))
                        strDisplayName = IIf(IsDBNull(.Item("AcName")), "", .Item("AcName"))
                        strAdd1 = IIf(IsDBNull(.Item("Address1")), "", .Item("Address1"))
                        strAdd2 = IIf(IsDBNull(.Item("Address2")), "", .Item("Address2"))
                    End If
                End With
                ' A real display name means the account is taken as existing, so only its display
                ' name is updated and no insert or duplicate check is done.
                If strDisplayName <> String.Empty And strDisplayName <> "<None>" Then
                    strSql = "exec appowner.Usp_Update_Account_Master_DiaplayName '" & Replace(strDisplayName, "'", "''") & "','" & Replace(strName, "'", "''") & "'," & intCompanyId
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
                Else
                    strSql = "Execute Usp_CheckduplicateAccountName2 '" & Replace(strName, "'", "''") & "', '" & intCompanyId & "'"
                    ' A name that already exists is flagged in the row's Error column and
                    ' skipped, so dt must carry that column.
                    If CInt(SqlHelper.ExecuteScalar(tran, CommandType.Text, strSql)) >= 1 Then
                        dt.Rows(i)("Error") = True
                        Continue For
                    End If
                    ' These class-level fields are reset before each insert so that values left
                    ' from earlier use of the instance are not written into imported accounts.
                    ' blnExempted is not reset, so its current value on the instance is sent.
                    blnSysDefine = False
                    blnSummaryLedger = False
                    blnHidden = False
                    blnCapitalAc = False
                    blnPosting = False
                    decInterestRate = 0
                    intInterestdays = 0
                    decDepreciation = 0
                    decacperc = 0
                    strremark = ""
                    decOpBal = 0
                    blnlock = False
                    dblTDSPer = 0
                    ' Arguments are positional and must match the procedure's parameter order.
                    ' Text values have single quotes doubled, and numbers go through fnSqlNumber.
                    strSql = "Execute Usp_InsertAccount_Master  '" & Replace(strName, "'", "''") & "','" & intCompanyId & "','" & IIf(blnSysDefine, 1, 0) & "','" & IIf(blnSummaryLedger, 1, 0) & "'," & IIf(blnHidden, 1, 0) & "," & IIf(blnCapitalAc, 1, 0) & "," & IIf(blnPosting, 1, 0) & ",'" & fnSqlNumber(decInterestRate) & "',' " & intInterestdays & "','" & fnSqlNumber(decDepreciation) & "','" & Replace(strremark, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & fnSqlNumber(decOpBal) & "'," & IIf(blnlock, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strInterestType, "'", "''") & "'," & fnSqlNumber(dblTDSPer) & " "
                    strSql = strSql & "," & IIf(blnExempted, 1, 0)
                    strSql = strSql & "," & fnSqlNumber(decacperc)
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)

                    ' The company's group id is read on each saved row, inside the same
                    ' transaction, because the detail procedure needs it.
                    strSql = "Select CO_GrpCoId from Company_Master where CO_Id =" & Me.intCompanyId.ToString
                    CoGroupId = Integer.Parse(SqlHelper.ExecuteScalar(tran, CommandType.Text, strSql))

                    ' Only the name and the two address lines carry data; the remaining positional
                    ' arguments are blanks, NULLs or zeros.
                    strSql = "Execute Usp_SaveEdit_AccountDtl  '" & Replace(strName, "'", "''") & "','" & Replace(strAdd1, "'", "''") & "','" & Replace(strAdd2, "'", "''") & "','','','','','','','','',''," & Me.intCompanyId & "," & CoGroupId & ",NULL,'','','','','','','','','',"
                    strSql = strSql & "NULL,'',NULL,'','',0,0,'','','',0,'','','','','',0,'','','','','',''"
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
                End If

            Next
            ' The commit happens only after every row is processed, so duplicates flagged earlier
            ' are saved as flags while the inserts become permanent together.
            tran.Commit()
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveAccountImport")
            If tran IsNot Nothing Then tran.Rollback()
            For Each drFailed As DataRow In dt.Rows
                drFailed.Item("Error") = True
            Next
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Names the master table used by fnMergeAccounts; the value Item_Master selects the item merge
    ''' instead of the account merge.
    ''' </summary>
    Public Property TableName() As String
        Get
            Return strTableName
        End Get
        Set(ByVal Value As String)
            strTableName = Value
        End Set
    End Property

    ''' <summary>
    ''' Name of the account that fnMergeAccounts merges strACName into.
    ''' </summary>
    Public Property ToAccount() As String
        Get
            Return strToAcName
        End Get
        Set(ByVal Value As String)
            strToAcName = Value
        End Set
    End Property

    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrMsg
        End Get
    End Property


    ''' <summary>
    ''' Returns the first result table of the account-details procedure for strACName in the
    ''' logged-in company. Errors are shown in a message box instead of being passed to the caller.
    ''' </summary>
    Public Function fnGetAccountDetails_WithFinalAc() As DataTable
        Dim strSql As String = ""
        Dim dstgetAcDetails As New DataSet
        Try
            strSql = "Execute Usp_GetAccountDetails_WithFinalAc '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dstgetAcDetails = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch e As Exception
            MsgBox(e.Message)
        Finally
            conn.Close()
        End Try
        Return dstgetAcDetails.Tables(0)
    End Function


    ''' <summary>
    ''' Lists ids and names for merging, filtered by strCriteria only, with no company id passed.
    ''' </summary>
    Public Function fnGetMergeAccountsIdName() As DataTable

        Dim strSql As String = ""
        Dim dstAcNames As New DataSet
        Try
            strSql = "Execute usp_GetAccountsIdNameShortName '" & Replace(strCriteria, "'", "''") & "'"
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dstAcNames = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch e As Exception
            MsgBox(e.Message)
        Finally
            conn.Close()
        End Try
        Return dstAcNames.Tables(0)

    End Function

    ''' <summary>
    ''' Merges strACName into ToAccount. When TableName is Item_Master, the item procedure is used
    ''' and it gets only the two names. Otherwise, the account procedure also gets the company and
    ''' table name.
    ''' </summary>
    Public Function fnMergeAccounts() As Boolean
        Try
            Dim strSql As String = ""
            If strTableName <> "Item_Master" Then
                strSql = "Execute Usp_MergeAccounts '" & Replace(strACName, "'", "''") & "', '" & Replace(strToAcName, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strTableName, "'", "''") & "'"
            Else
                strSql = "Execute Usp_MergeItems '" & Replace(strACName, "'", "''") & "', '" & Replace(strToAcName, "'", "''") & "'"
            End If

            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The procedure signals success by returning nothing or blank text; any other text is
            ' kept in StrMsg and the method returns False.
            StrMsg = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            If Trim(StrMsg) = "" Then
                Return True
            Else
                Return False
            End If
        Catch e As Exception
            Return False
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Set this to an array of names before calling a delete method. Each non-empty entry is
    ''' trimmed and loses its first and last character, so " (Cash) " becomes "Cash".
    ''' </summary>
    Public Property AccountList() As Object
        Get
            Return strAcNames
        End Get
        Set(ByVal Value As Object)
            strAcNames = Value
        End Set
    End Property

    ''' <summary>
    ''' The GetUnUsed methods below share one pattern: they open the connection if needed, return
    ''' the first result table, and rethrow any error after Finally closes the connection. Accounts,
    ''' DP, Group and Policy pass intLoggedCompanyID. Scripts, ShareBrokers and Sector pass no
    ''' argument.
    ''' </summary>
    Public Function GetUnUsedAccounts() As DataTable
        Dim dsData As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_GetUnUsedAccountNames " & intLoggedCompanyID)
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
        End Try
        Return dsData.Tables(0)
    End Function

    Public Function GetUnUsedScripts() As DataTable
        Dim dsData As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_GetUnUsedScripts ")
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
        End Try
        Return dsData.Tables(0)
    End Function

    Public Function GetUnUsedShareBrokers() As DataTable
        Dim dsData As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_GetUnUsedShareBrokers ")
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
        End Try
        Return dsData.Tables(0)
    End Function

    Public Function GetUnUsedDP() As DataTable
        Dim dsData As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_GetUnUsedDP " & intLoggedCompanyID)
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
        End Try
        Return dsData.Tables(0)
    End Function

    Public Function GetUnUsedGroup() As DataTable
        Dim dsData As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_GetUnUsedGroup " & intLoggedCompanyID)
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
        End Try
        Return dsData.Tables(0)
    End Function
    Public Function GetUnUsedPolicy() As DataTable
        Dim dsData As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_GetUnUsedPolicy  " & intLoggedCompanyID)
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
        End Try
        Return dsData.Tables(0)
    End Function

    Public Function GetUnUsedSector() As DataTable
        Dim dsData As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, "usp_GetUnUsedSector  ")
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
        End Try
        Return dsData.Tables(0)
    End Function


    ''' <summary>
    ''' Deletes every account named in AccountList for the logged-in company in one transaction. Any
    ''' exception is logged with the last SQL text, undoes all deletes and returns False.
    ''' </summary>
    Public Function fnDeleteAccounts() As Boolean
        Dim blnStatus As Boolean = False
        Dim tran As SqlTransaction
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Random Delete")
            ' The array is read late-bound, so AccountList must hold an indexable value with a
            ' length member.
            For i As Integer = 0 To strAcNames.length - 1
                If strAcNames(i) <> "" Then
                    Dim strData As String = Trim(strAcNames(i))
                    strData = strData.Substring(1, strData.Length - 2)
                    strSql = "Execute usp_CallDeleteAccount '" & Replace(strData, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
                End If
            Next
            tran.Commit()
            blnStatus = True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteAccounts")
            If tran IsNot Nothing Then tran.Rollback()
            blnStatus = False
        Finally
            conn.Close()
        End Try
        Return blnStatus
    End Function

    ''' <summary>
    ''' Deletes the scripts named in AccountList. The procedure's scalar result decides the outcome:
    ''' blank means deleted, and any text stops the loop.
    ''' </summary>
    Public Function fnDeleteUnUsedScripts() As Boolean
        Dim blnStatus As Boolean = False
        Dim tran As SqlTransaction
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strRes As String = ""
            tran = conn.BeginTransaction("Random Delete Script")
            For i As Integer = 0 To strAcNames.length - 1
                If strAcNames(i) <> "" Then
                    Dim strData As String = Trim(strAcNames(i))
                    strData = strData.Substring(1, strData.Length - 2)
                    strSql = "Execute Usp_DeleteUnUsedScript_Master '" & Replace(strData, "'", "''") & "'"
                    strRes = SqlHelper.ExecuteScalar(tran, CommandType.Text, strSql)
                    ' Stopping at the first refusal and then rolling back means one script still
                    ' in use cancels the whole batch, including scripts already deleted in this
                    ' transaction.
                    If strRes <> "" Then
                        Exit For
                    End If
                End If
            Next
            ' A result of Nothing compares equal to "" in Visual Basic, so a procedure that
            ' returns no row counts as success. An empty or all-blank list commits an empty
            ' transaction and returns True.
            If strRes = "" Then
                tran.Commit()
                blnStatus = True
            Else
                tran.Rollback()
                blnStatus = False
            End If

        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteUnUsedScripts")
            If tran IsNot Nothing Then tran.Rollback()
            blnStatus = False
        Finally
            conn.Close()
        End Try
        Return blnStatus
    End Function

    ''' <summary>
    ''' Same flow as fnDeleteUnUsedScripts, applied to share brokers: the first non-blank result
    ''' from the procedure rolls back every delete in the batch and returns False.
    ''' </summary>
    Public Function fnDeleteUnUsedShareBroker() As Boolean
        Dim blnStatus As Boolean = False
        Dim tran As SqlTransaction
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strRes As String = ""
            tran = conn.BeginTransaction("Random Delete Share Broker")

            For i As Integer = 0 To strAcNames.length - 1
                If strAcNames(i) <> "" Then
                    Dim strData As String = Trim(strAcNames(i))
                    strData = strData.Substring(1, strData.Length - 2)
                    strSql = "Execute Usp_DeleteUnUsedBroker_Master '" & Replace(strData, "'", "''") & "'"
                    strRes = SqlHelper.ExecuteScalar(tran, CommandType.Text, strSql)
                    If strRes <> "" Then
                        Exit For
                    End If
                End If
            Next
            If strRes = "" Then
                tran.Commit()
                blnStatus = True
            Else
                tran.Rollback()
                blnStatus = False
            End If
        Catch ex As Exception
            ' Errors are logged with the SQL text of the statement that failed, then everything
            ' done in the transaction is rolled back.
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteUnUsedShareBroker")
            If tran IsNot Nothing Then tran.Rollback()
            blnStatus = False
        Finally
            conn.Close()
        End Try
        Return blnStatus
    End Function


End Class
