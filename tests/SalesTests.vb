' Sales bill save and delete in the three sales variants, and the GST debit/credit note, through
' their clsBL classes against the SQL Server stand-in. Where no rows are given, the saves that read
' their header's ErrMsg and number from a result row end in False.
Public Class SalesTests
    <Fact>
    Public Sub SalesReturnSaveTakesTheServersNumberAndSendsItsItems()
        ' The canned header result has an empty ErrMsg, Result 7 and a new Number. The save takes
        ' that number as the bill's TransactionNo.
        Dim m As Long = StandIn.Mark("== Books2024 Execute Usp_CallSaveDayBookHdr 'S/0042'" & vbLf &
                                     "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "7" & vbTab & "SR/0042")
        Dim bl As New CyteRio.clsBLSales
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0042" : bl.Doc_ID = 11 : bl.TransactionDate = #4/15/2024#
        bl.HdrAmt = 1180 : bl.BillNo = "INV-42" : bl.Ac_Name = "O'Hare Traders" : bl.LoggedInCompanyId = 3
        Dim items As New DataTable
        ' Every column is typed Object so that the first row can hold DBNull in its challan
        ' fields.
        For Each c In "SrNo,ChallanNo,Packing,ChallanDt,Item,Units,Basic,Basicfromdb,UpdateRate,HSNCode,GSTPer1,GSTPer2,TaxAmt1,TaxAmt2".Split(","c)
            items.Columns.Add(c, GetType(Object))
        Next
        ' The first row's null challan number and date go out as '' and Null. UpdateRate False and
        ' True go out as 0 and 1.
        items.Rows.Add(1, DBNull.Value, DBNull.Value, DBNull.Value, "Steel rod", 2, 250, 250, False, "7214", 9, 9, 45, 45)
        items.Rows.Add(2, "CH-9", "Box", #4/10/2024#, "Bolt 8mm", 100, 5, 5, True, "7318", 9, 9, 45, 45)
        bl.ItemDetails = items
        Assert.True(bl.fnSaveInvoiceEntry())
        ' The save must overwrite TransactionNo with the Number column from the header's result
        ' row.
        Assert.Equal("SR/0042", bl.TransactionNo)
        Dim sql As String = StandIn.LoggedSince(m)
        ' The header inlines the transaction date as eight digits (year, month, day) and inlines
        ' HdrAmt. It still carries the old number, because the new one only comes back from this
        ' call.
        Assert.Contains("BATCH" & vbTab & "Execute Usp_CallSaveDayBookHdr 'S/0042', 11, '20240415', 1180, '', '', 'INV-42',", sql)
        ' Item lines use the server's new number, so they are sent after the header result is
        ' read. The 3 after the rate is LoggedInCompanyId.
        Assert.Contains("Execute Usp_SaveDayBook_ItemDtl 'SR/0042', 1, '', Null,'Steel rod', 2, 250,3,250,0,'O''Hare Traders','P',", sql)
        ' The challan date goes out as a bare eight-digit number without quotes.
        Assert.Contains("Execute Usp_SaveDayBook_ItemDtl 'SR/0042', 2, 'CH-9', 20240410,'Bolt 8mm', 100, 5,3,5,1,", sql)
        Assert.Contains("COMMIT", sql)
    End Sub

    <Fact>
    Public Sub SalesBillDeleteSendsTheUserAndCompany()
        ' Mark with no rows gives no canned results, so any read of a server result finds nothing.
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLSales
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0045" : bl.Doc_ID = 10 : bl.User = "9" : bl.CompanyID = 4
        ' With no result row the delete returns False, yet both commands are still logged. The
        ' string User "9" is bound as the number 9, and CompanyID (4) is inlined into
        ' Usp_DeleteTrans.
        Assert.False(bl.fnDeleteTrans())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("@TransNo='S/0045', @DocID=10, @UserID=9, @CompanyID=4", sql)
        Assert.Contains("Usp_DeleteTrans 'S/0045',4", sql)
    End Sub

    <Fact>
    Public Sub MahSalesBillSaveChecksTheBillNoThenSendsItsHeader()
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLSalesmah
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0043" : bl.DocumentID = 10 : bl.TransactionDate = #4/16/2024#
        bl.HdrAmt = 590 : bl.BillNo = "INV-43" : bl.Ac_Name = "Ravi & Co" : bl.LoggedInCompanyId = 3
        ' The save returns False because no header row comes back. Both commands are still logged
        ' first.
        Assert.False(bl.fnSaveInvoiceEntry())
        Dim sql As String = StandIn.LoggedSince(m)
        ' The duplicate-bill check comes first, with LoggedInCompanyId, DocumentID, bill number
        ' and transaction number inlined.
        Assert.Contains("Execute USP_IsBillNoDuplicate 3,10,'INV-43','S/0043',''", sql)
        Assert.Contains("Execute Usp_SaveDayBookHdrforSales 'S/0043', 10, '20240416', 590, 'INV-43',", sql)
    End Sub

    <Fact>
    Public Sub MahSalesBillDeleteRemovesItAndItsOutstanding()
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLSalesmah
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0043" : bl.LoggedInCompanyId = 3
        ' This delete returns True with no canned rows, so it does not read a result from the
        ' server. Both calls bind the transaction number and LoggedInCompanyId inside one
        ' committed transaction.
        Assert.True(bl.fnDeleteTrans())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_DeleteTrans @TransNo, @CompanyID" & vbTab & "@TransNo='S/0043', @CompanyID=3", sql)
        Assert.Contains("Execute Usp_DelOS @TransNo, @CompanyID" & vbTab & "@TransNo='S/0043', @CompanyID=3", sql)
        Assert.Contains("COMMIT", sql)
    End Sub

    <Fact>
    Public Sub MbpSalesBillSaveChecksTheBillNoThenSendsItsHeader()
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLSalesForMBP
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0044" : bl.Doc_ID = 10 : bl.TransactionDate = #4/17/2024#
        bl.HdrAmt = 236 : bl.BillNo = "INV-44" : bl.Ac_Name = "Ravi & Co" : bl.LoggedInCompanyId = 5
        ' This is the same pattern as the Mah save, except that the logged-in company is 5 and the
        ' document comes from Doc_ID.
        Assert.False(bl.fnSaveInvoiceEntry())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute USP_IsBillNoDuplicate 5,10,'INV-44','S/0044',''", sql)
        Assert.Contains("Execute Usp_SaveDayBookHdrforSales 'S/0044', 10, '20240417', 236, 'INV-44',", sql)
    End Sub

    <Fact>
    Public Sub MbpSalesBillDeleteRemovesItAndItsOutstanding()
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLSalesForMBP
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0044" : bl.BillNo = "INV-44" : bl.LoggedInCompanyId = 5
        ' BillNo is set, but the asserted commands carry only the transaction number and the
        ' logged-in company.
        Assert.True(bl.fnDeleteTrans())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Execute Usp_DeleteTrans @TransNo, @CompanyID" & vbTab & "@TransNo='S/0044', @CompanyID=5", sql)
        Assert.Contains("Execute Usp_DelOS @TransNo, @CompanyID" & vbTab & "@TransNo='S/0044', @CompanyID=5", sql)
    End Sub

    <Fact>
    Public Sub GstNoteSavesHeaderLinesGstAndItems()
        Dim m As Long = StandIn.Mark()
        Dim bl As New CyteRio.clsBLPayment
        bl.DBName = "Books2024" : bl.TransactionNo = "DN/0005" : bl.DocumentID = 18 : bl.TransactionDate = #4/20/2024#
        ' ChequeDate is empty, and the final amount and reference invoice date are never set. The
        ' expected fragments show the last two sent as 0.
        bl.Amount = 118 : bl.Ac_Name = "Ravi & Co" : bl.CompanyID = 3 : bl.ChequeNo = "DN-5" : bl.ChequeDate = ""
        bl.TaxableAmt = 100 : bl.TaxHead1 = "Input IGST" : bl.TaxAmt1 = 18 : bl.HSNCode = "7214" : bl.RefInvNo = "PB-17" : bl.Reason = "Rate difference"
        Dim entries As New DataTable
        ' The Dr_Cr text "Cr" is expected to go out as the single letter C.
        entries.Columns.Add("Dr_Cr") : entries.Columns.Add("Amount", GetType(Double)) : entries.Columns.Add("Account")
        entries.Rows.Add("Cr", 100, "Purchase Return")
        bl.EntryTable = entries
        Dim items As New DataTable
        items.Columns.Add("SrNo", GetType(Integer)) : items.Columns.Add("Item") : items.Columns.Add("Units", GetType(Double)) : items.Columns.Add("Basic", GetType(Double))
        items.Rows.Add(1, "Steel rod", 2, 50)
        bl.ItemDetails = items
        ' The note saves with no canned result rows and keeps its own transaction number. Unlike
        ' the sales saves, it does not take a number from the server.
        Assert.True(bl.fnSaveDebitCreditNoteGST())
        Assert.Equal("DN/0005", bl.TransactionNo)
        Dim sql As String = StandIn.LoggedSince(m)
        ' The transaction date binds as eight-digit text, and Amount binds as the note total.
        Assert.Contains("@TransNo='DN/0005', @DocID=18, @TransDate='20240420', @Amount=118,", sql)
        Assert.Contains("@DrCr='C', @Amount=100, @Account='Purchase Return', @ACName='Ravi & Co'", sql)
        Assert.Contains("@TaxHead='Input IGST', @TaxAmt=18,", sql)
        Assert.Contains("@TaxableAmt=100, @FinalAmount=0, @HSNCode='7214', @RefInvNo='PB-17', @RefInvDate=0, @Reason='Rate difference'", sql)
        ' Item lines carry CompanyID (3), not a logged-in company.
        Assert.Contains("@Item='Steel rod', @Units=2, @Basic=50, @CompanyID=3", sql)
        Assert.Contains("COMMIT", sql)
    End Sub

    <Fact>
    Public Sub SalesResaveClearsItemsUnderBothNumbersAndARejectedHeaderIsNotCommitted()
        ' The header hands back a new number: the old number's item lines go too.
        Dim m As Long = StandIn.Mark("== Books2024 Execute Usp_CallSaveDayBookHdr 'S/0046'" & vbLf &
                                     "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "7" & vbTab & "SR/0046")
        ' This save uses the canned block above, which renumbers the bill from S/0046 to SR/0046.
        Dim bl As New CyteRio.clsBLSales
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0046" : bl.Doc_ID = 11 : bl.TransactionDate = #4/18/2024#
        bl.HdrAmt = 500 : bl.BillNo = "INV-46" : bl.Ac_Name = "Ravi & Co" : bl.LoggedInCompanyId = 3
        Assert.True(bl.fnSaveInvoiceEntry())
        Dim sql As String = StandIn.LoggedSince(m)
        ' Item lines are cleared under the old number and under the new one. Without both deletes,
        ' lines stored under the old number would remain beside the new ones.
        Assert.Contains("Execute Usp_DeleteDayBook_ItemDtl 'S/0046',3", sql)
        Assert.Contains("Execute Usp_DeleteDayBook_ItemDtl 'SR/0046',3", sql)

        ' The header refuses the bill; the cash voucher after it saves, yet the bill rolls back.
        m = StandIn.Mark("== Books2024 Execute Usp_CallSaveDayBookHdr 'S/0047'" & vbLf &
                         "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & "Bill No. already exists" & vbTab & "0" & vbTab & "S/0047" & vbLf &
                         "== Books2024 Execute USP_CallSavePaymentHdr" & vbLf &
                         "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "9" & vbTab & "C/0009")
        bl = New CyteRio.clsBLSales
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0047" : bl.Doc_ID = 11 : bl.TransactionDate = #4/18/2024#
        bl.HdrAmt = 500 : bl.BillNo = "INV-47" : bl.Ac_Name = "Ravi & Co" : bl.LoggedInCompanyId = 3
        ' CashRecd with a CashAc makes the save also send USP_CallSavePaymentHdr.
        bl.CashRecd = True : bl.CashAc = "Cash"
        ' The refusal must make the whole save return False. Everything is rolled back, including
        ' the voucher that did save.
        Assert.False(bl.fnSaveInvoiceEntry())
        sql = StandIn.LoggedSince(m)
        Assert.Contains("ROLLBACK", sql)
        Assert.DoesNotContain("COMMIT", sql)
    End Sub

    <Fact>
    Public Sub MahSalesEditWithADeletedItemLineAndNoBillDateSavesTheRest()
        ' The canned block returns Result 1 and the bill's own number for the sale header.
        Dim m As Long = StandIn.Mark("== Books2024 USP_CallSaveSaleDaybookHdr" & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "1" & vbTab & "S/0060")
        Dim bl As New CyteRio.clsBLSalesmah
        bl.DBName = "Books2024" : bl.TransactionNo = "S/0060" : bl.DocumentID = 10 : bl.TransactionDate = #4/15/2024#
        ' An empty BillDate must become NULL in the stock header. The ChallanDate text goes out as
        ' eight digits.
        bl.BillNo = "INV-60" : bl.BillDate = "" : bl.ChallanDate = "2024-04-15" : bl.Ac_Name = "Ravi & Co" : bl.CompanyID = 3 : bl.ItemType = "F"
        bl.EntryTable = New DataTable
        For Each c In "Dr_Cr,Amount,Account,Narration,CC_Name".Split(","c)
            bl.EntryTable.Columns.Add(c, GetType(Object))
        Next
        bl.EntryTable.Rows.Add("Cr", 500, "Sales A/c", "Bill INV-60", DBNull.Value)
        Dim items As New DataTable
        ' The item column names include "Sr. No" with its space and dot, as the edit reads them.
        For Each c In "Sr. No,Item,ROLLS,UNITS,Rate,BoxQty,BoxSrNo,NoPerBox,Packing,ChheadNo,NameOfGoods,RateFrmDB,Amount".Split(","c)
            items.Columns.Add(c, GetType(Object))
        Next
        items.Rows.Add(1, "Steel rod", 0, 2, 250, 0, "", 0, "", "", "Rods", 250, 500)
        items.Rows.Add(2, "Bolt 8mm", 0, 100, 5, 0, "", 0, "Box", "", "Bolts", 5, 500)
        ' AcceptChanges and then Delete leave row 0 in the table in the Deleted state, rather than
        ' removing it. The edit has to skip that row, so only Bolt 8mm is sent.
        items.AcceptChanges()
        items.Rows(0).Delete()
        bl.ItemDetails = items
        Assert.True(bl.fnEditSales())
        Dim sql As String = StandIn.LoggedSince(m)
        ' In this fragment the empty BillDate shows as NULL, and the company inlined is CompanyID
        ' (3).
        Assert.Contains("Execute Usp_UpdateStock_Hdr 'F','S/0060', '', '', 10, '', '20240415', 'Ravi & Co', 'INV-60', NULL, 3,", sql)
        Assert.Contains("@ItemName='Bolt 8mm'", sql)
        Assert.DoesNotContain("@ItemName='Steel rod'", sql)
        Assert.Contains("COMMIT", sql)
    End Sub

    <Fact>
    Public Sub MahPendingOrdersAndItemsForSaleSendEnglishMonthsUnderAFrenchCulture()
        Dim m As Long = StandIn.Mark()
        ' Under fr-FR, a plain MMM format would give a French month name. The expected text, with
        ' an English month abbreviation, means these reads format their dates independent of the
        ' current culture.
        TestCulture.Under("fr-FR", Sub()
            Dim bl As New CyteRio.clsBLSalesmah
            bl.DBName = "Books2024" : bl.CompanyID = 3 : bl.PeriodID = 8 : bl.TransactionDate = #2/15/2024# : bl.Ac_Name = "Ravi & Co" : bl.ItemType = "G" : bl.JobType = "S"
            bl.fnGetPendingOrderDetails()
            bl.fnGetItemsForSale()
        End Sub)
        Dim sql As String = StandIn.LoggedSince(m)
        ' The pending-order read inlines the date plus the two 'Y' flags, while JobType and
        ' account stay bound.
        Assert.Contains("Execute Usp_GetReportSourceForPendingSO 3, 8, @JobType, '15-Feb-2024','Y','Y',@ACName,''", sql)
        Assert.Contains("Execute Usp_GetItemsForSale 3,8,'S','G','15-Feb-2024'", sql)
    End Sub

    <Fact>
    Public Sub MahSaleWithItemsAndNoBillDateSendsNullForTheStockHeader()
        Dim m As Long = StandIn.Mark("== Books2024 USP_CallSaveSaleDaybookHdr" & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "1" & vbTab & "S/0051")
        ' ItemDetails is an empty table with no columns, so the save has no item lines to write.
        Dim bl As New CyteRio.clsBLSalesForMBP With {.DBName = "Books2024", .TransactionNo = "S/0051", .Doc_ID = 5, .TransactionDate = #4/15/2024#,
            .BillNo = "INV-51", .BillDate = "", .ChallanDate = "2024-04-15", .Amount = 590, .Ac_Name = "Ravi & Co", .CompanyID = 3, .PeriodID = 8,
            .ItemType = "F", .ItemDetails = New DataTable}
        bl.EntryTable = New DataTable
        For Each c In "Dr_Cr,Amount,Account,Narration,CC_Name".Split(","c)
            bl.EntryTable.Columns.Add(c, GetType(Object))
        Next
        bl.EntryTable.Rows.Add("Cr", 590, "Sales A/c", "Bill INV-51", DBNull.Value)
        Assert.True(bl.fnSaveSales())
        Dim sql As String = StandIn.LoggedSince(m)
        ' The stock header is sent with positional @p parameters rather than named ones.
        Assert.Contains("Execute Usp_SaveSaleStockFGHdr @p0,", sql)
        ' The empty BillDate binds as @p8=NULL, followed by CompanyID and PeriodID.
        Assert.Contains("@p7='INV-51', @p8=NULL, @p9=3, @p10=8,", sql)
        Assert.Contains("TRAN" & vbTab & "COMMIT", sql)
    End Sub
End Class
