' Loads sales-side data for the logged-in company and period by calling stored procedures over the
' shared connection conn. None of the methods takes arguments. Each reads class-level fields such
' as intLoggedCompanyID, intLoggedPeriodID, strItemType, strTransNo and dtTransDate, so callers
' must set those first. Every method opens conn through fnAttachConnection when it is closed,
' builds the EXEC text with single quotes doubled in string fields, and closes conn in Finally
' even if it was already open on entry. On any exception the error goes to FnLogDlError and the
' method returns Nothing, so callers must check for Nothing.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports libDAAB
Imports libDAAB.SqlHelper
Imports System.Security.Cryptography
Imports ZXing

Partial Public Class clsDataLayer
    ''' <summary>
    ''' Returns the first result table of USP_GetAllSalesTransactions, filtered by intDocID,
    ''' strItemType and strCriteria. A procedure that returns no result set yields Nothing rather
    ''' than an empty table.
    ''' </summary>
    Public Function fnGetAllSalesTransactionsMAH() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Quotes are doubled so a value like O'Neil reaches the server as 'O''Neil' and stays
            ' one string literal.
            ds = ExecuteDataset(conn, CommandType.Text, "USP_GetAllSalesTransactions " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & intDocID & ",'" & Replace(strItemType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'")
            If ds.Tables.Count > 0 Then
                dt = ds.Tables(0)
            Else
                dt = Nothing
            End If
        Catch ex As Exception
            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetAllSalesTransactionsMAH")
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Returns the whole DataSet from Usp_GetStkItemRollsGodown, so callers pick the tables
    ''' themselves. strTransNo is passed along with the job type, item type and transaction date.
    ''' </summary>
    Public Function fnGetStockinHandItemRollsMAH() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            ' The MMM month abbreviation is taken from the invariant culture, so the server
            ' always gets English month names.
            strSql = "Execute Usp_GetStkItemRollsGodown " & intLoggedCompanyID & "," & intLoggedPeriodID & ",'" & Replace(strJobType, "'", "''") & "','" & Replace(strItemType, "'", "''") & "','" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strTransNo, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetStockinHandItemRollsMAH")
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Takes the same inputs as fnGetStockinHandItemRollsMAH except strTransNo, and returns the
    ''' full DataSet.
    ''' </summary>
    Public Function fnGetItemsForSaleMAH() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            strSql = "Execute Usp_GetItemsForSale " & intLoggedCompanyID & "," & intLoggedPeriodID & ",'" & Replace(strJobType, "'", "''") & "','" & Replace(strItemType, "'", "''") & "','" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetItemsForSaleMAH")
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Function fnGetItemMasterDataMAH() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            strSql = "Execute Usp_GetItemMasterData "
            ' The procedure gets no parameters. Tables(0) throws when no result set comes back,
            ' which lands in the Catch and yields Nothing, unlike the Count check in
            ' fnGetAllSalesTransactionsMAH.
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetItemMasterDataMAH")
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function

    Public Function fnSuggestChallanAndBillNoMAH() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' strSql is not declared in this method, so this assignment writes a value that
            ' outlives the call. It also lets the Catch hand the failing statement text to
            ' FnLogDlError, where the other methods pass Nothing.
            strSql = " USP_GenerateInvoiceNo " & intLoggedCompanyID & "," & intLoggedPeriodID & ",'" & Replace(strSalesHead, "'", "''") & "', '" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strPrefixEntryNo, "'", "''") & "'"
            Return ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSuggestChallanAndBillNoMAH")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up one transaction's detail by strTransNo and strItemType only; company and period are
    ''' not sent.
    ''' </summary>
    Public Function fnGetSalesMAH() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = "Usp_GetSalesDetail '" & Replace(strTransNo, "'", "''") & "','" & Replace(strItemType, "'", "''") & "'"
            Return ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetSalesMAH")
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Returns the first table of the pending sales-order source for editing, filtered by company,
    ''' period, transaction date, strACName and strTransNo.
    ''' </summary>
    Public Function fnGetPendingOrderForEditMAH() As DataTable
        Dim dsTemp As New Data.DataSet
        Dim dt As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            strSql = "Execute Usp_GetReportSourceForPendingSOForEdit  " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", '" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strACName, "'", "''") & "', '" & Replace(strTransNo, "'", "''") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
            Return dt
        Catch ex As Exception
            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetPendingOrderForEditMAH")
            Return Nothing
        Finally
            ' Runs after the Return above has already built the table, so closing the connection
            ' here does not affect the returned value.
            conn.Close()
        End Try

    End Function
End Class
