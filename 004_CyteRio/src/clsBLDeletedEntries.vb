' Business-layer wrapper for listing deleted entries and building entry-list report data. Callers
' set DBName, the two date ranges and the criteria text, plus company, period and report type for
' the report. They then call a method that copies these onto the single clsDataLayer made in the
' constructor and returns its table. Each method catches any exception, discards the message and
' returns Nothing, so callers must test for Nothing rather than for an empty table.
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLDeletedEntries
    Private clsDL As clsDataLayer
    ''' <summary>
    ''' StartDate/EndDate and TStartDate/TEndDate are two separate ranges, and both are forwarded to
    ''' the deleted-entry and report queries.
    ''' </summary>
    Private dtStartDate As Date
    Private dtEndDate As Date
    Private dtTStartDate As Date
    Private dtTEndDate As Date
    Private strCRiteria As String
    Private intComId As Integer
    Private intPeriodId As Integer
    Private strReportType As String
    Private strdbname As String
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
    Public Property TStartDate() As Date
        Get
            Return dtTStartDate
        End Get
        Set(ByVal value As Date)
            dtTStartDate = value
        End Set
    End Property
    Public Property TEndDate() As Date
        Get
            Return dtTEndDate
        End Get
        Set(ByVal value As Date)
            dtTEndDate = value
        End Set
    End Property
    Public Property Criteria() As String
        Get
            Return strCRiteria
        End Get
        Set(ByVal value As String)
            strCRiteria = value
        End Set
    End Property
    Public Property ComId() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal value As Integer)
            intComId = value
        End Set
    End Property

    Public Property PeriodId() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal value As Integer)
            intPeriodId = value
        End Set
    End Property
    Public Property ReportType() As String
        Get
            Return strReportType
        End Get
        Set(ByVal value As String)
            strReportType = value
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
    Public Function fnGetAllDocType() As DataTable
        Try
            With clsDL
                .DBName = strdbname
                Return .fnGetAllDocType()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Company and period are not sent here; only the database, both date ranges and the criteria
    ''' text are.
    ''' </summary>
    Public Function fnGetAllDeletedEntries() As DataTable
        Try
            With clsDL
                .DBName = strdbname
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .TStartDate = dtTStartDate
                .TEndDate = dtTEndDate
                .Criteria = strCRiteria
                Return .fnGetAllDeletedEntries()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' ComId and PeriodId reach the data layer as LoggedCompanyId and LoggedPeriodId. Although
    ''' dtSource starts as a new table, an exception still yields Nothing rather than that empty
    ''' table.
    ''' </summary>
    Public Function fnGetReportSourceForEntryList() As DataTable
        Dim dtSource As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                .LoggedCompanyId = intComId
                .LoggedPeriodId = intPeriodId
                .ReportType = strReportType
                .TStartDate = dtTStartDate
                .TEndDate = dtTEndDate
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCRiteria
                dtSource = .fnGetReportSourceForEntryList
            End With
            Return dtSource
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Only DBName is set before the call; no dates, company or criteria are passed.
    ''' </summary>
    Public Function fnGetUserNameList() As DataTable
        Dim dtTable As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                dtTable = .fnGetUserNameList()
            End With
            Return dtTable
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates the shared data-layer instance every method uses; if it were missing, each call
    ''' would raise a null reference that its Try block turns into Nothing.
    ''' </summary>
    Sub New()
        clsDL = New clsDataLayer
    End Sub

End Class
