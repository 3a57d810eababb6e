' Fetches the script, account, daybook, validation and opening-share data used for export from the
' SQL data layer. Each method builds a fresh data layer for DBName and sets its company id. DBName
' and LoggedInCompanyId must therefore be set before any call, and no data layer state carries
' over between calls.
Imports SolleTix.Galnelin
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLTallyExport
    Private dl As clsDataLayer
    Private strdbname As String
    Private intCompanyId As Integer
    Private dtStartDate As Date
    Private dtEndDate As Date

    ''' <summary>
    ''' Takes no arguments; the data layer is only created inside the fetch methods.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property LoggedInCompanyId() As Integer
        Get
            Return intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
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

    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property

    Public Function fnGetScriptForTallyExport() As DataTable
        ' The dl field keeps only the most recently built data layer.
        dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Sql)
        dl.CompanyId = intCompanyId
        Return dl.fnGetScriptForTallyExport()
    End Function
    Public Function fnGetAccountForTallyExport() As DataSet
        dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Sql)
        dl.CompanyId = intCompanyId
        Return dl.fnGetAccountsForTallyExport()
    End Function
    ''' <summary>
    ''' The only method that also passes a date range, taken from StartDate and EndDate; both hold
    ''' Date.MinValue if never set.
    ''' </summary>
    Public Function fnGetDaybookForTallyExport() As DataSet
        dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Sql)
        dl.CompanyId = intCompanyId
        dl.StartDate = dtStartDate
        dl.EndDate = dtEndDate
        Return dl.fnGetDaybookForTallyExport()
    End Function

    Public Function fnValidateAccountsForTallyExport() As DataTable
        dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Sql)
        dl.CompanyId = intCompanyId
        Return dl.fnValidateAccountsForTallyExport()
    End Function

    Public Function fnGetOPShareForTallyExport() As DataTable
        dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Sql)
        dl.CompanyId = intCompanyId
        Return dl.fnGetOPShareForTallyExport()
    End Function


End Class
