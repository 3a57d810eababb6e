' Jobs that lost a value the caller set, ran in no named database, or gave a wrong result, through
' their clsBL classes against the SQL Server stand-in, and the AIS parsers on files made here.
Public Class FixesTests
    ' The stand-in gives no rows, so jobs that read a result row throw after their SQL is logged.
    Private Shared Sub Quietly(ByVal job As Action)
        ' Any exception from the job is swallowed, so only the SQL the job logged before failing
        ' is checked; a job that fails before logging leaves the later Assert.Contains to fail
        ' instead.
        Try
            job()
        Catch
        End Try
    End Sub

    ' A logged line of the command in the database.
    Private Shared Sub AssertRanIn(ByVal sql As String, ByVal db As String, ByVal command As String)
        ' The log is split on line feeds, and one line must hold both the database name between
        ' tabs and the command, like Books2024, tab, SQL, tab, Execute ...; a command logged under
        ' another database does not pass.
        Assert.Contains(sql.Split(ChrW(10)), Function(l) l.Contains(vbTab & db & vbTab) AndAlso l.Contains(command))
    End Sub

    <Fact>
    Public Sub SetValuesReachTheSql()
        ' LoggedSince reads back only the SQL logged after this mark, so commands from earlier
        ' tests cannot satisfy the checks below.
        Dim m As Long = StandIn.Mark()
        ' Each job is built with object initializers and run once; the checks below need each set
        ' value, such as TransNo SO/0088 and CompanyID 3, to appear in that job's SQL.
        Call New ClsBLOrder With {.DBName = "Books2024", .TransNo = "SO/0088", .CompanyID = 3}.fnDeleteOrder()
        ' The company and period must lead the E-invoice call's arguments as 3,8, in that order.
        Call New clsBlLrDetails With {.DBName = "Books2024", .LoggedCompanyId = 3, .LoggedPeriodId = 8}.getDataSouceforEInvoiceDetails()
        ' VB date literals are month/day/year, so #7/5/2024# is 5 July and must go out as
        ' 20240705, with Sdate and Edate as 20240401 and 20240630.
        Call New clsBLServiceTax_Challan("Books2024") With {.LoggedCompanyId = 3, .SChallan = "CH/1", .SChDate = #7/5/2024#,
            .Sdate = #4/1/2024#, .Edate = #6/30/2024#, .ChallanDtl = New DataTable}.fnSaveServiceTax_Challan()
        Dim cheques As New DataTable
        ' Used and Cancelled are Boolean so they can go out as the 0,0 in the cheque command; the
        ' cheque number itself travels as the @ChequeNo parameter.
        cheques.Columns.Add("ChequeNos") : cheques.Columns.Add("Used", GetType(Boolean)) : cheques.Columns.Add("Cancelled", GetType(Boolean))
        cheques.Rows.Add("000101", False, False)
        Call New clsBLChequeBookMaster("Books2024") With {.CompanyId = 3, .Bank = "State Bank", .Remark = "Torn", .Chequedetails = cheques}.fnSaveChequebookdetails()
        ' The repurchase date must appear quoted as '20240301', followed by NULL and then the
        ' reference number.
        Call New clsBLOpBalShareEntry("Books2024") With {.ComId = 3, .Shh_RePurchaseDt = #3/1/2024#, .Shh_RefTransNo = "SH/0007"}.fnSaveOpBalShareEntry()
        ' This date is checked in its parameter form, with a midnight time part.
        Call New clsBlService_ExciseDtl("Books2024") With {.pLoginWebsiteDate = #11/4/2024#}.fn_SaveLoginToWebsiteDtls()
        Call New clsBLTaxComputation With {.DBName = "Books2024", .ComId = 3, .AssessmentYear = "2025-26", .UserId = "7"}.fnSaveTaxComputation(New TaxComputationResult)
        ' Quietly is needed because this read fails on the empty reply; its WHERE clause is logged
        ' first and checked below.
        Quietly(Sub() Call New clsBLAISImport With {.DBName = "Books2024", .ComId = 3, .AssessmentYear = "2025-26"}.fnGetAISImportDetails(12))
        Call New clsBLShareBill With {.DBName = "Books2024", .LoggedCompanyId = 3}.fnGetBrokerForFilter()
        ' Assert.Contains matches exact substrings, so spacing in the expected commands, such as
        ' the two spaces after USP_SaveChallanHdr, must match character for character.
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Usp_DeleteOrder 'SO/0088',3", sql)
        Assert.Contains("USP_GetEinvoiceDetailsForJson 3,8,", sql)
        Assert.Contains("USP_SaveChallanHdr  '','CH/1', 3, 20240705,20240401,20240630,", sql)
        Assert.Contains("Usp_SaveChequenos 0, @ChequeNo, 0,0, 'Torn' ", sql)
        Assert.Contains(",'20240301',NULL,'SH/0007',", sql)
        Assert.Contains("@LoginDate='2024-11-04 00:00:00.000'", sql)
        Assert.Contains("@User_ID = '7'", sql)
        Assert.Contains("WHERE H.Co_ID = 3 AND H.Asst_Year = '2025-26'", sql)
        Assert.Contains("Usp_GetBrokerForFilter 3", sql)
    End Sub

    <Fact>
    Public Sub DatabaseNameIsHandedOn()
        ' Each command below must be logged on a line tagged Books2024, the DBName set on its
        ' object, not merely appear somewhere in the log.
        Dim m As Long = StandIn.Mark()
        Call New clsBlLrDetails With {.DBName = "Books2024"}.fnRetrieveJSonStruct("GSTR1")
        Call New clsBLBankSlip With {.DBName = "Books2024", .BankName = "State Bank", .SlipDate = #5/2/2024#}.fnGetReportSourceForBankSlip()
        ' selMonth and Group feed the two cash-flow commands: the group-wise one gets 3, 'Apr' and
        ' the account-wise one adds 'Expenses'.
        Dim flow As New clsBLCashFlow With {.DBName = "Books2024", .LoggedCompanyId = 3, .selMonth = "Apr", .Group = "Expenses"}
        flow.fngerGrpwisecashflow() : flow.fngerAcwisecashflow()
        Call New clsBLRegisters With {.DBName = "Books2024"}.fnGetItemPerson()
        Dim rates As New DataTable
        rates.Columns.Add("Name") : rates.Columns.Add("Rate", GetType(Double)) : rates.Columns.Add("Lock", GetType(Boolean))
        rates.Rows.Add("Gold", 6200.5, False)
        Call New clsBLRateMaster With {.DBName = "Books2024", .UserId = "7", .SalesAll = rates}.fnSaveOMRate()
        ' The empty Criteria must go out as '' to Usp_GetAllReportTemplates and the template name
        ' to Usp_GetColsForTemplate; the checks also require Usp_CreateProcedure under Books2024.
        Dim builder As New clsBLReportBuilder With {.DBName = "Books2024", .Criteria = "", .TemplateName = "Stock", .USPName = "Usp_XLRptSrcFor_Stock"}
        builder.fnGetTemplates() : builder.fnGetColumns() : builder.fnRetrieveData()
        Dim sql As String = StandIn.LoggedSince(m)
        For Each cmd As String In {"Usp_LoadJsonStruct 'GSTR1'", "Usp_GetReportSourceForBankSlip", "Usp_getLedgerGrpWise 3, 'Apr'", "Usp_getLedgerAcWise 3, 'Apr','Expenses'",
                             "Usp_GetItemPerson", "Usp_SaveOMRate", "Usp_GetAllReportTemplates ''", "Usp_GetColsForTemplate 'Stock'", "Usp_CreateProcedure"}
            AssertRanIn(sql, "Books2024", cmd)
        Next
    End Sub

    <Fact>
    Public Sub SlipsNoLongerGiveAWrongResult()
        Dim m As Long = StandIn.Mark()
        ' The account check runs in the company's database, not the master one.
        Call New clsBLAccountMaster With {.DBName = "Books2024", .Name = "Cash", .ComId = 3}.fncheckDetailsUsed()
        ' The AIS link and remarks go to their own parameters.
        Quietly(Sub() Call New clblIT_Salary With {.DBName = "Books2024", .CoID = 3, .AsstYear = "2025-26", .EmployerName = "Acme",
            .SourceType = "AIS", .AISDetailID = 41, .Remarks = "From AIS"}.fnInsertSalary())
        ' AIS detail 42 here against 41 for the salary insert lets the checks below tell the two
        ' inserts' parameters apart.
        Quietly(Sub() Call New clblIT_BusinessIncome With {.DBName = "Books2024", .CoID = 3, .AsstYear = "2025-26", .BusinessNature = "Trading",
            .SourceType = "AIS", .AISDetailID = 42, .Remarks = "From AIS"}.fnInsertBusinessIncome())
        Dim entries As New DataTable
        entries.Columns.Add("Narration") : entries.Rows.Add("Fuel")
        Call New clsBLAutoExpenseMod With {.DBName = "Books2024", .DocID = 2, .GrTransNo = "GR/5", .EntryTable = entries}.fnSaveTrans()
        ' A create that fails before CREATE DATABASE drops nothing.
        Assert.False(New clsBLPeriod With {.NewDbName = "Books2025"}.fnCreateNewDataBase())
        ' The script lookups make their own data layer.
        Call New clsBLScriptMaster("Books2024") With {.Name = "Acme Ltd"}.fnGetIdOfScriptName()
        Call New clsBLScriptSchemeMasterDtlsEdit("Books2024") With {.Id = 5}.fnGetScriptOnEdit()
        Dim sql As String = StandIn.LoggedSince(m)
        ' The four spaces and the Books2024 tag must both match for the account check to pass.
        AssertRanIn(sql, "Books2024", "Execute Usp_CheckAccountUsed    'Cash',3")
        Assert.Contains("@Source_Type='AIS', @AIS_Detail_ID=41, @Remarks='From AIS'", sql)
        Assert.Contains("@Source_Type='AIS', @AIS_Detail_ID=42, @Remarks='From AIS'", sql)
        Assert.Contains(",'GR/5',", sql)
        ' No line logged since the mark may name Books2025 at all, whether as a target database or
        ' inside a command.
        Assert.DoesNotContain("Books2025", sql)
        Assert.Contains("Execute Usp_GetIdOfScriptName 'Acme Ltd'", sql)
        Assert.Contains("Execute Usp_GetDetailsOfScriptinEdit  '5'", sql)
    End Sub

    <Fact>
    Public Sub AisParsersKeepRowsHeadersAndTansApart()
        ' Nine text lines: the Part B1 header, a salary row and an interest row each followed by a
        ' quarter line, the Part B2 headers, and two security sales, one short term and one long
        ' term.
        Dim lines = {"Part B1 - Information relating to tax deducted or collected at source",
            "1 TDS-192 Salary received (Section 192) SAMPLE EMPLOYER LTD (MUMS12345A) 1 150,000",
            "1 Q1(Apr-Jun) 30/06/2024 150,000 15,000 15,000 Active",
            "2 TDS-194A Interest other than Interest on securities (Section 194A) SAMPLE BANK LTD (MUMS54321B) 1 8,000",
            "1 Q3(Oct-Dec) 31/12/2024 8,000 800 800 Active",
            "Part B2 - Information relating to specified financial transactions", "Sale of securities and units of mutual fund",
            "01/08/2024 SAMPLE IND (INE000A01011) Listed Equity Share Short term 100 1,000.00 100,000.00 1,500.00 150,000.00 120,000.00 100,000.00 Active",
            "05/09/2024 OTHER IND (INE000B01012) Listed Equity Share Long term 50 400.00 20,000.00 500.00 25,000.00 22,000.00 20,000.00 Active"}
        Dim builder As New PdfDocumentBuilder
        Dim page = builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4)
        Dim font = builder.AddStandard14Font(UglyToad.PdfPig.Fonts.Standard14Fonts.Standard14Font.Helvetica)
        For i = 0 To lines.Length - 1
            ' Each line sits 12 points below the one before, from y = 800; the ninth, i = 8, lands
            ' at 800 - 96 = 704, so every source line stays a separate text line at 6 points.
            page.AddText(lines(i), 6, New UglyToad.PdfPig.Core.PdfPoint(20, 800 - 12 * i), font)
        Next
        Dim pdf = Path.Combine(Path.GetTempPath(), "FixesTest.pdf")
        File.WriteAllBytes(pdf, builder.Build())
        Dim details = AISPDFParser.ParseAISPDF(pdf, Nothing)
        ' Single fails unless exactly one detail has head SAL, so the quarter line under the
        ' salary row must not become a salary detail of its own.
        Dim sal = details.Single(Function(d) d.IT_Head = "SAL")
        ' 150,000 is read as 150000, both TAN fields take the code in parentheses after the
        ' employer name, and Source_PAN stays empty.
        Assert.Equal((150000D, "MUMS12345A", "MUMS12345A", ""), (sal.Amount, sal.Deductor_TAN, sal.Source_TAN, sal.Source_PAN))
        ' The 194A detail must take 8,000, the last figure on its row, not the 1 before it.
        Assert.Equal(8000D, details.Single(Function(d) d.Section_Code = "194A").Amount)
        ' Sorting by Sale_Date puts the 01/08/2024 sale first, so the short-term sale must map to
        ' 111A - STCG and the long-term one to 112A - LTCG.
        Assert.Equal({"111A - STCG", "112A - LTCG"}, details.Where(Function(d) d.IT_Head = "CG").OrderBy(Function(d) d.Sale_Date).Select(Function(d) d.IT_Schedule))

        ' The JSON download, encrypted as AISJSONParser decrypts it (see AisTests).
        Const Password As String = "abcde1234f01011990"
        ' Keys are unquoted and strings single-quoted, so this passes only if the parser reads
        ' that relaxed JSON; the one tdsTcs element names the deductor in l2 and gives transaction
        ' id and amount in l1.
        Dim plain = Encoding.UTF8.GetBytes("{userDetails:{panNumber:'abcde1234f',financialYear:'2024-25'},aisPartBDetails:[{sectionKey:'tdsTcs',elements:[" &
            "{l2:{columnData:[['Salary','TDS-192','Salary','SAMPLE EMPLOYER LTD (MUMS12345A)']]},l1:{columnLabel:[{field:'tsnId'},{field:'amtPaid'}],columnData:[['T1','150,000']]}}]}]}")
        ' Fixed IV bytes 1 to 16 and salt bytes 101 to 116 make the written file the same on every
        ' run.
        Dim iv = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray(), salt = Enumerable.Range(101, 16).Select(Function(i) CByte(i)).ToArray()
        Dim json = Path.Combine(Path.GetTempPath(), "FixesTest.json")
        ' The key comes from PBKDF2 with SHA-256 and 1000 iterations over the password with a
        ' fixed string inserted after its tenth character.
        Using kdf As New Rfc2898DeriveBytes(Encoding.UTF8.GetBytes(Password.Substring(0, 10) & "GQ39%*g" & Password.Substring(10)), salt, 1000, HashAlgorithmName.SHA256), aes As Aes = Aes.Create()
            ' 32 bytes give a 256-bit AES key; Aes.Create defaults to CBC mode with PKCS7 padding.
            aes.Key = kdf.GetBytes(32) : aes.IV = iv
            ' BitConverter.ToString writes each byte as two hex digits joined by hyphens, so with
            ' hyphens removed the file starts with 32 hex characters of IV, then 32 of salt, then
            ' the Base64 ciphertext.
            File.WriteAllText(json, BitConverter.ToString(iv).Replace("-", "") & BitConverter.ToString(salt).Replace("-", "") &
                Convert.ToBase64String(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)))
        End Using
        Dim tds = AISJSONParser.ParseAISJSON(json, Password).Single()
        ' Both TAN fields must come from the parenthesised code in the l2 deductor text.
        Assert.Equal(("MUMS12345A", "MUMS12345A"), (tds.Deductor_TAN, tds.Source_TAN))
    End Sub

    <Fact>
    Public Sub InvestmentDeleteRollsBackWhenAnEarlierLinkedEntryCannotGo()
        ' The string passed to Mark scripts replies: Usp_DeleteTrans answers ErrMsg Entry is
        ' locked for DB/1 and NULL for DB/2, and Usp_Delete_SH answers a NULL Msg, then after the
        ' -- line a result listing DB/1 and DB/2.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_DeleteTrans 'DB/1'" & vbLf & "ErrMsg" & vbLf & "Entry is locked" & vbLf &
                                     "== Books2024 Usp_DeleteTrans 'DB/2'" & vbLf & "ErrMsg" & vbLf & "NULL" & vbLf &
                                     "== Books2024 Usp_Delete_SH" & vbLf & "Msg" & vbLf & "NULL" & vbLf & "--" & vbLf & "DBH_transNo" & vbLf & "DB/1" & vbLf & "DB/2")
        Dim decrease As New clsBLInvestment With {.DBName = "Books2024", .CompanyID = 3, .TRHTransNo = "SD/9"}
        ' DB/1 cannot be deleted, so the decrease delete fails and its Message carries that ErrMsg
        ' text.
        Assert.False(decrease.fnDeleteDecrease())
        Assert.Equal("Entry is locked", decrease.Message)
        Assert.False(New clsBLInvestment With {.DBName = "Books2024", .CompanyID = 3, .TRHTransNo = "SP/4"}.fnDeletePurchase())
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("Usp_Delete_SHDecrease 'SD/9',3,", sql)
        Assert.Contains("Usp_Delete_SHPurchase 'SP/4',3,", sql)
        ' Transaction outcomes are logged on TRAN lines; a rollback must appear and no commit at
        ' all, even though DB/2 alone would delete.
        Assert.Contains("TRAN" & vbTab & "ROLLBACK", sql)
        Assert.DoesNotContain("TRAN" & vbTab & "COMMIT", sql)
    End Sub

    <Fact>
    Public Sub CapitalGainDecreaseSavedAgainAfterAFailureStillPostsItsCredits()
        ' Any command containing 'Broker', 3, answers ErrMsg Broker is locked with Result 0 and no
        ' number; Usp_CallSaveDayBookHdr answers Result 9 and SD/0009 with an empty ErrMsg.
        Dim m As Long = StandIn.Mark("== Books2024 'Broker', 3," & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & "Broker is locked" & vbTab & "0" & vbTab & "NULL" & vbLf &
                                     "== Books2024 Usp_CallSaveDayBookHdr" & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "9" & vbTab & "SD/0009")
        Dim decrease As New clsBLInvestment With {.DBName = "Books2024", .CompanyID = 3, .Capgain = True}
        ' Two payment lines: a capital loss of -250 flagged Capgain, and a Broker line of 100 that
        ' is not.
        For Each p In {("Capital Loss", -250.0, True), ("Broker", 100.0, False)}
            Dim r As DataRow = decrease.PaymentTable.NewRow()
            r("Ac_Name") = p.Item1 : r("Amount") = p.Item2 : r("Capgain") = p.Item3 : r("Paid_To") = "Tata Steel" : r("Narration") = "Sale"
            decrease.PaymentTable.Rows.Add(r)
        Next
        ' Both saves fail on the locked Broker line; the second call on the same object repeats
        ' the save after the first failure.
        Assert.False(decrease.fnSaveDecrease(Nothing))
        Assert.False(decrease.fnSaveDecrease(Nothing))
        Dim sql As String = StandIn.LoggedSince(m)
        ' The -250 loss must be logged as a credit of 250, and no debit leg may appear in either
        ' attempt.
        Assert.Contains("@DrCr='C', @Amount=250", sql)
        Assert.DoesNotContain("@DrCr='D'", sql)
    End Sub

    <Fact>
    Public Sub InterestBelowOneUnitIsPostedPositiveOnTheDrSide()
        ' The header reply's number JV/0009 must be reused by the detail line.
        Dim m As Long = StandIn.Mark("== Books2024 Usp_CallSaveDayBookHdr" & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "7" & vbTab & "JV/0009")
        Dim interest As New DataTable
        interest.Columns.Add("a/c Head") : interest.Columns.Add("Interest", GetType(Double))
        interest.Columns.Add("Net Interest", GetType(Double)) : interest.Columns.Add("TDS Amount", GetType(Double))
        interest.Rows.Add("Kiran Stores", 0.5, 0.5, 0)
        Dim calc As New clsBLInterestCalc With {.DBName = "Books2024", .CompanyID = 3, .InterestAC = "Interest Received",
            .IntTDSAC = "TDS on Interest", .InterestDate = #3/31/2025#, .InterestAcDt = interest, .UserId = "7"}
        Assert.True(calc.fnSaveTransforIntCalc())
        Dim sql As String = StandIn.LoggedSince(m)
        ' The header carries the date as '20250331' and the total 0.5.
        Assert.Contains("Execute Usp_CallSaveDayBookHdr '', 7, '20250331', 0.5, ", sql)
        ' The 0.5 goes to the party on the Dr side, as a positive amount, against Interest
        ' Received under JV/0009.
        Assert.Contains("Usp_SavePaymentDtl  'JV/0009', 'Dr', 0.5,'Kiran Stores','Interest Received'", sql)
    End Sub

    <Fact>
    Public Sub CompanyTransferGivesTheScriptMasterRowTheNextId()
        Dim m As Long = StandIn.Mark("== Books2024 Usp_GetMaxScriptID" & vbLf & "MaxId:int" & vbLf & "41")
        Dim rows As New DataTable
        ' The queued statement inserts a Script_Master row with Id 17, the source company's id.
        rows.Columns.Add("Name") : rows.Rows.Add("insert into Script_Master (Id,Name) values(17,'Acme Ltd')")
        Dim transfer As New clsBlTransferTables("Books2024") With {.UpdateMasterTbl = rows, .IsCompany = True, .companyDb = "Books2025"}
        Assert.True(transfer.fnInsertMasterTable())
        ' The scripted MaxId 41 makes the logged Id 42 instead of 17; inner quotes are doubled
        ' because the whole statement is sent as a quoted string, and the target is companyDb,
        ' Books2025.
        Assert.Contains("Execute Usp_InsertMasterTablesforcompany 'insert into Script_Master (Id,Name) values(42,''Acme Ltd'')', 'Books2025'", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub CapitalGainPostsEachAccountOnceWithItsOwnLotsAndName()
        Dim m As Long = StandIn.Mark("== Shares2024 Execute Usp_CallSaveDayBookHdr" & vbLf &
                                     "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "4" & vbTab & "JV/0004")
        Dim sale As New DataTable
        sale.Columns.Add("Trd_ScriptName") : sale.Columns.Add("Trd_TransNo") : sale.Columns.Add("Trd_Rate", GetType(Decimal)) : sale.Columns.Add("Trade_TransDt", GetType(Date))
        sale.Rows.Add("Tata Steel", "T/0001", 120D, #5/20/2024#)
        Dim lots As New DataTable
        For Each c In "Script,TransNo,Account".Split(","c)
            lots.Columns.Add(c)
        Next
        lots.Columns.Add("Deal Date", GetType(Date))
        For Each c In "Sales No.(s),Rate,Gain/Loss,Sales Amount".Split(","c)
            lots.Columns.Add(c, GetType(Double))
        Next
        ' The apostrophe in the first lot's account name checks quoting: it must reach the SQL
        ' doubled.
        lots.Rows.Add("Tata Steel", "L/1", "Asha's Gains", #1/10/2024#, 10, 100, 200, 1200)
        lots.Rows.Add("Tata Steel", "L/2", "Gains", #2/12/2024#, 5, 110, 50, 600)
        ' The data layer is built directly on Shares2024, and fnSaveCapgainEntry is handed an open
        ' transaction.
        Dim dl As New SolleTix.Galnelin.DataLayer.clsDataLayer("Shares2024") With {.LoggedCompanyId = 3}
        Using conn As New SqlClient.SqlConnection("Server=localhost,14331;Database=Shares2024;User Id=appuser;Password=placeholder")
            conn.Open()
            ' The transaction is disposed without a commit, which SqlClient rolls back; only the
            ' logged SQL is checked.
            Using tr = conn.BeginTransaction()
                Assert.True(dl.fnSaveCapgainEntry(tr, sale.Rows(0), lots, "Investments"))
            End Using
        End Using
        Dim sql As String = StandIn.LoggedSince(m)
        ' Each lot's account is paired with the sale number T/0001, once per account.
        Assert.Contains("'T/0001','Asha''s Gains'", sql)
        Assert.Contains("'T/0001','Gains'", sql)
        ' Narrations take each lot's own quantity and purchase rate plus the sale rate: the first
        ' lot gives Qty: 10 Pur Rate: 100 Sale Rate: 120.
        Assert.Contains("'Tata Steel Qty: 10 Pur Rate: 100 Sale Rate: 120', ", sql)
        Assert.Contains("'Tata Steel Qty: 5 Pur Rate: 110 Sale Rate: 120', ", sql)
        ' Each gain is credited once to its own account against Investments: 200 to the first
        ' lot's account and 50 to Gains.
        Assert.Contains("Usp_SavePaymentDtl  'JV/0004', 'C',200,'Asha''s Gains','Investments',", sql)
        Assert.Contains("Usp_SavePaymentDtl  'JV/0004', 'C',50,'Gains','Investments',", sql)
    End Sub

    <Fact>
    Public Sub InterestAndShortNameCheckSendWhatTheCallerSet()
        Dim m As Long = StandIn.Mark("== Books2024 Execute Usp_CallSaveDayBookHdr" & vbLf & "ErrMsg" & vbTab & "Result:int" & vbTab & "Number" & vbLf & vbTab & "7" & vbTab & "JV/0007")
        Dim interest As New DataTable
        interest.Columns.Add("a/c Head") : interest.Columns.Add("Interest", GetType(Double))
        interest.Columns.Add("Net Interest", GetType(Double)) : interest.Columns.Add("TDS Amount", GetType(Double))
        ' One party with 1200 interest, 120 TDS and 1080 net; the & in its name must pass through
        ' unchanged.
        interest.Rows.Add("Ravi & Co", 1200, 1080, 120)
        ' The period is no group company: the header goes out under no group company.
        Assert.True(New clsBLInterestCalc With {.DBName = "Books2024", .CompanyID = 3, .PeriodID = 8, .InterestAC = "Interest Received",
            .IntTDSAC = "TDS Receivable", .InterestDate = #3/31/2025#, .InterestAcDt = interest, .UserId = "7"}.fnSaveTransforIntCalc())
        ' The person name no longer overwrites the short name.
        Call New clsBLCompany With {.DBName = "Books2024", .ShortName = "RAVI", .PersonName = "Ravi Kumar"}.fnDuplicateShortName()
        Dim sql As String = StandIn.LoggedSince(m)
        ' After the party come 0, an empty string, the interest account, company 3, three zeros
        ' and user '7'.
        Assert.Contains("'Ravi & Co', 0, '', 'Interest Received', 3, 0, 0, 0, '7',", sql)
        Assert.Contains("@ShortName='RAVI', @PersonName='Ravi Kumar'", sql)
    End Sub

    <Fact>
    Public Sub BankReconciliationSavesAnEntryWithoutAChequeNumber()
        Dim m As Long = StandIn.Mark()
        Dim changed As New DataTable
        changed.Columns.Add("Trh_Id", GetType(Integer)) : changed.Columns.Add("Entry No") : changed.Columns.Add("Clearing Date") : changed.Columns.Add("cheque No")
        ' The first entry has a clearing date but no cheque number; the second has a cheque number
        ' but no clearing date.
        changed.Rows.Add(41, "JV/0007", "05-Apr-2024", DBNull.Value)
        changed.Rows.Add(42, "P/0012", DBNull.Value, "000123")
        Dim brs As New clsBLBrs("Books2024") With {.DBName = "Books2024", .LogInCompanyID = 3, .BankAcName = "State Bank", .ChangedEntries = changed}
        Assert.True(brs.fnSaveBRS())
        ' FailuerCounter must stay 0, so neither row was counted as failed.
        Assert.Equal(0, brs.FailuerCounter)
        Dim sql As String = StandIn.LoggedSince(m)
        ' A missing cheque number goes out as '', while the clearing date keeps its text form.
        Assert.Contains("Usp_UpdateClearingDate 41,'JV/0007','05-Apr-2024','', 3", sql)
        ' A missing clearing date goes out as NULL, not ''.
        Assert.Contains("Usp_UpdateClearingDate 42,'P/0012',NULL,'000123', 3", sql)
    End Sub

    <Fact>
    Public Sub LedgerStatementPivotStartsAfreshOnEachCall()
        ' Scripted rows: Cash has Sales 100 Dr and Rent 40 Cr; Bank has Rent 10 Dr.
        StandIn.Mark("== Books2024 USP_GetReportSourceForLEDGERStatementGroupByLedgerHead" & vbLf & "A/c Head" & vbTab & "LEDGER_HEAD" & vbTab & "Debit:decimal" & vbTab & "Credit:decimal" & vbLf &
            "Cash" & vbTab & "Sales" & vbTab & "100" & vbTab & "0" & vbLf & "Cash" & vbTab & "Rent" & vbTab & "0" & vbTab & "40" & vbLf & "Bank" & vbTab & "Rent" & vbTab & "10" & vbTab & "0")
        Dim names As New DataTable
        names.Columns.Add("Name") : names.Rows.Add("Cash") : names.Rows.Add("Bank")
        Dim book As New ClsBLDaybook With {.DBName = "Books2024", .CompanyID = 3, .PeriodID = 8, .StartDate = #4/1/2024#, .EndDate = #3/31/2025#, .AccName = names}
        ' This first result is discarded; the second call on the same object must build its pivot
        ' fresh rather than add to the first.
        book.prcShowReportforLedgerStatement()
        Dim pivot As DataTable = book.prcShowReportforLedgerStatement()
        Assert.Equal({"Cash", "Bank"}, pivot.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("A/c Head"))))
        ' Columns are named by ledger head plus Dr or Cr; exactly one row each for Cash then Bank,
        ' with Cash's Rent Cr at 40 and Bank's Rent Dr at 10, not doubled.
        Assert.Equal(40D, pivot.Rows(0)("Rent Cr"))
        Assert.Equal(10D, pivot.Rows(1)("Rent Dr"))
    End Sub

    <Fact>
    Public Sub FailuresAreReportedAsFailures()
        ' A pending-items read that can't run (no database named) gives Nothing, as its neighbours do.
        Assert.Null(New clsBLSalesmah().fnGetItems())
        ' A script import whose second row fails saves nothing, so both rows come back flagged.
        StandIn.Mark("== Books2024 Usp_CheckduplicateScript2  'Beta'" & vbLf & "Cnt" & vbLf & "many")
        ' Only Beta's duplicate check is scripted, with Cnt answered as many.
        Dim scripts As New DataTable
        For Each c In "Script,SC_Type,Sector,MapScript".Split(","c)
            scripts.Columns.Add(c)
        Next
        scripts.Columns.Add("Error", GetType(Boolean))
        scripts.Rows.Add("Alpha", "", "", "", False) : scripts.Rows.Add("Beta", "", "", "", False)
        Dim imported As DataTable = New clsBLScriptMaster("Books2024").fnSaveScriptImport(scripts)
        Assert.Equal({True, True}, imported.Rows.Cast(Of DataRow).Select(Function(r) CBool(r("Error"))))
    End Sub
End Class
