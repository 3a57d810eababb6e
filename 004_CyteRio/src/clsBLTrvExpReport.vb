Imports SolleTix.Galnelin.DataLayer
''' <summary>
''' Each fn method copies its inputs from the properties onto the one data layer built in the
''' constructor, then returns whatever the layer's method of the same purpose returns. No filtering
''' or reshaping happens here.
''' </summary>
Public Class clsBLTrvExpReport
    ''' <summary>
    ''' This field is assigned only in New, so every method uses the same instance. Values pushed
    ''' onto it stay there between calls, so a later call sees whatever an earlier call left unless
    ''' it overwrites it.
    ''' </summary>
    Private DL As clsDataLayer
    Private stradmin As String
    Private struserid As String
    Private dtEndDate As System.DateTime
    Private dtStartDate As System.DateTime
    Private strcriteria As String
    Private dtplogindate As System.DateTime

    Public Property Admin() As String
        Get
            Admin = stradmin
        End Get
        Set(ByVal Value As String)
            stradmin = Value
        End Set
    End Property

    Public Property UserId() As String
        Get
            UserId = struserid
        End Get
        Set(ByVal Value As String)
            struserid = Value
        End Set
    End Property

    Public Property EndDate() As System.DateTime
        Get
            EndDate = dtEndDate
        End Get
        Set(ByVal Value As System.DateTime)
            dtEndDate = Value
        End Set
    End Property

    Public Property StartDate() As System.DateTime
        Get
            StartDate = dtStartDate
        End Get
        Set(ByVal Value As System.DateTime)
            dtStartDate = Value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Criteria = strcriteria
        End Get
        Set(ByVal Value As String)
            strcriteria = Value
        End Set
    End Property

    Public Property Logindate() As Date
        Get
            Logindate = dtplogindate
        End Get
        Set(ByVal Value As Date)
            dtplogindate = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the user id and admin value are sent. The data layer's table is returned unchanged.
    ''' </summary>
    Public Function fnGetPersonName() As DataTable
        Dim dtPerson As New DataTable
        Dim dsperson As New DataSet
        With DL
            .UserId = struserid
            .Admin = stradmin
            Return .fnFillPersonName
        End With
    End Function

    ''' <summary>
    ''' Takes the same two inputs as fnGetPersonName, but the result is a DataSet that can hold
    ''' several tables.
    ''' </summary>
    Public Function fnClientandPlacelist() As DataSet
        With DL
            .UserId = struserid
            .Admin = stradmin
            Return .fnClientandPlacelist
        End With
    End Function

    ''' <summary>
    ''' Sends the date range, criteria and login date. Admin and UserId are not sent, so the layer
    ''' keeps whatever values an earlier fnGetPersonName or fnClientandPlacelist call assigned.
    ''' DL.Logindate inside the With block targets the same object as the dotted lines.
    ''' </summary>
    Public Function fnGetReportSourceTrvExp() As DataTable
        With DL
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strcriteria

            DL.Logindate = dtplogindate
            Return .fnGetReportSourceTrvExp
        End With
    End Function
    ''' <summary>
    ''' Takes the same four inputs as fnGetReportSourceTrvExp; only the layer method differs.
    ''' Setting the properties once lets a caller run both reports without reassigning anything.
    ''' </summary>
    Public Function fnGetReportSourceTrvExpforCredit() As DataTable
        With DL
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strcriteria
            DL.Logindate = dtplogindate
            Return .fnGetReportSourceTrvExpforCredit
        End With
    End Function

    ''' <summary>
    ''' The start and end dates pass through unchanged. This class does no year shifting, so any
    ''' previous-year offset comes from the data layer's method.
    ''' </summary>
    Public Function fnGetReportSourceTrvExpPrevYr() As DataTable
        With DL
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strcriteria
            DL.Logindate = dtplogindate
            Return .fnGetReportSourceTrvExpPrevYr
        End With
    End Function
    Public Function fnGetReportSourceTrvExpPrevYrforCredit() As DataTable
        With DL
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strcriteria
            DL.Logindate = dtplogindate
            Return .fnGetReportSourceTrvExpPrevYrforCredit()
        End With
    End Function

    ''' <summary>
    ''' The database name picks the target database, and the type is fixed to SqlServer. This is the
    ''' only constructor, so DL is always set before any fn method runs.
    ''' </summary>
    Public Sub New(strdbname As String)
        DL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
    End Sub

End Class
