' Wraps the stored procedures that check for duplicate settlement sets and fetch script mappings,
' as part of the shared clsDataLayer class. Each function reads its inputs from class fields such
' as strTrade_SettNo, strScript, strBroker, intCompanyId and dtdate, which callers set before the
' call. Each function opens the shared conn if needed, runs one procedure, and closes conn on
' exit.
Imports System.Data
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports libMessages.MESSAGE
Imports System.Math


Partial Public Class clsDataLayer


#Region "Declarations"

#End Region

#Region "Properties"
    Property BrokerName() As String
        Get
            Return strBrokerName
        End Get
        Set(ByVal Value As String)
            strBrokerName = Value
        End Set
    End Property
#End Region

#Region "Functions"
    Public Function fncheckDuplicateSetNo() As String
        fncheckDuplicateSetNo = ""
        Try
            ' Attaches and opens the user database only when the shared connection is closed, so
            ' an already open connection is reused.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_ValidateDuplicateSetNo  @SettNo, @CompanyId"
            strSql = strSql & ", @BrokerName"
            ' The result is the first cell of the first returned table. If no row comes back, the
            ' indexing throws, and the error is re-raised as a plain Exception carrying the same
            ' message.
            fncheckDuplicateSetNo = CStr(ExecuteDataset(conn, CommandType.Text, strSql, _
                New SqlParameter("@SettNo", If(strTrade_SettNo, "")), _
                New SqlParameter("@CompanyId", intCompanyId), _
                New SqlParameter("@BrokerName", If(strBrokerName, ""))).Tables(0).Rows(0)(0))
        Catch Ex As Exception
            Throw New Exception(Ex.Message)
        Finally
            ' The connection is closed on exit whether or not it was open on entry.
            conn.Close()
        End Try

    End Function

    Public Function fncheckDuplicateSetNoForFandO() As String
        fncheckDuplicateSetNoForFandO = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_ValidateDuplicateSetforFandO  @Script, @CompanyId, @TradeDate"
            fncheckDuplicateSetNoForFandO = CStr(ExecuteDataset(conn, CommandType.Text, strSql, _
                New SqlParameter("@Script", If(strScript, "")), _
                New SqlParameter("@CompanyId", intCompanyId), _
                New SqlParameter("@TradeDate", Format(dtdate, "yyyyMMdd"))).Tables(0).Rows(0)(0))
        Catch Ex As Exception
            Throw New Exception(Ex.Message)
        Finally
            conn.Close()
        End Try

    End Function

    Public Function fnGetScriptForMapping() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetScriptForMapping  @Broker"
            fnGetScriptForMapping = ExecuteDataset(conn, CommandType.Text, strSql, _
                New SqlParameter("@Broker", If(strBroker, "")))
        Catch Ex As Exception
            ' Any failure yields Nothing instead of an exception, so callers must check the result
            ' before using it.
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnGetSMScriptForMapping() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Takes no parameters, so the whole mapping set comes back in one DataSet.
            strSql = "Execute usp_GetSM_ScriptMapping "
            fnGetSMScriptForMapping = ExecuteDataset(conn, CommandType.Text, strSql)
        Catch Ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

#End Region



End Class
