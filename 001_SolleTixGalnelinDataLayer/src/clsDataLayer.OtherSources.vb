' Reads and writes rows about income from other sources for a company ID and assessment year,
' mostly through stored procedures run by libDAAB.SqlHelper. Every method uses the shared
' connection conn. If conn is closed, the method attaches the User database and opens it. The
' Finally block closes it on every exit, even when it was already open on entry. Failures are
' rethrown as a new Exception that carries only the original message. The one exception is the
' standard deduction lookup, which swallows errors and returns a fixed fallback amount.
Partial Public Class clsDataLayer


#Region "IT_Other_Sources CRUD (SP)"

    ''' <summary>Inserts Other Sources record via SP. Returns new OS_ID.</summary>
    Public Function fnInsertOtherSources(intCoID As Integer, strAsstYear As String, strIncomeCategory As String, Optional strSubCategory As String = "", Optional strSourceName As String = "", Optional strSourcePAN As String = "", Optional strSourceTAN As String = "", Optional strBankName As String = "", Optional intBankID As Integer = 0, Optional strAccountNumber As String = "", Optional strAccountType As String = "", Optional strCompanyName As String = "", Optional strCompanyPAN As String = "", Optional dtDividendDate As Date = Nothing, Optional strDividendType As String = "", Optional strClientName As String = "", Optional strClientPAN As String = "", Optional strInvoiceNumber As String = "", Optional dtInvoiceDate As Date = Nothing, Optional decGrossAmount As Decimal = 0, Optional decExpenses As Decimal = 0, Optional decTDSDeducted As Decimal = 0, Optional decNetAmount As Decimal = 0, Optional decExemptionAmount As Decimal = 0, Optional strExemptionSection As String = "", Optional strSourceType As String = "MANUAL", Optional intAISDetailID As Integer = 0, Optional dtTransactionDate As Date = Nothing, Optional strRemarks As String = "") As Integer
        ' Stays 0 only if the call throws, and then the method rethrows, so callers normally get
        ' the ID set by the procedure.
        Dim intNewOSID As Integer = 0

        Try
            ' The same open-if-closed guard appears in every method; conn is closed again in
            ' Finally, so each call opens its own session.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlClient.SqlParameter)
            params.Add(New SqlClient.SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlClient.SqlParameter("@Asst_Year", strAsstYear))
            params.Add(New SqlClient.SqlParameter("@Income_Category", strIncomeCategory))
            ' Optional strings map empty or Nothing to DBNull, so an omitted value is stored as
            ' NULL rather than as an empty string.
            params.Add(New SqlClient.SqlParameter("@Sub_Category", If(Not String.IsNullOrEmpty(strSubCategory), strSubCategory, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Source_Name", If(Not String.IsNullOrEmpty(strSourceName), strSourceName, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Source_PAN", If(Not String.IsNullOrEmpty(strSourcePAN), strSourcePAN, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Source_TAN", If(Not String.IsNullOrEmpty(strSourceTAN), strSourceTAN, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Bank_Name", If(Not String.IsNullOrEmpty(strBankName), strBankName, DBNull.Value)))
            ' Zero means no bank. CType to Object is needed because If() must unify the Integer
            ' and DBNull branches into one type.
            params.Add(New SqlClient.SqlParameter("@Bank_ID", If(intBankID = 0, DBNull.Value, CType(intBankID, Object))))
            params.Add(New SqlClient.SqlParameter("@Account_Number", If(Not String.IsNullOrEmpty(strAccountNumber), strAccountNumber, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Account_Type", If(Not String.IsNullOrEmpty(strAccountType), strAccountType, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Company_Name", If(Not String.IsNullOrEmpty(strCompanyName), strCompanyName, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Company_PAN", If(Not String.IsNullOrEmpty(strCompanyPAN), strCompanyPAN, DBNull.Value)))
            ' An omitted Date is Nothing, that is Date.MinValue, so only that exact value becomes
            ' NULL; any real date is sent unchanged.
            params.Add(New SqlClient.SqlParameter("@Dividend_Date", If(dtDividendDate = Nothing, DBNull.Value, CType(dtDividendDate, Object))))
            params.Add(New SqlClient.SqlParameter("@Dividend_Type", If(Not String.IsNullOrEmpty(strDividendType), strDividendType, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Client_Name", If(Not String.IsNullOrEmpty(strClientName), strClientName, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Client_PAN", If(Not String.IsNullOrEmpty(strClientPAN), strClientPAN, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Invoice_Number", If(Not String.IsNullOrEmpty(strInvoiceNumber), strInvoiceNumber, DBNull.Value)))
            params.Add(New SqlClient.SqlParameter("@Invoice_Date", If(dtInvoiceDate = Nothing, DBNull.Value, CType(dtInvoiceDate, Object))))
            ' Amounts are always sent as given. A default of 0 is stored as 0, not NULL, and
            ' Net_Amount is not derived here from gross, expenses or TDS.
            params.Add(New SqlClient.SqlParameter("@Gross_Amount", decGrossAmount))
            params.Add(New SqlClient.SqlParameter("@Expenses", decExpenses))
            params.Add(New SqlClient.SqlParameter("@TDS_Deducted", decTDSDeducted))
            params.Add(New SqlClient.SqlParameter("@Net_Amount", decNetAmount))
            params.Add(New SqlClient.SqlParameter("@Exemption_Amount", decExemptionAmount))
            params.Add(New SqlClient.SqlParameter("@Exemption_Section", If(Not String.IsNullOrEmpty(strExemptionSection), strExemptionSection, DBNull.Value)))
            ' Always sent, even if a caller passes an empty string; the default is "MANUAL" when
            ' omitted.
            params.Add(New SqlClient.SqlParameter("@Source_Type", strSourceType))
            ' A zero AIS detail ID becomes NULL, which leaves the row unlinked to any AIS detail.
            params.Add(New SqlClient.SqlParameter("@AIS_Detail_ID", If(intAISDetailID = 0, DBNull.Value, CType(intAISDetailID, Object))))
            params.Add(New SqlClient.SqlParameter("@Transaction_Date", If(dtTransactionDate = Nothing, DBNull.Value, CType(dtTransactionDate, Object))))
            params.Add(New SqlClient.SqlParameter("@Remarks", If(Not String.IsNullOrEmpty(strRemarks), strRemarks, DBNull.Value)))

            ' The procedure must fill this output parameter with the new OS_ID.
            Dim prmNewID As New SqlClient.SqlParameter("@NewOS_ID", SqlDbType.Int)
            prmNewID.Direction = ParameterDirection.Output
            params.Add(prmNewID)

            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_Insert", params.ToArray)
            ' If the procedure leaves the output as DBNull, CInt throws and the catch below
            ' reports it as an insert error.
            intNewOSID = CInt(prmNewID.Value)

        Catch ex As Exception
            ' Wrapping drops the original exception type and stack trace; only its message text
            ' survives.
            Throw New Exception("Error inserting Other Sources (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return intNewOSID
    End Function

    ''' <summary>Gets all Other Sources for a Co_ID + Asst_Year via SP.</summary>
    Public Function fnGetOtherSourcesByCoIDYearSP(intCoID As Integer, strAsstYear As String, Optional strIncomeCategory As String = "") As DataTable
        ' Never returned as Nothing: either a result table, an empty table, or an exception.
        Dim dtbRetVal As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlClient.SqlParameter)
            params.Add(New SqlClient.SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlClient.SqlParameter("@Asst_Year", strAsstYear))

            ' An empty category sends NULL, which the procedure receives as the "no category
            ' filter" case; a non-empty one is passed through.
            If Not String.IsNullOrEmpty(strIncomeCategory) Then
                params.Add(New SqlClient.SqlParameter("@Income_Category", strIncomeCategory))
            Else
                params.Add(New SqlClient.SqlParameter("@Income_Category", DBNull.Value))
            End If

            Dim ds As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_GetByCoIDYear", params.ToArray)

            ' Only the first result set is used; any further tables from the procedure are
            ' ignored.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                dtbRetVal = ds.Tables(0)
            Else
                ' Gives callers an empty table with no columns instead of Nothing when no result
                ' set comes back.
                dtbRetVal = New DataTable
            End If

        Catch ex As Exception
            Throw New Exception("Error retrieving Other Sources (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return dtbRetVal
    End Function

    ''' <summary>Deletes multiple Other Sources by source types via SP.</summary>
    Public Function fnDeleteOtherSourcesBySourceType(intCoID As Integer, strAsstYear As String, sourceTypes() As String) As Boolean
        Dim blnRetVal As Boolean

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' Sends all types as one comma-separated string, e.g. {"AIS","MANUAL"} becomes
            ' "AIS,MANUAL". An empty array sends an empty string, and a Nothing array makes
            ' String.Join throw, which is wrapped below.
            Dim strTypes As String = String.Join(",", sourceTypes)

            Dim params As New List(Of SqlClient.SqlParameter)
            params.Add(New SqlClient.SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlClient.SqlParameter("@Asst_Year", strAsstYear))
            params.Add(New SqlClient.SqlParameter("@Source_Types", strTypes))

            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_DeleteBySourceType", params.ToArray)
            ' True means only that the procedure ran without error. Failure throws instead, so
            ' this method never returns False.
            blnRetVal = True

        Catch ex As Exception
            Throw New Exception("Error deleting by source type (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return blnRetVal
    End Function

    ''' <summary>Checks if AIS-sourced records exist for a Co_ID + Asst_Year via SP.</summary>
    Public Function fnHasAISSourcedRecords(intCoID As Integer, strAsstYear As String) As Boolean
        Dim blnRetVal As Boolean

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlClient.SqlParameter)
            params.Add(New SqlClient.SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlClient.SqlParameter("@Asst_Year", strAsstYear))
            ' A Bit output that the procedure must set to report whether matching AIS-sourced rows
            ' exist.
            Dim prmHasAIS As New SqlClient.SqlParameter("@HasAIS", SqlDbType.Bit)
            prmHasAIS.Direction = ParameterDirection.Output
            params.Add(prmHasAIS)

            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_HasAISRecords", params.ToArray)
            ' CBool on a DBNull output throws, so a procedure that never assigns @HasAIS surfaces
            ' as an error, not as False.
            blnRetVal = CBool(prmHasAIS.Value)

        Catch ex As Exception
            Throw New Exception("Error checking AIS records (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return blnRetVal
    End Function

    ''' <summary>Deletes all Other Sources for a Co_ID + Asst_Year via SP (used when re-uploading AIS).</summary>
    Public Function fnDeleteAllOtherSourcesByCoIDYear(intCoID As Integer, strAsstYear As String) As Boolean
        ' True on success. Errors throw, so False is never returned.
        Dim blnRetVal As Boolean

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlClient.SqlParameter)
            params.Add(New SqlClient.SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlClient.SqlParameter("@Asst_Year", strAsstYear))

            ' Removes every row for the company and year, whatever its source type, unlike
            ' fnDeleteOtherSourcesBySourceType.
            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_DeleteAllByCoIDYear", params.ToArray)
            blnRetVal = True

        Catch ex As Exception
            Throw New Exception("Error deleting all records (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return blnRetVal
    End Function

    ''' <summary>Gets count and total gross amount grouped by source type via SP.</summary>
    Public Function fnGetOtherSourcesCountBySourceType(intCoID As Integer, strAsstYear As String) As DataTable
        Dim dtbRetVal As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlClient.SqlParameter)
            params.Add(New SqlClient.SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlClient.SqlParameter("@Asst_Year", strAsstYear))

            ' The column layout of the returned table is defined entirely by the procedure; this
            ' method passes it through unchanged.
            Dim ds As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_GetCountBySourceType", params.ToArray)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                dtbRetVal = ds.Tables(0)
            Else
                dtbRetVal = New DataTable
            End If

        Catch ex As Exception
            Throw New Exception("Error getting count by source type (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return dtbRetVal
    End Function

    ''' <summary>
    ''' Returns the standard deduction for a year and regime from the master table, falling back to
    ''' a fixed amount whenever no positive value is read. Unlike the other methods it never throws.
    ''' </summary>
    Public Function fnGetStdDeductionLimit(strAsstYear As String, strTaxRegime As String) As Decimal
        Dim decRetVal As Decimal

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' A plain parameterized query rather than a procedure. ISNULL turns a NULL amount into
            ' 0, which then triggers the fallback below.
            Dim cmd As New SqlClient.SqlCommand("SELECT ISNULL(Deduction_Amount, 0) FROM brarevo.IT_Standard_Deduction_Master WHERE Asst_Year = @AsstYear AND Tax_Regime = @TaxRegime AND Is_Active = 1", conn)
            cmd.Parameters.AddWithValue("@AsstYear", strAsstYear)
            cmd.Parameters.AddWithValue("@TaxRegime", strTaxRegime)

            ' ExecuteScalar returns the first column of the first row, so if several active rows
            ' match, only the first is used. It returns Nothing when no row matches.
            Dim result As Object = cmd.ExecuteScalar()
            ' Zero or negative amounts are treated like a missing row and replaced by the
            ' fallback.
            If result IsNot Nothing AndAlso Not IsDBNull(result) AndAlso CDec(result) > 0 Then
                decRetVal = CDec(result)
            Else
                ' Fallback to hardcoded value if no positive amount is found
                decRetVal = If(String.Compare(strAsstYear, "2025-2026") >= 0, 75000D, 50000D)
            End If

        Catch ex As Exception
            ' Fallback on any error
            decRetVal = If(String.Compare(strAsstYear, "2025-2026") >= 0, 75000D, 50000D)
        Finally
            ' Closing here happens on both the normal path and the swallowed-error path.
            conn.Close()
        End Try

        ' Worked case: no row and strAsstYear "2024-2025" compares below "2025-2026", giving
        ' 50000. "2026-2027" compares above it, giving 75000.
        Return decRetVal
    End Function

    ''' <summary>
    ''' Calls the same procedure with the same parameters and the same empty-table handling as
    ''' fnGetOtherSourcesByCoIDYearSP, so both return the same data.
    ''' </summary>
    Public Function fnGetOtherSourcesByCoIDYear(intCoID As Integer, strAsstYear As String, Optional strIncomeCategory As String = "") As DataTable
        Dim dtbRetVal As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlClient.SqlParameter)

            params.Add(New SqlClient.SqlParameter("@Co_ID", intCoID))
            params.Add(New SqlClient.SqlParameter("@Asst_Year", strAsstYear))

            ' Optional category filter
            If Not String.IsNullOrEmpty(strIncomeCategory) Then
                params.Add(New SqlClient.SqlParameter("@Income_Category", strIncomeCategory))
            Else
                params.Add(New SqlClient.SqlParameter("@Income_Category", DBNull.Value))
            End If

            ' A Nothing DataSet or one with no tables both fall through to an empty DataTable
            ' below.
            Dim ds As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_GetByCoIDYear", params.ToArray)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                dtbRetVal = ds.Tables(0)
            Else
                dtbRetVal = New DataTable
            End If

        Catch ex As Exception
            Throw New Exception("Error retrieving Other Sources (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return dtbRetVal
    End Function

    ''' <summary>Deletes a single Other Sources record via SP.</summary>
    Public Function fnDeleteOtherSources(intOS_ID As Integer) As Boolean
        ' Set to True only after the delete procedure returns; errors throw instead of returning
        ' False.
        Dim blnRetVal As Boolean

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim params As New List(Of SqlClient.SqlParameter)
            ' Deletes by primary key alone, with no company or year check here.
            params.Add(New SqlClient.SqlParameter("@OS_ID", intOS_ID))

            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.StoredProcedure, "brarevo.usp_IT_OS_Delete", params.ToArray)
            ' True even if no row had this OS_ID, since the affected row count is not read.
            blnRetVal = True

        Catch ex As Exception
            Throw New Exception("Error deleting Other Sources (SP): " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return blnRetVal
    End Function

#End Region

End Class
