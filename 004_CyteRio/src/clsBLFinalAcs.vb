Imports SolleTix.Galnelin.DataLayer


''' <summary>
''' Holds report settings and copies them onto one data layer object before each call. A method
''' sends only the settings its report uses. Values sent by an earlier call are not cleared here, so
''' they stay on the data layer for later calls that do not set them.
''' </summary>
Public Class clsBLFinalAcs
    ''' <summary>
    ''' Every method on this instance writes its settings into this one object. Two reports run at
    ''' once on the same instance would overwrite each other's settings.
    ''' </summary>
    Dim clsDL As New clsDataLayer

    ''' <summary>
    ''' The date, id and name settings below stay at their defaults until their properties are set.
    ''' Dates default to Date.MinValue, integers to 0, Booleans to False and strings to Nothing, and
    ''' a method sends that default to the data layer if the caller skipped the property.
    ''' </summary>
    Private dtEndDate As Date
    Private intcoid As Integer
    Private strShortName As String
    ''' <summary>
    ''' Read by fnGetDataSourceForAcwithGroupNew and fnChkPrevYrDb, which are the only methods that
    ''' send NewDbName.
    ''' </summary>
    Private strNewDbName As String

    ''' <summary>
    ''' Sent as LastYr only by the statement methods: StatAffairs, IncomeExpenditure, StatCapital
    ''' and StatCapitalDTL.
    ''' </summary>
    Private blnLastYr As Boolean
    ''' <summary>
    ''' Sent as IsSched by the methods that work from StartDate to AsOnDate, including the balance
    ''' sheet, statement and profit and loss methods.
    ''' </summary>
    Private blnIsSchedule As Boolean
    Private dtStartDate As Date
    Private intCompanyID As Integer
    Private STRTYPE As String
    Private intPeriodId As Integer
    ''' <summary>
    ''' Serves two roles. Report methods send it as the closing date of their range, and fnSaveTrfJV
    ''' sends it as the transaction date of the journal it saves.
    ''' </summary>
    Private dtAsOnDate As Date
    Private blnIgnoreOpBal As Boolean
    ''' <summary>
    ''' A text memo setting, separate from the Boolean blnMemo below. The trial balance and PnlCC
    ''' methods send this one. The ledger method sends a fixed "E" in its place.
    ''' </summary>
    Private strMemo As String
    ''' <summary>
    ''' Reports cover a single company unless IsGroupCompany is set to True.
    ''' </summary>
    Private blnGroupCompany As Boolean = False
    Private blnShowDollarAmt As Boolean
    Private blnPrintReport As Boolean 'for audit report
    Private strMainCC As String 'Main Costcentre
    Private strDBName As String
    Private blnMemo As Boolean
    Private dtCBuilder As DataTable
    Private dtCC As DataTable
    Private dtLedger As DataTable
    ''' <summary>
    ''' Sent as Criteria only by the two trial balance methods, the ledger method and the income and
    ''' expenditure method. Other reports keep whatever criteria an earlier call left on the data
    ''' layer.
    ''' </summary>
    Private strCriteria As String
    ''' <summary>
    ''' Read only by fnGetDataSourceForAcwithGroupNew, together with NewDbName.
    ''' </summary>
    Private intSourceComId As Integer
    ''' <summary>
    ''' Sent as Ac_Name by the ledger report, the ledger grid and opening balance methods, and
    ''' fnSaveTrfJV, so AccountName selects the account for all of them.
    ''' </summary>
    Private strAcName As String
    Private strGPName As String
    Private strMgName As String
    Private strFAName As String
    ''' <summary>
    ''' Sent as TransNo only by fnGetItemTypeForSale.
    ''' </summary>
    Private strTransNo As String
    ''' <summary>
    ''' Sent only by fnGetDataSourceForStatAffairs.
    ''' </summary>
    Private blnShowWorkingCap As Boolean
    Private strFromComName As String
    Private strToComName As String
    ''' <summary>
    ''' Declared as String despite its prefix. UserId reads and writes it as text, and fnSaveTrfJV
    ''' passes it to the data layer unchanged.
    ''' </summary>
    Private intUserId As String
    ''' <summary>
    ''' Sent as Doc_ID only by fnSaveTrfJV.
    ''' </summary>
    Private IntDocID As Integer
    Private intToCompanyID As Integer
    Private dtPlus As DataTable
    Private dtMinus As DataTable
    Private strToAcName As String
    ''' <summary>
    ''' This and strToNarration are filled by prcFormNarrations from the two company names.
    ''' fnSaveTrfJV calls prcFormNarrations first.
    ''' </summary>
    Private strFromNarration As String
    Private strToNarration As String
    Private strMainCostCenter As String
    Private strSubCostcenter As String
    ''' <summary>
    ''' This field is public, so callers can set it directly or through CostCenter. Both reach the
    ''' same value sent by fnGetDataSourcePnlCC.
    ''' </summary>
    Public strCostCenter As String
    ''' <summary>
    ''' Stays 0 until GpPercent is set. Only the statement of affairs and the previous-year
    ''' comparison methods send it.
    ''' </summary>
    Private dblGpPercent As Double

