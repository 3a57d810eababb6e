' Holds parameters for balance sheet and profit-and-loss style reports and forwards them to one
' data layer instance that lives as long as this object. Callers set the properties first and then
' call one of the four fetch methods. Each fetch method copies only the fields its data layer
' query reads, then returns the data layer's DataSet unchanged. Because the data layer instance is
' shared across calls, a method leaves untouched every data layer setting it does not copy. Only
' fnGetReportSourceForBLS catches errors; the other three let exceptions reach the caller.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLTBalancesheet
    ''' <summary>
    ''' Created once with the object and reused by every fetch method, so each method re-pushes the
    ''' values it needs just before its call.
    ''' </summary>
    Private clsDL As New clsDataLayer()
    Private dtEndDate As DateTime
    Private dtStartDate As DateTime
    Private intCompanyID As Integer
    Private blnLastYr As Boolean
    Private STRTYPE As String
    Private intPeriodId As Integer
    Private dtAsOnDate As Date
    Private blnIgnoreOpBal As Boolean
    Private strMemo As String
    Private strCriteria As String
    Private blnIsSchedule As Boolean
    Private strdbname As String
    Private blnShowWorkingCap As Boolean
    Private blnMemo As Boolean
    ''' <summary>
    ''' Gross profit percentage, sent to the data layer only by fnGetDataSourceTBls and
    ''' fnGetDataSourceTPnlIEforMBP and exposed through GpPercent further down.
    ''' </summary>
    Private dblGpPercent As Double

    Public Property EndDate() As DateTime
        Get
            EndDate = dtEndDate
        End Get
        Set(ByVal value As DateTime)
            dtEndDate = value
        End Set
    End Property
    Public Property StartDate() As DateTime
        Get
            StartDate = dtStartDate
        End Get
        Set(ByVal value As DateTime)
            dtStartDate = value
        End Set
    End Property
    Public Property CompanyId() As Integer
        Get
            CompanyId = intCompanyID
        End Get
        Set(ByVal value As Integer)
            intCompanyID = value
        End Set
    End Property
    Public Property LastYr() As Boolean
        Get
            LastYr = blnLastYr
        End Get
        Set(ByVal value As Boolean)
            blnLastYr = value
        End Set
    End Property
    Public Property TYPE() As String
        Get
            TYPE = STRTYPE
        End Get
        Set(ByVal value As String)
            STRTYPE = value
        End Set
    End Property
    Public Property PeriodId() As Integer
        Get
            PeriodId = intPeriodId
        End Get
        Set(ByVal value As Integer)
            intPeriodId = value
        End Set
    End Property
    Public Property AsOnDate() As Date
        Get
            AsOnDate = dtAsOnDate
        End Get
        Set(ByVal value As Date)
            dtAsOnDate = value
        End Set
    End Property
    Public Property IgnoreOpBal() As Boolean
        Get
            IgnoreOpBal = blnIgnoreOpBal
        End Get
        Set(ByVal value As Boolean)
            blnIgnoreOpBal = value
        End Set
    End Property
    Public Property Memo() As String
        Get
            Memo = strMemo
        End Get
        Set(ByVal value As String)
            strMemo = value
        End Set
    End Property
    Public Property Criteria() As String
        Get
            Criteria = strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
    Public Property IsSched() As Boolean
        Get
            IsSched = blnIsSchedule
        End Get
        Set(ByVal value As Boolean)
            blnIsSchedule = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            DBName = strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property ShowWorkingCap() As Boolean
        Get
            Return blnShowWorkingCap
        End Get
        Set(ByVal value As Boolean)
            blnShowWorkingCap = value
        End Set
    End Property

    Public Property IsMemo() As Boolean
        Get
            Return blnMemo
        End Get
        Set(ByVal value As Boolean)
            blnMemo = value
        End Set
    End Property

    ''' <summary>
    ''' Pushes the last-year, schedule, working-capital and memo flags, GpPercent, company, period
    ''' and as-on date, but no start or end date, then returns the data layer's DataSet; exceptions
    ''' propagate.
    ''' </summary>
    Public Function fnGetDataSourceTBls() As DataSet
        With clsDL
            .LastYr = blnLastYr
            .DBName = strdbname
            .IsSched = blnIsSchedule
            .ShowWorkingCap = blnShowWorkingCap
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .GpPercent = dblGpPercent
            .AsOnDate = dtAsOnDate
            .IsMemo = blnMemo
            Return .fnGetDataSourceTBls()
        End With
    End Function
    ''' <summary>
    ''' Uses the date range, memo, criteria, opening-balance and type settings rather than the
    ''' schedule or GP values. On any exception the error text goes to the trace listeners and
    ''' Nothing is returned, so callers must test the result for Nothing rather than catch.
    ''' </summary>
    Public Function fnGetReportSourceForBLS() As DataSet
        Dim TempDs As DataSet
        Try
            With clsDL
                .DBName = strdbname
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .AsOnDate = dtAsOnDate
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Memo = strMemo
                .Criteria = strCriteria
                .IgnoreOpBal = blnIgnoreOpBal
                .Type = STRTYPE
                TempDs = .fnGetReportSourceForBLS()
            End With
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetReportSourceForBLS: " & ex.ToString())
            TempDs = Nothing
            Return TempDs
        End Try
        Return TempDs
    End Function

    ''' <summary>
    ''' Pushes schedule, memo, company, period, start date and as-on date; unlike
    ''' fnGetDataSourceTPnlIEforMBP it does not send GpPercent, and exceptions propagate.
    ''' </summary>
    Public Function fnGetDataSourceTPnlIE() As DataSet
        With clsDL
            .DBName = strdbname
            .IsSched = blnIsSchedule
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsMemo = blnMemo
            Return .fnGetDataSourceTPnlIE()
        End With
    End Function

    Public Property GpPercent() As Double
        Get
            Return dblGpPercent
        End Get
        Set(ByVal value As Double)
            dblGpPercent = value
        End Set
    End Property

    ''' <summary>
    ''' Same inputs as fnGetDataSourceTPnlIE plus GpPercent, then calls the data layer's MBP
    ''' variant; exceptions propagate.
    ''' </summary>
    Public Function fnGetDataSourceTPnlIEforMBP() As DataSet
        With clsDL
            .DBName = strdbname
            .IsSched = blnIsSchedule
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .GpPercent = dblGpPercent
            .IsMemo = blnMemo
            Return .fnGetDataSourceTPnlIEforMBP()
        End With
    End Function
End Class
