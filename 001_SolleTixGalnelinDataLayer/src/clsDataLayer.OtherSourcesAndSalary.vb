' Stores and checks income-tax records for a company and assessment year: it updates an "other
' sources" income row, asks the database whether such a row already exists, and inserts a salary
' row, returning its new ID. Each method uses the class's shared conn field. It attaches and opens
' conn only when it is closed, fills parameters for a stored procedure, runs it, and closes conn
' in Finally. Because of that close, conn is always closed when any of these methods returns or
' throws. Callers should not expect an open connection to survive a call.
Imports System.Data.SqlClient
Imports libDAAB
Imports System.Security
Imports System.Security.Cryptography

Partial Public Class clsDataLayer

#Region "IT Module"

    ''' <summary>
    ''' Runs usp_IT_OS_Update for one row, identified by intOS_ID. It returns True whenever the
    ''' procedure runs without raising an error; failures come back as an exception, never as False.
    ''' Optional arguments left at their defaults reach the procedure as NULL, except the five
    ''' amounts, which are always sent as numbers.
    ''' </summary>
    Public Function fnUpdateOtherSources(ByVal intOS_ID As Integer,
                                         ByVal strIncomeCategory As String,
                                         Optional ByVal strSubCategory As String = "",
                                         Optional ByVal strSourceName As String = "",
                                         Optional ByVal strSourcePAN As String = "",
                                         Optional ByVal strSourceTAN As String = "",
                                         Optional ByVal strBankName As String = "",
                                         Optional ByVal intBankID As Integer = 0,
                                         Optional ByVal strAccountNumber As String = "",
                                         Optional ByVal strAccountType As String = "",
                                         Optional ByVal strCompanyName As String = "",
                                         Optional ByVal strCompanyPAN As String = "",
                                         Optional ByVal dtDividendDate As DateTime = Nothing,
                                         Optional ByVal strDividendType As String = "",
                                         Optional ByVal strClientName As String = "",
                                         Optional ByVal strClientPAN As String = "",
                                         Optional ByVal strInvoiceNumber As String = "",
                                         Optional ByVal dtInvoiceDate As DateTime = Nothing,
                                         Optional ByVal decGrossAmount As Decimal = 0,
                                         Optional ByVal decExpenses As Decimal = 0,
                                         Optional ByVal decTDSDeducted As Decimal = 0,
                                         Optional ByVal decNetAmount As Decimal = 0,
                                         Optional ByVal decExemptionAmount As Decimal = 0,
                                         Optional ByVal strExemptionSection As String = "",
                                         Optional ByVal dtTransactionDate As DateTime = Nothing,
                                         Optional ByVal strRemarks As String = "") As Boolean
        Try
            ' The connection is attached and opened only from the Closed state; a connection that
            ' is already open is reused as it is.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The parameters are collected in a list so they can be passed to SqlHelper as one
            ' array.
            Dim params As New List(Of SqlParameter)

            params.Add(New SqlParameter("@OS_ID", intOS_ID))
            params.Add(New SqlParameter("@Income_Category", strIncomeCategory))
            ' Empty or Nothing strings become DBNull.Value, so the column receives SQL NULL rather
            ' than an empty string. The If expression yields Object, which lets one call take
            ' either a String or DBNull.
            params.Add(New SqlParameter("@Sub_Category", If(Not String.IsNullOrEmpty(strSubCategory), strSubCategory, DBNull.Value)))
            params.Add(New SqlParameter("@Source_Name", If(Not String.IsNullOrEmpty(strSourceName), strSourceName, DBNull.Value)))
            params.Add(New SqlParameter("@Source_PAN", If(Not String.IsNullOrEmpty(strSourcePAN), strSourcePAN, DBNull.Value)))
            params.Add(New SqlParameter("@Source_TAN", If(Not String.IsNullOrEmpty(strSourceTAN), strSourceTAN, DBNull.Value)))
            params.Add(New SqlParameter("@Bank_Name", If(Not String.IsNullOrEmpty(strBankName), strBankName, DBNull.Value)))
            ' A bank ID of 0, which is the optional default, is treated as "no bank" and sent as
            ' NULL. A real ID of 0 could therefore never be stored.
            params.Add(New SqlParameter("@Bank_ID", If(intBankID = 0, DBNull.Value, intBankID)))
            params.Add(New SqlParameter("@Account_Number", If(Not String.IsNullOrEmpty(strAccountNumber), strAccountNumber, DBNull.Value)))
            params.Add(New SqlParameter("@Account_Type", If(Not String.IsNullOrEmpty(strAccountType), strAccountType, DBNull.Value)))
            params.Add(New SqlParameter("@Company_Name", If(Not String.IsNullOrEmpty(strCompanyName), strCompanyName, DBNull.Value)))
            params.Add(New SqlParameter("@Company_PAN", If(Not String.IsNullOrEmpty(strCompanyPAN), strCompanyPAN, DBNull.Value)))
            ' A DateTime left at Nothing equals DateTime.MinValue (1 January 0001) and is sent as
            ' NULL. This keeps that value, which lies below SQL Server's datetime range, out of
            ' the call.
            params.Add(New SqlParameter("@Dividend_Date", If(dtDividendDate = Nothing, DBNull.Value, dtDividendDate)))
            params.Add(New SqlParameter("@Dividend_Type", If(Not String.IsNullOrEmpty(strDividendType), strDividendType, DBNull.Value)))
            params.Add(New SqlParameter("@Client_Name", If(Not String.IsNullOrEmpty(strClientName), strClientName, DBNull.Value)))
            params.Add(New SqlParameter("@Client_PAN", If(Not String.IsNullOrEmpty(strClientPAN), strClientPAN, DBNull.Value)))
            params.Add(New SqlParameter("@Invoice_Number", If(Not String.IsNullOrEmpty(strInvoiceNumber), strInvoiceNumber, DBNull.Value)))
            params.Add(New SqlParameter("@Invoice_Date", If(dtInvoiceDate = Nothing, DBNull.Value, dtInvoiceDate)))
            ' Amounts are sent as given, including 0; nothing here derives or checks one from
            ' another. For example, gross 50000, expenses 5000 and net 0 would be sent as exactly
            ' those three values.
            params.Add(New SqlParameter("@Gross_Amount", decGrossAmount))
            params.Add(New SqlParameter("@Expenses", decExpenses))
            params.Add(New SqlParameter("@TDS_Deducted", decTDSDeducted))
            params.Add(New SqlParameter("@Net_Amount", decNetAmount))
            params.Add(New SqlParameter("@Exemption_Amount", decExemptionAmount))
            params.Add(New SqlParameter("@Exemption_Section", If(Not String.IsNullOrEmpty(strExemptionSection), strExemptionSection, DBNull.Value)))
            params.Add(New SqlParameter("@Transaction_Date", If(dtTransactionDate = Nothing, DBNull.Value, dtTransactionDate)))
            params.Add(New SqlParameter("@Remarks", If(Not String.IsNullOrEmpty(strRemarks), strRemarks, DBNull.Value)))

            ' Runs as a stored-procedure call with no result read back; the success signal is
            ' simply that no exception was raised.
            SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "appschema.usp_IT_OS_Update", params.ToArray)

            Return True
        Catch ex As Exception
            ' Rethrows as a plain Exception carrying only the prefixed message. The original
            ' exception type and stack are not passed on as an inner exception.
            Throw New Exception("Error updating Other Sources: " & ex.Message)
        Finally
            ' Runs on both success and failure, so the connection is closed even if it was open
            ' before the call.
            conn.Close()
        End Try
    End Function

    Public Function fnCheckDuplicateOtherSources(ByVal intCoID As Integer,
                                                 ByVal strAsstYear As String,
                                                 ByVal strIncomeCategory As String,
                                                 ByVal strSourceName As String,
                                                 ByVal dtTransactionDate As DateTime,
                                                 ByVal decGrossAmount As Decimal) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlParameter)

            params.Add(New SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlParameter("@Asst_Year", strAsstYear))
            params.Add(New SqlParameter("@Income_Category", strIncomeCategory))
            params.Add(New SqlParameter("@Source_Name", If(Not String.IsNullOrEmpty(strSourceName), strSourceName, DBNull.Value)))
            ' The transaction date is a required argument here, but passing Nothing still sends
            ' NULL, as in the update method.
            params.Add(New SqlParameter("@Transaction_Date", If(dtTransactionDate = Nothing, DBNull.Value, dtTransactionDate)))
            params.Add(New SqlParameter("@Gross_Amount", decGrossAmount))

            ' This output parameter is declared with an explicit Bit type and no value. The
            ' procedure fills it, and it is read after execution.
            Dim outputParam As New SqlParameter("@IsDuplicate", SqlDbType.Bit)
            outputParam.Direction = ParameterDirection.Output
            params.Add(outputParam)

            SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "appschema.usp_IT_OS_CheckDuplicate", params.ToArray)

            ' Output values are only available after ExecuteNonQuery returns. If the procedure
            ' leaves the bit unset, its value is DBNull and CBool throws. That error is then
            ' caught and rethrown with the duplicate-check message.
            Return CBool(outputParam.Value)
        Catch ex As Exception
            Throw New Exception("Error checking duplicate: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnInsertSalary(ByVal intCoID As Integer,
                                   ByVal strAsstYear As String,
                                   ByVal strEmployerName As String,
                                   Optional ByVal strEmployerPAN As String = "",
                                   Optional ByVal strEmployerTAN As String = "",
                                   Optional ByVal strEmployerAddress As String = "",
                                   Optional ByVal dtPeriodFrom As DateTime = Nothing,
                                   Optional ByVal dtPeriodTo As DateTime = Nothing,
                                   Optional ByVal decBasicSalary As Decimal = 0,
                                   Optional ByVal decDA As Decimal = 0,
                                   Optional ByVal decBonus As Decimal = 0,
                                   Optional ByVal decCommission As Decimal = 0,
                                   Optional ByVal decArrears As Decimal = 0,
                                   Optional ByVal decAdvanceSalary As Decimal = 0,
                                   Optional ByVal decHRA As Decimal = 0,
                                   Optional ByVal decHRAExempt As Decimal = 0,
                                   Optional ByVal decHRATaxable As Decimal = 0,
                                   Optional ByVal decMedicalAllowance As Decimal = 0,
                                   Optional ByVal decConveyanceAllow As Decimal = 0,
                                   Optional ByVal decLTA As Decimal = 0,
                                   Optional ByVal decLTAExempt As Decimal = 0,
                                   Optional ByVal decOtherAllowances As Decimal = 0,
                                   Optional ByVal decPerquisitesValue As Decimal = 0,
                                   Optional ByVal decProfitsInLieu As Decimal = 0,
                                   Optional ByVal decTotalSec17 As Decimal = 0,
                                   Optional ByVal decEntertainmentAllow As Decimal = 0,
                                   Optional ByVal decProfessionalTax As Decimal = 0,
                                   Optional ByVal decStdDeduction As Decimal = 0,
                                   Optional ByVal decGrossSalary As Decimal = 0,
                                   Optional ByVal decTotalDeductions16 As Decimal = 0,
                                   Optional ByVal decNetSalary As Decimal = 0,
                                   Optional ByVal strForm16Number As String = "",
                                   Optional ByVal dtForm16Date As DateTime = Nothing,
                                   Optional ByVal blnIsPrimaryEmployer As Boolean = True,
                                   Optional ByVal strSourceType As String = "MANUAL",
                                   Optional ByVal intAISDetailID As Integer = 0,
                                   Optional ByVal strRemarks As String = "") As Integer
        ' Starts at 0, but a failed insert throws before the Return, so 0 is returned only if the
        ' output parameter itself comes back as 0.
        Dim intNewSalaryID As Integer = 0
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The command is bound to the shared conn that was just opened, so it runs on that
            ' connection.
            Dim cmd As New SqlCommand("appschema.usp_IT_SAL_Insert", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)
            cmd.Parameters.AddWithValue("@Employer_Name", strEmployerName)
            cmd.Parameters.AddWithValue("@Employer_PAN", If(Not String.IsNullOrEmpty(strEmployerPAN), strEmployerPAN, DBNull.Value))
            cmd.Parameters.AddWithValue("@Employer_TAN", If(Not String.IsNullOrEmpty(strEmployerTAN), strEmployerTAN, DBNull.Value))
            cmd.Parameters.AddWithValue("@Employer_Address", If(Not String.IsNullOrEmpty(strEmployerAddress), strEmployerAddress, DBNull.Value))
            ' Both period dates follow the Nothing-to-NULL rule. For example, passing only
            ' dtPeriodFrom sends that date for @Period_From and NULL for @Period_To.
            cmd.Parameters.AddWithValue("@Period_From", If(dtPeriodFrom = Nothing, DBNull.Value, dtPeriodFrom))
            cmd.Parameters.AddWithValue("@Period_To", If(dtPeriodTo = Nothing, DBNull.Value, dtPeriodTo))
            cmd.Parameters.AddWithValue("@Basic_Salary", decBasicSalary)
            cmd.Parameters.AddWithValue("@DA", decDA)
            cmd.Parameters.AddWithValue("@Bonus", decBonus)
            cmd.Parameters.AddWithValue("@Commission", decCommission)
            cmd.Parameters.AddWithValue("@Arrears", decArrears)
            cmd.Parameters.AddWithValue("@Advance_Salary", decAdvanceSalary)
            cmd.Parameters.AddWithValue("@HRA", decHRA)
            cmd.Parameters.AddWithValue("@HRA_Exempt", decHRAExempt)
            cmd.Parameters.AddWithValue("@HRA_Taxable", decHRATaxable)
            cmd.Parameters.AddWithValue("@Medical_Allowance", decMedicalAllowance)
            cmd.Parameters.AddWithValue("@Conveyance_Allow", decConveyanceAllow)
            cmd.Parameters.AddWithValue("@LTA", decLTA)
            cmd.Parameters.AddWithValue("@LTA_Exempt", decLTAExempt)
            cmd.Parameters.AddWithValue("@Other_Allowances", decOtherAllowances)
            cmd.Parameters.AddWithValue("@Perquisites_Value", decPerquisitesValue)
            cmd.Parameters.AddWithValue("@Profits_In_Lieu", decProfitsInLieu)
            cmd.Parameters.AddWithValue("@Total_Sec17", decTotalSec17)
            cmd.Parameters.AddWithValue("@Entertainment_Allow", decEntertainmentAllow)
            cmd.Parameters.AddWithValue("@Professional_Tax", decProfessionalTax)
            cmd.Parameters.AddWithValue("@Std_Deduction", decStdDeduction)
            cmd.Parameters.AddWithValue("@Gross_Salary", decGrossSalary)
            cmd.Parameters.AddWithValue("@Total_Deductions_16", decTotalDeductions16)
            cmd.Parameters.AddWithValue("@Net_Salary", decNetSalary)
            cmd.Parameters.AddWithValue("@Form16_Number", If(Not String.IsNullOrEmpty(strForm16Number), strForm16Number, DBNull.Value))
            cmd.Parameters.AddWithValue("@Form16_Date", If(dtForm16Date = Nothing, DBNull.Value, dtForm16Date))
            ' The primary-employer flag is always sent, and it defaults to True when the caller
            ' omits it.
            cmd.Parameters.AddWithValue("@Is_Primary_Employer", blnIsPrimaryEmployer)
            ' The source type is sent unchanged with no NULL mapping, so an empty string reaches
            ' the procedure as an empty string. When the argument is omitted, the text "MANUAL" is
            ' sent.
            cmd.Parameters.AddWithValue("@Source_Type", strSourceType)
            ' An AIS detail ID of 0 means no linked detail row and is sent as NULL.
            cmd.Parameters.AddWithValue("@AIS_Detail_ID", If(intAISDetailID = 0, DBNull.Value, intAISDetailID))
            cmd.Parameters.AddWithValue("@Remarks", If(Not String.IsNullOrEmpty(strRemarks), strRemarks, DBNull.Value))

            ' The new ID's output parameter is added last and typed Int, so it can be read back
            ' after execution.
            Dim outputParam As New SqlParameter("@NewSalary_ID", SqlDbType.Int)
            outputParam.Direction = ParameterDirection.Output
            cmd.Parameters.Add(outputParam)

            cmd.ExecuteNonQuery()
            ' CInt on the output value throws if the procedure returns NULL. The Catch block turns
            ' that into the "Error inserting Salary" exception.
            intNewSalaryID = CInt(outputParam.Value)
        Catch ex As Exception
            Throw New Exception("Error inserting Salary: " & ex.Message)
        Finally
            ' The connection is closed here before the Return below runs, whether the insert
            ' succeeded or failed.
            conn.Close()
        End Try
        ' The returned ID comes from the output parameter, so callers can use it to reference the
        ' new salary row.
        Return intNewSalaryID
    End Function

#End Region

End Class
