' Builds "Execute" command text for stored procedures from this class's fields and runs it on the
' shared connection through SqlHelper. The report methods hand their text and their own name to
' fnFinalAcsExec. The ledger read methods open conn only when it is closed, return the first table
' of the result, return Nothing on any error, and close conn in Finally. The save and delete
' methods run inside a transaction, log failures with FnLogDlError, roll back and return False.
' Most methods take no arguments, so callers must set fields such as strName, intCompanyId, intId
' and the ledger properties before calling.
Imports libMessages
Imports libDAAB
Imports System.Data.SqlClient
Partial Public Class clsDataLayer
    'Register Company variables

#Region "Register Company"

#End Region

#Region "RPT FINAL ACCOUNTS"

    ''' <summary>
    ''' Sends the company id, the end date and a memo flag. strMemo equal to "1" sends 1, and any
    ''' other value, including Nothing, sends 0.
    ''' </summary>
    Public Function fnGetFinalAcsCapital() As DataSet
        Dim strSql As String
        strSql = "Execute brarevo.Usp_GetReportSourceForStatCapital " & intLoggedCompanyID
        ' Uses the invariant culture, so the month abbreviation in dd-MMM-yyyy does not depend on
        ' the culture of the machine running the code.
        strSql = strSql & ",'" & Me.dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
        strSql = strSql & "," & IIf(Me.strMemo = "1", 1, 0)
        Return fnFinalAcsExec(strSql, "fnGetFinalAcsCapital")
    End Function

    ''' <summary>
    ''' Procedure arguments in order are company id, quoted end date, the ignore-opening-balance
    ''' flag as a bare 1 or 0, the memo flag as a quoted '1' or '0', and the quoted criteria text.
    ''' </summary>
    Public Function fnGetFinalAcsTrialBalance() As DataSet
        Dim strSql As String
        strSql = "Execute brarevo.Usp_MakeCoTrialBalanceForTrialBal " & intLoggedCompanyID
        strSql = strSql & ",'" & Me.dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
        strSql = strSql & "," & IIf(Me.blnIgnoreOpBal = True, 1, 0)
        strSql = strSql & ",'" & IIf(Me.strMemo = "1", "1", "0") & "'"
        ' Doubles single quotes so the criteria stays one string literal. For example, a criteria
        ' of it's is sent as 'it''s'.
        strSql = strSql & ",'" & Replace(Me.strCriteria, "'", "''") & "'"

        Return fnFinalAcsExec(strSql, "fnGetFinalAcsTrialBalance")
    End Function

    ''' <summary>
    ''' Sends the company id, the financial-year start and an optional depreciation account name.
    ''' </summary>
    Public Function fnGetFixedAssetSchedule() As DataSet
        Dim strSql As String
        strSql = "Execute brarevo.Usp_GetFixedAssetSchedule " & intLoggedCompanyID
        ' The "0" format writes the number with no decimal point or group separator. A fractional
        ' value is rounded, so 12.6 is written as 13.
        strSql = strSql & "," & CStr(Me.numFinalAcsFYStart.ToString("0"))
        ' A name that is Nothing and a name that is blank or only spaces both send SQL NULL rather
        ' than a quoted empty string.
        If Me.strFinalAcsDepAcName Is Nothing Then
            strSql = strSql & ",NULL"
        Else
            If Trim(Me.strFinalAcsDepAcName) = "" Then
                strSql = strSql & ",NULL"
            Else
                strSql = strSql & ",'" & Replace(Me.strFinalAcsDepAcName, "'", "''") & "'"
            End If
        End If
        Return fnFinalAcsExec(strSql, "fnGetFixedAssetSchedule")
    End Function

    ''' <summary>
    ''' Builds the same argument list as fnGetFixedAssetSchedule, including the NULL rule for the
    ''' account name, but calls the exceptions procedure.
    ''' </summary>
    Public Function fnGetFinalAcsExceptions() As DataSet
        Dim strSql As String
        strSql = "Execute brarevo.Usp_GetFinalAcsExceptions " & intLoggedCompanyID
        strSql = strSql & "," & CStr(Me.numFinalAcsFYStart.ToString("0"))
        If Me.strFinalAcsDepAcName Is Nothing Then
            strSql = strSql & ",NULL"
        Else
            If Trim(Me.strFinalAcsDepAcName) = "" Then
                strSql = strSql & ",NULL"
            Else
                strSql = strSql & ",'" & Replace(Me.strFinalAcsDepAcName, "'", "''") & "'"
            End If

        End If
        Return fnFinalAcsExec(strSql, "fnGetFinalAcsExceptions")
    End Function

#End Region

#Region " Ledger Objects "

    Public Property AskAgingDtl() As Boolean
        Get
            Return blnAskAgingDtl
        End Get
        Set(ByVal Value As Boolean)
            blnAskAgingDtl = Value
        End Set
    End Property

    Public Property IsGroupChanged() As Boolean
        Get
            Return blnIsGroupChanged
        End Get
        Set(ByVal Value As Boolean)
            blnIsGroupChanged = Value
        End Set
    End Property

    Public Property SysDefine() As Boolean
        Get
            Return blnSysDefine
        End Get
        Set(ByVal Value As Boolean)
            blnSysDefine = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent to the insert procedures through fnSqlNumber by both fnSaveAccount and
    ''' fnSaveAccountInAllPerson.
    ''' </summary>
    Public Property InterestRate() As Double
        Get
            Return decInterestRate
        End Get
        Set(ByVal Value As Double)
            decInterestRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as the quoted opening-balance argument by both save methods.
    ''' </summary>
    Public Property OpBalance() As Double
        Get
            Return decOpBal
        End Get
        Set(ByVal Value As Double)
            decOpBal = Value
        End Set
    End Property

    Public Property InterestDays() As Integer
        Get
            Return intInterestdays
        End Get
        Set(ByVal Value As Integer)
            intInterestdays = Value
        End Set
    End Property

    Public Property Depriciation() As Double
        Get
            Return decDepreciation
        End Get
        Set(ByVal Value As Double)
            decDepreciation = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by both save methods. It is the last argument in fnSaveAccountInAllPerson and follows
    ''' the exemption flag in fnSaveAccount.
    ''' </summary>
    Public Property ac_perc() As Double
        Get
            Return decacperc
        End Get
        Set(ByVal value As Double)
            decacperc = value
        End Set
    End Property

    ''' <summary>
    ''' Backs blnPosting, which both save methods send as an unquoted 1 or 0.
    ''' </summary>
    Public Property PostinToCapital() As Boolean
        Get
            Return blnPosting
        End Get
        Set(ByVal Value As Boolean)

            blnPosting = Value

        End Set
    End Property

    Public Property Hidden() As Boolean
        Get
            Return blnHidden
        End Get
        Set(ByVal Value As Boolean)
            blnHidden = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, fnSaveAccount also writes a bank template mapping for the new account, provided
    ''' BankTempName is not empty.
    ''' </summary>
    Public Property IsBank() As Boolean
        Get
            Return blnIsBank
        End Get
        Set(ByVal Value As Boolean)
            blnIsBank = Value
        End Set
    End Property

    Public Property CapitalAc() As Boolean
        Get
            Return blnCapitalAc
        End Get
        Set(ByVal Value As Boolean)
            blnCapitalAc = Value
        End Set
    End Property

    Public Property InterestType() As String
        Get
            Return strInterestType
        End Get
        Set(ByVal Value As String)
            strInterestType = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to the bank template mapping procedure together with the new account id.
    ''' </summary>
    Public Property BankTempId() As Integer
        Get
            Return intBankTempId
        End Get
        Set(ByVal Value As Integer)
            intBankTempId = Value
        End Set
    End Property

    ''' <summary>
    ''' An empty value, or Nothing, skips the mapping step in fnSaveAccount. Under VB string
    ''' comparison Nothing &lt;&gt; "" is False, so Nothing is treated as empty.
    ''' </summary>
    Public Property BankTempName() As String
        Get
            Return strBankTempName
        End Get
        Set(ByVal Value As String)
            strBankTempName = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent only by fnSaveAccount. fnSaveAccountInAllPerson does not pass a TDS percentage.
    ''' </summary>
    Public Property TDSPerdouble() As Double
        Get
            Return dblTDSPer
        End Get
        Set(ByVal Value As Double)
            dblTDSPer = Value
        End Set
    End Property


#End Region

#Region " Ledger Methods "


    ''' <summary>
    ''' Returns the account details for intCompanyId. Because Finally always closes conn, the next
    ''' call reopens it through fnAttachConnection. Errors are swallowed and return Nothing, so
    ''' callers must test for Nothing rather than catch an exception.
    ''' </summary>
    Public Function fnFillDgvForAccountMaster() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The company id is sent as a quoted literal, for example '5', and SQL Server converts
            ' it to the procedure's parameter type.
            strSql = "Execute Usp_GetDetailsOfAccount '" & intCompanyId & "'"

            fnFillDgvForAccountMaster = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnFillDgvForAccountMaster = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function
    '----------------------NEW code for Ac  Rate----------------'

    Public Function fnFillDgvFoRateHistory() As DataTable
        ' Uses the same open, query, close pattern as fnFillDgvForAccountMaster, here for the rate
        ' history of intCompanyId.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetRateHistory '" & intCompanyId & "'"

            fnFillDgvFoRateHistory = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnFillDgvFoRateHistory = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Uses the same pattern as fnFillDgvForAccountMaster but calls the company-level details
    ''' procedure.
    ''' </summary>
    Public Function fnFillDgvForAccountMasterCompanyVersion() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDetailsOfAccountForCompany '" & intCompanyId & "'"

            fnFillDgvForAccountMasterCompanyVersion = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnFillDgvForAccountMasterCompanyVersion = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike most methods here, the account name comes in as an argument rather than from strName.
    ''' Its quotes are doubled before it is embedded.
    ''' </summary>
    Public Function fnGetAccountDtlforEdit(ByVal strAcName As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDetailsforAccount " & intCompanyId & ",'" & Replace(strAcName, "'", "''") & "'"

            fnGetAccountDtlforEdit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetAccountDtlforEdit = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the account names for intCompanyId, or Nothing on any error.
    ''' </summary>
    Public Function fngetAccountNames() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute   Usp_GetAccountNames '" & intCompanyId & "'"
            fngetAccountNames = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fngetAccountNames = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetGroup() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Replace first turns the numeric company id into text. A number contains no quotes,
            ' so the plain digits are sent.
            strSql = "Execute Usp_GetGroup '" & Replace(intCompanyId, "'", "''") & "'"
            fnGetGroup = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetGroup = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up an account by the name held in strName, so strName must be set before the call.
    ''' </summary>
    Public Function fnGetIdOfAcName() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Get_IdOfAcName '" & Replace(strName, "'", "''") & "','" & Replace(intCompanyId, "'", "''") & "'"
            fnGetIdOfAcName = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetIdOfAcName = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns whatever the duplicate-name procedure selects for strName within intCompanyId. The
    ''' caller decides from the rows whether the name is taken, and gets Nothing on failure.
    ''' </summary>
    Public Function fnCheckduplicateAccount() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckduplicateAccountName '" & Replace(strName, "'", "''") & "', '" & intCompanyId & "'"
            fnCheckduplicateAccount = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateAccount = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the account and, for bank accounts, the template mapping in one transaction, so both
    ''' are committed together or neither is. tran stays Nothing if the failure happens before
    ''' BeginTransaction, which is why the rollback is guarded.
    ''' </summary>
    Public Function fnSaveAccount() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Account")
            ' The arguments are positional, so their order must match the procedure. Flags become
            ' 1 or 0, some quoted and some not, and numbers go through fnSqlNumber.
            strSql = "Execute Usp_InsertAccount_Master  '" & Replace(strName, "'", "''") & "','" & intCompanyId & "','" & IIf(blnSysDefine = True, 1, 0) & "','" _
             & IIf(blnSummaryLedger = True, 1, 0) & "'," & IIf(blnHidden = True, 1, 0) & "," & IIf(blnCapitalAc = True, 1, 0) & "," & IIf(blnPosting = True, 1, 0) & ",'" _
             & fnSqlNumber(decInterestRate) & "',' " & intInterestdays & "','" & fnSqlNumber(decDepreciation) & "','" _
             & Replace(strremark, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" _
             & fnSqlNumber(decOpBal) & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strInterestType, "'", "''") & "'," & fnSqlNumber(dblTDSPer) & ",'"
            strSql = strSql & IIf(blnExempted = True, 1, 0) & "'"
            strSql = strSql & "," & fnSqlNumber(decacperc)
            strSql = strSql & "," & IIf(blnAC_IT_Override = True, 1, 0)
            ' An empty IT head sends SQL NULL. Otherwise the value is sent quoted with its single
            ' quotes doubled.
            strSql = strSql & "," & IIf(strAC_IT_Head = "", "NULL", "'" & Replace(strAC_IT_Head, "'", "''") & "'")
            strSql = strSql & "," & IIf(blnAC_Is_Disallow = True, 1, 0)
            strSql = strSql & "," & IIf(blnAC_Is_Exempt = True, 1, 0)
            ' ExecuteScalar returns the first column of the first row the procedure yields. That
            ' value is stored in intId and used as the account id in the mapping call below.
            intId = SqlHelper.ExecuteScalar(tran, CommandType.Text, strSql)

            If Me.blnIsBank = True Then
                If Me.strBankTempName <> "" Then
                    strSql = "Execute [USP_InsertOrUpdateACBankTemplateMapping] " & Me.intBankTempId & ", '" & Replace(Me.strBankTempName, "'", "''") & "', " & intCompanyId & "," & Me.intId & ",'" & Replace(Me.strName, "'", "''") & "'"
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
                End If
            End If

            ' The commit is reached only when both statements succeeded.
            tran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveAccount")
            fnSaveAccount = False
            ' The rollback undoes the insert if the mapping step failed after it.
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            ' conn is closed after a commit and after a rollback alike.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the empty-ledger procedure for strName in intCompanyId inside a transaction, so a
    ''' failure is rolled back, logged and reported as False.
    ''' </summary>
    Public Function fnDeleteLedger() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            tran = conn.BeginTransaction("Account")

            strSql = "Execute Usp_EmptyLedger '" & Replace(strName, "'", "''") & "'," & intCompanyId

            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)

            tran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteLedger")
            fnDeleteLedger = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the same leading arguments as fnSaveAccount, with intGrpCoId inserted after the
    ''' company id, and ends with decacperc. It sends no TDS, exemption or IT fields, reads no id
    ''' back, and writes no bank mapping.
    ''' </summary>
    Public Function fnSaveAccountInAllPerson() As Boolean
        Dim tran As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Account")
            strSql = "Execute Usp_InsertAccountInAllPerson_Master  '" & Replace(strName, "'", "''") & "','" & intCompanyId & "'," & intGrpCoId & ",'" & IIf(blnSysDefine = True, 1, 0) & "','" _
             & IIf(blnSummaryLedger = True, 1, 0) & "'," & IIf(blnHidden = True, 1, 0) & "," & IIf(blnCapitalAc = True, 1, 0) & "," & IIf(blnPosting = True, 1, 0) & ",'" _
             & fnSqlNumber(decInterestRate) & "',' " & intInterestdays & "','" & fnSqlNumber(decDepreciation) & "','" _
             & Replace(strremark, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" _
             & fnSqlNumber(decOpBal) & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strInterestType, "'", "''") & "'," & fnSqlNumber(decacperc) & ""
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveAccountInAllPerson")
            fnSaveAccountInAllPerson = False
            If tran IsNot Nothing Then tran.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks the lock status of the account whose id is in intId. intId must hold a valid id, for
    ''' example the one fnSaveAccount stores. On error it returns Nothing.
    ''' </summary>
    Public Function fncheckLockstatusForAccount() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckLockStatusForAccount    '" & intId & "' "

            fncheckLockstatusForAccount = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike fnCheckduplicateAccount, this also sends intId, the id of the account being edited,
    ''' along with the name and company.
    ''' </summary>
    Public Function fnCheckduplicateAccountInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckDuplicateAccountInEdit  '" & Replace(strName, "'", "''") & "', '" & intId & "', '" & intCompanyId & "'"
            fnCheckduplicateAccountInEdit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fnCheckduplicateAccountInEdit = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

#End Region

End Class
