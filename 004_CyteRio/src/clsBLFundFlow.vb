' Exposes report settings as properties and fetches fund-flow and working-capital
' sources/applications data as DataSets. Each fetch method copies the relevant settings onto one
' data-layer object, then returns the result of that object's method with the same name. Callers
' set the properties first, because nothing is passed as a parameter. Unset values keep Visual
' Basic defaults: 0 for integers, Nothing for strings and Date.MinValue for dates.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLFundFlow
    ''' <summary>
    ''' One data-layer instance is created per object and reused by all three fetch methods. Each
    ''' method assigns only its own subset of settings to it just before calling it.
    ''' </summary>
    Dim clsdl As New clsDataLayer
    Private strFilter As String
    Private intLevel As Integer
    Private strdbname As String
    ''' <summary>
    ''' This is the only field given an explicit initial value. It is False, which is also the
    ''' Boolean default.
    ''' </summary>
    Private blnGroupCompany As Boolean = False
    Private intLogCompanyID As Integer
    Private intLogYear As Integer
    Private strMonth As String
    Private blnShowDollarAmt As Boolean
    Private dtstartdate As Date
    Private strEndDate As Date

    Public Property Filter() As String
        Get
            Return strFilter
        End Get
        Set(ByVal value As String)
            strFilter = value
        End Set
    End Property

    Public Property Level() As Integer
        Get
            Return intLevel
        End Get
        Set(ByVal value As Integer)
            intLevel = value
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
    Public Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCompany
        End Get
        Set(ByVal value As Boolean)
            blnGroupCompany = value
        End Set
    End Property
    Public Property LogCompanyId() As Integer
        Get
            Return intLogCompanyID
        End Get
        Set(ByVal Value As Integer)
            intLogCompanyID = Value
        End Set
    End Property
    Public Property LogInYear() As Integer
        Get
            Return intLogYear
        End Get
        Set(ByVal Value As Integer)
            intLogYear = Value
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
    Public Property ShowDollarAmt() As Boolean
        Get
            Return blnShowDollarAmt
        End Get
        Set(ByVal Value As Boolean)
            blnShowDollarAmt = Value
        End Set
    End Property
    Public Property startdate() As Date
        Get
            Return dtstartdate
        End Get
        Set(ByVal Value As Date)
            dtstartdate = Value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return strEndDate
        End Get
        Set(ByVal Value As Date)
            strEndDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Forwards the group flag, company, year, dollar flag and database name only. Month, start and
    ''' end dates, level and filter are not passed by this method.
    ''' </summary>
    Public Function fnGetFundFlow() As DataSet
        With clsdl
            .IsGroupCompany = blnGroupCompany
            .LoggedCompanyId = intLogCompanyID
            ' The LogInYear value is handed to the data layer as its LoggedPeriodId.
            .LoggedPeriodId = intLogYear
            .ShowDollarAmt = blnShowDollarAmt
            .DBName = strdbname
            Return .fnGetFundFlow()
        End With
    End Function

    ''' <summary>
    ''' Sends the fund-flow settings plus the month and the start/end date range. Level and Filter
    ''' are not sent.
    ''' </summary>
    Public Function fnGetSourcesAppWC() As DataSet
        With clsdl
            .IsGroupCompany = blnGroupCompany
            .LoggedCompanyId = intLogCompanyID
            .LoggedPeriodId = intLogYear
            .selMonth = strMonth
            .ShowDollarAmt = blnShowDollarAmt
            .DBName = strdbname
            .StartDate = dtstartdate
            .EndDate = strEndDate
            Return .fnGetSourcesAppWC()
        End With

    End Function

    ''' <summary>
    ''' Sends the same settings as fnGetSourcesAppWC plus Level and Filter, which only this method
    ''' forwards.
    ''' </summary>
    Public Function fnGetSourcesAppWCForInnerLvl() As DataSet
        With clsdl
            .IsGroupCompany = blnGroupCompany
            .LoggedCompanyId = intLogCompanyID
            .LoggedPeriodId = intLogYear
            .selMonth = strMonth
            .ShowDollarAmt = blnShowDollarAmt
            .DBName = strdbname
            .Level = intLevel
            .Filter = strFilter
            .StartDate = dtstartdate
            .EndDate = strEndDate
            Return .fnGetSourcesAppWCForInnerLvl()
        End With

    End Function
End Class
