' Carries one account master record, plus group, list and lookup parameters, in private fields
' exposed as read/write properties, and forwards them to a single clsDataLayer instance created in
' the constructor. Each function copies the fields it needs onto that instance (nearly always
' DBName, usually CompanyId) and returns the data-layer result unchanged, so callers must set the
' relevant properties before calling. The fnValidate functions fetch a table of unused items,
' split the delimited AccountList, and return the entries that table does not contain. The
' matching delete functions hand the split list to the data layer.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLAccountMaster
    ''' <summary>
    ''' The one data-layer object, created in New and reused by every function here; each function
    ''' writes its parameters onto it just before the call it makes.
    ''' </summary>
    Dim Dl As clsDataLayer
    Dim intSGrpCoId As Integer
    Dim intSCoId As Integer
    Dim blnAskAgingDtl As Boolean
    Dim blnIsGroupChanged As Boolean
    Dim dtGroupDetails As DataTable
    ''' <summary>
    ''' Backs AccountList: a delimited list of names, split on "|" by most validate and delete
    ''' functions and on " ," by the two script functions. Each entry is expected to carry one extra
    ''' character at each end, which the validate functions strip before matching.
    ''' </summary>
    Dim strAcNames As String
    Dim strGrpName As String
    ''' <summary>
    ''' Backs DBName and is passed as DBName on every data-layer call, so it must be set before any
    ''' function is used.
    ''' </summary>
    Dim strdbname As String
    Dim blnSysDefine As Boolean
    Dim strGroup As String
    Dim strname As String
    Dim struserId As String
    Dim intId As Integer
    Dim intGrpCoId As Integer
    ''' <summary>
    ''' Backs ComId; sent as CompanyId by most functions, but fnGetAllGroupsIdName sends it as
    ''' LoggedCompanyId.
    ''' </summary>
    Dim intComId As Integer
    Dim decInterestRate As Double
    Dim decOpBal As Double
    Dim intInterestdays As Integer
    Dim decDepreciation As Double
    Dim decacperc As Double
    Dim blnPosting As Boolean
    Dim blnHidden As Boolean
    Dim blnSummaryLedger As Boolean
    Dim blnCapitalAc As Boolean
    Dim strRemark As String
    Dim strInterestType As String
    Dim dblTDSPer As Double
    Dim blnLock As Boolean
    Dim blnIsBank As Boolean
    Dim strSalesValue As String
    Dim intBankTempId As Integer
    Dim strBankTempName As String
    Dim blnExempted As Boolean
    ''' <summary>
    ''' These four income-tax fields are initialised so fnSave and fnEditDetails send False or ""
    ''' when the caller never sets them. The other fields start at their type defaults: 0, False or
    ''' Nothing.
    ''' </summary>
    Dim blnAC_ITOverride As Boolean = False
    Dim strAC_ITHead As String = ""
    Dim blnAC_IsDisallow As Boolean = False
    Dim blnAC_IsExempt As Boolean = False
    ''' <summary>
    ''' Backs LoggedCompanyId, which only the GetUnUsed and bulk delete functions send, in place of
    ''' the CompanyId sent elsewhere.
    ''' </summary>
    Dim intLoggedCompanyID As Integer

    ''' <summary>
    ''' Read only by fnSaveGroup.
    ''' </summary>
    Public Property SGrpCoId() As Integer
        Set(ByVal value As Integer)
            intSGrpCoId = value
        End Set
        Get
            Return intSGrpCoId
        End Get
    End Property
    ''' <summary>
    ''' Read only by fnSaveGroup, alongside SGrpCoId and GrpCoId.
    ''' </summary>
    Public Property SCoId() As Integer
        Set(ByVal value As Integer)
            intSCoId = value
        End Set
        Get
            Return intSCoId
        End Get
    End Property
    ''' <summary>
    ''' Only fnEditDetails sends this flag; fnSave and fnSaveAccountInAllPerson leave it out.
    ''' </summary>
    Public Property AskAgingDtl() As Boolean
        Set(ByVal value As Boolean)
            blnAskAgingDtl = value
        End Set
        Get
            Return blnAskAgingDtl
        End Get
    End Property
    ''' <summary>
    ''' Only fnEditDetails sends this flag to the data layer.
    ''' </summary>
    Public Property IsGroupChanged() As Boolean
        Set(ByVal value As Boolean)
            blnIsGroupChanged = value
        End Set
        Get
            Return blnIsGroupChanged
        End Get
    End Property
    ''' <summary>
    ''' The table passed whole to the data layer by fnSaveGroup; nothing here reads its rows or
    ''' columns.
    ''' </summary>
    Public Property GroupDetails() As DataTable
        Set(ByVal value As DataTable)
            dtGroupDetails = value
        End Set
        Get
            Return dtGroupDetails
        End Get
    End Property
    ''' <summary>
    ''' Input to every fnValidate and bulk delete function; an empty or unset list makes the
    ''' validate functions return "".
    ''' </summary>
    Public Property AccountList() As String
        Set(ByVal value As String)
            strAcNames = value
        End Set
        Get
            Return strAcNames
        End Get
    End Property
    ''' <summary>
    ''' Read only by fnGetGroupDetails.
    ''' </summary>
    Public Property GrpName() As String
        Set(ByVal value As String)
            strGrpName = value
        End Set
        Get
            Return strGrpName
        End Get
    End Property
    Public Property SysDefine() As Boolean
        Set(ByVal value As Boolean)
            blnSysDefine = value
        End Set
        Get
            Return blnSysDefine
        End Get
    End Property
    Public Property Group() As String
        Set(ByVal value As String)
            strGroup = value
        End Set
        Get
            Return strGroup
        End Get
    End Property
    ''' <summary>
    ''' Sent as Name by most functions but as Ac_Name by fnGetAccountDtl and
    ''' fnValidationForTaxACandPartyHd.
    ''' </summary>
    Public Property Name() As String
        Set(ByVal value As String)
            strname = value
        End Set
        Get
            Return strname
        End Get
    End Property
    Public Property UserId() As String
        Set(ByVal value As String)
            struserId = value
        End Set
        Get
            Return struserId
        End Get
    End Property
    ''' <summary>
    ''' Sent by saves, edits, the edit-time duplicate check, fnDeleteDetails, the lock and capital
    ''' checks, and fnSaveCapitalAc.
    ''' </summary>
    Public Property Id() As Integer
        Set(ByVal value As Integer)
            intId = value
        End Set
        Get
            Return intId
        End Get
    End Property
    ''' <summary>
    ''' Sent by fnEditDetails, fnSaveGroup and fnSaveAccountInAllPerson, but not by fnSave.
    ''' </summary>
    Public Property GrpCoId() As Integer
        Set(ByVal value As Integer)
            intGrpCoId = value
        End Set
        Get
            Return intGrpCoId
        End Get
    End Property
    ''' <summary>
    ''' The company scope for most calls; see intComId.
    ''' </summary>
    Public Property ComId() As Integer
        Set(ByVal value As Integer)
            intComId = value
        End Set
        Get
            Return intComId
        End Get
    End Property
    Public Property InterestRate() As Double
        Set(ByVal value As Double)
            decInterestRate = value
        End Set
        Get
            Return decInterestRate
        End Get
    End Property
    Public Property OpBalance() As Double
        Set(ByVal value As Double)
            decOpBal = value
        End Set
        Get
            Return decOpBal
        End Get
    End Property
    Public Property InterestDays() As Integer
        Set(ByVal value As Integer)
            intInterestdays = value
        End Set
        Get
            Return intInterestdays
        End Get
    End Property
    Public Property Depriciation() As Double
        Set(ByVal value As Double)
            decDepreciation = value
        End Set
        Get
            Return decDepreciation
        End Get
    End Property
    Public Property ac_perc() As Double
        Set(ByVal value As Double)
            decacperc = value
        End Set
        Get
            Return decacperc
        End Get
    End Property
    Public Property PostinToCapital() As Boolean
        Set(ByVal value As Boolean)
            blnPosting = value
        End Set
        Get
            Return blnPosting
        End Get
    End Property
    Public Property Hidden() As Boolean
        Set(ByVal value As Boolean)
            blnHidden = value
        End Set
        Get
            Return blnHidden
        End Get
    End Property
    Public Property SummaryLedger() As Boolean
        Set(ByVal value As Boolean)
            blnSummaryLedger = value
        End Set
        Get
            Return blnSummaryLedger
        End Get
    End Property
    Public Property CapitalAc() As Boolean
        Set(ByVal value As Boolean)
            blnCapitalAc = value
        End Set
        Get
            Return blnCapitalAc
        End Get
    End Property
    Public Property Remark() As String
        Set(ByVal value As String)
            strRemark = value
        End Set
        Get
            Return strRemark
        End Get
    End Property
    Public Property InterestType() As String
        Set(ByVal value As String)
            strInterestType = value
        End Set
        Get
            Return strInterestType
        End Get
    End Property
    ''' <summary>
    ''' Sent only by fnSave and fnEditDetails.
    ''' </summary>
    Public Property TDSPerdouble() As Double
        Set(ByVal value As Double)
            dblTDSPer = value
        End Set
        Get
            Return dblTDSPer
        End Get
    End Property
    Public Property Lock() As Boolean
        Set(ByVal value As Boolean)
            blnLock = value
        End Set
        Get
            Return blnLock
        End Get
    End Property
    Public Property IsBank() As Boolean
        Set(ByVal value As Boolean)
            blnIsBank = value
        End Set
        Get
            Return blnIsBank
        End Get
    End Property
    Public Property SalesValue() As String
        Set(ByVal value As String)
            strSalesValue = value
        End Set
        Get
            Return strSalesValue
        End Get
    End Property
    ''' <summary>
    ''' Sent only by fnSave and fnEditDetails, together with BankTempName and IsBank.
    ''' </summary>
    Public Property BankTempId() As Integer
        Set(ByVal value As Integer)
            intBankTempId = value
        End Set
        Get
            Return intBankTempId
        End Get
    End Property
    Public Property BankTempName() As String
        Set(ByVal value As String)
            strBankTempName = value
        End Set
        Get
            Return strBankTempName
        End Get
    End Property
    Public Property Exempted() As Boolean
        Set(ByVal value As Boolean)
            blnExempted = value
        End Set
        Get
            Return blnExempted
        End Get
    End Property
    ''' <summary>
    ''' Mapped onto the data layer's AC_IT_Override by fnSave and fnEditDetails; the data-layer
    ''' names carry an extra underscore.
    ''' </summary>
    Public Property AC_ITOverride() As Boolean
        Set(ByVal value As Boolean)
            blnAC_ITOverride = value
        End Set
        Get
            Return blnAC_ITOverride
        End Get
    End Property
    Public Property AC_ITHead() As String
        Set(ByVal value As String)
            strAC_ITHead = value
        End Set
        Get
            Return strAC_ITHead
        End Get
    End Property
    Public Property AC_IsDisallow() As Boolean
        Set(ByVal value As Boolean)
            blnAC_IsDisallow = value
        End Set
        Get
            Return blnAC_IsDisallow
        End Get
    End Property
    Public Property AC_IsExempt() As Boolean
        Set(ByVal value As Boolean)
            blnAC_IsExempt = value
        End Set
        Get
            Return blnAC_IsExempt
        End Get
    End Property

    ''' <summary>
    ''' Scoped by database and company only; the account name is not sent.
    ''' </summary>
    Public Function fnfillDgvForAccountMaster() As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            Return .fnFillDgvForAccountMaster
        End With
    End Function
    Public Function fnfillDgvForRateHistory() As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            ' Calls the data layer's fnFillDgvFoRateHistory, which is spelled differently from
            ' this function.
            Return .fnFillDgvFoRateHistory
        End With
    End Function
    Public Function fngetAccountNames() As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            Return .fngetAccountNames
        End With
    End Function
    ''' <summary>
    ''' Sends the current Name as Ac_Name, a different data-layer member from the Name used by the
    ''' duplicate checks.
    ''' </summary>
    Public Function fnGetAccountDtl() As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            .Ac_Name = strname
            Return .fnGetAccountDtl
        End With
    End Function
    Public Function fnGetGroup() As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            Return .fnGetGroup
        End With
    End Function
    ''' <summary>
    ''' Sends only Name and company. fnCheckduplicatAccountInEdit makes the same check but also
    ''' sends Id.
    ''' </summary>
    Public Function fnCheckDuplicateAccount() As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            .Name = strname
            Return .fnCheckduplicateAccount
        End With
    End Function
    ''' <summary>
    ''' Copies the full account record to the data layer and returns fnSaveAccount's result. Unlike
    ''' fnEditDetails it does not send GrpCoId, AskAgingDtl or IsGroupChanged, so whatever those
    ''' members already hold on Dl stays as it is.
    ''' </summary>
    Public Function fnSave() As Boolean
        With Dl
            .DBName = strdbname
            .Name = strname
            .CompanyId = intComId
            .Id = intId
            .Group = strGroup
            .InterestDays = intInterestdays
            .InterestRate = decInterestRate
            .Depriciation = decDepreciation
            .ac_perc = decacperc
            .Hidden = blnHidden
            .SummaryLedger = blnSummaryLedger
            .SysDefine = blnSysDefine
            .OpBalance = decOpBal
            .PostinToCapital = blnPosting
            .CapitalAc = blnCapitalAc
            .Remark = strRemark
            .Lock = blnLock
            .UserId = struserId
            .InterestType = strInterestType
            .IsBank = blnIsBank
            .BankTempId = intBankTempId
            .BankTempName = strBankTempName
            .TDSPerdouble = dblTDSPer
            .Exempted = blnExempted
            ' The IT properties here are read from the BL fields and written to the
            ' underscore-named data-layer members.
            .AC_IT_Override = blnAC_ITOverride
            .AC_IT_Head = strAC_ITHead
            .AC_Is_Disallow = blnAC_IsDisallow
            .AC_Is_Exempt = blnAC_IsExempt

            Return .fnSaveAccount
        End With
    End Function
    ''' <summary>
    ''' Identifies the ledger by Name and company only. fnDeleteDetails also sends Id and calls
    ''' fnDeleteAccount instead.
    ''' </summary>
    Public Function fnDeleteLedger() As Boolean
        With Dl
            .DBName = strdbname
            .Name = strname
            .CompanyId = intComId
            Return .fnDeleteLedger
        End With
    End Function

    ''' <summary>
    ''' Also sends Id, so the data layer receives both the name being checked and the record being
    ''' edited.
    ''' </summary>
    Public Function fnCheckduplicatAccountInEdit() As DataTable
        With Dl
            .DBName = strdbname
            .Name = strname
            .Id = intId
            .CompanyId = intComId
            Return .fnCheckduplicateAccountInEdit
        End With
    End Function
    ''' <summary>
    ''' Sends the same record as fnSave plus GrpCoId, AskAgingDtl and IsGroupChanged, then returns
    ''' fnEditAccount's result.
    ''' </summary>
    Public Function fnEditDetails() As Boolean
        With Dl
            .DBName = strdbname
            .Id = intId
            .Name = strname
            .CompanyId = intComId
            .Group = strGroup
            .InterestDays = intInterestdays
            .InterestRate = decInterestRate
            .Depriciation = decDepreciation
            .ac_perc = decacperc
            .Hidden = blnHidden
            .SummaryLedger = blnSummaryLedger
            .SysDefine = blnSysDefine
            .OpBalance = decOpBal
            .PostinToCapital = blnPosting
            .CapitalAc = blnCapitalAc
            .Remark = strRemark
            .Lock = blnLock
            .UserId = struserId
            .InterestType = strInterestType
            ' GrpCoId, AskAgingDtl and IsGroupChanged are the members that fnSave leaves out.
            .GrpCoId = intGrpCoId
            .IsBank = blnIsBank
            .BankTempId = intBankTempId
            .BankTempName = strBankTempName
            .TDSPerdouble = dblTDSPer
            .AskAgingDtl = blnAskAgingDtl
            .IsGroupChanged = blnIsGroupChanged
            .Exempted = blnExempted
            .AC_IT_Override = blnAC_ITOverride
            .AC_IT_Head = strAC_ITHead
            .AC_Is_Disallow = blnAC_IsDisallow
            .AC_Is_Exempt = blnAC_IsExempt

            Return .fnEditAccount
        End With
    End Function

    ''' <summary>
    ''' Scoped by database only; no company or account is sent.
    ''' </summary>
    Public Function fnGetITHeadScheduleData() As DataSet
        With Dl
            .DBName = strdbname
            Return .fnGetITHeadScheduleData
        End With
    End Function
    ''' <summary>
    ''' Calls the data layer's fncheckAccountUsed with Name and company and returns its DataSet.
    ''' </summary>
    Public Function fncheckDetailsUsed() As DataSet
        With Dl
            .DBName = strdbname
            .Name = strname
            .CompanyId = intComId
            Return .fncheckAccountUsed()
        End With
    End Function

    Public Function fncheckAccountIsPresent() As DataTable
        With Dl
            .DBName = strdbname
            .Name = strname
            .CompanyId = intComId
            Return .fncheckAccountIsPresent()
        End With
    End Function
    ''' <summary>
    ''' Sends only Id, with no company, to fncheckLockstatusForAccount.
    ''' </summary>
    Public Function fncheckLockstatusForAdmin() As DataTable
        With Dl
            .DBName = strdbname
            .Id = intId
            Return .fncheckLockstatusForAccount
        End With
    End Function
    ''' <summary>
    ''' Sends Name, company and Id to fnDeleteAccount.
    ''' </summary>
    Public Function fnDeleteDetails() As Boolean
        With Dl
            .DBName = strdbname
            .Name = strname
            .CompanyId = intComId
            .Id = intId
            Return .fnDeleteAccount()

        End With
    End Function
    ''' <summary>
    ''' Database-only lookup; the data-layer method it calls is fnGetInvestmentType.
    ''' </summary>
    Public Function fnGetInterestType() As DataTable
        With Dl
            .DBName = strdbname
            Return .fnGetInvestmentType
        End With
    End Function
    ''' <summary>
    ''' Returns the Integer from the data layer, scoped by Id and company.
    ''' </summary>
    Public Function fnCheckCapitalAccount() As Integer
        With Dl
            .DBName = strdbname
            .Id = intId
            .CompanyId = intComId
            Return .fnCheckCapitalAccount()
        End With
    End Function

    ''' <summary>
    ''' Sends Id and company and returns the data layer's DataSet unchanged.
    ''' </summary>
    Public Function fnCheckDulicateCESSHCESS() As DataSet
        With Dl
            .DBName = strdbname
            .Id = intId
            .CompanyId = intComId
            Return .fnCheckDulicateCESSHCESS()
        End With
    End Function
    ''' <summary>
    ''' Passes the caller's table straight through with database, company and user; no other account
    ''' fields are sent, and the data layer's returned table is handed back.
    ''' </summary>
    Public Function fnSaveAccountImport(dt As DataTable) As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            .UserId = struserId
            Return .fnSaveAccountImport(dt)
        End With
    End Function

    ''' <summary>
    ''' Returns only the first table of the DataSet from fnFillPerson; a DataSet with no tables
    ''' makes Tables(0) throw.
    ''' </summary>
    Public Function fnFillPersonname() As DataTable
        With Dl
            .DBName = strdbname
            Return .fnFillPerson.Tables(0)
        End With
    End Function
    ''' <summary>
    ''' Uses GrpName, not Name, as the lookup key.
    ''' </summary>
    Public Function fnGetGroupDetails() As DataTable
        With Dl
            .DBName = strdbname
            .GrpName = strGrpName
            .CompanyId = intComId
            Return .fnGetGroupDetails
        End With
    End Function

    ''' <summary>
    ''' Sends GroupDetails with the three group/company ids, the company and the user to
    ''' fnSaveGroup.
    ''' </summary>
    Public Function fnSaveGroup() As Boolean
        With Dl
            .DBName = strdbname
            .GroupDetails = dtGroupDetails
            .SGrpCoId = intSGrpCoId
            .SCoId = intSCoId
            .CompanyId = intComId
            .UserId = struserId
            .GrpCoId = intGrpCoId

            Return .fnSaveGroup
        End With
    End Function
    ''' <summary>
    ''' Sends the core account fields with GrpCoId, but not Id, the bank template, TDS, exemption or
    ''' IT fields.
    ''' </summary>
    Public Function fnSaveAccountInAllPerson() As Boolean
        With Dl
            .DBName = strdbname
            .Name = strname
            .CompanyId = intComId
            .GrpCoId = intGrpCoId
            .Group = strGroup
            .InterestDays = intInterestdays
            .InterestRate = decInterestRate
            .Depriciation = decDepreciation
            .ac_perc = decacperc
            .Hidden = blnHidden
            .SummaryLedger = blnSummaryLedger
            .SysDefine = blnSysDefine
            .OpBalance = decOpBal
            .PostinToCapital = blnPosting
            .CapitalAc = blnCapitalAc
            .Remark = strRemark
            .Lock = blnLock
            .UserId = struserId
            .InterestType = strInterestType
            Return .fnSaveAccountInAllPerson()
        End With
    End Function
    ''' <summary>
    ''' Must be set before any call, since every function sends it.
    ''' </summary>
    Public Property DBName() As String
        Set(ByVal value As String)
            strdbname = value
        End Set
        Get
            Return strdbname
        End Get
    End Property
    ''' <summary>
    ''' Used by the GetUnUsed and bulk delete functions in place of ComId.
    ''' </summary>
    Public Property LoggedCompanyId() As Integer
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
        End Set
        Get
            Return intLoggedCompanyID
        End Get
    End Property
    ''' <summary>
    ''' Returns the AccountList entries that do not appear in the unused-accounts table, each kept
    ''' in its original form and followed by "|"; "" means every entry matched. Nothing is caught
    ''' here, so exceptions reach the caller.
    ''' </summary>
    Public Function fnValidateAccounts() As String
        Dim blnFound As Boolean
        Dim strError As String = ""

        ' Fetched once before the loop; each entry then re-filters this table's DefaultView.
        Dim dt As DataTable = GetUnUsedAccounts()

        Dim arrAccounts() As Object
        ' Split on "|" turns "[A]|[B]|" into "[A]", "[B]" and a final "", and the empty element is
        ' skipped below.
        arrAccounts = Split(strAcNames, "|")
        Dim i As Integer
        With Dl
            For i = 0 To (arrAccounts.length - 1)
                If arrAccounts(i) <> "" Then
                    Dim strAccountName As String = Trim(arrAccounts(i))
                    ' Removes the first and last characters, so "[Cash]" becomes "Cash". An entry
                    ' of fewer than two characters after Trim, such as a lone space, makes
                    ' Substring throw ArgumentOutOfRangeException.
                    strAccountName = strAccountName.Substring(1, strAccountName.Length - 2)
                    ' Single quotes are doubled to keep the filter expression valid, so Dealer's
                    ' becomes 'Dealer''s'. The table must have an Ac_Name column or setting
                    ' RowFilter throws.
                    dt.DefaultView.RowFilter = "Ac_Name ='" & Replace(strAccountName, "'", "''") & "'"
                    ' ToTable copies the rows that pass the filter; any match counts as found.
                    If dt.DefaultView.ToTable.Rows.Count > 0 Then
                        blnFound = True
                    Else
                        blnFound = False

                    End If
                    If Not blnFound Then
                        ' Appends the untrimmed, still-wrapped entry, so the result uses the same
                        ' format as AccountList.
                        strError &= arrAccounts(i) & "|"
                    End If

                End If
            Next
        End With
        Return strError
    End Function
    'Purpose Used to validate if deleted scripts
    Public Function fnValidateScripts() As String
        Dim blnFound As Boolean
        Dim strError As String = ""

        Dim dt As DataTable = GetUnUsedScripts()

        Dim arrAccounts() As Object
        ' Only the exact two-character sequence space-comma separates entries; a plain comma does
        ' not split.
        arrAccounts = Split(strAcNames, " ,")
        Dim i As Integer
        Try


            With Dl
                For i = 0 To (arrAccounts.length - 1)
                    If arrAccounts(i) <> "" Then
                        Dim strAccountName As String = Trim(arrAccounts(i))
                        strAccountName = strAccountName.Substring(1, strAccountName.Length - 2)
                        dt.DefaultView.RowFilter = "Ac_Name ='" & Replace(strAccountName, "'", "''") & "' "
                        If dt.DefaultView.ToTable.Rows.Count > 0 Then
                            blnFound = True
                        Else
                            blnFound = False

                        End If
                        If Not blnFound Then
                            strError &= arrAccounts(i) & "|"
                        End If

                    End If
                Next
            End With
        Catch ex As Exception
            ' Any exception in the loop, for example from a too-short entry, replaces the partial
            ' list with this fixed text, so callers receive it instead of a list of names.
            strError = "Error...."
        End Try

        Return strError
    End Function
    'Purpose Used to validate if deleted share brokers
    Public Function fnValidateShareBrokers() As String
        Dim blnFound As Boolean
        Dim strError As String = ""

        Dim dt As DataTable = GetUnUsedShareBrokers()

        Dim arrAccounts() As Object
        arrAccounts = Split(strAcNames, "|")
        Dim i As Integer
        With Dl
            For i = 0 To (arrAccounts.length - 1)
                If arrAccounts(i) <> "" Then
                    Dim strAccountName As String = Trim(arrAccounts(i))
                    strAccountName = strAccountName.Substring(1, strAccountName.Length - 2)
                    dt.DefaultView.RowFilter = "Ac_Name ='" & Replace(strAccountName, "'", "''") & "' "
                    If dt.DefaultView.ToTable.Rows.Count > 0 Then
                        blnFound = True
                    Else
                        blnFound = False

                    End If
                    If Not blnFound Then
                        strError &= arrAccounts(i) & "|"
                    End If

                End If
            Next
        End With
        Return strError
    End Function

    'Purpose Used to validate if deleted DP Account
    Public Function fnValidateDP() As String
        Dim blnFound As Boolean
        Dim strError As String = ""

        Dim dt As DataTable = GetUnUsedDP()

        Dim arrAccounts() As Object
        arrAccounts = Split(strAcNames, "|")
        Dim i As Integer
        With Dl
            For i = 0 To (arrAccounts.length - 1)
                If arrAccounts(i) <> "" Then
                    Dim strAccountName As String = Trim(arrAccounts(i))
                    strAccountName = strAccountName.Substring(1, strAccountName.Length - 2)
                    dt.DefaultView.RowFilter = "Ac_Name ='" & Replace(strAccountName, "'", "''") & "' "
                    If dt.DefaultView.ToTable.Rows.Count > 0 Then
                        blnFound = True
                    Else
                        blnFound = False

                    End If
                    If Not blnFound Then
                        strError &= arrAccounts(i) & "|"
                    End If

                End If
            Next
        End With
        Return strError
    End Function


    'Purpose Used to validate if deleted group
    Public Function fnValidateGroup() As String
        Dim blnFound As Boolean
        Dim strError As String = ""

        Dim dt As DataTable = GetUnUsedGroup()

        Dim arrAccounts() As Object
        arrAccounts = Split(strAcNames, "|")
        Dim i As Integer
        With Dl
            For i = 0 To (arrAccounts.length - 1)
                If arrAccounts(i) <> "" Then
                    Dim strAccountName As String = Trim(arrAccounts(i))
                    strAccountName = strAccountName.Substring(1, strAccountName.Length - 2)
                    dt.DefaultView.RowFilter = "Ac_Name ='" & Replace(strAccountName, "'", "''") & "' "
                    If dt.DefaultView.ToTable.Rows.Count > 0 Then
                        blnFound = True
                    Else
                        blnFound = False

                    End If
                    If Not blnFound Then
                        strError &= arrAccounts(i) & "|"
                    End If

                End If
            Next
        End With
        Return strError
    End Function


    'Purpose Used to handle the selection of accounts to delete issue
    Public Function fnValidatePolicy() As String
        Dim blnFound As Boolean
        Dim strError As String = ""

        Dim dt As DataTable = GetUnUsedPolicy()

        Dim arrAccounts() As Object
        arrAccounts = Split(strAcNames, "|")
        Dim i As Integer
        With Dl
            For i = 0 To (arrAccounts.length - 1)
                If arrAccounts(i) <> "" Then
                    Dim strAccountName As String = Trim(arrAccounts(i))
                    strAccountName = strAccountName.Substring(1, strAccountName.Length - 2)
                    dt.DefaultView.RowFilter = "Ac_Name ='" & Replace(strAccountName, "'", "''") & "' "
                    If dt.DefaultView.ToTable.Rows.Count > 0 Then
                        blnFound = True
                    Else
                        blnFound = False

                    End If
                    If Not blnFound Then
                        strError &= arrAccounts(i) & "|"
                    End If

                End If
            Next
        End With
        Return strError
    End Function
    'Purpose Used to handle the selection of accounts to delete issue
    Public Function fnValidateSector() As String
        Dim blnFound As Boolean
        Dim strError As String = ""

        Dim dt As DataTable = GetUnUsedSector()

        Dim arrAccounts() As Object
        arrAccounts = Split(strAcNames, "|")
        Dim i As Integer
        With Dl
            For i = 0 To (arrAccounts.length - 1)
                If arrAccounts(i) <> "" Then
                    Dim strAccountName As String = Trim(arrAccounts(i))
                    strAccountName = strAccountName.Substring(1, strAccountName.Length - 2)
                    dt.DefaultView.RowFilter = "Ac_Name ='" & Replace(strAccountName, "'", "''") & "' "
                    If dt.DefaultView.ToTable.Rows.Count > 0 Then
                        blnFound = True
                    Else
                        blnFound = False

                    End If
                    If Not blnFound Then
                        strError &= arrAccounts(i) & "|"
                    End If

                End If
            Next
        End With
        Return strError
    End Function
    ''' <summary>
    ''' Scoped by LoggedCompanyId rather than CompanyId. The empty table created first is replaced
    ''' by the one the data layer returns.
    ''' </summary>
    Public Function GetUnUsedAccounts() As DataTable
        Dim Dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Dt = .GetUnUsedAccounts
            Return Dt
        End With

    End Function
    ''' <summary>
    ''' Supplies the table that fnValidateScripts matches against, scoped by LoggedCompanyId.
    ''' </summary>
    Public Function GetUnUsedScripts() As DataTable
        Dim Dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Dt = .GetUnUsedScripts
            Return Dt
        End With

    End Function
    ''' <summary>
    ''' Supplies the table that fnValidateShareBrokers matches against.
    ''' </summary>
    Public Function GetUnUsedShareBrokers() As DataTable
        Dim Dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Dt = .GetUnUsedShareBrokers
            Return Dt
        End With

    End Function
    ''' <summary>
    ''' Supplies the table that fnValidateDP matches against.
    ''' </summary>
    Public Function GetUnUsedDP() As DataTable
        Dim Dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Dt = .GetUnUsedDP
            Return Dt
        End With

    End Function

    ''' <summary>
    ''' Supplies the table that fnValidateGroup matches against.
    ''' </summary>
    Public Function GetUnUsedGroup() As DataTable
        Dim Dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Dt = .GetUnUsedGroup
            Return Dt
        End With

    End Function
    ''' <summary>
    ''' Supplies the table that fnValidatePolicy matches against.
    ''' </summary>
    Public Function GetUnUsedPolicy() As DataTable
        Dim Dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Dt = .GetUnUsedPolicy
            Return Dt
        End With

    End Function

    ''' <summary>
    ''' Supplies the table that fnValidateSector matches against.
    ''' </summary>
    Public Function GetUnUsedSector() As DataTable
        Dim Dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Dt = .GetUnUsedSector
            Return Dt
        End With

    End Function
    ''' <summary>
    ''' Passes the raw split entries to the data layer, wrapper characters and any trailing empty
    ''' element included: "[A]|[B]|" arrives as "[A]", "[B]", "". The validate functions strip the
    ''' wrappers, but this function does not.
    ''' </summary>
    Public Function fnDeleteAccounts() As Boolean
        With Dl
            .AccountList = Split(strAcNames, "|") '--Split Accounts
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnDeleteAccounts

        End With
    End Function
    ''' <summary>
    ''' Splits on " ," to match fnValidateScripts, so both must receive AccountList in the same
    ''' format.
    ''' </summary>
    Public Function fnDeleteUnUsedScripts() As Boolean
        With Dl
            .AccountList = Split(strAcNames, " ,") '--Split Accounts
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnDeleteUnUsedScripts()

        End With
    End Function
    ''' <summary>
    ''' Same raw "|" split as fnDeleteAccounts, sent to fnDeleteUnUsedShareBroker.
    ''' </summary>
    Public Function fnDeleteUnUsedShareBroker() As Boolean
        With Dl
            .AccountList = Split(strAcNames, "|") '--Split Accounts
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnDeleteUnUsedShareBroker()

        End With
    End Function
    ''' <summary>
    ''' Same raw "|" split, sent to fnDeleteUnUsedDP.
    ''' </summary>
    Public Function fnDeleteUnUsedDP() As Boolean
        With Dl
            .AccountList = Split(strAcNames, "|") '--Split Accounts
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnDeleteUnUsedDP()

        End With
    End Function
    ''' <summary>
    ''' Same raw "|" split, sent to fnDeleteUnUsedGroup.
    ''' </summary>
    Public Function fnDeleteUnUsedGroup() As Boolean
        With Dl
            .AccountList = Split(strAcNames, "|") '--Split Accounts
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnDeleteUnUsedGroup()

        End With
    End Function
    ''' <summary>
    ''' Same raw "|" split, sent to fnDeleteUnUsedPolicy.
    ''' </summary>
    Public Function fnDeleteUnUsedPolicy() As Boolean
        With Dl
            .AccountList = Split(strAcNames, "|") '--Split Accounts
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnDeleteUnUsedPolicy()

        End With
    End Function
    ''' <summary>
    ''' Same raw "|" split, sent to fnDeleteUnUsedSector.
    ''' </summary>
    Public Function fnDeleteUnUsedSector() As Boolean
        With Dl
            .AccountList = Split(strAcNames, "|") '--Split Accounts
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnDeleteUnUsedSector()

        End With
    End Function

    ''' <summary>
    ''' Any exception from the data layer is caught and Nothing is returned, so callers must check
    ''' for Nothing before using the DataSet.
    ''' </summary>
    Public Function fnGetBankTemplateNames() As DataSet
        Try
            With Dl
                .DBName = strdbname
                Return .fnGetBankTemplateNames()
            End With
        Catch ex As Exception

            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends ComId as LoggedCompanyId rather than as CompanyId.
    ''' </summary>
    Public Function fnGetAllGroupsIdName() As DataTable
        Dim dt As New DataTable
        With Dl
            .DBName = strdbname
            .LoggedCompanyId = intComId
            dt = .fnGetAllGroupsIdName()
            Return dt
        End With
    End Function

    ''' <summary>
    ''' Scoped by company and database only.
    ''' </summary>
    Public Function fnGetAccountForTrialBalance() As DataTable

        With Dl
            .CompanyId = intComId
            .DBName = strdbname
            Return .fnGetAccountForTrialBalance
        End With

    End Function
    ''' <summary>
    ''' Looks up by Name within the company and returns the data layer's table.
    ''' </summary>
    Public Function fnGetIdOfAcName() As DataTable
        Dim dt As New DataTable
        With Dl
            .DBName = strdbname
            .Name = strname
            .CompanyId = intComId
            dt = .fnGetIdOfAcName()
            Return dt
        End With
    End Function

    ''' <summary>
    ''' Returns the data layer's String for the company directly.
    ''' </summary>
    Public Function fnGetCapitalAcName() As String
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            Return .fnGetCapitalAcName()
        End With
    End Function
    ''' <summary>
    ''' Sends the current Name as Ac_Name, like fnGetAccountDtl.
    ''' </summary>
    Public Function fnValidationForTaxACandPartyHd() As DataSet
        With Dl
            .DBName = strdbname
            .Ac_Name = strname
            .CompanyId = intComId
            Return .fnValidationForTaxACandPartyHd
        End With
    End Function
    ''' <summary>
    ''' Every function dereferences Dl, so this constructor must run first; the instance then lives
    ''' as long as this object.
    ''' </summary>
    Public Sub New()
        Dl = New clsDataLayer
    End Sub

    ''' <summary>
    ''' Takes the account name as an argument instead of reading the Name property.
    ''' </summary>
    Public Function fnGetAccountDtlforEdit(strAcName As String) As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            Return .fnGetAccountDtlforEdit(strAcName)
        End With
    End Function
    Public Function fnFillDgvForAccountMasterCompanyVersion() As DataTable
        With Dl
            .DBName = strdbname

            .CompanyId = intComId
            Return .fnFillDgvForAccountMasterCompanyVersion()
        End With
    End Function
    ''' <summary>
    ''' Dl here is the same object as the With target, so the explicit qualifier changes nothing.
    ''' </summary>
    Public Function fnGetCapitalAc() As DataTable
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            Return Dl.fnGetCapitalAc
        End With
    End Function
    ''' <summary>
    ''' Saves only the CapitalAc flag for the account given by Id within the company.
    ''' </summary>
    Public Function fnSaveCapitalAc() As Boolean
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            .Id = intId
            .CapitalAc = blnCapitalAc
            Return Dl.fnSaveCapitalAc
        End With

    End Function
End Class
