' Reads AIS reconciliation counts and a tax trial balance from the company database, and manages
' the letter feature's on/off flag and its bank and demat details in the master database. Every
' method uses the shared conn field and closes it in Finally, so these calls cannot overlap on one
' instance. Failures are handled differently per method: the summary rethrows, the trial balance
' returns an empty table, and the letter methods log the error and return False, Nothing or the
' logged message. fnSaveLetterDetails pushes a DataTable's pending row changes through stored
' procedures in one transaction, using fnLetterVal to turn blank text into NULL.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports libDAAB
Imports libMessages
Imports ZXing
Imports ZXing.QrCode
Imports ZXing.Rendering

Partial Public Class clsDataLayer


#Region "Enums"
    Public Enum ImportType
        Display
        Script
        FA
        Group
        Account
    End Enum
    ''' <summary>
    ''' Backed by Short, so FullAllotment is 0, FullRefund is 1 and Part is 2.
    ''' </summary>
    Public Enum AllotmentType As Short
        FullAllotment
        FullRefund
        Part
    End Enum
    ''' <summary>
    ''' The document ids that the sales invoice saves compare intDocID with.
    ''' </summary>
    Public Enum DocumentID
        Sales = 10
        Sales_Return = 11
        Debit_Note = 18
    End Enum

#End Region
#Region "Variables"
#End Region
#Region "Reconciliation Summary - Phase 4"
    ''' <summary>
    ''' Get overall reconciliation summary for dashboard
    ''' </summary>
    ''' <param name="CompID">Company ID</param>
    ''' <param name="AsstYear">Assessment Year (e.g., "2024-25")</param>
    ''' <returns>DataTable with summary statistics</returns>
    Public Function fnGetReconciliationSummary(CompID As Integer, AsstYear As String) As DataTable
        Try
            ' Opens only when closed, but Finally closes it regardless, so a connection the caller
            ' had open is closed on return.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Each SUM(CASE ...) counts one status in a single pass, and a status outside the six
            ' listed is counted only in Total_Records. For example, 10 rows with 6 MATCHED, 3
            ' RECONCILED and 1 other give Total_Records 10, Matched 6, Reconciled 3 and zero for
            ' the rest. With no matching rows, COUNT gives 0 but each SUM gives NULL. The INNER
            ' JOIN drops reconciliation rows without an import header, and quotes in AsstYear are
            ' doubled.
            strSql = "SELECT " &
                "COUNT(*) AS Total_Records, " &
                "SUM(CASE WHEN Status = 'MATCHED' THEN 1 ELSE 0 END) AS Matched, " &
                "SUM(CASE WHEN Status = 'MINOR_DIFF' THEN 1 ELSE 0 END) AS Minor_Diff, " &
                "SUM(CASE WHEN Status = 'MAJOR_DIFF' THEN 1 ELSE 0 END) AS Major_Diff, " &
                "SUM(CASE WHEN Status = 'ONLY_IN_AIS' THEN 1 ELSE 0 END) AS Only_In_AIS, " &
                "SUM(CASE WHEN Status = 'ONLY_IN_BOOKS' THEN 1 ELSE 0 END) AS Only_In_Books, " &
                "SUM(CASE WHEN Status = 'RECONCILED' THEN 1 ELSE 0 END) AS Reconciled " &
                "FROM brarevo.IT_AIS_Reconciliation R " &
                "INNER JOIN brarevo.IT_AIS_Import_Header H ON R.AIS_Import_ID = H.AIS_Import_ID " &
                "WHERE R.Co_ID = " & CompID & " AND R.Asst_Year = '" & Replace(AsstYear, "'", "''") & "'"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' An aggregate query without GROUP BY yields one row, so Nothing comes back only if no
            ' table is returned.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Rewraps with only the message text, so callers get a plain Exception.
            Throw New Exception("DL Error getting reconciliation summary: " & ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Get detailed tax trial balance grouped by IT Head
    ''' </summary>
    ''' <param name="coID">Company ID</param>
    ''' <param name="asOnDate">Date of trial balance</param>
    ''' <returns>DataTable ordered by IT_Head, IT_Schedule, GroupHead, Ac_Name</returns>
    Public Function fnGetTaxTrialBalance(coID As Integer, asOnDate As Date) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The invariant culture keeps the month abbreviation in English (e.g. 31-Mar-2025)
            ' whatever the thread culture is; coID is an Integer, so only digits are concatenated.
            Dim strQuery As String = "SELECT * FROM brarevo.fn_GetTaxTrialBalance(" & coID & ", '" & asOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "') " &
                     "ORDER BY IT_Head, IT_Schedule, GroupHead, Ac_Name"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)

            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return New DataTable()
            End If

        Catch ex As Exception
            ' Errors are swallowed here, so callers cannot tell a failure from an empty result.
            Return New DataTable() ' to prevent crash in frmViewIncomeTax
        Finally
            conn.Close()
        End Try
    End Function

