' Business-layer wrapper for day-to-day task entries, job lookups and job sheet and project
' management reports, with all storage work handed to one clsDataLayer object. Callers set the
' properties first. Each method then copies only the fields its operation needs onto the shared
' data-layer object and returns the same-named data-layer method's result unchanged. Because that
' object is reused, a value written by one call stays on it for later calls that do not overwrite
' it. Only the day-to-day data-source method catches exceptions; every other method lets them
' reach the caller.
Imports System
Imports System.Data
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLDayToDayTask

    '//---------------Declaration part of Class---------------
    Private strDBName As String
    ''' <summary>
    ''' Created once in New and reused by every method, so properties written by an earlier call
    ''' keep their values on it until another call overwrites them.
    ''' </summary>
    Private clsDLPayment As clsDataLayer
    'DayToDayTask Property Declaration
    Private intLoggedInCompanyId As Integer
    ''' <summary>
    ''' Integer field defaulting to 0 if never set. Save and delete pass it through as is, and
    ''' delete sends no other task field.
    ''' </summary>
    Private intJobID As Integer
    Private strJobUserName As String
    ''' <summary>
    ''' Defaults to Date.MinValue (1/1/0001) if never assigned, and save passes that value on
    ''' unchanged.
    ''' </summary>
    Private dtpJobDate As Date
    ''' <summary>
    ''' Serves three roles: JobCode for save, JobCode for the serial-number lookup, and JobNo for
    ''' the job sheet report.
    ''' </summary>
    Private strJobCode As String
    Private strJobSrNo As String
    Private strJobType As String
    Private dblJobHours As Double
    Private strRemark As String
    Private strACName As String
    ''' <summary>
    ''' StartDate and EndDate go to the data layer as Sdate and Edate, and only the report methods
    ''' use them.
    ''' </summary>
    Private dtpStartDate As Date
    Private dtpEndDate As Date
    Private strCriteria As String
    ''' <summary>
    ''' Read only by fnGetLastTwoYearDBName. Nothing in this class copies that lookup's result into
    ''' PrevDBName1 or PrevDBName2, so the caller must set those itself before the job sheet
    ''' reports.
    ''' </summary>
    Private strCurrentDBName As String
    Private strPrevDBName1 As String
    Private strPrevDBName2 As String
    '//---------------Property Part of Class---------------

    Public Property DBName() As String
        Get
            Return Me.strDBName
        End Get
        Set(ByVal value As String)
            Me.strDBName = value
        End Set
    End Property

    'BLDayToDayTask
    Public Property LoggedInCompanyId() As Integer
        Get
            Return Me.intLoggedInCompanyId
        End Get
        Set(ByVal value As Integer)
            Me.intLoggedInCompanyId = value
        End Set
    End Property

    Public Property JobID() As Integer
        Get
            Return Me.intJobID
        End Get
        Set(ByVal value As Integer)
            Me.intJobID = value
        End Set
    End Property

    Public Property JobUserName() As String
        Get
            Return Me.strJobUserName
        End Get
        Set(ByVal value As String)
            Me.strJobUserName = value
        End Set
    End Property

    Public Property JobDate() As Date
        Get
            Return Me.dtpJobDate
        End Get
        Set(ByVal value As Date)
            Me.dtpJobDate = value
        End Set
    End Property

    Public Property JobCode() As String
        Get
            Return Me.strJobCode
        End Get
        Set(ByVal value As String)
            Me.strJobCode = value
        End Set
    End Property

    Public Property JobSrNo() As String
        Get
            Return Me.strJobSrNo
        End Get
        Set(ByVal value As String)
            Me.strJobSrNo = value
        End Set
    End Property

    Public Property JobType() As String
        Get
            Return Me.strJobType
        End Get
        Set(ByVal value As String)
            Me.strJobType = value
        End Set
    End Property

    Public Property JobHours() As Double
        Get
            Return Me.dblJobHours
        End Get
        Set(ByVal value As Double)
            Me.dblJobHours = value
        End Set
    End Property

    Public Property Remark() As String
        Get
            Return Me.strRemark
        End Get
        Set(ByVal value As String)
            Me.strRemark = value
        End Set
    End Property

    Public Property Ac_Name() As String
        Get
            Return Me.strACName
        End Get
        Set(ByVal value As String)
            Me.strACName = value
        End Set
    End Property
    Public Property StartDate() As Date
        Get
            Return Me.dtpStartDate
        End Get
        Set(ByVal value As Date)
            Me.dtpStartDate = value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return Me.dtpEndDate
        End Get
        Set(ByVal value As Date)
            Me.dtpEndDate = value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return Me.strCriteria
        End Get
        Set(ByVal value As String)
            Me.strCriteria = value
        End Set
    End Property

    '//---------------Methods Part of Class---------------
    'BLDayToDayTask
    Public Function fnGetDataSourceForDayToDayTask() As DataSet
        Dim dstDataSource As DataSet

        ' This is the only method that catches exceptions. Any failure is swallowed and Nothing is
        ' returned, so callers must test for Nothing rather than rely on Try/Catch.
        Try
            With Me.clsDLPayment
                '//Sending Inputs
                .DBName = Me.strDBName
                .LoggedInCompanyId = Me.intLoggedInCompanyId

                dstDataSource = .fnGetDataSourceForDayToDayTask()

            End With
        Catch ex As Exception
            dstDataSource = Nothing
        End Try

        Return dstDataSource
    End Function

    ''' <summary>
    ''' Copies every task field plus company and account name, then calls the data-layer save.
    ''' blnResult starts True and becomes False only when the data layer reports failure. Exceptions
    ''' are not caught here.
    ''' </summary>
    Public Function fnSaveDayToDayTask() As Boolean
        Dim blnResult As Boolean = True
        With Me.clsDLPayment
            'Send Inputs
            .DBName = Me.strDBName
            .JobID = Me.intJobID
            .JobUserName = Me.strJobUserName
            .JobDate = Me.dtpJobDate
            .JobCode = Me.strJobCode
            .JobSrNo = Me.strJobSrNo
            .JobType = Me.strJobType
            .JobHours = Me.dblJobHours
            .Remark = Me.strRemark
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            .Ac_Name = Me.strACName

            If Not .fnSaveDayToDayTask() Then
                blnResult = False
            End If
        End With
        Return blnResult
    End Function

    ''' <summary>
    ''' Identifies the entry by JobID within the company and database. Other task fields already on
    ''' the shared data-layer object are left as they were.
    ''' </summary>
    Public Function fnDeleteDayToDayTask() As Boolean
        Dim blnResult As Boolean = True
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .JobID = Me.intJobID
            .LoggedInCompanyId = Me.intLoggedInCompanyId

            If Not .fnDeleteDayToDayTask() Then
                blnResult = False
            End If
        End With
        Return blnResult
    End Function

    Public Function fnGetPartyNameForJobMaster() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            dtbDataSource = .fnGetPartyNameForJobMaster()
        End With
        Return dtbDataSource
    End Function

    ''' <summary>
    ''' Only DBName is sent. Any LoggedInCompanyId still present on the shared data-layer object
    ''' comes from an earlier call, not from this one.
    ''' </summary>
    Public Function fnGetUserNamesForDayToDayTask() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .DBName = Me.strDBName
            dtbDataSource = .fnGetUserNamesForDayToDayTask()
        End With
        Return dtbDataSource
    End Function

    Public Function fnGetJobNamesForDayToDayTask() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            dtbDataSource = .fnGetJobNamesForDayToDayTask()
        End With
        Return dtbDataSource
    End Function


    Public Function fnGetAllJobNamesForReport() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            dtbDataSource = .fnGetAllJobNamesForReport()
        End With
        Return dtbDataSource
    End Function

    Public Function fnGetJobNoForJobSheet() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            dtbDataSource = .fnGetJobNoForJobSheet
        End With
        Return dtbDataSource
    End Function



    ''' <summary>
    ''' Sends the date range, the job code as JobNo, and both previous-year database names. If
    ''' PrevDBName1 or PrevDBName2 were never set, they go through as Nothing.
    ''' </summary>
    Public Function fnGetReportSourceForJobSheet() As DataSet
        Dim ds As DataSet
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            .Sdate = Me.dtpStartDate
            .Edate = Me.dtpEndDate
            .JobNo = Me.strJobCode
            .PrevDBName1 = Me.strPrevDBName1
            .PrevDBName2 = Me.strPrevDBName2
            ds = .fnGetReportSourceForJobSheet
        End With
        Return ds
    End Function

    ''' <summary>
    ''' Same inputs as the job sheet report except JobNo. A JobNo written by an earlier
    ''' fnGetReportSourceForJobSheet call therefore stays on the shared data-layer object.
    ''' </summary>
    Public Function fnGetReportSourceForJobSheetSummary() As DataSet
        Dim ds As DataSet
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            .Sdate = Me.dtpStartDate
            .Edate = Me.dtpEndDate
            .PrevDBName1 = Me.strPrevDBName1
            .PrevDBName2 = Me.strPrevDBName2
            ds = .fnGetReportSourceForJobSheetSummary
        End With
        Return ds
    End Function

    Public Property CurrentDBName() As String
        Get
            Return Me.strCurrentDBName
        End Get
        Set(ByVal value As String)
            Me.strCurrentDBName = value
        End Set
    End Property

    Public Property PrevDBName1() As String
        Get
            Return Me.strPrevDBName1
        End Get
        Set(ByVal value As String)
            Me.strPrevDBName1 = value
        End Set
    End Property

    Public Property PrevDBName2() As String
        Get
            Return Me.strPrevDBName2
        End Get
        Set(ByVal value As String)
            Me.strPrevDBName2 = value
        End Set
    End Property

    ''' <summary>
    ''' Sends only CurrentDBName. DBName and company are not written here, so they keep whatever
    ''' earlier calls left.
    ''' </summary>
    Public Function fnGetLastTwoYearDBName() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .CurrentDBName = Me.strCurrentDBName
            dtbDataSource = .fnGetLastTwoYearDBName
        End With
        Return dtbDataSource
    End Function

    ''' <summary>
    ''' The only method that passes Criteria. The string goes through unchanged together with the
    ''' date range and company.
    ''' </summary>
    Public Function fnGetReportSourceForProjectManagement() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .Sdate = Me.dtpStartDate
            .Edate = Me.dtpEndDate
            .Criteria = Me.strCriteria
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            dtbDataSource = .fnGetReportSourceForProjectManagement
        End With
        Return dtbDataSource
    End Function

    ''' <summary>
    ''' Sends JobCode with the company, so set JobCode before calling. The previous value would
    ''' otherwise still be on this object.
    ''' </summary>
    Public Function fnGetJobSrNosForDayToDayTask() As DataTable
        Dim dtbDataSource As DataTable
        With Me.clsDLPayment
            .DBName = Me.strDBName
            .JobCode = Me.strJobCode
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            dtbDataSource = .fnGetJobSrNosForDayToDayTask()
        End With
        Return dtbDataSource
    End Function

    '//---------------- Constructor of Class---------------
    Public Sub New()
        ' Every method works through this instance inside a With block. Without it, the first
        ' member access in any method would raise NullReferenceException.
        Me.clsDLPayment = New clsDataLayer()
    End Sub
End Class
