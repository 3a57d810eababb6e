' Business-layer jobs that set their fields and then called nothing (clsBLFinalAcs's grids and
' ledgers, ClsBLInvoice's report sources, clsBLPayment's ageing delete), now joined to the data
' layer, and two values set under one name and read under another; through the stand-in.
Public Class LedgersTests
    <Fact>
    Public Sub FinalAcsGridsTrialBalancesLedgersGroupCompaniesAndSaleItemTypeReachTheServer()
        Dim m As Long = StandIn.Mark()
        Dim fa As New CyteRio.clsBLFinalAcs With {.DBName = "Books2024", .CompanyId = 3, .PeriodId = 8, .StartDate = #4/1/2024#,
            .EndDate = #3/31/2025#, .AccountName = "Ravi & Co", .TransactionNo = "S/0050"}
        fa.fnGetDataSourceForRelationalGridPnl() : fa.fnGetDataSourceForRelationalGrid() : fa.fnGetDataSourceForIEMainGroupTBal()
        fa.fnGetDataSourceForIEGroupTBal() : fa.fnGetDataSourceForIETBal() : fa.fnGetDataSourceForLedgerGrid()
        fa.fnGetDataSourceForLedgerGridBoth() : fa.fnGetOpBalForLedgerGrid() : fa.fnGetOpBalForLedgerGridBoth() : fa.fnGetCompaniesInGroup()
        fa.fnGetItemTypeForSale()
        Dim sql As String = StandIn.LoggedSince(m)
        For Each p In "RelationalGridPnl,RelationalGrid,IEMainGroupTBal,IEGroupTBal,IETBal".Split(","c)
            Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetDataSourceFor" & p & " @CompanyID, @PeriodID, @EndDate" & vbTab & "@CompanyID=3, @PeriodID=8, @EndDate='2025-03-31 00:00:00.000'", sql)
        Next
        For Each p In {"GetDataSourceForLedgerGrid", "GetDataSourceForLedgerGridBoth"}
            Assert.Contains("Execute Usp_" & p & " @CompanyID, @PeriodID, @ACName, @StartDate, @EndDate" & vbTab & "@CompanyID=3, @PeriodID=8, @ACName='Ravi & Co', @StartDate='2024-04-01 00:00:00.000', @EndDate='2025-03-31 00:00:00.000'", sql)
        Next
        For Each p In {"GetOpBalForLedgerGrid", "GetOpBalForLedgerGridBoth"}
            Assert.Contains("Execute Usp_" & p & " @CompanyID, @PeriodID, @ACName, @StartDate" & vbTab & "@CompanyID=3, @PeriodID=8, @ACName='Ravi & Co', @StartDate='2024-04-01 00:00:00.000'", sql)
        Next
        Assert.Contains("Execute Usp_GetCompaniesInGroup @CompanyID" & vbTab & "@CompanyID=3", sql)
        Assert.Contains("Execute Usp_GetItemTypeForSale @TransNo" & vbTab & "@TransNo='S/0050'", sql)
    End Sub

    <Fact>
    Public Sub InvoiceChallanGrnAndPurchaseOrderSourcesAreAskedWithTheirFilters()
        Dim m As Long = StandIn.Mark("== Books2024 Usp_GetReportSourceFor" & vbLf & "No" & vbLf & "G/1")
        Dim inv As New CyteRio.ClsBLInvoice With {.DBName = "Books2024", .CompanyId = 3, .PeriodId = 8, .DocId = 4, .Type = "L",
            .Sdate = #4/1/2024#, .Edate = #4/30/2024#, .Criteria = "Party='Ravi'"}
        inv.fnGetNos()
        inv.fnGetReportsourceforDeliveryChallan() : inv.fnGetReportsourceforSampleInvoice() : inv.fnGetInvoiceNumber()
        inv.fnGetReportsourceforCustomInvoice() : inv.fnGetReportsourceforLocalInvoice()
        Assert.Equal("G/1", inv.fnGetReportSourceForGRN().Rows(0)("No"))
        Assert.Equal("G/1", inv.fnGetReportSourceForPurchaseOrder().Rows(0)("No"))
        Dim sql As String = StandIn.LoggedSince(m)
        For Each p In {"DeliveryChallan", "CustomInvoice", "LocalInvoice"}
            Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetReportSourceFor" & p & " @CompanyID, @PeriodID, @Type, @StartDate, @EndDate, @Criteria" & vbTab & "@CompanyID=3, @PeriodID=8, @Type='L', @StartDate='2024-04-01 00:00:00.000', @EndDate='2024-04-30 00:00:00.000', @Criteria='Party=''Ravi'''", sql)
        Next
        Assert.Contains("Execute Usp_GetReportSourceForSampleInvoice @CompanyID, @PeriodID, @StartDate, @EndDate, @Criteria" & vbTab & "@CompanyID=3, @PeriodID=8, @StartDate='2024-04-01 00:00:00.000', @EndDate='2024-04-30 00:00:00.000', @Criteria='Party=''Ravi'''", sql)
        Assert.Contains("Execute Usp_GetInvoiceNumber @CompanyID, @PeriodID, @Type" & vbTab & "@CompanyID=3, @PeriodID=8, @Type='L'", sql)
        Assert.Contains("Execute Usp_GetReportSourceForGRN @Criteria" & vbTab & "@Criteria='Party=''Ravi'''", sql)
        Assert.Contains("Execute Usp_GetReportSourceForPurchaseOrder @Criteria" & vbTab & "@Criteria='Party=''Ravi'''", sql)
    End Sub

    <Fact>
    Public Sub PaymentAgeingDeleteRemovesTheOutstandingOfTheTransaction()
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLPayment With {.DBName = "Books2024", .TransactionNo = "S/0044", .Ac_Name = "Ravi & Co", .CompanyID = 3}
        Assert.True(bl.fnDeleteTransAging())
        Assert.Contains("Books2024" & vbTab & "BATCH" & vbTab & "usp_DelOS 'S/0044',3", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub LastBillRateSendsTheLoggedCompanyAndItemDetailsSendTheRefInvoice()
        Dim m As Long = StandIn.Mark()
        Dim dl As New SolleTix.Galnelin.DataLayer.clsDataLayer With {.DBName = "Books2024", .ItemName = "Steel rod", .Ac_Name = "Ravi & Co",
            .Date1 = #4/15/2024#, .LoggedCompanyId = 3}
        dl.fnGetItemRateOfLastBillForMAH()
        Dim bl As New CyteRio.clsBLPayment With {.DBName = "Books2024", .TransactionNo = "DN/0005", .RefInvNo = "PB-17"}
        bl.fnGetItemDetailsforTransOrRef()
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_getRateOfLastBill 'Steel rod','Ravi & Co',20240415,3", sql)
        Assert.Contains("Usp_GetItemDetailsforTransOrRef 'DN/0005', 'PB-17'", sql)
    End Sub
End Class
