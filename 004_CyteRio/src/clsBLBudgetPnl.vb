' Gets budget names and a budget analysis for the logged-in company and period. Both methods send
' the database name, company and period to one shared data-layer object. The analysis also sends
' the chosen budget name and the FromMonth/ToMonth range. Because the constructor gives the data
' layer no database name, DBName must be set before either call.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLBudgetPnl

#Region "Declarations"
    Private clsdl As clsDataLayer
#End Region

#Region "Properties"
    Public Property IsLast() As Boolean
        Get
            Return blnIsLast
        End Get
        Set(ByVal value As Boolean)
            blnIsLast = value
        End Set
    End Property
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal value As Integer)
            intLoggedInCompanyId = value
        End Set
    End Property
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal value As Integer)
            intLoggedInPeriodId = value
        End Set
    End Property
    Public Property ToMonth() As Integer
        Get
            Return intTOMonth
        End Get
        Set(ByVal value As Integer)
            intTOMonth = value
        End Set
    End Property
    Public Property FromMonth() As Integer
        Get
            Return intFromMonth
        End Get
        Set(ByVal value As Integer)
            intFromMonth = value
        End Set
    End Property

    Public Property BudgetName() As String
        Get
            Return strBudgetName
        End Get
        Set(ByVal value As String)
            strBudgetName = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strdbName
        End Get
        Set(ByVal value As String)
            strdbName = value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Lists the budgets available for the company and period. A name from this list can be set as
    ''' BudgetName before calling fngetBudgetAnalysis.
    ''' </summary>
    Public Function fngetBudgetNames() As DataSet
        Dim dlbudgetPnl As clsDataLayer = clsdl
        dlbudgetPnl.DBName = strdbName
        dlbudgetPnl.LoggedCompanyId = intLoggedInCompanyId
        dlbudgetPnl.LoggedPeriodId = intLoggedInPeriodId
        Return dlbudgetPnl.fngetBudgetNames
    End Function

    ''' <summary>
    ''' Sends the budget name and the month range on top of the values used for the name list.
    ''' Example: FromMonth 1 and ToMonth 3 send 1 and 3 to the data layer unchanged; no range check
    ''' is done here.
    ''' </summary>
    Public Function fngetBudgetAnalysis() As DataSet
        Dim dlbudgetPnl As clsDataLayer = clsdl
        dlbudgetPnl.DBName = strdbName
        dlbudgetPnl.LoggedCompanyId = intLoggedInCompanyId
        dlbudgetPnl.LoggedPeriodId = intLoggedInPeriodId
        dlbudgetPnl.BudgetName = strBudgetName
        dlbudgetPnl.ToMonth = intTOMonth
        dlbudgetPnl.FromMonth = intFromMonth
        Return dlbudgetPnl.fngetBudgetAnalysis
    End Function

#End Region

#Region "Private Members"
    Private intLoggedInCompanyId As Integer
    Private intLoggedInPeriodId As Integer
    Private intTOMonth As Integer
    Private intFromMonth As Integer
    Private strBudgetName As String
    Private strdbName As String
    Private blnIsLast As Boolean
#End Region
    ''' <summary>
    ''' Built without a database name, which is why each method sends DBName itself.
    ''' </summary>
    Public Sub New()
        clsdl = New clsDataLayer
    End Sub
End Class
