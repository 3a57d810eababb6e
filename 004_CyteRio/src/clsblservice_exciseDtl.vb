' Holds service-excise settings in properties and passes them to one clsDataLayer instance, which
' the constructor builds for an MS SQL database. Each public function copies onto that instance
' only the fields its data-layer call needs, usually starting with DBName and the company id. It
' then returns the data layer's result unchanged. The fields here persist between calls, so a
' caller sets the properties for an operation and then calls its function. A value set for one
' call stays in place and is sent again by any later function that reads it. The functions cover
' account-user mapping, web-login tracking and tracking returns.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBlService_ExciseDtl

    ''' <summary>
    ''' Created once in New and never replaced, so every function below works through this same
    ''' data-layer object.
    ''' </summary>
    Dim clsDataLayer As clsDataLayer
    ''' <summary>
    ''' Copied to the data layer's LoggedCompanyId by most functions; fnDelete_TrackingReturns does
    ''' not send it.
    ''' </summary>
    Dim intCompanyId As Integer
    Private strdbname As String
    ''' <summary>
    ''' New sets this first. A later change takes effect on the next call, because each function
    ''' copies strdbname onto the data layer before calling it.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Public Property LoggedInCompanyId() As Integer
        Get
            LoggedInCompanyId = intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
        End Set
    End Property
    ''' <summary>
    ''' Sent only by fnSaveExciseService_Mapping.
    ''' </summary>
    Private dtExciseService As DataTable
    Private strUserID As String
    ''' <summary>
    ''' Sent by fnGetDataSource_TrackingServiceExcise and fn_DuplicateServExc_ClientuserMapping,
    ''' separately from UserId, which the data-source call also sends.
    ''' </summary>
    Private strTrackingUserId As String
    ''' <summary>
    ''' A single character passed unchanged to the data layer by the tracking data-source,
    ''' duplicate-check and login-save functions.
    ''' </summary>
    Private strServiceExcise As Char
    Private strACName As String
    ''' <summary>
    ''' Read only by fnGetDataSource_TrackingServiceExcise.
    ''' </summary>
    Private blnMultiUser As Boolean

    Public Property ExciseService() As DataTable
        Get
            ExciseService = dtExciseService
        End Get
        Set(ByVal value As DataTable)
            dtExciseService = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            UserId = strUserID
        End Get
        Set(ByVal value As String)
            strUserID = value
        End Set
    End Property
    Public Property TrackingUserId() As String
        Get
            TrackingUserId = strTrackingUserId
        End Get
        Set(ByVal value As String)
            strTrackingUserId = value
        End Set
    End Property

    Public Property ServiceExcise() As Char
        Get
            ServiceExcise = strServiceExcise
        End Get
        Set(ByVal value As Char)
            strServiceExcise = value
        End Set
    End Property

    Public Property Ac_Name() As String
        Get
            Ac_Name = strACName
        End Get
        Set(ByVal value As String)
            strACName = value
        End Set
    End Property
    Public Property MultiUser() As Boolean
        Get
            MultiUser = blnMultiUser
        End Get
        Set(ByVal value As Boolean)
            blnMultiUser = value
        End Set
    End Property

    Public Function fnGetServiceExcise_AccUserMapping() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            Return .fnGetServiceExcise_AccUserMapping
        End With
    End Function
    Public Function fnGetCombo_ServiceExcise_AccUserMapping() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            Return .fnGetCombo_ServiceExcise_AccUserMapping
        End With
    End Function
    ''' <summary>
    ''' Sends company, user and the ExciseService table together and returns the data layer's
    ''' Boolean. The table is not cleared afterwards, so a later save sends the same rows unless
    ''' ExciseService is replaced.
    ''' </summary>
    Public Function fnSaveExciseService_Mapping() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .UserId = strUserID
            .ExciseService = dtExciseService
            Return .fnSaveExciseService_Mapping
        End With

    End Function
    ''' <summary>
    ''' Passes six values to the data layer: database, company, user, MultiUser flag, tracking user
    ''' and ServiceExcise. None is reset here, so each must match the current request before the
    ''' call.
    ''' </summary>
    Public Function fnGetDataSource_TrackingServiceExcise() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .UserId = strUserID
            .MultiUser = blnMultiUser
            .TrackingUserId = strTrackingUserId
            .ServiceExcise = strServiceExcise
            Return .fnGetDataSource_TrackingServiceExcise
        End With
    End Function
    ''' <summary>
    ''' Besides database and company, only the account name is sent.
    ''' </summary>
    Public Function fnGetWebLogin_ServiceExcise() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .Ac_Name = strACName
            Return .fnGetWebLogin_ServiceExcise
        End With
    End Function
    ''' <summary>
    ''' Sends tracking user, account name and ServiceExcise and returns the data layer's Boolean;
    ''' UserId is not part of this call.
    ''' </summary>
    Public Function fn_DuplicateServExc_ClientuserMapping() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .TrackingUserId = strTrackingUserId
            .Ac_Name = strACName
            .ServiceExcise = strServiceExcise
            Return .fn_DuplicateServExc_ClientuserMapping
        End With
    End Function
    ''' <summary>
    ''' Sends user, account name, ServiceExcise, company, Remark and pLoginWebsiteDate. Set Remark
    ''' first, or the value left from an earlier save goes out again.
    ''' </summary>
    Public Function fn_SaveLoginToWebsiteDtls() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .UserId = strUserID
            .Ac_Name = strACName
            .ServiceExcise = strServiceExcise
            .LoggedCompanyId = intCompanyId
            .Remark = strremark
            .pLoginWebsiteDate = dtpLoginWebsiteDate
            Return .fn_SaveLoginToWebsiteDtls
        End With
    End Function
    Dim strremark As String
    Public Property pLoginWebsiteDate() As Date
        Get
            pLoginWebsiteDate = dtpLoginWebsiteDate
        End Get
        Set(ByVal value As Date)
            dtpLoginWebsiteDate = value
        End Set
    End Property
    Public Property Remark() As String
        Get
            Return strremark
        End Get
        Set(ByVal value As String)
            strremark = value
        End Set
    End Property
    Private dtpLoginWebsiteDate As Date
    ''' <summary>
    ''' StartDate, EndDate and Criteria1 are read by both fnGetReportSource_WebTracking and
    ''' fnGetReportSourceTrackingReturns. Values set for one report therefore remain in place for
    ''' the other.
    ''' </summary>
    Dim dtStartDate As Date
    Public Property StartDate() As Date
        Get
            StartDate = dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
        End Set
    End Property
    Dim dtEndDate As Date
    Public Property EndDate() As Date
        Get
            EndDate = dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property
    Dim strCriteria1 As String
    Public Property Criteria1() As String
        Get
            Return strCriteria1
        End Get
        Set(ByVal value As String)
            strCriteria1 = value
        End Set
    End Property
    ''' <summary>
    ''' The date range and Criteria1 are passed as they stand, and the data layer's table is
    ''' returned directly.
    ''' </summary>
    Public Function fnGetReportSource_WebTracking() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Criteria1 = strCriteria1
            Return .fnGetReportSource_WebTracking
        End With
    End Function
    '------------------------Server Excise Returns-----------------------------------
    Private strTrackingTransNo As String
    ''' <summary>
    ''' TrackingTransNo through Tracking_Remarks make up the record sent by fnSave_TrackingReturns
    ''' and fnEdit_TrackingReturns; Trackingid is sent only by the edit.
    ''' </summary>
    Public Property TrackingTransNo() As String
        Get
            Return strTrackingTransNo
        End Get
        Set(ByVal value As String)
            strTrackingTransNo = value
        End Set
    End Property
    Private dtpTrackingDate As DateTime
    Public Property TrackingDate() As DateTime
        Get
            Return dtpTrackingDate
        End Get
        Set(ByVal value As DateTime)
            dtpTrackingDate = value
        End Set
    End Property
    Private strTrackingParty As String
    Public Property TrackingParty() As String
        Get
            Return strTrackingParty
        End Get
        Set(ByVal value As String)
            strTrackingParty = value
        End Set
    End Property
    Private strTrackingType As String
    Public Property TrackingType() As String
        Get
            Return strTrackingType
        End Get
        Set(ByVal value As String)
            strTrackingType = value
        End Set
    End Property
    Private strTrackingReturnType As String
    Public Property TrackingReturnType() As String
        Get
            Return strTrackingReturnType
        End Get
        Set(ByVal value As String)
            strTrackingReturnType = value
        End Set
    End Property
    Private strExReturnType As String
    Public Property ExReturnType() As String
        Get
            Return strExReturnType
        End Get
        Set(ByVal value As String)
            strExReturnType = value
        End Set
    End Property
    Private strOriginalRevise As String
    Public Property OriginalRevise() As String
        Get
            Return strOriginalRevise
        End Get
        Set(ByVal value As String)
            strOriginalRevise = value
        End Set
    End Property
    ''' <summary>
    ''' Start and end of the tracked period. fnGetReportSource_TrackingReturnRpt also uses this pair
    ''' as its range instead of StartDate and EndDate.
    ''' </summary>
    Private dtpTrackingFrmDate As Date
    Public Property TrackingFrmDate() As Date
        Get
            Return dtpTrackingFrmDate
        End Get
        Set(ByVal value As Date)
            dtpTrackingFrmDate = value
        End Set
    End Property
    Private dtpTrackingTODate As Date
    Public Property TrackingTODate() As Date
        Get
            Return dtpTrackingTODate
        End Get
        Set(ByVal value As Date)
            dtpTrackingTODate = value
        End Set
    End Property
    Private dblTracking_AmtPaid As Double
    Public Property Tracking_AmtPaid() As Double
        Get
            Return dblTracking_AmtPaid
        End Get
        Set(ByVal value As Double)
            dblTracking_AmtPaid = value
        End Set
    End Property
    Private strTracking_FileName As String
    Public Property Tracking_FileName() As String
        Get
            Return strTracking_FileName
        End Get
        Set(ByVal value As String)
            strTracking_FileName = value
        End Set
    End Property
    Private strTracking_Remarks As String
    Public Property Tracking_Remarks() As String
        Get
            Return strTracking_Remarks
        End Get
        Set(ByVal value As String)
            strTracking_Remarks = value
        End Set
    End Property
    ''' <summary>
    ''' Sent by fnEdit_TrackingReturns, fnDelete_TrackingReturns and fnGetEdit_TrackingReturnDtls;
    ''' fnSave_TrackingReturns does not send it.
    ''' </summary>
    Private intTrackingid As Integer
    Public Property Trackingid() As Integer
        Get
            Return intTrackingid
        End Get
        Set(ByVal value As Integer)
            intTrackingid = value
        End Set
    End Property
    Public Function fnGetCombo_dataSourceTrackingReturns() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            Return .fnGetCombo_dataSourceTrackingReturns
        End With
    End Function
    Public Function fnGetEdit_TrackingReturnDtls() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .Trackingid = intTrackingid
            Return .fnGetReportSourceTrackingReturns
        End With
    End Function
    ''' <summary>
    ''' Reads the same StartDate, EndDate and Criteria1 fields as fnGetReportSource_WebTracking, but
    ''' returns a DataSet.
    ''' </summary>
    Public Function fnGetReportSourceTrackingReturns() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .EndDate = dtEndDate
            .StartDate = dtStartDate
            .Criteria1 = strCriteria1
            Return .fnGetReportSourceTrackingReturns
        End With
    End Function
    ''' <summary>
    ''' Sends the whole tracking-return record with user and company and returns the data layer's
    ''' DataTable. Every field goes out, so a value left from an earlier record is sent again unless
    ''' reset.
    ''' </summary>
    Public Function fnSave_TrackingReturns() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .UserId = strUserID
            .LoggedCompanyId = intCompanyId
            .TrackingTransNo = strTrackingTransNo
            .TrackingDate = dtpTrackingDate
            .TrackingParty = strTrackingParty
            .TrackingType = strTrackingType
            .TrackingReturnType = strTrackingReturnType
            .ExReturnType = strExReturnType
            .OriginalRevise = strOriginalRevise
            .TrackingFrmDate = dtpTrackingFrmDate
            .TrackingTODate = dtpTrackingTODate
            .Tracking_AmtPaid = dblTracking_AmtPaid
            .Tracking_FileName = strTracking_FileName
            .Tracking_Remarks = strTracking_Remarks
            Return .fnSave_TrackingReturns
        End With
    End Function
    ''' <summary>
    ''' Sends exactly what fnSave_TrackingReturns sends, plus Trackingid, so Trackingid must be set
    ''' before editing.
    ''' </summary>
    Public Function fnEdit_TrackingReturns() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .UserId = strUserID
            .LoggedCompanyId = intCompanyId
            .TrackingTransNo = strTrackingTransNo
            .TrackingDate = dtpTrackingDate
            .TrackingParty = strTrackingParty
            .TrackingType = strTrackingType
            .TrackingReturnType = strTrackingReturnType
            .ExReturnType = strExReturnType
            .OriginalRevise = strOriginalRevise
            .TrackingFrmDate = dtpTrackingFrmDate
            .TrackingTODate = dtpTrackingTODate
            .Tracking_AmtPaid = dblTracking_AmtPaid
            .Tracking_FileName = strTracking_FileName
            .Tracking_Remarks = strTracking_Remarks
            .Trackingid = intTrackingid
            Return .fnEdit_TrackingReturns
        End With
    End Function
    ''' <summary>
    ''' Only DBName and Trackingid reach the data layer here; neither company nor user is sent.
    ''' </summary>
    Public Function fnDelete_TrackingReturns() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .Trackingid = intTrackingid
            Return .fnDelete_TrackingReturns
        End With
    End Function
    ''' <summary>
    ''' Besides database and company, only TrackingParty is sent.
    ''' </summary>
    Public Function fnGetPrevious_ServExcRange() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .TrackingParty = strTrackingParty
            Return .fnGetPrevious_ServExcRange
        End With
    End Function

    ''' <summary>
    ''' Besides database and company, only TrackingReturnType is sent.
    ''' </summary>
    Public Function fnGetCombo_TrackingReturnRpt() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .TrackingReturnType = strTrackingReturnType
            Return .fnGetCombo_TrackingReturnRpt()
        End With
    End Function

    ''' <summary>
    ''' Read only by fnGetReportSource_TrackingReturnRpt.
    ''' </summary>
    Private strTrackingRptType As String
    Public Property TrackingRptType() As String
        Get
            Return strTrackingRptType
        End Get
        Set(ByVal value As String)
            strTrackingRptType = value
        End Set
    End Property

    ''' <summary>
    ''' Combines return type, party, user, tracking type, the TrackingFrmDate to TrackingTODate
    ''' range and TrackingRptType. TrackingRptType is the only field set for this call alone; the
    ''' others are shared with the save, edit or lookup functions and keep whatever those left.
    ''' </summary>
    Public Function fnGetReportSource_TrackingReturnRpt() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .TrackingReturnType = strTrackingReturnType
            .TrackingParty = strTrackingParty
            .UserId = strUserID
            .TrackingType = strTrackingType
            .TrackingTODate = dtpTrackingTODate
            .TrackingFrmDate = dtpTrackingFrmDate
            .TrackingRptType = strTrackingRptType
            Return .fnGetReportSource_TrackingReturnRpt()
        End With
    End Function

    ''' <summary>
    ''' The name goes both to the data layer's constructor, with the MS SQL type, and into
    ''' strdbname, so DBName returns it and every call sends it again.
    ''' </summary>
    Public Sub New(strdbname As String)
        clsDataLayer = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.MSSql)
        Me.strdbname = strdbname
    End Sub

End Class
