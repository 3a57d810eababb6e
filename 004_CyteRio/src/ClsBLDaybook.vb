' Collects report, ledger, cheque and label settings in fields exposed as properties. Each fetch
' or save method copies a subset of those settings onto the one shared clsDLCash data-layer
' object, calls the method of the same name there and returns its result. Callers therefore set
' properties first and call a method second. Every method reuses clsDLCash but assigns only some
' of its settings, so anything a method leaves unassigned is whatever an earlier call put there.
' prcShowReportforLedgerStatement also pivots one grouped ledger result into a per-account table,
' using prcAddColumnDataToTable3 and the class fields dtnew and dtmerge. Cheque and label methods
' turn any exception into Nothing or False.
Imports SolleTix.Galnelin.DataLayer
Imports SolleTix

Public Class ClsBLDaybook

#Region " Cash Book Variables "
    ''' <summary>
    ''' Set or get Report Name (Single or Multiple Report).
    ''' </summary>
    Dim strReportType As String
    ''' <summary>
    ''' Working state for prcShowReportforLedgerStatement: the pivot output, the rows merged so far,
    ''' and the account list to pivot over. dtnew and dtmerge are reset at the start of each call
    ''' and created on first use.
    ''' </summary>
    Dim dtnew, dtmerge, dtaccname As DataTable               'For Summary Report
    ''' <summary>
    ''' Transaction number, sent to the data layer as TransNo only by fnGetTrNofromTrdDtl.
    ''' </summary>
    Dim strTransNo As String
    ''' <summary>
    ''' Sent to the data layer by the ledger methods and by prcShowReportforLedgerStatement; the
    ''' cash book, day book, balance and summary-ledger methods do not send it.
    ''' </summary>
    Dim blnIsFinalACWise As Boolean

    ''' <summary>
    ''' Set or get DocumentID.
    ''' </summary>
    Dim INTDOCID As Integer


    ''' <summary>
    ''' Set or get IS_Memo.
    ''' </summary>
    Dim intMemo As Integer

    ''' <summary>
    ''' Set or get CompanyID.
    ''' </summary>
    Dim intComID As Integer

    ''' <summary>
    ''' Set or get PeriodID.
    ''' </summary>
    Dim intPeriodID As Integer

    ''' <summary>
    ''' Get CriteriaBuilder DataSource.
    ''' </summary>
    Dim dtCBuilder, dtType As DataTable

    ''' <summary>
    ''' Get The Ledger DataSource for CashBook and Bank Book
    ''' </summary>
    Dim dtFaHead, dtMainGroupHead As DataTable

    ''' <summary>
    ''' Get The Ledger DataSource for OtherBuilder
    ''' </summary>
    Dim dtOBuilder As DataTable

    ''' <summary>
    ''' Get the CC Group DataSource
    ''' </summary>
    Dim dtCC As DataTable

    ''' <summary>
    ''' Get the Ledger DataSource for DayBook
    ''' </summary>
    Dim dtLedger As DataTable

    ''' <summary>
    ''' Set or get CriteriaBuilder Value.
    ''' </summary>
    Dim strCriteria As String

    ''' <summary>
    ''' Set or get Default LedgerID.
    ''' </summary>
    Dim intAcID As Integer

    ''' <summary>
    ''' Set or get Default or Selected Ledger.
    ''' </summary>
    Dim strACName As String

    ''' <summary>
    ''' Set or get Ledger Selected date value to Search the reocrd.
    ''' </summary>
    Dim dtEndDate As Date

    ''' <summary>
    ''' Set or get Ledger Selected date value to Search the reocrd.
    ''' </summary>
    Dim dtStartDate As Date

    ''' <summary>
    ''' Set or Get Ledger With Memo Display Option
    ''' </summary>
    Dim strMemo As String

    ''' <summary>
    ''' Set or get Ledger With or Without OpeningBal Entries
    ''' </summary>
    Dim blnIgnoreOpBal As Boolean

    ''' <summary>
    ''' Set or get Group Company Or not .
    ''' </summary>
    Dim blnGroupCompany As Boolean = False

    ''' <summary>
    ''' Set or get Ledger Summary or Detail Report Value.
    ''' </summary>
    Dim blnSummaryLedger As Boolean

    ''' <summary>
    ''' Set or get AC_IsIndividualSummary.
    ''' </summary>
    Dim blnIsIndiSumm As Boolean

    ''' <summary>
    ''' Fill The value based on Report Type whether Grid Report or Normal Report 
    ''' </summary>
    Dim blnIsGridRep As Boolean

    ''' <summary>
    ''' Database name copied to clsDLCash.DBName by every method that calls the data layer except
    ''' fnGetDataForCriteria, which relies on whatever DBName an earlier call left there.
    ''' </summary>
    Dim strDBName As String

    ''' <summary>
    ''' Set or Get Accounts
    ''' </summary>
    Dim strAccounts As String

    ''' <summary>
    ''' Show Net Amount For Group Entry 
    ''' </summary>
    Public blnShowNetAmtForGrpEntry As Boolean

    ''' <summary>
    ''' Sent as TreeGrid by fnGetReportSourceLedger, both Crystal Report ledger variants, the
    ''' multi-company ledger and the summary ledger; the two group-by-ledger-head methods leave it
    ''' out.
    ''' </summary>
    Dim blnTreegrid As Boolean


    ''' <summary>
    ''' Sent only by fnGetReportSourceForLedger_CrystalReportNew, as Withint.
    ''' </summary>
    Dim blnWithint As Boolean

    ''' <summary>
    ''' Public field that can also be reached through EntrywiseNetAmt; it is sent only by
    ''' fnGetReportSourceLedger and its two Crystal Report variants.
    ''' </summary>
    Public blnentrywiseNetAmt As Boolean


#End Region

#Region " Cash Book Properties "

    ''' <summary>
    ''' The one data-layer object that every method configures and calls. It is public, so callers
    ''' can also set its properties directly between calls to this class.
    ''' </summary>
    Public clsDLCash As New clsDataLayer
    Public clsDLReNumber As New clsDataLayer

    ''' <summary>
    ''' Set or get TransNo (No Change).
    ''' </summary>
    Public Property TransNo() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal value As String)
            strTransNo = value

        End Set
    End Property

    ''' <summary>
    ''' Set or Get the AccName 
    ''' </summary>
    Public Property AccName() As DataTable
        Set(ByVal value As DataTable)

            ' Stored by reference, so changes the caller makes to the same table before the next
            ' pivot run are seen by it.
            dtaccname = value
        End Set
        Get
            Return dtaccname
        End Get
    End Property

    ''' <summary>
    ''' Set ReportType Name to get Selected Report.
    ''' </summary>
    Public Property ReportType() As String
        Get
            Return strReportType
        End Get
        Set(ByVal value As String)
            ' The same value goes to clsDLCash as both Type and ReportType in the two cash book
            ' methods.
            strReportType = value
        End Set
    End Property

    Public Property IsFinalACWise() As Boolean
        Get
            Return blnIsFinalACWise
        End Get
        Set(ByVal value As Boolean)
            blnIsFinalACWise = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get DocumentID.
    ''' </summary>
    Public Property DocumentID() As Integer
        Get
            Return INTDOCID
        End Get
        Set(ByVal value As Integer)
            INTDOCID = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get IS_Memo.
    ''' </summary>
    Public Property Is_Memo() As Integer
        Get
            Return intMemo
        End Get
        Set(ByVal value As Integer)
            intMemo = value
        End Set
    End Property


    ''' <summary>
    ''' Set or get CompanyID.
    ''' </summary>
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal value As Integer)
            intComID = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get PeriodID.
    ''' </summary>
    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal value As Integer)
            intPeriodID = value
        End Set
    End Property

    ''' <summary>
    ''' Get CriteriaBuilder DataSource.
    ''' </summary>
    Public ReadOnly Property CBuilderDataTable() As DataTable
        Get
            ' Filled from table 2 by fnGetAllDatasources and replaced by fnGetDataForCriteria;
            ' whichever of the two ran last decides what this returns.
            Return dtCBuilder
        End Get
    End Property

    Public ReadOnly Property TypeDataTable() As DataTable
        Get
            Return dtType
        End Get
    End Property

    ''' <summary>
    ''' Get The Ledger DataSource for CashBook and Bank Book
    ''' </summary>
    Public ReadOnly Property FaHeadDataTable() As DataTable
        Get
            ' Nothing until fnGetFaBstHd has run.
            Return dtFaHead
        End Get
    End Property

    Public ReadOnly Property MainGroupDataTable() As DataTable
        Get
            Return dtMainGroupHead
        End Get
    End Property

    ''' <summary>
    ''' Get The Ledger DataSource for OtherBuilder
    ''' </summary>
    Public ReadOnly Property OBuilderDataTable() As DataTable
        Get
            ' Table 3 of the fnGetAllDatasources result; Nothing before that call.
            Return dtOBuilder
        End Get
    End Property

    ''' <summary>
    ''' Get the CC Group DataSource
    ''' </summary>
    Public ReadOnly Property CCDataTable() As DataTable
        Get
            ' Table 1 of the fnGetAllDatasources result; Nothing before that call.
            Return dtCC
        End Get
    End Property

    ''' <summary>
    ''' Get the Ledger DataSource for DayBook
    ''' </summary>
    Public ReadOnly Property LedgerDataTable() As DataTable
        Get
            ' Table 0 of the fnGetAllDatasources result; Nothing before that call.
            Return dtLedger
        End Get
    End Property

    ''' <summary>
    ''' Set or get CriteriaBuilder Value.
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
    ''' Set or get Default LedgerID.
    ''' </summary>
    Public Property AccountID() As Integer
        Get
            Return intAcID
        End Get
        Set(ByVal value As Integer)
            intAcID = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get Default or Selected Ledger.
    ''' </summary>
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal value As String)
            strACName = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get Daybook Selected EndDate value to Search the reocrd.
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
    ''' Set or get Daybook Selected StartDate value to Search the reocrd.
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
    ''' Set or Get Ledger With Memo Display Option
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
    ''' Set or get Ledger With or Without OpeningBal Entries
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
    ''' Set or get Group Company Or not .
    ''' </summary>
    Public Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCompany
        End Get
        Set(ByVal value As Boolean)
            blnGroupCompany = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get Ledger Summary or Detail Report Value.
    ''' </summary>
    Public Property SummaryLedger() As Boolean
        Get
            Return blnSummaryLedger
        End Get
        Set(ByVal value As Boolean)
            blnSummaryLedger = value
        End Set
    End Property

    ''' <summary>
    ''' Set or get AC_IsIndividualSummary.
    ''' </summary>
    Public Property Is_IndividualSummary() As Boolean
        Get
            Return blnIsIndiSumm
        End Get
        Set(ByVal value As Boolean)
            blnIsIndiSumm = value
        End Set
    End Property

    ''' <summary>
    ''' Fill The value based on Report Type whether Grid Report or Normal Report 
    ''' </summary>
    Public Property IsGridReport() As Boolean
        Get
            Return blnIsGridRep
        End Get
        Set(ByVal value As Boolean)
            blnIsGridRep = value
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property

    ''' <summary>
    ''' Set or Get Accounts
    ''' </summary>
    Public Property Accounts() As String
        Get
            Return strAccounts
        End Get
        Set(ByVal value As String)
            strAccounts = value
        End Set
    End Property

    ''' <summary>
    ''' Show Net Amount For Group Entry 
    ''' </summary>
    Public Property ShowNetAmtForGrpEntry() As Boolean
        Get
            Return blnShowNetAmtForGrpEntry
        End Get
        Set(ByVal value As Boolean)
            ' Writes the public field blnShowNetAmtForGrpEntry, so setting either one has the same
            ' effect. The value is sent by the ledger methods and by fnGetTrNofromTrdDtl.
            blnShowNetAmtForGrpEntry = value
        End Set
    End Property


    ''' <summary>
    ''' Loads the day book lookup tables in one call and splits them by position: 0 ledgers, 1 CC
    ''' groups, 2 criteria-builder fields, 3 other-builder ledgers. The returned data set must hold
    ''' at least four tables, or the indexing below throws.
    ''' </summary>
    Public Sub fnGetAllDatasources()
        Dim dsCash As DataSet

        With clsDLCash
            ' This view name stays on clsDLCash after the call. fnGetDataForCriteria switches it
            ' to VwVoucher, so the two methods change each other's view.
            .View = "vwDayBook"

            .DBName = strDBName
            .LoggedCompanyId = intComID

            dsCash = .fnGetAllDatasources
        End With

        dtLedger = dsCash.Tables(0)
        dtCC = dsCash.Tables(1)
        dtCBuilder = dsCash.Tables(2)
        dtOBuilder = dsCash.Tables(3)

    End Sub

    ''' <summary>
    ''' Switches the data layer's view to VwVoucher, asks for the criteria-builder fields and
    ''' overwrites dtCBuilder with table 0, so CBuilderDataTable returns this result afterward. It
    ''' sets neither DBName nor a company, so it depends on an earlier method having set them on
    ''' clsDLCash.
    ''' </summary>
    Public Function fnGetDataForCriteria() As DataTable

        Dim dsCriteria As New DataSet

        With clsDLCash


            .View = "VwVoucher"

            dsCriteria = .fnGetFieldsForCriteriaBuilder
            dtCBuilder = dsCriteria.Tables(0)

        End With

        Return dtCBuilder

    End Function

    ''' <summary>
    ''' Sets CompanyId rather than the LoggedCompanyId used by most report methods. Only table 0 of
    ''' the result is kept, in dtFaHead.
    ''' </summary>
    Public Sub fnGetFaBstHd()

        Dim dsFaBstHd As DataSet


        With clsDLCash

            .DBName = strDBName
            .CompanyId = intComID
            dsFaBstHd = .fnGetFaBstHd
        End With

        dtFaHead = dsFaBstHd.Tables(0)
    End Sub

    ''' <summary>
    ''' Sends document, period, company and database, then returns the data layer's table directly.
    ''' fnGetACForReport and fnGetACForReportForChqPrint below send the same four values and differ
    ''' only in the data-layer method they call.
    ''' </summary>
    Public Function fnGetPayFromAC() As DataTable

        With clsDLCash
            .Doc_ID = INTDOCID
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .DBName = strDBName
            Return .fnGetPayFromAc
        End With

    End Function

    Public Function fnGetACForReport() As DataTable

        With clsDLCash
            .Doc_ID = INTDOCID
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .DBName = strDBName
            Return .fnGetACForReport
        End With

    End Function


    Public Function fnGetACForReportForChqPrint() As DataTable

        With clsDLCash
            .Doc_ID = INTDOCID
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .DBName = strDBName
            Return .fnGetACForReportForChqPrint
        End With

    End Function

    ''' <summary>
    ''' Needs only the database name; no company or period is sent.
    ''' </summary>
    Public Function fnGetBookTypeForJVCRDRNote() As DataTable
        With clsDLCash
            .DBName = strDBName
            Return .fnGetBookTypeForJVCRDRNote
        End With
    End Function


    ''' <summary>
    ''' This Method will Fill the Cash Book.
    ''' Get Curresponding DataSource for CashBook.
    ''' Pass that data to BuildReport Method in ClsReport.
    ''' </summary>
    Public Function fnGetReportSource() As DataSet

        ' strReportType goes to both Type and ReportType below. No memo, opening-balance or
        ' account-list settings are sent, so those stay as earlier calls left them on clsDLCash.
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .Ac_Name = strACName
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Criteria = strCriteria
            .Type = strReportType
            .IsGroupCompany = blnGroupCompany
            .IsGridReport = blnIsGridRep
            .DBName = strDBName
            .ReportType = strReportType
            Return .fnGetReportSourceForCashBook
        End With

    End Function
    ''' <summary>
    ''' Sends exactly the same settings as fnGetReportSource and differs only in the data-layer
    ''' method. Any new cash book setting has to be added to both methods to keep them consistent.
    ''' </summary>
    Public Function fnGetReportSourceForCashBookNetAmt() As DataSet

        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .Ac_Name = strACName
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Criteria = strCriteria
            .Type = strReportType
            .IsGroupCompany = blnGroupCompany
            .IsGridReport = blnIsGridRep
            .DBName = strDBName
            .ReportType = strReportType
            Return .fnGetReportSourceForCashBookNetAmt
        End With

    End Function


    Public Property TreeGrid() As Boolean
        Get
            Return blnTreegrid
        End Get
        Set(ByVal value As Boolean)
            blnTreegrid = value
        End Set
    End Property

    Public Property Withint() As Boolean
        Get
            Return blnWithint
        End Get
        Set(ByVal value As Boolean)
            blnWithint = value
        End Set
    End Property


    Public Property EntrywiseNetAmt() As Boolean
        Get
            Return blnentrywiseNetAmt
        End Get
        Set(ByVal value As Boolean)
            blnentrywiseNetAmt = value
        End Set
    End Property

    ''' <summary>
    ''' This Method will Fill the Ledger.
    ''' Get Curresponding DataSource for Ledger.
    ''' Pass that data to BuildReport Method in ClsReport.
    ''' </summary>
    Public Function fnGetReportSourceLedger() As DataSet
        ' The fullest ledger request: it sends every ledger setting except Withint.
        ' fnGetReportSourceLedger_CrystalReport sends the identical set.
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Is_IndividualSummary = blnIsIndiSumm
            .Ac_Name = strACName
            .IsFinalACWise = blnIsFinalACWise
            .Accounts = strAccounts
            .TreeGrid = blnTreegrid
            .ShowNetAmtForGrpEntry = blnShowNetAmtForGrpEntry
            .EntrywiseNetAmt = blnentrywiseNetAmt
            Return .fnGetReportSourceForLedger

        End With
    End Function

    ''' <summary>
    ''' Same settings as fnGetReportSourceLedger; only the data-layer method differs.
    ''' </summary>
    Public Function fnGetReportSourceLedger_CrystalReport() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Is_IndividualSummary = blnIsIndiSumm
            .Ac_Name = strACName
            .IsFinalACWise = blnIsFinalACWise
            .Accounts = strAccounts
            .TreeGrid = blnTreegrid
            .ShowNetAmtForGrpEntry = blnShowNetAmtForGrpEntry
            .EntrywiseNetAmt = blnentrywiseNetAmt
            Return .fnGetReportSourceForLedger_CrystalReport

        End With
    End Function
    ''' <summary>
    ''' Adds Withint to the set sent by fnGetReportSourceLedger, and is the only method here that
    ''' sends it.
    ''' </summary>
    Public Function fnGetReportSourceForLedger_CrystalReportNew() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Is_IndividualSummary = blnIsIndiSumm
            .Ac_Name = strACName
            .IsFinalACWise = blnIsFinalACWise
            .Accounts = strAccounts
            .TreeGrid = blnTreegrid
            .Withint = blnWithint
            .ShowNetAmtForGrpEntry = blnShowNetAmtForGrpEntry
            .EntrywiseNetAmt = blnentrywiseNetAmt
            Return .fnGetReportSourceForLedger_CrystalReportNew

        End With
    End Function


    ''' <summary>
    ''' Same as fnGetReportSourceLedger minus EntrywiseNetAmt, which therefore keeps whatever value
    ''' clsDLCash last received.
    ''' </summary>
    Public Function fnGetReportSourceForMultiCoLedger() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Is_IndividualSummary = blnIsIndiSumm
            .Ac_Name = strACName
            .IsFinalACWise = blnIsFinalACWise
            .Accounts = strAccounts
            .TreeGrid = blnTreegrid
            .ShowNetAmtForGrpEntry = blnShowNetAmtForGrpEntry
            Return .fnGetReportSourceForMultiCoLedger

        End With
    End Function

    ''' <summary>
    ''' Leaves Accounts, TreeGrid, ShowNetAmtForGrpEntry and EntrywiseNetAmt out of the ledger set,
    ''' so those keep earlier values on clsDLCash.
    ''' </summary>
    Public Function fnGetReportSourceForLedgerGroupByLedgerHead() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Is_IndividualSummary = blnIsIndiSumm
            .Ac_Name = strACName
            .IsFinalACWise = blnIsFinalACWise

            Return .fnGetReportSourceForLedgerGroupByLedgerHead

        End With
    End Function


    ''' <summary>
    ''' Sends the same settings as prcShowReportforLedgerStatement, which calls the same data-layer
    ''' method. This method returns the raw data set, while that one pivots table 0.
    ''' </summary>
    Public Function fnGetReportSourceForLedgerStatementGroupByLedgerHead() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Is_IndividualSummary = blnIsIndiSumm
            .Ac_Name = strACName
            .IsFinalACWise = blnIsFinalACWise

            Return .fnGetReportSourceForLedgerStatementGroupByLedgerHead

        End With
    End Function


    ''' <summary>
    ''' Summary ledger request. Is_IndividualSummary, IsFinalACWise, Accounts and the net-amount
    ''' flags are not sent.
    ''' </summary>
    Public Function fnGetReportSourceSummaryLedger() As DataSet
        With clsDLCash
            .DBName = strDBName
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Ac_Name = strACName
            .TreeGrid = blnTreegrid
            Return .fnGetReportSourceForSummaryLedger
        End With
    End Function

    ''' <summary>
    ''' Sends the start date but no end date, and returns the data layer's Double unchanged.
    ''' </summary>
    Public Function fnCalculateCurrentBalance() As Double

        With clsDLCash
            .DBName = strDBName
            .Ac_Name = strACName
            .StartDate = dtStartDate
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .Memo = strMemo
            .IsGroupCompany = blnGroupCompany
            Return .fnCalculateCurrentBalance
        End With

    End Function

    ''' <summary>
    ''' Sends document, date range and criteria. The two day book methods below send the identical
    ''' set and differ only in the data-layer method called.
    ''' </summary>
    Public Function fnGetReportSourceForJVDRCRNote() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Doc_ID = INTDOCID
            .Criteria = strCriteria
            .DBName = strDBName
            Return .fnGetReportSourceForJVDRCRNote
        End With
    End Function

    Public Function fnGetReportSourceForDayBookReg() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .Doc_ID = INTDOCID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Criteria = strCriteria
            .DBName = strDBName
            Return .fnGetReportSourceForDayBookReg
        End With
    End Function

    Public Function fnGetReportSourceForDayBookSummary() As DataSet
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .Doc_ID = INTDOCID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Criteria = strCriteria
            .DBName = strDBName
            Return .fnGetReportSourceForDayBookSummary
        End With
    End Function

    ''' <summary>
    ''' Builds a pivot with one row per account named in AccName and a Dr/Cr column pair per ledger
    ''' head. AccName must be set first, with a "Name" column, or the loop fails on a null table.
    ''' The result is the class-level dtnew, which each call starts afresh. If no account matches any
    ''' row, nothing is built and the result is Nothing.
    ''' </summary>
    Public Function prcShowReportforLedgerStatement() As DataTable
        ' Holds table 0 of the grouped ledger result; its DefaultView is refiltered once per
        ' account in the loop below.
        Dim ledger As DataTable = Nothing
        Dim dtprvValue As String = ""
        dtnew = Nothing
        dtmerge = Nothing
        With clsDLCash
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Memo = strMemo
            .DBName = strDBName
            .IgnoreOpBal = blnIgnoreOpBal
            .Criteria = strCriteria
            .IsGroupCompany = blnGroupCompany
            .AC_IsSummaryLedger = blnSummaryLedger
            .Is_IndividualSummary = blnIsIndiSumm
            .Ac_Name = strACName
            .IsFinalACWise = blnIsFinalACWise
            ' Table 0 must have an [A/c Head] column for the filter, plus LEDGER_HEAD, Debit and
            ' Credit for the pivot built by prcAddColumnDataToTable3.
            ledger = .fnGetReportSourceForLedgerStatementGroupByLedgerHead.Tables(0)

            ' One pass per row of AccName, in that table's order, so pivot rows come out in the
            ' same order. Names with no ledger rows produce no pivot row.
            For cntrow As Integer = 0 To dtaccname.Rows.Count - 1
                ' A null Name cell makes this conversion throw, which ends the whole call.
                dtprvValue = CType(dtaccname.Rows(cntrow).Item("Name"), String)
                ' Single quotes are doubled to fit the filter-expression syntax. For example,
                ' Owner's Drawings becomes [A/c Head] = 'Owner''s Drawings'.
                ledger.DefaultView.RowFilter = "[A/c Head] = '" & Replace(dtprvValue, "'", "''") & "'"
                ' ToTable copies the filtered rows into a new table, so the pivot works on copies
                ' and never changes ledger itself.
                If ledger.DefaultView.ToTable.Rows.Count >= 1 Then
                    prcAddColumnDataToTable3(ledger.DefaultView.ToTable)
                End If

                ' Clears the filter so that ledger's view is not left on the last account once the
                ' loop ends.
                ledger.DefaultView.RowFilter = Nothing
            Next

            ' Returns Nothing when no account matched, because dtnew is only created inside
            ' prcAddColumnDataToTable3.
            Return dtnew
        End With

    End Function


    ''' <summary>
    ''' Adds one pivot row for one account. dt holds that account's ledger rows and needs A/c Head,
    ''' LEDGER_HEAD, Debit and Credit columns; column 0 sets the key column's type and column 2 sets
    ''' the type of every Dr/Cr column. Each head gets a "&lt;head&gt; Dr" and "&lt;head&gt; Cr"
    ''' column pair the first time any account has it, and dtmerge records which heads already have
    ''' columns. Rows are only ever added, so calling this twice for one account gives two rows.
    ''' </summary>
    Public Sub prcAddColumnDataToTable3(ByVal dt As DataTable)

        Dim colNames As String
        Dim blnIsColNameEXists As Boolean = False
        ' An empty table adds nothing and creates nothing.
        If dt.Rows.Count >= 1 Then
            Dim R1 As DataRow
            Dim dc As DataColumn
            Dim strColName As String = ""
            Dim strColName2 As String = ""
            ' First call since the reset: create the key column, typed like dt's column 0.
            If dtnew Is Nothing Then
                dtnew = New DataTable
                With dtnew.Columns
                    dc = New DataColumn
                    dc.DataType = dt.Columns(0).DataType
                    dc.ColumnName = "A/c Head"
                    dc.DefaultValue = ""
                    dc.AllowDBNull = True
                    .Add(dc)

                End With
            End If

            ' dtmerge records every ledger head already turned into columns. For the first account
            ' it simply becomes dt itself, the filtered copy passed in.
            If dtmerge Is Nothing Then
                dtmerge = dt

                ' Heads must be unique within the first account's rows; a repeated name makes the
                ' second Add throw DuplicateNameException.
                For intRow As Integer = 0 To dt.Rows.Count - 1
                    With dtnew.Columns
                        dc = New DataColumn
                        dc.DataType = dt.Columns(2).DataType
                        dc.ColumnName = dt.Rows(intRow)("LEDGER_HEAD") + " Dr"
                        ' A default of 0 means an account without this head shows zero, not null,
                        ' in the pair.
                        dc.DefaultValue = 0
                        dc.AllowDBNull = True
                        .Add(dc)
                        dc = New DataColumn
                        dc.DataType = dt.Columns(2).DataType
                        dc.ColumnName = dt.Rows(intRow)("LEDGER_HEAD") + " Cr"
                        dc.DefaultValue = 0
                        dc.AllowDBNull = True
                        .Add(dc)
                    End With
                Next

                strColName = ""
                strColName2 = ""
                ' Example: a first account Cash with rows Sales (Debit 100, Credit 0) and Rent
                ' (Debit 0, Credit 50) gets columns Sales Dr, Sales Cr, Rent Dr and Rent Cr. It
                ' also gets the row Cash, 100, 0, 0, 50.
                R1 = dtnew.NewRow
                For intRow As Integer = 0 To dt.Rows.Count - 1
                    colNames = CStr(dt.Rows(intRow)("LEDGER_HEAD"))
                    strColName = colNames + " Dr"
                    strColName2 = colNames + " Cr"
                    R1.Item(strColName) = dt.Rows(intRow)("Debit")
                    R1.Item(strColName2) = dt.Rows(intRow)("Credit")
                Next

                R1.Item("A/c Head") = dt.Rows(0)("A/c Head")
                dtnew.Rows.Add(R1)

                ' Returns early so the merge path below only runs from the second account on.
                Exit Sub
            End If
            ' Example: a next account Bank with Sales (20, 0) and Fees (0, 5) finds Sales in
            ' dtmerge and adds only Fees Dr and Fees Cr. Cash's existing row shows 0 in both new
            ' columns.
            For intRow As Integer = 0 To dt.Rows.Count - 1
                colNames = CStr(dt.Rows(intRow)("LEDGER_HEAD"))
                ' Linear scan of all merged rows for each head, so the work grows with accounts
                ' times heads.
                For intCol2 As Integer = 0 To dtmerge.Rows.Count - 1
                    If CStr(dtmerge.Rows(intCol2)("LEDGER_HEAD")) = colNames Then
                        blnIsColNameEXists = True
                        Exit For
                    End If
                Next
                ' New head: add its Dr/Cr pair now, and rows already in dtnew take the default 0
                ' for it. A head repeated within one later account and not yet merged would be
                ' added twice, and the second Add throws.
                If blnIsColNameEXists = False Then
                    With dtnew.Columns
                        dc = New DataColumn
                        dc.DataType = dt.Columns(2).DataType
                        dc.ColumnName = colNames + " Dr"
                        dc.DefaultValue = 0
                        dc.AllowDBNull = True
                        .Add(dc)
                        dc = New DataColumn
                        dc.DataType = dt.Columns(2).DataType
                        dc.ColumnName = colNames + " Cr"
                        dc.DefaultValue = 0
                        dc.AllowDBNull = True
                        .Add(dc)
                    End With
                End If
                ' Reset for each head, so one match does not mark the following heads as existing.
                blnIsColNameEXists = False
            Next
            ' Merged after the column pass, so the next account sees these heads as already having
            ' columns.
            dtmerge.Merge(dt)

            R1 = dtnew.NewRow
            strColName = ""
            strColName2 = ""
            ' Example continued: Bank's row gets Sales Dr 20, Sales Cr 0, Fees Dr 0 and Fees Cr 5.
            ' Rent Dr and Rent Cr keep their default 0.
            For intRow As Integer = 0 To dt.Rows.Count - 1
                colNames = CStr(dt.Rows(intRow)("LEDGER_HEAD"))
                strColName = colNames + " Dr"
                strColName2 = colNames + " Cr"
                R1.Item(strColName) = dt.Rows(intRow)("Debit")
                R1.Item(strColName2) = dt.Rows(intRow)("Credit")
            Next

            ' The row's key comes from dt's first row, so all rows in dt should belong to one
            ' account; the caller's per-name filter provides that.
            R1.Item("A/c Head") = dt.Rows(0)("A/c Head")
            dtnew.Rows.Add(R1)

        End If
    End Sub

    ''' <summary>
    ''' Sends CompanyId, the transaction number and the group-entry net-amount flag, and returns the
    ''' data layer's data set unchanged.
    ''' </summary>
    Public Function fnGetTrNofromTrdDtl() As DataSet
        With clsDLCash
            .DBName = strDBName
            .CompanyId = intComID
            .TransNo = strTransNo
            .ShowNetAmtForGrpEntry = blnShowNetAmtForGrpEntry
            Return .fnGetTrNofromTrdDtl
        End With

    End Function


