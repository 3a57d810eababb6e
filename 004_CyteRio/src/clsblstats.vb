' Returns user and company tables, stats report data, master-table lists and person names. Each
' comes through one clsDataLayer created without a database name, so DBName must be set before any
' call. fnGetDS fills the user and company tables that the read-only properties then return. The
' other functions copy their inputs onto the data layer and return its result.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLStats
    Private clsDLStats As New clsDataLayer()
    Private stradmin As String
    Public Property Admin() As String
        Get
            Admin = stradmin
        End Get
        Set(ByVal value As String)
            stradmin = value
        End Set
    End Property
    Private strComName As String
    Public Property ComName() As String
        Get
            ComName = strComName
        End Get
        Set(ByVal value As String)
            strComName = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing until fnGetDS runs; each run replaces this table and the company table.
    ''' </summary>
    Private dtUser As DataTable
    Public ReadOnly Property UserDataTable() As DataTable
        Get
           Return dtUser
        End Get
    End Property
    Private dtCompany As DataTable
    Public ReadOnly Property CompanyDataTable() As DataTable
        Get
            Return dtCompany
        End Get
    End Property
    Private dtStartDate As DateTime
    Public WriteOnly Property StartDate() As DateTime
        Set(ByVal value As DateTime)
            dtStartDate = value
        End Set
    End Property
    Private dtEndDate As DateTime
    Public WriteOnly Property EndDate() As DateTime
        Set(ByVal value As DateTime)
            dtEndDate = value
        End Set
    End Property
    Private strAccess As String
    Public WriteOnly Property AccOrTran() As String
        Set(ByVal value As String)
            strAccess = value
        End Set
    End Property
    Private intUserId As Integer
    ''' <summary>
    ''' Takes a String but stores it in an Integer field, so the value is converted on assignment,
    ''' and a non-numeric string throws there.
    ''' </summary>
    Public WriteOnly Property UserID() As String
        Set(ByVal value As String)
            intUserId = value
        End Set
    End Property
    Private intPeriodId As Integer
    ''' <summary>
    ''' fnGetReportSource sends this as the data layer's LoggedPeriodId.
    ''' </summary>
    Public WriteOnly Property PeriodID() As Integer
        Set(ByVal value As Integer)
            intPeriodId = value
        End Set
    End Property
    Private strPrefixEntryNo As String
    Public Property PrefixEntryNo() As String
        Get
            PrefixEntryNo = strPrefixEntryNo
        End Get
        Set(ByVal value As String)
            strPrefixEntryNo = value
        End Set
    End Property
    Private strUserName As String
    Public Property UserName() As String
        Get
            UserName = strUserName
        End Get
        Set(ByVal value As String)
            strUserName = value
        End Set
    End Property
    Private strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
    Private strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Private strScript As String
    Public Property Script() As String
        Get
            Return strScript
        End Get
        Set(ByVal value As String)
            strScript = value
        End Set
    End Property
    ''' <summary>
    ''' Expects at least two tables: table 0 becomes UserDataTable and table 1 becomes
    ''' CompanyDataTable. With only one, dtUser is already replaced when Tables(1) throws.
    ''' </summary>
    Public Sub fnGetDS()
        Dim ds As DataSet
        With clsDLStats
            .DBName = strdbname
            ds = .fnGetAllDS()
        End With
        dtUser = ds.Tables(0)
        dtCompany = ds.Tables(1)
    End Sub
    ''' <summary>
    ''' Sends Script, the period id and Criteria along with the database name, and returns the data
    ''' layer's DataSet.
    ''' </summary>
    Public Function fnGetReportSource() As DataSet
        Dim ds As DataSet
        With clsDLStats
            .DBName = strdbname
            .Script = strScript
            .LoggedPeriodId = intPeriodId
            .Criteria = strCriteria
            ds = .fnGetReportSourceForStats
        End With

        Return ds
    End Function
    Public Function fngetMasterTableList() As DataSet
        With clsDLStats
            .DBName = strdbname
            Return .fngetAllMasterTableList
        End With

    End Function
    ''' <summary>
    ''' Sends the integer user id and Admin, and returns the table the data layer's fnFillPersonName
    ''' gives back.
    ''' </summary>
    Public Function fnGetPersonName() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        With clsDLStats
            .DBName = strdbname
            .UserId = intUserId
            .Admin = stradmin
            dt = .fnFillPersonName
        End With
        Return dt
    End Function
    Public Sub New()
        MyBase.New()
    End Sub
End Class
