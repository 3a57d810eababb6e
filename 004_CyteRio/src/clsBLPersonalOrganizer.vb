Imports SolleTix
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLPersonalOrganizer
    ''' <summary>
    ''' Created only by the constructor, which needs a database name. Every method shares this one
    ''' instance, and properties set by one call remain for the next.
    ''' </summary>
    Private clsdl As clsDataLayer
    Private intReminderUserId As Integer
    Private dtpRmDate As Date
    Private intRMDays As Integer
    Private strreminder As String
    Private intRmId As Integer
    Private strUserid As String
    Private strReminderUser As String
    Private strReminderRole As String
    Private intRMHours As Integer
    Private strPriority As String
    Private strRemark As String
    Private strAssignTo As String
    Private blnClosed As Boolean
    Private strClosedRemark As String
    Private dtReminder As DataTable
    Private intRMTime As Integer
    Private strOldReminderUser As String
    Private strNewReminderUser As String
    Private dtStartDate As Date
    Private dtEndDate As Date
    ''' <summary>
    ''' The constructor does not fill strdbname. DBName stays Nothing until assigned, and only
    ''' fnGetUserDetails passes it to the data layer; the other methods rely on the name given to
    ''' the constructor.
    ''' </summary>
    Private strform, strdbname As String
    Private strTransactionNo As String
    Private intComID As Integer
    Private strMasterName As String
    Private strMasterType As String
    Private strFormType As String

    Public Property ReminderUserId() As Integer
        Get
            Return intReminderUserId
        End Get
        Set(ByVal value As Integer)
            intReminderUserId = value
        End Set
    End Property

    Public Property RmDate() As Date
        Get
            Return dtpRmDate
        End Get
        Set(ByVal value As Date)
            dtpRmDate = value
        End Set
    End Property
    Public Property RmDays() As Integer
        Get
            Return intRMDays
        End Get
        Set(ByVal value As Integer)
            intRMDays = value
        End Set
    End Property
    Public Property RmReminder() As String
        Get
            Return strreminder
        End Get
        Set(ByVal value As String)
            strreminder = value
        End Set
    End Property
    Public Property RmId() As Integer
        Get
            Return intRmId
        End Get
        Set(ByVal value As Integer)
            intRmId = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return strUserid
        End Get
        Set(ByVal value As String)
            strUserid = value
        End Set
    End Property

    Public Property ReminderUser() As String
        Get
            Return strReminderUser
        End Get
        Set(ByVal value As String)
            strReminderUser = value
        End Set
    End Property

    Public Property ReminderRole() As String
        Get
            Return strReminderRole
        End Get
        Set(ByVal value As String)
            strReminderRole = value
        End Set
    End Property


    Public Property RmHours() As Integer
        Get
            Return intRMHours
        End Get
        Set(ByVal value As Integer)
            intRMHours = value
        End Set
    End Property

    Public Property Priority() As String
        Get
            Return strPriority
        End Get
        Set(ByVal value As String)
            strPriority = value
        End Set
    End Property

    Public Property Remark() As String
        Get
            Return strRemark
        End Get
        Set(ByVal value As String)
            strRemark = value
        End Set
    End Property

    Public Property AssignTo() As String
        Get
            Return strAssignTo
        End Get
        Set(ByVal value As String)
            strAssignTo = value
        End Set
    End Property

    ''' <summary>
    ''' Typed String but stored as Boolean. The getter turns True into "True", and the setter parses
    ''' text: "True" or "False" work, but other text throws InvalidCastException.
    ''' </summary>
    Public Property Closed() As String
        Get
            Return blnClosed
        End Get
        Set(ByVal value As String)
            blnClosed = value
        End Set
    End Property

    Public Property ClosedRemark() As String
        Get
            Return strClosedRemark
        End Get
        Set(ByVal value As String)
            strClosedRemark = value
        End Set
    End Property

    ''' <summary>
    ''' Table sent as a whole by fnUpdateReminderFromPopUp.
    ''' </summary>
    Public Property ReminderTable() As DataTable
        Get
            Return dtReminder
        End Get
        Set(ByVal value As DataTable)
            dtReminder = value
        End Set
    End Property

    Public Property RmTime() As Integer
        Get
            Return intRMTime
        End Get
        Set(ByVal value As Integer)
            intRMTime = value
        End Set
    End Property

    Public Property OldReminderUser() As String
        Get
            Return strOldReminderUser
        End Get
        Set(ByVal value As String)
            strOldReminderUser = value
        End Set
    End Property

    Public Property NewReminderUser() As String
        Get
            Return strNewReminderUser
        End Get
        Set(ByVal value As String)
            strNewReminderUser = value
        End Set
    End Property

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

    Public Property form() As String
        Get
            Return strform
        End Get
        Set(ByVal value As String)
            strform = value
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

    Public Property TransactionNo() As String
        Get
            Return strTransactionNo
        End Get
        Set(ByVal value As String)
            strTransactionNo = value
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property

    Public Property MasterName() As String
        Get
            Return strMasterName
        End Get
        Set(ByVal Value As String)
            strMasterName = Value
        End Set
    End Property

    Public Property MasterType() As String
        Get
            Return strMasterType
        End Get
        Set(ByVal value As String)
            strMasterType = value
        End Set
    End Property

    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal value As String)
            strFormType = value
        End Set
    End Property

    ''' <summary>
    ''' Sends form type, transaction number, company, master name and master type, then returns the
    ''' data layer's table. This is the only method that pushes DBName.
    ''' </summary>
    Public Function fnGetUserDetails() As DataTable
        Dim dtItemDetail As New DataTable
        With clsdl
            .DBName = strdbname
            .FormType = strFormType
            .TransNo = strTransactionNo
            .CompanyId = intComID
            .MasterName = strMasterName
            .MasterType = strMasterType
            .DBName = strdbname
            dtItemDetail = .fnUserDetails
        End With
        Return dtItemDetail

    End Function

    ''' <summary>
    ''' Copies all reminder fields except RmId onto the data layer and returns its result.
    ''' fnUpdateReminder sends the same set plus RmId.
    ''' </summary>
    Public Function fnSaveReminder() As Boolean
        With clsdl
            .RmDate = dtpRmDate
            .RmTime = intRMTime
            .RmReminder = strreminder
            .Priority = strPriority
            .AssignTo = strAssignTo
            .RmDays = intRMDays
            .RmHours = intRMHours
            .Closed = blnClosed
            .Remark = strRemark
            .ClosedRemark = strClosedRemark
            .UserId = strUserid
            ' The function name serves as the result variable, so the Return below hands back this
            ' value.
            fnSaveReminder = .fnSaveReminder
        End With
        Return fnSaveReminder
    End Function

    ''' <summary>
    ''' Saves the user and role pair, the same pair that fnCheckDuplicateReminderUser and
    ''' fnCheckReminderUserExistInMaster send.
    ''' </summary>
    Public Function fnSaveReminderUser() As Boolean
        With clsdl
            .ReminderUser = strReminderUser
            .ReminderRole = strReminderRole
            fnSaveReminderUser = .fnSaveReminderUser
        End With
        Return fnSaveReminderUser
    End Function

    ''' <summary>
    ''' Unlike the save, this sends ReminderUserId as well as the new user and role values.
    ''' </summary>
    Public Function fnUpdateReminderUser() As Boolean
        With clsdl
            .ReminderUserId = intReminderUserId
            .ReminderUser = strReminderUser
            .ReminderRole = strReminderRole
            fnUpdateReminderUser = .fnUpdateReminderUser
        End With
        Return fnUpdateReminderUser
    End Function

    ''' <summary>
    ''' Only the old and new user names are passed; no id or role takes part.
    ''' </summary>
    Public Function fnUpdateReminderUserAll() As Boolean
        With clsdl
            .OldReminderUser = strOldReminderUser
            .NewReminderUser = strNewReminderUser
            fnUpdateReminderUserAll = .fnUpdateReminderUserAll
        End With
        Return fnUpdateReminderUserAll
    End Function

    ''' <summary>
    ''' Changes only the time, for the reminder identified by RmId.
    ''' </summary>
    Public Function fnUpdateReminderTime() As Boolean
        With clsdl
            .RmId = intRmId
            .RmTime = intRMTime
            fnUpdateReminderTime = .fnUpdateReminderTime
        End With
        Return fnUpdateReminderTime
    End Function

    Public Function fnCheckDuplicateReminderUser() As Boolean
        With clsdl
            .ReminderUser = strReminderUser
            .ReminderRole = strReminderRole
            fnCheckDuplicateReminderUser = .fnCheckDuplicateReminderUser
        End With
        Return fnCheckDuplicateReminderUser
    End Function

    ''' <summary>
    ''' RmId picks the reminder; the remaining fields carry the new values, in the same order as
    ''' fnSaveReminder.
    ''' </summary>
    Public Function fnUpdateReminder() As Boolean
        With clsdl
            .RmId = intRmId
            .RmDate = dtpRmDate
            .RmTime = intRMTime
            .RmReminder = strreminder
            .Priority = strPriority
            .AssignTo = strAssignTo
            .RmDays = intRMDays
            .RmHours = intRMHours
            .Closed = blnClosed
            .Remark = strRemark
            .ClosedRemark = strClosedRemark
            .UserId = strUserid
            fnUpdateReminder = .fnUpdateReminder
        End With
        Return fnUpdateReminder
    End Function

    ''' <summary>
    ''' Hands the whole ReminderTable to the data layer together with the acting UserId.
    ''' </summary>
    Public Function fnUpdateReminderFromPopUp() As Boolean
        With clsdl
            .ReminderTable = dtReminder
            .UserId = strUserid
            fnUpdateReminderFromPopUp = .fnUpdateReminderFromPopUp
        End With
        Return fnUpdateReminderFromPopUp
    End Function

    ''' <summary>
    ''' Sends the user id as well as the name and role. The master check below sends only the name
    ''' and role.
    ''' </summary>
    Public Function fnCheckReminderUserExistInReminder() As Boolean
        With clsdl
            .ReminderUser = strReminderUser
            .ReminderRole = strReminderRole
            .ReminderUserId = intReminderUserId
            fnCheckReminderUserExistInReminder = .fnCheckReminderUserExistInReminder
        End With
        Return fnCheckReminderUserExistInReminder
    End Function

    Public Function fnCheckReminderUserExistInMaster() As Boolean
        With clsdl
            .ReminderUser = strReminderUser
            .ReminderRole = strReminderRole
            fnCheckReminderUserExistInMaster = .fnCheckReminderUserExistInMaster
        End With
        Return fnCheckReminderUserExistInMaster
    End Function

    ''' <summary>
    ''' Deletes by user name and role, not by ReminderUserId.
    ''' </summary>
    Public Function fnDeleteReminderUser() As Boolean
        With clsdl
            .ReminderUser = strReminderUser
            .ReminderRole = strReminderRole
            fnDeleteReminderUser = .fnDeleteReminderUser
        End With
        Return fnDeleteReminderUser
    End Function

    ''' <summary>
    ''' Deletes by RmId alone.
    ''' </summary>
    Public Function fnDeleteReminder() As Boolean
        With clsdl
            .RmId = intRmId
            fnDeleteReminder = .fnDeleteReminder
        End With
        Return fnDeleteReminder
    End Function

    ''' <summary>
    ''' Sets no property first. The local dtReminder hides the ReminderTable field, and the result
    ''' depends on what earlier calls left on clsdl.
    ''' </summary>
    Public Function fnGetReminder() As DataTable
        Dim dtReminder As New DataTable
        dtReminder = clsdl.fnGetReminder()
        Return dtReminder
    End Function

    ''' <summary>
    ''' Filters by user id, user name and the StartDate to EndDate range.
    ''' </summary>
    Public Function fnGetReminderForLoggedInUser() As DataTable
        Dim dtReminder As New DataTable
        With clsdl
            .ReminderUserId = intReminderUserId
            .ReminderUser = strReminderUser
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            dtReminder = .fnGetReminderForLoggedInUser()
        End With
        Return dtReminder
    End Function

    ''' <summary>
    ''' Looks the reminder up by RmId and returns the data layer's DataSet as is.
    ''' </summary>
    Public Function fnGetReminderUserDetails() As DataSet
        Dim ds As DataSet
        With clsdl
            .RmId = intRmId
            ds = .fnGetReminderUserDetails()
        End With
        Return ds
    End Function

    ''' <summary>
    ''' The data-layer instance is built from the given name. The DBName property is not set from
    ''' it.
    ''' </summary>
    Sub New(ByVal strdbname As String)
        clsdl = New clsDataLayer(strdbname)
    End Sub

End Class
