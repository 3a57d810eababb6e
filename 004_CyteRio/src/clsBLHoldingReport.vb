' Builds the data for holding, market valuation, ledger mismatch, share bill register,
' return-on-investment and INV reports. It does this by forwarding each request to one SQL Server
' data-layer object made in the constructor. Each method copies a chosen subset of this class's
' public properties onto that object inside a With block. It then calls the data-layer method of
' the same or a similar name and returns its DataTable or DataSet unchanged. Callers must assign
' the properties a report uses, such as Criteria, Sdate, Edate and HoldingType, before calling it.
' A property a method does not copy is not touched on the data layer by that call.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBlHoldingReport
#Region "Variables"
    ''' <summary>
    ''' Shared by all methods: each one writes its parameters onto this instance and then queries
    ''' it, so parameters and query always go through the same object.
    ''' </summary>
    Private clsdl As clsDataLayer
#End Region
#Region "Constructors"
    ''' <summary>
    ''' The database name is passed straight through, and the database type is fixed to SQL Server
    ''' for every report.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        clsdl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' Report settings assigned by the caller; none is validated here, and each reaches the data
    ''' layer only through the methods that copy it.
    ''' </summary>
    Public Property US88 As Boolean
    Public Property ForPrintReport As Boolean
    Public Property IgnoreZero As Boolean
    Public Property MarketRateDate As Date
    Public Property Lotwise As Boolean
    Public Property EndDate As Date
    Public Property StartDate As Date
    Public Property Type As String
    Public Property Criteria As String
    Public Property Criteria1 As String
    Public Property Admin As String
    Public Property UserId As String
    Public Property ScriptType As String
    Public Property RepType As Integer
    Public Property HoldingType As Integer
    Public Property OpeningData As Boolean
    Public Property InvAbove As Double
    Public Property Sdate As Date
    Public Property Edate As Date
    ''' <summary>
    ''' Coid is copied as the data layer's CompanyId in most methods, but as LoggedCompanyId in the
    ''' ledger mismatch report source.
    ''' </summary>
    Public Property Coid As Integer
    Public Property SecurityType As String
    Public Property TransNo As String
    ''' <summary>
    ''' Summary is copied under the data layer's Summ property, and only by the net-position bill
    ''' register method.
    ''' </summary>
    Public Property Summary As Integer
#End Region
#Region "Functions/Methods"
    ''' <summary>
    ''' Lookup lists for filter controls; they take no parameters from this object.
    ''' </summary>
    Public Function fnGetSecurityType() As DataTable
        Return clsdl.fnGetSecurityType()
    End Function
    Public Function fnGetScriptType() As DataTable
        Return clsdl.fnGetScriptType()
    End Function

    ''' <summary>
    ''' Copies UserId and Admin first, so the person list query runs with the caller's values; the
    ''' returned table comes straight from the data layer.
    ''' </summary>
    Public Function fnGetPersonaName() As DataTable
        Dim dtPersonName As New DataTable
        Dim dsPersonName As New DataSet
        With clsdl
            .UserId = UserId
            .Admin = Admin
            dtPersonName = .fnFillPersonName()
        End With
        Return dtPersonName
    End Function

    ''' <summary>
    ''' Unlike the person lookup, this copies no user or admin values before the data-layer call.
    ''' </summary>
    Public Function fnGetDP() As DataTable
        Dim dtDP As New DataTable
        Dim dsPersonName As New DataSet
        With clsdl
            dtDP = .fnFilldgvDP()
        End With
        Return dtDP
    End Function

    Public Function fnGetScriptTypeforHolding() As DataSet
        Return clsdl.fnGetScriptTypeForHolding()
    End Function

    ''''''''''''''''''''''''' HOLDING REPORT '''''''''''''''''''''''''''
    Public Function fnGetHoldingRepForSummary() As DataTable
        ' Summary holding report: copies Lotwise, both criteria strings, HoldingType, RepType,
        ' OpeningData and InvAbove; no date properties are copied for this report.
        Dim dtHolding As New DataTable
        With clsdl
            .Lotwise = Lotwise
            .Criteria = Criteria
            .Criteria1 = Criteria1
            .HoldingType = HoldingType
            .RepType = RepType
            .OpeningData = OpeningData
            .InvAbove = InvAbove
            .HoldingType = HoldingType
            dtHolding = .fnGetHoldingRepForSummary()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Detail counterpart of the summary holding report; it copies the same settings except
    ''' RepType.
    ''' </summary>
    Public Function fnGetTotalHoldingRepForDtl() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Lotwise = Lotwise
            .Criteria = Criteria
            .Criteria1 = Criteria1
            .HoldingType = HoldingType
            .OpeningData = OpeningData
            .InvAbove = InvAbove
            dtHolding = .fnGetTotalHoldingRepForDtl()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Person-wise holding summary: takes its period from Sdate and Edate and also copies US88 and
    ''' HoldingType.
    ''' </summary>
    Public Function fnGetPHoldingRepForSummary() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .HoldingType = HoldingType
            .US88 = US88
            dtHolding = .fnGetPHoldingRepForSummary()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Same settings as the person-wise summary plus Coid, which is passed as CompanyId.
    ''' </summary>
    Public Function fnGetpHoldingRepPersonwithSecurity() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .CompanyId = Coid
            .HoldingType = HoldingType
            .US88 = US88
            dtHolding = .fnGetpHoldingRepPersonwithSecurity()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Adds RepType and SecurityType to the company-level person-wise settings.
    ''' </summary>
    Public Function fnGetpHoldingRepPersonwiseDtls() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .CompanyId = Coid
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .US88 = US88
            dtHolding = .fnGetpHoldingRepPersonwiseDtls()
        End With
        Return dtHolding
    End Function
    ''' <summary>
    ''' Copies exactly the same settings as the person-wise detail report; only the data-layer query
    ''' it calls differs.
    ''' </summary>
    Public Function fnGetpHoldingRepForTrfOneToOther() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .CompanyId = Coid
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .US88 = US88
            dtHolding = .fnGetpHoldingRepForTrfOneToOther()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Script-wise summary copies neither Coid nor US88, unlike the person-wise summary.
    ''' </summary>
    Public Function fnGetsHoldingRepScriptwiseSummary() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .HoldingType = HoldingType
            dtHolding = .fnGetsHoldingRepScriptwiseSummary()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Adds ForPrintReport and SecurityType to the script-wise settings; ForPrintReport is copied
    ''' only by the two script-wise methods.
    ''' </summary>
    Public Function fnGetsHoldingRepScriptWithSecurity() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .ForPrintReport = ForPrintReport
            .OpeningData = OpeningData
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            dtHolding = .fnGetsHoldingRepScriptWithSecurity()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Script-wise detail adds RepType and ScriptType on top of the security-level settings.
    ''' </summary>
    Public Function fnGetsHoldingRepScriptWiseDtls() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .ForPrintReport = ForPrintReport
            .OpeningData = OpeningData
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            dtHolding = .fnGetsHoldingRepScriptWiseDtls()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Copied only by the person-wise NAV detail method.
    ''' </summary>
    Public Property NavNew As Boolean

    ''' <summary>
    ''' Widest person-wise detail: besides the detail settings it copies NavNew, ScriptType and
    ''' TransNo.
    ''' </summary>
    Public Function fnGetpHoldingRepPersonwiseDtlsforNav() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .RepType = RepType
            .NavNew = NavNew
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .CompanyId = Coid
            .SecurityType = SecurityType
            .ScriptType = ScriptType
            .TransNo = TransNo
            .HoldingType = HoldingType
            .US88 = US88
            dtHolding = .fnGetpHoldingRepPersonwiseDtlsforNav()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Script-wise NAV detail copies TransNo and Coid but neither NavNew nor US88.
    ''' </summary>
    Public Function fnGetpHoldingRepScriptwiseDtlsforNav() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .ScriptType = ScriptType
            .OpeningData = OpeningData
            .CompanyId = Coid
            .TransNo = TransNo
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            dtHolding = .fnGetpHoldingRepScriptwiseDtlsforNav()
        End With
        Return dtHolding
    End Function


