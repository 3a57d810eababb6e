' Extends clsDataLayer with stored-procedure calls for user checks, opening-balance insurance
' policies with their premium reminders, selective locks and help-path lookup. Each method opens
' the shared connection through fnAttachConnection when it is closed, builds an Execute statement
' as text from fields set earlier through properties, runs it through SqlHelper and closes the
' connection in Finally. Callers must therefore set the matching properties, such as PolicyNo,
' PolicyDate and PolicyReminder, before calling a method. Readers return a DataSet or its first
' table, or Nothing on any exception. Writers other than fnSaveSelectiveLock run inside one
' transaction, log through FnLogDlError, roll back and return False on failure.
Imports System.Data.SqlClient
Imports libDAAB
Partial Public Class clsDataLayer

#Region "Check Is User"

    ''' <summary>
    ''' Unlike the other readers, this returns the whole DataSet from Usp_CheckUserUsed for
    ''' strUserMasterId, so the caller can read every result set the procedure produces. Any
    ''' exception yields Nothing and is not logged.
    ''' </summary>
    Public Function fnCheckUserUsed() As DataSet
        Try
            ' The connection is attached and opened only when it is closed, so an open connection
            ' is reused. The Finally block closes it in every case, so a caller cannot keep the
            ' connection open across calls.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Single quotes inside the id are doubled before it is placed in the quoted literal.
            ' For example, ab'c is sent as 'ab''c'.
            strSql = "Execute Usp_CheckUserUsed  '" & Replace(strUserMasterId, "'", "''") & "' "
            fnCheckUserUsed = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            fnCheckUserUsed = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns Tables(0) of Usp_IsUserPresent for strUserMasterId. If the procedure yields no
    ''' result set, Tables(0) throws and the catch returns Nothing, so Nothing means the call
    ''' failed. A user who is not found does not produce Nothing.
    ''' </summary>
    Public Function fnCheckUserIsPresent() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_IsUserPresent   '" & Replace(strUserMasterId, "'", "''") & "' "
            fnCheckUserIsPresent = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckUserIsPresent = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes user strUserMasterId inside a transaction. On failure, the exception and the SQL
    ''' text being run are passed to FnLogDlError, the transaction is rolled back and the method
    ''' returns False.
    ''' </summary>
    Public Function fnDeleteUser() As Boolean
        Dim objTran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The name given to BeginTransaction is only a label. fnDeleteOpBalInsu uses the same
            ' label.
            objTran = conn.BeginTransaction("UserMaster")

            strSql = "Execute Usp_DeleteUser_Master  '" & Replace(strUserMasterId, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)

            objTran.Commit()
            fnDeleteUser = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteUser")
            fnDeleteUser = False
            ' objTran is still Nothing when attaching, opening or BeginTransaction itself fails,
            ' so in that case the rollback is skipped.
            If objTran IsNot Nothing Then objTran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

#End Region


#Region "Insurance Policy"
    ''' <summary>
    ''' The policy properties only store values in fields. The save, edit and duplicate-check
    ''' methods below read those fields directly when they build their statements.
    ''' </summary>
    Public Property PolicyNo() As String
        Get
            Return strPoNo
        End Get
        Set(ByVal Value As String)
            strPoNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Maturity and DueDate may be left unset. An unset Date equals Nothing (Date.MinValue), and
    ''' the save and edit methods then send 0 in place of a formatted date.
    ''' </summary>
    Public Property Maturity() As Date
        Get
            Return dateMaturity
        End Get
        Set(ByVal Value As Date)
            dateMaturity = Value
        End Set
    End Property

    Public Property PolicyDate() As Date
        Get
            Return datePolicy
        End Get
        Set(ByVal Value As Date)
            datePolicy = Value
        End Set
    End Property

    ''' <summary>
    ''' Balance, Premium and RecdBack are passed through fnSqlNumber when they are written into the
    ''' insert and update statements.
    ''' </summary>
    Public Property Balance() As Double
        Get
            Return dbBal
        End Get
        Set(ByVal Value As Double)
            dbBal = Value
        End Set
    End Property


    Public Property Nominee() As String
        Get
            Return strNominee
        End Get
        Set(ByVal Value As String)
            strNominee = Value
        End Set
    End Property

    Public Property Periodicity() As String
        Get
            Return strPeriodicity
        End Get
        Set(ByVal Value As String)
            strPeriodicity = Value
        End Set
    End Property

    Public Property Premium() As Double
        Get
            Return dlbPremium
        End Get
        Set(ByVal Value As Double)
            dlbPremium = Value
        End Set
    End Property

    Public Property DueDate() As Date
        Get
            Return dateDueDate
        End Get
        Set(ByVal Value As Date)
            dateDueDate = Value
        End Set
    End Property

    Public Property RecdBack() As Double
        Get
            Return dlbRecdBack
        End Get
        Set(ByVal Value As Double)
            dlbRecdBack = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as the last argument of the insert and update procedures, as a quoted integer.
    ''' </summary>
    Public Property ReminderBefore() As Integer
        Get
            Return intreminderbefore
        End Get
        Set(ByVal Value As Integer)
            intreminderbefore = Value
        End Set
    End Property
    ''' <summary>
    ''' Each row must have DueDate and Premium columns. fnSaveOpBalInsurancePol loops over this
    ''' table without a Nothing check, so it must be set before saving, although an empty table is
    ''' fine. fnEditOpBalInsurancePol skips the loop when the table is Nothing.
    ''' </summary>
    Public Property PolicyReminder() As DataTable
        Get
            Return dtpolicyReminder
        End Get
        Set(ByVal Value As DataTable)
            dtpolicyReminder = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs a lookup with no parameters and returns its first table, or Nothing on failure.
    ''' </summary>
    Public Function fnGetPolicyName() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetPolicyName  "
            fnGetPolicyName = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetPolicyName = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table of Usp_GetDetailsOfOpBalInsurancePol for strName and intCompanyId.
    ''' Both values are sent as quoted literals.
    ''' </summary>
    Public Function fnFilldgvForInsurancePol() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetDetailsOfOpBalInsurancePol '" & Replace(strName, "'", "''") & "', '" & intCompanyId & "' "
            fnFilldgvForInsurancePol = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnFilldgvForInsurancePol = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the duplicate check for a new policy. It sends PolicyNo, PolicyDate as eight digits
    ''' (year, month, day, with no separators) and intCompanyId. The caller decides what a returned
    ''' row means.
    ''' </summary>
    Public Function fnCheckDuplicateOpBalInsu() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckDuplicateInsurancePol '" & Replace(strPoNo, "'", "''") & "','" & Format(datePolicy, "yyyyMMdd") & "', '" & intCompanyId & "' "
            fnCheckDuplicateOpBalInsu = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckDuplicateOpBalInsu = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the policy and its reminders in one transaction. The insert returns the new id,
    ''' reminders stored under that id are cleared, and then one reminder is inserted per
    ''' PolicyReminder row. Any failure rolls back all of these steps and returns False.
    ''' </summary>
    Public Function fnSaveOpBalInsurancePol() As Boolean
        Dim objTran As SqlTransaction
        Dim intId As Integer
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            objTran = conn.BeginTransaction("Policy")
            ' When dateMaturity is still Date's default, the string stays "0". Otherwise it
            ' carries the yyyyMMdd digits. DueDate below follows the same rule.
            Dim strMaturity As String = "0"
            If dateMaturity <> Nothing Then strMaturity = Format(dateMaturity, "yyyyMMdd ")

            Dim strDueDate As String = "0"
            If dateDueDate <> Nothing Then strDueDate = Format(dateDueDate, "yyyyMMdd")

            ' Arguments must follow the procedure's parameter order: name, company, policy number,
            ' policy date, maturity, amount, balance, remark, lock flag, user, periodicity,
            ' premium, due date, nominee, RecdBack, ReminderBefore. Text values have their quotes
            ' doubled, amounts go through fnSqlNumber and blnlock becomes 1 or 0.
            strSql = "Execute  Usp_InsertOpening_BalancePol   '" & Replace(strName, "'", "''") & "','" & intCompanyId & "', '" & Replace(strPoNo, "'", "''") & "','" & Format(datePolicy, "yyyyMMdd ") & "','" & strMaturity & "','" & fnSqlNumber(dblAmount) & "',' " & fnSqlNumber(dbBal) & " ','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strPeriodicity, "'", "''") & "','" & fnSqlNumber(dlbPremium) & "','" & strDueDate & "','" & Replace(strNominee, "'", "''") & "', '" & fnSqlNumber(dlbRecdBack) & "', '" & intreminderbefore & "'"
            ' The new id is read from row 0, column 0 of the first result. If the procedure
            ' returns no row, Rows(0) throws, and the catch rolls back the insert.
            intId = SqlHelper.ExecuteDataset(objTran, CommandType.Text, strSql).Tables(0).Rows(0).Item(0)
            ' Clearing reminders under intId before the loop matches the delete-then-insert
            ' sequence used by the edit. The reminders written are then exactly the rows of
            ' PolicyReminder.
            strSql = "Execute  Usp_DeletePolicyReminder " & intId & ""
            SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)
            ' If dtpolicyReminder is Nothing, this line throws. The catch then logs the error and
            ' rolls back the policy insert as well.
            For i As Integer = 0 To dtpolicyReminder.Rows.Count - 1
                With dtpolicyReminder.Rows(i)
                    ' Each reminder row needs a date in DueDate and a numeric Premium. The premium
                    ' is sent unquoted through fnSqlNumber, so it goes as a plain number.
                    strSql = "Execute  Usp_InsertPolicyReminder " & intId & ", '" & Format(.Item("DueDate"), "yyyyMMdd") & "', " & fnSqlNumber(.Item("Premium")) & " "
                    SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)
                End With
            Next
            objTran.Commit()
            fnSaveOpBalInsurancePol = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveOpBalInsurancePol")
            fnSaveOpBalInsurancePol = False
            If objTran IsNot Nothing Then objTran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Works like fnCheckDuplicateOpBalInsu but also sends intId, the id of the record being
    ''' edited.
    ''' </summary>
    Public Function fnCheckDuplicateOpBalInsuInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckDuplicateInsurancePolInEdit '" & intId & "','" & Replace(strPoNo, "'", "''") & "','" & Format(datePolicy, "yyyyMMdd") & "', '" & intCompanyId & "' "
            fnCheckDuplicateOpBalInsuInEdit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckDuplicateOpBalInsuInEdit = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates policy intId and then replaces its reminders. All stored reminders are deleted and
    ''' the rows of PolicyReminder are reinserted, so a row removed from the table is removed from
    ''' the database. If PolicyReminder is Nothing, the policy is left with no reminders.
    ''' </summary>
    Public Function fnEditOpBalInsurancePol() As Boolean
        Dim objTran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            objTran = conn.BeginTransaction("Policy")
            Dim strMaturity As String = "0"
            If dateMaturity <> Nothing Then strMaturity = Format(dateMaturity, "yyyyMMdd ")

            Dim strDueDate As String = "0"
            If dateDueDate <> Nothing Then strDueDate = Format(dateDueDate, "yyyyMMdd")

            ' Uses the same argument order as the insert, except that intId replaces the name and
            ' company at the front.
            strSql = "Execute  Usp_UpdateOpening_BalancePol  '" & intId & "','" & Replace(strPoNo, "'", "''") & "','" & Format(datePolicy, "yyyyMMdd ") & "','" & strMaturity & "','" & fnSqlNumber(dblAmount) & "',' " & fnSqlNumber(dbBal) & " ','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strPeriodicity, "'", "''") & "','" & fnSqlNumber(dlbPremium) & "','" & strDueDate & "','" & Replace(strNominee, "'", "''") & "','" & fnSqlNumber(dlbRecdBack) & "', '" & intreminderbefore & "'"
            SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)

            strSql = "Execute  Usp_DeletePolicyReminder " & intId & ""
            SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)
            If dtpolicyReminder IsNot Nothing Then
                For i As Integer = 0 To dtpolicyReminder.Rows.Count - 1
                    With dtpolicyReminder.Rows(i)
                        strSql = "Execute  Usp_InsertPolicyReminder " & intId & ", '" & Format(.Item("DueDate"), "yyyyMMdd") & "', " & fnSqlNumber(.Item("Premium")) & " "
                        SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)
                    End With
                Next
            End If

            objTran.Commit()
            fnEditOpBalInsurancePol = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditOpBalInsurancePol")
            fnEditOpBalInsurancePol = False
            If objTran IsNot Nothing Then objTran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the policy row and then its reminders in one transaction. If either step fails, both
    ''' are rolled back.
    ''' </summary>
    Public Function fnDeleteOpBalInsu() As Boolean
        Dim objTran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            objTran = conn.BeginTransaction("UserMaster")

            strSql = "Execute Usp_DeleteOpening_BalancePol  '" & intId & "'"
            SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)
            strSql = "Execute  Usp_DeletePolicyReminder " & intId & ""
            SqlHelper.ExecuteNonQuery(objTran, CommandType.Text, strSql)

            objTran.Commit()
            fnDeleteOpBalInsu = True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteOpBalInsu")
            fnDeleteOpBalInsu = False
            If objTran IsNot Nothing Then objTran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs a lookup with no parameters and returns its first table, or Nothing on failure.
    ''' </summary>
    Public Function fnGetPaymentPeriodicity() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetPaymentPeriodicity   "
            fnGetPaymentPeriodicity = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetPaymentPeriodicity = Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "Selective Lock"
    ''' <summary>
    ''' Holds the rows that fnSaveSelectiveLock writes. Each row needs SL_DocId, SL_StartDate,
    ''' SL_EndDate and Lock_Status, and the two dates may be DBNull.
    ''' </summary>
    Public Property SelectiveLockTable() As DataTable
        Get
            Return dtSelectiveLock
        End Get
        Set(ByVal value As DataTable)
            dtSelectiveLock = New DataTable
            dtSelectiveLock = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first table of Usp_GetSelectiveLock for intCompanyId, or Nothing on failure.
    ''' </summary>
    Public Function fnGetSelectiveLock() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetSelectiveLock '" & intCompanyId & "' "
            fnGetSelectiveLock = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnGetSelectiveLock = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends one Usp_UpdateSelectiveLock call per row on the plain connection, with no transaction,
    ''' so rows saved before a failing row stay saved. Each row's outcome overwrites the result, so
    ''' the value returned is that of the last row. With no rows the result stays False.
    ''' </summary>
    Public Function fnSaveSelectiveLock() As Boolean

        ' This local strSql hides the shared field, so the field keeps whatever an earlier method
        ' left in it.
        Dim strSql As String = ""
        Dim intCtr As Integer = 0
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            For intCtr = 0 To dtSelectiveLock.Rows.Count - 1
                ' SL_DocId and intCompanyId are appended unquoted, so they are sent as numbers.
                strSql = "Execute Usp_UpdateSelectiveLock " & dtSelectiveLock.Rows(intCtr).Item("SL_DocId") & ", " & intCompanyId & ", "
                ' A DBNull start date is sent as the bare number 0. A set date is sent as a quoted
                ' yyyyMMdd string. The end date below follows the same rule.
                If IsDBNull(dtSelectiveLock.Rows(intCtr).Item("SL_StartDate")) Then
                    strSql = strSql & "0, "
                Else
                    strSql = strSql & "'" & Format(dtSelectiveLock.Rows(intCtr).Item("SL_StartDate"), "yyyyMMdd") & "',"
                End If
                If IsDBNull(dtSelectiveLock.Rows(intCtr).Item("SL_EndDate")) Then
                    strSql = strSql & "0,"
                Else
                    strSql = strSql & "'" & Format(dtSelectiveLock.Rows(intCtr).Item("SL_EndDate"), "yyyyMMdd") & "',"
                End If

                ' Lock_Status is sent as 1 when it equals True and as 0 otherwise, followed by the
                ' quoted user id as the last argument.
                strSql = strSql & IIf(dtSelectiveLock.Rows(intCtr).Item("Lock_Status") = True, 1, 0) & ", "
                strSql = strSql & "'" & Replace(strUserID, "'", "''") & "'"

                ' The inner Try lets the loop continue after a row fails. The failed row sets the
                ' result to False, but its exception is neither logged nor shown.
                Try

                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                    fnSaveSelectiveLock = True
                Catch ex As Exception
                    fnSaveSelectiveLock = False
                End Try
            Next
        Catch ex As Exception
            ' Only failures outside the per-row execution reach this handler, for example a
            ' failure to open the connection. The message is shown in a box and the result stays
            ' False.
            MsgBox(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends strUserID and intCompanyId to usp_CheckAndAddSelectiveLock and returns its first
    ''' table, or Nothing on failure.
    ''' </summary>
    Public Function fnChecSelectiveLock() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_CheckAndAddSelectiveLock '" & Replace(strUserID, "'", "''") & "'," & intCompanyId & " "
            fnChecSelectiveLock = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnChecSelectiveLock = Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "Help"
    ''' <summary>
    ''' Must be set before fnGetHelpPath, which sends this value to Usp_GetPathForMenuTag.
    ''' </summary>
    Public Property MeneTag() As String
        Get
            Return strMeneTag
        End Get
        Set(ByVal Value As String)
            strMeneTag = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first table of Usp_GetPathForMenuTag for MeneTag, or Nothing on failure.
    ''' </summary>
    Public Function fnGetHelpPath() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetPathForMenuTag '" & Replace(strMeneTag, "'", "''") & "' "
            fnGetHelpPath = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetHelpPath = Nothing
        Finally
            conn.Close()
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Each Shh_ property only reads and writes its own backing field. No method here uses them, so
    ''' they hold values for code elsewhere in the class.
    ''' </summary>
    Public Property Shh_IsOp() As Boolean
        Get
            Return blnShh_IsOp
        End Get
        Set(ByVal Value As Boolean)
            blnShh_IsOp = Value
        End Set
    End Property

    Public Property Shh_TRHTransNo() As String
        Get
            Return strShh_TRHTransNo
        End Get
        Set(ByVal Value As String)
            strShh_TRHTransNo = Value
        End Set
    End Property

    Public Property Shh_ScriptName() As String
        Get
            Return strShh_ScriptName
        End Get
        Set(ByVal Value As String)
            strShh_ScriptName = Value
        End Set
    End Property

    Public Property Shh_OppScriptName() As String
        Get
            Return strShh_OppScriptName
        End Get
        Set(ByVal Value As String)
            strShh_OppScriptName = Value
        End Set
    End Property

    Public Property Shh_OfferType() As String
        Get
            Return strShh_OfferType
        End Get
        Set(ByVal Value As String)
            strShh_OfferType = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the other Date properties, these return Date.MinValue until they are assigned.
    ''' </summary>
    Public Property Shh_Trans() As Date
        Get
            Return dtShh_Trans
        End Get
        Set(ByVal Value As Date)
            dtShh_Trans = Value
        End Set
    End Property

    Public Property Shh_Deal() As Date
        Get
            Return dtShh_Deal
        End Get
        Set(ByVal Value As Date)
            dtShh_Deal = Value
        End Set
    End Property

    Public Property Shh_IssueType() As String
        Get
            Return strShh_IssueType
        End Get
        Set(ByVal Value As String)
            strShh_IssueType = Value
        End Set
    End Property

    Public Property Shh_PS() As String
        Get
            Return strShh_PS
        End Get
        Set(ByVal Value As String)
            strShh_PS = Value
        End Set
    End Property

    Public Property Shh_Qty() As Double
        Get
            Return dblShh_Qty
        End Get
        Set(ByVal Value As Double)
            dblShh_Qty = Value
        End Set
    End Property

    Public Property Shh_Remarks() As String
        Get
            Return strShh_Remarks
        End Get
        Set(ByVal Value As String)
            strShh_Remarks = Value
        End Set
    End Property

    Public Property Shh_Rate() As Double
        Get
            Return dblShh_Rate
        End Get
        Set(ByVal Value As Double)
            dblShh_Rate = Value
        End Set
    End Property

    Public Property Shh_Amount() As Double
        Get
            Return dblShh_Amount
        End Get
        Set(ByVal Value As Double)
            dblShh_Amount = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike Shh_Qty, which is Double, this quantity is an Integer, so it cannot hold fractional
    ''' values.
    ''' </summary>
    Public Property Shh_RefundQty() As Integer
        Get
            Return intShh_RefundQty
        End Get
        Set(ByVal Value As Integer)
            intShh_RefundQty = Value
        End Set
    End Property

    Public Property Shh_RefundAmt() As Double
        Get
            Return dblShh_RefundAmt
        End Get
        Set(ByVal Value As Double)
            dblShh_RefundAmt = Value
        End Set
    End Property

    Public Property Shh_Allotted() As Boolean
        Get
            Return blnShh_Allotted
        End Get
        Set(ByVal Value As Boolean)
            blnShh_Allotted = Value
        End Set
    End Property

    Public Property Shh_RePurchaseDt() As Date
        Get
            Return dtShh_RePurchaseDt
        End Get
        Set(ByVal Value As Date)
            dtShh_RePurchaseDt = Value
        End Set
    End Property

    Public Property Shh_MaturityDt() As Date
        Get
            Return dtShh_MaturityDt
        End Get
        Set(ByVal Value As Date)
            dtShh_MaturityDt = Value
        End Set
    End Property

    Public Property Shh_RefTransNo() As String
        Get
            Return strShh_RefTransNo
        End Get
        Set(ByVal Value As String)
            strShh_RefTransNo = Value
        End Set
    End Property

    Public Property Shh_SettNo() As String
        Get
            Return strShh_SettNo
        End Get
        Set(ByVal Value As String)
            strShh_SettNo = Value
        End Set
    End Property

    Public Property Shh_BrokerName() As String
        Get
            Return strShh_BrokerName
        End Get
        Set(ByVal Value As String)
            strShh_BrokerName = Value
        End Set
    End Property

    Public Property Shh_LyingWith() As String
        Get
            Return strShh_LyingWith
        End Get
        Set(ByVal Value As String)
            strShh_LyingWith = Value
        End Set
    End Property

End Class
