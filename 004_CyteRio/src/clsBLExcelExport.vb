' Builds a multi-sheet NPOI .xlsx workbook for one saved income-tax computation, writes it to a
' report folder, and returns either the saved path or a string starting "ERROR: ".
' ExportTaxComputation drives everything. It loads the saved computation through the
' tax-computation object, fetches supporting tables through the data-layer object, and then calls
' one sheet builder per section in a fixed order before naming and saving the file. The builders
' share the workbook and the style fields made by CreateStyles, so InitializeWorkbook must run
' before any sheet is created, and SaveWorkbook closes the workbook afterwards. Within a sheet, a
' running row index is passed ByRef. The heading and label helpers leave it unchanged, so each
' caller adds the gap it wants, while the component and section helpers move it forward
' themselves.
Imports SolleTix.Galnelin.DataLayer
Imports NPOI.XSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports System.IO
Imports System.Data
Imports System.Configuration

Public Class clsBLExcelExport

    ''' <summary>
    ''' The current workbook. InitializeWorkbook replaces it at the start of each export and
    ''' SaveWorkbook closes it, so every font and style field below belongs to it and is valid for
    ''' one export only.
    ''' </summary>
    Private workbook As XSSFWorkbook
    Private headerFont As IFont
    Private boldFont As IFont
    Private normalFont As IFont

    ''' <summary>
    ''' Shared cell styles built once per workbook by CreateStyles. A style is owned by the workbook
    ''' that created it, which is why they are rebuilt for each new workbook rather than kept across
    ''' exports.
    ''' </summary>
    Private titleStyle As ICellStyle
    Private headerStyle As ICellStyle
    Private boldStyle As ICellStyle
    Private normalStyle As ICellStyle
    Private numberStyle As ICellStyle
    Private dateStyle As ICellStyle

    ''' <summary>
    ''' Red font and its number style, used by SetNumberCell for negative values that are not bold.
    ''' </summary>
    Dim redFont As IFont
    Dim redNumberStyle As ICellStyle

    ''' <summary>
    ''' Data-layer and tax-computation objects kept for the life of the instance.
    ''' GetComputationHeader sets the data layer's DBName, and every later data-layer call in an
    ''' export relies on that having happened first.
    ''' </summary>
    Dim objDL As New clsDataLayer
    Dim objBL As New clsBLTaxComputation

    ''' <summary>
    ''' Backing fields for DBName and ComId. DBName must be set before ExportTaxComputation, since
    ''' it is passed on to both helper objects. intComId is overwritten from the loaded header
    ''' whenever a computation is found.
    ''' </summary>
    Private strDBName As String
    Private intComId As Integer

    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    Public Property ComId() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal Value As Integer)
            intComId = Value
        End Set
    End Property


#Region " Export Complete Tax Computation "

    ''' <summary>
    ''' Exports the saved computation identified by compID and returns the full path of the written
    ''' file. Failures do not throw: any exception becomes "ERROR: " plus its message. A missing
    ''' computation normally arrives here as the wrapped exception from fnLoadSavedComputation,
    ''' giving for example "ERROR: Error loading saved computation: Computation not found with ID:
    ''' 42". Callers therefore have to test the result for the "ERROR: " prefix.
    ''' </summary>
    Public Function ExportTaxComputation(ByVal compID As Integer) As String
        Try

            ' Must come before any other data-layer call, because loading the header is what sets
            ' the data layer's DBName.
            Dim objTax = fnLoadSavedComputation(compID)

            ' Reached only when the header exists but the tax-computation object returned no
            ' package or an empty header table.
            If objTax Is Nothing OrElse objTax.Header.Rows.Count = 0 Then
                Return "ERROR: Computation not found"
            End If

            ' Creates a fresh workbook and its styles; every sheet builder below writes into this
            ' shared workbook.
            InitializeWorkbook()

            ' Only the first header row is used. Its Co_ID and Asst_Year key every later
            ' data-layer query.
            Dim dr As DataRow = objTax.Header.Rows(0)

            Dim comID As Integer = CInt(dr("Co_ID"))
            Dim asstYear As String = dr("Asst_Year").ToString()

            Dim dtCompany As DataTable = objDL.fnGetCompanyData(comID)

            ' The name and PAN columns are added to the loaded header table itself, and the values
            ' go into this same row, so the Summary sheet and every annexure read them from here.
            ' If no company row comes back, the columns may not exist and the sheets show a blank
            ' name and PAN through GetSafeString's default.
            If dtCompany IsNot Nothing AndAlso dtCompany.Rows.Count > 0 Then

                If Not objTax.Header.Columns.Contains("Taxpayer_Name") Then
                    objTax.Header.Columns.Add("Taxpayer_Name", GetType(String))
                End If

                If Not objTax.Header.Columns.Contains("PAN") Then
                    objTax.Header.Columns.Add("PAN", GetType(String))
                End If

                ' A missing or DBNull CO_Name or CO_Pan is stored as an empty string.
                dr("Taxpayer_Name") = GetSafeString(dtCompany.Rows(0), "CO_Name", "")
                dr("PAN") = GetSafeString(dtCompany.Rows(0), "CO_Pan", "")
            End If

            ' Fetched before the summary because the Summary sheet totals the remaining STCG and
            ' LTCG losses from it; the same table later feeds the loss annexure.
            Dim dtLossCF As DataTable = objDL.fnGetLossCarryForwardDetails(comID, asstYear)

            ' Sheets appear in the workbook in the order they are created. Detailed Breakdown,
            ' Bank Accounts and AIS Data are skipped when their tables are empty, whereas each
            ' annexure always gets a sheet with at least a placeholder line.
            CreateSummarySheet(workbook, objTax.Header, dtLossCF)

            CreateDetailedBreakdownSheet(workbook, objTax.DetailsDT)

            ' All five annexure tables are fetched before any annexure is written and are passed
            ' straight into the builders below.
            Dim dtSalary As DataTable = objDL.fnGetSalaryDetailsForExport(comID, asstYear)
            Dim dtCG As DataTable = objDL.fnGetCapitalGainsDetailsForExport(comID, asstYear)
            Dim dtOS As DataTable = objDL.fnGetOtherSourcesDetailsForExport(comID, asstYear)
            Dim dtTDS As DataTable = objDL.fnGetTDSDetailsForExport(comID, asstYear)
            Dim dtVIA As DataTable = objDL.fnGetVIADeductions(comID, asstYear)

            ' The annexure tabs follow this call order: Salary, Capital Gains, Other Sources,
            ' Deductions, Loss CF, TDS. Reordering these calls reorders the tabs.
            CreateSalaryAnnexureFromDetails(dr, dtSalary)
            CreateCapitalGainsAnnexureFromDetails(dr, dtCG)
            CreateOtherSourcesAnnexureFromDetails(dr, dtOS)
            CreateVIADeductionsAnnexureFromDetails(dr, dtVIA)
            CreateLossCarryForwardAnnexureFromDetails(dr, dtLossCF)
            CreateTDSAnnexureFromDetails(dr, dtTDS)

            Dim dtAIS As DataTable = objDL.fnGetAISRawDataForExport(comID, asstYear)
            Dim dtBanks As DataTable = objDL.fnGetBankAccounts(comID)

            ' Bank Accounts is created before AIS Data, so its tab comes first.
            CreateBankAccountsSheet(workbook, dtBanks)
            CreateAISSummarySheet(workbook, dtAIS)

            ' The trial balance date comes from the first four characters of Asst_Year. For
            ' "2024-25" this gives 2024 and an as-on date of 31 March 2024. A year shorter than
            ' four characters, or one that is not numeric, leaves 0, and then no trial sheet is
            ' made at all.
            Dim assessmentStartYear As Integer = 0
            If asstYear.Length >= 4 Then Integer.TryParse(asstYear.Substring(0, 4), assessmentStartYear)

            If assessmentStartYear > 0 Then
                Dim asOnDate As New DateTime(assessmentStartYear, 3, 31)
                Dim dtTrial As DataTable = objDL.fnGetTaxTrialBalance(comID, asOnDate)
                CreateTaxTrialSheet(workbook, dtTrial, dr, asOnDate)
            End If

            ' The file name rereads company data. SaveWorkbook then adds a numeric suffix if that
            ' name is already taken, and closes the workbook.
            Dim strFileName As String = GenerateFileName(dr)
            Dim strFilePath As String = SaveWorkbook(strFileName)

            Return strFilePath

        Catch ex As Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function


#End Region