#End Region

#Region "Market Valuation Report Functions"

    ''' <summary>
    ''' This method and the next five copy the same ten settings, including MarketRateDate, and
    ''' differ only in the data-layer query they call.
    ''' </summary>
    Public Function fnGetMarketValuationRepScriptWiseDtls() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .CompanyId = Coid
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .MarketRateDate = MarketRateDate
            dtHolding = .fnGetMarketValuationRepScriptWiseDtls()
        End With
        Return dtHolding
    End Function

    Public Function fnGetMarketValuationRepPersonwiseDtl() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .CompanyId = Coid
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .MarketRateDate = MarketRateDate
            dtHolding = .fnGetMarketValuationRepPersonwiseDtl()
        End With
        Return dtHolding
    End Function

    Public Function fnGetMarketRateValuationRepPersonwise() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .CompanyId = Coid
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .MarketRateDate = MarketRateDate
            dtHolding = .fnGetMarketRateValuationRepPersonwise()
        End With
        Return dtHolding
    End Function
    Public Function fnGetMarketRateValuationRepScriptwise() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .CompanyId = Coid
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .MarketRateDate = MarketRateDate
            dtHolding = .fnGetMarketRateValuationRepScriptwise()
        End With
        Return dtHolding
    End Function
    Public Function fnGetMarketRateValuationRepOnclickofCOID() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .CompanyId = Coid
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .MarketRateDate = MarketRateDate
            dtHolding = .fnGetMarketRateValuationRepOnclickofCOID()
        End With
        Return dtHolding
    End Function
    Public Function fnGetMarketRateValuationRepOnclickofSecurityType() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .CompanyId = Coid
            .RepType = RepType
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .ScriptType = ScriptType
            .SecurityType = SecurityType
            .HoldingType = HoldingType
            .MarketRateDate = MarketRateDate
            dtHolding = .fnGetMarketRateValuationRepOnclickofSecurityType()
        End With
        Return dtHolding
    End Function

    ''' <summary>
    ''' Tabular person-wise valuation uses a smaller set: no RepType, script or security filters and
    ''' no HoldingType. It is the only method here that copies IgnoreZero.
    ''' </summary>
    Public Function fnGetReportSourceforMktValuationPersonwiseTabular() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .CompanyId = Coid
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            .IgnoreZero = IgnoreZero
            .MarketRateDate = MarketRateDate
            dtHolding = .fnGetReportSourceforMktValuationPersonwiseTabular()
        End With
        Return dtHolding
    End Function
