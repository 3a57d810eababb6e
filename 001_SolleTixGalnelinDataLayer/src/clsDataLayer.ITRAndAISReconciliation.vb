' Data-access methods for VIA deductions, AIS imports, ITR preparation and AIS reconciliation, all
' run against the brarevo schema through SqlHelper. Every method uses the same pattern: if the
' shared conn field is closed, it attaches a user-database connection and opens it; it builds SQL
' in the shared strSql field or calls a stored procedure; and it always closes conn in Finally.
' Callers therefore cannot keep conn open across these calls. Read methods rethrow failures as a
' new Exception with a method-specific prefix. The two AIS transfer methods run one stored
' procedure inside a transaction and report success or failure in a TransferResult instead of
' throwing.
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

#Region "Module 23 - VIA Deduction Methods"

    ''' <summary>
    ''' Get VIA Section Master data
    ''' </summary>
    Public Function fnGetVIASections() As DataTable
        ' Lists the active VIA sections. It returns an empty DataTable rather than Nothing when no
        ' result set comes back.
        Try
            ' The connection is attached and opened only when closed, but the Finally below closes
            ' it in every case, including when it was already open on entry.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The sort is by Display_Order first, so sections with equal display order fall back
            ' to Section_Code order.
            strSql = "SELECT Section_Code, Section_Name, Max_Limit, Applicable_For, Description " &
                     "FROM brarevo.VIA_Section_Master " &
                     "WHERE Is_Active = 1 " &
                     "ORDER BY Display_Order, Section_Code"

            ' The query has no user input, so it runs as plain text with no parameters.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' Only the first result table is used; a missing DataSet or one with no tables falls
            ' through to the empty table below.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If

            Return New DataTable()

        Catch ex As Exception
            ' Errors are rethrown with the original message appended.
            Throw New Exception("Error retrieving VIA Sections: " & ex.Message)
        Finally
            ' Runs on both the success and the exception path, so the connection is never left
            ' open after this method returns or throws.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get section limit for specific section
    ''' </summary>
    Public Function fnGetSectionLimit(strSectionCode As String, strAsstYear As String) As Decimal
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Only the section code filters the lookup; the assessment-year argument plays no part
            ' in the query. Single quotes in the code are doubled so that the value stays inside
            ' the SQL string literal.
            strSql = "SELECT Max_Limit FROM brarevo.VIA_Section_Master " &
                     "WHERE Section_Code = '" & Replace(strSectionCode, "'", "''") & "' " &
                     "AND Is_Active = 1"

            ' ExecuteScalar reads the first column of the first row. If several active rows share
            ' the code, the first row the server returns decides the limit.
            Dim result = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)

            ' 0 is returned for no matching active row or a NULL Max_Limit, as well as for a
            ' real zero limit.
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return CDec(result)
            End If

            Return 0

        Catch ex As Exception
            Throw New Exception("Error retrieving Section Limit: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get total VIA deductions claimed
    ''' </summary>
    Public Function fnGetTotalVIADeductions(intCoID As Integer, strAsstYear As String) As Decimal
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' ISNULL around SUM turns "no active rows for this company and year" into 0 instead of
            ' NULL. For example, two active rows claiming 150000 and 25000 give 175000.
            strSql = "SELECT ISNULL(SUM(Amount_Claimed), 0) AS Total " &
                     "FROM brarevo.VIA_Deduction_Details " &
                     "WHERE Co_ID = " & intCoID & " " &
                     "AND Asst_Year = '" & Replace(strAsstYear, "'", "''") & "' " &
                     "AND Is_Active = 1"

            Dim result = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)

            ' This guard should not normally trip because of the ISNULL, but it keeps CDec from
            ' failing on DBNull if the query ever yields NULL.
            If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                Return CDec(result)
            End If

            Return 0

        Catch ex As Exception
            Throw New Exception("Error retrieving Total VIA Deductions: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "AIS Data Transfer Methods"

    ''' <summary>
    ''' Get AIS imports for selection
    ''' </summary>
    Public Function fnGetAISImports(intCoID As Integer, strAsstYear As String) As DataTable
        ' Lists the active AIS import headers for one company and year, newest first, for a
        ' selection list.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "SELECT " &
                     "AIS_Import_ID, " &
                     "CONVERT(varchar, Import_Date, 106) + ' - ' + ISNULL(Import_File_Name, 'Import') + ' (' + CAST(Total_Records AS varchar) + ' records)' AS Display, " &
                     "Import_Date, " &
                     "Import_File_Name, " &
                     "Total_Records " &
                     "FROM brarevo.IT_AIS_Import_Header " &
                     "WHERE Co_ID = @CoID " &
                     "AND Asst_Year = @AsstYear " &
                     "AND Is_Active = 1 " &
                     "ORDER BY Import_Date DESC"

            ' The array is declared with upper bound 1, which gives two slots matching the two
            ' named parameters in the query.
            Dim params(1) As SqlParameter
            params(0) = New SqlParameter("@CoID", intCoID)
            params(1) = New SqlParameter("@AsstYear", strAsstYear)

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql, params)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If

            Return New DataTable()

        Catch ex As Exception
            Throw New Exception("Error retrieving AIS Imports: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get AIS data summary by category
    ''' </summary>
    Public Function fnGetAISDataSummary(intAISImportID As Integer) As DataTable
        ' Groups one import's detail rows by IT head, with a count and totals of the amounts and
        ' the TDS.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' NULL Amount and TDS values add 0 to the sums but still count in Record_Count. Rows
            ' with no IT_Head are reported under 'UNKNOWN'.
            strSql = "SELECT " &
                     "ISNULL(IT_Head, 'UNKNOWN') AS IT_Head, " &
                     "COUNT(*) AS Record_Count, " &
                     "SUM(ISNULL(Amount, 0)) AS Total_Amount, " &
                     "SUM(ISNULL(TDS_Deducted, 0)) AS Total_TDS " &
                     "FROM brarevo.IT_AIS_Import_Details " &
                     "WHERE AIS_Import_ID = @AISImportID " &
                     "GROUP BY IT_Head " &
                     "ORDER BY IT_Head"

            ' Upper bound 0 gives a one-element array for the single @AISImportID parameter.
            Dim params(0) As SqlParameter
            params(0) = New SqlParameter("@AISImportID", intAISImportID)

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql, params)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If

            Return New DataTable()

        Catch ex As Exception
            Throw New Exception("Error retrieving AIS Summary: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Transfer AIS data to working tables
    ''' </summary>
    Public Function fnTransferAISData(intCoID As Integer, strAsstYear As String, intAISImportID As Integer) As TransferResult
        ' The result is built up locally and returned after Finally, so callers always get a
        ' TransferResult and never an exception from this method.
        Dim result As New TransferResult()
        Dim transaction As SqlTransaction = Nothing

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The stored procedure runs inside this transaction, so its deletes and inserts either
            ' all commit or all roll back together.
            transaction = conn.BeginTransaction("Transfer AIS Data")

            ' Create parameters
            Dim param1 As New SqlParameter("@CoID", intCoID)
            ' Fixed flags: every head except capital gains is transferred, TDS is included, and
            ' @DeleteExisting is 1. The selective variant below differs only in how the head flags
            ' are chosen.
            Dim param2 As New SqlParameter("@AsstYear", strAsstYear)
            Dim param3 As New SqlParameter("@AISImportID", intAISImportID)
            Dim param4 As New SqlParameter("@TransferSalary", CObj(1))
            Dim param5 As New SqlParameter("@TransferHP", CObj(1))
            Dim param6 As New SqlParameter("@TransferCG", CObj(0))  ' Don't transfer capital gains by default
            Dim param7 As New SqlParameter("@TransferOS", CObj(1))
            Dim param8 As New SqlParameter("@TransferBusiness", CObj(1))
            Dim param9 As New SqlParameter("@TransferTDS", CObj(1))
            Dim param10 As New SqlParameter("@DeleteExisting", CObj(1))

            ' Six Int output parameters receive the per-head row counts that the procedure
            ' reports. Their values are read only after ExecuteNonQuery returns.
            Dim outputParam1 As New SqlParameter("@SalaryCount", SqlDbType.Int)
            outputParam1.Direction = ParameterDirection.Output

            Dim outputParam2 As New SqlParameter("@HPCount", SqlDbType.Int)
            outputParam2.Direction = ParameterDirection.Output

            Dim outputParam3 As New SqlParameter("@CGCount", SqlDbType.Int)
            outputParam3.Direction = ParameterDirection.Output

            Dim outputParam4 As New SqlParameter("@OSCount", SqlDbType.Int)
            outputParam4.Direction = ParameterDirection.Output

            Dim outputParam5 As New SqlParameter("@BusinessCount", SqlDbType.Int)
            outputParam5.Direction = ParameterDirection.Output

            Dim outputParam6 As New SqlParameter("@TDSCount", SqlDbType.Int)
            outputParam6.Direction = ParameterDirection.Output

            ' Execute stored procedure
            SqlHelper.ExecuteNonQuery(transaction, CommandType.StoredProcedure,
                                     "brarevo.usp_TransferAISDataMaster",
                                     param1, param2, param3, param4, param5, param6, param7,
                                     param8, param9, param10, outputParam1, outputParam2,
                                     outputParam3, outputParam4, outputParam5, outputParam6)

            ' Get output values
            result.SalaryRecords = CInt(outputParam1.Value)
            ' CInt throws on DBNull, so if the procedure leaves any count unset, the catch below
            ' rolls back the whole transfer and reports failure.
            result.HousePropertyRecords = CInt(outputParam2.Value)
            result.CapitalGainsRecords = CInt(outputParam3.Value)
            result.OtherSourcesRecords = CInt(outputParam4.Value)
            result.BusinessRecords = CInt(outputParam5.Value)
            result.TDSRecords = CInt(outputParam6.Value)

            ' Commit happens only after all six counts have been read, so a failure while reading
            ' them still leaves the transaction open for rollback.
            transaction.Commit()

            ' TotalRecords is the plain sum of the six counts; for example, 3 salary, 1 HP, 0 CG,
            ' 5 OS, 0 business and 8 TDS give 17.
            result.TotalRecords = result.SalaryRecords + result.HousePropertyRecords +
                                result.CapitalGainsRecords + result.OtherSourcesRecords +
                                result.BusinessRecords + result.TDSRecords
            result.IsSuccess = True

        Catch ex As Exception
            ' The transaction is Nothing only when opening or starting it failed, in which case
            ' there is nothing to roll back.
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            result.IsSuccess = False
            ' Only the exception message is kept; the counts already set on result before the
            ' failure stay in the returned object even though IsSuccess is False.
            result.ErrorMessage = ex.Message
        Finally
            conn.Close()
        End Try

        ' Returned after Finally has closed the connection, on both success and failure.
        Return result
    End Function
    ''' <summary>
    ''' Transfer AIS data selectively based on selected heads
    ''' </summary>
    Public Function fnTransferAISDataSelective(intCoID As Integer, strAsstYear As String,
                                                intAISImportID As Integer, selectedHeads As List(Of String)) As TransferResult
        ' Works the same way as fnTransferAISData, except that the head flags come from the
        ' caller's list.
        Dim result As New TransferResult()
        Dim transaction As SqlTransaction = Nothing

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The transaction starts before selectedHeads is read, so a Nothing list causes an
            ' exception that is caught, rolled back and reported as a failed TransferResult.
            transaction = conn.BeginTransaction("Transfer Selective AIS Data")

            ' Create parameters with selective flags
            Dim param1 As New SqlParameter("@CoID", intCoID)
            Dim param2 As New SqlParameter("@AsstYear", strAsstYear)
            Dim param3 As New SqlParameter("@AISImportID", intAISImportID)

            ' Set selective flags based on user selection
            Dim transferSalary As Integer = If(selectedHeads.Contains("SALARY"), 1, 0)
            Dim transferHP As Integer = If(selectedHeads.Contains("HP"), 1, 0)
            Dim transferCG As Integer = If(selectedHeads.Contains("CG"), 1, 0)
            Dim transferOS As Integer = If(selectedHeads.Contains("OS"), 1, 0)
            Dim transferBusiness As Integer = If(selectedHeads.Contains("BUSINESS"), 1, 0)
            Dim transferTDS As Integer = 1  ' Always transfer TDS

            Dim param4 As New SqlParameter("@TransferSalary", CObj(transferSalary))
            Dim param5 As New SqlParameter("@TransferHP", CObj(transferHP))
            Dim param6 As New SqlParameter("@TransferCG", CObj(transferCG))
            Dim param7 As New SqlParameter("@TransferOS", CObj(transferOS))
            Dim param8 As New SqlParameter("@TransferBusiness", CObj(transferBusiness))
            Dim param9 As New SqlParameter("@TransferTDS", CObj(transferTDS))
            ' Existing data is still deleted before the transfer, even when only some heads are
            ' selected.
            Dim param10 As New SqlParameter("@DeleteExisting", CObj(1))

            ' Output parameters
            Dim outputParam1 As New SqlParameter("@SalaryCount", SqlDbType.Int)
            outputParam1.Direction = ParameterDirection.Output

            Dim outputParam2 As New SqlParameter("@HPCount", SqlDbType.Int)
            outputParam2.Direction = ParameterDirection.Output

            Dim outputParam3 As New SqlParameter("@CGCount", SqlDbType.Int)
            outputParam3.Direction = ParameterDirection.Output

            Dim outputParam4 As New SqlParameter("@OSCount", SqlDbType.Int)
            outputParam4.Direction = ParameterDirection.Output

            Dim outputParam5 As New SqlParameter("@BusinessCount", SqlDbType.Int)
            outputParam5.Direction = ParameterDirection.Output

            Dim outputParam6 As New SqlParameter("@TDSCount", SqlDbType.Int)
            outputParam6.Direction = ParameterDirection.Output

            ' Execute the same stored procedure with selective parameters
            SqlHelper.ExecuteNonQuery(transaction, CommandType.StoredProcedure,
                                         "brarevo.usp_TransferAISDataMaster",
                                         param1, param2, param3, param4, param5, param6, param7,
                                         param8, param9, param10, outputParam1, outputParam2,
                                         outputParam3, outputParam4, outputParam5, outputParam6)

            ' Get output values
            result.SalaryRecords = CInt(outputParam1.Value)
            result.HousePropertyRecords = CInt(outputParam2.Value)
            result.CapitalGainsRecords = CInt(outputParam3.Value)
            result.OtherSourcesRecords = CInt(outputParam4.Value)
            result.BusinessRecords = CInt(outputParam5.Value)
            result.TDSRecords = CInt(outputParam6.Value)

            ' As in the full transfer, the commit follows the reads of the output counts.
            transaction.Commit()

            result.TotalRecords = result.SalaryRecords + result.HousePropertyRecords + result.CapitalGainsRecords +
                                result.OtherSourcesRecords + result.BusinessRecords + result.TDSRecords
            result.IsSuccess = True

        Catch ex As Exception
            ' Rollback undoes whatever the stored procedure did for all the selected heads.
            If transaction IsNot Nothing Then
                transaction.Rollback()
            End If
            result.IsSuccess = False
            result.ErrorMessage = ex.Message
        Finally
            conn.Close()
        End Try

        Return result
    End Function

#End Region


#Region "Module 24 - ITR Preparation & Validation"

    ''' <summary>
    ''' Get complete ITR computation data
    ''' </summary>
    Public Function fnGetComputationForITR(CompID As Integer, AsstYear As String, TaxRegime As String) As DataSet
        ' Returns the procedure's DataSet unchanged, so the order and meaning of its tables are
        ' set by the procedure.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The company ID is an Integer and is concatenated directly; the year and regime text
            ' is wrapped in quotes with embedded quotes doubled.
            strSql = "EXEC brarevo.Usp_GetComputationForITR @ComID = " & CompID &
                     ", @Asst_Year = '" & Replace(AsstYear, "'", "''") &
                     "', @Tax_Regime = '" & Replace(TaxRegime, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw New Exception("DL Error getting computation: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Detect ITR type and requirements
    ''' </summary>
    Public Function fnDetectITRType(CompID As Integer, AsstYear As String) As DataSet
        ' Returns every result set from the detection procedure; the caller has to know their
        ' order.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Uses the same quoting pattern as the computation call, but without a regime
            ' argument.
            strSql = "EXEC brarevo.Usp_DetectITRType @ComID = " & CompID &
                     ", @Asst_Year = '" & Replace(AsstYear, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw New Exception("DL Error detecting ITR type: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get detail tables data for ITR
    ''' </summary>
    Public Function fnGetDetailTablesForITR(CompID As Integer, AsstYear As String) As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Returns every result set from the procedure as is, without renaming any tables.
            strSql = "EXEC brarevo.Usp_GetDetailTablesForITR @ComID = " & CompID &
                     ", @Asst_Year = '" & Replace(AsstYear, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw New Exception("DL Error getting detail tables: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get complete ITR data
    ''' </summary>
    Public Function fnGetCompleteITRData(CompID As Integer, AsstYear As String, TaxRegime As String) As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "EXEC brarevo.Usp_GetCompleteITRData @ComID = " & CompID &
                     ", @Asst_Year = '" & Replace(AsstYear, "'", "''") &
                     "', @Tax_Regime = '" & Replace(TaxRegime, "'", "''") & "'"

            ' The result sets of one procedure call are collected into a single DataSet.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' Give proper names to tables for easier access in UI
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                ' Tables are renamed by position, so the procedure must return them in this order.
                ' For example, if nine tables come back, the names stop at VIADeductionsSummary
                ' and any later tables keep their default names. The inner Count checks stop index
                ' errors when fewer tables are returned.
                If ds.Tables.Count > 0 Then ds.Tables(0).TableName = "TaxpayerInfo"
                If ds.Tables.Count > 1 Then ds.Tables(1).TableName = "Computation"
                If ds.Tables.Count > 2 Then ds.Tables(2).TableName = "SalaryDetails"
                If ds.Tables.Count > 3 Then ds.Tables(3).TableName = "HPDetails"
                If ds.Tables.Count > 4 Then ds.Tables(4).TableName = "CapitalGains"
                If ds.Tables.Count > 5 Then ds.Tables(5).TableName = "OtherSources"
                If ds.Tables.Count > 6 Then ds.Tables(6).TableName = "TDSDetails"
                If ds.Tables.Count > 7 Then ds.Tables(7).TableName = "TaxPayments"
                If ds.Tables.Count > 8 Then ds.Tables(8).TableName = "VIADeductionsSummary"
                If ds.Tables.Count > 9 Then ds.Tables(9).TableName = "VIADeductions"
                If ds.Tables.Count > 10 Then ds.Tables(10).TableName = "LossCarryForward"
                If ds.Tables.Count > 11 Then ds.Tables(11).TableName = "DonationDetails"
                If ds.Tables.Count > 12 Then ds.Tables(12).TableName = "AgriculturalIncome"
                If ds.Tables.Count > 13 Then ds.Tables(13).TableName = "ForeignAssets"
                If ds.Tables.Count > 14 Then ds.Tables(14).TableName = "CYLA"
            End If

            Return ds

        Catch ex As Exception
            Throw New Exception("DL Error getting complete ITR data: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Validate ITR data
    ''' </summary>
    Public Function fnValidateITRData(CompID As Integer, AsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "EXEC brarevo.Usp_ValidateITRData @ComID = " & CompID &
                     ", @Asst_Year = '" & Replace(AsstYear, "'", "''") & "'"

            ' Only the first result table of the validation procedure is used.
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If

        Catch ex As Exception
            Throw New Exception("DL Error validating ITR data: " & ex.Message)
        Finally
            conn.Close()
        End Try

        ' Unlike the VIA and AIS list methods, this returns Nothing instead of an empty table when
        ' no result set comes back, so callers must check for Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Save ITR JSON
    ''' </summary>
    Public Function fnSaveITRJSON(CompID As Integer, AsstYear As String, ITRType As String, JSONContent As String) As Integer
        Dim ReturnValue As Integer = 0

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The whole JSON document is sent inline as a quoted string literal, with single
            ' quotes doubled so that quotes inside the JSON survive.
            strSql = "EXEC brarevo.Usp_SaveITRJSON @ComID = " & CompID &
                     ", @Asst_Year = '" & Replace(AsstYear, "'", "''") &
                     "', @ITR_Type = '" & Replace(ITRType, "'", "''") &
                     "', @JSON_Content = '" & Replace(JSONContent, "'", "''") & "'"

            ' The return value is the affected-row count from ExecuteNonQuery; it stays 0 only if
            ' the call reports 0, because failures are rethrown instead of returned.
            ReturnValue = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw New Exception("DL Error saving ITR JSON: " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Get saved ITR JSON
    ''' </summary>
    Public Function fnGetSavedITRJSON(CompID As Integer, AsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "EXEC brarevo.Usp_GetSavedITRJSON @ComID = " & CompID &
                     ", @Asst_Year = '" & Replace(AsstYear, "'", "''") & "'"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            End If

        Catch ex As Exception
            Throw New Exception("DL Error getting saved ITR JSON: " & ex.Message)
        Finally
            conn.Close()
        End Try

        ' Reached only when no result table came back; callers get Nothing, not an empty table.
        Return Nothing
    End Function

#End Region


#Region "Module 25 - Reconciliation Methods"

    ''' <summary>
    ''' Run reconciliation analysis
    ''' </summary>
    Public Function fnRunAISReconciliation(CompID As Integer, AsstYear As String, Tolerance As Decimal) As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Tolerance goes through fnSqlNumber before being appended unquoted as a numeric
            ' argument.
            strSql = "EXEC brarevo.Usp_RunAISReconciliation @ComID = " & CompID &
                    ", @Asst_Year = '" & Replace(AsstYear, "'", "''") &
                    "', @Tolerance = " & fnSqlNumber(Tolerance)

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw New Exception("DL Error running AIS reconciliation: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get reconciliation data
    ''' </summary>
    Public Function fnGetReconciliationData(CompID As Integer, AsstYear As String, ITHead As String) As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The IT head is passed as quoted text, with embedded quotes doubled like the year.
            strSql = "EXEC brarevo.Usp_GetReconciliationData @ComID = " & CompID &
                    ", @Asst_Year = '" & Replace(AsstYear, "'", "''") &
                    "', @IT_Head = '" & Replace(ITHead, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw New Exception("DL Error getting reconciliation data: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Update reconciliation status
    ''' </summary>
    Public Function fnUpdateReconciliationStatus(ReconID As Integer, Status As String,
                                               Remarks As String, UserID As String) As Integer
        Dim ReturnValue As Integer = 0

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' All three text arguments are quoted and have their single quotes doubled; the ID is
            ' appended as a number.
            strSql = "EXEC brarevo.Usp_UpdateReconciliationStatus @Recon_ID = " & ReconID &
                    ", @Status = '" & Replace(Status, "'", "''") &
                    "', @Remarks = '" & Replace(Remarks, "'", "''") &
                    "', @User_ID = '" & Replace(UserID, "'", "''") & "'"

            ' Returns the affected-row count reported for the procedure call.
            ReturnValue = SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Throw New Exception("DL Error updating reconciliation status: " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Check if AIS data exists
    ''' </summary>
    Public Function fnCheckAISDataExists(CompID As Integer, AsstYear As String) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' COUNT(*) always returns one row, even when no headers match, so the result is read
            ' from that row rather than from the row count.
            strSql = "SELECT COUNT(*) AS RecordCount " &
                    "FROM brarevo.IT_AIS_Import_Header " &
                    "WHERE Co_ID = " & CompID &
                    " AND Asst_Year = '" & Replace(AsstYear, "'", "''") &
                    "' AND Is_Active = 1"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' True when at least one active import header exists for the company and year; for
                ' example, a count of 2 gives True and 0 gives False.
                Return Convert.ToInt32(ds.Tables(0).Rows(0)("RecordCount")) > 0
            End If

            Return False

        Catch ex As Exception
            Throw New Exception("DL Error checking AIS data: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

#End Region

End Class