#Region " Salary Annexure "

    ''' <summary>
    ''' Writes the salary annexure. After a heading block, it writes one numbered sub-section per
    ''' row of dtSalary, one per employer. Each lists only positive components and closes with that
    ''' row's own Net_Salary. Component amounts go in column 2 and totals in column 3.
    ''' </summary>
    Private Sub CreateSalaryAnnexureFromDetails(ByVal headerRow As DataRow, ByVal dtSalary As DataTable)
        Dim sheet As ISheet = workbook.CreateSheet("Annexure-Salary")
        Dim rowNum As Integer = 0

        ' AddLabelValue does not advance rowNum, so each heading line is followed by an explicit
        ' increment. The +2 after the title leaves one blank row.
        AddLabelValue(sheet, rowNum,
                      $"Name: {GetSafeString(headerRow, "Taxpayer_Name", "")}",
                      $"Assessment Year: {headerRow("Asst_Year")}")
        rowNum += 1

        AddLabelValue(sheet, rowNum, "Status: Individual", "")
        rowNum += 1

        AddHeaderRow(sheet, rowNum, "Annexure - 1 : Income From Salary")
        rowNum += 2

        ' An empty or missing table still leaves a sheet with the heading and a single message
        ' line.
        If dtSalary Is Nothing OrElse dtSalary.Rows.Count = 0 Then
            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue("No salary data available")
            Exit Sub
        End If

        ' Drives the "1.n" numbering. For example, the second employer's block is headed "1.2
        ' Salary From ..." and totalled as "Total Salary (1.2)".
        Dim salCounter As Integer = 1

        For Each rowSal As DataRow In dtSalary.Rows

            Dim employerName As String = GetSafeString(rowSal, "Employer_Name", "Employer")
            AddHeaderRow(sheet, rowNum, $"1.{salCounter} Salary From {employerName}")
            rowNum += 1

            ' PAN and TAN are appended only when present. For example, a row with a PAN but no TAN
            ' gives "Address : X, PAN:-Y".
            Dim taxpayerInfo As String = "Address : " & GetSafeString(rowSal, "Employer_Address", "")
            If (Not String.IsNullOrEmpty(GetSafeString(rowSal, "Employer_PAN", ""))) Then
                taxpayerInfo += $", PAN:-{GetSafeString(rowSal, "Employer_PAN", "")}"
            End If
            If (Not String.IsNullOrEmpty(GetSafeString(rowSal, "Employer_TAN", ""))) Then
                taxpayerInfo += $", TAN:-{GetSafeString(rowSal, "Employer_TAN", "")}"
            End If

            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue(taxpayerInfo)
            rowNum += 1

            ' Column 0 holds labels, column 2 carries components and column 3 carries totals; all
            ' four headings get the header style.
            Dim rowHdr As IRow = sheet.CreateRow(rowNum)
            rowHdr.CreateCell(0).SetCellValue("Particulars")
            rowHdr.CreateCell(1).SetCellValue("Amount")
            rowHdr.CreateCell(2).SetCellValue("Amount")
            rowHdr.CreateCell(3).SetCellValue("Amount")
            For i As Integer = 0 To 3
                rowHdr.GetCell(i).CellStyle = headerStyle
            Next
            rowNum += 1

            ' AddHeaderRow merges columns 0 to 3 of this row, so the sub-heading spans the whole
            ' table width.
            AddHeaderRow(sheet, rowNum, "Salary as per section 17(1)")
            rowNum += 1

            ' Sums only the components AddSalaryComponent actually printed, so zero or negative
            ' amounts neither appear nor count. For example, Basic 500000, DA 0 and HRA 120000,
            ' with nothing else, gives two lines and a total of 620000.
            Dim totalSalary17 As Decimal = 0

            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Basic_Salary", "Basic Salary")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "DA", "Dearness Allowance")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Bonus", "Bonus")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Commission", "Commission")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Arrears", "Arrears of Salary")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Advance_Salary", "Advance Salary")

            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "HRA", "House Rent Allowance")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Medical_Allowance", "Medical Allowance")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Conveyance_Allow", "Conveyance Allowance")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "LTA", "Leave Travel Allowance")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Other_Allowances", "Other Allowances")

            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Perquisites_Value", "Value of Perquisites")
            totalSalary17 += AddSalaryComponent(sheet, rowNum, rowSal, "Profits_In_Lieu", "Profits in lieu of salary")

            ' The section 17 total is written in column 3, and the "Net Salary" line that follows
            ' repeats the same figure.
            Dim rowTotal17 As IRow = sheet.CreateRow(rowNum)
            rowTotal17.CreateCell(0).SetCellValue("  Total 17(1) + 17(2) + 17(3) + 89A + Oth. than 89A + Relief 89A")
            rowTotal17.GetCell(0).CellStyle = normalStyle
            Dim cell17 = rowTotal17.CreateCell(3)
            cell17.SetCellValue(Convert.ToDouble(totalSalary17))
            cell17.CellStyle = numberStyle
            rowNum += 1

            AddAmountRow(sheet, rowNum, "Net Salary", totalSalary17)
            rowNum += 1

            AddHeaderRow(sheet, rowNum, "Less: Deduction u/s 16")
            rowNum += 1

            ' Deductions follow the same positive-only rule. The total line appears only when at
            ' least one deduction is positive, and its amount sits in column 2 rather than column
            ' 3.
            Dim totalDeductions16 As Decimal = 0
            totalDeductions16 += AddSalaryComponent(sheet, rowNum, rowSal, "Std_Deduction", "Standard deduction u/s 16(ia)")
            totalDeductions16 += AddSalaryComponent(sheet, rowNum, rowSal, "Entertainment_Allow", "Entertainment Allowance u/s 16(ii)")
            totalDeductions16 += AddSalaryComponent(sheet, rowNum, rowSal, "Professional_Tax", "Professional Tax u/s 16(iii)")

            If (totalDeductions16 > 0) Then
                Dim rowTotal16 As IRow = sheet.CreateRow(rowNum)
                rowTotal16.CreateCell(0).SetCellValue("  Total Deductions u/s 16")
                rowTotal16.GetCell(0).CellStyle = normalStyle
                Dim cell16 = rowTotal16.CreateCell(2)
                cell16.SetCellValue(Convert.ToDouble(totalDeductions16))
                cell16.CellStyle = numberStyle
                rowNum += 1
            End If

            ' The closing figure is the stored Net_Salary, not a value recomputed from the lines
            ' printed above, so the two show whatever the source data holds.
            Dim netSalary As Decimal = GetSafeDecimal(rowSal, "Net_Salary")
            AddAmountRowBold(sheet, rowNum, $"Total Salary (1.{salCounter})", netSalary)
            ' Leaves one blank row between employer blocks.
            rowNum += 2

            salCounter += 1
        Next

        ' A grand total appears only when there is more than one employer. It sums the stored
        ' Net_Salary values; for example, 620000 and 300000 give 920000.
        If dtSalary.Rows.Count > 1 Then
            Dim GrandTotal As Decimal = 0
            For Each rowSal As DataRow In dtSalary.Rows
                GrandTotal += GetSafeDecimal(rowSal, "Net_Salary")
            Next

            AddAmountRowBold(sheet, rowNum, "Income from Salary", GrandTotal)
        End If

        ' Autosizes only columns 0 to 3, the ones this sheet uses.
        For i As Integer = 0 To 3
            sheet.AutoSizeColumn(i)
        Next
    End Sub

    ''' <summary>
    ''' Writes one indented component line when the field's value is above zero and returns that
    ''' amount; otherwise it writes nothing and returns 0. rowNum advances only when a line is
    ''' written, so callers can chain calls without leaving gaps. A missing column, DBNull or a
    ''' non-numeric value reads as 0 through GetSafeDecimal.
    ''' </summary>
    Private Function AddSalaryComponent(ByVal sheet As ISheet, ByRef rowNum As Integer,
                                   ByVal salRow As DataRow, ByVal fieldName As String,
                                   ByVal displayName As String) As Decimal
        Dim amount As Decimal = GetSafeDecimal(salRow, fieldName)

        If (amount > 0) Then
            Dim row As IRow = sheet.CreateRow(rowNum)
            row.CreateCell(0).SetCellValue("  " & displayName)
            row.GetCell(0).CellStyle = normalStyle

            Dim cell = row.CreateCell(2)
            cell.SetCellValue(Convert.ToDouble(amount))
            cell.CellStyle = numberStyle
            rowNum += 1

            Return amount
        End If

        Return 0
    End Function

#End Region

#Region " Capital Gains Annexure "

    ''' <summary>
    ''' Capital gains annexure. It splits the rows by Gain_Type into an STCG section followed by an
    ''' LTCG section, and writes each only when it has rows.
    ''' </summary>
    Private Sub CreateCapitalGainsAnnexureFromDetails(ByVal headerRow As DataRow, ByVal dtCG As DataTable)
        Dim sheet As ISheet = workbook.CreateSheet("Annexure-Capital Gains")
        Dim rowNum As Integer = 0

        AddLabelValue(sheet, rowNum,
                      $"Name: {GetSafeString(headerRow, "Taxpayer_Name", "")}",
                      $"Assessment Year: {headerRow("Asst_Year")}")
        rowNum += 1

        AddLabelValue(sheet, rowNum, "Status: Individual", "")
        rowNum += 1

        AddHeaderRow(sheet, rowNum, "Annexure - 2 : Income From Capital Gains")
        rowNum += 2

        If dtCG Is Nothing OrElse dtCG.Rows.Count = 0 Then
            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue("No capital gains transactions")
            Exit Sub
        End If

        ' A Gain_Type other than STCG or LTCG lands in neither list, so such rows do not appear on
        ' this sheet.
        Dim stcgRows As New List(Of DataRow)
        For Each row As DataRow In dtCG.Rows
            If GetSafeString(row, "Gain_Type", "") = "STCG" Then
                stcgRows.Add(row)
            End If
        Next

        ' CreateSTCGSection advances rowNum past its table and a blank row, so the LTCG section
        ' starts below it.
        If stcgRows.Count > 0 Then
            CreateSTCGSection(sheet, rowNum, stcgRows)
        End If

        Dim ltcgRows As New List(Of DataRow)
        For Each row As DataRow In dtCG.Rows
            If GetSafeString(row, "Gain_Type", "") = "LTCG" Then
                ltcgRows.Add(row)
            End If
        Next

        If ltcgRows.Count > 0 Then
            CreateLTCGSection(sheet, rowNum, ltcgRows)
        End If

        ' Autosizes 18 columns, the width of the wider LTCG table.
        For i As Integer = 0 To 17
            sheet.AutoSizeColumn(i)
        Next
    End Sub

#End Region

#Region " Other Sources Annexure "

    ''' <summary>
    ''' Other sources annexure. Categories and sub-categories are upper-cased before matching, so
    ''' case does not matter. Up to four sections are written: deposit interest, savings interest,
    ''' dividends and everything else, each only when it has rows.
    ''' </summary>
    Private Sub CreateOtherSourcesAnnexureFromDetails(ByVal headerRow As DataRow, ByVal dtOS As DataTable)
        Dim sheet As ISheet = workbook.CreateSheet("Annexure-Other Sources")
        Dim rowNum As Integer = 0

        AddLabelValue(sheet, rowNum,
                      $"Name: {GetSafeString(headerRow, "Taxpayer_Name", "")}",
                      $"Assessment Year: {headerRow("Asst_Year")}")
        rowNum += 1

        AddLabelValue(sheet, rowNum, "Status: Individual", "")
        rowNum += 1

        AddHeaderRow(sheet, rowNum, "Annexure - 3 : Income From Other Sources")
        rowNum += 2

        If dtOS Is Nothing OrElse dtOS.Rows.Count = 0 Then
            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue("No other source income")
            Exit Sub
        End If

        ' Deposit interest is an INTEREST row whose sub-category contains TERM, FIXED or
        ' RECURRING; for example, "Fixed Deposit" qualifies.
        Dim interestDeposits As New List(Of DataRow)
        For Each row As DataRow In dtOS.Rows
            Dim category As String = GetSafeString(row, "Income_Category", "").ToUpper()
            Dim subCategory As String = GetSafeString(row, "Sub_Category", "").ToUpper()

            If category = "INTEREST" Then
                If subCategory.Contains("TERM") OrElse
               subCategory.Contains("FIXED") OrElse
               subCategory.Contains("RECURRING") Then
                    interestDeposits.Add(row)
                End If
            End If
        Next

        If interestDeposits.Count > 0 Then
            CreateInterestSection(sheet, rowNum, interestDeposits, "3.1 Interest from Deposits")
        End If

        ' Savings interest is an INTEREST row whose sub-category contains SAVING. The two tests
        ' are independent, so a sub-category matching both appears in both sections. An INTEREST
        ' row matching neither appears in no section.
        Dim savingsInterest As New List(Of DataRow)
        For Each row As DataRow In dtOS.Rows
            Dim category As String = GetSafeString(row, "Income_Category", "").ToUpper()
            Dim subCategory As String = GetSafeString(row, "Sub_Category", "").ToUpper()

            If category = "INTEREST" AndAlso subCategory.Contains("SAVING") Then
                savingsInterest.Add(row)
            End If
        Next

        If savingsInterest.Count > 0 Then
            CreateInterestSection(sheet, rowNum, savingsInterest,
                              "3.2 Interest earned on deposits in saving account " &
                              "with Banks, Co-operative societies and Post Office")
        End If

        ' Dividend rows are chosen by category alone; the sub-category is not consulted.
        Dim dividendInc As New List(Of DataRow)
        For Each row As DataRow In dtOS.Rows
            Dim category As String = GetSafeString(row, "Income_Category", "").ToUpper()

            If category = "DIVIDEND" Then
                dividendInc.Add(row)
            End If
        Next

        If dividendInc.Count > 0 Then
            CreateDividendSection(sheet, rowNum, dividendInc)
        End If

        ' Catch-all for every category other than INTEREST and DIVIDEND, including an empty or
        ' missing category.
        Dim otherIncome As New List(Of DataRow)
        For Each row As DataRow In dtOS.Rows
            Dim category As String = GetSafeString(row, "Income_Category", "").ToUpper()

            If category <> "INTEREST" AndAlso category <> "DIVIDEND" Then
                otherIncome.Add(row)
            End If
        Next

        If otherIncome.Count > 0 Then
            CreateOtherIncomeSection(sheet, rowNum, otherIncome)
        End If

        ' Eight columns are autosized because the dividend table is the widest section here.
        For i As Integer = 0 To 7
            sheet.AutoSizeColumn(i)
        Next
    End Sub

#End Region

