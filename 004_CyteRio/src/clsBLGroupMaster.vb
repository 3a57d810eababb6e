' Business-layer wrapper for group and final-account records. A caller sets field values through
' the properties, then calls one function, which copies a subset of those fields onto one shared
' data-layer instance and returns that instance's result. The instance is created once in the
' constructor and reused by every call, so a function that leaves a data-layer property unset
' sends whatever an earlier call put there. Most functions catch exceptions and return Nothing or
' False, but the duplicate checks, order-number lookups, fnUpDateIsExpand and fngetBstHead have no
' Try, so their exceptions reach the caller.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLGroupMaster
#Region "local variables"
    ''' <summary>
    ''' Single data-layer object created in New and shared by all functions. Each function
    ''' configures it by assigning its properties inside a With block before calling the matching
    ''' data-layer method.
    ''' </summary>
    Private clsDataLayer As SolleTix.Galnelin.DataLayer.clsDataLayer
    Private intUserId As Integer
    Private intGroupId As Integer
    Private intParentGroupId As Integer
    Private intOrderNo As Integer
    ''' <summary>
    ''' Short flags passed unchanged to the data layer. Only fnInsertGroupLevel1 and
    ''' fnUpdateGroupMaster send them, so the level-2 insert and the final-account update ignore
    ''' them.
    ''' </summary>
    Private intScheduled, intSnapShot, intContDtl, intFlatDtl, intAgDtl, intTaxDtl As Short
    Private blnLockStatus As Boolean
    Private strName As String
    Private strShortName As String
    Private strType As String
    Private strRemark As String
    Private intLevel As Integer
    Private strGroupName As String
    Private strOrgName As String
    Private strGroup As String
    Private strCriteria1 As String
    Private strCriteria As String
    Private intId As Integer
    Private strdbname As String
    Private strErrMsg As String
    ''' <summary>
    ''' The income-tax and disallow fields start as empty strings and False, so the level-1 insert
    ''' and the group update send defined values even when the caller never sets these properties.
    ''' </summary>
    Private strITHead As String = ""
    Private strITSchedule As String = ""
    Private strDisallowSection As String = ""
    Private blnIsDisallow As Boolean = False
    ''' <summary>
    ''' prcGetGroupTypes fills these three tables. They keep their previous contents, which is
    ''' Nothing on a fresh instance, if that call fails.
    ''' </summary>
    Private dtFinalAcHd As DataTable
    Private dtBSTHd As DataTable
    Private dtGrpType As DataTable
    Private dtMainGpHd As DataTable
    Private dtGpHd As DataTable
    ''' <summary>
    ''' Company scope. It is sent as the data layer's LoggedCompanyId for retrievals and inserts,
    ''' and as CompanyId for duplicate checks, updates and group-type loading.
    ''' </summary>
    Private intLoggedCompanyID As Integer
    ''' <summary>
    ''' Sent as GrpCoId by the inserts and as GrpCompanyId by the updates.
    ''' </summary>
    Private intGrpCoId As Integer
#End Region
#Region "Properties"
    Public Property Criteria1() As String
        Get
            Return strCriteria1
        End Get
        Set(ByVal value As String)
            strCriteria1 = value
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
    Public Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal value As Integer)
            intId = value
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
    Public Property GroupId() As Integer
        Get
            Return intGroupId
        End Get
        Set(ByVal value As Integer)
            intGroupId = value
        End Set
    End Property
    Public Property OrgName() As String
        Get
            Return strOrgName
        End Get
        Set(ByVal value As String)
            strOrgName = value
        End Set
    End Property

    Public Property Group() As String
        Get
            Return strGroup
        End Get
        Set(ByVal value As String)
            strGroup = value
        End Set
    End Property


    Public Property UserId() As Integer
        Get
            Return intUserId
        End Get
        Set(ByVal value As Integer)
            intUserId = value
        End Set
    End Property
    Public Property ParentGroupId() As Integer
        Get
            Return intParentGroupId
        End Get
        Set(ByVal value As Integer)
            intParentGroupId = value
        End Set
    End Property
    ''' <summary>
    ''' GroupName stores the record's own name in strName, which is sent as the data layer's Name.
    ''' The data layer's GroupName gets the Group property instead, except in
    ''' fnCheckAccountExistForThisGroup, which sends strName as GroupName.
    ''' </summary>
    Public Property GroupName() As String
        Get
            Return strName
        End Get
        Set(ByVal value As String)
            strName = value
        End Set
    End Property
    ''' <summary>
    ''' GroupShortName and ShortName share strShortName, so setting either one changes the value
    ''' both return.
    ''' </summary>
    Public Property GroupShortName() As String
        Get
            Return strShortName
        End Get
        Set(ByVal value As String)
            strShortName = value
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
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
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
    Public Property OrderNo() As Integer
        Get
            Return intOrderNo
        End Get
        Set(ByVal value As Integer)
            intOrderNo = value
        End Set
    End Property
    Public Property IsScheduled() As Short
        Get
            Return intScheduled
        End Get
        Set(ByVal value As Short)
            intScheduled = value
        End Set
    End Property
    Public Property IsSnapShot() As Short
        Get
            Return intSnapShot
        End Get
        Set(ByVal value As Short)
            intSnapShot = value
        End Set
    End Property
    Public Property AskContactDetails() As Short
        Get
            Return intContDtl
        End Get
        Set(ByVal value As Short)
            intContDtl = value
        End Set
    End Property
    Public Property AskTaxDetails() As Short
        Get
            Return intTaxDtl
        End Get
        Set(ByVal value As Short)
            intTaxDtl = value
        End Set
    End Property
    Public Property AskAgingDetails() As Short
        Get
            Return intAgDtl
        End Get
        Set(ByVal value As Short)
            intAgDtl = value
        End Set
    End Property
    Public Property AskFlatDetails() As Short
        Get
            Return intFlatDtl
        End Get
        Set(ByVal value As Short)
            intFlatDtl = value
        End Set
    End Property
    Public Property lockStatus() As Boolean
        Get
            Return blnLockStatus
        End Get
        Set(ByVal value As Boolean)
            blnLockStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by the check and delete functions, which copy the data layer's ErrorMessage after
    ''' their call. Read it right after one of those calls, because other functions leave it
    ''' unchanged.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrMsg
        End Get
    End Property
    Public Property ITHead() As String
        Get
            Return strITHead
        End Get
        Set(ByVal value As String)
            strITHead = value
        End Set
    End Property
    Public Property ITSchedule() As String
        Get
            Return strITSchedule
        End Get
        Set(ByVal value As String)
            strITSchedule = value
        End Set
    End Property
    Public Property IsDisallow() As Boolean
        Get
            Return blnIsDisallow
        End Get
        Set(ByVal value As Boolean)
            blnIsDisallow = value
        End Set
    End Property
    Public Property DisallowSection() As String
        Get
            Return strDisallowSection
        End Get
        Set(ByVal value As String)
            strDisallowSection = value
        End Set
    End Property
    Public Property FinalAcHdTable() As DataTable
        Get
            Return dtFinalAcHd
        End Get
        Set(ByVal value As DataTable)
            dtFinalAcHd = value
        End Set
    End Property
    Public Property BstHdTable() As DataTable
        Get
            Return dtBSTHd
        End Get
        Set(ByVal value As DataTable)
            dtBSTHd = value
        End Set
    End Property
    Public Property GroupTypeTable() As DataTable
        Get
            Return dtGrpType
        End Get
        Set(ByVal value As DataTable)
            dtGrpType = value
        End Set
    End Property
    Public Property MainGpHd() As DataTable
        Get
            Return dtMainGpHd
        End Get
        Set(ByVal value As DataTable)
            dtMainGpHd = value
        End Set
    End Property
    Public Property GpHd() As DataTable
        Get
            Return dtGpHd
        End Get
        Set(ByVal value As DataTable)
            dtGpHd = value
        End Set
    End Property
    Public Property ShortName() As String
        Get
            Return strShortName
        End Get
        Set(value As String)
            strShortName = value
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
    Public Property GrpCoId() As Integer
        Get
            Return intGrpCoId
        End Get
        Set(ByVal value As Integer)
            intGrpCoId = value
        End Set
    End Property
