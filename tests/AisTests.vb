' The AIS jobs of the business layer: a JSON download (encrypted as AISJSONParser decrypts it)
' and a PDF (text lines as AISPDFParser reads them), parsed and previewed.
Public Class AisTests
    ' The download's password: the PAN in lower case and the date of birth as ddMMyyyy.
    Const Password As String = "abcde1234f01011990"

    ''' <summary>
    ''' The tests build both AIS inputs in the temp folder and pass them to AISJSONParser,
    ''' AISPDFParser and clsBLAISImport.fnPreviewAISFile, then check which head each row lands in
    ''' and a few of its fields. JsonFile encrypts this constant under Password, and PdfFile writes
    ''' the statement lines as a PDF with PdfPig. Each helper rewrites a fixed file name on every
    ''' call, so each test reads a file made for it.
    ''' </summary>
    Const Json As String = "{userDetails:{panNumber:'abcde1234f',financialYear:'2024-25'},aisPartBDetails:[" &
        "{sectionKey:'tdsTcs',elements:[{l2:{columnData:[['Salary','TDS-192','Salary','SAMPLE EMPLOYER LTD (MUMS12345A)']]}," &
        "l1:{columnLabel:[{field:'tsnId'},{field:'transactionDate'},{field:'amtPaid'},{field:'amountDeducted'}],columnData:[['T1','30/06/2024','150,000','15,000']]}}]}," &
        "{sectionKey:'sft',elements:[{l2:{columnData:[['Interest','SFT-016(SB)','Savings','SAMPLE BANK LTD (AAACS1234B)']]}," &
        "l1:{columnLabel:[{field:'tsnId'},{field:'reportedOn'},{field:'amtPaid'}],columnData:[['S1','31/03/2025','2,500']]}}," &
        "{l2:{columnData:[['Sale','SFT-17(Sale)','Sale of securities','SAMPLE BROKER (AAACB1234C)']]},l1:{columnLabel:[{field:'tsnId'}," &
        "{field:'transferDate'},{field:'securityName'},{field:'quantity'},{field:'salesConsideration'},{field:'costOfAcquisition'},{field:'assetType'}]," &
        "columnData:[['C1','01/08/2024','SAMPLE IND (INE000A01011)','100','150,000','100,000','Long term']]}}," &
        "{l2:{columnData:[['Purchase','SFT-17(Pur)','Purchase of securities','SAMPLE BROKER (AAACB1234C)']]},l1:{columnLabel:[{field:'tsnId'}],columnData:[['P1']]}}]}]}"

    ' Hex IV, hex salt, then Base64 of AES-256-CBC under a PBKDF2-SHA256 key (1000 rounds) of the
    ' password with "GQ39%*g" put in after its first ten characters.
    Private Shared Function JsonFile() As String
        ' The IV is bytes 1 to 16 and the salt (next line) is bytes 101 to 116, so every run
        ' writes the same encrypted file.
        Dim iv = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
        Dim salt = Enumerable.Range(101, 16).Select(Function(i) CByte(i)).ToArray()
        Dim secret = Encoding.UTF8.GetBytes(Password.Substring(0, 10) & "GQ39%*g" & Password.Substring(10))
        Dim plain = Encoding.UTF8.GetBytes(Json)
        Using kdf As New Rfc2898DeriveBytes(secret, salt, 1000, HashAlgorithmName.SHA256), aes As Aes = Aes.Create()
            ' A 32-byte key from the key derivation is what makes the cipher AES-256.
            aes.Key = kdf.GetBytes(32)
            aes.IV = iv
            Dim cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Dim file = Path.Combine(Path.GetTempPath(), "AisTest.json")
            ' BitConverter.ToString gives "01-02-…" in upper-case hex; with the hyphens removed,
            ' the IV and the salt take 32 characters each, and the Base64 cipher text follows.
            IO.File.WriteAllText(file, BitConverter.ToString(iv).Replace("-", "") & BitConverter.ToString(salt).Replace("-", "") & Convert.ToBase64String(cipher))
            Return file
        End Using
    End Function

    Private Shared Function PdfFile() As String
        Dim lines = {"Permanent Account Number (PAN) ABCDE1234F", "Assessment Year 2025-26",
            "Part B1 - Information relating to tax deducted or collected at source",
            "1 TDS-192 Salary received (Section 192) SAMPLE EMPLOYER LTD (MUMS12345A) 1 150,000",
            "1 Q1(Apr-Jun) 30/06/2024 150,000 15,000 15,000 Active",
            "Part B2 - Information relating to specified financial transactions",
            "1 SFT-016(SB) Interest from savings bank (SFT-016) SAMPLE BANK LTD (AAACS1234B) 1 2,500",
            "1 31/03/2025 0123456789 Saving 2,500 Active",
            "Sale of securities and units of mutual fund",
            "01/08/2024 SAMPLE IND (INE000A01011) Listed Equity Share Long term 100 1,000.00 100,000.00 1,500.00 150,000.00 120,000.00 100,000.00 Active",
            "Part B7 - Other information", "No Transactions Present"}
        Dim builder As New PdfDocumentBuilder
        Dim page = builder.AddPage(UglyToad.PdfPig.Content.PageSize.A4)
        Dim font = builder.AddStandard14Font(UglyToad.PdfPig.Fonts.Standard14Fonts.Standard14Font.Helvetica)
        For i = 0 To lines.Length - 1
            ' Each line gets its own baseline, 12 points apart, from y = 800 down to y = 668 for
            ' the twelfth line, at font size 6.
            page.AddText(lines(i), 6, New UglyToad.PdfPig.Core.PdfPoint(20, 800 - 12 * i), font)
        Next
        Dim file = Path.Combine(Path.GetTempPath(), "AisTest.pdf")
        IO.File.WriteAllBytes(file, builder.Build())
        Return file
    End Function

    <Fact>
    Public Sub JsonIsDecryptedAndParsedByHead()
        Dim details = AISJSONParser.ParseAISJSON(JsonFile(), Password)
        ' The four JSON elements appear in document order: tdsTcs, then the sft interest, the sale
        ' and the purchase.
        Assert.Equal({"TDS", "OS", "CG", "INV"}, details.Select(Function(d) d.IT_Head))
        Assert.Equal(15000D, details(0).TDS_Deducted)
        Assert.Equal("SAMPLE EMPLOYER LTD", details(0).Deductor_Name)
        Assert.Equal("194A", details(1).Section_Code)
        ' transferDate '01/08/2024' is expected to be read day first, giving 1 August, not 8
        ' January.
        Assert.Equal(New Date(2024, 8, 1), details(2).Sale_Date.Value)
        ' The JSON has no rate field; 1000 is the cost of acquisition (100,000) over the quantity
        ' (100).
        Assert.Equal(1000D, details(2).Buy_Rate)
        Assert.Equal("LTCG", details(2).Asset_Type)
    End Sub

    <Fact>
    Public Sub PdfTextLinesAreParsedByHead()
        Dim details = AISPDFParser.ParseAISPDF(PdfFile(), Nothing)
        Dim sal = details.Single(Function(d) d.IT_Head = "SAL")
        Assert.Equal(15000D, sal.TDS_Deducted)
        ' The expected start is the first day of the "Q1(Apr-Jun)" quarter in the row dated
        ' 30/06/2024.
        Assert.Equal(New Date(2024, 4, 1), sal.Period_From.Value)
        Assert.Equal("0123456789", details.Single(Function(d) d.IT_Head = "OS").Account_Number)
        ' The capital gains amounts are read after the sale date, not from its day, month and year.
        Dim cg = details.Single(Function(d) d.IT_Head = "CG")
        ' The sale line's numbers after the asset type are 100, 1,000.00, 100,000.00, 1,500.00,
        ' 150,000.00, 120,000.00 and 100,000.00. The expected quantity, buy rate and buy value are
        ' the first three, the sale value is the fifth and the FMV is the sixth; the fourth and
        ' seventh go unchecked.
        Assert.Equal({100D, 1000D, 100000D, 150000D, 120000D}, {cg.Quantity, cg.Buy_Rate, cg.Buy_Value, cg.Sale_Value, cg.FMV})
        Assert.Equal(("SAMPLE IND", "INE000A01011", "112A - LTCG"), (cg.Scrip_Name, cg.ISIN, cg.IT_Schedule))
        ' None of the statement's text stays behind in the temp folder.
        Assert.DoesNotContain({"AIS_PDF_Full_Text.txt", "Part_B2_Section.txt", "CG_Section_Only.txt"}, Function(f) File.Exists(Path.Combine(Path.GetTempPath(), f)))
    End Sub

    <Theory>
    <InlineData(".json", 0, 1)>
    <InlineData(".pdf", 1, 0)>
    Public Sub PreviewGivesPanYearAndCountsPerHead(ext As String, salaries As Integer, investments As Integer)
        Dim preview = New clsBLAISImport With {.JSONPassword = Password}.fnPreviewAISFile(If(ext = ".json", JsonFile(), PdfFile()))
        Assert.Equal("", preview.ErrorMessage)
        ' Both sources give the same year: the JSON's financialYear '2024-25' and the PDF's
        ' "Assessment Year 2025-26" are each expected to give "2025-2026".
        Assert.Equal(("ABCDE1234F", "2025-2026"), (preview.PAN, preview.AssessmentYear))
        ' The total counts every row the import keeps, the JSON's purchase (INV) row too.
        Assert.Equal({3 + investments, salaries, 1, 1, investments}, {preview.TotalRecords, preview.SalaryCount, preview.CapitalGainsCount, preview.OtherSourcesCount, preview.InvestmentCount})
    End Sub

    <Fact>
    Public Sub PreviewWithAWrongPasswordGivesTheError()
        ' Only the date of birth differs, so the derived key differs and decryption is expected to
        ' fail, leaving no PAN and no rows.
        Dim preview = New clsBLAISImport With {.JSONPassword = "abcde1234f02021990"}.fnPreviewAISFile(JsonFile())
        Assert.StartsWith("Failed to parse AIS JSON: ", preview.ErrorMessage)
        Assert.Equal(("", 0), (preview.PAN, preview.TotalRecords))
    End Sub
End Class
