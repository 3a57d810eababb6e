' Reads a company's income-tax data (AIS imports, company details, bank accounts, computation
' header, capital gains, salary, other sources, TDS and loss carry-forward) for an assessment
' year, and deletes AIS import headers. Each query method builds a SQL text query, runs it through
' libDAAB.SqlHelper on the shared conn, and returns the first table. Each opens conn through
' fnAttachConnection when it is closed, and closes it again before returning or when rethrowing,
' so callers cannot rely on conn staying open between calls. The first three methods take their
' keys from class fields that must be set beforehand; the rest take them as parameters. The
' property block keeps the values of one capital-gains transaction on the instance itself.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Math
Imports LibReports.libMessages.clsMessages
Imports SolleTix.Galnelin.BusinessLayer
Imports System.Data.OleDb

Partial Public Class clsDataLayer

#Region " Tab AIS: Upload, Apply & Reconcile "

    ''' <summary>
    ''' Get list of AIS imports for a company
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetAISImportList() As DataTable
        ' The company comes from the intCompanyId field, not a parameter, and the descending
        ' Import_Date sort lists the newest import first. The Finally closes conn whether the
        ' query succeeds or throws, even if conn was already open on entry. There is no Catch, so
        ' errors reach the caller unchanged, without the message prefix the later methods add.
        Try
            ' Each query method begins with this pattern: the user database is attached and opened
            ' only when conn is closed, so a connection that is already open is used as it stands.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This writes the class-level strSql field. The later methods declare a local strSql
            ' that hides the field, so only the first three methods leave their query text on the
            ' instance.
            strSql = "SELECT AIS_Import_ID, Co_ID, Asst_Year, Import_Date, Import_File_Name, PAN, Total_Records, Import_By FROM brarevo.IT_AIS_Import_Header WHERE Co_ID = " & intCompanyId & " ORDER BY Import_Date DESC"
            Dim dsData As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ' When no rows match, Tables(0) still carries the query's columns, so callers get a
            ' zero-row table rather than Nothing.
            Return dsData.Tables(0)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get AIS import details (raw data) for a company and assessment year
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetAISImportDetails() As DataTable
        ' Like the list method, it reads its keys from fields and relies on Finally to close conn.
        ' It selects D.*, so the returned columns follow the detail table's definition rather than
        ' a fixed list.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Returns only the rows of the latest import (highest AIS_Import_ID) for the company and
            ' year. Uses the intCompanyId and strAsstYear fields, which must be set first.
            strSql = "SELECT D.* FROM brarevo.IT_AIS_Import_Details D INNER JOIN brarevo.IT_AIS_Import_Header H ON D.AIS_Import_ID = H.AIS_Import_ID WHERE H.Co_ID = " & intCompanyId & " AND H.Asst_Year = '" & Replace(strAsstYear, "'", "''") & "' AND H.AIS_Import_ID = (SELECT MAX(H2.AIS_Import_ID) FROM brarevo.IT_AIS_Import_Header H2 WHERE H2.Co_ID = H.Co_ID AND H2.Asst_Year = H.Asst_Year) ORDER BY D.IT_Head, D.IT_Schedule"
            Dim dsData As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsData.Tables(0)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Delete an AIS import header
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnDeleteAISImport() As Boolean
        ' blnResult becomes True only after ExecuteNonQuery returns, and the Catch rethrows, so
        ' the method either returns True or throws. The affected-row count is not read, so an ID
        ' with no header row still returns True.
        Dim blnResult As Boolean = False
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The ID comes from the intAISImportID field, which must be set before the call. This
            ' statement removes only the header row.
            strSql = "DELETE FROM brarevo.IT_AIS_Import_Header WHERE AIS_Import_ID = " & intAISImportID
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            blnResult = True
        Catch ex As Exception
            ' The new exception carries only the original message text behind a prefix.
            Throw New Exception("Error deleting AIS import: " & ex.Message)
        Finally
            conn.Close()
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Turns a value into a SQL literal. Nothing and DBNull become the bare keyword NULL. Anything
    ''' else goes through ToString, has each single quote doubled, and is wrapped in quotes, so it's
    ''' becomes 'it''s'. The number 12.5 becomes the quoted text '12.5', so numbers and dates are
    ''' always sent as strings in the format the current culture gives them.
    ''' </summary>
    Private Function SqlValue(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then
            Return "NULL"
        End If
        Dim s As String = value.ToString().Replace("'", "''")
        Return "'" & s & "'"
    End Function

    ''' <summary>
    ''' The parameter intCompanyId hides the class field of the same name, so this method queries
    ''' the id passed in and ignores the field. Unlike the first three methods, it closes conn
    ''' explicitly after the query and in the Catch instead of in a Finally.
    ''' </summary>
    Public Function fnGetCompanyData(ByVal intCompanyId As Integer) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Each address part is wrapped in ISNULL so that one NULL part does not turn the whole
            ' concatenation into NULL, but the separating spaces stay. With Address1 'A', City
            ' 'Pune' and every other part NULL, CO_ADDRESS is 'A    Pune  ': four spaces, then two
            ' trailing ones. The birth date passes through brarevo.convertdate and keeps the name
            ' Co_BirthDate.
            Dim strSql As String = "SELECT CO_Id, CO_Name, ISNULL(CO_Address1,'') + ' ' + ISNULL(CO_Address2,'') + ' ' + ISNULL(CO_Address3,'') + ' ' + ISNULL(CO_Address4,'') + ' ' + ISNULL(CO_City,'') + ' ' + ISNULL(CO_PinCode,'') + ' ' + ISNULL(CO_State,'') AS CO_ADDRESS, CO_GENDER, AADHAR_NO, MOBILE, FATHER_NAME, WARD, RES_STATUS, AGE_CATEGORY, brarevo.convertdate(CO_BirthDate) as Co_BirthDate, CO_Email, CO_Pan FROM brarevo.Company_Master WHERE CO_Id = " & intCompanyId
            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()
            ' A missing dataset or table yields a new DataTable with no columns. That differs from
            ' a zero-row result, which still has the query's columns; callers checking column
            ' names must allow for both.
            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If
        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            ' Errors are rethrown with context.
            Throw New Exception("Error getting company data: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works in two round trips on one open connection. It first finds the highest AIS_Import_ID
    ''' for the company and year, then reads that import's detail rows with a fixed column list,
    ''' ordered by head and transaction date. Both keys come from the parameters, which hide the
    ''' fields of the same names. Unlike fnGetAISRawDataForExport, the header lookup ignores
    ''' Is_Active.
    ''' </summary>
    Public Function fnGetAISData(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' MAX over no matching rows still returns one row, holding NULL, so a company with no
            ' import for the year shows up as DBNull in the check below rather than as zero rows.
            ' With imports 3 and 7, the value is 7.
            Dim strSql As String = "SELECT MAX(AIS_Import_ID) AS AIS_Import_ID FROM brarevo.IT_AIS_Import_Header WHERE Co_ID = " & intCompanyId & " AND Asst_Year = '" & strAsstYear.Replace("'", "''") & "'"
            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ' If the query returns no table, the Tables(0) lookup throws, and the Catch below
            ' rethrows it with context.
            If dsResult Is Nothing OrElse dsResult.Tables(0).Rows.Count = 0 OrElse IsDBNull(dsResult.Tables(0).Rows(0)("AIS_Import_ID")) Then
                ' Closing before this early return keeps conn from staying open when there is
                ' nothing to read.
                conn.Close()
                Return New DataTable()
            End If
            ' This local intAISImportID hides the field of the same name, so the field keeps its
            ' value and fnDeleteAISImport does not see the ID found here.
            Dim intAISImportID As Integer = CInt(dsResult.Tables(0).Rows(0)("AIS_Import_ID"))
            ' The ID is an Integer from the database, so it is concatenated without quotes.
            Dim strDetailSql As String = "SELECT [AIS_Detail_ID], [AIS_Import_ID], [IT_Head], [IT_Schedule], [Source_Type], [Source_Name], [Source_PAN], [Source_TAN], [Transaction_Date], [Amount], [TDS_Deducted], [Section_Code], [Unique_Ref_No], [Remarks] FROM brarevo.IT_AIS_Import_Details WHERE AIS_Import_ID = " & intAISImportID & " ORDER BY IT_Head, Transaction_Date"
            Dim dsDetails As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strDetailSql)
            conn.Close()
            If Not dsDetails Is Nothing AndAlso dsDetails.Tables.Count > 0 Then
                Return dsDetails.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            ' Any failure, including a connection error, is rethrown with context.
            Throw New Exception("Error getting AIS data: " & ex.Message)
        End Try
    End Function
    ' Get saved bank accounts for a company
    Public Function fnGetBankAccounts(ByVal intCompanyId As Integer) As DataTable
        ' Sorting Is_Refund_Account descending puts the higher flag values first, then orders by
        ' bank name within each group. A company with no accounts gets a zero-row table with these
        ' eight columns.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSql As String = "SELECT [Bank_ID], [Co_ID], [Bank_Name], [Branch_Name], [IFSC_Code], [Account_Type], [Account_Number], [Is_Refund_Account] FROM brarevo.IT_Bank_Accounts " & "WHERE Co_ID = " & intCompanyId & " " & "ORDER BY Is_Refund_Account DESC, Bank_Name"

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            ' Failures are rethrown with context.
            Throw New Exception("Error getting bank accounts: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The lookup key is Comp_ID, not the company. An unknown Comp_ID gives a zero-row table with
    ''' the Co_ID, Asst_Year and Tax_Regime columns, not an error.
    ''' </summary>
    Public Function fnGetComputationHeader(ByVal intCompID As Integer) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The integer key is concatenated unquoted, like the other numeric keys in these
            ' methods.
            Dim strSql As String = "SELECT Co_ID, Asst_Year, Tax_Regime " & "FROM brarevo.IT_Computation_Header " & "WHERE Comp_ID = " & intCompID

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting computation header: " & ex.Message)
        End Try
    End Function

    ' Get all capital gains transactions for an assessment year
    Public Function fnGetCapitalGainsTransactions(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        ' CG_ID is the second sort key, so two sales on the same date come back in ascending CG_ID
        ' order.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Several columns are renamed (FMV, Holding_Type) and both dates pass through
            ' brarevo.convertdate. Callers must read these alias names, not the table column
            ' names. Only active rows are returned.
            Dim strSql As String = "SELECT   CG_ID, " & "  Scrip_Name, " & "  ISIN, " & "  Quantity, " & "  brarevo.convertdate(Buy_Date) AS Buy_Date, " & "  Buy_Rate, " & "  Buy_Value, " & "  brarevo.convertdate(Sale_Date) AS Sale_Date, " & "  Sale_Rate, " & "  Sale_Value, " & "  FMV_31Jan2018 AS FMV, " & "  Holding_Period_Type AS Holding_Type, " & "  Gain_Type, " & "  Gross_Gain, " & "  Gross_Loss, " & "  Net_Taxable_Gain, " & "  Net_Loss " & "FROM brarevo.IT_Capital_Gains_Details " & "WHERE Co_ID = " & intCompanyId & " " & "AND Asst_Year = '" & strAsstYear.Replace("'", "''") & "' " & " AND Is_Active = 1 " & "ORDER BY Sale_Date, CG_ID"

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting capital gains transactions: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get raw AIS import details for Excel export with ALL original AIS fields
    ''' </summary>
    ''' <param name="intCompanyId"></param>
    ''' <param name="strAsstYear"></param>
    ''' <returns>DataTable with all raw AIS data including AIS_Part, Information_Code, Income_Head, Income_Sub_Head, Status, Employer/Deductor details, Broker/Trade details, etc.</returns>
    Public Function fnGetAISRawDataForExport(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        ' Uses the same two-step lookup as fnGetAISData, but the MAX considers only headers with
        ' Is_Active = 1, so the two methods can pick different imports. With import 7 inactive and
        ' import 5 active, this exports import 5's rows while fnGetAISData returns import 7's. The
        ' detail query adds the wider AIS column set for export.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Get latest AIS Import ID
            Dim strSql As String = "SELECT MAX(H.AIS_Import_ID) AS AIS_Import_ID " & "FROM brarevo.IT_AIS_Import_Header H " & "WHERE H.Co_ID = " & intCompanyId & " AND H.Asst_Year = '" & strAsstYear.Replace("'", "''") & "' " & " AND H.Is_Active = 1"

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' When no active header exists, the MAX row holds NULL, so conn is closed and an empty
            ' DataTable with no columns is returned.
            If dsResult Is Nothing OrElse dsResult.Tables(0).Rows.Count = 0 OrElse IsDBNull(dsResult.Tables(0).Rows(0)("AIS_Import_ID")) Then
                conn.Close()
                Return New DataTable()
            End If

            Dim intAISImportID As Integer = CInt(dsResult.Tables(0).Rows(0)("AIS_Import_ID"))

            ' Get ALL raw details with complete AIS structure
            Dim strDetailSql As String = "SELECT " & "  D.AIS_Detail_ID, " & "  D.IT_Head, " & "  D.IT_Schedule, " & "  D.Source_Type, " & "  D.Source_Name, " & "  D.Source_PAN, " & "  D.Source_TAN, " & "  D.Transaction_Date, " & "  D.Amount, " & "  D.TDS_Deducted, " & "  D.Section_Code, " & "  D.Unique_Ref_No, " & "  D.AIS_Part, " & "  D.Information_Code, " & "  D.Income_Head, " & "  D.Income_Sub_Head, " & "  D.Status, " & "  D.Gross_Amount, " & "  D.Net_Amount, " & "  D.Employer_Name, " & "  D.Employer_PAN, " & "  D.Employer_TAN, " & "  D.Period_From, " & "  D.Period_To, " & "  D.Bank_Name, " & "  D.Account_Number, " & "  D.Account_Type, " & "  D.Asset_Type, " & "  D.Security_Class, " & "  D.Scrip_Name, " & "  D.ISIN, " & "  D.Quantity, " & "  D.Buy_Date, " & "  D.Buy_Rate, " & "  D.Buy_Value, " & "  D.Sale_Date, " & "  D.Sale_Rate, " & "  D.Sale_Value, " & "  D.FMV, " & "  D.Indexed_Cost, " & "  D.Holding_Type, " & "  D.Transaction_Type, " & "  D.Deductor_Name, " & "  D.Deductor_TAN, " & "  D.Date_Of_Deduction, " & "  D.Date_Of_Deposit, " & "  D.Remarks " & "FROM brarevo.IT_AIS_Import_Details D " & "WHERE D.AIS_Import_ID = " & intAISImportID & " " & "ORDER BY D.IT_Head, D.Transaction_Date, D.AIS_Detail_ID"

            ' AIS_Detail_ID as the last sort key gives rows that share a head and a transaction
            ' date a fixed order, so repeated exports list them the same way.
            Dim dsDetails As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strDetailSql)
            conn.Close()

            If Not dsDetails Is Nothing AndAlso dsDetails.Tables.Count > 0 Then
                Return dsDetails.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting AIS raw data: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get ALL salary details with complete information for Excel export
    ''' </summary>
    ''' <param name="intCompanyId"></param>
    ''' <param name="strAsstYear"></param>
    ''' <returns>DataTable with all salary details</returns>
    Public Function fnGetSalaryDetailsForExport(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        ' Only active rows for the company and year are read. Sorting Is_Primary_Employer
        ' descending lists the primary employer first, then the others by name. Amounts such as
        ' Gross_Salary and Net_Salary are returned as stored, not recomputed from their
        ' components.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSql As String = "SELECT " & "  Salary_ID, " & "  Employer_Name, " & "  Employer_PAN, " & "  Employer_TAN, " & "  Employer_Address, " & "  Period_From, " & "  Period_To, " & "  Basic_Salary, " & "  DA, " & "  Bonus, " & "  Commission, " & "  Arrears, " & "  Advance_Salary, " & "  HRA, " & "  HRA_Exempt, " & "  HRA_Taxable, " & "  Medical_Allowance, " & "  Conveyance_Allow, " & "  LTA, " & "  LTA_Exempt, " & "  Other_Allowances, " & "  Perquisites_Value, " & "  Profits_In_Lieu, " & "  Total_Sec17, " & "  Entertainment_Allow, " & "  Professional_Tax, " & "  Std_Deduction, " & "  Gross_Salary, " & "  Total_Deductions_16, " & "  Net_Salary, " & "  Form16_Number, " & "  Form16_Date, " & "  Is_Primary_Employer " & "FROM brarevo.IT_Salary_Income_Details " & "WHERE Co_ID = " & intCompanyId & " " & "AND Asst_Year = '" & strAsstYear.Replace("'", "''") & "' " & " AND Is_Active = 1 " & "ORDER BY Is_Primary_Employer DESC, Employer_Name"

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting salary details for export: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get ALL capital gains details with complete information including deductions and exemptions for Excel export
    ''' </summary>
    ''' <param name="intCompanyId"></param>
    ''' <param name="strAsstYear"></param>
    ''' <returns>DataTable with complete capital gains data</returns>
    Public Function fnGetCapitalGainsDetailsForExport(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        ' Unlike fnGetCapitalGainsTransactions, the columns keep their stored names
        ' (FMV_31Jan2018, Holding_Period_Type) and the dates do not pass through
        ' brarevo.convertdate, so code that reads one result cannot read the other by column name.
        ' Buy_Year is computed with YEAR(Buy_Date) and is NULL when Buy_Date is NULL. Sorting by
        ' Gain_Type first keeps each gain type together.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSql As String = "SELECT " & "  CG_ID, " & "  Asset_Type, " & "  Asset_Category, " & "  Scrip_Name, " & "  Scrip_Code, " & "  Symbol, " & "  ISIN, " & "  Scrip_Type, " & "  Quantity, " & "  Buy_Date, " & "  Buy_Rate, " & "  Buy_Value, " & "  Buy_Brokerage, " & "  Buy_STT, " & "  Buy_Other_Charges, " & "  Total_Buy_Cost, " & "  Sale_Date, " & "  Sale_Rate, " & "  Sale_Value, " & "  Sale_Brokerage, " & "  Sale_STT, " & "  Sale_Other_Charges, " & "  Net_Sale_Value, " & "  FMV_31Jan2018, " & "  Use_FMV_As_Cost, " & "  Deemed_Cost, " & "  CII_Purchase_Year, " & "  CII_Sale_Year, " & "  Indexed_Cost, " & "  Holding_Days, " & "  Holding_Period_Type, " & "  Gain_Type, " & "  Tax_Section, " & "  Tax_Rate, " & "  Gross_Gain, " & "  Gross_Loss, " & "  Exemption_Section, " & "  Exemption_Amount, " & "  Net_Taxable_Gain, " & "  Net_Loss, " & "  Loss_SetOff_Amount, " & "  Loss_SetOff_AY, " & "  Is_Bonus_Share, " & "  Is_Rights_Share, " & "  Is_ESOP, " & "  Is_Gift_Inherited, " & "  Previous_Owner_Cost, " & "  Is_Intra_Day, " & "  Is_Off_Market, " & "  Broker_Name, " & "  Total_Acquisition_Cost, " & "  Total_Selling_Expenses, " & "  Is_DTAA_Applicable, " & "  DTAA_Country, " & "  DTAA_Amount, " & "  Acquisition_Year, " & "  YEAR(Buy_Date) AS Buy_Year " & "FROM brarevo.IT_Capital_Gains_Details " & "WHERE Co_ID = " & intCompanyId & " " & "AND Asst_Year = '" & strAsstYear.Replace("'", "''") & "' " & " AND Is_Active = 1 " & "ORDER BY Gain_Type, Sale_Date, CG_ID"

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting capital gains details for export: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get ALL other sources details with complete information for Excel export
    ''' </summary>
    ''' <param name="intCompanyId"></param>
    ''' <param name="strAsstYear"></param>
    ''' <returns>DataTable with all other sources details including interest, dividends, rent, etc.</returns>
    Public Function fnGetOtherSourcesDetailsForExport(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        ' Only active rows are read, grouped by Income_Category and then by Source_Name. Gross,
        ' expense, TDS and net amounts are returned as stored.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSql As String = "SELECT " & "  OS_ID, " & "  Income_Category, " & "  Sub_Category, " & "  Source_Name, " & "  Source_PAN, " & "  Source_TAN, " & "  Bank_Name, " & "  Bank_ID, " & "  Account_Number, " & "  Account_Type, " & "  Company_Name, " & "  Company_PAN, " & "  Dividend_Date, " & "  Dividend_Type, " & "  Client_Name, " & "  Client_PAN, " & "  Invoice_Number, " & "  Invoice_Date, " & "  Transaction_Date, " & "  Gross_Amount, " & "  Expenses, " & "  TDS_Deducted, " & "  Net_Amount, " & "  Exemption_Amount, " & "  Exemption_Section, " & "  Source_Type, " & "  Is_Verified, " & "  Remarks " & "FROM brarevo.IT_Other_Sources_Details " & "WHERE Co_ID = " & intCompanyId & " " & "AND Asst_Year = '" & strAsstYear.Replace("'", "''") & "' " & " AND Is_Active = 1 " & "ORDER BY Income_Category, Source_Name"

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting other sources details for export: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get ALL TDS details with complete information for Excel export
    ''' </summary>
    ''' <param name="intCompanyId"></param>
    ''' <param name="strAsstYear"></param>
    ''' <returns>DataTable with all TDS details</returns>
    Public Function fnGetTDSDetailsForExport(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        ' This filters on Is_Claimed = 1 instead of Is_Active, so unclaimed TDS rows are left out,
        ' and the Is_Claimed column in the result is always 1.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSql As String = "SELECT " & "  TDS_ID, " & "  Deductor_Name, " & "  Deductor_TAN, " & "  Income_Type, " & "  Section_Code, " & "  Income_Amount, " & "  TDS_Deducted, " & "  Quarter, " & "  Date_Of_Deduction, " & "  Date_Of_Deposit, " & "  Source_Type, " & "  Is_Verified, " & "  Is_Claimed, " & "  Remarks " & "FROM brarevo.IT_TDS_Details " & "WHERE Co_ID = " & intCompanyId & " " & "AND Asst_Year = '" & strAsstYear.Replace("'", "''") & "' " & " AND Is_Claimed = 1 " & "ORDER BY Deductor_Name, Date_Of_Deduction"

            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting TDS details for export: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Get loss carry forward details for all loss types
    ''' </summary>
    ''' <param name="intCompanyId"></param>
    ''' <param name="strAsstYear"></param>
    ''' <returns>DataTable with loss carry forward details</returns>
    Public Function fnGetLossCarryForwardDetails(ByVal intCompanyId As Integer, ByVal strAsstYear As String) As DataTable
        ' Builds two selects that share the same five output columns and joins them with UNION ALL
        ' into one table. The result's column names come from the first select. The two halves
        ' filter differently: capital losses by Asst_Year with no active flag, general losses by
        ' Claim_AY with Is_Active = 1.
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Get capital loss carry forward
            Dim strCapitalLossSql As String = "SELECT " & "  'CAPITAL_LOSS' AS Loss_Category, " & "  CG_Type AS Loss_Type, " & "  Amount AS Loss_Amount, " & "  0 AS Loss_Set_Off, " & "  Amount AS Loss_Remaining " & "FROM brarevo.IT_Capital_Loss_CarryForward " & "WHERE Co_ID = " & intCompanyId & " " & "AND Asst_Year = '" & strAsstYear.Replace("'", "''") & "'"

            ' Get general loss carry forward (House Property, Business, Other Sources)
            Dim strGeneralLossSql As String = "SELECT " & "  'GENERAL_LOSS' AS Loss_Category, " & "  Loss_Type, " & "  Original_Loss AS Loss_Amount, " & "  Loss_Set_Off, " & "  Loss_Remaining " & "FROM brarevo.IT_Loss_Carry_Forward " & "WHERE Co_ID = " & intCompanyId & " " & "AND Claim_AY = '" & strAsstYear.Replace("'", "''") & "' " & " AND Is_Active = 1 " & "ORDER BY Loss_Category, Loss_Type"

            ' Union both results
            Dim strSql As String = strCapitalLossSql & " UNION ALL " & strGeneralLossSql

            ' The ORDER BY ending the second select sorts the combined union, so CAPITAL_LOSS rows
            ' come before GENERAL_LOSS rows, and UNION ALL keeps duplicate rows. Capital losses
            ' have no set-off column: a 50000 capital loss comes back as Loss_Amount 50000,
            ' Loss_Set_Off 0 and Loss_Remaining 50000.
            Dim dsResult As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            conn.Close()

            If Not dsResult Is Nothing AndAlso dsResult.Tables.Count > 0 Then
                Return dsResult.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then conn.Close()
            Throw New Exception("Error getting loss carry forward details: " & ex.Message)
        End Try
    End Function

#End Region

#Region " Tab Other Sources: Manual Input "

#Region "TDS to Refundable Accounts - Mapping - Manual Input"


#End Region

#Region "Other Sources Income - Dividend - Manual Input"


#End Region

#Region "Other Sources Income - Interest - Manual Input"


#End Region
#Region "TDS Exempt Section - Manual Input"


#End Region

#End Region
#Region " Tab Losses: Carry Forward From Earlier Years "

#End Region
#Region " Tab Aggregated Schedule"


#End Region

#Region " Tab Tax Summary"


#End Region

#Region " Capital Gains Transaction Properties "

    ''' <summary>
    ''' Each property in this block is a plain get and set over a backing field on this data-layer
    ''' instance, with no validation and no derived values. The instance therefore holds one
    ''' capital-gains transaction at a time, and setting a property again overwrites the earlier
    ''' value.
    ''' </summary>
    Public Property CG_ID() As Integer
        Get
            Return intCG_ID
        End Get
        Set(ByVal value As Integer)
            intCG_ID = value
        End Set
    End Property

    Public Property AssetType() As String
        Get
            Return strAssetType
        End Get
        Set(ByVal value As String)
            strAssetType = value
        End Set
    End Property

    Public Property ScripName() As String
        Get
            Return strScripName
        End Get
        Set(ByVal value As String)
            strScripName = value
        End Set
    End Property

    Public Property ISIN() As String
        Get
            Return strISIN
        End Get
        Set(ByVal value As String)
            strISIN = value
        End Set
    End Property

    Public Property Symbol() As String
        Get
            Return strSymbol
        End Get
        Set(ByVal value As String)
            strSymbol = value
        End Set
    End Property

    Public Property ScripCode() As String
        Get
            Return strScripCode
        End Get
        Set(ByVal value As String)
            strScripCode = value
        End Set
    End Property

    Public Property ScripType() As String
        Get
            Return strScripType
        End Get
        Set(ByVal value As String)
            strScripType = value
        End Set
    End Property

    ''' <summary>
    ''' Quantity is a Decimal, so fractional units can be held. Nothing here derives BuyValue or
    ''' SaleValue from it: setting Quantity 10 and BuyRate 100 leaves BuyValue at whatever was last
    ''' assigned.
    ''' </summary>
    Public Property Quantity() As Decimal
        Get
            Return decQuantity
        End Get
        Set(ByVal value As Decimal)
            decQuantity = value
        End Set
    End Property

    ''' <summary>
    ''' BuyDate is a non-nullable DateTime, so an unset value reads as DateTime's default rather
    ''' than Nothing; callers must tell "not set" apart themselves.
    ''' </summary>
    Public Property BuyDate() As DateTime
        Get
            Return dtBuyDate
        End Get
        Set(ByVal value As DateTime)
            dtBuyDate = value
        End Set
    End Property

    Public Property BuyRate() As Decimal
        Get
            Return decBuyRate
        End Get
        Set(ByVal value As Decimal)
            decBuyRate = value
        End Set
    End Property

    Public Property BuyValue() As Decimal
        Get
            Return decBuyValue
        End Get
        Set(ByVal value As Decimal)
            decBuyValue = value
        End Set
    End Property

    ''' <summary>
    ''' Brokerage, STT and other charges are held separately for each side of the trade, and nothing
    ''' in this block totals them into a cost.
    ''' </summary>
    Public Property BuyBrokerage() As Decimal
        Get
            Return decBuyBrokerage
        End Get
        Set(ByVal value As Decimal)
            decBuyBrokerage = value
        End Set
    End Property

    Public Property BuySTT() As Decimal
        Get
            Return decBuySTT
        End Get
        Set(ByVal value As Decimal)
            decBuySTT = value
        End Set
    End Property

    Public Property BuyOtherCharges() As Decimal
        Get
            Return decBuyOtherCharges
        End Get
        Set(ByVal value As Decimal)
            decBuyOtherCharges = value
        End Set
    End Property

    ''' <summary>
    ''' SaleDate has the same default as BuyDate when unset, and no check ties it to come after
    ''' BuyDate.
    ''' </summary>
    Public Property SaleDate() As DateTime
        Get
            Return dtSaleDate
        End Get
        Set(ByVal value As DateTime)
            dtSaleDate = value
        End Set
    End Property

    Public Property SaleRate() As Decimal
        Get
            Return decSaleRate
        End Get
        Set(ByVal value As Decimal)
            decSaleRate = value
        End Set
    End Property

    Public Property SaleValue() As Decimal
        Get
            Return decSaleValue
        End Get
        Set(ByVal value As Decimal)
            decSaleValue = value
        End Set
    End Property

    Public Property SaleBrokerage() As Decimal
        Get
            Return decSaleBrokerage
        End Get
        Set(ByVal value As Decimal)
            decSaleBrokerage = value
        End Set
    End Property

    Public Property SaleSTT() As Decimal
        Get
            Return decSaleSTT
        End Get
        Set(ByVal value As Decimal)
            decSaleSTT = value
        End Set
    End Property

    Public Property SaleOtherCharges() As Decimal
        Get
            Return decSaleOtherCharges
        End Get
        Set(ByVal value As Decimal)
            decSaleOtherCharges = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a single Decimal that defaults to 0 when never set; no check compares it with the buy
    ''' or sale values.
    ''' </summary>
    Public Property FMV31Jan2018() As Decimal
        Get
            Return decFMV31Jan2018
        End Get
        Set(ByVal value As Decimal)
            decFMV31Jan2018 = value
        End Set
    End Property

    Public Property ExemptionSection() As String
        Get
            Return strExemptionSection
        End Get
        Set(ByVal value As String)
            strExemptionSection = value
        End Set
    End Property

    Public Property ExemptionAmount() As Decimal
        Get
            Return decExemptionAmount
        End Get
        Set(ByVal value As Decimal)
            decExemptionAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The Boolean flags default to False and are independent of each other, so, for example,
    ''' IsBonusShare and IsRightsShare can both be True at once.
    ''' </summary>
    Public Property IsBonusShare() As Boolean
        Get
            Return blnIsBonusShare
        End Get
        Set(ByVal value As Boolean)
            blnIsBonusShare = value
        End Set
    End Property

    Public Property IsRightsShare() As Boolean
        Get
            Return blnIsRightsShare
        End Get
        Set(ByVal value As Boolean)
            blnIsRightsShare = value
        End Set
    End Property

    Public Property IsESOP() As Boolean
        Get
            Return blnIsESOP
        End Get
        Set(ByVal value As Boolean)
            blnIsESOP = value
        End Set
    End Property

    Public Property IsGiftInherited() As Boolean
        Get
            Return blnIsGiftInherited
        End Get
        Set(ByVal value As Boolean)
            blnIsGiftInherited = value
        End Set
    End Property

    Public Property PreviousOwnerCost() As Decimal
        Get
            Return decPreviousOwnerCost
        End Get
        Set(ByVal value As Decimal)
            decPreviousOwnerCost = value
        End Set
    End Property

    Public Property IsIntraDay() As Boolean
        Get
            Return blnIsIntraDay
        End Get
        Set(ByVal value As Boolean)
            blnIsIntraDay = value
        End Set
    End Property

    Public Property IsOffMarket() As Boolean
        Get
            Return blnIsOffMarket
        End Get
        Set(ByVal value As Boolean)
            blnIsOffMarket = value
        End Set
    End Property

    ''' <summary>
    ''' This flag is not linked to DTAACountry or DTAAAmount; setting it to False leaves those two
    ''' values as they were.
    ''' </summary>
    Public Property IsDTAAApplicable() As Boolean
        Get
            Return blnIsDTAAApplicable
        End Get
        Set(ByVal value As Boolean)
            blnIsDTAAApplicable = value
        End Set
    End Property

    Public Property DTAACountry() As String
        Get
            Return strDTAACountry
        End Get
        Set(ByVal value As String)
            strDTAACountry = value
        End Set
    End Property

    Public Property DTAAAmount() As Decimal
        Get
            Return decDTAAAmount
        End Get
        Set(ByVal value As Decimal)
            decDTAAAmount = value
        End Set
    End Property

    Public Property DematAccount() As String
        Get
            Return strDematAccount
        End Get
        Set(ByVal value As String)
            strDematAccount = value
        End Set
    End Property

    Public Property ContractNoteNo() As String
        Get
            Return strContractNoteNo
        End Get
        Set(ByVal value As String)
            strContractNoteNo = value
        End Set
    End Property

    Public Property SourceType() As String
        Get
            Return strSourceType
        End Get
        Set(ByVal value As String)
            strSourceType = value
        End Set
    End Property

    ''' <summary>
    ''' ImportBatchID is a String and separate from the Integer intAISImportID field that
    ''' fnDeleteAISImport reads.
    ''' </summary>
    Public Property ImportBatchID() As String
        Get
            Return strImportBatchID
        End Get
        Set(ByVal value As String)
            strImportBatchID = value
        End Set
    End Property

    ''' <summary>
    ''' GainType is stored exactly as given; nothing here derives it from BuyDate and SaleDate.
    ''' </summary>
    Public Property GainType() As String
        Get
            Return strGainType
        End Get
        Set(ByVal value As String)
            strGainType = value
        End Set
    End Property

#End Region

End Class
