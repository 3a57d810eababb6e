Imports SolleTix.Galnelin
Public Class clsBLReportDetails
    ''' <summary>
    ''' Each instance keeps one data layer object; every call to fngetReportDetails sets that
    ''' object's report and database names again before the lookup, so the values sent are those
    ''' current at the call.
    ''' </summary>
    Private Dl As New DataLayer.clsDataLayer

    Private strReportName As String
    Public Property ReportName() As String
        Get
            Return strReportName
        End Get
        Set(ByVal Value As String)
            strReportName = Value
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


    Private strPageName As String
    Public Property PageName() As String
        Get
            Return strPageName
        End Get
        Set(ByVal Value As String)
            strPageName = Value
        End Set
    End Property

    Private strSize As String
    Public Property Size() As String
        Get
            Return strSize
        End Get
        Set(ByVal Value As String)
            strSize = Value
        End Set
    End Property
    ''' <summary>
    ''' Sends only the report name and the database name to the data layer. PageName and Size play
    ''' no part in this lookup.
    ''' </summary>
    Public Function fngetReportDetails() As DataTable
        Dim dt As DataTable
        ' The report name is read through its property and the database name from its field; both
        ' give the same stored value, because the getters simply return the fields.
        Dl.ReportName = ReportName
        Dl.DBName = strdbname
        ' The table is returned exactly as the data layer gives it, with no checks here.
        dt = Dl.fngetReportDetails()
        Return dt
    End Function
End Class
