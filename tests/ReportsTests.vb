' The report group's jobs, run through their business classes against the SQL Server stand-in.
' The stand-in answers with no rows, so reads give Nothing and DataSet reads an empty DataSet;
' the tests check that each call reached the server with the values the caller set.
Public Class ReportsTests
    <Fact>
    Public Sub ChequeLayoutSaveStoresHeaderAndPositionsInOneTransaction()
        Dim m As Long = StandIn.Mark()
        Dim book As New CyteRio.ClsBLDaybook
        book.DBName = "Books2024"
        book.Bank_Id = 12
        book.Ac_Name = "HDFC Bank"
        ' The cheque dimensions are Doubles, logged bare. The ruler sizes are never set and go as
        ' 0.
        book.ChqWidth = 20.3
        book.ChqHeight = 9.2
        book.SignName = "For O'Brien Traders"
        book.SignDesig = "Partner"
        Dim pos As New DataTable
        For Each c As String In {"Obj_Name", "Obj_FontName", "Obj_FontStyle"}
            pos.Columns.Add(c, GetType(String))
        Next
        For Each c As String In {"Obj_Top", "Obj_Left", "Obj_FontSize"}
            pos.Columns.Add(c, GetType(Double))
        Next
        ' One position row, mapped by column name to @ObjName, @ObjTop, @ObjLeft, @FontName,
        ' @FontSize and @FontStyle.
        pos.Rows.Add("Amount", "Arial", "Bold", 1.5, 14.25, 10)
        book.Position = pos
        ' The save writes the header, deletes the bank's old positions, then inserts each row. The
        ' COMMIT entry checked last shows these steps ran in a committed transaction.
        Assert.True(book.fnInsertOrUpdateCheqDetails())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("@BankID=12, @AcName='HDFC Bank', @ChqWidth=20.3, @ChqHeight=9.2, @RulerWidth=0, @RulerHeight=0, @SignName='For O''Brien Traders', @SignDesig='Partner'", sql)
        Assert.Contains("Execute USP_DeleteChequePrintDtl @BankID" & vbTab & "@BankID=12", sql)
        Assert.Contains("@BankID=12, @ObjName='Amount', @ObjTop=1.5, @ObjLeft=14.25, @FontName='Arial', @FontSize=10, @FontStyle='Bold'", sql)
        Assert.Contains("TRAN" & vbTab & "COMMIT", sql)
    End Sub

    <Fact>
    Public Sub BankSlipReadsChequesSetsThePositionFlagAndPrintsInTheCompanyDatabase()
        Dim m As Long = StandIn.Mark()
        Dim slip As New CyteRio.clsBLBankSlip
        slip.DBName = "Books2024"
        slip.COId = 3
        slip.PeriodId = 8
        slip.DocumentID = 2
        slip.BankName = "State Bank"
        slip.Sdate = #4/1/2024#
        slip.Edate = #4/30/2024#
        slip.Criteria = ""
        ' COId is sent as @CompanyID and DocumentID as @DocID. The empty Criteria is not among the
        ' values checked.
        slip.fnGetChequeDetails()
        ' The flag is written to MasterDb rather than the company database, as project parameter
        ' CALCCHQPOS, with True logged as 1.
        slip.prcSetCalculateChequePos(True)
        slip.SlipDate = #5/2/2024#
        ' The slip source sends PeriodId and SlipDate but not the cheque date range.
        slip.fnGetReportSourceForBankSlip()
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetChequeDetailsForBankSlip", sql)
        Assert.Contains("@CompanyID=3, @DocID=2, @BankName='State Bank', @StartDate='2024-04-01 00:00:00.000', @EndDate='2024-04-30 00:00:00.000'", sql)
        Assert.Contains("MasterDb" & vbTab & "SQL" & vbTab & "Execute usp_SetProjectParameter @ParName, @ParValue" & vbTab & "@ParName='CALCCHQPOS', @ParValue=1", sql)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetReportSourceForBankSlip @CompanyID, @PeriodID, @BankName, @SlipDate" & vbTab & "@CompanyID=3, @PeriodID=8, @BankName='State Bank', @SlipDate='2024-05-02 00:00:00.000'", sql)
    End Sub

    <Fact>
    Public Sub ChequesToBeDepositedAreAskedForTheDateRange()
        Dim m As Long = StandIn.Mark()
        Dim cheques As New CyteRio.clsBLChequeToBeDeposited
        cheques.DBName = "Books2024"
        cheques.CheStartDate = #6/1/2024#
        cheques.CheEndDate = #6/15/2024#
        Assert.NotNull(cheques.fnGetReportSourceForCheque())
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute USP_GetReportSourceForChequeToBeDeposited @StartDate, @EndDate" & vbTab & "@StartDate='2024-06-01 00:00:00.000', @EndDate='2024-06-15 00:00:00.000'", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub AgeingSaveAdjustsTheBillsAndRefreshRebuildsOutstanding()
        Dim m As Long = StandIn.Mark()
        Dim aging As New CyteRio.ClsBLAging
        aging.DBName = "Books2024"
        aging.LoggedInCompanyId = 3
        aging.AccountName = "Mehta & Sons"
        aging.FirstTrNO = "RC/0007"
        Dim entries As New DataTable
        entries.Columns.Add("Tr_ID", GetType(String))
        entries.Columns.Add("AdjAmt", GetType(Double))
        ' The second row adjusts 0, and the test expects it never to be sent. Only the row with a
        ' non-zero AdjAmt becomes an insert.
        entries.Rows.Add("SI/0101", 1500.5)
        entries.Rows.Add("SI/0102", 0)
        aging.EntryTable = entries
        ' The save deletes the earlier adjustments of FirstTrNO, inserts each adjustment, then
        ' updates that one account's balance. The refresh rebuilds outstanding for the whole
        ' company.
        Assert.True(aging.fnSaveAging())
        Assert.True(aging.fnRefreshOutStanding())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute USP_AgDeleteDtl @TransNo, @AcName, @CompanyID" & vbTab & "@TransNo='RC/0007', @AcName='Mehta & Sons', @CompanyID=3", sql)
        Assert.Contains("@TransNo='RC/0007', @RefTransNo='SI/0101', @AcName='Mehta & Sons', @Amount=1500.5, @CompanyID=3", sql)
        Assert.DoesNotContain("SI/0102", sql)
        Assert.Contains("Execute Usp_AgUpdatebalanceofSingleAC @AcName, @CompanyID" & vbTab & "@AcName='Mehta & Sons', @CompanyID=3", sql)
        Assert.Contains("Execute Usp_RefreshOutStanding @CompanyID" & vbTab & "@CompanyID=3", sql)
    End Sub

    <Fact>
    Public Sub ShareBillRegisterSendsDealTypeSideAndDates()
        Dim m As Long = StandIn.Mark()
        ' The constructor's database name, not a DBName property, is the database the command is
        ' logged under.
        Dim holding As New CyteRio.clsBlHoldingReport("Shares2024")
        holding.DT = "D"
        holding.PS = "P"
        holding.Sdate = #1/1/2024#
        holding.Edate = #3/31/2024#
        holding.Criteria = "Person = 'Asha'"
        holding.Criteria1 = ""
        Assert.NotNull(holding.fngetReportSourceforshareBillReg())
        Assert.Contains("Shares2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetReportSourceForShareBillReg @StartDate, @EndDate, @DT, @PS, @Criteria, @Criteria1" & vbTab & "@StartDate='2024-01-01 00:00:00.000', @EndDate='2024-03-31 00:00:00.000', @DT='D', @PS='P', @Criteria='Person = ''Asha''', @Criteria1=''", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub BudgetSaveReplacesItsRowsAndAnalysisAsksForTheMonths()
        Dim m As Long = StandIn.Mark()
        Dim budget As New CyteRio.clsBlPnLBudget
        budget.DBName = "Books2024"
        budget.LoggedCompanyId = 3
        ' PeriodId is a string here, yet "8" is sent as the bare number @PeriodID=8.
        budget.PeriodId = "8"
        budget.UserId = "admin"
        budget.BName = "Plan 2024"
        budget.dtpdate = #4/1/2024#
        Dim rows As New DataTable
        rows.Columns.Add("GroupName", GetType(String))
        rows.Columns.Add("Amount", GetType(Double))
        rows.Rows.Add("Salaries", 250000)
        budget.dtPnLBudget = rows
        ' The budget's earlier rows for that name, company and period are deleted before each
        ' GroupName and Amount row is inserted.
        Assert.True(budget.fnSavedataforBudget())
        Dim analysis As New CyteRio.clsBLBudgetPnl
        analysis.DBName = "Books2024"
        analysis.LoggedInCompanyId = 3
        analysis.LoggedInPeriodId = 8
        analysis.BudgetName = "Plan 2024"
        analysis.FromMonth = 4
        analysis.ToMonth = 9
        Assert.NotNull(analysis.fngetBudgetAnalysis())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_DeleteBudget @BudgetName, @CompanyID, @PeriodID" & vbTab & "@BudgetName='Plan 2024', @CompanyID=3, @PeriodID=8", sql)
        Assert.Contains("@BudgetName='Plan 2024', @BudgetDate='2024-04-01 00:00:00.000', @GroupName='Salaries', @Amount=250000, @CompanyID=3, @PeriodID=8, @UserID='admin'", sql)
        Assert.Contains("Execute Usp_GetBudgetAnalysis @CompanyID, @PeriodID, @BudgetName, @FromMonth, @ToMonth" & vbTab & "@CompanyID=3, @PeriodID=8, @BudgetName='Plan 2024', @FromMonth=4, @ToMonth=9", sql)
    End Sub

    <Fact>
    Public Sub BudgetWithoutAPeriodIsNotSaved()
        Dim m As Long = StandIn.Mark()
        Dim budget As New CyteRio.clsBlPnLBudget
        budget.DBName = "Books2024"
        budget.BName = "Plan 2025"
        ' With an empty PeriodId, the save returns False before sending anything carrying the
        ' budget name.
        budget.PeriodId = ""
        Assert.False(budget.fnSavedataforBudget())
        Assert.DoesNotContain("Plan 2025", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub ProfitAndLossIsAskedForOneCostCentre()
        Dim m As Long = StandIn.Mark()
        Dim finals As New CyteRio.clsBLFinalAcs
        finals.DBName = "Books2024"
        finals.CompanyId = 3
        finals.PeriodId = 8
        finals.StartDate = #4/1/2024#
        ' This read uses AsOnDate rather than EndDate. IsSchedule is never set and goes as 0.
        finals.AsOnDate = #3/31/2025#
        finals.Memo = "E"
        finals.CostCenter = "Pune Branch"
        Assert.NotNull(finals.fnGetDataSourcePnlCC())
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_BalancesForMultipleYearPnLTCC @CompanyID, @PeriodID, @StartDate, @AsOnDate, @IsSchedule, @Memo, @CostCenter" & vbTab & "@CompanyID=3, @PeriodID=8, @StartDate='2024-04-01 00:00:00.000', @AsOnDate='2025-03-31 00:00:00.000', @IsSchedule=0, @Memo='E', @CostCenter='Pune Branch'", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub GstAndLedgerReportsSendEnglishMonthsUnderAnotherCulture()
        ' fr-FR abbreviates months in French. Both commands still need dd-MMM-yyyy literals with
        ' English month names, written inline as arguments.
        TestCulture.Under("fr-FR", Sub()
            Dim m As Long = StandIn.Mark()
            Dim gst As New CyteRio.clsBLGSTR1 With {.DBName = "Books2024", .LoggedInCompanyId = 3, .StartDate = #4/1/2024#, .EndDate = #6/30/2024#}
            gst.GetreportsourceforGSTR1()
            Dim book As New CyteRio.ClsBLDaybook
            book.DBName = "Books2024" : book.CompanyID = 3 : book.StartDate = #4/1/2024# : book.EndDate = #6/30/2024#
            ' With TreeGrid True, the ledger read expected is the tree-grid procedure, which takes
            ' company and dates first.
            book.Ac_Name = "" : book.TreeGrid = True : book.Criteria = "" : book.Memo = "" : book.Accounts = ""
            book.fnGetReportSourceLedger_CrystalReport()
            Dim sql As String = StandIn.LoggedSince(m)
            Assert.Contains("usp_GetreportsourceforGSTR1 3,'01-Apr-2024','30-Jun-2024'", sql)
            Assert.Contains("USP_GetReportSourceForLEDGERFromTreeGridview 3,'01-Apr-2024','30-Jun-2024',", sql)
        End Sub)
    End Sub

    <Fact>
    Public Sub SalesAnalysisWithPercentagesTotalsEachPeriodsUnitsAndValues()
        ' With percentages each period has five columns: units, their share, value, its share, rate.
        Dim period = Function(q As String, units As String, value As String) As String
                         ' Builds the five numeric columns for one period q, each named with q as
                         ' a suffix and typed float.
                         Dim amounts As String = String.Join(vbTab, {"Units", "UnitsPer", "Value", "ValuePer", "Rate"}.Select(Function(c) c & q & ":float"))
                         ' The reply answers commands starting with the quoted period name: one
                         ' data row, then after -- a second table with a Unit column and no rows.
                         Return "== Books2024 '" & q & "'," & vbLf & "Party" & vbTab & "Item" & vbTab & amounts & vbLf &
                             String.Join(vbTab, {"Ravi & Co", "Gold", units, "0", value, "0", "500"}) & vbLf & "--" & vbLf & "Unit" & vbTab & amounts & vbLf
                     End Function
        ' Period Q1 carries 2 units and value 1000, Q2 carries 3 units and value 1800, and each
        ' keeps a rate of 500.
        Dim m As Long = StandIn.Mark(period("Q1", "2", "1000") & period("Q2", "3", "1800"))
        Dim ranges As New DataTable
        ranges.Columns.Add("RangeName") : ranges.Columns.Add("Start Date", GetType(Date)) : ranges.Columns.Add("End Date", GetType(Date))
        ' Each range row is one period, named to match the reply keys above.
        ranges.Rows.Add("Q1", #4/1/2024#, #6/30/2024#) : ranges.Rows.Add("Q2", #7/1/2024#, #9/30/2024#)
        Dim sa As New CyteRio.clsBLSalesAnalysis With {.DBName = "Books2024", .CompanyID = 3, .PeriodID = 8, .FormType = "Sales Analysis",
            .ReportType = "Party Item wise Sales", .ShowPer = True, .Criteria = "", .DateRange = ranges, .ValueType = "Include"}
        Dim dt As DataTable = sa.fnGetReportSourceForPartyItemWiseSales()
        ' With Include, units and values get separate totals: 2 + 3 = 5 units and 1000 + 1800 =
        ' 2800 in value.
        Assert.Equal(5.0, CDbl(dt.Rows(0)("UnitsTotal")))
        Assert.Equal(2800.0, CDbl(dt.Rows(0)("ValueTotal")))
        sa.ValueType = "Only"
        ' With Only, the totals come back in a single Total column, which holds the value sum of
        ' 2800.
        dt = sa.fnGetReportSourceForPartyItemWiseSales()
        Assert.Equal(2800.0, CDbl(dt.Rows(0)("Total")))
    End Sub
End Class
