' Business layer for investment entries. Callers fill its properties, then call a fetch, check,
' delete or save method. Each method copies the relevant properties onto a clsDataLayer, calls the
' matching data-layer method, returns its result and keeps any data-layer text in Message. Save
' methods turn the rows of PaymentTable into daybook rows through Initd and the prcCreateDaybook
' methods, and send those rows as EntryTable. After a successful save they replace TRHTransNo with
' the entry number the data layer reports. FnSaveIncreaseDecrease saves a list of child instances
' of this class inside one SQL transaction, and FnReCalCapgin rebuilds capital gain entries by
' matching each sale against lots and choosing accounts through FnGetAccountName.
Imports SolleTix
Imports SolleTix.Galnelin
Imports SolleTix.Galnelin.DataLayer
Imports System.Data.SqlClient
''' <summary>
''' An instance holds the state for one entry at a time. Most methods read the fields set through
''' the properties at the moment they are called, so the properties must be set before the call, not
''' after it. Child instances stored in IncreaseDecreaseEntries are full instances of this same
''' class, each carrying its own fields and its own payment table.
''' </summary>
Public Class clsBLInvestment

    ''' <summary>
    ''' Most methods put a new clsDataLayer here before using it. Some methods use whatever instance
    ''' is already here: fnGetDataSourceForAcwithGroup, the Mapping region methods, the tax-mapping
    ''' methods, fnGetScriptMappingForBroker, fnGetScriptList and fnGetScriptsForMappingThrBSECODE.
    ''' For those methods, properties set on the data layer by an earlier call are still present.
    ''' </summary>
    Private clsDL As New clsDataLayer
    Private aType As clsDataLayer.AllotmentType
    ''' <summary>
    ''' Created on first use by FnGetAccountName. It supplies the gain, loss and speculation account
    ''' names that the recalculation writes into each lot row.
    ''' </summary>
    Private modtd As StandardVar
    ''' <summary>
    ''' setStatus reports progress through this worker, so Worker must be set before FnReCalCapgin
    ''' runs. Every status message in the recalculation goes through it, including the one written
    ''' after a failure.
    ''' </summary>
    Private bgWorker As System.ComponentModel.BackgroundWorker
    Private strMsg, escID() As String
    ''' <summary>
    ''' Holds the default Date value. The save methods pass it for the repurchase and maturity dates
    ''' they do not take from properties.
    ''' </summary>
    Private nulldate As New Date
    ''' <summary>
    ''' dtPayment is built by the constructor and is the source of every daybook row a save posts.
    ''' dtEditTable goes out as Shh_dtEdittransNO in the RA, decrease and share bill saves.
    ''' dtCapgain goes to the decrease save (as CapginTable and Shh_GainLoss) and to the share bill
    ''' save.
    ''' </summary>
    Private dtPayment, dtEditTable, dtCapgain, dtCompany As DataTable
    ''' <summary>
    ''' When True, FnAssignlot matches lots on script and SHH_DT only. When False, it also requires
    ''' the lot's Dp to equal the sale's DP name.
    ''' </summary>
    Private blnIgnoreDP As Boolean
    Private strSupportDoc, strdbname, struserid As String
    ''' <summary>
    ''' The save methods send this value as GrpCompanyId. The separate GroupCompanyID property,
    ''' stored in intGrpCoID, is not what they send.
    ''' </summary>
    Private intGrpCompanyId As Integer
    Private intId As Integer
    ''' <summary>
    ''' The save methods send False as Shh_IsOp whatever this field holds.
    ''' </summary>
    Private blnIsOp As Boolean
    Private strTRHTransNo, strScriptName, strOppScriptName, strOfferType As String
    Private dtTrans, dtDeal As Date
    Private strIssueType, strPS As String
    Private dblQty As Double
    Private strRemarks As String
    Private dblRate As Double
    ''' <summary>
    ''' Each save sends this value both as Shh_Amount and as Amount. prcCreateDaybookDTForCapgain
    ''' declares a local variable with the same name, which does not touch this field.
    ''' </summary>
    Private dblAmount, dblApplicationAmount As Double
    ''' <summary>
    ''' RefundQty and RefundAmt are sent only by fnSaveRA. The application and purchase saves send
    ''' -1 for both instead.
    ''' </summary>
    Private intRefundQty As Integer
    Private dblRefundAmt As Double
    Private blnAllotted As Boolean
    Private dtRePurchaseDt, dtMaturityDt As Date
    Private strRefTransNo, strSettNo, strBrokerName, strLyingWith, strPledgedWith As String
    Private strBillNo, strDPName As String
    ''' <summary>
    ''' intComID backs CompanyID and is the company every lookup and save passes to the data layer.
    ''' Depending on the data-layer call, it goes as CompanyId, LoggedCompanyId or
    ''' LoggedInCompanyId.
    ''' </summary>
    Private intComID As Integer
    Private intGrpCoID As Integer
    Private strCriteria As String
    Private clsPayment As New clsBLPayment
    Private strDraccount, strCraccount As String
    Private dtTransaction As DataTable
    Private strmessage, strAccountHead, strDrInv, strDrBank As String
    ''' <summary>
    ''' Chooses the path fnSaveDecrease takes. False posts plain credit rows and sends RefTransNo.
    ''' True posts rows built by prcCreateDaybookDTForCapgain and sends the gain/loss table.
    ''' </summary>
    Private blnCapgin As Boolean
    Private clsCapgin As New clsBLDaybookCapGain
    Private strGainLossAccount As String
    ''' <summary>
    ''' FnSaveIncreaseDecrease reads this on each child entry. Only Increase and Decrease lead to a
    ''' save.
    ''' </summary>
    Private enmTransType As TransType
    ''' <summary>
    ''' Sent as Shh_IB by the purchase, RA and decrease saves. fnSaveApplication sends the fixed
    ''' value "I" instead.
    ''' </summary>
    Private strIB As String
    Private dblCurrencySales, dblCurrencyPurchase, dblCommoditySales, dblCommodityPurchase, dblFOSales, dblFOPurchase As Double
    Private strcurrenctySpecAccount, strCommoditySpecAccount, strFoSpecAccount As String
    ''' <summary>
    ''' blnaddoninv is sent as AddonInv by the application, purchase, RA and decrease saves. The
    ''' three "All" flags and EquityMaster are used only by fnGetBrokerHolding.
    ''' </summary>
    Private blnAllPerson, blnAllBroker, blnEquityMaster, blnaddoninv As Boolean

    ''' <summary>
    ''' FnSaveIncreaseDecrease compares the upper-case names of these values, not their numbers.
    ''' Renaming a member changes which entries it saves, while renumbering changes nothing there.
    ''' </summary>
    Enum TransType As Integer
        Application = 0
        Ra = 1
        Increase = 2
        Decrease = 3
        IncreaseDecrease = 4
    End Enum

    ''' <summary>
    ''' Builds the empty payment table first, so PaymentTable has its columns before the caller adds
    ''' rows. The prcCreateDaybook methods read Ac_Name, Amount, Narration, Paid_To and Capgain from
    ''' that table.
    ''' </summary>
    Public Sub New()
        Call InitPaymentDT()
    End Sub

    Public Property ALlotmentType() As clsDataLayer.AllotmentType
        Get
            Return aType
        End Get
        Set(ByVal value As clsDataLayer.AllotmentType)
            aType = value
        End Set
    End Property
    Public Property IgnoreDP() As Boolean
        Get
            Return blnIgnoreDP
        End Get
        Set(ByVal value As Boolean)
            blnIgnoreDP = value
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
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    Public Property UserID() As String
        Get
            Return struserid
        End Get
        Set(ByVal value As String)
            struserid = value
        End Set
    End Property
    Public Property GrpCompanyId() As Integer
        Get
            Return intGrpCompanyId
        End Get
        Set(ByVal value As Integer)
            intGrpCompanyId = value
        End Set
    End Property
    Public Property ID() As Integer
        Get
            Return intId
        End Get
        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property
    Public Property IsOp() As Boolean
        Get
            Return blnIsOp
        End Get
        Set(ByVal value As Boolean)
            blnIsOp = value
        End Set
    End Property
    ''' <summary>
    ''' Identifies the entry that lookups, edit checks and deletes work on. A successful save
    ''' overwrites it with the entry number the data layer returns, and fnSaveSharebill overwrites
    ''' it whatever the result.
    ''' </summary>
    Public Property TRHTransNo() As String
        Get
            Return strTRHTransNo
        End Get
        Set(ByVal value As String)
            strTRHTransNo = value
        End Set
    End Property
    Public Property ScriptName() As String
        Get
            Return strScriptName
        End Get
        Set(ByVal value As String)
            strScriptName = value
        End Set
    End Property
    Public Property OppScriptName() As String
        Get
            Return strOppScriptName
        End Get
        Set(ByVal value As String)
            strOppScriptName = value
        End Set
    End Property
    Public Property OfferType() As String
        Get
            Return strOfferType
        End Get
        Set(ByVal value As String)
            strOfferType = value
        End Set
    End Property
    Public Property Trans() As Date
        Get
            Return dtTrans
        End Get
        Set(ByVal value As Date)
            dtTrans = value
        End Set
    End Property
    Public Property Deal() As Date
        Get
            Return dtDeal
        End Get
        Set(ByVal value As Date)
            dtDeal = value
        End Set
    End Property
    Public Property IssueType() As String
        Get
            Return strIssueType
        End Get
        Set(ByVal value As String)
            strIssueType = value
        End Set
    End Property
    Public Property PS() As String
        Get
            Return strPS
        End Get
        Set(ByVal value As String)
            strPS = value
        End Set
    End Property
    Public Property Qty() As Double
        Get
            Return dblQty
        End Get
        Set(ByVal value As Double)
            dblQty = value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(ByVal value As String)
            strRemarks = value
        End Set
    End Property
    Public Property Rate() As Double
        Get
            Return dblRate
        End Get
        Set(ByVal value As Double)
            dblRate = value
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
    Public Property ApplicationAmount() As Double
        Get
            Return dblApplicationAmount
        End Get
        Set(ByVal value As Double)
            dblApplicationAmount = value
        End Set
    End Property
    Public Property RefundQty() As Integer
        Get
            Return intRefundQty
        End Get
        Set(ByVal value As Integer)
            intRefundQty = value
        End Set
    End Property
    Public Property RefundAmt() As Double
        Get
            Return dblRefundAmt
        End Get
        Set(ByVal value As Double)
            dblRefundAmt = value
        End Set
    End Property
    Public Property Allotted() As Boolean
        Get
            Return blnAllotted
        End Get
        Set(ByVal value As Boolean)
            blnAllotted = value
        End Set
    End Property
    Public Property RePurchaseDt() As Date
        Get
            Return dtRePurchaseDt
        End Get
        Set(ByVal value As Date)
            dtRePurchaseDt = value
        End Set
    End Property
    Public Property MaturityDt() As Date
        Get
            Return dtMaturityDt
        End Get
        Set(ByVal value As Date)
            dtMaturityDt = value
        End Set
    End Property
    Public Property RefTransNo() As String
        Get
            Return strRefTransNo
        End Get
        Set(ByVal value As String)
            strRefTransNo = value
        End Set
    End Property
    Public Property SettNo() As String
        Get
            Return strSettNo
        End Get
        Set(ByVal value As String)
            strSettNo = value
        End Set
    End Property
    Public Property BrokerName() As String
        Get
            Return strBrokerName
        End Get
        Set(ByVal value As String)
            strBrokerName = value
        End Set
    End Property
    Public Property LyingWith() As String
        Get
            Return strLyingWith
        End Get
        Set(ByVal value As String)
            strLyingWith = value
        End Set
    End Property
    Public Property PledgedWith() As String
        Get
            Return strPledgedWith
        End Get
        Set(ByVal value As String)
            strPledgedWith = value
        End Set
    End Property
    Public Property BillNo() As String
        Get
            Return strBillNo
        End Get
        Set(ByVal value As String)
            strBillNo = value
        End Set
    End Property
    Public Property DPName() As String
        Get
            Return strDPName
        End Get
        Set(ByVal value As String)
            strDPName = value
        End Set
    End Property
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal value As Integer)
            intComID = value
        End Set
    End Property
    Public Property GroupCompanyID() As Integer
        Get
            Return intGrpCoID
        End Get
        Set(ByVal value As Integer)
            intGrpCoID = value
        End Set
    End Property
    ''' <summary>
    ''' Passed as Criteria to the listing queries for applications, purchases, RA, decreases and
    ''' increase/decrease entries.
    ''' </summary>
    Public Property criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
    ''' <summary>
    ''' Supplies the cheque, document, form type, narration and account fields that every save
    ''' copies onto the data layer. DocumentID from this object also identifies the document in the
    ''' delete and edit-check calls.
    ''' </summary>
    Public Property Payment() As clsBLPayment
        Get
            Return clsPayment
        End Get
        Set(ByVal value As clsBLPayment)
            clsPayment = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as drAccount only by the application and purchase listings.
    ''' </summary>
    Public Property drAccount() As String
        Get
            Return strDraccount
        End Get
        Set(ByVal value As String)
            strDraccount = value
        End Set
    End Property
    Public Property crAccount() As String
        Get
            Return strCraccount
        End Get
        Set(ByVal value As String)
            strCraccount = value
        End Set
    End Property
    ''' <summary>
    ''' Initd replaces this table at the start of each prcCreateDaybook call. A table read from here
    ''' before a save is therefore a different object from the one the save sends.
    ''' </summary>
    Public Property TranasactionDt() As DataTable
        Get
            Return dtTransaction
        End Get
        Set(ByVal value As DataTable)
            dtTransaction = value
        End Set
    End Property
    ''' <summary>
    ''' Set by the saves, the deletes and fncanEditDecrease. When the data layer gives no text after
    ''' a failed save, it reads "transaction failed.".
    ''' </summary>
    Public Property Message() As String
        Get
            Return strmessage
        End Get
        Set(ByVal value As String)
            strmessage = value
        End Set
    End Property
    Public Property AccountHead() As String
        Get
            Return strAccountHead
        End Get
        Set(ByVal value As String)
            strAccountHead = value
        End Set
    End Property
    Public Property DrInv() As String
        Get
            Return strDrInv
        End Get
        Set(ByVal value As String)
            strDrInv = value
        End Set
    End Property
    Public Property DrBank() As String
        Get
            Return strDrBank
        End Get
        Set(ByVal value As String)
            strDrBank = value
        End Set
    End Property
    Public Property Capgain() As Boolean
        Get
            Return blnCapgin
        End Get
        Set(ByVal value As Boolean)
            blnCapgin = value
        End Set
    End Property
    Public Property CapginTable() As DataTable
        Get
            Return dtCapgain
        End Get
        Set(ByVal value As DataTable)
            dtCapgain = value
        End Set
    End Property
    Public Property clsCapgain() As clsBLDaybookCapGain
        Get
            Return clsCapgin
        End Get
        Set(ByVal value As clsBLDaybookCapGain)
            clsCapgin = value
        End Set
    End Property
    Public Property GainLossAccount() As String
        Get
            Return strGainLossAccount
        End Get
        Set(ByVal value As String)
            strGainLossAccount = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this replaces the table built by the constructor. The replacement needs the columns
    ''' Ac_Name, Amount, Narration and Paid_To, plus a Boolean Capgain column when the capital gain
    ''' path of fnSaveDecrease is used.
    ''' </summary>
    Public Property PaymentTable() As DataTable
        Get
            Return dtPayment
        End Get
        Set(ByVal value As DataTable)
            dtPayment = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as Shh_dtEdittransNO by the RA, decrease and share bill saves.
    ''' </summary>
    Public Property EditTable() As DataTable
        Get
            Return dtEditTable
        End Get
        Set(ByVal value As DataTable)
            dtEditTable = value
        End Set
    End Property
    ''' <summary>
    ''' Used on the child entries of IncreaseDecreaseEntries. It decides whether
    ''' FnSaveIncreaseDecrease calls fnSavePurchase, calls fnSaveDecrease or skips the entry.
    ''' </summary>
    Public Property TransactionType() As TransType
        Get
            Return enmTransType
        End Get
        Set(ByVal value As TransType)
            enmTransType = value
        End Set
    End Property
    Public Property IB() As String
        Get
            Return strIB
        End Get
        Set(ByVal value As String)
            strIB = value
        End Set
    End Property
    Public Property CurrencySales() As Double
        Get
            Return dblCurrencySales
        End Get
        Set(ByVal value As Double)
            dblCurrencySales = value
        End Set
    End Property
    Public Property CurrencyPurchase() As Double
        Get
            Return dblCurrencyPurchase
        End Get
        Set(ByVal value As Double)
            dblCurrencyPurchase = value
        End Set
    End Property
    Public Property CommoditySales() As Double
        Get
            Return dblCommoditySales
        End Get
        Set(ByVal value As Double)
            dblCommoditySales = value
        End Set
    End Property
    Public Property CommodityPurchase() As Double
        Get
            Return dblCommodityPurchase
        End Get
        Set(ByVal value As Double)
            dblCommodityPurchase = value
        End Set
    End Property
    Public Property FOSales() As Double
        Get
            Return dblFOSales
        End Get
        Set(ByVal value As Double)
            dblFOSales = value
        End Set
    End Property
    Public Property FOPurchase() As Double
        Get
            Return dblFOPurchase
        End Get
        Set(ByVal value As Double)
            dblFOPurchase = value
        End Set
    End Property
    Public Property CurrencySpecAccount() As String
        Get
            Return strcurrenctySpecAccount
        End Get
        Set(ByVal value As String)
            strcurrenctySpecAccount = value
        End Set
    End Property
    Public Property CommoditySpecAccount() As String
        Get
            Return strCommoditySpecAccount
        End Get
        Set(ByVal value As String)
            strCommoditySpecAccount = value
        End Set
    End Property
    Public Property FoSpecAccount() As String
        Get
            Return strFoSpecAccount
        End Get
        Set(ByVal value As String)
            strFoSpecAccount = value
        End Set
    End Property
    Public Property AllPerson() As Boolean
        Get
            Return blnAllPerson
        End Get
        Set(ByVal value As Boolean)
            blnAllPerson = value
        End Set
    End Property
    Public Property AllBroker() As Boolean
        Get
            Return blnAllBroker
        End Get
        Set(ByVal value As Boolean)
            blnAllBroker = value
        End Set
    End Property
    Public Property EquityMaster() As Boolean
        Get
            Return blnEquityMaster
        End Get
        Set(ByVal value As Boolean)
            blnEquityMaster = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds TranasactionDt with one debit row for each payment row, copying the account,
    ''' amount, narration and payee. dbid is 0 and cc_Name is blank, while DB_Prevdrcr, db_transamt,
    ''' topgroup and "previous entry" stay DBNull. fnSaveRA is the save that posts this debit form.
    ''' An empty payment table gives an entry table with no rows.
    ''' </summary>
    Public Sub prcCreateDaybookDTD()
        Call Initd()
        For intcounter As Integer = 0 To dtPayment.Rows.Count - 1
            Dim dr As DataRow
            dr = PaymentTable.Rows(intcounter)
            Dim drNew As DataRow
            drNew = dtTransaction.NewRow
            drNew("dbid") = 0
            drNew("account") = dr("Ac_Name")
            drNew("DR_CR") = "D"
            drNew("amount") = dr("Amount")
            drNew("narration") = dr("Narration")
            drNew("cc_Name") = ""
            drNew("DB_LedgerName") = dr("Paid_To")
            dtTransaction.Rows.Add(drNew)
            dr = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Same as prcCreateDaybookDTD but every row is a credit. For example, payment rows of 1000 and
    ''' 250 give two C rows of 1000 and 250. The application save, the purchase save and the
    ''' decrease save without capital gain use this form.
    ''' </summary>
    Public Sub prcCreateDaybookDTC()
        Call Initd()
        For intcounter As Integer = 0 To dtPayment.Rows.Count - 1
            Dim dr As DataRow
            dr = PaymentTable.Rows(intcounter)
            Dim drNew As DataRow
            drNew = dtTransaction.NewRow
            drNew("dbid") = 0
            drNew("account") = dr("Ac_Name")
            drNew("DR_CR") = "C"
            drNew("amount") = dr("Amount")
            drNew("narration") = dr("Narration")
            drNew("cc_Name") = ""
            drNew("DB_LedgerName") = dr("Paid_To")
            dtTransaction.Rows.Add(drNew)
            dr = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Builds the entry rows for a decrease with capital gain. Only a row whose Capgain is True can
    ''' become a debit, and its sign decides the side. For example, Capgain True with Amount 400
    ''' gives D 400, Capgain True with Amount -400 gives C 400, and Capgain False with Amount -400
    ''' gives C -400, since only the Capgain True branch flips the sign.
    ''' </summary>
    Public Sub prcCreateDaybookDTForCapgain()
        Call Initd()
        Dim dblAmount As Double = 0
        For intcounter As Integer = 0 To dtPayment.Rows.Count - 1
            Dim dr As DataRow
            dr = PaymentTable.Rows(intcounter)
            Dim drNew As DataRow
            drNew = dtTransaction.NewRow
            drNew("dbid") = 0
            drNew("account") = dr("Ac_Name")
            ' CDbl of a DBNull value throws, so every payment row reaching this line needs a
            ' numeric Amount.
            dblAmount = CDbl(dr("Amount"))
            ' A row whose Capgain is False or DBNull is a credit.
            If Not IsDBNull(dr("Capgain")) Then
                If dr("Capgain") = True Then
                    If dblAmount < 0 Then
                        drNew("DR_CR") = "C"
                        dblAmount = dblAmount * (-1)
                        ' Writes the positive amount back into PaymentTable, so a second call on
                        ' the same table turns those rows into debits. fnSaveDecrease puts the
                        ' given amounts back when its save fails.
                        dr("Amount") = dblAmount
                    Else
                        drNew("DR_CR") = "D"
                    End If
                Else
                    drNew("DR_CR") = "C"
                End If
            Else
                drNew("DR_CR") = "C"
            End If


            ' Writes the sign-corrected value. A negative amount turns positive only on the
            ' Capgain True branch, and any other row keeps its sign as given.
            drNew("amount") = dblAmount
            drNew("narration") = dr("Narration")
            drNew("cc_Name") = ""
            drNew("DB_LedgerName") = dr("Paid_To")
            dtTransaction.Rows.Add(drNew)
            dr = Nothing
        Next
    End Sub
    ''' <summary>
    ''' Each lookup in this group builds a new data layer from DBName and passes CompanyID. Both
    ''' properties must be set before the call, and the table the data layer returns comes back
    ''' unchanged.
    ''' </summary>
    Public Function fngetAccounts(ByVal isInvestMesnt As Boolean) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Return clsDL.fngetAccounts(isInvestMesnt)
    End Function
    Public Function fnGetAccountHead(ByVal offerType As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Return clsDL.FnGetAccountHead(offerType)
    End Function
    Public Function fngetAccountList() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Return clsDL.fngetAccountList()
    End Function
    Public Function fngetAccountsByAccountType(ByVal strAccountType As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Return clsDL.fngetAccountsByAccountType(strAccountType)
    End Function
    Public Function fngetScript(ByVal offerType As String, ByVal TransNo As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID

        Return clsDL.fngetScript(offerType, TransNo)
    End Function
    Public Function fngetAutoCompletDT() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Return clsDL.fngetAutoCompletDT()
    End Function
    ''' <summary>
    ''' Returns Nothing rather than an empty table when the remarks query finds no rows, so callers
    ''' must test for Nothing. The data layer's DataSet must contain at least one table for
    ''' Tables(0) to succeed.
    ''' </summary>
    Public Function fngetAutoCompletDTforRemarks() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Dim dt As DataTable = clsDL.fngetAutoCompletDTforRemarks().Tables(0)
        If dt.Rows.Count = 0 Then
            Return Nothing
        Else
            Return dt
        End If

    End Function

    Public Function fnAccountExists(ByVal strName As String) As String
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Return clsDL.fnAccountExists(strName)
    End Function
    ''' <summary>
    ''' Defines the entry-table columns the data layer receives as EntryTable and assigns a new
    ''' table each time. The prcCreateDaybook methods call this first, so rows from an earlier call
    ''' never carry into the next save.
    ''' </summary>
    Public Sub Initd()
        dtTransaction = New DataTable
        dtTransaction.Columns.Add("dbid", GetType(Integer))
        dtTransaction.Columns.Add("account", GetType(String))
        dtTransaction.Columns.Add("DR_CR", GetType(String))
        dtTransaction.Columns.Add("DB_Prevdrcr", GetType(String))
        dtTransaction.Columns.Add("amount", GetType(Double))
        dtTransaction.Columns.Add("db_transamt", GetType(Double))
        dtTransaction.Columns.Add("cc_Name", GetType(String))
        dtTransaction.Columns.Add("narration", GetType(String))
        dtTransaction.Columns.Add("topgroup", GetType(String))
        dtTransaction.Columns.Add("previous entry", GetType(String))
        dtTransaction.Columns.Add("DB_LedgerName", GetType(String))
    End Sub
    ''' <summary>
    ''' The DP and broker lists are fetched without a company id, unlike the other lookups.
    ''' </summary>
    Public Function fngetDp() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        Return clsDL.fngetDP()
    End Function
    Public Function fngetBroker() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        Return clsDL.fngetBroker()
    End Function
    ''' <summary>
    ''' The date columns of the payment table are strings, not Dates. Capgain is a Boolean that may
    ''' stay DBNull, which prcCreateDaybookDTForCapgain treats as a credit.
    ''' </summary>
    Private Sub InitPaymentDT()
        dtPayment = New DataTable
        dtPayment.Columns.Add("TransDate", GetType(String))
        dtPayment.Columns.Add("TransNo", GetType(String))
        dtPayment.Columns.Add("DocId", GetType(Integer))
        dtPayment.Columns.Add("ChequeNo", GetType(String))
        dtPayment.Columns.Add("ChequeDate", GetType(String))
        dtPayment.Columns.Add("ChequeClearingDate", GetType(String))
        dtPayment.Columns.Add("Paid_To", GetType(String))
        dtPayment.Columns.Add("blnMemo", GetType(Boolean))
        dtPayment.Columns.Add("AuditRemark", GetType(String))
        dtPayment.Columns.Add("Lock_Status", GetType(Boolean))
        dtPayment.Columns.Add("Narration", GetType(String))
        dtPayment.Columns.Add("Ac_Name", GetType(String))
        dtPayment.Columns.Add("Amount", GetType(Double))
        dtPayment.Columns.Add("BankName", GetType(String))
        dtPayment.Columns.Add("PLACE", GetType(String))
        dtPayment.Columns.Add("MainCC", GetType(String))
        dtPayment.Columns.Add("OrgParty", GetType(String))
        dtPayment.Columns.Add("GrpTransID", GetType(String))
        dtPayment.Columns.Add("Capgain", GetType(Boolean))
        dtPayment.Columns.Add("AC_Paid_To", GetType(String))
    End Sub
    ''' <summary>
    ''' Uses the current data-layer instance instead of a new one and sets LoggedCompanyId and
    ''' DBName on it. Any exception is swallowed and Nothing is returned, so Nothing here means the
    ''' fetch failed.
    ''' </summary>
    Public Function fnGetDataSourceForAcwithGroup() As DataSet
        Dim dsAc As New DataSet()
        Try
            With clsDL
                .LoggedCompanyId = intComID
                .DBName = strdbname
                dsAc = .fnGetDataSourceForAcwithGroup()
            End With
        Catch ex As Exception
            dsAc = Nothing
        End Try
        Return dsAc
    End Function
    ''' <summary>
    ''' Identifies the entry by TransNo (strTransNo), not TRHTransNo. strType is passed ByRef
    ''' straight to the data layer, so that call may change the caller's variable.
    ''' </summary>
    Public Function fnIsSysEntry(ByRef strType As String) As Boolean
        clsDL = New clsDataLayer
        With clsDL
            .TransNo = strTransNo
            .LoggedCompanyId = intComID
            .DBName = strdbname
            Return .fnIsSysEntryForInv(strType)
        End With
    End Function
    ''' <summary>
    ''' The date range goes as arguments. ScriptName, criteria and drAccount narrow the list on the
    ''' data-layer side.
    ''' </summary>
    Public Function fnGetApplications(ByVal dtstart As Date, ByVal dtEnd As Date) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_ScriptName = strScriptName
        clsDL.Criteria = strCriteria
        clsDL.drAccount = strDraccount
        Return clsDL.fnGetApplications(dtstart, dtEnd)
    End Function
    ''' <summary>
    ''' Posts an application under the caller's SqlTransaction. Shh_IB is fixed to "I". Refund
    ''' quantity and amount are -1, allotment is False, repurchase and maturity use the default
    ''' date, and the broker, holding and bill fields are blank. The payment rows become credits. On
    ''' success TRHTransNo becomes the entry number the data layer assigned, and Message reports it.
    ''' </summary>
    Public Function fnSaveApplication(ByVal Tanas As SqlTransaction) As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .UserId = struserid
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCompanyId
            .Shh_IsOp = False
            .Shh_TRHTransNo = strTRHTransNo
            .Shh_ScriptName = strScriptName
            .Shh_OppScriptName = strOppScriptName
            .Shh_OfferType = strOfferType
            .Shh_Trans = dtTrans
            .Shh_Deal = dtDeal
            .Shh_IssueType = strIssueType
            .Shh_PS = strPS
            .Shh_Qty = dblQty
            .Shh_Remarks = strRemarks
            .Shh_Rate = dblRate
            .Shh_Amount = dblAmount
            ' -1 is sent for refund quantity and amount, not 0, for a fresh application.
            .Shh_RefundQty = -1
            .Shh_RefundAmt = -1
            .Shh_Allotted = False
            .Shh_RePurchaseDt = nulldate
            .Shh_MaturityDt = nulldate
            .Shh_RefTransNo = ""
            .Shh_SettNo = ""
            .Shh_BrokerName = ""
            .Shh_LyingWith = ""
            .Shh_PledgedWith = ""
            .Shh_BillNo = ""
            .Shh_DPName = ""
            .Shh_AccountHead = strAccountHead
            .TransNo = strTRHTransNo
            ' Copies the cheque, document and narration details from Payment, so Payment must be
            ' filled before saving.
            .FormType = clsPayment.FormType
            .Doc_ID = clsPayment.DocumentID
            .TransactionDate = dtTrans
            .ChequeNo = clsPayment.ChequeNo
            .ChequeDate = clsPayment.ChequeDate
            .ChequeClearingDate = ""
            .Paid_To = clsPayment.Paid_To
            .IsMemo = False
            .AuditRemark = clsPayment.AuditRemark
            .Lock_Status = clsPayment.Lock_Status
            .EditedParty = clsPayment.EditedParty
            .DR_CR = clsPayment.DR_CR
            .PrevDR_CR = clsPayment.PrevDR_CR
            .Amount = dblAmount
            .Narration = clsPayment.Narration
            .Ac_Name = clsPayment.Ac_Name
            ' Builds the credit rows at this point. EntryTable is assigned two lines below and
            ' takes the table built here, so this call must stay before that assignment.
            Call prcCreateDaybookDTC()
            .Shh_PaymentDT = dtPayment
            .EntryTable = dtTransaction
            .ChequeNo = clsPayment.ChequeNo
            .Bank = clsPayment.BankName
            .Place = clsPayment.Place
            .MainCC = clsPayment.MainCC
            .OrgParty = clsPayment.OrgParty
            .Cheque = clsPayment.Cheque
            .IsSystemEntry = True
            .DBName = strdbname
            .AddonInv = blnaddoninv
            .Shh_IB = "I"
            ' The transaction comes from the caller and is neither committed nor rolled back here.
            ' Whoever passed it decides the outcome, as FnSaveIncreaseDecrease does for its child
            ' entries.
            If .fnSaveInvestmentTransaction(Tanas) = True Then
                ' Reads the entry number from the data layer's TransNo after the save, because the
                ' number sent in before the save can differ from the one stored.
                strTRHTransNo = .TransNo
                strmessage = "Changes are saved successfully under Entry No." & strTRHTransNo
                Return True
            Else
                ' An empty data-layer message becomes the generic text, so Message is never empty
                ' after a failed save.
                If .Message = "" Then
                    strmessage = "transaction failed."
                    Return False
                Else
                    strmessage = .Message
                    Return False
                End If
            End If
        End With
    End Function
    ''' <summary>
    ''' Fetches the fields the criteria builder offers, from a named view. The method reads
    ''' Tables(0), so the data layer must return at least one table.
    ''' </summary>
    Public Function fnGetFieldsForApplication() As DataTable
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .View = "VwApplicationCriteria"
            .DBName = strdbname
            ds = .fnGetFieldsForCriteriaBuilder
        End With
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Message is copied from the data layer whether or not the delete succeeded. It can therefore
    ''' explain a refusal as well as confirm a success.
    ''' </summary>
    Public Function fnDeleteApplication() As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Shh_TRHTransNo = strTRHTransNo
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            .DBName = strdbname
            Dim blnstatus As Boolean = .fnDeleteApplication
            strmessage = .Message
            Return blnstatus
        End With
    End Function
    ''' <summary>
    ''' The entry is identified by TRHTransNo together with Payment's DocumentID, so both must
    ''' describe the same entry.
    ''' </summary>
    Public Function fncanEditApplication() As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            Return .fncanEditApplication
        End With
    End Function
    Public Function fnGetApplication() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strTRHTransNo
        Return clsDL.fnGetApplication()

    End Function
    Public Function fnGetPurchase(ByVal dtstart As Date, ByVal dtEnd As Date) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_ScriptName = strScriptName
        clsDL.Criteria = strCriteria
        clsDL.drAccount = strDraccount
        Return clsDL.fnGetPurchase(dtstart, dtEnd)
    End Function
    Public Function fnDeletePurchase() As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            Dim blnstatus As Boolean = .fnDeletePurchase()
            strmessage = .Message
            Return blnstatus
        End With
    End Function
    ''' <summary>
    ''' strDecreaseID is passed ByRef to the data layer, which may fill it for the caller alongside
    ''' the Boolean result.
    ''' </summary>
    Public Function fncanEditPurchase(ByRef strDecreaseID As String) As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            Return .fncanEditPurchase(strDecreaseID)
        End With
    End Function
    Public Function fnGetFieldsForPurchase() As DataTable
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .View = "VwPurchaseCriteria"
            .DBName = strdbname
            ds = .fnGetFieldsForCriteriaBuilder
        End With
        Return ds.Tables(0)
    End Function
    Public Function fnGetPurchase() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strTRHTransNo
        Return clsDL.fnGetPurchase()

    End Function
    ''' <summary>
    ''' Sends both TRHTransNo and the Trans date, so the answer depends on the date set on this
    ''' instance as well as the entry number.
    ''' </summary>
    Public Function fnHasDecreseEntry() As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strTRHTransNo
        clsDL.Shh_Trans = Trans
        Return clsDL.fnHasDecreseEntry()
    End Function
    ''' <summary>
    ''' Linear scan of escID that returns True on the first exact match and False after checking
    ''' every element.
    ''' </summary>
    Public Function fnhasID(ByVal id As String) As Boolean
        For intCounter As Integer = 0 To escID.Length - 1
            If id = escID(intCounter) Then Return True
        Next
        Return False
    End Function
#Region "Allotment"

    Public Property AddonInv() As Boolean
        Get
            Return blnaddoninv
        End Get
        Set(ByVal value As Boolean)
            blnaddoninv = value
        End Set
    End Property
    ''' <summary>
    ''' Posts a purchase the same way as fnSaveApplication, with these differences: maturity date,
    ''' reference, settlement, broker, holding, bill and DP come from properties, and Shh_IB comes
    ''' from IB. The cheque clearing date is the current time. The payment rows become credits, and
    ''' Shh_PaymentDT is assigned after EntryTable here. On success TRHTransNo becomes the assigned
    ''' entry number.
    ''' </summary>
    Public Function fnSavePurchase(ByVal Trans As SqlTransaction) As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .UserId = struserid
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCompanyId
            .Shh_IsOp = False
            .Shh_TRHTransNo = strTRHTransNo
            .Shh_ScriptName = strScriptName
            .Shh_OppScriptName = strOppScriptName
            .Shh_OfferType = strOfferType
            .Shh_Trans = dtTrans
            .Shh_Deal = dtDeal
            .Shh_IssueType = strIssueType
            .Shh_PS = strPS
            .Shh_Qty = dblQty
            .Shh_Remarks = strRemarks
            .Shh_Rate = dblRate
            .Shh_Amount = dblAmount
            .Shh_RefundQty = -1
            .Shh_RefundAmt = -1
            .Shh_Allotted = False
            .Shh_RePurchaseDt = nulldate
            .Shh_MaturityDt = dtMaturityDt
            .Shh_RefTransNo = strRefTransNo
            .Shh_SettNo = strSettNo
            .Shh_BrokerName = strBrokerName
            .Shh_LyingWith = strLyingWith
            .Shh_PledgedWith = strPledgedWith
            .Shh_BillNo = strBillNo
            .Shh_DPName = strDPName
            .Shh_AccountHead = strAccountHead
            .TransNo = strTRHTransNo
            .FormType = clsPayment.FormType
            .Doc_ID = clsPayment.DocumentID
            .TransactionDate = dtTrans
            .ChequeNo = clsPayment.ChequeNo
            .ChequeDate = clsPayment.ChequeDate
            ' The purchase save sends the current time as the cheque clearing date, while the
            ' other saves send an empty string.
            .ChequeClearingDate = Now()
            .Paid_To = clsPayment.Paid_To
            .IsMemo = False
            .AuditRemark = clsPayment.AuditRemark
            .Lock_Status = clsPayment.Lock_Status
            .EditedParty = clsPayment.EditedParty
            .DR_CR = clsPayment.DR_CR
            .PrevDR_CR = clsPayment.PrevDR_CR
            .Amount = dblAmount
            .Narration = clsPayment.Narration
            .Ac_Name = clsPayment.Ac_Name
            Call prcCreateDaybookDTC()
            .EntryTable = dtTransaction
            .ChequeNo = clsPayment.ChequeNo
            .Bank = clsPayment.BankName
            .Place = clsPayment.Place
            .MainCC = clsPayment.MainCC
            .OrgParty = clsPayment.OrgParty
            .Cheque = clsPayment.Cheque
            .IsSystemEntry = True
            .DBName = strdbname
            .Shh_PaymentDT = dtPayment
            .AddonInv = blnaddoninv
            .Shh_IB = strIB
            If .fnSaveInvestmentTransaction(Trans) = True Then
                strTRHTransNo = .TransNo
                strmessage = "Changes are saved successfully under Entry No." & strTRHTransNo
                Return True
            Else
                If .Message = "" Then
                    strmessage = "transaction failed."
                    Return False
                Else
                    strmessage = .Message
                    Return False
                End If
            End If
        End With
    End Function
    ''' <summary>
    ''' Uses the LoggedInCompanyId property of the data layer and passes ScriptName. The strIB
    ''' parameter hides the IB field, so the caller's argument decides the value sent, not the
    ''' property.
    ''' </summary>
    Public Function fngetLot(ByVal startdate As Date, ByVal enddate As Date, ByVal refid As String, ByVal dpName As String, ByVal strIB As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.LoggedInCompanyId = intComID
        Return clsDL.fngetLot(startdate, enddate, strScriptName, refid, dpName, strIB)
    End Function
    ''' <summary>
    ''' Same inputs as fngetLot, but calls the increase variant of the lot query.
    ''' </summary>
    Public Function fngetLotForIncrease(ByVal startdate As Date, ByVal enddate As Date, ByVal refid As String, ByVal strDpName As String, ByVal strIB As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.LoggedInCompanyId = intComID
        Return clsDL.fngetLotIncrease(startdate, enddate, strScriptName, refid, strDpName, strIB)
    End Function
#End Region
#Region "RA"
    ''' <summary>
    ''' Lists RA entries in the date range. Besides script and criteria, it is narrowed by
    ''' AccountHead.
    ''' </summary>
    Public Function fnGetRA(ByVal dtstart As Date, ByVal dtEnd As Date) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_ScriptName = strScriptName
        clsDL.Shh_AccountHead = strAccountHead
        clsDL.Criteria = strCriteria
        Return clsDL.fnGetRA(dtstart, dtEnd)
    End Function
    Public Function fnDeleteRA() As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            Dim blnstatus As Boolean = .fnDeleteRA
            strmessage = .Message
            Return blnstatus
        End With
    End Function
    ''' <summary>
    ''' IsIncrease is passed ByRef, so the data layer may report through it in addition to returning
    ''' whether editing is allowed.
    ''' </summary>
    Public Function fncanEditRA(ByRef IsIncrease As Boolean) As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID

            Return .fncanEditRA(IsIncrease)
        End With
    End Function
    Public Function fnGetFieldsForRA() As DataTable
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .View = "VwRACriteria"
            .DBName = strdbname
            ds = .fnGetFieldsForCriteriaBuilder
        End With
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Overload that fetches one RA entry by TRHTransNo and returns the whole DataSet.
    ''' </summary>
    Public Function fnGetRA() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strTRHTransNo
        Return clsDL.fnGetRA
    End Function
    ''' <summary>
    ''' Passes the transaction date, strEscTransID and ScriptName through to the data layer's lot
    ''' query for RA.
    ''' </summary>
    Public Function fnGetLotforRA(ByVal transactionDate As Date, ByVal strEscTransID As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_ScriptName = strScriptName
        Return clsDL.fnGetLotsForRA(transactionDate, strEscTransID)
    End Function
    ''' <summary>
    ''' Sends RefTransNo, not TRHTransNo, as the entry number, so the lots come from the referenced
    ''' transaction.
    ''' </summary>
    Public Function fnGetLotsForRAByTransaction() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strRefTransNo
        Return clsDL.fnGetLotsForRAByTransaction()
    End Function
    Public Function fngetAccountsBelogsTOCB() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        Return clsDL.fngetASccountsBelogsTOCB
    End Function
    Public Function fnGetAccountsForRA() As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strTRHTransNo
        Return clsDL.fnGetAccountsForRA()

    End Function
    ''' <summary>
    ''' Posts an RA entry. Unlike the application and purchase saves, refund quantity, refund amount
    ''' and allotment come from properties. Broker name and bill number are sent blank, and the edit
    ''' table is passed. The payment rows become debits through prcCreateDaybookDTD. On success
    ''' TRHTransNo becomes the assigned entry number.
    ''' </summary>
    Public Function fnSaveRA(ByVal Trans As SqlTransaction) As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)

        With clsDL
            .UserId = struserid
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCompanyId
            .Shh_IsOp = False
            .Shh_TRHTransNo = strTRHTransNo
            .Shh_ScriptName = strScriptName
            .Shh_OppScriptName = strOppScriptName
            .Shh_OfferType = strOfferType
            .Shh_Trans = dtTrans
            .Shh_Deal = dtDeal
            .Shh_IssueType = strIssueType
            .Shh_PS = strPS
            .Shh_Qty = dblQty
            .Shh_Remarks = strRemarks
            .Shh_Rate = dblRate
            .Shh_Amount = dblAmount
            .Shh_RefundQty = intRefundQty
            .Shh_RefundAmt = dblRefundAmt
            .Shh_Allotted = blnAllotted
            .Shh_RePurchaseDt = nulldate
            .Shh_MaturityDt = dtMaturityDt
            .Shh_RefTransNo = strRefTransNo
            .Shh_SettNo = strSettNo
            .Shh_BrokerName = ""
            .Shh_LyingWith = strLyingWith
            .Shh_PledgedWith = strPledgedWith
            .Shh_BillNo = ""
            .Shh_DPName = strDPName
            .Shh_AccountHead = strAccountHead
            .TransNo = strTRHTransNo
            .FormType = clsPayment.FormType
            .Doc_ID = clsPayment.DocumentID
            .TransactionDate = dtTrans
            .ChequeNo = clsPayment.ChequeNo
            .ChequeDate = clsPayment.ChequeDate
            .ChequeClearingDate = ""
            .Paid_To = clsPayment.Paid_To
            .IsMemo = False
            .AuditRemark = clsPayment.AuditRemark
            .Lock_Status = clsPayment.Lock_Status
            .EditedParty = clsPayment.EditedParty
            .DR_CR = clsPayment.DR_CR
            .PrevDR_CR = clsPayment.PrevDR_CR
            .Amount = dblAmount
            .Narration = clsPayment.Narration
            .Ac_Name = clsPayment.Ac_Name
            ' Debit rows are built here, just before EntryTable takes them. This is the one save
            ' that posts the payment rows on the debit side.
            Call prcCreateDaybookDTD()
            .EntryTable = dtTransaction
            .ChequeNo = clsPayment.ChequeNo
            .Bank = clsPayment.BankName
            .Place = clsPayment.Place
            .MainCC = clsPayment.MainCC
            .OrgParty = clsPayment.OrgParty
            .Shh_PaymentDT = dtPayment

            .Cheque = clsPayment.Cheque
            .IsSystemEntry = True
            .DBName = strdbname
            .Shh_dtEdittransNO = dtEditTable
            .AddonInv = blnaddoninv
            .Shh_IB = strIB
            If .fnSaveInvestmentTransaction(Trans) = True Then
                strTRHTransNo = .TransNo
                strmessage = "Changes are saved successfully under Entry No." & strTRHTransNo
                Return True
            Else
                If .Message = "" Then
                    strmessage = "transaction failed."
                    Return False
                Else
                    strmessage = .Message
                    Return False
                End If
            End If
        End With
    End Function

#End Region
#Region "Decrease"
    ''' <summary>
    ''' Lists decreases in the date range, narrowed by script, account head and criteria like
    ''' fnGetRA.
    ''' </summary>
    Public Function fnGetDecrease(ByVal dtstart As Date, ByVal dtEnd As Date) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_ScriptName = strScriptName
        clsDL.Shh_AccountHead = strAccountHead
        clsDL.Criteria = strCriteria
        Return clsDL.fnGetDecrease(dtstart, dtEnd)
    End Function
    Public Function fnDeleteDecrease() As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            Dim blnstatus As Boolean = .fnDeleteDecrease
            strmessage = .Message
            Return blnstatus
        End With
    End Function
    ''' <summary>
    ''' Unlike the other edit checks, this one also copies the data-layer message, so Message can
    ''' explain why editing was refused.
    ''' </summary>
    Public Function fncanEditDecrease() As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            Dim blnStatus As Boolean = .fncanEditDecrease
            strmessage = .Message
            Return blnStatus
        End With
    End Function
    Public Function fnGetFieldsForDecrease() As DataTable
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .View = "VwDecreaseCriteria"
            .DBName = strdbname
            ds = .fnGetFieldsForCriteriaBuilder
        End With
        Return ds.Tables(0)
    End Function
    Public Function fnGetDecrease() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strTRHTransNo
        Return clsDL.fnGetDecrease

    End Function

    ''' <summary>
    ''' Posts a decrease. Capgain picks between plain credit rows with RefTransNo, and capital gain
    ''' rows built from the payment table's Capgain flags with the gain table attached. Issue type
    ''' and refund fields are not sent. On success TRHTransNo becomes the assigned entry number. On
    ''' failure the payment amounts are restored before Message is set.
    ''' </summary>
    Public Function fnSaveDecrease(ByVal Trans As SqlTransaction) As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        ' The amounts as given, put back if the save fails, so that saving again posts the same sides.
        Dim dtPaymentGiven As DataTable = dtPayment.Copy()

        With clsDL
            .UserId = struserid
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCompanyId
            .Shh_IsOp = False
            .Shh_TRHTransNo = strTRHTransNo
            .Shh_ScriptName = strScriptName
            .Shh_OppScriptName = strOppScriptName
            .Shh_OfferType = strOfferType
            .Shh_Trans = dtTrans
            .Shh_Deal = dtDeal
            .Shh_PS = strPS
            .Shh_Qty = dblQty
            .Shh_Remarks = strRemarks
            .Shh_Rate = dblRate
            .Shh_Amount = dblAmount
            .Shh_Allotted = False
            .Shh_RePurchaseDt = nulldate
            .Shh_MaturityDt = nulldate
            ' On the capital gain branch RefTransNo is not sent, so the data layer keeps its own
            ' default for it.
            If blnCapgin = False Then
                .Shh_RefTransNo = strRefTransNo
                Call prcCreateDaybookDTC()
            Else
                ' The same gain table also goes as Shh_GainLoss further down, so the data layer
                ' receives it under both names.
                .CapginTable = dtCapgain
                Call prcCreateDaybookDTForCapgain()
            End If
            .TransNo = strTRHTransNo
            .FormType = clsPayment.FormType
            .Doc_ID = clsPayment.DocumentID
            .TransactionDate = dtTrans
            .ChequeNo = clsPayment.ChequeNo
            .ChequeDate = clsPayment.ChequeDate
            .ChequeClearingDate = ""
            .Paid_To = clsPayment.Paid_To
            .IsMemo = False
            .AuditRemark = clsPayment.AuditRemark
            .Lock_Status = clsPayment.Lock_Status
            .EditedParty = clsPayment.EditedParty
            .DR_CR = clsPayment.DR_CR
            .PrevDR_CR = clsPayment.PrevDR_CR
            .Amount = dblAmount
            .Narration = clsPayment.Narration
            .Ac_Name = clsPayment.Ac_Name
            ' Assigned after the branch, so it takes whichever entry table the branch just built.
            .EntryTable = dtTransaction
            .DBName = strdbname
            .Shh_SettNo = strSettNo
            .Shh_BrokerName = strBrokerName
            .Shh_LyingWith = strLyingWith
            .Shh_PledgedWith = strPledgedWith
            .Shh_BillNo = strBillNo
            .Shh_DPName = strDPName
            .Shh_AccountHead = strAccountHead
            .Shh_GainLoss = dtCapgain
            .Shh_dtEdittransNO = dtEditTable
            .Shh_PaymentDT = dtPayment
            .AddonInv = blnaddoninv

            .Shh_IB = strIB

            If .fnSaveInvestmentTransaction(Trans) = True Then
                strTRHTransNo = .TransNo
                strmessage = "Changes are saved successfully under Entry No." & strTRHTransNo
                Return True
            Else
                ' Restores amounts by row index, so dtPayment must have the same rows in the same
                ' order as when it was copied. For example, a row given as -250 that the capital
                ' gain rows rewrote to 250 goes back to -250.
                For intcounter As Integer = 0 To dtPaymentGiven.Rows.Count - 1
                    dtPayment.Rows(intcounter)("Amount") = dtPaymentGiven.Rows(intcounter)("Amount")
                Next
                If .Message = "" Then
                    strmessage = "transaction failed."
                    Return False
                Else
                    strmessage = .Message
                    Return False
                End If
            End If
        End With
    End Function

#End Region
#Region "ShareBill"
    ''' <summary>
    ''' The share bill inputs below are read only by fnSaveSharebill and the share bill lookups.
    ''' Trade_SettNo is also used by the settlement duplicate checks.
    ''' </summary>
    Public Property Trade_SettNo() As String
        Get
            Return strTrade_SettNo
        End Get
        Set(ByVal value As String)
            strTrade_SettNo = value
        End Set
    End Property
    Private strTrade_SettNo As String
    Public Property Trade_BillNo() As String
        Get
            Return strTrade_BillNo
        End Get
        Set(ByVal value As String)
            strTrade_BillNo = value
        End Set
    End Property
    Private strTrade_BillNo As String
    Public Property Trade_TradingGain() As Double
        Get
            Return dblTrade_TradingGain
        End Get
        Set(ByVal value As Double)
            dblTrade_TradingGain = value
        End Set
    End Property
    Private dblTrade_TradingGain As Double
    Public Property Trade_TradingLoss() As Double
        Get
            Return dblTrade_TradingLoss
        End Get
        Set(ByVal value As Double)
            dblTrade_TradingLoss = value
        End Set
    End Property
    Private dblTrade_TradingLoss As Double
    Public Property Broker() As String
        Get
            Return strBroker
        End Get
        Set(ByVal value As String)
            strBroker = value
        End Set
    End Property
    Private strBroker As String

    Public Property BrokerhHD() As String
        Get
            Return strBrokerhHD
        End Get
        Set(ByVal value As String)
            strBrokerhHD = value
        End Set
    End Property
    Private strBrokerhHD As String

    Public Property GainLoss() As Double
        Get
            Return dblGainLoss
        End Get
        Set(ByVal value As Double)
            dblGainLoss = value
        End Set
    End Property
    Private dblGainLoss As Double
    Private strTransNo As String
    ''' <summary>
    ''' TransNo is separate from TRHTransNo. fnIsSysEntry, fnIsDuplicateSetNo, fnGetShareBill and
    ''' fngetLotForShareBillEntry send it as TransNo, while fngetScriptName and
    ''' fnGetDecrShareBillForInCrease send it as Shh_TRHTransNo.
    ''' </summary>
    Public Property TransNo() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal value As String)
            strTransNo = value
        End Set
    End Property
    Private strTradingGL As String
    Public Property TradingGL() As String
        Get
            Return strTradingGL
        End Get
        Set(ByVal value As String)
            strTradingGL = value
        End Set
    End Property
    Private dtTax As DataTable
    Public Property Tax() As DataTable
        Get
            Return dtTax
        End Get
        Set(ByVal value As DataTable)
            dtTax = value
        End Set
    End Property

    Private dtEntryDetails As DataTable
    Public Property EntryTable() As DataTable
        Get
            Return dtEntryDetails
        End Get
        Set(ByVal value As DataTable)
            dtEntryDetails = value
        End Set
    End Property
    Private strType As String
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property
    Private dtstartdate As Date
    ''' <summary>
    ''' Share bill saves send startdate and enddate as the period. FnReCalCapgin uses them as its
    ''' date range, and for auction sales enddate is also the stock cut-off.
    ''' </summary>
    Public Property startdate() As Date
        Get
            Return dtstartdate
        End Get
        Set(ByVal value As Date)
            dtstartdate = value
        End Set
    End Property
    Private dtenddate As Date
    Public Property enddate() As Date
        Get
            Return dtenddate
        End Get
        Set(ByVal value As Date)
            dtenddate = value
        End Set
    End Property
    Private strDeleted As String
    ''' <summary>
    ''' Sent to the data layer as deletedstring by the share bill save.
    ''' </summary>
    Public Property deleted() As String
        Get
            Return strDeleted
        End Get
        Set(ByVal value As String)
            strDeleted = value
        End Set
    End Property
    Private strUsedLot As String
    ''' <summary>
    ''' UsedLot and UsedScript are filled from the data layer by fnDeleteShareBill. They are
    ''' outputs, not inputs.
    ''' </summary>
    Public Property UsedLot() As String
        Get
            Return strUsedLot
        End Get
        Set(ByVal value As String)
            strUsedLot = value
        End Set
    End Property
    Private strUsedScript As String
    Public Property UsedScript() As String
        Get
            Return strUsedScript
        End Get
        Set(ByVal value As String)
            strUsedScript = value
        End Set
    End Property
    Private dtBrokerbill As DataTable
    Public Property BrokerBill() As DataTable
        Get
            Return dtBrokerbill
        End Get
        Set(ByVal value As DataTable)
            dtBrokerbill = value
        End Set
    End Property
    Private dbl_TradingSales As Double
    Public Property TradingSales() As Double
        Get
            Return dbl_TradingSales
        End Get
        Set(ByVal value As Double)
            dbl_TradingSales = value
        End Set
    End Property
    Private dbl_TradingPurchase As Double
    Public Property TradingPurchase() As Double
        Get
            Return dbl_TradingPurchase
        End Get
        Set(ByVal value As Double)
            dbl_TradingPurchase = value
        End Set
    End Property
    ''' <summary>
    ''' Lot query for share bills, with LoggedInCompanyId and ScriptName, and the date range and
    ''' refid passed through.
    ''' </summary>
    Public Function fngetLotForShareBill(ByVal startdate As Date, ByVal enddate As Date, ByVal refid As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.LoggedInCompanyId = intComID
        Return clsDL.fngetLotForShareBill(startdate, enddate, strScriptName, refid)
    End Function
    ''' <summary>
    ''' Checks Trade_SettNo together with TransNo. fncheckDuplicateSetNo instead pairs it with
    ''' BrokerName and returns text.
    ''' </summary>
    Public Function fnIsDuplicateSetNo() As Boolean
        clsDL = New clsDataLayer
        With clsDL
            .DBName = strdbname
            .CompanyId = intComID
            .Trade_SettNo = strTrade_SettNo
            .TransNo = strTransNo
            Return .fnIsDuplicateSetNo()
        End With
    End Function
    ''' <summary>
    ''' Saves a share bill through the data layer's own save, without a caller transaction. It sends
    ''' the prepared entry table, the tax table, the broker bill, trading gain and loss, and the
    ''' sales and purchase totals and speculation accounts for each segment. Unlike the other saves,
    ''' it does not build entry rows from the payment table.
    ''' </summary>
    Public Function fnSaveSharebill() As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .UserId = struserid
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCompanyId
            .Shh_IsOp = False
            .deletedstring = strDeleted
            .Broker = strBroker
            .BrokerhHD = strBrokerhHD
            .Shh_TRHTransNo = strTRHTransNo
            .Shh_ScriptName = strScriptName
            .Shh_OppScriptName = strOppScriptName
            .Shh_OfferType = strOfferType
            .Shh_Trans = dtTrans
            .EntryTable = dtEntryDetails
            .Shh_Deal = dtDeal
            .Shh_PS = strPS
            .Shh_Qty = dblQty
            .Shh_Remarks = strRemarks
            .Shh_Rate = dblRate
            .Shh_Amount = dblAmount
            .GainLoss = dblGainLoss
            .Shh_Allotted = False
            .Shh_RePurchaseDt = nulldate
            .Shh_MaturityDt = nulldate
            .Amount = dblAmount
            .Trade_TradingGain = dblTrade_TradingGain
            .Trade_TradingLoss = dblTrade_TradingLoss
            .TransNo = strTRHTransNo
            .FormType = clsPayment.FormType
            .Doc_ID = clsPayment.DocumentID
            .TransactionDate = dtTrans
            .ChequeNo = clsPayment.ChequeNo
            .ChequeDate = clsPayment.ChequeDate
            .ChequeClearingDate = ""
            .Paid_To = clsPayment.Paid_To
            .IsMemo = False
            .AuditRemark = clsPayment.AuditRemark
            .Lock_Status = clsPayment.Lock_Status
            .EditedParty = clsPayment.EditedParty
            .DR_CR = clsPayment.DR_CR
            .StartDate = dtstartdate
            .Edate = dtenddate
            .EndDate = dtenddate
            .PrevDR_CR = clsPayment.PrevDR_CR
            .Amount = dblAmount
            .Narration = clsPayment.Narration
            .Ac_Name = clsPayment.Ac_Name

            .EntryTable = dtEntryDetails

            .DBName = strdbname
            .Shh_BillNo = strBillNo
            .TradingGL = strTradingGL
            .Tax = dtTax
            .Shh_GainLoss = dtCapgain
            .Shh_SettNo = strSettNo
            .Shh_BrokerName = strBrokerName
            .Shh_LyingWith = strLyingWith
            .Shh_PledgedWith = strPledgedWith
            .Shh_BillNo = strBillNo
            .Shh_DPName = ""
            .Shh_AccountHead = strAccountHead
            .Shh_GainLoss = dtCapgain
            .Shh_dtEdittransNO = dtEditTable
            .Shh_PaymentDT = dtPayment
            .UserId = struserid
            .SupportDoc = strSupportDoc
            .BrokerBill = dtBrokerbill
            .TradingSales = dbl_TradingSales
            .TradingPurchase = dbl_TradingPurchase

            .CurrencySales = dblCurrencySales
            .CurrencyPurchase = dblCurrencyPurchase
            .CommoditySales = dblCommoditySales
            .CommodityPurchase = dblCommodityPurchase
            .FOSales = dblFOSales
            .FOPurchase = dblFOPurchase

            .FoSpecAccount = strFoSpecAccount
            .CurrencySpecAccount = strcurrenctySpecAccount
            .CommoditySpecAccount = strCommoditySpecAccount

            Dim blnSaveStatus As Boolean = .fnSaveSharebill()
            ' TRHTransNo is overwritten with the data layer's TransNo whether or not the save
            ' succeeded, and Message is copied on both outcomes.
            TRHTransNo = .TransNo
            strmessage = .Message
            Return blnSaveStatus
        End With
    End Function
    Public Function fnGetShareBillByEntryNo() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            Return .fnGetShareBillByEntryNo
        End With
    End Function
    ''' <summary>
    ''' Besides the result and message, this copies UsedLot and UsedScript from the data layer, so
    ''' callers can read them after a delete.
    ''' </summary>
    Public Function fnDeleteShareBill() As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            Dim isTrans As Boolean = .fnDeleteShareBill()
            strmessage = .Message
            strUsedLot = .UsedLot
            strUsedScript = .UsedScript
            Return isTrans
        End With
    End Function
    ''' <summary>
    ''' Fetches by TransNo, not TRHTransNo, unlike fnGetShareBillByEntryNo.
    ''' </summary>
    Public Function fnGetShareBill() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .CompanyId = intComID
            .TransNo = strTransNo
            .DBName = strdbname
            Return .fnGetShareBill
        End With
    End Function
    ''' <summary>
    ''' The trading GL accounts returned depend on the Type property.
    ''' </summary>
    Public Function fngetTradingGl() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .CompanyId = intComID
            .Type = strType
            .DBName = strdbname
            Return .fngetTradingGl
        End With
    End Function

    Public Function fngetLotForShareBillEntry(ByVal startdate As Date, ByVal enddate As Date, ByVal refid As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.LoggedInCompanyId = intComID
        clsDL.TransNo = strTransNo
        Return clsDL.fngetLotForShareBillEntry(startdate, enddate, strScriptName, refid)
    End Function
    ''' <summary>
    ''' Returns the data layer's text for the delete check rather than a Boolean.
    ''' </summary>
    Public Function fnValidateDelShBill() As String
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            Return .fnValidateDelShBill()
        End With

    End Function
    ''' <summary>
    ''' Sends TransNo as Shh_TRHTransNo to get the script name of that entry.
    ''' </summary>
    Public Function fngetScriptName() As String
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        With clsDL
            .CompanyId = intComID
            .Shh_TRHTransNo = strTransNo
            Return .fngetScriptName
        End With
    End Function
    Public Function fnGetDecrShareBillForInCrease() As DataTable
        clsDL = New clsDataLayer
        With clsDL
            .CompanyId = intComID
            .Shh_TRHTransNo = strTransNo
            .DBName = strdbname
            Return .fnGetDecrShareBillForInCrease
        End With
    End Function
#End Region
#Region "Increase Decrease"
    ''' <summary>
    ''' The public field and the IncreaseDecreaseEntries property refer to the same list, and each
    ''' element is cast to clsBLInvestment when saved. Anything else in the list makes the cast
    ''' throw.
    ''' </summary>
    Public ArrEntries As New ArrayList
    Public Property IncreaseDecreaseEntries() As ArrayList
        Get
            Return ArrEntries
        End Get
        Set(ByVal value As ArrayList)
            ArrEntries = value
        End Set
    End Property
    Private strRefRenceNO As String
    ''' <summary>
    ''' Written to the LotNo column of the mapping row made for each saved child entry.
    ''' </summary>
    Public Property RefrenceNo() As String
        Get
            Return strRefRenceNO
        End Get
        Set(ByVal value As String)
            strRefRenceNO = value
        End Set
    End Property
    Public Function fnGetFieldsForIncresaeDecrease() As DataTable
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .View = "VwIncreaseDecreaseCriteria"
            .DBName = strdbname
            ds = .fnGetFieldsForCriteriaBuilder
        End With
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Lot query for increase/decrease entries with LoggedInCompanyId, ScriptName and the DP name
    ''' passed through.
    ''' </summary>
    Public Function fngetIncreaseDecreaseLot(ByVal startdate As Date, ByVal enddate As Date, ByVal refid As String, ByVal strDPName As String) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.LoggedInCompanyId = intComID
        Return clsDL.fngetincreaseDecreaseLot(startdate, enddate, strScriptName, refid, strDPName)
    End Function
    ''' <summary>
    ''' Saves every child entry in IncreaseDecreaseEntries under one SQL transaction, then writes a
    ''' mapping row for each saved entry in the same transaction and commits. The first failing
    ''' entry ends the loop and rolls everything back. The entry number of the entry at index 0
    ''' becomes the group number shown in Message and kept in TRHTransNo.
    ''' </summary>
    Public Function FnSaveIncreaseDecrease() As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        Dim valid As Boolean = True
        Dim dt As DataTable = fnGetMappingDT()
        Dim strentrynumber As String = ""
        Dim strEntryMessage As String = ""
        ' The transaction comes from this method's data layer. Each child save builds its own data
        ' layer but receives this transaction, so all the saves commit or roll back together.
        Dim objsqltnas As System.Data.SqlClient.SqlTransaction = clsDL.fnGetSQLTransaction
        With clsDL
            For intCounter As Integer = 0 To ArrEntries.Count - 1
                Dim objClsBlInvestment As clsBLInvestment = CType(ArrEntries.Item(intCounter), clsBLInvestment)
                ' Entries typed Application, Ra or IncreaseDecrease fall through with no save and
                ' no mapping row.
                Select Case objClsBlInvestment.TransactionType.ToString.ToUpper()

                    Case TransType.Increase.ToString.ToUpper
                        If objClsBlInvestment.fnSavePurchase(objsqltnas) Then
                            ' Only index 0 sets the group number. For example, entries saved as
                            ' numbers 101, 102 and 103 give mapping rows (101, 101), (101, 102)
                            ' and (101, 103), each with its own lot number.
                            If intCounter = 0 Then
                                strentrynumber = objClsBlInvestment.TRHTransNo
                            End If
                            'Save data in mapping table
                            Dim rmapping As DataRow = dt.NewRow()
                            rmapping("GrTransNo") = strentrynumber
                            rmapping("TransNo") = objClsBlInvestment.TRHTransNo
                            rmapping("LotNo") = objClsBlInvestment.RefrenceNo
                            dt.Rows.Add(rmapping)
                        Else
                            strEntryMessage = objClsBlInvestment.Message
                            valid = False
                            ' Exit For leaves the loop at the first failure, so later entries are
                            ' not tried.
                            Exit For
                        End If
                    Case TransType.Decrease.ToString.ToUpper
                        If objClsBlInvestment.fnSaveDecrease(objsqltnas) Then
                            If intCounter = 0 Then
                                strentrynumber = objClsBlInvestment.TRHTransNo
                            End If
                            'Save data in mapping table
                            Dim rmapping As DataRow = dt.NewRow()
                            rmapping("GrTransNo") = strentrynumber
                            rmapping("TransNo") = objClsBlInvestment.TRHTransNo
                            rmapping("LotNo") = objClsBlInvestment.RefrenceNo
                            dt.Rows.Add(rmapping)
                        Else
                            strEntryMessage = objClsBlInvestment.Message
                            valid = False
                            Exit For
                        End If
                End Select
            Next
            If Not valid Then
                ' Rolling back undoes the saves of the earlier entries too, since they ran in this
                ' same transaction.
                objsqltnas.Rollback()
                ' This reads the Message of the failing entry, kept before the loop ended.
                If strEntryMessage = "" Then
                    strmessage = "transaction failed."
                    Return False
                Else
                    strmessage = strEntryMessage
                    Return False
                End If
            End If
            ' The mapping rows are sent in the same transaction. Commit happens only after they
            ' are saved, so entries are never committed without their mapping.
            .Mapping = dt
            .UserId = struserid
            .LoggedCompanyId = intComID
            .GrpCompanyId = intGrpCompanyId
            If .fnSaveMapingData(objsqltnas) Then
                objsqltnas.Commit()
                ' TRHTransNo of this instance becomes the group number, not the number of the last
                ' child saved.
                strTRHTransNo = strentrynumber
                strmessage = "Changes are saved successfully under Entry No." & strTRHTransNo
                Return True
            Else
                objsqltnas.Rollback()
                If .Message = "" Then
                    strmessage = "transaction failed."
                    Return False
                Else
                    strmessage = .Message
                    Return False
                End If
            End If
        End With
    End Function
    ''' <summary>
    ''' Overload that fetches one increase/decrease entry by TRHTransNo.
    ''' </summary>
    Public Function fnGetIncreaseDecrease() As DataSet
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        clsDL.CompanyId = intComID
        clsDL.Shh_TRHTransNo = strTRHTransNo
        Return clsDL.fnGetIncreaseDecrease

    End Function
    ''' <summary>
    ''' Listing overload, narrowed by script, account head and criteria within the date range.
    ''' </summary>
    Public Function fnGetIncreaseDecrease(ByVal dtstart As Date, ByVal dtEnd As Date) As DataTable
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)

        clsDL.CompanyId = intComID
        clsDL.Shh_ScriptName = strScriptName
        clsDL.Shh_AccountHead = strAccountHead
        clsDL.Criteria = strCriteria
        Return clsDL.fnGetIncreaseDecrease(dtstart, dtEnd)

    End Function
    ''' <summary>
    ''' Builds the mapping columns FnSaveIncreaseDecrease fills: group entry number, child entry
    ''' number and lot number.
    ''' </summary>
    Private Function fnGetMappingDT() As DataTable
        Dim dtmapping As New DataTable
        With dtmapping
            With .Columns
                .Add("GrTransNo", GetType(String))
                .Add("TransNo", GetType(String))
                .Add("LotNo", GetType(String))
            End With
        End With
        Return dtmapping
    End Function
    ''' <summary>
    ''' dtDecrease is passed ByRef, so the data layer may hand back a table to the caller.
    ''' </summary>
    Public Function fncanEditIncreaseDecrease(ByRef dtDecrease As DataTable) As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            Return .fncanEditIncreaseDecrease(dtDecrease)
        End With
    End Function
    ''' <summary>
    ''' dtDeleted is passed ByRef to the delete, so the data layer may return a table of what it
    ''' removed, and Message is copied on both outcomes.
    ''' </summary>
    Public Function fnDeleteIncreaseDecrease(ByRef dtDeleted As DataTable) As Boolean
        Dim ds As New DataSet
        clsDL = New clsDataLayer
        With clsDL
            .Doc_ID = clsPayment.DocumentID
            .CompanyId = intComID
            .Shh_TRHTransNo = strTRHTransNo
            .DBName = strdbname
            Dim blnstatus As Boolean = .fnDeleteIncreaseDecrease(dtDeleted)
            strmessage = .Message
            Return blnstatus
        End With
    End Function

