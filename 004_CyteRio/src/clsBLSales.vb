' Holds every value for one accounting document (sales, purchase or expense invoices, job
' invoices, automatic periodic billing, and registers or vouchers built from them) as fields
' behind properties, and forwards them to a single DataLayer.clsDataLayer object. Each fn method
' copies the subset of fields it needs onto that object, calls the data-layer method of the same
' or a similar name, and returns its result. The two invoice saves then copy outputs back into
' TransactionNo, BillNo, FileName, ErrorMsg, Message and CashTransNo. Callers must therefore set
' properties first, call the method, and read outputs afterwards. Because the same data-layer
' object serves every call, anything a method does not assign keeps the value an earlier call left
' there, until fnGetFields replaces the object.
Option Strict Off
Imports SolleTix.Galnelin

''' <summary>
''' Each instance creates its own data-layer object through the clsDLPayment initializer. Two
''' instances never share forwarded settings, but successive calls on one instance do share them.
''' Company and period ids come in two pairs, CompanyID/PeriodID and
''' LoggedInCompanyId/LoggedInPeriodId, and each method reads only one of them. A caller must fill
''' the pair that the chosen method reads.
''' </summary>
Public Class clsBLSales
    ''' <summary>
    ''' Forwarded only by fnSaveInvoiceEntry, as KasarChanged. fnSaveInvoiceEntryJob does not send
    ''' it, so the job save leaves the data layer's KasarChanged at whatever an earlier save on this
    ''' instance set.
    ''' </summary>
    Public Property KasarChanged() As Boolean
        Get
            Return blnKasarChanged
        End Get
        Set(ByVal Value As Boolean)
            blnKasarChanged = Value
        End Set
    End Property
    Dim blnKasarChanged As Boolean
    ''' <summary>
    ''' Read only by fnSaveAutoBilling, which passes it on as PrintLUTdtls. No other save in this
    ''' class forwards it.
    ''' </summary>
    Public Property PrintLUTdtls() As Boolean
        Get
            Return blnPrintLUTdtls
        End Get
        Set(ByVal Value As Boolean)
            blnPrintLUTdtls = Value
        End Set
    End Property
    Dim blnPrintLUTdtls As Boolean

#Region "Property Block For JOB"

    ''' <summary>
    ''' Reaches the data layer only in fnSaveInvoiceEntryJob, where it is assigned to the property
    ''' spelled DoWhate.
    ''' </summary>
    Public Property DoWhat() As String
        Get
            Return strDoWhat
        End Get
        Set(ByVal Value As String)
            strDoWhat = Value
        End Set
    End Property
    Dim strDoWhat As String
    ''' <summary>
    ''' Like the other members of this region, it is sent only by fnSaveInvoiceEntryJob. Setting it
    ''' has no effect on fnSaveInvoiceEntry or fnSaveAutoBilling.
    ''' </summary>
    Public Property InvoiceStatus() As String
        Get
            Return strInvoiceStatus
        End Get
        Set(ByVal Value As String)
            strInvoiceStatus = Value
        End Set
    End Property
    Dim strInvoiceStatus As String
    ''' <summary>
    ''' FeesDueAmt and PrevFeesDueAmt are both forwarded unchanged by the job save. No difference
    ''' between them is computed here, so a caller editing a job invoice supplies both the new and
    ''' the earlier figure.
    ''' </summary>
    Public Property FeesDueAmt() As Double
        Get
            Return dblFeesDue
        End Get
        Set(ByVal Value As Double)
            dblFeesDue = Value
        End Set
    End Property
    Dim dblFeesDue As Double
    Public Property PrevFeesDueAmt() As Double
        Get
            Return dblPrevFeesDue
        End Get
        Set(ByVal Value As Double)
            dblPrevFeesDue = Value
        End Set
    End Property
    Dim dblPrevFeesDue As Double
    ''' <summary>
    ''' Forwarded as FeesRecd by the job save only; this class does no arithmetic with it.
    ''' </summary>
    Public Property FeesRecd() As Double
        Get
            Return dblFeesRecd
        End Get
        Set(ByVal Value As Double)
            dblFeesRecd = Value
        End Set
    End Property
    Dim dblFeesRecd As Double
    ''' <summary>
    ''' The setter keeps the caller's DataTable object itself, not a snapshot. Rows added or edited
    ''' after assignment are therefore what fnSaveInvoiceEntryJob later hands on. The same holds for
    ''' WorkStagesTable and FeesDueTable.
    ''' </summary>
    Public Property WorkdoneTable() As DataTable
        Get
            Return DtWorkdone
        End Get
        Set(ByVal Value As DataTable)
            DtWorkdone = Value
        End Set
    End Property
    Dim DtWorkdone As DataTable
    Public Property WorkStagesTable() As DataTable
        Get
            Return DtWorkStages
        End Get
        Set(ByVal Value As DataTable)
            DtWorkStages = Value
        End Set
    End Property
    Dim DtWorkStages As DataTable
    Public Property FeesDueTable() As DataTable
        Get
            Return DtFeesDue
        End Get
        Set(ByVal Value As DataTable)
            DtFeesDue = Value
        End Set
    End Property
    Dim DtFeesDue As DataTable
    ''' <summary>
    ''' Used as the lookup key by fnGetJobMasterDetailsData and sent with the job save. It must be
    ''' set before either call.
    ''' </summary>
    Public Property JobNo() As String
        Get
            Return strJobNo
        End Get
        Set(ByVal Value As String)
            strJobNo = Value
        End Set
    End Property
    Dim strJobNo As String


#End Region
#Region "Property Block For Autobilling"

    ''' <summary>
    ''' TaxHead2 and TaxAmt2 go out with both invoice saves. fnSaveAutoBilling sends only TaxHead2
    ''' with Tax1Per and Tax2Per, not an amount.
    ''' </summary>
    Public Property TaxHead2() As String
        Get
            Return strTaxHead2
        End Get
        Set(ByVal Value As String)
            strTaxHead2 = Value
        End Set
    End Property
    Dim strTaxHead2 As String
    Public Property TaxAmt2() As Double
        Get
            Return dblTaxAmt2
        End Get
        Set(ByVal Value As Double)
            dblTaxAmt2 = Value
        End Set
    End Property
    Dim dblTaxAmt2 As Double
    ''' <summary>
    ''' Tax1Per and Tax2Per are forwarded unchanged by both invoice saves and by fnSaveAutoBilling.
    ''' No amount is derived from them in this class.
    ''' </summary>
    Public Property Tax1Per() As Double
        Get
            Return dblTax1Per
        End Get
        Set(ByVal Value As Double)
            dblTax1Per = Value
        End Set
    End Property
    Dim dblTax1Per As Double
    Public Property Tax2Per() As Double
        Get
            Return dblTax2Per
        End Get
        Set(ByVal Value As Double)
            dblTax2Per = Value
        End Set
    End Property
    Dim dblTax2Per As Double
    ''' <summary>
    ''' IsGST and GSTCutoffdate are read only by fnSaveAutoBilling. fnGetGSTCutOffDate returns its
    ''' date as a String, so a caller filling GSTCutoffdate from it converts the text to a Date
    ''' first.
    ''' </summary>
    Public Property IsGST() As Boolean
        Get
            Return blnIsGST
        End Get
        Set(ByVal Value As Boolean)
            blnIsGST = Value
        End Set
    End Property
    Dim blnIsGST As Boolean
    Public Property GSTCutoffdate() As Date
        Get
            Return dtGSTCutoffdate
        End Get
        Set(ByVal Value As Date)
            dtGSTCutoffdate = Value
        End Set
    End Property
    Dim dtGSTCutoffdate As Date
    ''' <summary>
    ''' Not read by any method in this class; only Eligibility and GSTCategory reach the data layer,
    ''' through fnSaveInvoiceEntry.
    ''' </summary>
    Public Property EligibleForCredit() As Boolean
        Get
            Return blnEligibleForCredit
        End Get
        Set(ByVal Value As Boolean)
            blnEligibleForCredit = Value
        End Set
    End Property
    Dim blnEligibleForCredit As Boolean
    Public Property Eligibility() As String
        Get
            Return strEligibility
        End Get
        Set(ByVal Value As String)
            strEligibility = Value
        End Set
    End Property
    Dim strEligibility As String
    ''' <summary>
    ''' Sent only by fnSaveInvoiceEntry. The job save does not assign the data layer's GSTCategory
    ''' or Eligibility.
    ''' </summary>
    Public Property GSTCategory() As String
        Get
            Return strGSTCategory
        End Get
        Set(ByVal Value As String)
            strGSTCategory = Value
        End Set
    End Property
    Dim strGSTCategory As String
    ''' <summary>
    ''' Sent with DBName by fnSaveAutoBilling and fnGetAutoBillingCheckList, so these two calls
    ''' receive both the current and this second database name.
    ''' </summary>
    Public Property PrevYrDatabase() As String
        Get
            Return strPrevYrDatabase
        End Get
        Set(ByVal Value As String)
            strPrevYrDatabase = Value
        End Set
    End Property
    Dim strPrevYrDatabase As String
    ''' <summary>
    ''' PeriodStartDate and PeriodEndDate feed only the autobilling save and checklist. Those same
    ''' calls take their bill end date from EndDate, the register and grid calls use SDate/EDate,
    ''' and the invoice saves use BillSDate/BillEDate. Setting one pair does not fill any other.
    ''' </summary>
    Public Property PeriodStartDate() As Date
        Get
            Return dtPeriodStartDate
        End Get
        Set(ByVal Value As Date)
            dtPeriodStartDate = Value
        End Set
    End Property
    Dim dtPeriodStartDate As Date
    Public Property PeriodEndDate() As Date
        Get
            Return dtPeriodEndDate
        End Get
        Set(ByVal Value As Date)
            dtPeriodEndDate = Value
        End Set
    End Property
    Dim dtPeriodEndDate As Date
    ''' <summary>
    ''' Forwarded by both invoice saves; autobilling does not send it.
    ''' </summary>
    Public Property RegularBill() As Boolean
        Get
            Return blnRegularBill
        End Get
        Set(ByVal Value As Boolean)
            blnRegularBill = Value
        End Set
    End Property
    Dim blnRegularBill As Boolean
    ''' <summary>
    ''' Sent as AC_M_Q_S_Y by both fnSaveAutoBilling and fnGetAutoBillingCheckList. The value is
    ''' passed through as given, without any check here.
    ''' </summary>
    Public Property AC_M_Q_S_Y() As String
        Get
            Return strAC_M_Q_S_Y
        End Get
        Set(ByVal Value As String)
            strAC_M_Q_S_Y = Value
        End Set
    End Property
    Dim strAC_M_Q_S_Y As String
    ''' <summary>
    ''' KKCessHead and KKCessPer are used only by fnSaveAutoBilling. KKCessAmt is used only by the
    ''' two invoice saves.
    ''' </summary>
    Public Property KKCessHead() As String
        Get
            Return strKKCessHead
        End Get
        Set(ByVal Value As String)
            strKKCessHead = Value
        End Set
    End Property
    Dim strKKCessHead As String
    Public Property KKCessPer() As Double
        Get
            Return dblKKCessPer
        End Get
        Set(ByVal Value As Double)
            dblKKCessPer = Value
        End Set
    End Property
    Dim dblKKCessPer As Double
    Public Property KKCessAmt() As Double
        Get
            Return dblKKCessAmt
        End Get
        Set(ByVal Value As Double)
            dblKKCessAmt = Value
        End Set
    End Property
    Dim dblKKCessAmt As Double
