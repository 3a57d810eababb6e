' Saves, lists, reads and deletes income tax computations, and stores one imported AIS snapshot
' per company and assessment year. Each public function opens the shared conn only when it is
' closed, builds SQL text from instance fields such as intCompanyId, strAsstYear and strTaxRegime,
' runs it through SqlHelper, and closes conn in Finally, so callers must set those fields before
' calling. The computation functions call brarevo stored procedures or read IT_Computation_Header,
' and rethrow failures as a new Exception whose message starts with the action name.
' fnSaveAISImport runs in one transaction: it reuses or creates the header row, clears its old
' details, then inserts one detail row for each row of AIS_Details, with values formatted by the
' three private helpers.
Imports System.Data.SqlClient
Imports System.Text
Imports libDAAB

Partial Public Class clsDataLayer


    ''' <summary>
    ''' Sends the whole computation held in the instance fields to Usp_SaveTaxComputation and
    ''' returns the Comp_ID that the procedure leaves in its OUTPUT parameter. intCompID seeds that
    ''' parameter before the call. The function returns 0 when no result row comes back.
    ''' </summary>
    Public Function fnSaveComputation(intCompID As Integer) As Integer
        Dim intSavedCompID As Integer = 0
        Try
            ' The connection is attached and opened only when closed. Because Finally always
            ' closes it, conn never stays open between calls to this class.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strRemarksSql As String
            ' An empty or Nothing remark is sent as an unquoted SQL NULL. Otherwise it becomes a
            ' quoted literal with each single quote doubled, so it's becomes 'it''s'.
            If String.IsNullOrEmpty(strRemarks) Then
                strRemarksSql = "NULL"
            Else
                strRemarksSql = "'" & Replace(strRemarks, "'", "''") & "'"
            End If

            ' The batch declares @SavedCompID, seeds it with intCompID, passes it as OUTPUT, then
            ' SELECTs it, so the ID returns as a result set and not through a parameter object.
            ' The date uses dd-MMM-yyyy with the invariant culture, so 5 March 2024 is always sent
            ' as '05-Mar-2024' whatever the thread culture. Booleans go as 1 or 0 through IIf, and
            ' amounts as fnSqlNumber text.
            strSql = "DECLARE @SavedCompID INT; " & _
                     "SET @SavedCompID = " & CStr(intCompID) & "; " & _
                     "EXEC brarevo.Usp_SaveTaxComputation " & _
                     "@Comp_ID = @SavedCompID OUTPUT, " & _
                     "@ComID = " & CStr(intCompanyId) & ", " & _
                     "@AsOnDate = '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                     "@Asst_Year = '" & Replace(strAsstYear, "'", "''") & "', " & _
                     "@Financial_Year = '" & Replace(strFinancialYear, "'", "''") & "', " & _
                     "@Tax_Regime = '" & Replace(strTaxRegime, "'", "''") & "', " & _
                     "@Age_Category = '" & Replace(strAgeCategory, "'", "''") & "', " & _
                     "@Is_Male = " & CStr(IIf(blnIsMale, 1, 0)) & ", " & _
                     "@Is_Female = " & CStr(IIf(blnIsFemale, 1, 0)) & ", " & _
                     "@Is_Senior = " & CStr(IIf(blnIsSenior, 1, 0)) & ", " & _
                     "@Is_Super_Senior = " & CStr(IIf(blnIsSuperSenior, 1, 0)) & ", " & _
                     "@Allow_Loss_SetOff = " & CStr(IIf(blnAllowLossSetOff, 1, 0)) & ", " & _
                     "@Income_From_Salary = " & fnSqlNumber(decIncome_From_Salary) & ", " & _
                     "@Std_Deduction = " & fnSqlNumber(decStd_Deduction) & ", " & _
                     "@Net_Salary = " & fnSqlNumber(decNet_Salary) & ", " & _
                     "@Income_From_Business = " & fnSqlNumber(decIncome_From_Business) & ", " & _
                     "@STCG_111A = " & fnSqlNumber(decSTCG_111A) & ", " & _
                     "@LTCG_112A = " & fnSqlNumber(decLTCG_112A) & ", " & _
                     "@Income_From_Other_Sources = " & fnSqlNumber(decIncome_From_Other_Sources) & ", " & _
                     "@Gross_Total_Income = " & fnSqlNumber(decGross_Total_Income) & ", " & _
                     "@Total_VIA_Deductions = " & fnSqlNumber(decTotal_VIA_Deductions) & ", " & _
                     "@Total_Income_Before_Round = " & fnSqlNumber(decTotal_Income_Before_Round) & ", " & _
                     "@Total_Income_Rounded = " & fnSqlNumber(decTotal_Income_Rounded) & ", " & _
                     "@Normal_Income_For_Tax = " & fnSqlNumber(decNormal_Income_For_Tax) & ", " & _
                     "@Slab_Tax = " & fnSqlNumber(decSlab_Tax) & ", " & _
                     "@Tax_STCG_111A = " & fnSqlNumber(decTax_STCG_111A) & ", " & _
                     "@Tax_LTCG_112A = " & fnSqlNumber(decTax_LTCG_112A) & ", " & _
                     "@Rebate_87A = " & fnSqlNumber(decRebate_87A) & ", " & _
                     "@Surcharge = " & fnSqlNumber(decSurcharge) & ", " & _
                     "@Cess = " & fnSqlNumber(decCess) & ", " & _
                     "@Total_Tax = " & fnSqlNumber(decTotal_Tax) & ", " & _
                     "@TDS_Others = " & fnSqlNumber(decTDS_Others) & ", " & _
                     "@Advance_Tax = " & fnSqlNumber(decAdvance_Tax) & ", " & _
                     "@Self_Assessment_Tax = " & fnSqlNumber(decSelf_Assessment_Tax) & ", " & _
                     "@Total_Prepaid_Taxes = " & fnSqlNumber(decTotal_Prepaid_Taxes) & ", " & _
                     "@Tax_Before_Interest = " & fnSqlNumber(decTax_Before_Interest) & ", " & _
                     "@Refund_Due = " & fnSqlNumber(decRefund_Due) & ", " & _
                     "@Balance_Tax_Payable = " & fnSqlNumber(decBalance_Tax_Payable) & ", " & _
                     "@LTCG_Loss_CarryForward = " & fnSqlNumber(decLTCG_Loss_CarryForward) & ", " & _
                     "@STCG_Loss_CarryForward = " & fnSqlNumber(decSTCG_Loss_CarryForward) & ", " & _
                     "@User_ID = '" & Replace(strUser_ID, "'", "''") & "', " & _
                     "@Remarks = " & strRemarksSql & "; " & _
                     "SELECT @SavedCompID AS Comp_ID;"

            ' Any result sets the procedure returns come before the closing SELECT, so the last
            ' table is the one that holds Comp_ID.
            Dim dtsSaved As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If Not dtsSaved Is Nothing AndAlso dtsSaved.Tables.Count > 0 Then
                Dim dtOutput As DataTable = dtsSaved.Tables(dtsSaved.Tables.Count - 1)
                If dtOutput.Rows.Count > 0 Then
                    ' CInt fails on a DBNull Comp_ID, and that failure reaches the Catch below.
                    intSavedCompID = CInt(dtOutput.Rows(0)("Comp_ID"))
                End If
            End If

            Return intSavedCompID
        Catch ex As Exception
            ' Only the message of the inner exception is kept. Callers get a plain Exception with
            ' neither the original type nor its stack trace.
            Throw New Exception("Error saving computation: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Returns the header row for one Comp_ID as a DataSet. If no row matches, the table is empty.
    ''' The query does not filter by company or Is_Active.
    ''' </summary>
    Public Function fnGetComputationHeaderByID(compID As Integer) As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "SELECT Co_ID, Asst_Year, Tax_Regime, Age_Category, " & _
                     "Is_Male, Is_Female, Is_Senior, Is_Super_Senior, Allow_Loss_SetOff, " & _
                     "Remarks, Created_Date " & _
                     "FROM brarevo.IT_Computation_Header " & _
                     "WHERE Comp_ID = " & CStr(compID)

            ' The Finally closes conn after the DataSet is filled; ExecuteDataset returns data
            ' that no longer needs the connection.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception("Error getting computation header: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the active saved computations for the current company and assessment year, newest
    ''' first, with each regime and its Total_Tax. Comp_ID DESC breaks ties when two rows share a
    ''' Created_Date.
    ''' </summary>
    Public Function fnGetSavedComputationRegimes() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "SELECT Comp_ID, Tax_Regime, Total_Tax, Created_Date " & _
                     "FROM brarevo.IT_Computation_Header " & _
                     "WHERE Co_ID = " & CStr(intCompanyId) & " " & _
                     "AND Asst_Year = '" & Replace(strAsstYear, "'", "''") & "'" & _
                     " AND Is_Active = 1" & _
                     " ORDER BY Created_Date DESC, Comp_ID DESC"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception("Error getting saved computation regimes: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads the saved computation matching the current company, assessment year and tax regime by
    ''' calling Usp_GetSavedComputation. The DataSet is returned exactly as the procedure shapes it.
    ''' </summary>
    Public Function fnGetSavedComputation() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "EXEC brarevo.Usp_GetSavedComputation " & _
                     "@ComID = " & CStr(intCompanyId) & ", " & _
                     "@Asst_Year = '" & Replace(strAsstYear, "'", "''") & "', " & _
                     "@Tax_Regime = '" & Replace(strTaxRegime, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception("Error getting saved computation: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True whenever Usp_DeleteComputation runs without raising an error, and throws
    ''' otherwise. The result does not reflect how many rows were affected, so an unknown Comp_ID
    ''' still yields True unless the procedure raises.
    ''' </summary>
    Public Function fnDeleteComputation(intCompID As Integer) As Boolean
        Dim blnDeleted As Boolean = False
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "EXEC brarevo.Usp_DeleteComputation " & _
                     "@Comp_ID = " & CStr(intCompID) & ", " & _
                     "@User_ID = '" & Replace(strUser_ID, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            blnDeleted = True

            Return blnDeleted
        Catch ex As Exception
            Throw New Exception("Error deleting computation: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetComputationList(Optional strAsstYearFilter As String = Nothing, Optional dtFromDate As Date? = Nothing, Optional dtToDate As Date? = Nothing) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strAsstYearFilterSql As String
            If String.IsNullOrEmpty(strAsstYearFilter) Then
                strAsstYearFilterSql = "NULL"
            Else
                strAsstYearFilterSql = "'" & Replace(strAsstYearFilter, "'", "''") & "'"
            End If
            Dim strFromDateSql As String
            ' Dates use the same invariant dd-MMM-yyyy form as fnSaveComputation. A from-date of 1
            ' April 2024 is sent as '01-Apr-2024'.
            If dtFromDate.HasValue Then
                strFromDateSql = "'" & dtFromDate.Value.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                strFromDateSql = "NULL"
            End If
            Dim strToDateSql As String
            If dtToDate.HasValue Then
                strToDateSql = "'" & dtToDate.Value.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                strToDateSql = "NULL"
            End If

            strSql = "EXEC brarevo.Usp_GetComputationList " & _
                     "@ComID = " & CStr(intCompanyId) & ", " & _
                     "@Asst_Year = " & strAsstYearFilterSql & ", " & _
                     "@From_Date = " & strFromDateSql & ", " & _
                     "@To_Date = " & strToDateSql

            ' Only the first result table is returned. If the procedure returns no table, the
            ' index error is wrapped by the Catch like any other failure.
            Dim dtComputations As DataTable = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

            Return dtComputations
        Catch ex As Exception
            Throw New Exception("Error getting computation list: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' This property and the three below read and write the fields that fnSaveAISImport uses. Set
    ''' them before calling it.
    ''' </summary>
    Public Property AIS_Import_ID() As Integer
        Get
            Return intAISImportID
        End Get
        Set(ByVal value As Integer)
            intAISImportID = value
        End Set
    End Property

    Public Property Import_File_Name() As String
        Get
            Return strImportFileName
        End Get
        Set(ByVal value As String)
            strImportFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Total_Records is written to the header as given. It is not checked against the row count of
    ''' AIS_Details.
    ''' </summary>
    Public Property Total_Records() As Integer
        Get
            Return intTotalRecords
        End Get
        Set(ByVal value As Integer)
            intTotalRecords = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the DataTable reference itself, so later changes to that table before
    ''' fnSaveAISImport runs are saved too.
    ''' </summary>
    Public Property AIS_Details() As DataTable
        Get
            Return dtAISDetails
        End Get
        Set(ByVal value As DataTable)
            dtAISDetails = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps a single active AIS snapshot per company and assessment year and returns the header
    ''' ID. An existing active header is reused and its details replaced; otherwise a new header is
    ''' inserted. All statements share one transaction, so on any error nothing is saved and the
    ''' previous snapshot stays.
    ''' </summary>
    Public Function fnSaveAISImport() As Integer
        Dim intImportID As Integer = 0
        Dim tran As SqlTransaction = Nothing
        Dim strLocalSql As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Every statement below must use tran. A command sent on conn without it fails while
            ' this transaction is open.
            tran = conn.BeginTransaction("AIS Snapshot Save")

            ' ExecuteScalar returns only the first column of the first row, so if several active
            ' headers match, only that first one is reused.
            strLocalSql = "SELECT AIS_Import_ID FROM brarevo.IT_AIS_Import_Header " & _
                          "WHERE Co_ID = " & intCompanyId & " " & _
                          "AND Asst_Year = " & SqlValue(strAsstYear) & " " & _
                          "AND Is_Active = 1"

            Dim objResult As Object = SqlHelper.ExecuteScalar(tran, CommandType.Text, strLocalSql)

            ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is null.
            ' Both lead to a new header being inserted.
            If objResult IsNot Nothing AndAlso objResult IsNot DBNull.Value Then
                intImportID = CInt(objResult)

                ' The old details are deleted before the new ones go in, so a re-import replaces
                ' the snapshot and does not add to it.
                strLocalSql = "DELETE FROM brarevo.IT_AIS_Import_Details WHERE AIS_Import_ID = " & intImportID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strLocalSql)

                strLocalSql = "UPDATE brarevo.IT_AIS_Import_Header SET " & _
                              "Import_Date = GETDATE(), " & _
                              "Import_File_Name = " & SqlValue(strImportFileName) & ", " & _
                              "Total_Records = " & intTotalRecords & ", " & _
                              "Import_By = " & SqlValue(strUserID) & " " & _
                              "WHERE AIS_Import_ID = " & intImportID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strLocalSql)
            Else
                ' The assessment year is written to both Asst_Year and Assessment_Year.
                ' SCOPE_IDENTITY returns the identity created in this batch, and CInt turns its
                ' numeric result into the new ID.
                strLocalSql = "INSERT INTO brarevo.IT_AIS_Import_Header (" & _
                              "Co_ID, Asst_Year, Import_Date, Import_File_Name, PAN, Assessment_Year, " & _
                              "Total_Records, Import_By, Is_Active) " & _
                              "VALUES (" & _
                              intCompanyId & ", " & _
                              SqlValue(strAsstYear) & ", " & _
                              "GETDATE(), " & _
                              SqlValue(strImportFileName) & ", " & _
                              SqlValue(strPan) & ", " & _
                              SqlValue(strAsstYear) & ", " & _
                              intTotalRecords & ", " & _
                              SqlValue(strUserID) & ", 1); " & _
                              "SELECT SCOPE_IDENTITY()"
                intImportID = CInt(SqlHelper.ExecuteScalar(tran, CommandType.Text, strLocalSql))
            End If

            ' With a Nothing or empty AIS_Details, the header is still written and committed, and
            ' its old details stay deleted.
            If dtAISDetails IsNot Nothing AndAlso dtAISDetails.Rows.Count > 0 Then
                Dim intRowCount As Integer = 0
                For Each dr As DataRow In dtAISDetails.Rows
                    intRowCount = intRowCount + 1
                    ' A new StringBuilder is made for each row, so each INSERT statement holds
                    ' exactly one row.
                    Dim sb As New StringBuilder

                    sb.AppendLine("INSERT INTO brarevo.IT_AIS_Import_Details (")
                    sb.AppendLine("  AIS_Import_ID, IT_Head, IT_Schedule, Source_Type, Source_Name,")
                    sb.AppendLine("  Source_PAN, Source_TAN, Transaction_Date, Amount, TDS_Deducted,")
                    sb.AppendLine("  Section_Code, Unique_Ref_No, Remarks,")
                    sb.AppendLine("  AIS_Part, Information_Code, Income_Head, Income_Sub_Head, Status,")
                    sb.AppendLine("  Gross_Amount, Net_Amount,")
                    sb.AppendLine("  Employer_Name, Employer_PAN, Employer_TAN, Period_From, Period_To,")
                    sb.AppendLine("  Bank_Name, Account_Number, Account_Type,")
                    sb.AppendLine("  Asset_Type, Security_Class, Scrip_Name, ISIN, Quantity,")
                    sb.AppendLine("  Buy_Date, Buy_Rate, Buy_Value, Sale_Date, Sale_Rate, Sale_Value,")
                    sb.AppendLine("  FMV, Indexed_Cost, Holding_Type, Transaction_Type,")
                    sb.AppendLine("  Deductor_Name, Deductor_TAN, Date_Of_Deduction, Date_Of_Deposit")
                    sb.AppendLine(") VALUES (")

                    ' The header ID is appended as a bare number so that every detail row points
                    ' at the header chosen above.
                    sb.Append(intImportID & ", ")
                    sb.Append(SqlValue(GetValue(dr, "IT_Head")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "IT_Schedule")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Source_Type")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Source_Name")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Source_PAN")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Source_TAN")) & ", ")
                    sb.Append(GetDateValue(dr, "Transaction_Date") & ", ")
                    sb.Append(GetDecimalValue(dr, "Amount") & ", ")
                    sb.Append(GetDecimalValue(dr, "TDS_Deducted") & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Section_Code")) & ", ")

                    ' A blank Unique_Ref_No falls back to AIS| plus the row's IT_Head.
                    Dim strUniqueRef As String = GetValue(dr, "Unique_Ref_No")
                    If String.IsNullOrEmpty(strUniqueRef) Then
                        strUniqueRef = "AIS|" & GetValue(dr, "IT_Head")
                    End If
                    ' The stored reference is import ID, source reference and the 1-based row
                    ' number padded to five digits. Row 3 of import 42 with an empty reference and
                    ' IT_Head Salary gives 42|AIS|Salary|00003. The row number keeps references
                    ' distinct within one import even when source references repeat. PadLeft never
                    ' truncates, so row 100000 keeps all six digits.
                    Dim strImportUniqueRef As String = intImportID.ToString() & "|" & strUniqueRef & "|" & intRowCount.ToString().PadLeft(5, "0"c)
                    sb.Append(SqlValue(strImportUniqueRef) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Remarks")) & ", ")

                    sb.Append(SqlValue(GetValue(dr, "AIS_Part")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Information_Code")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Income_Head")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Income_Sub_Head")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Status")) & ", ")
                    sb.Append(GetDecimalValue(dr, "Gross_Amount") & ", ")
                    sb.Append(GetDecimalValue(dr, "Net_Amount") & ", ")

                    sb.Append(SqlValue(GetValue(dr, "Employer_Name")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Employer_PAN")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Employer_TAN")) & ", ")
                    sb.Append(GetDateValue(dr, "Period_From") & ", ")
                    sb.Append(GetDateValue(dr, "Period_To") & ", ")

                    sb.Append(SqlValue(GetValue(dr, "Bank_Name")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Account_Number")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Account_Type")) & ", ")

                    sb.Append(SqlValue(GetValue(dr, "Asset_Type")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Security_Class")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Scrip_Name")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "ISIN")) & ", ")
                    sb.Append(GetDecimalValue(dr, "Quantity") & ", ")
                    sb.Append(GetDateValue(dr, "Buy_Date") & ", ")
                    sb.Append(GetDecimalValue(dr, "Buy_Rate") & ", ")
                    sb.Append(GetDecimalValue(dr, "Buy_Value") & ", ")
                    sb.Append(GetDateValue(dr, "Sale_Date") & ", ")
                    sb.Append(GetDecimalValue(dr, "Sale_Rate") & ", ")
                    sb.Append(GetDecimalValue(dr, "Sale_Value") & ", ")
                    sb.Append(GetDecimalValue(dr, "FMV") & ", ")
                    sb.Append(GetDecimalValue(dr, "Indexed_Cost") & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Holding_Type")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Transaction_Type")) & ", ")

                    sb.Append(SqlValue(GetValue(dr, "Deductor_Name")) & ", ")
                    sb.Append(SqlValue(GetValue(dr, "Deductor_TAN")) & ", ")
                    sb.Append(GetDateValue(dr, "Date_Of_Deduction") & ", ")
                    sb.Append(GetDateValue(dr, "Date_Of_Deposit"))
                    sb.AppendLine(")")

                    ' Each row's INSERT runs on its own inside the transaction. One failing row
                    ' throws, which rolls back the header change and all rows inserted before it.
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, sb.ToString())
                Next
            End If

            tran.Commit()

            Return intImportID
        Catch ex As Exception
            ' tran stays Nothing if the failure happens before BeginTransaction, and then there is
            ' nothing to roll back.
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
            ' A bare Throw rethrows the original exception with its type and stack trace, unlike
            ' the computation functions above.
            Throw
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed text of a column, or an empty string when the column is absent from the
    ''' table or holds DBNull. A missing source column therefore adds no error to the import.
    ''' </summary>
    Private Function GetValue(ByVal row As DataRow, ByVal columnName As String) As String
        If Not row.Table.Columns.Contains(columnName) Then
            Return ""
        End If
        If IsDBNull(row(columnName)) Then
            Return ""
        End If
        Return row(columnName).ToString().Trim()
    End Function

    ''' <summary>
    ''' Returns an unquoted numeric literal for the INSERT. A missing column, DBNull or text that
    ''' does not parse gives "0", not NULL. Parsing uses the current culture, and output uses the
    ''' invariant culture with two decimals, so 1234.5 becomes 1234.50.
    ''' </summary>
    Private Function GetDecimalValue(ByVal row As DataRow, ByVal columnName As String) As String
        If Not row.Table.Columns.Contains(columnName) Then
            Return "0"
        End If
        If IsDBNull(row(columnName)) Then
            Return "0"
        End If

        Dim decVal As Decimal = 0
        If Decimal.TryParse(row(columnName).ToString(), decVal) Then
            Return decVal.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' Returns a quoted yyyy-MM-dd literal, or an unquoted NULL when the column is missing, DBNull
    ''' or not parseable as a date. The time part is dropped, so a value of 15 July 2023 at 10:30 is
    ''' sent as '2023-07-15'. The text is parsed with the current culture's date rules.
    ''' </summary>
    Private Function GetDateValue(ByVal row As DataRow, ByVal columnName As String) As String
        If Not row.Table.Columns.Contains(columnName) Then
            Return "NULL"
        End If
        If IsDBNull(row(columnName)) Then
            Return "NULL"
        End If

        Dim dtVal As Date
        If Date.TryParse(row(columnName).ToString(), dtVal) Then
            Return "'" & dtVal.ToString("yyyy-MM-dd") & "'"
        End If
        Return "NULL"
    End Function

End Class
