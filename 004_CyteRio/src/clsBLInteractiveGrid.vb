' Gathers the settings for a monthly account grid, hands them to one data layer created in the
' constructor, and returns the data set that data layer builds. Callers set the company, period,
' account name, dates, monthly flag, group flag and database name, then call fnGetMonthalyGrid.
' The data layer instance is kept for the object's life, so values copied on one call stay
' assigned on it until the next call overwrites them.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLInteractiveGrid
    Private clsdl As clsDataLayer
    Private dtStartDate As Date
    Private dtEndDate As Date
    Private dtAsOnDate As Date
    Private strACName As String
    Private blnMonthly As Boolean
    Private intLoggedCompanyID As Integer
    Private intLoggedPeriodID As Integer
    ''' <summary>
    ''' Starts explicitly at False, so the data layer receives False unless a caller sets
    ''' IsGroupCompany.
    ''' </summary>
    Private blnGroupCompany As Boolean = False
    Private strDBName As String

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
    Public Property AsOnDate() As Date
        Get
            Return dtAsOnDate
        End Get
        Set(ByVal value As Date)
            dtAsOnDate = value
        End Set
    End Property
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal value As String)
            strACName = value
        End Set
    End Property
    Public Property Monthly() As Boolean
        Get
            Return blnMonthly
        End Get
        Set(ByVal value As Boolean)
            blnMonthly = value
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
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    ''' <summary>
    ''' Copies the settings onto the shared data layer right before the call, so any change made to
    ''' this object since an earlier call takes effect. Dates that were never set reach the data
    ''' layer as Date's default value.
    ''' </summary>
    Public Function fnGetMonthalyGrid() As DataSet
        With clsdl
            .IsGroupCompany = blnGroupCompany
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeriodID
            .Ac_Name = strACName
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .Monthly = blnMonthly
            .DBName = strDBName
            Return .fnGetMonthalyGrid()
        End With
    End Function
    Public Sub New()
        clsdl = New clsDataLayer
    End Sub
End Class