#End Region

#Region "Ledger Group by Ledger Heads"
    ''' <summary>
    ''' Copied only by the ledger-group report source below.
    ''' </summary>
    Public Property AsOnDate As Date
    ''' <summary>
    ''' Opening-balance mismatch check copies only Criteria; unlike the as-on variant, no dates are
    ''' passed.
    ''' </summary>
    Public Function fnGetTotalHoldingRepForMismatcheDBalancesforOp() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Criteria = Criteria
            dtHolding = .fnGetTotalHoldingRepForMismatcheDBalancesOp()
        End With
        Return dtHolding
    End Function
    ''' <summary>
    ''' As-on mismatch check adds the Sdate/Edate period to the criteria.
    ''' </summary>
    Public Function fnGetTotalHoldingRepForMismatcheDBalancesforAsOn() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            dtHolding = .fnGetTotalHoldingRepForMismatcheDBalancesAsOn()
        End With
        Return dtHolding
    End Function
    ''' <summary>
    ''' Copies both the period and AsOnDate, and passes Coid as LoggedCompanyId rather than
    ''' CompanyId.
    ''' </summary>
    Public Function fnGetReportSourceForLedgerGroupByLedgerHeadMismatchBal() As DataTable
        Dim dtHolding As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .AsOnDate = AsOnDate
            .LoggedCompanyId = Coid
            .Criteria = Criteria
            dtHolding = .fnGetReportSourceForLedgerGroupByLedgerHeadForMismatchBal()
        End With
        Return dtHolding
    End Function


