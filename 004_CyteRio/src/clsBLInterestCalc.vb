' Collects the settings for interest calculation reports and interest transactions, and passes
' them to one data layer created in the constructor. Two loader subs fill the read-only table
' properties from multi-table data sets, so those properties stay Nothing until fnGetFaBstHd or
' fnGetAllDatasources has run. The report, account-list and save functions copy this object's
' settings onto the shared data layer right before the call and return its result. A function does
' not assign every setting, and the ones it skips are left as an earlier call set them on the data
' layer, so the order of calls affects what each request receives.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLInterestCalc

    ''' <summary>
    ''' Created once per object and reused by every member, which is why values copied in one call
    ''' are still assigned when later calls run.
    ''' </summary>
    Private clsDL As clsDataLayer
    Private strIntTDSAc As String
    Private dtIntACforTDS As DataTable
    Private dtpIntdate As Date
    Private dtInterestAC As DataTable
    Private strInterestAc As String

    ''' <summary>
    ''' These four tables are filled only by fnGetAllDatasources, from tables 0 to 3 of its data set
    ''' in that order, and stay Nothing until it runs.
    ''' </summary>
    Private dtLedger As DataTable
    Private dtCC As DataTable
    Private dtCBuilder As DataTable
    Private dtOBuilder As DataTable
    Private intComID As Integer
    Private intPeriodID As Integer
    Private dtEndDate As Date
    Private dtStartDate As Date
    Private strCriteria As String
    Private strMemo As String
    Private blnIgnoreOpBal As Boolean
    ''' <summary>
    ''' Filled only by fnGetFaBstHd, from the first and second tables of its data set.
    ''' </summary>
    Private dtFaHead As DataTable
    Private dtBstHead As DataTable
    Private strdbname As String

    Private intDivideBy As Integer
    Private intGroupName As String
    Private dblInterest As Double
    ''' <summary>
    ''' These three percentages are Integer fields, so only whole-number rates can be held.
    ''' </summary>
    Private intSurcharPer As Integer
    Private intCessPer As Integer
    Private intTDSPer As Integer
    Private strACHead As String
    Private intCalType As Integer
    Private strUserID As String


    Public Property IntTDSAC() As String
        Get
            Return strIntTDSAc
        End Get
        Set(ByVal value As String)
            strIntTDSAc = value
        End Set
    End Property
    Public Property InterestAcDtforTDS() As DataTable
        Get
            Return dtIntACforTDS
        End Get
        Set(ByVal value As DataTable)
            dtIntACforTDS = value
        End Set
    End Property
    Public Property InterestDate() As Date
        Get
            Return dtpIntdate
        End Get
        Set(ByVal value As Date)
            dtpIntdate = value
        End Set
    End Property
    Public Property InterestAcDt() As DataTable
        Get
            Return dtInterestAC
        End Get
        Set(ByVal value As DataTable)
            dtInterestAC = value
        End Set
    End Property
    Public Property InterestAC() As String
        Get
            Return strInterestAc
        End Get
        Set(ByVal value As String)
            strInterestAc = value
        End Set

    End Property
    
    Public ReadOnly Property LedgerDataTable() As DataTable
        Get
            Return dtLedger
        End Get

    End Property
    Public ReadOnly Property CCDataTable() As DataTable
        Get
            Return dtCC
        End Get
    End Property
    Public ReadOnly Property CBuilderDataTable() As DataTable
        Get
            Return dtCBuilder
        End Get
    End Property
    Public ReadOnly Property OBuilderDataTable() As DataTable
        Get
            Return dtOBuilder
        End Get
    End Property
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal value As Integer)
            intComID = value
        End Set
    End Property
    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal value As Integer)
            intPeriodID = value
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
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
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
    Public Property Memo() As String
        Get
            Return strMemo
        End Get
        Set(ByVal value As String)
            strMemo = value
        End Set
    End Property
    Public Property IgnoreOpBal() As Boolean
        Get
            Return blnIgnoreOpBal
        End Get
        Set(ByVal value As Boolean)
            blnIgnoreOpBal = value
        End Set
    End Property
    Public ReadOnly Property FaHeadDataTable() As DataTable
        Get
            Return dtFaHead
        End Get
    End Property
    Public ReadOnly Property BstHeadDataTable() As DataTable
        Get
            Return dtBstHead
        End Get
    End Property

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    Public Property DivideBy() As Integer
        Get
            Return intDivideBy
        End Get
        Set(ByVal value As Integer)
            intDivideBy = value
        End Set
    End Property

    Public Property GroupName() As String
        Get
            Return intGroupName
        End Get
        Set(ByVal value As String)
            intGroupName = value
        End Set
    End Property

    Public Property Interest() As Double
        Get
            Return dblInterest
        End Get
        Set(ByVal value As Double)
            dblInterest = value
        End Set
    End Property

    Public Property SurcharPer() As Integer
        Get
            Return intSurcharPer
        End Get
        Set(ByVal value As Integer)
            intSurcharPer = value
        End Set
    End Property

    Public Property CessPer() As Integer
        Get
            Return intCessPer
        End Get
        Set(ByVal value As Integer)
            intCessPer = value
        End Set
    End Property

    Public Property TDSPer() As Integer
        Get
            Return intTDSPer
        End Get
        Set(ByVal value As Integer)
            intTDSPer = value
        End Set
    End Property

    Public Property ACHead() As String
        Get
            Return strACHead
        End Get
        Set(ByVal value As String)
            strACHead = value
        End Set
    End Property

    Public Property CalType() As Integer
        Get
            Return intCalType
        End Get
        Set(ByVal value As Integer)
            intCalType = value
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


    ''' <summary>
    ''' Calls the data layer without copying DBName or any other setting, so it reads with whatever
    ''' database the shared data layer already holds. If the returned set has only one table,
    ''' FaHeadDataTable is updated and then the second lookup raises an error, leaving
    ''' BstHeadDataTable unchanged.
    ''' </summary>
    Public Sub fnGetFaBstHd()
        Dim ds As DataSet

        ds = clsDL.fnGetFaBstHd()

        dtFaHead = ds.Tables(0)
        dtBstHead = ds.Tables(1)

    End Sub

    ''' <summary>
    ''' Sets View to vwIntCalcSumm before loading, and that view name stays assigned on the shared
    ''' data layer afterwards. The four properties are assigned in order, so a set with fewer than
    ''' four tables updates the earlier ones before the lookup for the missing table raises an
    ''' error.
    ''' </summary>
    Public Sub fnGetAllDatasources()
        Dim ds As DataSet
        With clsDL
            .View = "vwIntCalcSumm"
            ds = .fnGetAllDatasources()
        End With

        dtLedger = ds.Tables(0)
        dtCC = ds.Tables(1)
        dtCBuilder = ds.Tables(2)
        dtOBuilder = ds.Tables(3)

    End Sub
    ''' <summary>
    ''' Copies the full set of summary settings onto the data layer, including IgnoreOpBal and the
    ''' TDS, surcharge and cess percentages, then returns the data layer's report data set.
    ''' </summary>
    Public Function fnGetReportSourceForInterestCalSumm() As DataSet
        With clsDL
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .DivideBy = intDivideBy
            .GroupName = intGroupName
            .Interest = dblInterest
            .TDSPer = intTDSPer
            .SurcharPer = intSurcharPer
            .CessPer = intCessPer
            .CalType = intCalType

            Return .fnGetReportSourceForInterestCalSumm()

        End With
    End Function
    ''' <summary>
    ''' Sends ACHead as the data layer's Ac_Name. IgnoreOpBal, TDSPer, SurcharPer and CessPer are
    ''' not assigned here, so the data layer holds only what an earlier call, such as the summary
    ''' report, gave it.
    ''' </summary>
    Public Function fnGetReportSourceStateInterestCalcLedger() As DataSet
        With clsDL
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .Criteria = strCriteria
            .Ac_Name = strACHead
            .DivideBy = intDivideBy
            .GroupName = intGroupName
            .Interest = dblInterest
            .CalType = intCalType
            Return .fnGetReportSourceStateInterestCalcLedger()
        End With
    End Function
    ''' <summary>
    ''' Any exception from the data layer is caught and turned into a Nothing return, so callers
    ''' must test for Nothing rather than catch errors. On success, the data layer's own set
    ''' replaces the empty one created here.
    ''' </summary>
    Public Function fnGetDataSourceForAcwithGroup() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .LoggedCompanyId = intComID
                .DBName = strdbname
                ds = .fnGetDataSourceForAcwithGroup
            End With
        Catch ex As Exception
            ds = Nothing
        End Try

        Return ds
    End Function
    ''' <summary>
    ''' Follows the same pattern as fnGetDataSourceForAcwithGroup: company and database are copied,
    ''' and any failure yields Nothing instead of an exception.
    ''' </summary>
    Public Function fnGetintAcforIntCalc() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .LoggedCompanyId = intComID
                .DBName = strdbname
                ds = .fnGetInterestAcforIntCalc
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Passes the interest account, both interest tables, the interest date, the TDS account and
    ''' the user, and returns the data layer's success flag. StartDate, EndDate and the report
    ''' settings are not assigned here, so the data layer holds for them only what earlier report
    ''' calls gave it.
    ''' </summary>
    Public Function fnSaveTransforIntCalc() As Boolean
        With clsDL
            .DBName = strdbname
            .LoggedCompanyId = intComID
            .InterestAC = strInterestAc
            .InterestAcDt = dtInterestAC
            .InterestAcDtforTDS = dtIntACforTDS
            .InterestDate = dtpIntdate
            .IntTDSAC = strIntTDSAc
            .UserId = strUserID
            Return .fnSaveTransforIntCalc()
        End With
    End Function
    Public Sub New()
        clsDL = New clsDataLayer
    End Sub
End Class