#Region "Public Property"
    ''' <summary>
    ''' Sent only by fnGetDataSourceForStatAffairs.
    ''' </summary>
    Public Property ShortName() As String
        Get
            Return strShortName
        End Get
        Set(ByVal value As String)
            strShortName = value
        End Set
    End Property
    ''' <summary>
    ''' Needed by fnChkPrevYrDb and fnGetDataSourceForAcwithGroupNew. Set it together with DBName
    ''' before calling either one.
    ''' </summary>
    Public Property NewDbName() As String
        Get
            Return strNewDbName
        End Get
        Set(ByVal value As String)
            strNewDbName = value
        End Set
    End Property
    ''' <summary>
    ''' Sent by the four statement methods. No other method reads it, so changing it affects only
    ''' those reports.
    ''' </summary>
    Public Property LastYr() As Boolean
        Get
            Return blnLastYr
        End Get
        Set(ByVal value As Boolean)
            blnLastYr = value
        End Set
    End Property
    ''' <summary>
    ''' Sent by the methods that report over StartDate to AsOnDate. The trial balance and ledger
    ''' methods do not send it.
    ''' </summary>
    Public Property IsSched() As Boolean
        Get
            Return blnIsSchedule
        End Get
        Set(ByVal value As Boolean)
            blnIsSchedule = value
        End Set
    End Property
    ''' <summary>
    ''' Read by the periodical trial balance, the ledger report, the relational and IE grid methods
    ''' and the ledger grid methods. The opening balance methods send only StartDate.
    ''' </summary>
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property
    ''' <summary>
    ''' Most reports pair this with AsOnDate. The periodical trial balance, ledger report and ledger
    ''' grid methods pair it with EndDate instead.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
        End Set
    End Property
    ''' <summary>
    ''' Nearly every method sends this as LoggedCompanyId. fngetTPNLCC sends it as the data layer's
    ''' CompanyId instead, and fnGetYears, fngetYrHead, fngetPrvYrDtls, fnChkPrevYrDb and
    ''' fnGetItemTypeForSale do not send it.
    ''' </summary>
    Public Property CompanyId() As Integer
        Get
            Return intCompanyID
        End Get
        Set(ByVal value As Integer)
            intCompanyID = value
        End Set
    End Property
    Public Property TYPE() As String
        Get
            Return STRTYPE
        End Get
        Set(ByVal value As String)
            STRTYPE = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as LoggedPeriodId by most report methods. fnGetDataSourceForAcwithGroupNew,
    ''' fnGetFinalAccount, GetCapitalDtl and the company-only lookups leave the data layer's period
    ''' as it was.
    ''' </summary>
    Public Property PeriodId() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal value As Integer)
            intPeriodId = value
        End Set
    End Property
    ''' <summary>
    ''' The closing date for the as-on reports, and also the posting date for fnSaveTrfJV.
    ''' </summary>
    Public Property AsOnDate() As Date
        Get
            Return dtAsOnDate
        End Get
        Set(ByVal value As Date)
            dtAsOnDate = value
        End Set
    End Property
    ''' <summary>
    ''' Only the as-on trial balance and the ledger report send this flag. The periodical trial
    ''' balance and the ledger grid methods do not.
    ''' </summary>
    Public Property IgnoreOpBal() As Boolean
        Get
            Return blnIgnoreOpBal
        End Get
        Set(ByVal value As Boolean)
            blnIgnoreOpBal = value
        End Set
    End Property
    ''' <summary>
    ''' Text memo sent by fnGetReportSourceForTB, fnGetReportSourceForTB_Periodical and
    ''' fnGetDataSourcePnlCC. The ledger report overrides it with "E".
    ''' </summary>
    Public Property Memo() As String
        Get
            Return strMemo
        End Get
        Set(ByVal value As String)
            strMemo = value
        End Set
    End Property
    ''' <summary>
    ''' Sent by the two trial balance methods and the ledger report. Other methods leave the data
    ''' layer's group flag at whatever was last sent.
    ''' </summary>
    Public Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCompany
        End Get
        Set(ByVal value As Boolean)
            blnGroupCompany = value
        End Set
    End Property
    Public Property ShowDollarAmt() As Boolean
        Get
            Return blnShowDollarAmt
        End Get
        Set(ByVal value As Boolean)
            blnShowDollarAmt = value
        End Set
    End Property
    Public Property PrintReport() As Boolean
        Get
            Return blnPrintReport
        End Get
        Set(ByVal value As Boolean)
            blnPrintReport = value
        End Set
    End Property
    Public Property MainCC() As String
        Get
            Return strMainCC
        End Get
        Set(ByVal value As String)
            strMainCC = value
        End Set
    End Property
    ''' <summary>
    ''' Every method that calls the data layer copies this first, so it must be set before any of
    ''' them runs.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    ''' <summary>
    ''' Boolean memo flag, separate from the text Memo. Sent by StatAffairs, IncomeExpenditure,
    ''' StatCapital and fnGetDataSourcePnlIEBoth.
    ''' </summary>
    Public Property IsMemo() As Boolean
        Get
            Return blnMemo
        End Get
        Set(ByVal value As Boolean)
            blnMemo = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Fills the table behind CBuilderDataTable, which stays Nothing until this runs. If the
    ''' returned data set has no tables, Tables(0) throws.
    ''' </summary>
    Public Sub fnGetAllDatasources()
        ' Only the database and view are set. Company, period and dates are whatever an earlier
        ' call left on the data layer.
        With clsDL
            ' No other method in this class sets View, so this value stays on the data layer after
            ' the call.
            .View = "vwTrialBalance"
            .DBName = strDBName
            Dim ds As DataSet = .fnGetAllDatasourcesFinalAc
            dtCBuilder = ds.Tables(0)
        End With
    End Sub
    ''' <summary>
    ''' The trial balance works to a single as-on date rather than a start and end date. Type and
    ''' PrintReport are sent only by this method.
    ''' </summary>
    Public Function fnGetReportSourceForTB() As DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .AsOnDate = dtAsOnDate

            .Type = STRTYPE
            .IgnoreOpBal = blnIgnoreOpBal
            .Memo = strMemo
            .IsGroupCompany = blnGroupCompany
            .Criteria = strCriteria
            .PrintReport = blnPrintReport
            ' No Try here, so a data layer exception reaches the caller. The Try-wrapped methods
            ' further down return Nothing instead.
            Return .fnGetReportSourceForTB
        End With
    End Function
    ''' <summary>
    ''' Works over the StartDate to EndDate range instead of an as-on date. Type, IgnoreOpBal and
    ''' PrintReport are not sent from here.
    ''' </summary>
    Public Function fnGetReportSourceForTB_Periodical() As DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            ' Like the as-on version, this returns the data layer's DataSet directly and lets
            ' exceptions propagate.
            Return .fnGetReportSourceForTB_Periodical
        End With
    End Function
    ''' <summary>
    ''' Balance sheet data from StartDate to AsOnDate, with the schedule flag. There is no Try, so
    ''' errors propagate. The empty DataSet made first is always replaced by the data layer's result
    ''' before it is returned.
    ''' </summary>
    Public Function fnGetDataSourceBlsIEBoth() As DataSet
        Dim ds As New DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsSched = blnIsSchedule

            ds = .fnGetDataSourceBlsIEBoth
            Return ds

        End With
    End Function
    ''' <summary>
    ''' The ledger is always requested as a plain, non-summary, account-wise ledger for AccountName.
    ''' </summary>
    Public Function fnGetReportSourceLedger() As DataSet
        With clsDL
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            ' EndDate closes the ledger range, and AsOnDate is not sent. A ledger covers StartDate
            ' to EndDate even when AsOnDate was set for another report.
            .EndDate = dtEndDate
            ' Memo is fixed to "E" here, whatever the Memo property holds.
            .Memo = "E"
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            ' These four lines fix the ledger shape on every call, so no property here can ask for
            ' a summary or individual-summary ledger.
            .AC_IsSummaryLedger = False
            .Is_IndividualSummary = False
            .Ac_Name = strAcName
            .IsFinalACWise = False
            ' Calls the ForNav ledger query. The grid methods further down call different data
            ' layer queries for the same account.
            Return .fnGetReportSourceForLedgerForNav
        End With
    End Function
    ''' <summary>
    ''' Returns Nothing until fnGetAllDatasources has run on this instance.
    ''' </summary>
    Public ReadOnly Property CBuilderDataTable() As DataTable
        Get
            Return dtCBuilder
        End Get
    End Property
    Public ReadOnly Property CCDataTable() As DataTable
        Get
            Return dtCC
        End Get

    End Property
    Public ReadOnly Property LedgerDataTable() As DataTable
        Get
            Return dtLedger
        End Get
    End Property
    ''' <summary>
    ''' Not sent by every report. Check the method's own assignments before relying on a criteria
    ''' value reaching a query.
    ''' </summary>
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
    ''' <summary>
    ''' Read only by fnGetDataSourceForAcwithGroupNew.
    ''' </summary>
    Public Property SourceComId() As Integer
        Get
            Return intSourceComId
        End Get
        Set(ByVal value As Integer)
            intSourceComId = value
        End Set
    End Property
    ''' <summary>
    ''' Needs only company and database. Exceptions propagate, because there is no Try.
    ''' </summary>
    Public Function fnGetPartyHdForOS() As DataSet
        With clsDL
            .LoggedCompanyId = intCompanyID
            .DBName = strDBName
            Return .fnGetPartyHdForOS()
        End With
    End Function

    ''' <summary>
    ''' Any exception from the data layer becomes a Nothing return. Callers must test for Nothing,
    ''' because nothing is rethrown.
    ''' </summary>
    Public Function fnGetDataSourceForAcwithGroup() As DataSet
        ' The empty DataSet is only a starting value. The caller gets either the data layer's
        ' result or Nothing, never this empty set.
        Dim ds As New DataSet
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .DBName = strDBName
                ds = .fnGetDataSourceForAcwithGroup
            End With
        Catch ex As Exception
            ' The exception is dropped without being logged, so the cause of a Nothing result
            ' cannot be recovered here.
            ds = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Same settings and error handling as fnGetDataSourceForAcwithGroup, but a different data
    ''' layer query.
    ''' </summary>
    Public Function fnGetDataSourceForAcwithGroupForAskAging() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .DBName = strDBName
                ds = .fnGetDataSourceForAcwithGroupForAskAging()
            End With
        Catch ex As Exception
            ds = Nothing

        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Sends SourceComId and NewDbName but not the period. A failure returns Nothing rather than
    ''' throwing.
    ''' </summary>
    Public Function fnGetDataSourceForAcwithGroupNew() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                ' SourceComId and NewDbName are sent alongside the logged company, which is the
                ' only difference in settings from fnGetDataSourceForAcwithGroup apart from the
                ' missing period.
                .SourceComId = intSourceComId
                .DBName = strDBName
                .NewDbName = strNewDbName
                ds = .fnGetDataSourceForAcwithGroupNew
            End With
        Catch ex As Exception
            ds = Nothing

        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Needs only the database and company. A failure returns Nothing.
    ''' </summary>
    Public Function fnGetFinalAccount() As DataTable
        ' As with the DataSet methods, this starting table is replaced on success and becomes
        ' Nothing on failure.
        Dim dt As New DataTable
        Try
            With clsDL
                .LoggedCompanyId = intCompanyID
                .DBName = strDBName
                dt = .fnGetFinalAccount()
            End With
        Catch ex As Exception
            dt = Nothing

        End Try
        Return dt
    End Function


