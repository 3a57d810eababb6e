''' <summary>
''' Holds report parameters (company, period, dates, criteria, item, job, godown and form types,
''' flags) as properties and hands them to one data-layer object, whose report methods return the
''' rows. Callers set the properties first and then call one fnGet... method, which copies only the
''' fields that report needs onto clsDL and returns its DataTable or DataSet. This class never
''' resets clsDL, so a value assigned for one report stays assigned there unless a later method
''' assigns that property again. The report methods wrapped in Try return Nothing on any exception,
''' so callers must test for Nothing, not for an empty table.
''' </summary>
Public Class clsBLRegisters
    ''' <summary>
    ''' Data-layer instance that every method except fnGetFields configures and calls. The
    ''' constructor replaces it with a fresh instance.
    ''' </summary>
    Private clsDL As New SolleTix.Galnelin.DataLayer.clsDataLayer
    ''' <summary>
    ''' Connection or database name passed to the data layer as DBName by the methods here.
    ''' fnGetFields does not pass it.
    ''' </summary>
    Private strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Private strSumType As String
    Public Property SumType() As String
        Get
            Return strSumType
        End Get
        Set(ByVal Value As String)
            strSumType = Value
        End Set
    End Property
    Private strItemName As String
    Public Property ItemName() As String
        Get
            Return strItemName
        End Get
        Set(ByVal Value As String)
            strItemName = Value
        End Set
    End Property
    Private strGodown As String
    Public Property Godown() As String
        Get
            Return strGodown
        End Get
        Set(ByVal Value As String)
            strGodown = Value
        End Set
    End Property
    Private strRollNo As String
    Public Property RollNo() As String
        Get
            Return strRollNo
        End Get
        Set(ByVal Value As String)
            strRollNo = Value
        End Set
    End Property

    Private strCriHaving As String
    Public Property CriHaving() As String
        Get
            Return strCriHaving
        End Get
        Set(ByVal Value As String)
            strCriHaving = Value
        End Set
    End Property
    Private strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property

    Private strstktype As String
    Public Property Stktype() As String
        Get
            Return strstktype
        End Get
        Set(ByVal Value As String)
            strstktype = Value
        End Set
    End Property

    Private strJobType As String
    Public Property JobType() As String
        Get
            Return strJobType
        End Get
        Set(ByVal Value As String)
            strJobType = Value
        End Set
    End Property

    ''' <summary>
    ''' Date fields default to Date.MinValue (01/01/0001) and are sent unchecked, so a caller that
    ''' skips StartDate or EndDate queries from year 1. fnGetReportSourceForStkAsOnDate sends
    ''' StartDate as the as-on date.
    ''' </summary>
    Private dtEndDate, dtStartDate As Date
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled from table 0 of the data set loaded by fnGetAllDatasources. MachineTable and
    ''' BuilderTable come from tables 1 and 2 of the same set.
    ''' </summary>
    Private dtJobType As DataTable
    Public Property JobTypeTable() As DataTable
        Get
            Return dtJobType
        End Get
        Set(ByVal Value As DataTable)
            dtJobType = Value
        End Set
    End Property
    Private dtUser As DataTable
    Public Property UserDataTable() As DataTable
        Get
            Return dtUser
        End Get
        Set(ByVal Value As DataTable)
            dtUser = Value
        End Set
    End Property
    Private dtMachine As DataTable
    Public Property MachineTable() As DataTable
        Get
            Return dtMachine
        End Get
        Set(ByVal Value As DataTable)
            dtMachine = Value
        End Set
    End Property
    Private dtItem As DataTable
    Public Property ItemTable() As DataTable
        Get
            Return dtItem
        End Get
        Set(ByVal Value As DataTable)
            dtItem = Value
        End Set
    End Property
    Private dtCBuilder As DataTable
    Public Property BuilderTable() As DataTable
        Get
            Return dtCBuilder
        End Get
        Set(ByVal Value As DataTable)
            dtCBuilder = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the data layer as LoggedCompanyId, and PeriodId as LoggedPeriodId. Both stay 0
    ''' unless the caller sets them first.
    ''' </summary>
    Private intCompanyID As Integer
    Public Property CompanyId() As Integer
        Get
            Return intCompanyID
        End Get
        Set(ByVal Value As Integer)
            intCompanyID = Value
        End Set
    End Property
    Private intPeriodId As Integer
    Public Property PeriodId() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal Value As Integer)
            intPeriodId = Value
        End Set
    End Property

    Private strItemType As String
    Public Property Itemtype() As String
        Get
            Return strItemType
        End Get
        Set(ByVal Value As String)
            strItemType = Value
        End Set
    End Property
    Private intDocID As Integer
    Public Property DocID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property
    Private strView As String
    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal Value As String)
            strView = Value
        End Set
    End Property
    ''' <summary>
    ''' Bracketed because Type is a Visual Basic keyword. fnGetReportSourceForJWReport sends this
    ''' value as the data layer's ReportType, not the ReportType property below.
    ''' </summary>
    Private strType As String
    Public Property [Type]() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property
    Private blnBalStatement As Boolean
    Public Property BalStatement() As Boolean
        Get
            Return blnBalStatement
        End Get
        Set(ByVal Value As Boolean)
            blnBalStatement = Value
        End Set
    End Property
    Private chrStock As Char
    Public Property Stock() As Char
        Get
            Return chrStock
        End Get
        Set(ByVal Value As Char)
            chrStock = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as IsGroupCompany by most report methods. The roll-godown, stock statement and stock
    ''' register (godown) methods do not send it.
    ''' </summary>
    Private blnGroupCompany As Boolean = False

    Public Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCompany
        End Get
        Set(ByVal value As Boolean)
            blnGroupCompany = value
        End Set
    End Property

    ''' <summary>
    ''' Sent only by fnGetReportSourceForStkRegister, fnGetReportSourceForStkRegisterFG and
    ''' fnGetReportSourceForRollGodownRegister.
    ''' </summary>
    Private strFormType As String
    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal Value As String)
            strFormType = Value
        End Set
    End Property

    Private blnCombinReg As Boolean
    Public Property CombineReg() As Boolean
        Get
            Return blnCombinReg
        End Get
        Set(ByVal Value As Boolean)
            blnCombinReg = Value
        End Set
    End Property

    Private blnOP As Boolean
    Public Property OP() As Boolean
        Get
            Return blnOP
        End Get
        Set(ByVal Value As Boolean)
            blnOP = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent only by fnGetReportSourceForStockStatement. The JW report uses the Type property
    ''' instead.
    ''' </summary>
    Private strReportType As String
    Public Property ReportType() As String
        Get
            Return strReportType
        End Get
        Set(ByVal Value As String)
            strReportType = Value
        End Set
    End Property

    Private blnIsPpReq As Boolean
    Public Property IsPpReq() As Boolean
        Get
            Return blnIsPpReq
        End Get
        Set(ByVal Value As Boolean)
            blnIsPpReq = Value
        End Set
    End Property

    Public Sub New()
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub

    ''' <summary>
    ''' Assigns View and DBName, then splits the returned set by position: table 0 is job types,
    ''' table 1 machines and table 2 builder data. No exception handling. A result with fewer than
    ''' three tables throws IndexOutOfRangeException, and a Nothing result throws
    ''' NullReferenceException, both to the caller.
    ''' </summary>
    Public Sub fnGetAllDatasources()
        Dim d As DataSet
        clsDL.View = strView
        clsDL.DBName = strdbname
        d = clsDL.fnGetAllDataSourcesForRegisters()
        dtJobType = d.Tables(0)
        dtMachine = d.Tables(1)
        dtCBuilder = d.Tables(2)
    End Sub
    ''' <summary>
    ''' Returns the data layer's sales-analysis item source for the current Itemtype. Exceptions are
    ''' not caught here.
    ''' </summary>
    Public Function fnGetDataSourceForItem() As DataSet
        clsDL.ItemType = strItemType
        clsDL.DBName = strdbname
        Return clsDL.fnGetDataSourceForSalesAnalysisItems()
    End Function
    ''' <summary>
    ''' Pattern shared by the report methods below: push the needed properties onto clsDL, call its
    ''' report method and return its table. The exception is discarded and Nothing returned. The
    ''' initial New DataTable is always replaced, either by the data layer's result or by Nothing,
    ''' so it never reaches the caller.
    ''' </summary>
    Public Function fnGetReportSourceForReqRegsiter() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .ItemType = strItemType
                .JobType = strJobType
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForReqRegister()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ' iron floor summary register
    Public Function fnGetReportSourceForIFSumReg() As DataTable
        ' Sends the same parameter set as the requisition register. Only the data-layer method
        ' called differs.
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .ItemType = strItemType
                .JobType = strJobType
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForIFSumReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ' iron floor detail register
    Public Function fnGetReportSourceForIFDetailReg() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .ItemType = strItemType
                .JobType = strJobType
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForIFDetailReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ' below thred summary register
    Public Function fnGetReportSourceForBTGSumReg() As DataTable
        ' Same parameters as the iron floor registers: company, period, dates, item type, job
        ' type, criteria, group flag and database.
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .ItemType = strItemType
                .JobType = strJobType
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForBTGSumReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ' below thred detail register
    Public Function fnGetReportSourceForBTGDetailReg() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .ItemType = strItemType
                .JobType = strJobType
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForBTGDetailReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Sends no ItemType or JobType. Any values clsDL still holds from an earlier call on this
    ''' object are left unchanged.
    ''' </summary>
    Public Function fnGetReportSourceForDispatchDetailReg() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForDispatchDetailReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    Public Function fnGetReportSourceForDispatchSumReg() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForDispatchSumReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Builds its own data-layer object with only View set, so the shared clsDL and DBName play no
    ''' part. Returns table 0 of the result, and any failure propagates to the caller.
    ''' </summary>
    Public Function fnGetFields() As DataTable
        Dim ds As New DataSet
        Dim dlFields As New SolleTix.Galnelin.DataLayer.clsDataLayer
        dlFields.View = strView
        ds = dlFields.fnGetFieldsForCriteriaBuilder()
        Return ds.Tables(0)
    End Function

    Public Function fnGetReportSourceForUsedDetailReg() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForUsedDetailReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Same as the used detail register plus JobType.
    ''' </summary>
    Public Function fnGetReportSourceForUsedSumReg() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForUsedSumReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Identical to fnGetDataSourceForItem: the same data-layer call with the same two inputs.
    ''' </summary>
    Public Function fnGetDataSourceForItemForRepair() As DataSet
        clsDL.ItemType = strItemType
        clsDL.DBName = strdbname
        Return clsDL.fnGetDataSourceForSalesAnalysisItems()
    End Function

    ''' <summary>
    ''' Returns the data layer's item set for the stock register, or Nothing if the call throws.
    ''' </summary>
    Public Function fnGetItemsForStockRegister() As DataSet
        Dim dtData As New DataSet
        Try
            With clsDL
                .ItemType = strItemType
                .DBName = strdbname
                dtData = .fnGetItemsForStockRegister
            End With
        Catch ex As Exception
            dtData = Nothing
        End Try
        Return dtData
    End Function

    ''' <summary>
    ''' Sends Type and JobType but not ItemType. The non-FG variants below also send ItemType.
    ''' </summary>
    Public Function fnGetReportSourceForRepairFG() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Type = strType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForRepairFG()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    Public Function fnGetReportSourceForRepairOtherThanFG() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Type = strType
                .ItemType = strItemType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForRepairOtherThanFG()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    Public Function fnGetReportSourceForRepairOtherThanFGSummary() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Type = strType
                .ItemType = strItemType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForRepairOtherThanFGSummary()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Point-in-time stock: StartDate goes to the data layer's AsOnDate, and EndDate is not sent.
    ''' </summary>
    Public Function fnGetReportSourceForStkAsOnDate() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .AsOnDate = dtStartDate
                .Type = strType
                .ItemType = strItemType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForStkAsOnDate()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Opening stock takes no dates. Only company, period, type, item type, job type, criteria and
    ''' group flag are sent.
    ''' </summary>
    Public Function fnGetReportSourceForStkOpening() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .Type = strType
                .ItemType = strItemType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForStkOpening()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    Public Function fnGetReportSourceForStkPeriodical() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Type = strType
                .ItemType = strItemType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForStkPeriodical()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Same inputs as the periodical stock report plus FormType.
    ''' </summary>
    Public Function fnGetReportSourceForStkRegister() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Type = strType
                .ItemType = strItemType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .FormType = strFormType
                .DBName = strdbname
                dt = .fnGetReportSourceForStkRegister()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    Public Function fnGetReportSourceForStkRegisterFG() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Type = strType
                .ItemType = strItemType
                .Criteria = strCriteria
                .JobType = strJobType
                .IsGroupCompany = blnGroupCompany
                .FormType = strFormType
                .DBName = strdbname
                dt = .fnGetReportSourceForStkRegisterFG()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Sends RollNo and FormType with dates and criteria. Sends no group flag, type or item type.
    ''' </summary>
    Public Function fnGetReportSourceForRollGodownRegister() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .FormType = strFormType
                .RollNo = strRollNo
                .Criteria = strCriteria
                .DBName = strdbname
                dt = .fnGetReportSourceForRollGodownRegister()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Sends strType as the data layer's ReportType, so callers choose the JW report variant
    ''' through the Type property.
    ''' </summary>
    Public Function fnGetReportSourceForJWReport() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .ReportType = strType
                .Criteria = strCriteria
                .IsGroupCompany = blnGroupCompany
                .DBName = strdbname
                dt = .fnGetReportSourceForJWReport()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Sends only StartDate, criteria and ReportType besides company, period and database. EndDate
    ''' and the group flag are not used.
    ''' </summary>
    Public Function fnGetReportSourceForStockStatement() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .Criteria = strCriteria
                .ReportType = strReportType
                .DBName = strdbname
                dt = .fnGetReportSourceForStockStatementReg()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Filters by Godown in addition to dates and criteria.
    ''' </summary>
    Public Function fnGetReportSourceForStockRegister() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Godown = strGodown
                .Criteria = strCriteria
                .DBName = strdbname
                dt = .fnGetReportSourceForStockRegister()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Adds Type and ItemName to the godown stock register inputs.
    ''' </summary>
    Public Function fnGetReportSourceForStockRegisterSalePurRate() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Godown = strGodown
                .Type = strType
                .ItemName = strItemName
                .Criteria = strCriteria
                .DBName = strdbname
                dt = .fnGetReportSourceForStockRegisterSalePurRate()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    Public Function fnGetReportSourceForPeriodicalStockRegister() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Godown = strGodown
                .Criteria = strCriteria
                .DBName = strdbname
                dt = .fnGetReportSourceForPeriodicalStockRegister()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' blnIsOP and intSubGroupwise go straight to the data layer as arguments. Only StartDate is
    ''' sent, not EndDate.
    ''' </summary>
    Public Function fnGetReportSourceForStkStatement(ByVal blnIsOP As Boolean, ByVal intSubGroupwise As Integer) As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .StartDate = dtStartDate
                .Criteria = strCriteria
                .DBName = strdbname
                dt = .fnGetReportSourceForStkStatement(blnIsOP, intSubGroupwise)
            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Sets only DBName and returns the data layer's table directly. Exceptions are not caught
    ''' here.
    ''' </summary>
    Public Function fnGetItemPerson() As DataTable
        clsDL.DBName = strdbname
        Return clsDL.fnGetItemPerson
    End Function
End Class