#End Region


    ''' <summary>
    ''' Checks the settlement number against BrokerName (strBrokerName), not Broker, and returns the
    ''' data layer's text.
    ''' </summary>
    Public Function fncheckDuplicateSetNo() As String
        clsDL = New clsDataLayer
        With clsDL
            .DBName = strdbname
            .CompanyId = intComID
            .Trade_SettNo = strTrade_SettNo
            .BrokerName = strBrokerName
            Return .fncheckDuplicateSetNo()
        End With
    End Function
    Public dtdate As Date
    Public Property Date1() As Date
        Get
            Return dtdate
        End Get
        Set(ByVal value As Date)
            dtdate = value
        End Set
    End Property
    ''' <summary>
    ''' For this check Trade_SettNo is sent as Script, together with Date1.
    ''' </summary>
    Public Function fncheckDuplicateSetNoForFandO() As String
        clsDL = New clsDataLayer
        With clsDL
            .DBName = strdbname
            .CompanyId = intComID
            .Date1 = dtdate
            .Script = strTrade_SettNo
            Return .fncheckDuplicateSetNoForFandO()
        End With
    End Function

#Region "Mapping"
    ''' <summary>
    ''' Mapping methods reuse the current data-layer instance, so DBName is set here and other
    ''' properties stay as earlier calls left them.
    ''' </summary>
    Public Function fnGetSMScriptForMapping() As DataSet
        With clsDL
            .DBName = strdbname
            Return .fnGetSMScriptForMapping
        End With

    End Function
    ''' <summary>
    ''' Broker, company and the AllPerson, AllBroker and EquityMaster flags shape the holding query.
    ''' </summary>
    Public Function fnGetBrokerHolding() As DataSet
        With clsDL
            .DBName = strdbname
            .Broker = strBroker
            .CompanyId = intComID
            .AllPerson = blnAllPerson
            .AllBroker = blnAllBroker
            .EquityMaster = blnEquityMaster
            Return .fnGetBrokerHolding()
        End With
    End Function
    Public Function fnGetScriptForMapping() As DataSet
        With clsDL
            .DBName = strdbname
            .Broker = strBroker
            Return .fnGetScriptForMapping
        End With

    End Function

    Private dtScriptMapping As DataTable
    Public Property ScriptMapping() As DataTable
        Get
            Return dtScriptMapping
        End Get
        Set(ByVal value As DataTable)
            dtScriptMapping = value
        End Set
    End Property
    ''' <summary>
    ''' Sends the ScriptMapping table with Broker and the user id. The security type goes as an
    ''' argument.
    ''' </summary>
    Public Function fnSaveScriptForMapping(ByVal strSecurityType As String) As Boolean
        With clsDL
            .DBName = strdbname
            .UserId = struserid
            .ScriptMapping = dtScriptMapping
            .Broker = strBroker
            Return .fnSaveScriptForMapping(strSecurityType)
        End With
    End Function
    ''' <summary>
    ''' Uses the same ScriptMapping table as fnSaveScriptForMapping, but adds the company id and
    ''' calls the broker holding save.
    ''' </summary>
    Public Function fnSaveBrokerHolding() As Boolean
        With clsDL
            .DBName = strdbname
            .UserId = struserid
            .ScriptMapping = dtScriptMapping
            .Broker = strBroker
            .CompanyId = intComID
            Return .fnSaveBrokerHolding()
        End With
    End Function

    Public Function fnAddUpdateScript(ByVal strScript As String) As Boolean
        With clsDL
            .DBName = strdbname
            .UserId = struserid
            Return .fnAddUpdateScript(strScript)
        End With
    End Function
