' Provides database access for two kinds of records kept per Co_ID and Asst_Year: TDS rows,
' handled through stored procedures in the brarevo schema, and VIA deduction rows, handled through
' inline SQL run by libDAAB.SqlHelper. Each method follows the same pattern on the shared
' connection conn: attach and open it if it is closed, run one command, then close it in Finally
' whether the call succeeded or failed, so a connection the caller had open is closed too.
' Optional text, date and ID arguments left at their defaults are sent as DBNull. Errors are
' rethrown as a plain Exception whose message is a prefix plus the original message. VIA inserts
' and updates run inside a transaction that is rolled back on failure.
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

    Public Function fnInsertTDS(ByVal intCoID As Integer, ByVal strAsstYear As String, ByVal strDeductorName As String _
                       , ByVal strDeductorTAN As String, ByVal strIncomeType As String, ByVal strSectionCode As String _
                       , ByVal decIncomeAmount As Decimal, ByVal decTDSDeducted As Decimal _
                       , Optional ByVal strQuarter As String = "", Optional ByVal dtDateOfDeduction As Date = Nothing _
                       , Optional ByVal dtDateOfDeposit As Date = Nothing, Optional ByVal strSourceType As String = "MANUAL" _
                       , Optional ByVal intAISDetailID As Integer = 0, Optional ByVal blnIsVerified As Boolean = False _
                       , Optional ByVal blnIsClaimed As Boolean = True, Optional ByVal strRemarks As String = "") As Integer

        ' Returned only after the procedure completes; a failure throws instead of returning this
        ' 0.
        Dim intNewTDSID As Integer = 0

        Try
            ' Only a closed connection is attached and opened; an already open one is reused as
            ' is, but Finally still closes it.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlClient.SqlCommand("brarevo.usp_IT_TDS_Insert", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)
            cmd.Parameters.AddWithValue("@Deductor_Name", strDeductorName)
            ' An empty or Nothing TAN is stored as NULL rather than an empty string; Quarter and
            ' Remarks below follow the same rule.
            cmd.Parameters.AddWithValue("@Deductor_TAN", If(Not String.IsNullOrEmpty(strDeductorTAN), strDeductorTAN, DBNull.Value))
            cmd.Parameters.AddWithValue("@Income_Type", strIncomeType)
            cmd.Parameters.AddWithValue("@Section_Code", strSectionCode)
            cmd.Parameters.AddWithValue("@Income_Amount", decIncomeAmount)
            cmd.Parameters.AddWithValue("@TDS_Deducted", decTDSDeducted)
            cmd.Parameters.AddWithValue("@Quarter", If(Not String.IsNullOrEmpty(strQuarter), strQuarter, DBNull.Value))
            ' A Date left at its default equals Nothing (Date.MinValue), so an omitted deduction
            ' or deposit date becomes NULL instead of that minimum value.
            cmd.Parameters.AddWithValue("@Date_Of_Deduction", If(dtDateOfDeduction = Nothing, DBNull.Value, dtDateOfDeduction))
            cmd.Parameters.AddWithValue("@Date_Of_Deposit", If(dtDateOfDeposit = Nothing, DBNull.Value, dtDateOfDeposit))
            cmd.Parameters.AddWithValue("@Source_Type", strSourceType)
            ' 0 is taken to mean no AIS_Detail_ID and is sent as NULL.
            cmd.Parameters.AddWithValue("@AIS_Detail_ID", If(intAISDetailID = 0, DBNull.Value, intAISDetailID))
            cmd.Parameters.AddWithValue("@Is_Verified", blnIsVerified)
            cmd.Parameters.AddWithValue("@Is_Claimed", blnIsClaimed)
            cmd.Parameters.AddWithValue("@Remarks", If(Not String.IsNullOrEmpty(strRemarks), strRemarks, DBNull.Value))

            ' The procedure fills this parameter with the new key; its Value can be read only
            ' after ExecuteNonQuery returns.
            Dim outputParam As New SqlClient.SqlParameter("@NewTDS_ID", SqlDbType.Int)
            outputParam.Direction = ParameterDirection.Output
            cmd.Parameters.Add(outputParam)

            cmd.ExecuteNonQuery()
            intNewTDSID = CInt(outputParam.Value)

        Catch ex As Exception
            ' Only the message text survives, with a prefix naming the operation; the caught
            ' exception is not attached as the inner exception.
            Throw New Exception("Error inserting TDS: " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return intNewTDSID
    End Function


    ''' <summary>
    ''' Rewrites the TDS row identified by intTDS_ID through usp_IT_TDS_Update, using the same
    ''' empty-to-NULL mapping as fnInsertTDS. Co_ID, Asst_Year, Source_Type and AIS_Detail_ID are
    ''' not passed. It returns True on completion and throws on failure, so False is never returned.
    ''' </summary>
    Public Function fnUpdateTDS(ByVal intTDS_ID As Integer, ByVal strDeductorName As String, ByVal strDeductorTAN As String _
                       , ByVal strIncomeType As String, ByVal strSectionCode As String _
                       , ByVal decIncomeAmount As Decimal, ByVal decTDSDeducted As Decimal _
                       , Optional ByVal strQuarter As String = "", Optional ByVal dtDateOfDeduction As Date = Nothing _
                       , Optional ByVal dtDateOfDeposit As Date = Nothing, Optional ByVal blnIsVerified As Boolean = False _
                       , Optional ByVal blnIsClaimed As Boolean = True, Optional ByVal strRemarks As String = "") As Boolean

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlClient.SqlCommand("brarevo.usp_IT_TDS_Update", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@TDS_ID", intTDS_ID)
            cmd.Parameters.AddWithValue("@Deductor_Name", strDeductorName)
            cmd.Parameters.AddWithValue("@Deductor_TAN", If(Not String.IsNullOrEmpty(strDeductorTAN), strDeductorTAN, DBNull.Value))
            cmd.Parameters.AddWithValue("@Income_Type", strIncomeType)
            cmd.Parameters.AddWithValue("@Section_Code", strSectionCode)
            cmd.Parameters.AddWithValue("@Income_Amount", decIncomeAmount)
            cmd.Parameters.AddWithValue("@TDS_Deducted", decTDSDeducted)
            cmd.Parameters.AddWithValue("@Quarter", If(Not String.IsNullOrEmpty(strQuarter), strQuarter, DBNull.Value))
            ' Omitted dates reach the procedure as NULL, not as the values already stored, so a
            ' caller editing other fields needs to pass the existing dates again.
            cmd.Parameters.AddWithValue("@Date_Of_Deduction", If(dtDateOfDeduction = Nothing, DBNull.Value, dtDateOfDeduction))
            cmd.Parameters.AddWithValue("@Date_Of_Deposit", If(dtDateOfDeposit = Nothing, DBNull.Value, dtDateOfDeposit))
            cmd.Parameters.AddWithValue("@Is_Verified", blnIsVerified)
            cmd.Parameters.AddWithValue("@Is_Claimed", blnIsClaimed)
            cmd.Parameters.AddWithValue("@Remarks", If(Not String.IsNullOrEmpty(strRemarks), strRemarks, DBNull.Value))

            cmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Throw New Exception("Error updating TDS: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Passes only the row key to usp_IT_TDS_Delete; returns True on completion, and errors throw.
    ''' </summary>
    Public Function fnDeleteTDS(ByVal intTDS_ID As Integer) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlClient.SqlCommand("brarevo.usp_IT_TDS_Delete", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@TDS_ID", intTDS_ID)

            cmd.ExecuteNonQuery()
            Return True

        Catch ex As Exception
            Throw New Exception("Error deleting TDS: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Fills a DataTable with the rows usp_IT_TDS_GetByCoIDYear returns for the company and year;
    ''' an empty result gives a table with no rows.
    ''' </summary>
    Public Function fnGetTDSByCoIDYear(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlClient.SqlCommand("brarevo.usp_IT_TDS_GetByCoIDYear", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)

            ' Fill is handed a connection that is already open, so it leaves it open; the Finally
            ' block closes it.
            Dim da As New SqlClient.SqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            Throw New Exception("Error retrieving TDS: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Same flow as fnGetTDSByCoIDYear but against usp_IT_TDS_GetSummary; the columns and grouping
    ''' of the result come from that procedure.
    ''' </summary>
    Public Function fnGetTDSSummary(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim cmd As New SqlClient.SqlCommand("brarevo.usp_IT_TDS_GetSummary", conn)
            cmd.CommandType = CommandType.StoredProcedure

            cmd.Parameters.AddWithValue("@Co_ID", intCoID)
            cmd.Parameters.AddWithValue("@Asst_Year", strAsstYear)

            Dim da As New SqlClient.SqlDataAdapter(cmd)
            Dim dt As New DataTable
            da.Fill(dt)
            Return dt

        Catch ex As Exception
            Throw New Exception("Error retrieving TDS Summary: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Inserts one VIA_Deduction_Details row with Is_Active fixed at 1 and returns its identity
    ''' value. Amounts default to 0 rather than NULL, while omitted optional text fields and the
    ''' payment date become NULL.
    ''' </summary>
    Public Function fnInsertVIADeduction(ByVal intCoID As Integer, ByVal strAsstYear As String _
                          , ByVal strSectionCode As String, Optional ByVal strSubSection As String = "" _
                          , Optional ByVal strInvestmentType As String = "" _
                          , Optional ByVal strInstitutionName As String = "" _
                          , Optional ByVal strPolicyNumber As String = "" _
                          , Optional ByVal decAmountInvested As Decimal = 0 _
                          , Optional ByVal decAmountEligible As Decimal = 0 _
                          , Optional ByVal decAmountClaimed As Decimal = 0 _
                          , Optional ByVal dtPaymentDate As Date = Nothing _
                          , Optional ByVal strModeOfPayment As String = "" _
                          , Optional ByVal strProofDocument As String = "" _
                          , Optional ByVal strRemarks As String = "") As Integer

        Dim intNewVIADetailID As Integer = 0
        ' Declared outside Try so Catch can roll back. It stays Nothing if attaching or opening
        ' the connection fails, and then no rollback is attempted.
        Dim trans As SqlClient.SqlTransaction = Nothing

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' The transaction belongs to conn; SqlHelper receives it so the insert and the
            ' identity query run inside it.
            trans = conn.BeginTransaction("Insert VIA Deduction")

            ' strSql is a class-level field shared with other methods and is overwritten here. The
            ' trailing SELECT SCOPE_IDENTITY() in the same batch returns the identity created by
            ' this INSERT.
            strSql = "INSERT INTO brarevo.VIA_Deduction_Details (Co_ID, Asst_Year, Section_Code, Sub_Section" & _
                    ", Investment_Type, Institution_Name, Policy_Number, Amount_Invested, Amount_Eligible" & _
                    ", Amount_Claimed, Payment_Date, Mode_Of_Payment, Proof_Document, Remarks, Is_Active) " & _
                    "VALUES (@Co_ID, @Asst_Year, @Section_Code, @Sub_Section, @Investment_Type, @Institution_Name" & _
                    ", @Policy_Number, @Amount_Invested, @Amount_Eligible, @Amount_Claimed, @Payment_Date" & _
                    ", @Mode_Of_Payment, @Proof_Document, @Remarks, 1); SELECT SCOPE_IDENTITY()"

            ' SCOPE_IDENTITY() comes back as a decimal, which CInt converts to Integer. Nothing
            ' for year or section code is sent as an empty string, not NULL, unlike the optional
            ' fields. .Date drops the time of day, so a payment value taken in the afternoon is
            ' stored as midnight of that same day.
            intNewVIADetailID = CInt(libDAAB.SqlHelper.ExecuteScalar(trans, CommandType.Text, strSql _
                    , New SqlClient.SqlParameter("@Co_ID", intCoID) _
                    , New SqlClient.SqlParameter("@Asst_Year", If(strAsstYear, "")) _
                    , New SqlClient.SqlParameter("@Section_Code", If(strSectionCode, "")) _
                    , New SqlClient.SqlParameter("@Sub_Section", If(Not String.IsNullOrEmpty(strSubSection), strSubSection, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Investment_Type", If(Not String.IsNullOrEmpty(strInvestmentType), strInvestmentType, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Institution_Name", If(Not String.IsNullOrEmpty(strInstitutionName), strInstitutionName, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Policy_Number", If(Not String.IsNullOrEmpty(strPolicyNumber), strPolicyNumber, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Amount_Invested", decAmountInvested) _
                    , New SqlClient.SqlParameter("@Amount_Eligible", decAmountEligible) _
                    , New SqlClient.SqlParameter("@Amount_Claimed", decAmountClaimed) _
                    , New SqlClient.SqlParameter("@Payment_Date", If(dtPaymentDate = Nothing, DBNull.Value, dtPaymentDate.Date)) _
                    , New SqlClient.SqlParameter("@Mode_Of_Payment", If(Not String.IsNullOrEmpty(strModeOfPayment), strModeOfPayment, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Proof_Document", If(Not String.IsNullOrEmpty(strProofDocument), strProofDocument, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Remarks", If(Not String.IsNullOrEmpty(strRemarks), strRemarks, DBNull.Value))))

            ' The commit comes only after the identity has been read; the connection is then
            ' closed in Finally.
            trans.Commit()

        Catch ex As Exception
            ' Undoes the insert when the scalar call failed after the transaction had begun.
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception("Error inserting VIA Deduction: " & ex.Message)
        Finally
            conn.Close()
        End Try

        Return intNewVIADetailID
    End Function


    ''' <summary>
    ''' Overwrites every column listed in the UPDATE, so any optional argument left out resets its
    ''' column. For example, called with only an ID and a section code, the three amounts become 0,
    ''' and the other text fields and Payment_Date become NULL. Co_ID, Asst_Year and Is_Active are
    ''' left unchanged, and Modified_Date is set from the server's GETDATE().
    ''' </summary>
    Public Function fnUpdateVIADeduction(ByVal intVIADetailID As Integer, ByVal strSectionCode As String _
                          , Optional ByVal strSubSection As String = "" _
                          , Optional ByVal strInvestmentType As String = "" _
                          , Optional ByVal strInstitutionName As String = "" _
                          , Optional ByVal strPolicyNumber As String = "" _
                          , Optional ByVal decAmountInvested As Decimal = 0 _
                          , Optional ByVal decAmountEligible As Decimal = 0 _
                          , Optional ByVal decAmountClaimed As Decimal = 0 _
                          , Optional ByVal dtPaymentDate As Date = Nothing _
                          , Optional ByVal strModeOfPayment As String = "" _
                          , Optional ByVal strProofDocument As String = "" _
                          , Optional ByVal strRemarks As String = "") As Boolean

        Dim trans As SqlClient.SqlTransaction = Nothing

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            trans = conn.BeginTransaction("Update VIA Deduction")

            strSql = "UPDATE brarevo.VIA_Deduction_Details SET " & _
                    "Section_Code = @Section_Code, Sub_Section = @Sub_Section, " & _
                    "Investment_Type = @Investment_Type, " & _
                    "Institution_Name = @Institution_Name, " & _
                    "Policy_Number = @Policy_Number, " & _
                    "Amount_Invested = @Amount_Invested, Amount_Eligible = @Amount_Eligible, " & _
                    "Amount_Claimed = @Amount_Claimed, Payment_Date = @Payment_Date, " & _
                    "Mode_Of_Payment = @Mode_Of_Payment, " & _
                    "Proof_Document = @Proof_Document, " & _
                    "Remarks = @Remarks, " & _
                    "Modified_Date = GETDATE() " & _
                    "WHERE VIA_Detail_ID = @VIA_Detail_ID"

            ' The row count from ExecuteNonQuery is not read, so an ID that matches no row still
            ' commits and returns True.
            libDAAB.SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql _
                    , New SqlClient.SqlParameter("@Section_Code", If(strSectionCode, "")) _
                    , New SqlClient.SqlParameter("@Sub_Section", If(Not String.IsNullOrEmpty(strSubSection), strSubSection, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Investment_Type", If(Not String.IsNullOrEmpty(strInvestmentType), strInvestmentType, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Institution_Name", If(Not String.IsNullOrEmpty(strInstitutionName), strInstitutionName, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Policy_Number", If(Not String.IsNullOrEmpty(strPolicyNumber), strPolicyNumber, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Amount_Invested", decAmountInvested) _
                    , New SqlClient.SqlParameter("@Amount_Eligible", decAmountEligible) _
                    , New SqlClient.SqlParameter("@Amount_Claimed", decAmountClaimed) _
                    , New SqlClient.SqlParameter("@Payment_Date", If(dtPaymentDate = Nothing, DBNull.Value, dtPaymentDate.Date)) _
                    , New SqlClient.SqlParameter("@Mode_Of_Payment", If(Not String.IsNullOrEmpty(strModeOfPayment), strModeOfPayment, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Proof_Document", If(Not String.IsNullOrEmpty(strProofDocument), strProofDocument, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@Remarks", If(Not String.IsNullOrEmpty(strRemarks), strRemarks, DBNull.Value)) _
                    , New SqlClient.SqlParameter("@VIA_Detail_ID", intVIADetailID))

            trans.Commit()
            Return True

        Catch ex As Exception
            ' Rolls back the update when the statement failed after the transaction was begun,
            ' then rethrows with the prefixed message.
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception("Error updating VIA Deduction: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetVIADeductions(ByVal intCoID As Integer, ByVal strAsstYear As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "EXEC brarevo.Usp_GetVIADeductionsByYear @ComID = @ComID, @Asst_Year = @Asst_Year"

            Dim ds As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql _
                    , New SqlClient.SqlParameter("@ComID", intCoID) _
                    , New SqlClient.SqlParameter("@Asst_Year", If(strAsstYear, "")))
            ' Only the first result set is returned; a missing DataSet, or one with no tables,
            ' yields a new empty DataTable rather than Nothing.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            Throw New Exception("Error retrieving VIA Deductions: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Selects all columns of the row with the given ID. There is no Is_Active filter, so rows
    ''' hidden by fnDeleteVIADeduction are still returned; no match gives a table with zero rows.
    ''' </summary>
    Public Function fnGetVIADeductionByID(ByVal intVIADetailID As Integer) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "SELECT * FROM brarevo.VIA_Deduction_Details WHERE VIA_Detail_ID = " & intVIADetailID
            Dim ds As DataSet = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            Throw New Exception("Error retrieving VIA Deduction by ID: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Soft delete: the row stays in VIA_Deduction_Details with Is_Active set to 0 and
    ''' Modified_Date stamped. Unlike insert and update, it runs as a single statement without a
    ''' transaction, and it returns True without checking how many rows changed.
    ''' </summary>
    Public Function fnDeleteVIADeduction(ByVal intVIADetailID As Integer) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "UPDATE brarevo.VIA_Deduction_Details SET Is_Active = 0, Modified_Date = GETDATE() " & _
                    "WHERE VIA_Detail_ID = " & intVIADetailID

            libDAAB.SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True

        Catch ex As Exception
            Throw New Exception("Error deleting VIA Deduction: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


End Class
