' Business-layer jobs that set their fields and then called nothing, now joined to the data layer,
' through their clsBL classes against the SQL Server stand-in (which answers with no rows).
Public Class JoinsTests
    <Fact>
    Public Sub FinalAcsBothYearsBalanceSheetAndTransferJvReachTheServer()
        ' Checked log lines read database, tab, kind, tab, command, tab, values; SQL lines carry
        ' named or positional parameters, BATCH lines literal text.
        Dim m As Long = StandIn.Mark()
        ' Each call on a new object, so that each must hand on the database name itself.
        Dim fa = Function() New CyteRio.clsBLFinalAcs With {.DBName = "Books2024", .CompanyId = 3, .PeriodId = 8, .StartDate = #4/1/2024#,
            .AsOnDate = #3/31/2025#, .IsSched = True, .DocId = 12, .UserId = "7", .AccountName = "Capital A/c"}
        fa().fnGetDataSourceBlsIEBoth()
        fa().fnGetDataSourcesForTrfJV()
        ' fnSaveTrfJV must report success even though the reply holds no rows.
        Assert.True(fa().fnSaveTrfJV())
        Dim sql As String = StandIn.LoggedSince(m)
        ' Dates go out as 'yyyy-MM-dd HH:mm:ss.fff' and Booleans as 1 or 0: AsOnDate #3/31/2025#
        ' becomes '2025-03-31 00:00:00.000' and IsSched True becomes @IsSchedule=1.
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetDataSourceBlsIEBoth @CompanyID, @PeriodID, @StartDate, @AsOnDate, @IsSchedule" & vbTab & "@CompanyID=3, @PeriodID=8, @StartDate='2024-04-01 00:00:00.000', @AsOnDate='2025-03-31 00:00:00.000', @IsSchedule=1", sql)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetDataSourcesForTrfJV @CompanyID" & vbTab & "@CompanyID=3", sql)
        ' The save sends AsOnDate as @TransDate, DocId 12, the user as text '7', then the account
        ' name.
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_SaveTrfJV @TransDate, @DocID, @UserID, @CompanyID, @PeriodID, @AcName" & vbTab & "@TransDate='2025-03-31 00:00:00.000', @DocID=12, @UserID='7', @CompanyID=3, @PeriodID=8, @AcName='Capital A/c'", sql)
    End Sub

    <Fact>
    Public Sub HoldingSummaryIsAskedWithItsSettings()
        Dim m As Long = StandIn.Mark()
        ' Criteria carries its own quotes, which must be doubled in the logged value.
        Dim rep As New CyteRio.clsBlHoldingReport("Books2024") With {.Lotwise = True, .Criteria = "Person='Asha'", .Criteria1 = "",
            .HoldingType = 2, .RepType = 1, .InvAbove = 5000}
        rep.fnGetHoldingRepForSummary()
        ' OpeningData is never set here and must go out as 0; Lotwise True goes as 1.
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetHoldingRepForSummary @Lotwise, @Criteria, @Criteria1, @HoldingType, @RepType, @OpeningData, @InvAbove" & vbTab & "@Lotwise=1, @Criteria='Person=''Asha''', @Criteria1='', @HoldingType=2, @RepType=1, @OpeningData=0, @InvAbove=5000", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub SalesAnalysisAsksEachDateRangeAndTheSampleObjects()
        Dim m As Long = StandIn.Mark()
        Dim ranges As New DataTable
        ranges.Columns.Add("RangeName") : ranges.Columns.Add("Start Date", GetType(Date)) : ranges.Columns.Add("End Date", GetType(Date))
        ranges.Rows.Add("Q1", #4/1/2024#, #6/30/2024#)
        ' The spaces around GST in BillPrefix must be trimmed to 'GST'; IsGroupCompany is not set
        ' and goes as 0.
        Dim sa As New CyteRio.clsBLSalesAnalysis With {.DBName = "Books2024", .CompanyID = 3, .PeriodID = 8, .FormType = "Sales Analysis",
            .ReportType = "Party Item Group Item wise", .ShowPer = True, .Criteria = "", .RType = 2, .BillPrefix = " GST ", .DateRange = ranges}
        sa.fnGetReportSourceForPartyIGItemwiseSales()
        sa.fnGetDataSourceForSampleObj()
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("@CompanyID=3, @PeriodID=8, @FormType='Sales Analysis', @ReportType='Party Item Group Item wise', @ShowPer=1, @RangeName='Q1', @StartDate='2024-04-01 00:00:00.000', @EndDate='2024-06-30 00:00:00.000', @Criteria='', @RType=2, @BillPrefix='GST', @IsGroupCompany=0", sql)
        Assert.Contains("Execute Usp_GetDataSourceForSampleObj @CompanyID, @PeriodID" & vbTab & "@CompanyID=3, @PeriodID=8", sql)
    End Sub

    <Fact>
    Public Sub MbpSalesSaveAndEditGoThroughTheMahTwinsAndAnEditWithoutBillDateSendsNull()
        Dim m As Long = StandIn.Mark("== Books2024 USP_CallSaveSaleDaybookHdr" & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "1" & vbTab & "S/0050")
        Dim bl As New CyteRio.clsBLSalesForMBP With {.DBName = "Books2024", .TransactionNo = "S/0050", .Doc_ID = 5, .TransactionDate = #4/15/2024#,
            .BillNo = "INV-50", .BillDate = "2024-04-15", .ChallanDate = "2024-04-15", .Amount = 1180, .Ac_Name = "Ravi & Co", .CompanyID = 3, .PeriodID = 8}
        ' The entry table's columns are Object so the one row can hold a DBNull cost-centre name.
        bl.EntryTable = New DataTable
        For Each c In "Dr_Cr,Amount,Account,Narration,CC_Name".Split(","c)
            bl.EntryTable.Columns.Add(c, GetType(Object))
        Next
        bl.EntryTable.Rows.Add("Cr", 1180, "Sales A/c", "Bill INV-50", DBNull.Value)
        ' The save goes as a parameterised SQL command with positional @p0, @p1, ... values.
        Assert.True(bl.fnSaveSales())
        ' With BillDate emptied, the edit must send NULL in the bill-date slot after the bill
        ' number.
        bl.BillDate = ""
        Assert.True(bl.fnEditSales())
        bl.fnGetReportSourceForSalesRet()
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute USP_CallSaveSaleDaybookHdr @p0, @p1, @p2,", sql)
        ' Positional order: transaction number p0, Doc_ID p1, date p2, amount p3, bill number p4,
        ' bill date p5, company p12, period p13, account p14.
        Assert.Contains("@p0='S/0050', @p1=5, @p2=", sql)
        Assert.Contains("@p3=1180, @p4='INV-50', @p5=", sql)
        Assert.Contains("@p12=3, @p13=8, @p14='Ravi & Co',", sql)
        ' The edit goes out as a BATCH with literal values in the same order, the date quoted
        ' after 5.
        Assert.Contains("Books2024" & vbTab & "BATCH" & vbTab & "Execute USP_CallSaveSaleDaybookHdr 'S/0050', 5, '", sql)
        Assert.Contains("1180, 'INV-50', NULL,", sql)
        Assert.Contains("TRAN" & vbTab & "COMMIT", sql)
        ' The sales-return report is asked for by TransactionNo, sent as @TransNo.
        Assert.Contains("Execute Usp_GetReportSourceForSalesRet @TransNo" & vbTab & "@TransNo='S/0050'", sql)
    End Sub

    <Fact>
    Public Sub GroupTreeAndItemReportsAndItemTaxAccountsReachTheServer()
        Dim m As Long = StandIn.Mark()
        Dim gm As New CyteRio.clsBLGroupMaster With {.DBName = "Books2024", .LoggedCompanyId = 3}
        gm.fnGetReportSourceForGroupTree()
        Dim item As New CyteRio.clsBLItem With {.DBName = "Books2024", .ItemType = "P"}
        item.fnGetReportSource()
        item.fnGetTaxAc()
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetReportSourceForGroupTree @CompanyID" & vbTab & "@CompanyID=3", sql)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetReportSourceForItems @Type" & vbTab & "@Type='P'", sql)
        ' The tax-account read is logged as a BATCH with no parameters.
        Assert.Contains("Books2024" & vbTab & "BATCH" & vbTab & "Execute USP_GetTaxAc", sql)
    End Sub

    <Fact>
    Public Sub PartyWiseOpeningStockIsReadAndSavedRowByRow()
        Dim m As Long = StandIn.Mark()
        Dim stock As New DataTable
        stock.Columns.Add("Name") : stock.Columns.Add("OP_Qty", GetType(Double)) : stock.Columns.Add("OP_Value", GetType(Double))
        stock.Rows.Add("Steel rod", 40, 2600.5)
        Dim rm As New CyteRio.clsBLRateMaster With {.DBName = "Books2024", .Name = "Ravi & Co", .ItemType = "F", .LoggedCompanyID = 3,
            .GrpCompanyId = 1, .UserId = "7", .SalesAll = stock}
        rm.fnGetPartyWiseOPStk()
        Assert.True(rm.fnSavePartyWiseOpStk())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_GetPartyWiseOPStk @Name, @ItemType" & vbTab & "@Name='Ravi & Co', @ItemType='F'", sql)
        ' Each SalesAll row becomes one call: party, item, quantity, value, item type, company,
        ' group company 1, Lock 0 as none is set, and user '7'.
        Assert.Contains("@PartyName='Ravi & Co', @ItemName='Steel rod', @Qty=40, @Value=2600.5, @ItemType='F', @CompanyID=3, @GrpCompanyID=1, @Lock=0, @UserID='7'", sql)
        Assert.Contains("TRAN" & vbTab & "COMMIT", sql)
    End Sub

    <Fact>
    Public Sub DateRangeAddAndUpdateSendTheRowFnAddEditDateRangeWould()
        Dim m As Long = StandIn.Mark()
        ' UserID is an integer but goes out quoted as '7'; dates go as 'yyyyMMdd' text.
        Dim dr As New CyteRio.clsBLDateRangeMaster With {.DBName = "Books2024", .Type = "Q", .RangeName = "Q1", .OrderNo = 1,
            .StartDate = #4/1/2024#, .EndDate = #6/30/2024#, .UserID = 7}
        Assert.True(dr.fnAddDateRange())
        ' The previous type and dates name the row to update; here the previous end date is one
        ' day before the new one.
        dr.PrevType = "Q" : dr.PrevStartDate = #4/1/2024# : dr.PrevEndDate = #6/29/2024# : dr.LockStatus = True
        Assert.True(dr.fnUpdateDateRange())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute USP_AddDateRange @p0, @p1, @p2, @p3, @p4, @p5, @p6" & vbTab & "@p0='Q', @p1='20240401', @p2='20240630', @p3='Q1', @p4=1, @p5=0, @p6='7'", sql)
        ' The update sends the new type and dates as p0 to p2, the previous ones as p3 to p5, then
        ' name, order, lock 1 and user.
        Assert.Contains("Execute USP_UpdateDateRange @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9" & vbTab & "@p0='Q', @p1='20240401', @p2='20240630', @p3='Q', @p4='20240401', @p5='20240629', @p6='Q1', @p7=1, @p8=1, @p9='7'", sql)
    End Sub

    <Fact>
    Public Sub DateRangeEditSavesTheRowsAfterAnUnchangedOne()
        Dim m As Long = StandIn.Mark()
        Dim ranges As New DataTable
        With ranges.Columns
            .Add("Type") : .Add("Start Date", GetType(Date)) : .Add("End Date", GetType(Date)) : .Add("Range Name")
            .Add("Order No", GetType(Integer)) : .Add("Lock", GetType(Boolean))
        End With
        ranges.Rows.Add("Q", #4/1/2024#, #6/30/2024#, "Q1", 1, False)
        ' AcceptChanges marks Q1 Unchanged, so only Q2, added after it, is an Added row for the
        ' edit to save.
        ranges.AcceptChanges()
        ranges.Rows.Add("Q", #7/1/2024#, #9/30/2024#, "Q2", 2, False)
        Dim dr As New CyteRio.clsBLDateRangeMaster With {.DBName = "Books2024", .UserID = 7, .DateRange = ranges}
        Assert.True(dr.fnAddEditDateRange())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute USP_AddDateRange @p0, @p1, @p2, @p3, @p4, @p5, @p6" & vbTab & "@p0='Q', @p1='20240701', @p2='20240930', @p3='Q2', @p4=2, @p5=0, @p6='7'", sql)
        ' Q1 must never be sent, under any command, while the edit still reaches and saves Q2.
        Assert.DoesNotContain("'Q1'", sql)
    End Sub
End Class