#End Region

#Region " Cheque Print Variables "

    Dim dtPosition As DataTable                 'datatable for storing the position of the cheque print contents
    Dim intCDId, intBank_Id As Integer          'variables to store the fields in cheque details table
    Dim intChqHeight As Double                  'variable to store the height of the cheque
    Dim intChqWidth As Double                   'variable to store the width of the cheque
    Dim intRulerHeight As Double                'variable to store the length of vertical scale
    Dim intRulerWidth As Double                 'variable to store the length of horizantal scale
    Dim strSignName As String                   'Type of sign
    Dim strSignDesig As String                  'Designation of sign
    ''' <summary>
    ''' Label layout fields. They are stored here and sent only by fnInsertOrUpdateLabelDetails.
    ''' </summary>
    Dim strLbAddress As String
    Dim strLbCompany As String
    Dim strLbCCTel As String
    Dim strLbCCEmail As String
    Dim dblLbTMargin As Double
    Dim dblLbBMargin As Double
    Dim dblLbRTMargin As Double
    Dim dblLbLtMargin As Double
    Dim dblLbSpace As Double
    Dim strLbImportedon As String
    Dim strLbLine1 As String
    Dim strLbLine2 As String
    Dim strLbLine3 As String
    Dim strLbPkdOn As String
    Dim strLabelType As String
    Dim dblLbSpaceRows As Double

#End Region

#Region " Cheque Print Propertise "

    ''setter and getter for Position
    Public Property Position() As DataTable
        Get
            Return dtPosition
        End Get
        Set(ByVal value As DataTable)
            dtPosition = value
        End Set
    End Property

    'setter and getter for CD_ID
    Public Property CDId() As Integer
        Get
            Return intCDId
        End Get
        Set(ByVal value As Integer)
            intCDId = value
        End Set
    End Property

    'setter and getter for Bank_Id
    Public Property Bank_Id() As Integer
        Get
            Return intBank_Id
        End Get
        Set(ByVal value As Integer)
            intBank_Id = value
        End Set
    End Property

    'setter and getter for ChqHeight
    Public Property ChqHeight() As Double
        Get
            Return intChqHeight
        End Get
        Set(ByVal value As Double)
            intChqHeight = value
        End Set
    End Property

    'setter and getter for ChqWidth
    Public Property ChqWidth() As Double
        Get
            Return intChqWidth
        End Get
        Set(ByVal value As Double)
            intChqWidth = value
        End Set
    End Property

    'setter and getter for RulerHeight
    Public Property RulerHeight() As Double
        Get
            Return intRulerHeight
        End Get
        Set(ByVal value As Double)
            intRulerHeight = value
        End Set
    End Property

    'setter and getter for RulerWidth
    Public Property RulerWidth() As Double
        Get
            Return intRulerWidth
        End Get
        Set(ByVal value As Double)
            intRulerWidth = value
        End Set
    End Property

    'setter and getter for SignName
    Public Property SignName() As String
        Get
            Return strSignName
        End Get
        Set(ByVal value As String)
            strSignName = value
        End Set
    End Property

    'setter and getter for SignDesig
    Public Property SignDesig() As String
        Get
            Return strSignDesig
        End Get
        Set(ByVal value As String)
            strSignDesig = value
        End Set
    End Property


    Public Property LbAddress() As String
        Get
            Return strLbAddress
        End Get
        Set(ByVal value As String)
            strLbAddress = value
        End Set
    End Property

    Public Property LbCompany() As String
        Get
            Return strLbCompany
        End Get
        Set(ByVal value As String)
            strLbCompany = value
        End Set
    End Property
    Public Property LbCCTel() As String
        Get
            Return strLbCCTel
        End Get
        Set(ByVal value As String)
            strLbCCTel = value
        End Set
    End Property
    Public Property LbCCEmail() As String
        Get
            Return strLbCCEmail
        End Get
        Set(ByVal value As String)
            strLbCCEmail = value
        End Set
    End Property
    Public Property LbTMargin() As Double
        Get
            Return dblLbTMargin
        End Get
        Set(ByVal value As Double)
            dblLbTMargin = value
        End Set
    End Property
    Public Property LbBMargin() As Double
        Get
            Return dblLbBMargin
        End Get
        Set(ByVal value As Double)
            dblLbBMargin = value
        End Set
    End Property
    Public Property LbRtMargin() As Double
        Get
            Return dblLbRTMargin
        End Get
        Set(ByVal value As Double)
            dblLbRTMargin = value
        End Set
    End Property
    Public Property LbLtMargin() As Double
        Get
            Return dblLbLtMargin
        End Get
        Set(ByVal value As Double)
            dblLbLtMargin = value
        End Set
    End Property
    Public Property LbSpace() As Double
        Get
            Return dblLbSpace
        End Get
        Set(ByVal value As Double)
            dblLbSpace = value
        End Set
    End Property
    Public Property LbImportedOn() As String
        Get
            Return strLbImportedon
        End Get
        Set(ByVal value As String)
            strLbImportedon = value
        End Set
    End Property
    Public Property LbLine1() As String
        Get
            Return strLbLine1
        End Get
        Set(ByVal value As String)
            strLbLine1 = value
        End Set
    End Property
    Public Property LbLine2() As String
        Get
            Return strLbLine2
        End Get
        Set(ByVal value As String)
            strLbLine2 = value
        End Set
    End Property
    Public Property LbLine3() As String
        Get
            Return strLbLine3
        End Get
        Set(ByVal value As String)
            strLbLine3 = value
        End Set
    End Property
    Public Property LbPkdOn() As String
        Get
            Return strLbPkdOn
        End Get
        Set(ByVal value As String)
            strLbPkdOn = value
        End Set
    End Property
    Public Property LabelType() As String
        Get
            Return strLabelType

        End Get
        Set(ByVal value As String)
            strLabelType = value
        End Set
    End Property
    Public Property LbSpaceRows() As Double
        Get
            Return dblLbSpaceRows
        End Get
        Set(ByVal value As Double)
            dblLbSpaceRows = value
        End Set
    End Property
#End Region

#Region " Cheque Print Methods "

    ''' <summary>
    ''' this function is used to call the dataLayer Class 
    ''' and get the Cheque details 
    ''' </summary>
    ''' <returns>dataset containing Cheque details</returns>
    Public Function fnGetDataSourceForChequeDtl() As DataSet

        ' Any exception, including one raised in the data layer, becomes Nothing. The exception
        ' itself is dropped, so callers must check for Nothing.
        Try
            Dim dsChequeDetails As DataSet
            With clsDLCash
                .Ac_Name = strACName
                .DBName = strDBName
                dsChequeDetails = .fnGetDataSourceForChequeDtl()
            End With
            Return dsChequeDetails
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    '''  this function is used to call the dataLayer Class 
    ''' and save the Cheque details 
    ''' </summary>
    ''' <returns>1 if success
    ''' 0 if exists
    ''' 'finally if exception return false </returns>
    Public Function fnInsertOrUpdateCheqDetails() As Boolean

        ' Sends bank, account, cheque size, ruler lengths, signatory and the Position table. An
        ' exception yields False, which looks the same as a False returned by the data layer.
        Try
            With clsDLCash
                .DBName = strDBName
                .Bank_Id = intBank_Id
                .Ac_Name = strACName
                .ChqWidth = intChqWidth
                .ChqHeight = intChqHeight
                .RulerWidth = intRulerWidth
                .RulerHeight = intRulerHeight
                .SignName = strSignName
                .SignDesig = strSignDesig
                .Position = dtPosition


                Return .fnInsertOrUpdateCheqDetails()

            End With
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Needs only the database name; an exception gives Nothing.
    ''' </summary>
    Public Function fnGetChequeContents() As DataTable
        Try
            With clsDLCash
                .DBName = strDBName
                Return .fnGetChequeContents()
            End With

        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Unlike the cheque lookup, this also sends CompanyId; an exception gives Nothing.
    ''' </summary>
    Public Function fnGetDataSourceForLabelDtl() As DataSet
        Try
            Dim dsChequeDetails As DataSet
            With clsDLCash
                .Ac_Name = strACName
                .DBName = strDBName
                .CompanyId = intComID
                dsChequeDetails = .fnGetDataSourceForLabelDtl()
            End With
            Return dsChequeDetails
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fnInsertOrUpdateLabelDetails() As Boolean

        ' Label saves reuse the cheque fields for bank, size, rulers, signatory and Position, and
        ' add the address, contact, margin, spacing, line and type fields. No company is sent, and
        ' an exception gives False.
        Try
            With clsDLCash
                .Bank_Id = intBank_Id
                .Ac_Name = strACName
                .ChqWidth = intChqWidth
                .ChqHeight = intChqHeight
                .RulerWidth = intRulerWidth
                .RulerHeight = intRulerHeight
                .SignName = strSignName
                .SignDesig = strSignDesig
                .Position = dtPosition
                .LbAddress = strLbAddress
                .LbCompany = strLbCompany

                .LbCCTel = strLbCCTel

                .LbCCEmail = strLbCCEmail
                .LbTMargin = dblLbTMargin
                .LbBMargin = dblLbBMargin
                .LbRtMargin = dblLbRTMargin
                .LbLtMargin = dblLbLtMargin
                .LbSpace = dblLbSpace
                .LbSpaceRows = dblLbSpaceRows
                .LbImportedOn = strLbImportedon
                .LbPkdOn = strLbPkdOn
                .LbLine1 = strLbLine1
                .LbLine2 = strLbLine2
                .LbLine3 = strLbLine3
                .LabelType = strLabelType
                .DBName = strDBName
                Return .fnInsertOrUpdateLabelDetails()

            End With
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' strtype passes straight through to the data layer; an exception gives Nothing.
    ''' </summary>
    Public Function fnGetLabelContents(ByVal strtype As String) As DataTable
        Try
            With clsDLCash
                .DBName = strDBName
                Return .fnGetLabelContents(strtype)
            End With

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Overload of the parameterless fnGetACForReport. It sends only DBName, passes strtype through
    ''' and catches exceptions; the parameterless one also sends document, period and company and
    ''' lets exceptions propagate.
    ''' </summary>
    Public Function fnGetACForReport(ByVal strtype As String) As DataTable

        Try
            With clsDLCash
                .DBName = strDBName
                Return .fnGetACForReport(strtype)
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Needs only the database name; an exception gives Nothing.
    ''' </summary>
    Public Function fnGetLabelTemplateNames() As DataSet
        Try
            With clsDLCash
                .DBName = strDBName
                Return .fnGetLabelTemplateNames()
            End With

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Sends company, database and criteria; an exception gives Nothing.
    ''' </summary>
    Public Function fnGetReportSourceForAddressLabelPrinting() As DataTable
        Try
            With clsDLCash
                .LoggedCompanyId = intComID
                .DBName = strDBName
                .Criteria = strCriteria
                Return .fnGetReportSourceForAddressLabelPrinting

            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' strtype passes straight through to fnGetDatasourceforLabelPrinting with only DBName set; an
    ''' exception gives Nothing.
    ''' </summary>
    Public Function fnGetDataSourceForLabelPrinting(strtype As String) As DataSet
        Try
            Dim dslabel As DataSet
            With clsDLCash
                .DBName = strDBName

                dslabel = .fnGetDatasourceforLabelPrinting(strtype)
            End With
            Return dslabel
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
#End Region

End Class
