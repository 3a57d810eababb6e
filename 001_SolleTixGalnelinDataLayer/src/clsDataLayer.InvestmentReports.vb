Imports System.Data.SqlClient
Imports libDAAB
Imports System.IO.MemoryStream
Imports SolleTix.Galnelin.Controls
Partial Public Class clsDataLayer
    Public Function fnAppRep() As DataTable
        Dim dtApat As New DataTable
        Dim dsApat As New DataSet

        Dim strSQlString As String = ""
        Try


            ' State 0 is ConnectionState.Closed. Only a closed connection is attached to the User
            ' database and opened. An already open one is reused as it is, but the Finally block
            ' below still closes it, so a connection the caller opened is closed when this
            ' returns.
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Doubling single quotes keeps the criteria inside one string literal, so a value like
            ' A'B is sent as 'A''B'. A procedure name at the start of a batch runs without EXEC in
            ' SQL Server.
            strSQlString = "usp_GetInvestmentRepForAppOpening " & "'" & Replace(strCriteria, "'", "''") & "'"

            ' Only the first result set is kept. If the procedure returns none, Tables(0) throws,
            ' and the Catch logs it and returns Nothing.
            dtApat = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQlString).Tables(0)
        Catch ex As Exception
            ' The logged SQL text is the one built so far. It is empty if the failure came while
            ' opening the connection.
            FnLogDlError(ex, strSQlString, "clsDataLayer.fnAppRep")
            dtApat = Nothing
        Finally
            conn.Close()
        End Try
        Return dtApat
    End Function
    ''' <summary>
    ''' blnsummary chooses the procedure. The summary one takes only strCriteria, and the detailed
    ''' one also takes strGroupBy. Both fields must be set before the call, and the caller must test
    ''' the result for Nothing.
    ''' </summary>
    Public Function fnMergeRepForDaybook() As DataTable
        Dim dtApat As New DataTable
        Dim dsApat As New DataSet
        Dim strSQlString As String = ""
        Try


            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            If blnsummary = True Then
                strSQlString = "Usp_GetDayAppSummaryReport '" & Replace(strCriteria, "'", "''") & "'"
            Else
                strSQlString = "Usp_GetDayBookShHdrRep '" & Replace(strCriteria, "'", "''") & "','" & Replace(strGroupBy, "'", "''") & "'"
            End If


            dtApat = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQlString).Tables(0)
        Catch ex As Exception
            FnLogDlError(ex, strSQlString, "clsDataLayer.fnMergeRepForDaybook")
            dtApat = Nothing
        Finally
            conn.Close()
        End Try
        Return dtApat
    End Function
    ''' <summary>
    ''' Same summary/detail switch as fnMergeRepForDaybook, with a different pair of procedures.
    ''' </summary>
    Public Function fnMergeRepForOpShHdr() As DataTable
        Dim dtApat As New DataTable
        Dim dsApat As New DataSet
        Try


            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSQlString As String
            If blnsummary = True Then
                strSQlString = "Usp_GetAppSummaryReport  '" & Replace(strCriteria, "'", "''") & "'"
            Else
                strSQlString = "Usp_GetOp_ShhRep  '" & Replace(strCriteria, "'", "''") & "','" & Replace(strGroupBy, "'", "''") & "'"
            End If


            dtApat = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQlString).Tables(0)
        Catch ex As Exception
            ' Nothing is logged here. A failure reaches the caller only as a Nothing result.
            dtApat = Nothing
        Finally
            conn.Close()
        End Try
        Return dtApat
    End Function
    ''' <summary>
    ''' blnsummary picks the refund summary (criteria only) or the refund detail (criteria plus
    ''' strGroupBy).
    ''' </summary>
    Public Function fnRefundReport() As DataTable
        Dim dtApat As New DataTable
        Dim dsApat As New DataSet
        Dim strSQlString As String = ""
        Try


            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            If blnsummary = True Then
                strSQlString = "Usp_GetRefundSummaryReport '" & Replace(strCriteria, "'", "''") & "'"
            Else
                strSQlString = "Usp_GetRefundReport  '" & Replace(strCriteria, "'", "''") & "','" & Replace(strGroupBy, "'", "''") & "'"
            End If


            dtApat = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQlString).Tables(0)
        Catch ex As Exception
            FnLogDlError(ex, strSQlString, "clsDataLayer.fnRefundReport")
            dtApat = Nothing
        Finally
            conn.Close()
        End Try
        Return dtApat
    End Function
    ''' <summary>
    ''' Always sends both strCriteria and strGroupBy. Errors are not logged and give Nothing.
    ''' </summary>
    Public Function fnOrderwiseApplicationReport() As DataTable
        Dim dtApat As New DataTable
        Dim dsApat As New DataSet
        Try


            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSQlString As String
            strSQlString = "Usp_OrderwiseApplicationRep '" & Replace(strCriteria, "'", "''") & "','" & Replace(strGroupBy, "'", "''") & "'"


            dtApat = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQlString).Tables(0)
        Catch ex As Exception
            dtApat = Nothing
        Finally
            conn.Close()
        End Try
        Return dtApat
    End Function
    ''' <summary>
    ''' Any strfrmtype other than exactly "A", including an empty string or lowercase "a", selects
    ''' the refund variant. Neither procedure takes arguments.
    ''' </summary>
    Public Function fnMinDealDate() As DataTable
        Dim dtmin As New DataTable
        Dim dsmin As New DataSet
        Try


            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSQlString As String
            If strfrmtype = "A" Then
                strSQlString = "Usp_GetMinDealDate"
            Else
                strSQlString = "Usp_GetMinDealDateForRefund"

            End If

            dtmin = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQlString).Tables(0)
        Catch ex As Exception
            dtmin = Nothing
        Finally
            conn.Close()
        End Try
        Return dtmin
    End Function
    ''' <summary>
    ''' Returns the whole DataSet, not just its first table. On failure a message box is shown and
    ''' the empty DataSet created above is returned instead of Nothing, so callers must check
    ''' Tables.Count.
    ''' </summary>
    Public Function fnGetDataSourceTBls() As DataSet

        Dim dsTData As New DataSet
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSQL As String
            If blnIsSchedule = False Then


                ' Formatting with the invariant culture keeps English month names whatever the
                ' machine culture, for example 31-Mar-2024. Each Boolean goes as 1 or 0.
                strSQL = "Execute Usp_BalancesForMultipleYearT " & intLoggedCompanyID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & IIf(blnLastYr = True, 1, 0) & "," & IIf(blnShowWorkingCap = True, 1, 0) & "," & fnSqlNumber(dblGpPercent) & ""

                ' The memo flag is always the last argument of the balances call.
                strSQL = strSQL & "," & IIf(blnMemo = True, 1, 0) & ""

            Else
                ' The schedule path sends only the company id and the last-year flag. The as-on
                ' date, working-capital flag, GP percent and memo flag are not passed.
                strSQL = "Execute usp_GetOnlySchedules " & intLoggedCompanyID & "," & IIf(blnLastYr = True, 1, 0) & ""
            End If

            dsTData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            ' MsgBox blocks the calling thread until the user dismisses it.
            MsgBox(ex.Message)
        Finally
            conn.Close()

        End Try
        Return dsTData
    End Function
    ''' <summary>
    ''' Profit-and-loss counterpart of fnGetDataSourceTBls. The non-schedule call sends dtStartDate
    ''' as well as dtAsOnDate, so the period has both ends.
    ''' </summary>
    Public Function fnGetDataSourceTPnlIE() As DataSet

        Dim dsTData As New DataSet
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSQL As String
            If blnIsSchedule = False Then


                ' Argument order is company, start date, as-on date, last-year flag, then the memo
                ' flag appended on the next statement.
                strSQL = " Execute Usp_BalancesForMultipleYearPnLT " & intLoggedCompanyID & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) _
                              & "'," & IIf(blnLastYr = True, 1, 0) & ""

                strSQL = strSQL & "," & IIf(blnMemo = True, 1, 0) & ""

            Else
                strSQL = "Execute usp_GetOnlySchedulesPnl " & intLoggedCompanyID & "," & IIf(blnLastYr = True, 1, 0) & ""
            End If

            dsTData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            conn.Close()

        End Try
        Return dsTData
    End Function
    ''' <summary>
    ''' Holds the ranges that fnGetReportSourceForBalanceAnalysis walks. Each row must supply "Start
    ''' Date", "End Date" and "RangeName", and the table must be assigned before that call.
    ''' </summary>
    Public Property DateRange() As DataTable
        Get
            Return dtDateRange
        End Get
        Set(value As DataTable)
            dtDateRange = value
        End Set
    End Property
    ''' <summary>
    ''' Declared without a type, so it is Object and accepts any value.
    ''' </summary>
    Public Property LastDates()
        Get
            Return dtLastDates
        End Get
        Set(value)
            dtLastDates = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as 1 or 0 in every balance-analysis call.
    ''' </summary>
    Public Property NetBalance() As Boolean
        Get
            Return blnNetBalance
        End Get
        Set(value As Boolean)
            blnNetBalance = value
        End Set
    End Property
    ''' <summary>
    ''' Takes no arguments and returns the first table or Nothing. It does not fill dtDateRange
    ''' itself; the caller assigns the result through DateRange.
    ''' </summary>
    Public Function fnGetDateRange() As DataTable
        Dim dsTData As New DataSet
        Dim dtRange As New DataTable
        Dim strSql As String = ""

        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetDateRange"


            dtRange = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            dtRange = Nothing

        Finally
            conn.Close()

        End Try
        Return dtRange
    End Function
    ''' <summary>
    ''' Sends company, as-on date, criteria and memo flag. Like the other DataSet methods that use
    ''' MsgBox, a failure returns the empty DataSet.
    ''' </summary>
    Public Function fnGetReportSourceForMonthWiseBalAnalysisBls() As DataSet

        Dim dsTData As New DataSet
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSQL As String

            strSQL = " Execute Usp_GetReportSourceForMonthWiseBalAnalysisBls " & intLoggedCompanyID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            strSQL = strSQL & "," & IIf(blnMemo = True, 1, 0) & ""


            dsTData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            conn.Close()

        End Try
        Return dsTData
    End Function
    ''' <summary>
    ''' Same argument list as the balance-sheet month-wise method, sent to the profit-and-loss
    ''' procedure.
    ''' </summary>
    Public Function fnGetReportSourceForMonthWiseBalAnalysisPnL() As DataSet

        Dim dsTData As New DataSet
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSQL As String

            strSQL = " Execute Usp_GetReportSourceForMonthWiseBalAnalysisPnL " & intLoggedCompanyID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            strSQL = strSQL & "," & IIf(blnMemo = True, 1, 0) & ""


            dsTData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            conn.Close()

        End Try
        Return dsTData
    End Function
    ''' <summary>
    ''' Makes one procedure call per row of dtDateRange and returns an array whose element k is the
    ''' first table for row k. Any failure returns Nothing for the whole array, and tables already
    ''' fetched are dropped.
    ''' </summary>
    Public Function fnGetReportSourceForBalanceAnalysis() As DataTable()

        Dim dsReportBalAnalysis As New DataSet
        Dim intMonthDiffCount As Integer = DateDiff(DateInterval.Month, dtStartDate, dtEndDate)
        Dim dtStart As Date = dtStartDate
        ' Format gives text such as 202403 for March 2024, which is converted to Integer on
        ' assignment.
        Dim dtStart1 As Integer = Format(dtStartDate, "yyyyMM")
        Dim dtEndDate1 As Integer = Format(dtEndDate, "yyyyMM")
        ' Sized from dtDateRange before the Try, so a Nothing dtDateRange throws to the caller.
        ' With zero rows the bound is -1, giving an empty array that is returned as is.
        Dim dtReport(dtDateRange.Rows.Count - 1) As DataTable
        Dim strFrmTypes(intMonthDiffCount) As String

        Try
            'open the connection of it is closed
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim intTime As Integer = 1
            Dim p As Integer = 0
            For p = 0 To dtDateRange.Rows.Count - 1
                Dim intDate As Integer = Format(dtDateRange.Rows(p).Item("Start Date"), "yyyyMM")

                ' intTime is 1 only on the first pass, so the first range is sent with 'F' and
                ' every later one with 'R'. Three ranges give F, R, R.
                If intTime = 1 Then
                    ' Only the range's end date and name go to the procedure. Its start date is
                    ' used only for intDate.
                    strSql = "Execute Usp_GetReportSourceForBalanceAnalysis " & intLoggedCompanyID & ", '" & CDate(dtDateRange.Rows(p).Item("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(dtDateRange.Rows(p).Item("RangeName"), "'", "''") & "','F'," & IIf(blnNetBalance = True, 1, 0) & ",'" & Replace(strCriteria, "'", "''") & "'"
                    strSql = strSql & "," & IIf(blnMemo = True, 1, 0) & ""

                Else

                    strSql = "Execute Usp_GetReportSourceForBalanceAnalysis " & intLoggedCompanyID & ", '" & CDate(dtDateRange.Rows(p).Item("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(dtDateRange.Rows(p).Item("RangeName"), "'", "''") & "','R'," & IIf(blnNetBalance = True, 1, 0) & ",'" & Replace(strCriteria, "'", "''") & "'"
                    strSql = strSql & "," & IIf(blnMemo = True, 1, 0) & ""

                End If
                dsReportBalAnalysis = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

                ' intTime - 1 always equals p here, so the tables stay in the same order as the
                ' ranges.
                dtReport(intTime - 1) = dsReportBalAnalysis.Tables(0)
                intTime = intTime + 1

                dtStart = DateAdd(DateInterval.Month, 1, dtStart)
                Dim Dti As Integer = Format(dtStart, "yyyyMM")
            Next
        Catch ex As Exception
            ' The partly filled array is replaced, so callers cannot tell which range failed.
            dtReport = Nothing
        Finally
            conn.Close()
        End Try
        Return dtReport
    End Function
    ''' <summary>
    ''' No arguments. Returns the first table, or Nothing on any error.
    ''' </summary>
    Public Function fnGetFinalAccounts() As DataTable
        Dim dtFinalAccts As New DataTable
        Dim dsFinalAccts As New DataSet
        Dim strSQLString As String = ""

        Try
            'open the connection of it is closed
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
                'Retrieve from stored procedure
            End If
            strSQLString = "USP_GetFinalAccounts"
            dtFinalAccts = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQLString).Tables(0)
        Catch ex As Exception
            dtFinalAccts = Nothing
        Finally
            conn.Close()
        End Try
        Return dtFinalAccts
    End Function
    ''' <summary>
    ''' intLoggedId, not intLoggedCompanyID, is the first argument of fnGetReportSourceForCapInvAll.
    ''' </summary>
    Public Property LoggedId() As Integer
        Get
            Return intLoggedId
        End Get
        Set(value As Integer)
            intLoggedId = value
        End Set
    End Property
    ''' <summary>
    ''' Returns every result set of the procedure, or Nothing on error.
    ''' </summary>
    Public Function fnGetPersonsAndInvCap() As DataSet
        Dim dtReports As New DataTable
        Dim dsReports As New DataSet
        Dim strSQLString As String = ""

        Try
            'open the connection of it is closed
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
                'Retrieve from stored procedure
            End If
            strSQLString = "Usp_getPersonAndInvType "
            dsReports = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQLString)
        Catch ex As Exception
            dsReports = Nothing
        Finally
            conn.Close()
        End Try
        Return dsReports
    End Function
    ''' <summary>
    ''' Sends intLoggedId, the as-on date in dd-MMM-yyyy and the quoted criteria. On failure it
    ''' returns Nothing, not an empty DataSet.
    ''' </summary>
    Public Function fnGetReportSourceForCapInvAll() As DataSet

        Dim dtReportCapAll As New DataTable
        Dim dsReportCapAll As New DataSet
        Dim strSQL As String = ""

        Try


            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSQL = "Usp_GetReportSourceForCapInv " & intLoggedId & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"

            dsReportCapAll = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)

        Catch ex As Exception
            dsReportCapAll = Nothing
        Finally
            conn.Close()
        End Try

        Return dsReportCapAll


    End Function
    Public Property ProjectDesignation() As String
        Get
            Return strProjectDesignation
        End Get
        Set(value As String)
            strProjectDesignation = value
        End Set
    End Property
    Public Property RatePerHour() As Double
        Get
            Return dblRatePerHour
        End Get
        Set(value As Double)
            dblRatePerHour = value
        End Set
    End Property
    ''' <summary>
    ''' Attaches the Master database instead of User, but only when the connection is closed. An
    ''' already open connection is used against whatever database it points to.
    ''' </summary>
    Public Function fnGetReminderUsers() As DataTable
        Dim strSql As String = ""
        Dim dtReminderusers As DataTable

        strSql = "Execute Usp_GetReminderUsers  "
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            dtReminderusers = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dtReminderusers = Nothing
        Finally
            conn.Close()
        End Try
        Return dtReminderusers

    End Function
    ''' <summary>
    ''' No arguments. Gives the first table, or Nothing on error.
    ''' </summary>
    Public Function fnGetProjectDesignation() As DataTable
        Dim strSql As String = ""
        Dim dtProjectDesignation As DataTable

        strSql = "Execute Usp_GetProjectDesignation "
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dtProjectDesignation = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dtProjectDesignation = Nothing
        Finally
            conn.Close()
        End Try
        Return dtProjectDesignation

    End Function
    ''' <summary>
    ''' Sends the class field intId, so it must be set before the call.
    ''' </summary>
    Public Function fnGetUserMainRights() As DataTable
        Dim strSql As String = ""
        Dim dtUserRights As DataTable

        strSql = "Execute Usp_GetUserMainRights  " & intId
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dtUserRights = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dtUserRights = Nothing
        Finally
            conn.Close()
        End Try
        Return dtUserRights

    End Function
    ''' <summary>
    ''' Same pattern as fnGetUserMainRights: it reads the intId field and returns the first table or
    ''' Nothing.
    ''' </summary>
    Public Function fnGetUserRights() As DataTable
        Dim strSql As String = ""
        Dim dtUserRights As DataTable

        strSql = "Execute Usp_GetUserRights  " & intId
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            dtUserRights = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dtUserRights = Nothing
        Finally
            conn.Close()
        End Try
        Return dtUserRights

    End Function
    ''' <summary>
    ''' The intId parameter hides the class field of the same name, so the argument value is sent,
    ''' not the field.
    ''' </summary>
    Public Function fnGetUserActAcess(ByVal intId As Integer) As DataSet
        Dim dsReports As New DataSet
        Dim strSQLString As String = ""

        strSQLString = "Execute Usp_GetUserActAccess " & intId
        Try
            'open the connection of it is closed
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
                'Retrieve from stored procedure
            End If

            dsReports = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQLString)
        Catch ex As Exception
            dsReports = Nothing

        Finally
            conn.Close()
        End Try
        Return dsReports
    End Function
    Public Property Dcg_ScriptName() As String
        Get
            Return strDcg_ScriptName
        End Get
        Set(value As String)
            strDcg_ScriptName = value
        End Set
    End Property
    Public Property Dcg_Qty() As Integer
        Get
            Return intDcg_Qty
        End Get
        Set(value As Integer)
            intDcg_Qty = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by Dcg_PurDatedt rather than a field with the usual prefix.
    ''' </summary>
    Public Property Dcg_PurDate() As Date
        Get
            Return Dcg_PurDatedt
        End Get
        Set(value As Date)
            Dcg_PurDatedt = value
        End Set
    End Property
End Class
