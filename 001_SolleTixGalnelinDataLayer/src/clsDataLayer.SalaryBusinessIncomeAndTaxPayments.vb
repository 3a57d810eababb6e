' Wraps stored-procedure calls that update, delete and list salary rows, insert, update, delete
' and list business-income rows, and insert, update, delete, list and summarise tax-payment rows.
' Every method follows the same path: if the shared conn field is closed it calls
' fnAttachConnection for the User database type and opens it, runs one procedure, and closes conn
' in Finally whether the call succeeded or not. Salary and business-income methods build a
' SqlCommand with AddWithValue, while tax-payment methods build a SqlParameter array and hand it
' to SqlHelper from libDAAB. Inserts return the new key from an output parameter, the other writes
' return True, and reads return a DataTable. Any error is rethrown as a plain Exception whose
' message is a section-specific prefix followed by the original message.
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

#Region "Member Variables"


#End Region

#Region "Methods"

#Region "Salary (Job Income)"

    ''' <summary>
    ''' Sends every field of one salary row, identified by intSalary_ID, to the update procedure,
    ''' and returns True or throws. Optional text and date fields turn into database NULL when left
    ''' at their defaults, but money fields are sent as numbers, so an omitted amount is stored as 0
    ''' rather than NULL. The caller must therefore pass every amount it wants to keep, because
    ''' leaving one out sends 0 for it.
    ''' </summary>
    Public Function fnUpdateSalary(ByVal intSalary_ID As Integer, _
                                    ByVal strEmployerName As String, _
                                    Optional ByVal strEmployerPAN As String = "", _
                                    Optional ByVal strEmployerTAN As String = "", _
                                    Optional ByVal strEmployerAddress As String = "", _
                                    Optional ByVal dtPeriodFrom As Date = Nothing, _
                                    Optional ByVal dtPeriodTo As Date = Nothing, _
                                    Optional ByVal decBasicSalary As Decimal = 0, _
                                    Optional ByVal decDA As Decimal = 0, _
                                    Optional ByVal decBonus As Decimal = 0, _
                                    Optional ByVal decCommission As Decimal = 0, _
                                    Optional ByVal decArrears As Decimal = 0, _
                                    Optional ByVal decAdvanceSalary As Decimal = 0, _
                                    Optional ByVal decHRA As Decimal = 0, _
                                    Optional ByVal decHRAExempt As Decimal = 0, _
                                    Optional ByVal decMedicalAllowance As Decimal = 0, _
                                    Optional ByVal decConveyanceAllow As Decimal = 0, _
                                    Optional ByVal decLTA As Decimal = 0, _
                                    Optional ByVal decLTAExempt As Decimal = 0, _
                                    Optional ByVal decOtherAllowances As Decimal = 0, _
                                    Optional ByVal decPerquisitesValue As Decimal = 0, _
                                    Optional ByVal decProfitsInLieu As Decimal = 0, _
                                    Optional ByVal decEntertainmentAllow As Decimal = 0, _
                                    Optional ByVal decProfessionalTax As Decimal = 0, _
                                    Optional ByVal decStdDeduction As Decimal = 0, _
                                    Optional ByVal strForm16Number As String = "", _
                                    Optional ByVal dtForm16Date As Date = Nothing, _
                                    Optional ByVal blnIsPrimaryEmployer As Boolean = True, _
                                    Optional ByVal strRemarks As String = "") As Boolean
        ' Any exception thrown inside this block, whether from opening the connection or from the
        ' procedure, is caught below and rethrown with the salary-update prefix. Only the original
        ' message text is copied into the new exception.
        Try
            ' conn is only prepared and opened when it is closed on entry. Finally closes it in
            ' every case, so even a connection that was already open when the method started is
            ' closed when it returns.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The command is bound to the shared connection, so it runs on whatever database
            ' fnAttachConnection selected for the User type.
            Dim cmd As New SqlCommand("brarevo.usp_IT_SAL_Update", conn)
            cmd.CommandType = CommandType.StoredProcedure

            ' AddWithValue infers each parameter's SQL type from the .NET value: Integer, String,
            ' Decimal, Date and Boolean arguments are sent with their matching SQL types.
            cmd.Parameters.AddWithValue("@Salary_ID", intSalary_ID)
            cmd.Parameters.AddWithValue("@Employer_Name", strEmployerName)
            ' An empty or Nothing string becomes DBNull. For example, "" for strEmployerPAN is
            ' stored as NULL, while a single space is not empty and is sent as it is.
            cmd.Parameters.AddWithValue("@Employer_PAN", If(String.IsNullOrEmpty(strEmployerPAN), DBNull.Value, CType(strEmployerPAN, Object)))
            cmd.Parameters.AddWithValue("@Employer_TAN", If(String.IsNullOrEmpty(strEmployerTAN), DBNull.Value, CType(strEmployerTAN, Object)))
            cmd.Parameters.AddWithValue("@Employer_Address", If(String.IsNullOrEmpty(strEmployerAddress), DBNull.Value, CType(strEmployerAddress, Object)))
            ' A VB Date cannot be Nothing, so the optional default is Date.MinValue and this
            ' comparison tests for that value. An unset period start is stored as NULL, and a real
            ' date is passed through boxed as Object.
            cmd.Parameters.AddWithValue("@Period_From", If(dtPeriodFrom = Nothing, DBNull.Value, CType(dtPeriodFrom, Object)))
            cmd.Parameters.AddWithValue("@Period_To", If(dtPeriodTo = Nothing, DBNull.Value, CType(dtPeriodTo, Object)))
            ' The amounts below are passed straight through with no check on sign or range. A
            ' default of 0 stays 0 and is never turned into NULL.
            cmd.Parameters.AddWithValue("@Basic_Salary", decBasicSalary)
            cmd.Parameters.AddWithValue("@DA", decDA)
            cmd.Parameters.AddWithValue("@Bonus", decBonus)
            cmd.Parameters.AddWithValue("@Commission", decCommission)
            cmd.Parameters.AddWithValue("@Arrears", decArrears)
            cmd.Parameters.AddWithValue("@Advance_Salary", decAdvanceSalary)
            cmd.Parameters.AddWithValue("@HRA", decHRA)
            cmd.Parameters.AddWithValue("@HRA_Exempt", decHRAExempt)
            cmd.Parameters.AddWithValue("@Medical_Allowance", decMedicalAllowance)
            cmd.Parameters.AddWithValue("@Conveyance_Allow", decConveyanceAllow)
            cmd.Parameters.AddWithValue("@LTA", decLTA)
            cmd.Parameters.AddWithValue("@LTA_Exempt", decLTAExempt)
            cmd.Parameters.AddWithValue("@Other_Allowances", decOtherAllowances)
            cmd.Parameters.AddWithValue("@Perquisites_Value", decPerquisitesValue)
            cmd.Parameters.AddWithValue("@Profits_In_Lieu", decProfitsInLieu)
            cmd.Parameters.AddWithValue("@Entertainment_Allow", decEntertainmentAllow)
            cmd.Parameters.AddWithValue("@Professional_Tax", decProfessionalTax)
            cmd.Parameters.AddWithValue("@Std_Deduction", decStdDeduction)
            cmd.Parameters.AddWithValue("@Form16_Number", If(String.IsNullOrEmpty(strForm16Number), DBNull.Value, CType(strForm16Number, Object)))
            ' Same Date.MinValue test as the period dates: leaving dtForm16Date at its default
            ' stores NULL.
            cmd.Parameters.AddWithValue("@Form16_Date", If(dtForm16Date = Nothing, DBNull.Value, CType(dtForm16Date, Object)))
            ' Defaults to True, so a caller that leaves this argument out marks the employer as
            ' primary.
            cmd.Parameters.AddWithValue("@Is_Primary_Employer", blnIsPrimaryEmployer)
            cmd.Parameters.AddWithValue("@Remarks", If(String.IsNullOrEmpty(strRemarks), DBNull.Value, CType(strRemarks, Object)))

            ' The number of rows affected is ignored, so an intSalary_ID that matches no row still
            ' ends in a True return.
            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            ' The original exception is not attached as the inner exception. Callers see only the
            ' "Error updating Salary: " prefix followed by the original message.
            Throw New Exception("Error updating Salary: " & ex.Message)
        Finally
            ' Runs after both the Return and the Throw, so the connection is released on every
            ' exit.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Removes one salary row by key through the delete procedure. Like the update, it returns True
    ''' whether or not a row matched, and reports failures only by throwing.
    ''' </summary>
    Public Function fnDeleteSalary(ByVal intSalary_ID As Integer) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlCommand("brarevo.usp_IT_SAL_Delete", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Salary_ID", intSalary_ID)

            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Throw New Exception("Error deleting Salary: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the salary rows for one intCoID and strAsstYear pair. The table's columns come from
    ''' whatever result set the procedure returns.
    ''' </summary>
    Public Function fnGetSalaryByCoIDYear(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlCommand("brarevo.usp_IT_SAL_GetByCoIDYear", conn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)

            ' The adapter uses the already-open conn. Because the connection is open when Fill
            ' runs, Fill leaves it open, and the Finally block closes it.
            Dim da As New SqlDataAdapter(cmd)
            Dim dt As New DataTable
            ' When no rows match, Fill still loads the result's columns, so the caller gets an
            ' empty table rather than Nothing.
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw New Exception("Error retrieving Salary: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "Business Income (Profession)"

    Public Function fnInsertBusinessIncome(ByVal intCoID As Integer, _
                                            ByVal strAsstYear As String, _
                                            ByVal strBusinessNature As String, _
                                            Optional ByVal strBusinessCode As String = "", _
                                            Optional ByVal strIncomeType As String = "NORMAL", _
                                            Optional ByVal decGrossReceipts As Decimal = 0, _
                                            Optional ByVal decPresumptiveRate As Decimal = 0, _
                                            Optional ByVal decGrossProfit As Decimal = 0, _
                                            Optional ByVal decNetProfit As Decimal = 0, _
                                            Optional ByVal decIncomeFromBusiness As Decimal = 0, _
                                            Optional ByVal strSourceType As String = "MANUAL", _
                                            Optional ByVal intAISDetailID As Integer = 0, _
                                            Optional ByVal strRemarks As String = "") As Integer
        ' Starts at 0 but is only returned after the output parameter has been read, so 0 is never
        ' handed back as a key.
        Dim intNewID As Integer = 0
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlCommand("brarevo.usp_IT_BI_Insert", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)
            cmd.Parameters.AddWithValue("@Business_Nature", strBusinessNature)
            ' An empty strBusinessCode becomes NULL, but strBusinessNature above is sent even when
            ' it is empty.
            cmd.Parameters.AddWithValue("@Business_Code", If(String.IsNullOrEmpty(strBusinessCode), DBNull.Value, CType(strBusinessCode, Object)))
            cmd.Parameters.AddWithValue("@Income_Type", strIncomeType)
            cmd.Parameters.AddWithValue("@Gross_Receipts", decGrossReceipts)
            cmd.Parameters.AddWithValue("@Presumptive_Rate", decPresumptiveRate)
            cmd.Parameters.AddWithValue("@Gross_Profit", decGrossProfit)
            cmd.Parameters.AddWithValue("@Net_Profit", decNetProfit)
            cmd.Parameters.AddWithValue("@Income_From_Business", decIncomeFromBusiness)
            cmd.Parameters.AddWithValue("@Source_Type", strSourceType)
            ' 0 is treated as "no linked record": intAISDetailID = 0 sends NULL, while 42 sends
            ' 42. Any non-zero value, including a negative one, passes through unchanged.
            cmd.Parameters.AddWithValue("@AIS_Detail_ID", If(intAISDetailID = 0, DBNull.Value, CType(intAISDetailID, Object)))
            cmd.Parameters.AddWithValue("@Remarks", If(String.IsNullOrEmpty(strRemarks), DBNull.Value, CType(strRemarks, Object)))

            ' An output parameter must be added with its type and direction set before execution.
            ' After ExecuteNonQuery its Value holds whatever the procedure assigned to it.
            Dim paramNewID As New SqlParameter("@NewBusiness_ID", SqlDbType.Int)
            paramNewID.Direction = ParameterDirection.Output
            cmd.Parameters.Add(paramNewID)

            cmd.ExecuteNonQuery()
            ' If the procedure leaves the output unassigned, Value is DBNull, CInt throws
            ' InvalidCastException, and the caller sees it wrapped as an insert error even though
            ' the row may already have been written.
            intNewID = CInt(paramNewID.Value)

            Return intNewID
        Catch ex As Exception
            Throw New Exception("Error inserting Business Income: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the editable fields of one business-income row, keyed by intBusiness_ID. Unlike the
    ''' insert, it sends no company, strAsstYear, income-from-business, source type or AIS detail
    ''' value, so those cannot be changed through this method.
    ''' </summary>
    Public Function fnUpdateBusinessIncome(ByVal intBusiness_ID As Integer, _
                                            ByVal strBusinessNature As String, _
                                            Optional ByVal strBusinessCode As String = "", _
                                            Optional ByVal strIncomeType As String = "NORMAL", _
                                            Optional ByVal decGrossReceipts As Decimal = 0, _
                                            Optional ByVal decPresumptiveRate As Decimal = 0, _
                                            Optional ByVal decGrossProfit As Decimal = 0, _
                                            Optional ByVal decNetProfit As Decimal = 0, _
                                            Optional ByVal strRemarks As String = "") As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlCommand("brarevo.usp_IT_BI_Update", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Business_ID", intBusiness_ID)
            cmd.Parameters.AddWithValue("@Business_Nature", strBusinessNature)
            cmd.Parameters.AddWithValue("@Business_Code", If(String.IsNullOrEmpty(strBusinessCode), DBNull.Value, CType(strBusinessCode, Object)))
            ' As in the insert, the income type defaults to "NORMAL", so a caller that omits it
            ' resets the stored type to "NORMAL".
            cmd.Parameters.AddWithValue("@Income_Type", strIncomeType)
            cmd.Parameters.AddWithValue("@Gross_Receipts", decGrossReceipts)
            cmd.Parameters.AddWithValue("@Presumptive_Rate", decPresumptiveRate)
            cmd.Parameters.AddWithValue("@Gross_Profit", decGrossProfit)
            cmd.Parameters.AddWithValue("@Net_Profit", decNetProfit)
            cmd.Parameters.AddWithValue("@Remarks", If(String.IsNullOrEmpty(strRemarks), DBNull.Value, CType(strRemarks, Object)))

            ' The affected-row count is ignored, so an unknown intBusiness_ID still returns True.
            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Throw New Exception("Error updating Business Income: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one business-income row by key. The Boolean result is True on every path that does
    ''' not throw.
    ''' </summary>
    Public Function fnDeleteBusinessIncome(ByVal intBusiness_ID As Integer) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlCommand("brarevo.usp_IT_BI_Delete", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Business_ID", intBusiness_ID)

            cmd.ExecuteNonQuery()

            Return True
        Catch ex As Exception
            Throw New Exception("Error deleting Business Income: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the business-income rows for one company and strAsstYear. It uses the same adapter
    ''' path as the salary read, so no matches give an empty table with columns.
    ''' </summary>
    Public Function fnGetBusinessIncomeByCoIDYear(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlCommand("brarevo.usp_IT_BI_GetByCoIDYear", conn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)

            Dim da As New SqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            Throw New Exception("Error retrieving Business Income: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "Tax Payments Module"

    Public Function fnInsertTaxPayment(ByVal intCoID As Integer, _
                                       ByVal strAsstYear As String, _
                                       ByVal strPaymentType As String, _
                                       ByVal dtPaymentDate As Date, _
                                       ByVal strChallanNumber As String, _
                                       ByVal strBSRCode As String, _
                                       ByVal decAmount As Decimal, _
                                       Optional ByVal strBankName As String = "", _
                                       Optional ByVal blnIsVerified As Boolean = False, _
                                       Optional ByVal strRemarks As String = "", _
                                       Optional ByVal strAIS_ID As String = "", _
                                       Optional ByVal strImportBatchID As String = "", _
                                       Optional ByVal strImportSource As String = "MANUAL") As Integer
        Dim intNewID As Integer = 0
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' VB array bounds are upper indexes, so param(13) holds fourteen slots, 0 to 13. Slots
            ' 0 to 12 carry inputs and slot 13 carries the output key, and every slot is filled
            ' before the call.
            Dim param(13) As SqlParameter

            param(0) = New SqlParameter("@Co_ID", intCoID)
            param(1) = New SqlParameter("@Asst_Year", strAsstYear)
            param(2) = New SqlParameter("@Payment_Type", strPaymentType)
            param(3) = New SqlParameter("@Payment_Date", dtPaymentDate)
            param(4) = New SqlParameter("@Challan_Number", strChallanNumber)
            param(5) = New SqlParameter("@BSR_Code", strBSRCode)
            param(6) = New SqlParameter("@Amount", decAmount)
            ' Empty bank name, remarks, AIS id and import batch id are all turned into NULL in the
            ' same way as in the sections above.
            param(7) = New SqlParameter("@Bank_Name", If(String.IsNullOrEmpty(strBankName), DBNull.Value, CType(strBankName, Object)))
            param(8) = New SqlParameter("@Is_Verified", blnIsVerified)
            param(9) = New SqlParameter("@Remarks", If(String.IsNullOrEmpty(strRemarks), DBNull.Value, CType(strRemarks, Object)))
            param(10) = New SqlParameter("@AIS_ID", If(String.IsNullOrEmpty(strAIS_ID), DBNull.Value, CType(strAIS_ID, Object)))
            param(11) = New SqlParameter("@Import_Batch_ID", If(String.IsNullOrEmpty(strImportBatchID), DBNull.Value, CType(strImportBatchID, Object)))
            ' strImportSource is always sent and defaults to "MANUAL". blnIsVerified above
            ' defaults to False.
            param(12) = New SqlParameter("@Import_Source", strImportSource)

            ' The output parameter is placed last in the array. The index used to read it back
            ' below must match the slot it is stored in.
            Dim paramNewID As New SqlParameter("@NewPayment_ID", SqlDbType.Int)
            paramNewID.Direction = ParameterDirection.Output
            param(13) = paramNewID

            ' This SqlHelper overload receives the open conn, so the connection is still closed by
            ' this method's Finally block.
            SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_TP_Insert", param)

            ' The value is read from the same parameter object that was placed in the array, so
            ' anything the helper wrote into it during execution is visible here. A DBNull value
            ' makes CInt throw, and that error is reported as an insert error.
            intNewID = CInt(param(13).Value)

            Return intNewID
        Catch ex As Exception
            Throw New Exception("Error inserting Tax Payment: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates one tax payment by intPayment_ID. It does not send company, strAsstYear, import
    ''' batch or import source values, so those fields cannot be changed through this method.
    ''' </summary>
    Public Function fnUpdateTaxPayment(ByVal intPayment_ID As Integer, _
                                       ByVal strPaymentType As String, _
                                       ByVal dtPaymentDate As Date, _
                                       ByVal strChallanNumber As String, _
                                       ByVal strBSRCode As String, _
                                       ByVal decAmount As Decimal, _
                                       Optional ByVal strBankName As String = "", _
                                       Optional ByVal blnIsVerified As Boolean = False, _
                                       Optional ByVal strRemarks As String = "", _
                                       Optional ByVal strAIS_ID As String = "") As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' param(9) means ten slots, indexes 0 to 9, one for each argument of this method.
            Dim param(9) As SqlParameter

            param(0) = New SqlParameter("@Payment_ID", intPayment_ID)
            param(1) = New SqlParameter("@Payment_Type", strPaymentType)
            param(2) = New SqlParameter("@Payment_Date", dtPaymentDate)
            param(3) = New SqlParameter("@Challan_Number", strChallanNumber)
            param(4) = New SqlParameter("@BSR_Code", strBSRCode)
            param(5) = New SqlParameter("@Amount", decAmount)
            param(6) = New SqlParameter("@Bank_Name", If(String.IsNullOrEmpty(strBankName), DBNull.Value, CType(strBankName, Object)))
            ' blnIsVerified defaults to False, so an update that leaves it out clears a previously
            ' verified flag.
            param(7) = New SqlParameter("@Is_Verified", blnIsVerified)
            param(8) = New SqlParameter("@Remarks", If(String.IsNullOrEmpty(strRemarks), DBNull.Value, CType(strRemarks, Object)))
            param(9) = New SqlParameter("@AIS_ID", If(String.IsNullOrEmpty(strAIS_ID), DBNull.Value, CType(strAIS_ID, Object)))

            ' The result of the helper call is ignored, so an unknown intPayment_ID still leads to
            ' the True return below.
            SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_TP_Update", param)

            Return True
        Catch ex As Exception
            Throw New Exception("Error updating Tax Payment: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the tax payments for one company and strAsstYear through SqlHelper.ExecuteDataset, and
    ''' returns only the first result table.
    ''' </summary>
    Public Function fnGetTaxPaymentsByCoIDYear(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim param(1) As SqlParameter

            param(0) = New SqlParameter("@Co_ID", intCoID)
            param(1) = New SqlParameter("@Asst_Year", strAsstYear)

            ' ExecuteDataset returns a whole DataSet. Any result sets after the first one are
            ' discarded by the check below.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "brarevo.usp_IT_TP_GetByCoIDYear", param)

            ' Guards against both a Nothing DataSet and a DataSet with no tables before indexing
            ' Tables(0).
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If

            ' Reached only when there is no table to return. The caller then gets an empty
            ' DataTable with no columns, which differs from an empty result that still has
            ' columns.
            Return New DataTable
        Catch ex As Exception
            Throw New Exception("Error retrieving Tax Payments: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one tax payment by key through SqlHelper, and returns True or throws.
    ''' </summary>
    Public Function fnDeleteTaxPayment(ByVal intPayment_ID As Integer) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' param(0) declares a one-slot array, which is enough for the single key.
            Dim param(0) As SqlParameter

            param(0) = New SqlParameter("@Payment_ID", intPayment_ID)

            SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_TP_Delete", param)

            Return True
        Catch ex As Exception
            Throw New Exception("Error deleting Tax Payment: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches the summary result set for one company and strAsstYear. It uses the same
    ''' first-table-or-empty rule as fnGetTaxPaymentsByCoIDYear, so callers should check the row
    ''' count before reading any totals.
    ''' </summary>
    Public Function fnGetTaxPaymentsSummary(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim param(1) As SqlParameter

            param(0) = New SqlParameter("@Co_ID", intCoID)
            param(1) = New SqlParameter("@Asst_Year", strAsstYear)

            ' Only the procedure name differs from the list method. The parameters and the
            ' handling of the result are the same.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "brarevo.usp_IT_TP_GetSummary", param)

            ' When the DataSet is Nothing or has no tables, the fallback below returns a new
            ' DataTable without columns, so reading a named column from it would fail.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If

            Return New DataTable
        Catch ex As Exception
            Throw New Exception("Error retrieving Tax Payments Summary: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#End Region

End Class
