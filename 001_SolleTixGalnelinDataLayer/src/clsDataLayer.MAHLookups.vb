' Partial class members that look up billing data for one company through stored procedures on the
' shared connection `conn`, plus helpers that add stamped columns to sales DataTables. Each query
' method takes no arguments and instead reads class fields such as strBillNo, strTransNo,
' strACName, intDocID and intLoggedCompanyID, so the caller must set those first. Each method
' opens `conn` through fnAttachConnection only when it is closed, runs one command, and closes
' `conn` in its Finally block. Errors are swallowed and reported as a fallback value ("Error..",
' 0, "", Nothing or False) instead of an exception.
Imports System.Data
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper


Imports System.IO

Imports System.Security.Cryptography


Imports DA = SolleTix.Galnelin.DataAccess
Imports E = SolleTix.Galnelin.Entity
Imports System.Data.OleDb
Imports System.Net.Mail




Partial Public Class clsDataLayer

#Region "Constructors &  Variable Declarations"

    ' It is required to pass the connection string to this class
    ' as there are no reference to the war.config file here



#End Region

    Public Function fnIsDuplicateBillForMAH() As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim Sql As String = ""
            ' Single quotes in the bill and transaction numbers are doubled so that they stay
            ' inside their quoted SQL literals, so a bill number of O'Neil is sent as 'O''Neil'.
            ' The ids are inlined unquoted, and the last argument is an empty string literal.
            Sql = "Execute USP_IsBillNoDuplicate " & intLoggedCompanyID & "," & intDocID & ",'" & Replace(strBillNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',''"
            fnIsDuplicateBillForMAH = ExecuteScalar(conn, CommandType.Text, Sql)

        Catch ex As Exception
            ' Callers can tell a failure apart from a real result only by this text. Exit Function
            ' still runs the Finally block, so the connection closes either way.
            fnIsDuplicateBillForMAH = "Error.."
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetItemRateForMAH() As Double
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim Sql As String = ""
            Sql = "Execute Usp_GetRate '" & Replace(strItemName, "'", "''") & "','" & Replace(strACName, "'", "''") & "'"
            ' The scalar is implicitly converted to Double on assignment. A result that cannot
            ' convert raises an exception here, and the Catch then returns 0.
            fnGetItemRateForMAH = ExecuteScalar(conn, CommandType.Text, Sql)

        Catch ex As Exception
            fnGetItemRateForMAH = 0
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetItemRateOfLastBillForMAH() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim Sql As String = ""
            ' This uses dtdate, not dtTransDate. The date is formatted as eight digits (year,
            ' month, day) and sent unquoted, like the company id.
            Sql = "Execute Usp_getRateOfLastBill '" & Replace(strItemName, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & Format(dtdate, "yyyyMMdd") & "," & intLoggedCompanyID
            ' Only the first result set is returned. A failure, including a call that returns no
            ' table, gives Nothing.
            fnGetItemRateOfLastBillForMAH = ExecuteDataset(conn, CommandType.Text, Sql).Tables(0)

        Catch ex As Exception
            fnGetItemRateOfLastBillForMAH = Nothing
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fngetCashHeadForMAH() As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim Sql As String = ""
            Sql = "Execute Usp_GetCashHead " & intLoggedCompanyID
            fngetCashHeadForMAH = ExecuteScalar(conn, CommandType.Text, Sql)

        Catch ex As Exception
            ' A failure gives an empty string, so callers cannot tell an error apart from an empty
            ' cash head.
            fngetCashHeadForMAH = ""
            Exit Function
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetPendingOrderDataSourceMAH() As DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim Sql As String = ""
            ' The month part of this format is an abbreviated month name from the invariant culture.
            ' JobType and ACName are sent as parameters, while ids and the date are inlined.
            Sql = "Execute Usp_GetReportSourceForPendingSO " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", @JobType, '" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','Y','Y',@ACName,''"

            ' If() replaces a Nothing field with an empty string, so each parameter always carries
            ' a value.
            Return ExecuteDataset(conn, CommandType.Text, Sql, New SqlParameter("@JobType", If(strJobType, "")), New SqlParameter("@ACName", If(strACName, ""))).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetCCMAH() As DataTable
        Dim ds As New DataSet
        Dim dt As New DataTable
        Dim Sql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The procedure name is sent as bare command text without Execute. SQL Server runs a
            ' procedure named as the first statement of a batch.
            dt = ExecuteDataset(conn, CommandType.Text, "Usp_GetCC ").Tables(0)

        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    Public Function fnGetTDSNaturesMAH() As DataTable
        Dim ds As New DataSet
        Dim dt As New DataTable
        Dim Sql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' This has the same shape as fnGetCCMAH: a parameterless procedure whose first table
            ' is returned, or Nothing on failure.
            dt = ExecuteDataset(conn, CommandType.Text, "Usp_GetTDSNature").Tables(0)

        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return dt
    End Function
    Public Function fnGetSingleInvoiceMAH() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This writes the class-level strSql rather than a local variable, so any other code
            ' that reads strSql afterwards sees this statement.
            strSql = "Execute Usp_GetSingleInvoice @TransNo," & intLoggedCompanyID & "," & intLoggedPeriodID
            ' The transaction number goes in as a parameter, while company and period ids are
            ' inlined. A Nothing strTransNo is sent as an empty string.
            fnGetSingleInvoiceMAH = ExecuteDataset(conn, CommandType.Text, strSql, New SqlParameter("@TransNo", If(strTransNo, ""))).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnDuplicateBillNoMAH() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The bill number, transaction number and account name are passed as parameters. The
            ' document, company and period ids are concatenated into the text.
            Dim strQuery As String = "Usp_DuplicateBillNo @BillNo,@TransNo," & intDocID & ",@ACName," & intLoggedCompanyID & "," & intLoggedPeriodID
            Dim ds = ExecuteDataset(conn, CommandType.Text, strQuery, New SqlParameter("@BillNo", If(strBillNo, "")), New SqlParameter("@TransNo", If(strTransNo, "")), New SqlParameter("@ACName", If(strACName, "")))
            ' Only the first cell of the first row is checked. DBNull or an empty string returns
            ' True, and any other value returns False. For example, a result of DBNull gives True,
            ' while "B-17" gives False. If no row comes back, Rows(0) throws, and the Catch
            ' returns False.
            If (CStr(IIf(IsDBNull(ds.Tables(0).Rows(0).Item(0)), "", ds.Tables(0).Rows(0).Item(0)))) = "" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

#Region "Properties"


   
    ''' <summary>
    ''' These properties read and write their backing fields directly, with no validation.
    ''' </summary>
    Public Property PreExciseAmt() As Double
        Get
            Return dblPreExciseAmt
        End Get
        Set(ByVal value As Double)
            dblPreExciseAmt = value
        End Set
    End Property

    Public Property PreExcisePer() As Double
        Get
            Return dblPreExcisePer
        End Get
        Set(ByVal value As Double)
            dblPreExcisePer = value
        End Set
    End Property
    Public Property PreExciseHead() As String
        Get
            Return strPreExciseHead
        End Get
        Set(ByVal value As String)
            strPreExciseHead = value
        End Set
    End Property
    Public Property PrefixEntryNo() As String
        Get
            Return strPrefixEntryNo
        End Get
        Set(ByVal value As String)
            strPrefixEntryNo = value
        End Set
    End Property

#End Region

#Region "Private Functions and Sub"
    ''' <summary>
    ''' This changes the passed table in place and also returns it. Columns.Add throws if a column
    ''' with the same name already exists, so each table can go through this only once.
    ''' </summary>
    Private Function AddDataColumnsToSalesRollTable(ByVal dt As DataTable) As DataTable
        'Add additional columns like TransNo, UpdateFlag etc.
        Dim colVal As DataColumn
        colVal = New DataColumn("TransNo", GetType(System.String))
        colVal.AllowDBNull = False
        ' The default is the value of strTransNo when this line runs. Rows added later keep that
        ' value even if strTransNo changes afterwards.
        colVal.DefaultValue = strTransNo
        dt.Columns.Add(colVal)
        colVal = New DataColumn("UpdateFlag", GetType(System.String))
        colVal.AllowDBNull = False
        ' Every new row starts with UpdateFlag "N" unless the caller sets it.
        colVal.DefaultValue = "N"
        dt.Columns.Add(colVal)
        Return dt
    End Function

    ''' <summary>
    ''' This works like AddDataColumnsToSalesRollTable, but it also stamps each row with the
    ''' account, date, job type, company, period, user and item type taken from the class fields at
    ''' call time.
    ''' </summary>
    Private Function AddDataColumnsToSalesItemTable(ByVal dt As DataTable) As DataTable
        'Add additional columns like TransNo, UpdateFlag, AcName etc.
        Dim colVal As DataColumn
        colVal = New DataColumn("TransNo", GetType(System.String))
        colVal.AllowDBNull = False
        colVal.DefaultValue = strTransNo
        dt.Columns.Add(colVal)

        colVal = New DataColumn("UpdateFlag", GetType(System.String))
        colVal.AllowDBNull = False
        colVal.DefaultValue = "N"
        dt.Columns.Add(colVal)

        colVal = New DataColumn("AcName", GetType(System.String))
        colVal.AllowDBNull = False
        colVal.DefaultValue = strACName
        dt.Columns.Add(colVal)

        ' This uses dtTransDate, the same date that fnGetPendingOrderDataSourceMAH sends.
        colVal = New DataColumn("Date", GetType(System.DateTime))
        colVal.AllowDBNull = False
        colVal.DefaultValue = dtTransDate
        dt.Columns.Add(colVal)

        colVal = New DataColumn("JobType", GetType(System.String))
        colVal.AllowDBNull = False
        colVal.DefaultValue = strJobType
        dt.Columns.Add(colVal)

        ' ComID and PeriodID are typed Int64, so the logged ids are stored as 64-bit integers.
        colVal = New DataColumn("ComID", GetType(System.Int64))
        colVal.AllowDBNull = False
        colVal.DefaultValue = intLoggedCompanyID
        dt.Columns.Add(colVal)

        colVal = New DataColumn("PeriodID", GetType(System.Int64))
        colVal.AllowDBNull = False
        colVal.DefaultValue = intLoggedPeriodID
        dt.Columns.Add(colVal)

        colVal = New DataColumn("UserID", GetType(System.String))
        colVal.AllowDBNull = False
        colVal.DefaultValue = strUserID
        dt.Columns.Add(colVal)



        ' RMSP is fixed at "S" for every row.
        colVal = New DataColumn("RMSP", GetType(System.String))
        colVal.AllowDBNull = False
        colVal.DefaultValue = "S"
        dt.Columns.Add(colVal)


        colVal = New DataColumn("itemtype", GetType(System.String))
        colVal.AllowDBNull = False
        ' The itemtype column takes strItemType, so that field should be set before this helper
        ' runs.
        colVal.DefaultValue = strItemType
        dt.Columns.Add(colVal)


        Return dt
    End Function

#End Region

End Class
