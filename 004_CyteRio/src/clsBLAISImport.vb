' Reads an AIS file in JSON or PDF form and turns its records into a DataTable shaped for the
' database. It hands that table to the data layer for saving, and it also offers a preview that
' counts records by income head without saving anything. The caller sets the context properties
' (database name, company id, assessment year, user id, passwords) first, because each import,
' list, details and delete method copies them into the one shared data layer object just before
' calling it. Both import and preview choose a parser by file extension, drop duplicate records,
' and read the PAN from the same file. Import failures surface as one wrapped exception, while
' preview failures come back in the ErrorMessage field instead.
Imports System.IO
Imports SolleTix.Galnelin.DataLayer
Imports Newtonsoft.Json
Imports UglyToad.PdfPig

Public Class clsBLAISImport

    ' Properties
    Private Dl As New clsDataLayer
    Private strpdfpassword As String
    Private strjsonpassword As String
    Private strdbname As String
    Private intComId As Integer
    Private strAsstYear As String
    Private strUserId As String

    ''' <summary>
    ''' Passed as the password to every PDF parser call, just as JSONPassword is passed to every
    ''' JSON parser call.
    ''' </summary>
    Public Property PDFPassword() As String
        Get
            Return strpdfpassword
        End Get
        Set(ByVal value As String)
            strpdfpassword = value
        End Set
    End Property

    Public Property JSONPassword() As String
        Get
            Return strjsonpassword
        End Get
        Set(ByVal value As String)
            strjsonpassword = value
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property ComId() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal value As Integer)
            intComId = value
        End Set
    End Property

    Public Property AssessmentYear() As String
        Get
            Return strAsstYear
        End Get
        Set(ByVal value As String)
            strAsstYear = value
        End Set
    End Property

    Public Property UserId() As String
        Get
            Return strUserId
        End Get
        Set(ByVal value As String)
            strUserId = value
        End Set
    End Property

    Private intAISImportID As Integer
    Public Property AISImportID() As Integer
        Get
            Return intAISImportID
        End Get
        Set(ByVal value As Integer)
            intAISImportID = value
        End Set
    End Property

    ''' <summary>
    ''' Imports AIS JSON or PDF file and saves to database
    ''' </summary>
    ''' <param name="filePath">Full path to JSON or PDF file</param>
    ''' <returns>Result of the save</returns>
    Public Function fnImportAISFile(ByVal filePath As String) As Integer
        ' Any failure is rethrown with the prefix "AIS Import failed: " plus the original message
        ' only. That covers an empty parse result, an unsupported extension, and errors from
        ' conversion or saving.
        Try
            Dim details As List(Of AISImportDetail)
            Dim fileName As String = Path.GetFileName(filePath)
            ' Lowercasing lets ".JSON" or ".Pdf" match too. A path with no extension gives an
            ' empty string and falls through to the unsupported-format branch.
            Dim fileExt As String = Path.GetExtension(filePath).ToLower()
            Dim AISPAN As String = ""

            ' Check file type and parse accordingly
            If fileExt = ".json" Then
                ' Parse JSON file
                details = AISJSONParser.ParseAISJSON(filePath, JSONPassword)
                ' A null or empty record list stops the import here, before anything reaches the
                ' data layer.
                If details Is Nothing OrElse details.Count = 0 Then
                    Throw New Exception("No AIS data found in JSON")
                End If
                ' Remove duplicates
                details = AISJSONParser.DeduplicateDetails(details)
                ' The PAN comes from a separate parser call on the same file with the same
                ' password, not from the parsed records.
                AISPAN = AISJSONParser.ExtractPANFromJSON(filePath, JSONPassword)
            ElseIf fileExt = ".pdf" Then
                ' Parse PDF file
                details = AISPDFParser.ParseAISPDF(filePath, PDFPassword)
                If details Is Nothing OrElse details.Count = 0 Then
                    Throw New Exception("No AIS data found in PDF")
                End If
                ' Remove duplicates
                details = AISPDFParser.DeduplicateDetails(details)
                AISPAN = AISPDFParser.ExtractPANFromPDF(filePath, PDFPassword)
            Else
                Throw New Exception("Unsupported file format. Please use .json or .pdf file.")
            End If

            ' Convert to DataTable
            Dim dtDetails As DataTable = ConvertToDataTable(details)

            ' Save to database
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                .Asst_Year = strAsstYear
                .Import_File_Name = fileName
                .Pan = AISPAN
                ' Counted after deduplication, so it equals the number of rows in dtDetails.
                .Total_Records = details.Count
                .UserId = strUserId
                .AIS_Details = dtDetails

                ' Whatever fnSaveAISImport returns is passed back unchanged as this function's
                ' result.
                Return .fnSaveAISImport()
            End With

        Catch ex As Exception
            Throw New Exception("AIS Import failed: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Gets list of AIS imports
    ''' </summary>
    ''' <returns>DataTable with import details</returns>
    Public Function fnGetAISImportList() As DataTable
        ' The list is scoped only by database name and company id; assessment year is not set by
        ' this call.
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            Return .fnGetAISImportList()
        End With
    End Function

    ''' <summary>
    ''' Gets details of a specific AIS import
    ''' </summary>
    ''' <param name="importID">Import ID</param>
    ''' <returns>DataTable with AIS details</returns>
    Public Function fnGetAISImportDetails(ByVal importID As Integer) As DataTable
        ' Scopes the query by the database, company and assessment year held in this object's
        ' fields.
        With Dl
            .DBName = strdbname
            .CompanyId = intComId
            .Asst_Year = strAsstYear
            Return .fnGetAISImportDetails()
        End With
    End Function

    ''' <summary>
    ''' Converts list of AISImportDetail to DataTable
    ''' </summary>
    Private Function ConvertToDataTable(ByVal details As List(Of AISImportDetail)) As DataTable
        ' Builds one row per detail. Text columns hold a string or DBNull, dates are stored as
        ' yyyy-MM-dd text rather than Date values, and optional amounts hold a Decimal or DBNull.
        Dim dt As New DataTable()

        ' Define columns
        dt.Columns.Add("IT_Head", GetType(String))
        dt.Columns.Add("IT_Schedule", GetType(String))
        dt.Columns.Add("Source_Type", GetType(String))
        dt.Columns.Add("Source_Name", GetType(String))
        dt.Columns.Add("Source_PAN", GetType(String))
        dt.Columns.Add("Source_TAN", GetType(String))
        dt.Columns.Add("Transaction_Date", GetType(String))
        dt.Columns.Add("Amount", GetType(Decimal))
        dt.Columns.Add("TDS_Deducted", GetType(Decimal))
        dt.Columns.Add("Section_Code", GetType(String))
        dt.Columns.Add("Unique_Ref_No", GetType(String))
        dt.Columns.Add("Remarks", GetType(String))
        dt.Columns.Add("AIS_Part", GetType(String))
        dt.Columns.Add("Information_Code", GetType(String))
        dt.Columns.Add("Income_Head", GetType(String))
        dt.Columns.Add("Income_Sub_Head", GetType(String))
        dt.Columns.Add("Status", GetType(String))
        dt.Columns.Add("Gross_Amount", GetType(Decimal))
        dt.Columns.Add("Net_Amount", GetType(Decimal))
        dt.Columns.Add("Employer_Name", GetType(String))
        dt.Columns.Add("Employer_PAN", GetType(String))
        dt.Columns.Add("Employer_TAN", GetType(String))
        dt.Columns.Add("Period_From", GetType(String))
        dt.Columns.Add("Period_To", GetType(String))
        dt.Columns.Add("Bank_Name", GetType(String))
        dt.Columns.Add("Account_Number", GetType(String))
        dt.Columns.Add("Account_Type", GetType(String))
        dt.Columns.Add("Asset_Type", GetType(String))
        dt.Columns.Add("Security_Class", GetType(String))
        dt.Columns.Add("Scrip_Name", GetType(String))
        dt.Columns.Add("ISIN", GetType(String))
        dt.Columns.Add("Quantity", GetType(Decimal))
        dt.Columns.Add("Buy_Date", GetType(String))
        dt.Columns.Add("Buy_Rate", GetType(Decimal))
        dt.Columns.Add("Buy_Value", GetType(Decimal))
        dt.Columns.Add("Sale_Date", GetType(String))
        dt.Columns.Add("Sale_Rate", GetType(Decimal))
        dt.Columns.Add("Sale_Value", GetType(Decimal))
        dt.Columns.Add("FMV", GetType(Decimal))
        dt.Columns.Add("Indexed_Cost", GetType(Decimal))
        dt.Columns.Add("Holding_Type", GetType(String))
        dt.Columns.Add("Transaction_Type", GetType(String))
        dt.Columns.Add("Deductor_Name", GetType(String))
        dt.Columns.Add("Deductor_TAN", GetType(String))
        dt.Columns.Add("Date_Of_Deduction", GetType(String))
        dt.Columns.Add("Date_Of_Deposit", GetType(String))

        ' Add data rows
        For Each detail As AISImportDetail In details
            Dim row As DataRow = dt.NewRow()

            ' Map properties with truncation to match database column sizes
            row("IT_Head") = Truncate(detail.IT_Head, 10)
            row("IT_Schedule") = Truncate(detail.IT_Schedule, 50)
            row("Source_Type") = Truncate(detail.Source_Type, 50)
            row("Source_Name") = Truncate(detail.Source_Name, 200)
            row("Source_PAN") = Truncate(detail.Source_PAN, 10)
            row("Source_TAN") = Truncate(detail.Source_TAN, 20)
            row("Section_Code") = Truncate(detail.Section_Code, 20)
            row("Unique_Ref_No") = Truncate(detail.Unique_Ref_No, 50)
            row("Remarks") = Truncate(detail.Remarks, 500)
            row("Transaction_Date") = FormatDate(detail.Transaction_Date)
            ' Amount and TDS_Deducted are copied as they are, so a zero stays zero. The optional
            ' amounts further down turn zero or negative values into DBNull instead.
            row("Amount") = detail.Amount
            row("TDS_Deducted") = detail.TDS_Deducted
            row("AIS_Part") = Truncate(detail.AIS_Part, 10)
            row("Information_Code") = Truncate(detail.Information_Code, 30)
            row("Income_Head") = Truncate(detail.Income_Head, 10)
            row("Income_Sub_Head") = Truncate(detail.Income_Sub_Head, 30)
            ' Status falls back to AIS_Status when Status is null or empty, so either parser field
            ' can fill the column.
            row("Status") = Truncate(If(String.IsNullOrEmpty(detail.Status), detail.AIS_Status, detail.Status), 20)
            ' The CType to Object gives both branches of If a common type, since a Decimal and
            ' DBNull.Value have none. Zero and negative amounts are stored as DBNull.
            row("Gross_Amount") = If(detail.Gross_Amount > 0, CType(detail.Gross_Amount, Object), DBNull.Value)
            row("Net_Amount") = If(detail.Net_Amount > 0, CType(detail.Net_Amount, Object), DBNull.Value)
            row("Employer_Name") = Truncate(detail.Employer_Name, 200)
            row("Employer_PAN") = Truncate(detail.Employer_PAN, 10)
            row("Employer_TAN") = Truncate(detail.Employer_TAN, 20)
            row("Period_From") = FormatDate(detail.Period_From)
            row("Period_To") = FormatDate(detail.Period_To)
            row("Bank_Name") = Truncate(detail.Bank_Name, 200)
            row("Account_Number") = Truncate(detail.Account_Number, 30)
            row("Account_Type") = Truncate(detail.Account_Type, 20)
            row("Asset_Type") = Truncate(detail.Asset_Type, 30)
            row("Security_Class") = Truncate(detail.Security_Class, 30)
            ' Security_Name is used when Scrip_Name is null or empty.
            row("Scrip_Name") = Truncate(If(String.IsNullOrEmpty(detail.Scrip_Name), detail.Security_Name, detail.Scrip_Name), 200)
            row("ISIN") = Truncate(detail.ISIN, 20)
            row("Quantity") = If(detail.Quantity > 0, CType(detail.Quantity, Object), DBNull.Value)
            row("Buy_Date") = FormatDate(detail.Buy_Date)
            row("Buy_Rate") = If(detail.Buy_Rate > 0, CType(detail.Buy_Rate, Object), DBNull.Value)
            ' Tries Buy_Value, then Cost_Of_Acquisition, then DBNull. For example, Buy_Value 0
            ' with Cost_Of_Acquisition 5000 stores 5000.
            row("Buy_Value") = If(detail.Buy_Value > 0, CType(detail.Buy_Value, Object), If(detail.Cost_Of_Acquisition > 0, CType(detail.Cost_Of_Acquisition, Object), DBNull.Value))
            ' Transaction_Date stands in when Sale_Date has no value; if neither has one,
            ' FormatDate stores DBNull.
            row("Sale_Date") = FormatDate(If(detail.Sale_Date.HasValue, detail.Sale_Date, detail.Transaction_Date))
            ' Rate is the fallback when Sale_Rate is not positive.
            row("Sale_Rate") = If(detail.Sale_Rate > 0, CType(detail.Sale_Rate, Object), If(detail.Rate > 0, CType(detail.Rate, Object), DBNull.Value))
            ' Amount is used as the sale value only for IT_Head "CG". A record with IT_Head "OS",
            ' Sale_Value 0 and Amount 1000 stores DBNull here.
            row("Sale_Value") = If(detail.Sale_Value > 0, CType(detail.Sale_Value, Object), If(detail.Amount > 0 AndAlso detail.IT_Head = "CG", CType(detail.Amount, Object), DBNull.Value))
            ' Fair_Market_Value fills FMV when FMV itself is not positive.
            row("FMV") = If(detail.FMV > 0, CType(detail.FMV, Object), If(detail.Fair_Market_Value > 0, CType(detail.Fair_Market_Value, Object), DBNull.Value))
            row("Indexed_Cost") = If(detail.Indexed_Cost > 0, CType(detail.Indexed_Cost, Object), DBNull.Value)
            ' Term_Type is used when Holding_Type is null or empty, and the result is cut to 10
            ' characters.
            row("Holding_Type") = Truncate(If(String.IsNullOrEmpty(detail.Holding_Type), detail.Term_Type, detail.Holding_Type), 10)
            row("Transaction_Type") = Truncate(detail.Transaction_Type, 20)
            row("Deductor_Name") = Truncate(detail.Deductor_Name, 200)
            row("Deductor_TAN") = Truncate(detail.Deductor_TAN, 20)
            row("Date_Of_Deduction") = FormatDate(detail.Date_Of_Deduction)
            row("Date_Of_Deposit") = FormatDate(detail.Date_Of_Deposit)
            dt.Rows.Add(row)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Truncates string values to match database column sizes
    ''' </summary>
    Private Function Truncate(ByVal value As String, ByVal maxLen As Integer) As Object
        ' Returns Object so the result, either a string or DBNull, can be assigned straight to a
        ' DataRow cell.
        If String.IsNullOrEmpty(value) Then
            Return DBNull.Value
        End If
        ' With maxLen 10, "ABCDEFGHIJKL" comes back as "ABCDEFGHIJ"; strings at or under the limit
        ' are returned whole.
        If value.Length > maxLen Then
            Return value.Substring(0, maxLen)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Formats date values for database insertion, returns DBNull.Value if null
    ''' </summary>
    Private Function FormatDate(ByVal d As Date?) As Object
        If Not d.HasValue Then
            Return DBNull.Value
        End If
        ' Only year, month and day are kept, and any time of day on the value is dropped.
        Return d.Value.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Deletes an AIS import and its details
    ''' </summary>
    ''' <param name="importID">Import ID to delete</param>
    ''' <returns>True if successful</returns>
    Public Function fnDeleteAISImport(ByVal importID As Integer) As Boolean
        ' Deletion is keyed by the given importID and the database name, and the data layer's
        ' result is passed through as is.
        With Dl
            .DBName = strdbname
            .AIS_Import_ID = importID
            Return .fnDeleteAISImport()
        End With
    End Function

    ''' <summary>
    ''' Helper function to truncate strings
    ''' </summary>
    Private Function TruncateString(ByVal value As String, ByVal maxLength As Integer) As Object
        If String.IsNullOrEmpty(value) Then
            Return DBNull.Value
        End If
        If value.Length > maxLength Then
            Return value.Substring(0, maxLength)
        End If
        Return value
    End Function

    ''' <summary>
    ''' Counts and metadata of an AIS file preview
    ''' </summary>
    Public Class PreviewResult
        ''' <summary>
        ''' Defaults are empty strings and zero counts, so a failed preview returns these values
        ''' with only ErrorMessage filled.
        ''' </summary>
        Public Property PAN As String = ""
        Public Property AssessmentYear As String = ""
        Public Property TotalRecords As Integer = 0
        Public Property SalaryCount As Integer = 0
        Public Property CapitalGainsCount As Integer = 0
        Public Property OtherSourcesCount As Integer = 0
        Public Property BusinessCount As Integer = 0
        Public Property InvestmentCount As Integer = 0
        Public Property ErrorMessage As String = ""
    End Class

    ''' <summary>
    ''' Preview import results without saving to database
    ''' </summary>
    ''' <param name="filePath">Path to the AIS file</param>
    ''' <returns>Preview result with counts and metadata</returns>
    Public Function fnPreviewAISFile(ByVal filePath As String) As PreviewResult
        Dim result As New PreviewResult
        Dim details As List(Of AISImportDetail) = Nothing

        ' Unlike the import, nothing is thrown to the caller, who must check ErrorMessage instead.
        ' PAN and year are read before parsing, so they may already be filled when a later step
        ' fails.
        Try
            Dim fileExt As String = Path.GetExtension(filePath).ToLower()

            ' Parse file to get details for counting
            If fileExt = ".json" Then
                result.PAN = AISJSONParser.ExtractPANFromJSON(filePath, JSONPassword)
                result.AssessmentYear = AISJSONParser.ExtractAssessmentYearFromJSON(filePath, JSONPassword)
                details = AISJSONParser.ParseAISJSON(filePath, JSONPassword)
                details = AISJSONParser.DeduplicateDetails(details)
            ElseIf fileExt = ".pdf" Then
                result.PAN = AISPDFParser.ExtractPANFromPDF(filePath, PDFPassword)
                result.AssessmentYear = AISPDFParser.ExtractAssessmentYearFromPDF(filePath, PDFPassword)
                details = AISPDFParser.ParseAISPDF(filePath, PDFPassword)
                details = AISPDFParser.DeduplicateDetails(details)
            Else
                Throw New Exception("Unsupported file format")
            End If

            ' Count by category
            If details IsNot Nothing AndAlso details.Count > 0 Then
                result.TotalRecords = details.Count
                ' Each category counts one IT_Head code, and records with any other code count
                ' only toward TotalRecords. With 10 records, say 4 "SAL", 3 "CG" and 3 under
                ' another code, the category counts sum to 7.
                result.SalaryCount = details.Where(Function(d) d.IT_Head = "SAL").Count()
                result.CapitalGainsCount = details.Where(Function(d) d.IT_Head = "CG").Count()
                result.OtherSourcesCount = details.Where(Function(d) d.IT_Head = "OS").Count()
                result.BusinessCount = details.Where(Function(d) d.IT_Head = "BP").Count()
                result.InvestmentCount = details.Where(Function(d) d.IT_Head = "INV").Count()
            Else
                result.TotalRecords = 0
            End If

        Catch ex As Exception
            ' Only the message is kept; the exception type and stack trace are discarded.
            result.ErrorMessage = ex.Message
        End Try

        Return result
    End Function

End Class
