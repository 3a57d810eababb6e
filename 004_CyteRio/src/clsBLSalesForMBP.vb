''' <summary>
''' Holds the inputs and outputs of the sales invoice, sales return, challan and job-work screens,
''' and forwards them to a data-layer object for lookups, saves, edits and deletes. Callers first
''' set properties such as DBName, the company and period IDs and TransactionNo, then call an fn
''' method. That method copies the fields it needs onto the shared clsDLPayment instance and returns
''' the result of one data-layer function. Save, edit and delete methods copy generated numbers and
''' messages back into fields, which the caller reads through TransactionNo, BillNo, ChallanNo,
''' Message and ErrorMsg. Fields persist between calls, so one object can serve a whole screen
''' session.
''' </summary>
Public Class clsBLSalesForMBP
    ''' <summary>
    ''' One data-layer instance is reused by nearly every method here, and no method clears what an
    ''' earlier call assigned on it. A method that does not set a property, say TransNo, therefore
    ''' sends whatever an earlier call left there. fnSaveInvoiceEntry replaces this instance with a
    ''' new one. fnSuggestChallanAndBillNo uses its own temporary instance and leaves this one
    ''' untouched.
    ''' </summary>
    Dim clsDLPayment As New SolleTix.Galnelin.DataLayer.clsDataLayer
    ''' <summary>
    ''' Database name forwarded as DBName on most data-layer calls. Methods assign it before calling
    ''' the data layer, so it must be set through DBName before any fn method runs.
    ''' </summary>
    Dim strDBName As String
    ''' <summary>
    ''' Sent as GrpCoId only by fnSaveInvoiceEntry, fnSaveChallan and
    ''' fnSaveFGProduced_MaterialIssue.
    ''' </summary>
    Private intGrpCoId As Integer
    ''' <summary>
    ''' Read only by fnSaveInvoiceEntry, which passes it together with CashAc to the data layer.
    ''' </summary>
    Private blnCashRecd As Boolean
    Private strCashAc As String
    ''' <summary>
    ''' Sent by fnSaveInvoiceEntry and overwritten from the data layer's CashTransNo once that save
    ''' returns, so after a save it holds the value the data layer reports back.
    ''' </summary>
    Private strCashTransNo As String
    ''' <summary>
    ''' Forwarded unchanged as No by fnSaveInvoiceEntry, next to the two prefix fields.
    ''' </summary>
    Private intNo As Integer
    ''' <summary>
    ''' Together with strCurrent_Prefix, this is sent only by fnSaveInvoiceEntry.
    ''' </summary>
    Private strOrg_Prefix As String
    Private strCurrent_Prefix As String
    Private strOrgParty As String
    ''' <summary>
    ''' Sent as ExcisePer only by fnSaveInvoiceEntry. fnSaveSales and fnEditSales send the excise
    ''' amount and head but no percentage.
    ''' </summary>
    Private dblExcisePer As Double
    Private dblDiscPer As Double
    ''' <summary>
    ''' Sent as PrevAmt by fnSaveSales and fnSaveInvoiceEntry. It is a separate field from
    ''' dblPrevAmount, which goes out as PrevAmount from fnSaveSales and fnEditSales, so callers
    ''' must fill whichever one the chosen save method reads.
    ''' </summary>
    Private dblPrevAmt As Double
    ''' <summary>
    ''' Sent as FormType by fnDeleteEntry, fnSaveInvoiceEntry, fnGetSalesInvoice and
    ''' fnIsDuplicateBill, so those calls depend on FormType being set first.
    ''' </summary>
    Dim StrFormType As String
    ''' <summary>
    ''' Sent as Disp_Thru by fnSaveInvoiceEntry. fnSaveSales and fnEditSales send strDespThrou as
    ''' DespathThrough instead.
    ''' </summary>
    Private strDisp_Thru As String
    Private strLRImgURL As String
    Private strDoc_Thru As String
    Private intCases As Integer
    Private dblWeight As Double
    ''' <summary>
    ''' Table handed to the data layer as TaxDltDt by fnSaveInvoiceEntry. No other method here reads
    ''' it.
    ''' </summary>
    Private dtTaxDltDt As DataTable
    Private strRdPermitNo As String
    Private strExciseGpNo As String
    Private dtExciseGp As Date
    Private strComment As String
    Private strPreExciseDRCR As String
    Private strPreTaxDRCR As String
    ''' <summary>
    ''' Public field as well as the backing store of GpDate, so it can be written either way. It is
    ''' an Integer, not a Date.
    ''' </summary>
    Public intGpDate As Integer
    Private blnInsurance As Boolean
    Private strProTaxDRCR As String
    Private strKasarDRCR As String
    Private dtStartDate As Date
    Private dtEndDate As Date
    ''' <summary>
    ''' Passed to the data layer as SalesType by fnSaveInvoiceEntry.
    ''' </summary>
    Private chrSaleType As Char
    Private dblFinalAmount As Double
    ''' <summary>
    ''' Public field that also backs CostCenter. fnSaveInvoiceEntry is the only method here that
    ''' sends it.
    ''' </summary>
    Public strCostCenter As String
    ''' <summary>
    ''' Public field that also backs StationaryDetails.
    ''' </summary>
    Public dtstationary As DataTable
    Private dblProTaxPer As Double
    Private strKasarHead As String
    Private strItemName As String
    Private strHECessHead As String
    Private strGodown As String
    Private strDrCrNoteDtls As String
    Private dblDrCrNoteAmt As Double
    Private dblPretaxPer As Double
    Public strGpNo As String
    Dim strFileName As String
    Private strTakenBy As String
    Private strDiscountName As String
    Private strAddlDiscountName As String
    Private dblDiscountAmt As Double
    Private dblAddlDiscountAmt As Double
    Private dblAddlDiscPer As Double
    Private strSalesMan As String
    Private strView As String
    ''' <summary>
    ''' Public field behind isLrDate. fnSaveInvoiceEntry sends it twice, once as isLrDate and once
    ''' as isLrDateChecked, so both data-layer properties receive the same flag.
    ''' </summary>
    Public isLrDateChecked As Boolean
    Private strOrdTransNo As String
    ''' <summary>
    ''' Kept as text. fnSaveInvoiceEntry sends Val of it as OrderNo and the raw text as OrderNostr,
    ''' so both numeric and string forms reach the data layer.
    ''' </summary>
    Private strOrderNo As String
    ''' <summary>
    ''' Backs both Doc_ID and DocumentID, so setting either property changes the document ID every
    ''' method sends.
    ''' </summary>
    Private intDocID As Integer
    Private chrMode As Char
    ''' <summary>
    ''' Sent as AgainstFormNo only by fnSaveInvoiceEntry. fnSaveSales and fnEditSales send
    ''' strAgainstFormNo under the same data-layer name.
    ''' </summary>
    Private strAgainstform As String
    Private dtOrderDt As Date
    ''' <summary>
    ''' Forwarded as HdrAmt by fnSaveInvoiceEntry.
    ''' </summary>
    Private dblHdrAmt As Double
    ''' <summary>
    ''' Holds an Integer and is passed unchanged as DueDateInvoice by fnSaveInvoiceEntry.
    ''' </summary>
    Private dtDueDateInvoice As Integer
    Private dtBillDateInvoice As Integer
    Private strPartyHead As String
    ''' <summary>
    ''' Read by fnGetTaxACForItem, which passes it with the item and party names.
    ''' </summary>
    Private blnIsOMS As Boolean
    ''' <summary>
    ''' Used as Sdate by the sales-return validation and grid methods and as Date1 by
    ''' fnGetItemRateOfLastBill. StartDate and EndDate are separate fields read only by
    ''' fnGetSalesInvoice.
    ''' </summary>
    Private dtpSDate As Date
    Private dtpEDate As Date
    ''' <summary>
    ''' Filled from the data layer's ErrorMessage after fnSaveInvoiceEntry, so callers read it
    ''' through ErrorMsg once that save returns.
    ''' </summary>
    Private strErrorMsg As String

    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    Public Property GrpCoId() As Integer
        Get
            Return intGrpCoId
        End Get
        Set(ByVal Value As Integer)
            intGrpCoId = Value
        End Set
    End Property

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
    ''' Table sent to the data layer by fnSaveInvoiceEntry.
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

    Public Property ProTaxPer() As Double
        Get
            Return dblProTaxPer
        End Get
        Set(ByVal Value As Double)
            dblProTaxPer = Value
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

    ''' <summary>
    ''' Property name differs from the public field it exposes; both read and write the same
    ''' Boolean.
    ''' </summary>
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

    ''' <summary>
    ''' Same storage as DocumentID further down; the two properties are interchangeable.
    ''' </summary>
    Public Property Doc_ID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property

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
    ''' Integer-typed, passed as is by fnSaveInvoiceEntry.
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
    ''' Set by fnSaveInvoiceEntry from the data layer's ErrorMessage; other methods here do not
    ''' change it.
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
    ''' Sends the document type, company and period, transaction date, job type and party account,
    ''' then asks for pending orders. fnGetPendingOrderDataSource calls the same data-layer function
    ''' but sets only DBName and the two IDs, so it relies on whatever these other values an earlier
    ''' call left on the shared instance.
    ''' </summary>
    Public Function fnGetPendingOrderDetails() As DataTable
        ' The empty table created here is replaced by the data layer's result, so the caller gets
        ' exactly what fnGetPendingOrderDataSourceMAH returns.
        Dim dtbl As New DataTable
        With clsDLPayment
            .DBName = strDBName
            ' strDocType, set through DocumentType, is sent as Type only here; other methods send
            ' strType from the Type property under the same data-layer name.
            .Type = strDocType
            ' Uses intComID and intPeriodID (CompanyID and PeriodID), not the LoggedIn pair, so a
            ' caller must fill whichever pair the method reads.
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransactionDate = dtTransDate
            .JobType = strJobType
            .Ac_Name = strACName
            dtbl = .fnGetPendingOrderDataSourceMAH()
        End With
        Return dtbl
    End Function

    'Get CC Data Source for Drop Down
    Public Function fnGetCC() As DataTable
        Dim dtbl As New DataTable
        clsDLPayment.DBName = strDBName
        ' Only the database name is passed here, so no company, period or account value is set on
        ' the data layer by this method.
        dtbl = clsDLPayment.fnGetCostCenter()
        Return dtbl
    End Function

    ''' <summary>
    ''' Checks whether strBillNo is already used, passing the logged-in company and period, the
    ''' document ID and the current transaction number. Any exception from the data layer makes the
    ''' function return False, so a failed lookup reads the same as a bill number that was not
    ''' found.
    ''' </summary>
    Public Function fnIsBillNoExist() As Boolean
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedPeriodId = intLoggedInPeriodId
                .LoggedCompanyId = intLoggedInCompanyId
                .Doc_ID = intDocID
                .TransNo = strTransactionNo
                .BillNo = strBillNo
                fnIsBillNoExist = .fnIsBillNoExist()
            End With
        Catch ex As Exception
            fnIsBillNoExist = False
        End Try
    End Function

    Public Function fnGetTDSNatures() As DataTable
        Dim dtbl As New DataTable
        clsDLPayment.DBName = strDBName
        ' Needs only DBName; the result is returned directly to the caller.
        dtbl = clsDLPayment.fnGetTDSNaturesMAH()
        Return dtbl
    End Function

    ''' <summary>
    ''' Returns the combo data set for the current document. fnGetAllSalesComboData sets the same
    ''' four values and calls the same data-layer function, so the two give the same result for the
    ''' same state.
    ''' </summary>
    Public Function fnGetAllDataSourcesForSales() As DataSet
        With clsDLPayment
            .LoggedPeriodId = intPeriodID 'As Integer
            .LoggedCompanyId = intComID 'As Integer
            .Doc_ID = intDocID
            .DBName = strDBName
            fnGetAllDataSourcesForSales = .fnGetAllSalesComboData()
        End With

    End Function
    ''' <summary>
    ''' Fetches one invoice by TransNo within the company and period held in CompanyID and PeriodID.
    ''' </summary>
    Public Function fnGetSingleInvoice() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransNo = strTransactionNo
            fnGetSingleInvoice = .fnGetSingleInvoiceMAH()
        End With
    End Function
    ''' <summary>
    ''' Asks the data layer for the balance of party strACName as on the transaction date, excluding
    ''' nothing itself; the current TransNo is passed along with the date.
    ''' </summary>
    Public Function fnCalculateBalance() As Double
        With clsDLPayment
            .DBName = strDBName
            .Ac_Name = strACName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            ' The date is turned into text with ToString, which formats it using the current
            ' culture.
            .AsOnDate = dtTransDate.ToString()
            .TransNo = strTransactionNo
            Dim dtbltemp As DataTable
            dtbltemp = clsDLPayment.fnCalculateBalance()
            ' A returned Nothing gives a balance of 0. Otherwise the first column of the first row
            ' is converted to Double, so a returned table must hold at least one row.
            If dtbltemp Is Nothing Then
                fnCalculateBalance = 0
            Else
                fnCalculateBalance = dtbltemp.Rows(0).Item(0)
            End If
        End With
    End Function

    ''' <summary>
    ''' Unlike fnIsBillNoExist, this check also sends the party account and has no Try block, so
    ''' data-layer exceptions reach the caller.
    ''' </summary>
    Public Function fnDuplicateBillNo() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .BillNo = strBillNo
            .Doc_ID = intDocID
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            fnDuplicateBillNo = .fnDuplicateBillNoMAH()
        End With
    End Function
    ''' <summary>
    ''' Looks up by party account name alone.
    ''' </summary>
    Public Function fnCCApplicable() As DataTable
        clsDLPayment.DBName = strDBName
        clsDLPayment.Ac_Name = strACName
        fnCCApplicable = clsDLPayment.fnCCApplicableTdsPer()
    End Function
    ''' <summary>
    ''' Deletes by transaction number, bill number, company name and logged-in company. The data
    ''' layer's Message is copied into StrMsg after the call returns, so the caller reads the
    ''' outcome through Message whatever Boolean comes back.
    ''' </summary>
    Public Function fnDeleteTrans() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .Compnay = strCompany
            .BillNo = strBillNo
            .LoggedCompanyId = intLoggedInCompanyId
            fnDeleteTrans = .fnDeleteSalesTrans()
            StrMsg = .Message
        End With
    End Function
    ''' <summary>
    ''' Copies the header, party, tax and transport values and the entry, item, roll, order and GRN
    ''' tables onto the data layer, then saves. When the call returns, the data layer's TransNo,
    ''' BillNo and ChallanNo overwrite the fields here, so a newly created entry's numbers become
    ''' readable through TransactionNo, BillNo and ChallanNo.
    ''' </summary>
    Public Function fnSaveSales() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .Doc_ID = intDocID
            ' .Date drops the time of day, so a transaction set to 14:30 is sent as midnight of
            ' that day. fnSaveInvoiceEntry sends the value with its time.
            .TransactionDate = Me.dtTransDate.Date
            .BillNo = strBillNo
            ' BillDate and ChallanDate are String fields, so ToString passes their text through.
            ' They must be set, even to an empty string, before this call, because calling
            ' ToString on a Nothing String throws.
            .BillDate = dtBillDate.ToString
            ' The cheque number and cheque date receive the bill number and bill date, so both
            ' pairs carry identical values.
            .ChequeNo = strBillNo
            .ChequeDate = dtBillDate.ToString
            .ChallanNo = strChallanNo
            .ChallanDt = dtChallanDate.ToString
            .IsMemo = blnMemo
            .AuditRemark = strAuditRemark
            .Lock_Status = Me.blnLockStatus
            .UserId = IntUserID
            .LoggedCompanyId = intComID
            .LoggedPeriodId = Me.intPeriodID
            .DR_CR = strDRCR
            ' Both current and previous DR_CR, amount and account name are sent, so a caller
            ' editing an entry must keep the earlier values in PrevDR_CR, PrevAmount and
            ' PrevAccountName.
            .PrevDR_CR = Me.strPrevDRCR
            .Amount = dblAmount
            .PrevAmount = dblPrevAmount
            .Narration = Me.strNarration
            .Ac_Name = strACName
            .SalesHead = strSalesHead
            .PrevAcName = strPrevAcName
            .EntryTable = dtEntryDetails
            .ItemDetails = DtItemDetails
            .RollDetails = DtRollDetails
            .OrderDetails = DtOrderDetails
            .LRNO = strLRNO
            .LRDate = dtLRDate
            .VehicleNo = strVehNo
            .IssueTime = dblIssueTime
            .DespathThrough = strDespThrou
            .FrieghtDetails = strFrieghtDetails
            .ExciseHead = strExciseHead
            .ExciseAmount = dblExciseAmt
            .CessAmt = dblCessAmt
            .HECessAmt = dblHECessAmt
            .PreTaxHead = strPreTaxHead
            .ProTaxHead = strProTaxHead
            .PreTaxAmt = dblPreTaxAmt
            .ProTaxAmt = dblProTaxAmt
            .TaxAmt = dblTaxAmt
            .TaxHead = strTaxHead
            .KasarAmt = dblKasarAmt
            .Type = strType
            .JobType = strJobType
            .ItemType = strItemType
            .AgainstFormNo = strAgainstFormNo
            .GRNDetails = DtGRNDetails
            .GRNNos = strGRNNos
            ' PrevAmt and OrgParty are sent here and by fnSaveInvoiceEntry but not by fnEditSales.
            .PrevAmt = dblPrevAmt
            .OrgParty = strOrgParty
            fnSaveSales = .fnSaveSalesMAH()
            ' Message is taken first, then the numbers, all from the same data-layer object the
            ' save just used.
            StrMsg = .Message
            strTransactionNo = .TransNo
            strBillNo = .BillNo
            strChallanNo = .ChallanNo
        End With
    End Function

    ''' <summary>
    ''' The new DataSet is replaced by the data layer's result; only TransNo and DBName are set.
    ''' </summary>
    Public Function fnGetExpenceDetails() As DataSet
        fnGetExpenceDetails = New DataSet()
        clsDLPayment.TransNo = strTransactionNo
        clsDLPayment.DBName = strDBName
        fnGetExpenceDetails = clsDLPayment.fnGetExpenceDetailsForMBP()
    End Function
    ''' <summary>
    ''' Builds the criteria-builder field list for view strView and returns only the first table, so
    ''' the returned DataSet must contain at least one table.
    ''' </summary>
    Public Function fnGetFields() As DataTable
        Dim dstemp As New DataSet()
        clsDLPayment.DBName = strDBName
        clsDLPayment.View = strView
        dstemp = clsDLPayment.fnGetFieldsForCriteriaBuilder()
        fnGetFields = dstemp.Tables(0)
    End Function

    ' function to get transaction to jump in edit window of trans screen
    Public Function fnGetAllTransactions() As DataTable
        Dim dtbl As New DataTable
        With clsDLPayment
            .DBName = strDBName
            .Criteria = strCriteria
            .Doc_ID = intDocID
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .ItemType = strItemType
            .Doc_ID = intDocID
            ' This overwrites View on the shared instance; fnGetFields, fngetDataSourceOnLoad and
            ' fngetChallanParty reassign it from strView before their own calls.
            .View = "vwSaleEntry"
            dtbl = .fnGetAllSalesTransactionsMAH()
        End With
        Return dtbl
    End Function

    ''' <summary>
    ''' Master help is chosen by strType alone.
    ''' </summary>
    Public Function fnGetHelpFromMaster() As DataTable
        fnGetHelpFromMaster = New DataTable
        With clsDLPayment
            .DBName = strDBName
            .Type = strType
            fnGetHelpFromMaster = .fnGetHelpFromMaster()
        End With
    End Function

    ''' <summary>
    ''' Loads the narration of the previous entry into strNarration, which the caller reads through
    ''' Narration. An empty result sets it to an empty string rather than leaving the old text.
    ''' </summary>
    Public Sub prcGetPreviousEntry()
        Dim dtbl As New DataTable
        With clsDLPayment

            .DBName = strDBName
            dtbl = .fnGetPreviousEntry()
            If dtbl.Rows.Count > 0 Then
                ' Reads the TRH_Narration column of the first row; only that row is used even if
                ' more come back.
                strNarration = dtbl.Rows(0).Item("TRH_Narration")
            Else
                strNarration = ""
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same as prcGetPreviousEntry but passes the party account first, so the narration comes from
    ''' the data layer's account-based lookup.
    ''' </summary>
    Public Sub prcGetPreviousAcEntry()
        Dim dtbl As New DataTable
        With clsDLPayment

            .DBName = strDBName
            .Ac_Name = strACName
            dtbl = .fnGetPreviousAcEntry()
            If dtbl.Rows.Count > 0 Then
                strNarration = dtbl.Rows(0).Item("TRH_Narration")
            Else
                strNarration = ""
            End If
        End With
    End Sub
    ''' <summary>
    ''' Returns the voucher for TransNo. Any exception yields Nothing instead of the empty DataSet
    ''' created first, so callers should test for Nothing.
    ''' </summary>
    Public Function fnGetSingleVoucher() As DataSet
        fnGetSingleVoucher = New DataSet()
        Try
            With clsDLPayment
                .DBName = strDBName

                .TransNo = strTransactionNo
                fnGetSingleVoucher = .fnGetSingleVoucherMAH()
            End With
        Catch ex As Exception

            fnGetSingleVoucher = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls the same data-layer function as fnGetPendingOrderDetails but sets only DBName and the
    ''' company and period, leaving Type, TransactionDate, JobType and Ac_Name as they already stand
    ''' on the shared instance.
    ''' </summary>
    Public Function fnGetPendingOrderDataSource() As DataTable
        fnGetPendingOrderDataSource = New DataTable
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = Me.intComID
            .LoggedPeriodId = Me.intPeriodID
            fnGetPendingOrderDataSource = .fnGetPendingOrderDataSourceMAH()
        End With
    End Function

    ''' <summary>
    ''' Stock-in-hand rolls are requested with transaction date, item type and job type plus the
    ''' current TransNo.
    ''' </summary>
    Public Function fnGetStockinHandItemRolls() As DataSet
        fnGetStockinHandItemRolls = New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransactionDate = dtTransDate
            .ItemType = strItemType
            .JobType = strJobType
            .TransNo = strTransactionNo
            fnGetStockinHandItemRolls = .fnGetStockinHandItemRollsMAH()
        End With
    End Function

    ''' <summary>
    ''' Uses the same filters as fnGetStockinHandItemRolls except TransNo, which it does not set.
    ''' </summary>
    Public Function fnGetItemsForSale() As DataSet
        fnGetItemsForSale = New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransactionDate = dtTransDate
            .ItemType = strItemType
            .JobType = strJobType
            fnGetItemsForSale = .fnGetItemsForSaleMAH()


        End With
    End Function

    ''' <summary>
    ''' Item master data is filtered by company and period from CompanyID and PeriodID.
    ''' </summary>
    Public Function fnGetItemMasterData() As DataTable
        fnGetItemMasterData = New DataTable
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            fnGetItemMasterData = .fnGetItemMasterDataMAH()
        End With
    End Function

    ''' <summary>
    ''' Uses a temporary data-layer object, so the suggestion does not disturb values set on
    ''' clsDLPayment. The sales head and transaction date are sent with the company and period.
    ''' </summary>
    Public Function fnSuggestChallanAndBillNo() As DataTable
        With New SolleTix.Galnelin.DataLayer.clsDataLayer
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .SalesHead = strSalesHead
            .TransactionDate = dtTransDate
            fnSuggestChallanAndBillNo = .fnSuggestChallanAndBillNoMAH()

        End With
    End Function

    'For showing data in edit window 
    Public Function fnGetSales() As DataSet
        ' Loads the saved sale by transaction number and item type.
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .ItemType = strItemType
            fnGetSales = .fnGetSalesMAH()
        End With
    End Function

    ''' <summary>
    ''' Pending orders for editing are fetched with the current TransNo, date and party, unlike
    ''' fnGetPendingOrderDataSource.
    ''' </summary>
    Public Function fnGetPendingOrderForEdit() As DataTable
        fnGetPendingOrderForEdit = New DataTable
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransNo = strTransactionNo
            .TransactionDate = dtTransDate
            .Ac_Name = strACName
            fnGetPendingOrderForEdit = .fnGetPendingOrderForEditMAH()
        End With
    End Function
    ''' <summary>
    ''' Sends the same values as fnSaveSales except PrevAmt and OrgParty, then calls the edit
    ''' routine. Message, TransNo, BillNo and ChallanNo are copied back the same way, so the caller
    ''' reads results through the same properties after either call.
    ''' </summary>
    Public Function fnEditSales() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .Doc_ID = intDocID
            ' Time of day is dropped here as in fnSaveSales.
            .TransactionDate = dtTransDate.Date
            .BillNo = strBillNo
            .BillDate = dtBillDate.ToString
            .ChequeNo = strBillNo
            .ChequeDate = dtBillDate.ToString
            .ChallanNo = strChallanNo
            .ChallanDt = dtChallanDate.ToString
            .IsMemo = blnMemo
            .AuditRemark = strAuditRemark
            .Lock_Status = blnLockStatus
            .UserId = IntUserID
            .LoggedCompanyId = intComID
            .LoggedPeriodId = Me.intPeriodID
            .DR_CR = strDRCR
            .PrevDR_CR = Me.strPrevDRCR
            .Amount = dblAmount
            .PrevAmount = dblPrevAmount
            .Narration = Me.strNarration
            .Ac_Name = strACName
            .SalesHead = strSalesHead
            .PrevAcName = strPrevAcName
            .EntryTable = dtEntryDetails
            .ItemDetails = DtItemDetails
            .RollDetails = DtRollDetails
            .OrderDetails = DtOrderDetails
            .LRNO = strLRNO
            .LRDate = dtLRDate
            .VehicleNo = strVehNo
            .IssueTime = dblIssueTime
            .DespathThrough = strDespThrou
            .FrieghtDetails = strFrieghtDetails
            .ExciseHead = strExciseHead
            .ExciseAmount = dblExciseAmt
            .CessAmt = dblCessAmt
            .HECessAmt = dblHECessAmt
            .PreTaxHead = strPreTaxHead
            .ProTaxHead = strProTaxHead
            .PreTaxAmt = dblPreTaxAmt
            .ProTaxAmt = dblProTaxAmt
            .TaxAmt = dblTaxAmt
            .TaxHead = strTaxHead
            .KasarAmt = dblKasarAmt
            .Type = strType
            .JobType = strJobType
            .ItemType = strItemType
            .AgainstFormNo = strAgainstFormNo
            .GRNDetails = DtGRNDetails
            .GRNNos = strGRNNos
            fnEditSales = .fnEditSalesMAH()
            StrMsg = .Message
            strTransactionNo = .TransNo
            strBillNo = .BillNo
            strChallanNo = .ChallanNo
        End With
    End Function

    ''' <summary>
    ''' Sends the bill number as InvoiceNo and returns the data layer's string answer unchanged.
    ''' </summary>
    Public Function fnChkSalesDelete() As String
        clsDLPayment.DBName = strDBName
        clsDLPayment.InvoiceNo = strBillNo
        fnChkSalesDelete = clsDLPayment.fnChkSalesDeleteMAH()
    End Function

    ''' <summary>
    ''' Dispatch options use the logged-in company and period. An exception returns Nothing.
    ''' </summary>
    Public Function fnGetDispatchThro() As DataTable
        fnGetDispatchThro = New DataTable()
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intLoggedInCompanyId
                .LoggedPeriodId = intLoggedInPeriodId
                fnGetDispatchThro = .fnGetDispatchThroForMBP()
            End With
        Catch ex As Exception

            fnGetDispatchThro = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends transaction number and item type and returns the data layer's DataSet directly.
    ''' </summary>
    Public Function fnGetPurchase() As DataSet
        clsDLPayment.DBName = strDBName
        clsDLPayment.TransNo = strTransactionNo
        clsDLPayment.ItemType = strItemType
        Return clsDLPayment.fnGetPurchase
    End Function

    Public Function fnGetImType() As DataSet
        fnGetImType = New DataSet
        clsDLPayment.DBName = strDBName
    End Function

    ''' <summary>
    ''' Deletes by FormType, company name, logged-in company and TransNo. StrMsg is copied from
    ''' Message afterwards, as in fnDeleteTrans.
    ''' </summary>
    Public Function fnDeleteEntry() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .FormType = StrFormType
            .LoggedCompanyId = intLoggedInCompanyId
            .TransNo = strTransactionNo
            .Compnay = strCompany
            fnDeleteEntry = .fnDeleteEntryMAH()
            StrMsg = .Message
        End With
    End Function

    ''' <summary>
    ''' Credit days are looked up for party strACName within the logged-in company.
    ''' </summary>
    Public Function fnGetCrDays() As DataSet
        fnGetCrDays = New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            fnGetCrDays = .fnGetCrDays()

        End With

    End Function
    ''' <summary>
    ''' Sent as NetAmt only by fnSaveInvoiceEntry.
    ''' </summary>
    Private dblNetAmt As Double
    Public Property NetAmt() As Double
        Get
            Return dblNetAmt
        End Get
        Set(ByVal Value As Double)
            dblNetAmt = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as TaxableAmt only by fnSaveInvoiceEntry.
    ''' </summary>
    Private dblTaxableAmt As Double
    Public Property TaxableAmt() As Double
        Get
            Return dblTaxableAmt
        End Get
        Set(ByVal Value As Double)
            dblTaxableAmt = Value
        End Set
    End Property

    ''' <summary>
    ''' Saves an invoice together with discounts, taxes, cash and prefix data. After the call it
    ''' copies TransNo, BillNo, FileName, ErrorMessage, Message and CashTransNo back into fields, so
    ''' the caller reads the saved numbers, file name and any error through the matching properties.
    ''' </summary>
    Public Function fnSaveInvoiceEntry() As Boolean
        ' A new data-layer object is created before the save, so no property set by earlier
        ' lookups reaches this call. The new object stays in clsDLPayment, so methods called
        ' afterwards no longer see anything assigned to the old one.
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer()
        With clsDLPayment
            .DBName = strDBName
            .Compnay = strCompany
            .GrpCoId = intGrpCoId
            .TransactionDate = Me.dtTransDate
            .CashTransNo = strCashTransNo
            .TransNo = strTransactionNo
            .SalesHead = strSalesHead
            .Scheme = strScheme
            .BillNo = strBillNo
            ' BillDate and ChallanDate go out here as the raw strings, without ToString.
            .BillDate = dtBillDate
            .Ac_Name = strACName
            .OrdTransNo = strOrdTransNo
            ' Val keeps the leading numeric part of the text, so "12A" becomes 12 and an empty
            ' string becomes 0; the full text is still sent as OrderNostr.
            .OrderNo = Val(strOrderNo)
            .OrderDate = dtOrderDt
            .LRNO = strLRNO
            .isLrDate = isLrDateChecked
            .LRDate = dtLRDate
            .Disp_Thru = strDisp_Thru
            .FileName = strFileName
            .TakenBy = strTakenBy
            .DueDateInvoice = dtDueDateInvoice
            .CostCenter = strCostCenter
            .Godown = strGodown
            .SalesMan = strSalesMan
            .Insurance = blnInsurance
            .Lock_Status = blnLockStatus
            .ItemDetails = DtItemDetails
            .NetAmt = dblNetAmt

            ' This save uses LoggedInCompanyId and LoggedInPeriodId, not CompanyID and PeriodID.
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .FormType = Me.StrFormType

            .DiscountName = strDiscountName
            .DiscountAmt = dblDiscountAmt
            .DiscPer = dblDiscPer
            .AddlDiscountName = strAddlDiscountName
            .AddlDiscountAmt = dblAddlDiscountAmt
            .AddlDiscPer = dblAddlDiscPer

            .PreTaxHead = strPreTaxHead
            .PreTaxAmt = dblPreTaxAmt
            .TaxHead = strTaxHead
            .TaxAmt = dblTaxAmt
            .ProTaxHead = strProTaxHead
            .ProTaxAmt = dblProTaxAmt
            .KasarAmt = dblKasarAmt
            .FinalAmount = dblFinalAmount
            .Doc_ID = intDocID
            ' strAgainstform, not strAgainstFormNo, supplies AgainstFormNo here.
            .AgainstFormNo = strAgainstform
            .DR_CR = strDRCR
            .PreTaxDRCR = strPreTaxDRCR
            .ProTaxDRCR = strProTaxDRCR
            .KasarDRCR = strKasarDRCR
            .KasarHead = strKasarHead
            .Narration = Me.strNarration
            .DiscountName = strDiscountName
            .DiscountAmt = dblDiscountAmt
            .ExciseAmount = dblExciseAmt
            .ExciseHead = strExciseHead
            .ExcisePer = dblExcisePer
            ' The Char set through SaleType goes out as SalesType.
            .SalesType = chrSaleType
            .UserId = IntUserID
            .HdrAmt = dblHdrAmt
            .TaxDltDt = dtTaxDltDt
            .PrevAmt = dblPrevAmt
            .OrgParty = strOrgParty
            .ChallanNo = strChallanNo
            .Challandate = dtChallanDate
            .OrderNostr = strOrderNo
            .OrderDate = dtOrderDt
            .DiscPer = dblDiscPer
            .ExcisePer = dblExcisePer
            .ExciseHead = strExciseHead
            .ExciseAmount = dblExciseAmt
            .isLrDateChecked = isLrDateChecked
            .ItemDetails = DtItemDetails
            ' edit details

            .Org_prefix = strOrg_Prefix
            .No = intNo
            .CashRecd = blnCashRecd
            .CashAc = strCashAc
            .Compnay = strCompany
            .Current_Prefix = Me.strCurrent_Prefix
            .GRNDetails = DtGRNDetails
            .TaxableAmt = dblTaxableAmt
            ' Results are read back only after the save returns; an exception from the data layer
            ' leaves all these fields unchanged.
            fnSaveInvoiceEntry = .fnSaveInvoiceEntryforMBP()
            strTransactionNo = .TransNo
            strBillNo = .BillNo
            strFileName = .FileName
            strErrorMsg = .ErrorMessage
            StrMsg = .Message
            strErrorMsg = .ErrorMessage
            strCashTransNo = .CashTransNo
        End With
    End Function

    Public Function fnImportStationaryTrans() As DataSet
        Dim dstemp As New DataSet()
        With clsDLPayment
        End With
        Return dstemp
    End Function
    Public Function fnImportStationarydtl() As DataSet
        Dim dstemp As New DataSet()
        clsDLPayment.TransNo = strTransactionNo
        Return dstemp
    End Function
    Public Function fnImportSampleItemdtl() As DataSet
        Dim dstemp As New DataSet()
        clsDLPayment.TransNo = strTransactionNo
        Return dstemp
    End Function
    Public Function fnGetStationeryDtl() As DataSet
        With clsDLPayment
        End With
    End Function
    ''' <summary>
    ''' Sample items for import use the logged-in company and period.
    ''' </summary>
    Public Function fnGetSampleForImport() As DataSet
        fnGetSampleForImport = New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .LoggedPeriodId = intLoggedInPeriodId
            .LoggedCompanyId = intLoggedInCompanyId
            fnGetSampleForImport = .fnGetSampleForImportForMBP()
        End With
    End Function
    ''' <summary>
    ''' Invoice lists are filtered by StartDate and EndDate (not SDate and EDate), party, criteria
    ''' and FormType.
    ''' </summary>
    Public Function fnGetSalesInvoice() As DataSet
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .Doc_ID = intDocID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Ac_Name = strACName
            .Criteria = strCriteria
            .FormType = StrFormType
            fnGetSalesInvoice = .fnGetSalesInvoiceForMBP()
        End With
    End Function
    ''' <summary>
    ''' Item details are chosen by strType alone.
    ''' </summary>
    Public Function fnGetItemDtl() As DataSet
        Dim dstemp As New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .Type = strType
            dstemp = .fnGetItemDtlForMBP()
        End With
        Return dstemp
    End Function

    Public Function fnGetAllSalesComboData() As DataSet
        With clsDLPayment
            .DBName = strDBName
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = intDocID
            fnGetAllSalesComboData = .fnGetAllSalesComboData()
        End With
    End Function

    ''' <summary>
    ''' Dispatch documents are looked up by party account only.
    ''' </summary>
    Public Function fnGetDispatchDocument() As DataSet
        fnGetDispatchDocument = New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .Ac_Name = strACName
            fnGetDispatchDocument = .fnGetDispatchDocumentForMBP()
        End With
    End Function

    ''' <summary>
    ''' Order numbers are requested with strType and TransNo for the company and period. Exceptions
    ''' return Nothing.
    ''' </summary>
    Public Function fnGetOrderNo() As DataTable
        fnGetOrderNo = New DataTable()
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .Type = strType
                .TransNo = strTransactionNo
                fnGetOrderNo = .fnGetOrderNoForMBP()
            End With
        Catch ex As Exception
            fnGetOrderNo = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the order number linked to the current transaction as a string.
    ''' </summary>
    Public Function fnGetInvOrderNo() As String
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            fnGetInvOrderNo = .fnGetInvOrderNoForMBP()
        End With
    End Function

    ''' <summary>
    ''' Order item detail uses the transaction date as well as TransNo. Exceptions return Nothing.
    ''' </summary>
    Public Function fnGetOrderItemDtl() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .TransNo = strTransactionNo
                .TransactionDate = dtTransDate
                fnGetOrderItemDtl = .fnGetOrderItemDtlForMBP()
            End With
        Catch ex As Exception
            fnGetOrderItemDtl = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends only the scheme name; exceptions return Nothing.
    ''' </summary>
    Public Function fnIsItemUnderSCHEME() As DataTable
        Try
            With clsDLPayment
                .DBName = strDBName
                .Scheme = strScheme
                fnIsItemUnderSCHEME = .fnIsItemUnderSchemeForMBP()
            End With
        Catch ex As Exception
            fnIsItemUnderSCHEME = Nothing
        End Try
    End Function

    Public Function fnItemUnderSCHEME() As DataTable
        Try
            clsDLPayment.DBName = strDBName
        Catch ex As Exception
            fnItemUnderSCHEME = Nothing
        End Try
    End Function

    Public Function fngetDiscountPer() As DataTable
        Try
            clsDLPayment.DBName = strDBName
        Catch ex As Exception
            fngetDiscountPer = Nothing
        End Try
    End Function

    Public Function fnGETTAXASPERITEM() As DataTable
        fnGETTAXASPERITEM = New DataTable()
        Try
            clsDLPayment.DBName = strDBName
        Catch ex As Exception
            fnGETTAXASPERITEM = Nothing
        End Try
    End Function

    Public Function fnIsMainGodown() As Boolean
        Try
            With clsDLPayment
            End With
        Catch ex As Exception
            fnIsMainGodown = False
        End Try
    End Function

    Public Function fnIsDiscApp() As DataTable
        Try
            With clsDLPayment
            End With
        Catch ex As Exception
            fnIsDiscApp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the logged-in company with TransNo. Exceptions return Nothing instead of the empty
    ''' DataSet.
    ''' </summary>
    Public Function fnGetSalesDetails() As DataSet
        fnGetSalesDetails = New DataSet()
        Try
            With clsDLPayment
                .DBName = strDBName
                .TransNo = strTransactionNo
                .LoggedCompanyId = intLoggedInCompanyId
                fnGetSalesDetails = .fnGetSalesDetailsForMAH()
            End With
        Catch ex As Exception
            fnGetSalesDetails = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sales-return details need only TransNo; exceptions return Nothing.
    ''' </summary>
    Public Function fnGetSalesRetDetails() As DataSet
        fnGetSalesRetDetails = New DataSet()
        Try
            With clsDLPayment
                .DBName = strDBName
                .TransNo = strTransactionNo
                fnGetSalesRetDetails = .fnGetSalesRetDetailsForMBP()
            End With
        Catch ex As Exception
            fnGetSalesRetDetails = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Report data for one invoice comes from CompanyID, PeriodID and TransNo. Exceptions return
    ''' Nothing.
    ''' </summary>
    Public Function fnGetReportSourceForSingleInvoice() As DataSet
        fnGetReportSourceForSingleInvoice = New DataSet()
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .TransNo = strTransactionNo
                fnGetReportSourceForSingleInvoice = .fnGetReportSourceForSingleInvoiceForMBP()
            End With
        Catch ex As Exception
            fnGetReportSourceForSingleInvoice = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Asks the data layer whether the document ID is set to print after saving. An exception gives
    ''' False.
    ''' </summary>
    Public Function fnIsPrintVouchAfterSave() As Boolean
        Try
            With clsDLPayment
                .DBName = strDBName
                .Doc_ID = intDocID
                fnIsPrintVouchAfterSave = .fnIsPrintVouchAfterSaveForMBP()
            End With
        Catch ex As Exception
            fnIsPrintVouchAfterSave = False
        End Try
    End Function

    ''' <summary>
    ''' Reference bill numbers are chosen by document ID.
    ''' </summary>
    Public Function fnGetRefBillNo() As DataSet
        fnGetRefBillNo = New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .Doc_ID = intDocID
            fnGetRefBillNo = .fnGetRefBillNoForMBP()
        End With
    End Function

    ''' <summary>
    ''' Sends item name, the IsOMS flag and party account to find the tax account. Exceptions return
    ''' Nothing.
    ''' </summary>
    Public Function fnGetTaxACForItem() As DataTable
        Try
            With clsDLPayment
                .DBName = strDBName
                .ItemName = strItemName
                .IsOMS = blnIsOMS
                .Ac_Name = strACName
                fnGetTaxACForItem = .fnGetTaxACForItemForMBP()
            End With
        Catch ex As Exception
            fnGetTaxACForItem = Nothing
        End Try
    End Function

    Public Function fnGetCuttOffDate() As DataTable
        Try
            clsDLPayment.DBName = strDBName
        Catch ex As Exception
            fnGetCuttOffDate = Nothing
        End Try
    End Function

    Public Function fnIsCatalogItem() As Boolean
        Try
            clsDLPayment.DBName = strDBName
        Catch ex As Exception
            fnIsCatalogItem = False
        End Try
    End Function

    ''' <summary>
    ''' Cash head is looked up for the logged-in company only.
    ''' </summary>
    Public Function fngetCashHead() As String
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            fngetCashHead = .fngetCashHeadForMAH()
        End With
    End Function

    Public Function fngetAutocompleteDataSourcefornim() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                fngetAutocompleteDataSourcefornim = .fnGetAutoCompleteDataSourceForNim()
            End With
        Catch ex As Exception
            fngetAutocompleteDataSourcefornim = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses CompanyID (intComID) rather than LoggedInCompanyId, along with the party account.
    ''' </summary>
    Public Function fnFillTaxAcforSaPurExp() As DataTable
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .Ac_Name = strACName
                fnFillTaxAcforSaPurExp = .fnFillTaxAcforSaPurExp()
            End With
        Catch ex As Exception
            fnFillTaxAcforSaPurExp = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sent by fnSaveInvoiceEntry and fnIsItemUnderSCHEME.
    ''' </summary>
    Private strScheme As String
    Public Property Scheme() As String
        Get
            Return strScheme
        End Get
        Set(ByVal Value As String)
            strScheme = Value
        End Set
    End Property


    ''' <summary>
    ''' One of two company ID fields. Methods differ in whether they send this or intComID, so both
    ''' may need setting for a screen that calls several methods.
    ''' </summary>
    Private intLoggedInCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property

    ''' <summary>
    ''' Period counterpart of LoggedInCompanyId; intPeriodID is the other period field.
    ''' </summary>
    Private intLoggedInPeriodId As Integer
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInPeriodId = Value
        End Set
    End Property


    ''' <summary>
    ''' Second name for the same document ID as Doc_ID.
    ''' </summary>
    Public Property DocumentID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent only by fnGetPendingOrderDetails, as the data layer's Type.
    ''' </summary>
    Private strDocType As String
    Public Property DocumentType() As String
        Get
            Return strDocType
        End Get
        Set(ByVal Value As String)
            strDocType = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as Type by the save and edit methods, help lookup, item detail and order number
    ''' lookups.
    ''' </summary>
    Private strType As String
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    ''' <summary>
    ''' Party account name sent as Ac_Name by many methods, including balance, credit days, saves
    ''' and challans.
    ''' </summary>
    Private strACName As String
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property

    ''' <summary>
    ''' Sales head used by the saves, the bill number suggestion and both bill number generators.
    ''' </summary>
    Private strSalesHead As String
    Public Property SalesHead() As String
        Get
            Return strSalesHead
        End Get
        Set(ByVal Value As String)
            strSalesHead = Value
        End Set
    End Property

    ''' <summary>
    ''' Earlier account name, sent as PrevAcName by fnSaveSales and fnEditSales.
    ''' </summary>
    Private strPrevAcName As String
    Public Property PrevAccountName() As String
        Get
            Return strPrevAcName
        End Get
        Set(ByVal Value As String)
            strPrevAcName = Value
        End Set
    End Property

    ''' <summary>
    ''' Company ID read by the methods that use CompanyID instead of LoggedInCompanyId, such as
    ''' fnGetSingleInvoice and fnGetGRNDetails.
    ''' </summary>
    Private intComID As Integer
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property

    Private strPrefix As String
    Public Property Prefix() As String
        Get
            Return strPrefix
        End Get
        Set(ByVal value As String)
            strPrefix = value
        End Set
    End Property
    Private intPeriodID As Integer
    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal Value As Integer)
            intPeriodID = Value
        End Set
    End Property
    ''' <summary>
    ''' Transaction date; fnSaveSales and fnEditSales send only its date part, while other methods
    ''' send it whole.
    ''' </summary>
    Private dtTransDate As Date
    Public Property TransactionDate() As Date
        Get
            Return dtTransDate
        End Get
        Set(ByVal Value As Date)
            dtTransDate = Value
        End Set
    End Property
    Private intTrhID As Integer
    Public Property TransHdrID() As Integer
        Get
            Return intTrhID
        End Get
        Set(ByVal Value As Integer)
            intTrhID = Value
        End Set
    End Property

    ''' <summary>
    ''' Debit or credit marker sent by all three invoice saves.
    ''' </summary>
    Private strDRCR As String
    Public Property DR_CR() As String
        Get
            Return strDRCR
        End Get
        Set(ByVal Value As String)
            strDRCR = Value
        End Set
    End Property
    ''' <summary>
    ''' Earlier DR_CR value, paired with PrevAmount by fnSaveSales and fnEditSales.
    ''' </summary>
    Private strPrevDRCR As String
    Public Property PrevDR_CR() As String
        Get
            Return strPrevDRCR
        End Get
        Set(ByVal Value As String)
            strPrevDRCR = Value
        End Set
    End Property


    Private IntCCID As Integer
    Public Property CC_ID() As Integer
        Get
            Return IntCCID
        End Get
        Set(ByVal Value As Integer)
            IntCCID = Value
        End Set
    End Property

    Private dblAmount As Double
    Public Property Amount() As Double
        Get
            Return dblAmount
        End Get
        Set(ByVal Value As Double)
            dblAmount = Value
        End Set
    End Property


    Private dblPrevAmount As Double
    Public Property PrevAmount() As Double
        Get
            Return dblPrevAmount
        End Get
        Set(ByVal Value As Double)
            dblPrevAmount = Value
        End Set
    End Property

    Private strPaidTo As String
    Public Property Paid_To() As String
        Get
            Return strPaidTo
        End Get
        Set(ByVal Value As String)
            strPaidTo = Value
        End Set
    End Property
    Private strAuditRemark As String
    Public Property AuditRemark() As String
        Get
            Return strAuditRemark
        End Get
        Set(ByVal Value As String)
            strAuditRemark = Value
        End Set
    End Property

    Private blnMemo As Boolean
    Public Property IsMemo() As Boolean
        Get
            Return blnMemo
        End Get
        Set(ByVal Value As Boolean)
            blnMemo = Value
        End Set
    End Property

    Private blnLockStatus As Boolean
    Public Property Lock_Status() As Boolean
        Get
            Return blnLockStatus
        End Get
        Set(ByVal Value As Boolean)
            blnLockStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' Both input and output: the save and edit methods replace it with the data layer's BillNo
    ''' after they return.
    ''' </summary>
    Private strBillNo As String
    Public Property BillNo() As String
        Get
            Return strBillNo
        End Get
        Set(ByVal value As String)
            strBillNo = value
        End Set
    End Property
    ''' <summary>
    ''' Replaced from the data layer after fnSaveSales, fnEditSales, fnSaveChallan and
    ''' fnSaveFGProduced_MaterialIssue.
    ''' </summary>
    Private strChallanNo As String
    Public Property ChallanNo() As String
        Get
            Return strChallanNo
        End Get
        Set(ByVal Value As String)
            strChallanNo = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a String despite its prefix, and passed as text to the data layer.
    ''' </summary>
    Private dtBillDate As String
    Public Property BillDate() As String
        Get
            Return dtBillDate
        End Get
        Set(ByVal Value As String)
            dtBillDate = Value
        End Set
    End Property

    ''' <summary>
    ''' String field; fnSaveInvoiceEntry sends it as Challandate and the other saves as ChallanDt.
    ''' </summary>
    Private dtChallanDate As String
    Public Property ChallanDate() As String
        Get
            Return dtChallanDate
        End Get
        Set(ByVal Value As String)
            dtChallanDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Entry table sent as EntryTable by fnSaveSales and fnEditSales.
    ''' </summary>
    Private dtEntryDetails As DataTable
    Public Property EntryTable() As DataTable
        Get
            Return dtEntryDetails
        End Get
        Set(ByVal Value As DataTable)
            dtEntryDetails = Value
        End Set
    End Property

    Private IntUserID As Integer
    Public Property UserID() As Integer
        Get
            Return IntUserID
        End Get
        Set(ByVal Value As Integer)
            IntUserID = Value
        End Set
    End Property
    Private strDelIDs As String
    Public Property DeletedIds() As String
        Get
            Return strDelIDs
        End Get
        Set(ByVal Value As String)
            strDelIDs = Value
        End Set
    End Property

    Private intTrdID As Integer
    Public Property FirstTrdID() As Integer
        Get
            Return intTrdID
        End Get
        Set(ByVal Value As Integer)
            intTrdID = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent by the three invoice saves. prcGetPreviousEntry and prcGetPreviousAcEntry overwrite it.
    ''' </summary>
    Private strNarration As String
    Public Property Narration() As String
        Get
            Return strNarration
        End Get
        Set(ByVal Value As String)
            strNarration = Value
        End Set
    End Property
    ''' <summary>
    ''' Input and output: saves replace it with the data layer's TransNo, so a new entry's number is
    ''' read here after saving.
    ''' </summary>
    Private strTransactionNo As String
    Public Property TransactionNo() As String
        Get
            Return strTransactionNo
        End Get
        Set(ByVal Value As String)
            strTransactionNo = Value
        End Set
    End Property

    Private strRemarks As String
    Public Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(ByVal Value As String)
            strRemarks = Value
        End Set
    End Property

    ''' <summary>
    ''' Filter text passed as Criteria to the transaction list, invoice list and grid methods.
    ''' </summary>
    Private strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property

    Private blnNarComPeriod As Boolean
    Public Property ConsiderComPeriodForNar() As Boolean
        Get
            Return blnNarComPeriod
        End Get
        Set(ByVal Value As Boolean)
            blnNarComPeriod = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the data layer's Message after saves, edits and several deletes. fnDeleteTransAging
    ''' does not change it.
    ''' </summary>
    Private StrMsg As String
    Public Property Message() As String
        Get
            Return StrMsg
        End Get
        Set(ByVal Value As String)
            StrMsg = Value
        End Set
    End Property

    Private strTDSNature As String
    Public Property TDSNature() As String
        Get
            Return strTDSNature
        End Get
        Set(ByVal Value As String)
            strTDSNature = Value
        End Set
    End Property

    Private dblPreExciseAmt As Double
    Public Property PreExciseAmt() As Double
        Get
            Return dblPreExciseAmt
        End Get
        Set(ByVal Value As Double)
            dblPreExciseAmt = Value
        End Set
    End Property

    Private dblPreExcisePer As Double
    Public Property PreExcisePer() As Double
        Get
            Return dblPreExcisePer
        End Get
        Set(ByVal Value As Double)
            dblPreExcisePer = Value
        End Set
    End Property

    Private strPreExciseHead As String
    Public Property PreExciseHead() As String
        Get
            Return strPreExciseHead
        End Get
        Set(ByVal Value As String)
            strPreExciseHead = Value
        End Set
    End Property

    ''' <summary>
    ''' Roll rows sent by fnSaveSales and fnEditSales.
    ''' </summary>
    Private DtRollDetails As DataTable
    Public Property RollDetails() As DataTable
        Get
            Return DtRollDetails
        End Get
        Set(ByVal Value As DataTable)
            DtRollDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' Item rows sent by the invoice saves and both challan saves.
    ''' </summary>
    Private DtItemDetails As DataTable
    Public Property ItemDetails() As DataTable
        Get
            Return DtItemDetails
        End Get
        Set(ByVal Value As DataTable)
            DtItemDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' Order rows sent by fnSaveSales and fnEditSales.
    ''' </summary>
    Private DtOrderDetails As DataTable
    Public Property OrderDetails() As DataTable
        Get
            Return DtOrderDetails
        End Get
        Set(ByVal Value As DataTable)
            DtOrderDetails = Value
        End Set
    End Property

    Private strItemType As String
    Public Property ItemType() As String
        Get
            Return strItemType
        End Get
        Set(ByVal Value As String)
            strItemType = Value
        End Set
    End Property

    ''' <summary>
    ''' Job type sent with pending-order, stock and item lookups and with fnSaveSales and
    ''' fnEditSales.
    ''' </summary>
    Private strJobType As String
    Public Property JobType() As String
        Get
            Return strJobType
        End Get
        Set(ByVal Value As String)
            strJobType = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent by all three invoice saves, together with LRDate.
    ''' </summary>
    Private strLRNO As String
    Public Property LRNO() As String
        Get
            Return strLRNO
        End Get
        Set(ByVal Value As String)
            strLRNO = Value
        End Set
    End Property

    Private dtLRDate As Date
    Public Property LRDate() As Date
        Get
            Return dtLRDate
        End Get
        Set(ByVal Value As Date)
            dtLRDate = Value
        End Set
    End Property

    Private strVehNo As String
    Public Property VehicleNo() As String
        Get
            Return strVehNo
        End Get
        Set(ByVal Value As String)
            strVehNo = Value
        End Set
    End Property

    Private dblIssueTime As Double
    Public Property IssueTime() As Double
        Get
            Return dblIssueTime
        End Get
        Set(ByVal Value As Double)
            dblIssueTime = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as DespathThrough by fnSaveSales and fnEditSales.
    ''' </summary>
    Private strDespThrou As String
    Public Property DespathThrough() As String
        Get
            Return strDespThrou
        End Get
        Set(ByVal Value As String)
            strDespThrou = Value
        End Set
    End Property

    Private strFrieghtDetails As String
    Public Property FrieghtDetails() As String
        Get
            Return strFrieghtDetails
        End Get
        Set(ByVal Value As String)
            strFrieghtDetails = Value
        End Set
    End Property


    ''' <summary>
    ''' Sent by fnSaveSales and fnEditSales; fnSaveInvoiceEntry uses strAgainstform for the same
    ''' data-layer property.
    ''' </summary>
    Private strAgainstFormNo As String
    Public Property AgainstFormNo() As String
        Get
            Return strAgainstFormNo
        End Get
        Set(ByVal Value As String)
            strAgainstFormNo = Value
        End Set
    End Property
    Private strExciseHead As String

    Public Property ExciseHead() As String
        Get
            Return strExciseHead
        End Get
        Set(ByVal Value As String)
            strExciseHead = Value
        End Set
    End Property


    Private strTaxHead As String
    Public Property TaxHead() As String
        Get
            Return strTaxHead
        End Get
        Set(ByVal Value As String)
            strTaxHead = Value
        End Set
    End Property

    Private strPreTaxHead As String
    Public Property PreTaxHead() As String
        Get
            Return strPreTaxHead
        End Get
        Set(ByVal Value As String)
            strPreTaxHead = Value
        End Set
    End Property

    Private strProTaxHead As String
    Public Property ProTaxHead() As String
        Get
            Return strProTaxHead
        End Get
        Set(ByVal Value As String)
            strProTaxHead = Value
        End Set
    End Property

    Private dblExciseAmt As Double
    Public Property ExciseAmount() As Double
        Get
            Return dblExciseAmt
        End Get
        Set(ByVal Value As Double)
            dblExciseAmt = Value
        End Set
    End Property

    ''' <summary>
    ''' Cess and HECess amounts go out with fnSaveSales and fnEditSales.
    ''' </summary>
    Private dblCessAmt As Double
    Public Property CessAmt() As Double
        Get
            Return dblCessAmt
        End Get
        Set(ByVal Value As Double)
            dblCessAmt = Value
        End Set
    End Property

    Private dblHECessAmt As Double
    Public Property HECessAmt() As Double
        Get
            Return dblHECessAmt
        End Get
        Set(ByVal Value As Double)
            dblHECessAmt = Value
        End Set
    End Property

    Private dblPreTaxAmt As Double
    Public Property PreTaxAmt() As Double
        Get
            Return dblPreTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblPreTaxAmt = Value
        End Set
    End Property

    Private dblProTaxAmt As Double
    Public Property ProTaxAmt() As Double
        Get
            Return dblProTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblProTaxAmt = Value
        End Set
    End Property

    Private dblTaxAmt As Double
    Public Property TaxAmt() As Double
        Get
            Return dblTaxAmt
        End Get
        Set(ByVal Value As Double)
            dblTaxAmt = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as KasarAmt by all three invoice saves.
    ''' </summary>
    Private dblKasarAmt As Double
    Public Property KasarAmt() As Double
        Get
            Return dblKasarAmt
        End Get
        Set(ByVal Value As Double)
            dblKasarAmt = Value
        End Set
    End Property
    ''' <summary>
    ''' GRN rows sent by the invoice saves and both challan saves.
    ''' </summary>
    Private DtGRNDetails As DataTable
    Public Property GRNDetails() As DataTable
        Get
            Return DtGRNDetails
        End Get
        Set(ByVal Value As DataTable)
            DtGRNDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent by fnSaveSales and fnEditSales and used by fnGetItems to pick pending GRN items.
    ''' </summary>
    Private strGRNNos As String
    Public Property GRNNos() As String
        Get
            Return strGRNNos
        End Get
        Set(ByVal Value As String)
            strGRNNos = Value
        End Set
    End Property

    Public Function fnGetItemsForSalesRet() As DataSet
        clsDLPayment.DBName = strDBName
    End Function
    ''' <summary>
    ''' Bills for sales return use the logged-in company and period.
    ''' </summary>
    Public Function fnGetBillForSaleRet() As DataSet
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            fnGetBillForSaleRet = .fnGetBillForSaleRetForMBP()
        End With
    End Function
    ''' <summary>
    ''' Returns the data layer's string verdict on deleting the sales return for TransNo.
    ''' </summary>
    Public Function fnValidateSROnDelete() As String
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            fnValidateSROnDelete = .fnValidateSROnDeleteForMBP()
        End With
    End Function
    ''' <summary>
    ''' Unlike fnValidateSROnDelete, this adds the logged-in company and period and the SDate value.
    ''' </summary>
    Public Function fnValidSrOnDel() As String
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .TransNo = strTransactionNo
            .Sdate = dtpSDate
            fnValidSrOnDel = .fnValidSrOnDelForMBP()
        End With
    End Function

    Public Function fnGetMinYr() As Date

        clsDLPayment.DBName = strDBName
    End Function
    ''' <summary>
    ''' Report data for a sales return is returned directly from inside the With block.
    ''' </summary>
    Public Function fnGetReportSourceForSalesRet() As DataSet
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            Return .fnGetReportSourceForSalesRet
        End With
    End Function

    ''' <summary>
    ''' Combo data uses CompanyID and the document ID. Exceptions return Nothing.
    ''' </summary>
    Public Function fngetDataSourceForCombo() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .Doc_ID = intDocID
                fngetDataSourceForCombo = .fngetDataSourceForCombo()
            End With
        Catch ex As Exception
            fngetDataSourceForCombo = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Grid rows are filtered by criteria and the SDate to EDate range for the logged-in company.
    ''' Exceptions return Nothing.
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
                fngetDataSourceForSaleExpPurGrid = .fngetDataSourceForSaleExpPurGridForMBP()
            End With
        Catch ex As Exception
            fngetDataSourceForSaleExpPurGrid = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Load-time data uses view strView, CompanyID, PeriodID and the document ID.
    ''' </summary>
    Public Function fngetDataSourceOnLoad() As DataSet
        fngetDataSourceOnLoad = New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .View = strView
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = intDocID
            fngetDataSourceOnLoad = .fngetDataSourceOnLoadForMBP()
        End With
    End Function
    ''' <summary>
    ''' Returns the data layer's lock flag for TransNo in the logged-in company.
    ''' </summary>
    Public Function fnGetIsEntryLock() As Boolean
        Dim dstemp As New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            fnGetIsEntryLock = .fnGetIsEntryLock()
        End With
    End Function
    ''' <summary>
    ''' Deletes the aging rows for this transaction and party. Unlike the other deletes, it does not
    ''' copy Message.
    ''' </summary>
    Public Function fnDeleteTransAging() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            fnDeleteTransAging = .fnDeleteTransAgingMAH()
        End With
    End Function
    ''' <summary>
    ''' Returns a string from the data layer rather than a Boolean. FormType, TransNo and BillNo are
    ''' sent for the logged-in company and period.
    ''' </summary>
    Public Function fnIsDuplicateBill() As String
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .FormType = StrFormType
            .TransNo = strTransactionNo
            .BillNo = strBillNo
            fnIsDuplicateBill = .fnIsDuplicateBillForMBP()
        End With
    End Function

    ''' <summary>
    ''' Rate lookup uses item name and party account only.
    ''' </summary>
    Public Function fnGetItemRate() As Double
        With clsDLPayment
            .DBName = strDBName
            .ItemName = strItemName
            .Ac_Name = strACName
            fnGetItemRate = .fnGetItemRateForMAH()
        End With
    End Function
    ''' <summary>
    ''' Returns the dispatch text for the party in the logged-in company.
    ''' </summary>
    Public Function fngetDispThrough() As String
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .Ac_Name = strACName
            fngetDispThrough = .fngetDispThroughForMBP()
        End With
    End Function

    ''' <summary>
    ''' Challan parties use view strView, CompanyID and the document ID. Exceptions return Nothing.
    ''' </summary>
    Public Function fngetChallanParty() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .View = strView
                .LoggedCompanyId = intComID
                .Doc_ID = intDocID
                fngetChallanParty = .fngetChallanParty()
            End With
        Catch ex As Exception
            fngetChallanParty = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Challan grid rows are filtered like fngetDataSourceForSaleExpPurGrid. Exceptions return
    ''' Nothing.
    ''' </summary>
    Public Function fngetDataSourceForChallanGrid() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intLoggedInCompanyId
                .Doc_ID = intDocID
                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate
                fngetDataSourceForChallanGrid = .fngetDataSourceForChallanGrid()
            End With
        Catch ex As Exception
            fngetDataSourceForChallanGrid = Nothing
        End Try
    End Function

    Public Function fnGetDataSourceForChallan() As DataSet
        Try
            With clsDLPayment
                .LoggedCompanyId = intLoggedInCompanyId
                .DBName = strDBName
                fnGetDataSourceForChallan = .fnGetDataSourceForChallan()
            End With
        Catch ex As Exception
            fnGetDataSourceForChallan = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the lock flag for a challan transaction.
    ''' </summary>
    Public Function fnGetIsChallanEntryLock() As Boolean
        Dim dstemp As New DataSet()
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            fnGetIsChallanEntryLock = .fnGetIsChallanEntryLock()
        End With
    End Function

    ''' <summary>
    ''' Message is copied after the delete so the caller can show the reason.
    ''' </summary>
    Public Function fnDeleteChallan() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            fnDeleteChallan = .fnDeleteChallan()
            StrMsg = .Message
        End With
    End Function
    ''' <summary>
    ''' Challan duplicate check sends number, party, document ID and TransNo, and returns a string.
    ''' </summary>
    Public Function fnIsDuplicateChallanNo() As String
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .ChallanNo = strChallanNo
            .LoggedCompanyId = intLoggedInCompanyId
            .Doc_ID = intDocID
            .Ac_Name = strACName
            fnIsDuplicateChallanNo = .fnIsDuplicateChallanNo()
        End With
    End Function
    ''' <summary>
    ''' Saves a challan with remarks, item and GRN tables, then copies Message, TransNo and
    ''' ChallanNo back.
    ''' </summary>
    Public Function fnSaveChallan() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .TransactionDate = dtTransDate
            .Ac_Name = strACName
            .ChallanNo = strChallanNo
            .ChallanDt = dtChallanDate.ToString
            .Remarks = strRemarks
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .Lock_Status = blnLockStatus
            .UserId = IntUserID
            .Doc_ID = intDocID
            .GRNDetails = DtGRNDetails
            .Compnay = strCompany
            .ItemDetails = DtItemDetails
            .GrpCoId = intGrpCoId
            fnSaveChallan = .fnSaveChallan()
            StrMsg = .Message
            strTransactionNo = .TransNo
            strChallanNo = .ChallanNo
        End With
    End Function

    'Added for Job Work Received
    Public Function fnSaveFGProduced_MaterialIssue() As Boolean
        ' Sends the same inputs as fnSaveChallan but calls a different data-layer routine, and
        ' copies back the same three values.
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .TransactionDate = dtTransDate
            .Ac_Name = strACName
            .ChallanNo = strChallanNo
            .ChallanDt = dtChallanDate.ToString
            .Remarks = strRemarks
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .Lock_Status = blnLockStatus
            .UserId = IntUserID
            .Doc_ID = intDocID
            .GRNDetails = DtGRNDetails
            .Compnay = strCompany
            .ItemDetails = DtItemDetails
            .GrpCoId = intGrpCoId
            fnSaveFGProduced_MaterialIssue = .fnSaveFGProduced_MaterialIssue()
            StrMsg = .Message
            strTransactionNo = .TransNo
            strChallanNo = .ChallanNo
        End With
    End Function

    ''' <summary>
    ''' Loads a challan for editing by TransNo in the logged-in company.
    ''' </summary>
    Public Function fngetDataSourceForChallanEdit() As DataSet
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            fngetDataSourceForChallanEdit = .fngetDataSourceForChallanEdit()
        End With
    End Function

    ''' <summary>
    ''' Company name sent as Compnay by deletes, saves and challan saves.
    ''' </summary>
    Private strCompany As String
    Public Property Compnay() As String
        Get
            Return strCompany
        End Get
        Set(ByVal Value As String)
            strCompany = Value
        End Set
    End Property

    'GRN CODE

    Public Function fnGetGRNDetails() As DataTable
        ' GRN details use CompanyID and PeriodID, party, bill number, date and TransNo.
        With clsDLPayment
            .DBName = strDBName
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Ac_Name = strACName
            .BillNo = strBillNo
            .TransactionDate = dtTransDate
            .TransNo = strTransactionNo
            fnGetGRNDetails = .fnGetGRNDetails()
        End With
    End Function
    Public Function fnGetItems() As DataTable
        ' Pending GRN items come from the GRN numbers, party, TransNo and CompanyID; the data
        ' layer's result is returned directly.
        Dim dtbl As New DataTable
        clsDLPayment.DBName = strDBName
        clsDLPayment.GRNNos = strGRNNos
        clsDLPayment.Ac_Name = strACName
        clsDLPayment.TransNo = strTransactionNo
        clsDLPayment.LoggedCompanyId = intComID
        Return clsDLPayment.fnGetItemsPendingGRNForBill
    End Function

    ''' <summary>
    ''' Returns a string telling whether a bill exists for the transaction.
    ''' </summary>
    Public Function fnGetIsBillMade() As String
        With clsDLPayment
            .DBName = strDBName
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            fnGetIsBillMade = .fnGetIsBillMade()
        End With
    End Function
    ''' <summary>
    ''' Sends CompanyID as the data layer's LoggedInCompanyId and SDate as Date1, unlike most
    ''' methods, which set LoggedCompanyId.
    ''' </summary>
    Public Function fnGetItemRateOfLastBill() As DataTable
        With clsDLPayment
            .DBName = strDBName
            .ItemName = strItemName
            .Ac_Name = strACName
            .LoggedInCompanyId = intComID
            .Date1 = dtpSDate
            fnGetItemRateOfLastBill = .fnGetItemRateOfLastBillForMBP()
        End With
    End Function

    ''' <summary>
    ''' Autocomplete data needs only DBName; exceptions return Nothing.
    ''' </summary>
    Public Function fngetAutocompleteDataSource() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                fngetAutocompleteDataSource = .fngetAutocompleteDataSourceForMBP()
            End With
        Catch ex As Exception
            fngetAutocompleteDataSource = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Previous tax account is looked up by party in the logged-in company.
    ''' </summary>
    Public Function fnGetPrevTaxAc() As DataTable
        Dim dtbl As New DataTable
        With clsDLPayment
            .DBName = strDBName
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            fnGetPrevTaxAc = .fnGetPrevTaxAc()
        End With
    End Function

    ''' <summary>
    ''' Cash transaction number is read for TransNo and the document ID.
    ''' </summary>
    Public Function fnGetCashTransNo() As DataTable
        Dim dtbl As New DataTable
        With clsDLPayment
            .Doc_ID = intDocID
            .DBName = strDBName
            .LoggedCompanyId = intLoggedInCompanyId
            .TransNo = strTransactionNo
            fnGetCashTransNo = .fnGetCashTransNo()
        End With
    End Function

    ''' <summary>
    ''' Bill number text is generated per sales head and logged-in company; fnGenrateBillNoFiveDigit
    ''' below takes the same inputs.
    ''' </summary>
    Public Function fnGenrateBillNoFourDigit() As String
        With clsDLPayment
            .DBName = strDBName
            .SalesHead = strSalesHead
            .LoggedCompanyId = intLoggedInCompanyId
            fnGenrateBillNoFourDigit = .fnGenrateBillNoFourDigit()
        End With
    End Function
    Public Function fnGenrateBillNoFiveDigit() As String
        With clsDLPayment
            .DBName = strDBName
            .SalesHead = strSalesHead
            .LoggedCompanyId = intLoggedInCompanyId
            fnGenrateBillNoFiveDigit = .fnGenrateBillNoFiveDigit()
        End With
    End Function
End Class
