Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

''' <summary>
''' Holds no state between calls; every member is Shared. Records flow from text extraction through
''' per-part regex parsing and INV removal to deduplication.
''' </summary>
Public Class AISPDFParser

    ''' <summary>
    ''' Parse AIS PDF file and extract all transactions
    ''' </summary>
    ''' <param name="pdfPath">Path to AIS PDF file</param>
    ''' <param name="password">PDF password (for encrypted files)</param>
    ''' <returns>List of AISImportDetail records</returns>
    Public Shared Function ParseAISPDF(pdfPath As String, password As String) As List(Of AISImportDetail)
        ' Each part is read independently from the same cleaned text. A failure inside one part
        ' yields fewer records from it, not an exception.
        Dim allDetails As New List(Of AISImportDetail)

        Try
            ' Extract text from PDF
            Dim fullText As String = ExtractTextFromPDF(pdfPath, password)

            ' Only a document with no text on any page fails here, since pages that failed to read
            ' have already been skipped.
            If String.IsNullOrWhiteSpace(fullText) Then
                Throw New Exception("Could not extract text from PDF")
            End If

            ' Clean page breaks to avoid interference with regex matching
            fullText = CleanPageBreaks(fullText)

            ' Save full text for debugging
            SaveDebugFile(fullText, "AIS_PDF_Full_Text.txt")

            ' Parse Part B1 (TDS Details)
            Dim tdsDetails = ParsePartB1_TDS(fullText)
            allDetails.AddRange(tdsDetails)

            ' Parse Part B2 (SFT Details)
            Dim sftDetails = ParsePartB2_SFT(fullText)
            allDetails.AddRange(sftDetails)

            ' Parse Part B7 (Other Information)
            Dim otherDetails = ParsePartB7_OtherInfo(fullText)
            ' After all three parts are added, INV records are dropped before deduplication so
            ' they cannot become the kept record of a duplicate group.
            allDetails.AddRange(otherDetails)

            ' Remove invalid records (INV with wrong PAN)
            allDetails = allDetails.Where(Function(d) d.IT_Head <> "INV").ToList()

            ' Deduplicate - remove redundant entries
            allDetails = DeduplicateDetails(allDetails)

            ' Print validation report
            PrintValidationReport(allDetails)

        Catch ex As Exception
            Throw
        Finally
            ' The debug files hold the decrypted statement's text, so they are removed once parsing
            ' ends and none of it stays in the temp folder.
            For Each debugFile As String In {"AIS_PDF_Full_Text.txt", "Part_B2_Section.txt", "CG_Section_Only.txt"}
                Try
                    File.Delete(Path.Combine(Path.GetTempPath(), debugFile))
                Catch ex As Exception
                End Try
            Next
        End Try

        Return allDetails
    End Function

    ''' <summary>
    ''' Extract text from PDF using PdfPig
    ''' </summary>
    ''' <param name="pdfPath">Path to PDF file</param>
    ''' <param name="password">PDF password (for encrypted files)</param>
    Private Shared Function ExtractTextFromPDF(pdfPath As String, Optional password As String = Nothing) As String
        Dim sb As New StringBuilder()

        Try
            If Not File.Exists(pdfPath) Then
                Throw New Exception($"PDF file not found: {pdfPath}")
            End If

            ' Open PDF with password if provided
            Using document As PdfDocument = If(Not String.IsNullOrEmpty(password),
                                           PdfDocument.Open(pdfPath, New ParsingOptions With {.Password = password}),
                                           PdfDocument.Open(pdfPath))
                ' Open failures are not caught per page; they leave through the outer Catch, which
                ' rethrows.
                Dim pageCount As Integer = document.NumberOfPages

                For pageNum As Integer = 1 To pageCount
                    ' A page that throws is skipped without trace, so the returned text can be
                    ' missing pages.
                    Try
                        Dim page = document.GetPage(pageNum)

                        ' Extract words with positioning
                        Dim words = page.GetWords()

                        ' Build line-by-line text preserving layout
                        Dim pageText As New StringBuilder()
                        Dim lastY As Double = Double.NaN

                        For Each word In words
                            ' Check if this is a new line (Y position changed significantly)
                            If Double.IsNaN(lastY) OrElse Math.Abs(CDbl(word.BoundingBox.Bottom) - lastY) > 2 Then
                                pageText.AppendLine()
                                lastY = CDbl(word.BoundingBox.Bottom)
                            End If

                            pageText.Append(word.Text)
                            pageText.Append(" ")
                        Next

                        Dim pageTextStr As String = pageText.ToString().Trim()

                        ' Blank pages get neither text nor a marker. The marker text must match
                        ' the pattern CleanPageBreaks removes.
                        If Not String.IsNullOrWhiteSpace(pageTextStr) Then
                            sb.AppendLine(pageTextStr)
                            sb.AppendLine($"---PAGE {pageNum} BREAK---")
                        End If
                    Catch ex As Exception
                        ' Continue processing other pages
                    End Try
                Next
            End Using

        Catch ex As Exception
            Throw
        End Try

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Clean page breaks from extracted text
    ''' </summary>
    Private Shared Function CleanPageBreaks(text As String) As String
        ' Page markers and footers are removed so that rows split across a page boundary read as
        ' continuous text for the section regexes. Runs of three or more line breaks shrink to one
        ' blank line.
        If String.IsNullOrEmpty(text) Then Return text

        ' Remove page break markers
        text = Regex.Replace(text, "---PAGE\s+\d+\s+BREAK---", "", RegexOptions.IgnoreCase)

        ' Remove page footers
        ' Example: ", 04:20:56 Page 3 of 7" or similar
        text = Regex.Replace(text, ",\s*\d{2}:\d{2}:\d{2}\s+Page\s+\d+\s+of\s+\d+", "", RegexOptions.IgnoreCase)
        ' Remove excessive whitespace (but preserve paragraph breaks)
        text = Regex.Replace(text, "\r?\n\r?\n\r?\n+", vbCrLf & vbCrLf, RegexOptions.Multiline)

        Return text
    End Function

    ''' <summary>
    ''' Parse Part B1 - TDS Details (multiple quarter-wise entries)
    ''' </summary>
    Private Shared Function ParsePartB1_TDS(text As String) As List(Of AISImportDetail)
        Dim details As New List(Of AISImportDetail)

        Try
            ' Find Part B1 section: "Part B1 - Details of information derived from TDS"
            Dim startIdx As Integer = text.IndexOf("Part B1", StringComparison.OrdinalIgnoreCase)
            ' Part B1 is found by exact text only, ignoring case. A "PartB1" spelling yields no
            ' TDS records.
            If startIdx < 0 Then Return details

            ' The Part B2 search starts at Part B1, so any endIdx found is not before startIdx.
            ' When Part B2 is absent the rest of the text is used, and only lines with a TDS- code
            ' can match the header pattern.
            Dim endIdx As Integer = text.IndexOf("Part B2", startIdx, StringComparison.OrdinalIgnoreCase)
            Dim sectionText As String = If(endIdx > 0,
                                          text.Substring(startIdx, endIdx - startIdx),
                                          text.Substring(startIdx))

            ' Pattern to match TDS details header line
            ' Format: SrNo InfoCode Description (Section) DeductorName (TAN) Count Amount
            Dim headerPattern As String = "(\d+)\s+TDS-(\d+[A-Z]*)\s+([^(]+?)\s+\(Section\s+(\d+[A-Z]*)\)\s+([^(]+?)\s+\(([A-Z0-9]+)\)\s+(\d+)\s+([\d,]+)"

            Dim headerMatches = Regex.Matches(sectionText, headerPattern, RegexOptions.IgnoreCase)

            For Each headerMatch As Match In headerMatches
                Try
                    Dim srNo = headerMatch.Groups(1).Value
                    ' sectionCode is the code after "TDS-". DetermineITHead and DetermineSchedule
                    ' key on it, not on the "(Section ...)" value in actualSection.
                    Dim sectionCode = headerMatch.Groups(2).Value.Trim()
                    Dim description = headerMatch.Groups(3).Value.Trim()
                    Dim actualSection = headerMatch.Groups(4).Value.Trim()
                    Dim deductorName = headerMatch.Groups(5).Value.Trim()
                    Dim tanPan = headerMatch.Groups(6).Value.Trim()
                    Dim count = ParseInt(headerMatch.Groups(7).Value)
                    Dim totalAmount = ParseAmount(headerMatch.Groups(8).Value)

                    ' Determine IT_Head and Schedule based on section code
                    Dim itHead = DetermineITHead(sectionCode, description)
                    Dim schedule = DetermineSchedule(sectionCode, description)

                    ' Now parse the quarter-wise entries that follow this header
                    Dim quarterEntries = ParseTDSQuarters(sectionText, headerMatch, itHead, schedule,
                                                         sectionCode, deductorName, tanPan)
                    ' Quarter rows take the place of the header total. The summary record is added
                    ' only when no quarter row survived and the header total is positive, with the
                    ' header count kept in Remarks.
                    If quarterEntries.Count > 0 Then
                        details.AddRange(quarterEntries)
                    ElseIf totalAmount > 0 Then
                        ' No individual entries found, add a summary entry for this header group
                        details.Add(New AISImportDetail() With {
                            .IT_Head = itHead,
                            .IT_Schedule = schedule,
                            .Source_Type = "TDS",
                            .Source_Name = deductorName,
                            .Source_TAN = If(Regex.IsMatch(tanPan, "^[A-Z]{4}\d{5}[A-Z]$"), tanPan, ""),
                            .Source_PAN = If(Regex.IsMatch(tanPan, "^[A-Z]{5}\d{4}[A-Z]$"), tanPan, ""),
                            .Deductor_Name = deductorName,
                            .Deductor_TAN = If(Regex.IsMatch(tanPan, "^[A-Z]{4}\d{5}[A-Z]$"), tanPan, ""),
                            .Amount = totalAmount,
                            .Gross_Amount = totalAmount,
                            .Section_Code = sectionCode,
                            .Remarks = count & " entries",
                            .AIS_Part = "B1",
                            .Status = "Active"
                        })
                    End If

                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception
            ' Error parsing Part B1
        End Try

        Return details
    End Function


    ''' <summary>
    ''' Parse individual TDS quarter-wise entries
    ''' Format: No. Qx(Description) Date TotalAmount TDS Active
    ''' </summary>
    Private Shared Function ParseTDSQuarters(text As String, headerMatch As Match,
                                            itHead As String, schedule As String,
                                            section As String, sourceName As String,
                                            tanPan As String) As List(Of AISImportDetail)
        ' headerMatch must come from a match against this same text, because its Index and Length
        ' set where the search window starts.
        Dim details As New List(Of AISImportDetail)

        Try
            ' Get up to 3000 characters of text after the header match
            Dim startPos As Integer = headerMatch.Index + headerMatch.Length
            ' The window is at most 3000 characters from the end of the header and is cut at the
            ' next header, so quarter rows printed under a following header are left to it.
            Dim nextHeader As Match = headerMatch.NextMatch()
            Dim endPos As Integer = Math.Min(startPos + 3000, If(nextHeader.Success, nextHeader.Index, text.Length))

            Dim quarterText As String = text.Substring(startPos, endPos - startPos)

            ' Pattern to match quarter-wise detail rows
            ' Format: Sr Quarter Date TotalAmount Amount TDS Active
            Dim quarterPattern As String = "(\d+)\s+(Q[1-4])\(([^)]+)\)\s+([\d/]+)\s+([\d,]+)\s+([\d,]+)\s+([\d,]+)\s+Active"

            ' No space is allowed between the quarter and its parenthesis. Of the three numbers,
            ' the first is taken as the amount and the second as TDS.
            Dim quarterMatches = Regex.Matches(quarterText, quarterPattern)

            For Each qMatch As Match In quarterMatches
                Try
                    Dim quarter = qMatch.Groups(2).Value
                    Dim quarterMonths = qMatch.Groups(3).Value
                    Dim qualifier As String = quarter & " (" & quarterMonths & ")"
                    Dim dateStr = qMatch.Groups(4).Value.Trim()
                    ' Rows with a zero amount or a date failing IsValidDate are skipped. Passing
                    ' IsValidDate does not guarantee ParseDate succeeds, so Transaction_Date can
                    ' still be Nothing, for example with 31/02/2024.
                    Dim amount = ParseAmount(qMatch.Groups(5).Value)
                    Dim tds = ParseAmount(qMatch.Groups(6).Value)

                    ' Skip zero-amount entries
                    If amount <= 0 Then Continue For

                    ' Validate date
                    If Not IsValidDate(dateStr) Then Continue For

                    ' Calculate period dates based on quarter and date
                    Dim periodDates = GetQuarterDates(quarter, dateStr)

                    ' Create AIS import detail record
                    Dim detail As New AISImportDetail() With {
                        .IT_Head = itHead,
                        .IT_Schedule = schedule,
                        .Source_Type = "TDS",
                        .Source_Name = sourceName,
                        .Source_TAN = If(Regex.IsMatch(tanPan, "^[A-Z]{4}\d{5}[A-Z]$"), tanPan, ""),
                        .Source_PAN = If(Regex.IsMatch(tanPan, "^[A-Z]{5}\d{4}[A-Z]$"), tanPan, ""),
                        .Deductor_Name = sourceName,
                        .Deductor_TAN = If(Regex.IsMatch(tanPan, "^[A-Z]{4}\d{5}[A-Z]$"), tanPan, ""),
                        .Transaction_Date = ParseDate(dateStr),
                        .Date_Of_Deduction = ParseDate(dateStr),
                        .Amount = amount,
                        .Gross_Amount = amount,
                        .TDS_Deducted = tds,
                        .Section_Code = section,
                        .Period_From = periodDates.Item1,
                        .Period_To = periodDates.Item2,
                        .Remarks = qualifier,
                        .AIS_Part = "B1",
                        .Status = "Active"
                    }

                    ' tanPan is split by pattern: a PAN (five letters, four digits, a letter) fills
                    ' Source_PAN, a TAN (four letters, five digits, a letter) both TAN fields, and
                    ' anything else neither. The summary record in ParsePartB1_TDS uses the same rule.
                    details.Add(detail)

                Catch ex As Exception
                    ' Error parsing quarter entry
                End Try
            Next

        Catch ex As Exception
            ' Error parsing TDS quarters
        End Try

        Return details
    End Function

    ''' <summary>
    ''' Calculate period dates based on quarter and payment date
    ''' Returns the start and end of the quarter within the financial year of the payment date
    ''' </summary>
    ''' <param name="quarter">Quarter code (Q1, Q2, Q3, Q4)</param>
    ''' <param name="paymentDateStr">Payment date in dd/MM/yyyy format</param>
    ''' <returns>Tuple of (Period_From, Period_To) dates</returns>
    Private Shared Function GetQuarterDates(quarter As String, paymentDateStr As String) As Tuple(Of Date?, Date?)
        ' The financial year runs April to March. From April onward it starts in the payment's
        ' calendar year, otherwise in the year before. Example: Q3 with 15/01/2024 gives year 2023
        ' and 01/10/2023 to 31/12/2023; Q4 with 10/05/2024 gives year 2024 and 01/01/2025 to
        ' 31/03/2025.
        Try
            ' Parse the payment date to determine financial year
            Dim paymentDate As Date? = ParseDate(paymentDateStr)
            ' An unparseable date gives (Nothing, Nothing), and so does a quarter other than Q1 to
            ' Q4, through the final return.
            If Not paymentDate.HasValue Then
                Return Tuple.Create(CType(Nothing, Date?), CType(Nothing, Date?))
            End If

            ' Get year from payment date
            Dim year As Integer = If(paymentDate.Value.Month >= 4, paymentDate.Value.Year, paymentDate.Value.Year - 1)

            ' Calculate quarter period based on fiscal year (April to March)
            Select Case quarter.ToUpper()
                Case "Q1" ' April-June
                    Return Tuple.Create(New Date?(New Date(year, 4, 1)), New Date?(New Date(year, 6, 30)))
                Case "Q2" ' July-September
                    Return Tuple.Create(New Date?(New Date(year, 7, 1)), New Date?(New Date(year, 9, 30)))
                Case "Q3" ' October-December
                    Return Tuple.Create(New Date?(New Date(year, 10, 1)), New Date?(New Date(year, 12, 31)))
                Case "Q4" ' January-March
                    Return Tuple.Create(New Date?(New Date(year + 1, 1, 1)), New Date?(New Date(year + 1, 3, 31)))
            End Select
        Catch ex As Exception
            ' If parsing fails, return null dates
        End Try

        Return Tuple.Create(CType(Nothing, Date?), CType(Nothing, Date?))
    End Function

    ''' <summary>
    ''' Parse Part B2 - SFT Details (Interest, Dividend, Capital Gains, etc.)
    ''' </summary>
    Private Shared Function ParsePartB2_SFT(text As String) As List(Of AISImportDetail)
        Dim details As New List(Of AISImportDetail)

        Try
            ' Find Part B2 section using FindSectionStart() helper
            Dim startIdx As Integer = FindSectionStart(text, "Part B2")
            ' Unlike Part B1, the start is found through FindSectionStart, so spacing variants
            ' such as "PartB2" are accepted.
            If startIdx < 0 Then Return details

            ' Part B2 ends at whichever of Part B3 or Part B7 comes first after it; no other part
            ' heading ends it.
            Dim endIdxB3 As Integer = text.IndexOf("Part B3", startIdx, StringComparison.OrdinalIgnoreCase)
            Dim endIdxB7 As Integer = text.IndexOf("Part B7", startIdx, StringComparison.OrdinalIgnoreCase)

            ' Use the earliest end point found, or use rest of text
            Dim endIdx As Integer = -1
            ' endIdx stays -1 when neither heading is found, and the rest of the text is used.
            If endIdxB3 > 0 Then endIdx = endIdxB3
            If endIdxB7 > 0 Then
                If endIdx < 0 OrElse endIdxB7 < endIdx Then endIdx = endIdxB7
            End If

            Dim sectionText As String = If(endIdx > 0,
                                       text.Substring(startIdx, endIdx - startIdx),
                                       text.Substring(startIdx))

            ' Save for debugging
            SaveDebugFile(sectionText, "Part_B2_Section.txt")

            ' Try multiple regex patterns to match different table layouts
            ' Pattern 1: No. (sr) InfoCode (sfcCode) Description (SFTCategory) Source (PAN) Count TotalAmt
            ' Example: "1 SFT-004(AP) Savings Bank SAMPLE BANK LTD (ABCDE1234F) 5 4,547"
            Dim pattern1 As String = "(\d+)\s+(SFT-[^\s]+)\s+([^(]+?)\s+\(SFT[^)]+\)\s+([^\r\n(]+?)\s+\(([A-Z0-9.]+)\)\s+(\d+)\s+([\d,]+(?:\.\d{2})?)"

            ' Pattern 2: No. (sr) InfoCode (sfcCode) Description (SFTCategory) Source\nCount Amount\n(PAN)
            ' Example: "3 SFT-015(A) Interest from Others SAMPLE FINANCE LTD\n178 4,018.89\n(ABCDE1234F)"
            Dim pattern2 As String = "(\d+)\s+(SFT-[^\s]+)\s+([^(]+?)\s+\(SFT[^)]+\)\s+([^\r\n(]+?)\s+(\d+)\s+([\d,]+(?:\.\d{2})?)\s*[\r\n]+\s*\(([A-Z0-9.]+)\)"

            ' Both layouts are searched over the whole section, so a row may match one pattern,
            ' the other, or both. Overlaps are resolved by serial number below.
            Dim matches1 = Regex.Matches(sectionText, pattern1, RegexOptions.IgnoreCase)
            Dim matches2 = Regex.Matches(sectionText, pattern2, RegexOptions.IgnoreCase)

            ' Collect all matches with their positions, source information, and count
            Dim allMatches As New List(Of SFTMatchInfo)

            For Each sftMatch As Match In matches1
                allMatches.Add(New SFTMatchInfo With {
                    .Match = sftMatch,
                    .SrNo = sftMatch.Groups(1).Value,
                    .SftCode = sftMatch.Groups(2).Value.Trim(),
                    .Description = sftMatch.Groups(3).Value.Trim(),
                    .SourceName = sftMatch.Groups(4).Value.Trim(),
                    .SourcePAN = ExtractPAN(sftMatch.Groups(5).Value.Trim()),
                    .Count = ParseInt(sftMatch.Groups(6).Value),
                    .TotalAmt = ParseAmount(sftMatch.Groups(7).Value),
                    .MatchIndex = sftMatch.Index
                })
            Next

            For Each sftMatch As Match In matches2
                allMatches.Add(New SFTMatchInfo With {
                    .Match = sftMatch,
                    .SrNo = sftMatch.Groups(1).Value,
                    .SftCode = sftMatch.Groups(2).Value.Trim(),
                    .Description = sftMatch.Groups(3).Value.Trim(),
                    .SourceName = sftMatch.Groups(4).Value.Trim(),
                    .Count = ParseInt(sftMatch.Groups(5).Value),
                    .TotalAmt = ParseAmount(sftMatch.Groups(6).Value),
                    .SourcePAN = ExtractPAN(sftMatch.Groups(7).Value.Trim()),
                    .MatchIndex = sftMatch.Index
                })
            Next

            ' Sort by MatchIndex to get proper order
            allMatches = allMatches.OrderBy(Function(x) x.MatchIndex).ToList()

            ' Deduplicate: if same Sr.No appears twice, keep only the first occurrence
            allMatches = allMatches.GroupBy(Function(x) x.SrNo).Select(Function(g) g.First()).ToList()

            ' Parse Capital Gains securities section
            Dim cgDetails = ParseCapitalGainsSection(sectionText)
            ' Capital gains rows are found by their own section heading, independent of the header
            ' matches. They are added once per call, ahead of the per-header records.
            If cgDetails.Count > 0 Then
                details.AddRange(cgDetails)
            End If

            ' Process details in order
            Dim processedCount As Integer = 0
            ' allMatches is in text order with one entry per serial number, the earlier match
            ' winning. A row caught by both patterns is processed once, and two different rows
            ' sharing a serial number keep only the first.
            For Each matchInfo In allMatches
                Try
                    processedCount += 1

                    Dim headerMatch = matchInfo.Match
                    Dim sftCode = matchInfo.SftCode
                    Dim description = matchInfo.Description
                    Dim sourceName = matchInfo.SourceName.Replace(vbCrLf, " ").Replace(vbLf, " ")
                    Dim sourcePAN = matchInfo.SourcePAN
                    Dim count = matchInfo.Count
                    Dim totalAmt = matchInfo.TotalAmt

                    ' List to collect SFT details from various processors
                    Dim sftDetailsList As List(Of AISImportDetail) = Nothing

                    ' Skip SFT-005 entries
                    If sftCode.Contains("005") Then
                        ' Any code containing 005 is skipped, not only SFT-005.
                        Continue For
                    End If


                    ' Skip 17(Pur) - Purchase of Securities (not needed for import details)
                    If sftCode.Contains("17(Pur)") OrElse sftCode.Contains("17-Pur") Then
                        Continue For
                    End If

                    ' Skip 17-L_S-Rec or 17-LES entries
                    If sftCode.Contains("17-LES") OrElse sftCode.Contains("17-L") Then
                        Continue For
                    End If

                    ' Parse SFT-015 details
                    If sftCode.Contains("015") Then
                        ' Dividend entries
                        sftDetailsList = ParseSFTDetailsDividend(sectionText, headerMatch, sourceName, sourcePAN, count, totalAmt)

                    ElseIf sftCode.Contains("016") Then
                        ' IT_Schedule: "Interest - Savings Bank", "Interest - Term Deposit" etc.
                        Dim schedule = DetermineSFTSchedule(sftCode, description)

                        ' OS - Interest from Banks/Cooperative/Post Office
                        sftDetailsList = ParseSFTDetailsInterest(sectionText, headerMatch, schedule, sourceName, sourcePAN, count, totalAmt)

                    Else
                        ' Generic SFT entry (no detailed parsing available)
                        Dim simpleDetail As New AISImportDetail() With {
                            .IT_Head = "OS",
                            .IT_Schedule = description,
                            .Source_Type = sftCode,
                            .Source_Name = sourceName,
                            .Source_PAN = sourcePAN,
                            .Amount = totalAmt,
                            .Gross_Amount = totalAmt,
                            .Remarks = String.Format("{0} entries", count),
                            .AIS_Part = "B2",
                            .Status = "Active"
                        }
                        ' Codes other than 015 and 016 that survive the skips become one summary
                        ' record carrying the header total, with no row-level parsing.
                        sftDetailsList = New List(Of AISImportDetail) From {simpleDetail}
                    End If

                    ' Add all SFT details collected from processors
                    If sftDetailsList IsNot Nothing Then
                        details.AddRange(sftDetailsList)
                    End If

                Catch ex As Exception
                    ' Error parsing SFT entry
                End Try
            Next

        Catch ex As Exception
            ' Error parsing Part B2
        End Try

        Return details
    End Function

    ''' <summary>
    ''' Parse SFT-016 (Interest from Banks/Cooperative/Post Office) detailed entries
    ''' These appear in the detailed records with Account Number, Account Type, etc.
    ''' </summary>
    ''' <param name="text">Part B2 section text</param>
    ''' <param name="headerMatch">The regex match for the header line (e.g., SFT-004(AP) Savings Bank)</param>
    ''' <param name="schedule">Schedule name (e.g., Interest - Savings Bank)</param>
    ''' <param name="sourceName">Bank/Branch name</param>
    ''' <param name="sourcePAN">Source PAN code</param>
    ''' <param name="count">Number of entries in the category</param>
    ''' <param name="totalAmt">Total amount for the category</param>
    ''' <returns>List of AISImportDetail for SFT-016 entries</returns>
    Private Shared Function ParseSFTDetailsInterest(text As String, headerMatch As Match, schedule As String, sourceName As String, sourcePAN As String, count As Integer, totalAmt As Decimal) As List(Of AISImportDetail)
        Dim details As New List(Of AISImportDetail)

        Try
            ' Detailed entries run from the header up to the "SR. NO. INFORMATION CODE" marker
            Dim startPos As Integer = headerMatch.Index + headerMatch.Length

            ' Look for "SR. NO. INFORMATION CODE" marker
            Dim detailStartPattern As String = "SR\.\s*NO\.\s*INFORMATION\s*CODE"
            Dim detailMatch As Match = Regex.Match(text.Substring(startPos), detailStartPattern, RegexOptions.IgnoreCase)

            Dim detailLength As Integer
            ' Detail rows run from the end of the header to the next "SR. NO. INFORMATION CODE"
            ' heading. Without that heading at most 2000 characters are taken; when it is found
            ' the span has no cap.
            If detailMatch.Success Then
                detailLength = detailMatch.Index
            Else
                detailLength = Math.Min(2000, text.Length - startPos)
            End If

            Dim detailText As String = text.Substring(startPos, detailLength)

            ' Pattern: Sr.No. Date Account Number Account Type Amount Status
            ' Example: "1 31/03/2024 0123456789 Saving 573 Active"
            Dim detailPattern As String = "^\s*(\d+)\s+([\d/]+)\s+(\d{10,})\s+(Saving|Time Deposit|Recurring Deposit)\s+([\d,]+)\s+Active"

            ' Use Multiline option to handle ^ properly for each line
            Dim detailMatches As MatchCollection = Regex.Matches(detailText, detailPattern, RegexOptions.Multiline)
            ' Each row must begin a line, carry an account number of 10 or more digits, and name
            ' one of the three account types. Amounts allow digits and commas only.
            Dim parsedCount As Integer = 0

            ' At most count rows are taken, counting only rows that produced a record. A count of
            ' 0, for example from an unreadable header count, takes none and falls back to the
            ' summary record.
            For Each detailMatch2 As Match In detailMatches
                ' Stop if we've already parsed enough entries
                If parsedCount >= count Then Exit For

                Try
                    Dim srNo = detailMatch2.Groups(1).Value.Trim()
                    ' infoCode holds group 2, the date column of the row.
                    Dim infoCode = detailMatch2.Groups(2).Value.Trim()
                    Dim accountNumber = detailMatch2.Groups(3).Value.Trim()
                    Dim accountType = detailMatch2.Groups(4).Value.Trim()
                    Dim amount = ParseAmount(detailMatch2.Groups(5).Value)

                    ' Create detail record
                    If amount > 0 AndAlso IsValidDate(infoCode) Then
                        ' Remarks keeps only the last four digits of the account, for example
                        ' 0123456789 gives "A/c: 6789".
                        Dim sftDetail As New AISImportDetail() With {
                            .IT_Head = "OS",
                            .IT_Schedule = schedule,
                            .Source_Type = "SFT-016",
                            .Source_Name = sourceName,
                            .Source_PAN = sourcePAN,
                            .Bank_Name = sourceName,
                            .Account_Number = accountNumber,
                            .Account_Type = accountType,
                            .Transaction_Date = ParseDate(infoCode),
                            .Amount = amount,
                            .Gross_Amount = amount,
                            .Remarks = "A/c: " & accountNumber.Substring(Math.Max(0, accountNumber.Length - 4)),
                            .AIS_Part = "B2",
                            .Information_Code = "SFT-016",
                            .Status = "Active"
                        }
                        details.Add(sftDetail)
                        parsedCount += 1
                    End If

                Catch ex As Exception
                    ' Error parsing individual SFT detail entry
                End Try
            Next

            ' If no detailed entries found, add a simplified entry
            If parsedCount = 0 AndAlso totalAmt > 0 Then
                ' The summary record is added only when no row produced a record. When some rows
                ' did, totalAmt is not compared with their sum.
                Dim simpleDetail As New AISImportDetail() With {
                    .IT_Head = "OS",
                    .IT_Schedule = schedule,
                    .Source_Type = "SFT-016",
                    .Source_Name = sourceName,
                    .Source_PAN = sourcePAN,
                    .Bank_Name = sourceName,
                    .Amount = totalAmt,
                    .Gross_Amount = totalAmt,
                    .Remarks = String.Format("{0} entries", count),
                    .AIS_Part = "B2",
                    .Information_Code = "SFT-016",
                    .Status = "Active"
                }
                details.Add(simpleDetail)
            End If

        Catch ex As Exception
            ' Error parsing SFT-016

        End Try

        Return details
    End Function

    ''' <summary>
    ''' Parse Dividend entries (SFT-015)
    ''' Rows: Sr.No. Transaction Date Amount Active
    ''' </summary>
    Private Shared Function ParseSFTDetailsDividend(text As String, headerMatch As Match, sourceName As String, sourcePAN As String, count As Integer, totalAmt As Decimal) As List(Of AISImportDetail)
        Dim details As New List(Of AISImportDetail)

        Try
            ' Take up to 2000 characters after the header
            Dim startPos As Integer = headerMatch.Index + headerMatch.Length
            ' The window is a fixed 2000 characters after the header and is not cut at the next
            ' header.
            Dim endPos As Integer = Math.Min(startPos + 2000, text.Length)

            Dim detailText As String = text.Substring(startPos, endPos - startPos)

            ' Pattern matches:
            ' Sr.No. Transaction Date Amount
            Dim detailPattern As String = "(\d+)\s+([\d/]+)\s+([\d,]+)\s+Active"

            ' The amount group has no decimal point, so a row whose amount has a fractional part
            ' does not match and is not counted. The same count limit as in the interest parser
            ' applies.
            Dim detailMatches As MatchCollection = Regex.Matches(detailText, detailPattern)
            Dim parsedCount As Integer = 0

            For Each match2 As Match In detailMatches
                ' Stop if we've already parsed enough entries
                If parsedCount >= count Then Exit For

                Try
                    Dim transDate = match2.Groups(2).Value.Trim()
                    Dim amount = ParseAmount(match2.Groups(3).Value)

                    ' Create dividend detail record
                    If amount > 0 AndAlso IsValidDate(transDate) Then
                        Dim sftDetail As New AISImportDetail() With {
                            .IT_Head = "OS",
                            .IT_Schedule = "Dividend Income",
                            .Source_Type = "SFT-015",
                            .Source_Name = sourceName,
                            .Source_PAN = sourcePAN,
                            .Transaction_Date = ParseDate(transDate),
                            .Amount = amount,
                            .Gross_Amount = amount,
                            .AIS_Part = "B2",
                            .Information_Code = "SFT-015",
                            .Status = "Active"
                        }
                        details.Add(sftDetail)
                        parsedCount += 1
                    End If

                Catch ex As Exception
                    ' Error parsing individual dividend entry
                End Try
            Next

            ' If no detailed entries found, add a simplified entry
            If parsedCount = 0 AndAlso totalAmt > 0 Then
                ' The same fallback rule as the interest parser: one summary record only when no
                ' row produced one.
                Dim simpleDetail As New AISImportDetail() With {
                    .IT_Head = "OS",
                    .IT_Schedule = "Dividend Income",
                    .Source_Type = "SFT-015",
                    .Source_Name = sourceName,
                    .Source_PAN = sourcePAN,
                    .Amount = totalAmt,
                    .Gross_Amount = totalAmt,
                    .Remarks = String.Format("{0} entries", count),
                    .AIS_Part = "B2",
                    .Information_Code = "SFT-015",
                    .Status = "Active"
                }
                details.Add(simpleDetail)
            End If

        Catch ex As Exception
            ' Error parsing SFT-015 dividend entries
        End Try

        Return details
    End Function

    ''' <summary>
    ''' Parse Capital Gains Securities section (SFT-017)
    ''' Each row starts with a DD/MM/YYYY date and ends with "Active"
    ''' Amounts in order: quantity, buyRate, buyValue, saleRate, saleValue, FMV, IndexedCost
    ''' </summary>
    Private Shared Function ParseCapitalGainsSection(b2Text As String) As List(Of AISImportDetail)
        Dim details As New List(Of AISImportDetail)

        Try
            ' Find the Capital Gains section header in Part B2
            Dim sectionHeaderIdx As Integer = b2Text.IndexOf("Sale of securities and units of mutual fund", StringComparison.OrdinalIgnoreCase)
            ' Without the "Sale of securities..." heading no capital gains rows are read.
            If sectionHeaderIdx < 0 Then Return details

            ' Extract section until next section (Purchase of time deposits or Part B3)
            Dim nextSectionIdx As Integer = b2Text.IndexOf("Purchase of time deposits", sectionHeaderIdx, StringComparison.OrdinalIgnoreCase)
            ' The section ends at "Purchase of time deposits", else at "Part B3", else at the end
            ' of the Part B2 text.
            If nextSectionIdx < 0 Then nextSectionIdx = b2Text.IndexOf("Part B3", sectionHeaderIdx, StringComparison.OrdinalIgnoreCase)
            If nextSectionIdx < 0 Then nextSectionIdx = b2Text.Length

            Dim cgSectionText As String = b2Text.Substring(sectionHeaderIdx, nextSectionIdx - sectionHeaderIdx)

            ' Save for debugging
            SaveDebugFile(cgSectionText, "CG_Section_Only.txt")

            ' Match date followed by "Active" (end of row)
            Dim dateActivePattern As String = "\d{2}/\d{2}/\d{4}.*?Active"
            ' Singleline lets a row span line breaks. The lazy .*? ends each match at the first
            ' "Active" after a date, and the next match starts after it, so a row holding two
            ' dates starts at the first one.
            Dim dateActiveMatches As MatchCollection = Regex.Matches(cgSectionText, dateActivePattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)

            Dim processedCount As Integer = 0

            For i = 0 To dateActiveMatches.Count - 1
                Try
                    Dim rowText As String = dateActiveMatches(i).Value

                    ' Add extra text after "Active" to handle layout variations
                    Dim afterActivePos As Integer = dateActiveMatches(i).Index + dateActiveMatches(i).Length
                    ' Up to 200 characters after "Active" are appended, cut where the next row's date
                    ' starts. ProcessCGTransaction works on the joined text.
                    Dim rowEnd As Integer = If(i + 1 < dateActiveMatches.Count, dateActiveMatches(i + 1).Index, cgSectionText.Length)
                    Dim extraLength As Integer = Math.Min(200, rowEnd - afterActivePos)
                    Dim extraText As String = If(extraLength > 0, cgSectionText.Substring(afterActivePos, extraLength), "")

                    ' Process the transaction
                    If ProcessCGTransaction(rowText & " " & extraText, details) Then
                        processedCount += 1
                    End If

                Catch ex As Exception
                    ' Error processing capital gains row
                End Try
            Next

        Catch ex As Exception
            ' Error parsing capital gains section
        End Try

        Return details
    End Function


    ''' <summary>
    ''' Process individual capital gains transaction row
    ''' Transactions have dates in DD/MM/YYYY format, ISIN in parentheses, end with "Active"
    ''' All amounts follow in order - we extract all and assign to fields
    ''' </summary>
    Private Shared Function ProcessCGTransaction(rowText As String, details As List(Of AISImportDetail)) As Boolean
        ' Returns False and adds nothing when the text has no dd/MM/yyyy date, the date is not a
        ' real calendar date, the scrip name is empty, or fewer than seven numeric tokens are
        ' found.
        Try
            ' Replace multiple spaces with single space for easier parsing
            rowText = System.Text.RegularExpressions.Regex.Replace(rowText, "\s+", " ").Trim()

            ' Date is required - stop and skip if not found
            Dim dateMatch As Match = Regex.Match(rowText, "\d{2}/\d{2}/\d{4}")
            If Not dateMatch.Success Then Return False

            ' The first date in the joined text becomes both Transaction_Date and Sale_Date.
            Dim transDate As Date = DateTime.ParseExact(dateMatch.Value, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

            ' ISIN is optional - extract if found, but don't exclude if missing
            ' Pattern handles both formats: SHARES(ISIN) or just (ISIN)
            Dim isin As String = ""
            Dim isinMatch As Match = Nothing
            ' The SHARES( form is tried first so its prefix is removed together with the ISIN.
            ' Case is ignored when matching, and the stored ISIN is upper-cased.
            Dim isinPattern As String = "SHARES\(([A-Z]{2}[A-Z0-9]{9}[0-9])\)|\(([A-Z]{2}[A-Z0-9]{9}[0-9])\)"
            isinMatch = Regex.Match(rowText, isinPattern, RegexOptions.IgnoreCase)
            If isinMatch.Success Then
                isin = If(isinMatch.Groups(1).Success, isinMatch.Groups(1).Value, isinMatch.Groups(2).Value).ToUpper()
            End If

            ' Extract script name: text after date, without the ISIN marker
            Dim afterDate As String = rowText.Substring(dateMatch.Index + dateMatch.Length).Trim()

            ' Remove the ISIN marker if found
            If isinMatch IsNot Nothing AndAlso isinMatch.Success Then
                afterDate = afterDate.Replace(isinMatch.Value, "").Trim()
            End If

            ' Remove " Listed Equity" and everything after it
            afterDate = System.Text.RegularExpressions.Regex.Replace(afterDate, "\s*Listed\s+Equity.*$", "", RegexOptions.IgnoreCase).Trim()

            ' Remove "Market Share" and everything after it
            afterDate = System.Text.RegularExpressions.Regex.Replace(afterDate, "\s*Market\s+Share.*$", "", RegexOptions.IgnoreCase).Trim()

            ' Remove trailing "term" text if present (common artifact)
            afterDate = System.Text.RegularExpressions.Regex.Replace(afterDate, "\s+term\s*$", "", RegexOptions.IgnoreCase).Trim()

            ' The scrip name is what follows the date once the ISIN is removed and everything from
            ' "Listed Equity" or "Market Share" is cut. If neither phrase is present, the name
            ' keeps the remaining columns.
            Dim scriptName As String = afterDate.Trim()
            ' Script name is required - exit if not found
            If String.IsNullOrWhiteSpace(scriptName) Then Return False

            ' Determine term (Long or Short)
            Dim term As String = ""
            ' Term is searched over the whole joined text, trailing characters included, and "
            ' Long " is checked before " Short ". With neither present, term stays empty and the
            ' schedule is "Capital Gains".
            If rowText.IndexOf(" Long ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                term = "LTCG"
            ElseIf rowText.IndexOf(" Short ", StringComparison.OrdinalIgnoreCase) >= 0 Then
                term = "STCG"
            End If

            ' Extract ALL amounts (numbers with commas or decimals) in order
            ' Pattern: extract all number patterns like 1,234.56 or 1234 or 20,605
            Dim amountMatches As MatchCollection = Regex.Matches(rowText.Substring(dateMatch.Index + dateMatch.Length), "(?<!\d)[\d,]+\.\d{2}|\b\d{1,3}(?:,\d{3})+\b|\b\d+\b")

            ' Tokens are counted from after the date (so its day, month and year are not taken as
            ' amounts), trailing characters included.
            If amountMatches.Count < 7 Then
                ' Not enough amounts to map fields safely - exit
                Return False
            End If

            ' Assign amounts to fields in order of appearance
            Dim qty As Decimal = ParseAmount(amountMatches(0).Value)
            Dim buyRate As Decimal = ParseAmount(amountMatches(1).Value)
            Dim buyValue As Decimal = ParseAmount(amountMatches(2).Value)
            Dim saleRate As Decimal = ParseAmount(amountMatches(3).Value)
            Dim saleValue As Decimal = ParseAmount(amountMatches(4).Value)
            Dim fmv As Decimal = If(amountMatches.Count >= 6, ParseAmount(amountMatches(5).Value), 0)
            Dim indexedCost As Decimal = If(amountMatches.Count >= 7, ParseAmount(amountMatches(6).Value), 0)

            ' Create capital gains detail record
            Dim cgDetail As New AISImportDetail() With {
                .IT_Head = "CG",
                .IT_Schedule = If(term = "LTCG", "112A - LTCG", If(term = "STCG", "111A - STCG", "Capital Gains")),
                .Source_Type = "SFT-017",
                .Source_Name = scriptName,
                .Scrip_Name = scriptName,
                .ISIN = isin,
                .Transaction_Date = transDate,
                .Sale_Date = transDate,
                .Buy_Date = Nothing,
                .Asset_Type = "Listed Equity",
                .Security_Class = "Equity Share",
                .Quantity = qty,
                .Buy_Rate = buyRate,
                .Buy_Value = buyValue,
                .Sale_Rate = saleRate,
                .Sale_Value = saleValue,
                .Amount = saleValue,
                .Gross_Amount = saleValue,
                .FMV = fmv,
                .Fair_Market_Value = fmv,
                .Indexed_Cost = indexedCost,
                .Holding_Type = If(term = "LTCG", "Long", If(term = "STCG", "Short", "")),
                .Term_Type = term,
                .Transaction_Type = "Market",
                .Remarks = term,
                .AIS_Part = "B2",
                .Information_Code = "SFT-017",
                .Status = "Active"
            }
            details.Add(cgDetail)

            Return True

        Catch ex As Exception
            ' Error processing capital gains transaction
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parse Part B7 - Other Information
    ''' </summary>
    Private Shared Function ParsePartB7_OtherInfo(text As String) As List(Of AISImportDetail)
        Dim details As New List(Of AISImportDetail)

        Try
            ' Find Part B7 section using the FindSectionStart() helper
            Dim startIdx As Integer = FindSectionStart(text, "Part B7")
            If startIdx < 0 Then Return details

            ' A fixed 5000 characters from the Part B7 start are searched, and the section is not
            ' cut at a following heading.
            Dim sectionText As String = text.Substring(startIdx, Math.Min(5000, text.Length - startIdx))

            ' Check if there are transactions
            If sectionText.Contains("No Transactions Present") Then
                ' The phrase found anywhere in the 5000-character window ends parsing with no
                ' records.
                Return details
            End If

            ' Pattern for other information
            Dim pattern As String = "(\d+)\s+([A-Z0-9-]+)\s+([^(]+?)\s+\(([^)]+)\)\s+([^(]+?)\s+\(([A-Z0-9.]+)\)\s+(\d+)\s+([\d,]+)"

            Dim matches = Regex.Matches(sectionText, pattern, RegexOptions.IgnoreCase)

            For Each rowMatch As Match In matches
                Try
                    Dim infoCode = rowMatch.Groups(2).Value.Trim()
                    Dim description = rowMatch.Groups(3).Value.Trim()
                    Dim sourceName = rowMatch.Groups(5).Value.Trim()
                    Dim sourcePAN = ExtractPAN(rowMatch.Groups(6).Value.Trim())
                    Dim count = ParseInt(rowMatch.Groups(7).Value)
                    Dim totalAmt = ParseAmount(rowMatch.Groups(8).Value)

                    ' Only positive totals become records, one summary record per row with its
                    ' count in Remarks.
                    If totalAmt > 0 Then
                        Dim detail As New AISImportDetail() With {
                            .IT_Head = "OS",
                            .IT_Schedule = description,
                            .Source_Type = infoCode,
                            .Source_Name = sourceName,
                            .Source_PAN = sourcePAN,
                            .Amount = totalAmt,
                            .Gross_Amount = totalAmt,
                            .Remarks = String.Format("{0} entries", count),
                            .AIS_Part = "B7",
                            .Information_Code = infoCode,
                            .Status = "Active"
                        }
                        details.Add(detail)
                    End If

                Catch ex As Exception
                End Try
            Next

        Catch ex As Exception
            ' Error parsing Part B7
        End Try

        Return details
    End Function

