Imports SolleTix.Galnelin.DataLayer
Imports System.Data.OleDb
Imports System.Data
''' <summary>
''' Job and work order master for the logged-in company. Each method copies the fields it needs onto
''' one shared data layer, then calls it.
''' </summary>
Public Class clsBLJobMaster

#Region "Members"

    ''' <summary>
    ''' Read at the start of every method rather than when it is assigned, so changing DBName
    ''' between two calls sends the next call to the new database.
    ''' </summary>
    Private strDBName As String
    ''' <summary>
    ''' The single data layer shared by all methods; no method clears its properties, and each one
    ''' assigns only the properties it lists before making its call.
    ''' </summary>
    Private clsDLPayment As clsDataLayer
    ''' <summary>
    ''' Stored and exposed through LoggedInPeriodId, but no method in this class passes it to the
    ''' data layer.
    ''' </summary>
    Private intLoggedInPeriodId As Integer
    Private intLoggedInCompanyId As Integer
    ''' <summary>
    ''' Like the logged-in period, this is stored but never sent by any method here.
    ''' </summary>
    Private intPeriodID As Integer
    Private strJobNo As String
    Private strJobName As String
    Private strWorkOrderNo As String
    Private dtWorkOrderDate As Date
    Private strRevisedWorkOrderNo As String
    Private dtRevisedWorkOrderDate As Date
    Private strValueOfWork As String
    ''' <summary>
    ''' Holds an Integer despite its prefix; fnSaveJobMaster passes it to the data layer as it is.
    ''' </summary>
    Private strTotalFees As Integer
    Private strRemark As String
    ''' <summary>
    ''' This and the two mapping tables below are held by reference: the same DataTable objects the
    ''' caller assigned are handed to the data layer on save.
    ''' </summary>
    Private dtJobDetails As DataTable
    Private dtJobUserMapping As DataTable
    Private dtJobServicesMapping As DataTable
    Private strJobStatus As String
    ''' <summary>
    ''' Sdate and Edate are only stored; no method in this class sends them on.
    ''' </summary>
    Private dtpSdate As Date
    Private dtpEDate As Date
    Private strUserID As String
    Private strACName As String
    Private strPeriodOfCompletion As String
    ''' <summary>
    ''' Sent only by fnValidateDeleteJobItem, so it has no effect on any other call.
    ''' </summary>
    Private strJobSrNo As String

#End Region

