' Business-layer jobs that set their fields and then called nothing (clsBLFinalAcs's grids and
' ledgers, ClsBLInvoice's report sources, clsBLPayment's ageing delete), now joined to the data
' layer, and two values set under one name and read under another; through the stand-in.
Public Class LedgersTests
    <Fact>
    Public Sub FinalAcsGridsTrialBalancesLedgersGroupCompaniesAndSaleItemTypeReachTheServer()
        ' Mark returns a position in the command log, and LoggedSince(m) later returns only what
        ' was logged after it. Commands sent by earlier tests therefore can't satisfy these
        ' assertions.
        Dim m As Long = StandIn.Mark()
        ' Each property set here feeds a parameter checked below. CompanyId and PeriodId reach
        ' every call, and EndDate reaches the grid, ledger and trial-balance reads. StartDate goes
        ' only to the ledger and opening-balance reads, AccountName becomes @ACName, and
        ' TransactionNo becomes @TransNo.
        Dim fa As New CyteRio.clsBLFinalAcs With {.DBName = "Books2024", .CompanyId = 3, .PeriodId = 8, .StartDate = #4/1/2024#,
            .EndDate = #3/31/2025#, .AccountName = "Ravi & Co", .TransactionNo = "S/0050"}
        ' The results are ignored, because Mark scripts no reply here. The test only checks that
        ' each call reached the server with its values.
        fa.fnGetDataSourceForRelationalGridPnl() : fa.fnGetDataSourceForRelationalGrid() : fa.fnGetDataSourceForIEMainGroupTBal()
        fa.fnGetDataSourceForIEGroupTBal() : fa.fnGetDataSourceForIETBal() : fa.fnGetDataSourceForLedgerGrid()
        fa.fnGetDataSourceForLedgerGridBoth() : fa.fnGetOpBalForLedgerGrid() : fa.fnGetOpBalForLedgerGridBoth() : fa.fnGetCompaniesInGroup()
        fa.fnGetItemTypeForSale()
        Dim sql As String = StandIn.LoggedSince(m)
        ' The five grid and trial-balance reads share one parameter shape, so one loop builds each
        ' procedure name from its suffix. It checks the whole tab-separated log line: database,
        ' kind of command, command text, then parameter values. Dates are written as 'yyyy-MM-dd
        ' HH:mm:ss.fff'.
        For Each p In "RelationalGridPnl,RelationalGrid,IEMainGroupTBal,IEGroupTBal,IETBal".Split(","c)
            Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetDataSourceFor" & p & " @CompanyID, @PeriodID, @EndDate" & vbTab & "@CompanyID=3, @PeriodID=8, @EndDate='2025-03-31 00:00:00.000'", sql)
        Next
        ' Both ledger reads add @ACName and both dates. The ampersand in the account name is
        ' logged unchanged inside the quoted literal.
        For Each p In {"GetDataSourceForLedgerGrid", "GetDataSourceForLedgerGridBoth"}
            Assert.Contains("Execute Usp_" & p & " @CompanyID, @PeriodID, @ACName, @StartDate, @EndDate" & vbTab & "@CompanyID=3, @PeriodID=8, @ACName='Ravi & Co', @StartDate='2024-04-01 00:00:00.000', @EndDate='2025-03-31 00:00:00.000'", sql)
        Next
        ' The opening-balance reads stop at @StartDate, so no end date is sent for them.
        For Each p In {"GetOpBalForLedgerGrid", "GetOpBalForLedgerGridBoth"}
            Assert.Contains("Execute Usp_" & p & " @CompanyID, @PeriodID, @ACName, @StartDate" & vbTab & "@CompanyID=3, @PeriodID=8, @ACName='Ravi & Co', @StartDate='2024-04-01 00:00:00.000'", sql)
        Next
        Assert.Contains("Execute Usp_GetCompaniesInGroup @CompanyID" & vbTab & "@CompanyID=3", sql)
        Assert.Contains("Execute Usp_GetItemTypeForSale @TransNo" & vbTab & "@TransNo='S/0050'", sql)
    End Sub

    <Fact>
    Public Sub InvoiceChallanGrnAndPurchaseOrderSourcesAreAskedWithTheirFilters()
        ' The scripted reply answers commands on Books2024 that begin with Usp_GetReportSourceFor.
        ' It holds one row whose No column is G/1, which is what the GRN and purchase-order reads
        ' return below.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_GetReportSourceFor" & vbLf & "No" & vbLf & "G/1")
        Dim inv As New CyteRio.ClsBLInvoice With {.DBName = "Books2024", .CompanyId = 3, .PeriodId = 8, .DocId = 4, .Type = "L",
            .Sdate = #4/1/2024#, .Edate = #4/30/2024#, .Criteria = "Party='Ravi'"}
        ' fnGetNos is called, but nothing it sends or returns is checked.
        inv.fnGetNos()
        inv.fnGetReportsourceforDeliveryChallan() : inv.fnGetReportsourceforSampleInvoice() : inv.fnGetInvoiceNumber()
        inv.fnGetReportsourceforCustomInvoice() : inv.fnGetReportsourceforLocalInvoice()
        ' Reading Rows(0)("No") shows that the reply comes back as a DataTable row, not just that
        ' the command was sent.
        Assert.Equal("G/1", inv.fnGetReportSourceForGRN().Rows(0)("No"))
        Assert.Equal("G/1", inv.fnGetReportSourceForPurchaseOrder().Rows(0)("No"))
        Dim sql As String = StandIn.LoggedSince(m)
        ' The challan, custom and local invoice sources take @Type and the full filter set. Each
        ' single quote inside Criteria is doubled in the logged literal, so the criteria text ends
        ' in three quotes.
        For Each p In {"DeliveryChallan", "CustomInvoice", "LocalInvoice"}
            Assert.Contains("Books2024" & vbTab & "SQL" & vbTab & "Execute Usp_GetReportSourceFor" & p & " @CompanyID, @PeriodID, @Type, @StartDate, @EndDate, @Criteria" & vbTab & "@CompanyID=3, @PeriodID=8, @Type='L', @StartDate='2024-04-01 00:00:00.000', @EndDate='2024-04-30 00:00:00.000', @Criteria='Party=''Ravi'''", sql)
        Next
        ' The sample-invoice source sends the same filters without @Type.
        Assert.Contains("Execute Usp_GetReportSourceForSampleInvoice @CompanyID, @PeriodID, @StartDate, @EndDate, @Criteria" & vbTab & "@CompanyID=3, @PeriodID=8, @StartDate='2024-04-01 00:00:00.000', @EndDate='2024-04-30 00:00:00.000', @Criteria='Party=''Ravi'''", sql)
        Assert.Contains("Execute Usp_GetInvoiceNumber @CompanyID, @PeriodID, @Type" & vbTab & "@CompanyID=3, @PeriodID=8, @Type='L'", sql)
        ' The GRN and purchase-order sources send only @Criteria, with no company, period or
        ' dates.
        Assert.Contains("Execute Usp_GetReportSourceForGRN @Criteria" & vbTab & "@Criteria='Party=''Ravi'''", sql)
        Assert.Contains("Execute Usp_GetReportSourceForPurchaseOrder @Criteria" & vbTab & "@Criteria='Party=''Ravi'''", sql)
    End Sub

    <Fact>
    Public Sub PaymentAgeingDeleteRemovesTheOutstandingOfTheTransaction()
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLPayment With {.DBName = "Books2024", .TransactionNo = "S/0044", .Ac_Name = "Ravi & Co", .CompanyID = 3}
        ' The delete returns True even with no scripted reply. It is logged as a BATCH line: the
        ' transaction number is quoted and the company id is bare, joined by a comma with no
        ' space.
        Assert.True(bl.fnDeleteTransAging())
        Assert.Contains("Books2024" & vbTab & "BATCH" & vbTab & "usp_DelOS 'S/0044',3", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub LastBillRateSendsTheLoggedCompanyAndItemDetailsSendTheRefInvoice()
        Dim m As Long = StandIn.Mark()
        ' The last-bill rate lookup takes its inputs from properties. Date1 is sent unquoted as a
        ' yyyyMMdd number and LoggedCompanyId as the final argument, as the assertion on the rate
        ' line shows.
        Dim dl As New SolleTix.Galnelin.DataLayer.clsDataLayer With {.DBName = "Books2024", .ItemName = "Steel rod", .Ac_Name = "Ravi & Co",
            .Date1 = #4/15/2024#, .LoggedCompanyId = 3}
        dl.fnGetItemRateOfLastBillForMAH()
        ' The item-detail read sends TransactionNo and RefInvNo as two quoted arguments separated
        ' by a comma and a space.
        Dim bl As New CyteRio.clsBLPayment With {.DBName = "Books2024", .TransactionNo = "DN/0005", .RefInvNo = "PB-17"}
        bl.fnGetItemDetailsforTransOrRef()
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_getRateOfLastBill 'Steel rod','Ravi & Co',20240415,3", sql)
        Assert.Contains("Usp_GetItemDetailsforTransOrRef 'DN/0005', 'PB-17'", sql)
    End Sub

    <Fact>
    Public Sub PaymentVoucherKeepsItsSurchargeTaxAndDocumentType()
        ' The voucher header answers with its number, the TDS journal header with its own.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_CallSaveDayBookHdr '', 2," & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "7" & vbTab & "CP/0042" & vbLf &
            "== Books2024 Usp_CallSaveDayBookHdr '', 7," & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "8" & vbTab & "JV/0043")
        ' The entry table carries the columns the save reads from each row. Text columns are
        ' untyped, amounts are Double, and IsTDS and Aging are Boolean.
        Dim entries As New DataTable
        For Each c In {"Dr_Cr", "Account", "Narration", "CC_Name", "Challan_No", "Bank", "Challan_Dt", "TDSNature", "Cheque_No"}
            entries.Columns.Add(c)
        Next
        For Each c In {"Amount", "Gross_Amt", "Tds_Per", "Sur_Per", "TDS_Amt", "cess_per", "Cess_Amt", "sur_amt", "Tax_Per", "Tax_Amt"}
            entries.Columns.Add(c, GetType(Double))
        Next
        entries.Columns.Add("IsTDS", GetType(Boolean)) : entries.Columns.Add("Aging", GetType(Boolean))
        Dim r As DataRow = entries.NewRow()
        ' The remaining text columns are blanked and the TDS figures set to zero. That leaves only
        ' the surcharge and tax as values to find in the logged detail line.
        For Each c In {"Narration", "CC_Name", "Challan_No", "Bank", "Challan_Dt", "TDSNature", "Cheque_No"}
            r(c) = ""
        Next
        For Each c In {"Gross_Amt", "Tds_Per", "Sur_Per", "TDS_Amt", "cess_per", "Cess_Amt"}
            r(c) = 0
        Next
        ' One debit row of 1000 goes to Rent, with tax at 18 percent of 1000 = 180 and a surcharge
        ' of 12.5. In the expected detail line, 12.5 appears before the final 18,180.
        r("Dr_Cr") = "D" : r("Account") = "Rent" : r("Amount") = 1000 : r("sur_amt") = 12.5 : r("Tax_Per") = 18 : r("Tax_Amt") = 180
        ' IsTDS False keeps the row off the TDS side, and Aging True is the row for which the test
        ' expects an outstanding insert.
        r("IsTDS") = False : r("Aging") = True
        entries.Rows.Add(r)
        ' FormType CP with DocumentID 2 matches the first scripted header reply, whose Result 7
        ' and number CP/0042 the voucher lines then carry. The reply keyed on document 7 answers
        ' the TDS journal header.
        Dim bl As New CyteRio.clsBLPayment With {.DBName = "Books2024", .FormType = "CP", .DocumentID = 2, .CompanyID = 3,
            .TransactionDate = #4/10/2024#, .ChequeDate = "", .Ac_Name = "Cash", .EntryTable = entries}
        Assert.True(bl.fnSaveTrans())
        Dim sql As String = StandIn.LoggedSince(m)
        ' The row's surcharge and tax reach its line, and its outstanding keeps the voucher's type.
        Assert.Contains("Usp_SavePaymentDtl  'CP/0042', 'D', 1000,'Rent','Cash','','',3,0,0,0,0,0,'','',null,null,2,0,0,12.5,'',Null,18,180", sql)
        ' The outstanding is inserted with document id 2, the voucher's own, not the journal's 7.
        ' The next line checks that no insert goes out under 7.
        Assert.Contains("Execute usp_insertOS 2, 'CP/0042', 'Rent', 3", sql)
        Assert.DoesNotContain("usp_insertOS 7,", sql)
    End Sub

    <Fact>
    Public Sub RefusedDeleteLeavesTheJournalAndOutstanding()
        ' The scripted reply to the delete of CP/0042 returns an ErrMsg row. The delete treats
        ' that as a refusal and copies the text into Message.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_DeleteTrans 'CP/0042'" & vbLf & "ErrMsg" & vbLf & "Entry is locked")
        Dim bl As New CyteRio.clsBLPayment With {.DBName = "Books2024", .TransactionNo = "CP/0042", .TransNoJv = "JV/0043", .DocumentID = 7, .CompanyID = 3, .User = "7"}
        Assert.False(bl.fnDeleteTrans())
        Assert.Equal("Entry is locked", bl.Message)
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Usp_DeleteTrans 'CP/0042',3", sql)
        ' After the refusal, none of the later deletes may appear: the journal's own transaction,
        ' the group transactions and the outstanding.
        For Each cmd In {"Usp_DeleteTrans 'JV/0043'", "Usp_DeleteGrTrans", "USP_DELOS"}
            Assert.DoesNotContain(cmd, sql)
        Next
    End Sub
End Class
