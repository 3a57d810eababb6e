' Market-rate storage and the capital-gain, journal and summary-ledger reports all go through the
' shared connection conn. Each method opens conn only if it is closed, builds an Exec string from
' class fields, runs it through SqlHelper and closes conn in Finally, so conn is always closed
' once a call returns. Callers must set the input fields first: intdtDate, dtTemp, dtStartDate,
' dtEndDate, strCriteria and the flags. fnSaveMarketRate writes a header and its detail rows in
' one transaction. The report methods return their rows, or Nothing or "Error..." when the call
' fails.
#Region "Imports"
Imports libDAAB.SqlHelper
Imports System.Data.SqlClient
#End Region
Partial Public Class clsDataLayer
#Region "Global Variables"
    ''added on 09 Dec 2010
    ''Added on 13 Dec 2010
#End Region

    ''' <summary>
    ''' Returns the scalar from Usp_CheckIsUpToDateMarketrate for intdtDate, converted to a string.
    ''' With intdtDate = 5 the text is "Exec Usp_CheckIsUpToDateMarketrate 5".
    ''' </summary>
    Function fnCheckForRateExist() As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Exec Usp_CheckIsUpToDateMarketrate " & intdtDate & ""
            Return ExecuteScalar(conn, CommandType.Text, strSql)

        Catch ex As Exception
            ' A failure is not logged, and the result cannot be told from a real value of
            ' "Error...", so callers compare against this exact text.
            Return "Error..."
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves one header for intdtDate and then every pending row of the field dtTemp as detail. It
    ''' returns True only when both are committed together.
    ''' </summary>
    Public Function fnSaveMarketRate() As Boolean
        Dim sqlTran As SqlTransaction
        Dim sqlCmd As SqlCommand
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The header and the detail rows share this transaction, so a failure in any detail
            ' row also undoes the header.
            sqlTran = conn.BeginTransaction("Update Market Rates")

            strSql = "Usp_SaveMarketHdr " & intdtDate & ""
            ' The header runs before any detail row is sent.
            ExecuteScalar(sqlTran, CommandType.Text, strSql)
            Dim cmd As New SqlDataAdapter
            ' The command must be bound to both conn and sqlTran, because SqlClient refuses to run
            ' a command on a connection with an open transaction unless it is enlisted.
            sqlCmd = New SqlCommand("Usp_saveMarketDtl", conn, sqlTran)
            cmd.InsertCommand = sqlCmd
            cmd.InsertCommand.CommandType = CommandType.StoredProcedure

            ' Insert and update use the same command object, so Added and Modified rows both go to
            ' Usp_saveMarketDtl. Deleted rows have no command, and Update throws on them, which
            ' rolls everything back.
            cmd.UpdateCommand = sqlCmd
            cmd.UpdateCommand.CommandType = CommandType.StoredProcedure

            With cmd.InsertCommand.Parameters
                .Add("@Mrd_Date", SqlDbType.Int, 15, "Mrd_Date")
                ' @Mrd_Code takes its value from the dtTemp column SC_CODE. Every other parameter
                ' reads the column with its own name.
                .Add("@Mrd_Code", SqlDbType.VarChar, 10, "SC_CODE")
                .Add("@Mrd_ScriptName", SqlDbType.VarChar, 50, "Mrd_ScriptName")
                .Add("@Mrd_Rate", SqlDbType.Float, 15, "Mrd_Rate")
                .Add("@Mrd_Open", SqlDbType.Float, 15, "Mrd_Open")
                .Add("@Mrd_High", SqlDbType.Float, 15, "Mrd_High")
                .Add("@Mrd_Low", SqlDbType.Float, 15, "Mrd_Low")
                .Add("@Mrd_Close", SqlDbType.Float, 15, "Mrd_Close")
                .Add("@Mrd_Last", SqlDbType.Float, 15, "Mrd_Last")
                .Add("@Mrd_PrevClose", SqlDbType.Float, 15, "Mrd_PrevClose")
                .Add("@Mrd_NoTrades", SqlDbType.Int, 15, "Mrd_NoTrades")
                .Add("@Mrd_NoofShares", SqlDbType.Int, 15, "Mrd_NoofShares")
                .Add("@Mrd_NetTurnOver", SqlDbType.Money, 15, "Mrd_NetTurnOver")
                .Add("@Mrd_Tdcloindi", SqlDbType.VarChar, 15, "Mrd_Tdcloindi")
            End With
            ' Only rows in the Added or Modified state are sent, so Unchanged rows in dtTemp are
            ' skipped.
            cmd.Update(dtTemp)
            sqlTran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveMarketRate")
            ' The Nothing test covers a failure that happens before BeginTransaction has returned.
            If sqlTran IsNot Nothing Then sqlTran.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Holds the extra criterion that fnShowCapGainDetailedReport passes as the fourth argument of
    ''' its procedure.
    ''' </summary>
    Property CapCriteriaForDtl() As String
        Get
            Return strCapCriteriaforDtl
        End Get
        Set(ByVal Value As String)
            Me.strCapCriteriaforDtl = Value
        End Set
    End Property
    Function fnShowCapGainSummaryReport() As DataTable
        Dim strSQL As String = ""
        Dim dtTemp As DataTable
        Try
            ' In this single-line If the colon keeps conn.Open() under the condition, so an open
            ' connection is not reopened.
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()
            ' Dates go in as invariant dd-MMM-yyyy, so 1 April 2010 becomes '01-Apr-2010' in any
            ' locale. Single quotes are doubled, so A'B becomes 'A''B'.
            strSQL = "Exec usp_GetReportSourceForCapGainSummary '" & Replace(strType, "'", "''") & "', '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "', '" & Replace(strCriteria1, "'", "''") & "'"
            ' Only the first result set is returned, as a DataTable.
            dtTemp = ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)
            Return dtTemp
        Catch ex As Exception
            ' Any error is logged and returns Nothing, so callers must check for Nothing before
            ' using the table.
            FnLogDlError(ex, strSQL, "clsDataLayer.fnShowCapGainSummaryReport")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Arguments are the start date, end date, strCriteria and strCapCriteriaforDtl. Unlike the
    ''' summary report, an error here is not logged and returns Nothing.
    ''' </summary>
    Function fnShowCapGainDetailedReport() As DataTable
        Dim strSQL As String = ""
        Dim dtTemp As DataTable
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()
            strSQL = "Exec usp_GetReportSourceForCapGainDetailed '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "','" & Replace(strCapCriteriaforDtl, "'", "''") & "'"
            dtTemp = ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)
            Return dtTemp
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The three-argument form with no strType: the start date, end date and strCriteria.
    ''' </summary>
    Function fnShowCapGainSummaryReportAsPerCII() As DataTable
        Dim strSQL As String = ""
        Dim dtTemp As DataTable
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()
            strSQL = "Exec usp_GetReportSourceForCapGainSumCII  '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'"
            dtTemp = ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)
            Return dtTemp
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Function fnShowCapGainDetailedReportAsPerCII() As DataTable
        Dim strSQL As String = ""
        Dim dtTemp As DataTable
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()
            strSQL = "Exec usp_GetReportSourceForCapGainDtlCII '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'"
            dtTemp = ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)
            Return dtTemp
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table of Usp_GetScript. It needs no input fields.
    ''' </summary>
    Function fnGetScriptType() As DataTable
        Dim strSQL As String = ""
        Dim dtTemp As DataTable
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()
            strSQL = "Exec Usp_GetScript"
            dtTemp = ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)
            Return dtTemp
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole DataSet, keeping every result set of the procedure. The arguments are the
    ''' company ID, the two dates, the memo flag, strCriteria and intDocID, in that order.
    ''' </summary>
    Public Function fnGetReportSourceForJvDrCr() As DataSet
        Dim strsql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()
            strsql = "Execute [USP_GetReportSourceForJournalCRDR]  " & intLoggedCompanyID & ","
            strsql += "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            ' The flag is sent as a number, so blnMemo = True adds "1," and False adds "0,".
            strsql += IIf(blnMemo = True, 1, 0) & ","
            strsql += "'" & Replace(strCriteria, "'", "''") & "'," & intDocID
            Return ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Property IsFinalACWise() As Boolean
        Get
            Return blnIsFinalACWise
        End Get
        Set(ByVal Value As Boolean)
            blnIsFinalACWise = Value
        End Set
    End Property
    ''' <summary>
    ''' blnTreegrid (the TreeGrid property) selects the procedure. Both forms share the first six
    ''' arguments: the company ID, dates, strCriteria, strMemo and the 1/0 opening-balance flag.
    ''' </summary>
    Public Function fnGetReportSourceForSummaryLedger() As DataSet
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then fnAttachConnection(DataBaseType.User, False) : conn.Open()

            If Not blnTreegrid Then

                strSQL = "USP_GetReportSourceForSummaryLedger " & intLoggedCompanyID & ","
                strSQL += "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                strSQL += "'" & Replace(strCriteria, "'", "''") & "',"
                strSQL += "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal = True, 1, 0) & "" 'ignore param
            Else
                'Added on 13 Dec 2010
                strSQL = "USP_GetReportSourceForSingleSummaryLedger " & intLoggedCompanyID & ","
                strSQL += "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                strSQL += "'" & Replace(strCriteria, "'", "''") & "',"
                ' The single-ledger form adds a seventh argument, strACName, with its quotes
                ' doubled like the other text arguments.
                strSQL += "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "'" 'ignore param  'Added on 13 Dec 2010'
            End If

            Return ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            ' Unlike the capital-gain detail reports, errors here are logged with the SQL text
            ' that failed.
            FnLogDlError(ex, strSQL, "clsDataLayer.fnGetReportSourceForSummaryLedger")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' True sends fnGetReportSourceForSummaryLedger to USP_GetReportSourceForSingleSummaryLedger
    ''' with the account name. False sends it to USP_GetReportSourceForSummaryLedger.
    ''' </summary>
    Property TreeGrid() As Boolean
        Get
            Return blnTreegrid
        End Get
        Set(ByVal Value As Boolean)
            blnTreegrid = Value
        End Set
    End Property
    Property Withint() As Boolean
        Get
            Return blnWithint
        End Get
        Set(ByVal value As Boolean)
            blnWithint = value
        End Set
    End Property
    Public Property ShowNetAmtForGrpEntry() As Boolean
        Get
            Return blnShowNetAmtForGrpEntry
        End Get
        Set(ByVal Value As Boolean)
            blnShowNetAmtForGrpEntry = Value
        End Set
    End Property
    Public Property EntrywiseNetAmt() As Boolean
        Get
            Return blnentrywiseNetAmt
        End Get
        Set(ByVal Value As Boolean)
            blnentrywiseNetAmt = Value
        End Set
    End Property
End Class