#Region "Properties"

    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept for callers only; no method reads it.
    ''' </summary>
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInPeriodId = Value
        End Set
    End Property

    ''' <summary>
    ''' Every method in this class sends this value with its call, so it must be set before any of
    ''' them runs.
    ''' </summary>
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property

    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal Value As Integer)
            intPeriodID = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent by every method except fnGetDataSourceForJobMaster and fnGetPartyNameForJobMaster,
    ''' which send only DBName and LoggedInCompanyId.
    ''' </summary>
    Public Property JobNo() As String
        Get
            Return strJobNo
        End Get
        Set(ByVal Value As String)
            strJobNo = Value
        End Set
    End Property

    Public Property JobName() As String
        Get
            Return strJobName
        End Get
        Set(ByVal Value As String)
            strJobName = Value
        End Set
    End Property

    Public Property WorkOrderNo() As String
        Get
            Return strWorkOrderNo
        End Get
        Set(ByVal Value As String)
            strWorkOrderNo = Value
        End Set
    End Property

    ''' <summary>
    ''' A Date that is never assigned keeps the Date default of 1 January 0001, and that is the
    ''' value fnSaveJobMaster sends.
    ''' </summary>
    Public Property WorkOrderDate() As Date
        Get
            Return dtWorkOrderDate
        End Get
        Set(ByVal Value As Date)
            dtWorkOrderDate = Value
        End Set
    End Property

    Public Property RevisedWorkOrderNo() As String
        Get
            Return strRevisedWorkOrderNo
        End Get
        Set(ByVal Value As String)
            strRevisedWorkOrderNo = Value
        End Set
    End Property

    Public Property RevisedWorkOrderDate() As Date
        Get
            Return dtRevisedWorkOrderDate
        End Get
        Set(ByVal Value As Date)
            dtRevisedWorkOrderDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text and passed through without being parsed.
    ''' </summary>
    Public Property ValueOfWork() As String
        Get
            Return strValueOfWork
        End Get
        Set(ByVal Value As String)
            strValueOfWork = Value
        End Set
    End Property

    ''' <summary>
    ''' Whole numbers only. An assigned fractional value is rounded when converted to Integer.
    ''' </summary>
    Public Property TotalFees() As Integer
        Get
            Return strTotalFees
        End Get
        Set(ByVal Value As Integer)
            strTotalFees = Value
        End Set
    End Property

    Public Property Remark() As String
        Get
            Return strRemark
        End Get
        Set(ByVal Value As String)
            strRemark = Value
        End Set
    End Property


    ''' <summary>
    ''' Passed to the data layer only by fnSaveJobMaster; the read methods return their own DataSets
    ''' and do not fill this property.
    ''' </summary>
    Public Property JobDetails() As DataTable
        Get
            Return dtJobDetails
        End Get
        Set(value As DataTable)
            dtJobDetails = value
        End Set
    End Property


    Public Property JobUserMapping() As DataTable
        Get
            Return dtJobUserMapping
        End Get
        Set(value As DataTable)
            dtJobUserMapping = value
        End Set
    End Property


    Public Property JobServicesMapping() As DataTable
        Get
            Return dtJobServicesMapping
        End Get
        Set(value As DataTable)
            dtJobServicesMapping = value
        End Set
    End Property

    ''' <summary>
    ''' JobStatus, UserId, Ac_Name and PeriodOfCompletion are sent only by fnSaveJobMaster.
    ''' </summary>
    Public Property JobStatus() As String
        Get
            Return strJobStatus
        End Get
        Set(ByVal Value As String)
            strJobStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' The stored value is never forwarded, so setting it does not affect any query or save made
    ''' through this class.
    ''' </summary>
    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal Value As Date)

            dtpSdate = Value
        End Set
    End Property

    Public Property Edate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal Value As Date)
            dtpEDate = Value
        End Set
    End Property

    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal value As String)
            strUserID = value
        End Set
    End Property

    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property

    Public Property PeriodOfCompletion() As String
        Get
            Return strPeriodOfCompletion
        End Get
        Set(ByVal Value As String)
            strPeriodOfCompletion = Value
        End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' The read methods catch errors and return Nothing, so callers must check for Nothing. The
    ''' check, save and delete methods do not catch, so their exceptions reach the caller.
    ''' </summary>
    Public Function fnGetDataSourceForJobMaster() As DataSet
        ' The Try also covers the property assignments inside the With block, so a failure while
        ' setting values also ends in Nothing.
        Try
            ' With evaluates clsDLPayment once; every dotted name inside it refers to that shared
            ' instance.
            With clsDLPayment
                .DBName = strDBName
                .LoggedInCompanyId = intLoggedInCompanyId
                Return .fnGetDataSourceForJobMaster()
            End With
        Catch ex As Exception
            ' The exception is discarded, so the caller gets Nothing with no reason attached.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The result depends only on JobNo and LoggedInCompanyId.
    ''' </summary>
    Public Function fnIsDuplicateJobNo() As Boolean
        ' There is no Try here: a data layer failure reaches the caller as an exception instead of
        ' becoming False, so False is only ever the data layer's own answer.
        With clsDLPayment
            .DBName = strDBName
            .JobNo = strJobNo
            .LoggedInCompanyId = intLoggedInCompanyId
            Return .fnIsDuplicateJobNo()
        End With
    End Function

    ''' <summary>
    ''' Sends every job field and the three mapping tables. Tables never set go as Nothing, and Date
    ''' fields never set go as their default value. PeriodID, LoggedInPeriodId, Sdate and Edate are
    ''' not sent.
    ''' </summary>
    Public Function fnSaveJobMaster() As Boolean
        ' All eighteen assignments finish before the single save call, so the data layer sees the
        ' complete set of values at once.
        With clsDLPayment
            .DBName = strDBName
            .LoggedInCompanyId = intLoggedInCompanyId
            .JobNo = strJobNo
            .Ac_Name = strACName
            .JobName = strJobName
            .WorkOrderNo = strWorkOrderNo
            .WorkOrderDate = dtWorkOrderDate
            .RevisedWorkOrderNo = strRevisedWorkOrderNo
            .RevisedWorkOrderDate = dtRevisedWorkOrderDate
            .ValueOfWork = strValueOfWork
            ' An Integer copied from TotalFees, while ValueOfWork above goes across as text.
            .TotalFees = strTotalFees
            .Remark = strRemark
            ' If JobDetails was never assigned, Nothing is sent here, and the same applies to the
            ' two mapping tables further down.
            .JobDetails = dtJobDetails
            .UserId = strUserID
            .PeriodOfCompletion = strPeriodOfCompletion
            .JobStatus = strJobStatus
            .JobUserMapping = dtJobUserMapping
            .JobServicesMapping = dtJobServicesMapping
            ' The Boolean from the data layer is returned unchanged; any exception passes up to
            ' the caller because nothing here catches it.
            Return .fnSaveJobMaster()
        End With
    End Function


    Public Function fnGetJobDetailsForJobNo() As DataSet
        ' JobNo must be set first, because it is the only key sent apart from the database and
        ' company.
        Try
            With clsDLPayment
                .DBName = strDBName
                .JobNo = strJobNo
                .LoggedInCompanyId = intLoggedInCompanyId
                Return .fnGetJobDetailsForJobNo()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Used only by fnValidateDeleteJobItem.
    ''' </summary>
    Public Property JobSrNo() As String
        Get
            Return strJobSrNo
        End Get
        Set(ByVal Value As String)
            strJobSrNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads by JobNo and returns Nothing on any error, following the same pattern as
    ''' fnGetJobDetailsForJobNo.
    ''' </summary>
    Public Function fnGetJobUserMapping() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .JobNo = strJobNo
                .LoggedInCompanyId = intLoggedInCompanyId
                Return .fnGetJobUserMapping()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uses the same keys and the same Nothing-on-error handling as fnGetJobUserMapping, but calls
    ''' the services query instead.
    ''' </summary>
    Public Function fnGetJobServicesMapping() As DataSet
        Try
            With clsDLPayment
                .DBName = strDBName
                .JobNo = strJobNo
                .LoggedInCompanyId = intLoggedInCompanyId
                Return .fnGetJobServicesMapping()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Needs JobSrNo as well as JobNo to identify the single item.
    ''' </summary>
    Public Function fnValidateDeleteJobItem() As Boolean
        ' JobSrNo is assigned on every call, so a stale item number from an earlier check is
        ' replaced by the current JobSrNo value.
        With clsDLPayment
            .DBName = strDBName
            .JobNo = strJobNo
            .JobSrNo = strJobSrNo
            .LoggedInCompanyId = intLoggedInCompanyId
            Return .fnValidateDeleteJobItem()
        End With
    End Function

    ''' <summary>
    ''' fnDeleteJobMaster does not call this check itself; run it first when a delete must be
    ''' refused.
    ''' </summary>
    Public Function fnValidateDeleteJobNo() As Boolean
        ' Sends the same JobNo and company that fnDeleteJobMaster sends, so calling this and then
        ' the delete on one instance checks exactly the job that is about to be removed.
        With clsDLPayment
            .DBName = strDBName
            .JobNo = strJobNo
            .LoggedInCompanyId = intLoggedInCompanyId
            Return .fnValidateDeleteJobNo()
        End With
    End Function

    ''' <summary>
    ''' Deletes by JobNo and company alone; JobSrNo is not sent, so this works on the whole job and
    ''' not on a single item.
    ''' </summary>
    Public Function fnDeleteJobMaster() As Boolean
        With clsDLPayment
            .DBName = strDBName
            .JobNo = strJobNo
            .LoggedInCompanyId = intLoggedInCompanyId
            Return .fnDeleteJobMaster()
        End With
    End Function

    ''' <summary>
    ''' Only party names for LoggedInCompanyId are returned.
    ''' </summary>
    Public Function fnGetPartyNameForJobMaster() As DataTable
        ' There is no Try here, unlike the other read methods, so errors propagate; it returns a
        ' DataTable instead of a DataSet.
        With clsDLPayment
            .DBName = strDBName
            .LoggedInCompanyId = intLoggedInCompanyId
            Return .fnGetPartyNameForJobMaster()
        End With
    End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' One data layer is created here and reused by every method. It has no database name until
    ''' DBName is passed on a call.
    ''' </summary>
    Public Sub New()
        ' Runs the Object base constructor before the data layer is created.
        MyBase.New()
        ' Created once for each instance, so two clsBLJobMaster objects never share data layer
        ' state.
        clsDLPayment = New clsDataLayer
    End Sub

#End Region

End Class