#Region "CB Module Property"
    Public Property AccountName() As String
        Get
            Return strAcName
        End Get
        Set(ByVal value As String)
            strAcName = value
        End Set
    End Property
#End Region

#Region "Finall Account Props"
    Public Property Group() As String
        Get
            Return strGPName
        End Get
        Set(ByVal value As String)
            strGPName = value
        End Set
    End Property
    Public Property MainGroupName() As String
        Get
            Return strMgName
        End Get
        Set(ByVal value As String)
            strMgName = value
        End Set
    End Property
    Public Property FinalAccountName() As String
        Get
            Return strFAName
        End Get
        Set(ByVal value As String)
            strFAName = value
        End Set
    End Property
    ''' <summary>
    ''' The transaction number that fnGetItemTypeForSale looks up.
    ''' </summary>
    Public Property TransactionNo() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal value As String)
            strTransNo = value
        End Set
    End Property
    ''' <summary>
    ''' Read only by fnGetDataSourceForStatAffairs.
    ''' </summary>
    Public Property ShowWorkingCap() As Boolean
        Get
            Return blnShowWorkingCap
        End Get
        Set(ByVal value As Boolean)
            blnShowWorkingCap = value
        End Set
    End Property
    ''' <summary>
    ''' This grid and the next four methods all send the same settings: database, company, period
    ''' and EndDate, with no StartDate. Each returns Nothing on failure and differs only in the data
    ''' layer query it calls.
    ''' </summary>
    Public Function fnGetDataSourceForRelationalGridPnl() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                ' Only EndDate bounds these grids, and AsOnDate is not sent. Set EndDate, not
                ' AsOnDate, before calling them.
                .EndDate = dtEndDate
                ds = .fnGetDataSourceForRelationalGridPnl
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds

    End Function

    ''' <summary>
    ''' Same settings and Nothing-on-failure handling as fnGetDataSourceForRelationalGridPnl, with a
    ''' different data layer query.
    ''' </summary>
    Public Function fnGetDataSourceForRelationalGrid() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .EndDate = dtEndDate
                ds = .fnGetDataSourceForRelationalGrid
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds

    End Function

    ''' <summary>
    ''' First of three IE trial balance methods. They share settings with the relational grids and
    ''' differ only in the query called.
    ''' </summary>
    Public Function fnGetDataSourceForIEMainGroupTBal() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .EndDate = dtEndDate
                ds = .fnGetDataSourceForIEMainGroupTBal
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Same settings as fnGetDataSourceForIEMainGroupTBal, with a different data layer query.
    ''' </summary>
    Public Function fnGetDataSourceForIEGroupTBal() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .EndDate = dtEndDate
                ds = .fnGetDataSourceForIEGroupTBal
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Same settings as the two IE methods above, with a different data layer query.
    ''' </summary>
    Public Function fnGetDataSourceForIETBal() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .EndDate = dtEndDate
                ds = .fnGetDataSourceForIETBal
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    '***Ledger Db Source***

    Public Function fnGetDataSourceForLedgerGrid() As DataTable
        ' This local table has the same name as the class field, so the result goes back only to
        ' the caller and LedgerDataTable is not changed.
        Dim dtLedger As New DataTable
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                ' AccountName picks the account, and StartDate to EndDate bounds the rows.
                .Ac_Name = strAcName
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                dtLedger = .fnGetDataSourceForLedgerGrid
            End With
        Catch ex As Exception
            dtLedger = Nothing
        End Try
        Return dtLedger
    End Function
    ''' <summary>
    ''' Same settings as fnGetDataSourceForLedgerGrid, including the local table, but calls the Both
    ''' variant of the ledger grid query.
    ''' </summary>
    Public Function fnGetDataSourceForLedgerGridBoth() As DataTable
        Dim dtLedger As New DataTable
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .Ac_Name = strAcName
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                dtLedger = .fnGetDataSourceForLedgerGridBoth
            End With
        Catch ex As Exception
            dtLedger = Nothing
        End Try
        Return dtLedger
    End Function


    ''' <summary>
    ''' An opening balance needs only the start of the range, so EndDate is not sent and the data
    ''' layer keeps its earlier value.
    ''' </summary>
    Public Function fnGetOpBalForLedgerGrid() As DataTable
        Dim dtLedger As New DataTable
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .Ac_Name = strAcName
                ' The balance is taken as at StartDate for the account in AccountName. Failure
                ' returns Nothing.
                .StartDate = dtStartDate
                dtLedger = .fnGetOpBalForLedgerGrid
            End With
        Catch ex As Exception
            dtLedger = Nothing
        End Try
        Return dtLedger
    End Function

    ''' <summary>
    ''' Same settings as fnGetOpBalForLedgerGrid, calling the Both variant of the opening balance
    ''' query.
    ''' </summary>
    Public Function fnGetOpBalForLedgerGridBoth() As DataTable
        Dim dtLedger As New DataTable
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .Ac_Name = strAcName
                .StartDate = dtStartDate
                dtLedger = .fnGetOpBalForLedgerGridBoth
            End With
        Catch ex As Exception
            dtLedger = Nothing
        End Try
        Return dtLedger
    End Function

    ''' <summary>
    ''' Lists companies for the logged company. There is no Try, so errors propagate, unlike the
    ''' grid methods above.
    ''' </summary>
    Public Function fnGetCompaniesInGroup() As DataTable
        Dim dt As New DataTable
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            dt = .fnGetCompaniesInGroup
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Looks up a sale's item type by TransactionNo alone. Company and period are not sent, and
    ''' data layer exceptions reach the caller.
    ''' </summary>
    Public Function fnGetItemTypeForSale() As String
        Dim strSaleType As String = ""
        With clsDL
            .DBName = strDBName
            .TransNo = strTransNo
            strSaleType = .fnGetItemTypeForSale
        End With
        Return strSaleType
    End Function


#End Region

#Region "Cost Centre Query"


#Region "Cost Centre  combo bind"
    ''' <summary>
    ''' Sends only the database and period. The company is whatever an earlier call left on the data
    ''' layer.
    ''' </summary>
    Public Function fnGetYears() As DataTable
        With clsDL
            .DBName = strDBName
            .LoggedPeriodId = intPeriodId
            Return .fnGetYears
        End With
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Needs only the database and company. A failure returns Nothing instead of an exception.
    ''' </summary>
    Public Function GetCapitalDtl() As DataTable
        Dim dt As New DataTable
        Try
            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                dt = .GetCapitalDtl()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Statement of affairs also sends ShortName, ShowWorkingCap and GpPercent. GpPercent is 0
    ''' unless it has been set.
    ''' </summary>
    Public Function fnGetDataSourceForStatAffairs() As DataSet
        ' Sends the most settings of any report here, and the only one that sends ShortName and
        ' ShowWorkingCap.
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsSched = blnIsSchedule
            .LastYr = blnLastYr
            .ShortName = strShortName
            .ShowWorkingCap = blnShowWorkingCap
            .GpPercent = dblGpPercent
            ' The Boolean memo flag is sent. The text Memo is not, so any earlier text memo stays
            ' on the data layer.
            .IsMemo = blnMemo

            Return .fnGetDataSourceForStatAffairs
        End With

    End Function

    ''' <summary>
    ''' Unlike the statement reports, income and expenditure also sends Criteria.
    ''' </summary>
    Public Function fnGetDataSourceForIncomeExpenditure() As DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsSched = blnIsSchedule
            .LastYr = blnLastYr
            ' Criteria is sent alongside the period range and the memo flag.
            .Criteria = strCriteria
            .IsMemo = blnMemo

            Return .fnGetDataSourceForIncomeExpenditure
        End With

    End Function


    ''' <summary>
    ''' Sends only the database, so the data layer runs with whatever company and period an earlier
    ''' call left.
    ''' </summary>
    Public Function fngetYrHead() As DataTable
        With clsDL
            .DBName = strDBName
            Return .fngetYrHead
        End With

    End Function

    ''' <summary>
    ''' Sends IsMemo, which the detail version below does not.
    ''' </summary>
    Public Function fnGetDataSourceForStatCapital() As DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsSched = blnIsSchedule
            ' LastYr is sent so the report can include the previous year when it is True.
            .LastYr = blnLastYr

            .IsMemo = blnMemo
            Return .fnGetDataSourceForStatCapital
        End With
    End Function
    ''' <summary>
    ''' IsMemo is not sent here, so the data layer keeps whatever memo flag an earlier call left.
    ''' </summary>
    Public Function fnGetDataSourceForStatCapitalDTL() As DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsSched = blnIsSchedule
            .LastYr = blnLastYr
            ' Returns the DTL query's DataSet directly. Errors propagate.
            Return .fnGetDataSourceForStatCapitalDtl
        End With
    End Function

    ''' <summary>
    ''' Both the current database name and NewDbName must be set before this call.
    ''' </summary>
    Public Function fnChkPrevYrDb() As String
        With clsDL
            .DBName = strDBName
            .NewDbName = strNewDbName
            ' Returns the data layer's string result unchanged. Exceptions propagate.
            Return .fnChkPrevYrDb()
        End With


    End Function

    ''' <summary>
    ''' Sends only DBName. NewDbName is not refreshed, so the data layer still holds the value from
    ''' the last fnChkPrevYrDb or AcwithGroupNew call.
    ''' </summary>
    Public Function fngetPrvYrDtls() As DataTable
        With clsDL
            .DBName = strDBName
            Return .fngetPrvYrDtls
        End With
    End Function