#Region " VIA Deductions Annexure "

    ''' <summary>
    ''' Chapter VI-A deductions annexure. It writes one row per deduction with its gross and allowed
    ''' amounts, then a total of the allowed amounts.
    ''' </summary>
    Private Sub CreateVIADeductionsAnnexureFromDetails(ByVal headerRow As DataRow, ByVal dtVIA As DataTable)
        Dim sheet As ISheet = workbook.CreateSheet("Annexure-Deductions")
        Dim rowNum As Integer = 0

        AddLabelValue(sheet, rowNum,
                      $"Name: {GetSafeString(headerRow, "Taxpayer_Name", "")}",
                      $"Assessment Year: {headerRow("Asst_Year")}")
        rowNum += 1

        AddLabelValue(sheet, rowNum, "Status: Individual", "")
        rowNum += 1

        ' A missing or DBNull Tax_Regime prints as "Tax Regime: " with nothing after it and does
        ' not trigger the new-regime branch.
        Dim taxRegime As String = GetSafeString(headerRow, "Tax_Regime", "")
        AddLabelValue(sheet, rowNum, $"Tax Regime: {taxRegime}", "")
        rowNum += 1

        AddHeaderRow(sheet, rowNum, "ANNEXURE - DEDUCTIONS UNDER CHAPTER VI-A")
        rowNum += 2

        ' The regime test ignores case, so "new" also takes this branch. Two note lines are
        ' written with a blank row between them, and dtVIA is not read.
        If taxRegime.ToUpper() = "NEW" Then
            Dim noteRow As IRow = sheet.CreateRow(rowNum)
            noteRow.CreateCell(0).SetCellValue("No deductions claimed under Chapter VI-A (New Tax Regime selected)")
            noteRow.GetCell(0).CellStyle = normalStyle

            sheet.CreateRow(rowNum + 2).CreateCell(0).SetCellValue("Note: Chapter VI-A deductions are not available under the New Tax Regime (Section 115BAC)")
            Exit Sub
        End If

        If dtVIA Is Nothing OrElse dtVIA.Rows.Count = 0 Then
            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue("No deductions claimed")
            Exit Sub
        End If

        ' Serial numbers here and in the other tables are written as text, so they do not sum when
        ' selected in a spreadsheet.
        Dim headers() As String = {"Sl.No", "Section", "Description", "Gross Amount", "Deduction Allowed"}
        Dim rowHdr As IRow = sheet.CreateRow(rowNum)

        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim totalDeduction As Decimal = 0

        For Each rowVIA As DataRow In dtVIA.Rows

            Dim row As IRow = sheet.CreateRow(rowNum)

            row.CreateCell(0).SetCellValue(slNo.ToString())
            row.CreateCell(1).SetCellValue(GetSafeString(rowVIA, "Section_Code", ""))
            row.CreateCell(2).SetCellValue(GetSafeString(rowVIA, "Investment_Type", ""))

            Dim grossAmt As Decimal = GetSafeDecimal(rowVIA, "Amount_Invested")
            SetNumberCell(row, 3, grossAmt)

            Dim dedAmt As Decimal = GetSafeDecimal(rowVIA, "Amount_Claimed")
            SetNumberCell(row, 4, dedAmt)
            totalDeduction += dedAmt

            slNo += 1
            rowNum += 1
        Next

        ' Only the allowed deduction column is totalled; the gross column has no total.
        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(3).SetCellValue("Total")
        rowTotal.GetCell(3).CellStyle = boldStyle
        SetNumberCell(rowTotal, 4, totalDeduction, False, True)

        For i As Integer = 0 To 4
            sheet.AutoSizeColumn(i)
        Next
    End Sub

#End Region

#Region " TDS Annexure "

    ''' <summary>
    ''' TDS annexure. It writes one 13-column row per record, then totals of income and TDS at the
    ''' bottom.
    ''' </summary>
    Private Sub CreateTDSAnnexureFromDetails(ByVal headerRow As DataRow, ByVal dtTDS As DataTable)
        Dim sheet As ISheet = workbook.CreateSheet("Annexure-TDS")
        Dim rowNum As Integer = 0

        AddLabelValue(sheet, rowNum,
                      $"Name: {GetSafeString(headerRow, "Taxpayer_Name", "")}",
                      $"Assessment Year: {headerRow("Asst_Year")}")
        rowNum += 1

        AddLabelValue(sheet, rowNum, "Status: Individual", "")
        rowNum += 1

        AddHeaderRow(sheet, rowNum, "ANNEXURE - TAX DEDUCTED AT SOURCE (TDS)")
        rowNum += 2

        If dtTDS Is Nothing OrElse dtTDS.Rows.Count = 0 Then
            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue("No TDS records")
            Exit Sub
        End If

        Dim headers() As String = {
        "Sl.No", "Deductor Name", "TAN", "Income Type", "Section",
        "Income Amount", "TDS Deducted", "Quarter", "Date of Deduction",
        "Date of Deposit", "Source", "Is Claimed", "Remarks"
    }

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)

        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim totalIncome As Decimal = 0
        Dim totalTDS As Decimal = 0

        For Each rowTDS As DataRow In dtTDS.Rows

            Dim row As IRow = sheet.CreateRow(rowNum)

            row.CreateCell(0).SetCellValue(slNo.ToString())
            row.CreateCell(1).SetCellValue(GetSafeString(rowTDS, "Deductor_Name", ""))
            row.CreateCell(2).SetCellValue(GetSafeString(rowTDS, "Deductor_TAN", ""))
            row.CreateCell(3).SetCellValue(GetSafeString(rowTDS, "Income_Type", ""))
            row.CreateCell(4).SetCellValue(GetSafeString(rowTDS, "Section_Code", ""))

            Dim incomeAmt As Decimal = GetSafeDecimal(rowTDS, "Income_Amount")
            SetNumberCell(row, 5, incomeAmt)
            totalIncome += incomeAmt

            Dim tdsAmt As Decimal = GetSafeDecimal(rowTDS, "TDS_Deducted")
            SetNumberCell(row, 6, tdsAmt)
            totalTDS += tdsAmt

            row.CreateCell(7).SetCellValue(GetSafeString(rowTDS, "Quarter", ""))
            ' Dates are copied as text. An empty value or the literal text "NULL" leaves the cell
            ' uncreated.
            Dim dateDeduction As String = GetSafeString(rowTDS, "Date_Of_Deduction", "")
            If Not String.IsNullOrEmpty(dateDeduction) AndAlso dateDeduction <> "NULL" Then
                row.CreateCell(8).SetCellValue(dateDeduction)
            End If

            Dim dateDeposit As String = GetSafeString(rowTDS, "Date_Of_Deposit", "")
            If Not String.IsNullOrEmpty(dateDeposit) AndAlso dateDeposit <> "NULL" Then
                row.CreateCell(9).SetCellValue(dateDeposit)
            End If

            row.CreateCell(10).SetCellValue(GetSafeString(rowTDS, "Source_Type", ""))

            ' Shows "No" both when the flag is false and when the column is missing or DBNull.
            Dim isClaimed As Boolean = False
            If dtTDS.Columns.Contains("Is_Claimed") AndAlso Not IsDBNull(rowTDS("Is_Claimed")) Then
                isClaimed = CBool(rowTDS("Is_Claimed"))
            End If
            row.CreateCell(11).SetCellValue(If(isClaimed, "Yes", "No"))
            row.CreateCell(12).SetCellValue(GetSafeString(rowTDS, "Remarks", ""))

            slNo += 1
            rowNum += 1
        Next

        ' "Total" sits in the Section column so that it labels the two totals in columns 5 and 6.
        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(4).SetCellValue("Total")
        rowTotal.GetCell(4).CellStyle = boldStyle
        SetNumberCell(rowTotal, 5, totalIncome, False, True)
        SetNumberCell(rowTotal, 6, totalTDS, False, True)

        For i As Integer = 0 To 12
            sheet.AutoSizeColumn(i)
        Next
    End Sub

#End Region

