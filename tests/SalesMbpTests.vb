' The MBP sales screen's reads, checks and delete (clsBLSalesForMBP) that set their fields and then
' called nothing, now joined to their MAH twins or to new procedures, against the SQL Server stand-in.
Public Class SalesMbpTests
    ''' <summary>
    ''' Builds a clsBLSalesForMBP with every field these tests read. CompanyID and PeriodID (3, 8)
    ''' differ from LoggedInCompanyId and LoggedInPeriodId (5, 9), so each logged command shows
    ''' which pair a method sends. The account name has an apostrophe, so a doubled quote in the log
    ''' shows the name was escaped for inline SQL.
    ''' </summary>
    Private Shared Function NewBl(ByVal strTransNo As String, ByVal strBillNo As String, ByVal intDocId As Integer) As CyteRio.clsBLSalesForMBP
        Return New CyteRio.clsBLSalesForMBP With {.DBName = "Books2024", .CompanyID = 3, .PeriodID = 8, .LoggedInCompanyId = 5, .LoggedInPeriodId = 9,
            .TransactionNo = strTransNo, .BillNo = strBillNo, .Doc_ID = intDocId, .TransactionDate = #4/15/2024#, .Ac_Name = "O'Hare Traders",
            .JobType = "JW", .ItemType = "F", .Criteria = "Amt>0", .SalesHead = "Sales GST", .Type = "P", .StartDate = #4/1/2024#,
            .EndDate = #3/31/2025#, .FormType = "Sales", .Scheme = "Diwali", .ItemName = "Steel rod", .IsOMS = True, .SDate = #4/1/2024#, .Compnay = "C"}
    End Function

    <Fact>
    Public Sub ReadsWithAMahTwinCallItWithTheirFields()
        ' Only one canned result is given: a command on Books2024 that contains
        ' Usp_GetSingleInvoice gets a TransNo column with one row. That is why fnGetSingleInvoice
        ' is expected to return exactly one row.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_GetSingleInvoice" & vbLf & "TransNo" & vbLf & "S/0070")
        Dim bl = NewBl("S/0070", "INV-7", 10)
        Assert.Equal(1, bl.fnGetSingleInvoice().Rows.Count)
        ' The results of these reads are not checked, only the commands they log after the mark.
        bl.fnGetPendingOrderDetails() : bl.fnGetTDSNatures() : bl.fnCCApplicable() : bl.fnGetAllTransactions() : bl.fnGetSingleVoucher()
        bl.fnGetStockinHandItemRolls() : bl.fnGetItemsForSale() : bl.fnGetItemMasterData() : bl.fnSuggestChallanAndBillNo() : bl.fnGetSales()
        bl.fnGetPendingOrderForEdit() : bl.fnGetCrDays() : bl.fnGetPendingOrderDataSource()
        Dim sql As String = StandIn.LoggedSince(m)
        ' Each entry is a fragment expected somewhere in the log. SQL lines carry the command, a
        ' tab, then the bound parameter values. BATCH lines carry inline text. Fragments that end
        ' at an opening quote stop just before a date whose text is not pinned here.
        For Each s In {"SQL" & vbTab & "Execute Usp_GetSingleInvoice @TransNo,3,8" & vbTab & "@TransNo='S/0070'",
                       "SQL" & vbTab & "Execute Usp_GetReportSourceForPendingSO 3, 8, @JobType, '", "@JobType='JW', @ACName='O''Hare Traders'",
                       "BATCH" & vbTab & "Usp_GetTDSNature", "BATCH" & vbTab & "USP_GetCCApplicabilityTdsPer  'O''Hare Traders',3",
                       "BATCH" & vbTab & "USP_GetAllSalesTransactions 3,8,10,'F','Amt>0'", "Execute Usp_GetSingleVoucher @p0" & vbTab & "@p0='S/0070'",
                       "Execute Usp_GetStkItemRollsGodown 3,8,'JW','F','", "Execute Usp_GetItemsForSale 3,8,'JW','F','", "Execute Usp_GetItemMasterData",
                       "USP_GenerateInvoiceNo 3,8,'Sales GST', '", "Usp_GetSalesDetail 'S/0070','F'", "Execute Usp_GetReportSourceForPendingSOForEdit  3, 8, '",
                       "'O''Hare Traders', 'S/0070'", "Execute Usp_GetCrDays 'O''Hare Traders',5"}
            Assert.Contains(s, sql)
        Next
        ' Splitting on the text and subtracting one from the piece count gives the number of
        ' occurrences: two occurrences give three pieces, and 3 - 1 = 2. The ForEdit procedure
        ' does not match, because "ForEdit" follows "SO" before the space. So exactly two of the
        ' reads must reach the plain pending-order procedure.
        Assert.Equal(2, sql.Split({"Usp_GetReportSourceForPendingSO 3, 8,"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub ReadsWithoutATwinRunTheirNewProcedures()
        ' The canned row makes fnGetInvOrderNo return its OrderNo cell as a string, SO/12.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_GetInvOrderNo" & vbLf & "OrderNo" & vbLf & "SO/12")
        Dim bl = NewBl("S/0070", "INV-7", 10)
        Assert.Equal("SO/12", bl.fnGetInvOrderNo())
        bl.fnGetExpenceDetails() : bl.fnGetDispatchThro() : bl.fnGetSampleForImport() : bl.fnGetSalesInvoice() : bl.fnGetItemDtl()
        bl.fnGetDispatchDocument() : bl.fnGetOrderNo() : bl.fnGetOrderItemDtl() : bl.fnIsItemUnderSCHEME() : bl.fnGetSalesRetDetails()
        bl.fnGetReportSourceForSingleInvoice() : bl.fnGetRefBillNo() : bl.fnGetTaxACForItem() : bl.fnGetBillForSaleRet()
        Dim sql As String = StandIn.LoggedSince(m)
        ' The expected values split by company pair. DispatchThro, SampleForImport, BillForSaleRet
        ' and the date-range read bind the logged-in pair 5, 9. GetOrderNo, GetOrderItemDtl and
        ' ReportSourceForSingleInvoice bind 3, 8. Dates bind as full datetime text, and the True
        ' IsOMS flag binds as 1.
        For Each s In {"Execute Usp_GetInvOrderNo @TransNo" & vbTab & "@TransNo='S/0070'", "Execute Usp_GetExpenceDetails @TransNo" & vbTab & "@TransNo='S/0070'",
                       "Execute Usp_GetDispatchThro @CompanyID, @PeriodID" & vbTab & "@CompanyID=5, @PeriodID=9",
                       "Execute Usp_GetSampleForImport @CompanyID, @PeriodID" & vbTab & "@CompanyID=5, @PeriodID=9",
                       "@CompanyID=5, @PeriodID=9, @DocID=10, @StartDate='2024-04-01 00:00:00.000', @EndDate='2025-03-31 00:00:00.000', @ACName='O''Hare Traders', @Criteria='Amt>0', @FormType='Sales'",
                       "Execute Usp_GetItemDtl @Type" & vbTab & "@Type='P'", "Execute Usp_GetDispatchDocument @ACName" & vbTab & "@ACName='O''Hare Traders'",
                       "Execute Usp_GetOrderNo @CompanyID, @PeriodID, @Type, @TransNo" & vbTab & "@CompanyID=3, @PeriodID=8, @Type='P', @TransNo='S/0070'",
                       "Execute Usp_GetOrderItemDtl @CompanyID, @PeriodID, @TransNo, @TransDate" & vbTab & "@CompanyID=3, @PeriodID=8, @TransNo='S/0070', @TransDate='2024-04-15 00:00:00.000'",
                       "Execute Usp_IsItemUnderScheme @Scheme" & vbTab & "@Scheme='Diwali'", "Execute Usp_GetSalesRetDetails @TransNo" & vbTab & "@TransNo='S/0070'",
                       "Execute Usp_GetReportSourceForSingleInvoice @CompanyID, @PeriodID, @TransNo" & vbTab & "@CompanyID=3, @PeriodID=8, @TransNo='S/0070'",
                       "Execute Usp_GetRefBillNo @DocID" & vbTab & "@DocID=10", "@ItemName='Steel rod', @IsOMS=1, @ACName='O''Hare Traders'",
                       "Execute Usp_GetBillForSaleRet @CompanyID, @PeriodID" & vbTab & "@CompanyID=5, @PeriodID=9"}
            Assert.Contains(s, sql)
        Next
    End Sub

    <Fact>
    Public Sub ChecksGiveBothAnswers()
        ' The INV-7 blocks come ahead of the general block for the same procedure. As a result,
        ' the bill INV-7 gets a value or message, while the other bill gets NULL. The print flag
        ' is a bit column matched only for DocID 10.
        Dim m As Long = StandIn.Mark(String.Join(vbLf, {"== Books2024 @BillNo='INV-7'", "Dup", "S/0061", "== Books2024 Usp_DuplicateBillNo", "Dup", "NULL",
            "== Books2024 Usp_CheckSalesDelete 'INV-7'", "ErrMsg", "A return is made against this bill", "== Books2024 Usp_CheckSalesDelete", "ErrMsg", "NULL",
            "== Books2024 @DocID=10", "PrintAfterSave:bit", "1",
            "== Books2024 Usp_ValidateSROnDelete @TransNo @TransNo='S/0070'", "Msg", "Return adjusted in a bill",
            "== Books2024 @TransNo='S/0070', @SDate", "Msg", "Return of a closed period"}))
        Dim bl = NewBl("S/0070", "INV-7", 10), other = NewBl("S/0071", "INV-8", 11)
        ' fnDuplicateBillNo returns False when the server hands back a transaction number in Dup,
        ' and True when Dup is NULL.
        Assert.False(bl.fnDuplicateBillNo())
        Assert.True(other.fnDuplicateBillNo())
        Assert.Equal("A return is made against this bill", bl.fnChkSalesDelete())
        ' When the server returns NULL, the delete check gives an empty string rather than
        ' Nothing.
        Assert.Equal("", other.fnChkSalesDelete())
        Assert.True(bl.fnIsPrintVouchAfterSave())
        ' DocID 11 has no canned row, so the print flag reads as False.
        Assert.False(other.fnIsPrintVouchAfterSave())
        Assert.Equal("Return adjusted in a bill", bl.fnValidateSROnDelete())
        Assert.Equal("", other.fnValidateSROnDelete())
        Assert.Equal("Return of a closed period", bl.fnValidSrOnDel())
        Assert.Equal("", other.fnValidSrOnDel())
        Dim sql As String = StandIn.LoggedSince(m)
        ' The duplicate check inlines Doc_ID and the logged-in pair, but binds the bill number,
        ' the transaction number and the account name.
        Assert.Contains("Usp_DuplicateBillNo @BillNo,@TransNo,10,@ACName,5,9" & vbTab & "@BillNo='INV-7', @TransNo='S/0070', @ACName='O''Hare Traders'", sql)
        Assert.Contains("Execute Usp_IsPrintVouchAfterSave @DocID" & vbTab & "@DocID=11", sql)
        Assert.Contains("Execute Usp_ValidSrOnDel @CompanyID, @PeriodID, @TransNo, @SDate" & vbTab & "@CompanyID=5, @PeriodID=9, @TransNo='S/0071', @SDate='2024-04-01 00:00:00.000'", sql)
    End Sub

    <Fact>
    Public Sub DeleteEntryRemovesItsOutstandingOnlyWhenTheServerAgrees()
        ' A NULL ErrMsg from Usp_DeleteTrans means the server accepted the delete. A text ErrMsg
        ' is a refusal, and that text ends up in Message.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_DeleteTrans 'S/0070'" & vbLf & "ErrMsg" & vbLf & "NULL" & vbLf &
                                     "== Books2024 Usp_DeleteTrans 'S/0071'" & vbLf & "ErrMsg" & vbLf & "Entry is locked")
        Dim bl = NewBl("S/0070", "INV-7", 10), locked = NewBl("S/0071", "INV-8", 10)
        Assert.True(bl.fnDeleteEntry())
        Assert.False(locked.fnDeleteEntry())
        Assert.Equal("Entry is locked", locked.Message)
        Dim sql As String = StandIn.LoggedSince(m)
        ' Both calls inline the logged-in company (5). usp_DelOS runs only after an accepted
        ' delete, so the locked entry's outstanding stays.
        Assert.Contains("BATCH" & vbTab & "Execute Usp_DeleteTrans 'S/0070',5", sql)
        Assert.Contains("BATCH" & vbTab & "usp_DelOS 'S/0070',5", sql)
        Assert.DoesNotContain("usp_DelOS 'S/0071'", sql)
        ' fnDeleteTransAging sends usp_DelOS on its own, with no delete check before it.
        Assert.True(locked.fnDeleteTransAging())
        Assert.Contains("usp_DelOS 'S/0071',5", StandIn.LoggedSince(m))
    End Sub
End Class
