' Fetches the data for trial balance, final-account and related reports by running stored
' procedures and returning DataSets or DataTables. Callers first set report options through the
' properties here and through shared fields such as the company, period, dates, memo and criteria.
' They then call one fetch method, which reads those values while it builds its command text.
' Nearly every fetch follows the same cycle: attach and open the connection if it is closed,
' concatenate an EXEC string, run it through SqlHelper as plain text, and close the connection in
' Finally. Failures are handled differently from method to method: most return Nothing, some show
' a message box and return an empty object, one returns an error string, and the two final-account
' methods log the error.
Option Explicit On
Imports System.Data.SqlClient
Imports libDAAB


Partial Public Class clsDataLayer
    ''' <summary>
    ''' Returns only the first table of the result. The Tables(0) access sits inside Try, so any
    ''' error, including a result with no tables, yields Nothing.
    ''' </summary>
    Public Function GetCapitalDtl() As DataTable
        Try
            ' The connection is attached and opened only when it is closed. Because Finally always
            ' closes it, every call leaves it closed, and the next call attaches it again.
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The company id is appended unquoted as a number, so company 12 gives "
            ' Usp_GetCapitalDtl 12".
            Dim strSQL As String = " Usp_GetCapitalDtl " & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' The backing strMemo is quoted into the commands for the trial balance, BLS, Pnl and TPnl
    ''' reports, while the two final-account commands only test whether it equals "1".
    ''' </summary>
    Public Property Memo() As String
        Get
            Return Me.strMemo
        End Get
        Set(ByVal Value As String)
            Me.strMemo = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as 1 or 0 by fnGetReportSourceForTB and fnGetReportSourceForBLS.
    ''' </summary>
    Public Property IgnoreOpBal() As Boolean
        Get
            Return Me.blnIgnoreOpBal
        End Get
        Set(ByVal Value As Boolean)
            Me.blnIgnoreOpBal = Value
        End Set
    End Property
    Public Property ShowDollarAmt() As Boolean
        Get
            Return Me.blnShowDollarAmt
        End Get
        Set(ByVal Value As Boolean)
            Me.blnShowDollarAmt = Value
        End Set
    End Property
    ''' <summary>
    ''' Chooses the procedure in fnGetReportSourceForTB: False runs
    ''' Usp_MakeCoTrialBalanceForTrialBal and True runs Usp_MakeCoTrialBalance, with identical
    ''' arguments.
    ''' </summary>
    Public Property PrintReport() As Boolean
        Get
            Return Me.blnPrintReport
        End Get
        Set(ByVal Value As Boolean)
            Me.blnPrintReport = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as 1 or 0 by fnGetDataSourceForStatAffairs and by each schedule-only branch.
    ''' </summary>
    Public Property LastYr() As Boolean
        Get
            Return Me.blnLastYr
        End Get
        Set(ByVal Value As Boolean)
            Me.blnLastYr = Value
        End Set
    End Property
    ''' <summary>
    ''' Read only by the non-schedule branch of fnGetDataSourceForStatAffairs.
    ''' </summary>
    Public Property ShowWorkingCap() As Boolean
        Get
            Return Me.blnShowWorkingCap
        End Get
        Set(ByVal Value As Boolean)
            Me.blnShowWorkingCap = Value
        End Set
    End Property

    ''' <summary>
    ''' On failure dsData is set to Nothing, so callers receive Nothing rather than the empty
    ''' DataSet created above.
    ''' </summary>
    Public Function fnGetPartyHdForOS() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            strSQL = " Execute  Usp_GetPartyHdForOS " & intLoggedCompanyID
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            dsData = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dsData
    End Function
    Public Function fnGetAllDatasourcesFinalAc() As DataSet
        Dim strSQL As String
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' strView is the single quoted argument. Doubling its quotes turns a'b into 'a''b', so
            ' an apostrophe cannot end the literal early.
            strSQL = " Usp_SelectColumnsForCriteria '" & Replace(strView, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Traced example: with PrintReport True, company 7, IgnoreOpBal True, memo "x" and empty
    ''' criteria, the text becomes "Usp_MakeCoTrialBalance 7,'&lt;as-on date&gt;',1,'x',''".
    ''' </summary>
    Public Function fnGetReportSourceForTB() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            If blnPrintReport = False Then
                strSQL = "Usp_MakeCoTrialBalanceForTrialBal " & intLoggedCompanyID & ","
            Else
                strSQL = "Usp_MakeCoTrialBalance " & intLoggedCompanyID & ","
            End If
            ' The date is formatted with the invariant culture, so the month abbreviation stays
            ' English whatever the machine's regional settings are.
            strSQL = strSQL & "'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSQL = strSQL & IIf(blnIgnoreOpBal = True, 1, 0) & ",'"
            strSQL = strSQL & Replace(strMemo, "'", "''") & "','"
            strSQL = strSQL & Replace(strCriteria, "'", "''") & "'"
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            ' After the message is shown, the initial empty DataSet is returned. A check for
            ' Nothing therefore never detects this failure, and callers must inspect the table
            ' count instead.
            MsgBox(ex.Message)
        Finally
            Me.conn.Close()
        End Try
        Return dsData
    End Function

    Public Function fnGetReportSourceForTB_Periodical() As DataSet
        Dim strSQl As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Unlike fnGetReportSourceForTB, this passes a start and an end date and no
            ' opening-balance flag. The argument order is company, start, end, memo, criteria.
            strSQl = "Usp_MakePeriodicalTrialBalance "
            strSQl = strSQl & intLoggedCompanyID & " ,"
            strSQl = strSQl & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strMemo, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'"
            dsData = (SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQl))
        Catch ex As Exception
            ' Errors show a message and return the empty DataSet, the same as the non-periodical
            ' version.
            MsgBox(ex.Message)
        Finally
            Me.conn.Close()
        End Try
        Return dsData
    End Function

    Public Function fnGetReportSourceForBLS() As DataSet
        Dim strSQL As String
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Positional order: start date, period id, criteria, memo, opening-balance flag,
            ' strType, then company id last. Any argument added here must keep this order.
            strSQL = "Usp_GetBlsDetails '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & "," & intLoggedPeriodID & ",'" & Replace(strCriteria, "'", "''") & "', '" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal = True, 1, 0) & ",'" & Replace(strType, "'", "''") & "'," & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)

        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function

    Public Function fnGetReportSourceForPnl() As DataSet
        Dim strSQL As String
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The period id comes first and no company id is sent. The argument order is period,
            ' start, end, memo, criteria.
            strSQL = "Usp_GetPnlDetails " & intLoggedPeriodID & ",'"
            strSQL = strSQL & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strMemo, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)

        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function

    Public Function fnGetReportSourceForTPnl() As DataSet
        Dim strSQL As String
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Builds the same argument list as fnGetReportSourceForPnl and differs only in the
            ' procedure name.
            strSQL = "Usp_GetTPnlDetails " & intLoggedPeriodID & ",'"
            strSQL = strSQL & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strMemo, "'", "''") & "'"
            strSQL = strSQL & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)

        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function

    Public Function fnGetDataSourceForAcwithGroup() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            strSQL = " Execute  Usp_GetAccountsAndGroups " & intLoggedCompanyID
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            dsData = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dsData
    End Function
    Public Function fnGetDataSourceForAcwithGroupForAskAging() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Identical to fnGetDataSourceForAcwithGroup apart from the procedure name.
            strSQL = " Execute  Usp_GetAccountsAndGroupsForAskAging " & intLoggedCompanyID
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            dsData = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dsData
    End Function
    Public Function fnGetDataSourceForAcwithGroupNew() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            ' Closing first means the connection is always re-attached through
            ' fnAttachNewDBConnection, even if a previous caller left it open, so the check below
            ' always succeeds.
            Me.conn.Close()
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachNewDBConnection(DataBaseType.User, True)
                Me.conn.Open()
            End If
            ' Sends the quoted database name, the logged company id and intSourceComId, in that
            ' order.
            strSQL = " Execute  USP_TRFOSGETACList '" & Replace(strdbname, "'", "''") & "'," & intLoggedCompanyID & "," & intSourceComId
            dsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            dsData = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dsData
    End Function
    Public Function fnGetYears() As DataTable
        Dim strSQL As String
        Dim dsData As New DataSet
        Dim dt As New DataTable
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            strSQL = " Execute Usp_MultpleYears '" & Replace(strdbname, "'", "''") & "'"
            ' Only the first table is kept. On failure a message is shown and the empty DataTable
            ' created above is returned rather than Nothing.
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Me.conn.Close()
        End Try
        Return dt
    End Function
    Public Function fnGetDataSourceForStatAffairs() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' When a short name is set, a lookup on the still-open connection overwrites
            ' intLoggedCompanyID. That new id is used below and stays on the object for every
            ' later call.
            If strShortName <> "" Then
                strSQL = "Usp_getCoId  '" & Replace(strShortName, "'", "''") & "'"
                intLoggedCompanyID = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSQL)
            End If
            ' The schedule branch ignores the date, working-capital, percentage and memo settings
            ' and sends only the company and the LastYr flag.
            If Me.blnIsSchedule = False Then
                ' Argument order: company, as-on date, LastYr, ShowWorkingCap, the formatted
                ' dblGpPercent, then blnMemo as 1 or 0. blnMemo is a separate Boolean and not the
                ' Memo string property.
                strSQL = " Execute Usp_GetReportSourceForStatAffairs " & intLoggedCompanyID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                strSQL = strSQL & IIf(Me.blnLastYr = True, 1, 0) & ","
                strSQL = strSQL & IIf(Me.blnShowWorkingCap = True, 1, 0) & ", " & fnSqlNumber(dblGpPercent) & ""
                strSQL = strSQL & ","
                strSQL = strSQL & IIf(Me.blnMemo = True, 1, 0) & "" & ""
            Else
                strSQL = "usp_GetOnlySchedules  " & intLoggedCompanyID & ","
                strSQL = strSQL & IIf(Me.blnLastYr = True, 1, 0) & "" & ""
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fngetYrHead() As DataTable
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' strQry is not declared in this method, so this assignment writes the shared
            ' variable, and the query text remains set after the call.
            strQry = " Execute Usp_getYrHead '" & Replace(strdbname, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetDataSourceForIncomeExpenditure() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If

            ' The non-schedule call sends company, as-on date, start date, quoted criteria and the
            ' blnMemo flag. The schedule call uses usp_GetOnlySchedulesPnl with the company and
            ' LastYr only.
            If Me.blnIsSchedule = False Then

                strSQL = " Execute Usp_GetReportSourceForInComeExpenditure " & intLoggedCompanyID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
                strSQL = strSQL & ","
                strSQL = strSQL & IIf(Me.blnMemo = True, 1, 0) & "" & ""
            Else
                strSQL = "usp_GetOnlySchedulesPnl  " & intLoggedCompanyID & ","
                strSQL = strSQL & IIf(Me.blnLastYr = True, 1, 0) & "" & ""
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function

    Public Function fnGetDataSourceForStatCapital() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Non-schedule arguments are company, as-on date and the blnMemo flag. The schedule
            ' branch is the same call as in fnGetDataSourceForStatAffairs.
            If Me.blnIsSchedule = False Then
                strSQL = " Execute Usp_GetReportSourceForStatCapital " & intLoggedCompanyID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
                strSQL = strSQL & ","
                strSQL = strSQL & IIf(Me.blnMemo = True, 1, 0) & "" & ""
            Else
                strSQL = "usp_GetOnlySchedules  " & intLoggedCompanyID & ","
                strSQL = strSQL & IIf(Me.blnLastYr = True, 1, 0) & "" & ""
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetDataSourceForStatCapitalDtl() As DataSet
        Dim strSQL As String
        Dim dsData As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Unlike fnGetDataSourceForStatCapital, no memo flag is sent. Only the company and the
            ' as-on date are passed.
            If Me.blnIsSchedule = False Then
                strSQL = " Execute Usp_GetReportSourceForStatCapitalDTL " & intLoggedCompanyID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"

            Else
                strSQL = "usp_GetOnlySchedules  " & intLoggedCompanyID & ","
                strSQL = strSQL & IIf(Me.blnLastYr = True, 1, 0) & "" & ""
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnChkPrevYrDb() As String
        Dim strSQL As String
        Dim dsDetails As New DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            strSQL = " Execute Usp_ChkDbExist '" & Replace(strNewDbName, "'", "''") & "'"
            ' The scalar result is returned as a String. On any exception the literal "Error ...."
            ' is returned, so callers tell failure apart by comparing against that text.
            fnChkPrevYrDb = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            fnChkPrevYrDb = "Error ...."
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fngetPrvYrDtls() As DataTable
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' This also writes the shared strQry, the same as fngetYrHead.
            strQry = " Execute Usp_GetPrevYrDtl '" & Replace(strdbname, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetFinalAccount() As DataTable
        Dim dsDetail As New DataSet
        ' This local strQry hides the shared one, so this method leaves the shared value
        ' unchanged.
        Dim strQry As String = ""
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            strQry = " Execute  Ups_getFinalAccount " & intLoggedCompanyID
            dsDetail = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
        Catch ex As Exception
            dsDetail = Nothing
        Finally
            Me.conn.Close()
        End Try
        ' Returns the first table, or Nothing when the query failed.
        Return If(dsDetail Is Nothing, Nothing, dsDetail.Tables(0))
    End Function
    Public Property FinalAcsFYStart() As Decimal
        Get
            Return Me.numFinalAcsFYStart
        End Get
        Set(ByVal Value As Decimal)
            Me.numFinalAcsFYStart = Value
        End Set
    End Property
    Public Property FinalAcsDepAcName() As String
        Get
            Return Me.strFinalAcsDepAcName
        End Get
        Set(ByVal Value As String)
            Me.strFinalAcsDepAcName = Value
        End Set
    End Property
    ''' <summary>
    ''' Shared executor for the two final-account reports. Unlike the other methods here, it logs
    ''' the exception together with the failing query text and the calling method's name before it
    ''' returns Nothing.
    ''' </summary>
    Private Function fnFinalAcsExec(ByVal strQry As String, ByVal strSource As String) As DataSet
        fnFinalAcsExec = Nothing
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                Me.conn.Open()
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strQry, strSource)
            Return Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetFinalAcsBalanceSheet() As DataSet
        Dim strSQl As String
        ' Traced example: with company 3 and strMemo "1", the text becomes "Execute
        ' brarevo.Usp_BalancesForMultipleYearT 3,'<end date>',0,0,0,1". Only the end date is sent.
        strSQl = "Execute brarevo.Usp_BalancesForMultipleYearT " & intLoggedCompanyID
        strSQl = strSQl & ",'" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
        strSQl = strSQl & ",0,0,0,"
        ' Only the exact string "1" gives 1. Any other value, including Nothing or an empty memo,
        ' gives 0.
        strSQl = strSQl & IIf(strMemo = "1", 1, 0)
        Return fnFinalAcsExec(strSQl, "fnGetFinalAcsBalanceSheet")
    End Function
    Public Function fnGetFinalAcsPnl() As DataSet
        Dim strSQl As String
        ' Sends the start date and the end date, followed by a single 0 and the same memo flag
        ' rule as the balance sheet.
        strSQl = "Execute brarevo.Usp_BalancesForMultipleYearPnLT " & intLoggedCompanyID
        strSQl = strSQl & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
        strSQl = strSQl & ",'" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
        strSQl = strSQl & ",0,"
        strSQl = strSQl & IIf(strMemo = "1", 1, 0)
        Return fnFinalAcsExec(strSQl, "fnGetFinalAcsPnl")
    End Function
End Class