#Region " AIS Raw Data Sheet "

    ''' <summary>
    ''' AIS raw data sheet, written only when dtAIS has rows. It has one 13-column row per record,
    ''' followed after a blank row by totals of the amount and TDS columns.
    ''' </summary>
    Private Sub CreateAISSummarySheet(ByVal wb As IWorkbook, ByVal dtAIS As DataTable)
        If dtAIS Is Nothing OrElse dtAIS.Rows.Count = 0 Then Exit Sub

        Dim sheet As ISheet = wb.CreateSheet("AIS Data")
        Dim rowNum As Integer = 0

        AddHeaderRow(sheet, rowNum, "ANNUAL INFORMATION STATEMENT (AIS) - RAW DATA")
        rowNum += 2

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        Dim headers() As String = {
        "Sl.No", "IT Head", "Schedule", "Source Type", "Source Name",
        "PAN/TAN", "Transaction Date", "Amount", "TDS", "Section",
        "Information Code", "Status", "Remarks"
    }
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim totalIncome As Decimal = 0
        Dim totalTDS As Decimal = 0

        For Each rowAIS As DataRow In dtAIS.Rows
            Dim row As IRow = sheet.CreateRow(rowNum)

            row.CreateCell(0).SetCellValue(slNo.ToString())
            row.CreateCell(1).SetCellValue(GetSafeString(rowAIS, "IT_Head", ""))
            row.CreateCell(2).SetCellValue(GetSafeString(rowAIS, "IT_Schedule", ""))
            row.CreateCell(3).SetCellValue(GetSafeString(rowAIS, "Source_Type", ""))
            row.CreateCell(4).SetCellValue(GetSafeString(rowAIS, "Source_Name", ""))

            ' Falls back to Source_TAN when there is no Source_PAN, so one column holds whichever
            ' identifier exists.
            Dim pan As String = GetSafeString(rowAIS, "Source_PAN", "")
            If String.IsNullOrEmpty(pan) Then pan = GetSafeString(rowAIS, "Source_TAN", "")
            row.CreateCell(5).SetCellValue(pan)

            row.CreateCell(6).SetCellValue(GetSafeString(rowAIS, "Transaction_Date", ""))

            ' Amount: use Amount if set, else Gross_Amount, else Net_Amount
            Dim amt As Decimal = GetSafeDecimal(rowAIS, "Amount")
            ' Because a zero Amount falls through, a record whose Amount is genuinely 0 shows
            ' Gross_Amount or Net_Amount instead. For example, Amount 0 with Gross_Amount 5000
            ' shows 5000 and adds 5000 to the total.
            If amt = 0 Then amt = GetSafeDecimal(rowAIS, "Gross_Amount")
            If amt = 0 Then amt = GetSafeDecimal(rowAIS, "Net_Amount")
            SetNumberCell(row, 7, amt)
            totalIncome += amt

            Dim tds As Decimal = GetSafeDecimal(rowAIS, "TDS_Deducted")
            ' Only positive TDS is shown and totalled; zero or negative values leave the cell
            ' uncreated.
            If tds > 0 Then
                SetNumberCell(row, 8, tds)
                totalTDS += tds
            End If

            row.CreateCell(9).SetCellValue(GetSafeString(rowAIS, "Section_Code", ""))
            row.CreateCell(10).SetCellValue(GetSafeString(rowAIS, "Information_Code", ""))
            row.CreateCell(11).SetCellValue(GetSafeString(rowAIS, "Status", ""))
            row.CreateCell(12).SetCellValue(GetSafeString(rowAIS, "Remarks", ""))

            slNo += 1
            rowNum += 1
        Next

        If dtAIS.Rows.Count > 0 Then
            rowNum += 1
            Dim rowTotal As IRow = sheet.CreateRow(rowNum)
            rowTotal.CreateCell(6).SetCellValue("Total")
            rowTotal.GetCell(6).CellStyle = boldStyle
            SetNumberCell(rowTotal, 7, totalIncome, False, True)
            SetNumberCell(rowTotal, 8, totalTDS, False, True)
        End If

        For i As Integer = 0 To 12
            sheet.AutoSizeColumn(i)
        Next
    End Sub

    ''' <summary>
    ''' Bank accounts sheet, written only when dtBanks has rows, with one row per account.
    ''' </summary>
    Private Sub CreateBankAccountsSheet(ByVal wb As IWorkbook, ByVal dtBanks As DataTable)
        If dtBanks Is Nothing OrElse dtBanks.Rows.Count = 0 Then Exit Sub

        Dim sheet As ISheet = wb.CreateSheet("Bank Accounts")
        Dim rowNum As Integer = 0

        AddHeaderRow(sheet, rowNum, "BANK ACCOUNT DETAILS")
        rowNum += 2

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        Dim headers() As String = {
        "Sl.No", "Name of the Bank and Address", "IFS Code of the Bank",
        "Type Of Account", "Account Number", "IBAN", "Account for Refund"
    }
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1

        For Each rowBank As DataRow In dtBanks.Rows
            Dim row As IRow = sheet.CreateRow(rowNum)

            row.CreateCell(0).SetCellValue(slNo.ToString())

            ' The branch is appended after a comma when present; for example, bank "X" with branch
            ' "Y" prints "X, Y".
            Dim bankName As String = GetSafeString(rowBank, "Bank_Name", "")
            If Not String.IsNullOrEmpty(GetSafeString(rowBank, "Branch_Name", "")) Then
                bankName += ", " & GetSafeString(rowBank, "Branch_Name", "")
            End If
            row.CreateCell(1).SetCellValue(bankName)

            row.CreateCell(2).SetCellValue(GetSafeString(rowBank, "IFSC_Code", ""))
            row.CreateCell(3).SetCellValue(GetSafeString(rowBank, "Account_Type", ""))
            row.CreateCell(4).SetCellValue(GetSafeString(rowBank, "Account_Number", ""))
            ' The IBAN column is always written as an empty cell.
            row.CreateCell(5).SetCellValue("")
            Dim isRefund As Boolean = False
            ' Shows "Yes" for a true flag and stays blank otherwise, including when the column is
            ' missing or DBNull.
            If dtBanks.Columns.Contains("Is_Refund_Account") AndAlso Not IsDBNull(rowBank("Is_Refund_Account")) Then
                isRefund = CBool(rowBank("Is_Refund_Account"))
            End If
            row.CreateCell(6).SetCellValue(If(isRefund, "Yes", ""))

            slNo += 1
            rowNum += 1
        Next

        ' Column 1 is autosized and then immediately given a fixed width of 12000. NPOI measures
        ' this in 1/256ths of a character, about 46 characters, so the bank-name column has that
        ' width whatever its content.
        For i As Integer = 0 To 6
            sheet.AutoSizeColumn(i)
            If i = 1 Then sheet.SetColumnWidth(i, 12000)
        Next
    End Sub

#End Region

#Region " Loss Carry Forward "

    ''' <summary>
    ''' Loss carry-forward annexure. It writes one row per loss with its assessment year and type,
    ''' then totals for loss, set-off and remaining balance.
    ''' </summary>
    Private Sub CreateLossCarryForwardAnnexureFromDetails(ByVal headerRow As DataRow, ByVal dtLoss As DataTable)
        Dim sheet As ISheet = workbook.CreateSheet("Annexure-Loss CF")
        Dim rowNum As Integer = 0

        AddLabelValue(sheet, rowNum,
                      $"Name: {GetSafeString(headerRow, "Taxpayer_Name", "")}",
                      $"Assessment Year: {headerRow("Asst_Year")}")
        rowNum += 1

        AddLabelValue(sheet, rowNum, "Status: Individual", "")
        rowNum += 1

        AddHeaderRow(sheet, rowNum, "ANNEXURE - LOSS CARRY FORWARD")
        rowNum += 2

        If dtLoss Is Nothing OrElse dtLoss.Rows.Count = 0 Then
            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue("No loss carry forward")
            Exit Sub
        End If

        Dim headers() As String = {
        "Sl.No", "Assessment Year", "Loss Type", "Loss Amount",
        "Set Off Amount", "Carry Forward Balance"
    }

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim totalLoss As Decimal = 0
        Dim totalSetOff As Decimal = 0
        Dim totalCarryForward As Decimal = 0

        For Each rowLoss As DataRow In dtLoss.Rows

            Dim row As IRow = sheet.CreateRow(rowNum)

            row.CreateCell(0).SetCellValue(slNo.ToString())
            row.CreateCell(1).SetCellValue(GetSafeString(rowLoss, "Loss_AY", ""))
            row.CreateCell(2).SetCellValue(GetSafeString(rowLoss, "Loss_Type", ""))

            Dim lossAmt As Decimal = GetSafeDecimal(rowLoss, "Loss_Amount")
            SetNumberCell(row, 3, lossAmt)

            Dim setOff As Decimal = GetSafeDecimal(rowLoss, "Loss_Set_Off")
            SetNumberCell(row, 4, setOff)

            ' The carry-forward column is the stored Loss_Remaining, not loss minus set-off
            ' computed here.
            Dim carryFwd As Decimal = GetSafeDecimal(rowLoss, "Loss_Remaining")
            SetNumberCell(row, 5, carryFwd)

            totalLoss += lossAmt
            totalSetOff += setOff
            totalCarryForward += carryFwd

            slNo += 1
            rowNum += 1
        Next

        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(2).SetCellValue("Total")
        rowTotal.GetCell(2).CellStyle = boldStyle
        SetNumberCell(rowTotal, 3, totalLoss, False, True)
        SetNumberCell(rowTotal, 4, totalSetOff, False, True)
        SetNumberCell(rowTotal, 5, totalCarryForward, False, True)

        For i As Integer = 0 To 5
            sheet.AutoSizeColumn(i)
        Next
    End Sub
#End Region

#Region " Generate File Name "

    ''' <summary>
    ''' Builds "TaxComputation_{name}_{year}_{timestamp}.xlsx" from the company name and assessment
    ''' year. For example, "North Star &amp; Co." becomes "North_Star_&amp;_Co." after spaces are
    ''' replaced. The regex then drops every character that is not a word character or hyphen,
    ''' giving "North_Star__Co". "2024-25" becomes "2024_25". Names longer than 30 characters are
    ''' cut to 30.
    ''' </summary>
    Private Function GenerateFileName(ByVal headerRow As DataRow) As String
        Try
            Dim comID As Integer = CInt(headerRow("Co_ID"))
            Dim asstYear As String = headerRow("Asst_Year").ToString().Replace("-", "_")
            ' The timestamp has one-second resolution. Two exports of the same computation in the
            ' same second get the same name, which SaveWorkbook resolves with a numeric suffix.
            Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")

            Dim dtCompany As DataTable = objDL.fnGetCompanyData(comID)
            ' "Taxpayer" is used when no company row comes back. A CO_Name that cleans down to
            ' nothing leaves an empty name part between the underscores.
            Dim taxpayerName As String = "Taxpayer"

            If dtCompany IsNot Nothing AndAlso dtCompany.Rows.Count > 0 Then
                taxpayerName = GetSafeString(dtCompany.Rows(0), "CO_Name", "Taxpayer")
                taxpayerName = taxpayerName.Replace(" ", "_")
                taxpayerName = System.Text.RegularExpressions.Regex.Replace(
                              taxpayerName, "[^\w\-]", "")
                If taxpayerName.Length > 30 Then
                    taxpayerName = taxpayerName.Substring(0, 30)
                End If
            End If

            Return $"TaxComputation_{taxpayerName}_{asstYear}_{timestamp}.xlsx"
        Catch ex As Exception
            ' Any failure, such as a DBNull Co_ID, falls back to a name carrying only the
            ' timestamp, so the export still produces a file.
            Dim timestamp As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Return $"TaxComputation_{timestamp}.xlsx"
        End Try
    End Function

#End Region

