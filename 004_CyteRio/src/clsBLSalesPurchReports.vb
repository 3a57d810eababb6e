' Gathers report settings through properties and forwards them to a single data-layer object,
' which returns final accounts, balance analyses, month-wise balance analyses, RG1 and RG23 report
' sources with their opening balances, and item lists. The constructor creates that object once
' and every method reuses it. A value assigned for one report therefore stays on it until another
' method overwrites it, since this class never clears it. Most methods only copy properties and
' return the data-layer result, but fnGetReportSourceForBalanceAnalysis merges several returned
' tables into one wide table keyed on its first column. Only fnGetFinalAccounts and the balance
' analysis catch exceptions; both log them through Trace and return Nothing.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLSalesPurchReports
    ''' <summary>
    ''' This is assigned only in New, so every method may use it without a null check.
    ''' </summary>
    Dim clsdl As SolleTix.Galnelin.DataLayer.clsDataLayer

    Dim strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    Dim dtAsOnDate As Date
    Public Property AsOnDate() As Date
        Get
            Return dtAsOnDate
        End Get
        Set(ByVal Value As Date)
            dtAsOnDate = Value
        End Set
    End Property

    Dim intDocID As Integer
    Public Property DocumentID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property

    Dim intDocuID As Object
    Public Property DOCID() As Object
        Get
            Return intDocuID
        End Get
        Set(ByVal Value As Object)
            intDocuID = Value
        End Set
    End Property

    Dim Blitem As Boolean
    Public Property IsItem() As Boolean
        Get
            Return Blitem
        End Get
        Set(ByVal Value As Boolean)
            Blitem = Value
        End Set
    End Property

    Dim strReportType As String
    Public Property ReportType() As String
        Get
            Return strReportType
        End Get
        Set(ByVal Value As String)
            strReportType = Value
        End Set
    End Property

    Dim strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property

    Dim strJobType As String
    Public Property JobType() As String
        Get
            Return strJobType
        End Get
        Set(ByVal Value As String)
            strJobType = Value
        End Set
    End Property

    Dim blnIsFinishedGoods As Boolean
    Public Property IsFinishedGoods() As Boolean
        Get
            Return blnIsFinishedGoods
        End Get
        Set(ByVal Value As Boolean)
            blnIsFinishedGoods = Value
        End Set
    End Property

    Dim strType As String
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    Dim dtEndDate As Date
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property

    Dim dtStartDate As Date
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property

    Dim intCompanyID As Integer
    Public Property CompanyId() As Integer
        Get
            Return intCompanyID
        End Get
        Set(ByVal Value As Integer)
            intCompanyID = Value
        End Set
    End Property

    Dim intPeriodId As Integer
    Public Property PeriodId() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal Value As Integer)
            intPeriodId = Value
        End Set
    End Property

    Dim strItemType As String
    Public Property Itemtype() As String
        Get
            Return strItemType
        End Get
        Set(ByVal Value As String)
            strItemType = Value
        End Set
    End Property

    Dim strView As String
    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal Value As String)
            strView = Value
        End Set
    End Property

    Dim strExciseHead As String
    Public Property ExciseHead() As String
        Get
            Return strExciseHead
        End Get
        Set(ByVal Value As String)
            strExciseHead = Value
        End Set
    End Property

    Dim strBillPrefix As String
    Public Property BillPrefix() As String
        Get
            Return strBillPrefix
        End Get
        Set(ByVal Value As String)
            strBillPrefix = Value
        End Set
    End Property

    Dim strCriteriaForAccount As String
    Public Property CriteriaForAccount() As String
        Get
            Return strCriteriaForAccount
        End Get
        Set(ByVal Value As String)
            strCriteriaForAccount = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts False and is passed to the data layer only by the balance analysis.
    ''' </summary>
    Dim blnGroupCompany As Boolean = False
    Public Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCompany
        End Get
        Set(ByVal Value As Boolean)
            blnGroupCompany = Value
        End Set
    End Property

    Dim intRType As Integer = 0
    Public Property RType() As Integer
        Get
            Return intRType
        End Get
        Set(ByVal Value As Integer)
            intRType = Value
        End Set
    End Property

    Dim strFormType As String
    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal Value As String)
            strFormType = Value
        End Set
    End Property

    Dim strMonthNames As Object
    Public Property MonthNames() As Object
        Get
            Return strMonthNames
        End Get
        Set(ByVal Value As Object)
            strMonthNames = Value
        End Set
    End Property

    Dim blnNetBalance As Boolean
    Public Property NetBalance() As Boolean
        Get
            Return blnNetBalance
        End Get
        Set(ByVal Value As Boolean)
            blnNetBalance = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as Object and passed unchanged to the data layer's LastDates for the balance analysis;
    ''' the expected shape is decided there.
    ''' </summary>
    Dim dtLastDates As Object
    Public Property LastDates() As Object
        Get
            Return dtLastDates
        End Get
        Set(ByVal Value As Object)
            dtLastDates = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the data layer only by the balance analysis.
    ''' </summary>
    Dim dtDateRange As DataTable
    Public Property DateRange() As DataTable
        Get
            Return dtDateRange
        End Get
        Set(ByVal Value As DataTable)
            dtDateRange = Value
        End Set
    End Property

    Dim blnShowPer As Boolean
    Public Property ShowPer() As Boolean
        Get
            Return blnShowPer
        End Get
        Set(ByVal Value As Boolean)
            blnShowPer = Value
        End Set
    End Property

    Dim blnMemo As Boolean
    Public Property IsMemo() As Boolean
        Get
            Return blnMemo
        End Get
        Set(ByVal Value As Boolean)
            blnMemo = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the database name is set, and other values that earlier calls left on the shared object
    ''' are not reset. On error the exception is written to Trace and Nothing is returned.
    ''' </summary>
    Public Function fnGetFinalAccounts() As DataTable
        Dim dt As New DataTable
        Try
            With clsdl
                .DBName = strdbname
                Return .fnGetFinalAccounts
            End With
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetFinalAccounts: " & ex.ToString())
            Return Nothing
        End Try
    End Function

    Public Function fnGetReportSourceForBalanceAnalysis() As DataTable
        Dim dtResults() As DataTable
        Dim dtFinal As New DataTable
        Try
            With clsdl
                .DBName = strdbname
                .LoggedCompanyId = intCompanyID
                .LoggedPeriodId = intPeriodId
                .LastDates = dtLastDates
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .NetBalance = blnNetBalance
                .Criteria = strCriteria
                .DateRange = dtDateRange
                .IsGroupCompany = blnGroupCompany
                .IsMemo = blnMemo
                ' An empty or missing array makes dtResults(0) throw below, and the catch turns
                ' that into Nothing. A single table is returned as it is, apart from the column
                ' settings.
                dtResults = .fnGetReportSourceForBalanceAnalysis
            End With

            dtFinal = dtResults(0)
            ' Without net balance, the base contributes value columns 1 to 4 and each later table
            ' contributes columns 1 to 3. With net balance, only column 1 of each table is used.
            If blnNetBalance = False Then
                With dtFinal
                    ' Zero defaults give rows added later, for keys missing from the base, 0
                    ' instead of DBNull in these columns. Turning off AllowDBNull throws if a
                    ' column already holds DBNull, which ends the method with Nothing.
                    .Columns(1).DefaultValue = 0
                    .Columns(2).DefaultValue = 0
                    .Columns(3).DefaultValue = 0
                    .Columns(4).DefaultValue = 0
                    .Columns(1).AllowDBNull = False
                    .Columns(2).AllowDBNull = False
                    .Columns(3).AllowDBNull = False
                    .Columns(4).AllowDBNull = False
                End With
                ' UBound gives the last index, so tables 1 to the end are merged in order; for a
                ' two-table array the loop runs once.
                For x As Integer = 1 To UBound(dtResults)
                    With dtResults(x)
                        .Columns(1).DefaultValue = 0
                        .Columns(2).DefaultValue = 0
                        .Columns(3).DefaultValue = 0
                        .Columns(1).AllowDBNull = False
                        .Columns(2).AllowDBNull = False
                        .Columns(3).AllowDBNull = False

                        Dim col1Name As String = .Columns(1).ColumnName
                        Dim col2Name As String = .Columns(2).ColumnName
                        Dim col3Name As String = .Columns(3).ColumnName

                        ' The new columns copy the source names and types. A name already present
                        ' in dtFinal makes Add throw and the method returns Nothing, so each later
                        ' table must use value-column names that are distinct from those already
                        ' merged.
                        With dtFinal.Columns
                            Dim C As DataColumn
                            C = New DataColumn
                            C.ColumnName = col1Name
                            C.DataType = dtResults(x).Columns(1).DataType
                            C.DefaultValue = 0
                            C.AllowDBNull = False
                            .Add(C)

                            C = New DataColumn
                            C.ColumnName = col2Name
                            C.DataType = dtResults(x).Columns(2).DataType
                            C.DefaultValue = 0
                            C.AllowDBNull = False
                            .Add(C)

                            C = New DataColumn
                            C.ColumnName = col3Name
                            C.DataType = dtResults(x).Columns(3).DataType
                            C.DefaultValue = 0
                            C.AllowDBNull = False
                            .Add(C)
                        End With
                        ' The key is set again on every pass, always to the same column. Setting
                        ' it throws if the rows already in dtFinal have duplicate or null keys.
                        Dim key() As DataColumn = New DataColumn(0) {}
                        ' The base table's key column name is also used to read the key from each
                        ' later table, so every table must have a column with that name.
                        Dim strDcName As String = dtFinal.Columns(0).ColumnName
                        key(0) = dtFinal.Columns(0)
                        dtFinal.PrimaryKey = key

                        Dim dr As DataRow
                        Dim strPK As String

                        For i As Integer = 0 To dtResults(x).Rows.Count - 1
                            dr = dtResults(x).Rows(i)
                            ' CStr makes the lookup key text, and a DBNull key throws here.
                            strPK = CStr(dr(strDcName))

                            With dtFinal
                                Dim drNEw As DataRow
                                drNEw = .Rows.Find(strPK)
                                ' When the key is not yet present, a new row gets the key and this
                                ' table's three values, and every other value column keeps its
                                ' default of 0.
                                If drNEw Is Nothing Then
                                    drNEw = dtFinal.NewRow()
                                    With dr
                                        drNEw.Item(strDcName) = .Item(strDcName)
                                        drNEw.Item(col1Name) = .Item(col1Name)
                                        drNEw.Item(col2Name) = .Item(col2Name)
                                        drNEw.Item(col3Name) = .Item(col3Name)
                                    End With
                                    .Rows.Add(drNEw)
                                Else
                                    With dr
                                        drNEw.Item(strDcName) = strPK
                                        drNEw.Item(col1Name) = .Item(col1Name)
                                        drNEw.Item(col2Name) = .Item(col2Name)
                                        drNEw.Item(col3Name) = .Item(col3Name)
                                    End With
                                End If
                            End With
                        Next
                    End With
                Next

            Else
                ' The net-balance variant performs the same merge with one value column per table.
                ' With base (Account, Bal) and table 1 (Account, Bal2), an account found only in
                ' table 1 ends with Bal 0 and Bal2 taken from table 1.
                With dtFinal
                    .Columns(1).DefaultValue = 0
                    .Columns(1).AllowDBNull = False
                End With
                For x As Integer = 1 To UBound(dtResults)
                    With dtResults(x)
                        .Columns(1).DefaultValue = 0
                        .Columns(1).AllowDBNull = False

                        Dim col1Name As String = .Columns(1).ColumnName

                        With dtFinal.Columns
                            Dim C As DataColumn
                            C = New DataColumn
                            C.ColumnName = col1Name
                            C.DataType = dtResults(x).Columns(1).DataType
                            C.DefaultValue = 0
                            C.AllowDBNull = False
                            .Add(C)
                        End With
                        Dim key() As DataColumn = New DataColumn(0) {}
                        Dim strDcName As String = dtFinal.Columns(0).ColumnName
                        key(0) = dtFinal.Columns(0)
                        dtFinal.PrimaryKey = key

                        Dim dr As DataRow
                        Dim strPK As String

                        For i As Integer = 0 To dtResults(x).Rows.Count - 1
                            dr = dtResults(x).Rows(i)
                            strPK = CStr(dr(strDcName))

                            With dtFinal
                                Dim drNEw As DataRow
                                drNEw = .Rows.Find(strPK)
                                If drNEw Is Nothing Then
                                    drNEw = dtFinal.NewRow()
                                    With dr
                                        drNEw.Item(strDcName) = .Item(strDcName)
                                        drNEw.Item(col1Name) = .Item(col1Name)
                                    End With
                                    .Rows.Add(drNEw)
                                Else
                                    With dr
                                        drNEw.Item(strDcName) = strPK
                                        drNEw.Item(col1Name) = .Item(col1Name)
                                    End With
                                End If
                            End With
                        Next
                    End With
                Next
            End If

        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetReportSourceForBalanceAnalysis: " & ex.ToString())
            ' Nothing is returned for any failure, including a missing key column, a duplicate
            ' column name, duplicate keys or a null key.
            dtFinal = Nothing
        End Try
        Return dtFinal
    End Function

    ''' <summary>
    ''' Passes the as-on date, criteria and memo flag along with the company and period. There is no
    ''' exception handling, so data-layer errors reach the caller.
    ''' </summary>
    Public Function fnGetReportSourceForMonthWiseBalAnalysisBls() As DataSet
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .AsOnDate = dtAsOnDate
            .Criteria = strCriteria
            .IsMemo = blnMemo
            Return .fnGetReportSourceForMonthWiseBalAnalysisBls
        End With
    End Function

    ''' <summary>
    ''' Takes the same inputs as the balance-sheet variant above; only the data-layer method it
    ''' calls differs.
    ''' </summary>
    Public Function fnGetReportSourceForMonthWiseBalAnalysisPnL() As DataSet
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .LoggedPeriodId = intPeriodId
            .AsOnDate = dtAsOnDate
            .Criteria = strCriteria
            .IsMemo = blnMemo
            Return .fnGetReportSourceForMonthWiseBalAnalysisPnL
        End With
    End Function

    Dim strSecondCriteria As String
    Public Property SecondCriteria() As String
        Get
            Return strSecondCriteria
        End Get
        Set(ByVal Value As String)
            strSecondCriteria = Value
        End Set
    End Property

    ''' <summary>
    ''' The register calls pass the date range through Sdate and Edate instead of StartDate and
    ''' EndDate, and send no period ID.
    ''' </summary>
    Public Function fnGetReportSourceForRG1() As DataTable
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strCriteria
            Return .fnGetReportSourceForRG1()
        End With
    End Function

    ''' <summary>
    ''' Takes the same company, criteria and date range as fnGetReportSourceForRG1.
    ''' </summary>
    Public Function fnGetOpBalForRG1() As DataTable
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .Criteria = strCriteria
            .Sdate = dtStartDate
            .Edate = dtEndDate
            Return .fnGetOpBalForRG1()
        End With
    End Function

    ''' <summary>
    ''' Sets only the database name and Type; company, dates and criteria that earlier calls left on
    ''' the shared object are not cleared.
    ''' </summary>
    Public Function fnGetItems() As DataTable
        With clsdl
            .DBName = strdbname
            .Type = strType
            Return .fnGetItems()
        End With
    End Function

    ''' <summary>
    ''' Takes the same inputs as fnGetReportSourceForRG1: company, criteria, Sdate and Edate.
    ''' </summary>
    Public Function fnGetReportSourceForRG23_1() As DataTable
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strCriteria
            Return .fnGetReportSourceForRG23_1()
        End With
    End Function

    Public Function fnGetOpBalForRG23_1() As DataTable
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .Criteria = strCriteria
            .Sdate = dtStartDate
            .Edate = dtEndDate
            Return .fnGetOpBalForRG23_1()
        End With
    End Function

    ''' <summary>
    ''' No Criteria is set here, so this class does not clear whatever Criteria an earlier method
    ''' put on the shared object before the call.
    ''' </summary>
    Public Function fnGetReportSourceForRG23_2() As DataTable
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .Sdate = dtStartDate
            .Edate = dtEndDate
            Return .fnGetReportSourceForRG23_2()
        End With
    End Function

    ''' <summary>
    ''' Takes the same inputs as fnGetReportSourceForRG23_2, again without setting Criteria.
    ''' </summary>
    Public Function fnGetOpBalForRG23_2() As DataTable
        With clsdl
            .DBName = strdbname
            .LoggedCompanyId = intCompanyID
            .Sdate = dtStartDate
            .Edate = dtEndDate
            Return .fnGetOpBalForRG23_2()
        End With
    End Function

    ''' <summary>
    ''' Creating the data-layer object here is what lets every method use clsdl without checking for
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        clsdl = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub
End Class