#End Region

    Public Property Worker() As System.ComponentModel.BackgroundWorker
        Get
            Return bgWorker
        End Get
        Set(ByVal value As System.ComponentModel.BackgroundWorker)
            bgWorker = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return strMsg
        End Get
        Set(ByVal value As String)
            strMsg = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilds capital gain entries inside one transaction. The order is: trim script names,
    ''' delete existing gain entries and JVs, load the sales, then for each sale load the stock,
    ''' assign lots and save its gain entry, and finally commit. Any exception rolls everything back
    ''' and reports the full exception text through Worker. WorkerReportsProgress must be enabled on
    ''' Worker, since ReportProgress throws otherwise.
    ''' </summary>
    Public Function FnReCalCapgin() As Boolean
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQL_SERVER)
        ' Trimming runs on the data layer before the transaction is taken and is not part of it.
        clsDL.fnTrimScriptName()
        Dim sqlTrans As System.Data.SqlClient.SqlTransaction
        sqlTrans = clsDL.fnGetSQLTransaction()
        Try
            Dim dt, dtSalesEntry As DataTable

            'progress 
            setStatus("Starting Capain Recalculation...")

            With clsDL
                .CompanyId = intComID
                .LoggedCompanyId = intComID
                .StartDate = dtstartdate
                .EndDate = dtenddate
                ' Sends the GrpCompanyId property (intGrpCompanyId), as the save methods do.
                .GrpCompanyId = GrpCompanyId
                .UserId = struserid

                setStatus("Removing Capain Statred...")

                ' Removes the earlier gain entries first, in the same transaction, so the rebuilt
                ' ones do not add to them.
                .fnDeleteCapgainAndJV(sqlTrans)

                setStatus("Removing Capain Completed...")

                setStatus("Retrive Sales Details...")
                dtSalesEntry = .fngetSaleDtlForshare(sqlTrans)

                ' These locals hide the ScriptName field. They remember the previous row's script
                ' so a status message is sent only when the script changes, which gives one
                ' message per script when the sales rows are grouped by script.
                Dim strScriptName, strScriptNameTemp As String
                strScriptName = ""
                strScriptNameTemp = ""
                For intCounter As Integer = 0 To dtSalesEntry.Rows.Count - 1
                    Dim drsalesEntry As DataRow = dtSalesEntry.Rows(intCounter)

                    strScriptNameTemp = drsalesEntry("trd_ScriptName")
                    Dim isAuction As Boolean = drsalesEntry("trd_Auction")
                    If strScriptName <> strScriptNameTemp Then
                        'progress
                        setStatus("Updating " & strScriptNameTemp & "...")
                    End If


                    ' A normal sale reads stock up to its own trade date. An auction sale reads
                    ' stock up to enddate, so it can reach lots dated after the sale, which
                    ' FnAssignlot then requires.
                    If isAuction = False Then
                        clsDL.EndDate = CDate(drsalesEntry("Trade_TransDt"))
                    Else
                        clsDL.EndDate = enddate
                    End If
                    ' Reads stock for each sale separately, inside the transaction, with EndDate
                    ' as set just above.
                    dt = clsDL.fngetASStockShareBill(sqlTrans)
                    FnAssignlot(dt, dtSalesEntry.Rows(intCounter), clsDL, sqlTrans)
                    strScriptName = strScriptNameTemp
                    drsalesEntry = Nothing
                Next
                ' Commit happens only after every sale is processed, so a failure on any row
                ' leaves none of the rebuilt entries.
                sqlTrans.Commit()
                setStatus("Recalulation completed successfully.")
                Return True
            End With
        Catch ex As Exception
            sqlTrans.Rollback()
            setStatus("Recalulation failed." & ControlChars.NewLine & "Error :- " & ex.Message & ControlChars.NewLine & ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Allocates one sale's quantity to lots in table order. Eligible rows with a nonzero Qty and
    ''' no earlier sale are filled whole while quantity remains, then the last eligible row is
    ''' filled partly and the loop stops. Each filled row gets its gain/loss, sales amount and
    ''' account from prcUpdateGainLos, and the whole lot table is then saved as the capital gain
    ''' entry of this sale.
    ''' </summary>
    Private Sub FnAssignlot(ByRef dtLots As DataTable, ByVal drSalesEntry As DataRow, ByVal dl As clsDataLayer, ByVal sqltrans As SqlTransaction)

        With drSalesEntry
            Dim salesNo, SaleRate As Decimal
            salesNo = .Item("Trd_Qty")
            SaleRate = .Item("Trd_Rate")
            Dim strScriptName, strSecurityType As String

            strScriptName = .Item("trd_ScriptName")
            strSecurityType = .Item("Script_SecurityType")
            Dim blnQuoted As Boolean = .Item("Script_Quoted")
            Dim TransDt As Date = .Item("Trade_TransDt")

            Dim strTransDate, strAccountHead1, strSalesDpName As String
            ' This value from Trd_DT is compared with each lot's SHH_DT and also with "B". It is
            ' passed on as the transaction type, not used as a date.
            strTransDate = .Item("Trd_DT")
            strAccountHead1 = .Item("shh_AccountHead")
            strSalesDpName = .Item("shh_DPName")
            Dim blnAuction As Boolean = .Item("Trd_Auction")
            Dim group As String = .Item("script_Group").ToString.Trim

            ' For "B" the account head is replaced by the fixed business investment head, and
            ' FnGetAccountName returns the business gain/loss account.
            If strTransDate = "B" Then
                strAccountHead1 = "SHARE INVESTMENT (BUSINESS)"
            End If
            Dim Debt As Integer = CInt(.Item("Debt"))
            ' Quantity still to allocate. It falls as lots are filled and ends at 0 when the sale
            ' is fully covered.
            Dim lots As Decimal = salesNo
            Dim blnAddCheck As Boolean = False

            Dim intcounter As Integer
            For intcounter = 0 To dtLots.Rows.Count - 1
                Dim drLots As DataRow
                drLots = dtLots.Rows(intcounter)


                ' The two branches differ only in the Dp test. IgnoreDP lets lots held under any
                ' DP cover the sale.
                If Not blnIgnoreDP Then
                    If drLots.Item("script") = strScriptName And _
                    drLots.Item("SHH_DT") = strTransDate And _
                    drLots.Item("Dp") = strSalesDpName Then
                        blnAddCheck = False
                        ' For an auction sale only lots dated after the sale qualify. For a normal
                        ' sale, lots on or before the sale date qualify, and for FO, COM and CUR a
                        ' lot of any date qualifies.
                        If blnAuction Then
                            If drLots.Item("lotDate") > TransDt Then
                                blnAddCheck = True
                            End If

                        Else
                            If drLots.Item("lotDate") <= TransDt Then
                                blnAddCheck = True
                            ElseIf strSecurityType.ToUpper = "FO" Or strSecurityType.ToUpper = "COM" Or strSecurityType.ToUpper = "CUR" Then
                                blnAddCheck = True
                            End If
                        End If
                        ' Group Z also accepts any lot dated before the sale. This applies even to
                        ' an auction sale, which on its own would refuse such a lot.
                        If group = "Z" Then
                            If drLots.Item("lotDate") < TransDt Then
                                blnAddCheck = True
                            End If
                        End If
                        If blnAddCheck = True Then
                            ' Rows with zero quantity are skipped, as are rows whose "Sales
                            ' No.(s)" is already above 0. This is how a row filled for one sale is
                            ' kept from being used twice within this table.
                            If Not drLots.Item("Qty") = 0 Then
                                If Not drLots.Item("Sales No.(s)") > 0 Then
                                    ' Example: a sale of 150 against eligible lots of 100 and 80.
                                    ' The first lot takes 100, leaving 50. The second lot's 80 is
                                    ' more than 50, so it takes 50 through the Else branch, lots
                                    ' becomes 0 and the loop ends.
                                    If drLots.Item("Qty") <= lots Then
                                        drLots.Item("Sales No.(s)") = drLots.Item("Qty")
                                        lots = lots - drLots.Item("Qty")
                                        Call prcUpdateGainLos(dtLots, intcounter, drLots.Item("Qty"), SaleRate, strSecurityType, blnQuoted, strTransDate, TransDt, Debt)
                                    Else
                                        drLots.Item("Sales No.(s)") = lots
                                        Call prcUpdateGainLos(dtLots, intcounter, lots, SaleRate, strSecurityType, blnQuoted, strTransDate, TransDt, Debt)
                                        lots = 0
                                        Exit For
                                    End If
                                End If
                            End If

                        End If
                    End If
                ElseIf blnIgnoreDP Then
                    ' IgnoreDP branch: the same eligibility and filling steps as above, without
                    ' requiring the lot's Dp to match the sale's DP.
                    If drLots.Item("script") = strScriptName And _
                    drLots.Item("SHH_DT") = strTransDate Then
                        blnAddCheck = False
                        If blnAuction Then
                            If drLots.Item("lotDate") > TransDt Then
                                blnAddCheck = True
                            End If

                        Else
                            If drLots.Item("lotDate") <= TransDt Then
                                blnAddCheck = True
                            ElseIf strSecurityType.ToUpper = "FO" Or strSecurityType.ToUpper = "COM" Or strSecurityType.ToUpper = "CUR" Then
                                blnAddCheck = True
                            End If
                        End If
                        If group = "Z" Then
                            If drLots.Item("lotDate") < TransDt Then
                                blnAddCheck = True
                            End If
                        End If
                        If blnAddCheck = True Then
                            If Not drLots.Item("Qty") = 0 Then
                                If Not drLots.Item("Sales No.(s)") > 0 Then
                                    If drLots.Item("Qty") <= lots Then
                                        drLots.Item("Sales No.(s)") = drLots.Item("Qty")
                                        lots = lots - drLots.Item("Qty")
                                        Call prcUpdateGainLos(dtLots, intcounter, drLots.Item("Qty"), SaleRate, strSecurityType, blnQuoted, strTransDate, TransDt, Debt)
                                    Else
                                        drLots.Item("Sales No.(s)") = lots
                                        Call prcUpdateGainLos(dtLots, intcounter, lots, SaleRate, strSecurityType, blnQuoted, strTransDate, TransDt, Debt)
                                        lots = 0
                                        Exit For
                                    End If
                                End If
                            End If

                        End If


                    End If

                End If


            Next

            ' Saves the gain entry whether or not the whole sale quantity found lots. Any quantity
            ' left over is not recorded in dtLots.
            dl.fnSaveCapgainEntry(sqltrans, drSalesEntry, dtLots, strAccountHead1)
        End With
    End Sub
    ''' <summary>
    ''' Fills gain/loss, sales amount and account on one lot row. For example, 50 units sold at 120
    ''' from a lot at rate 100 give a sales amount of 6000, a lot cost of 5000 and a gain of 1000. A
    ''' missing table does nothing, and an index beyond the rows throws.
    ''' </summary>
    Private Sub prcUpdateGainLos(ByRef dtLot As DataTable, ByVal index As Integer, ByVal salesNo As Decimal, ByVal saleRate As Decimal, ByVal strSecurityType As String, ByVal blnQuoted As Boolean, ByVal strTransType As String, ByVal TransDt As Date, ByVal Debt As Integer)
        If dtLot Is Nothing Then Exit Sub
        If dtLot.Rows.Count <= index Then
            Throw New Exception("Invalid Index for Gain\Loss calculation.")
        End If
        Dim drLot As DataRow
        Dim dblAmount, dblLotAmount As Double
        drLot = dtLot.Rows(index)
        dblAmount = salesNo * saleRate
        dblLotAmount = salesNo * drLot.Item("Rate")
        drLot.Item("Gain/Loss") = dblAmount - dblLotAmount
        drLot.Item("Sales Amount") = dblAmount

        ' A lot with quantity but zero rate and zero amount gets its account chosen as if the gain
        ' were 1, so it lands in a gain account whatever the computed figure.
        If drLot.Item("Qty") > 0 And drLot.Item("Rate") = 0 And drLot.Item("Amount") = 0 And salesNo > 0 Then
            drLot.Item("Account") = FnGetAccountName(1, TransDt, drLot.Item("Trans Date"), strSecurityType, blnQuoted, strTransType, Debt)
        Else
            drLot.Item("Account") = FnGetAccountName(drLot.Item("Gain/Loss"), TransDt, drLot.Item("Trans Date"), strSecurityType, blnQuoted, strTransType, Debt)
        End If

        drLot = Nothing
    End Sub

    ''' <summary>
    ''' Chooses the account for a lot's gain or loss. Business transactions ("B") get the business
    ''' account. FO, COM and CUR use their speculation accounts on either side. SHR, BND, DEB, MUT
    ''' and OTH pick long or short term gain or loss by comparing the whole days held with 365 or
    ''' 1095. Any other security type returns a single space.
    ''' </summary>
    Private Function FnGetAccountName(ByVal Gain As Double, ByVal dtTransDate As Date, ByVal dtlotTransDate As Date, ByVal strSecurityType As String, ByVal Quoted As Boolean, ByVal strTransType As String, ByVal Debt As Integer) As String
        If modtd Is Nothing Then
            modtd = New StandardVar
        End If
        If strTransType = "B" Then
            Return modtd.pbstrShareGainLossBusiness
        End If
        Dim AccountNo As Integer = 365
        ' And binds tighter than Or, so a quoted script always uses 365. An unquoted one uses 365
        ' only when Debt is 0 and the sale is after the fixed cut-off date, and otherwise uses
        ' 1095.
        If Quoted Or Debt = 0 And dtTransDate > CDate("10-JUL-2014") Then
            AccountNo = 365
        Else
            AccountNo = 1095
        End If

        ' Whole days between lot and sale. For example, 400 days held is long term against 365 but
        ' short term against 1095, and exactly 365 days is still short term because the test is
        ' strictly greater.
        Dim tsHeld As TimeSpan = dtTransDate - dtlotTransDate
        ' A gain of exactly 0 takes the loss branch, since only positive values count as gains.
        If Gain > 0 Then
            Select Case strSecurityType
                Case "FO"
                    Return modtd.pbstrFOSpec
                Case "COM"
                    Return modtd.pbstrCommoditySpec
                Case "CUR"
                    Return modtd.pbstrCurrencySpec
                Case "SHR"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrSharelongTermGain
                    Else
                        Return modtd.pbstrShareShortTermGain
                    End If
                Case "BND"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrBondlongTermGain
                    Else
                        Return modtd.pbstrBondShortTermGain
                    End If
                Case "DEB"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrDeblongTermGain
                    Else
                        Return modtd.pbstrDebShortTermGain
                    End If
                Case "MUT"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrMFlongTermGain
                    Else
                        Return modtd.pbstrMFShortTermGain
                    End If
                Case "OTH"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrOIlongTermGain
                    Else
                        Return modtd.pbstrOIShortTermGain
                    End If
            End Select
        Else
            Select Case strSecurityType
                Case "FO"
                    Return modtd.pbstrFOSpec
                Case "COM"
                    Return modtd.pbstrCommoditySpec
                Case "CUR"
                    Return modtd.pbstrCurrencySpec
                Case "SHR"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrShareLongTermLoss
                    Else
                        Return modtd.pbstrShareShortTermLoss
                    End If
                Case "BND"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrBondLongTermLoss
                    Else
                        Return modtd.pbstrBondShortTermLoss
                    End If
                Case "DEB"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrDebLongTermLoss
                    Else
                        Return modtd.pbstrDebShortTermLoss
                    End If
                Case "MUT"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrMFlongTermLoss
                    Else
                        Return modtd.pbstrMFShortTermLoss
                    End If
                Case "OTH"
                    If tsHeld.Days > AccountNo Then
                        Return modtd.pbstrOIlongTermLoss
                    Else
                        Return modtd.pbstrOIShortTermLoss
                    End If
            End Select
        End If
        Return " "
    End Function
    ''' <summary>
    ''' Reverses a partial sale on one lot row. The sold count is taken off Qty, the sale fields are
    ''' cleared and the amount is recomputed with Math.Round to 2 places. For example, Qty 100 with
    ''' 40 sold at rate 12.5 becomes Qty 60 and Amount 750.
    ''' </summary>
    Private Sub PrcUpdatehalfFilledLot(ByRef dtLot As DataTable, ByVal index As Integer)
        If dtLot Is Nothing Then Exit Sub
        If dtLot.Rows.Count <= index Then
            Throw New Exception("Invalid Index for updating half lot sales.")
        End If
        Dim drLot As DataRow
        drLot = dtLot.Rows(index)

        Dim salesNo, SaleRate, lotsqty As Decimal
        salesNo = CDec(drLot.Item("Sales No.(s)"))
        SaleRate = CDec(drLot.Item("Rate"))
        lotsqty = CDec(drLot.Item("Qty"))

        drLot.Item("Sales No.(s)") = 0
        drLot.Item("Gain/Loss") = 0
        drLot.Item("Account") = " "
        drLot.Item("Sales Amount") = 0
        lotsqty = lotsqty - salesNo
        drLot.Item("Qty") = lotsqty
        drLot.Item("Amount") = Math.Round(lotsqty * SaleRate, 2)
    End Sub
    ''' <summary>
    ''' Sends the text as the user state of a ReportProgress call with 0 percent, so the handler
    ''' must read the text from UserState.
    ''' </summary>
    Private Sub setStatus(ByVal msg As String)
        bgWorker.ReportProgress(0, msg)
    End Sub

    ''' <summary>
    ''' Trims script names through a new data layer for DBName, outside any transaction.
    ''' </summary>
    Public Sub fnTrimScriptName()
        clsDL = New clsDataLayer
        With clsDL
            .DBName = strdbname
            .fnTrimScriptName()
        End With
    End Sub
    Private dtTaxMapping As DataTable
    Public Property TaxMapping() As DataTable
        Get
            Return dtTaxMapping
        End Get
        Set(ByVal value As DataTable)
            dtTaxMapping = value
        End Set
    End Property
    ''' <summary>
    ''' The tax-mapping methods also reuse the current data-layer instance and set only the
    ''' properties they need on it.
    ''' </summary>
    Public Function fnGetBrokerTax_Mapping() As DataTable
        With clsDL
            .DBName = strdbname
            .Broker = strBroker
            Return .fnGetBrokerTax_Mapping
        End With
    End Function
    Public Function fnGetTaxAcForTaxMappig() As DataTable
        With clsDL
            .DBName = strdbname
            .CompanyId = intComID
            Return .fnGetTaxAcForTaxMappig
        End With
    End Function
    ''' <summary>
    ''' Saves the TaxMapping table for Broker. Unlike the script mapping saves, it sends no user id.
    ''' </summary>
    Public Function fnSaveTaxesForMapping() As Boolean
        With clsDL
            .DBName = strdbname
            .TaxMapping = dtTaxMapping
            .Broker = strBroker
            Return .fnSaveTaxesForMapping()
        End With
    End Function

    Public Function fnGetBrokerTax_Mapping_byCompanyId(ByVal intCompanyId As Integer) As DataTable
        With clsDL
            .DBName = strdbname
            .Broker = strBroker
            Return .fnGetBrokerTax_Mapping_byCompanyId(intCompanyId)
        End With
    End Function

    ''' <summary>
    ''' The strBroker parameter hides the Broker field. The broker goes as an argument, and the data
    ''' layer's Broker property is left as it was.
    ''' </summary>
    Public Function fnGetScriptMappingForBroker(ByVal strBroker As String) As DataTable
        With clsDL
            .DBName = strdbname

            Return .fnGetScriptMappingForBroker(strBroker)
        End With
    End Function

    ''' <summary>
    ''' Passes the Broker field as the argument, so Broker must be set before calling.
    ''' </summary>
    Public Function fnGetScriptList() As DataTable
        With clsDL
            .DBName = strdbname

            Return .fnGetScriptList(strBroker)
        End With

    End Function

    ''' <summary>
    ''' Both flags are passed ByRef to the data layer, which reports through them whether the
    ''' dividend account exists and whether its type is right.
    ''' </summary>
    Public Sub prcValidateDIVIDENDAccount(ByRef AcExists As Boolean, ByRef correctType As Boolean)
        clsDL = New clsDataLayer()
        With clsDL
            .DBName = strdbname
            .CompanyId = intComID
            .LoggedCompanyId = intComID
            .prcValidateDIVIDENDAccount(AcExists, correctType)

        End With
    End Sub

    Private strBSEcode As String
    Public Property BSECode() As String
        Get
            Return strBSEcode
        End Get
        Set(value As String)
            strBSEcode = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up scripts for mapping by the BSECode property, on the current data-layer instance.
    ''' </summary>
    Public Function fnGetScriptsForMappingThrBSECODE() As DataTable
        With clsDL
            .DBName = strdbname
            .BSECode = strBSEcode
            Return .fnGetScriptsForMappingThrBSECODE
        End With
    End Function
End Class