#Region " Initialize Workbook "

    ''' <summary>
    ''' Must run before any sheet builder, since every style field is created against the new
    ''' workbook.
    ''' </summary>
    Private Sub InitializeWorkbook()
        workbook = New XSSFWorkbook()
        CreateStyles()
    End Sub

    ''' <summary>
    ''' Writes the workbook into an "ITR" folder under the configured RepPath and returns the full
    ''' path. AppSettingsReader.GetValue raises an exception if the RepPath key is absent from
    ''' configuration. An empty value instead falls back to the user's Documents folder. The
    ''' workbook is closed after writing, which is why each export starts with InitializeWorkbook.
    ''' </summary>
    Private Function SaveWorkbook(ByVal fileName As String) As String
        Dim audit_trail As AppSettingsReader = New AppSettingsReader()
        Dim audit_trailDirectory As String =
            CType(audit_trail.GetValue("RepPath", GetType(String)), String)

        If String.IsNullOrEmpty(audit_trailDirectory) Then
            audit_trailDirectory = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If

        ' Trailing slashes are trimmed before combining; for example, "D:\Reports\" yields
        ' "D:\Reports\ITR".
        audit_trailDirectory = audit_trailDirectory.TrimEnd("\"c, "/"c)
        Dim outputFolder As String = Path.Combine(audit_trailDirectory, "ITR")

        ' The folder is created on first use, including any missing parent folders.
        If Not Directory.Exists(outputFolder) Then
            Directory.CreateDirectory(outputFolder)
        End If

        Dim fullPath As String = Path.Combine(outputFolder, fileName)

        ' Finds the first unused name by appending _1, _2 and so on before the extension, for
        ' example "X.xlsx", then "X_1.xlsx". Without this, FileMode.Create below would overwrite
        ' an existing file.
        If File.Exists(fullPath) Then
            Dim baseName As String = Path.GetFileNameWithoutExtension(fileName)
            Dim ext As String = Path.GetExtension(fileName)
            Dim counter As Integer = 1
            While File.Exists(fullPath)
                fullPath = Path.Combine(outputFolder, baseName & "_" & counter.ToString() & ext)
                counter += 1
            End While
        End If

        Using fs As New FileStream(fullPath, FileMode.Create, FileAccess.Write)
            workbook.Write(fs)
        End Using

        workbook.Close()
        Return fullPath
    End Function

    ''' <summary>
    ''' Loads the saved computation in two steps. It reads the header row and configures the
    ''' tax-computation object with database, company, assessment year, regime and computation ID.
    ''' It then asks that object to load the full package. A missing header raises "Computation not
    ''' found with ID: n", and every failure is rethrown with the prefix "Error loading saved
    ''' computation: ".
    ''' </summary>
    Private Function fnLoadSavedComputation(ByVal compID As Integer) As TaxComputationPackage
        Try
            Dim dtHeader As DataTable = GetComputationHeader(compID)

            If dtHeader Is Nothing OrElse dtHeader.Rows.Count = 0 Then
                Throw New Exception("Computation not found with ID: " & compID)
            End If

            Dim drHeader As DataRow = dtHeader.Rows(0)

            ' These properties must be set before objBL.fnLoadSavedComputation, which takes no
            ' arguments. CInt of a DBNull Co_ID throws, while a DBNull Tax_Regime becomes an empty
            ' string.
            With objBL
                .DBName = DBName
                .ComId = CInt(drHeader("Co_ID"))
                .AssessmentYear = drHeader("Asst_Year").ToString()
                .TaxRegime = drHeader("Tax_Regime").ToString()
                .CompID = compID
            End With

            Dim objTax = objBL.fnLoadSavedComputation()

            ' Keeps ComId in step with the loaded package.
            If objTax IsNot Nothing AndAlso objTax.Header.Rows.Count > 0 Then
                intComId = CInt(objTax.Header.Rows(0)("Co_ID"))
            End If

            Return objTax

        Catch ex As Exception
            Throw New Exception("Error loading saved computation: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets the data layer's DBName from this object, which every later data-layer call in the
    ''' export relies on. It returns the first table of the result, or Nothing when there is none.
    ''' Errors are rethrown with "Error getting computation header: " prefixed, so a failure here
    ''' reaches ExportTaxComputation wrapped twice.
    ''' </summary>
    Private Function GetComputationHeader(ByVal compID As Integer) As DataTable
        Try
            With objDL
                .DBName = Me.DBName
                Dim ds As DataSet = .fnGetComputationHeaderByID(compID)
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    Return ds.Tables(0)
                End If
                Return Nothing
            End With
        Catch ex As Exception
            Throw New Exception("Error getting computation header: " & ex.Message)
        End Try
    End Function

#End Region

#Region " Excel Formatting Helpers "

    ''' <summary>
    ''' Creates the shared fonts and styles for the current workbook. Fonts and styles are owned by
    ''' the workbook that created them, so this runs after each new workbook is made. The format
    ''' "#,##0.00" displays 1234567.5 as 1,234,567.50.
    ''' </summary>
    Private Sub CreateStyles()
        headerFont = workbook.CreateFont()
        headerFont.FontHeightInPoints = 12
        headerFont.IsBold = True

        boldFont = workbook.CreateFont()
        boldFont.IsBold = True

        normalFont = workbook.CreateFont()

        redFont = workbook.CreateFont()
        redFont.Color = IndexedColors.Red.Index

        titleStyle = workbook.CreateCellStyle()
        titleStyle.SetFont(headerFont)
        titleStyle.Alignment = HorizontalAlignment.Center

        ' Header cells get a light grey solid fill and thin borders on all four sides.
        headerStyle = workbook.CreateCellStyle()
        headerStyle.SetFont(boldFont)
        headerStyle.FillForegroundColor = IndexedColors.Grey25Percent.Index
        headerStyle.FillPattern = FillPattern.SolidForeground
        headerStyle.BorderBottom = BorderStyle.Thin
        headerStyle.BorderTop = BorderStyle.Thin
        headerStyle.BorderLeft = BorderStyle.Thin
        headerStyle.BorderRight = BorderStyle.Thin

        boldStyle = workbook.CreateCellStyle()
        boldStyle.SetFont(boldFont)

        normalStyle = workbook.CreateCellStyle()
        normalStyle.SetFont(normalFont)

        numberStyle = workbook.CreateCellStyle()
        ' The red number style uses the same format and right alignment as this one, differing
        ' only in its font.
        numberStyle.DataFormat = workbook.CreateDataFormat().GetFormat("#,##0.00")
        numberStyle.Alignment = HorizontalAlignment.Right

        dateStyle = workbook.CreateCellStyle()
        dateStyle.DataFormat = workbook.CreateDataFormat().GetFormat("dd/mm/yyyy")

        redNumberStyle = workbook.CreateCellStyle()
        redNumberStyle.DataFormat = workbook.CreateDataFormat().GetFormat("#,##0.00")
        redNumberStyle.Alignment = HorizontalAlignment.Right
        redNumberStyle.SetFont(redFont)
    End Sub

    ''' <summary>
    ''' Writes a styled heading into column 0 of a new row at rowNum and merges columns 0 to 3 so
    ''' the text spans them. rowNum is not advanced even though it is ByRef, so callers add 1 or 2
    ''' themselves.
    ''' </summary>
    Private Sub AddHeaderRow(ByVal sheet As ISheet, ByRef rowNum As Integer,
                            ByVal headerText As String)
        Dim cell = sheet.CreateRow(rowNum).CreateCell(0)
        cell.SetCellValue(headerText)
        cell.CellStyle = headerStyle
        sheet.AddMergedRegion(New CellRangeAddress(rowNum, rowNum, 0, 3))
    End Sub

    ''' <summary>
    ''' Writes a bold label in column 0 and, when value is not empty, a plain value in column 2;
    ''' rowNum is left unchanged.
    ''' </summary>
    Private Sub AddLabelValue(ByVal sheet As ISheet, ByRef rowNum As Integer,
                                ByVal label As String, ByVal value As String)
        Dim row As IRow = sheet.CreateRow(rowNum)
        Dim cellLabel As ICell = row.CreateCell(0)
        cellLabel.SetCellValue(label)
        cellLabel.CellStyle = boldStyle

        If value.Length > 0 Then
            Dim cellValue As ICell = row.CreateCell(2)
            cellValue.SetCellValue(value)
            cellValue.CellStyle = normalStyle
        End If
    End Sub

    ''' <summary>
    ''' Writes a label in column 0 and the amount in column 3 with the shared number style; rowNum
    ''' is left unchanged.
    ''' </summary>
    Private Sub AddAmountRow(ByVal sheet As ISheet, ByRef rowNum As Integer,
                             ByVal label As String, ByVal amount As Decimal)
        Dim row As IRow = sheet.CreateRow(rowNum)
        Dim cellLabel As ICell = row.CreateCell(0)
        cellLabel.SetCellValue(label)
        cellLabel.CellStyle = normalStyle

        Dim cellAmount As ICell = row.CreateCell(3)
        cellAmount.SetCellValue(Convert.ToDouble(amount))
        cellAmount.CellStyle = numberStyle
    End Sub

    ''' <summary>
    ''' Bold counterpart of AddAmountRow. Each call builds a new cloned style through
    ''' GetBoldNumberStyle rather than reusing one.
    ''' </summary>
    Private Sub AddAmountRowBold(ByVal sheet As ISheet, ByRef rowNum As Integer,
                               ByVal label As String, ByVal amount As Decimal)
        Dim row As IRow = sheet.CreateRow(rowNum)
        Dim cellLabel As ICell = row.CreateCell(0)
        cellLabel.SetCellValue(label)
        cellLabel.CellStyle = boldStyle

        Dim cellAmount As ICell = row.CreateCell(3)
        cellAmount.SetCellValue(Convert.ToDouble(amount))
        cellAmount.CellStyle = GetBoldNumberStyle()
    End Sub

#End Region

#Region " Summary Sheet "

    ''' <summary>
    ''' Summary sheet covering taxpayer details, income heads, tax calculation, prepaid taxes, net
    ''' position and any carried-forward capital losses. Almost all figures are read straight from
    ''' stored header columns, not recomputed. Required columns go through CDec, so a missing column
    ''' or DBNull there throws, and ExportTaxComputation returns an error. House property, winnings
    ''' tax and surcharge appear only when their columns exist.
    ''' </summary>
    Private Sub CreateSummarySheet(ByVal wb As IWorkbook, ByVal dtHeader As DataTable,
                                    ByVal dtLossCF As DataTable)
        If dtHeader Is Nothing OrElse dtHeader.Rows.Count = 0 Then Exit Sub

        Dim sheet As ISheet = wb.CreateSheet("Summary")
        Dim rowNum As Integer = 0
        Dim row As DataRow = dtHeader.Rows(0)

        AddHeaderRow(sheet, rowNum, "INCOME TAX COMPUTATION")
        rowNum += 1

        ' The name and PAN columns exist only if ExportTaxComputation found company data, hence
        ' the column checks.
        Dim taxpayerName As String =
            If(dtHeader.Columns.Contains("Taxpayer_Name"),
               GetSafeString(row, "Taxpayer_Name", ""), "")
        Dim pan As String =
            If(dtHeader.Columns.Contains("PAN"),
               GetSafeString(row, "PAN", ""), "")

        AddLabelValue(sheet, rowNum,
                    $"Name: {taxpayerName}",
                    $"Assessment Year: {row("Asst_Year")}")
        rowNum += 1

        AddLabelValue(sheet, rowNum,
                    $"PAN: {pan}",
                    $"Regime: {row("Tax_Regime")}")
        rowNum += 2

        AddHeaderRow(sheet, rowNum, "INCOME HEADS")
        rowNum += 1

        ' Net salary here is Income_From_Salary minus Std_Deduction; for example, 750000 and 50000
        ' show 700000.
        Dim salaryIncome As Decimal =
            CDec(row("Income_From_Salary")) - CDec(row("Std_Deduction"))
        AddAmountRow(sheet, rowNum, "Salary Income (Net)", salaryIncome)
        rowNum += 1

        If dtHeader.Columns.Contains("Income_From_House_Property") Then
            AddAmountRow(sheet, rowNum, "House Property", CDec(row("Income_From_House_Property")))
            rowNum += 1
        End If

        AddAmountRow(sheet, rowNum, "Business Income", CDec(row("Income_From_Business")))
        rowNum += 1

        ' The capital gains line is the sum of the two special-rate gains and is printed after
        ' them; for example, STCG 40000 and LTCG 120000 give 160000.
        Dim totalCG As Decimal = CDec(row("STCG_111A")) + CDec(row("LTCG_112A"))
        AddAmountRow(sheet, rowNum, "  STCG (111A)", CDec(row("STCG_111A")))
        rowNum += 1
        AddAmountRow(sheet, rowNum, "  LTCG (112A)", CDec(row("LTCG_112A")))
        rowNum += 1
        AddAmountRow(sheet, rowNum, "Capital Gains", totalCG)
        rowNum += 1

        AddAmountRow(sheet, rowNum, "Other Sources", CDec(row("Income_From_Other_Sources")))
        rowNum += 1

        ' Gross and total income come from stored columns, so they need not equal the sum of the
        ' head lines above.
        Dim grossTotal As Decimal = CDec(row("Gross_Total_Income"))
        AddAmountRowBold(sheet, rowNum, "Gross Total Income", grossTotal)
        rowNum += 2

        Dim viaDeductions As Decimal = CDec(row("Total_VIA_Deductions"))
        ' The deductions block is omitted when the stored total is zero or negative.
        If (viaDeductions > 0) Then
            AddHeaderRow(sheet, rowNum, "DEDUCTIONS U/S VI-A")
            rowNum += 1
            AddAmountRow(sheet, rowNum, "Total Deductions", viaDeductions)
            rowNum += 1
        End If

        Dim totalIncome As Decimal = CDec(row("Total_Income_Rounded"))
        AddAmountRowBold(sheet, rowNum, "Total Income (Rounded)", totalIncome)
        rowNum += 2

        AddHeaderRow(sheet, rowNum, "TAX CALCULATION")
        rowNum += 1

        AddAmountRow(sheet, rowNum, "Normal Income for Tax",
                  CDec(row("Normal_Income_For_Tax")))
        rowNum += 1

        AddAmountRow(sheet, rowNum, "Tax on Slab Income", CDec(row("Slab_Tax")))
        rowNum += 1

        AddAmountRow(sheet, rowNum, "Tax on STCG (111A)", CDec(row("Tax_STCG_111A")))
        rowNum += 1

        AddAmountRow(sheet, rowNum, "Tax on LTCG (112A)", CDec(row("Tax_LTCG_112A")))
        rowNum += 1

        ' Winnings tax appears only when the column exists and its value is non-zero, so a
        ' negative value still shows.
        If dtHeader.Columns.Contains("Tax_Winnings") AndAlso
                                CDec(row("Tax_Winnings")) <> 0 Then
            AddAmountRow(sheet, rowNum, "Tax on Winnings (115BBJ)",
                      CDec(row("Tax_Winnings")))
            rowNum += 1
        End If

        AddAmountRow(sheet, rowNum, "Less: Rebate u/s 87A", CDec(row("Rebate_87A")))
        rowNum += 1

        If dtHeader.Columns.Contains("Surcharge") Then
            AddAmountRow(sheet, rowNum, "Add: Surcharge",
                      CDec(row("Surcharge")))
            rowNum += 1
        End If

        AddAmountRow(sheet, rowNum, "Add: Health & Education Cess", CDec(row("Cess")))
        rowNum += 1

        Dim totalTax As Decimal = CDec(row("Total_Tax"))
        AddAmountRowBold(sheet, rowNum, "Total Tax Liability", totalTax)
        rowNum += 2

        AddHeaderRow(sheet, rowNum, "LESS: PREPAID TAXES")
        rowNum += 1

        AddAmountRow(sheet, rowNum, "TDS & Other Taxes", CDec(row("TDS_Others")))
        rowNum += 1

        AddAmountRow(sheet, rowNum, "Advance Tax", CDec(row("Advance_Tax")))
        rowNum += 1

        AddAmountRow(sheet, rowNum, "Self Assessment Tax",
                  CDec(row("Self_Assessment_Tax")))
        rowNum += 1

        Dim totalPrepaid As Decimal = CDec(row("Total_Prepaid_Taxes"))
        AddAmountRowBold(sheet, rowNum, "Total Prepaid", totalPrepaid)
        rowNum += 2

        AddHeaderRow(sheet, rowNum, "NET TAX POSITION")
        rowNum += 1

        ' Refund takes precedence. If Refund_Due is positive, it is shown in bold green whatever
        ' Balance_Tax_Payable holds. Otherwise a positive payable is shown in bold red, and
        ' anything else prints NIL TAX with 0. Each of the first two branches builds its own style
        ' and font.
        Dim refundDue As Decimal = CDec(row("Refund_Due"))
        Dim taxPayable As Decimal = CDec(row("Balance_Tax_Payable"))

        If (refundDue > 0) Then
            Dim rowRefund As IRow = sheet.CreateRow(rowNum)
            rowRefund.CreateCell(0).SetCellValue("REFUND DUE")
            rowRefund.GetCell(0).CellStyle = boldStyle
            Dim cr = rowRefund.CreateCell(3)
            cr.SetCellValue(Convert.ToDouble(refundDue))
            Dim refStyle = wb.CreateCellStyle()
            refStyle.CloneStyleFrom(numberStyle)
            Dim f = wb.CreateFont()
            f.IsBold = True
            f.Color = IndexedColors.Green.Index
            refStyle.SetFont(f)
            cr.CellStyle = refStyle

        ElseIf (taxPayable > 0) Then
            Dim rowPay As IRow = sheet.CreateRow(rowNum)
            rowPay.CreateCell(0).SetCellValue("TAX PAYABLE")
            rowPay.GetCell(0).CellStyle = boldStyle
            Dim cp = rowPay.CreateCell(3)
            cp.SetCellValue(Convert.ToDouble(taxPayable))
            Dim payStyle = wb.CreateCellStyle()
            payStyle.CloneStyleFrom(numberStyle)
            Dim f = wb.CreateFont()
            f.IsBold = True
            f.Color = IndexedColors.Red.Index
            payStyle.SetFont(f)
            cp.CellStyle = payStyle

        Else
            Dim rowNil As IRow = sheet.CreateRow(rowNum)
            rowNil.CreateCell(0).SetCellValue("NIL TAX")
            rowNil.GetCell(0).CellStyle = boldStyle
            rowNil.CreateCell(3).SetCellValue(0)
            rowNil.GetCell(3).CellStyle = numberStyle
        End If
        rowNum += 1

        ' Sums Loss_Remaining by type across all rows of the loss table. Types other than LTCG and
        ' STCG are left out here, though they still appear in the annexure. For example, two LTCG
        ' rows with 10000 and 5000 remaining show 15000.
        Dim totalStcgLoss As Decimal = 0
        Dim totalLtcgLoss As Decimal = 0

        If dtLossCF IsNot Nothing Then
            For Each r As DataRow In dtLossCF.Rows
                Dim remaining As Decimal = GetSafeDecimal(r, "Loss_Remaining")
                Dim lType As String = GetSafeString(r, "Loss_Type", "")

                If lType = "LTCG" Then
                    totalLtcgLoss += remaining
                ElseIf lType = "STCG" Then
                    totalStcgLoss += remaining
                End If
            Next
        End If

        ' The block is written only when at least one total is positive, and it starts after a
        ' blank row.
        If totalLtcgLoss > 0 OrElse totalStcgLoss > 0 Then
            rowNum += 1
            AddHeaderRow(sheet, rowNum, "LOSS CARRY FORWARD")
            rowNum += 1
            If totalLtcgLoss > 0 Then
                AddAmountRow(sheet, rowNum, "LTCG Loss to Carry Forward", totalLtcgLoss)
                rowNum += 1
            End If
            If totalStcgLoss > 0 Then
                AddAmountRow(sheet, rowNum, "STCG Loss to Carry Forward", totalStcgLoss)
                rowNum += 1
            End If
        End If

        For i As Integer = 0 To 3
            sheet.AutoSizeColumn(i)
        Next
    End Sub

#End Region

#Region " Detailed Breakdown "

    ''' <summary>
    ''' Detailed breakdown, skipped when the details table is empty. Every detail row is written
    ''' with its line type, category, description and amount, numbered from 1.
    ''' </summary>
    Private Sub CreateDetailedBreakdownSheet(ByVal wb As IWorkbook,
                                              ByVal dtDetails As DataTable)
        If dtDetails Is Nothing OrElse dtDetails.Rows.Count = 0 Then Exit Sub

        Dim sheet As ISheet = wb.CreateSheet("Detailed Breakdown")
        Dim rowNum As Integer = 0

        AddHeaderRow(sheet, rowNum, "DETAILED COMPUTATION BREAKDOWN")
        rowNum += 2

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        rowHdr.CreateCell(0).SetCellValue("Sl.No")
        rowHdr.CreateCell(1).SetCellValue("Line Type")
        rowHdr.CreateCell(2).SetCellValue("Category")
        rowHdr.CreateCell(3).SetCellValue("Description")
        rowHdr.CreateCell(4).SetCellValue("Amount")
        For i As Integer = 0 To 4
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1

        For Each row As DataRow In dtDetails.Rows
            Dim dataRow As IRow = sheet.CreateRow(rowNum)

            dataRow.CreateCell(0).SetCellValue(slNo.ToString())
            dataRow.CreateCell(1).SetCellValue(GetSafeString(row, "Line_Type", ""))
            dataRow.CreateCell(2).SetCellValue(GetSafeString(row, "Line_Category", ""))
            dataRow.CreateCell(3).SetCellValue(GetSafeString(row, "Description", ""))

            ' A missing or non-numeric Amount prints as 0.00 rather than leaving the cell blank.
            Dim amt As Decimal = GetSafeDecimal(row, "Amount")
            Dim cellAmt = dataRow.CreateCell(4)
            cellAmt.SetCellValue(Convert.ToDouble(amt))
            cellAmt.CellStyle = numberStyle

            slNo += 1
            rowNum += 1
        Next

        For i As Integer = 0 To 4
            sheet.AutoSizeColumn(i)
        Next
    End Sub

#End Region

#Region " Capital Gains STCG / LTCG "

    ''' <summary>
    ''' Writes the short-term gains table for the given rows, then a totals row, and advances rowNum
    ''' past a trailing blank row. Net sale consideration and total cost are computed here. The Net
    ''' STCG column, however, comes from GetNetGain, so it reflects the stored net figures rather
    ''' than sale minus cost.
    ''' </summary>
    Private Sub CreateSTCGSection(ByVal sheet As ISheet, ByRef rowNum As Integer,
                              ByVal stcgRows As List(Of DataRow))
        AddHeaderRow(sheet, rowNum, "2.1 Short Term Capital Gains - Securities")
        rowNum += 1

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        Dim headers() As String = {
        "Sl.No", "Security Class", "Scrip Name", "ISIN", "Sale Date",
        "Quantity", "Sale Rate", "Sale Consideration",
        "Cost of Acquisition", "FMV",
        "Selling Expenses", "Net Sale Consideration",
        "Total Cost of Acquisition", "Net STCG (111A)"
    }
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim totalNetSTCG As Decimal = 0
        Dim totalSaleVal As Decimal = 0
        Dim totalCostVal As Decimal = 0

        For Each row As DataRow In stcgRows
            Dim dataRow As IRow = sheet.CreateRow(rowNum)

            dataRow.CreateCell(0).SetCellValue(slNo.ToString())
            ' Scrip_Type is used only when Asset_Category is missing or DBNull; an empty
            ' Asset_Category still wins and prints empty.
            dataRow.CreateCell(1).SetCellValue(
            GetSafeString(row, "Asset_Category", GetSafeString(row, "Scrip_Type", "")))
            dataRow.CreateCell(2).SetCellValue(GetSafeString(row, "Scrip_Name", ""))
            dataRow.CreateCell(3).SetCellValue(GetSafeString(row, "ISIN", ""))
            dataRow.CreateCell(4).SetCellValue(GetSafeString(row, "Sale_Date", ""))

            Dim qty As Decimal = GetSafeDecimal(row, "Quantity")
            ' Quantity, rate, FMV and selling expenses are left uncreated when not positive rather
            ' than showing 0.
            If qty > 0 Then
                SetNumberCell(dataRow, 5, qty)
            End If

            Dim saleRate As Decimal = GetSafeDecimal(row, "Sale_Rate")
            If saleRate > 0 Then
                SetNumberCell(dataRow, 6, saleRate)
            End If

            Dim saleValue As Decimal = GetSafeDecimal(row, "Sale_Value")
            SetNumberCell(dataRow, 7, saleValue)

            Dim buyValue As Decimal = GetSafeDecimal(row, "Buy_Value")
            SetNumberCell(dataRow, 8, buyValue)

            Dim fmv As Decimal = GetSafeDecimal(row, "FMV_31Jan2018")
            If fmv > 0 Then
                SetNumberCell(dataRow, 9, fmv)
            End If
            ' For example, a sale value of 100000 with brokerage 200, STT 100 and no other charges
            ' gives selling expenses of 300 and a net sale consideration of 99700.
            Dim sellingExp As Decimal =
            GetSafeDecimal(row, "Sale_Brokerage") +
            GetSafeDecimal(row, "Sale_STT") +
            GetSafeDecimal(row, "Sale_Other_Charges")

            If sellingExp > 0 Then
                SetNumberCell(dataRow, 10, sellingExp)
            End If

            Dim netSaleConsid As Decimal = saleValue - sellingExp
            SetNumberCell(dataRow, 11, netSaleConsid)

            Dim purchaseExp As Decimal =
            GetSafeDecimal(row, "Buy_Brokerage") +
            GetSafeDecimal(row, "Buy_STT") +
            GetSafeDecimal(row, "Buy_Other_Charges")

            ' Purchase-side charges are added to the buy value; for example, 80000 plus 150
            ' brokerage gives 80150.
            Dim totalCoA As Decimal = buyValue + purchaseExp
            SetNumberCell(dataRow, 12, totalCoA)

            Dim netSTCG As Decimal = GetNetGain(row)
            ' A negative net figure, that is a loss, is shown in red.
            SetNumberCell(dataRow, 13, netSTCG, netSTCG < 0)

            totalNetSTCG += netSTCG
            totalSaleVal += saleValue
            totalCostVal += totalCoA

            slNo += 1
            rowNum += 1
        Next

        ' Totals cover sale value, total cost and net gain only. The label sits in the Sale Date
        ' column.
        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(4).SetCellValue("Total")
        rowTotal.GetCell(4).CellStyle = boldStyle
        SetNumberCell(rowTotal, 7, totalSaleVal, False, True)
        SetNumberCell(rowTotal, 12, totalCostVal, False, True)
        SetNumberCell(rowTotal, 13, totalNetSTCG, totalNetSTCG < 0, True)

        rowNum += 2
    End Sub

    ''' <summary>
    ''' Long-term counterpart of CreateSTCGSection with 18 columns, adding indexed cost, buy date,
    ''' gross gain, exemption and net gain. As there, the net column comes from GetNetGain, and
    ''' rowNum ends past a trailing blank row.
    ''' </summary>
    Private Sub CreateLTCGSection(ByVal sheet As ISheet, ByRef rowNum As Integer,
                              ByVal ltcgRows As List(Of DataRow))
        AddHeaderRow(sheet, rowNum, "2.2 Long Term Capital Gains - Securities 112A")
        rowNum += 1

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        Dim headers() As String = {
        "Sl.No", "Security Class", "Scrip Name", "ISIN", "Sale Date",
        "Quantity", "Sale Rate", "Sale Consideration",
        "Cost of Acquisition", "FMV / FMV 31.01.2018",
        "Indexed Cost of Acquisition",
        "Selling Expenses", "Net Sale Consideration",
        "Total Cost of Acquisition", "Buy Date",
        "Gross LTCG", "Exemptions", "Net LTCG"
    }
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim totalNetLTCG As Decimal = 0
        Dim totalSaleVal As Decimal = 0
        Dim totalCostVal As Decimal = 0

        For Each row As DataRow In ltcgRows
            Dim dataRow As IRow = sheet.CreateRow(rowNum)

            dataRow.CreateCell(0).SetCellValue(slNo.ToString())
            dataRow.CreateCell(1).SetCellValue(
            GetSafeString(row, "Asset_Category", GetSafeString(row, "Scrip_Type", "")))
            dataRow.CreateCell(2).SetCellValue(GetSafeString(row, "Scrip_Name", ""))
            dataRow.CreateCell(3).SetCellValue(GetSafeString(row, "ISIN", ""))
            dataRow.CreateCell(4).SetCellValue(GetSafeString(row, "Sale_Date", ""))

            Dim qty As Decimal = GetSafeDecimal(row, "Quantity")
            If qty > 0 Then
                SetNumberCell(dataRow, 5, qty)
            End If

            Dim saleRate As Decimal = GetSafeDecimal(row, "Sale_Rate")
            If saleRate > 0 Then
                SetNumberCell(dataRow, 6, saleRate)
            End If

            Dim saleValue As Decimal = GetSafeDecimal(row, "Sale_Value")
            SetNumberCell(dataRow, 7, saleValue)

            Dim buyValue As Decimal = GetSafeDecimal(row, "Buy_Value")
            SetNumberCell(dataRow, 8, buyValue)

            Dim fmv As Decimal = GetSafeDecimal(row, "FMV_31Jan2018")
            If fmv > 0 Then
                SetNumberCell(dataRow, 9, fmv)
            End If

            Dim indexedCost As Decimal = GetSafeDecimal(row, "Indexed_Cost")
            If indexedCost > 0 Then
                SetNumberCell(dataRow, 10, indexedCost)
            End If

            Dim sellingExp As Decimal =
            GetSafeDecimal(row, "Sale_Brokerage") +
            GetSafeDecimal(row, "Sale_STT") +
            GetSafeDecimal(row, "Sale_Other_Charges")

            If sellingExp > 0 Then
                SetNumberCell(dataRow, 11, sellingExp)
            End If

            Dim netSaleConsid As Decimal = saleValue - sellingExp
            SetNumberCell(dataRow, 12, netSaleConsid)

            Dim purchaseExp As Decimal =
            GetSafeDecimal(row, "Buy_Brokerage") +
            GetSafeDecimal(row, "Buy_STT") +
            GetSafeDecimal(row, "Buy_Other_Charges")

            Dim totalCoA As Decimal = buyValue + purchaseExp
            SetNumberCell(dataRow, 13, totalCoA)

            dataRow.CreateCell(14).SetCellValue(GetSafeString(row, "Buy_Date", ""))

            ' Gross LTCG is the stored gain minus the stored loss; for example, gain 0 and loss
            ' 3000 give -3000, shown in red.
            Dim grossLTCG As Decimal = GetSafeDecimal(row, "Gross_Gain") - GetSafeDecimal(row, "Gross_Loss")
            SetNumberCell(dataRow, 15, grossLTCG, grossLTCG < 0)

            Dim exemption As Decimal = GetSafeDecimal(row, "Exemption_Amount")
            If exemption > 0 Then
                SetNumberCell(dataRow, 16, exemption)
            End If

            Dim netLTCG As Decimal = GetNetGain(row)
            SetNumberCell(dataRow, 17, netLTCG, netLTCG < 0)

            totalNetLTCG += netLTCG
            totalSaleVal += saleValue
            totalCostVal += totalCoA

            slNo += 1
            rowNum += 1
        Next

        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(4).SetCellValue("Total")
        rowTotal.GetCell(4).CellStyle = boldStyle
        ' Totals cover sale value, total cost and net LTCG only.
        SetNumberCell(rowTotal, 7, totalSaleVal, False, True)
        SetNumberCell(rowTotal, 13, totalCostVal, False, True)
        SetNumberCell(rowTotal, 17, totalNetLTCG, totalNetLTCG < 0, True)

        rowNum += 2
    End Sub

#End Region

#Region " Other Sources - Interest / Dividend / Other "

    ''' <summary>
    ''' Writes one interest table under the given title with serial number, bank and TAN, gross
    ''' interest, expenditure and net amount. The total row sums Net_Amount only.
    ''' </summary>
    Private Sub CreateInterestSection(ByVal sheet As ISheet, ByRef rowNum As Integer,
                                  ByVal interestRows As List(Of DataRow),
                                  ByVal sectionTitle As String)
        AddHeaderRow(sheet, rowNum, sectionTitle)
        rowNum += 1

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        Dim headers() As String = {
        "Sl.No", "Particulars", "Interest Amount", "Expenditure",
        "Amount not Deductible u/s 58", "Profit Chargeable to Tax u/s 59",
        "Net Amount"
    }
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim total As Decimal = 0

        For Each row As DataRow In interestRows
            Dim dataRow As IRow = sheet.CreateRow(rowNum)

            dataRow.CreateCell(0).SetCellValue(slNo.ToString())

            ' The TAN is appended in brackets when present, for example "X (T)".
            Dim bankName As String = GetSafeString(row, "Bank_Name", "")
            If Not String.IsNullOrEmpty(GetSafeString(row, "Source_TAN", "")) Then
                bankName &= $" ({GetSafeString(row, "Source_TAN", "")})"
            End If
            dataRow.CreateCell(1).SetCellValue(bankName)

            Dim interestAmt As Decimal = GetSafeDecimal(row, "Gross_Amount")
            SetNumberCell(dataRow, 2, interestAmt)

            Dim expenditure As Decimal = GetSafeDecimal(row, "Expenses")
            If expenditure > 0 Then
                SetNumberCell(dataRow, 3, expenditure)
            End If

            ' The two section 58 and 59 columns are always written as empty cells.
            dataRow.CreateCell(4).SetCellValue("")

            dataRow.CreateCell(5).SetCellValue("")

            Dim netAmt As Decimal = GetSafeDecimal(row, "Net_Amount")
            SetNumberCell(dataRow, 6, netAmt)
            total += netAmt

            slNo += 1
            rowNum += 1
        Next

        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(1).SetCellValue("Total")
        rowTotal.GetCell(1).CellStyle = boldStyle
        SetNumberCell(rowTotal, 6, total, False, True)

        rowNum += 2
    End Sub

    ''' <summary>
    ''' Dividend table in the same layout as the interest table plus a date column, so its amounts
    ''' sit one column further right. Only Net_Amount is totalled, and the two section 58 and 59
    ''' columns are always empty.
    ''' </summary>
    Private Sub CreateDividendSection(ByVal sheet As ISheet, ByRef rowNum As Integer,
                                    ByVal dividendRows As List(Of DataRow))
        AddHeaderRow(sheet, rowNum, "3.3 Dividend from Domestic Companies")
        rowNum += 1

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        Dim headers() As String = {
        "Sl.No", "Particulars", "Date", "Dividend Amount",
        "Expenditure", "Amount not Deductible u/s 58",
        "Profit Chargeable to Tax u/s 59", "Net Amount"
    }
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim total As Decimal = 0

        For Each row As DataRow In dividendRows
            Dim dataRow As IRow = sheet.CreateRow(rowNum)

            dataRow.CreateCell(0).SetCellValue(slNo.ToString())

            Dim companyName As String = GetSafeString(row, "Company_Name", "")
            If Not String.IsNullOrEmpty(GetSafeString(row, "Company_PAN", "")) Then
                companyName &= $" ({GetSafeString(row, "Company_PAN", "")})"
            End If
            dataRow.CreateCell(1).SetCellValue(companyName)

            dataRow.CreateCell(2).SetCellValue(GetSafeString(row, "Dividend_Date", ""))

            Dim divAmt As Decimal = GetSafeDecimal(row, "Gross_Amount")
            SetNumberCell(dataRow, 3, divAmt)

            Dim expenditure As Decimal = GetSafeDecimal(row, "Expenses")
            If expenditure > 0 Then
                SetNumberCell(dataRow, 4, expenditure)
            End If

            dataRow.CreateCell(5).SetCellValue("")
            dataRow.CreateCell(6).SetCellValue("")

            Dim netAmt As Decimal = GetSafeDecimal(row, "Net_Amount")
            SetNumberCell(dataRow, 7, netAmt)
            total += netAmt

            slNo += 1
            rowNum += 1
        Next

        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(1).SetCellValue("Total")
        rowTotal.GetCell(1).CellStyle = boldStyle
        SetNumberCell(rowTotal, 7, total, False, True)

        rowNum += 2
    End Sub

    ''' <summary>
    ''' Catch-all other-sources table. The deduction column shows Exemption_Amount when positive,
    ''' and only Net_Amount is totalled.
    ''' </summary>
    Private Sub CreateOtherIncomeSection(ByVal sheet As ISheet, ByRef rowNum As Integer,
                                       ByVal otherRows As List(Of DataRow))
        AddHeaderRow(sheet, rowNum, "3.4 Any other (OS) incomes")
        rowNum += 1

        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        Dim headers() As String = {
        "Sl.No.", "Nature of Inc.", "Particulars", "Amount",
        "Exemption Section", "Deduction", "Net Amount"
    }
        For i As Integer = 0 To headers.Length - 1
            rowHdr.CreateCell(i).SetCellValue(headers(i))
            rowHdr.GetCell(i).CellStyle = headerStyle
        Next
        rowNum += 1

        Dim slNo As Integer = 1
        Dim total As Decimal = 0

        For Each row As DataRow In otherRows
            Dim dataRow As IRow = sheet.CreateRow(rowNum)

            dataRow.CreateCell(0).SetCellValue(slNo.ToString())
            ' The raw Income_Category is shown here, not the upper-cased form used to sort rows
            ' into sections.
            dataRow.CreateCell(1).SetCellValue(GetSafeString(row, "Income_Category", ""))
            dataRow.CreateCell(2).SetCellValue(GetSafeString(row, "Source_Name", ""))

            Dim amt As Decimal = GetSafeDecimal(row, "Gross_Amount")
            SetNumberCell(dataRow, 3, amt)

            dataRow.CreateCell(4).SetCellValue(GetSafeString(row, "Exemption_Section", ""))

            Dim deduction As Decimal = GetSafeDecimal(row, "Exemption_Amount")
            If deduction > 0 Then
                SetNumberCell(dataRow, 5, deduction)
            End If

            Dim netAmt As Decimal = GetSafeDecimal(row, "Net_Amount")
            SetNumberCell(dataRow, 6, netAmt)
            total += netAmt

            slNo += 1
            rowNum += 1
        Next

        Dim rowTotal As IRow = sheet.CreateRow(rowNum)
        rowTotal.CreateCell(2).SetCellValue("Total")
        rowTotal.GetCell(2).CellStyle = boldStyle
        SetNumberCell(rowTotal, 6, total, False, True)

        rowNum += 2
    End Sub

#End Region

#Region " Helper Functions "

    ''' <summary>
    ''' Returns the rows of annexures whose Annexure_Type equals the given type, using a
    ''' DataTable.Select filter. Single quotes are doubled so a type such as "A'B" stays a valid
    ''' expression, and a Nothing type becomes an empty string. A Nothing table gives an empty
    ''' array.
    ''' </summary>
    Private Function GetAnnexureRows(ByVal annexures As DataTable,
                                     ByVal annexureType As String) As DataRow()
        If annexures Is Nothing Then Return {}
        Return annexures.Select($"Annexure_Type = '{If(annexureType, "").Replace("'", "''")}'")
    End Function

    ''' <summary>
    ''' Returns the field as text, or defaultValue when the column is absent or the value is DBNull.
    ''' Every exception, including one from a Nothing row, is swallowed and also yields
    ''' defaultValue, so this never throws.
    ''' </summary>
    Private Function GetSafeString(ByVal row As DataRow, ByVal fieldName As String,
                                    Optional ByVal defaultValue As String = "") As String
        Try
            If row.Table.Columns.Contains(fieldName) AndAlso
                                        Not IsDBNull(row(fieldName)) Then
                Return row(fieldName).ToString()
            End If
        Catch
        End Try
        Return defaultValue
    End Function

    ''' <summary>
    ''' Numeric counterpart of GetSafeString. A missing column, DBNull, or a value CDec cannot
    ''' convert such as "abc" all give 0, so callers cannot tell a real zero from absent data.
    ''' </summary>
    Private Function GetSafeDecimal(ByVal row As DataRow,
                                     ByVal fieldName As String) As Decimal
        Try
            If row.Table.Columns.Contains(fieldName) AndAlso
                                        Not IsDBNull(row(fieldName)) Then
                Return CDec(row(fieldName))
            End If
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Combines the stored gain and loss into one signed figure. A positive Net_Taxable_Gain wins;
    ''' otherwise a positive Net_Loss is returned negated; otherwise the result is 0. For example,
    ''' gain 0 and loss 2500 give -2500, while gain 1000 and loss 500 give 1000.
    ''' </summary>
    Private Function GetNetGain(ByVal row As DataRow) As Decimal
        Dim netTaxable As Decimal = GetSafeDecimal(row, "Net_Taxable_Gain")
        Dim netLoss As Decimal = GetSafeDecimal(row, "Net_Loss")

        If (netTaxable > 0) Then
            Return netTaxable
        ElseIf (netLoss > 0) Then
            Return -netLoss
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Writes a numeric cell and picks one of four styles from the two flags: plain, red, bold or
    ''' bold red. The plain and red styles are shared; the bold ones are created fresh on each call.
    ''' </summary>
    Private Sub SetNumberCell(ByVal row As IRow, ByVal colIndex As Integer,
                               ByVal value As Decimal,
                               Optional ByVal isNegative As Boolean = False,
                               Optional ByVal isBold As Boolean = False)

        Dim cell = row.CreateCell(colIndex)
        ' Cells hold doubles, so the Decimal is converted; amounts with more significant digits
        ' than a double carries are rounded to the nearest double.
        cell.SetCellValue(Convert.ToDouble(value))

        If (isBold) Then
            If (isNegative) Then
                cell.CellStyle = GetRedBoldNumberStyle()
            Else
                cell.CellStyle = GetBoldNumberStyle()
            End If
        Else
            If (isNegative) Then
                cell.CellStyle = redNumberStyle
            Else
                cell.CellStyle = numberStyle
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clones the shared number style and swaps in the bold font, adding a new style to the
    ''' workbook on every call.
    ''' </summary>
    Private Function GetBoldNumberStyle() As ICellStyle
        Dim boldStyle = workbook.CreateCellStyle()
        boldStyle.CloneStyleFrom(numberStyle)
        boldStyle.SetFont(boldFont)
        Return boldStyle
    End Function

    ''' <summary>
    ''' Like GetBoldNumberStyle, but it also creates a new bold red font on every call.
    ''' </summary>
    Private Function GetRedBoldNumberStyle() As ICellStyle
        Dim redBoldStyle = workbook.CreateCellStyle()
        redBoldStyle.CloneStyleFrom(numberStyle)

        Dim boldRedFont = workbook.CreateFont()
        boldRedFont.IsBold = True
        boldRedFont.Color = IndexedColors.Red.Index

        redBoldStyle.SetFont(boldRedFont)
        Return redBoldStyle
    End Function

#End Region
#Region " Tax Trial Balance Sheet (grouped by IT Head / Schedule) "

    ''' <summary>
    ''' Tax trial balance sheet. Accounts are grouped by IT head in the order the rows arrive, each
    ''' balance is split into debit or credit, a sub-total follows each head, and a grand total
    ''' comes at the end. A new group starts whenever the head differs from the previous row's head.
    ''' The rows therefore need to arrive sorted by IT head, or the same head appears in several
    ''' groups with separate sub-totals.
    ''' </summary>
    Private Sub CreateTaxTrialSheet(ByVal wb As IWorkbook,
                                ByVal dtTrial As DataTable,
                                ByVal headerRow As DataRow,
                                ByVal asOnDate As DateTime)
        Dim sheet As ISheet = wb.CreateSheet("Tax Trial Balance")
        Dim rowNum As Integer = 0

        AddHeaderRow(sheet, rowNum, "TAX TRIAL BALANCE — BOOKS OF ACCOUNTS")
        rowNum += 1

        ' The date prints with the current culture's month abbreviation, for example 31-Mar-2024.
        AddLabelValue(sheet, rowNum,
                  "As at: " & asOnDate.ToString("dd-MMM-yyyy"),
                  "Assessment Year: " & GetSafeString(headerRow, "Asst_Year"))
        rowNum += 2

        ' With no rows, only the headings and a guidance line are written, and no totals appear.
        If dtTrial Is Nothing OrElse dtTrial.Rows.Count = 0 Then
            sheet.CreateRow(rowNum).CreateCell(0).SetCellValue(
            "No classified accounts found. Assign IT Head to Groups / Accounts first.")
            Exit Sub
        End If

        Dim headers() As String = {
        "IT Head", "Schedule", "Group", "Account Name",
        "Dr Balance", "Cr Balance",
        "Disallowed", "U/S", "Exempt"
    }
        Dim rowHdr As IRow = sheet.CreateRow(rowNum)
        For i As Integer = 0 To headers.Length - 1
            Dim c As ICell = rowHdr.CreateCell(i)
            c.SetCellValue(headers(i))
            c.CellStyle = headerStyle
        Next
        rowNum += 1

        ' The lookup ignores case, so "sal" and "SAL" both get the salary label; unknown heads
        ' print as they are.
        Dim itHeadLabels As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"SAL", "Income from Salary"},
        {"HP", "Income from House Property"},
        {"BP", "Business / Profession"},
        {"CG", "Capital Gains"},
        {"OS", "Other Sources"},
        {"AGRI", "Agricultural Income"},
        {"TDS", "TDS / Prepaid Taxes"}
    }

        Dim currentHead As String = Nothing
        Dim subDrTotal As Decimal = 0
        Dim subCrTotal As Decimal = 0
        Dim grandDrTotal As Decimal = 0
        Dim grandCrTotal As Decimal = 0

        For Each dr As DataRow In dtTrial.Rows

            ' Values are trimmed, so a head with trailing spaces does not start a separate group.
            Dim itHead As String = GetSafeString(dr, "IT_Head", "").Trim()
            Dim schedule As String = GetSafeString(dr, "IT_Schedule", "").Trim()
            Dim groupHead As String = GetSafeString(dr, "GroupHead", "").Trim()
            Dim acName As String = GetSafeString(dr, "Ac_Name", "").Trim()
            Dim bal As Decimal = GetSafeDecimal(dr, "Bal")

            ' Parse disallowance columns for display only
            Dim isDisallow As Boolean =
            GetSafeString(dr, "Is_Disallow", "") = "1" OrElse
            GetSafeString(dr, "Is_Disallow", "").ToLower() = "true"
            Dim sectionCode As String = GetSafeString(dr, "Disallow_Section", "").Trim()
            ' As with the disallow flag, a value counts as set only when its text is "1" or "true"
            ' in any case. A Boolean column (text "True") or a 1/0 column both work, while other
            ' markers such as "Y" do not.
            Dim isExempt As Boolean =
            GetSafeString(dr, "Is_Exempt", "") = "1" OrElse
            GetSafeString(dr, "Is_Exempt", "").ToLower() = "true"

            ' Net balance split: positive = debit, negative = credit
            Dim drAmt As Decimal = If(bal > 0, bal, 0)
            ' For example, a balance of -2500 gives Cr 2500 and Dr 0. A zero balance fills neither
            ' amount cell but still gets a row.
            Dim crAmt As Decimal = If(bal < 0, Math.Abs(bal), 0)

            ' Group-break: print sub-total & new IT-Head title
            If currentHead Is Nothing OrElse itHead <> currentHead Then
                ' The first row only opens a group. For each later change of head, the previous
                ' head's sub-total is written after one blank row, and another blank row precedes
                ' the new head's title.
                If currentHead IsNot Nothing Then
                    rowNum += 1
                    Dim rowSubT As IRow = sheet.CreateRow(rowNum)
                    Dim subLbl As ICell = rowSubT.CreateCell(3)
                    subLbl.SetCellValue("Sub-total: " & currentHead)
                    subLbl.CellStyle = boldStyle
                    SetNumberCell(rowSubT, 4, subDrTotal, False, True)
                    SetNumberCell(rowSubT, 5, subCrTotal, False, True)
                    rowNum += 2
                End If

                subDrTotal = 0
                subCrTotal = 0
                currentHead = itHead

                ' Known heads print as, for example, "SAL — Income from Salary"; other codes print
                ' raw, and an empty head prints as an empty title.
                Dim displayHead As String = itHead
                If itHeadLabels.ContainsKey(itHead) Then displayHead = itHead & " — " & itHeadLabels(itHead)

                Dim headCell As ICell = sheet.CreateRow(rowNum).CreateCell(0)
                headCell.SetCellValue(displayHead)
                headCell.CellStyle = boldStyle
                rowNum += 1
            End If

            Dim rowData As IRow = sheet.CreateRow(rowNum)
            rowData.CreateCell(0).SetCellValue(itHead)
            rowData.CreateCell(1).SetCellValue(schedule)
            rowData.CreateCell(2).SetCellValue(groupHead)
            rowData.CreateCell(3).SetCellValue(acName)

            If drAmt > 0 Then SetNumberCell(rowData, 4, drAmt, False)
            If crAmt > 0 Then SetNumberCell(rowData, 5, crAmt, False)

            ' The section code is shown only for disallowed rows, even if the column holds a value
            ' otherwise.
            rowData.CreateCell(6).SetCellValue(If(isDisallow, "Yes", ""))
            rowData.CreateCell(7).SetCellValue(If(isDisallow, sectionCode, ""))
            rowData.CreateCell(8).SetCellValue(If(isExempt, "Yes", ""))

            ' Accumulate totals
            subDrTotal += drAmt
            subCrTotal += crAmt
            grandDrTotal += drAmt
            grandCrTotal += crAmt

            rowNum += 1
        Next

        ' Final sub-total for the last group
        If currentHead IsNot Nothing Then
            rowNum += 1
            Dim rowSubFinal As IRow = sheet.CreateRow(rowNum)
            Dim lbl As ICell = rowSubFinal.CreateCell(3)
            lbl.SetCellValue("Sub-total: " & currentHead)
            lbl.CellStyle = boldStyle
            SetNumberCell(rowSubFinal, 4, subDrTotal, False, True)
            SetNumberCell(rowSubFinal, 5, subCrTotal, False, True)
            rowNum += 2
        End If

        ' Grand total row
        Dim rowGrand As IRow = sheet.CreateRow(rowNum)
        Dim lblGrand As ICell = rowGrand.CreateCell(3)
        lblGrand.SetCellValue("GRAND TOTAL")
        lblGrand.CellStyle = boldStyle
        ' The grand totals cover every row across all heads, not just the sub-total rows.
        SetNumberCell(rowGrand, 4, grandDrTotal, False, True)
        SetNumberCell(rowGrand, 5, grandCrTotal, False, True)

        ' Autosizes the nine columns of the trial table.
        For i As Integer = 0 To 8
            sheet.AutoSizeColumn(i)
        Next
    End Sub

#End Region

End Class
