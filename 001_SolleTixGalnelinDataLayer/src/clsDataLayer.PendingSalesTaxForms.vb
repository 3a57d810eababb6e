' Reads pending sales tax rows and a stock register item list through stored procedures, and
' writes form numbers and dates back row by row inside one transaction. All three methods share
' the class-level connection conn: each attaches and opens it only when it is closed, and always
' closes it in Finally, so a connection the caller left open is closed as well. Their inputs come
' from class state set before the call (intDocID, intLoggedCompanyID, strCriteria, dtPending,
' strItemType).
Imports System.Data.SqlClient
Imports SolleTix.Galnelin.DLConstants.ModuleConstants
Imports libDAAB.SqlHelper
Imports System.Security.Cryptography

Partial Public Class clsDataLayer
#Region "Get Data To Show In Pending Sales Tax Form"
    ''' <summary>
    ''' Returns the procedure's result set, or Nothing on any error; the exception is neither logged
    ''' nor rethrown, so callers must check for Nothing.
    ''' </summary>
    Public Function fnGetPendingSTDetails() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            
            Dim strSQLQuery As String = "Execute Usp_GetPendingSTDetails @DocID, @CompanyID, @Criteria"
            
            ' A Nothing criteria is sent as an empty string, because a parameter whose value is
            ' Nothing is not passed to the server at all.
            ds = ExecuteDataset(conn, CommandType.Text, strSQLQuery, New SqlParameter("@DocID", intDocID), New SqlParameter("@CompanyID", intLoggedCompanyID), New SqlParameter("@Criteria", If(strCriteria, "")))
            
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function
#End Region
#Region "Update Pending Form Details"
    ''' <summary>
    ''' Applies each dtPending row's FormNo and FormDate to the row's DBH_TransNo; any failing row
    ''' rolls back every earlier update, logs the query that failed and returns False.
    ''' </summary>
    Public Function fnUpdatePendingSTForm() As Boolean
        Dim strSQLQuery As String = ""
        Dim sqlTran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            sqlTran = conn.BeginTransaction("Pending Sales Tax")
            
            With dtPending
                Dim intcount As Integer
                For intcount = 0 To .Rows.Count - 1
                    Dim drRow As DataRow
                    drRow = .Rows(intcount)
                    
                    Dim strFormNo As String = ""
                    ' A null form number is stored as an empty string, not as null.
                    strFormNo = IIf(IsDBNull(drRow("FormNo")), "", drRow("FormNo"))
                    
                    Dim objFormDate As Object = DBNull.Value
                    ' A null date is written as the SQL literal null, while @FormDate is still
                    ' supplied below but left unused by the text.
                    If IsDBNull(drRow("FormDate")) = True Then
                        strSQLQuery = "Execute Usp_UpdatePendingSTForm @TransNo, @FormNo, null"
                    Else
                        strSQLQuery = "Execute Usp_UpdatePendingSTForm @TransNo, @FormNo, @FormDate"
                        ' The date goes as invariant dd-MMM-yyyy text, so month names do not
                        ' depend on the machine's culture.
                        objFormDate = CDate(drRow("FormDate")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                    
                    ' CStr on a DBNull DBH_TransNo throws, which rolls back the whole batch.
                    ExecuteNonQuery(sqlTran, CommandType.Text, strSQLQuery, New SqlParameter("@TransNo", CStr(drRow("DBH_TransNo"))), New SqlParameter("@FormNo", strFormNo), New SqlParameter("@FormDate", objFormDate))
                    drRow = Nothing
                Next
            End With
            ' Committed only once every row has succeeded.
            sqlTran.Commit()
            fnUpdatePendingSTForm = True
        Catch ex As Exception
            FnLogDlError(ex, strSQLQuery, "clsDataLayer.fnUpdatePendingSTForm")
            If sqlTran IsNot Nothing Then
                sqlTran.Rollback()
            End If
            fnUpdatePendingSTForm = False
            
        Finally
            conn.Close()
        End Try
        
    End Function
#End Region

    ''' <summary>
    ''' This and the following properties only store and return their private flags.
    ''' </summary>
    Public Property Deduct() As Boolean
        Get
            Return blnDeduct
        End Get
        Set(ByVal Value As Boolean)
            blnDeduct = Value
        End Set
    End Property

    Public Property ShowPer() As Boolean
        Get
            Return blnShowPer
        End Get
        Set(ByVal Value As Boolean)
            blnShowPer = Value
        End Set
    End Property

    Public Property IncludeExpenses() As Boolean
        Get
            Return blnInclExp
        End Get
        Set(ByVal Value As Boolean)
            blnInclExp = Value
        End Set
    End Property

    Public Property ISNSV() As Boolean
        Get
            Return blnISNSV
        End Get
        Set(ByVal Value As Boolean)
            blnISNSV = Value
        End Set
    End Property

    Public Property ShowAllGodown() As Boolean
        Get
            Return blnShowAllGodown
        End Get
        Set(ByVal Value As Boolean)
            blnShowAllGodown = Value
        End Set
    End Property

    Public Property ISAcPartyWise() As Boolean
        Get
            Return blnISAcPartyWise
        End Get
        Set(ByVal Value As Boolean)
            blnISAcPartyWise = Value
        End Set
    End Property

#Region "Get Data For Stock Register Report"
    ''' <summary>
    ''' Follows the same pattern as fnGetPendingSTDetails: Nothing on any error, and a Nothing item
    ''' type is sent as an empty string.
    ''' </summary>
    Public Function fnGetItemsForStockRegister() As DataSet
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            
            Dim strSQLQuery As String = "Execute USP_GetItemsForStockRegister @ItemType"
            ds = ExecuteDataset(conn, CommandType.Text, strSQLQuery, New SqlParameter("@ItemType", If(strItemType, "")))
            
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function
#End Region
End Class