#End Region

    Public Function fnGetLettersEnabled() As Boolean
        Try
            Call fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
            ' Read Letters toggle from Master DB - shared across all companies
            Dim val As Object = SqlHelper.ExecuteScalar(conn, CommandType.Text,
                "SELECT TOP 1 Par_Value FROM sbMaster.Project_Parameter WHERE Par_ShortName = 'Letters'")
            ' A missing row or a NULL value means the feature is off.
            If val Is Nothing OrElse val Is DBNull.Value Then Return False
            ' Only the trimmed value "1" enables letters; "true" or "01" give False.
            Return Trim(val.ToString()) = "1"
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, Nothing, "fnGetLettersEnabled")
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetLetterDetails(ByVal blnDemat As Boolean) As DataTable
        Try
            Call fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
            ' IIf returns Object, hence ToString; blnDemat selects the demat or the bank
            ' procedure.
            Dim cmd As New SqlCommand(IIf(blnDemat, "sbMaster.Usp_GetLetterDematDetails", "sbMaster.Usp_GetLetterBankDetails").ToString(), conn)
            cmd.CommandType = CommandType.StoredProcedure
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, Nothing, "fnGetLetterDetails")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnSaveLetterDetails(ByVal blnDemat As Boolean, ByVal dt As DataTable) As String
        Dim trans As SqlTransaction = Nothing
        ' The prefix picks the column set, so the demat Id column is Ld_Id and the bank one is
        ' Lb_Id.
        Dim prefix As String = IIf(blnDemat, "Ld_", "Lb_").ToString()
        Try
            Call fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
            ' All rows share one transaction, so a failure on any row undoes the rows already
            ' sent.
            trans = conn.BeginTransaction("Letters Save")
            For Each drow As DataRow In dt.Rows
                Dim cmd As New SqlCommand()
                cmd.Connection = conn
                cmd.Transaction = trans
                cmd.CommandType = CommandType.StoredProcedure
                Select Case drow.RowState
                    Case DataRowState.Deleted
                        ' A deleted row only exposes its Original version, and a row with no Id
                        ' was never stored, so it needs no delete call.
                        Dim delId As Object = drow(prefix & "Id", DataRowVersion.Original)
                        If delId Is DBNull.Value Then Continue For
                        cmd.CommandText = IIf(blnDemat, "sbMaster.Usp_DeleteLetterDematDetails", "sbMaster.Usp_DeleteLetterBankDetails").ToString()
                        cmd.Parameters.AddWithValue("@Id", delId)
                    Case DataRowState.Added, DataRowState.Modified
                        cmd.CommandText = IIf(blnDemat, "sbMaster.Usp_SaveLetterDematDetails", "sbMaster.Usp_SaveLetterBankDetails").ToString()
                        ' A new row without an Id is sent with @Id 0 to the save procedure.
                        cmd.Parameters.AddWithValue("@Id", IIf(drow(prefix & "Id") Is DBNull.Value, 0, drow(prefix & "Id")))
                        cmd.Parameters.AddWithValue("@SrNo", drow(prefix & "SrNo"))
                        If blnDemat Then
                            cmd.Parameters.AddWithValue("@BrokerName", fnLetterVal(drow("Ld_BrokerName")))
                            cmd.Parameters.AddWithValue("@NickName", fnLetterVal(drow("Ld_NickName")))
                            cmd.Parameters.AddWithValue("@AcName", fnLetterVal(drow("Ld_AcName")))
                            cmd.Parameters.AddWithValue("@DematAc", fnLetterVal(drow("Ld_DematAc")))
                            cmd.Parameters.AddWithValue("@ClientCode", fnLetterVal(drow("Ld_ClientCode")))
                        Else
                            cmd.Parameters.AddWithValue("@BankName", fnLetterVal(drow("Lb_BankName")))
                            cmd.Parameters.AddWithValue("@NickName", fnLetterVal(drow("Lb_NickName")))
                            cmd.Parameters.AddWithValue("@AcName", fnLetterVal(drow("Lb_AcName")))
                            cmd.Parameters.AddWithValue("@AccountNo", fnLetterVal(drow("Lb_AccountNo")))
                            cmd.Parameters.AddWithValue("@CustomerId", fnLetterVal(drow("Lb_CustomerId")))
                        End If
                        cmd.Parameters.AddWithValue("@Nomination", fnLetterVal(drow(prefix & "Nomination")))
                        cmd.Parameters.AddWithValue("@Remarks", fnLetterVal(drow(prefix & "Remarks")))
                        cmd.Parameters.AddWithValue("@Address", fnLetterVal(drow(prefix & "Address")))
                        cmd.Parameters.AddWithValue("@Phone", fnLetterVal(drow(prefix & "Phone")))
                        cmd.Parameters.AddWithValue("@Email", fnLetterVal(drow(prefix & "Email")))
                    ' Unchanged and detached rows send nothing.
                    Case Else
                        Continue For
                End Select
                cmd.ExecuteNonQuery()
            Next
            ' An empty string means success; the method does not call AcceptChanges, so dt keeps
            ' its row states after the commit.
            trans.Commit()
            Return ""
        Catch ex As Exception
            ' The rollback has its own Try so that an error during rollback does not replace the
            ' original exception.
            Try
                If trans IsNot Nothing Then trans.Rollback()
            Catch
            End Try
            ' Returns whatever text the logger gives back as the error result.
            Return modDlErrorLog.FnLogDlError(ex, Nothing, "fnSaveLetterDetails")
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetLetterSender(ByVal intCoId As Integer) As DataTable
        Try
            Call fnAttachConnection(DataBaseType.User, False)
            conn.Open()
            ' The company id goes in as a parameter; an unknown id yields an empty table rather
            ' than Nothing.
            Dim cmd As New SqlCommand("SELECT CO_Name, CO_Address1, CO_Address2, CO_Address3, CO_Address4, " &
        "CO_City, CO_PinCode, CO_Contact_No, CO_Email " &
        "FROM brarevo.Company_Master WHERE CO_Id = @CoId", conn)
            cmd.Parameters.AddWithValue("@CoId", intCoId)
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, Nothing, "fnGetLetterSender")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Normalises a cell for the letter procedures: Nothing, DBNull or whitespace-only text becomes
    ''' DBNull, and other values are trimmed, e.g. " Main Branch " becomes "Main Branch" and "   "
    ''' becomes DBNull.
    ''' </summary>
    Private Function fnLetterVal(ByVal obj As Object) As Object
        If obj Is Nothing OrElse obj Is DBNull.Value Then Return DBNull.Value
        Dim s As String = Trim(obj.ToString())
        Return If(s = "", DBNull.Value, CObj(s))
    End Function
End Class
