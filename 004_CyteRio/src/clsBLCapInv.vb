' Gathers data for capital and investment reporting. It lists persons with their investment and
' capital data, lists person names for a user, and produces the all-entries report for a company
' as at a date. Each method sends DBName plus its own inputs to one shared data-layer object and
' returns that object's result unchanged. DBName must be set first because the constructor
' supplies no database name.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLCapInv

#Region "Declaration"
    Private clsdl As clsDataLayer
#End Region

#Region "Properties"
    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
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
    Public Property AsOnDate() As DateTime
        Get
            Return dtAsOnDate
        End Get
        Set(ByVal value As DateTime)
            dtAsOnDate = value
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
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Sends only the database name; no person, company or date filter is sent.
    ''' </summary>
    Public Function fnGetPersonsAndInvCap() As DataSet
        Dim dtPersonForBank As New DataTable
        Dim dsTemp As New DataSet
        Dim dlPersonName As clsDataLayer = clsdl
        dlPersonName.DBName = strdbname
        Return dlPersonName.fnGetPersonsAndInvCap
    End Function
    ''' <summary>
    ''' Sends UserId and Admin so the data layer can build the person list for that user. Both are
    ''' strings, passed as-is.
    ''' </summary>
    Public Function fnGetPersonaName() As DataTable
        Dim dtPersonForBank As New DataTable
        Dim dsTemp As New DataSet
        Dim dlPersonName As clsDataLayer = clsdl
        dlPersonName.DBName = strdbname
        dlPersonName.UserId = struserid
        dlPersonName.Admin = stradmin
        Return dlPersonName.fnFillPersonName
    End Function
    ''' <summary>
    ''' Sends the company id to the data layer's LoggedId value, not LoggedCompanyId. It also sends
    ''' the Criteria text and AsOnDate for the report.
    ''' </summary>
    Public Function fnGetReportSourceForCapInvAll() As DataSet
        Dim dtReportInv As New DataTable
        Dim dsTemp As New DataSet
        Dim dlCapInv As clsDataLayer = clsdl
        dlCapInv.DBName = strdbname
        dlCapInv.LoggedId = intLoggedCompanyID
        dlCapInv.Criteria = strCriteria
        dlCapInv.AsOnDate = dtAsOnDate
        Return dlCapInv.fnGetReportSourceForCapInvAll
    End Function

#End Region

#Region "Private Member"
    Private stradmin As String
    Private struserid As String
    Private intLoggedCompanyID As Integer
    Private strCriteria As String
    Private dtAsOnDate As Date
    Private strdbname As String
#End Region

    ''' <summary>
    ''' No database is given here; every method sends DBName before calling the data layer.
    ''' </summary>
    Public Sub New()
        clsdl = New clsDataLayer
    End Sub
End Class
