' Reads account and share-related lookup data from the database for the current company, and holds
' a set of string and DataTable values for other parts of the class. Each query method opens the
' shared connection conn if it is closed, builds an Execute statement in strSql with intCompanyId
' as the company argument, and runs it through SqlHelper.ExecuteDataset. Each one closes conn in
' its Finally block. Because conn and strSql are class fields shared by all these methods, calls
' on one instance are meant to run one at a time. Most table-returning methods give Nothing
' instead of an empty table.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LibMessages.MessageClass
Imports SolleTix.Galnelin.CommonControls
Imports SolleTix.Galnelin
Imports libDAAB

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Each property here only reads and writes its backing field in the partial class, with no
    ''' validation or conversion.
    ''' </summary>
    Public Property Shh_PledgedWith() As String
        Get
            Return Me.strShh_PledgedWith
        End Get
        Set(ByVal Value As String)
            Me.strShh_PledgedWith = Value
        End Set
    End Property

    Public Property Shh_BillNo() As String
        Get
            Return Me.strShh_BillNo
        End Get
        Set(ByVal Value As String)
            Me.strShh_BillNo = Value
        End Set
    End Property

    Public Property Shh_DPName() As String
        Get
            Return Me.strShh_DPName
        End Get
        Set(ByVal Value As String)
            Me.strShh_DPName = Value
        End Set
    End Property

    Public Property drAccount() As String
        Get
            Return Me.strDraccount
        End Get
        Set(ByVal Value As String)
            Me.strDraccount = Value
        End Set
    End Property
    Public Property crAccount() As String
        Get
            Return Me.strCraccount
        End Get
        Set(ByVal Value As String)
            Me.strCraccount = Value
        End Set
    End Property
    Public Property Shh_AccountHead() As String
        Get
            Return Me.strShh_AccountHead
        End Get
        Set(ByVal Value As String)
            Me.strShh_AccountHead = Value
        End Set
    End Property
    Public Property Shh_GainLoss() As DataTable
        Get
            Return Me.dtShh_GainLoss
        End Get
        Set(ByVal Value As DataTable)
            Me.dtShh_GainLoss = Value
        End Set
    End Property
    Public Property Shh_LedgerAccount() As String
        Get
            Return Me.strShh_LedgerAccount
        End Get
        Set(ByVal Value As String)
            Me.strShh_LedgerAccount = Value
        End Set
    End Property

    Public Property Shh_PaymentDT() As DataTable
        Get
            Return Me.dtShh_PaymentDT
        End Get
        Set(ByVal Value As DataTable)
            Me.dtShh_PaymentDT = Value
        End Set
    End Property

    Public Property Shh_dtEdittransNO() As DataTable
        Get
            Return Me.dtEdit_transNO
        End Get
        Set(ByVal Value As DataTable)
            Me.dtEdit_transNO = Value
        End Set
    End Property
    Public Property Shh_IB() As String
        Get
            Return Me.strShh_IB
        End Get
        Set(ByVal Value As String)
            Me.strShh_IB = Value
        End Set
    End Property

    Public Function fngetAccounts(ByVal isInvestMesnt As String) As DataTable
        Try
            ' fnAttachConnection prepares conn only when it is closed; an already open connection
            ' is reused as is, but the Finally block still closes it on the way out.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' IIf converts the string argument to Boolean, so "True" or "1" sends 1 and "False" or
            ' "0" sends 0; other text throws InvalidCastException, which the Catch rewraps. For
            ' company 5 and "True" the statement is "Execute usp_GetAccountsWithBelongsTo   5, 1".
            strSql = "Execute usp_GetAccountsWithBelongsTo   " & intCompanyId & ", " & IIf(isInvestMesnt, 1, 0) & ""
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' Only the first result table is used, and callers must test for Nothing rather than
            ' for zero rows.
            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message text, not the
            ' original exception type.
            Throw New Exception(ex.Message)
        Finally
            ' Runs on every exit, including early Return Nothing and the rethrow, so conn is
            ' always closed after the call.
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Declared without a return type, so callers get an Object holding either the first result
    ''' table or Nothing.
    ''' </summary>
    Public Function FnGetAccountHead(ByVal offerType As String)
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Each single quote in offerType is doubled so the value stays inside one SQL string
            ' literal, e.g. O'Neil becomes 'O''Neil'.
            strSql = "Execute Usp_GetAcHeadInSh   " & intCompanyId & ", '" & Replace(offerType, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fngetAccountList() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetAccountList   " & intCompanyId
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fngetAccountsByAccountType(ByVal strAccountType As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Replace is called as an instance method here, so a Nothing strAccountType throws
            ' NullReferenceException before the query runs.
            strSql = "Execute Usp_GetAccountByAccountType   " & intCompanyId & ", '" & strAccountType.Replace("'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fngetScript(ByVal offerType As String, ByVal trnasNo As String) As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Arguments go in the order company id, offer type, transaction number, each text
            ' value quoted with its quotes doubled.
            strSql = "Execute Usp_GetScriptMaster " & intCompanyId & ",'" & Replace(offerType, "'", "''") & "','" & Replace(trnasNo, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fngetAutoCompletDT() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetIssueType " & intCompanyId
            ' Returns the whole DataSet with no empty check, so callers get every result table the
            ' procedure produces, even when they hold no rows.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fngetAutoCompletDTforRemarks() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetRemarks " & intCompanyId
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnAccountExists(ByVal strAcName As String) As String
        Dim dsexists As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This procedure takes the account name first and the company id second, the reverse
            ' of the other calls in this class.
            strSql = "Execute usp_chkIsExistInAccount '" & Replace(strAcName, "'", "''") & "'," & intCompanyId
            dsexists = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

        ' Runs after Finally has closed conn; the DataSet is already filled, so reading it needs
        ' no connection. The first cell of the first row is converted to String for the return
        ' value.
        Return dsexists.Tables(0).Rows(0).Item(0)
    End Function

    Public Property AddonInv() As Boolean
        Get
            ' Assigning to the property name sets the value the Get returns.
            AddonInv = blnaddoninv
        End Get
        Set(ByVal Value As Boolean)
            blnaddoninv = Value
        End Set
    End Property


End Class
