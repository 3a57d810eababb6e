Imports SolleTix.Galnelin
Imports SolleTix.Galnelin.DataLayer
Imports System.Math
''' <summary>
''' Business layer for the sales analysis reports. Each method copies the filter properties it needs
''' onto the one data-layer instance and reshapes what comes back. Values set on that instance by an
''' earlier call stay there until a later call overwrites them.
''' </summary>
Public Class clsBLSalesAnalysis
    ''' <summary>
    ''' Created once in New and shared by every call on this object.
    ''' </summary>
    Dim clsDL As clsDataLayer
    ''' <summary>
    ''' Sent as DBName by every method in this class that calls the data layer, always before that
    ''' call. A String field starts as Nothing, so until DBName is set each data-layer call receives
    ''' Nothing as its database name.
    ''' </summary>
    Dim strdbname As String
    ''' <summary>
    ''' ValueType is compared against these three texts. Any other value gets no horizontal total
    ''' and no percentages.
    ''' </summary>
    Dim strExclude As String = "Exclude"
    ''' <summary>
    ''' Include is the only ValueType for which prcAttachHTotal appends two horizontal totals,
    ''' UnitsTotal and ValueTotal, instead of one column named Total. The party-item report computes
    ''' no percentages for it, because its percentage test accepts only Exclude and Only. The field
    ''' staff dispatch report tests only ShowPer, so it still runs its percentage routines for
    ''' Include.
    ''' </summary>
    Dim strInclude As String = "Include"
    ''' <summary>
    ''' With Only, the single Total column and the row percentages start from the first column named
    ''' Value plus the first range name, and the total-row percentages start from ValuePer plus that
    ''' name. Column percentages ignore this choice and always start from the first Units column.
    ''' </summary>
    Dim strOnly As String = "Only"
    ''' <summary>
    ''' Written by prcGetGrandTotal and read by prcCalcHTotPer and prcCalcVTotPer. It holds the last
    ''' report's value until the next prcGetGrandTotal call.
    ''' </summary>
    Dim dblGrandTotal As Double
    ''' <summary>
    ''' Backing field for ColPer. Only the party-item report and the field staff dispatch report
    ''' read it, when they choose between column and row percentages. As a Boolean it starts False,
    ''' so row percentages are used until a caller sets ColPer to True.
    ''' </summary>
    Dim blnCOLPer As Boolean
    ''' <summary>
    ''' Backing field for ValueType. It is never sent to the data layer. Only the local total and
    ''' percentage code compares it, so changing it between two report calls changes how this class
    ''' totals and scales the rows, not which rows the data layer returns.
    ''' </summary>
    Dim strValueType As String
    ''' <summary>
    ''' Backing field for BillPrefix. Only fnArrangeDataMonthly,
    ''' fnGetReportSourceForPartyItemWiseSales, fnGetReportSourceForPartyIGItemwiseSales and
    ''' fnGetReportSrcForSalesManWiseSales send it. Every other method leaves whatever prefix the
    ''' shared data layer already holds.
    ''' </summary>
    Dim strBillPrefix As String
    ''' <summary>
    ''' Public and writable from outside. It holds the same text as the second of the two form names
    ''' that fnGetReportSourceForDRCRAnalysis compares FormType with. That comparison uses its own
    ''' literal, so changing this field does not change which layout that method chooses.
    ''' </summary>
    Public pbstrAllExpenseAnalysis As String = "Income/Expense Analysis"
    ''' <summary>
    ''' The percentage and total routines compare ReportType with this exact text to choose the
    ''' sample dispatch stride.
    ''' </summary>
    Dim pbstrItemWiseFieldStaffWiseSampleDisp = "Item Wise Field Staff Wise Sample Dispatch"
    ''' <summary>
    ''' Sent as LoggedCompanyId by most methods and as CompanyId by fnGetDataSrcForStateCityArea.
    ''' Methods that set only the database name, Criteria or ItemType do not send it. Its value is 0
    ''' until CompanyID is set.
    ''' </summary>
    Dim intComID As Integer
    ''' <summary>
    ''' Sent as LoggedPeriodId by every method that sends the company as LoggedCompanyId.
    ''' fnGetDataSrcForStateCityArea sends the company without any period id, and the methods that
    ''' set only the database name, Criteria or ItemType send neither.
    ''' </summary>
    Dim intPeriodID As Integer
    ''' <summary>
    ''' Backing field for ShowPer. The same value is sent to the data layer and used here to pick
    ''' column indexes and strides. The setting in force when a report method starts therefore
    ''' decides both the shape the data layer returns and how this class indexes that shape.
    ''' </summary>
    Dim blnShowPer As Boolean
    ''' <summary>
    ''' Sent as Doc_ID by fnGetAllDataSourcesForPurchases, fnGetReportSourceForPendngSalesTax,
    ''' fnGetDataSourcesForSales and both tax summary methods. None of the period-merging report
    ''' methods sends it.
    ''' </summary>
    Dim intDocumentID As Integer
    ''' <summary>
    ''' Sent as ItemType by fnGetDataSourceForItem and fnGetAllDatasources only.
    ''' </summary>
    Dim strItemType As String
    ''' <summary>
    ''' Sent as StartDate by every merging report except the party-item report, and by both tax
    ''' summaries. fnGetReportSourceForPendngSalesTax sends it as Sdate. No method checks that it
    ''' comes before EndDate.
    ''' </summary>
    Dim dtStartDate As Date
    ''' <summary>
    ''' Sent under the name EndDate by every method that sends a start date, including the pending
    ''' sales tax call, which sends its start date as Sdate.
    ''' </summary>
    Dim dtEndDate As Date
    ''' <summary>
    ''' Sent as Criteria by most report methods and by fnGetBillPrefix. It goes out as text and is
    ''' never parsed or checked in this class.
    ''' </summary>
    Dim strCriteria As String
    ''' <summary>
    ''' Besides going to the data layer, FormType picks the amount-column layout in
    ''' fnGetReportSourceForDRCRAnalysis. There, two exact form names select the expense layout,
    ''' which has one fewer amount column per period than the other forms.
    ''' </summary>
    Dim strFormType As String
    ''' <summary>
    ''' Starts False, so a caller that never sets IsGroupCompany sends False from each of the six
    ''' methods that pass it.
    ''' </summary>
    Dim blnGroupCompany As Boolean = False
    Dim strMonthNames
    ''' <summary>
    ''' Sent as View, only by fnGetAllDatasources.
    ''' </summary>
    Dim strView As String
    ''' <summary>
    ''' Sent as Type, only by fnGetAllDatasources.
    ''' </summary>
    Dim strType As String
    ''' <summary>
    ''' Sent as IncludeExpenses by fnArrangeDataMonthly and fnGetReportSrcForSalesManWiseSales only.
    ''' </summary>
    Dim blnInclExp As Boolean
    ''' <summary>
    ''' Backing field for ReportType. fnGetReportSourceForItemWiseFieldStaffWiseDispatch does not
    ''' send it to the data layer, yet the total and percentage routines that method calls still
    ''' compare it with the sample dispatch text to choose their strides.
    ''' </summary>
    Dim strReportType As String
    ''' <summary>
    ''' Passed unchanged to the data layer. It is 0 unless a caller sets it.
    ''' </summary>
    Dim intRType As Integer = 0
    ''' <summary>
    ''' Sent as Deduct, together with ISNSV, by fnArrangeDataMonthly, the party-item report, the
    ''' field staff dispatch report and the salesman report. No other method sends either value.
    ''' </summary>
    Dim blnDeduct As Boolean
    Dim blnISNSV As Boolean
    ''' <summary>
    ''' Sent only by fnGetReportSourceForDRCRAnalysis.
    ''' </summary>
    Dim blnISAcPartyWise As Boolean
    ''' <summary>
    ''' Backing field for DateRange. The six merging methods send it to the data layer. The
    ''' party-item and dispatch reports, and every total and percentage routine except
    ''' prcGetGrandTotal, also read the "RangeName" of its first row to build the column names they
    ''' search for.
    ''' </summary>
    Dim dtDateRange As DataTable
    Dim blnWithExpense As Boolean
    Dim strFGRM As String
    ''' <summary>
    ''' Passed only to the tax summary call. It is 0 unless a caller sets it.
    ''' </summary>
    Dim intIncludeE As Integer = 0
    Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    ''' <summary>
    ''' True selects column percentages and False selects row percentages in the report methods.
    ''' </summary>
    Property ColPer() As Boolean
        Get
            Return blnCOLPer
        End Get
        Set(ByVal value As Boolean)
            blnCOLPer = value
        End Set
    End Property
    ''' <summary>
    ''' Expected to be "Include", "Exclude" or "Only". It decides which total columns are appended
    ''' and which columns start the percentages.
    ''' </summary>
    Property ValueType() As String
        Get
            Return strValueType
        End Get
        Set(ByVal value As String)
            strValueType = value
        End Set
    End Property
    Property BillPrefix() As String
        Get
            Return strBillPrefix
        End Get
        Set(ByVal value As String)
            strBillPrefix = value
        End Set
    End Property
    Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal value As Integer)
            intComID = value
        End Set
    End Property
    Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal value As Integer)
            intPeriodID = value
        End Set
    End Property
    ''' <summary>
    ''' Changes how many amount columns each period contributes. Every index and stride in the
    ''' report methods depends on it matching what the data layer returned.
    ''' </summary>
    Property ShowPer() As Boolean
        Get
            Return blnShowPer
        End Get
        Set(ByVal value As Boolean)
            blnShowPer = value
        End Set
    End Property
    Property DocumentID() As Integer
        Get
            Return intDocumentID
        End Get
        Set(ByVal value As Integer)
            intDocumentID = value
        End Set
    End Property
    Property Itemtype() As String
        Get
            Return strItemType
        End Get
        Set(ByVal value As String)
            strItemType = value
        End Set
    End Property
    Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
        End Set
    End Property
    Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property
    Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
    Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal value As String)
            strFormType = value
        End Set
    End Property
    Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCompany
        End Get
        Set(ByVal value As Boolean)
            blnGroupCompany = value
        End Set
    End Property
    Property MonthNames()
        Get
            Return strMonthNames
        End Get
        Set(ByVal value)
            strMonthNames = value
        End Set
    End Property
    Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal value As String)
            strView = value
        End Set
    End Property
    Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property
    Property IncludeExpenses() As Boolean
        Get
            Return blnInclExp
        End Get
        Set(ByVal value As Boolean)
            blnInclExp = value
        End Set
    End Property
    ''' <summary>
    ''' Passed to the data layer. It is also compared with the sample dispatch text to pick column
    ''' strides.
    ''' </summary>
    Property ReportType() As String
        Get
            Return strReportType
        End Get
        Set(ByVal value As String)
            strReportType = value
        End Set
    End Property
    Property RType() As Integer
        Get
            Return intRType
        End Get
        Set(ByVal value As Integer)
            intRType = value
        End Set
    End Property
    Property Deduct() As Boolean
        Get
            Return blnDeduct
        End Get
        Set(ByVal value As Boolean)
            blnDeduct = value
        End Set
    End Property
    Property ISNSV() As Boolean
        Get
            Return blnISNSV
        End Get
        Set(ByVal value As Boolean)
            blnISNSV = value
        End Set
    End Property
    Property ISAcPartyWise() As Boolean
        Get
            Return blnISAcPartyWise
        End Get
        Set(ByVal value As Boolean)
            blnISAcPartyWise = value
        End Set
    End Property
    ''' <summary>
    ''' Must hold at least one row with a "RangeName" column. The first range name locates the first
    ''' period column in every report that adds totals.
    ''' </summary>
    Property DateRange() As DataTable
        Get
            Return dtDateRange
        End Get
        Set(ByVal value As DataTable)
            dtDateRange = value
        End Set
    End Property
    Property WithExpense() As Boolean
        Get
            Return blnWithExpense
        End Get
        Set(ByVal value As Boolean)
            blnWithExpense = value
        End Set
    End Property
    Property FGRM() As String
        Get
            Return strFGRM
        End Get
        Set(ByVal value As String)
            strFGRM = value
        End Set
    End Property
    Property IncludeE() As Integer
        Get
            Return intIncludeE
        End Get
        Set(ByVal value As Integer)
            intIncludeE = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing instead of throwing on any data-layer error.
    ''' </summary>
    Function fnGetType() As DataTable
        ' The new empty table is only a placeholder. A successful call replaces it with whatever
        ' the data layer returns, and a failure replaces it with Nothing, so the empty table
        ' itself is never returned.
        Dim dtType As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                ' Only DBName is set before this call. Any other setting, such as a company id or
                ' dates left by an earlier report method, is still on the shared data layer while
                ' this call runs.
                dtType = .fnGetType
            End With
        Catch ex As Exception
            ' Every exception ends here, including one raised while setting DBName. Callers must
            ' therefore test the result for Nothing, not for an empty table.
            dtType = Nothing
        End Try
        Return dtType
    End Function
    ''' <summary>
    ''' Returns Nothing instead of throwing on any data-layer error.
    ''' </summary>
    Function fnGetDateRange() As DataTable
        Dim dtType As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                ' Same pattern as fnGetType. Only DBName is sent, and the data layer's table is
                ' returned as it comes, with no columns checked or added here.
                dtType = .fnGetDateRange
            End With
        Catch ex As Exception
            ' A failure gives Nothing, not an empty table.
            dtType = Nothing
        End Try
        Return dtType
    End Function
    ''' <summary>
    ''' Unlike most methods here, errors propagate to the caller. Only the first table of the result
    ''' is returned.
    ''' </summary>
    Function fnGetDataSourceForItem() As DataTable
        With clsDL
            .DBName = strdbname
            .ItemType = strItemType
            ' Tables(0) throws if the data layer returns a DataSet with no tables, and reading
            ' Tables on a Nothing result throws as well. Neither is caught, so both reach the
            ' caller. Any further tables in the DataSet are dropped from the result.
            Return .fnGetDataSourceForSalesAnalysisItems().Tables(0)
        End With
    End Function
    ''' <summary>
    ''' No Catch here, so data-layer errors reach the caller.
    ''' </summary>
    Function fnGetAllDataSourcesForPurchases() As DataSet
        With clsDL
            .DBName = strdbname
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = intDocumentID
            ' The DataSet is returned exactly as the data layer produced it, with no merging or
            ' defaults applied. Only four settings are written first: database name, period,
            ' company and document id.
            Return .fnGetAllDataSourcesForPurchases
        End With
    End Function
    ''' <summary>
    ''' Merges the per-period datasets from the data layer into the first one. Each later period's
    ''' four tables add their amount columns to the matching base table, with rows matched on the
    ''' leading key columns. Any failure returns Nothing.
    ''' </summary>
    Function fnArrangeDataMonthly() As DataSet
        Dim dtarr As New DataTable
        ' Filled by the data layer with one DataSet per period. Element 0 becomes dsReturn itself,
        ' so the DataSet handed to the caller is that same object, extended in place with the
        ' other periods' columns and rows.
        Dim dsTemp() As DataSet
        ' Unassigned until the data-layer call returns. On any later failure the Catch sets it to
        ' Nothing, so the caller never receives a partly merged DataSet.
        Dim dsReturn As DataSet
        Try
            With clsDL
                .DBName = strdbname
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Deduct = blnDeduct
                .ISNSV = blnISNSV
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .Criteria = strCriteria
                .ShowPer = blnShowPer
                .FormType = strFormType
                .RType = intRType
                .ReportType = strReportType
                .IncludeExpenses = blnInclExp
                .BillPrefix = strBillPrefix
                .IsGroupCompany = blnGroupCompany
                .DateRange = dtDateRange
                ' An empty array makes dsTemp(0) below throw, as does a Nothing result, and either
                ' way the method returns Nothing. A one-element array skips both merge loops and
                ' returns the base with only its defaults changed.
                dsTemp = .fnArrangeDataMonthly
                ' Element 0 is the base. Every later element is another period with the same
                ' four-table layout.
                dsReturn = dsTemp(0)
                ' With ShowPer each table carries four amount columns after its keys, and without
                ' it two. Table 0 has two key columns, table 1 three, and tables 2 and 3 four
                ' each.
                If blnShowPer Then
                    ' In this branch only defaults are set on the base. Its amount columns keep
                    ' whatever AllowDBNull setting the data layer gave them, unlike the branch
                    ' below, which rejects nulls.
                    With dsReturn.Tables(0)
                        ' The indexes are fixed. A base with fewer than four tables, or fewer
                        ' columns than these indexes, throws here and the method returns Nothing
                        ' before any merging starts.
                        .Columns(2).DefaultValue = 0
                        .Columns(3).DefaultValue = 0
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                    End With
                    With dsReturn.Tables(1)
                        .Columns(3).DefaultValue = 0
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(6).DefaultValue = 0
                    End With
                    With dsReturn.Tables(2)
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(6).DefaultValue = 0
                        .Columns(7).DefaultValue = 0
                    End With
                    With dsReturn.Tables(3)
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(6).DefaultValue = 0
                        .Columns(7).DefaultValue = 0
                    End With
                Else
                    ' Rejecting nulls here means rows added later must carry a value or the
                    ' default 0 in these base columns.
                    With dsReturn.Tables(0)
                        .Columns(2).DefaultValue = 0
                        .Columns(3).DefaultValue = 0
                        .Columns(2).AllowDBNull = False
                        .Columns(3).AllowDBNull = False
                    End With
                    With dsReturn.Tables(1)
                        .Columns(3).DefaultValue = 0
                        .Columns(4).DefaultValue = 0
                        .Columns(3).AllowDBNull = False
                        .Columns(4).AllowDBNull = False
                    End With
                    With dsReturn.Tables(2)
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(4).AllowDBNull = False
                        .Columns(5).AllowDBNull = False
                    End With
                    With dsReturn.Tables(3)
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(4).AllowDBNull = False
                        .Columns(5).AllowDBNull = False
                    End With
                End If
                ' These names are shared by every table and period. Each branch assigns them
                ' before use, so no value carries over from one table to the next.
                Dim strCol1 As String
                Dim strCol2 As String
                Dim strCol3 As String
                Dim strCol4 As String
                Dim strIKey1 As String
                Dim strIKey2 As String
                Dim strIKey3 As String
                Dim strIKey4 As String
                Dim i As Integer
                Dim k As Integer
                Dim j As Integer
                ' Points at the period row being merged. It is only read: its keys locate the base
                ' row, and its amount columns are copied into that row.
                Dim dwPrimaryRow As DataRow
                If blnShowPer Then
                    ' Only tables 0 to 3 are merged. Any further table in a period dataset is
                    ' skipped by the If chain.
                    For i = 1 To dsTemp.Length - 1
                        ' Inside this With, .Tables(j) is the period's table and
                        ' dsReturn.Tables(j) is the base being extended.
                        With dsTemp(i)
                            ' A period dataset with fewer than four tables adds no columns for
                            ' that period to the remaining base tables.
                            For j = 0 To .Tables.Count - 1
                                If j = 0 Then
                                    With .Tables(j)
                                        .Columns(2).DefaultValue = 0
                                        .Columns(3).DefaultValue = 0
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        ' The period's column names become the names of the base's
                                        ' new columns. Each period must therefore name its amount
                                        ' columns differently from the base and from every other
                                        ' period.
                                        strCol1 = .Columns(2).ColumnName
                                        strCol2 = .Columns(3).ColumnName
                                        strCol3 = .Columns(4).ColumnName
                                        strCol4 = .Columns(5).ColumnName
                                        ' The new base columns take their types from the period
                                        ' table and default to 0. A name that already exists in
                                        ' the base throws, and the method returns Nothing.
                                        With dsReturn.Tables(0).Columns
                                            ' The variable is reassigned after each Add. The
                                            ' column already added stays in the table, so four
                                            ' distinct DataColumn objects end up in the base.
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            ' Copying DataType gives each new base column the same
                                            ' type as the period column it mirrors, so the amounts
                                            ' copied below land in a column of their own type.
                                            col.DataType = dsTemp(i).Tables(j).Columns(2).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol3
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol4
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                        End With
                                        ' Table 0 is keyed on its first two columns.
                                        Dim colKey(1) As DataColumn
                                        ' Key names come from the base, but values are read from
                                        ' the period row under the same names. Every period's
                                        ' table 0 must therefore use the base's key column names,
                                        ' or the lookup throws and the report is Nothing.
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        ' Rows.Find below needs this key. Assigning it fails if
                                        ' the base already holds duplicates, and the Catch then
                                        ' returns Nothing.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        ' One slot per key column, filled in the same order as the
                                        ' PrimaryKey columns. Rows.Find expects its values in that
                                        ' order.
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(1)
                                        ' An empty period table skips this loop. Its four columns
                                        ' were already added with default 0, so every existing
                                        ' base row reads 0 for that period.
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            ' Key values are stored as strings for Rows.Find. A
                                            ' null key throws.
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            ' A key that repeats within one period passes the
                                            ' filter the second time, because the row added for
                                            ' its first occurrence is already in the view. The
                                            ' later row's amounts then overwrite the earlier ones.
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            With dsReturn.Tables(j)
                                                ' Single quotes in key values are doubled for the
                                                ' filter syntax. For example, A'B becomes 'A''B'.
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' AND [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "'"
                                                ' ToTable returns a copy, so it only tells whether
                                                ' the key exists. The live row comes from Rows.Find.
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    ' A key first seen in this period gets a new row.
                                                    ' Its columns for other periods take the default 0.
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        ' Amounts are copied as stored. With ShowPer these
                                                        ' new columns allow nulls, so a null amount in the
                                                        ' period row stays null in the base.
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                        dwBillRow(strCol3) = .Item(strCol3)
                                                        dwBillRow(strCol4) = .Item(strCol4)
                                                    End With
                                                    ' The added row joins the base table and its view at
                                                    ' once, so the next lookup in this loop already sees
                                                    ' it.
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    ' Find relies on the primary key assigned above and
                                                    ' on key values given in key order. The row it
                                                    ' returns belongs to the base table, so the writes
                                                    ' below change the report directly.
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    ' Only this period's four columns are written. The
                                                    ' columns of earlier periods in the same row keep
                                                    ' their values, so each base row ends up with one
                                                    ' group of four amounts per period.
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                End If
                                                ' Clearing the filter restores the full view for the
                                                ' next lookup.
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 1 Then
                                    ' Table 1 has three key columns, so its four amount columns
                                    ' sit at indexes 3 to 6, one place later than in table 0.
                                    With .Tables(j)
                                        .Columns(3).DefaultValue = 0
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        .Columns(6).DefaultValue = 0
                                        ' As with table 0, these names become new columns of base
                                        ' table 1 and must not already exist there.
                                        strCol1 = .Columns(3).ColumnName
                                        strCol2 = .Columns(4).ColumnName
                                        strCol3 = .Columns(5).ColumnName
                                        strCol4 = .Columns(6).ColumnName
                                        With dsReturn.Tables(1).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol3
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol4
                                            col.DataType = dsTemp(i).Tables(j).Columns(6).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                        End With
                                        ' Table 1 is keyed on its first three columns.
                                        Dim colKey(2) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        strIKey3 = dsReturn.Tables(j).Columns(2).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        colKey(2) = dsReturn.Tables(j).Columns(2)
                                        ' Assigning the key fails if the base already holds
                                        ' duplicate triples.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(2)
                                        ' Rows of the period's table 1 are merged one at a time. A
                                        ' triple seen twice in the same period updates one base
                                        ' row twice, and the later row's amounts are kept.
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            arrRowFind(2) = dwPrimaryRow(strIKey3)
                                            With dsReturn.Tables(j)
                                                ' Each of the three key values has its quotes
                                                ' doubled before it goes into the filter.
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "' AND [" & strIKey3 & "]='" & Replace(dwPrimaryRow(strIKey3), "'", "''") & "'"
                                                ' An empty result means neither the base nor any
                                                ' period merged so far held this triple. The new row
                                                ' then reads 0 in the columns of every earlier
                                                ' period.
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strIKey3) = arrRowFind(2)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                        dwBillRow(strCol3) = .Item(strCol3)
                                                        dwBillRow(strCol4) = .Item(strCol4)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strIKey3) = arrRowFind(2)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 2 Then
                                    ' Table 2 has four key columns, so with ShowPer its amount
                                    ' columns are at indexes 4 to 7. Its new base columns go into
                                    ' base table 2 through dsReturn.Tables(j).
                                    With .Tables(j)
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        .Columns(6).DefaultValue = 0
                                        .Columns(7).DefaultValue = 0
                                        strCol1 = .Columns(4).ColumnName
                                        strCol2 = .Columns(5).ColumnName
                                        strCol3 = .Columns(6).ColumnName
                                        strCol4 = .Columns(7).ColumnName
                                        ' Table 2 is keyed on its first four columns, and its
                                        ' amount columns start at index 4.
                                        With dsReturn.Tables(j).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol3
                                            col.DataType = dsTemp(i).Tables(j).Columns(6).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol4
                                            col.DataType = dsTemp(i).Tables(j).Columns(7).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                        End With
                                        ' Four key columns make a four-element key here.
                                        ' arrRowFind below is resized to match, so Rows.Find
                                        ' receives one value per key column.
                                        Dim colKey(3) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        strIKey3 = dsReturn.Tables(j).Columns(2).ColumnName
                                        strIKey4 = dsReturn.Tables(j).Columns(3).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        colKey(2) = dsReturn.Tables(j).Columns(2)
                                        colKey(3) = dsReturn.Tables(j).Columns(3)
                                        ' Assigning the key fails if the base already holds
                                        ' duplicate key sets.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(3)
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            arrRowFind(2) = dwPrimaryRow(strIKey3)
                                            arrRowFind(3) = dwPrimaryRow(strIKey4)
                                            With dsReturn.Tables(j)
                                                ' Each key is compared as quoted text, so a key
                                                ' value of 7 appears as '7' in the filter. A row is
                                                ' new to the base if any one of the four keys
                                                ' differs.
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "' and [" & strIKey3 & "]='" & Replace(dwPrimaryRow(strIKey3), "'", "''") & "' AND [" & strIKey4 & "]='" & Replace(dwPrimaryRow(strIKey4), "'", "''") & "'"
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strIKey3) = arrRowFind(2)
                                                        dwBillRow(strIKey4) = arrRowFind(3)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                        dwBillRow(strCol3) = .Item(strCol3)
                                                        dwBillRow(strCol4) = .Item(strCol4)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strIKey3) = arrRowFind(2)
                                                    dr(strIKey4) = arrRowFind(3)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 3 Then
                                    ' Table 3 follows the same layout as table 2, with four keys
                                    ' and then four amounts at indexes 4 to 7. Its new columns are
                                    ' added to base table 3 by explicit index.
                                    With .Tables(j)
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        .Columns(6).DefaultValue = 0
                                        .Columns(7).DefaultValue = 0
                                        strCol1 = .Columns(4).ColumnName
                                        strCol2 = .Columns(5).ColumnName
                                        strCol3 = .Columns(6).ColumnName
                                        strCol4 = .Columns(7).ColumnName
                                        ' Table 3 has the same four-key layout as table 2.
                                        With dsReturn.Tables(3).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol3
                                            col.DataType = dsTemp(i).Tables(j).Columns(6).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol4
                                            col.DataType = dsTemp(i).Tables(j).Columns(7).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                        End With
                                        Dim colKey(3) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        strIKey3 = dsReturn.Tables(j).Columns(2).ColumnName
                                        strIKey4 = dsReturn.Tables(j).Columns(3).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        colKey(2) = dsReturn.Tables(j).Columns(2)
                                        colKey(3) = dsReturn.Tables(j).Columns(3)
                                        ' No branch of this method resets these keys. When there
                                        ' is more than one period, the returned base tables still
                                        ' carry the primary keys assigned during the merge.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(3)
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            arrRowFind(2) = dwPrimaryRow(strIKey3)
                                            arrRowFind(3) = dwPrimaryRow(strIKey4)
                                            With dsReturn.Tables(j)
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "' and [" & strIKey3 & "]='" & Replace(dwPrimaryRow(strIKey3), "'", "''") & "' and [" & strIKey4 & "]='" & Replace(dwPrimaryRow(strIKey4), "'", "''") & "'"
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strIKey3) = arrRowFind(2)
                                                        dwBillRow(strIKey4) = arrRowFind(3)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                        dwBillRow(strCol3) = .Item(strCol3)
                                                        dwBillRow(strCol4) = .Item(strCol4)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strIKey3) = arrRowFind(2)
                                                    dr(strIKey4) = arrRowFind(3)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                End If
                            Next
                        End With
                    Next
                Else
                    ' Without ShowPer only two amount columns per table are carried over from each
                    ' period.
                    For i = 1 To dsTemp.Length - 1
                        With dsTemp(i)
                            For j = 0 To .Tables.Count - 1
                                If j = 0 Then
                                    With .Tables(j)
                                        ' Without ShowPer, table 0 carries two amount columns at
                                        ' indexes 2 and 3. For example, three periods leave base
                                        ' table 0 with 2 + 2 × 3 = 8 columns.
                                        .Columns(2).DefaultValue = 0
                                        .Columns(3).DefaultValue = 0
                                        strCol1 = .Columns(2).ColumnName
                                        strCol2 = .Columns(3).ColumnName
                                        With dsReturn.Tables(0).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(2).DataType
                                            col.DefaultValue = 0
                                            ' The added columns also reject nulls, so a period row
                                            ' lacking a value fails the merge instead of storing
                                            ' null.
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                        End With
                                        Dim colKey(1) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        ' Same two-column key as with ShowPer. It fails on
                                        ' existing duplicates.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(1)
                                        ' Each period row is located by its two key values and is
                                        ' either appended or updated in this period's two new
                                        ' columns.
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            With dsReturn.Tables(j)
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' AND [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "'"
                                                ' ToTable only tests for existence. Rows.Find
                                                ' returns the row to update.
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                    End With
                                                    ' New rows fill only the keys and this period's two
                                                    ' columns. Every other amount column takes its
                                                    ' default 0, which satisfies the null check set on
                                                    ' the base columns.
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 1 Then
                                    With .Tables(j)
                                        .Columns(3).DefaultValue = 0
                                        .Columns(4).DefaultValue = 0
                                        strCol1 = .Columns(3).ColumnName
                                        strCol2 = .Columns(4).ColumnName
                                        ' Unlike table 0, the new columns for tables 1 to 3 keep
                                        ' AllowDBNull at True, so a null amount from a later
                                        ' period is stored as null in them.
                                        With dsReturn.Tables(j).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                        End With
                                        Dim colKey(2) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        strIKey3 = dsReturn.Tables(j).Columns(2).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        colKey(2) = dsReturn.Tables(j).Columns(2)
                                        ' Table 1 is keyed on its first three columns.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(2)
                                        ' A triple first seen in a later period is appended. Base
                                        ' table 1 can therefore grow with every period, holding 0
                                        ' in the columns of the periods that lacked that triple.
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            arrRowFind(2) = dwPrimaryRow(strIKey3)
                                            With dsReturn.Tables(j)
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "' AND [" & strIKey3 & "]='" & Replace(dwPrimaryRow(strIKey3), "'", "''") & "'"
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strIKey3) = arrRowFind(2)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strIKey3) = arrRowFind(2)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 2 Then
                                    ' Table 2 has four keys, so its two amounts are at indexes 4
                                    ' and 5. For example, two periods leave base table 2 with 4 +
                                    ' 2 × 2 = 8 columns.
                                    With .Tables(j)
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        strCol1 = .Columns(4).ColumnName
                                        strCol2 = .Columns(5).ColumnName
                                        With dsReturn.Tables(j).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                        End With
                                        Dim colKey(3) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        strIKey3 = dsReturn.Tables(j).Columns(2).ColumnName
                                        strIKey4 = dsReturn.Tables(j).Columns(3).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        colKey(2) = dsReturn.Tables(j).Columns(2)
                                        colKey(3) = dsReturn.Tables(j).Columns(3)
                                        ' Table 2 is keyed on its first four columns.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(3)
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            arrRowFind(2) = dwPrimaryRow(strIKey3)
                                            arrRowFind(3) = dwPrimaryRow(strIKey4)
                                            With dsReturn.Tables(j)
                                                ' The four key conditions are joined with "and" and
                                                ' "AND", which the filter syntax treats alike. A
                                                ' single key that differs makes the period row new
                                                ' to the base.
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "' and [" & strIKey3 & "]='" & Replace(dwPrimaryRow(strIKey3), "'", "''") & "' AND [" & strIKey4 & "]='" & Replace(dwPrimaryRow(strIKey4), "'", "''") & "' "
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strIKey3) = arrRowFind(2)
                                                        dwBillRow(strIKey4) = arrRowFind(3)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strIKey3) = arrRowFind(2)
                                                    dr(strIKey4) = arrRowFind(3)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 3 Then
                                    ' Table 3 mirrors table 2 here too: four keys, then two
                                    ' amounts at indexes 4 and 5.
                                    With .Tables(j)
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        strCol1 = .Columns(4).ColumnName
                                        strCol2 = .Columns(5).ColumnName
                                        With dsReturn.Tables(j).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            .Add(col)
                                        End With
                                        Dim colKey(3) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        strIKey3 = dsReturn.Tables(j).Columns(2).ColumnName
                                        strIKey4 = dsReturn.Tables(j).Columns(3).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        colKey(2) = dsReturn.Tables(j).Columns(2)
                                        colKey(3) = dsReturn.Tables(j).Columns(3)
                                        ' Table 3 is keyed on its first four columns.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(3)
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            arrRowFind(2) = dwPrimaryRow(strIKey3)
                                            arrRowFind(3) = dwPrimaryRow(strIKey4)
                                            With dsReturn.Tables(j)
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "' and [" & strIKey3 & "]='" & Replace(dwPrimaryRow(strIKey3), "'", "''") & "' and [" & strIKey4 & "]='" & Replace(dwPrimaryRow(strIKey4), "'", "''") & "'"
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strIKey3) = arrRowFind(2)
                                                        dwBillRow(strIKey4) = arrRowFind(3)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strIKey3) = arrRowFind(2)
                                                    dr(strIKey4) = arrRowFind(3)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                End If
                            Next
                        End With
                    Next
                End If
            End With
        Catch ex As Exception
            ' Any exception ends here, from the data-layer call to a duplicate column name, a null
            ' key or a missing table. The caller cannot tell which step failed.
            dsReturn = Nothing
        End Try
        Return dsReturn
    End Function
    ''' <summary>
    ''' No Catch here, so data-layer errors reach the caller.
    ''' </summary>
    Function fnGetAllDatasources() As DataSet
        ' Passes ItemType, Type, View and the logged ids, and returns the sales register sources
        ' unchanged. No report filter such as the dates or Criteria is written before this call.
        With clsDL
            .DBName = strdbname
            .ItemType = strItemType
            .Type = strType
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .View = strView
            Return .fnGetAllDataSourcesForSalesRegister
        End With
    End Function
    ''' <summary>
    ''' Builds the DR/CR analysis table. The first returned table is the base, and each later
    ''' period's amount columns are appended to it, with rows matched on the first column. Any
    ''' failure returns Nothing.
    ''' </summary>
    Function fnGetReportSourceForDRCRAnalysis() As DataTable
        ' Replaced by the first table the data layer returns. The table handed back is that same
        ' object, extended with every later period's amount columns.
        Dim dtSource As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .Criteria = strCriteria
                .ReportType = strReportType
                .FormType = strFormType
                .ISAcPartyWise = blnISAcPartyWise
                .IsGroupCompany = blnGroupCompany
                .DateRange = dtDateRange
                .ShowPer = blnShowPer
                ' One table per period, indexed from 0. UBound gives the last index, so an array
                ' with a single table means no merging at all, and the base is returned with only
                ' its defaults changed.
                Dim dtMains() As DataTable
                ' Element 0 is the base. Every later element is one more period with the same
                ' layout.
                dtMains = .fnGetReportSourceForDRCRAnalysis
                ' An empty or Nothing array throws here, and the method returns Nothing.
                dtSource = dtMains(0)
                Dim i As Integer
                Dim j As Integer
                Dim strCol1 As String
                Dim strCol2 As String
                Dim strCol3 As String
                Dim strIKey As String
                ' The expense forms carry one amount column per period, or two with ShowPer. The
                ' other forms carry two, or three with ShowPer. The indexes used below must match
                ' what the data layer returns.
                If strFormType = "Expense Register Analysis" Or strFormType = "Income/Expense Analysis" Then
                    If blnShowPer = False Then
                        With dtSource
                            ' A default of 0 with nulls rejected makes an account missing from a
                            ' period read 0 instead of null.
                            .Columns(1).DefaultValue = 0
                            ' Rejecting nulls on the base throws at once if the data layer already
                            ' returned a null in this column, and the method then returns Nothing.
                            .Columns(1).AllowDBNull = False
                            ' i starts at 1 because element 0 is the base itself. With three
                            ' tables, two columns are added, so the base holds the key followed by
                            ' one amount column per period, in period order.
                            For i = 1 To UBound(dtMains)
                                With dtMains(i)
                                    .Columns(1).DefaultValue = 0
                                    .Columns(1).AllowDBNull = False
                                    strCol1 = .Columns(1).ColumnName
                                    ' Column names must be unique across periods, or Add throws
                                    ' and the method returns Nothing.
                                    With dtSource.Columns
                                        Dim col As DataColumn = New DataColumn
                                        col.ColumnName = strCol1
                                        col.DataType = dtMains(i).Columns(1).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                    End With
                                    ' A one-column key, re-assigned every period. Assigning it
                                    ' fails if the base already holds duplicate keys.
                                    Dim colKey(0) As DataColumn
                                    strIKey = dtSource.Columns(0).ColumnName
                                    colKey(0) = dtSource.Columns(0)
                                    ' Assigning the same one-column key again for each period
                                    ' succeeds as long as the base holds no duplicate or null
                                    ' keys. The key is never cleared, so the returned table keeps
                                    ' it.
                                    dtSource.PrimaryKey = colKey
                                    Dim dwPrimaryRow As DataRow
                                    Dim RecId As String
                                    ' A key that repeats within one period passes the filter the
                                    ' second time, because the row added for its first occurrence
                                    ' is already visible. The later row's amount is kept.
                                    For j = 0 To dtMains(i).Rows.Count - 1
                                        dwPrimaryRow = dtMains(i).Rows(j)
                                        ' The key is converted to String. A null key throws and
                                        ' the method returns Nothing.
                                        RecId = dwPrimaryRow(strIKey)
                                        With dtSource
                                            ' Single quotes in the key are doubled for the filter
                                            ' syntax.
                                            .DefaultView.RowFilter = "[" & strIKey & "]='" & Replace(RecId, "'", "''") & "'"
                                            ' ToTable returns a copy, so it only tests existence.
                                            ' The row to update comes from Rows.Find.
                                            If .DefaultView.ToTable.Rows.Count = 0 Then
                                                Dim dwBillRow As DataRow
                                                dwBillRow = dtSource.NewRow
                                                With dwPrimaryRow
                                                    ' A new row takes the key straight from the period
                                                    ' row, keeping its original type. An existing row is
                                                    ' located and rewritten through the String copy
                                                    ' RecId.
                                                    dwBillRow(strIKey) = .Item(strIKey)
                                                    dwBillRow(strCol1) = .Item(strCol1)
                                                End With
                                                dtSource.Rows.Add(dwBillRow)
                                            Else
                                                ' Find with a single value matches the one-column
                                                ' key assigned above.
                                                Dim dr As DataRow = .Rows.Find(RecId)
                                                dr(strIKey) = RecId
                                                ' Only this period's column is written. Earlier
                                                ' periods' amounts in the same row stay as they
                                                ' were, and a key absent from a period keeps 0
                                                ' there.
                                                dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                            End If
                                            ' Clearing the filter restores the full view for the
                                            ' next lookup.
                                            .DefaultView.RowFilter = ""
                                        End With
                                    Next

                                End With
                            Next
                        End With
                    Else
                        ' With ShowPer the expense forms carry two amount columns per period.
                        With dtSource
                            ' With ShowPer, expense forms carry amounts at indexes 1 and 2. For
                            ' example, three periods give a base of 1 + 2 × 3 = 7 columns.
                            .Columns(1).DefaultValue = 0
                            .Columns(2).DefaultValue = 0
                            .Columns(1).AllowDBNull = False
                            .Columns(2).AllowDBNull = False
                            For i = 1 To UBound(dtMains)
                                With dtMains(i)
                                    .Columns(1).DefaultValue = 0
                                    .Columns(2).DefaultValue = 0
                                    .Columns(1).AllowDBNull = False
                                    .Columns(2).AllowDBNull = False
                                    strCol1 = .Columns(1).ColumnName
                                    strCol2 = .Columns(2).ColumnName
                                    With dtSource.Columns
                                        Dim col As DataColumn = New DataColumn
                                        col.ColumnName = strCol1
                                        col.DataType = dtMains(i).Columns(1).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                        col = New DataColumn
                                        col.ColumnName = strCol2
                                        col.DataType = dtMains(i).Columns(2).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                    End With
                                    ' A one-column key. It fails on existing duplicates.
                                    Dim colKey(0) As DataColumn
                                    strIKey = dtSource.Columns(0).ColumnName
                                    colKey(0) = dtSource.Columns(0)
                                    dtSource.PrimaryKey = colKey
                                    Dim dwPrimaryRow As DataRow
                                    Dim RecId As String
                                    For j = 0 To dtMains(i).Rows.Count - 1
                                        dwPrimaryRow = dtMains(i).Rows(j)
                                        RecId = dwPrimaryRow(strIKey)
                                        With dtSource
                                            .DefaultView.RowFilter = "[" & strIKey & "]='" & Replace(RecId, "'", "''") & "'"
                                            If .DefaultView.ToTable.Rows.Count = 0 Then
                                                Dim dwBillRow As DataRow
                                                dwBillRow = dtSource.NewRow
                                                With dwPrimaryRow
                                                    dwBillRow(strIKey) = .Item(strIKey)
                                                    dwBillRow(strCol1) = .Item(strCol1)
                                                    dwBillRow(strCol2) = .Item(strCol2)
                                                End With
                                                dtSource.Rows.Add(dwBillRow)
                                            Else
                                                Dim dr As DataRow = .Rows.Find(RecId)
                                                dr(strIKey) = RecId
                                                dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                            End If
                                            .DefaultView.RowFilter = ""
                                        End With
                                    Next

                                End With
                            Next
                        End With
                    End If
                Else
                    ' Non-expense forms carry two amount columns per period without ShowPer.
                    If blnShowPer = False Then
                        With dtSource
                            ' Non-expense forms without ShowPer use indexes 1 and 2, the same
                            ' indexes as expense forms with ShowPer. The two cases differ only in
                            ' which test selects them.
                            .Columns(1).DefaultValue = 0
                            .Columns(2).DefaultValue = 0
                            .Columns(1).AllowDBNull = False
                            .Columns(2).AllowDBNull = False
                            For i = 1 To UBound(dtMains)
                                With dtMains(i)
                                    .Columns(1).DefaultValue = 0
                                    .Columns(2).DefaultValue = 0
                                    .Columns(1).AllowDBNull = False
                                    .Columns(2).AllowDBNull = False
                                    strCol1 = .Columns(1).ColumnName
                                    strCol2 = .Columns(2).ColumnName
                                    With dtSource.Columns
                                        Dim col As DataColumn = New DataColumn
                                        col.ColumnName = strCol1
                                        col.DataType = dtMains(i).Columns(1).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                        col = New DataColumn
                                        col.ColumnName = strCol2
                                        col.DataType = dtMains(i).Columns(2).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                    End With
                                    ' A one-column key. It fails on existing duplicates.
                                    Dim colKey(0) As DataColumn
                                    strIKey = dtSource.Columns(0).ColumnName
                                    colKey(0) = dtSource.Columns(0)
                                    dtSource.PrimaryKey = colKey
                                    Dim dwPrimaryRow As DataRow
                                    Dim RecId As String
                                    For j = 0 To dtMains(i).Rows.Count - 1
                                        dwPrimaryRow = dtMains(i).Rows(j)
                                        RecId = dwPrimaryRow(strIKey)
                                        With dtSource
                                            .DefaultView.RowFilter = "[" & strIKey & "]='" & Replace(RecId, "'", "''") & "'"
                                            If .DefaultView.ToTable.Rows.Count = 0 Then
                                                Dim dwBillRow As DataRow
                                                dwBillRow = dtSource.NewRow
                                                With dwPrimaryRow
                                                    dwBillRow(strIKey) = .Item(strIKey)
                                                    dwBillRow(strCol1) = .Item(strCol1)
                                                    dwBillRow(strCol2) = .Item(strCol2)
                                                End With
                                                dtSource.Rows.Add(dwBillRow)
                                            Else
                                                Dim dr As DataRow = .Rows.Find(RecId)
                                                dr(strIKey) = RecId
                                                dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                            End If
                                            .DefaultView.RowFilter = ""
                                        End With
                                    Next

                                End With
                            Next
                        End With
                    Else
                        ' Non-expense forms carry three amount columns per period with ShowPer.
                        With dtSource
                            ' With ShowPer, non-expense forms carry amounts at indexes 1 to 3. For
                            ' example, two periods give a base of 1 + 3 × 2 = 7 columns.
                            .Columns(1).DefaultValue = 0
                            .Columns(2).DefaultValue = 0
                            .Columns(3).DefaultValue = 0
                            .Columns(1).AllowDBNull = False
                            .Columns(2).AllowDBNull = False
                            .Columns(3).AllowDBNull = False
                            For i = 1 To UBound(dtMains)
                                With dtMains(i)
                                    .Columns(1).DefaultValue = 0
                                    .Columns(2).DefaultValue = 0
                                    .Columns(3).DefaultValue = 0
                                    .Columns(1).AllowDBNull = False
                                    .Columns(2).AllowDBNull = False
                                    .Columns(3).AllowDBNull = False
                                    strCol1 = .Columns(1).ColumnName
                                    strCol2 = .Columns(2).ColumnName
                                    strCol3 = .Columns(3).ColumnName
                                    With dtSource.Columns
                                        Dim col As DataColumn = New DataColumn
                                        col.ColumnName = strCol1
                                        col.DataType = dtMains(i).Columns(1).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                        col = New DataColumn
                                        col.ColumnName = strCol2
                                        col.DataType = dtMains(i).Columns(2).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                        col = New DataColumn
                                        col.ColumnName = strCol3
                                        col.DataType = dtMains(i).Columns(3).DataType
                                        col.DefaultValue = 0
                                        col.AllowDBNull = False
                                        .Add(col)
                                    End With
                                    ' A one-column key. It fails on existing duplicates.
                                    Dim colKey(0) As DataColumn
                                    strIKey = dtSource.Columns(0).ColumnName
                                    colKey(0) = dtSource.Columns(0)
                                    dtSource.PrimaryKey = colKey
                                    Dim dwPrimaryRow As DataRow
                                    Dim RecId As String
                                    For j = 0 To dtMains(i).Rows.Count - 1
                                        dwPrimaryRow = dtMains(i).Rows(j)
                                        RecId = dwPrimaryRow(strIKey)
                                        With dtSource
                                            .DefaultView.RowFilter = "[" & strIKey & "]='" & Replace(RecId, "'", "''") & "'"
                                            If .DefaultView.ToTable.Rows.Count = 0 Then
                                                Dim dwBillRow As DataRow
                                                dwBillRow = dtSource.NewRow
                                                With dwPrimaryRow
                                                    dwBillRow(strIKey) = .Item(strIKey)
                                                    dwBillRow(strCol1) = .Item(strCol1)
                                                    dwBillRow(strCol2) = .Item(strCol2)
                                                    dwBillRow(strCol3) = .Item(strCol3)
                                                End With
                                                dtSource.Rows.Add(dwBillRow)
                                            Else
                                                Dim dr As DataRow = .Rows.Find(RecId)
                                                dr(strIKey) = RecId
                                                dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                            End If
                                            .DefaultView.RowFilter = ""
                                        End With
                                    Next

                                End With
                            Next
                        End With
                    End If
                End If
            End With
        Catch ex As Exception
            ' Any failure in the call or the merge returns Nothing. No partly merged table is
            ' returned.
            dtSource = Nothing
        End Try
        Return dtSource
    End Function
    ''' <summary>
    ''' Builds the party/item-wise sales report. It merges every period's party-item table into the
    ''' first one and every period's unit table into the first unit table. It then adds a total row
    ''' and horizontal totals, adds percentages for Exclude or Only with ShowPer, and finally
    ''' appends the unit rows. Any failure returns Nothing.
    ''' </summary>
    Function fnGetReportSourceForPartyItemWiseSales() As DataTable

        Dim dtSource As New DataTable
        ' Receives the first period's unit table. Later periods' unit columns are merged into it,
        ' and the final Merge appends its rows to the report.
        Dim dtSourceUnit As New DataTable

        Try
            With clsDL
                .DBName = strdbname
                ' No StartDate or EndDate is set in this method, so the data layer uses whatever
                ' dates an earlier call left on it.
                .Deduct = blnDeduct
                .ISNSV = blnISNSV
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .FormType = strFormType
                .Criteria = strCriteria
                .RType = intRType
                .FormType = strFormType
                .ReportType = strReportType
                .IsGroupCompany = blnGroupCompany
                .DateRange = dtDateRange
                .ShowPer = blnShowPer
                .BillPrefix = strBillPrefix
                Dim dtMains(,) As DataTable
                ' The data layer returns a two-dimensional array. The first index is the period,
                ' and the second is 0 for the party-item table and 1 for the unit table.
                dtMains = .fnGetReportSourceForPartyItemWiseSales
                Dim i As Integer
                Dim j As Integer
                Dim strCol1 As String
                Dim strCol2 As String
                Dim strCol3 As String
                Dim strIKey As String
                Dim strIKey1 As String
                Dim dwPrimaryRow As DataRow
                Dim RecId1 As String
                ' The two branches differ only in how many amount columns each period brings:
                ' three per table without ShowPer and five with it.
                If blnShowPer = False Then

                    ' UBound without a dimension argument gives the upper bound of the first
                    ' index, so this loop walks the periods.
                    For i = 0 To UBound(dtMains)
                        ' For each period the party-item table, j = 0, is handled before the unit
                        ' table, j = 1. The two tables never share columns or keys until the final
                        ' Merge.
                        For j = 0 To 1
                            Select Case j
                                Case 0
                                    ' The first period's table becomes the base. Its key columns
                                    ' default to "" and its amount columns to 0, so rows added
                                    ' later, including the total row, never hold nulls.
                                    If i = 0 And j = 0 Then
                                        dtSource = dtMains(i, j)
                                        With dtSource
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            ' Amounts sit at indexes 2 to 4, after party and item.
                                            ' For example, three periods give 2 + 3 × 3 = 11
                                            ' columns before the totals are added.
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                        End With
                                    Else
                                        ' Each later period adds its three amount columns to the
                                        ' base. Their names must differ from every existing
                                        ' column, or Add throws and the report comes back as
                                        ' Nothing.
                                        With dtMains(i, j)
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                            strCol1 = .Columns(2).ColumnName
                                            strCol2 = .Columns(3).ColumnName
                                            strCol3 = .Columns(4).ColumnName
                                            With dtSource.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(3).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol3
                                                col.DataType = dtMains(i, j).Columns(4).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            ' Party and item, the first two columns, form the key
                                            ' used by Rows.Find. Assigning it fails if the base
                                            ' already holds a duplicate pair.
                                            Dim colKey(1) As DataColumn
                                            ' Names come from the base, while values are read from
                                            ' the period row under those names. Every period must
                                            ' therefore reuse the base's party and item column
                                            ' names.
                                            strIKey1 = dtSource.Columns(0).ColumnName
                                            strIKey = dtSource.Columns(1).ColumnName
                                            colKey(0) = dtSource.Columns(0)
                                            colKey(1) = dtSource.Columns(1)
                                            dtSource.PrimaryKey = colKey
                                            Dim arrRowFind(1) As String
                                            ' An empty period table skips this loop. Its three
                                            ' columns were added above with default 0, so they
                                            ' read 0 in every base row.
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                ' Keys are converted to String. A null key value
                                                ' throws, and the method returns Nothing.
                                                arrRowFind(0) = dwPrimaryRow(strIKey1)
                                                arrRowFind(1) = dwPrimaryRow(strIKey)
                                                With dtSource
                                                    ' Single quotes inside key values are doubled for
                                                    ' the filter syntax. For example, A'B becomes
                                                    ' 'A''B'.
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(arrRowFind(0), "'", "''") & "' AND [" & strIKey & "]='" & Replace(arrRowFind(1), "'", "''") & "'"
                                                    ' ToTable returns a copy, so it only tells whether
                                                    ' the pair exists. The live row to update comes from
                                                    ' Rows.Find.
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        ' A party-item pair first seen in a later period
                                                        ' gets a new row. Its columns for earlier periods
                                                        ' take the default 0.
                                                        dwBillRow = dtSource.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = arrRowFind(0)
                                                            dwBillRow(strIKey) = arrRowFind(1)
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                            dwBillRow(strCol3) = .Item(strCol3)
                                                        End With
                                                        ' The new row is visible to the next filter at once,
                                                        ' so a pair that repeats later in the same period
                                                        ' takes the update path.
                                                        dtSource.Rows.Add(dwBillRow)
                                                    Else
                                                        ' Rows.Find takes the two strings in key order,
                                                        ' party first and then item, matching the order of
                                                        ' colKey.
                                                        Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                        dr(strIKey1) = arrRowFind(0)
                                                        dr(strIKey) = arrRowFind(1)
                                                        ' Only this period's three columns are written.
                                                        ' Columns of earlier periods in the same row keep
                                                        ' their values.
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                        dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    End If
                                                    ' Clearing the filter restores the full view for the
                                                    ' next lookup and for later readers of DefaultView.
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        ' The key is dropped after each period. It is re-assigned
                                        ' on the next one, and with no key the total row and the
                                        ' later Merge are not checked against it.
                                        dtSource.PrimaryKey = Nothing
                                    End If
                                Case 1
                                    If i = 0 And j = 1 Then
                                        ' The first unit table becomes the unit base. Its single
                                        ' key column defaults to "" and its amounts to 0.
                                        dtSourceUnit = dtMains(i, j)
                                        With dtSourceUnit
                                            .Columns(0).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                        End With
                                    Else
                                        ' Unit tables are keyed on their first column only, and
                                        ' their amount columns start at index 1.
                                        With dtMains(i, j)
                                            ' Unit tables have one key column, so their amounts
                                            ' sit at indexes 1 to 3, one place earlier than in the
                                            ' party-item table.
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            strCol1 = .Columns(1).ColumnName
                                            strCol2 = .Columns(2).ColumnName
                                            strCol3 = .Columns(3).ColumnName
                                            With dtSourceUnit.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(1).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol3
                                                col.DataType = dtMains(i, j).Columns(3).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            ' A one-column key. Assigning it fails when the unit
                                            ' base already holds a duplicate value.
                                            Dim colKey(0) As DataColumn
                                            strIKey1 = dtSourceUnit.Columns(0).ColumnName
                                            colKey(0) = dtSourceUnit.Columns(0)
                                            ' The key is built again for each period from the unit
                                            ' base's first column, and dropped once the period's
                                            ' rows are merged.
                                            dtSourceUnit.PrimaryKey = colKey
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                ' A null unit key fails the String conversion, and
                                                ' the method returns Nothing.
                                                RecId1 = dwPrimaryRow(strIKey1)
                                                With dtSourceUnit
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(RecId1, "'", "''") & "'"
                                                    ' The copy from ToTable only tests for existence.
                                                    ' Updates go through the row returned by Rows.Find.
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        dwBillRow = dtSourceUnit.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = RecId1
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                            dwBillRow(strCol3) = .Item(strCol3)
                                                        End With
                                                        dtSourceUnit.Rows.Add(dwBillRow)
                                                    Else
                                                        ' Find with one value matches the one-column unit
                                                        ' key.
                                                        Dim dr As DataRow = .Rows.Find(RecId1)
                                                        dr(strIKey1) = RecId1
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                        dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    End If
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        dtSourceUnit.PrimaryKey = Nothing
                                    End If
                            End Select
                        Next
                    Next
                Else

                    ' With ShowPer each period carries five amount columns in the party-item table
                    ' and five in the unit table.
                    For i = 0 To UBound(dtMains)
                        For j = 0 To 1
                            Select Case j
                                Case 0
                                    ' The first period is the base. All five amount columns
                                    ' default to 0 and reject nulls.
                                    If i = 0 And j = 0 Then
                                        ' With ShowPer the party-item amounts run from index 2 to
                                        ' 6. For example, two periods give 2 + 5 × 2 = 12 columns
                                        ' before the totals.
                                        dtSource = dtMains(i, j)
                                        With dtSource
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(5).DefaultValue = 0
                                            .Columns(6).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                            .Columns(5).AllowDBNull = False
                                            .Columns(6).AllowDBNull = False
                                        End With
                                    Else
                                        With dtMains(i, j)
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(5).DefaultValue = 0
                                            .Columns(6).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                            .Columns(5).AllowDBNull = False
                                            .Columns(6).AllowDBNull = False
                                            strCol1 = .Columns(2).ColumnName
                                            strCol2 = .Columns(3).ColumnName
                                            strCol3 = .Columns(4).ColumnName
                                            ' Declared inside this With block, so strCol4 and
                                            ' strCol5 exist only for this period's merge.
                                            Dim strCol4 = .Columns(5).ColumnName
                                            Dim strCol5 = .Columns(6).ColumnName
                                            With dtSource.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(3).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol3
                                                col.DataType = dtMains(i, j).Columns(4).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol4
                                                col.DataType = dtMains(i, j).Columns(5).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol5
                                                col.DataType = dtMains(i, j).Columns(6).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            ' Same two-column key as without percentages. It fails
                                            ' on existing duplicate pairs.
                                            Dim colKey(1) As DataColumn
                                            strIKey1 = dtSource.Columns(0).ColumnName
                                            strIKey = dtSource.Columns(1).ColumnName
                                            colKey(0) = dtSource.Columns(0)
                                            colKey(1) = dtSource.Columns(1)
                                            dtSource.PrimaryKey = colKey
                                            Dim arrRowFind(1) As String
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                arrRowFind(0) = dwPrimaryRow(strIKey1)
                                                arrRowFind(1) = dwPrimaryRow(strIKey)
                                                With dtSource
                                                    ' Quotes are doubled as in the branch without
                                                    ' percentages.
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(arrRowFind(0), "'", "''") & "' AND [" & strIKey & "]='" & Replace(arrRowFind(1), "'", "''") & "'"
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        dwBillRow = dtSource.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = arrRowFind(0)
                                                            dwBillRow(strIKey) = arrRowFind(1)
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                            dwBillRow(strCol3) = .Item(strCol3)
                                                            dwBillRow(strCol4) = .Item(strCol4)
                                                            dwBillRow(strCol5) = .Item(strCol5)
                                                        End With
                                                        dtSource.Rows.Add(dwBillRow)
                                                    Else
                                                        Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                        dr(strIKey1) = arrRowFind(0)
                                                        dr(strIKey) = arrRowFind(1)
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                        dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                        dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                        dr(strCol5) = dwPrimaryRow.Item(strCol5)
                                                    End If
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        ' The key is dropped after each period, as in the branch
                                        ' without percentages.
                                        dtSource.PrimaryKey = Nothing
                                    End If
                                Case 1
                                    If i = 0 And j = 1 Then
                                        ' With ShowPer the unit base has five amounts, at indexes
                                        ' 1 to 5.
                                        dtSourceUnit = dtMains(i, j)
                                        With dtSourceUnit
                                            .Columns(0).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(5).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                            .Columns(5).AllowDBNull = False
                                        End With
                                    Else
                                        With dtMains(i, j)
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(5).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                            .Columns(5).AllowDBNull = False
                                            strCol1 = .Columns(1).ColumnName
                                            strCol2 = .Columns(2).ColumnName
                                            strCol3 = .Columns(3).ColumnName
                                            Dim strCol4 = .Columns(4).ColumnName
                                            Dim strCol5 = .Columns(5).ColumnName
                                            With dtSourceUnit.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(1).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol3
                                                col.DataType = dtMains(i, j).Columns(3).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol4
                                                col.DataType = dtMains(i, j).Columns(4).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol5
                                                col.DataType = dtMains(i, j).Columns(5).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            Dim colKey(0) As DataColumn
                                            strIKey1 = dtSourceUnit.Columns(0).ColumnName
                                            colKey(0) = dtSourceUnit.Columns(0)
                                            dtSourceUnit.PrimaryKey = colKey
                                            ' Each unit row is matched on its first column alone.
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                RecId1 = dwPrimaryRow(strIKey1)
                                                With dtSourceUnit
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(RecId1, "'", "''") & "'"
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        dwBillRow = dtSourceUnit.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = RecId1
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                            dwBillRow(strCol3) = .Item(strCol3)
                                                            dwBillRow(strCol4) = .Item(strCol4)
                                                            dwBillRow(strCol5) = .Item(strCol5)
                                                        End With
                                                        dtSourceUnit.Rows.Add(dwBillRow)
                                                    Else
                                                        Dim dr As DataRow = .Rows.Find(RecId1)
                                                        dr(strIKey1) = RecId1
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                        dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                        dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                        dr(strCol5) = dwPrimaryRow.Item(strCol5)
                                                    End If
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        dtSourceUnit.PrimaryKey = Nothing
                                    End If
                            End Select
                        Next
                    Next
                End If
                ' With no primary key, Merge at the end appends the unit rows as new rows instead
                ' of matching them to existing party-item rows.
                dtSource.PrimaryKey = Nothing
                dtSourceUnit.PrimaryKey = Nothing
                Dim iColIndex As Integer = -1
                Dim strColName As String = ""
                Dim strSumColName As String = ""
                Dim dblCompColVal As Double = 0.0
                ' Period columns are named by a prefix plus the range name, so range "Apr" gives
                ' "UnitsApr". Only the first range is needed to find where the period columns
                ' start.
                Dim strRangeName As String = dtDateRange.Rows(0).Item("RangeName")
                ' Created before the sums but added only after them, so Compute never includes the
                ' total row in its own column sums.
                Dim dwTotalRow As DataRow = dtSource.NewRow
                ' The label goes into the first key column. The second key column takes its
                ' default "".
                dwTotalRow(0) = "Total :"
                ' Column names are compared exactly, so the data layer must name the first
                ' period's units column "Units" followed by the first range name.
                For i = 0 To dtSource.Columns.Count - 1
                    If dtSource.Columns(i).ColumnName = "Units" & strRangeName Then
                        iColIndex = i
                        Exit For
                    End If
                Next
                ' With ShowPer each period spans five columns, and only the first and third of
                ' each group are summed. Without it, each period spans three columns and the first
                ' two are summed. If no "Units" column is found, iColIndex stays -1, Columns(-1)
                ' throws and the method returns Nothing.
                If blnShowPer Then
                    ' Worked example with ShowPer: two periods at indexes 2 to 11 give i = 2 and
                    ' 7. Columns 2, 4, 7 and 9 are summed, and the rest of the total row keeps its
                    ' default 0.
                    For i = iColIndex To dtSource.Columns.Count - 1 Step 5
                        If i > dtSource.Columns.Count - 1 Then Exit For
                        strColName = dtSource.Columns(i).ColumnName
                        strSumColName = "sum(" & strColName & ")"
                        ' Compute returns DBNull when there is nothing to sum, and that becomes 0.
                        dblCompColVal = IIf(IsDBNull(dtSource.Compute(strSumColName, "")), 0.0, dtSource.Compute(strSumColName, ""))
                        dwTotalRow(strColName) = dblCompColVal
                        ' Index i + 2 throws if the last group has fewer than three columns, and
                        ' the method returns Nothing.
                        strColName = dtSource.Columns(i + 2).ColumnName
                        strSumColName = "sum(" & strColName & ")"
                        dblCompColVal = IIf(IsDBNull(dtSource.Compute(strSumColName, "")), 0.0, dtSource.Compute(strSumColName, ""))
                        dwTotalRow(strColName) = dblCompColVal
                    Next
                Else
                    ' Worked example without ShowPer: three periods at indexes 2 to 10 give i = 2,
                    ' 5 and 8. Columns 2, 3, 5, 6, 8 and 9 are summed, and columns 4, 7 and 10
                    ' stay 0 in the total row.
                    For i = iColIndex To dtSource.Columns.Count - 1 Step 3
                        If i > dtSource.Columns.Count - 1 Then Exit For
                        strColName = dtSource.Columns(i).ColumnName
                        strSumColName = "sum(" & strColName & ")"
                        dblCompColVal = IIf(IsDBNull(dtSource.Compute(strSumColName, "")), 0.0, dtSource.Compute(strSumColName, ""))
                        dwTotalRow(strColName) = dblCompColVal
                        strColName = dtSource.Columns(i + 1).ColumnName
                        strSumColName = "sum(" & strColName & ")"
                        dblCompColVal = IIf(IsDBNull(dtSource.Compute(strSumColName, "")), 0.0, dtSource.Compute(strSumColName, ""))
                        dwTotalRow(strColName) = dblCompColVal
                    Next
                End If
                ' The total row must be added before the horizontal totals and percentages,
                ' because they read it as the last row.
                dtSource.Rows.Add(dwTotalRow)
                ' For Exclude or Only this appends Total, and for Include it appends UnitsTotal
                ' and ValueTotal. Being expression columns, they compute the total row's
                ' horizontal total from the sums just written.
                prcAttachHTotal(dtSource)
                ' Percentages are computed only for Exclude or Only combined with ShowPer. Include
                ' keeps the raw totals.
                If (strValueType = strExclude Or strValueType = strOnly) And blnShowPer Then
                    If blnCOLPer Then
                        ' Order matters. The column or row percentages need the last column to
                        ' still be the horizontal total, the grand total is read from that same
                        ' cell, and only then are "%" and the total-row percentages added.
                        prcCalcColPercentage(dtSource)
                        prcGetGrandTotal(dtSource)
                        prcCalcHTotPer(dtSource)
                        prcCalcVTotPer(dtSource)
                    Else
                        ' The row-percentage branch uses the same call order as the column branch,
                        ' so the grand total is read only after the percentages are written.
                        prcCalcRowPercentage(dtSource)
                        prcGetGrandTotal(dtSource)
                        prcCalcHTotPer(dtSource)
                        prcCalcVTotPer(dtSource)

                    End If
                End If
                ' SR is set only on the total row. Every other row, including the merged unit
                ' rows, keeps SR null.
                dtSource.Columns.Add("SR", GetType(Char))
                ' The total row is still the last row here, because the unit rows are merged only
                ' afterwards.
                dtSource.Rows(dtSource.Rows.Count - 1)("SR") = "Z"
                ' Merge adds any unit-table column missing from dtSource, so the result holds both
                ' layouts side by side.
                dtSource.Merge(dtSourceUnit)

            End With
        Catch ex As Exception
            ' Every failure, from the data-layer call to the final Merge, returns Nothing.
            dtSource = Nothing
        End Try
        Return dtSource
    End Function
    ''' <summary>
    ''' Builds the party and item-group report from one table per period. Keys sit at columns 0 to 2
    ''' and amounts start at column 3, five per period with ShowPer and three without. Each later
    ''' period's amounts are appended as new columns of the first table. Unlike the party-item
    ''' report, it adds no total row, horizontal totals or percentages, and any failure returns
    ''' Nothing.
    ''' </summary>
    Function fnGetReportSourceForPartyIGItemwiseSales() As DataTable
        Dim dtSource As New DataTable
        Dim dtSourceUnit As New DataTable
        Dim dtSourceTotal As New DataTable
        Dim dtCompareTotal As New DataTable
        ' One table per period. Element 0 becomes the returned table, so the caller receives that
        ' object extended in place.
        Dim dtMains() As DataTable

        Try
            With clsDL
                .DBName = strdbname
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .FormType = strFormType
                .Criteria = strCriteria
                .RType = intRType
                .ReportType = strReportType
                .DateRange = dtDateRange
                .BillPrefix = strBillPrefix
                .ShowPer = blnShowPer
                .FormType = strFormType
                .IsGroupCompany = blnGroupCompany
                dtMains = .fnGetReportSourceForPartyIGItemwiseSales
                ' An empty or Nothing array throws here, and the Catch returns Nothing.
                dtSource = dtMains(0)
                Dim i As Integer
                Dim j As Integer
                Dim strKey1 As String
                Dim strKey2 As String
                Dim strKey3 As String
                Dim strCol1 As String
                Dim strCol2 As String
                Dim strCol3 As String
                Dim strCol4 As String
                Dim strCol5 As String
                If blnShowPer = True Then
                    With dtSource
                        ' With ShowPer, amounts sit at indexes 3 to 7. For example, two periods
                        ' give 3 + 5 × 2 = 13 columns.
                        .Columns(3).DefaultValue = 0
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(6).DefaultValue = 0
                        .Columns(7).DefaultValue = 0
                        .Columns(3).AllowDBNull = False
                        .Columns(4).AllowDBNull = False
                        .Columns(5).AllowDBNull = False
                        .Columns(6).AllowDBNull = False
                        .Columns(7).AllowDBNull = False
                        For i = 1 To UBound(dtMains)
                            With dtMains(i)
                                .Columns(3).DefaultValue = 0
                                .Columns(4).DefaultValue = 0
                                .Columns(5).DefaultValue = 0
                                .Columns(6).DefaultValue = 0
                                .Columns(7).DefaultValue = 0
                                .Columns(3).AllowDBNull = False
                                .Columns(4).AllowDBNull = False
                                .Columns(5).AllowDBNull = False
                                .Columns(6).AllowDBNull = False
                                .Columns(7).AllowDBNull = False
                                strCol1 = .Columns(3).ColumnName
                                strCol2 = .Columns(4).ColumnName
                                strCol3 = .Columns(5).ColumnName
                                strCol4 = .Columns(6).ColumnName
                                strCol5 = .Columns(7).ColumnName
                                With dtSource.Columns
                                    Dim col As DataColumn = New DataColumn
                                    col.ColumnName = strCol1
                                    col.DataType = dtMains(i).Columns(3).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                    col = New DataColumn
                                    col.ColumnName = strCol2
                                    col.DataType = dtMains(i).Columns(4).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                    col = New DataColumn
                                    col.ColumnName = strCol3
                                    col.DataType = dtMains(i).Columns(5).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                    col = New DataColumn
                                    col.ColumnName = strCol4
                                    col.DataType = dtMains(i).Columns(6).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                    col = New DataColumn
                                    col.ColumnName = strCol5
                                    col.DataType = dtMains(i).Columns(7).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                End With
                                Dim colKey(2) As DataColumn
                                ' Three key names are read, but the existence filter and Rows.Find
                                ' below use only the first. The other two are only copied into the
                                ' matched or new row.
                                strKey1 = dtSource.Columns(0).ColumnName
                                strKey2 = dtSource.Columns(1).ColumnName
                                strKey3 = dtSource.Columns(2).ColumnName
                                colKey(0) = dtSource.Columns(0)
                                dtSource.PrimaryKey = colKey
                                Dim dwPrimaryRow As DataRow
                                Dim RecId As String
                                Dim RecId1 As String
                                Dim RecId2 As String
                                For j = 0 To dtMains(i).Rows.Count - 1
                                    dwPrimaryRow = dtMains(i).Rows(j)
                                    ' The first two keys are converted to String directly, so a
                                    ' null in either throws. The third goes through IIf, which
                                    ' turns a null into an empty string.
                                    RecId = dwPrimaryRow(strKey1)
                                    RecId1 = dwPrimaryRow(strKey2)
                                    RecId2 = IIf(IsDBNull(dwPrimaryRow(strKey3)), "", dwPrimaryRow(strKey3))
                                    With dtSource
                                        ' Rows are matched on the first key column alone. Period
                                        ' rows that share it but differ in the other keys all land
                                        ' on one base row, and the last of them wins.
                                        .DefaultView.RowFilter = "[" & strKey1 & "]='" & Replace(RecId, "'", "''") & "'"
                                        If .DefaultView.ToTable.Rows.Count = 0 Then
                                            Dim dwBillRow As DataRow
                                            dwBillRow = dtSource.NewRow
                                            With dwPrimaryRow
                                                dwBillRow(strKey1) = RecId
                                                dwBillRow(strKey2) = RecId1
                                                ' A new row takes all three keys from the period
                                                ' row, with a null third key stored as an empty
                                                ' string.
                                                dwBillRow(strKey3) = RecId2
                                                dwBillRow(strCol1) = .Item(strCol1)
                                                dwBillRow(strCol2) = .Item(strCol2)
                                                dwBillRow(strCol3) = .Item(strCol3)
                                                dwBillRow(strCol4) = .Item(strCol4)
                                                dwBillRow(strCol5) = .Item(strCol5)
                                            End With
                                            dtSource.Rows.Add(dwBillRow)
                                        Else
                                            Dim dr As DataRow = .Rows.Find(RecId)
                                            ' The matched row's second and third keys are
                                            ' overwritten with this period's values, along with
                                            ' its amounts.
                                            dr(strKey1) = RecId
                                            dr(strKey2) = RecId1
                                            dr(strKey3) = RecId2
                                            dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                            dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                            dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                            dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                            dr(strCol5) = dwPrimaryRow.Item(strCol5)
                                        End If

                                        .DefaultView.RowFilter = ""
                                    End With
                                Next
                            End With
                        Next
                    End With
                Else
                    With dtSource
                        ' Without ShowPer, amounts sit at indexes 3 to 5. For example, three
                        ' periods give 3 + 3 × 3 = 12 columns.
                        .Columns(3).DefaultValue = 0
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(3).AllowDBNull = False
                        .Columns(4).AllowDBNull = False
                        .Columns(5).AllowDBNull = False
                        For i = 1 To UBound(dtMains)
                            With dtMains(i)
                                .Columns(3).DefaultValue = 0
                                .Columns(4).DefaultValue = 0
                                .Columns(5).DefaultValue = 0
                                .Columns(3).AllowDBNull = False
                                .Columns(4).AllowDBNull = False
                                .Columns(5).AllowDBNull = False
                                strCol1 = .Columns(3).ColumnName
                                strCol2 = .Columns(4).ColumnName
                                strCol3 = .Columns(5).ColumnName
                                With dtSource.Columns
                                    Dim col As DataColumn = New DataColumn
                                    col.ColumnName = strCol1
                                    col.DataType = dtMains(i).Columns(3).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                    col = New DataColumn
                                    col.ColumnName = strCol2
                                    col.DataType = dtMains(i).Columns(4).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                    col = New DataColumn
                                    col.ColumnName = strCol3
                                    col.DataType = dtMains(i).Columns(5).DataType
                                    col.DefaultValue = 0
                                    col.AllowDBNull = False
                                    .Add(col)
                                End With
                                Dim colKey(2) As DataColumn
                                strKey1 = dtSource.Columns(0).ColumnName
                                strKey2 = dtSource.Columns(1).ColumnName
                                strKey3 = dtSource.Columns(2).ColumnName
                                colKey(0) = dtSource.Columns(0)
                                dtSource.PrimaryKey = colKey
                                Dim dwPrimaryRow As DataRow
                                Dim RecId As String
                                Dim RecId1 As String
                                Dim RecId2 As String
                                For j = 0 To dtMains(i).Rows.Count - 1
                                    dwPrimaryRow = dtMains(i).Rows(j)
                                    RecId = dwPrimaryRow(strKey1)
                                    RecId1 = dwPrimaryRow(strKey2)
                                    RecId2 = IIf(IsDBNull(dwPrimaryRow(strKey3)), "", dwPrimaryRow(strKey3))
                                    With dtSource
                                        .DefaultView.RowFilter = "[" & strKey1 & "]='" & Replace(RecId, "'", "''") & "'"
                                        If .DefaultView.ToTable.Rows.Count = 0 Then
                                            Dim dwBillRow As DataRow
                                            dwBillRow = dtSource.NewRow
                                            With dwPrimaryRow
                                                dwBillRow(strKey1) = RecId
                                                dwBillRow(strKey2) = RecId1
                                                dwBillRow(strKey3) = RecId2
                                                dwBillRow(strCol1) = .Item(strCol1)
                                                dwBillRow(strCol2) = .Item(strCol2)
                                                dwBillRow(strCol3) = .Item(strCol3)
                                            End With
                                            dtSource.Rows.Add(dwBillRow)
                                        Else
                                            Dim dr As DataRow = .Rows.Find(RecId)
                                            dr(strKey1) = RecId
                                            dr(strKey2) = RecId1
                                            dr(strKey3) = RecId2
                                            dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                            dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                            dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                        End If
                                        .DefaultView.RowFilter = ""
                                    End With
                                Next
                            End With
                        Next
                    End With
                End If
            End With
        Catch ex As Exception
            ' Any failure returns Nothing.
            dtSource = Nothing
        End Try
        Return dtSource
    End Function
    Function fnGetDataSourceForSampleObj() As DataSet
        ' The empty DataSet is a placeholder, replaced by the data layer's result on success and
        ' by Nothing on failure.
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strdbname
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                ds = .fnGetDataSourceForSampleObj
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds

    End Function
    ''' <summary>
    ''' Builds the item-wise field-staff-wise dispatch report. It uses the same party-item/unit
    ''' merge as fnGetReportSourceForPartyItemWiseSales, but with three amount columns per period
    ''' when ShowPer is set and two otherwise. Any failure returns Nothing.
    ''' </summary>
    Function fnGetReportSourceForItemWiseFieldStaffWiseDispatch() As DataTable

        Dim dtSource As New DataTable
        Dim dtSourceUnit As New DataTable

        Try
            With clsDL
                .DBName = strdbname
                ' Unlike the party-item report, this method sends dates. It does not send
                ' ReportType or BillPrefix, so the data layer keeps whatever values an earlier
                ' call left for those two.
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Deduct = blnDeduct
                .ISNSV = blnISNSV
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .FormType = strFormType
                .Criteria = strCriteria
                .RType = intRType
                .FormType = strFormType
                .DateRange = dtDateRange
                .ShowPer = blnShowPer
                .IsGroupCompany = blnGroupCompany
                Dim dtMains(,) As DataTable
                ' The same two-dimensional layout as the party-item report: index one is the
                ' period, and index two is 0 for the party-item table and 1 for the unit table.
                dtMains = .fnGetReportSourceForPartyItemWiseSales
                Dim i As Integer
                Dim j As Integer
                Dim strCol1 As String
                Dim strCol2 As String
                Dim strCol3 As String
                Dim strIKey As String
                Dim strIKey1 As String
                Dim dwPrimaryRow As DataRow
                Dim RecId1 As String
                ' With ShowPer each period brings three amount columns per table, the same count
                ' the party-item report uses without ShowPer.
                If blnShowPer Then

                    For i = 0 To UBound(dtMains)
                        For j = 0 To 1
                            Select Case j
                                Case 0
                                    ' The first period's table is the base. Its keys default to ""
                                    ' and its amounts to 0, so rows added later never hold nulls.
                                    If i = 0 And j = 0 Then
                                        dtSource = dtMains(i, j)
                                        With dtSource
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            ' Amounts sit at indexes 2 to 4. For example, two
                                            ' periods give 2 + 3 × 2 = 8 columns before the
                                            ' totals.
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                        End With
                                    Else
                                        With dtMains(i, j)
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(4).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            .Columns(4).AllowDBNull = False
                                            strCol1 = .Columns(2).ColumnName
                                            strCol2 = .Columns(3).ColumnName
                                            strCol3 = .Columns(4).ColumnName
                                            With dtSource.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(3).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol3
                                                col.DataType = dtMains(i, j).Columns(4).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            ' Party and item form the key for Rows.Find. Assigning
                                            ' it fails on existing duplicate pairs.
                                            Dim colKey(1) As DataColumn
                                            strIKey1 = dtSource.Columns(0).ColumnName
                                            strIKey = dtSource.Columns(1).ColumnName
                                            colKey(0) = dtSource.Columns(0)
                                            colKey(1) = dtSource.Columns(1)
                                            dtSource.PrimaryKey = colKey
                                            Dim arrRowFind(1) As String
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                arrRowFind(0) = dwPrimaryRow(strIKey1)
                                                arrRowFind(1) = dwPrimaryRow(strIKey)
                                                With dtSource
                                                    ' Single quotes in key values are doubled for the
                                                    ' filter syntax.
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(arrRowFind(0), "'", "''") & "' AND [" & strIKey & "]='" & Replace(arrRowFind(1), "'", "''") & "'"
                                                    ' ToTable returns a copy used only to test
                                                    ' existence. Updates go through Rows.Find.
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        dwBillRow = dtSource.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = arrRowFind(0)
                                                            dwBillRow(strIKey) = arrRowFind(1)
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                            dwBillRow(strCol3) = .Item(strCol3)
                                                        End With
                                                        dtSource.Rows.Add(dwBillRow)
                                                    Else
                                                        ' Find takes party and then item, in the same order
                                                        ' as colKey.
                                                        Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                        dr(strIKey1) = arrRowFind(0)
                                                        dr(strIKey) = arrRowFind(1)
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                        dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    End If
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        ' The key is dropped after each period so the total row
                                        ' and the final Merge are not checked against it.
                                        dtSource.PrimaryKey = Nothing
                                    End If
                                Case 1
                                    If i = 0 And j = 1 Then
                                        dtSourceUnit = dtMains(i, j)
                                        With dtSourceUnit
                                            .Columns(0).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            ' With ShowPer the unit base carries three amounts, at
                                            ' indexes 1 to 3.
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                        End With
                                    Else
                                        With dtMains(i, j)
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            strCol1 = .Columns(1).ColumnName
                                            strCol2 = .Columns(2).ColumnName
                                            strCol3 = .Columns(3).ColumnName
                                            With dtSourceUnit.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(1).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol3
                                                col.DataType = dtMains(i, j).Columns(3).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            ' Unit tables are keyed on their first column only.
                                            Dim colKey(0) As DataColumn
                                            strIKey1 = dtSourceUnit.Columns(0).ColumnName
                                            colKey(0) = dtSourceUnit.Columns(0)
                                            dtSourceUnit.PrimaryKey = colKey
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                ' A null unit key fails the String conversion, so
                                                ' the report returns Nothing.
                                                RecId1 = dwPrimaryRow(strIKey1)
                                                With dtSourceUnit
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(RecId1, "'", "''") & "'"
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        dwBillRow = dtSourceUnit.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = RecId1
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                            dwBillRow(strCol3) = .Item(strCol3)
                                                        End With
                                                        dtSourceUnit.Rows.Add(dwBillRow)
                                                    Else
                                                        Dim dr As DataRow = .Rows.Find(RecId1)
                                                        dr(strIKey1) = RecId1
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                        dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    End If
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        dtSourceUnit.PrimaryKey = Nothing
                                    End If
                            End Select
                        Next
                    Next
                Else

                    ' Without ShowPer each period carries two amount columns in both tables.
                    For i = 0 To UBound(dtMains)
                        For j = 0 To 1
                            Select Case j
                                Case 0
                                    If i = 0 And j = 0 Then
                                        dtSource = dtMains(i, j)
                                        With dtSource
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            ' Without ShowPer, amounts are at indexes 2 and 3. For
                                            ' example, three periods give 2 + 2 × 3 = 8 columns.
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                        End With
                                    Else
                                        With dtMains(i, j)
                                            .Columns(0).DefaultValue = ""
                                            .Columns(1).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).DefaultValue = 0
                                            .Columns(3).DefaultValue = 0
                                            .Columns(2).AllowDBNull = False
                                            .Columns(3).AllowDBNull = False
                                            strCol1 = .Columns(2).ColumnName
                                            strCol2 = .Columns(3).ColumnName
                                            With dtSource.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(3).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            ' A two-column key. It fails on existing duplicate
                                            ' pairs.
                                            Dim colKey(1) As DataColumn
                                            strIKey1 = dtSource.Columns(0).ColumnName
                                            strIKey = dtSource.Columns(1).ColumnName
                                            colKey(0) = dtSource.Columns(0)
                                            colKey(1) = dtSource.Columns(1)
                                            dtSource.PrimaryKey = colKey
                                            Dim arrRowFind(1) As String
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                arrRowFind(0) = dwPrimaryRow(strIKey1)
                                                arrRowFind(1) = dwPrimaryRow(strIKey)
                                                With dtSource
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(arrRowFind(0), "'", "''") & "' AND [" & strIKey & "]='" & Replace(arrRowFind(1), "'", "''") & "'"
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        dwBillRow = dtSource.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = arrRowFind(0)
                                                            dwBillRow(strIKey) = arrRowFind(1)
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                        End With
                                                        dtSource.Rows.Add(dwBillRow)
                                                    Else
                                                        Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                        dr(strIKey1) = arrRowFind(0)
                                                        dr(strIKey) = arrRowFind(1)
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    End If
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        dtSource.PrimaryKey = Nothing
                                    End If
                                Case 1
                                    If i = 0 And j = 1 Then
                                        dtSourceUnit = dtMains(i, j)
                                        With dtSourceUnit
                                            .Columns(0).DefaultValue = ""
                                            .Columns(0).AllowDBNull = False
                                            ' Without ShowPer the unit base carries two amounts,
                                            ' at indexes 1 and 2.
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                        End With
                                    Else
                                        With dtMains(i, j)
                                            .Columns(1).DefaultValue = 0
                                            .Columns(2).DefaultValue = 0
                                            .Columns(1).AllowDBNull = False
                                            .Columns(2).AllowDBNull = False
                                            strCol1 = .Columns(1).ColumnName
                                            strCol2 = .Columns(2).ColumnName
                                            With dtSourceUnit.Columns
                                                Dim col As DataColumn = New DataColumn
                                                col.ColumnName = strCol1
                                                col.DataType = dtMains(i, j).Columns(1).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                                col = New DataColumn
                                                col.ColumnName = strCol2
                                                col.DataType = dtMains(i, j).Columns(2).DataType
                                                col.DefaultValue = 0
                                                col.AllowDBNull = False
                                                .Add(col)
                                            End With
                                            ' A one-column key. It fails on existing duplicate
                                            ' values.
                                            Dim colKey(0) As DataColumn
                                            strIKey1 = dtSourceUnit.Columns(0).ColumnName
                                            colKey(0) = dtSourceUnit.Columns(0)
                                            dtSourceUnit.PrimaryKey = colKey
                                            For k = 0 To dtMains(i, j).Rows.Count - 1
                                                dwPrimaryRow = dtMains(i, j).Rows(k)
                                                RecId1 = dwPrimaryRow(strIKey1)
                                                With dtSourceUnit
                                                    .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(RecId1, "'", "''") & "'"
                                                    If .DefaultView.ToTable.Rows.Count = 0 Then
                                                        Dim dwBillRow As DataRow
                                                        dwBillRow = dtSourceUnit.NewRow
                                                        With dwPrimaryRow
                                                            dwBillRow(strIKey1) = RecId1
                                                            dwBillRow(strCol1) = .Item(strCol1)
                                                            dwBillRow(strCol2) = .Item(strCol2)
                                                        End With
                                                        dtSourceUnit.Rows.Add(dwBillRow)
                                                    Else
                                                        Dim dr As DataRow = .Rows.Find(RecId1)
                                                        dr(strIKey1) = RecId1
                                                        dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                        dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    End If
                                                    .DefaultView.RowFilter = ""
                                                End With
                                            Next
                                        End With
                                        dtSourceUnit.PrimaryKey = Nothing
                                    End If
                            End Select
                        Next
                    Next
                End If
                ' With no primary key, the final Merge appends the unit rows instead of matching
                ' them.
                dtSource.PrimaryKey = Nothing
                dtSourceUnit.PrimaryKey = Nothing
                Dim iColIndex As Integer = -1
                Dim strColName As String = ""
                Dim strSumColName As String = ""
                Dim dblCompColVal As Double = 0.0
                ' The first range name locates the first period column, for example "UnitsApr".
                Dim strRangeName As String = dtDateRange.Rows(0).Item("RangeName")
                ' Added to the table only after the sums, so Compute never counts the total row
                ' itself.
                Dim dwTotalRow As DataRow = dtSource.NewRow
                dwTotalRow(0) = "Total :"
                For i = 0 To dtSource.Columns.Count - 1
                    If dtSource.Columns(i).ColumnName = "Units" & strRangeName Then
                        iColIndex = i
                        Exit For
                    End If
                Next
                ' Only the first column of each period group is summed: every third column with
                ' ShowPer and every second without. If no "Units" column is found, the index stays
                ' -1 and the method returns Nothing.
                If blnShowPer Then
                    ' Worked example with ShowPer: three periods at indexes 2 to 10 give i = 2, 5
                    ' and 8. Only those columns get sums, and the other columns of the total row
                    ' keep their default 0.
                    For i = iColIndex To dtSource.Columns.Count - 1 Step 3
                        If i > dtSource.Columns.Count - 1 Then Exit For
                        strColName = dtSource.Columns(i).ColumnName
                        strSumColName = "sum(" & strColName & ")"
                        ' DBNull from Compute becomes 0.
                        dblCompColVal = IIf(IsDBNull(dtSource.Compute(strSumColName, "")), 0.0, dtSource.Compute(strSumColName, ""))
                        dwTotalRow(strColName) = dblCompColVal
                    Next
                Else
                    ' Worked example without ShowPer: three periods at indexes 2 to 7 give i = 2,
                    ' 4 and 6, so the second column of each pair keeps 0 in the total row.
                    For i = iColIndex To dtSource.Columns.Count - 1 Step 2
                        If i > dtSource.Columns.Count - 1 Then Exit For
                        strColName = dtSource.Columns(i).ColumnName
                        strSumColName = "sum(" & strColName & ")"
                        dblCompColVal = IIf(IsDBNull(dtSource.Compute(strSumColName, "")), 0.0, dtSource.Compute(strSumColName, ""))
                        dwTotalRow(strColName) = dblCompColVal
                    Next
                End If
                ' The total row must be the last row before the total and percentage routines run.
                dtSource.Rows.Add(dwTotalRow)
                ' prcAttachHTotal uses a three-column stride for this layout only when ReportType
                ' equals the sample dispatch text. Otherwise it uses the five-column or two-column
                ' stride of the other reports.
                prcAttachHTotal(dtSource)
                ' Here percentages follow ShowPer alone, whatever the ValueType. The routines use
                ' the three-column stride only when ReportType equals the sample dispatch text.
                If blnShowPer Then
                    If blnCOLPer Then
                        ' Order matters: percentages first, while the last column is still the
                        ' horizontal total, then the grand total, then "%" and the total-row
                        ' percentages.
                        prcCalcColPercentage(dtSource)
                        prcGetGrandTotal(dtSource)
                        prcCalcHTotPer(dtSource)
                        prcCalcVTotPer(dtSource)
                    Else
                        prcCalcRowPercentage(dtSource)
                        prcGetGrandTotal(dtSource)
                        prcCalcHTotPer(dtSource)
                        prcCalcVTotPer(dtSource)
                    End If
                End If
                ' Only the total row gets "Z" in SR. Merged unit rows keep SR null.
                dtSource.Columns.Add("SR", GetType(Char))
                ' Still the last row here. Merge appends the unit rows after it.
                dtSource.Rows(dtSource.Rows.Count - 1)("SR") = "Z"
                ' Merge adds any unit-table columns missing from dtSource.
                dtSource.Merge(dtSourceUnit)

            End With
        Catch ex As Exception
            ' Any failure returns Nothing.
            dtSource = Nothing
        End Try
        Return dtSource
    End Function
    ''' <summary>
    ''' Returns Nothing on any data-layer error.
    ''' </summary>
    Function fnGetDataSrcForSalesArea() As DataTable
        ' A placeholder only, replaced by the data layer's table on success or by Nothing on
        ' failure.
        Dim dtSCN As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                dtSCN = .fnGetDataSrcForSalesArea
            End With
        Catch ex As Exception
            dtSCN = Nothing
        End Try
        Return dtSCN
    End Function
    ''' <summary>
    ''' Returns Nothing on any data-layer error.
    ''' </summary>
    Function fnGetReportSourceForPendngSalesTax() As DataSet
        Dim ds As DataSet
        Try
            With clsDL
                .DBName = strdbname
                .LoggedPeriodId = intPeriodID
                .LoggedCompanyId = intComID
                ' The start date goes out as Sdate here, not StartDate as in the other report
                ' calls. The end date keeps the name EndDate.
                .Sdate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCriteria
                .ReportType = strReportType
                .Doc_ID = intDocumentID
                .FormType = strFormType
                ds = .fnGetReportSourceForPendngSalesTax
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Uses the same period merge as fnArrangeDataMonthly but on two tables, both keyed on their
    ''' first two columns with amounts from index 2: four amount columns with ShowPer and two
    ''' without. Any failure returns Nothing.
    ''' </summary>
    Function fnGetReportSrcForSalesManWiseSales() As DataSet
        Dim dtTemp As New DataTable
        Dim dsTemp() As DataSet

        Dim dsReturn As DataSet
        Try
            With clsDL
                .DBName = strdbname
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Deduct = blnDeduct
                .ISNSV = blnISNSV
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .Criteria = strCriteria
                .ShowPer = blnShowPer
                .FormType = strFormType
                .RType = intRType
                .ReportType = strReportType
                .IncludeExpenses = blnInclExp
                .BillPrefix = strBillPrefix
                .IsGroupCompany = blnGroupCompany
                .DateRange = dtDateRange
                ' The same data-layer call as fnArrangeDataMonthly, with the same settings. This
                ' method, however, expects each period dataset to hold two tables instead of four.
                dsTemp = .fnArrangeDataMonthly
                ' Element 0 is the base. Later elements are other periods with the same two-table
                ' layout.
                dsReturn = dsTemp(0)
                If blnShowPer Then
                    ' Both tables have two key columns, so amounts start at index 2 in each and
                    ' run to index 5 with ShowPer.
                    With dsReturn.Tables(0)
                        .Columns(2).DefaultValue = 0
                        .Columns(3).DefaultValue = 0
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        ' Unlike fnArrangeDataMonthly, the ShowPer base here also rejects nulls. A
                        ' null amount already returned by the data layer throws, and the method
                        ' returns Nothing.
                        .Columns(2).AllowDBNull = False
                        .Columns(3).AllowDBNull = False
                        .Columns(4).AllowDBNull = False
                        .Columns(5).AllowDBNull = False
                    End With
                    With dsReturn.Tables(1)
                        .Columns(2).DefaultValue = 0
                        .Columns(3).DefaultValue = 0
                        .Columns(4).DefaultValue = 0
                        .Columns(5).DefaultValue = 0
                        .Columns(2).AllowDBNull = False
                        .Columns(3).AllowDBNull = False
                        .Columns(4).AllowDBNull = False
                        .Columns(5).AllowDBNull = False
                    End With

                Else
                    ' Without ShowPer both tables carry two amounts, at indexes 2 and 3. For
                    ' example, three periods give each base table 2 + 2 × 3 = 8 columns.
                    With dsReturn.Tables(0)
                        .Columns(2).DefaultValue = 0
                        .Columns(3).DefaultValue = 0
                        .Columns(2).AllowDBNull = False
                        .Columns(3).AllowDBNull = False
                    End With
                    With dsReturn.Tables(1)
                        .Columns(2).DefaultValue = 0
                        .Columns(3).DefaultValue = 0
                        .Columns(2).AllowDBNull = False
                        .Columns(3).AllowDBNull = False
                    End With

                End If
                Dim strCol1 As String
                Dim strCol2 As String
                Dim strCol3 As String
                Dim strCol4 As String
                Dim strIKey1 As String
                Dim strIKey2 As String
                Dim i As Integer
                Dim k As Integer
                Dim j As Integer
                Dim dwPrimaryRow As DataRow
                If blnShowPer Then
                    ' Only tables 0 and 1 are merged. Any further table in a period dataset is
                    ' skipped.
                    For i = 1 To dsTemp.Length - 1
                        With dsTemp(i)
                            For j = 0 To .Tables.Count - 1
                                If j = 0 Then
                                    With .Tables(j)
                                        .Columns(2).DefaultValue = 0
                                        .Columns(3).DefaultValue = 0
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        ' Rejecting nulls on a period column that already holds a
                                        ' null throws, so one missing amount in any period makes
                                        ' the whole result Nothing.
                                        .Columns(2).AllowDBNull = False
                                        .Columns(3).AllowDBNull = False
                                        .Columns(4).AllowDBNull = False
                                        .Columns(5).AllowDBNull = False
                                        strCol1 = .Columns(2).ColumnName
                                        strCol2 = .Columns(3).ColumnName
                                        strCol3 = .Columns(4).ColumnName
                                        strCol4 = .Columns(5).ColumnName
                                        ' The new columns take the period column names, so every
                                        ' period must use names not already present in base table
                                        ' 0.
                                        With dsReturn.Tables(0).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(2).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol3
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol4
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                        End With
                                        Dim colKey(1) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        ' Rows.Find needs this key. Assigning it fails on existing
                                        ' duplicates, and the Catch returns Nothing.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(1)
                                        ' A key pair that repeats within a period updates the same
                                        ' base row, and the later row's amounts are kept.
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            With dsReturn.Tables(j)
                                                ' Single quotes in key values are doubled for the
                                                ' filter syntax.
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' AND [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "'"
                                                ' ToTable only tests for existence. Rows.Find
                                                ' returns the live row.
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                        dwBillRow(strCol3) = .Item(strCol3)
                                                        dwBillRow(strCol4) = .Item(strCol4)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 1 Then
                                    With .Tables(j)
                                        .Columns(2).DefaultValue = 0
                                        .Columns(3).DefaultValue = 0
                                        .Columns(4).DefaultValue = 0
                                        .Columns(5).DefaultValue = 0
                                        .Columns(2).AllowDBNull = False
                                        .Columns(3).AllowDBNull = False
                                        .Columns(4).AllowDBNull = False
                                        .Columns(5).AllowDBNull = False
                                        strCol1 = .Columns(2).ColumnName
                                        strCol2 = .Columns(3).ColumnName
                                        strCol3 = .Columns(4).ColumnName
                                        strCol4 = .Columns(5).ColumnName
                                        ' Base table 1 gets its four new columns the same way as
                                        ' table 0, with default 0 and nulls rejected.
                                        With dsReturn.Tables(1).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(2).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol3
                                            col.DataType = dsTemp(i).Tables(j).Columns(4).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol4
                                            col.DataType = dsTemp(i).Tables(j).Columns(5).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                        End With
                                        Dim colKey(1) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        ' Table 1 uses the same two-column key as table 0.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind(1) As String
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            With dsReturn.Tables(j)
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "'"
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                        dwBillRow(strCol3) = .Item(strCol3)
                                                        dwBillRow(strCol4) = .Item(strCol4)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                    dr(strCol3) = dwPrimaryRow.Item(strCol3)
                                                    dr(strCol4) = dwPrimaryRow.Item(strCol4)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next

                                    End With
                                End If
                            Next
                        End With
                    Next
                Else
                    ' Without ShowPer two amount columns per table are carried over from each
                    ' period.
                    For i = 1 To dsTemp.Length - 1
                        With dsTemp(i)
                            For j = 0 To .Tables.Count - 1
                                If j = 0 Then
                                    With .Tables(j)
                                        ' Without ShowPer each period brings two amount columns
                                        ' per table, at indexes 2 and 3 after the two keys.
                                        .Columns(2).DefaultValue = 0
                                        .Columns(3).DefaultValue = 0
                                        .Columns(2).AllowDBNull = False
                                        .Columns(3).AllowDBNull = False
                                        strCol1 = .Columns(2).ColumnName
                                        strCol2 = .Columns(3).ColumnName
                                        With dsReturn.Tables(0).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(2).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                        End With
                                        Dim colKey(1) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        ' A two-column key. It fails on existing duplicates.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(1)
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            With dsReturn.Tables(j)
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' AND [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "'"
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next
                                    End With
                                ElseIf j = 1 Then
                                    With .Tables(j)
                                        .Columns(2).DefaultValue = 0
                                        .Columns(3).DefaultValue = 0
                                        .Columns(2).AllowDBNull = False
                                        .Columns(3).AllowDBNull = False
                                        strCol1 = .Columns(2).ColumnName
                                        strCol2 = .Columns(3).ColumnName
                                        With dsReturn.Tables(j).Columns
                                            Dim col As DataColumn = New DataColumn
                                            col.ColumnName = strCol1
                                            col.DataType = dsTemp(i).Tables(j).Columns(2).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                            col = New DataColumn
                                            col.ColumnName = strCol2
                                            col.DataType = dsTemp(i).Tables(j).Columns(3).DataType
                                            col.DefaultValue = 0
                                            col.AllowDBNull = False
                                            .Add(col)
                                        End With
                                        Dim colKey(1) As DataColumn
                                        strIKey1 = dsReturn.Tables(j).Columns(0).ColumnName
                                        strIKey2 = dsReturn.Tables(j).Columns(1).ColumnName
                                        colKey(0) = dsReturn.Tables(j).Columns(0)
                                        colKey(1) = dsReturn.Tables(j).Columns(1)
                                        ' A two-column key. It fails on existing duplicates.
                                        dsReturn.Tables(j).PrimaryKey = colKey
                                        Dim arrRowFind() As String
                                        ReDim arrRowFind(1)
                                        ' Each period row of table 1 is found by both keys. It is
                                        ' added if new and otherwise updated in its two new
                                        ' columns.
                                        For k = 0 To dsTemp(i).Tables(j).Rows.Count - 1
                                            dwPrimaryRow = dsTemp(i).Tables(j).Rows(k)
                                            arrRowFind(0) = dwPrimaryRow(strIKey1)
                                            arrRowFind(1) = dwPrimaryRow(strIKey2)
                                            With dsReturn.Tables(j)
                                                .DefaultView.RowFilter = "[" & strIKey1 & "]='" & Replace(dwPrimaryRow(strIKey1), "'", "''") & "' and [" & strIKey2 & "]='" & Replace(dwPrimaryRow(strIKey2), "'", "''") & "'"
                                                If .DefaultView.ToTable.Rows.Count = 0 Then
                                                    Dim dwBillRow As DataRow
                                                    dwBillRow = dsReturn.Tables(j).NewRow
                                                    With dwPrimaryRow
                                                        dwBillRow(strIKey1) = arrRowFind(0)
                                                        dwBillRow(strIKey2) = arrRowFind(1)
                                                        dwBillRow(strCol1) = .Item(strCol1)
                                                        dwBillRow(strCol2) = .Item(strCol2)
                                                    End With
                                                    dsReturn.Tables(j).Rows.Add(dwBillRow)
                                                Else
                                                    Dim dr As DataRow = .Rows.Find(arrRowFind)
                                                    dr(strIKey1) = arrRowFind(0)
                                                    dr(strIKey2) = arrRowFind(1)
                                                    dr(strCol1) = dwPrimaryRow.Item(strCol1)
                                                    dr(strCol2) = dwPrimaryRow.Item(strCol2)
                                                End If
                                                .DefaultView.RowFilter = ""
                                            End With
                                        Next

                                    End With
                                End If
                            Next
                        End With
                    Next
                End If
            End With
        Catch ex As Exception
            ' Any failure returns Nothing.
            dsReturn = Nothing
        End Try
        Return dsReturn
    End Function
    ''' <summary>
    ''' Returns Nothing on any data-layer error.
    ''' </summary>
    Function fnGetDataSrcForStateCityArea() As DataSet
        Dim dsSCN As DataSet
        Try
            With clsDL
                .DBName = strdbname
                ' The company goes out as CompanyId rather than LoggedCompanyId, and no period id
                ' is sent.
                .CompanyId = intComID
                dsSCN = .fnGetDataSrcForStateCityArea
            End With
        Catch ex As Exception
            dsSCN = Nothing
        End Try
        Return dsSCN
    End Function
    ''' <summary>
    ''' Returns Nothing on any data-layer error.
    ''' </summary>
    Function fnGetDataSrcForExpACName() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strdbname
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                ds = .fnGetDataSrcForExpACName
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Only the database name and Criteria are passed. Any other setting left on the shared data
    ''' layer stays as an earlier call set it.
    ''' </summary>
    Function fnGetBillPrefix() As DataTable
        Dim dtPrefix As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                .Criteria = strCriteria
                dtPrefix = .fnGetBillPrefix
            End With
        Catch ex As Exception
            dtPrefix = Nothing
        End Try
        Return dtPrefix
    End Function
    ''' <summary>
    ''' Returns Nothing on any data-layer error.
    ''' </summary>
    Function fnGetGodownName() As DataTable
        Dim dtgodown As New DataTable
        Try
            With clsDL
                .DBName = strdbname
                ' Only DBName is sent with this call. No company, period or criteria go with it.
                dtgodown = .fnGetGodownName
            End With
        Catch ex As Exception
            dtgodown = Nothing
        End Try
        Return dtgodown
    End Function
    ''' <summary>
    ''' No Catch here, so data-layer errors reach the caller.
    ''' </summary>
    Function fnGetDataSourcesForSales() As DataSet
        With clsDL
            .DBName = strdbname
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = intDocumentID
            .DBName = strdbname
            ' Returns the data layer's DataSet as it comes, with no merging or defaults applied.
            Return .fnGetDataSourcesForSales
        End With
    End Function
    ''' <summary>
    ''' Reads the grand total from the last cell of the last row. That cell is where the total row
    ''' added by the report method meets the horizontal total column added by prcAttachHTotal. This
    ''' must run after both of those and before prcCalcHTotPer, because that appends the "%" column
    ''' and the last column is then no longer the total.
    ''' </summary>
    Private Sub prcGetGrandTotal(ByVal dtSource As DataTable)
        Try
            ' A null or non-numeric last cell fails the conversion to Double. The Catch then sets
            ' the grand total to 0, and the later routines treat 0 as "no percentage to compute".
            dblGrandTotal = dtSource.Rows(dtSource.Rows.Count - 1)(dtSource.Columns.Count - 1)
        Catch ex As Exception
            dblGrandTotal = 0
        End Try
    End Sub
    ''' <summary>
    ''' Fills only the percentage cells of the total row. Each one becomes the share of the grand
    ''' total held by the column just before it. For example, a total-row UnitsApr of 300 with a
    ''' grand total of 1200 gives 25 in UnitsPerApr.
    ''' </summary>
    Private Sub prcCalcVTotPer(ByVal dtSource As DataTable)
        Dim i As Integer
        ' Read before the Try. A DateRange with no rows or no "RangeName" column therefore throws
        ' out to the calling report method, whose own Catch returns Nothing.
        Dim strRangeName As String = dtDateRange.Rows(0).Item("RangeName")
        ' Stays empty for any ValueType other than Exclude and Only.
        Dim strColName As String = ""
        Dim dblResult As Double = 0.0
        Dim iColIndex As Integer
        Try
            ' Exclude starts from the first units-percentage column and Only from the first
            ' value-percentage column. Both names come from the first date range, so range "Apr"
            ' gives "UnitsPerApr" or "ValuePerApr".
            If strValueType = strExclude Then
                strColName = "UnitsPer" & strRangeName
            ElseIf strValueType = strOnly Then
                strColName = "ValuePer" & strRangeName
            End If
            For i = 0 To dtSource.Columns.Count - 1
                If dtSource.Columns(i).ColumnName = strColName Then
                    iColIndex = i
                    Exit For
                End If
            Next
            If iColIndex <> -1 Then
                ' The sample dispatch layout repeats every three columns and the other reports
                ' every five. The stride must match the column groups the report method built, or
                ' values land in the wrong cells.
                If strReportType = pbstrItemWiseFieldStaffWiseSampleDisp Then
                    ' Worked example: two three-column periods at indexes 2 to 7, plus Total and
                    ' "%", make 10 columns. The bound is 6, so i = 3 and 6, and each total-row
                    ' cell i receives cell i - 1 as a percentage of the grand total.
                    For i = iColIndex To dtSource.Columns.Count - 4 Step 3
                        If i > dtSource.Columns.Count - 3 Then Exit For
                        ' A zero grand total writes 0 into the cell instead of dividing.
                        If dblGrandTotal <> 0 Then
                            ' The total row is read as the last row. This routine must therefore
                            ' run after the total row is added and before anything is appended
                            ' below it.
                            dblResult = (dtSource.Rows(dtSource.Rows.Count - 1).Item(i - 1) / dblGrandTotal) * 100
                        Else
                            dblResult = 0.0
                        End If
                        dtSource.Rows(dtSource.Rows.Count - 1).Item(i) = 0.0
                        dtSource.Rows(dtSource.Rows.Count - 1).Item(i) = IIf(IsNumeric(dblResult), dblResult, 0.0)
                    Next
                Else
                    ' Stops three columns short of the end so the loop never reaches the
                    ' horizontal total and "%" columns appended after the period groups.
                    For i = iColIndex To dtSource.Columns.Count - 3 Step 5
                        If i > dtSource.Columns.Count - 3 Then Exit For
                        If dblGrandTotal <> 0 Then
                            dblResult = (dtSource.Rows(dtSource.Rows.Count - 1).Item(i - 1) / dblGrandTotal) * 100
                        Else
                            dblResult = 0.0
                        End If
                        dtSource.Rows(dtSource.Rows.Count - 1).Item(i) = 0.0
                        dtSource.Rows(dtSource.Rows.Count - 1).Item(i) = IIf(IsNumeric(dblResult), dblResult, 0.0)
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends a "%" expression column holding each row's Total as a share of the grand total. The
    ''' expression names a column called "Total", which prcAttachHTotal creates only for Exclude and
    ''' Only. For Include the expression fails and the empty Catch leaves "%" at its default 0.
    ''' </summary>
    Private Sub prcCalcHTotPer(ByVal dtSource As DataTable)
        ' Read before the Try, so a DateRange without a first row makes the calling report method
        ' return Nothing.
        Dim strRangeName As String = dtDateRange.Rows(0).Item("RangeName")
        Dim strColName As String = ""
        Try
            ' For the total row the expression gives 100, since its Total is the cell the grand
            ' total was read from. For example, 2500 / 2500 × 100 = 100.
            Dim dtColumn As New Data.DataColumn
            dtColumn.ColumnName = "%"
            dtColumn.DataType = GetType(Double)
            dtColumn.DefaultValue = 0.0
            ' Adding throws if the table already has a column named "%", for example when the
            ' routine runs twice on one table. The empty Catch then leaves the table as it was.
            dtSource.Columns.Add(dtColumn)
            ' A zero grand total is replaced with 1 in a local divisor, which keeps the
            ' expression from dividing by zero.
            Dim dblDivisor As Double = dblGrandTotal
            If dblDivisor = 0.0 Then dblDivisor = 1
            ' The grand total is written into the expression as a constant. For example, 2500
            ' gives "Total /2500*100", so a row whose Total is 500 shows 20. Later changes to
            ' dblGrandTotal do not reach this column.
            strColName = "Total /" & dblDivisor & "*100"
            ' The new column is the last one at this point, which is why it is addressed by Count
            ' - 1. An expression column is read-only, so nothing may write into "%" afterwards.
            dtSource.Columns(dtSource.Columns.Count - 1).Expression = strColName
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes each row's share of its column total into the column just after each units column.
    ''' The total row, which must already be the last row, is the denominator, so the total row
    ''' itself ends at 100. For example, a column total of 400 and a row value of 100 give 25.
    ''' </summary>
    Private Sub prcCalcColPercentage(ByVal dtSource As DataTable)
        Dim i As Integer
        Dim j As Integer
        Dim strColName As String = ""
        Dim dblResult As Double
        Dim dblColTot As Double
        Dim iStartColIndex As Integer
        Dim dblTmpPercent As Double
        ' Read before the Try, so a DateRange without a first row makes the calling report method
        ' return Nothing.
        Dim strRangeName As String = dtDateRange.Rows(0).Item("RangeName")
        Try
            ' Column percentages always start from the first units column, named with the first
            ' range, whatever the ValueType.
            strColName = "Units" & strRangeName
            For i = 0 To dtSource.Columns.Count - 1
                If dtSource.Columns(i).ColumnName = strColName Then
                    iStartColIndex = i
                    Exit For
                End If
            Next
            If iStartColIndex <> -1 Then
                If strReportType = pbstrItemWiseFieldStaffWiseSampleDisp Then
                    ' The sample dispatch layout holds three columns per period: a measure, its
                    ' percentage and a third column left untouched here.
                    For i = iStartColIndex To dtSource.Columns.Count - 4 Step 3
                        If i > dtSource.Columns.Count - 2 Then Exit For
                        ' Reads the total row written by the report method. This is why the total
                        ' row is added before any percentage routine runs.
                        dblColTot = dtSource.Rows(dtSource.Rows.Count - 1).Item(i)
                        For j = 0 To dtSource.Rows.Count - 1
                            ' A zero column total leaves that column's percentages at whatever
                            ' they held before.
                            If dblColTot <> 0.0 Then
                                ' A null or non-numeric cell throws in the division. The empty
                                ' Catch then stops the routine, leaving the remaining percentages
                                ' unwritten.
                                dblResult = (dtSource.Rows(j).Item(i) / dblColTot) * 100
                                dtSource.Rows(j).Item(i + 1) = dblResult
                            End If
                        Next
                    Next
                Else
                    ' In the five-column layout, each group holds a measure, its percentage, a
                    ' second measure, its percentage and one more column. Both measures are scaled
                    ' by their own value in the total row.
                    For i = iStartColIndex To dtSource.Columns.Count - 2 Step 5
                        If i > dtSource.Columns.Count - 2 Then Exit For
                        dblColTot = dtSource.Rows(dtSource.Rows.Count - 1).Item(i)
                        ' The second measure's total-row value is the denominator for the fourth
                        ' column of the group.
                        dblTmpPercent = dtSource.Rows(dtSource.Rows.Count - 1).Item(i + 2)
                        For j = 0 To dtSource.Rows.Count - 1
                            If dblColTot <> 0.0 Then
                                dblResult = (dtSource.Rows(j).Item(i) / dblColTot) * 100
                                dtSource.Rows(j).Item(i + 1) = dblResult
                            End If
                            ' A zero second-measure total leaves the fourth column of that group
                            ' untouched.
                            If dblTmpPercent <> 0.0 Then
                                dblResult = (dtSource.Rows(j).Item(i + 2) / dblTmpPercent) * 100
                                dtSource.Rows(j).Item((i + 2) + 1) = dblResult
                            End If
                        Next
                    Next
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes each row's share of its own row total into the column after each measure. For
    ''' example, a row Total of 800 and a UnitsApr of 200 give 25 in the following column. The total
    ''' row is included, so it shows each period's share of the grand total.
    ''' </summary>
    Private Sub prcCalcRowPercentage(ByVal dtSource As DataTable)
        Dim i As Integer
        Dim strColName As String = ""
        ' Holds the index at which the walk over the period groups starts.
        Dim taxTotalIDX As Integer
        Dim dblResult As Double
        Dim dblRowTot As Double
        ' Read before the Try, so a DateRange without a first row makes the calling report method
        ' return Nothing.
        Dim strRangeName As String = dtDateRange.Rows(0).Item("RangeName")
        Try
            ' Exclude starts from the first units column and Only from the first value column.
            ' Each is the first range name with its prefix, for example "UnitsApr" or "ValueApr".
            If strValueType = strExclude Then
                strColName = "Units" & strRangeName
            ElseIf strValueType = strOnly Then
                strColName = "Value" & strRangeName
            End If
            For i = 0 To dtSource.Columns.Count - 1
                If dtSource.Columns(i).ColumnName = strColName Then
                    taxTotalIDX = i
                    Exit For
                End If
            Next
            ' Steps one group per period, three columns for the sample dispatch layout and five
            ' otherwise, and stops before the trailing total column.
            Dim iStep As Integer = 5
            ' The stride must match the groups the report method built: three columns per period
            ' only when ReportType is the sample dispatch text, five otherwise.
            If strReportType = pbstrItemWiseFieldStaffWiseSampleDisp Then iStep = 3
            ' Worked example for Exclude: two five-column periods at indexes 2 to 11 and Total at
            ' 12 make 13 columns. The bound is 10, so i = 2 and 7. A row with Total 500 and 100 in
            ' column 2 gets 20 in column 3.
            For i = taxTotalIDX To dtSource.Columns.Count - 3 Step iStep
                For j = 0 To dtSource.Rows.Count - 1
                    ' The last column must still be the horizontal total at this point. This is
                    ' why the routine runs before prcCalcHTotPer appends "%".
                    dblRowTot = dtSource.Rows(j).Item(dtSource.Columns.Count - 1)
                    ' A row whose total is 0 keeps its percentage cells unchanged.
                    If dblRowTot <> 0.0 Then
                        dblResult = (dtSource.Rows(j).Item(i) / dblRowTot) * 100
                        dtSource.Rows(j).Item(i + 1) = dblResult
                    End If
                Next
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends horizontal total columns as expressions over every period's columns, so they
    ''' recompute whenever a cell changes. Include adds UnitsTotal and ValueTotal, Exclude and Only
    ''' add a single "Total", and any other ValueType adds nothing. The table must already contain
    ''' the total row, because prcGetGrandTotal reads that row's last cell later.
    ''' </summary>
    Private Sub prcAttachHTotal(ByVal dtSource As DataTable)
        Dim i As Integer = 0
        Dim dtColumn As Data.DataColumn
        Dim dtColumn1 As Data.DataColumn
        Dim strColName As String = ""
        Dim strColName1 As String = ""
        Dim iStartColIndex As Integer
        Dim taxTotalIDX1 As Integer
        ' Read before the Try, so a DateRange without a first row makes the calling report method
        ' return Nothing.
        Dim strRangeName As String = dtDateRange.Rows(0).Item("RangeName")
        Try
            If strValueType = strInclude Then
                ' Both columns are added before the search. Count therefore already includes them,
                ' and the loop bound below subtracts room for them.
                dtColumn = New Data.DataColumn("UnitsTotal", GetType(Double))
                ' A Double column with no expression yet. Its expression is set only after the
                ' column list is built, so the search below sees both new columns at the end of
                ' the table.
                dtSource.Columns.Add(dtColumn)
                dtColumn1 = New Data.DataColumn("ValueTotal", GetType(Double))
                dtSource.Columns.Add(dtColumn1)
                For i = 0 To dtSource.Columns.Count - 1
                    If dtSource.Columns(i).ColumnName = "Units" & strRangeName Then
                        iStartColIndex = i
                        Exit For
                    End If
                Next
                strColName = ""
                strColName1 = ""
                ' Worked example: units at index 2, three columns per period over two periods
                ' (indexes 2-7), then UnitsTotal at 8 and ValueTotal at 9. Count is 10, so i takes
                ' 2 and 5. UnitsTotal sums columns 2 and 5, and ValueTotal sums columns 3 and 6.
                ' With ShowPer outside the sample dispatch layout each period spans five columns,
                ' and the value column is the third of each group.
                Dim iStep As Integer = 3
                Dim iValueOffset As Integer = 1
                If blnShowPer And strReportType <> pbstrItemWiseFieldStaffWiseSampleDisp Then
                    iStep = 5
                    iValueOffset = 2
                End If
                ' With ShowPer outside sample dispatch, two five-column periods at indexes 2 to 11
                ' plus the two totals make 14 columns. The bound is 10, so i = 2 and 7: UnitsTotal
                ' sums columns 2 and 7, and ValueTotal sums 4 and 9.
                For i = iStartColIndex To dtSource.Columns.Count - 4 Step iStep
                    strColName = strColName & dtSource.Columns(i).ColumnName & "+"
                    strColName1 = strColName1 & dtSource.Columns(i + iValueOffset).ColumnName & "+"

                Next
                ' Drops the trailing "+". With no matching columns both strings stay empty and the
                ' total columns are left as plain columns with no formula.
                If Trim(strColName) <> "" And Trim(strColName1) <> "" Then
                    ' Remove drops one character from the end of each list, so
                    ' "UnitsApr+UnitsMay+" becomes "UnitsApr+UnitsMay".
                    strColName = strColName.Remove(strColName.Length - 1, 1)
                    strColName1 = strColName1.Remove(strColName1.Length - 1, 1)
                End If
                ' An expression that names a missing column throws here. The empty Catch then
                ' leaves these totals without a formula, and nothing is reported to the caller.
                dtSource.Columns("UnitsTotal").Expression = strColName
                dtSource.Columns("ValueTotal").Expression = strColName1
            ElseIf strValueType = strExclude Then
                ' For Exclude a single "Total" column sums one measure per period. Its stride
                ' depends on the report layout.
                dtColumn = New Data.DataColumn("Total", GetType(Double))
                dtSource.Columns.Add(dtColumn)
                ' Total is already appended when this search runs, but it sits after all the
                ' period columns, so it never matches the units name.
                For i = 0 To dtSource.Columns.Count - 1
                    If dtSource.Columns(i).ColumnName = "Units" & strRangeName Then
                        iStartColIndex = i
                        Exit For
                    End If
                Next
                ' The stride is three columns per period for the sample dispatch report with
                ' ShowPer and two without it. It must match the layout built by
                ' fnGetReportSourceForItemWiseFieldStaffWiseDispatch.
                If strReportType = pbstrItemWiseFieldStaffWiseSampleDisp Then
                    If blnShowPer Then
                        strColName = ""
                        ' Worked example: two three-column periods at indexes 2 to 7 and Total at
                        ' 8 make 9 columns. The bound is 7, so i = 2 and 5, and Total is the sum
                        ' of columns 2 and 5.
                        For i = iStartColIndex To dtSource.Columns.Count - 2 Step 3
                            strColName = strColName & dtSource.Columns(i).ColumnName & "+"
                        Next
                    Else
                        strColName = ""
                        ' Worked example: two two-column periods at indexes 2 to 5 and Total at 6
                        ' make 7 columns. The bound is 5, so i = 2 and 4.
                        For i = iStartColIndex To dtSource.Columns.Count - 2 Step 2
                            strColName = strColName & dtSource.Columns(i).ColumnName & "+"
                        Next
                    End If
                ElseIf blnShowPer Then
                    strColName = ""
                    ' With ShowPer the other reports add every fifth column, starting from the
                    ' first units column.
                    For i = iStartColIndex To dtSource.Columns.Count - 4 Step 5
                        strColName = strColName & dtSource.Columns(i).ColumnName & "+"
                    Next
                Else
                    strColName = ""
                    ' Without ShowPer every second column is added, starting from the first units
                    ' column.
                    For i = iStartColIndex To dtSource.Columns.Count - 2 Step 2
                        ' Worked example: three two-column periods at indexes 2 to 7 and Total at
                        ' 8 make 9 columns. The bound is 7, so i = 2, 4 and 6.
                        strColName = strColName & dtSource.Columns(i).ColumnName & "+"
                    Next
                End If
                ' Removes the trailing "+". An empty string leaves "Total" as a plain column.
                If Trim(strColName) <> "" Then
                    strColName = strColName.Remove(strColName.Length - 1, 1)
                End If
                dtSource.Columns("Total").Expression = strColName
            ElseIf strValueType = strOnly Then
                ' For Only the single "Total" column sums value columns instead of units columns.
                dtColumn1 = New Data.DataColumn("Total", GetType(Double))
                ' The Only total has the same name as the Exclude total, so prcCalcHTotPer, whose
                ' expression names "Total", works with either.
                dtSource.Columns.Add(dtColumn1)
                For i = 0 To dtSource.Columns.Count - 1
                    ' The starting point is the first value column, named "Value" plus the first
                    ' range name.
                    If dtSource.Columns(i).ColumnName = "Value" & strRangeName Then
                        taxTotalIDX1 = i
                        Exit For
                    End If
                Next
                If blnShowPer Then
                    strColName1 = ""
                    ' With ShowPer every fifth column is summed, stopping three short of the end
                    ' so the new "Total" column is not included in its own sum.
                    For i = taxTotalIDX1 To dtSource.Columns.Count - 3 Step 5
                        ' For example, Value at index 4 in a 13-column table gives a bound of 10,
                        ' so i = 4 and 9, and Total sums the value column of each five-column
                        ' period.
                        strColName1 = strColName1 & dtSource.Columns(i).ColumnName & "+"
                    Next
                Else
                    strColName1 = ""
                    ' Worked example: Value at index 3, with two two-column periods at 2 to 5 and
                    ' Total at 6, gives a bound of 5, so i = 3 and 5.
                    For i = taxTotalIDX1 To dtSource.Columns.Count - 2 Step 2
                        strColName1 = strColName1 & dtSource.Columns(i).ColumnName & "+"
                    Next
                End If
                ' Removes the trailing "+". An empty string leaves "Total" as a plain column.
                If Trim(strColName1) <> "" Then
                    strColName1 = strColName1.Remove(strColName1.Length - 1, 1)
                End If
                dtSource.Columns("Total").Expression = strColName1
            End If


        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' IncludeE is passed only in this call. Returns Nothing on any failure.
    ''' </summary>
    Function fnGetReportSourceForTaxSummary() As DataSet
        Dim dsTemp As DataSet
        Try
            With clsDL
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Doc_ID = intDocumentID
                .DBName = strdbname
                .Criteria = strCriteria
                .IncludeE = intIncludeE
                dsTemp = .fnGetReportSourceForTaxSummary
            End With
        Catch ex As Exception
            dsTemp = Nothing
        End Try
        Return dsTemp
    End Function
    ''' <summary>
    ''' Returns Nothing on any failure.
    ''' </summary>
    Function fnGetReportSourceForTaxSummaryRegister() As DataSet
        Dim dsTemp As DataSet
        Try
            With clsDL
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Doc_ID = intDocumentID
                .DBName = strdbname
                .Criteria = strCriteria
                ' Unlike fnGetReportSourceForTaxSummary, this method does not write IncludeE, so
                ' the data layer keeps whatever value the last tax summary call set.
                dsTemp = .fnGetReportSourceForTaxSummaryRegister
            End With
        Catch ex As Exception
            dsTemp = Nothing
        End Try
        Return dsTemp
    End Function

    ''' <summary>
    ''' Creates the single data-layer instance. Every method uses it without checking for Nothing.
    ''' </summary>
    Public Sub New()
        clsDL = New clsDataLayer()
    End Sub
End Class