#Region "Property"
    Public Property FromComName() As String
        Get
            Return strFromComName
        End Get
        Set(ByVal value As String)
            strFromComName = value
        End Set
    End Property
    ''' <summary>
    ''' Read by prcFormNarrations to build the "from" side narration.
    ''' </summary>
    Public Property ToComName() As String
        Get
            Return strToComName
        End Get
        Set(ByVal value As String)
            strToComName = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as UserId by fnSaveTrfJV.
    ''' </summary>
    Public Property UserId() As String
        Get
            Return intUserId
        End Get
        Set(ByVal value As String)
            intUserId = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as Doc_ID by fnSaveTrfJV.
    ''' </summary>
    Public Property DocId() As Integer
        Get
            Return IntDocID
        End Get
        Set(ByVal value As Integer)
            IntDocID = value
        End Set
    End Property
    Public Property ToCompanyID() As Integer
        Get
            Return intToCompanyID
        End Get
        Set(ByVal value As Integer)
            intToCompanyID = value
        End Set
    End Property

    Public Property PositiveDatatable() As DataTable
        Get
            Return dtPlus
        End Get
        Set(ByVal value As DataTable)
            dtPlus = value
        End Set
    End Property
    Public Property NegativeDatatable() As DataTable
        Get
            Return dtMinus
        End Get
        Set(ByVal value As DataTable)
            dtMinus = value
        End Set
    End Property
    Public Property ToAccount() As String
        Get
            Return strToAcName
        End Get
        Set(ByVal value As String)
            strToAcName = value
        End Set
    End Property
#End Region
#Region "Transfer Stock Module"
    ''' <summary>
    ''' Loads the transfer journal data with only the database and company set. Failure returns
    ''' Nothing.
    ''' </summary>
    Public Function fnGetDataSourcesForTrfJV() As DataSet
        Dim ds As New DataSet
        Try

            With clsDL
                .DBName = strDBName
                .LoggedCompanyId = intCompanyID
                ds = .fnGetDataSourcesForTrfJV
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' A False result can come from the data layer itself or from a caught exception. Callers
    ''' cannot tell the two apart.
    ''' </summary>
    Public Function fnSaveTrfJV() As Boolean
        Try
            ' Runs first, so the narration fields match the current FromComName and ToComName
            ' before the save.
            prcFormNarrations()
            With clsDL
                .DBName = strDBName
                ' AsOnDate becomes the journal date. Set it to the posting date, not to a report's
                ' closing date.
                .TransactionDate = dtAsOnDate
                .Doc_ID = IntDocID
                .UserId = intUserId
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId

                ' AccountName chooses the account the transfer is posted against.
                .Ac_Name = strAcName
                Return .fnSaveTrfJV
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The two narrations cross-name the companies. The "from" side names the receiving company,
    ''' and the "to" side names the sending one. For example, FromComName "A" and ToComName "B" give
    ''' "Being amount is transferred to B" and "Being amount is transferred from A". A name left as
    ''' Nothing joins as an empty string.
    ''' </summary>
    Public Sub prcFormNarrations()
        ' The + joins are string concatenation because both operands are String. A Nothing name
        ' adds nothing, as the summary notes.
        strFromNarration = "Being amount is transferred to " + strToComName
        strToNarration = "Being amount is transferred from " + strFromComName
    End Sub
#End Region
#Region "Consolidated Stock Building"
    Public Property MainCostCenter() As String
        Get
            Return strMainCostCenter
        End Get
        Set(ByVal value As String)
            strMainCostCenter = value
        End Set
    End Property
    Public Property SubCostCenter() As String
        Get
            Return strSubCostcenter
        End Get
        Set(ByVal value As String)
            strSubCostcenter = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this also changes the public strCostCenter field, which fnGetDataSourcePnlCC sends.
    ''' </summary>
    Public Property CostCenter() As String
        Get
            Return strCostCenter
        End Get
        Set(ByVal value As String)
            strCostCenter = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Sets CompanyId rather than LoggedCompanyId, which every other method here uses. The two are
    ''' separate data layer properties.
    ''' </summary>
    Public Function fngetTPNLCC() As DataSet
        With clsDL
            .DBName = strDBName
            .CompanyId = intCompanyID
            ' Period and dates are not sent. The data layer keeps those from an earlier call.
            Return .fngetTPNLCC
        End With


    End Function

    ''' <summary>
    ''' Profit and loss for one cost centre. The cost centre comes from CostCenter and the date
    ''' range from StartDate and AsOnDate.
    ''' </summary>
    Public Function fnGetDataSourcePnlCC() As DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsSched = blnIsSchedule
            ' The text Memo is sent here, not the Boolean IsMemo that the statement reports use.
            .Memo = strMemo
            .CostCenter = strCostCenter

            Return .fnGetDataSourcePnlCC
        End With
    End Function

    ''' <summary>
    ''' Read by fnGetDataSourceForStatAffairs and fnGetDataSourcePnlIEBoth. Stays 0 until set.
    ''' </summary>
    Public Property GpPercent() As Double
        Get
            Return dblGpPercent
        End Get
        Set(ByVal value As Double)
            dblGpPercent = value
        End Set
    End Property
#Region "Comparison with Prev Year"


    ''' <summary>
    ''' The previous-year comparison goes to fnGetDataSourcePnlIEBothforMBP. It sends GpPercent and
    ''' IsMemo but not Memo.
    ''' </summary>
    Public Function fnGetDataSourcePnlIEBoth() As DataSet
        With clsDL
            .DBName = strDBName
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .StartDate = dtStartDate
            .AsOnDate = dtAsOnDate
            .IsSched = blnIsSchedule
            ' GpPercent goes with the period range and the Boolean memo flag.
            .GpPercent = dblGpPercent
            .IsMemo = blnMemo

            ' The method name and the data layer query differ. The data layer's DataSet is
            ' returned directly, and errors propagate.
            Return .fnGetDataSourcePnlIEBothforMBP
        End With
    End Function

#End Region

End Class
