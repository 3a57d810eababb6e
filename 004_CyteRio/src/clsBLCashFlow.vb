' Produces cash-flow data through one data-layer object. It covers a base table for a company and
' period, an account report filtered by a criteria string, and group-wise and account-wise views
' for a selected month. Each method sends its own set of fields, and then DBName, before calling
' the data-layer method with the same name. Because the constructor supplies no database name,
' DBName must be set before any call. The month is kept as text and is never parsed here.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLCashFlow
#Region "Declarations"
    ''' <summary>
    ''' The field has the same name as its type. In the methods below, the name refers to this
    ''' instance.
    ''' </summary>
    Private clsDataLayer As clsDataLayer
#End Region

#Region "Properties"
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
    Public Property ShowDollarAmt() As Boolean
        Get
            Return blnShowDollarAmt
        End Get
        Set(ByVal value As Boolean)
            blnShowDollarAmt = value
        End Set
    End Property
    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
        End Set
    End Property
    Public Property LoggedPeriodId() As Integer
        Get
            Return intLoggedPeriodID
        End Get
        Set(ByVal value As Integer)
            intLoggedPeriodID = value
        End Set
    End Property
    Public Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCompany
        End Get
        Set(ByVal value As Boolean)
            blnGroupCompany = value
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
    Public Property selMonth() As String
        Get
            Return strMonth
        End Get
        Set(ByVal value As String)
            strMonth = value
        End Set
    End Property
    Public Property Group() As String
        Get
            Return strGroup
        End Get
        Set(ByVal value As String)
            strGroup = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Sends only company, period and database. Criteria, group flag and dollar option have no
    ''' effect on this call.
    ''' </summary>
    Public Function fnGetDT() As DataTable
        Dim dlcashflow As clsDataLayer = clsDataLayer
        dlcashflow.LoggedCompanyId = intLoggedCompanyID
        dlcashflow.LoggedPeriodId = intLoggedPeriodID
        dlcashflow.DBName = strdbname
        Return dlcashflow.fnGetDT
    End Function

    ''' <summary>
    ''' The only method that sends IsGroupCompany, ShowDollarAmt and Criteria, so those properties
    ''' matter only for this report.
    ''' </summary>
    Public Function GetReportSourceForAccount() As DataTable
        Dim dlcashflow As clsDataLayer = clsDataLayer
        dlcashflow.LoggedCompanyId = intLoggedCompanyID
        dlcashflow.LoggedPeriodId = intLoggedPeriodID
        dlcashflow.IsGroupCompany = blnGroupCompany
        dlcashflow.ShowDollarAmt = blnShowDollarAmt
        dlcashflow.DBName = strdbname
        dlcashflow.Criteria = strCriteria
        Return dlcashflow.GetReportSourceForAccount
    End Function

    ''' <summary>
    ''' Sends only company, selMonth and DBName. Period is not sent, and selMonth is passed as
    ''' unchanged text.
    ''' </summary>
    Public Function fngerGrpwisecashflow() As DataSet
        Dim dlcashflow As clsDataLayer = clsDataLayer
        dlcashflow.LoggedCompanyId = intLoggedCompanyID
        dlcashflow.selMonth = strMonth
        dlcashflow.DBName = strdbname
        Return dlcashflow.fngerGrpwisecashflow
    End Function

    ''' <summary>
    ''' Like the group-wise call, it sends company, month and database. It also sends Group, so the
    ''' accounts returned belong to one group, presumably one picked from the group-wise result.
    ''' </summary>
    Public Function fngerAcwisecashflow() As DataSet
        Dim dlcashflow As clsDataLayer = clsDataLayer
        dlcashflow.LoggedCompanyId = intLoggedCompanyID
        dlcashflow.selMonth = strMonth
        dlcashflow.Group = strGroup
        dlcashflow.DBName = strdbname
        Return dlcashflow.fngerAcwisecashflow
    End Function
#End Region

#Region "Private Member"
    Private strCriteria As String
    Private blnShowDollarAmt As Boolean
    Private intLoggedCompanyID As Integer
    Private intLoggedPeriodID As Integer
    Private blnGroupCompany As Boolean
    Private strdbname As String
    Private strMonth As String
    Private strGroup As String

#End Region


#Region "Constructors"
    ''' <summary>
    ''' Creates the data layer without a database name, so each method sends DBName itself.
    ''' </summary>
    Public Sub New()
        clsDataLayer = New clsDataLayer
    End Sub
#End Region

End Class
