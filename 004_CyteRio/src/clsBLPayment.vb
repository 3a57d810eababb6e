Imports System.Data
Imports System.Data.SqlClient
Imports SolleTix.Galnelin

''' <summary>
''' Holds the values of one voucher or note as plain properties whose setters store values without
''' any checks, and passes them to DataLayer.clsDataLayer. Each fn method copies a chosen subset of
''' these values onto the data layer's properties, calls the matching data layer method and mostly
''' returns its result as given. fnCalculateBalance, fnGetFields, fnGetReportFields and the two
''' prcGetPrevious procedures are the ones that reshape the result. The two save methods and
''' fnDeleteTrans also copy the data layer's Message back, and the saves also copy TransNo back.
''' </summary>
Public Class clsBLPayment

    ''' <summary>
    ''' Shared data layer instance. Methods that begin with New work on a clean object. The others
    ''' reuse whatever this field holds, so values set by an earlier call on this object are still
    ''' in place when they run.
    ''' </summary>
    Dim clsDLPayment As New DataLayer.clsDataLayer
    Public Property Admin() As String
        Get
            Return stradmin
        End Get
        Set(ByVal value As String)
            stradmin = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return struserid
        End Get
        Set(ByVal value As String)
            struserid = value
        End Set
    End Property
    Private stradmin As String
    Private struserid As String
    ''' <summary>
    ''' HSNCode, TaxableAmt and the TaxHead, TaxAmt and TaxPer pairs below are sent only by
    ''' fnSaveDebitCreditNoteGST. fnSaveTrans does not send any of them, so values set here have no
    ''' effect on a plain save.
    ''' </summary>
    Public Property HSNCode() As String
        Get
            Return strHSNCode
        End Get
        Set(ByVal value As String)
            strHSNCode = value
        End Set
    End Property
    Public Property TaxableAmt() As Double
        Get
            Return dblTaxableAmt
        End Get
        Set(ByVal value As Double)
            dblTaxableAmt = value
        End Set
    End Property
    Public Property TaxHead1() As String
        Get
            Return strTaxHead1
        End Get
        Set(ByVal value As String)
            strTaxHead1 = value
        End Set
    End Property
    Public Property TaxHead2() As String
        Get
            Return strTaxHead2
        End Get
        Set(ByVal value As String)
            strTaxHead2 = value
        End Set
    End Property
    Public Property TaxAmt1() As Double
        Get
            Return dblTaxAmt1
        End Get
        Set(ByVal value As Double)
            dblTaxAmt1 = value
        End Set
    End Property
    Public Property TaxAmt2() As Double
        Get
            Return dblTaxAmt2
        End Get
        Set(ByVal value As Double)
            dblTaxAmt2 = value
        End Set
    End Property
    ''' <summary>
    ''' Tax1Per and Tax2Per have no range check. A rate goes to the data layer's Tax1Per or Tax2Per
    ''' exactly as set, and is sent as 0 when it was never assigned.
    ''' </summary>
    Public Property Tax1Per() As Double
        Get
            Return dblTax1Per
        End Get
        Set(ByVal value As Double)
            dblTax1Per = value
        End Set
    End Property
    Public Property Tax2Per() As Double
        Get
            Return dblTax2Per
        End Get
        Set(ByVal value As Double)
            dblTax2Per = value
        End Set
    End Property
    Public Property IsGST() As Boolean
        Get
            Return blnIsGST
        End Get
        Set(ByVal value As Boolean)
            blnIsGST = value
        End Set
    End Property
    Public Property GSTCutoffdate() As Date
        Get
            Return dtGSTCutoffdate
        End Get
        Set(ByVal value As Date)
            dtGSTCutoffdate = value
        End Set
    End Property
    ''' <summary>
    ''' PreTaxHead through IsSupplyPreGST, along with RefInvDate, are sent only by
    ''' fnSaveDebitCreditNoteGST, each under the data layer property of the same name. No method
    ''' here derives one of them from another, so a caller must set each one.
    ''' </summary>
    Public Property PreTaxHead() As String
        Get
            Return strPreTaxHead
        End Get
        Set(ByVal value As String)
            strPreTaxHead = value
        End Set
    End Property
    Public Property ProTaxHead() As String
        Get
            Return strProTaxHead
        End Get
        Set(ByVal value As String)
            strProTaxHead = value
        End Set
    End Property
    Public Property PreTaxAmt() As Double
        Get
            Return dblPreTaxAmt
        End Get
        Set(ByVal value As Double)
            dblPreTaxAmt = value
        End Set
    End Property
    Public Property ProTaxAmt() As Double
        Get
            Return dblProTaxAmt
        End Get
        Set(ByVal value As Double)
            dblProTaxAmt = value
        End Set
    End Property
    Public Property KasarAmt() As Double
        Get
            Return dblKasarAmt
        End Get
        Set(ByVal value As Double)
            dblKasarAmt = value
        End Set
    End Property
    Public Property FinalAmount() As Double
        Get
            Return dblFinalAmount
        End Get
        Set(ByVal value As Double)
            dblFinalAmount = value
        End Set
    End Property
    Public Property Reason() As String
        Get
            Return strReason
        End Get
        Set(ByVal value As String)
            strReason = value
        End Set
    End Property
    Public Property BelongsTo() As String
        Get
            Return strBelongsTo
        End Get
        Set(ByVal value As String)
            strBelongsTo = value
        End Set
    End Property
    Public Property IsSupplyPreGST() As Boolean
        Get
            Return blnIsSupplyPreGST
        End Get
        Set(ByVal value As Boolean)
            blnIsSupplyPreGST = value
        End Set
    End Property
    ''' <summary>
    ''' Two methods read this. fnSaveDebitCreditNoteGST sends it with RefInvDate, and
    ''' fnGetItemDetailsforTransOrRef sends it with TransactionNo for the item lookup.
    ''' </summary>
    Public Property RefInvNo() As String
        Get
            Return strRefInvNo
        End Get
        Set(ByVal value As String)
            strRefInvNo = value
        End Set
    End Property

    ''' <summary>
    ''' An unset Date holds the type's default, midnight on 1 January of year 1. The GST save sends
    ''' that value when RefInvDate was never assigned.
    ''' </summary>
    Public Property RefInvDate() As Date
        Get
            Return dtRefInvDate
        End Get
        Set(ByVal value As Date)
            dtRefInvDate = value
        End Set
    End Property

    ''' <summary>
    ''' ProfKKCess, the R-prefixed amounts below, and ProfNetAmt, ProfServTax and ProfCess further
    ''' down are all sent by both fnSaveTrans and fnSaveDebitCreditNoteGST under the same property
    ''' names. No lookup reads them.
    ''' </summary>
    Public Property ProfKKCess() As Double
        Get
            Return dblProfKKCess
        End Get
        Set(ByVal value As Double)
            dblProfKKCess = value
        End Set
    End Property
    Public Property RKKCess() As Double
        Get
            Return dblRKKCess
        End Get
        Set(ByVal value As Double)
            dblRKKCess = value
        End Set
    End Property
    Public Property RCess() As Double
        Get
            Return dblRCess
        End Get
        Set(ByVal value As Double)
            dblRCess = value
        End Set
    End Property
    Public Property RNetAmt() As Double
        Get
            Return dblRNetAmt
        End Get
        Set(ByVal value As Double)
            dblRNetAmt = value
        End Set
    End Property
    Public Property RServTax() As Double
        Get
            Return dblRServTax
        End Get
        Set(ByVal value As Double)
            dblRServTax = value
        End Set
    End Property
    ''' <summary>
    ''' Both saves send this as OrgTransNo. It is a separate value from TransactionNo, which the
    ''' saves overwrite afterwards, so setting or overwriting one never changes the other.
    ''' </summary>
    Public Property OrgTransNo() As String
        Get
            Return strOrgTransNo
        End Get
        Set(ByVal value As String)
            strOrgTransNo = value
        End Set
    End Property
    Public Property SupportDoc() As String
        Get
            Return strSupportDoc
        End Get
        Set(ByVal value As String)
            strSupportDoc = value
        End Set
    End Property
    ''' <summary>
    ''' The saves pass this DataTable object to the data layer as the same reference. Rows added to
    ''' the table after it is assigned here are therefore what a later save sees.
    ''' </summary>
    Public Property JvDetails() As DataTable
        Get
            Return dtJvDetails
        End Get
        Set(ByVal value As DataTable)
            dtJvDetails = value
        End Set
    End Property
    ''' <summary>
    ''' Public field behind ACPayeeOnly. Writes through either one reach the same value.
    ''' </summary>
    Public blnACPayeeOnly As Boolean
    Public Property ACPayeeOnly() As Boolean
        Get
            Return blnACPayeeOnly
        End Get
        Set(ByVal value As Boolean)
            blnACPayeeOnly = value
        End Set
    End Property

    Private dtJvDetails As DataTable

    Private strSupportDoc As String
    Private strOrgTransNo As String
    Private dblTax2Per As Double
    Private dblRKKCess As Double
    Private dblRCess As Double
    Private dblRNetAmt As Double
    Private dblRServTax As Double
    Private dblTax1Per As Double
    Private dblTaxAmt2 As Double
    Private dblTaxAmt1 As Double
    Private strTaxHead2 As String
    Private strTaxHead1 As String
    Private strHSNCode As String
    Private dblTaxableAmt As Double
    Private dblProfKKCess As Double
    Private strOrgParty As String
    Private dblProfNetAmt As Double
    Private dblProfServTax As Double
    Private dblProfCess As Double
    Private strRefInvNo As String
    Private dtRefInvDate As Date
    Private blnIsGST As Boolean
    Private dtGSTCutoffdate As Date
    Private strPreTaxHead As String
    Private strProTaxHead As String
    Private dblPreTaxAmt As Double
    Private dblProTaxAmt As Double
    Private dblKasarAmt As Double
    Private dblFinalAmount As Double
    Private strReason As String
    Private strBelongsTo As String
    Private blnIsSupplyPreGST As Boolean
    Private dblImAmt As Double
    Private strImAc As String
    Private strImNarr As String
    Private strImDrCr As String
    Private blnIsAllowAgingMainParty As Boolean
    Private blnImportPayentry As Boolean
    ''' <summary>
    ''' Both saves send IsAllowAgingMainParty and ImportPayEntry, alongside dt_Aging and the Im
    ''' values. Nothing in this class links these flags to those values, so each one must be set
    ''' separately.
    ''' </summary>
    Public Property IsAllowAgingMainParty() As Boolean
        Get
            Return blnIsAllowAgingMainParty
        End Get
        Set(ByVal Value As Boolean)
            blnIsAllowAgingMainParty = Value
        End Set
    End Property
    Public Property ImportPayEntry() As Boolean
        Get
            Return blnImportPayentry
        End Get
        Set(ByVal Value As Boolean)
            blnImportPayentry = Value
        End Set
    End Property

    Private strTransNoJv As String
    Private blnisBankentry As Boolean
    Private strAcNameforJv As String
    Private dtTrvExp As DataTable
    Private dtDividend As DataTable
    Private strform As String
    Private strdbname As String
    Private strinitial As String
    Private strLoginDatabase As String
    Private dtpSdate As Date
    Private dtpEDate As Date
    Private strTrNo As String
    Private dtPolicyentry As DataTable
    Private strDC As String
    Private strBankName As String
    ''' <summary>
    ''' Public field behind DollarAmt. Writes through either one reach the same value.
    ''' </summary>
    Public dblDollarAmt As Double
    Private dblExchangeRate As Double

    ''' <summary>
    ''' Read by fnDeleteTrans and by both saves. It is held apart from TransactionNo and is not
    ''' overwritten after a save, so an earlier value stays on this object until it is reassigned.
    ''' </summary>
    Public Property TransNoJv() As String
        Get
            Return strTransNoJv
        End Get
        Set(ByVal value As String)
            strTransNoJv = value
        End Set
    End Property
    ''' <summary>
    ''' Both saves send IsBankentry together with AcNameForJv and TransNoJv. These are three
    ''' independent properties, and no check ties one to another.
    ''' </summary>
    Public Property IsBankentry() As Boolean
        Get
            Return blnisBankentry
        End Get
        Set(ByVal value As Boolean)
            blnisBankentry = value
        End Set
    End Property
    Public Property AcNameForJv() As String
        Get
            Return strAcNameforJv
        End Get
        Set(ByVal value As String)
            strAcNameforJv = value
        End Set
    End Property
    ''' <summary>
    ''' TrvExp, Dividend and DtPoilicy are DataTables that both saves hand over by reference.
    ''' Changes made to the same table object before a later save are sent with that save.
    ''' </summary>
    Public Property TrvExp() As DataTable
        Get
            Return dtTrvExp
        End Get
        Set(ByVal value As DataTable)
            dtTrvExp = value
        End Set
    End Property
    Public Property Dividend() As DataTable
        Get
            Return dtDividend
        End Get
        Set(ByVal value As DataTable)
            dtDividend = value
        End Set
    End Property
    Public Property form() As String
        Get
            Return strform
        End Get
        Set(ByVal value As String)
            strform = value
        End Set
    End Property
    ''' <summary>
    ''' Every method that calls the data layer sets DBName from this field, except fnGetCompanyList
    ''' and fnGetDataBasePrev. A change here takes effect on the next such call.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    ''' <summary>
    ''' Read only by fnGetDataBasePrev, together with LoginDatabase.
    ''' </summary>
    Public Property initial() As String
        Get
            Return strinitial
        End Get
        Set(ByVal value As String)
            strinitial = value
        End Set
    End Property
    ''' <summary>
    ''' Read by fnCheckACNoExist, fnGetDataBasePrev and fnCheckCompanyExist. Each of the three
    ''' copies it onto the data layer before making its call.
    ''' </summary>
    Public Property LoginDatabase() As String
        Get
            Return strLoginDatabase
        End Get
        Set(ByVal value As String)
            strLoginDatabase = value
        End Set
    End Property
    Public Property DollarAmt() As Double
        Get
            Return dblDollarAmt
        End Get
        Set(ByVal value As Double)
            dblDollarAmt = value
        End Set
    End Property

    Public Property ExchangeRate() As Double
        Get
            Return dblExchangeRate

        End Get
        Set(ByVal value As Double)
            dblExchangeRate = value
        End Set
    End Property

    ''' <summary>
    ''' Two company/period pairs live side by side: LoggedInCompanyId/LoggedInPeriodId and
    ''' CompanyID/PeriodID. Each method reads only one pair, and nothing keeps the two in step. Set
    ''' the pair that the method you call uses.
    ''' </summary>
    Private intLoggedInCompanyId As Integer
    Private intLoggedInPeriodId As Integer

    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal value As Date)
            dtpSdate = value
        End Set
    End Property

    ''' <summary>
    ''' Key for fnGetDetailsOfPolicy and fnGetScriptForDividend. It is a different field from
    ''' TransactionNo, which the other single-entry lookups send as TransNo.
    ''' </summary>
    Public Property TrNo() As String
        Get
            Return strTrNo
        End Get
        Set(ByVal value As String)
            strTrNo = value
        End Set
    End Property

    Public Property Edate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal value As Date)
            dtpEDate = value
        End Set
    End Property

    Public Property DtPoilicy() As DataTable
        Get
            Return dtPolicyentry
        End Get
        Set(ByVal value As DataTable)
            dtPolicyentry = value
        End Set
    End Property
    ''' <summary>
    ''' A different field from DR_CR. This one, strDC, goes to the data layer's DebitCredit, while
    ''' DR_CR goes to its DR_CR. Both saves send both, so setting one does not fill the other.
    ''' </summary>
    Public Property DebitCredit() As String
        Get
            Return strDC
        End Get
        Set(ByVal value As String)
            strDC = value
        End Set
    End Property
    ''' <summary>
    ''' Both saves send this under the data layer name Bank. No lookup reads it.
    ''' </summary>
    Public Property BankName() As String
        Get
            Return strBankName
        End Get
        Set(ByVal value As String)
            strBankName = value
        End Set
    End Property


    ''' <summary>
    ''' Read by fnGetAutoCompleteDataSource, fnIsChqBookExist, fnIsSysEntry, fnIsSysEntryfrmBCJ and
    ''' fnGenerateDrCrNo. It is also read by the policy, dividend, all-accounts and entry-lock
    ''' lookups, fnGetDbhPaidTo, the share bill, broker, TDS and payment autocomplete sources,
    ''' fnCheckACNoExist and fnCheckCompanyExist. The saves and deletes read CompanyID instead.
    ''' </summary>
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal value As Integer)
            intLoggedInCompanyId = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by fnGenerateDrCrNo. Every other method that sends a period takes it from
    ''' PeriodID.
    ''' </summary>
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal value As Integer)
            intLoggedInPeriodId = value
        End Set
    End Property

    Private INTDOCID As Integer
    Private strDocType As String
    Private strType As String
    Private strACName As String
    Private strPrevAcName As String
    Private intComID As Integer
    Private intPeriodID As Integer
    Private dtTransDate As Date
    Private strDRCR As String
    Private strPrevDRCR As String
    Private IntCCID As Integer
    Private dblAmount As Double
    Private dblPrevAmount As Double
    Private strPaidTo As String
    Private strAuditRemark As String
    Private blnMemo As Boolean
    Private strChequeNo As String
    ''' <summary>
    ''' Cheque and clearing dates are held as text, not Date. Callers format them before setting.
    ''' </summary>
    Private dtChqDate As String
    Private dtChqClDate As String
    Private dtEntryDetails As DataTable
    Private StrUser As String
    Private strDelIDs As String
    Private intTrdID As Integer
    Private strNarration As String
    Private strTransactionNo As String
    Private strCriteria As String
    Private dblCessAmt As Double
    Private dblSurchargeAmt As Double
    Private dtStartDate As DateTime
    Private blnIsGridRep As Boolean
    Private dtEndDate As DateTime

    ''' <summary>
    ''' All three fields on this line are Integer.
    ''' </summary>
    Private dtTransDateInt, intTrhID, blnSnapStatus As Integer
    Private strMode As String

    Private strCriteria1 As String

    Private blnNarComPeriod As Boolean

    Private blnConsiderSrNo As Boolean
    Private StrMsg As String
    Private strPlace, strMainCC As String
    Private strDeletedPArty() As String
    Private dtAging As DataTable
    Private strEditedParty As String

    ''' <summary>
    ''' Chooses the view in fnGetFields and the report source in fnGetReportSource and
    ''' fnGetDataSourceForDRCRNoteGST, where 7, 8 and 9 are the values tested. It is also sent as
    ''' Doc_ID by the saves, fnDeleteTrans, fnGetPayFromAC, fnGetAllTransactions, fnGenerateDrCrNo
    ''' and fnGetDbhPaidTo. If it is never set, it is 0 and takes the cash book path.
    ''' </summary>
    Public Property DocumentID() As Integer
        Get
            Return INTDOCID
        End Get
        Set(ByVal value As Integer)
            INTDOCID = value
        End Set
    End Property
    Public Property DocumentType() As String
        Get
            Return strDocType
        End Get
        Set(ByVal value As String)
            strDocType = value
        End Set
    End Property
    Public Property [Type]() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property
    ''' <summary>
    ''' The account that most lookups and both saves send as the data layer's Ac_Name. The saves do
    ''' not copy it back, so it keeps the value the caller assigned.
    ''' </summary>
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal value As String)
            strACName = value
        End Set
    End Property
    ''' <summary>
    ''' PrevAccountName, PrevDR_CR and PrevAmount are sent only by the two saves, as PrevAcName,
    ''' PrevDR_CR and PrevAmount. Each save therefore sends the earlier and the current account,
    ''' side and amount next to each other.
    ''' </summary>
    Public Property PrevAccountName() As String
        Get
            Return strPrevAcName
        End Get
        Set(ByVal value As String)
            strPrevAcName = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as the data layer's CompanyId by fnGetAcHdForFilter, the two user-detail lookups and
    ''' fnGetServiceHead. fnDeleteTrans sends it as both LoggedInCompanyId and LoggedCompanyId, and
    ''' the previous-entry procedures send it as LoggedInCompanyId. All other methods that read it
    ''' send it as LoggedCompanyId.
    ''' </summary>
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal value As Integer)
            intComID = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as LoggedPeriodId by fnCalculateBalance, the pay-from and pay-to lookups,
    ''' fnGetAllTransactions, fnGenerateChequeNo, both report sources and both saves. No other
    ''' method sends a period from this field.
    ''' </summary>
    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal value As Integer)
            intPeriodID = value
        End Set
    End Property
    ''' <summary>
    ''' Read in two forms. fnCalculateBalance sends it after a trip through text, with the time
    ''' kept, while both saves send only its Date part. A value of 5:30 PM on a given day therefore
    ''' reaches the balance query with its time but reaches the saves at midnight.
    ''' </summary>
    Public Property TransactionDate() As Date
        Get
            Return dtTransDate
        End Get
        Set(ByVal value As Date)
            dtTransDate = value
        End Set
    End Property
    Public Property DR_CR() As String
        Get
            Return strDRCR
        End Get
        Set(ByVal value As String)
            strDRCR = value
        End Set
    End Property
    Public Property PrevDR_CR() As String
        Get
            Return strPrevDRCR
        End Get
        Set(ByVal value As String)
            strPrevDRCR = value
        End Set
    End Property
    Public Property CC_ID() As Integer
        Get
            Return IntCCID
        End Get
        Set(ByVal value As Integer)
            IntCCID = value
        End Set
    End Property
    Public Property Amount() As Double
        Get
            Return dblAmount
        End Get
        Set(ByVal value As Double)
            dblAmount = value
        End Set
    End Property
    Public Property PrevAmount() As Double
        Get
            Return dblPrevAmount
        End Get
        Set(ByVal value As Double)
            dblPrevAmount = value
        End Set
    End Property
    ''' <summary>
    ''' Sent only by the two saves. fnGetDbhPaidTo does not read this; that lookup is keyed by
    ''' Ac_Name and DocumentID.
    ''' </summary>
    Public Property Paid_To() As String
        Get
            Return strPaidTo
        End Get
        Set(ByVal value As String)
            strPaidTo = value
        End Set
    End Property
    Public Property AuditRemark() As String
        Get
            Return strAuditRemark
        End Get
        Set(ByVal value As String)
            strAuditRemark = value
        End Set
    End Property
    Public Property IsMemo() As Boolean
        Get
            Return blnMemo
        End Get
        Set(ByVal value As Boolean)
            blnMemo = value
        End Set
    End Property
    ''' <summary>
    ''' Read by fnGenerateChequeNo, fnDuplicateChequeNo and both saves. The number returned by
    ''' fnGenerateChequeNo is not stored back here, so the caller must take it from the returned
    ''' DataSet and assign it before saving.
    ''' </summary>
    Public Property ChequeNo() As String
        Get
            Return strChequeNo
        End Get
        Set(ByVal value As String)
            strChequeNo = value
        End Set
    End Property
    Public Property ChequeDate() As String
        Get
            Return dtChqDate
        End Get
        Set(ByVal value As String)
            dtChqDate = value
        End Set
    End Property
    Public Property ChequeClearingDate() As String
        Get
            Return dtChqClDate
        End Get
        Set(ByVal value As String)
            dtChqClDate = value
        End Set
    End Property
    ''' <summary>
    ''' Both saves pass the entry rows as this same DataTable object. This class never reads, counts
    ''' or checks its rows.
    ''' </summary>
    Public Property EntryTable() As DataTable
        Get
            Return dtEntryDetails
        End Get
        Set(ByVal value As DataTable)
            dtEntryDetails = value
        End Set
    End Property
    ''' <summary>
    ''' User, not UserId, is what fnDeleteTrans and both saves send as the data layer's UserId.
    ''' UserId is a separate field, so setting only UserId sends Nothing on those calls.
    ''' </summary>
    Public Property User() As String
        Get
            Return StrUser
        End Get
        Set(ByVal value As String)
            StrUser = value
        End Set
    End Property
    Public Property DeletedIds() As String
        Get
            Return strDelIDs
        End Get
        Set(ByVal value As String)
            strDelIDs = value
        End Set
    End Property
    Public Property FirstTrdID() As Integer
        Get
            Return intTrdID
        End Get
        Set(ByVal value As Integer)
            intTrdID = value
        End Set
    End Property
    ''' <summary>
    ''' Both saves send this. It is also written by prcGetPreviousEntry and prcGetPreviousAcEntry,
    ''' so calling either procedure before a save replaces any narration already set, even with an
    ''' empty string.
    ''' </summary>
    Public Property Narration() As String
        Get
            Return strNarration
        End Get
        Set(ByVal value As String)
            strNarration = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as TransNo by the delete, balance, duplicate-cheque, lock, system-entry, breakup, aging
    ''' and item lookups, and by both saves. The saves then replace its value, as noted in those
    ''' methods.
    ''' </summary>
    Public Property TransactionNo() As String
        Get
            Return strTransactionNo
        End Get
        Set(ByVal value As String)
            strTransactionNo = value
        End Set
    End Property
    ''' <summary>
    ''' Filter text sent as the data layer's Criteria by fnGetAllTransactions, both report sources
    ''' and fngetDataSourceForShareBillGridGrid. Criteria1 is a separate field, and none of these
    ''' methods send it.
    ''' </summary>
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
    Public Property CessAmt() As Double
        Get
            Return dblCessAmt
        End Get
        Set(ByVal value As Double)
            dblCessAmt = value
        End Set
    End Property
    Public Property SurchargeAmt() As Double
        Get
            Return dblSurchargeAmt
        End Get
        Set(ByVal value As Double)
            dblSurchargeAmt = value
        End Set
    End Property
    Public Property StartDate() As DateTime
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As DateTime)
            dtStartDate = value
        End Set
    End Property
    Public Property IsGridReport() As Boolean
        Get
            Return blnIsGridRep
        End Get
        Set(ByVal value As Boolean)
            blnIsGridRep = value
        End Set
    End Property
    Public Property EndDate() As DateTime
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As DateTime)
            dtEndDate = value
        End Set
    End Property
    Public Property TransactionDateInt() As Integer
        Get
            Return dtTransDateInt
        End Get
        Set(ByVal value As Integer)
            dtTransDateInt = value
        End Set
    End Property
    Public Property TransHdrID() As Integer
        Get
            Return intTrhID
        End Get
        Set(ByVal value As Integer)
            intTrhID = value
        End Set
    End Property
    Public Property Mode() As String
        Get
            Return strMode
        End Get
        Set(ByVal value As String)
            strMode = value
        End Set
    End Property
    Public Property Criteria1() As String
        Get
            Return strCriteria1
        End Get
        Set(ByVal value As String)
            strCriteria1 = value
        End Set
    End Property
    Public Property ConsiderComPeriodForNar() As Boolean
        Get
            Return blnNarComPeriod
        End Get
        Set(ByVal value As Boolean)
            blnNarComPeriod = value
        End Set
    End Property
    Public Property ConsiderSrNo() As Boolean
        Get
            Return blnConsiderSrNo
        End Get
        Set(ByVal value As Boolean)
            blnConsiderSrNo = value
        End Set
    End Property
    ''' <summary>
    ''' Written by fnDeleteTrans, fnSaveTrans and fnSaveDebitCreditNoteGST from the data layer's
    ''' Message. No lookup clears it, so after any lookup it still holds the text from the last save
    ''' or delete.
    ''' </summary>
    Public Property Message() As String
        Get
            Return StrMsg
        End Get
        Set(ByVal value As String)
            StrMsg = value
        End Set
    End Property
    ''' <summary>
    ''' Place and MainCC are declared together as Strings. Both saves send them under the same
    ''' names.
    ''' </summary>
    Public Property Place() As String
        Get
            Return strPlace
        End Get
        Set(ByVal value As String)
            strPlace = value
        End Set
    End Property
    Public Property MainCC() As String
        Get
            Return strMainCC
        End Get
        Set(ByVal value As String)
            strMainCC = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the array itself, not a copy. A caller that changes an element therefore
    ''' changes what the next save sends.
    ''' </summary>
    Public Property DeletedPArty() As String()
        Get
            Return strDeletedPArty
        End Get
        Set(ByVal value As String())
            strDeletedPArty = value
        End Set
    End Property
    Public Property dt_Aging() As DataTable
        Get
            Return dtAging
        End Get
        Set(ByVal value As DataTable)
            dtAging = value
        End Set
    End Property
    ''' <summary>
    ''' Sent only by the two saves, as EditedParty.
    ''' </summary>
    Public Property EditedParty() As String
        Get
            Return strEditedParty
        End Get
        Set(ByVal value As String)
            strEditedParty = value
        End Set
    End Property


    Public Property TDSNatureID() As Integer
        Get
            Return intTDSNatureID
        End Get
        Set(ByVal value As Integer)
            intTDSNatureID = value
        End Set
    End Property

    Private intTDSNatureID As Integer

    Private dblCessPercent, dblCessAmount, dblSurAmount As Double

    Public Property CessPersent() As Double
        Get
            Return dblCessPercent
        End Get
        Set(ByVal value As Double)
            dblCessPercent = value
        End Set
    End Property
    Public Property CessAmount() As Double
        Get
            Return dblCessAmount
        End Get
        Set(ByVal value As Double)
            dblCessAmount = value
        End Set
    End Property
    Public Property SurChargeAmount() As Double
        Get
            Return dblSurAmount
        End Get
        Set(ByVal value As Double)
            dblSurAmount = value
        End Set
    End Property

    Private strCheque As String

    Public Property Cheque() As String
        Get
            Return strCheque
        End Get
        Set(ByVal value As String)
            strCheque = value
        End Set
    End Property

    Private DtDeleted As DataTable
    Private DtMfg As DataTable
    Private strGrTransNo As String

    Private IsLabourBill As Boolean

    Private intGrpCompanyId As Integer
    Private intchbookno As Integer
    Private blnIsSystemEntry As Boolean
    Private strFormType As String
    Private blnLockStatus As Boolean
    Private strMasterName As String
    Private strMasterType As String
    Private strCompany As String
    ''' <summary>
    ''' Explicitly 0, so fnCheckACNoExist sends 0 until NewCompanyId is assigned.
    ''' </summary>
    Private intNewCompanyID As Integer = 0

    Public Property Deleted() As DataTable
        Get
            Return DtDeleted
        End Get
        Set(ByVal value As DataTable)
            DtDeleted = value
        End Set
    End Property
    Public Property OrgParty() As String
        Get
            Return strOrgParty
        End Get
        Set(ByVal value As String)
            strOrgParty = value
        End Set
    End Property
    Public Property Mfg() As DataTable
        Get
            Return DtMfg
        End Get
        Set(ByVal value As DataTable)
            DtMfg = value
        End Set
    End Property
    Public Property blnIsLabourBill() As Boolean
        Get
            Return IsLabourBill
        End Get
        Set(ByVal value As Boolean)
            IsLabourBill = value
        End Set
    End Property
    ''' <summary>
    ''' Both saves send this as GrpCompanyId. It is independent of CompanyID and LoggedInCompanyId,
    ''' and no lookup reads it.
    ''' </summary>
    Public Property GrpCompanyId() As Integer
        Get
            Return intGrpCompanyId
        End Get
        Set(ByVal value As Integer)
            intGrpCompanyId = value
        End Set
    End Property
    Public Property IsSystemEntry() As Boolean
        Get
            Return blnIsSystemEntry
        End Get
        Set(ByVal value As Boolean)
            blnIsSystemEntry = value
        End Set
    End Property
    ''' <summary>
    ''' Read by both saves and by the two user-detail lookups. The lookups send it with
    ''' TransactionNo, CompanyID, MasterName and MasterType.
    ''' </summary>
    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal value As String)
            strFormType = value
        End Set
    End Property
    ''' <summary>
    ''' Sent only by the two saves. fnGetIsEntryLock returns a lock state but does not store it
    ''' here.
    ''' </summary>
    Public Property Lock_Status() As Boolean
        Get
            Return blnLockStatus
        End Get
        Set(ByVal value As Boolean)
            blnLockStatus = value
        End Set
    End Property
    ''' <summary>
    ''' MasterName and MasterType are read only by fnGetUserDetails and fnUserDetailsforRateMaster.
    ''' </summary>
    Public Property MasterName() As String
        Get
            Return strMasterName
        End Get
        Set(ByVal value As String)
            strMasterName = value
        End Set
    End Property
    Public Property MasterType() As String
        Get
            Return strMasterType
        End Get
        Set(ByVal value As String)
            strMasterType = value
        End Set
    End Property
    Public Property Chequebookno() As Integer
        Get
            Return intchbookno
        End Get
        Set(ByVal value As Integer)
            intchbookno = value
        End Set
    End Property
    ''' <summary>
    ''' Sent only by the two saves, as GrTransNo.
    ''' </summary>
    Public Property GrTransNo() As String
        Get
            Return strGrTransNo
        End Get
        Set(ByVal value As String)
            strGrTransNo = value
        End Set
    End Property
    Public Property ProfNetAmt() As Double
        Get
            Return dblProfNetAmt
        End Get
        Set(ByVal value As Double)
            dblProfNetAmt = value
        End Set
    End Property
    Public Property ProfServTax() As Double
        Get
            Return dblProfServTax
        End Get
        Set(ByVal value As Double)
            dblProfServTax = value
        End Set
    End Property
    Public Property ProfCess() As Double
        Get
            Return dblProfCess
        End Get
        Set(ByVal value As Double)
            dblProfCess = value
        End Set
    End Property

    ''' <summary>
    ''' Balance of Ac_Name as on TransactionDate, bounded by StartDate and EndDate, with
    ''' TransactionNo passed along.
    ''' </summary>
    Public Function fnCalculateBalance() As Double
        ' A fresh instance, so nothing set by earlier calls reaches this query.
        clsDLPayment = New DataLayer.clsDataLayer
        ' Example: if the first cell of the returned table holds 2500.75, the function returns
        ' 2500.75. Any further cells or rows are ignored.
        With clsDLPayment
            .Ac_Name = Me.strACName
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intComID
            .LoggedPeriodId = Me.intPeriodID
            ' The date goes out as current-culture text and back through CDate, time part
            ' included.
            .AsOnDate = CDate(Me.dtTransDate.ToString)
            .TransNo = Me.strTransactionNo
            .StartDate = Me.dtStartDate
            .EndDate = Me.dtEndDate
            ' If the result is Nothing, the function returns 0. A table with no rows also ends as
            ' 0, because a Function that reaches End Function returns the Double default. Only the
            ' first cell of the first row is read.
            Dim dtResult As DataTable = .fnCalculateBalance()
            If dtResult Is Nothing Then
                Return 0
            ElseIf dtResult.Rows.Count > 0 Then
                ' A DBNull in that cell makes CDbl throw, so the data layer must return a number
                ' there.
                Return CDbl(dtResult.Rows(0).Item(0))
            End If
        End With
    End Function
    ''' <summary>
    ''' Keyed by DocumentID, CompanyID and PeriodID. The table is returned exactly as the data layer
    ''' gives it, including when that is Nothing.
    ''' </summary>
    Public Function fnGetPayFromAC() As DataTable
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .Doc_ID = Me.INTDOCID
            .DBName = Me.strdbname
            .LoggedPeriodId = Me.intPeriodID
            .LoggedCompanyId = Me.intComID
            Return .fnGetPayFromAc
        End With
    End Function
    ''' <summary>
    ''' Keyed only by company, period and database, unlike fnGetPayFromAC, which also sends
    ''' DocumentID. The new instance therefore receives nothing from this object's DocumentID.
    ''' </summary>
    Public Function fnGetPayToAC() As DataTable
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .LoggedPeriodId = Me.intPeriodID
            .DBName = strdbname
            .LoggedCompanyId = intComID
            Return .fnGetPayToAc
        End With
    End Function
    ''' <summary>
    ''' Example: DocumentID 8 sets the view to vwCRCriteria, and 3 ends on vwCashCB. The field list
    ''' returned is the first table of the data layer's criteria-builder DataSet.
    ''' </summary>
    Public Function fnGetFields() As DataTable
        Dim dsData As New DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            ' Document IDs 7, 8 and 9 each have their own criteria view. Every other ID falls to
            ' vwCashCB, including 0 when DocumentID was never set.
            If Me.INTDOCID = 7 Then
                .View = "vwJVCriteria"
            ElseIf Me.INTDOCID = 8 Then
                .View = "vwCRCriteria"
            ElseIf Me.INTDOCID = 9 Then
                .View = "vwDRCriteria"
            Else
                .View = "vwCashCB"
            End If
            .DBName = Me.strdbname
            dsData = .fnGetFieldsForCriteriaBuilder
        End With
        ' Expects at least one table back. An empty DataSet throws here.
        Return dsData.Tables(0)
    End Function
    ''' <summary>
    ''' Gives the cash book field list, the same one fnGetFields gives for any DocumentID other than
    ''' 7, 8 or 9. Like fnGetFields, it reads Tables(0) directly from the returned DataSet.
    ''' </summary>
    Public Function fnGetReportFields() As DataTable
        Dim dsData As New DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            ' Always the cash book view, whatever DocumentID holds.
            .View = "vwCashCB"
            .DBName = Me.strdbname
            Return .fnGetFieldsForCriteriaBuilder.Tables(0)
        End With
    End Function
    ''' <summary>
    ''' Apart from the Sdate and Edate pair, it sends Criteria, DocumentID, Ac_Name, CompanyID and
    ''' PeriodID on a new instance. The table is returned unchanged.
    ''' </summary>
    Public Function fnGetAllTransactions() As DataTable
        Dim dtTemp As New DataTable
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .Criteria = Me.strCriteria
            .Doc_ID = Me.INTDOCID
            .LoggedCompanyId = Me.intComID
            .LoggedPeriodId = Me.intPeriodID
            ' Sdate and Edate bound this query. StartDate and EndDate are a separate pair, read by
            ' fnCalculateBalance and the report sources, so set the pair this method uses.
            .Sdate = Me.dtpSdate
            .Edate = Me.dtpEDate

            .Ac_Name = Me.strACName
            .DBName = Me.strdbname
            .View = "VWENTRY"
            ' The view is fixed to VWENTRY. DocumentID and Criteria narrow it.
            Return .fnGetAllTransactions
        End With
    End Function
    ''' <summary>
    ''' The Boolean is set by assigning to the function name, which does not leave the function. The
    ''' Message copy below therefore still runs before the result is returned. DocumentID and User
    ''' are sent as well.
    ''' </summary>
    Public Function fnDeleteTrans() As Boolean
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .TransNo = Me.strTransactionNo
            .TransNoJv = Me.strTransNoJv
            .DBName = Me.strdbname
            .UserId = Me.StrUser
            .Doc_ID = Me.INTDOCID
            .LoggedInCompanyId = Me.intComID
            ' Both company properties on the data layer receive the same CompanyID here.
            .LoggedCompanyId = Me.intComID

            ' TransNoJv goes down with TransactionNo, so any linked journal number must be set
            ' before deleting.
            fnDeleteTrans = .fnDeleteTrans
            ' Message carries the data layer's text for the outcome and is set only after the
            ' delete.
            Me.StrMsg = .Message
        End With
    End Function
    ''' <summary>
    ''' Uses the data layer's CompanyId rather than LoggedCompanyId, and sends no period or account.
    ''' Only company and database key this lookup.
    ''' </summary>
    Public Function fnGetAcHdForFilter() As DataSet
        Dim dtTemp As New DataTable
        Dim dtResult As New DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .CompanyId = Me.intComID
            .DBName = Me.strdbname
            Return .fnGetAcHdForFilter
        End With
    End Function
    'Autosearch.
    Public Function fnGetAutoCompleteDataSource() As DataSet
        Dim dsData As New DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            ' Reads LoggedInCompanyId, not CompanyID.
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .DBName = Me.strdbname
            Return .fnGetAutoCompleteDataSource
        End With
    End Function

    Public Function fnGenerateChequeNo() As DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .Ac_Name = Me.strACName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            ' The current ChequeNo is passed in. The returned DataSet is handed back unchanged.
            .ChequeNo = Me.strChequeNo
            .DBName = Me.strdbname

            Return .fnGenerateChequeNo()
        End With
    End Function
    ''' <summary>
    ''' Example: DocumentID 8 sends Doc_ID 8 and returns fnGetDataSourceForJVDRCRNote, while 0 or 5
    ''' returns fnGetReportSourceForCashBook. Or evaluates all three tests, which makes no
    ''' difference for these Integer comparisons.
    ''' </summary>
    Public Function fnGetReportSource() As DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .DBName = Me.strdbname
            .Ac_Name = Me.strACName
            .StartDate = Me.dtStartDate
            .EndDate = Me.dtEndDate
            .Criteria = Me.strCriteria
            ' Doc_ID is passed only for 7, 8 and 9. The cash book branch never sets it, so the
            ' fresh instance keeps its default.
            If Me.INTDOCID = 7 Or Me.INTDOCID = 8 Or Me.INTDOCID = 9 Then
                .Doc_ID = Me.INTDOCID
                Return .fnGetDataSourceForJVDRCRNote
            Else
                Return .fnGetReportSourceForCashBook
            End If
        End With
    End Function
    Public Function fnGetDataSourceForDRCRNoteGST() As DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .DBName = Me.strdbname
            .Ac_Name = Me.strACName
            .StartDate = Me.dtStartDate
            .EndDate = Me.dtEndDate
            .Criteria = Me.strCriteria
            ' Same split as fnGetReportSource: only 7, 8 and 9 reach the GST note source, and all
            ' other IDs get the cash book source.
            If Me.INTDOCID = 7 Or Me.INTDOCID = 8 Or Me.INTDOCID = 9 Then
                .Doc_ID = Me.INTDOCID
                Return .fnGetDataSourceForDRCRNoteGST
            Else
                Return .fnGetReportSourceForCashBook
            End If
        End With
    End Function
    ''' <summary>
    ''' Sends every field of this object to the data layer's save in one call, then copies Message
    ''' and TransNo back. Any property not set before the call goes down with its default: Nothing
    ''' for strings and tables, 0 for numbers, False for flags.
    ''' </summary>
    Public Function fnSaveTrans() As Boolean
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .TransNo = Me.strTransactionNo
            .FormType = Me.strFormType
            .Doc_ID = Me.INTDOCID
            ' Only the date part goes down. Any time of day held in TransactionDate is dropped.
            .TransactionDate = Me.dtTransDate.Date
            .ChequeNo = Me.strChequeNo
            ' dtChqDate is a String, so ChequeDate must hold a value before saving, because
            ' ToString on Nothing throws here. ChequeClearingDate may be left as Nothing; it is
            ' then not sent at all.
            .ChequeDate = Me.dtChqDate.ToString
            If Me.dtChqClDate IsNot Nothing Then
                .ChequeClearingDate = Me.dtChqClDate.ToString
            End If
            .Paid_To = Me.strPaidTo
            .IsMemo = Me.blnMemo
            .AuditRemark = Me.strAuditRemark
            .Lock_Status = Me.blnLockStatus

            .UserId = Me.StrUser
            .EditedParty = Me.strEditedParty

            .LoggedCompanyId = Me.intComID
            .LoggedPeriodId = Me.intPeriodID

            .DR_CR = Me.strDRCR
            .PrevDR_CR = Me.strPrevDRCR
            .Amount = Me.dblAmount
            .PrevAmount = Me.dblPrevAmount
            .Narration = Me.strNarration

            .Ac_Name = Me.strACName
            .PrevAcName = Me.strPrevAcName
            .EntryTable = Me.dtEntryDetails
            .ChequeNo = Me.strChequeNo
            .Bank = Me.strBankName
            .Place = Me.strPlace
            .MainCC = Me.strMainCC
            .OrgParty = Me.strOrgParty
            .GrpCompanyId = Me.intGrpCompanyId
            ' Cheque and ChequeNo are separate fields. Both go down on the same save, each from
            ' its own property.
            .Cheque = Me.strCheque
            .IsSystemEntry = Me.blnIsSystemEntry
            .DBName = Me.strdbname
            .GrTransNo = Me.strGrTransNo
            .DebitCredit = Me.strDC
            .DtPoilicy = Me.dtPolicyentry
            .Dividend = Me.dtDividend
            .TrvExp = Me.dtTrvExp
            .ImAmt = Me.dblImAmt
            .ImAc = Me.strImAc
            .ImNarr = Me.strImNarr
            .ImDrCr = Me.strImDrCr
            .ImportPayEntry = Me.blnImportPayentry
            .IsBankentry = Me.blnisBankentry
            .AcNameForJv = Me.strAcNameforJv
            .TransNoJv = Me.strTransNoJv
            .ACPayeeOnly = Me.blnACPayeeOnly
            .dt_Aging = Me.dtAging
            .DeletedPArty = Me.strDeletedPArty
            .IsAllowAgingMainParty = Me.blnIsAllowAgingMainParty
            .JvDetails = Me.dtJvDetails
            .SupportDoc = Me.strSupportDoc
            .OrgTransNo = Me.strOrgTransNo
            .RCess = Me.dblRCess
            .RNetAmt = Me.dblRNetAmt
            .RServTax = Me.dblRServTax
            .RKKCess = Me.dblRKKCess
            .Compnay = Me.strCompany
            .ProfCess = Me.dblProfCess
            .ProfNetAmt = Me.dblProfNetAmt
            .ProfServTax = Me.dblProfServTax
            .ProfKKCess = Me.dblProfKKCess
            .ServiceParty = Me.strServiceParty

            ' Assigning to the function name sets the return value without leaving the function.
            ' The Message and TransNo copies below therefore run before the save result is
            ' returned.
            fnSaveTrans = .fnSaveTrans()
            ' Message is refreshed only after the save returns, so read it after the call.
            Me.StrMsg = .Message
            ' TransactionNo is overwritten with whatever TransNo the data layer holds after the
            ' save. Read the number from here after the call, not the value set before it.
            Me.strTransactionNo = .TransNo
        End With
    End Function

    ''' <summary>
    ''' Same hand-off as fnSaveTrans, plus the GST fields: tax heads, amounts and rates, kasar,
    ''' final amount, reference invoice, reason, belongs-to, taxable amount, HSN code and
    ''' ItemDetails.
    ''' </summary>
    Public Function fnSaveDebitCreditNoteGST() As Boolean
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .TransNo = Me.strTransactionNo
            .FormType = Me.strFormType
            .Doc_ID = Me.INTDOCID
            .TransactionDate = Me.dtTransDate.Date
            .ChequeNo = Me.strChequeNo
            .ChequeDate = Me.dtChqDate.ToString
            If Me.dtChqClDate IsNot Nothing Then
                .ChequeClearingDate = Me.dtChqClDate.ToString
            End If
            .Paid_To = Me.strPaidTo
            .IsMemo = Me.blnMemo
            .AuditRemark = Me.strAuditRemark
            .Lock_Status = Me.blnLockStatus

            .UserId = Me.StrUser
            .EditedParty = Me.strEditedParty

            .LoggedCompanyId = Me.intComID
            .LoggedPeriodId = Me.intPeriodID

            .DR_CR = Me.strDRCR
            .PrevDR_CR = Me.strPrevDRCR
            .Amount = Me.dblAmount
            .PrevAmount = Me.dblPrevAmount
            .Narration = Me.strNarration

            .Ac_Name = Me.strACName
            .PrevAcName = Me.strPrevAcName
            .EntryTable = Me.dtEntryDetails
            .ChequeNo = Me.strChequeNo
            ' The cheque number is also sent as the bill number of the note.
            .BillNo = Me.strChequeNo
            .Bank = Me.strBankName
            .Place = Me.strPlace
            .MainCC = Me.strMainCC
            .OrgParty = Me.strOrgParty
            .GrpCompanyId = Me.intGrpCompanyId
            .Cheque = Me.strCheque
            .IsSystemEntry = Me.blnIsSystemEntry
            .DBName = Me.strdbname
            .GrTransNo = Me.strGrTransNo
            .DebitCredit = Me.strDC
            .DtPoilicy = Me.dtPolicyentry
            .Dividend = Me.dtDividend
            .TrvExp = Me.dtTrvExp
            .ImAmt = Me.dblImAmt
            .ImAc = Me.strImAc
            .ImNarr = Me.strImNarr
            .ImDrCr = Me.strImDrCr
            .ImportPayEntry = Me.blnImportPayentry
            .IsBankentry = Me.blnisBankentry
            .AcNameForJv = Me.strAcNameforJv
            .TransNoJv = Me.strTransNoJv
            .ACPayeeOnly = Me.blnACPayeeOnly
            .dt_Aging = Me.dtAging
            .DeletedPArty = Me.strDeletedPArty
            .IsAllowAgingMainParty = Me.blnIsAllowAgingMainParty
            .JvDetails = Me.dtJvDetails
            .SupportDoc = Me.strSupportDoc
            .OrgTransNo = Me.strOrgTransNo
            .RCess = Me.dblRCess
            .RNetAmt = Me.dblRNetAmt

            .RServTax = Me.dblRServTax
            .RKKCess = Me.dblRKKCess
            .Compnay = Me.strCompany
            ' The company text is sent under both Compnay and CompanyMAH.
            .CompanyMAH = Me.strCompany
            .ProfCess = Me.dblProfCess
            .ProfNetAmt = Me.dblProfNetAmt
            .ProfServTax = Me.dblProfServTax
            .ProfKKCess = Me.dblProfKKCess
            .ServiceParty = Me.strServiceParty

            ' PreTaxHead and PreTaxAmt, the two TaxHead and TaxAmt pairs, and ProTaxHead and
            ' ProTaxAmt are sent as separate fields. Nothing here adds them up or checks them
            ' against KasarAmt or FinalAmount, so the caller must keep those totals consistent.
            .PreTaxHead = Me.strPreTaxHead
            .PreTaxAmt = Me.dblPreTaxAmt
            ' TaxHead1 and TaxAmt1 map to the data layer's TaxHead and TaxAmt. Only the second
            ' pair keeps the 2 suffix.
            .TaxHead = Me.strTaxHead1
            .TaxAmt = Me.dblTaxAmt1
            .TaxHead2 = Me.strTaxHead2
            .TaxAmt2 = Me.dblTaxAmt2
            .ProTaxHead = Me.strProTaxHead
            .ProTaxAmt = Me.dblProTaxAmt
            .KasarAmt = Me.dblKasarAmt
            .FinalAmount = Me.dblFinalAmount
            .Tax1Per = Me.dblTax1Per
            .Tax2Per = Me.dblTax2Per
            .RefInvNo = Me.strRefInvNo
            .RefInvDate = Me.dtRefInvDate
            .Reason = Me.strReason
            .BelongsTo = Me.strBelongsTo
            .IsSupplyPreGST = Me.blnIsSupplyPreGST
            .TaxableAmt = Me.dblTaxableAmt
            .HSNCode = Me.strHSNCode
            ' ItemDetails is passed as the table object held here.
            .ItemDetails = Me.DtItemDetails
            ' As in fnSaveTrans, the result is set through the function name, so Message and
            ' TransactionNo are copied before the function returns.
            fnSaveDebitCreditNoteGST = .fnSaveDebitCreditNoteGST()
            Me.StrMsg = .Message
            ' As in fnSaveTrans, TransactionNo takes the data layer's TransNo after the save.
            Me.strTransactionNo = .TransNo

        End With
    End Function


    ''' <summary>
    ''' Keyed by TransactionNo, ChequeNo, Ac_Name and CompanyID. No period is sent.
    ''' </summary>
    Public Function fnDuplicateChequeNo() As String
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .TransNo = Me.strTransactionNo
            .ChequeNo = Me.strChequeNo
            .Ac_Name = Me.strACName
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intComID
            ' The data layer's answer is returned as it stands, empty string included.
            Dim strResult As String = .fnDuplicateChequeNo

            If strResult = "" Then

            End If
            Return strResult
        End With
    End Function
    ''' <summary>
    ''' Keyed only by TransactionNo and CompanyID on a new instance. The DataSet is returned as
    ''' given.
    ''' </summary>
    Public Function fnGetTransactionDetails() As DataSet
        Dim dsData As New DataSet
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .TransNo = Me.strTransactionNo
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intComID
            Return .fnGetTransactionDetails()
        End With
    End Function
    ''' <summary>
    ''' fnGetUserDetails and fnUserDetailsforRateMaster send the same six values and differ only in
    ''' the data layer method they call.
    ''' </summary>
    Public Function fnGetUserDetails() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = Me.strdbname
            .FormType = Me.strFormType
            .TransNo = Me.strTransactionNo
            .CompanyId = Me.intComID
            .MasterName = Me.strMasterName
            .MasterType = Me.strMasterType
            .DBName = Me.strdbname
            Return .fnUserDetails()
        End With
    End Function
    Public Function fnUserDetailsforRateMaster() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = Me.strdbname
            .FormType = Me.strFormType
            .TransNo = Me.strTransactionNo
            .CompanyId = Me.intComID
            .MasterName = Me.strMasterName
            .MasterType = Me.strMasterType
            .DBName = Me.strdbname
            Return .fnUserDetailsforRateMaster()
        End With
    End Function

    ''' <summary>
    ''' Returns the data layer's String for the cheque book check, keyed by Ac_Name. Any meaning
    ''' carried by that text is decided in the data layer.
    ''' </summary>
    Public Function fnIsChqBookExist() As String
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .Ac_Name = Me.strACName
            ' Reads LoggedInCompanyId, not CompanyID.
            .LoggedCompanyId = Me.intLoggedInCompanyId

            .DBName = Me.strdbname
            Return .fnIsChqBookExist
        End With
    End Function
    ''' <summary>
    ''' fnIsSysEntry returns a String and fnIsSysEntryfrmBCJ returns a DataTable, both from the same
    ''' three inputs: TransactionNo, LoggedInCompanyId and DBName.
    ''' </summary>
    Public Function fnIsSysEntry() As String
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .TransNo = Me.strTransactionNo
            ' Reads LoggedInCompanyId, not CompanyID.
            .LoggedCompanyId = Me.intLoggedInCompanyId

            .DBName = Me.strdbname
            Return .fnIsSysEntry
        End With
    End Function

    Public Function fnIsSysEntryfrmBCJ() As DataTable
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .TransNo = Me.strTransactionNo
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .DBName = Me.strdbname
            Return .fnIsSysEntryfrmBCJ
        End With
    End Function

    Public Function fnGenerateDrCrNo() As DataTable
        Dim dsData As New DataSet
        Dim dtTemp As New DataTable
        ' No New here. It runs on the instance left by the last call, and takes LoggedInCompanyId
        ' and LoggedInPeriodId rather than CompanyID and PeriodID.
        With clsDLPayment
            ' clsDLPayment is created when the object is, so this method works even as the first
            ' call on a new object. In that case the data layer holds only what this method sets,
            ' plus its own defaults.
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Doc_ID = Me.INTDOCID
            .DBName = Me.strdbname
            Return .fnGenerateDrCrNo()
        End With
    End Function
    Public Function fnGetHelpFromMaster() As DataTable
        Dim dtTemp As New DataTable
        ' Sets only DBName. Anything else the data layer reads comes from earlier calls on this
        ' object.
        With clsDLPayment
            .DBName = Me.strdbname
            Return .fnGetHelpFromMaster()
        End With
    End Function
    ''' <summary>
    ''' The result lands in Narration, not in a return value. No table, no rows and a null narration
    ''' all leave Narration as an empty string.
    ''' </summary>
    Public Sub prcGetPreviousEntry()
        Dim dtTemp As New DataTable
        ' No New here, so the data layer keeps values set by earlier calls. This procedure
        ' refreshes only DBName and LoggedInCompanyId before asking for the previous entry.
        With clsDLPayment
            .DBName = Me.strdbname
            ' Takes CompanyID into LoggedInCompanyId, unlike the methods that read
            ' intLoggedInCompanyId.
            .LoggedInCompanyId = Me.intComID
            dtTemp = .fnGetPreviousEntry()
            ' Example: a first row whose DBH_Narration is null sets Narration to an empty string,
            ' and a first row holding text sets Narration to that text. Rows after the first are
            ' not read.
            If dtTemp Is Nothing Then
                Me.strNarration = ""
            ElseIf dtTemp.Rows.Count > 0 Then
                ' The IsDBNull guard is needed because Item returns DBNull for a null column, and
                ' that would not convert to the String field.
                Me.strNarration = IIf(IsDBNull(dtTemp.Rows(0).Item("DBH_Narration")), "", dtTemp.Rows(0).Item("DBH_Narration"))
            Else
                Me.strNarration = ""
            End If
        End With
    End Sub
    ''' <summary>
    ''' Same as prcGetPreviousEntry but narrowed by Ac_Name. It also reports its result only through
    ''' Narration.
    ''' </summary>
    Public Sub prcGetPreviousAcEntry()
        Dim dtTemp As New DataTable
        ' Sets Ac_Name on the shared instance, where it stays for later calls that reuse the
        ' instance, such as fnGetHelpFromMaster and fnGetCompanyList.
        With clsDLPayment
            .DBName = Me.strdbname
            .Ac_Name = Me.strACName
            .LoggedInCompanyId = Me.intComID
            dtTemp = .fnGetPreviousAcEntry()
            If dtTemp Is Nothing Then
                Me.strNarration = ""
            ElseIf dtTemp.Rows.Count > 0 Then
                Me.strNarration = IIf(IsDBNull(dtTemp.Rows(0).Item("DBH_Narration")), "", dtTemp.Rows(0).Item("DBH_Narration"))
            Else
                Me.strNarration = ""
            End If
        End With
    End Sub
    Public Function fnGetDetailsOfPolicy() As DataSet
        Dim dsData As New DataSet
        ' Reuses the shared instance. TrNo and LoggedInCompanyId are the only keys set here.
        With clsDLPayment
            .DBName = Me.strdbname
            .TrNo = Me.strTrNo
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            Return .fnGetDetailsOfPolicy
        End With
    End Function

    Public Function fnGetScriptForDividend() As DataSet
        Dim dsData As New DataSet
        ' Sets LoggedCompanyId, where fnGetDetailsOfPolicy sets LoggedInCompanyId. Both take
        ' intLoggedInCompanyId.
        With clsDLPayment
            .DBName = Me.strdbname
            .TrNo = Me.strTrNo
            .LoggedCompanyId = Me.intLoggedInCompanyId
            Return .fnGetScriptsForDividend
        End With
    End Function
    ''' <summary>
    ''' Runs on the shared instance and sets only DBName and LoggedInCompanyId. Any account or
    ''' period filter left by an earlier call stays in place on the data layer.
    ''' </summary>
    Public Function fnGetAllAccounts() As DataSet
        Dim dsData As New DataSet
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            Return .fnGetAllAccounts
        End With
    End Function
    Public Function fnGetIsEntryLock() As Boolean
        Dim dsData As New DataSet
        ' Reuses the shared instance. Only DBName, TransNo and LoggedInCompanyId are refreshed.
        With clsDLPayment
            .DBName = Me.strdbname
            .TransNo = Me.strTransactionNo
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            Return .fnGetIsEntryLock
        End With
    End Function

    Public Function fnGetDbhPaidTo() As DataTable
        ' No New, so Ac_Name and Doc_ID are overwritten on the shared instance and stay there for
        ' later calls.
        With clsDLPayment
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .DBName = Me.strdbname
            .Ac_Name = Me.strACName
            .Doc_ID = Me.INTDOCID
            Return .fnGetDbhPaidTo()
        End With
    End Function

    ''' <summary>
    ''' Runs on the shared instance with TransactionNo, Ac_Name and CompanyID, and returns the
    ''' Boolean from the data layer's fnDeleteTransAgingMAH. Unlike fnDeleteTrans, it does not
    ''' update Message.
    ''' </summary>
    Public Function fnDeleteTransAging() As Boolean
        With clsDLPayment
            .DBName = Me.strdbname
            .TransNo = Me.strTransactionNo
            .Ac_Name = Me.strACName
            .LoggedCompanyId = Me.intComID
            Return .fnDeleteTransAgingMAH
        End With
    End Function
    Public Function fnGetTotAmtFrmOSForServTax() As DataTable
        ' Uses CompanyID, not LoggedInCompanyId, on the shared instance.
        With clsDLPayment
            .DBName = Me.strdbname
            .Ac_Name = Me.strACName
            .TransNo = Me.strTransactionNo
            .LoggedCompanyId = Me.intComID

            Return .fnGetTotAmtFrmOSForServTax()
        End With
    End Function
    Public Property ImAmt() As Double
        Get
            Return dblImAmt
        End Get
        Set(ByVal Value As Double)
            dblImAmt = Value
        End Set
    End Property
    Public Property ImAc() As String
        Get
            Return strImAc
        End Get
        Set(ByVal Value As String)
            strImAc = Value
        End Set
    End Property
    Public Property ImNarr() As String
        Get
            Return strImNarr
        End Get
        Set(ByVal Value As String)
            strImNarr = Value
        End Set
    End Property
    Public Property ImDrCr() As String
        Get
            Return strImDrCr
        End Get
        Set(ByVal Value As String)
            strImDrCr = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses a new instance with only DBName and CompanyID, so the account list never picks up
    ''' values set by an earlier call.
    ''' </summary>
    Public Function fnGetAccountForPayentry() As DataTable
        clsDLPayment = New DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intComID
            Return .fnGetAccountForPayentry()
        End With
    End Function
    Public Function fnGetBrakupdtlforBankandJV() As DataSet
        Dim dsResult As New DataSet
        ' Reuses the shared instance and keys the breakup only by TransactionNo and CompanyID.
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intComID
            .TransNo = Me.strTransactionNo
            Return .fnGetBrakupdtlforBankandJV()
        End With
    End Function
    Public Function fngetDataSourceForShareBillGridGrid() As DataSet
        ' Like fnGetAllTransactions, this is bounded by Sdate and Edate, not StartDate and
        ' EndDate.
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .Sdate = Me.dtpSdate
            .Edate = Me.dtpEDate
            .Criteria = Me.strCriteria
            .Ac_Name = Me.strACName
            Return .fngetDataSourceForShareBillGridGrid()
        End With
    End Function
    ''' <summary>
    ''' fngetDataSourceShareBillCombo and fnGetBrokerForFilter set only DBName and LoggedInCompanyId
    ''' on the shared instance before calling the data layer.
    ''' </summary>
    Public Function fngetDataSourceShareBillCombo() As DataSet
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            Return .fngetDataSourceShareBillCombo()
        End With
    End Function
    Public Function fnGetBrokerForFilter() As DataSet
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            Return .fnGetBrokerForFilter()
        End With
    End Function
    Public Function fnCCApplicableTdsPer() As DataTable
        Dim dtTemp As New DataTable
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .Ac_Name = Me.strACName
            ' The table is returned as the data layer gave it. Nothing is checked here.
            dtTemp = .fnCCApplicableTdsPer()
        End With
        Return dtTemp
    End Function

    'autocomplete
    Public Function fnGetAutocompleteforPaymentEntry() As DataSet
        Dim dsResult As New DataSet
        With clsDLPayment
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            Return .fnGetAutocompleteforPaymentEntry()
        End With
    End Function
    Public Function fnGetCompanyList() As DataSet
        ' Sets nothing itself. The data layer sees whatever the shared instance holds from earlier
        ' calls.
        Return clsDLPayment.fnGetCompanyList()
    End Function
    ''' <summary>
    ''' Text sent by both saves as Compnay. It is a separate value from the Integer CompanyID, and
    ''' neither one is derived from the other.
    ''' </summary>
    Public Property Compnay() As String
        Get
            Return strCompany
        End Get
        Set(ByVal value As String)
            strCompany = value
        End Set
    End Property
    ''' <summary>
    ''' No return type is declared, so this returns Object. Callers convert the result themselves.
    ''' </summary>
    Public Function fnCheckACNoExist()
        With clsDLPayment
            .LoginDatabase = Me.strLoginDatabase
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            ' intNewCompanyID starts at 0, so NewCompanyId goes down as 0 unless it is set first.
            .NewCompanyId = Me.intNewCompanyID
            .TransNo = Me.strTransactionNo
            Return .fnCheckACNoExist
        End With
    End Function
    Public Property NewCompanyId() As Integer
        Get
            Return intNewCompanyID
        End Get
        Set(ByVal value As Integer)
            intNewCompanyID = value
        End Set
    End Property


    Public Function fnGetDataBasePrev() As DataTable
        With clsDLPayment
            ' Needs only initial and LoginDatabase. DBName is not refreshed here.
            .initial = Me.strinitial
            .LoginDatabase = Me.strLoginDatabase
            Return .fnGetDataBasePrev
        End With
    End Function
    Public Function fnCheckCompanyExist() As String
        With clsDLPayment
            ' Sets both LoginDatabase and DBName, since the check reads from each.
            .LoginDatabase = Me.strLoginDatabase
            .DBName = Me.strdbname
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            Return .fnCheckCompanyExist
        End With
    End Function
    ''' <summary>
    ''' Reuses the shared instance and, like fnGetAcHdForFilter, passes CompanyID through the data
    ''' layer's CompanyId rather than LoggedCompanyId.
    ''' </summary>
    Public Function fnGetServiceHead() As DataTable
        With clsDLPayment
            .DBName = Me.strdbname
            .CompanyId = Me.intComID
            Return .fnGetServiceHead()
        End With
    End Function

    Public Function fnGetPersonName() As DataTable
        Dim dtData As New DataTable
        Dim dsData As New DataSet
        With clsDLPayment
            ' UserId and Admin exist only for this lookup. No other method passes them on.
            .UserId = Me.struserid
            .Admin = Me.stradmin
            .DBName = Me.strdbname
            Return .fnFillPersonName()
        End With

    End Function

    Private strServiceParty As String

    ''' <summary>
    ''' Sent by both saves as ServiceParty. No lookup reads it.
    ''' </summary>
    Public Property ServiceParty() As String
        Get
            Return strServiceParty
        End Get
        Set(ByVal value As String)
            strServiceParty = value
        End Set
    End Property
    ''' <summary>
    ''' A class-level Dim is Private. ItemDetails is the only way in from outside.
    ''' </summary>
    Dim DtItemDetails As DataTable
    ''' <summary>
    ''' Read only by fnSaveDebitCreditNoteGST. fnGetItemDetailsforTransOrRef returns its table
    ''' without storing it here, so a caller must assign that result to ItemDetails for a later GST
    ''' save to send it.
    ''' </summary>
    Public Property ItemDetails() As DataTable
        Get
            Return DtItemDetails
        End Get
        Set(ByVal value As DataTable)
            DtItemDetails = value
        End Set
    End Property
    Public Function fnGetItemDetailsforTransOrRef() As DataTable
        With clsDLPayment
            .DBName = Me.strdbname
            ' Keyed by both TransactionNo and RefInvNo. Which one the data layer uses is decided
            ' there.
            .TransNo = Me.strTransactionNo
            .RefInvNo = Me.strRefInvNo
            Return .fnGetItemDetailsforTransOrRef()
        End With
    End Function

End Class