#End Region


    ''' <summary>
    ''' Sent by both invoice saves. The Date default applies if it is never set.
    ''' </summary>
    Public Property CreditedDate() As Date
        Get
            Return dtCreditedDate
        End Get
        Set(ByVal Value As Date)
            dtCreditedDate = Value
        End Set
    End Property
    Dim dtCreditedDate As Date

#Region " PROPERTY BLOCK FOR SERVVICE TAX INVOICE"
    ''' <summary>
    ''' RCess, RKKCess, RNetAmt and RServTax are forwarded as-is by fnSaveInvoiceEntry and
    ''' fnSaveInvoiceEntryJob; nothing in this class computes them.
    ''' </summary>
    Public Property RCess() As Double
        Get
            Return dblRCess
        End Get
        Set(ByVal Value As Double)
            dblRCess = Value
        End Set
    End Property
    Dim dblRCess As Double

    Public Property RKKCess() As Double
        Get
            Return dblRKKCess
        End Get
        Set(ByVal Value As Double)
            dblRKKCess = Value
        End Set
    End Property
    Dim dblRKKCess As Double

    Public Property RNetAmt() As Double
        Get
            Return dblRNetAmt
        End Get
        Set(ByVal Value As Double)
            dblRNetAmt = Value
        End Set
    End Property
    Dim dblRNetAmt As Double

    Public Property RServTax() As Double
        Get
            Return dblRServTax
        End Get
        Set(ByVal Value As Double)
            dblRServTax = Value
        End Set
    End Property
    Dim dblRServTax As Double

    ''' <summary>
    ''' Read only by fnSaveAutoBilling, as the data layer's CessAccount.
    ''' </summary>
    Public Property CessAccount() As String
        Get
            Return strCessAccount
        End Get
        Set(ByVal Value As String)
            strCessAccount = Value
        End Set
    End Property
    Dim strCessAccount As String

    ''' <summary>
    ''' fnSaveAutoBilling fills the data layer's HECessAccount from HECessHead, not from this
    ''' property, and no method here reads this one. For automatic billing, set HECessHead.
    ''' </summary>
    Public Property HECessAccount() As String
        Get
            Return strHECessAccount
        End Get
        Set(ByVal Value As String)
            strHECessAccount = Value
        End Set
    End Property
    Dim strHECessAccount As String
#End Region

#Region "PRIVATE DECLARATION"

    Private strSupportDoc As String
    ''' <summary>
    ''' Holds the text user given through User. fnDeleteTrans sends this value as UserId, while
    ''' every other call that sends a user id uses the Integer UserID.
    ''' </summary>
    Private StrUser As String
    Private strReportType As String
    Private strScheme As String
    Private strPartyExcise As String
    Private intGrpCoId As Integer
    Private strDBName As String
    Private blnCashRecd As Boolean
    Private strCashAc As String
    Private strCashTransNo As String
    Private intNo As Integer
    Private strOrg_Prefix As String
    Private strCurrent_Prefix As String
    Private strOrgParty As String
    Private dblExcisePer As Double
    Private dblDiscPer As Double
    Private dblPrevAmt As Double
    ''' <summary>
    ''' The one data-layer object that every fn method configures and calls. It is created with the
    ''' instance and replaced only inside fnGetFields. After that replacement, every property
    ''' earlier calls had set on the old object is gone.
    ''' </summary>
    Private clsDLPayment As New DataLayer.clsDataLayer
    Private StrFormType As String
    Private strDisp_Thru As String
    Private strLRImgURL As String
    Private strDoc_Thru As String
    Private intCases As Integer
    Private dblWeight As Double
    Private dtTaxDltDt As DataTable
    Private strRdPermitNo As String
    Private strExciseGpNo As String
    Private dtExciseGp As Date
    Private strComment As String
    Private strPreExciseDRCR As String
    Private strPreTaxDRCR As String
    ''' <summary>
    ''' A Public field that also backs GpDate, so code may change it either way. No method here
    ''' forwards it.
    ''' </summary>
    Public intGpDate As Integer
    Private blnInsurance As Boolean
    Private strProTaxDRCR As String
    Private strKasarDRCR As String
    Private dtStartDate As Date
    Private dtEndDate As Date
    Private chrSaleType As Char
    Private dblFinalAmount As Double
    ''' <summary>
    ''' Public and also behind CostCenter. Both invoice saves forward it as CostCenter.
    ''' </summary>
    Public strCostCenter As String
    ''' <summary>
    ''' Public storage behind StationaryDetails. None of the methods shown reads it.
    ''' </summary>
    Public dtstationary As DataTable
    Private strKasarHead As String
    Private strItemName As String
    Private strHECessHead As String
    Private strGodown As String
    Private strDrCrNoteDtls As String
    Private dblDrCrNoteAmt As Double
    Private dblPretaxPer As Double
    Private dblProtaxPer As Double
    ''' <summary>
    ''' Public field that also backs GpNo; it is not forwarded by any method here.
    ''' </summary>
    Public strGpNo As String
    Private strFileName As String
    Private strTakenBy As String
    Private strDiscountName As String
    Private strAddlDiscountName As String
    Private dblDiscountAmt As Double
    Private dblAddlDiscountAmt As Double
    Private dblAddlDiscPer As Double
    Private strSalesMan As String
    Private strView As String
    ''' <summary>
    ''' Public field behind isLrDate. Both invoice saves send it twice, as the data layer's isLrDate
    ''' and isLrDateChecked.
    ''' </summary>
    Public isLrDateChecked As Boolean
    Private strOrdTransNo As String
    Private strOrderNo As String
    ''' <summary>
    ''' Shared by the Doc_ID and DocumentID properties. Setting either changes the document id that
    ''' nearly every fn method forwards as Doc_ID.
    ''' </summary>
    Private intDocID As Integer
    Private chrMode As Char
    Private strAgainstform As String
    Private dtOrderDt As Date
    Private dblHdrAmt As Double
    ''' <summary>
    ''' Integer despite the dt prefix, exposed as DueDateInvoice and forwarded unchanged by both
    ''' invoice saves. The BillDateInvoice counterpart below is not forwarded by any method.
    ''' </summary>
    Private dtDueDateInvoice As Integer
    Private dtBillDateInvoice As Integer
    Private strPartyHead As String
    Private blnIsOMS As Boolean
    Private dtpSDate As Date
    Private dtpEDate As Date
    ''' <summary>
    ''' Filled from the data layer's ErrorMessage after each invoice save. A caller inspects
    ''' ErrorMsg when a save returns False.
    ''' </summary>
    Private strErrorMsg As String
    Private strEx_GpNo As String
    Private dblEx_Basic As Double
    Private dblEx_BedPerc As Double
    Private dblEx_Bed As Double
    Private dblEx_CessPerc As Double
    Private dblEx_Cess As Double
    Private dblEx_HseCessPerc As Double
    Private dblEX_HseCess As Double
    Private dblEx_OthDuty As Double
    Private strEx_Particulars As String
    Private strEx_CHSHNo As String
    Private strImagePath As String
#End Region

