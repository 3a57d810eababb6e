' A business layer that copies its own property values onto one clsDataLayer object and then calls
' the matching data-layer method. It covers visit activity records, combo lists, an activity
' report and client visit schedules. The constructor builds that data-layer object for SQL Server,
' and every function reuses it. Each function sets only the values its call reads, and this class
' never resets the rest on DL. Callers must set the needed properties before calling a function,
' and only the visit delete and the report write to ErrorMessage.
Imports SolleTix.Galnelin.DataLayer

Public Class ClsBLService_ExciseVisitActivity

    ''' <summary>
    ''' Created once in the constructor and shared by every function, so it is always set before any
    ''' call.
    ''' </summary>
    Dim DL As clsDataLayer
    Dim intCompanyId As Integer
    Dim strdbname As String
    Dim intVisitId, intSch_VisitId As Integer
    Dim dtVisitDate As Date
    Dim blnIsVisited, blnIsTransChanged As Boolean
    Dim strUserID As String
    Dim strACName As String
    Dim strVisitUserId As String
    ''' <summary>
    ''' Despite the str prefix, VisitInTime and VisitOutTime hold Date values, and both go only to
    ''' the visit save.
    ''' </summary>
    Dim strVisitInTime As Date
    Dim strVisitOutTime As Date
    ''' <summary>
    ''' strVisitRemark goes to the visit save, while strRemarks goes only to the schedule import.
    ''' </summary>
    Dim strVisitRemark, strRemarks As String
    Dim strDocFileName As String
    Dim strTransNo As String
    ''' <summary>
    ''' dtStartDate is the start of the report and SMS date ranges, and it is also the schedule date
    ''' passed by the import.
    ''' </summary>
    Dim dtStartDate As Date
    Dim dtEndDate As Date
    Dim strType As String
    Dim strErrMsg As String

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return strErrMsg
        End Get
        Set(ByVal value As String)
            strErrMsg = value
        End Set
    End Property

    Public Property LoggedInCompanyId() As Integer
        Get
            Return intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
        End Set
    End Property

    Public Property VisitId() As Integer
        Get
            Return intVisitId
        End Get
        Set(ByVal value As Integer)
            intVisitId = value
        End Set
    End Property

    Public Property VisitDate() As Date
        Get
            Return dtVisitDate
        End Get
        Set(ByVal value As Date)
            dtVisitDate = value
        End Set
    End Property

    Public Property IsVisited() As Boolean
        Get
            Return blnIsVisited
        End Get
        Set(ByVal value As Boolean)
            blnIsVisited = value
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
        Set(ByVal value As String)
            strACName = value
        End Set
    End Property

    Public Property VisitUserId() As String
        Get
            Return strVisitUserId
        End Get
        Set(ByVal value As String)
            strVisitUserId = value
        End Set
    End Property

    Public Property VisitInTime() As Date
        Get
            Return strVisitInTime
        End Get
        Set(ByVal value As Date)
            strVisitInTime = value
        End Set
    End Property

    Public Property VisitOutTime() As Date
        Get
            Return strVisitOutTime
        End Get
        Set(ByVal value As Date)
            strVisitOutTime = value
        End Set
    End Property

    Public Property VisitRemark() As String
        Get
            Return strVisitRemark
        End Get
        Set(ByVal value As String)
            strVisitRemark = value
        End Set
    End Property

    Public Property DocFileName() As String
        Get
            Return strDocFileName
        End Get
        Set(ByVal value As String)
            strDocFileName = value
        End Set
    End Property

    Public Property IsTransChanged() As Boolean
        Get
            Return blnIsTransChanged
        End Get
        Set(ByVal value As Boolean)
            blnIsTransChanged = value
        End Set
    End Property

    Public Property TransNo() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal value As String)
            strTransNo = value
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

    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property

    ''' <summary>
    ''' Sets LoggedCompanyId, whereas the visit save, visit delete and report set LoggedInCompanyId.
    ''' A change to company handling must cover both properties.
    ''' </summary>
    Public Function fnGetServiceExcise_AllData() As DataTable
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            fnGetServiceExcise_AllData = .fnGetServiceExcise_AllData()
        End With
    End Function

    ''' <summary>
    ''' Has no error handling, so a data-layer exception reaches the caller and leaves ErrorMessage
    ''' unchanged.
    ''' </summary>
    Public Function fnGetCombo_ServiceExcise_VisitActivity() As DataSet
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            fnGetCombo_ServiceExcise_VisitActivity = .fnGetCombo_ServiceExcise_VisitActivity()
        End With
    End Function

    ''' <summary>
    ''' Copies every visit field, including IsTransChanged and TransNo, before the save. Any field
    ''' the caller left unset goes through with its type default, for example Nothing for strings or
    ''' False for booleans.
    ''' </summary>
    Public Function fnSaveServiceExcise_VisitActivity() As DataSet
        With DL
            .DBName = strdbname
            .VisitId = intVisitId
            .VisitDate = dtVisitDate
            .VisitUserId = strVisitUserId
            .Ac_Name = strACName
            .LoggedInCompanyId = intCompanyId
            .IsVisited = blnIsVisited
            .VisitInTime = strVisitInTime
            .VisitOutTime = strVisitOutTime
            .VisitRemark = strVisitRemark
            .DocFileName = strDocFileName
            .UserId = strUserID
            .IsTransChanged = blnIsTransChanged
            .TransNo = strTransNo
            fnSaveServiceExcise_VisitActivity = .fnSaveServiceExcise_VisitActivity()
        End With
    End Function

    ''' <summary>
    ''' Needs only VisitId and the company, and it calls the data layer's
    ''' fnDeleteServiceExcise_DeleteUserActivity.
    ''' </summary>
    Public Function fnDeleteServiceExcise_VisitActivity() As Boolean
        With DL
            .DBName = strdbname
            .VisitId = intVisitId
            .LoggedInCompanyId = intCompanyId
            fnDeleteServiceExcise_VisitActivity = .fnDeleteServiceExcise_DeleteUserActivity()
            ' Read after the delete call so that ErrorMessage holds the message the data layer set
            ' during this call.
            strErrMsg = .ErrorMessage
        End With
    End Function

    ''' <summary>
    ''' The parameter shadows the field, so Me is needed to store the name. The stored name is what
    ''' later functions copy back into DL.DBName.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        ' The same name is given to the data layer at creation, so calls that never set DBName
        ' still have a database.
        DL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
        Me.strdbname = strdbname
    End Sub

    ''' <summary>
    ''' Unlike the other functions, this one does not set DBName. It uses the name DL already holds
    ''' from construction or from an earlier call.
    ''' </summary>
    Public Function fnGetDataForActivityReport() As DataTable
        Try
            With DL
                .LoggedInCompanyId = intCompanyId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .VisitUserId = strVisitUserId
                .Ac_Name = strACName
                .Type = strType
                fnGetDataForActivityReport = .fnServiceExcise_GetDataForActivityReport()
            End With
        Catch ex As Exception
            strErrMsg = ex.Message
            fnGetDataForActivityReport = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Works like fnGetCombo_ServiceExcise_VisitActivity and differs only in the data-layer method
    ''' it calls.
    ''' </summary>
    Public Function fnGetCombo_ServiceExcise_VisitActivityWithBlank() As DataSet
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            fnGetCombo_ServiceExcise_VisitActivityWithBlank = .fnGetCombo_ServiceExcise_VisitActivityWithBlank()
        End With
    End Function

    ''' <summary>
    ''' Keys the client visit schedule import and delete, separately from VisitId, which keys visit
    ''' activity records.
    ''' </summary>
    Public Property Sch_VisitId() As Integer
        Get
            Return intSch_VisitId
        End Get
        Set(ByVal value As Integer)
            intSch_VisitId = value
        End Set
    End Property


    Public Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(ByVal value As String)
            strRemarks = value
        End Set
    End Property

    ''' <summary>
    ''' Sets LoggedCompanyId, like the combo loaders, and passes no filter values.
    ''' </summary>
    Public Function fnGetDataSource_ClientVisitSch() As DataSet
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            fnGetDataSource_ClientVisitSch = .fnGetDataSource_ClientVisitSch()
        End With
    End Function

    ''' <summary>
    ''' StartDate supplies the schedule date and Remarks supplies the note. EndDate and VisitRemark
    ''' are not passed.
    ''' </summary>
    Public Function fnSaveImport_ClientVisitSchedule() As Boolean
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .Sch_VisitId = intSch_VisitId
            .StartDate = dtStartDate
            .VisitUserId = strVisitUserId
            .Ac_Name = strACName
            .Remarks = strRemarks
            .UserId = strUserID
            fnSaveImport_ClientVisitSchedule = .fnSaveImport_ClientVisitSchedule()
        End With
    End Function


    ''' <summary>
    ''' Passes only DBName and Sch_VisitId, so the delete depends on the schedule id alone and sends
    ''' no company.
    ''' </summary>
    Public Function fnDelete_ClientVisitSchedule() As Boolean
        With DL
            .DBName = strdbname
            .Sch_VisitId = intSch_VisitId
            fnDelete_ClientVisitSchedule = .fnDelete_ClientVisitSchedule()

        End With
    End Function

    ''' <summary>
    ''' Fills DL.StartDate and DL.EndDate from StartDate and EndDate, then calls
    ''' fnGetDataSource_ClientVisitSchSMS. If those properties were never set, the range is sent
    ''' with default Date values.
    ''' </summary>
    Public Function fnGetDataFor_ClientVisitSchSMS() As DataSet
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            fnGetDataFor_ClientVisitSchSMS = .fnGetDataSource_ClientVisitSchSMS()
        End With
    End Function

End Class
