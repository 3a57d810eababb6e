' Fetches report and lookup data for sales, purchase and area reports by building "Execute"
' statements for stored procedures and running them through SqlHelper.ExecuteDataset on the shared
' connection conn. Every method reads its inputs from class fields (company, period, dates, flags,
' criteria, form and report type), so the caller must set those fields before calling. Each method
' opens conn through fnAttachConnection when needed and closes it in Finally, so no call leaves
' the connection open for the next one. On any exception the methods return Nothing rather than
' rethrowing.
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports SolleTix.Utility
Imports SolleTix.Common
Imports libDAAB


Partial Public Class clsDataLayer

#Region "Declarations"

#End Region

    ''' <summary>
    ''' Returns every result set of USP_GetReportSrcForExpReg for the logged company and period, or
    ''' Nothing if the call fails.
    ''' </summary>
    Public Function fnGetDataSrcForExpACName() As DataSet
        Dim dtFromDate As New DataTable
        Dim dtsFromDate As New DataSet

        Try

            ' Attaches and opens only when closed, but the Finally below closes conn even if it
            ' was already open on entry.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSql As String = "Execute USP_GetReportSrcForExpReg " & intLoggedCompanyID & ", " & intLoggedPeriodID
            dtsFromDate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ' Callers must check for Nothing, because the exception itself is discarded.
            dtsFromDate = Nothing
        Finally
            conn.Close()
        End Try
        Return dtsFromDate
    End Function

    ''' <summary>
    ''' Passes intCompanyId rather than intLoggedCompanyID, so this returns state, city and area
    ''' data for whichever company that field holds.
    ''' </summary>
    Public Function fnGetDataSrcForStateCityArea() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Writes the class field strSql, not a local, so any other code reading strSql
            ' afterwards sees this statement.
            strSql = "Execute USP_GetStateCityArea " & intCompanyId
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception

            ' Finally still runs after either Return, so the connection is closed before the
            ' caller receives the disconnected DataSet.
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Runs one stored procedure per row of dtDateRange and returns a two-column array of tables,
    ''' one array row per date range: column 0 holds the first result set and column 1 the second.
    ''' With three ranges the array is dt(2,1), holding six tables. Returns Nothing if any range
    ''' fails, discarding ranges already fetched.
    ''' </summary>
    Public Function fnGetReportSourceForPartyItemWiseSales() As DataTable(,)
        Dim strExecute As String = ""
        Dim intMonths As Integer = 0
        Dim dtPurchaseRet As New DataTable
        Dim dtSalesRet As New DataTable
        Dim intRows As Integer = 0
        Dim dtTempFrDate As Date
        Dim intFromDate As Integer
        Dim intToDate As Integer
        ' DateDiff counts the calendar-month boundaries crossed between dtStartDate and dtEndDate,
        ' not whole 30-day spans.
        intMonths = DateDiff(DateInterval.Month, dtStartDate, dtEndDate)
        dtTempFrDate = dtStartDate
        ' Format yields text such as year times 100 plus month in six digits, which is implicitly
        ' converted to the Integer.
        intFromDate = Format(dtStartDate, "yyyyMM")
        intToDate = Format(dtEndDate, "yyyyMM")

        ' With an empty dtDateRange the upper bound is -1, so the array has no rows, the loop is
        ' skipped and an empty array is returned.
        Dim dt(dtDateRange.Rows.Count - 1, 1) As DataTable

        ' Unlike the other methods, this attaches and opens without checking the state and outside
        ' the Try, so a failure here reaches the caller instead of producing Nothing.
        Call fnAttachConnection(DataBaseType.User, False)
        conn.Open()
        Dim intLoopCounter As Integer = 1
        Try
            For intRows = 0 To dtDateRange.Rows.Count - 1
                ' The branch is chosen by exact, case-sensitive text of strFormType and
                ' strReportType; the procedures differ in argument order, for example the
                ' party-item-wise sales call inserts intRType before the NSV flag.
                If strFormType = "Sales Analysis" Then
                    If strReportType = "Area Wise Party Wise Sales" Then
                        ' Flags go as 1 or 0, quotes in text values are doubled so A'B becomes
                        ' A''B inside the literal, and dates use dd-MMM-yyyy with the invariant
                        ' culture so the month abbreviation is English whatever the thread
                        ' culture.
                        strExecute = "Execute USP_GetReportSourceForAreaPartyWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(intRows)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(intRows)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(intRows)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'," & IIf(blnISNSV = True, 1, 0)
                        strExecute = strExecute & ",'" & Replace(Trim(strbillprefix), "'", "''") & "'"
                    ElseIf strReportType = "Item wise Party wise Sales" Then
                        strExecute = "Execute USP_GetReportSourceForItemWisePartyWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(intRows)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(intRows)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(intRows)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "', " & IIf(blnISNSV = True, 1, 0)
                        strExecute = strExecute & ",'" & Replace(Trim(strbillprefix), "'", "''") & "'"
                    Else
                        strExecute = "Execute USP_GetReportSourceForPartyItemwiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(intRows)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(intRows)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(intRows)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'," & intRType & ", " & IIf(blnISNSV = True, 1, 0)
                        strExecute = strExecute & ",'" & Replace(Trim(strbillprefix), "'", "''") & "'"
                    End If

                ElseIf strFormType = "Purchase Analysis" Then
                    ' Purchase procedures take no NSV flag and no bill prefix, and only the
                    ' party-item-wise purchase call appends intRType.
                    If strReportType = "Item wise Party wise Purchase" Then
                        strExecute = "Execute USP_GetReportSourceForItemWisePartyWisePurchase " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", " & IIf(blnDeduct = True, 1, 0) & ", " & IIf(blnShowPer = True, 1, 0) & ", '" & Replace(dtDateRange.Rows(intRows)("RangeName"), "'", "''") & "', '" & CDate(dtDateRange.Rows(intRows)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & CDate(dtDateRange.Rows(intRows)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'"
                    Else

                        strExecute = "Execute USP_GetReportSourceForPartyItemwisePurchase " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", " & IIf(blnDeduct = True, 1, 0) & ", " & IIf(blnShowPer = True, 1, 0) & ", '" & Replace(dtDateRange.Rows(intRows)("RangeName"), "'", "''") & "', '" & CDate(dtDateRange.Rows(intRows)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & CDate(dtDateRange.Rows(intRows)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "', " & intRType & ""
                    End If
                ElseIf strFormType = "Item Wise Field Staff Wise Sample Dispatch" Then
                    ' The sample dispatch call omits the deduct flag, so blnShowPer is the third
                    ' argument here.
                    strExecute = "Execute USP_GetReportSourceForItemWiseFieldStaffSampleSales " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", " & IIf(blnShowPer = True, 1, 0) & ", '" & Replace(dtDateRange.Rows(intRows)("RangeName"), "'", "''") & "', '" & CDate(dtDateRange.Rows(intRows)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & CDate(dtDateRange.Rows(intRows)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'"

                ElseIf strFormType = "Area Wise Party Wise Sales Analysis" Then
                    strExecute = "Execute USP_GetReportSourceForAreaPartyWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(intRows)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(intRows)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(intRows)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'," & IIf(blnISNSV = True, 1, 0)
                    strExecute = strExecute & ",'" & Replace(Trim(strbillprefix), "'", "''") & "'"
                End If

                ' The procedure must return at least two result sets, otherwise Tables(1) throws
                ' and the whole method returns Nothing.
                Dim dsSalesRet As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strExecute)
                dtSalesRet = dsSalesRet.Tables(0)
                dtPurchaseRet = dsSalesRet.Tables(1)
                ' intLoopCounter starts at 1 and rises once per pass, so intLoopCounter - 1 always
                ' equals intRows.
                dt(intLoopCounter - 1, 0) = dtSalesRet
                dt(intLoopCounter - 1, 1) = dtPurchaseRet
                intLoopCounter = intLoopCounter + 1
                ' Steps the month by one per range, independent of the dates actually held in
                ' dtDateRange.
                dtTempFrDate = DateAdd(DateInterval.Month, 1, dtTempFrDate)
                intFromDate = Format(dtTempFrDate, "yyyyMM")
            Next


        Catch ex As Exception
            dt = Nothing


        Finally
            conn.Close()
        End Try
        Return dt

    End Function

    ''' <summary>
    ''' Returns all result sets of Usp_GetAllDataSourceforPendingSalesTax for the logged company,
    ''' used as the source lists for the pending sales tax report, or Nothing on failure.
    ''' </summary>
    Public Function fnGetDataSourcesForSales() As DataSet
        Dim dtsData As New DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            strSql = "Execute Usp_GetAllDataSourceforPendingSalesTax " & intLoggedCompanyID
            dtsData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            dtsData = Nothing
        Finally
            conn.Close()
        End Try
        Return dtsData
    End Function

    ''' <summary>
    ''' Returns the full DataSet of the pending sales tax report; the start date comes from dtpSdate
    ''' and the end date from dtEndDate.
    ''' </summary>
    Public Function fnGetReportSourceForPendngSalesTax() As DataSet
        Dim strExecute As String
        Dim dtsSales As DataSet
        Dim dtSales As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Argument order is company, start date, end date, criteria, report type, intDocID and
            ' form type, the text values quoted with their single quotes doubled.
            strExecute = "Execute USP_GetReportSrcForPendingSalesTax " & intLoggedCompanyID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strReportType, "'", "''") & "'," & intDocID & ",'"
            strExecute = strExecute & Replace(strFormType, "'", "''") & "'"
            dtsSales = SqlHelper.ExecuteDataset(conn, CommandType.Text, strExecute)

            ' Reading Tables(0) makes a result with no result sets throw, so such a result is
            ' returned as Nothing rather than as an empty DataSet.
            dtSales = dtsSales.Tables(0)

        Catch ex As Exception
            dtsSales = Nothing
        Finally
            conn.Close()
        End Try

        Return dtsSales
    End Function

    ''' <summary>
    ''' Returns only the first result set of USP_GetDataSrcForSalesArea for the logged company and
    ''' period; any further result sets are dropped.
    ''' </summary>
    Public Function fnGetDataSrcForSalesArea() As DataTable
        Dim dtArea As New DataTable
        Dim dtsArea As New DataSet

        Try

            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim strSql As String = "Execute USP_GetDataSrcForSalesArea " & intLoggedCompanyID & ", " & intLoggedPeriodID
            dtsArea = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            dtArea = dtsArea.Tables(0)

        Catch ex As Exception
            ' Nothing here also covers a procedure that returns no result set, because Tables(0)
            ' then throws.
            dtArea = Nothing
        Finally
            conn.Close()
        End Try
        Return dtArea
    End Function

End Class
