' Runs reporting, balance-repair, GP-percent and import-mapping stored procedures by building
' EXECUTE text from class-level fields and passing it through SqlHelper on the shared conn.
' Callers set fields such as the company, period, dates, criteria, form type and document id
' first, then call a method. Each method attaches and opens conn only when it is closed, and
' closes it in Finally. Text arguments have single quotes doubled. Failures in the report and
' repair methods become Nothing or False, while the account, broker and tax methods near the end
' rethrow a new Exception.
Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer


    ''' <summary>
    ''' method to fetch datasets monthwise date range
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetReportSourceForDRCRAnalysis() As DataTable()

        Dim intDateDiff As Integer = DateDiff(DateInterval.Month, dtStartDate, dtEndDate)
        Dim dsReport As DataSet
        Dim dtReport As DataTable()

        ' dtTmpDatestrFirst and intYearMonth track a month that starts at dtStartDate and moves on
        ' one month per date-range row; only the Item Wise Sample Dispatch branch reads it.
        Dim dtTmpDatestrFirst As Date = dtStartDate
        ' Format gives six digits of text, which are implicitly converted to Integer; March of any
        ' year gives a value ending in 03.
        Dim intYearMonth As Integer = Format(dtStartDate, "yyyyMM")
        Dim intEndYearMonth As Integer = Format(dtEndDate, "yyyyMM")

        ' There is one slot per date-range row. With zero rows, ReDim to -1 makes an empty array,
        ' the loop is skipped, and an empty array comes back rather than Nothing.
        ReDim dtReport(dtDateRange.Rows.Count - 1)
        Try
            ' A connection the caller left open is reused as it is; a closed one is attached to
            ' the user database before opening.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim i, intIndex As Integer
            intIndex = 1
            ' Each date-range row costs one procedure call, so the array ends up with as many
            ' tables as dtDateRange has rows.
            For i = 0 To dtDateRange.Rows.Count - 1
                ' strSql is not declared in this method, so it is the class-level field. A form
                ' type outside these four names leaves it holding whatever text it had before.
                If strFormType = "Payment Receipt Analysis" Then
                    ' Dates go as text such as 05-Mar-2024, and the month abbreviation follows the
                    ' invariant culture.
                    strSql = "Execute USP_GetReportSourceForDRCRAnalysis " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", '" & Replace(strReportType, "'", "''") & "', " & IIf(blnShowPer = True, 1, 0) & ", '" & Replace(dtDateRange.Rows(i).Item("RangeName"), "'", "''") & "', '" & CDate(dtDateRange.Rows(i).Item("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & CDate(dtDateRange.Rows(i).Item("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'"
                ElseIf strFormType = "Expense Register Analysis" Then
                    ' Unlike the payment branch, there is no report-type argument, and a
                    ' party-wise flag (1 or 0) follows the criteria; the order must match the
                    ' procedure's parameter list.
                    strSql = "Execute USP_GetReportSourceForExpenseAnalysis " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", " & IIf(blnShowPer = True, 1, 0) & ", '" & Replace(dtDateRange.Rows(i).Item("RangeName"), "'", "''") & "', '" & CDate(dtDateRange.Rows(i).Item("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & CDate(dtDateRange.Rows(i).Item("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "', " & IIf(blnISAcPartyWise = True, 1, 0) & ""
                ElseIf strFormType = "Item Wise Sample Dispatch" Then
                    ' Mid from position 5 keeps the last two digits of the tracked month, such as
                    ' 03, and places them unquoted, so the procedure gets the month number 3 with
                    ' the fixed 'M' argument instead of the row's dates.
                    strSql = "Execute USP_GetReportSourceForItemWiseSampleSales " & intLoggedCompanyID & "," & intLoggedPeriodID & ",'M'," & Mid(intYearMonth, 5) & ",'" & Replace(strCriteria, "'", "''") & "'"
                ElseIf strFormType = "Income/Expense Analysis" Then
                    ' Same argument order as the expense branch but without the party-wise flag.
                    strSql = "Execute Usp_GetReportSourceForIncomeExpenceAnalysis " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnShowPer = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i).Item("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i).Item("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i).Item("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
                End If

                ' Only the first result table is kept; any further tables the procedure returns
                ' are dropped.
                dsReport = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
                ' intIndex starts at 1 and rises with i, so slot i always holds the result for row
                ' i.
                dtReport(intIndex - 1) = dsReport.Tables(0)
                intIndex = intIndex + 1
                ' This advances the tracked month after every row, whatever the form type.
                dtTmpDatestrFirst = DateAdd(DateInterval.Month, 1, dtTmpDatestrFirst)
                intYearMonth = Format(dtTmpDatestrFirst, "yyyyMM")
            Next
        Catch ex As Exception
            ' Any failure, including one on a later row, throws away tables already fetched, so
            ' the caller gets either every table or Nothing.
            dtReport = Nothing
            Return dtReport
        Finally
            ' Finally closes conn even when the caller had opened it before the call.
            conn.Close()
        End Try

        Return dtReport
    End Function

    ''' <summary>
    ''' th fucntion is used to fatch all members of items
    ''' </summary>    
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnGetDataSourceForSalesAnalysisItems() As DataSet
        Dim ds As DataSet = New DataSet
        Dim strSql As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            ' Doubling quotes keeps the item type inside the SQL string literal; A'B is sent as
            ' 'A''B'.
            strSql = "Execute Usp_GetItemGroupAndItemForRepair '" & Replace(strItemType, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds
        Catch ex As Exception
            ' Callers must test for Nothing, because errors are not rethrown.
            ds = Nothing
            Return ds
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetAllDataSourcesForSalesPurchOverBelow() As DataSet
        Dim ds As DataSet = New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            ' The company id and intDocID go in as bare numbers, with no quoting.
            strSql = "Execute USP_GetObjectsDataSource " & intLoggedCompanyID & ", " & intDocID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds
        Catch ex As Exception
            ds = Nothing
            Return ds
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetAllDataSourcesForItemGroupWiseSalesAnalysis() As DataSet
        Dim ds As DataSet = New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            ' Only the company id is passed, so the result does not depend on any date or criteria
            ' field.
            strSql = "Execute USP_GetAllDataSourcesForItemGroupWiseSalesAnalysis " & intLoggedCompanyID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds
        Catch ex As Exception
            ds = Nothing
            Return ds
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetReportSourceForItemGroupWiseSalesAnalysis() As DataSet
        Dim ds As DataSet = New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""
            ' Both ends of the range are sent as invariant dd-MMM-yyyy text, so the month
            ' abbreviation does not vary with the machine's culture.
            strSql = "Execute USP_GetReportSourceForItemGroupWiseSalesAnalysis " & intLoggedCompanyID & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds
        Catch ex As Exception
            ds = Nothing
            Return ds
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetReportSrcForSalesPurchOverBelow() As DataSet
        Dim ds As DataSet = New DataSet
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The statement is built in three pieces. The trailing comma on each of the first two
            ' pieces separates it from the next argument.
            strSql = "Execute USP_GetReportSourceForSalesPurchOverBelow " & intLoggedCompanyID & "," & intDocID & ","
            strSql += "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSql += "'" & Replace(strCriteria, "'", "''") & "'"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ' Reading Tables(0) throws when the procedure returns no result set, and the Catch
            ' then turns that into Nothing; dt is not used otherwise.
            dt = ds.Tables(0)
            Return ds
        Catch ex As Exception
            ds = Nothing
            Return ds
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetReportSrcForSalesPurchOverBelowGST() As DataSet
        Dim ds As DataSet = New DataSet
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The GST variant sends exactly the same arguments in the same order; only the
            ' procedure differs.
            strSql = "Execute USP_GetReportSourceForSalesPurchOverBelow_GST " & intLoggedCompanyID & "," & intDocID & ","
            strSql += "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSql += "'" & Replace(strCriteria, "'", "''") & "'"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dt = ds.Tables(0)
            Return ds
        Catch ex As Exception
            ds = Nothing
            Return ds
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetTaxAc() As DataTable
        Dim ds As DataSet = New DataSet
        Dim dt As DataTable = New DataTable
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetTaxAc  " & intLoggedCompanyID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ' If no result set comes back, Tables(0) throws and the method returns Nothing.
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            dt = Nothing
            Return dt
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetOSBalAndACBalDiff() As DataSet
        Dim strSql As String = ""
        Dim ds As DataSet
        Dim dt As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The period end is sent as yyyyMMdd text, which SQL Server reads the same under any
            ' language or date-format setting.
            strSql = "EXECUTE USP_OSBalAndACBalDiff " & intLoggedCompanyID & ",'" & Format(dtPeriodEndDate, "yyyyMMdd") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dt = ds.Tables(0)
            Return ds
        Catch ex As Exception
            ds = Nothing
            Return ds
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetMatchAcBalAgBal() As DataTable
        Dim strSql As String = ""
        Dim ds As DataSet
        Dim dt As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' This takes the same company and period-end arguments as fnGetOSBalAndACBalDiff, but
            ' returns only the first table.
            strSql = "EXECUTE usp_MatchAcBalAgBal " & intLoggedCompanyID & ",'" & Format(dtPeriodEndDate, "yyyyMMdd") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            dt = Nothing
            Return dt
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnDOAGINGREPAIR() As Boolean
        Dim strSql As String = ""
        Dim ds As DataSet
        Dim dt As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The two repairs run in this order on one open connection. Scalar results are
            ' ignored, and the calls share no transaction here.
            strSql = "EXECUTE USP_AGINGREPAIR " & intLoggedCompanyID & "," & intLoggedPeriodID
            SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            ' The database name is quoted and escaped like any other text argument.
            strSql = "EXECUTE USP_ADJUSTOPOSIWTHOPAC " & intLoggedCompanyID & ",'" & Replace(strdbname, "'", "''") & "'"
            SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Return True

        Catch ex As Exception
            ' False covers a failure in either step. If the second step fails, nothing here undoes
            ' the first.
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnDoOpeningOSRepair() As Boolean
        Dim strSql As String = ""
        Dim ds As DataSet
        Dim dt As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Any returned value is discarded; True only means the procedure ran without raising
            ' an error.
            strSql = "EXECUTE USP_GetOSBalAndACBalDiff " & intLoggedCompanyID & "," & intLoggedPeriodID

            SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnSaveGPPercent() As Boolean
        Dim strSql As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The Double becomes text under the invariant culture, so it always uses a dot as the
            ' decimal separator, e.g. 12.5.
            strSql = "EXECUTE Usp_SaveGpPercent " & fnSqlNumber(dblGpPercent) & "," & intLoggedCompanyID & ""

            SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetGPPercent() As DataTable
        Dim ds As DataSet = New DataSet
        Dim dt As DataTable
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' There is no EXECUTE keyword here, which SQL Server accepts when the procedure name
            ' is the first statement of the batch.
            strSql = "Usp_GetGpPercent  " & intLoggedCompanyID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dt = ds.Tables(0)
            Return dt
        Catch ex As Exception
            dt = Nothing
            Return dt
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fngetAllAccountsWithBelogsTo() As DataTable
        Try
            Dim ds As DataSet

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This and the following import-related methods use intCompanyId, not
            ' intLoggedCompanyID, so that field must be set before calling.
            strSql = "Execute usp_GetAllAccountsWithBelongsTo   " & intCompanyId

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' An empty result comes back as Nothing, so callers test for Nothing rather than
            ' Rows.Count.
            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If

            Return ds.Tables(0)

        Catch ex As Exception
            ' Errors are rethrown as a plain Exception carrying only the message, so the original
            ' exception type does not reach the caller.
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnManageBrokerAccount(ByVal account As String) As String
        Try
            Dim strBroker As String = account
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The company id is wrapped in quotes and sent as text, leaving the procedure to
            ' convert it.
            strSql = "Execute Usp_UpdateBrokerAccount '" & Replace(account, "'", "''") & "', '" & intCompanyId & "'"
            ' The scalar is implicitly converted to Integer. A missing result (Nothing) becomes 0
            ' and leads to an empty-string return.
            Dim intResult As Integer = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
            If intResult >= 1 Then
                strSql = "Execute Usp_UpdateInsertBroker '" & Replace(account, "'", "''") & "',  '" & Replace(strUserID, "'", "''") & "'"
                ' The returned broker is whatever the second procedure yields, not the account
                ' passed in, even though strBroker started as that account.
                strBroker = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
                Return strBroker
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fngetDP(ByVal Broker As String) As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The broker name and company id go in as quoted text, and the scalar result is
            ' returned converted to String.
            strSql = "Execute Usp_GetDPForBrokerInIMport '" & Replace(Broker, "'", "''") & "', '" & intCompanyId & "'"
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Sub fnManageTaxAccount(ByVal account As String)
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The account, company id and user id are all sent as quoted text; no result is read
            ' back.
            strSql = "Execute Usp_UpdateInsertTaxAccount '" & Replace(account, "'", "''") & "', '" & intCompanyId & "','" & Replace(strUserID, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    Public Function fngetAccountTypeForImportMapping() As DataTable
        Try
            Dim ds As DataSet

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute  Usp_getAccountTypeForImportMapping  "

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)


            ' Unlike fngetAllAccountsWithBelogsTo, an empty result is returned as an empty table,
            ' not Nothing.
            Return ds.Tables(0)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function
End Class