#End Region
    ''' <summary>
    ''' Takes no parameters from this object.
    ''' </summary>
    Public Function fnGetRepairReports() As DataSet
        Return clsdl.fnGetRepairReports()
    End Function

    ''' <summary>
    ''' Copied only by the two share bill register report-source methods.
    ''' </summary>
    Public Property PS As String
    Public Property DT As String
    ''' <summary>
    ''' Like the person lookup, copies UserId and Admin before the call, but returns a DataSet.
    ''' </summary>
    Public Function fngetDataSourceforshareBillReg() As DataSet
        Dim dsPersonName As New DataSet
        With clsdl
            .UserId = UserId
            .Admin = Admin
            dsPersonName = .fngetDataSourceforshareBillReg()
        End With
        Return dsPersonName
    End Function
    ''' <summary>
    ''' The initial empty DataSet is replaced by the data layer's result.
    ''' </summary>
    Public Function fngetReportSourceforshareBillReg() As DataSet
        Dim dsSourceTable As New DataSet
        With clsdl
            .DT = DT
            .PS = PS
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .Criteria1 = Criteria1
            dsSourceTable = .fngetReportSourceforshareBillReg()
        End With
        Return dsSourceTable
    End Function

    ''' <summary>
    ''' Same settings as the plain bill register plus Summary, which is passed as Summ.
    ''' </summary>
    Public Function fngetReportSourceforshareBillReg_NETPOSITION() As DataSet
        Dim dsSourceTable As New DataSet
        With clsdl
            .DT = DT
            .PS = PS
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .Criteria1 = Criteria1
            .Summ = Summary
            dsSourceTable = .fngetReportSourceforshareBillReg_NETPOSITION()
        End With
        Return dsSourceTable
    End Function

    ''' <summary>
    ''' Copies the period and both criteria strings.
    ''' </summary>
    Public Function fngetReportSourceforSpeculationStatement() As DataSet
        Dim dsSourceTable As DataSet
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .Criteria1 = Criteria1
            dsSourceTable = .fngetReportSourceforSpeculationStatement()
        End With
        Return dsSourceTable
    End Function

    ''' <summary>
    ''' Returning from inside the With block ends the block normally; only Coid and TransNo are
    ''' copied.
    ''' </summary>
    Public Function fnGetTrNofromTrdDtl() As DataSet
        With clsdl
            .CompanyId = Coid
            .TransNo = TransNo
            Return .fnGetTrNofromTrdDtl()
        End With
    End Function

    ''' <summary>
    ''' Copies HoldingType along with the period and criteria; the other holding flags are not
    ''' passed.
    ''' </summary>
    Public Function fnGetMaturityReportasReminder() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .HoldingType = HoldingType
            Return .fnGetMaturityReportasReminder()
        End With
    End Function

#Region "Functions Added for Return on Investment"

    ''' <summary>
    ''' Each return-on-investment method copies Sdate, Edate and Criteria; only the tabular
    ''' valuation one adds MarketRateDate.
    ''' </summary>
    Public Function fnGetpOpHoldingForReturnOnInv() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            Return .fnGetpOpHoldingForReturnOnInv()
        End With
    End Function

    Public Function fnGetpAsOnHoldingForReturnOnInv() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            Return .fnGetpAsOnHoldingForReturnOnInv()
        End With
    End Function

    Public Function fnShowCapGainDetailedReport_ReturnOnInv() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            Return .fnShowCapGainDetailedReport_ReturnOnInv()
        End With
    End Function

    Public Function fnGetSpeculation_ReturnOnInv() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            Return .fnGetSpeculation_ReturnOnInv()
        End With
    End Function

    Public Function fnGetReportSourceforMktValuationPersonwiseTabular_ReturnOnInv() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .MarketRateDate = MarketRateDate
            .Criteria = Criteria
            Return .fnGetReportSourceforMktValuationPersonwiseTabular_ReturnOnInv()
        End With
    End Function

    ''' <summary>
    ''' Calls the data layer's dividend query with the _ReturnOnInv suffix, even though this
    ''' method's name lacks it.
    ''' </summary>
    Public Function fnGetReportSourceForInsDividendAnalysis() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            Return .fnGetReportSourceForInsDividendAnalysis_ReturnOnInv()
        End With
    End Function

#End Region

#Region "Functions added for INV Reports"
    ''' <summary>
    ''' Total-holding INV report copies the period, the criteria and OpeningData.
    ''' </summary>
    Public Function fnGetINVReportforTotalHolding() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            Return .fnGetINVReportforTotalHolding
        End With
    End Function

    Public Function fnGetOpReportForINVBusinessforLotwiseHold() As DataTable
        With clsdl
            .Sdate = Sdate
            .Edate = Edate
            .Criteria = Criteria
            .OpeningData = OpeningData
            ' HoldingType is forced to 0 whatever the HoldingType property holds, so the caller's
            ' setting has no effect on this report.
            .HoldingType = 0
            Return .fnGetOpReportForINVBusinessforLotwiseHold
        End With
    End Function
    ''' <summary>
    ''' Only MarketRateDate is copied.
    ''' </summary>
    Public Function fnGetMarketRateForINVReport() As DataTable
        With clsdl
            .MarketRateDate = MarketRateDate
            Return .fnGetMarketRateForINVReport
        End With
    End Function
    ''' <summary>
    ''' Sets the data layer's Days to 0 before querying; no property of this object is used.
    ''' </summary>
    Public Function fnGetDateFromMark_Rt_Hdr() As DataTable
        With clsdl
            .Days = 0
            Return .fnGetDateFromMark_Rt_Hdr()
        End With
    End Function
#End Region

End Class
