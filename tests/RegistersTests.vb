' The registers' and the day book's report reads, through clsBLRegisters and ClsBLDaybook against
' the SQL Server stand-in: each call reaches the server with the filters the caller set.
Public Class RegistersTests
    <Fact>
    Public Sub StockRegisterAndStatementSendTheirFilters()
        Dim m As Long = StandIn.Mark()
        Dim reg As New CyteRio.clsBLRegisters
        ' All filters are set before either call. The stock register sends ten named parameters in
        ' a fixed order, and IsGroupCompany, left unset, goes as 0.
        reg.DBName = "Books2024" : reg.CompanyId = 3 : reg.PeriodId = 8 : reg.StartDate = #4/1/2024# : reg.EndDate = #3/31/2025#
        reg.Type = "Q" : reg.Itemtype = "FG" : reg.JobType = "J" : reg.Criteria = "Qty > 0" : reg.FormType = "Stock Register"
        reg.fnGetReportSourceForStkRegister()
        ' True is logged as @IsOP=1 and 2 as @SubGroupwise=2. Only the fragment of values carrying
        ' them is checked.
        reg.fnGetReportSourceForStkStatement(True, 2)
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetReportSourceForStkRegister @CompanyID, @PeriodID, @StartDate, @EndDate, @Type, @ItemType, @Criteria, @JobType, @IsGroupCompany, @FormType" & vbTab &
            "@CompanyID=3, @PeriodID=8, @StartDate='2024-04-01 00:00:00.000', @EndDate='2025-03-31 00:00:00.000', @Type='Q', @ItemType='FG', @Criteria='Qty > 0', @JobType='J', @IsGroupCompany=0, @FormType='Stock Register'", sql)
        Assert.Contains("@CompanyID=3, @PeriodID=8, @StartDate='2024-04-01 00:00:00.000', @Criteria='Qty > 0', @IsOP=1, @SubGroupwise=2", sql)
    End Sub

    <Fact>
    Public Sub ARegisterWithoutADatabaseNameSendsNothing()
        Dim m As Long = StandIn.Mark()
        Dim reg As New CyteRio.clsBLRegisters
        ' Only Godown is set and DBName stays empty. The read returns Nothing and sends no
        ' command.
        reg.Godown = "Main"
        Assert.Null(reg.fnGetReportSourceForStockRegister())
        Assert.DoesNotContain("Usp_GetReportSourceForStockRegister", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub DayBookRegisterAndSummarySendTheirFilters()
        Dim m As Long = StandIn.Mark()
        Dim book As New CyteRio.ClsBLDaybook
        book.DBName = "Books2024" : book.CompanyID = 3 : book.PeriodID = 8 : book.DocumentID = 2
        book.StartDate = #4/1/2024# : book.EndDate = #4/30/2024# : book.Criteria = "Amount > 100"
        book.fnGetReportSourceForDayBookReg()
        book.fnGetReportSourceForDayBookSummary()
        Dim sql As String = StandIn.LoggedSince(m)
        ' The register and the summary share one parameter list, so one values string checks both
        ' log lines.
        Dim values As String = vbTab & "@CompanyID=3, @PeriodID=8, @DocID=2, @StartDate='2024-04-01 00:00:00.000', @EndDate='2024-04-30 00:00:00.000', @Criteria='Amount > 100'"
        Assert.Contains("Execute Usp_GetReportSourceForDayBookReg @CompanyID, @PeriodID, @DocID, @StartDate, @EndDate, @Criteria" & values, sql)
        Assert.Contains("Execute Usp_GetReportSourceForDayBookSummary @CompanyID, @PeriodID, @DocID, @StartDate, @EndDate, @Criteria" & values, sql)
    End Sub
End Class