#Region "PROPERTY BLOCK FOR ACCOUNTS MASTER"

    ''' <summary>
    ''' Read by the grids, registers, sales details, duplicate checks, voucher prints, job lookups
    ''' and both invoice saves. CompanyID (intComID) is used instead by the on-load source, combo,
    ''' GST party details, delete, autobilling, billing accounts and the billing prints.
    ''' </summary>
    Dim intLoggedInCompanyId As Integer
    ''' <summary>
    ''' Sent only by the invoice saves and fnIsDuplicateBill. The on-load source, autobilling save
    ''' and checklist use PeriodID instead.
    ''' </summary>
    Dim intLoggedInPeriodId As Integer
    Dim strDocType As String
    Dim strType As String
    Dim strACName As String
    Dim strSalesHead As String
    Dim strPrevAcName As String
    Dim intComID As Integer
    Dim strPrefix As String
    Dim intPeriodID As Integer
    Dim dtTransDate As Date
    Dim intTrhID As Integer
    Dim strDRCR As String
    Dim strPrevDRCR As String
    Dim IntCCID As Integer
    Dim dblAmount As Double
    Dim dblPrevAmount As Double
    Dim strPaidTo As String
    Dim strAuditRemark As String
    Dim blnMemo As Boolean
    Dim blnLockStatus As Boolean
    Dim strBillNo As String
    Dim strChqNo As String
    Dim strChallanNo As String
    ''' <summary>
    ''' Held as a String, like the challan and cheque dates below. The invoice saves pass the text
    ''' on as BillDate and ChequeDate with no date parsing here.
    ''' </summary>
    Dim dtBillDate As String
    Dim dtChallanDate As String
    Dim dtEntryDetails As DataTable
    ''' <summary>
    ''' The Integer user id that both invoice saves, autobilling, its checklist and fnCallVoucer
    ''' forward as UserId.
    ''' </summary>
    Dim IntUserID As Integer
    Dim strDelIDs As String
    Dim intTrdID As Integer
    Dim strNarration As String
    Dim strSupPlace As String
    Dim strTransactionNo As String
    Dim strRemarks As String
    ''' <summary>
    ''' Filter text passed as Criteria to the grid, register, expense and service-tax report calls.
    ''' The class uses it as given, with no escaping or validation.
    ''' </summary>
    Dim strCriteria As String
    Dim strPRA As String
    Dim blnNarComPeriod As Boolean
    ''' <summary>
    ''' Set from the data layer's Message after both invoice saves, fnDeleteTrans and
    ''' fnSaveAutoBilling. A caller reads Message only after one of those calls.
    ''' </summary>
    Dim StrMsg As String
    Dim strTDSNature As String
    Dim dblPreExciseAmt As Double
    Dim dblPreExcisePer As Double
    Dim strPreExciseHead As String
    Dim DtRollDetails As DataTable
    Dim DtItemDetails As DataTable
    Dim DtOrderDetails As DataTable
    Dim strItemType As String
    Dim strJobType As String
    Dim strLRNO As String
    Dim dtLRDate As Date
    Dim strVehNo As String
    Dim dblIssueTime As Double
    Dim strDespThrou As String
    Dim strFrieghtDetails As String
    Dim strAgainstFormNo As String
    Dim strExciseHead As String
    Dim strTaxHead As String
    Dim strPreTaxHead As String
    Dim strProTaxHead As String
    Dim dblExciseAmt As Double
    Dim dblCessAmt As Double
    Dim dblHECessAmt As Double
    Dim dblPreTaxAmt As Double
    Dim dblProTaxAmt As Double
    Dim dblTaxAmt As Double
    Dim dblKasarAmt As Double
    Dim DtGRNDetails As DataTable
    Dim strGRNNos As String
    Dim dblNetAmt As Double
    ''' <summary>
    ''' Exposed as CompanyMAH and forwarded by both invoice saves.
    ''' </summary>
    Dim pbstrCompany As String
    Dim dblTaxableAmt As Double
    Dim dtpBillSDate As Date
    Dim dtpBillEDate As Date
    Dim dblRate As Double
    Dim dtChqDate As String
    ''' <summary>
    ''' Exposed as BillUnderReverseCal. Only fnSaveInvoiceEntry forwards it; the job save does not.
    ''' </summary>
    Dim blnBillUnderReverseCal As Boolean
    Private blnAsPerBilling As Boolean

#End Region

#Region "PROPERTY BLOCK"

    ''' <summary>
    ''' Forwarded by both invoice saves as SupportDoc.
    ''' </summary>
    Public Property SupportDoc() As String
        Get
            Return strSupportDoc
        End Get
        Set(ByVal Value As String)
            strSupportDoc = Value
        End Set
    End Property
    ''' <summary>
    ''' This text value is what fnDeleteTrans sends as UserId. With Option Strict Off the assignment
    ''' compiles whatever the data layer's property type.
    ''' </summary>
    Public Property User() As String
        Get
            Return StrUser
        End Get
        Set(ByVal Value As String)
            StrUser = Value
        End Set
    End Property
    Public Property ReportType() As String
        Get
            Return strReportType
        End Get
        Set(ByVal Value As String)
            strReportType = Value
        End Set
    End Property
    Public Property PartyExcise() As String
        Get
            Return strPartyExcise
        End Get
        Set(ByVal Value As String)
            strPartyExcise = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as GrpCompanyId by both invoice saves, fnSaveAutoBilling and fnGetBillingAccounts.
    ''' </summary>
    Public Property GrpCoId() As Integer
        Get
            Return intGrpCoId
        End Get
        Set(ByVal Value As Integer)
            intGrpCoId = Value
        End Set
    End Property
    ''' <summary>
    ''' Every method that calls the data layer assigns DBName first, except
    ''' fngetAutocompleteDataSource. That method relies on the DBName an earlier call left on the
    ''' data-layer object.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property
    ''' <summary>
    ''' CashRecd and CashAc go out with both invoice saves. CashTransNo goes out and is read back
    ''' afterwards, so after a save this property holds the data layer's CashTransNo.
    ''' </summary>
    Public Property CashRecd() As Boolean
        Get
            Return blnCashRecd
        End Get
        Set(ByVal Value As Boolean)
            blnCashRecd = Value
        End Set
    End Property
    Public Property CashAc() As String
        Get
            Return strCashAc
        End Get
        Set(ByVal Value As String)
            strCashAc = Value
        End Set
    End Property
    Public Property CashTransNo() As String
        Get
            Return strCashTransNo
        End Get
        Set(ByVal Value As String)
            strCashTransNo = Value
        End Set
    End Property
    ''' <summary>
    ''' No, Org_prefix, Current_Prefix and OrgParty travel only with the two invoice saves.
    ''' </summary>
    Public Property No() As Integer
        Get
            Return intNo
        End Get
        Set(ByVal Value As Integer)
            intNo = Value
        End Set
    End Property
    Public Property Org_prefix() As String
        Get
            Return strOrg_Prefix
        End Get
        Set(ByVal Value As String)
            strOrg_Prefix = Value
        End Set
    End Property
    Public Property Current_Prefix() As String
        Get
            Return strCurrent_Prefix
        End Get
        Set(ByVal Value As String)
            strCurrent_Prefix = Value
        End Set
    End Property
    Public Property OrgParty() As String
        Get
            Return strOrgParty
        End Get
        Set(ByVal Value As String)
            strOrgParty = Value
        End Set
    End Property
    Public Property ExcisePer() As Double
        Get
            Return dblExcisePer
        End Get
        Set(ByVal Value As Double)
            dblExcisePer = Value
        End Set
    End Property
    Public Property DiscPer() As Double
        Get
            Return dblDiscPer
        End Get
        Set(ByVal Value As Double)
            dblDiscPer = Value
        End Set
    End Property
    ''' <summary>
    ''' Separate from PrevAmount below. The invoice saves send PrevAmt, while fnSaveAutoBilling
    ''' sends its current Amount as PrevAmount and never reads this property.
    ''' </summary>
    Public Property PrevAmt() As Double
        Get
            Return dblPrevAmt
        End Get
        Set(ByVal Value As Double)
            dblPrevAmt = Value
        End Set
    End Property
    Public Property FormType() As String
        Get
            Return StrFormType
        End Get
        Set(ByVal Value As String)
            StrFormType = Value
        End Set
    End Property
    Public Property Disp_Thru() As String
        Get
            Return strDisp_Thru
        End Get
        Set(ByVal Value As String)
            strDisp_Thru = Value
        End Set
    End Property
    Public Property LRImgURL() As String
        Get
            Return strLRImgURL
        End Get
        Set(ByVal Value As String)
            strLRImgURL = Value
        End Set
    End Property
    Public Property Doc_Thru() As String
        Get
            Return strDoc_Thru
        End Get
        Set(ByVal Value As String)
            strDoc_Thru = Value
        End Set
    End Property
    Public Property Cases() As Integer
        Get
            Return intCases
        End Get
        Set(ByVal Value As Integer)
            intCases = Value
        End Set
    End Property
    Public Property Weight() As Double
        Get
            Return dblWeight
        End Get
        Set(ByVal Value As Double)
            dblWeight = Value
        End Set
    End Property
    ''' <summary>
    ''' The DataTable itself is passed as TaxDltDt by both invoice saves.
    ''' </summary>
    Public Property TaxDltDt() As DataTable
        Get
            Return dtTaxDltDt
        End Get
        Set(ByVal Value As DataTable)
            dtTaxDltDt = Value
        End Set
    End Property
    Public Property RdPermitNo() As String
        Get
            Return strRdPermitNo
        End Get
        Set(ByVal Value As String)
            strRdPermitNo = Value
        End Set
    End Property
    Public Property ExciseGpNo() As String
        Get
            Return strExciseGpNo
        End Get
        Set(ByVal Value As String)
            strExciseGpNo = Value
        End Set
    End Property
    Public Property ExciseGpDate() As Date
        Get
            Return dtExciseGp
        End Get
        Set(ByVal Value As Date)
            dtExciseGp = Value
        End Set
    End Property
    Public Property Comment() As String
        Get
            Return strComment
        End Get
        Set(ByVal Value As String)
            strComment = Value
        End Set
    End Property
    Public Property PreExciseDRCR() As String
        Get
            Return strPreExciseDRCR
        End Get
        Set(ByVal Value As String)
            strPreExciseDRCR = Value
        End Set
    End Property
    Public Property PreTaxDRCR() As String
        Get
            Return strPreTaxDRCR
        End Get
        Set(ByVal Value As String)
            strPreTaxDRCR = Value
        End Set
    End Property
    ''' <summary>
    ''' Integer-typed and backed by the Public field intGpDate.
    ''' </summary>
    Public Property GpDate() As Integer
        Get
            Return intGpDate
        End Get
        Set(ByVal Value As Integer)
            intGpDate = Value
        End Set
    End Property
    Public Property Insurance() As Boolean
        Get
            Return blnInsurance
        End Get
        Set(ByVal Value As Boolean)
            blnInsurance = Value
        End Set
    End Property
    Public Property ProTaxDRCR() As String
        Get
            Return strProTaxDRCR
        End Get
        Set(ByVal Value As String)
            strProTaxDRCR = Value
        End Set
    End Property
    Public Property KasarDRCR() As String
        Get
            Return strKasarDRCR
        End Get
        Set(ByVal Value As String)
            strKasarDRCR = Value
        End Set
    End Property
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property
    Public Property SaleType() As Char
        Get
            Return chrSaleType
        End Get
        Set(ByVal Value As Char)
            chrSaleType = Value
        End Set
    End Property
    Public Property FinalAmount() As Double
        Get
            Return dblFinalAmount
        End Get
        Set(ByVal Value As Double)
            dblFinalAmount = Value
        End Set
    End Property
    Public Property CostCenter() As String
        Get
            Return strCostCenter
        End Get
        Set(ByVal Value As String)
            strCostCenter = Value
        End Set
    End Property
    Public Property StationaryDetails() As DataTable
        Get
            Return dtstationary
        End Get
        Set(ByVal Value As DataTable)
            dtstationary = Value
        End Set
    End Property
    Public Property KasarHead() As String
        Get
            Return strKasarHead
        End Get
        Set(ByVal Value As String)
            strKasarHead = Value
        End Set
    End Property
    Public Property ItemName() As String
        Get
            Return strItemName
        End Get
        Set(ByVal Value As String)
            strItemName = Value
        End Set
    End Property
    Public Property HECessHead() As String
        Get
            Return strHECessHead
        End Get
        Set(ByVal Value As String)
            strHECessHead = Value
        End Set
    End Property
    Public Property Godown() As String
        Get
            Return strGodown
        End Get
        Set(ByVal Value As String)
            strGodown = Value
        End Set
    End Property
    Public Property DrCrNoteDtls() As String
        Get
            Return strDrCrNoteDtls
        End Get
        Set(ByVal Value As String)
            strDrCrNoteDtls = Value
        End Set
    End Property
    Public Property DrCrNoteAmt() As Double
        Get
            Return dblDrCrNoteAmt
        End Get
        Set(ByVal Value As Double)
            dblDrCrNoteAmt = Value
        End Set
    End Property
    Public Property PreTaxPer() As Double
        Get
            Return dblPretaxPer
        End Get
        Set(ByVal Value As Double)
            dblPretaxPer = Value
        End Set
    End Property
    Public Property ProTaxPer() As Double
        Get
            Return dblProtaxPer
        End Get
        Set(ByVal Value As Double)
            dblProtaxPer = Value
        End Set
    End Property
    Public Property GpNo() As String
        Get
            Return strGpNo
        End Get
        Set(ByVal Value As String)
            strGpNo = Value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return strFileName
        End Get
        Set(ByVal Value As String)
            strFileName = Value
        End Set
    End Property
    Public Property TakenBy() As String
        Get
            Return strTakenBy
        End Get
        Set(ByVal Value As String)
            strTakenBy = Value
        End Set
    End Property
    Public Property DiscountName() As String
        Get
            Return strDiscountName
        End Get
        Set(ByVal Value As String)
            strDiscountName = Value
        End Set
    End Property
    Public Property AddlDiscountName() As String
        Get
            Return strAddlDiscountName
        End Get
        Set(ByVal Value As String)
            strAddlDiscountName = Value
        End Set
    End Property
    Public Property DiscountAmt() As Double
        Get
            Return dblDiscountAmt
        End Get
        Set(ByVal Value As Double)
            dblDiscountAmt = Value
        End Set
    End Property
    Public Property AddlDiscountAmt() As Double
        Get
            Return dblAddlDiscountAmt
        End Get
        Set(ByVal Value As Double)
            dblAddlDiscountAmt = Value
        End Set
    End Property
    Public Property AddlDiscPer() As Double
        Get
            Return dblAddlDiscPer
        End Get
        Set(ByVal Value As Double)
            dblAddlDiscPer = Value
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
    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal Value As String)
            strView = Value
        End Set
    End Property
    Public Property isLrDate() As Boolean
        Get
            Return isLrDateChecked
        End Get
        Set(ByVal Value As Boolean)
            isLrDateChecked = Value
        End Set
    End Property
    Public Property OrdTransNo() As String
        Get
            Return strOrdTransNo
        End Get
        Set(ByVal Value As String)
            strOrdTransNo = Value
        End Set
    End Property
    Public Property OrderNo() As String
        Get
            Return strOrderNo
        End Get
        Set(ByVal Value As String)
            strOrderNo = Value
        End Set
    End Property
    Public Property Doc_ID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property
    ''' <summary>
    ''' A Char held in chrMode. It is not forwarded by any method in this class.
    ''' </summary>
    Public Property CMode() As Char
        Get
            Return chrMode
        End Get
        Set(ByVal Value As Char)
            chrMode = Value
        End Set
    End Property
    Public Property Againstform() As String
        Get
            Return strAgainstform
        End Get
        Set(ByVal Value As String)
            strAgainstform = Value
        End Set
    End Property
    Public Property OrderDt() As Date
        Get
            Return dtOrderDt
        End Get
        Set(ByVal Value As Date)
            dtOrderDt = Value
        End Set
    End Property
    Public Property HdrAmt() As Double
        Get
            Return dblHdrAmt
        End Get
        Set(ByVal Value As Double)
            dblHdrAmt = Value
        End Set
    End Property
    ''' <summary>
    ''' An Integer held in dtDueDateInvoice and forwarded by the invoice saves as DueDateInvoice.
    ''' </summary>
    Public Property DueDateInvoice() As Integer
        Get
            Return dtDueDateInvoice
        End Get
        Set(ByVal Value As Integer)
            dtDueDateInvoice = Value
        End Set
    End Property
    Public Property BillDateInvoice() As Integer
        Get
            Return dtBillDateInvoice
        End Get
        Set(ByVal Value As Integer)
            dtBillDateInvoice = Value
        End Set
    End Property
    Public Property PartyHead() As String
        Get
            Return strPartyHead
        End Get
        Set(ByVal Value As String)
            strPartyHead = Value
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
    ''' <summary>
    ''' SDate and EDate bound the grid and register queries. fnGetItemRateOfLastBill also uses SDate
    ''' alone.
    ''' </summary>
    Public Property SDate() As Date
        Get
            Return dtpSDate
        End Get
        Set(ByVal Value As Date)
            dtpSDate = Value
        End Set
    End Property
    Public Property EDate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal Value As Date)
            dtpEDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Written twice after each invoice save, from the same ErrorMessage, so it reflects the latest
    ''' save on this instance.
    ''' </summary>
    Public Property ErrorMsg() As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal Value As String)
            strErrorMsg = Value
        End Set
    End Property
    ''' <summary>
    ''' The EX_ and Ex_ properties are sent by both invoice saves. For EX_HseCess, Ex_OthDuty,
    ''' Ex_Particulars and Ex_CHSHNo the saves read these properties rather than their fields, which
    ''' gives the same values.
    ''' </summary>
    Public Property EX_GpNo() As String
        Get
            Return strEx_GpNo
        End Get
        Set(ByVal Value As String)
            strEx_GpNo = Value
        End Set
    End Property
    Public Property EX_Basic() As Double
        Get
            Return dblEx_Basic
        End Get
        Set(ByVal Value As Double)
            dblEx_Basic = Value
        End Set
    End Property
    Public Property Ex_BedPerc() As Double
        Get
            Return dblEx_BedPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_BedPerc = Value
        End Set
    End Property
    Public Property Ex_Bed() As Double
        Get
            Return dblEx_Bed
        End Get
        Set(ByVal Value As Double)
            dblEx_Bed = Value
        End Set
    End Property
    Public Property Ex_CessPerc() As Double
        Get
            Return dblEx_CessPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_CessPerc = Value
        End Set
    End Property
    Public Property Ex_Cess() As Double
        Get
            Return dblEx_Cess
        End Get
        Set(ByVal Value As Double)
            dblEx_Cess = Value
        End Set
    End Property
    Public Property Ex_HseCessPerc() As Double
        Get
            Return dblEx_HseCessPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_HseCessPerc = Value
        End Set
    End Property
    Public Property EX_HseCess() As Double
        Get
            Return dblEX_HseCess
        End Get
        Set(ByVal Value As Double)
            dblEX_HseCess = Value
        End Set
    End Property
    Public Property Ex_OthDuty() As Double
        Get
            Return dblEx_OthDuty
        End Get
        Set(ByVal Value As Double)
            dblEx_OthDuty = Value
        End Set
    End Property
    Public Property Ex_Particulars() As String
        Get
            Return strEx_Particulars
        End Get
        Set(ByVal Value As String)
            strEx_Particulars = Value
        End Set
    End Property
    Public Property Ex_CHSHNo() As String
        Get
            Return strEx_CHSHNo
        End Get
        Set(ByVal Value As String)
            strEx_CHSHNo = Value
        End Set
    End Property
    ''' <summary>
    ''' Forwarded as ImagePath by fnGetBillingForLorlafenFA, fnGetBillingForJOB and fnCallVoucer
    ''' only.
    ''' </summary>
    Public Property ImagePath() As String
        Get
            Return strImagePath
        End Get
        Set(ByVal Value As String)
            strImagePath = Value
        End Set
    End Property
    Public Property Scheme() As String
        Get
            Return strScheme
        End Get
        Set(ByVal Value As String)
            strScheme = Value
        End Set
    End Property
    ''' <summary>
    ''' The company id most lookups and both invoice saves forward. It is distinct from CompanyID,
    ''' so setting one leaves the other at its previous value.
    ''' </summary>
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInPeriodId = Value
        End Set
    End Property
    ''' <summary>
    ''' Same storage as Doc_ID, so the two names are interchangeable.
    ''' </summary>
    Public Property DocumentID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property
    Public Property DocumentType() As String
        Get
            Return strDocType
        End Get
        Set(ByVal Value As String)
            strDocType = Value
        End Set
    End Property
    Public Property [Type]() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property
    Public Property SalesHead() As String
        Get
            Return strSalesHead
        End Get
        Set(ByVal Value As String)
            strSalesHead = Value
        End Set
    End Property
    Public Property PrevAccountName() As String
        Get
            Return strPrevAcName
        End Get
        Set(ByVal Value As String)
            strPrevAcName = Value
        End Set
    End Property
    ''' <summary>
    ''' The company id used by the on-load source, combo, GST details, delete, autobilling, billing
    ''' accounts and billing prints. fnGetItemRateOfLastBill sends it as CompanyId.
    ''' </summary>
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property
    Public Property Prefix() As String
        Get
            Return strPrefix
        End Get
        Set(ByVal Value As String)
            strPrefix = Value
        End Set
    End Property
    ''' <summary>
    ''' Forwarded only by fngetDataSourceOnLoad, fnSaveAutoBilling and fnGetAutoBillingCheckList.
    ''' </summary>
    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal Value As Integer)
            intPeriodID = Value
        End Set
    End Property
    Public Property TransactionDate() As Date
        Get
            Return dtTransDate
        End Get
        Set(ByVal Value As Date)
            dtTransDate = Value
        End Set
    End Property
    Public Property TransHdrID() As Integer
        Get
            Return intTrhID
        End Get
        Set(ByVal Value As Integer)
            intTrhID = Value
        End Set
    End Property
    ''' <summary>
    ''' Forwarded by the invoice saves. fnSaveAutoBilling ignores it and always sends "C".
    ''' </summary>
    Public Property DR_CR() As String
        Get
            Return strDRCR
        End Get
        Set(ByVal Value As String)
            strDRCR = Value
        End Set
    End Property
    Public Property PrevDR_CR() As String
        Get
            Return strPrevDRCR
        End Get
        Set(ByVal Value As String)
            strPrevDRCR = Value
        End Set
    End Property
    Public Property CC_ID() As Integer
        Get
            Return IntCCID
        End Get
        Set(ByVal Value As Integer)
            IntCCID = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent by both invoice saves. fnSaveAutoBilling sends it twice, as Amount and as PrevAmount,
    ''' so both carry the same figure there.
    ''' </summary>
    Public Property Amount() As Double
        Get
            Return dblAmount
        End Get
        Set(ByVal Value As Double)
            dblAmount = Value
        End Set
    End Property
    Public Property PrevAmount() As Double
        Get
            Return dblPrevAmount
        End Get
        Set(ByVal Value As Double)
            dblPrevAmount = Value
        End Set
    End Property
    Public Property Paid_To() As String
        Get
            Return strPaidTo
        End Get
        Set(ByVal Value As String)
            strPaidTo = Value
        End Set
    End Property
    Public Property AuditRemark() As String
        Get
            Return strAuditRemark
        End Get
        Set(ByVal Value As String)
            strAuditRemark = Value
        End Set
    End Property
    Public Property IsMemo() As Boolean
        Get
            Return blnMemo
        End Get
        Set(ByVal Value As Boolean)
            blnMemo = Value
        End Set
    End Property
    Public Property Lock_Status() As Boolean
        Get
            Return blnLockStatus
        End Get
        Set(ByVal Value As Boolean)
            blnLockStatus = Value
        End Set
    End Property
    Public Property BillNo() As String
        Get
            Return strBillNo
        End Get
        Set(ByVal Value As String)
            strBillNo = Value
        End Set
    End Property
    Public Property ChqNo() As String
        Get
            Return strChqNo
        End Get
        Set(ByVal Value As String)
            strChqNo = Value
        End Set
    End Property
    Public Property ChallanNo() As String
        Get
            Return strChallanNo
        End Get
        Set(ByVal Value As String)
            strChallanNo = Value
        End Set
    End Property
    ''' <summary>
    ''' A String, passed as text without conversion.
    ''' </summary>
    Public Property BillDate() As String
        Get
            Return dtBillDate
        End Get
        Set(ByVal Value As String)
            dtBillDate = Value
        End Set
    End Property
    Public Property ChallanDate() As String
        Get
            Return dtChallanDate
        End Get
        Set(ByVal Value As String)
            dtChallanDate = Value
        End Set
    End Property
    Public Property EntryTable() As DataTable
        Get
            Return dtEntryDetails
        End Get
        Set(ByVal Value As DataTable)
            dtEntryDetails = Value
        End Set
    End Property
    Public Property UserID() As Integer
        Get
            Return IntUserID
        End Get
        Set(ByVal Value As Integer)
            IntUserID = Value
        End Set
    End Property
    Public Property DeletedIds() As String
        Get
            Return strDelIDs
        End Get
        Set(ByVal Value As String)
            strDelIDs = Value
        End Set
    End Property
    Public Property FirstTrdID() As Integer
        Get
            Return intTrdID
        End Get
        Set(ByVal Value As Integer)
            intTrdID = Value
        End Set
    End Property
    Public Property Narration() As String
        Get
            Return strNarration
        End Get
        Set(ByVal Value As String)
            strNarration = Value
        End Set
    End Property
    Public Property SupPlace() As String
        Get
            Return strSupPlace
        End Get
        Set(ByVal Value As String)
            strSupPlace = Value
        End Set
    End Property
    ''' <summary>
    ''' Both input and output. The invoice saves send it as TransNo and then overwrite it with the
    ''' data layer's TransNo, so after a save it holds the number the data layer reports.
    ''' </summary>
    Public Property TransactionNo() As String
        Get
            Return strTransactionNo
        End Get
        Set(ByVal Value As String)
            strTransactionNo = Value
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
    ''' <summary>
    ''' Used unchanged as the filter for the grid and register queries.
    ''' </summary>
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property
    ''' <summary>
    ''' Forwarded as PRA only by the two service-tax payable methods.
    ''' </summary>
    Public Property PRA() As String
        Get
            Return strPRA
        End Get
        Set(ByVal Value As String)
            strPRA = Value
        End Set
    End Property
    Public Property ConsiderComPeriodForNar() As Boolean
        Get
            Return blnNarComPeriod
        End Get
        Set(ByVal Value As Boolean)
            blnNarComPeriod = Value
        End Set
    End Property
    Public Property Message() As String
        Get
            Return StrMsg
        End Get
        Set(ByVal Value As String)
            StrMsg = Value
        End Set
    End Property
    Public Property TDSNature() As String
        Get
            Return strTDSNature
        End Get
        Set(ByVal Value As String)
            strTDSNature = Value
        End Set
    End Property
    Public Property PreExciseAmt() As Double
        Get
            Return dblPreExciseAmt
        End Get
        Set(ByVal Value As Double)
            dblPreExciseAmt = Value
        End Set
    End Property
    Public Property PreExcisePer() As Double
        Get
            Return dblPreExcisePer
        End Get
        Set(ByVal Value As Double)
            dblPreExcisePer = Value
        End Set
    End Property
    Public Property PreExciseHead() As String
        Get
            Return strPreExciseHead
        End Get
        Set(ByVal Value As String)
            strPreExciseHead = Value
        End Set
    End Property
    Public Property RollDetails() As DataTable
        Get
            Return DtRollDetails
        End Get
        Set(ByVal Value As DataTable)
            DtRollDetails = Value
        End Set
    End Property
    Public Property ItemDetails() As DataTable
        Get
            Return DtItemDetails
        End Get
        Set(ByVal Value As DataTable)
            DtItemDetails = Value
        End Set
    End Property
    Public Property OrderDetails() As DataTable
        Get
            Return DtOrderDetails
        End Get
        Set(ByVal Value As DataTable)
            DtOrderDetails = Value
        End Set
    End Property
    Public Property ItemType() As String
        Get
            Return strItemType
        End Get
        Set(ByVal Value As String)
            strItemType = Value
        End Set
    End Property
    Public Property JobType() As String
        Get
            Return strJobType
        End Get
        Set(ByVal Value As String)
            strJobType = Value
        End Set
    End Property
    Public Property LRNO() As String
        Get
            Return strLRNO
        End Get
        Set(ByVal Value As String)
            strLRNO = Value
        End Set
    End Property
    Public Property LRDate() As Date
        Get
            Return dtLRDate
        End Get
        Set(ByVal Value As Date)
            dtLRDate = Value
        End Set
    End Property
    Public Property VehicleNo() As String
        Get
            Return strVehNo
        End Get
        Set(ByVal Value As String)
            strVehNo = Value
        End Set
    End Property
    Public Property IssueTime() As Double
        Get
            Return dblIssueTime
        End Get
        Set(ByVal Value As Double)
            dblIssueTime = Value
        End Set
    End Property
    Public Property DespathThrough() As String
        Get
            Return strDespThrou
        End Get
        Set(ByVal Value As String)
            strDespThrou = Value
        End Set
    End Property
    Public Property FrieghtDetails() As String
        Get
            Return strFrieghtDetails
        End Get
        Set(ByVal Value As String)
            strFrieghtDetails = Value
        End Set
    End Property
    Public Property AgainstFormNo() As String
        Get
            Return strAgainstFormNo
        End Get
        Set(ByVal Value As String)
            strAgainstFormNo = Value
        End Set
    End Property
    Public Property ExciseHead() As String
        Get
            Return strExciseHead
        End Get
        Set(ByVal Value As String)
            strExciseHead = Value
        End Set
    End Property
    Public Property TaxHead() As String
        Get
            Return strTaxHead
        End Get
        Set(ByVal Value As String)
            strTaxHead = Value
        End Set
    End Property
    Public Property PreTaxHead() As String
        Get
            Return strPreTaxHead
        End Get
        Set(ByVal Value As String)
            strPreTaxHead = Value
        End Set
    End Property
    Public Property ProTaxHead() As String
        Get
            Return strProTaxHead
        End Get
        Set(ByVal Value As String)
            strProTaxHead = Value
        End Set
    End Property
    Public Property ExciseAmount() As Double
        Get
            Return dblExciseAmt
        End Get
        Set(ByVal Value As Double)
            dblExciseAmt = Value
        End Set
    End Property
    ''' <summary>
    ''' Holds an amount for the invoice saves. fnSaveAutoBilling sends this same value as
    ''' CessPersent, so before an automatic billing run it carries the rate.
    ''' </summary>
    Public Property CessAmt() As Double
        Get
            Return dblCessAmt
        End Get
        Set(ByVal Value As Double)
            dblCessAmt = Value
        End Set
    End Property
    ''' <summary>
    ''' Like CessAmt: an amount for invoice saves, but sent as HCessPer by fnSaveAutoBilling.
    ''' </summary>
    Public Property HECessAmt() As Double
        Get
            Return dblHECessAmt
        End Get
        Set(ByVal Value As Double)
            dblHECessAmt = Value
        End Set
    End Property
    Public Property PreTaxAmt() As Double
        Get
            Return dblPreTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblPreTaxAmt = Value
        End Set
    End Property
    Public Property ProTaxAmt() As Double
        Get
            Return dblProTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblProTaxAmt = Value
        End Set
    End Property
    Public Property TaxAmt() As Double
        Get
            Return dblTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblTaxAmt = Value
        End Set
    End Property
    ''' <summary>
    ''' KasarAmt, KasarHead and KasarDRCR go out together with both invoice saves. fnSaveAutoBilling
    ''' sends only KasarHead.
    ''' </summary>
    Public Property KasarAmt() As Double
        Get
            Return dblKasarAmt
        End Get
        Set(ByVal Value As Double)
            dblKasarAmt = Value
        End Set
    End Property
    Public Property GRNDetails() As DataTable
        Get
            Return DtGRNDetails
        End Get
        Set(ByVal Value As DataTable)
            DtGRNDetails = Value
        End Set
    End Property
    Public Property GRNNos() As String
        Get
            Return strGRNNos
        End Get
        Set(ByVal Value As String)
            strGRNNos = Value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Builds the form's on-load data for View and the document id under CompanyID and PeriodID.
    ''' There is no Try here, so a data-layer exception reaches the caller instead of a Nothing
    ''' result.
    ''' </summary>
    Public Function fngetDataSourceOnLoad() As DataSet
        Dim dtsData As New DataSet
        With clsDLPayment
            .View = strView
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = intDocID
            .DBName = strDBName
            Return .fngetDataSourceOnLoad()
        End With
    End Function
    ''' <summary>
    ''' Looks up the account in Ac_Name under CompanyID. Any exception is swallowed and turned into
    ''' Nothing, so callers check for Nothing before using the table.
    ''' </summary>
    Public Function fnGetGSTDetailsOfParty() As DataTable
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .Ac_Name = strACName
                Return .fnGetGSTDetailsOfParty()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Grid rows for the document id under LoggedInCompanyId, limited by Criteria and the
    ''' SDate..EDate range. Any failure comes back as Nothing.
    ''' </summary>
    Public Function fngetDataSourceForSaleExpPurGrid() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intLoggedInCompanyId
                .Doc_ID = intDocID
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                Return .fngetDataSourceForSaleExpPurGrid()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Combo sources for the document id under CompanyID, returning Nothing on any exception.
    ''' </summary>
    Public Function fngetDataSourceForCombo() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .Doc_ID = intDocID
                Return .fngetDataSourceForCombo()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Swaps in a brand-new data-layer object before asking for the field list of View. Every
    ''' setting earlier calls left on the old object is dropped. Only the first table of the
    ''' returned DataSet is handed back, and with no Try any failure propagates.
    ''' </summary>
    Public Function fnGetFields() As DataTable
        Dim dtsData As New DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        clsDLPayment.DBName = strDBName
        clsDLPayment.View = strView
        dtsData = clsDLPayment.fnGetFieldsForCriteriaBuilder()
        Return dtsData.Tables(0)
    End Function
    Public Property NetAmt() As Double
        Get
            Return dblNetAmt
        End Get
        Set(ByVal Value As Double)
            dblNetAmt = Value
        End Set
    End Property


    ''' <summary>
    ''' Looks up the cash transaction for TransactionNo and the document id under LoggedInCompanyId.
    ''' It has no exception handling.
    ''' </summary>
    Public Function fnGetCashTransNo() As DataTable
        Dim dtbData As New DataTable
        With clsDLPayment
            .Doc_ID = intDocID
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .TransNo = strTransactionNo
            Return .fnGetCashTransNo()
        End With
    End Function
    Public Property CompanyMAH() As String
        Get
            Return pbstrCompany
        End Get
        Set(ByVal Value As String)
            pbstrCompany = Value
        End Set
    End Property

    ''' <summary>
    ''' Fetches the auto narration for Ac_Name under LoggedInCompanyId. Any exception yields
    ''' Nothing.
    ''' </summary>
    Public Function fnGetAutoNarration() As DataTable
        Dim dtbData As New DataTable
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intLoggedInCompanyId
                .Ac_Name = strACName
                dtbData = .fnGetAutoNarration()
                Return dtbData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same inputs as fnGetSalesDetails (TransactionNo and LoggedInCompanyId) but calls the data
    ''' layer's fnGetSalesDetailsForMAH. An exception yields Nothing.
    ''' </summary>
    Public Function fnGetSalesDetailsMAH() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .TransNo = strTransactionNo
                .LoggedCompanyId = intLoggedInCompanyId
                dtsData = .fnGetSalesDetailsForMAH()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Property TaxableAmt() As Double
        Get
            Return dblTaxableAmt
        End Get
        Set(ByVal Value As Double)
            dblTaxableAmt = Value
        End Set
    End Property

    Public Property BillSDate() As Date
        Get
            Return dtpBillSDate
        End Get
        Set(ByVal Value As Date)
            dtpBillSDate = Value
        End Set
    End Property

    Public Property BillEDate() As Date
        Get
            Return dtpBillEDate
        End Get
        Set(ByVal Value As Date)
            dtpBillEDate = Value
        End Set
    End Property

    Public Property Rate() As Double
        Get
            Return dblRate
        End Get
        Set(ByVal Value As Double)
            dblRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends Ac_Name, BillEDate and LoggedInCompanyId, and returns the data layer's suggestion
    ''' unchanged. BillEDate must be set first, because it is the only date input.
    ''' </summary>
    Public Function fnGetSuggestedBillStartDate() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .Ac_Name = strACName
            .BillEDate = dtpBillEDate
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetSuggestedBillStartDate
        End With
    End Function
    ''' <summary>
    ''' Text, not a Date. The invoice saves forward it unchanged as ChequeDate.
    ''' </summary>
    Public Property ChequeDate() As String
        Get
            Return dtChqDate
        End Get
        Set(ByVal Value As String)
            dtChqDate = Value
        End Set
    End Property

    Public Property BillUnderReverseCal() As Boolean
        Get
            Return blnBillUnderReverseCal
        End Get
        Set(ByVal Value As Boolean)
            blnBillUnderReverseCal = Value
        End Set
    End Property
    ''' <summary>
    ''' Pushes the whole invoice state onto the data layer, returns its save result, and then copies
    ''' back the numbers the save assigns. Several properties are assigned twice with the same
    ''' field, for example DiscPer, ExcisePer, HdrAmt and ItemDetails. The later assignment repeats
    ''' the earlier one, so the order does not change what is sent. No exception handling surrounds
    ''' the call.
    ''' </summary>
    Public Function fnSaveInvoiceEntry() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransactionDate = dtTransDate
            .TransNo = strTransactionNo
            .CashTransNo = strCashTransNo
            .CashTransNo = strCashTransNo
            .SalesHead = strSalesHead
            .Scheme = strScheme
            .BillNo = strBillNo
            .BillDate = dtBillDate
            .ChequeDate = dtChqDate
            .Ac_Name = strACName
            ' Val takes the leading number of the order text. For example, "125/A" becomes 125 and
            ' text with no leading digits becomes 0.
            .OrderNo = Val(strOrderNo)
            .GrpCompanyId = intGrpCoId
            .LRNO = strLRNO
            .isLrDate = isLrDateChecked
            .LRDate = dtLRDate
            .FileName = strFileName
            .DueDateInvoice = dtDueDateInvoice
            .CostCenter = strCostCenter
            .SalesMan = strSalesMan
            .Lock_Status = blnLockStatus
            ' The item DataTable object itself is handed over, so its current rows are what get
            ' saved.
            .ItemDetails = DtItemDetails
            .CreditedDate = dtCreditedDate
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .FormType = StrFormType
            .DiscPer = dblDiscPer
            .PreTaxHead = strPreTaxHead
            .PreTaxAmt = dblPreTaxAmt
            .TaxHead = strTaxHead
            .TaxAmt = dblTaxAmt
            .TaxHead2 = strTaxHead2
            .TaxAmt2 = dblTaxAmt2
            .ProTaxHead = strProTaxHead
            .ProTaxAmt = dblProTaxAmt
            .KasarAmt = dblKasarAmt
            .Doc_ID = intDocID
            .AgainstFormNo = strAgainstform
            .DR_CR = strDRCR
            .PreTaxDRCR = strPreTaxDRCR
            .ProTaxDRCR = strProTaxDRCR
            .KasarDRCR = strKasarDRCR
            .KasarHead = strKasarHead
            .Narration = strNarration
            .ExciseAmount = dblExciseAmt
            .ExciseHead = strExciseHead
            .ExcisePer = dblExcisePer
            .UserId = IntUserID
            .HdrAmt = dblHdrAmt
            .TaxDltDt = dtTaxDltDt
            .PrevAmt = dblPrevAmt
            .OrgParty = strOrgParty
            .DiscPer = dblDiscPer
            .ExcisePer = dblExcisePer
            .ExciseHead = strExciseHead
            .ExciseAmount = dblExciseAmt
            .isLrDateChecked = isLrDateChecked
            .ItemDetails = DtItemDetails
            .Org_prefix = strOrg_Prefix
            .No = intNo
            .CashRecd = blnCashRecd
            .CashAc = strCashAc
            .NetAmt = dblNetAmt
            .Current_Prefix = strCurrent_Prefix
            .GRNDetails = DtGRNDetails
            .HdrAmt = dblHdrAmt
            .Amount = dblAmount
            .SupportDoc = strSupportDoc
            .CompanyMAH = pbstrCompany
            .CessAmt = dblCessAmt
            .HECessAmt = dblHECessAmt
            .KKCessAmt = dblKKCessAmt
            .TaxableAmt = dblTaxableAmt
            .BillSDate = dtpBillSDate
            .BillEDate = dtpBillEDate
            .Rate = dblRate
            .EX_GpNo = strEx_GpNo
            .EX_Basic = dblEx_Basic
            .Ex_BedPerc = dblEx_BedPerc
            .Ex_Bed = dblEx_Bed
            .Ex_CessPerc = dblEx_CessPerc
            .Ex_Cess = dblEx_Cess
            .Ex_HseCessPerc = dblEx_HseCessPerc
            ' These four read the public properties rather than the backing fields. The getters
            ' return the same fields, so the values match.
            .EX_HseCess = EX_HseCess
            .Ex_OthDuty = Ex_OthDuty
            .Ex_Particulars = Ex_Particulars
            .Ex_CHSHNo = Ex_CHSHNo
            .RNetAmt = dblRNetAmt
            .RServTax = dblRServTax
            .RCess = dblRCess
            .RKKCess = dblRKKCess
            .PartyExcise = strPartyExcise
            .ChqNo = strChqNo
            .PreExciseHead = strPreExciseHead
            .PreExciseAmt = dblPreExciseAmt
            .IsMemo = blnMemo
            .RegularBill = blnRegularBill
            .Tax1Per = dblTax1Per
            .Tax2Per = dblTax2Per
            .SupPlace = strSupPlace
            .BillUnderReverseCal = blnBillUnderReverseCal

            .GSTCategory = strGSTCategory
            .Eligibility = strEligibility
            .KasarChanged = blnKasarChanged
            ' The Boolean result is taken first. The following lines then read TransNo, BillNo,
            ' FileName, messages and CashTransNo, which after this call hold what the data layer
            ' left there.
            fnSaveInvoiceEntry = .fnSaveInvoiceEntry()
            ' Writes the data layer's TransNo back, so a caller reads TransactionNo after a save.
            ' For a new invoice this is where any number assigned by the data layer becomes
            ' visible.
            strTransactionNo = .TransNo
            strBillNo = .BillNo
            strFileName = .FileName
            strErrorMsg = .ErrorMessage
            StrMsg = .Message
            strErrorMsg = .ErrorMessage
            strCashTransNo = .CashTransNo
        End With
    End Function

    ''' <summary>
    ''' Sends the same invoice fields as fnSaveInvoiceEntry, plus the job tables and fee figures,
    ''' and calls the job save. Unlike fnSaveInvoiceEntry, it does not assign SupPlace,
    ''' BillUnderReverseCal, GSTCategory, Eligibility or KasarChanged. Those data-layer properties
    ''' keep whatever value they already hold on this instance. Outputs are read back the same way.
    ''' </summary>
    Public Function fnSaveInvoiceEntryJob() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransactionDate = dtTransDate
            .TransNo = strTransactionNo
            .CashTransNo = strCashTransNo
            .CashTransNo = strCashTransNo
            .SalesHead = strSalesHead
            .Scheme = strScheme
            .BillNo = strBillNo
            .BillDate = dtBillDate
            .ChequeDate = dtChqDate
            .Ac_Name = strACName
            .OrderNo = Val(strOrderNo)
            .GrpCompanyId = intGrpCoId
            .LRNO = strLRNO
            .isLrDate = isLrDateChecked
            .LRDate = dtLRDate
            .FileName = strFileName
            .DueDateInvoice = dtDueDateInvoice
            .CostCenter = strCostCenter
            .SalesMan = strSalesMan
            .Lock_Status = blnLockStatus
            .ItemDetails = DtItemDetails
            .CreditedDate = dtCreditedDate
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .FormType = StrFormType
            .DiscPer = dblDiscPer
            .PreTaxHead = strPreTaxHead
            .PreTaxAmt = dblPreTaxAmt
            .TaxHead = strTaxHead
            .TaxAmt = dblTaxAmt
            .TaxHead2 = strTaxHead2
            .TaxAmt2 = dblTaxAmt2
            .ProTaxHead = strProTaxHead
            .ProTaxAmt = dblProTaxAmt
            .KasarAmt = dblKasarAmt
            .Doc_ID = intDocID
            .AgainstFormNo = strAgainstform
            .DR_CR = strDRCR
            .PreTaxDRCR = strPreTaxDRCR
            .ProTaxDRCR = strProTaxDRCR
            .KasarDRCR = strKasarDRCR
            .KasarHead = strKasarHead
            .Narration = strNarration
            .ExciseAmount = dblExciseAmt
            .ExciseHead = strExciseHead
            .ExcisePer = dblExcisePer
            .UserId = IntUserID
            .HdrAmt = dblHdrAmt
            .TaxDltDt = dtTaxDltDt
            .PrevAmt = dblPrevAmt
            .OrgParty = strOrgParty
            .DiscPer = dblDiscPer
            .ExcisePer = dblExcisePer
            .ExciseHead = strExciseHead
            .ExciseAmount = dblExciseAmt
            .isLrDateChecked = isLrDateChecked
            .ItemDetails = DtItemDetails
            .Org_prefix = strOrg_Prefix
            .No = intNo
            .CashRecd = blnCashRecd
            .CashAc = strCashAc
            .NetAmt = dblNetAmt
            .Current_Prefix = strCurrent_Prefix
            .GRNDetails = DtGRNDetails
            .HdrAmt = dblHdrAmt
            .Amount = dblAmount
            .SupportDoc = strSupportDoc
            .CompanyMAH = pbstrCompany
            .CessAmt = dblCessAmt
            .HECessAmt = dblHECessAmt
            .KKCessAmt = dblKKCessAmt
            .TaxableAmt = dblTaxableAmt
            .BillSDate = dtpBillSDate
            .BillEDate = dtpBillEDate
            .Rate = dblRate
            .EX_GpNo = strEx_GpNo
            .EX_Basic = dblEx_Basic
            .Ex_BedPerc = dblEx_BedPerc
            .Ex_Bed = dblEx_Bed
            .Ex_CessPerc = dblEx_CessPerc
            .Ex_Cess = dblEx_Cess
            .Ex_HseCessPerc = dblEx_HseCessPerc
            .EX_HseCess = EX_HseCess
            .Ex_OthDuty = Ex_OthDuty
            .Ex_Particulars = Ex_Particulars
            .Ex_CHSHNo = Ex_CHSHNo
            .RNetAmt = dblRNetAmt
            .RServTax = dblRServTax
            .RCess = dblRCess
            .RKKCess = dblRKKCess
            .PartyExcise = strPartyExcise
            .ChqNo = strChqNo
            .PreExciseHead = strPreExciseHead
            .PreExciseAmt = dblPreExciseAmt
            .IsMemo = blnMemo
            .RegularBill = blnRegularBill
            .Tax1Per = dblTax1Per
            .Tax2Per = dblTax2Per
            ' Properties for job invoice
            .WorkdoneTable = DtWorkdone
            .FeesDueTable = DtFeesDue
            .JobNo = strJobNo
            .FeesDueAmt = dblFeesDue
            .PrevFeesDueAmt = dblPrevFeesDue
            .FeesRecd = dblFeesRecd
            .InvoiceStatus = strInvoiceStatus
            .WorkStagesTable = DtWorkStages
            ' Narration was already assigned above. This repeats the same value, so it changes
            ' nothing.
            .Narration = strNarration
            .DoWhate = strDoWhat
            ' After the job save, the same six outputs as in fnSaveInvoiceEntry are copied back
            ' into this instance.
            fnSaveInvoiceEntryJob = .fnSaveInvoiceEntryJob()
            strTransactionNo = .TransNo
            strBillNo = .BillNo
            strFileName = .FileName
            strErrorMsg = .ErrorMessage
            StrMsg = .Message
            strErrorMsg = .ErrorMessage
            strCashTransNo = .CashTransNo
        End With
    End Function
    ''' <summary>
    ''' Sends the bill number along with TransactionNo, FormType, the document id and
    ''' LoggedInCompanyId/LoggedInPeriodId, and returns the data layer's String answer as-is. No
    ''' exception is caught.
    ''' </summary>
    Public Function fnIsDuplicateBill() As String
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .Doc_ID = intDocID
            .FormType = StrFormType
            .TransNo = strTransactionNo
            .BillNo = strBillNo
            Return .fnIsDuplicateBill()
        End With
    End Function
    ''' <summary>
    ''' Loads a saved invoice by TransactionNo under LoggedInCompanyId; any exception is returned as
    ''' Nothing.
    ''' </summary>
    Public Function fnGetSalesDetails() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .TransNo = strTransactionNo
                .LoggedCompanyId = intLoggedInCompanyId

                dtsData = .fnGetSalesDetails()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks for a bill number for the document id and LoggedInCompanyId, passing IsMemo. Callers
    ''' set IsMemo to the kind of bill they are about to save.
    ''' </summary>
    Public Function fnGetBillNoForBillingForLorlafenFa() As String
        With clsDLPayment
            .Doc_ID = intDocID
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .IsMemo = blnMemo
            Return .fnGetBillNoForBillingForLorlafenFa()
        End With
    End Function

    ''' <summary>
    ''' Combo data for the sales register screen for the document id under LoggedInCompanyId;
    ''' Nothing on failure.
    ''' </summary>
    Public Function fnGetAllSalesRegComboData() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .Doc_ID = intDocID
                .LoggedCompanyId = intLoggedInCompanyId
                dtsData = .fnGetAllSalesRegComboData()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the cash head from the data layer's fngetCashHeadForMAH for LoggedInCompanyId. No
    ''' exception handling.
    ''' </summary>
    Public Function fngetCashHead() As String
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fngetCashHeadForMAH()
        End With
    End Function
    ''' <summary>
    ''' Sends ReportType, Criteria, SDate..EDate and FormType for the document id. Any failure comes
    ''' back as Nothing.
    ''' </summary>
    Public Function fnGetreportSourceForSalesReg() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .ReportType = strReportType
                .Doc_ID = intDocID
                .LoggedCompanyId = intLoggedInCompanyId
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                .FormType = StrFormType
                dtsData = .fnGetreportSourceForSalesReg()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as fnGetreportSourceForSalesReg but without assigning FormType. The data layer sees
    ''' whichever FormType an earlier call on this instance set.
    ''' </summary>
    Public Function fnGetreportSourceForSalesReg_ex() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .ReportType = strReportType
                .Doc_ID = intDocID
                .LoggedCompanyId = intLoggedInCompanyId
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                dtsData = .fnGetreportSourceForSalesReg_ex()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same inputs as fnGetreportSourceForSalesReg, including FormType, routed to the service-tax
    ''' register query.
    ''' </summary>
    Public Function fnGetreportSourceForSalesReg_ServiceTax() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .ReportType = strReportType
                .Doc_ID = intDocID
                .LoggedCompanyId = intLoggedInCompanyId
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                .FormType = StrFormType
                dtsData = .fnGetreportSourceForSalesReg_ServiceTax()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only DBName is set. The cutoff date comes back as text, and exceptions propagate.
    ''' </summary>
    Public Function fnGetGSTCutOffDate() As String
        With clsDLPayment
            .DBName = strDBName
            Return .fnGetGSTCutOffDate()
        End With
    End Function

    ''' <summary>
    ''' Deletes the transaction in TransactionNo under CompanyID, sending that id both as
    ''' LoggedInCompanyId and LoggedCompanyId. User is sent as UserId. The data layer's Message is
    ''' copied back for the caller, and the Boolean result is returned. No exception is caught.
    ''' </summary>
    Public Function fnDeleteTrans() As Boolean
        With clsDLPayment
            .TransNo = strTransactionNo
            .DBName = strDBName
            .UserId = StrUser
            .Doc_ID = intDocID
            .LoggedInCompanyId = intComID
            .LoggedCompanyId = intComID
            fnDeleteTrans = .fnDeleteTrans()
            StrMsg = .Message
        End With
    End Function
    ''' <summary>
    ''' Purchase register source with ReportType, Criteria, SDate..EDate and FormType; Nothing on
    ''' any exception.
    ''' </summary>
    Public Function fnGetreportSourceForPurchaseReg() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .ReportType = strReportType
                .Doc_ID = intDocID
                .LoggedCompanyId = intLoggedInCompanyId
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                .FormType = StrFormType
                dtsData = .fnGetreportSourceForPurchaseReg()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The _Ex variant sends exactly the same inputs as fnGetreportSourceForPurchaseReg, including
    ''' FormType, and calls the data layer's fnGetreportSourceForPurchaseReg_Ex.
    ''' </summary>
    Public Function fnGetreportSourceForPurchaseReg_Ex() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .ReportType = strReportType
                .Doc_ID = intDocID
                .LoggedCompanyId = intLoggedInCompanyId
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                .FormType = StrFormType
                dtsData = .fnGetreportSourceForPurchaseReg_Ex()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Expense register source. FormType is not assigned here, so the data layer keeps any earlier
    ''' value.
    ''' </summary>
    Public Function fnGetreportSourceForExpenseReg() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .ReportType = strReportType
                .Doc_ID = intDocID
                .LoggedCompanyId = intLoggedInCompanyId
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                dtsData = .fnGetreportSourceForExpenseReg()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Assigns nothing, not even DBName, so the data layer works with whatever an earlier call on
    ''' this instance set. Any exception yields Nothing.
    ''' </summary>
    Public Function fngetAutocompleteDataSource() As DataSet
        Try
            Return clsDLPayment.fnGetAutoCompleteDataSource()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The company is passed through CompanyId from CompanyID, and SDate is the date sent as Date1.
    ''' </summary>
    Public Function fnGetItemRateOfLastBill() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .ItemName = strItemName
            .Ac_Name = strACName
            .CompanyId = intComID
            .Date1 = dtpSDate
            Return .fnGetItemRateOfLastBill()
        End With
    End Function

    ''' <summary>
    ''' Checks BillNo for Ac_Name, sending LoggedInCompanyId through the data layer's
    ''' LoggedInCompanyId, not LoggedCompanyId as most lookups do. No exception is caught.
    ''' </summary>
    Public Function fnValidateDuplicateBillForPUREXP() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .Ac_Name = strACName
            .LoggedInCompanyId = intLoggedInCompanyId
            .BillNo = strBillNo
            Return .fnValidateDuplicateBillForPUREXP()
        End With
    End Function
    ''' <summary>
    ''' Returns the earlier tax account data for Ac_Name under LoggedInCompanyId. The result is
    ''' passed through unchanged and exceptions propagate.
    ''' </summary>
    Public Function fnGetPrevTaxAc() As DataTable
        Dim dtbData As New DataTable
        With clsDLPayment
            .DBName = strDBName
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetPrevTaxAc()
        End With
    End Function

    ''' <summary>
    ''' Sends only DBName and LoggedInCompanyId, so no party or transaction narrows the lookup from
    ''' this side.
    ''' </summary>
    Public Function fnGetLasrBillTax() As DataTable

        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetLasrBillTax()
        End With
    End Function

    ''' <summary>
    ''' Sets DBName, ItemName and Ac_Name. The company reaches the data layer only from an earlier
    ''' call on this instance.
    ''' </summary>
    Public Function fnGetItemRate() As Double
        With clsDLPayment
            .DBName = strDBName
            .ItemName = strItemName
            .Ac_Name = strACName
            Return .fnGetItemRateForMAH()
        End With

    End Function
    ''' <summary>
    ''' Job master data for the account in Ac_Name under LoggedInCompanyId; Nothing on failure.
    ''' </summary>
    Public Function fnGetJobMaster() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .Ac_Name = strACName
                .LoggedCompanyId = intLoggedInCompanyId
                dtsData = .fnGetJobMaster()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Detail rows for JobNo under LoggedInCompanyId; any exception is returned as Nothing.
    ''' </summary>
    Public Function fnGetJobMasterDetailsData() As DataSet
        Dim dtsData As New DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .JobNo = strJobNo
                .LoggedCompanyId = intLoggedInCompanyId
                dtsData = .fnGetJobMasterDetailsData()
                Return dtsData
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Runs automatic invoice creation from the billing settings. The debit/credit side is always
    ''' "C", PrevAmount repeats Amount, and SupPlace is sent as an empty string. The cess rates
    ''' travel in CessAmt and HECessAmt, and the higher-education cess account comes from
    ''' HECessHead. Only Message is read back, so TransactionNo and BillNo are not updated by this
    ''' call. No exception is caught.
    ''' </summary>
    Public Function fnSaveAutoBilling() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .Doc_ID = intDocID
            ' Date drops the time of day. For example, a TransactionDate of 14:30 on a given day
            ' is sent as midnight of that day.
            .TransactionDate = dtTransDate.Date
            .IsMemo = blnMemo
            .AuditRemark = strAuditRemark
            .Paid_To = strPaidTo
            .Lock_Status = blnLockStatus
            .UserId = IntUserID
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCoId
            .LoggedPeriodId = intPeriodID
            .DR_CR = "C"
            .Amount = dblAmount
            .PrevAmount = dblAmount
            .Narration = strNarration
            .PartyHead = strPartyHead
            .Ac_Name = strACName
            ' EndDate is turned into text in the current culture and parsed back by CDate before
            ' becoming BillEDate. The date is unchanged as long as both steps use the same culture
            ' settings.
            .BillEDate = CDate(dtEndDate.ToString)
            .Rate = dblRate
            .ExciseHead = strExciseHead
            .ExcisePer = dblExcisePer
            .CessAccount = strCessAccount
            ' The field behind CessAmt is sent as a rate here. Callers must put the cess
            ' percentage, not an amount, into CessAmt before an automatic billing run.
            .CessPersent = dblCessAmt
            .HECessAccount = strHECessHead
            .HCessPer = dblHECessAmt
            .KKCessHead = strKKCessHead
            .KKCessPer = dblKKCessPer
            .KasarHead = strKasarHead
            .AC_M_Q_S_Y = strAC_M_Q_S_Y
            .PeriodStartDate = dtPeriodStartDate
            .PeriodEndDate = dtPeriodEndDate
            .PrevYrDatabase = strPrevYrDatabase
            .TaxHead = strTaxHead
            .TaxHead2 = strTaxHead2
            .Tax1Per = dblTax1Per
            .Tax2Per = dblTax2Per
            .IsGST = blnIsGST
            .GSTCutoffdate = dtGSTCutoffdate
            .PrintLUTdtls = blnPrintLUTdtls
            .SupPlace = ""
            fnSaveAutoBilling = .fnSaveAutoInvoiceEntry()

            StrMsg = .Message
        End With
    End Function

    ''' <summary>
    ''' Sends the same date, account, rate, period and database inputs as fnSaveAutoBilling, but
    ''' only those. The checklist can be fetched before the save with matching settings. EndDate
    ''' takes the same text round trip into BillEDate.
    ''' </summary>
    Public Function fnGetAutoBillingCheckList() As DataSet
        With clsDLPayment
            .DBName = strDBName
            .Doc_ID = intDocID
            .TransactionDate = dtTransDate.Date
            .UserId = IntUserID
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .Amount = dblAmount
            .Ac_Name = strACName
            .BillEDate = CDate(dtEndDate.ToString)
            .Rate = dblRate
            .AC_M_Q_S_Y = strAC_M_Q_S_Y
            .PeriodStartDate = dtPeriodStartDate
            .PeriodEndDate = dtPeriodEndDate
            .PrevYrDatabase = strPrevYrDatabase
            Return .fnGetAutoBillingCheckList()
        End With
    End Function
    ''' <summary>
    ''' Billing accounts for CompanyID within GrpCoId, filtered by IsOMS. The data layer's result is
    ''' returned directly, and exceptions propagate.
    ''' </summary>
    Public Function fnGetBillingAccounts() As DataSet

        Dim dtsData As New DataSet

        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCoId
            .IsOMS = blnIsOMS
            fnGetBillingAccounts = .fnGetBillingAccounts()
        End With

    End Function

    ''' <summary>
    ''' Print data for TransactionNo under CompanyID, with ImagePath passed so the data layer can
    ''' include images. No exception handling.
    ''' </summary>
    Public Function fnGetBillingForLorlafenFA() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .TransNo = strTransactionNo
            .ImagePath = strImagePath
            fnGetBillingForLorlafenFA = .fnGetBillingForLorlafenFA()
        End With
    End Function

    ''' <summary>
    ''' Job invoice print data for TransactionNo under CompanyID, with the same inputs as
    ''' fnGetBillingForLorlafenFA.
    ''' </summary>
    Public Function fnGetBillingForJOB() As DataSet
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .TransNo = strTransactionNo
            .ImagePath = strImagePath
            fnGetBillingForJOB = .fnGetBillingForJOB()
        End With
    End Function
    ''' <summary>
    ''' Forwarded only by the two service-tax payable report methods.
    ''' </summary>
    Public Property AsPerBilling() As Boolean
        Get
            Return blnAsPerBilling
        End Get
        Set(ByVal Value As Boolean)
            blnAsPerBilling = Value
        End Set
    End Property


    ''' <summary>
    ''' Only DBName is set, so the account list is not narrowed by any company or period from this
    ''' class.
    ''' </summary>
    Public Function fnGETACNameForServiceTax_Payable() As DataTable
        Dim dtsData As New DataTable
        With clsDLPayment
            .DBName = strDBName
            Return .fnGETACNameForServiceTax_Payable()
        End With

    End Function


    ''' <summary>
    ''' Sends Criteria, SDate..EDate, PRA and AsPerBilling, but no company id. IsOMS is not assigned
    ''' here, so an earlier value on the data-layer object applies. A failure sets the result to
    ''' Nothing, which is then returned.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORServiceTax_Payable() As DataTable
        Dim dtbData As New DataTable
        Try
            With clsDLPayment
                .DBName = strDBName
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                .PRA = strPRA
                .AsPerBilling = blnAsPerBilling
                dtbData = .fnGETREPORTSOURCEFORServiceTax_Payable()
            End With

        Catch ex As Exception
            dtbData = Nothing
        End Try
        Return dtbData
    End Function
    ''' <summary>
    ''' Same as fnGETREPORTSOURCEFORServiceTax_Payable but also sends IsOMS. After this call, the
    ''' non-Excel report on the same instance inherits that IsOMS value.
    ''' </summary>
    Public Function fngetRptSrcForExcelSevTax_Payable() As DataTable
        Dim dtbData As New DataTable
        Try
            With clsDLPayment
                .DBName = strDBName
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                .PRA = strPRA
                .AsPerBilling = blnAsPerBilling
                .IsOMS = blnIsOMS
                dtbData = .fngetRptSrcForExcelSevTax_Payable()
            End With

        Catch ex As Exception
            dtbData = Nothing
        End Try
        Return dtbData
    End Function

    ''' <summary>
    ''' Voucher print header for TransactionNo under LoggedInCompanyId, sending ImagePath and UserID
    ''' as well. No exception handling.
    ''' </summary>
    Public Function fnCallVoucer() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            .ImagePath = strImagePath
            .UserId = IntUserID
            Return .fnCallVoucer()
        End With
    End Function

    ''' <summary>
    ''' Item lines for the same voucher; only the database, TransactionNo and LoggedInCompanyId are
    ''' sent.
    ''' </summary>
    Public Function fnCallVoucherItemDtl() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnCallVoucherItemDtl()
        End With
    End Function
    ''' <summary>
    ''' GST layout of the item lines, with the same three inputs as fnCallVoucherItemDtl.
    ''' </summary>
    Public Function fnCallVoucherItemDtl_GST() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnCallVoucherItemDtl_GST()
        End With
    End Function

    ''' <summary>
    ''' Aging data for the voucher in TransactionNo under LoggedInCompanyId.
    ''' </summary>
    Public Function fnCallVoucherAging() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnCallVoucherAging()
        End With
    End Function
    ''' <summary>
    ''' Letterhead parameters depend only on the database and the document id; no company id is
    ''' sent.
    ''' </summary>
    Public Function fnGetParamForLetterHead() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .Doc_ID = intDocID
            Return .fnGetParamForLetterHead()
        End With
    End Function


    ''' <summary>
    ''' VB runs field initializers, including creating the data-layer object in clsDLPayment, right
    ''' after this MyBase.New call.
    ''' </summary>
    Public Sub New()
        MyBase.new()
    End Sub

End Class
