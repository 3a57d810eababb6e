''' <summary>
''' Business-layer front for sales invoice entry: callers load the document's state through the
''' properties, then call a method that copies the fields it needs onto a new data-layer object and
''' returns that object's result. Each method with a body first replaces clsDLPayment with a fresh
''' data-layer instance and sets its DBName from strdbname, so DBName must be assigned before any
''' such call. The save and edit methods copy the transaction number, bill number, message and
''' related values back into this object afterwards, and the delete methods copy back the message,
''' so callers should read those properties after the call. Methods read either CompanyID/PeriodID
''' or LoggedInCompanyId/LoggedInPeriodId, so whichever pair a method uses must be set beforehand.
''' Several lookup methods catch any exception and return Nothing, so their callers must check for
''' Nothing.
''' </summary>
Public Class clsBLSalesmah
    ''' <summary>
    ''' Data-layer object shared by all methods; each method overwrites it with a new instance
    ''' before configuring it, so no setting from an earlier call carries over to the next one.
    ''' </summary>
    Dim clsDLPayment As SolleTix.Galnelin.DataLayer.clsDataLayer
    ''' <summary>
    ''' Database name exposed through the DBName property; every method with a body copies it to the
    ''' data layer before calling it.
    ''' </summary>
    Dim strdbname As String
    ''Objects Defined
    Dim dtCreditedDate As Date
    Dim strChapterHead As String
    Dim strOrg_Prefix As String 'Variable Declaration
    Dim strScheme As String
    Dim strOrdTransNo As String
    Dim strOrderNo As String
    Dim dtOrderDt As Date
    ''' <summary>
    ''' Public field that the isLrDate property also wraps, so writing either one changes the same
    ''' value; fnSaveInvoiceEntry sends it to the data layer under both isLrDate and
    ''' isLrDateChecked.
    ''' </summary>
    Public isLrDateChecked As Boolean
    Dim strDisp_Thru As String
    Dim strFileName As String
    Dim strTakenBy As String
    ''' <summary>
    ''' Held as an Integer, not a Date, and passed unchanged to the data layer's DueDateInvoice in
    ''' fnSaveInvoiceEntry.
    ''' </summary>
    Dim dtDueDateInvoice As Integer
    ''' <summary>
    ''' Public field that the CostCenter property also wraps; fnSaveInvoiceEntry is the only method
    ''' here that reads it.
    ''' </summary>
    Public strCostCenter As String
    Dim strGodown As String
    Dim strSalesMan As String
    Dim blnInsurance As Boolean
    Dim strDiscountName As String
    Dim dblDiscountAmt As Double
    Dim dblDiscPer As Double
    Dim dblPreTaxPer As Double
    Dim dblProTaxPer As Double
    Dim strAddlDiscountName As String
    Dim dblAddlDiscPer As Double
    Dim dblAddlDiscountAmt As Double
    Dim dblFinalAmount As Double
    Dim strAgainstform As String
    Dim strPreTaxDRCR As String
    Dim strProTaxDRCR As String
    Dim strKasarDRCR As String
    Dim strKasarHead As String
    Dim dblExcisePer As Double
    ''' <summary>
    ''' Single character sent as SalesType by fnSaveInvoiceEntry; its Char type means only one
    ''' character is kept.
    ''' </summary>
    Dim chrSaleType As Char
    Dim dblHdrAmt As Double
    ''' <summary>
    ''' Table sent as TaxDltDt by fnSaveInvoiceEntry; this class does not read or change its rows.
    ''' </summary>
    Dim dtTaxDltDt As DataTable
    Dim dblPrevAmt As Double
    Dim strOrgParty As String
    Dim intNo As Integer
    Dim blnCashRecd As Boolean
    Dim strCashAc As String
    Dim strCurrent_Prefix As String
    Dim strErrorMsg As String
    Dim strCashTransNo As String
    Dim strCompany As String
    Dim dblNetAmt As Double
    Dim dblTaxableAmt As Double
    Dim intConsigneeId As Integer
    Dim dtPackingBreakup As DataTable
    Dim intTotalBagQty As Integer
    Dim blnKasarChanged As Boolean
    Dim strTaxHead2 As String
    Dim dblTaxAmt2 As Double
    Dim dblTax1Per As Double
    Dim dblTax2Per As Double
    Dim blnIsGST As Boolean
    Dim dtGSTCutoffdate As Date
    ''' <summary>
    ''' Table sent as SalesAll by fnSaveInvoiceEntry, together with the item, GRN and packing
    ''' tables.
    ''' </summary>
    Dim dtSalesAll As DataTable
    ''' <summary>
    ''' Group company id; unlike the logged-in ids it is read only by fnSaveInvoiceEntry.
    ''' </summary>
    Dim intGrpCoId As Integer
    Dim strItemName As String

    ''' <summary>
    ''' View name used by fngetDataSourceOnLoad; the other view-based methods use the fixed view
    ''' "vwSaleEntry" instead.
    ''' </summary>
    Dim strView As String
    Dim StrFormType As String
    Dim dtpSDate As Date
    Dim dtpEDate As Date
    Dim intLoggedInCompanyId As Integer
    Dim intLoggedInPeriodId As Integer

    ''' <summary>
    ''' Credited date that only fnSaveInvoiceEntry sends to the data layer.
    ''' </summary>
    Public Property CreditedDate() As Date
        Get
            Return dtCreditedDate
        End Get
        Set(ByVal value As Date)
            dtCreditedDate = value
        End Set
    End Property

    ''' <summary>
    ''' Chapter head that fnSaveInvoiceEntry sends as ChapterHd; no other method reads it.
    ''' </summary>
    Public Property ChapterHd() As String
        Get
            Return strChapterHead
        End Get
        Set(ByVal value As String)
            strChapterHead = value
        End Set
    End Property

    ''' <summary>
    ''' Reads a project parameter using only the database name, so the result does not depend on the
    ''' company, period or transaction set on this object.
    ''' </summary>
    Public Function fnGetCCValueFromProjectParameter() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            Return .fnGetCCValueFromProjectParameter
        End With
    End Function

    ''' <summary>
    ''' Records a sent mail for the current TransactionNo and TransactionDate and returns the data
    ''' layer's success flag.
    ''' </summary>
    Public Function fnSaveSentMail() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .TransactionDate = dtTransDate
            Return .fnSaveSentMail
        End With
    End Function
    ''' <summary>
    ''' Returns the cut-off date as a String, so a caller that needs a Date has to parse it.
    ''' </summary>
    Public Function fnGetCessHeCessCutoffDate() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            Return .fnGetCessHeCessCutoffDate
        End With
    End Function
    ''' <summary>
    ''' Like the cess cut-off lookup, this returns a String; a caller that wants to fill
    ''' GSTCutoffdate has to convert the value itself.
    ''' </summary>
    Public Function fnGetGSTCutOffDate() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            Return .fnGetGSTCutOffDate()

        End With
    End Function

    ''' <summary>
    ''' Uses only the database name, so the same value comes back for every company and transaction.
    ''' </summary>
    Public Function fnGetDigSignValueFromProjectParameter() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            Return .fnGetDigSignValueFromProjectParameter
        End With
    End Function

    Public Function fnGetServiceValueFromProjectParameter() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            Return .fnGetServiceValueFromProjectParameter
        End With
    End Function

    ''' <summary>
    ''' Looks up the previous tax account for Ac_Name within LoggedInCompanyId; no period id is
    ''' sent, so the lookup is not limited to a period.
    ''' </summary>
    Public Function fnGetPrevTaxAc() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetPrevTaxAc
        End With
    End Function


    ''' <summary>
    ''' Calls the same data-layer routine as fnGetPendingOrderDataSource but also sends
    ''' DocumentType, TransactionDate and Ac_Name, so it narrows the pending orders to one document
    ''' type, date and party.
    ''' </summary>
    Public Function fnGetPendingOrderDetails() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .Type = strDocType
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransactionDate = dtTransDate
            .Ac_Name = strACName
            ' The result is copied into dtData and returned after the With block ends; the blank
            ' table made on the previous line is replaced by this result.
            dtData = clsDLPayment.fnGetPendingOrderDataSourceMAH()
        End With
        Return dtData
    End Function

    ''' <summary>
    ''' Cost-centre list that depends only on the database name.
    ''' </summary>
    Public Function fnGetCC() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        clsDLPayment.DBName = strdbname
        dtData = clsDLPayment.fnGetCCMAH()
        Return dtData
    End Function

    ''' <summary>
    ''' TDS nature list that, like fnGetCC, depends only on the database name.
    ''' </summary>
    Public Function fnGetTDSNatures() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        clsDLPayment.DBName = strdbname
        dtData = clsDLPayment.fnGetTDSNaturesMAH()
        Return dtData
    End Function

    ''' <summary>
    ''' Fetches every combo source for the sales form in one DataSet, keyed on DocumentID and the
    ''' CompanyID/PeriodID pair.
    ''' </summary>
    Public Function fnGetAllDataSourcesForSales() As DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = INTDOCID
            Return .fnGetAllSalesComboData
        End With

    End Function

    ''' <summary>
    ''' Loads one invoice by TransactionNo within CompanyID and PeriodID; the CompanyID/PeriodID
    ''' pair must match the invoice's own company and period.
    ''' </summary>
    Public Function fnGetSingleInvoice() As DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransNo = strTransactionNo
            Return .fnGetSingleInvoiceMAH
        End With

    End Function

    ''' <summary>
    ''' Returns the balance of Ac_Name as on TransactionDate, sending the current TransactionNo so
    ''' the data layer can tell which entry is being edited.
    ''' </summary>
    Public Function fnCalculateBalance() As Double
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .Ac_Name = strACName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            ' The date is turned into a culture-formatted string and parsed back with CDate, so
            ' the value that reaches the data layer is the one that round-trip gives.
            .AsOnDate = CDate(dtTransDate.ToString)
            .TransNo = strTransactionNo
            Dim dtData As DataTable = clsDLPayment.fnCalculateBalance()
            ' A data-layer result of Nothing is reported as a zero balance, so a failed lookup and
            ' a zero balance look the same to the caller.
            If dtData Is Nothing Then
                Return 0.0
            Else
                ' Only the first cell of the first row is read: a cell holding 1250.5 returns
                ' 1250.5. The table must have at least one row for Rows(0) to exist.
                Return CDbl(dtData.Rows(0).Item(0))
            End If
        End With
    End Function

    ''' <summary>
    ''' Bill-number duplicate check returning Boolean; it uses the logged-in company and period pair
    ''' plus DocumentID and Ac_Name, so the same bill number under another party can be judged on
    ''' its own terms by the data layer.
    ''' </summary>
    Public Function fnDuplicateBillNo() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .BillNo = strBillNo
            .Doc_ID = INTDOCID
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            Return .fnDuplicateBillNoMAH()
        End With
    End Function

    ''' <summary>
    ''' Looks up cost-centre applicability and TDS percent for Ac_Name only; no company or period is
    ''' sent.
    ''' </summary>
    Public Function fnCCApplicable() As DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        clsDLPayment.DBName = strdbname
        clsDLPayment.Ac_Name = strACName
        Dim dtData As DataTable = clsDLPayment.fnCCApplicableTdsPer
        Return dtData
    End Function

    ''' <summary>
    ''' Deletes the sales transaction named by TransactionNo in LoggedInCompanyId and returns the
    ''' data layer's result.
    ''' </summary>
    Public Function fnDeleteTrans() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            Dim blnReturn As Boolean = .fnDeleteSalesTrans()
            ' The data layer's message is copied into Message whether the delete succeeded or not,
            ' so callers can show it in both cases.
            StrMsg = .Message
            Return blnReturn
        End With
    End Function

    ''' <summary>
    ''' Saves a sales entry from the CompanyID/PeriodID state. Only DocumentID 5 reaches the data
    ''' layer's save; any other id saves nothing and returns False, while the read-back lines below
    ''' still run.
    ''' </summary>
    Public Function fnSaveSales() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim blnFlag As Boolean
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .Doc_ID = INTDOCID

            ' .Date drops the time part, so a transaction dated 14:30 is sent as midnight of the
            ' same day.
            .TransactionDate = dtTransDate.Date : .BillNo = strBillNo
            ' BillDate is already a String and is passed as is; the cheque number and cheque date
            ' reuse the bill number and bill date.
            .BillDate = CStr(dtBillDate.ToString) : .ChequeNo = strBillNo : .ChequeDate = CStr(dtBillDate.ToString)
            ' ChallanDate is held as a String and parsed with CDate here, so it must hold a date
            ' the current culture can read, or the conversion throws before anything is saved.
            .ChallanNo = strChallanNo : .ChallanDt = CDate(dtChallanDate.ToString) : .IsMemo = blnMemo
            ' UserId is sent as the text form of the integer user id, e.g. 17 becomes "17".
            .AuditRemark = strAuditRemark : .Lock_Status = blnLockStatus : .UserId = CStr(IntUserID)
            .LoggedCompanyId = intComID : .LoggedPeriodId = intPeriodID : .DR_CR = strDRCR
            .PrevDR_CR = strPrevDRCR : .Amount = dblAmount : .PrevAmount = dblPrevAmount
            .Narration = strNarration : .Ac_Name = strACName : .SalesHead = strSalesHead
            .PrevAcName = strPrevAcName : .EntryTable = dtEntryDetails : .ItemDetails = DtItemDetails
            .LRNO = strLRNO : .LRDate = dtLRDate : .VehicleNo = strVehNo
            .IssueTime = dblIssueTime : .DespathThrough = strDespThrou : .FrieghtDetails = strFrieghtDetails
            .ExciseHead = strExciseHead : .ExciseAmount = dblExciseAmt
            .CessAmt = dblCessAmt : .HECessAmt = dblHECessAmt : .PreTaxHead = strPreTaxHead
            .ProTaxHead = strProTaxHead : .PreTaxAmt = dblPreTaxAmt : .ProTaxAmt = dblProTaxAmt
            .TaxAmt = dblTaxAmt : .TaxHead = strTaxHead : .KasarAmt = dblKasarAmt
            .Type = strType : .JobType = strJobType : .ItemType = strItemType
            .AgainstFormNo = strAgainstFormNo : .GRNDetails = DtGRNDetails : .GRNNos = strGRNNos
            .PreExciseAmt = dblPreExciseAmt : .PreExciseHead = strPreExciseHead : .PreExcisePer = dblPreExcisePer

            ' Example: with DocumentID 5 the result of fnSaveSalesMAH is returned; with DocumentID
            ' 6 blnFlag keeps its default False.
            If Me.INTDOCID = 5 Then
                blnFlag = .fnSaveSalesMAH()
            End If
            ' After the call the message, transaction number, bill number and challan number are
            ' copied back, so a number assigned by the data layer becomes visible through the
            ' matching properties.
            StrMsg = .Message
            strTransactionNo = .TransNo
            strBillNo = .BillNo
            strChallanNo = .ChallanNo

        End With
        Return blnFlag
    End Function

    Public Function fnGetExpenceDetails() As DataSet

    End Function

    ''' <summary>
    ''' Returns the field list of the "vwSaleEntry" view for a criteria builder; only DBName and the
    ''' view name are sent.
    ''' </summary>
    Public Function fnGetFields() As DataTable
        Dim dtData As New DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .View = "vwSaleEntry"
        End With
        ' Only the first table of the returned DataSet is handed back; any further tables are
        ' dropped.
        Return clsDLPayment.fnGetFieldsForCriteriaBuilder().Tables(0)
    End Function

    ''' <summary>
    ''' Lists sales transactions from "vwSaleEntry" filtered by Criteria, DocumentID, ItemType and
    ''' the CompanyID/PeriodID pair.
    ''' </summary>
    Public Function fnGetAllTransactions() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .Criteria = strCriteria
            .Doc_ID = INTDOCID
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .ItemType = strItemType
            .Doc_ID = INTDOCID
            .View = "vwSaleEntry"

            Return .fnGetAllSalesTransactionsMAH
        End With
    End Function

    ''' <summary>
    ''' Master help list chosen by the Type property alone.
    ''' </summary>
    Public Function fnGetHelpFromMaster() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .Type = strType
            Return .fnGetHelpFromMaster()
        End With
    End Function

    ''' <summary>
    ''' Fills Narration from the first row's TRH_Narration of the previous entry, or with an empty
    ''' string when no rows come back; nothing narrows the lookup beyond the database name.
    ''' </summary>
    Public Sub prcGetPreviousEntry()
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            dtData = .fnGetPreviousEntry()
            If dtData.Rows.Count > 0 Then
                strNarration = CStr(dtData.Rows(0).Item("TRH_Narration"))
            Else
                strNarration = ""
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same as prcGetPreviousEntry but limited to the previous entry of Ac_Name; an empty result
    ''' resets Narration to an empty string.
    ''' </summary>
    Public Sub prcGetPreviousAcEntry()
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .Ac_Name = strACName
            dtData = .fnGetPreviousAcEntry()
            If dtData.Rows.Count > 0 Then
                strNarration = CStr(dtData.Rows(0).Item("TRH_Narration"))
            Else
                strNarration = ""
            End If
        End With
    End Sub

    ''' <summary>
    ''' Loads one voucher by TransactionNo; any exception raised while creating or calling the data
    ''' layer is swallowed and Nothing is returned.
    ''' </summary>
    Public Function fnGetSingleVoucher() As DataSet
        Dim dtData As New DataTable

        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strdbname
                .TransNo = strTransactionNo
                Return .fnGetSingleVoucherMAH()
            End With
        Catch expX As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pending orders for the CompanyID/PeriodID pair only, with no party, date or type filter,
    ''' unlike fnGetPendingOrderDetails.
    ''' </summary>
    Public Function fnGetPendingOrderDataSource() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            Return .fnGetPendingOrderDataSourceMAH
        End With
    End Function

    ''' <summary>
    ''' Stock-in-hand rolls as of TransactionDate for ItemType and JobType; TransactionNo is sent
    ''' too, which lets the data layer take the entry being edited into account.
    ''' </summary>
    Public Function fnGetStockinHandItemRolls() As DataSet

        Dim dtData As New DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransactionDate = dtTransDate
            .ItemType = strItemType
            .JobType = strJobType
            .TransNo = strTransactionNo

            Return .fnGetStockinHandItemRollsMAH()
        End With
    End Function

    ''' <summary>
    ''' Saleable items as of TransactionDate for ItemType and JobType; unlike the rolls lookup it
    ''' sends no transaction number.
    ''' </summary>
    Public Function fnGetItemsForSale() As DataSet
        Dim dtData As New DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransactionDate = dtTransDate
            .ItemType = strItemType
            .JobType = strJobType
            Return .fnGetItemsForSaleMAH
        End With
    End Function

    ''' <summary>
    ''' Item master data for the CompanyID/PeriodID pair only.
    ''' </summary>
    Public Function fnGetItemMasterData() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            Return .fnGetItemMasterDataMAH
        End With
    End Function

    ''' <summary>
    ''' GRN details for Ac_Name up to TransactionDate, with TransactionNo sent for the entry being
    ''' edited.
    ''' </summary>
    Public Function fnGetGRNDetails() As DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Ac_Name = strACName
            .TransactionDate = dtTransDate
            .TransNo = strTransactionNo
            Return .fnGetGRNDetails
        End With
    End Function

    ''' <summary>
    ''' Items of the GRNs listed in GRNNos that are still pending billing, with TransactionNo sent
    ''' alongside; no company or period is sent.
    ''' </summary>
    Public Function fnGetItems() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .GRNNos = strGRNNos
            .TransNo = strTransactionNo
            Return .fnGetItemsPendingGRNForBill()
        End With
    End Function
    ''' <summary>
    ''' Suggests challan and bill numbers from SalesHead and TransactionDate within
    ''' CompanyID/PeriodID; it only returns suggestions and does not assign them to BillNo or
    ''' ChallanNo.
    ''' </summary>
    Public Function fnSuggestChallanAndBillNo() As DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .SalesHead = strSalesHead
            .TransactionDate = dtTransDate
            Return .fnSuggestChallanAndBillNoMAH
        End With
    End Function

    ''' <summary>
    ''' Loads a sales entry by TransactionNo and ItemType.
    ''' </summary>
    Public Function fnGetSales() As DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .ItemType = strItemType
            Return .fnGetSalesMAH
        End With
    End Function

    ''' <summary>
    ''' Pending orders for an entry being edited: same filters as fnGetPendingOrderDetails plus
    ''' TransactionNo, minus the document type.
    ''' </summary>
    Public Function fnGetPendingOrderForEdit() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .TransNo = strTransactionNo
            .TransactionDate = dtTransDate
            .Ac_Name = strACName
            Return .fnGetPendingOrderForEditMAH()
        End With
    End Function

    ''' <summary>
    ''' Edit counterpart of fnSaveSales that sends the same fields, but calls the edit routine
    ''' whatever the DocumentID is.
    ''' </summary>
    Public Function fnEditSales() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim blnFlag As Boolean
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .Doc_ID = INTDOCID
            ' Same conversions as in fnSaveSales: the time is dropped from the transaction date
            ' and ChallanDate must parse as a date.
            .TransactionDate = dtTransDate.Date : .BillNo = strBillNo
            .BillDate = CStr(dtBillDate.ToString) : .ChequeNo = strBillNo : .ChequeDate = CStr(dtBillDate.ToString)
            .ChallanNo = strChallanNo : .ChallanDt = CDate(dtChallanDate.ToString) : .IsMemo = blnMemo
            .AuditRemark = strAuditRemark : .Lock_Status = blnLockStatus : .UserId = CStr(IntUserID)
            .LoggedCompanyId = intComID : .LoggedPeriodId = intPeriodID : .DR_CR = strDRCR
            .PrevDR_CR = strPrevDRCR : .Amount = dblAmount : .PrevAmount = dblPrevAmount
            .Narration = strNarration : .Ac_Name = strACName : .SalesHead = strSalesHead
            .PrevAcName = strPrevAcName : .EntryTable = dtEntryDetails : .ItemDetails = DtItemDetails
            .LRNO = strLRNO : .LRDate = dtLRDate : .VehicleNo = strVehNo
            .IssueTime = dblIssueTime : .DespathThrough = strDespThrou : .FrieghtDetails = strFrieghtDetails
            .ExciseHead = strExciseHead : .ExciseAmount = dblExciseAmt
            .CessAmt = dblCessAmt : .HECessAmt = dblHECessAmt : .PreTaxHead = strPreTaxHead
            .ProTaxHead = strProTaxHead : .PreTaxAmt = dblPreTaxAmt : .ProTaxAmt = dblProTaxAmt
            .TaxAmt = dblTaxAmt : .TaxHead = strTaxHead : .KasarAmt = dblKasarAmt
            .Type = strType : .JobType = strJobType : .ItemType = strItemType
            .AgainstFormNo = strAgainstFormNo : .GRNDetails = DtGRNDetails : .GRNNos = strGRNNos
            .PreExciseAmt = dblPreExciseAmt : .PreExciseHead = strPreExciseHead : .PreExcisePer = dblPreExcisePer


            ' The message, transaction number, bill number and challan number are read back after
            ' the edit, as after a save.
            blnFlag = .fnEditSalesMAH()
            StrMsg = .Message
            strTransactionNo = .TransNo
            strBillNo = .BillNo
            strChallanNo = .ChallanNo
        End With
        Return blnFlag
    End Function
    ''' <summary>
    ''' The bill number is sent as InvoiceNo; the String result comes straight from the data layer,
    ''' which decides whether the sale may be deleted.
    ''' </summary>
    Public Function fnChkSalesDelete() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .InvoiceNo = strBillNo
            Return .fnChkSalesDeleteMAH()
        End With
    End Function

    ''' <summary>
    ''' Loads a purchase by TransactionNo and ItemType through the same data-layer class.
    ''' </summary>
    Public Function fnGetPurchase() As DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .ItemType = strItemType
            Return .fnGetPurchase
        End With
    End Function

    ''' <summary>
    ''' Grid source for sale, expense and purchase lists, filtered by DocumentID, Criteria and the
    ''' SDate–EDate range within LoggedInCompanyId; any exception yields Nothing.
    ''' </summary>
    Public Function fngetDataSourceForSaleExpPurGrid() As DataSet

        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strdbname
                .LoggedCompanyId = intLoggedInCompanyId
                .Doc_ID = INTDOCID

                .Criteria = strCriteria
                .Sdate = dtpSDate
                .Edate = dtpEDate

                Return .fngetDataSourceForSaleExpPurGridForMAH
            End With
        Catch Exp As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Duplicate check that returns a String and uses FormType and the logged-in pair, unlike
    ''' fnDuplicateBillNo, which returns Boolean and uses Ac_Name.
    ''' </summary>
    Public Function fnIsDuplicateBill() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId
            .Doc_ID = INTDOCID
            .FormType = StrFormType
            .TransNo = strTransactionNo
            .BillNo = strBillNo
            Return .fnIsDuplicateBill()
        End With
    End Function
    ''' <summary>
    ''' Load-time data for the view named by the View property, keyed on DocumentID and the
    ''' CompanyID/PeriodID pair.
    ''' </summary>
    Public Function fngetDataSourceOnLoad() As DataSet
        Dim dtData As New DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .View = strView
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = INTDOCID

            Return .fngetDataSourceOnLoadForMAH
        End With
    End Function

    ''' <summary>
    ''' Combo sources keyed on DocumentID and CompanyID only; any exception yields Nothing.
    ''' </summary>
    Public Function fngetDataSourceForCombo() As DataSet

        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strdbname
                .LoggedCompanyId = intComID
                .Doc_ID = INTDOCID

                Return .fngetDataSourceForComboForMAH
            End With
        Catch Exp As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Credit days of Ac_Name within LoggedInCompanyId, returned as a DataSet.
    ''' </summary>
    Public Function fnGetCrDays() As DataSet
        Dim dtData As New DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetCrDays
        End With
    End Function

    ''' <summary>
    ''' Returns the dispatch-through text for Ac_Name within LoggedInCompanyId.
    ''' </summary>
    Public Function fngetDispThrough() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer

        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .Ac_Name = strACName
            Return .fngetDispThroughForMAH()
        End With

    End Function

    ''' <summary>
    ''' Returns the cash head name for LoggedInCompanyId; no party or transaction is involved.
    ''' </summary>
    Public Function fngetCashHead() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer

        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fngetCashHeadForMAH()
        End With

    End Function

    ''' <summary>
    ''' Whether the entry with TransactionNo in LoggedInCompanyId is locked, as decided by the data
    ''' layer.
    ''' </summary>
    Public Function fnGetIsEntryLock() As Boolean
        Dim dtData As New DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetIsEntryLock
        End With
    End Function

    ''' <summary>
    ''' Deletes an entry chosen by TransactionNo, FormType and LoggedInCompanyId, also sending the
    ''' Compnay text, and copies the data layer's message into Message.
    ''' </summary>
    Public Function fnDeleteEntry() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .FormType = StrFormType
            .LoggedCompanyId = intLoggedInCompanyId
            .TransNo = strTransactionNo
            .Compnay = strCompany

            Dim blnReturn As Boolean = .fnDeleteEntryMAH()
            StrMsg = .Message
            Return blnReturn
        End With
    End Function

    ''' <summary>
    ''' Removes ageing records for TransactionNo and Ac_Name in LoggedInCompanyId and returns the
    ''' data layer's result.
    ''' </summary>
    Public Function fnDeleteTransAging() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .Ac_Name = strACName
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnDeleteTransAgingMAH
        End With
    End Function

    Public Property Org_prefix() As String
        Get
            Return strOrg_Prefix
        End Get
        Set(ByVal value As String)
            strOrg_Prefix = value
        End Set
    End Property

    Public Property Scheme() As String
        Get
            Return strScheme
        End Get
        Set(ByVal value As String)
            strScheme = value
        End Set
    End Property

    Public Property OrdTransNo() As String
        Get
            Return strOrdTransNo
        End Get
        Set(ByVal value As String)
            strOrdTransNo = value
        End Set
    End Property

    Public Property OrderNo() As String
        Get
            Return strOrderNo
        End Get
        Set(ByVal value As String)
            strOrderNo = value
        End Set
    End Property

    Public Property OrderDt() As Date
        Get
            Return dtOrderDt
        End Get
        Set(ByVal value As Date)
            dtOrderDt = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps the public isLrDateChecked field, so this property and that field always hold the same
    ''' value.
    ''' </summary>
    Public Property isLrDate() As Boolean
        Get
            Return isLrDateChecked
        End Get
        Set(ByVal value As Boolean)
            isLrDateChecked = value
        End Set
    End Property

    Public Property Disp_Thru() As String
        Get
            Return strDisp_Thru
        End Get
        Set(ByVal value As String)
            strDisp_Thru = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return strFileName
        End Get
        Set(ByVal value As String)
            strFileName = value
        End Set
    End Property
    Public Property TakenBy() As String
        Get
            Return strTakenBy
        End Get
        Set(ByVal value As String)
            strTakenBy = value
        End Set
    End Property
    ''' <summary>
    ''' Integer value despite its dt prefix; fnSaveInvoiceEntry sends it as DueDateInvoice.
    ''' </summary>
    Public Property DueDateInvoice() As Integer
        Get
            Return dtDueDateInvoice
        End Get
        Set(ByVal value As Integer)
            dtDueDateInvoice = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps the public strCostCenter field; both routes change the same value.
    ''' </summary>
    Public Property CostCenter() As String
        Get
            Return strCostCenter
        End Get
        Set(ByVal value As String)
            strCostCenter = value
        End Set
    End Property

    Public Property Godown() As String
        Get
            Return strGodown
        End Get
        Set(ByVal value As String)
            strGodown = value
        End Set
    End Property

    Public Property SalesMan() As String
        Get
            Return strSalesMan
        End Get
        Set(ByVal value As String)
            strSalesMan = value
        End Set
    End Property

    Public Property Insurance() As Boolean
        Get
            Return blnInsurance
        End Get
        Set(ByVal value As Boolean)
            blnInsurance = value
        End Set
    End Property

    Public Property DiscountName() As String
        Get
            Return strDiscountName
        End Get
        Set(ByVal value As String)
            strDiscountName = value
        End Set
    End Property

    Public Property DiscPer() As Double
        Get
            Return dblDiscPer
        End Get
        Set(ByVal value As Double)
            dblDiscPer = value
        End Set
    End Property
    Public Property PreTaxPer() As Double
        Get
            Return dblPreTaxPer
        End Get
        Set(ByVal value As Double)
            dblPreTaxPer = value
        End Set
    End Property
    Public Property ProTaxPer() As Double
        Get
            Return dblProTaxPer
        End Get
        Set(ByVal value As Double)
            dblProTaxPer = value
        End Set
    End Property
    Public Property AddlDiscountName() As String
        Get
            Return strAddlDiscountName
        End Get
        Set(ByVal value As String)
            strAddlDiscountName = value
        End Set
    End Property
    Public Property DiscountAmt() As Double
        Get
            Return dblDiscountAmt
        End Get
        Set(ByVal value As Double)
            dblDiscountAmt = value
        End Set
    End Property

    Public Property AddlDiscPer() As Double
        Get
            Return dblAddlDiscPer
        End Get
        Set(ByVal value As Double)
            dblAddlDiscPer = value
        End Set
    End Property

    Public Property AddlDiscountAmt() As Double
        Get
            Return dblAddlDiscountAmt
        End Get
        Set(ByVal value As Double)
            dblAddlDiscountAmt = value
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

    Public Property Againstform() As String
        Get
            Return strAgainstform
        End Get
        Set(ByVal value As String)
            strAgainstform = value
        End Set
    End Property

    Public Property PreTaxDRCR() As String
        Get
            Return strPreTaxDRCR
        End Get
        Set(ByVal value As String)
            strPreTaxDRCR = value
        End Set
    End Property
    Public Property ProTaxDRCR() As String
        Get
            Return strProTaxDRCR
        End Get
        Set(ByVal value As String)
            strProTaxDRCR = value
        End Set
    End Property
    Public Property KasarDRCR() As String
        Get
            Return strKasarDRCR
        End Get
        Set(ByVal value As String)
            strKasarDRCR = value
        End Set
    End Property

    Public Property KasarHead() As String
        Get
            Return strKasarHead
        End Get
        Set(ByVal value As String)
            strKasarHead = value
        End Set
    End Property

    Public Property ExcisePer() As Double
        Get
            Return dblExcisePer
        End Get
        Set(ByVal value As Double)
            dblExcisePer = value
        End Set
    End Property

    Public Property SaleType() As Char
        Get
            Return chrSaleType
        End Get
        Set(ByVal value As Char)
            chrSaleType = value
        End Set
    End Property

    Public Property HdrAmt() As Double
        Get
            Return dblHdrAmt
        End Get
        Set(ByVal value As Double)
            dblHdrAmt = value
        End Set
    End Property
    Public Property TaxDltDt() As DataTable
        Get
            Return dtTaxDltDt
        End Get
        Set(ByVal value As DataTable)
            dtTaxDltDt = value
        End Set
    End Property
    Public Property PrevAmt() As Double
        Get
            Return dblPrevAmt
        End Get
        Set(ByVal value As Double)
            dblPrevAmt = value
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

    Public Property No() As Integer
        Get
            Return intNo
        End Get
        Set(ByVal value As Integer)
            intNo = value
        End Set
    End Property


    Public Property CashRecd() As Boolean
        Get
            Return blnCashRecd
        End Get
        Set(ByVal value As Boolean)
            blnCashRecd = value
        End Set
    End Property

    Public Property CashAc() As String
        Get
            Return strCashAc
        End Get
        Set(ByVal value As String)
            strCashAc = value
        End Set
    End Property


    Public Property Current_Prefix() As String
        Get
            Return strCurrent_Prefix
        End Get
        Set(ByVal value As String)
            strCurrent_Prefix = value
        End Set
    End Property

    ''' <summary>
    ''' Written back by fnSaveInvoiceEntry from the data layer's ErrorMessage, so it reflects the
    ''' most recent invoice save.
    ''' </summary>
    Public Property ErrorMsg() As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal value As String)
            strErrorMsg = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the data layer by fnSaveInvoiceEntry and then overwritten with the value the data
    ''' layer returns.
    ''' </summary>
    Public Property CashTransNo() As String
        Get
            Return strCashTransNo
        End Get
        Set(ByVal value As String)
            strCashTransNo = value
        End Set
    End Property
    ''' <summary>
    ''' Text passed as Compnay to fnDeleteEntry and fnSaveInvoiceEntry; it is separate from the
    ''' numeric company ids.
    ''' </summary>
    Public Property Compnay() As String
        Get
            Return strCompany
        End Get
        Set(ByVal value As String)
            strCompany = value
        End Set
    End Property

    Public Property NetAmt() As Double
        Get
            Return dblNetAmt
        End Get
        Set(ByVal value As Double)
            dblNetAmt = value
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

    Public Property ConsigneeId() As Integer
        Get
            Return intConsigneeId
        End Get
        Set(ByVal value As Integer)
            intConsigneeId = value
        End Set
    End Property

    Public Property PackingBreakup() As DataTable
        Get
            Return dtPackingBreakup
        End Get
        Set(ByVal value As DataTable)
            dtPackingBreakup = value
        End Set
    End Property
    ''' <summary>
    ''' Packing details of TransactionNo in LoggedInCompanyId.
    ''' </summary>
    Public Function fnGetSalesPackingDetails() As DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .TransNo = strTransactionNo
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetSalesPackingDetails
        End With
    End Function

    ''' <summary>
    ''' Main invoice save: copies almost all header, tax, discount, kasar, dispatch and detail-table
    ''' state, using the logged-in pair and GrpCoId, into the data layer, then reads the assigned
    ''' numbers and messages back.
    ''' </summary>
    Public Function fnSaveInvoiceEntry() As Boolean
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            ' TransactionDate is sent with its time part here, unlike fnSaveSales and fnEditSales,
            ' which send only the date.
            .TransactionDate = dtTransDate : .TransNo = strTransactionNo : .CashTransNo = strCashTransNo
            .SalesHead = strSalesHead
            .Scheme = strScheme
            ' BillDate is sent as its raw string, with no CDate parse as in fnSaveSales.
            .BillNo = strBillNo : .BillDate = dtBillDate : .Ac_Name = strACName
            .OrdTransNo = strOrdTransNo : .OrderNostr = strOrderNo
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

            .Lock_Status = blnLockStatus : .ItemDetails = DtItemDetails
            ' The logged-in company and period are used here, not CompanyID/PeriodID, so those are
            ' the ids that must be set before saving an invoice.
            .GrpCoId = intGrpCoId : .LoggedCompanyId = intLoggedInCompanyId : .LoggedPeriodId = intLoggedInPeriodId : .FormType = StrFormType
            .DiscountName = strDiscountName : .DiscountAmt = dblDiscountAmt
            .DiscPer = dblDiscPer : .AddlDiscountName = strAddlDiscountName : .AddlDiscountAmt = dblAddlDiscountAmt : .AddlDiscPer = dblAddlDiscPer
            .PreTaxHead = strPreTaxHead
            .PreTaxAmt = dblPreTaxAmt
            .TaxHead = strTaxHead
            .TaxAmt = dblTaxAmt
            .TaxHead2 = strTaxHead2
            .TaxAmt2 = dblTaxAmt2
            .ProTaxHead = strProTaxHead
            .ProTaxAmt = dblProTaxAmt : .KasarAmt = dblKasarAmt : .FinalAmount = dblFinalAmount
            ' AgainstFormNo is taken from the Againstform property, not from the AgainstFormNo
            ' property that fnSaveSales and fnEditSales use.
            .Doc_ID = INTDOCID : .AgainstFormNo = strAgainstform : .DR_CR = strDRCR : .PreTaxDRCR = strPreTaxDRCR
            .ProTaxDRCR = strProTaxDRCR : .KasarDRCR = strKasarDRCR : .KasarHead = strKasarHead
            .Narration = strNarration : .DiscountName = strDiscountName : .DiscountAmt = dblDiscountAmt : .ExciseAmount = dblExciseAmt : .ExciseHead = strExciseHead : .ExcisePer = dblExcisePer
            .SalesType = chrSaleType : .UserId = CStr(IntUserID) : .HdrAmt = dblHdrAmt
            .TaxDltDt = dtTaxDltDt : .PrevAmt = dblPrevAmt : .OrgParty = strOrgParty
            ' ChallanDate is sent as its raw string under Challandate, and the order date is
            ' assigned a second time to the same value.
            .ChallanNo = strChallanNo : .Challandate = dtChallanDate : .OrderDate = dtOrderDt
            .DiscPer = dblDiscPer
            .ExcisePer = dblExcisePer : .ExciseHead = strExciseHead : .ExciseAmount = dblExciseAmt
            .isLrDateChecked = isLrDateChecked : .ItemDetails = DtItemDetails
            .Org_prefix = strOrg_Prefix : .No = intNo : .CashRecd = blnCashRecd : .CashAc = strCashAc
            .Compnay = strCompany : .Current_Prefix = strCurrent_Prefix : .GRNDetails = DtGRNDetails : .NetAmt = dblNetAmt
            .VehicleNo = strVehNo : .IssueTime = dblIssueTime : .ChapterHd = strChapterHead
            .CessAmt = dblCessAmt : .HECessAmt = dblHECessAmt : .TaxableAmt = dblTaxableAmt : .SalesAll = dtSalesAll
            .Ex_CessPerc = dblEx_CessPerc : .Ex_HseCessPerc = dblEx_HseCessPerc : .OrgTransNo = strOrgTransNo : .PartyExcise = strPartyExcise
            .PreTaxPer = dblPreTaxPer : .CreditedDate = dtCreditedDate
            .IsMemo = blnMemo : .RevChg = blnrevchg : .Tax1Per = dblTax1Per : .Tax2Per = dblTax2Per
            .ConsigneeId = intConsigneeId : .PackingBreakup = dtPackingBreakup : .KasarChanged = blnKasarChanged : .TotalBagQty = intTotalBagQty
            ' Every value above must be in place before this call, because the data layer reads
            ' them only through the properties set in this block.
            Dim blnReturn As Boolean = .fnSaveInvoiceEntryForMAH()
            ' Transaction number, bill number, file name, error text, message and cash transaction
            ' number are all taken from the data layer, so a newly assigned bill number shows up
            ' in BillNo afterwards.
            strTransactionNo = .TransNo : strBillNo = .BillNo : strFileName = .FileName : strErrorMsg = .ErrorMessage
            StrMsg = .Message : strErrorMsg = .ErrorMessage : strCashTransNo = .CashTransNo
            Return blnReturn
        End With
    End Function


    ''' <summary>
    ''' Sales details of TransactionNo in LoggedInCompanyId; any exception yields Nothing.
    ''' </summary>
    Public Function fnGetSalesDetails() As DataSet
        Dim dtData As New DataSet

        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strdbname
                .TransNo = strTransactionNo
                .LoggedCompanyId = intLoggedInCompanyId
                Return .fnGetSalesDetailsForMAH()
            End With
        Catch Exp As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Rate of ItemName for Ac_Name, taken as a Double from the data layer with no company or
    ''' period filter.
    ''' </summary>
    Public Function fnGetItemRate() As Double
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .ItemName = strItemName
            .Ac_Name = strACName
            Return .fnGetItemRateForMAH
        End With
    End Function


    ''' <summary>
    ''' Generates a bill number from SalesHead, LoggedInCompanyId and IsMemo; the data layer builds
    ''' the number itself.
    ''' </summary>
    Public Function fnGenrateBillNoFourDigit() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .SalesHead = strSalesHead
            .LoggedCompanyId = intLoggedInCompanyId
            .IsMemo = blnMemo
            Return .fnGenrateBillNoFourDigit()
        End With
    End Function

    ''' <summary>
    ''' Same inputs as fnGenrateBillNoFourDigit but calls the GST routine of the data layer.
    ''' </summary>
    Public Function fnGenrateBillNoFourDigitGST() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .SalesHead = strSalesHead
            .LoggedCompanyId = intLoggedInCompanyId
            .IsMemo = blnMemo
            Return .fnGenrateBillNoFourDigitGST()
        End With
    End Function

    ''' <summary>
    ''' Sales-return number from SalesHead and LoggedInCompanyId; IsMemo is not sent here.
    ''' </summary>
    Public Function fnGenrateSalesReturnNoFourDigit() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .SalesHead = strSalesHead
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGenrateSalesReturnNoFourDigit
        End With
    End Function

    ''' <summary>
    ''' Bill number from SalesHead and LoggedInCompanyId without IsMemo, through the five-digit
    ''' routine.
    ''' </summary>
    Public Function fnGenrateBillNoFiveDigit() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .SalesHead = strSalesHead
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGenrateBillNoFiveDigit()
        End With
    End Function

    ''' <summary>
    ''' Cash transaction rows linked to TransactionNo for DocumentID in LoggedInCompanyId.
    ''' </summary>
    Public Function fnGetCashTransNo() As DataTable
        Dim dtData As New DataTable
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .Doc_ID = INTDOCID
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .TransNo = strTransactionNo
            Return .fnGetCashTransNo()
        End With
    End Function

    ''' <summary>
    ''' Total bag quantity that fnSaveInvoiceEntry sends with PackingBreakup.
    ''' </summary>
    Public Property TotalBagQty() As Integer
        Get
            Return intTotalBagQty
        End Get
        Set(ByVal value As Integer)
            intTotalBagQty = value
        End Set
    End Property

    ''' <summary>
    ''' Flag sent with the kasar values in fnSaveInvoiceEntry; it is only a stored value here, and
    ''' the class does not set it on its own.
    ''' </summary>
    Public Property KasarChanged() As Boolean
        Get
            Return blnKasarChanged
        End Get
        Set(ByVal value As Boolean)
            blnKasarChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Second tax head, sent with TaxAmt2 and Tax2Per only by fnSaveInvoiceEntry.
    ''' </summary>
    Public Property TaxHead2() As String
        Get
            Return strTaxHead2
        End Get
        Set(ByVal value As String)
            strTaxHead2 = value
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
    ''' Table that only fnSaveInvoiceEntry sends to the data layer.
    ''' </summary>
    Public Property SalesAll() As DataTable
        Get
            Return dtSalesAll
        End Get
        Set(ByVal value As DataTable)
            dtSalesAll = value
        End Set
    End Property

    Public Property GrpCoId() As Integer
        Get
            Return intGrpCoId
        End Get
        Set(ByVal value As Integer)
            intGrpCoId = value
        End Set
    End Property

    ''' <summary>
    ''' Item whose rate fnGetItemRate looks up together with Ac_Name.
    ''' </summary>
    Public Property ItemName() As String
        Get
            Return strItemName
        End Get
        Set(ByVal value As String)
            strItemName = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by fngetDataSourceOnLoad; fnGetFields and fnGetAllTransactions set their own fixed
    ''' view name instead.
    ''' </summary>
    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal value As String)
            strView = value
        End Set
    End Property

    ''' <summary>
    ''' Used by fnIsDuplicateBill, fnDeleteEntry and fnSaveInvoiceEntry.
    ''' </summary>
    Public Property FormType() As String
        Get
            Return StrFormType
        End Get
        Set(ByVal value As String)
            StrFormType = value
        End Set
    End Property

    ''' <summary>
    ''' Start of the date range for fngetDataSourceForSaleExpPurGrid; EDate ends it.
    ''' </summary>
    Public Property SDate() As Date
        Get
            Return dtpSDate
        End Get
        Set(ByVal value As Date)
            dtpSDate = value
        End Set
    End Property

    Public Property EDate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal value As Date)
            dtpEDate = value
        End Set
    End Property

    ''' <summary>
    ''' Company id used by the invoice, lookup and delete methods; it is separate from CompanyID,
    ''' which the sales save, edit and order lookups read.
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
    ''' Period id used by fnDuplicateBillNo, fnIsDuplicateBill and fnSaveInvoiceEntry.
    ''' </summary>
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal value As Integer)
            intLoggedInPeriodId = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set before any data call, since every method with a body copies this value to the
    ''' new data-layer object.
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
    ''' Document id that picks the save path in fnSaveSales, where only 5 is saved, and filters
    ''' several lookups.
    ''' </summary>
    Dim INTDOCID As Integer
    Dim strDocType As String
    Dim strType As String
    Dim strACName As String
    Dim strSalesHead As String
    Dim strPrevAcName As String
    ''' <summary>
    ''' Company and period ids read by the sales save, edit, balance and order methods, exposed as
    ''' CompanyID and PeriodID.
    ''' </summary>
    Dim intComID As Integer
    Dim intPeriodID As Integer
    ''' <summary>
    ''' Full DateTime; fnSaveSales and fnEditSales keep only its date, while other methods send it
    ''' with its time.
    ''' </summary>
    Dim dtTransDate As DateTime
    Dim intTrhID As Integer
    Dim strDRCR As String
    Dim strPrevDRCR As String
    Dim IntCCID As Integer
    Dim dblAmount As Double
    Dim dblPrevAmount As Double
    Dim strPaidTo As String
    Dim strAuditRemark As String
    Dim blnMemo As Boolean
    Dim blnrevchg As Boolean
    Dim blnLockStatus As Boolean


    Dim strBillNo As String
    Dim strChallanNo As String
    ''' <summary>
    ''' Bill and challan dates are kept as strings; the sales save and edit parse the challan date
    ''' with CDate, while the invoice save passes both strings on unchanged.
    ''' </summary>
    Dim dtBillDate As String
    Dim dtChallanDate As String
    Dim dtEntryDetails As DataTable
    Dim IntUserID As Integer
    Dim strDelIDs As String

    Dim intTrdID As Integer
    Dim strNarration As String
    Dim strTransactionNo As String
    Dim strCriteria As String
    Dim blnNarComPeriod As Boolean
    ''' <summary>
    ''' Message text filled from the data layer by the save, edit and delete methods.
    ''' </summary>
    Dim StrMsg As String
    Dim strTDSNature As String

    Dim dblPreExciseAmt As Double
    Dim dblPreExcisePer As Double
    Dim strPreExciseHead As String

    Dim strOrgTransNo As String
    Dim strPartyExcise As String
    Dim dblEx_BedPerc As Double
    Dim dblEx_CessPerc As Double
    Dim dblEx_HseCessPerc As Double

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

