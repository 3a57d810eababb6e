' Holds the data-layer routines for stock challans, GRN and bill lookups, project parameters, data
' master entries and GP-based profit and loss datasets. They read their inputs from class-level
' fields such as strTransNo, dtTransDate, strACName and intLoggedCompanyID, which the caller must
' set before each call, and they return results through return values and the StrMsg and
' strTransNo fields. Each query method shares the class connection conn: it attaches and opens it
' through fnAttachConnection when it is closed, and closes it in Finally. The two save methods run
' a header procedure, take back its transaction number, then delete and reinsert the detail rows
' inside one SQL transaction.
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports libMessages.clsMessages
Imports System.Data.SqlTypes
Imports System.Windows.Forms
Imports System.Math
Imports SolleTix.Adminpack.DataLayer.clsDataLayer
Imports SolleTix.Adminpack.DataLayer.modDataTable

Partial Public Class clsDataLayer


    ''' <summary>
    ''' Returns True only when the header and every detail row are committed together; on False,
    ''' StrMsg holds either the header procedure's ErrMsg or a generic failure text.
    ''' </summary>
    Public Function fnSaveChallan() As Boolean
        Dim sqlTransaction As SqlTransaction
        Dim sqlCmd As New SqlCommand
        Dim strCmd As String
        Dim mdsTrans As DataSet

        Try
            ' A closed connection is first bound to the user database by fnAttachConnection, and
            ' only then opened; an already open connection is reused as it is.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Header, detail delete and detail inserts all run on this one transaction, so a
            ' failure at any step leaves no partial challan behind.
            sqlTransaction = conn.BeginTransaction("Challan Transaction")
            ' Dates are formatted as dd-MMM-yyyy with the invariant culture, so month names do not
            ' depend on the machine's locale. Single quotes in text fields are doubled so they
            ' survive inside the literals. blnLock_Status is sent as 1 or 0.
            strCmd = "Execute Usp_CallSaveChallanHdr '" & Replace(strTransNo, "'", "''") & "','" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strACName, "'", "''") & "', '" & Replace(strChallanNo, "'", "''") & "', '" & strChallanDt.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','',0, '" & Replace(strRemarks, "'", "''") & "', " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", " & IIf(blnLock_Status = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "'," & intDocID
            Dim Ds1 As DataSet = Nothing
            Ds1 = SqlHelper.ExecuteDataset(sqlTransaction, CommandType.Text, strCmd)
            ' The procedure's first result row must carry ErrMsg and STK_TransNo columns; if no
            ' row comes back, the indexing throws and control goes to Catch.
            Me.StrMsg = Ds1.Tables(0).Rows(0).Item("ErrMsg").ToString()
            ' strTransNo is overwritten with the number the header procedure returns, or 0 when it
            ' is NULL, so the detail commands below use that returned number.
            Me.strTransNo = IIf(IsDBNull(Ds1.Tables(0).Rows(0).Item("STK_TransNo")) = True, 0, Ds1.Tables(0).Rows(0).Item("STK_TransNo"))
            ' Exit Function inside Try still runs Finally, so the connection is closed after this
            ' rollback as well.
            If Me.StrMsg <> "" Then fnSaveChallan = False : sqlTransaction.Rollback() : Exit Function


            ' Existing detail rows for the transaction are removed first, so saving an edited
            ' challan replaces its lines instead of adding to them.
            strCmd = "Execute Usp_DelChallanDtl '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(sqlTransaction, CommandType.Text, strCmd)
            ' An empty DtItemDetails commits the header with no detail rows.
            For i As Integer = 0 To DtItemDetails.Rows.Count - 1
                Dim dRow As DataRow
                dRow = DtItemDetails.Rows(i)
                If intDocID = 13 Then ''mbp            Code is executed if MBP
                    ' Compared with the non-13 branch, FgName and Shift are added as extra
                    ' arguments; Shift is inserted without quotes, so its value is written as a
                    ' bare literal.
                    strCmd = "Usp_SaveChallanDtlMBP '" & Replace(strTransNo, "'", "''") & "','" & Replace(dRow.Item("Item"), "'", "''") & "'," & fnSqlNumber(dRow.Item("Units")) & ",''," & IIf(IsDBNull(dRow.Item("SrNo")), 0, dRow.Item("SrNo")) & "," & intLoggedCompanyID & "," & IIf(IsDBNull(dRow.Item("Pcs")), 0, dRow.Item("Pcs")) & "," & fnSqlNumber(IIf(IsDBNull(dRow.Item("WtPerPcs")), 0, dRow.Item("WtPerPcs"))) & ",'" & Replace(dRow.Item("FgName"), "'", "''") & "'," & dRow.Item("Shift") & ""
                Else
                    strCmd = "Usp_SaveChallanDtl '" & Replace(strTransNo, "'", "''") & "','" & Replace(dRow.Item("Item"), "'", "''") & "'," & fnSqlNumber(dRow.Item("Units")) & ",''," & IIf(IsDBNull(dRow.Item("SrNo")), 0, dRow.Item("SrNo")) & "," & intLoggedCompanyID & "," & IIf(IsDBNull(dRow.Item("Pcs")), 0, dRow.Item("Pcs")) & "," & fnSqlNumber(IIf(IsDBNull(dRow.Item("WtPerPcs")), 0, dRow.Item("WtPerPcs")))
                End If
                SqlHelper.ExecuteNonQuery(sqlTransaction, CommandType.Text, strCmd)
            Next
            If Me.StrMsg <> "" Then fnSaveChallan = False : sqlTransaction.Rollback() : Exit Function
            fnSaveChallan = True
            sqlTransaction.Commit()
        Catch ex As Exception
            ' Rollback undoes the header and any detail rows already written; the specific
            ' exception text is replaced by the generic message in StrMsg.
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Me.StrMsg = "Error.... Failed To Save Changes."
            fnSaveChallan = False
        Finally
            ' Runs on success, rollback, early exit and exception alike, so every call ends with
            ' conn closed.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same header, delete and reinsert steps as fnSaveChallan, but it always uses
    ''' Usp_SaveChallanDtl, whatever intDocID holds.
    ''' </summary>
    Public Function fnSaveFGProduced_MaterialIssue() As Boolean
        ''This function is used to save both Finish Good Produced as well as Material Issue in 
        ''respective STK_Challan and STK_ChallanDetail tables in user database .
        Dim sqlTransaction As SqlTransaction
        Dim sqlCmd As New SqlCommand

        Dim strCmd As String

        Dim mdsTrans As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            sqlTransaction = conn.BeginTransaction("Challan Transaction")

            strCmd = "Execute Usp_CallSaveChallanHdr '" & Replace(strTransNo, "'", "''") & "','" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strACName, "'", "''") & "', '" & Replace(strChallanNo, "'", "''") & "', '" & strChallanDt.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','',0, '" & Replace(strRemarks, "'", "''") & "', " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", " & IIf(blnLock_Status = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "'," & intDocID


            Dim Ds1 As DataSet = Nothing
            Ds1 = SqlHelper.ExecuteDataset(sqlTransaction, CommandType.Text, strCmd)
            Me.StrMsg = Ds1.Tables(0).Rows(0).Item("ErrMsg").ToString()
            Me.strTransNo = IIf(IsDBNull(Ds1.Tables(0).Rows(0).Item("STK_TransNo")) = True, 0, Ds1.Tables(0).Rows(0).Item("STK_TransNo"))
            If Me.StrMsg <> "" Then fnSaveFGProduced_MaterialIssue = False : sqlTransaction.Rollback() : Exit Function


            strCmd = "Execute Usp_DelChallanDtl '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(sqlTransaction, CommandType.Text, strCmd)
            For i As Integer = 0 To DtItemDetails.Rows.Count - 1
                Dim dRow As DataRow
                dRow = DtItemDetails.Rows(i)
                strCmd = "Usp_SaveChallanDtl '" & Replace(strTransNo, "'", "''") & "','" & Replace(dRow.Item("Item"), "'", "''") & "'," & fnSqlNumber(dRow.Item("Units")) & ",''," & IIf(IsDBNull(dRow.Item("SrNo")), 0, dRow.Item("SrNo")) & "," & intLoggedCompanyID & "," & IIf(IsDBNull(dRow.Item("Pcs")), 0, dRow.Item("Pcs")) & "," & fnSqlNumber(IIf(IsDBNull(dRow.Item("WtPerPcs")), 0, dRow.Item("WtPerPcs")))
                SqlHelper.ExecuteNonQuery(sqlTransaction, CommandType.Text, strCmd)
            Next
            If Me.StrMsg <> "" Then fnSaveFGProduced_MaterialIssue = False : sqlTransaction.Rollback() : Exit Function
            fnSaveFGProduced_MaterialIssue = True
            sqlTransaction.Commit()
        Catch ex As Exception
            If sqlTransaction IsNot Nothing Then sqlTransaction.Rollback()
            Me.StrMsg = "Error.... Failed To Save Changes."
            fnSaveFGProduced_MaterialIssue = False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedure's whole DataSet for strTransNo, or Nothing on any error, so callers
    ''' must test for Nothing before reading tables.
    ''' </summary>
    Public Function fngetDataSourceForChallanEdit() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_getDataSourceForChallanEdit '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function



    Public Function fnGetGRNDetails() As DataTable
        Dim dt As New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' Arguments go in the order company, account name, transaction date, transaction
            ' number, bill number; this order must match the procedure's parameter list.
            strSql = "Usp_GetPendingGRNDetails " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "','" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strBillNo, "'", "''") & "'"


            ' Only the first result table is kept. An exception returns Nothing instead of a
            ' partly filled table.
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)


            Return dt
        Catch ex As Exception
            Return Nothing

        Finally
            conn.Close()

        End Try
    End Function

    Public Function fnGetItemsPendingGRNForBill() As DataTable
        Dim ds As New DataSet
        Dim strCmd As String = ""
        ' Mid(strGRNNos, 2) drops the first character of the list. For example, a list held as
        ' ",12,15" is passed as "12,15".
        strCmd = "Execute Usp_GetItemPendingGRNforBill '" & Replace(Mid(strGRNNos, 2), "'", "''") & "','" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "' "
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCmd)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

        ' Reached only when the query succeeded, because the Catch already returned Nothing; if
        ' the procedure yields no table, this line throws to the caller.
        Return ds.Tables(0)
    End Function

    ''' <summary>
    ''' Returns the scalar result converted to String, or the literal "Error..." on failure, so
    ''' callers have to tell that text apart from a genuine answer.
    ''' </summary>
    Public Function fnGetIsBillMade() As String
        Dim strCmd As String
        Dim strMade As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strCmd = "usp_IsBillMade  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            strMade = SqlHelper.ExecuteScalar(conn, CommandType.Text, strCmd)
        Catch ex As Exception
            strMade = "Error..."
        Finally
            conn.Close()
        End Try

        Return strMade

    End Function

    ''' <summary>
    ''' Reads every column of Project_Parameter. On an exception, DT is set to Nothing and the
    ''' function ends without a Return, so it returns Nothing.
    ''' </summary>
    Public Function fnGetProjParamforSales() As DataTable
        Dim DT As New DataTable
        Try

            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Select * from Project_Parameter"

            DT = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return DT
        Catch ex As Exception
            DT = Nothing
        Finally
            conn.Close()
        End Try

    End Function

    Public Function fnGetDataMasterParam() As DataTable
        Dim dt As New DataTable
        Try


            If conn.State = ConnectionState.Closed Then
                ' Attaches to the master database, not the user database, because the parameters
                ' looked up are keyed by strNewDbName.
                Call fnAttachConnection(clsDataLayer.DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Usp_GetDataMasterParam '" & Replace(strNewDbName, "'", "''") & "'"

            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return dt
        Catch ex As Exception
            dt = Nothing
            Return dt
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns True once the update runs without error, even when no row matched. Errors are logged
    ''' together with the SQL text, and the method returns False.
    ''' </summary>
    Public Function fnSetDataMasterDaily() As Boolean
        Dim blnRes As Boolean = False
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.Master, False)
                conn.Open()
            End If
            ' The ISNULL(DM_Daily, 0) = 0 condition makes repeated calls harmless: a row already
            ' flagged is left untouched. The database name travels as a parameter, not inside the
            ' text.
            strSql = "UPDATE Data_Master SET DM_Daily = 1 WHERE DM_Name = @dbname AND ISNULL(DM_Daily, 0) = 0"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql,
                New SqlParameter("@dbname", strNewDbName))
            blnRes = True
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSetDataMasterDaily")
        Finally
            conn.Close()
        End Try
        Return blnRes
    End Function


    ''' <summary>
    ''' The value stored here becomes the GP percentage argument of both profit and loss procedures
    ''' below.
    ''' </summary>
    Public Property GpPercent() As Double
        Get
            Return dblGpPercent
        End Get
        Set(ByVal value As Double)
            dblGpPercent = value
        End Set
    End Property


    ''' <summary>
    ''' On any error, the message is shown in a box and the freshly created, empty DataSet is
    ''' returned, so callers get zero tables instead of Nothing.
    ''' </summary>
    Public Function fnGetDataSourcePnlIEBothforMBP() As DataSet
        Dim ds As New DataSet
        Dim strCmd As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' Arguments are company, start date, as-on date and dblGpPercent formatted by
            ' fnSqlNumber; the memo flag is added as a fifth argument next.
            strCmd = " Execute Usp_BalancesForMultipleCompanyInteractiveEditPnlBothGP " & intLoggedCompanyID & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & fnSqlNumber(dblGpPercent) & ""
            ' blnMemo is sent as 1 or 0.
            strCmd = strCmd & "," & IIf(blnMemo = True, 1, 0) & ""
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCmd)


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Builds the same five arguments as fnGetDataSourcePnlIEBothforMBP but calls a different
    ''' procedure. It also shows errors in a message box and returns an empty DataSet when they
    ''' occur.
    ''' </summary>
    Public Function fnGetDataSourceTPnlIEforMBP() As DataSet
        Dim ds As New DataSet
        Dim strCmd As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            strCmd = " Execute Usp_BalancesForMultipleYearPnLTGP " & intLoggedCompanyID & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & fnSqlNumber(dblGpPercent) & ""

            strCmd = strCmd & "," & IIf(blnMemo = True, 1, 0) & ""
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strCmd)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Property IsOverAllDue() As Boolean
        Get
            Return blnIsOverAllDue
        End Get
        Set(ByVal value As Boolean)
            blnIsOverAllDue = value
        End Set
    End Property

    Public Property AsPer() As String
        Get
            Return strAsPer
        End Get
        Set(ByVal value As String)
            strAsPer = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores the DataTable reference itself, so later changes made through the caller's
    ''' variable are visible through this property.
    ''' </summary>
    Public Property SummDT() As DataTable
        Get
            Return dtSumm
        End Get
        Set(ByVal value As DataTable)
            dtSumm = value
        End Set
    End Property

    Public Property IsPostDateOS() As Boolean
        Get
            Return blnIsPostDateOS
        End Get
        Set(ByVal value As Boolean)
            blnIsPostDateOS = value
        End Set
    End Property

    Public Property IsReminder() As Boolean
        Get
            Return blnIsReminder
        End Get
        Set(ByVal value As Boolean)
            blnIsReminder = value
        End Set
    End Property

    Public Property IsMultComForOSStmt() As Boolean
        Get
            Return blnIsMultComForOSStmt
        End Get
        Set(ByVal value As Boolean)
            blnIsMultComForOSStmt = value
        End Set
    End Property

End Class
