' Business-layer wrappers for investment reports, invoices, vouchers and invoice printing. Each
' class holds caller-set parameters in properties and, on each fn call, copies a method-specific
' subset onto a clsDataLayer. It then returns that object's DataTable or DataSet, either directly
' or reduced to its first table. Callers must set the properties before calling, because values
' are read only when a method runs. clsBLInvestmentReports and ClsBLInvoice keep one data-layer
' instance for their lifetime. clsBLInvoicePrinting builds a new one inside every method.
Imports SolleTix
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLInvestmentReports
    ''' <summary>
    ''' Created once in the constructor for the named SQL Server database and used by every method
    ''' of this class, so all report calls on one object go to the same instance.
    ''' </summary>
    Dim DL As clsDataLayer
    Private dtEndDate As Date
    Private dtStartDate As Date
    ''' <summary>
    ''' Criteria text goes to the data layer as given; nothing in this class builds, checks or
    ''' changes it.
    ''' </summary>
    Private strcriteria As String
    ''' <summary>
    ''' Read only by fnMinDealDate.
    ''' </summary>
    Private strfrmtype As String
    ''' <summary>
    ''' Summary is forwarded by the daybook, OpShHdr and refund reports; GroupBy by those three plus
    ''' the order-wise report.
    ''' </summary>
    Private blnsummary As Boolean
    Private strGroupBy As String
    ''' <summary>
    ''' Admin and UserId are forwarded only by fnGetPersonName.
    ''' </summary>
    Private stradmin As String
    Private struserid As String

    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(value As Date)
            dtEndDate = value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(value As Date)
            dtStartDate = value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return strcriteria
        End Get
        Set(ByVal Value As String)
            strcriteria = Value
        End Set
    End Property

    Public Property frmType() As String
        Get
            Return strfrmtype
        End Get
        Set(ByVal Value As String)
            strfrmtype = Value
        End Set
    End Property

    Public Property Summary() As Boolean
        Get
            Return blnsummary
        End Get
        Set(ByVal Value As Boolean)
            blnsummary = Value
        End Set
    End Property

    Public Property GroupBy() As String
        Get
            Return strGroupBy
        End Get
        Set(ByVal Value As String)
            strGroupBy = Value
        End Set
    End Property

    Public Property Admin() As String
        Get
            Return stradmin
        End Get
        Set(ByVal Value As String)
            stradmin = Value
        End Set
    End Property

    Public Property UserId() As String
        Get
            Return struserid
        End Get
        Set(ByVal Value As String)
            struserid = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies GroupBy, Summary and Criteria onto the data layer and returns its daybook table
    ''' directly; the three values are read at call time, not when the properties are set.
    ''' </summary>
    Public Function fnMergeRepForDaybook() As DataTable
        With Me
            DL.GroupBy = .GroupBy
            DL.Summary = .Summary
            DL.Criteria = .Criteria
            Return DL.fnMergeRepForDaybook
        End With

    End Function

    ''' <summary>
    ''' Same three-value hand-off as the daybook report, with the table taken from
    ''' fnMergeRepForOpShHdr.
    ''' </summary>
    Public Function fnMergeRepForOpShHdr() As DataTable
        Dim DT As New DataTable
        With Me
            DL.GroupBy = .GroupBy
            DL.Summary = .Summary
            DL.Criteria = .Criteria
            Return DL.fnMergeRepForOpShHdr
        End With
    End Function
    ''' <summary>
    ''' Passes the same three values as the merge reports before asking for the refund table.
    ''' </summary>
    Public Function fnRefundReport() As DataTable
        Dim DT As New DataTable
        With Me
            DL.Summary = .Summary
            DL.Criteria = .Criteria
            DL.GroupBy = .GroupBy
            Return DL.fnRefundReport()
        End With
    End Function

    ''' <summary>
    ''' Only frmType is assigned by this method; no other property of this object is passed for this
    ''' query.
    ''' </summary>
    Public Function fnMinDealDate() As DataTable
        Dim DT As New DataTable
        With Me
            DL.frmType = .frmType

            Return DL.fnMinDealDate
        End With
    End Function

    ''' <summary>
    ''' Passes Criteria and GroupBy but not Summary, so a Summary value set on this object is not
    ''' forwarded by this call.
    ''' </summary>
    Public Function fnOrderwiseApplicationReport() As DataTable
        Dim dt As New DataTable
        With Me
            DL.Criteria = .Criteria
            DL.GroupBy = .GroupBy
            Return DL.fnOrderwiseApplicationReport
        End With
    End Function

    ''' <summary>
    ''' Needs no input from this object; returns the security-type table the data layer gives back.
    ''' </summary>
    Public Function fnSecuritytype() As DataTable
        Dim DT As New DataTable
        DT = DL.fnGetSecurityType

        Return DT
    End Function
    ''' <summary>
    ''' Parameterless lookup that returns the company-list DataSet straight from the data layer.
    ''' </summary>
    Public Function fnGetCompanyList() As DataSet
        Dim ds As New DataSet

        Return DL.fnGetCompanyList
    End Function

    ''' <summary>
    ''' Forwards UserId and Admin as plain strings, then returns the person-name table; how Admin
    ''' affects the result is decided in the data layer.
    ''' </summary>
    Public Function fnGetPersonName() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        With Me
            DL.UserId = .UserId
            DL.Admin = .Admin
            dt = DL.fnFillPersonName()
        End With

        Return dt
    End Function

    ''' <summary>
    ''' Maps StartDate to the data layer's Sdate and EndDate to Edate, along with Criteria; a Date
    ''' property never set holds the type's default value, so both ends of the range should be set
    ''' before calling.
    ''' </summary>
    Public Function fnGetReportSourceForInsDividendAnalysis() As DataTable
        With Me
            DL.Sdate = .StartDate
            DL.Edate = .EndDate

            DL.Criteria = .Criteria
            Return DL.fnGetReportSourceForInsDividendAnalysis

        End With
    End Function
    ''' <summary>
    ''' This lookup and the two below take no input from this object and return what the data layer
    ''' returns.
    ''' </summary>
    Public Function fnGetScriptType() As DataTable
        Return DL.fnGetScriptType()
    End Function
    Public Function fnGetDatasourceforcostCenter() As DataTable
        Return DL.fnGetDatasourceforcostCenter()
    End Function
    Public Function fnGetScriptTypeforHolding() As DataSet
        Return DL.fnGetScriptTypeForHolding()
    End Function
    ''' <summary>
    ''' Binds the data layer to strdbname with the SQLSERVER database type at construction; this
    ''' class offers no later way to point it elsewhere.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)

        DL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SQLSERVER)
    End Sub
End Class

''' <summary>
''' Holds invoice, challan, voucher and report parameters and forwards them to one clsDataLayer
''' created in the constructor; each method assigns only the fields its own query uses.
''' </summary>
Public Class ClsBLInvoice

    ''' <summary>
    ''' Created in the parameterless constructor without a database name; methods that need one
    ''' assign DBName themselves before calling.
    ''' </summary>
    Private clsDL As clsDataLayer
    ''' <summary>
    ''' Used only by fnGetReportsourceforInvoice, which sends it as the data layer's Criteria; every
    ''' other criteria-based method sends strCriteria instead.
    ''' </summary>
    Private strCriteriaForInvoice As String
    ''' <summary>
    ''' Type is sent by the invoice, delivery challan, invoice number, custom invoice and local
    ''' invoice methods.
    ''' </summary>
    Private strType As String
    Private strCriteria As String
    ''' <summary>
    ''' Assigned to the data layer by fnGetReportsourceforInvoice, fnGetNos, fnGetFields, the three
    ''' voucher reports, fnGetDataSourceForDailyReq and fnGetPartyForVoucher; the remaining methods
    ''' do not assign DBName.
    ''' </summary>
    Private strdbname As String
    Private intCompanyID As Integer
    Private intPeriodId As Integer
    Private intDocId As Integer
    Private strView As String
    Private dtpSdate As Date
    Private dtpEDate As Date
    ''' <summary>
    ''' FinYear is sent only by the three voucher report methods.
    ''' </summary>
    Private strFinYear As String
    ''' <summary>
    ''' ImagePath and UserId are sent only by fnGetReportSourceForOtherVoucher.
    ''' </summary>
    Private strImagePath As String
    Private struserId As String


    Public Property CriteriaForInvoice() As String
        Get
            Return strCriteriaForInvoice
        End Get
        Set(ByVal value As String)
            strCriteriaForInvoice = value
        End Set
    End Property


    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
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

    Public Property CompanyId() As Integer
        Get
            Return intCompanyID
        End Get
        Set(ByVal value As Integer)
            intCompanyID = value
        End Set
    End Property

    Public Property PeriodId() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal value As Integer)
            intPeriodId = value
        End Set
    End Property

    Public Property DocId() As Integer
        Get
            Return intDocId
        End Get
        Set(ByVal value As Integer)
            intDocId = value
        End Set
    End Property

    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal value As String)
            strView = value
        End Set
    End Property

    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal value As Date)
            dtpSdate = value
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

    Public Property FinYear() As String
        Get
            Return strFinYear
        End Get
        Set(ByVal value As String)
            strFinYear = value
        End Set
    End Property
    Public Property ImagePath() As String
        Get
            Return strImagePath
        End Get
        Set(ByVal value As String)
            strImagePath = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return struserId
        End Get
        Set(ByVal value As String)
            struserId = value
        End Set
    End Property
    ''' <summary>
    ''' Sends DBName, company, document, period, Type and both dates, takes its criteria from
    ''' CriteriaForInvoice rather than Criteria, and returns the fnGetReportSourceForInvoiceMBP
    ''' result.
    ''' </summary>
    Public Function fnGetReportsourceforInvoice() As DataSet

        Dim ds As New DataSet
        With Me
            clsDL.DBName = strdbname
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.Doc_ID = intDocId
            clsDL.LoggedPeriodId = intPeriodId
            clsDL.Type = strType
            clsDL.Sdate = dtpSdate
            clsDL.Edate = dtpEDate
            clsDL.Criteria = strCriteriaForInvoice
            Return clsDL.fnGetReportSourceForInvoiceMBP()


        End With
    End Function
    ''' <summary>
    ''' Sends company, period, Type, dates and Criteria, but no DBName or document id.
    ''' </summary>
    Public Function fnGetReportsourceforDeliveryChallan() As DataSet

        With Me
            Dim ds As New DataSet
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.LoggedPeriodId = intPeriodId
            clsDL.Type = strType
            clsDL.Sdate = dtpSdate
            clsDL.Edate = dtpEDate
            clsDL.Criteria = strCriteria
            ds = clsDL.fnGetReportsourceforDeliveryChallan
            Return ds

        End With
    End Function
    ''' <summary>
    ''' Same hand-off as the delivery challan except that Type is not sent.
    ''' </summary>
    Public Function fnGetReportsourceforSampleInvoice() As DataSet
        With Me
            Dim ds As New DataSet
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.LoggedPeriodId = intPeriodId

            clsDL.Sdate = dtpSdate
            clsDL.Edate = dtpEDate
            clsDL.Criteria = strCriteria
            ds = clsDL.fnGetReportsourceforSampleInvoice
            Return ds

        End With
    End Function
    Public Function fnGetInvoicePrefix() As DataSet

        Dim ds As New DataSet
        Try
            With clsDL
            End With

        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    Public Function fnGetInvoiceParty() As DataSet

        Dim ds As New DataSet
        Try
            With clsDL
            End With

        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Sends document, company, period and database; any exception from the data layer is caught
    ''' and turned into a Nothing result, so callers must test for Nothing rather than expect an
    ''' exception.
    ''' </summary>
    Public Function fnGetNos() As DataSet

        Dim ds As New DataSet
        Try
            With Me
                clsDL.Doc_ID = intDocId
                clsDL.LoggedCompanyId = intCompanyID
                clsDL.LoggedPeriodId = intPeriodId
                clsDL.DBName = strdbname
                ds = clsDL.fnGetNos()
            End With

        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    Public Function fnGetJobType() As DataTable

    End Function
    ''' <summary>
    ''' Sends View and DBName to the criteria-builder field query and returns only its first table;
    ''' the data set must hold at least one table, because Tables(0) raises an error otherwise.
    ''' </summary>
    Public Function fnGetFields() As DataTable

        Dim ds As New DataSet
        With Me
            clsDL.View = strView
            clsDL.DBName = strdbname
            ds = clsDL.fnGetFieldsForCriteriaBuilder
            Return ds.Tables(0)
        End With
    End Function
    ''' <summary>
    ''' Only Criteria is passed; the first table of the GRN data set is returned and any later
    ''' tables are dropped.
    ''' </summary>
    Public Function fnGetReportSourceForGRN() As DataTable

        Dim ds As New DataSet
        With Me
            clsDL.Criteria = strCriteria
            ds = clsDL.fnGetReportSourceForGRN
            Return ds.Tables(0)
        End With
    End Function
    ''' <summary>
    ''' Same pattern for purchase orders: Criteria in, first table out.
    ''' </summary>
    Public Function fnGetReportSourceForPurchaseOrder() As DataTable

        Dim ds As New DataSet
        With Me
            clsDL.Criteria = strCriteria
            ds = clsDL.fnGetReportSourceForPurchaseOrder
            Return ds.Tables(0)
        End With
    End Function
    ''' <summary>
    ''' Passes document, criteria, database, company, financial year, user id and image path; if the
    ''' data layer returns Nothing, the local table is never assigned and Nothing is returned,
    ''' otherwise the first table is.
    ''' </summary>
    Public Function fnGetReportSourceForOtherVoucher() As DataTable

        Dim ds As New DataSet
        Dim DT As DataTable
        With Me
            clsDL.Doc_ID = intDocId
            clsDL.Criteria = strCriteria
            clsDL.DBName = strdbname
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.FinYear = strFinYear
            clsDL.UserId = struserId
            clsDL.ImagePath = strImagePath
            ds = clsDL.fnGetReportSourceForOtherVoucher
            If Not ds Is Nothing Then
                DT = ds.Tables(0)
            End If
            Return DT
        End With
    End Function
    ''' <summary>
    ''' Like the other-voucher report, including the Nothing check, but without user id and image
    ''' path.
    ''' </summary>
    Public Function fnGetReportSourceVoucherAging() As DataTable

        Dim ds As New DataSet
        Dim DT As DataTable
        With Me
            clsDL.Doc_ID = intDocId
            clsDL.Criteria = strCriteria
            clsDL.DBName = strdbname
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.FinYear = strFinYear
            ds = clsDL.fnGetReportSourceVoucherAging
            If Not ds Is Nothing Then
                DT = ds.Tables(0)
            End If
            Return DT
        End With
    End Function
    ''' <summary>
    ''' Uses the same five inputs as the aging report; only the data-layer method called differs.
    ''' </summary>
    Public Function fnGetReportSourceVoucheritemDtl() As DataTable
        Dim ds As New DataSet
        Dim DT As DataTable
        With Me
            clsDL.Doc_ID = intDocId
            clsDL.Criteria = strCriteria
            clsDL.DBName = strdbname
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.FinYear = strFinYear
            ds = clsDL.fnGetReportSourceVoucheritemDtl
            If Not ds Is Nothing Then
                DT = ds.Tables(0)
            End If
            Return DT
        End With
    End Function
    ''' <summary>
    ''' Sends company, period and Type only; dates and criteria are not part of the number lookup.
    ''' </summary>
    Public Function fnGetInvoiceNumber() As DataSet
        With Me
            Dim ds As New DataSet
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.LoggedPeriodId = intPeriodId
            clsDL.Type = strType
            ds = clsDL.fnGetInvoiceNumber
            Return ds

        End With
    End Function
    ''' <summary>
    ''' Sends the same six values as the delivery challan and returns the custom-invoice data set.
    ''' </summary>
    Public Function fnGetReportsourceforCustomInvoice() As DataSet

        With Me
            Dim ds As New DataSet
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.LoggedPeriodId = intPeriodId
            clsDL.Type = strType
            clsDL.Sdate = dtpSdate
            clsDL.Edate = dtpEDate
            clsDL.Criteria = strCriteria
            ds = clsDL.fnGetReportsourceforCustomInvoice
            Return ds

        End With
    End Function
    ''' <summary>
    ''' Same six inputs again, routed to the local-invoice query.
    ''' </summary>
    Public Function fnGetReportsourceforLocalInvoice() As DataSet

        With Me
            Dim ds As New DataSet
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.LoggedPeriodId = intPeriodId
            clsDL.Type = strType
            clsDL.Sdate = dtpSdate
            clsDL.Edate = dtpEDate
            clsDL.Criteria = strCriteria
            ds = clsDL.fnGetReportsourceforLocalInvoice
            Return ds

        End With
    End Function

    ''' <summary>
    ''' Passes company, database, date range and document id, with no criteria.
    ''' </summary>
    Public Function fnGetDataSourceForDailyReq() As DataSet

        Dim ds As New DataSet
        With Me
            clsDL.LoggedCompanyId = intCompanyID
            clsDL.DBName = strdbname
            clsDL.Sdate = dtpSdate
            clsDL.Edate = dtpEDate
            clsDL.Doc_ID = intDocId
            Return clsDL.fnGetDataSourceForDailyReq

        End With
    End Function

    Public Function fnGetBankForFOB() As DataSet
        Dim ds As New DataSet
        With clsDL
        End With
        Return ds
    End Function

    ''' <summary>
    ''' The database name is the only input; an exception is caught and turned into a Nothing
    ''' return, as in fnGetNos.
    ''' </summary>
    Public Function fnGetPartyForVoucher() As DataSet

        Dim ds As New DataSet
        Try
            With Me
                clsDL.DBName = strdbname
                ds = clsDL.fnGetPartyForVoucher
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Builds the data layer with no database name or type; the methods then configure that
    ''' instance through its properties.
    ''' </summary>
    Public Sub New()

        clsDL = New clsDataLayer
        clsDL = New clsDataLayer
    End Sub

End Class


''' <summary>
''' Printing and label parameters; unlike the other two classes, each method creates a fresh
''' clsDataLayer, so nothing assigned during one call is present on the object used by the next.
''' </summary>
Public Class clsBLInvoicePrinting
    ''' <summary>
    ''' Reassigned at the start of every method, so it holds only the instance from the most recent
    ''' call.
    ''' </summary>
    Private clsDLPayment As clsDataLayer

    Private strCriteria As String
    Private intDocID As Integer
    Private intLoggedCompanyID As Integer
    Private dtpSdate As Date
    Private dtpEDate As Date
    Private strdbname As String
    Private strItemName As String
    ''' <summary>
    ''' The three quantities and the three Lbl values are read only by fnGetreportSourceforLabel.
    ''' </summary>
    Private intqty1 As Integer
    Private intqty2 As Integer
    Private intqty3 As Integer
    Private intLbl1 As Integer
    Private intLbl2 As Integer
    Private intLbl3 As Integer
    ''' <summary>
    ''' SubItemName and ChallanNo are likewise read only by the label method.
    ''' </summary>
    Private strSubItemName As String
    Private strChallanNo As String
    Private strImagePath As String
    ''' <summary>
    ''' LogoPath is sent by the invoice printing, service tax and _Ex methods; qrPath only by
    ''' invoice printing and _Ex.
    ''' </summary>
    Private strLogoPath As String
    Private strqrPath As String
    ''' <summary>
    ''' UserId is sent only by fnGETREPORTSOURCEFORInvoicePrinting.
    ''' </summary>
    Private struserId As String

    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(value As String)
            strCriteria = value
        End Set
    End Property
    Public Property Doc_ID() As Integer
        Get
            Return intDocID
        End Get
        Set(value As Integer)
            intDocID = value
        End Set
    End Property
    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(value As Integer)
            intLoggedCompanyID = value
        End Set
    End Property
    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(value As Date)
            dtpSdate = value
        End Set
    End Property
    Public Property Edate() As Date
        Get
            Return dtpEDate
        End Get
        Set(value As Date)
            dtpEDate = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(value As String)
            strdbname = value
        End Set
    End Property
    Public Property ItemName() As String
        Get
            Return strItemName
        End Get
        Set(value As String)
            strItemName = value
        End Set
    End Property

    Public Property qty1() As Integer
        Get
            Return intqty1
        End Get
        Set(value As Integer)
            intqty1 = value
        End Set
    End Property

    Public Property qty2() As Integer
        Get
            Return intqty2
        End Get
        Set(value As Integer)
            intqty2 = value
        End Set
    End Property
    Public Property qty3() As Integer
        Get
            Return intqty3
        End Get
        Set(value As Integer)
            intqty3 = value
        End Set
    End Property
    Public Property Lbl1() As Integer
        Get
            Return intLbl1
        End Get
        Set(value As Integer)
            intLbl1 = value
        End Set
    End Property
    Public Property Lbl2() As Integer
        Get
            Return intLbl2
        End Get
        Set(value As Integer)
            intLbl2 = value
        End Set
    End Property
    Public Property Lbl3() As Integer
        Get
            Return intLbl3
        End Get
        Set(value As Integer)
            intLbl3 = value
        End Set
    End Property

    Public Property SubItemName() As String
        Get
            Return strSubItemName
        End Get
        Set(value As String)
            strSubItemName = value
        End Set
    End Property
    Public Property ChallanNo() As String
        Get
            Return strChallanNo
        End Get
        Set(value As String)
            strChallanNo = value
        End Set
    End Property

    Public Property ImagePath() As String
        Get
            Return strImagePath
        End Get
        Set(value As String)
            strImagePath = value
        End Set
    End Property
    Public Property LogoPath() As String
        Get
            Return strLogoPath
        End Get
        Set(value As String)
            strLogoPath = value
        End Set
    End Property
    Public Property qrPath() As String
        Get
            Return strqrPath
        End Get
        Set(value As String)
            strqrPath = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return struserId
        End Get
        Set(value As String)
            struserId = value
        End Set
    End Property

    ''' <summary>
    ''' Sends database, date range, document id and company to the bill-number lookup on a new data
    ''' layer.
    ''' </summary>
    Public Function fnGetBillNoforInvoicePrinting() As DataSet
        clsDLPayment = New clsDataLayer
        Dim ds As DataSet
        With Me
            clsDLPayment.DBName = strdbname

            clsDLPayment.Sdate = dtpSdate
            clsDLPayment.Edate = dtpEDate

            clsDLPayment.Doc_ID = intDocID
            clsDLPayment.LoggedCompanyId = intLoggedCompanyID
            ds = clsDLPayment.fnGetBillNoforInvoicePrinting
        End With
        Return ds
    End Function
    ''' <summary>
    ''' The database name is the only value given to this lookup.
    ''' </summary>
    Public Function fnGetItemMasterFGForLabel() As DataSet
        clsDLPayment = New clsDataLayer
        Dim ds As DataSet
        With Me
            clsDLPayment.DBName = strdbname
            ds = clsDLPayment.fnGetItemMasterFGForLabel

        End With
        Return ds
    End Function
    ''' <summary>
    ''' Sends the widest set of printing inputs: database, criteria, dates, user id, and the image,
    ''' logo and QR paths.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORInvoicePrinting() As DataSet

        clsDLPayment = New clsDataLayer
        Dim ds As DataSet
        With Me
            clsDLPayment.DBName = strdbname
            clsDLPayment.Criteria = strCriteria
            clsDLPayment.Sdate = dtpSdate
            clsDLPayment.Edate = dtpEDate
            clsDLPayment.UserId = struserId
            clsDLPayment.ImagePath = strImagePath
            clsDLPayment.LogoPath = strLogoPath
            clsDLPayment.qrPath = strqrPath
            ds = clsDLPayment.fnGETREPORTSOURCEFORInvoicePrinting()


        End With
        Return ds
    End Function
    ''' <summary>
    ''' Same as invoice printing minus user id and QR path, and the result is a DataTable rather
    ''' than a DataSet.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORInvPrintForServiceTax() As DataTable

        clsDLPayment = New clsDataLayer
        Dim dt As DataTable
        With Me
            clsDLPayment.DBName = strdbname
            clsDLPayment.Criteria = strCriteria
            clsDLPayment.Sdate = dtpSdate
            clsDLPayment.Edate = dtpEDate
            clsDLPayment.ImagePath = strImagePath
            clsDLPayment.LogoPath = strLogoPath

            dt = clsDLPayment.fnGETREPORTSOURCEFORInvPrintForServiceTax()


        End With
        Return dt
    End Function
    ''' <summary>
    ''' Sends database, criteria, dates and image path only, with no logo or QR path.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORInvPrintForJOB() As DataSet

        clsDLPayment = New clsDataLayer
        Dim ds As DataSet
        With Me
            clsDLPayment.DBName = strdbname
            clsDLPayment.Criteria = strCriteria
            clsDLPayment.Sdate = dtpSdate
            clsDLPayment.Edate = dtpEDate
            clsDLPayment.ImagePath = strImagePath
            ds = clsDLPayment.fnGETREPORTSOURCEFORInvPrintForJOB()


        End With
        Return ds
    End Function
    ''' <summary>
    ''' Sends the same three paths as invoice printing but no user id, and returns a DataTable.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORInvoicePrinting_Ex() As DataTable

        clsDLPayment = New clsDataLayer
        Dim dt As DataTable
        With Me
            clsDLPayment.DBName = strdbname
            clsDLPayment.Criteria = strCriteria
            clsDLPayment.Sdate = dtpSdate
            clsDLPayment.Edate = dtpEDate
            clsDLPayment.ImagePath = strImagePath
            clsDLPayment.LogoPath = strLogoPath
            clsDLPayment.qrPath = strqrPath
            dt = clsDLPayment.fnGETREPORTSOURCEFORInvoicePrinting_Ex()


        End With
        Return dt
    End Function
    ''' <summary>
    ''' The only printing method that forwards the company id; no image, logo or QR path is sent.
    ''' </summary>
    Public Function fnGETREPORTSOURCEFORDetailedPrinting() As DataTable

        clsDLPayment = New clsDataLayer
        Dim dt As DataTable
        With Me
            clsDLPayment.DBName = strdbname
            clsDLPayment.Criteria = strCriteria
            clsDLPayment.Sdate = dtpSdate
            clsDLPayment.Edate = dtpEDate
            clsDLPayment.LoggedCompanyId = intLoggedCompanyID

            dt = clsDLPayment.fnGETREPORTSOURCEFORDetailedPrinting()


        End With
        Return dt
    End Function
    ''' <summary>
    ''' Sends item and sub-item names, challan number, the three quantities, the three label values
    ''' and Sdate without Edate, so the label query receives a single date.
    ''' </summary>
    Public Function fnGetreportSourceforLabel() As DataSet

        clsDLPayment = New clsDataLayer
        Dim ds As DataSet
        With Me
            clsDLPayment.DBName = strdbname
            clsDLPayment.ItemName = strItemName
            clsDLPayment.Sdate = dtpSdate
            clsDLPayment.qty1 = intqty1
            clsDLPayment.qty2 = intqty2
            clsDLPayment.qty3 = intqty3
            clsDLPayment.Lbl1 = intLbl1
            clsDLPayment.Lbl2 = intLbl2
            clsDLPayment.Lbl3 = intLbl3
            clsDLPayment.ChallanNo = strChallanNo
            clsDLPayment.SubItemName = strSubItemName
            ds = clsDLPayment.fnGetreportSourceforLabel

        End With
        Return ds
    End Function
End Class