#Region "Helper Functions"


    ''' <summary>
    ''' Find start of a section with variations: "Part B1", "PartB1", "Part B 1", etc.
    ''' </summary>
    Private Shared Function FindSectionStart(text As String, sectionName As String) As Integer
        ' Variants are tried in this order, and the first one found anywhere wins even if another
        ' occurs earlier in the text. Every "B" in the name gets a space after it, so "Part B7" is
        ' tried as "Part B7", "PartB7" and "Part B 7".
        Dim variations As String() = {sectionName, sectionName.Replace(" ", ""), sectionName.Replace("B", "B ")}

        For Each variation In variations
            Dim idx = text.IndexOf(variation, StringComparison.OrdinalIgnoreCase)
            If idx >= 0 Then
                Return idx
            End If
        Next

        Return -1
    End Function
    ''' <summary>
    ''' Parse decimal amount from string with commas
    ''' </summary>
    Private Shared Function ParseAmount(value As String) As Decimal
        ' Empty and unparseable input both give 0, so callers treat them as zero amounts and drop
        ' them through their amount > 0 checks. Commas and spaces are removed: "4,018.89" gives
        ' 4018.89.
        If String.IsNullOrWhiteSpace(value) Then Return 0

        ' Remove commas and spaces - but keep decimal point
        value = value.Replace(",", "").Replace(" ", "").Trim()

        Dim amount As Decimal = 0
        If Decimal.TryParse(value, amount) Then
            Return amount
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Parse integer from string
    ''' </summary>
    Private Shared Function ParseInt(value As String) As Integer
        ' Unparseable input gives 0.
        Dim intValue As Integer = 0
        If Integer.TryParse(value, intValue) Then
            Return intValue
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Parse date from DD/MM/YYYY format
    ''' </summary>
    Private Shared Function ParseDate(dateStr As String) As Date?
        Try
            ' Clean the date string - remove spaces
            dateStr = dateStr.Replace(" ", "").Trim()

            ' Handle formats like DD/MM/YYYY
            Dim parts = dateStr.Split("/"c)
            ' Parts are read as day, month, year. Two-digit years get 2000 added, so "05/04/24"
            ' gives 5 April 2024.
            If parts.Length = 3 Then
                Dim day = Integer.Parse(parts(0))
                Dim month = Integer.Parse(parts(1))
                Dim year = Integer.Parse(parts(2))

                ' Handle two-digit years
                If year < 100 Then year += 2000

                ' An impossible date such as 31/02/2024, or a non-numeric part, throws, and the
                ' catch turns it into Nothing.
                Return New Date(year, month, day)
            End If
        Catch ex As Exception
            ' Date parsing failed, return null
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Check if string is a valid date in DD/MM/YYYY format
    ''' </summary>
    Private Shared Function IsValidDate(dateStr As String) As Boolean
        If String.IsNullOrWhiteSpace(dateStr) Then Return False

        ' Clean the date string - remove spaces
        dateStr = dateStr.Replace(" ", "").Trim()

        Dim parts = dateStr.Split("/"c)
        ' This is a shape check only: three slash-separated parts with day and month of at most
        ' two characters. Digits and ranges are not checked, so ParseDate can still return
        ' Nothing.
        If parts.Length = 3 AndAlso parts(0).Length <= 2 AndAlso parts(1).Length <= 2 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Extract PAN from string like "ABCDE1234F"
    ''' </summary>
    Private Shared Function ExtractPAN(value As String) As String
        ' No IgnoreCase here, so only upper-case PANs are found. Returns the first PAN-shaped
        ' substring, or an empty string.
        Dim panMatch As Match = Regex.Match(value, "([A-Z]{5}\d{4}[A-Z])")
        If panMatch.Success Then
            Return panMatch.Groups(1).Value
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Determine IT_Head based on TDS section code
    ''' </summary>
    Private Shared Function DetermineITHead(section As String, description As String) As String
        ' Codes are matched exactly as passed. Unknown codes fall back to the description,
        ' ignoring case, and then to OS.
        Select Case section
            Case "192", "192A", "192B"
                Return "SAL" ' Salary
            Case "194J", "194JA", "194JB"
                Return "BP" ' Business Professional (professional fees)
            Case "194", "194A", "194K"
                Return "OS" ' Other Sources
            Case Else
                ' Fallback - try to identify from description
                If description.ToLower().Contains("salary") Then Return "SAL"
                If description.ToLower().Contains("professional") Then Return "BP"
                Return "OS"
        End Select
    End Function

    ''' <summary>
    ''' Determine Schedule based on TDS section code
    ''' </summary>
    Private Shared Function DetermineSchedule(section As String, description As String) As String
        ' 194JA and 194JB are not listed here, unlike in DetermineITHead, so their schedule comes
        ' from the description.
        Select Case section
            Case "192", "192A", "192B"
                Return "Salary"
            Case "194"
                Return "Dividend"
            Case "194A"
                Return "Interest on Securities"
            Case "194J"
                Return "Professional Fees"
            Case "194K"
                Return "Dividend from Mutual Funds"
            Case Else
                Dim desc = description.ToLower()
                If desc.Contains("salary") Then Return "Salary"
                If desc.Contains("dividend") Then Return "Dividend"
                If desc.Contains("interest") Then Return "Interest"
                If desc.Contains("professional") Then Return "Professional Fees"
                Return "Other Income"
        End Select
    End Function

    ''' <summary>
    ''' Determine SFT Schedule based on information code and description
    ''' </summary>
    Private Shared Function DetermineSFTSchedule(sftCode As String, description As String) As String
        ' Checks run in this order and Contains is case-sensitive, so a description holding both
        ' "Savings" and "Term Deposit" gets the Savings Bank schedule.
        If sftCode.Contains("(SB)") OrElse description.Contains("Savings") Then
            Return "Interest - Savings Bank"
        ElseIf sftCode.Contains("(TD)") OrElse description.Contains("Term Deposit") Then
            Return "Interest - Term Deposit"
        ElseIf sftCode.Contains("(RD)") OrElse description.Contains("Recurring Deposit") Then
            Return "Interest - Recurring Deposit"
        Else
            Return "Interest Income"
        End If
    End Function


    ''' <summary>
    ''' Save text to file for debugging
    ''' </summary>
    Private Shared Sub SaveDebugFile(content As String, fileName As String)
        Try
            ' File names are fixed in the temp folder, so each call overwrites the previous file.
            ' Write failures are ignored and do not stop parsing.
            File.WriteAllText(Path.Combine(Path.GetTempPath(), fileName), content)
        Catch ex As Exception
            ' Could not save debug file
        End Try
    End Sub

    ''' <summary>
    ''' Print validation report
    ''' </summary>
    Private Shared Sub PrintValidationReport(details As List(Of AISImportDetail))
        Try
            Dim itHeadGroups = details.GroupBy(Function(d) d.IT_Head).OrderBy(Function(g) g.Key)
            For Each group In itHeadGroups
                ' Processing groups
            Next

            ' Source type report
            Dim sourceTypeGroups = details.GroupBy(Function(d) d.Source_Type).OrderBy(Function(g) g.Key)
            For Each group In sourceTypeGroups
                ' Processing groups
            Next

            ' 112A/111A report
            Dim cgDetails = details.Where(Function(d) d.IT_Head = "CG").ToList()
            If cgDetails.Count > 0 Then
                Dim ltcgCount = Enumerable.Count(cgDetails, Function(d) d.IT_Schedule.Contains("LTCG"))
                Dim stcgCount = Enumerable.Count(cgDetails, Function(d) d.IT_Schedule.Contains("STCG"))
            End If

        Catch ex As Exception
            ' Error generating validation report
        End Try
    End Sub
    ''' <summary>
    ''' Deduplicate AIS import details based on unique transaction key
    ''' Removes redundant entries where the same transaction appears multiple times
    ''' </summary>
    Public Shared Function DeduplicateDetails(details As List(Of AISImportDetail)) As List(Of AISImportDetail)
        Try
            ' An empty list is returned as is. Any exception, including one from a Nothing list,
            ' returns the input unchanged.
            If details.Count = 0 Then Return details

            ' Always keep ALL capital gains records - never deduplicate them
            ' since each represents a unique trade with different security, dates, quantities, prices
            Dim result = New List(Of AISImportDetail)()

            ' First, add ALL capital gains records (IT_Head = "CG") - no deduplication
            Dim cgRecords = details.Where(Function(d) d.IT_Head = "CG").ToList()
            ' CG records are added first, so the output lists them before all other records
            ' whatever the input order.
            result.AddRange(cgRecords)

            ' Now deduplicate all other records (non-CG)
            Dim otherRecords = details.Where(Function(d) d.IT_Head <> "CG").ToList()
            Dim dedupDict As New Dictionary(Of String, List(Of AISImportDetail))

            For Each detail In otherRecords
                Dim recordKey = CreateRecordKey(detail)

                If Not dedupDict.ContainsKey(recordKey) Then
                    dedupDict(recordKey) = New List(Of AISImportDetail)()
                End If
                dedupDict(recordKey).Add(detail)
            Next

            ' For each group, keep the best record
            Dim duplicatesRemoved As Integer = 0
            For Each kvp In dedupDict
                If kvp.Value.Count = 1 Then
                    ' Single record, keep it
                    result.Add(kvp.Value(0))
                Else
                    ' Multiple records - dedup
                    Dim bestRecord = SelectBestRecord(kvp.Value)
                    result.Add(bestRecord)
                    duplicatesRemoved += (kvp.Value.Count - 1)
                End If
            Next

            ' Remove SFT and TDS dividend duplicates
            result = RemoveTDSSFTDividendDuplicates(result)

            ' The dividend pass runs on the key-deduplicated result, so it sees at most one record
            ' per key.
            Return result
        Catch ex As Exception
            ' Error in deduplication - return original list
            Return details
        End Try
    End Function

    ''' <summary>
    ''' Create unique key for a record to identify duplicates
    ''' Based on: Source_Name + Transaction_Date + Amount + IT_Head + Account_Number
    ''' </summary>
    Private Shared Function CreateRecordKey(record As AISImportDetail) As String
        ' Source_Type is not part of the key, so a TDS record and an SFT record with the same
        ' source, date, amount and head collapse into one. Records without a date all share
        ' NO_DATE. Example: Source_Name " Sample Bank ", date 31/03/2024, Amount 573, IT_Head OS
        ' and account 0123456789 give "SAMPLE BANK|2024-03-31|573.00|OS|0123456789".
        Dim sourceName = If(String.IsNullOrEmpty(record.Source_Name), "UNKNOWN", record.Source_Name.ToUpper().Trim())
        Dim transDate = If(record.Transaction_Date.HasValue, record.Transaction_Date.Value.ToString("yyyy-MM-dd"), "NO_DATE")
        Dim amount = Math.Round(record.Amount, 2).ToString("F2")
        Dim itHead = If(String.IsNullOrEmpty(record.IT_Head), "UNKNOWN", record.IT_Head)
        ' The account segment and its separator are left out when there is no account number, so a
        ' key with an account never equals one without.
        Dim accountNo = If(String.IsNullOrEmpty(record.Account_Number), "", "|" & record.Account_Number)

        Return sourceName & "|" & transDate & "|" & amount & "|" & itHead & accountNo
    End Function

    ''' <summary>
    ''' From a list of duplicate records, select the best one
    ''' Priority: 1. Has date, 2. Has source type TDS, 3. Has source type SFT, 4. Has TDS deducted, 5. Has account number
    ''' </summary>
    Private Shared Function SelectBestRecord(records As List(Of AISImportDetail)) As AISImportDetail
        ' Keep the first record with the highest score
        Dim bestRecord = records(0)
        Dim maxScore = CalculateRecordScore(bestRecord)

        ' Only a strictly higher score replaces the current pick, so ties keep the earliest record
        ' in the group.
        For i = 1 To records.Count - 1
            Dim currentScore = CalculateRecordScore(records(i))
            If currentScore > maxScore Then
                maxScore = currentScore
                bestRecord = records(i)
            End If
        Next

        Return bestRecord
    End Function

    ''' <summary>
    ''' Calculate a score for a record to determine which is "better"
    ''' Higher score = better record
    ''' </summary>
    Private Shared Function CalculateRecordScore(record As AISImportDetail) As Integer
        ' The weights make a date outweigh all the others combined (500 + 250 + 100 + 50 = 900 <
        ' 1000). The TDS and SFT bonuses exclude each other. Example: a dated TDS record with tax
        ' deducted scores 1600, and a dated SFT-016 record with an account scores 1300.
        Dim score = 0

        ' Prioritize records with dates
        If record.Transaction_Date.HasValue Then score += 1000

        ' Prioritize TDS records (linked to payment)
        If record.Source_Type = "TDS" Then score += 500

        ' Prioritize SFT records (higher structural detail)
        If Not String.IsNullOrEmpty(record.Source_Type) AndAlso record.Source_Type.StartsWith("SFT") Then score += 250

        ' Prioritize records with tax deducted
        If record.TDS_Deducted > 0 Then score += 100

        ' Prioritize records with account details
        If Not String.IsNullOrEmpty(record.Account_Number) Then score += 50

        Return score
    End Function

    ''' <summary>
    ''' Remove TDS 194-dividend and SFT-015 dividend duplicates
    ''' When both TDS and SFT-015 exist for the same dividend (same source, date and amount),
    ''' the SFT-015 records are removed; otherwise only the first record of the group is kept
    ''' </summary>
    Private Shared Function RemoveTDSSFTDividendDuplicates(details As List(Of AISImportDetail)) As List(Of AISImportDetail)
        Try
            Dim result = New List(Of AISImportDetail)()

            ' Identify dividend records needing dedup
            Dim dividendRecords = details.Where(Function(d)
                ' A record counts as a dividend by its schedule text, section 194, or SFT-015.
                ' Records without a Transaction_Date are never removed here.
                Return (Not String.IsNullOrEmpty(d.IT_Schedule) AndAlso d.IT_Schedule.ToLower().Contains("dividend")) OrElse
                       d.Section_Code = "194" OrElse
                       d.Source_Type = "SFT-015"
            End Function).Where(Function(d) d.Transaction_Date.HasValue).ToList()

            If dividendRecords.Count = 0 Then Return details

            ' Group by unique dividend key
            Dim dividendGroups = New Dictionary(Of String, List(Of AISImportDetail))
            For Each record In dividendRecords
                ' The key is source, date and amount only; IT_Head and account number are ignored.
                ' A Nothing Source_Name throws here, and the catch then returns the list
                ' unchanged.
                Dim dividendKey = record.Source_Name.ToUpper().Trim() & "|" &
                         record.Transaction_Date.Value.ToString("yyyy-MM-dd") & "|" &
                         Math.Round(record.Amount, 2).ToString("F2")

                If Not dividendGroups.ContainsKey(dividendKey) Then
                    dividendGroups(dividendKey) = New List(Of AISImportDetail)()
                End If
                dividendGroups(dividendKey).Add(record)
            Next

            ' Collect duplicates to remove
            Dim recordsToSkip = New List(Of AISImportDetail)()

            For Each kvp In dividendGroups
                If kvp.Value.Count > 1 Then
                    ' Check if we have both TDS and SFT-015 for this key
                    Dim hasTDS = kvp.Value.Any(Function(r) r.Source_Type = "TDS")
                    Dim hasSFT015 = kvp.Value.Any(Function(r) r.Source_Type = "SFT-015")

                    ' When both types share a key, every SFT-015 record goes and every TDS record
                    ' in the group stays. Otherwise only the first record in input order is kept.
                    If hasTDS AndAlso hasSFT015 Then
                        ' Mark SFT-015 records for removal
                        For Each record In kvp.Value
                            If record.Source_Type = "SFT-015" Then
                                recordsToSkip.Add(record)
                            End If
                        Next
                    Else
                        ' Otherwise, keep the first one and mark the rest for removal
                        For i = 1 To kvp.Value.Count - 1
                            recordsToSkip.Add(kvp.Value(i))
                        Next
                    End If
                End If
            Next

            ' Filter out all marked records
            result = details.Where(Function(d) Not recordsToSkip.Contains(d)).ToList()

            Return result
        Catch ex As Exception
            ' Error in dividend dedup - return original
            Return details
        End Try
    End Function

    ''' <summary>
    ''' Extract PAN from AIS PDF file - looks for pattern: PAN <Value>
    ''' </summary>
    ''' <param name="pdfPath">Path to AIS PDF file</param>
    ''' <param name="password">PDF password (for encrypted files)</param>
    ''' <returns>PAN number or empty string if not found</returns>
    Public Shared Function ExtractPANFromPDF(pdfPath As String, Optional password As String = Nothing) As String
        Try
            ' This reads and cleans the whole PDF again, separately from ParseAISPDF. Any failure
            ' gives an empty string instead of an exception.
            Dim fullText As String = ExtractTextFromPDF(pdfPath, password)
            fullText = CleanPageBreaks(fullText)

            ' Look for specific PAN pattern: "PAN" followed by 10-character PAN
            ' PAN format: [A-Z]{5}[0-9]{4}[A-Z]{1}
            Dim panPatterns As String() = {
                "Permanent Account Number\s*\(PAN\)\s*([A-Z]{5}\d{4}[A-Z])",  ' "Permanent Account Number (PAN) ABCDE1234F"
                "PAN\s*([A-Z]{5}\d{4}[A-Z])",                                  ' "PAN ABCDE1234F"
                "([A-Z]{5}\d{4}[A-Z])"                                         ' Direct PAN pattern
            }

            ' Patterns run from most specific to the bare PAN shape, and the last one returns the
            ' first PAN-shaped text in the document whatever precedes it. Matching ignores case
            ' but the check below does not, so a lower-case hit is rejected and the next pattern
            ' is tried.
            For Each pattern As String In panPatterns
                Dim panMatch As Match = Regex.Match(fullText, pattern, RegexOptions.IgnoreCase)
                If panMatch.Success Then
                    Dim pan As String = panMatch.Groups(1).Value
                    ' Validate PAN format: 5 letters + 4 digits + 1 letter
                    If Regex.IsMatch(pan, "^[A-Z]{5}\d{4}[A-Z]$") Then
                        Return pan
                    End If
                End If
            Next

        Catch ex As Exception
            ' PAN extraction failed
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Extract Assessment Year from AIS PDF file
    ''' </summary>
    ''' <param name="pdfPath">Path to AIS PDF file</param>
    ''' <param name="password">PDF password (for encrypted files)</param>
    ''' <returns>Assessment Year in format "YYYY-YYYY" (e.g., "2023-2024") or empty string if not found</returns>
    Public Shared Function ExtractAssessmentYearFromPDF(pdfPath As String, Optional password As String = Nothing) As String
        Try
            Dim fullText As String = ExtractTextFromPDF(pdfPath, password)
            fullText = CleanPageBreaks(fullText)

            ' Look for Assessment Year pattern - format "2023-2024" or "2023-24"
            ' It may also appear right before the "Download" timestamp
            Dim patterns As String() = {
                "Assessment\s+Year[:\s]+(\d{4})\s*-\s*(\d{2,4})",  ' "Assessment Year: 2023-2024" or "2023-24"
                "(\d{4})\s*-\s*(\d{2,4})\s*Download"                  ' "2023-2024 Download" or "2023-24 Download"
            }

            For Each pattern As String In patterns
                Dim yearMatch As Match = Regex.Match(fullText, pattern, RegexOptions.IgnoreCase)
                If yearMatch.Success Then
                    Dim year1 As String = yearMatch.Groups(1).Value
                    Dim year2 As String = yearMatch.Groups(2).Value

                    ' If year2 has only 2 digits (e.g., "24"), convert to 4 digits
                    If year2.Length = 2 Then
                        ' The two-digit part is not compared with year1; it is replaced by year1 +
                        ' 1, so "2023-24" becomes 2023-2024.
                        year2 = (Integer.Parse(year1) + 1).ToString()
                    End If

                    ' Validate format and ensure year2 = year1 + 1
                    Dim y1 As Integer = Integer.Parse(year1)
                    Dim y2 As Integer = Integer.Parse(year2)

                    ' Only a year1 from 2020 to 2030 followed by the next year is accepted.
                    ' Otherwise the next pattern is tried, and when none is left an empty string
                    ' is returned.
                    If y2 = y1 + 1 AndAlso y1 >= 2020 AndAlso y1 <= 2030 Then
                        Return year1 & "-" & year2
                    End If
                End If
            Next

        Catch ex As Exception
            ' Assessment Year extraction failed
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Helper class to store SFT match information with source details
    ''' </summary>
    Private Class SFTMatchInfo
        ''' <summary>
        ''' Match.Index is relative to the Part B2 section text, so the detail parsers must be
        ''' handed that same sectionText or their start positions will not line up.
        ''' </summary>
        Public Property Match As System.Text.RegularExpressions.Match
        Public Property SrNo As String
        Public Property SftCode As String
        Public Property Description As String
        Public Property SourceName As String
        Public Property SourcePAN As String
        Public Property Count As Integer
        Public Property TotalAmt As Decimal
        Public Property MatchIndex As Integer
    End Class

#End Region

End Class
