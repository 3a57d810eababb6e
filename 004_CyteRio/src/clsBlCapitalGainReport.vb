' Provides capital-gain summary and detailed reports plus the lookup lists used to filter them.
' The report methods send criteria text and the StartDate–EndDate range to one shared data-layer
' object. The plain summary also sends Type and CapCriteria, and the plain detailed report sends
' CapCriteriaForDtl. The CII variants send only criteria and dates. The list methods send nothing
' except fnGetPersonaName, which sends user and admin. The database is fixed by the constructor
' argument, so there is no DBName property.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBlCapitalGainReport

#Region "Declarations"
    Private clsdl As clsDataLayer
#End Region

#Region "Properties"

    ''' <summary>
    ''' Sent only by fnShowCapGainDetailedReport, as the data layer's CapCriteriaForDtl.
    ''' </summary>
    Public Property CapCriteriaForDtl() As String
        Get
            Return strCapCriteriaforDtl
        End Get
        Set(ByVal value As String)
            strCapCriteriaforDtl = value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return strtype
        End Get
        Set(ByVal value As String)
            strtype = value
        End Set
    End Property
    Public Property Criteria() As String
        Get
            Return strcriteria
        End Get
        Set(ByVal value As String)
            strcriteria = value
        End Set
    End Property
    ''' <summary>
    ''' Sent only by the summary report, where it goes to the data layer's Criteria1 value rather
    ''' than Criteria.
    ''' </summary>
    Public Property CapCriteria() As String
        Get
            Return strcapcriteria
        End Get
        Set(ByVal value As String)
            strcapcriteria = value
        End Set
    End Property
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
#End Region

#Region "Methods"
    ''' <summary>
    ''' The only report that sends Type and CapCriteria. Criteria goes to Criteria and CapCriteria
    ''' goes to Criteria1, so the two filters reach the data layer separately.
    ''' </summary>
    Public Function fnShowCapGainSummaryReport() As DataTable
        Dim dlCapGainReport As clsDataLayer = clsdl
        dlCapGainReport.Type = strtype
        dlCapGainReport.Criteria = strcriteria
        dlCapGainReport.Criteria1 = strcapcriteria
        dlCapGainReport.StartDate = dtStartDate
        dlCapGainReport.EndDate = dtEndDate
        Return dlCapGainReport.fnShowCapGainSummaryReport
    End Function
    ''' <summary>
    ''' Sends the common criteria and date range plus CapCriteriaForDtl. Type and CapCriteria are
    ''' not sent.
    ''' </summary>
    Public Function fnShowCapGainDetailedReport() As DataTable
        Dim dlCapGainReport As clsDataLayer = clsdl
        dlCapGainReport.Criteria = strcriteria
        dlCapGainReport.StartDate = dtStartDate
        dlCapGainReport.EndDate = dtEndDate
        dlCapGainReport.CapCriteriaForDtl = strCapCriteriaforDtl
        Return dlCapGainReport.fnShowCapGainDetailedReport
    End Function
    ''' <summary>
    ''' Sends only Criteria and the two dates. Type and the extra criteria set for other reports do
    ''' not affect this result.
    ''' </summary>
    Public Function fnShowCapGainSummaryReportAsPerCII() As DataTable
        Dim dlCapGainReport As clsDataLayer = clsdl
        dlCapGainReport.Criteria = strcriteria
        dlCapGainReport.StartDate = dtStartDate
        dlCapGainReport.EndDate = dtEndDate
        Return dlCapGainReport.fnShowCapGainSummaryReportAsPerCII
    End Function
    ''' <summary>
    ''' Sends the same three values as the CII summary and calls the detailed variant.
    ''' </summary>
    Public Function fnShowCapGainDetailedReportAsPerCII() As DataTable
        Dim dlCapGainReport As clsDataLayer = clsdl
        dlCapGainReport.Criteria = strcriteria
        dlCapGainReport.StartDate = dtStartDate
        dlCapGainReport.EndDate = dtEndDate
        Return dlCapGainReport.fnShowCapGainDetailedReportAsPerCII
    End Function
    ''' <summary>
    ''' Sends no inputs of its own, so the list depends only on the database chosen in the
    ''' constructor. The same holds for the security type, script type, holding script type and
    ''' broker/DP lists below.
    ''' </summary>
    Public Function fnGetCompanyList() As DataSet
        Dim dlCapGainReport As clsDataLayer = clsdl
        Return dlCapGainReport.fnGetCompanyList
    End Function

    Public Function fnGetSecurityType() As DataTable
        Dim dlCapGainReport As clsDataLayer = clsdl
        Return dlCapGainReport.fnGetSecurityType
    End Function
    Public Function fnGetScriptType() As DataTable
        Dim dlCapGainReport As clsDataLayer = clsdl
        Return dlCapGainReport.fnGetScriptType
    End Function
    ''' <summary>
    ''' The only lookup that sends inputs: UserId and Admin, passed to the data layer as strings.
    ''' </summary>
    Public Function fnGetPersonaName() As DataTable
        Dim dtPersonForBank As New DataTable
        Dim dsTemp As New DataSet
        Dim dlCapGainReport As clsDataLayer = clsdl
        dlCapGainReport.UserId = struserid
        dlCapGainReport.Admin = stradmin
        Return dlCapGainReport.fnFillPersonName
    End Function
    Public Function fnGetScriptTypeforHolding() As DataSet
        Dim dlCapGainReport As clsDataLayer = clsdl
        Return dlCapGainReport.fnGetScriptTypeForHolding
    End Function
    Public Function fnGetBrokerAndDP() As DataSet
        Dim dlCapGainReport As clsDataLayer = clsdl
        Return dlCapGainReport.fnGetBrokerAndDP
    End Function
#End Region

#Region "Private Member"
    Private strCapCriteriaforDtl As String
    Private dtEndDate As Date
    Private dtStartDate As Date
    Private strtype As String
    Private strcriteria As String
    Private strcapcriteria As String
    Private stradmin As String
    Private struserid As String
#End Region
    ''' <summary>
    ''' The database name and the LogMaster type given here fix the data layer for every report and
    ''' lookup made by this object.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        clsdl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.LogMaster)
    End Sub

End Class