#End Region
#Region "Functions"
    ''' <summary>
    ''' Sets DBName and company before the call. Any exception becomes Nothing, so callers must test
    ''' for Nothing before using the DataSet.
    ''' </summary>
    Public Function fnRetrieveAllDetails() As DataSet
        Try
            With clsDataLayer
                .DBName = strdbname
                .LoggedCompanyId = intLoggedCompanyID
                Return .fnRetrieveAllDetails()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends only GroupId, Group and company. DBName is not set here, so the call uses the DBName
    ''' already on the shared data-layer instance from an earlier function.
    ''' </summary>
    Public Function fnRetrieveSelectedGroupDetailLevel1() As DataTable
        Try
            With clsDataLayer
                .Id = intGroupId
                .GroupName = strGroup
                .LoggedCompanyId = intLoggedCompanyID
                Return .fnRetrieveDetailsOfLevelOne()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same inputs as the level-1 retrieval but calls the level-two query. It also relies on a
    ''' DBName set earlier on the shared instance.
    ''' </summary>
    Public Function fnRetrieveSelectedGroupDetailLevel2() As DataTable
        Try
            With clsDataLayer
                .Id = intGroupId
                .GroupName = strGroup
                .LoggedCompanyId = intLoggedCompanyID
                Return .fnRetrieveDetailsOfLevelTwo()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Copies every group field, including the flags and income-tax/disallow values, before
    ''' inserting. Remark is sent under both data-layer names, Remarks and Remark. A False return
    ''' means either that the data layer reported failure or that an exception was caught, and the
    ''' two cannot be told apart.
    ''' </summary>
    Public Function fnInsertGroupLevel1() As Boolean
        Try
            With clsDataLayer
                .DBName = strdbname
                .UserId = intUserId
                .Name = strName
                .Remarks = strRemark
                .ShortName = strShortName
                .Type = strType
                .Remark = strRemark
                .OrderNo = intOrderNo
                .GroupName = strGroup
                .IsScheduled = intScheduled
                .IsSnapShot = intSnapShot
                .AskAgingDetails = intAgDtl
                .AskTaxDetails = intTaxDtl
                .AskContactDetails = intContDtl
                .AskAgingDetails = intAgDtl
                .UserId = intUserId
                .Lock_Status = blnLockStatus
                .LoggedCompanyId = intLoggedCompanyID
                .GrpCoId = intGrpCoId
                .IT_Head = strITHead
                .IT_Schedule = strITSchedule
                .Is_Disallow = blnIsDisallow
                .Disallow_Section = strDisallowSection
                Return .fnInsertDataInLevel1()
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Level-2 insert. Unlike level 1, it sends GroupId as GrpId and omits the flags and
    ''' income-tax/disallow fields.
    ''' </summary>
    Public Function fnInsertGroupLevel2() As Boolean
        Try
            With clsDataLayer
                .DBName = strdbname
                .Remarks = strRemark
                .UserId = intUserId
                .Name = strName
                .ShortName = strShortName
                .Type = strType
                .Remark = strRemark
                .OrderNo = intOrderNo
                .GroupName = strGroup
                .GrpId = intGroupId
                .Lock_Status = blnLockStatus
                .UserId = intUserId
                .LoggedCompanyId = intLoggedCompanyID
                .GrpCoId = intGrpCoId
                Return .fnInsertDataInLevel2()
            End With
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' No Try, so a data-layer exception propagates to the caller. The inputs are Id, company,
    ''' OrgName, name and short name, and the data layer's string result is returned unchanged.
    ''' </summary>
    Public Function fnIsDuplicateGroup() As String
        With clsDataLayer
            .DBName = strdbname
            .Id = intId
            .CompanyId = intLoggedCompanyID
            .OrgName = strOrgName
            .Name = strName
            .ShortName = strShortName
            Return .fnIsDuplicateGroup()
        End With
    End Function
    ''' <summary>
    ''' Same inputs as fnIsDuplicateGroup but calls the final-account duplicate check. Exceptions
    ''' also propagate here.
    ''' </summary>
    Public Function fnIsDuplicateFinalAccount() As String
        With clsDataLayer
            .DBName = strdbname
            .Id = intId
            .CompanyId = intLoggedCompanyID
            .OrgName = strOrgName
            .Name = strName
            .ShortName = strShortName
            Return .fnIsDuplicateFinalAccount()
        End With
    End Function
    ''' <summary>
    ''' Sends the group-company value as GrpCompanyId and the company as CompanyId, where the
    ''' level-1 insert uses GrpCoId and LoggedCompanyId. Id selects the record and is assigned
    ''' twice, with the same value each time.
    ''' </summary>
    Public Function fnUpdateGroupMaster() As Boolean
        Try
            With clsDataLayer
                .DBName = strdbname
                .CompanyId = intLoggedCompanyID
                .GrpCompanyId = intGrpCoId
                .Id = intId
                .UserId = intUserId
                .Name = strName
                .ShortName = strShortName
                .Type = strType
                .Remark = strRemark
                .OrderNo = intOrderNo
                .GroupName = strGroup
                .IsScheduled = intScheduled
                .IsSnapShot = intSnapShot
                .AskAgingDetails = intAgDtl
                .AskTaxDetails = intTaxDtl
                .AskContactDetails = intContDtl
                .Lock_Status = blnLockStatus
                .UserId = intUserId
                .OrgName = strOrgName
                .Id = intId
                .IT_Head = strITHead
                .IT_Schedule = strITSchedule
                .Is_Disallow = blnIsDisallow
                .Disallow_Section = strDisallowSection
                Return .fnUpdateGroupMaster()
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends the Group property as the data layer's Group rather than GroupName. It also sends
    ''' GroupId as GrpId. OrgName is read through its property, which returns strOrgName.
    ''' </summary>
    Public Function fnUpdateFinalAccountMaster() As Boolean
        Try
            With clsDataLayer
                .UserId = intUserId
                .GrpId = intGroupId
                .Name = strName
                .ShortName = strShortName
                .Type = strType
                .Remark = strRemark
                .OrderNo = intOrderNo
                .Group = strGroup
                .Lock_Status = blnLockStatus
                .UserId = intUserId
                .OrgName = OrgName
                .Id = intId
                .DBName = strdbname
                .CompanyId = intLoggedCompanyID
                .GrpCompanyId = intGrpCoId
                Return .fnUpdateFinalAccountMaster()
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Assigns the function's return variable first, then copies the data layer's ErrorMessage,
    ''' then returns. This lets a caller read ErrorMessage after a True or False result. If an
    ''' exception is thrown, strErrMsg keeps its previous value and False is returned.
    ''' </summary>
    Public Function fnCheckAccountExistForThisGroup() As Boolean
        Try
            With clsDataLayer
                .LoggedCompanyId = intLoggedCompanyID
                .GroupName = strName
                fnCheckAccountExistForThisGroup = .fnCheckAccountExistForThisGroup()
                strErrMsg = .ErrorMessage
                Return fnCheckAccountExistForThisGroup
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets only DBName, OrgName and Id, so company values come from whatever an earlier call left
    ''' on the shared instance. The data layer's ErrorMessage is captured as in the check functions.
    ''' </summary>
    Public Function fnDeleteGroupMaster() As Boolean
        Try
            With clsDataLayer
                .DBName = strdbname
                .OrgName = OrgName
                .Id = intId
                fnDeleteGroupMaster = .fnDeleteGroupMaster()
                strErrMsg = .ErrorMessage
                Return fnDeleteGroupMaster
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sends strName as the data layer's Name (not GroupName) together with the company. The result
    ''' and ErrorMessage are captured in the same order as fnCheckAccountExistForThisGroup.
    ''' </summary>
    Public Function fnCheckGroupExistForThisFinalAccount() As Boolean
        Try
            With clsDataLayer
                .LoggedCompanyId = intLoggedCompanyID
                .Name = strName
                fnCheckGroupExistForThisFinalAccount = .fnCheckGroupExistForThisFinalAccount()
                strErrMsg = .ErrorMessage
                Return fnCheckGroupExistForThisFinalAccount
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets neither DBName nor company, so both come from the shared instance's earlier state. Only
    ''' OrgName and Id are supplied.
    ''' </summary>
    Public Function fnDeleteFinalAccountMaster() As Boolean
        Try
            With clsDataLayer
                .OrgName = OrgName
                .Id = intId
                fnDeleteFinalAccountMaster = .fnDeleteFinalAccountMaster()
                strErrMsg = .ErrorMessage
                Return fnDeleteFinalAccountMaster
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Expects the returned DataSet to hold at least three tables, in this order: group types into
    ''' GroupTypeTable, then FinalAcHdTable, then MainGpHd. A missing table or a Nothing result
    ''' throws, and the empty Catch swallows it. The properties that were assigned before the
    ''' failure keep their new values, and the rest keep their old ones.
    ''' </summary>
    Public Sub prcGetGroupTypes()
        Dim dtTable As New DataTable
        Dim dtsApplicationsGrpType As New DataSet
        Try
            With clsDataLayer
                .CompanyId = LoggedCompanyId
                .DBName = strdbname
                dtsApplicationsGrpType = .fnGetGroupTypes()
                dtGrpType = dtsApplicationsGrpType.Tables(0)
                dtFinalAcHd = dtsApplicationsGrpType.Tables(1)
                dtMainGpHd = dtsApplicationsGrpType.Tables(2)
            End With
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Only DBName is sent. A fresh DataSet is created but immediately replaced by the data layer's
    ''' result, and an exception returns Nothing.
    ''' </summary>
    Public Function fnGetITHeadScheduleData() As DataSet
        Dim dtsApplicationsGrpType As New DataSet
        Try
            With clsDataLayer
                .DBName = strdbname
                dtsApplicationsGrpType = .fnGetITHeadScheduleData()
                Return dtsApplicationsGrpType
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the data layer's table as given. That can be Nothing if the data layer returns
    ''' Nothing, and Nothing is also returned on an exception, so the new DataTable created above is
    ''' never what a caller receives.
    ''' </summary>
    Public Function fnGetReportSourceForGroupTree() As DataTable
        Dim dtTable As New DataTable
        Try
            With clsDataLayer
                .DBName = strdbname
                .LoggedCompanyId = intLoggedCompanyID
                dtTable = .fnGetReportSourceForGroupTree
            End With
        Catch ex As Exception
            Return Nothing
        End Try
        Return dtTable
    End Function
    ''' <summary>
    ''' The data layer's string result is converted to Integer on return, so "12" becomes 12. A
    ''' non-numeric string throws an InvalidCastException, which propagates because there is no Try.
    ''' </summary>
    Public Function fnGetOrderNoforGroupMaster() As Integer
        Dim result As String

        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            result = .fnGetOrderNoforGroupMaster()

        End With
        Return result
    End Function
    ''' <summary>
    ''' Same conversion and propagation as fnGetOrderNoforGroupMaster, but for the final-account
    ''' order number.
    ''' </summary>
    Public Function fnGetOrderNoforFAMaster() As Integer
        Dim result As String
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            result = .fnGetOrderNoforFAMaster()
        End With
        Return result
    End Function
    ''' <summary>
    ''' Sends only DBName and the two criteria strings, with no company. The data layer's Boolean is
    ''' returned directly and exceptions propagate.
    ''' </summary>
    Public Function fnUpDateIsExpand() As Boolean
        Dim result As Boolean
        With clsDataLayer
            .DBName = strdbname
            .Criteria = strCriteria
            .Criteria1 = strCriteria1
            result = .fnUpDateIsExpand()
        End With
        Return result
    End Function
    ''' <summary>
    ''' Returns the data layer's DataSet directly, with only DBName set. The local table and DataSet
    ''' are never used in the return, and exceptions propagate.
    ''' </summary>
    Public Function fngetBstHead() As DataSet
        Dim dtTable As New DataTable
        Dim ds As New DataSet
        With clsDataLayer
            .DBName = strdbname
            Return .fngetBstHead()
        End With

    End Function
    ''' <summary>
    ''' Sets no properties, so the call depends entirely on state already on the shared instance.
    ''' Exceptions become False.
    ''' </summary>
    Public Function fnAgingValue() As Boolean
        Try
            Return clsDataLayer.fnAgingValue()
        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Creates the shared data-layer instance, so every function has an object to configure.
    ''' </summary>
    Public Sub New()
        clsDataLayer = New clsDataLayer
    End Sub
#End Region
End Class