#Region "Property Procedures"
    ''' <summary>
    ''' Setting this to 5 is what lets fnSaveSales call the data layer's save.
    ''' </summary>
    Public Property DocumentID() As Integer
        Get
            Return INTDOCID
        End Get
        Set(ByVal Value As Integer)
            INTDOCID = Value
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

    Public Property Type() As String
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
    ''' Read by the sales save, edit, balance and order lookups; the invoice methods use
    ''' LoggedInCompanyId instead.
    ''' </summary>
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property

    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal Value As Integer)
            intPeriodID = Value
        End Set
    End Property

    ''' <summary>
    ''' Date used by balance, stock, item and pending-order lookups as well as by the saves.
    ''' </summary>
    Public Property TransactionDate() As DateTime
        Get
            Return dtTransDate
        End Get
        Set(ByVal Value As DateTime)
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

    Public Property RevChg() As Boolean
        Get
            Return blnrevchg
        End Get
        Set(ByVal Value As Boolean)
            blnrevchg = Value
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

    ''' <summary>
    ''' Replaced after fnSaveSales, fnEditSales and fnSaveInvoiceEntry with the bill number the data
    ''' layer returns; fnSaveSales and fnEditSales also send it as the cheque number.
    ''' </summary>
    Public Property BillNo() As String
        Get
            Return strBillNo
        End Get
        Set(ByVal Value As String)
            strBillNo = Value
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
    ''' String date, parsed with CDate for the cheque date in fnSaveSales and fnEditSales and sent
    ''' unchanged by fnSaveInvoiceEntry.
    ''' </summary>
    Public Property BillDate() As String
        Get
            Return dtBillDate
        End Get
        Set(ByVal Value As String)
            dtBillDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Must hold text that CDate can parse before fnSaveSales or fnEditSales runs.
    ''' </summary>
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

    ''' <summary>
    ''' Written by prcGetPreviousEntry and prcGetPreviousAcEntry, which set it to an empty string
    ''' when no earlier entry exists.
    ''' </summary>
    Public Property Narration() As String
        Get
            Return strNarration
        End Get
        Set(ByVal Value As String)
            strNarration = Value
        End Set
    End Property

    ''' <summary>
    ''' Key for most lookups and deletes; the save and edit methods overwrite it with the number the
    ''' data layer returns.
    ''' </summary>
    Public Property TransactionNo() As String
        Get
            Return strTransactionNo
        End Get
        Set(ByVal Value As String)
            strTransactionNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Filter text sent by fnGetAllTransactions and fngetDataSourceForSaleExpPurGrid.
    ''' </summary>
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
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

    ''' <summary>
    ''' Holds the last data-layer message from a save, edit or delete call.
    ''' </summary>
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

    Public Property OrgTransNo() As String
        Get
            Return strOrgTransNo
        End Get
        Set(ByVal Value As String)
            strOrgTransNo = Value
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

    Public Property Ex_BedPerc() As Double
        Get
            Return dblEx_BedPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_BedPerc = Value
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

    Public Property Ex_HseCessPerc() As Double
        Get
            Return dblEx_HseCessPerc
        End Get
        Set(ByVal Value As Double)
            dblEx_HseCessPerc = Value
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

    ''' <summary>
    ''' Item rows that the sales save, edit and invoice save hand to the data layer.
    ''' </summary>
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

    ''' <summary>
    ''' Item type sent by the transaction, stock, item and sales lookups and by the saves.
    ''' </summary>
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

    ''' <summary>
    ''' Lorry receipt date; fnSaveInvoiceEntry also sends the isLrDate flag with it.
    ''' </summary>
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

    Public Property CessAmt() As Double
        Get
            Return dblCessAmt
        End Get
        Set(ByVal Value As Double)
            dblCessAmt = Value
        End Set
    End Property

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
    ''' Vehicle and dispatch defaults for Ac_Name in LoggedInCompanyId; any exception yields
    ''' Nothing.
    ''' </summary>
    Public Function fnGetAutoVehicleDispThrough() As DataSet
        Dim dtData As New DataSet

        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strdbname
                .LoggedCompanyId = intLoggedInCompanyId
                .Ac_Name = strACName
                Return .fnGetAutoVehicleDispThrough()
            End With
        Catch expEmployee As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Cost-centre text for Ac_Name in LoggedInCompanyId, returned as the data layer gives it.
    ''' </summary>
    Public Function fnGetCostCentre_Master() As String
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDLPayment
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .Ac_Name = strACName
            Return .fnGetCostCentre_Master
        End With
    End Function

    ''' <summary>
    ''' Consignee names using only the database name; any exception yields Nothing.
    ''' </summary>
    Public Function fnGetAllConsigneeName() As DataSet
        Dim dtData As New DataSet

        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strdbname
                Return .fnGetAllConsigneeName()
            End With
        Catch Exp As Exception
            Return Nothing
        End Try

    End Function

End Class
