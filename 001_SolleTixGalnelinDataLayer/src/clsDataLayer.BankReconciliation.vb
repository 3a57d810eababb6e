Imports System.Data.SqlClient
Imports System.Boolean
Imports System.DateTime
Imports System.Double
Imports libDAAB

Partial Public Class clsDataLayer
    ''' <summary>
    ''' Imports the opening balances held in dt: every row's debit and credit goes to its named
    ''' account, then one balancing entry goes to the company's Capital account so that total debits
    ''' equal total credits. All of this runs in one transaction. It returns dt on success and
    ''' Nothing on any failure, after logging the error and rolling back.
    ''' </summary>
    Public Function fnSaveOpBalanceImport(ByVal dt As DataTable) As DataTable
        Dim trans As SqlTransaction
        ' A Nothing or empty table is returned unchanged before any connection is opened, so no
        ' reset and no balancing entry is written.
        If dt Is Nothing Then
            Return dt
        ElseIf dt.Rows.Count = 0 Then
            Return dt
        End If
        ' decCr and decDr hold the current row's amounts, and CrTotal and DrTotal build up the
        ' totals over all rows. Decimal keeps the sums free of binary rounding, so a net of
        ' exactly zero is detected reliably.
        Dim decCr, decDr As Decimal
        Dim CrTotal, DrTotal, GrandTotal, CapCr, CapDr As Decimal
        Try
            ' This method, like every method here that opens its own connection, opens conn only
            ' when it is closed. The Finally block then closes it whatever the outcome, so each
            ' call leaves the shared connection closed.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            CrTotal = 0
            DrTotal = 0

            ' The reset, each account update and the Capital entry are all passed this
            ' transaction. They commit together or roll back together, so a failed import never
            ' leaves some accounts changed and others not.
            trans = conn.BeginTransaction("Balance")
            If dt.Rows.Count > 0 Then
                ' The reset runs once, before any row is written, and uses only the logged-in
                ' company ID.
                strSql = "Execute Usp_ResetBalance " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
            End If
            For i As Integer = 0 To dt.Rows.Count - 1
                With dt.Rows(i)
                    ' Null cells become an empty account name or a zero amount, so a blank debit
                    ' or credit adds nothing to the totals. strName and strSql are class fields,
                    ' and each row overwrites them.
                    strName = IIf(IsDBNull(.Item("DBAccount")), "", .Item("DBAccount"))
                    decCr = IIf(IsDBNull(.Item("credit")), 0, .Item("credit"))
                    decDr = IIf(IsDBNull(.Item("debit")), 0, .Item("debit"))
                    CrTotal = CrTotal + decCr
                    DrTotal = DrTotal + decDr
                End With
                ' Single quotes in the account name and user ID are doubled so that each value
                ' stays inside its quoted literal. The procedure receives the name, company,
                ' credit, debit and user, in that order.
                strSql = "Execute Usp_UpdateOpening_BalanceAc '" & Replace(strName, "'", "''") & "', " & intLoggedCompanyID & "," & fnSqlNumber(decCr) & ", " & fnSqlNumber(decDr) & ",'" & Replace(strUserID, "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
            Next


            If dt.Rows.Count > 0 Then
                Dim CapAcc As String = ""
                ' The net is reduced to a one-sided amount. For example, credits of 500 and debits
                ' of 300 give GrandTotal 200, so CrTotal becomes 200 and DrTotal becomes 0.
                ' Credits of 300 and debits of 500 give -200, so DrTotal becomes 200. A net of
                ' zero sets both to 0.
                GrandTotal = CrTotal - DrTotal

                If GrandTotal > 0 Then
                    CrTotal = GrandTotal
                    DrTotal = 0
                ElseIf GrandTotal < 0 Then
                    CrTotal = 0
                    DrTotal = GrandTotal * -1
                Else
                    CrTotal = 0
                    DrTotal = 0
                End If

                strSql = "Execute Usp_GetCapitalAcName " & intLoggedCompanyID
                ' This looks up the name of the account flagged as Capital for the company. An
                ' empty or Nothing result (VB compares Nothing as equal to the empty string)
                ' raises an exception, and that rolls back the reset and every row already
                ' written.
                CapAcc = SqlHelper.ExecuteScalar(trans, CommandType.Text, strSql)
                If CapAcc = String.Empty Then
                    Throw New Exception("There aren't any account marked as Capital A/c.")
                End If

                ' DrTotal and CrTotal are passed in swapped positions, so the Capital account
                ' takes the opposite side of the net. In the example above, the excess credit of
                ' 200 is written as a debit of 200, which brings total credits and total debits to
                ' 500 each.
                strSql = "Execute Usp_UpdateOpening_BalanceAc '" & Replace(CapAcc, "'", "''") & "', " & intLoggedCompanyID & "," & fnSqlNumber(DrTotal) & ", " & fnSqlNumber(CrTotal) & ",'" & Replace(strUserID, "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
            End If
            trans.Commit()

        Catch ex As Exception
            ' strSql still holds the last statement built, so the log shows which call failed.
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSaveOpBalanceImport")
            ' trans is still Nothing when the failure happened before BeginTransaction, for
            ' example while opening the connection. In that case there is nothing to roll back.
            If trans IsNot Nothing Then trans.Rollback()
            Return Nothing
        Finally
            conn.Close()
        End Try
        ' On success the caller gets back the same table it passed in. Nothing is reserved for
        ' failure.
        Return dt
    End Function

    ''' <summary>
    ''' For Issue No 2641
    ''' </summary>
    ''' <value>Such As Cash Or Bank</value>
    ''' <returns>Accounts</returns>
    Public Property [Type]() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first result table of Usp_GetBRS for the account in strACName and the logged-in
    ''' company. On an exception it logs the error and ends without a Return, so VB gives the caller
    ''' Nothing.
    ''' </summary>
    Public Function fnGetForBRS() As DataTable
        Dim dtbl As New DataTable
        Dim DtSet As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The statement starts with the procedure name and has no Execute keyword. SQL Server
            ' runs a batch whose first statement is a procedure name as a call to that procedure,
            ' so the CommandType.Text call still works.
            strSql = "Usp_GetBRS '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            DtSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Return DtSet.Tables(0)
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnGetForBRS")
            dtbl = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts one opening bank-reconciliation entry built from class fields set beforehand. It
    ''' returns True when the statement runs and False on any exception, and no error is logged.
    ''' </summary>
    Public Function fnSaveOpeningBRS() As Boolean
        fnSaveOpeningBRS = False
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' All dates are formatted as dd-MMM-yyyy with the invariant culture, so the month is
            ' an English abbreviation and SQL Server reads the date the same way whatever the
            ' client's regional settings. dtChqDate goes through CDate, so it must hold a value
            ' convertible to a date.
            strSql = "Usp_SaveOpeningBrs '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strACName, "'", "''") & "','" _
                    & Replace(strChequeNo, "'", "''") & "','" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' dtChqClDate is compared with an empty string. An empty value, meaning the cheque has
            ' no clearance date, is sent as an unquoted SQL NULL, and any other value is converted
            ' and quoted like the other dates.
            If dtChqClDate = "" Then
                strSql = strSql & "NULL"
            Else
                strSql = strSql & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            ' The trailing arguments are debit/credit marker, payee, amount, user, company and
            ' group company. Their order must match the procedure's parameter list because they
            ' are passed by position.
            strSql = strSql & ",'" & Replace(strDRCR, "'", "''") & "','" & Replace(strPaidTo, "'", "''") & "'," & fnSqlNumber(dblAmount) & ",'" & Replace(strUserID, "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnSaveOpeningBRS = True
        Catch ex As Exception
            fnSaveOpeningBRS = False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates an existing reconciliation entry. It uses the same field-driven statement as
    ''' fnSaveOpeningBRS but sends no account name, and it adds intId to pick the row. It returns
    ''' True or False in the same way, with no logging.
    ''' </summary>
    Public Function fnUpdateBRS() As Boolean
        fnUpdateBRS = False
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "usp_UpdateBRS '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" _
            & Replace(strChequeNo, "'", "''") & "','" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            If dtChqClDate = "" Then
                strSql = strSql & "NULL"
            Else
                strSql = strSql & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            ' intId is placed between the company ID and the group company ID. A change to this
            ' positional order has to match usp_UpdateBRS.
            strSql = strSql & ",'" & Replace(strDRCR, "'", "''") & "','" & Replace(strPaidTo, "'", "''") & "'," & fnSqlNumber(dblAmount) & ",'" & Replace(strUserID, "'", "''") & "'," & intLoggedCompanyID & "," & intId & "," & intGrpCompanyId

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnUpdateBRS = True

        Catch ex As Exception
            fnUpdateBRS = False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Asks the database whether strChequeNo is already used for the bank in strbankname and the
    ''' logged-in company, excluding the record intId. The scalar result comes back as a String, and
    ''' a failure comes back as text starting with "Error:- " rather than as an exception.
    ''' </summary>
    Public Function fnIsDuplicateCheaqueNo() As String
        Dim dbobj As Object
        ' This local strSql hides the class field of the same name, so this check does not
        ' overwrite the statement text that other methods leave in the field.
        Dim strSql As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute usp_CallDuplicateCheaqueNo " & intId & ",'" & Replace(strChequeNo, "'", "''") & "', " & intLoggedCompanyID & ",'" & Replace(strbankname, "'", "''") & "'"
            dbobj = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Return dbobj
        Catch ex As Exception
            Return "Error:- " & ex.ToString

        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the reconciliation entry identified by intId. It returns True when the call runs and
    ''' False on any exception.
    ''' </summary>
    Public Function fnDeleteBRS() As Boolean
        fnDeleteBRS = False
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_DeleteBRS " & intId
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnDeleteBRS = True
        Catch ex As Exception
            fnDeleteBRS = False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the accounts that Usp_GetBankAccounts gives for the kind in strType, which is set
    ''' through the Type property, and for the logged-in company. On an exception it logs the error
    ''' and returns Nothing, as fnGetForBRS does.
    ''' </summary>
    Public Function fnGetBankAccounts() As DataTable
        Dim dtbl As New DataTable
        Dim DtSet As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_GetBankAccounts '" & Replace(strType, "'", "''") & "'," & intLoggedCompanyID
            DtSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Return DtSet.Tables(0)
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnGetBankAccounts")
            dtbl = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' From here to AC_IsSummaryLedger each property simply stores its value in a class field and
    ''' returns it, with no checks and no database access.
    ''' </summary>
    Public Property PaymentTerms() As String
        Get
            Return (strPaymentTerms)
        End Get
        Set(ByVal Value As String)
            strPaymentTerms = Value
        End Set
    End Property

    Public Property AC_Address1() As String
        Get
            Return (strAC_Address1)
        End Get

        Set(ByVal Value As String)
            strAC_Address1 = Value
        End Set

    End Property

    Public Property AC_Address2() As String
        Get
            Return (strAC_Address2)
        End Get

        Set(ByVal Value As String)
            strAC_Address2 = Value
        End Set

    End Property

    Public Property AC_City() As String
        Get
            Return (strAC_City)
        End Get

        Set(ByVal Value As String)
            strAC_City = Value
        End Set

    End Property

    Public Property AC_PinCode() As String
        Get
            Return (strAC_PinCode)
        End Get
        Set(ByVal Value As String)
            strAC_PinCode = Value
        End Set

    End Property

    Public Property AC_ContactPerson() As String
        Get
            Return (strAC_ContactPerson)
        End Get

        Set(ByVal Value As String)
            strAC_ContactPerson = Value
        End Set

    End Property

    Public Property AC_TelNos() As String
        Get
            Return (strAC_TelNos)
        End Get

        Set(ByVal Value As String)
            strAC_TelNos = Value
        End Set

    End Property

    Public Property AC_Fax() As String
        Get
            Return (strAC_Fax)
        End Get

        Set(ByVal Value As String)
            strAC_Fax = Value
        End Set

    End Property

    Public Property AC_Email() As String
        Get
            Return (strAC_Email)
        End Get

        Set(ByVal Value As String)
            strAC_Email = Value
        End Set
    End Property
    Public Property Alt_Address1() As String
        Get
            Return (strAlt_Address1)
        End Get

        Set(ByVal Value As String)
            strAlt_Address1 = Value
        End Set

    End Property

    Public Property Alt_Address2() As String
        Get
            Return (strAlt_Address2)
        End Get

        Set(ByVal Value As String)
            strAlt_Address2 = Value
        End Set
    End Property

    Public Property Bank_Address() As String
        Get
            Return strBank_Address
        End Get
        Set(ByVal Value As String)
            strBank_Address = Value
        End Set
    End Property

    Public Property Alt_City() As String
        Get
            Return (strAlt_City)
        End Get

        Set(ByVal Value As String)
            strAlt_City = Value
        End Set
    End Property

    Public Property AC_PartyGroupID() As Integer
        Get
            Return (intAC_PartyGroupID)
        End Get

        Set(ByVal Value As Integer)
            intAC_PartyGroupID = Value
        End Set
    End Property

    Public Property AC_FMPlaceID() As String
        Get
            Return (intAC_FMPlaceID)
        End Get

        Set(ByVal Value As String)
            intAC_FMPlaceID = Value
        End Set
    End Property

    Public Property AC_TanNo() As String
        Get
            Return (strAC_TanNo)
        End Get

        Set(ByVal Value As String)
            strAC_TanNo = Value
        End Set
    End Property

    Public Property AC_CSTNo() As String
        Get
            Return (strAC_CSTNo)
        End Get

        Set(ByVal Value As String)
            strAC_CSTNo = Value
        End Set
    End Property

    Public Property AC_CSTDate() As DateTime
        Get
            Return (dtAC_CSTDate)
        End Get

        Set(ByVal Value As DateTime)
            dtAC_CSTDate = Value
        End Set
    End Property

    Public Property AC_TINNo() As String
        Get
            Return (strAC_TINNo)
        End Get

        Set(ByVal Value As String)
            strAC_TINNo = Value
        End Set
    End Property

    Public Property AC_TINDate() As DateTime
        Get
            Return (dtAC_TINDate)
        End Get

        Set(ByVal Value As DateTime)
            dtAC_TINDate = Value
        End Set
    End Property

    Public Property AC_STDate() As DateTime
        Get
            Return (dtAC_StDate)
        End Get

        Set(ByVal Value As DateTime)
            dtAC_StDate = Value
        End Set
    End Property

    Public Property AC_ECCNo() As String
        Get
            Return (strAC_ECCNo)
        End Get

        Set(ByVal Value As String)
            strAC_ECCNo = Value
        End Set
    End Property

    Public Property AC_PanNo() As String
        Get
            Return (strAC_PanNo)
        End Get

        Set(ByVal Value As String)
            strAC_PanNo = Value
        End Set
    End Property

    Public Property AC_STaxNo() As String
        Get
            Return (strAC_STaxNo)
        End Get

        Set(ByVal Value As String)
            strAC_STaxNo = Value
        End Set
    End Property

    Public Property AC_Credit_Days() As Integer
        Get
            Return (intAC_Credit_Days)
        End Get

        Set(ByVal Value As Integer)
            intAC_Credit_Days = Value
        End Set
    End Property

    Public Property AC_Aging() As String
        Get
            Return (strAC_Aging)
        End Get

        Set(ByVal Value As String)
            strAC_Aging = Value
        End Set
    End Property

    ''' <summary>
    ''' This property backs intLoggedInCompanyId, which is a different field from
    ''' intLoggedCompanyID, the field every query in this file sends as the company.
    ''' </summary>
    Public Property LoggedInCompanyId() As Integer
        Get
            Return (intLoggedInCompanyId)
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property

    Public Property LoggedInPeriodId() As Integer
        Get
            Return (intLoggedInPeriodId)
        End Get
        Set(ByVal Value As Integer)
            intLoggedInPeriodId = Value
        End Set
    End Property

    Public Property Update_Flag() As Char
        Get
            Return (ChrUpdateFlag)
        End Get
        Set(ByVal Value As Char)
            ChrUpdateFlag = Value
        End Set
    End Property

    Public Property Bill_Prefix() As String
        Get
            Return (str_Bill_Prefix)
        End Get
        Set(ByVal Value As String)
            str_Bill_Prefix = Value
        End Set
    End Property

    Public Property Ch_Head_No() As String
        Get
            Return (str_Ch_Head_No)
        End Get

        Set(ByVal Value As String)
            str_Ch_Head_No = Value
        End Set
    End Property

    Public Property Name_OF_Goods() As String
        Get
            Return (str_Name_OF_Goods)
        End Get
        Set(ByVal Value As String)
            str_Name_OF_Goods = Value
        End Set
    End Property
    Public Property CrLimit() As Double
        Get
            Return (dblCrLimit)
        End Get
        Set(ByVal Value As Double)
            dblCrLimit = Value
        End Set
    End Property

    Public Property Discount() As Double
        Get
            Return (dblDiscount)
        End Get

        Set(ByVal Value As Double)
            dblDiscount = Value
        End Set
    End Property

    Public Property Scheme() As String
        Get
            Return (strScheme)
        End Get

        Set(ByVal Value As String)
            strScheme = Value
        End Set
    End Property

    Public Property IsOMS() As Boolean
        Get
            Return blnIsOMS
        End Get

        Set(ByVal Value As Boolean)
            blnIsOMS = Value
        End Set
    End Property

    Public Property State() As String
        Get
            Return strState
        End Get

        Set(ByVal Value As String)
            strState = Value
        End Set
    End Property

    Public Property Area() As String
        Get
            Return strArea
        End Get

        Set(ByVal Value As String)
            strArea = Value
        End Set
    End Property

    Public Property ContPerson1() As String
        Get
            Return strContPerson1
        End Get

        Set(ByVal Value As String)
            strContPerson1 = Value
        End Set
    End Property

    Public Property ContPerson2() As String
        Get
            Return strContPerson2
        End Get

        Set(ByVal Value As String)
            strContPerson2 = Value
        End Set
    End Property

    Public Property ContPerson3() As String
        Get
            Return strContPerson3
        End Get

        Set(ByVal Value As String)
            strContPerson3 = Value
        End Set
    End Property

    Public Property CPMobileNo1() As String
        Get
            Return strCPMobileNo1
        End Get

        Set(ByVal Value As String)
            strCPMobileNo1 = Value
        End Set
    End Property

    Public Property CPMobileNo2() As String
        Get
            Return strCPMobileNo2
        End Get

        Set(ByVal Value As String)
            strCPMobileNo2 = Value
        End Set
    End Property

    Public Property CPMobileNo3() As String
        Get
            Return strCPMobileNo3
        End Get

        Set(ByVal Value As String)
            strCPMobileNo3 = Value
        End Set
    End Property

    Public Property SalesMan() As String
        Get
            Return strSalesMan
        End Get

        Set(ByVal Value As String)
            strSalesMan = Value
        End Set
    End Property

    Public Property TaxAc() As String
        Get
            Return strTaxAc
        End Get

        Set(ByVal Value As String)
            strTaxAc = Value
        End Set
    End Property

    Public Property Alt_PinCode() As String
        Get
            Return strAlt_PinCode
        End Get

        Set(ByVal Value As String)
            strAlt_PinCode = Value
        End Set
    End Property

    Public Property Disp_Thro() As String
        Get
            Return strDispThro
        End Get

        Set(ByVal Value As String)
            strDispThro = Value
        End Set
    End Property

    Public Property DispThGST() As String
        Get
            Return strDispThGST
        End Get

        Set(ByVal Value As String)
            strDispThGST = Value
        End Set
    End Property

    Public Property Distance() As Double
        Get
            Return DBLDistance
        End Get

        Set(ByVal Value As Double)
            DBLDistance = Value
        End Set
    End Property

    Public Property ServTaxRegNo() As String
        Get
            Return StrServTaxRegNo
        End Get

        Set(ByVal Value As String)
            StrServTaxRegNo = Value
        End Set
    End Property

    Public Property ServProvided() As String
        Get
            Return StrServProvided
        End Get

        Set(ByVal Value As String)
            StrServProvided = Value
        End Set
    End Property

    Public Property ServiceUserName() As String
        Get
            Return strServiceUserName
        End Get

        Set(ByVal Value As String)
            strServiceUserName = Value
        End Set
    End Property

    Public Property ServicePassword() As String
        Get
            Return strServicePassword
        End Get

        Set(ByVal Value As String)
            strServicePassword = Value
        End Set
    End Property

    Public Property ExciseUserName() As String
        Get
            Return strExciseUserName
        End Get

        Set(ByVal Value As String)
            strExciseUserName = Value
        End Set
    End Property

    Public Property ExcisePassword() As String
        Get
            Return strExcisePassword
        End Get

        Set(ByVal Value As String)
            strExcisePassword = Value
        End Set
    End Property

    Public Property SerExciseType() As Char
        Get
            Return chrSerExciseType
        End Get

        Set(ByVal Value As Char)
            chrSerExciseType = Value
        End Set
    End Property

    Public Property ReturnType() As Char
        Get
            Return chrReturnType
        End Get

        Set(ByVal Value As Char)
            chrReturnType = Value
        End Set
    End Property

    Public Property SSI() As Char
        Get
            Return chrSSI
        End Get

        Set(ByVal Value As Char)
            chrSSI = Value
        End Set
    End Property

    Public Property revenue() As Boolean
        Get
            Return blnRevenue
        End Get

        Set(ByVal Value As Boolean)
            blnRevenue = Value
        End Set
    End Property

    Public Property StateCode() As String
        Get
            Return strStateCode
        End Get

        Set(ByVal Value As String)
            strStateCode = Value
        End Set
    End Property

    Public Property udyamNo() As String
        Get
            Return strudyam
        End Get

        Set(ByVal Value As String)
            strudyam = Value
        End Set
    End Property

    Public Property AC_GSTINNo() As String
        Get
            Return (strAC_GSTINNo)
        End Get

        Set(ByVal Value As String)
            strAC_GSTINNo = Value
        End Set
    End Property


    Public Property TaxAc2() As String
        Get
            Return (strTaxAc2)
        End Get
        Set(value As String)
            strTaxAc2 = value
        End Set
    End Property


    Public Property IsGroupCompany() As Boolean
        Get
            Return (blnGroupCompany)
        End Get
        Set(value As Boolean)
            blnGroupCompany = value
        End Set
    End Property

    Public Property SummaryLedger() As Boolean
        Get
            Return (blnSummaryLedger)
        End Get
        Set(value As Boolean)
            blnSummaryLedger = value
        End Set
    End Property

    Public Property Is_IndividualSummary() As Boolean
        Get
            Return (blnIsIndiSumm)
        End Get
        Set(value As Boolean)
            blnIsIndiSumm = value
        End Set
    End Property

    Public Property AC_IsSummaryLedger() As Boolean
        Get
            Return (blnAC_IsSummaryLedger)
        End Get
        Set(value As Boolean)
            blnAC_IsSummaryLedger = value
        End Set
    End Property

    ''' <summary>
    ''' Returns every result table of Usp_GetDataSourcesForCashBankBook for the view named in
    ''' strView and the logged-in company. Any exception gives Nothing, with nothing logged.
    ''' </summary>
    Public Function fnGetAllDatasources() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim str As String = " Usp_GetDataSourcesForCashBankBook '" & Replace(strView, "'", "''") & "'," & intLoggedCompanyID & ""
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, str)
            Return ds
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the balance of strACName up to the end of the day before dtStartDate, which is the
    ''' opening balance for a period that starts on dtStartDate. strMemo is passed as a further
    ''' filter argument.
    ''' </summary>
    Public Function fnCalculateCurrentBalance() As Double
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_CalulateBalanceAsOn " _
                      & "'" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            ' DateAdd goes back exactly one day. With a period starting on the first of a month,
            ' the procedure gets the last day of the previous month.
            strSql = strSql & ",'" & DateAdd(DateInterval.Day, -1, dtStartDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strMemo, "'", "''") & "'"

            Dim objBal As Object = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            ' A missing row or a null balance is treated as 0. Failures also return 0 after
            ' logging, so a caller cannot tell a zero balance from an error by the value alone.
            Return If(objBal Is Nothing OrElse IsDBNull(objBal), 0, CDbl(objBal))
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnCalculateCurrentBalance")
            Return 0
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs a procedure that takes no parameters and returns its first table, or Nothing when the
    ''' call fails.
    ''' </summary>
    Public Function fnGetBookTypeForJVCRDRNote() As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_GetBookTypeForJVCRDRNote")
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        ' The check on ds ensures that a failed call gives Nothing instead of an error from
        ' indexing a missing dataset.
        Return If(ds Is Nothing, Nothing, ds.Tables(0))
    End Function


    ''' <summary>
    ''' Returns the dataset from Usp_GetGroupLevelName for the logged-in company, or Nothing on any
    ''' exception.
    ''' </summary>
    Public Function fnGetFaBstHd() As DataSet
        Dim strstr2 As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strstr2 = " Usp_GetGroupLevelName " & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strstr2)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' The text set here is what fnRetrieveData sends to Usp_CreateProcedure.
    ''' </summary>
    Public Property Query() As String
        Get
            Return strQry
        End Get
        Set(ByVal Value As String)
            strQry = Value
        End Set
    End Property
    Public Property TemplateName() As String
        Get
            Return strTemplateName
        End Get
        Set(ByVal Value As String)
            strTemplateName = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike most methods here, it prepares the connection through fnSetConnection. The whole
    ''' strQry is passed as one quoted string argument, with its single quotes doubled, and the
    ''' resulting dataset is returned. Any exception gives Nothing.
    ''' </summary>
    Public Function fnRetrieveData() As DataSet
        Dim DtSet As DataSet
        Try
            fnSetConnection()
            DtSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_CreateProcedure '" & Replace(strQry, "'", "''") & "'")
            Return DtSet
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetTemplates() As DataTable
        Dim dt As DataTable
        Dim ds As DataSet
        Try
            fnSetConnection()
            ' strCriteria is passed as the only argument. The first table is returned, or Nothing
            ' on failure.
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_GetAllReportTemplates '" & Replace(strCriteria, "'", "''") & "'")
            dt = ds.Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    Public Function fnGetColumns() As DataTable
        Dim dt As DataTable
        Dim ds As DataSet
        Try
            fnSetConnection()
            ' The template chosen through TemplateName selects which columns come back. A failure
            ' gives Nothing.
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_GetColsForTemplate '" & Replace(strTemplateName, "'", "''") & "'")
            dt = ds.Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' fnGetMonthalyGrid sends this flag as 1 or 0.
    ''' </summary>
    Public Property Monthly() As Boolean
        Get
            Return (blnMonthly)
        End Get
        Set(ByVal Value As Boolean)
            blnMonthly = Value
        End Set
    End Property


    Public Property IsSched() As Boolean
        Get
            Return blnIsSchedule
        End Get
        Set(ByVal Value As Boolean)
            blnIsSchedule = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the ledger dataset for strACName from dtStartDate to dtAsOnDate for the logged-in
    ''' company, or Nothing after logging a failure.
    ''' </summary>
    Public Function fnGetMonthalyGrid() As DataSet

        ' The local strSql hides the class field, so the statement logged on failure is this
        ' method's own.
        Dim strSql As String = ""
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            ' Both dates use the invariant dd-MMM-yyyy format. IIf turns blnMonthly into 1 or 0
            ' for the last argument.
            strSql = "Execute USP_GetSingleLedger " & intLoggedCompanyID & ", '" & Replace(strACName, "'", "''") & "', '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & IIf(blnMonthly, 1, 0) & ""
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)


        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnGetMonthalyGrid")
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function
End Class
