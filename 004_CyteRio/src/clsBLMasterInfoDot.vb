' Fetches account and group data, and a report source, for one company and period through the data
' layer. Set DBName, LoggedCompanyId and LoggedPeriodId before either call; only the report source
' call uses Criteria.
Imports SolleTix.Galnelin
Public Class clsBLMasterInfoDot

    ''' <summary>
    ''' Replaced at the start of every function rather than created once.
    ''' </summary>
    Private DL As DataLayer.clsDataLayer
    Private strdbname As String
    Private intLoggedCompanyID, intLoggedPeriodID As Integer
    Dim strCriteria As String

    Sub New()
    End Sub

    Public Property DBName() As String
        Get
            Return (strdbname)
        End Get
        Set(ByVal value As String)
            strdbname = value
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

    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new data layer object on each call, so no setting from an earlier call carries over
    ''' to this one.
    ''' </summary>
    Function fnGetAccountsAndGroupsForMasterinfo() As DataSet
        DL = New DataLayer.clsDataLayer
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeriodID
            Return .fnGetAccountsAndGroupsForMasterInfo()
        End With
    End Function

    ''' <summary>
    ''' Follows the same pattern as the function above and adds the Criteria filter. The result
    ''' table is returned directly.
    ''' </summary>
    Function fnGetReportSourceForMasterInfoDot() As DataTable
        DL = New DataLayer.clsDataLayer
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeriodID
            .Criteria = strCriteria
            Return .fnGetReportSourceForMasterInfoDot()
        End With
    End Function
End Class
