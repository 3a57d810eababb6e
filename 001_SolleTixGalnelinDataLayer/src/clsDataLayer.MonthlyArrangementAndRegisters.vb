' Runs reporting stored procedures through the shared class connection and returns their results
' as DataSets or DataTables for sales and purchase analysis, the sales register, purchases, bill
' prefixes and godown names. Each method takes its inputs from class-level fields such as
' strFormType, strReportType, strCriteria, dtDateRange and the logged company and period IDs, so
' callers must set these before the call. Each method opens conn if it is closed, builds an
' Execute statement as text with single quotes doubled inside string arguments, runs it with
' SqlHelper.ExecuteDataset and closes conn in Finally. Errors are caught rather than rethrown.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Math
Imports libDAAB


Partial Public Class clsDataLayer

#Region "Global Member Variables Beginning"

#End Region

#Region "Global Member Variables End"

#End Region


#Region "Purchase Analysis Region Start"

    ''' <summary>
    ''' Returns one DataSet per row of dtDateRange, in row order, by running the procedure chosen
    ''' from strFormType and strReportType once for each range with that row's name, start date and
    ''' end date. If dtDateRange has no rows, the array is empty and the loop never runs, but the
    ''' connection is still opened and then closed.
    ''' </summary>
    Public Function fnArrangeDataMonthly() As DataSet()

        Dim intMonthDiff As Integer = DateDiff(DateInterval.Month, dtStartDate, dtEndDate)


        Dim dsSource As DataSet
        Dim dtSource As DataTable

        Dim dtTempFromDate As Date = dtStartDate
        Dim strToCompare As Integer = Format(dtStartDate, "yyyyMM")
        Dim intToCompare1 As Integer

        Dim strToCompare2 As Integer = Format(dtEndDate, "yyyyMM")
        Dim intToCompare2 As Integer

        ' Upper bound is Count - 1, so the array has exactly one slot per date range. For example,
        ' 3 rows give slots 0 to 2.
        Dim dsSourceArray(dtDateRange.Rows.Count - 1) As DataSet


        Try

            ' A State of 0 is ConnectionState.Closed. The connection is attached and opened only
            ' in that case, so an already open connection is reused.
            If conn.State = 0 Then

                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()

            End If

            ' Starts at 1 and rises by one each pass, so intDateAdd - 1 always equals the loop
            ' index i.
            Dim intDateAdd As Integer = 1
            For i As Integer = 0 To dtDateRange.Rows.Count - 1

                intToCompare1 = Format(dtDateRange.Rows(i)("Start Date"), "yyyyMM")

                If strFormType = "Sales Analysis" Then

                    ' Both party-wise report types are served by the same procedure and the same
                    ' argument list.
                    If strReportType = "Party wise Sales" Or strReportType = "Party wise Sales with State,City,Area" Then

                        ' Arguments are company, period, the three flags as 1 or 0, range name,
                        ' start date, end date and criteria. Dates use dd-MMM-yyyy with the
                        ' invariant culture, so 5 April 2024 is sent as '05-Apr-2024' whatever the
                        ' thread culture. Quotes are doubled, so a range named O'Brien is sent as
                        ' 'O''Brien'.
                        strSql = "Execute USP_GetReportSourceForPartywiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"

                    ElseIf strReportType = "Sales Man wise Sales" Then

                        strSql = "Execute USP_GetReportSourceForSalesManWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"

                    ElseIf strReportType = "Item wise Sales" Then

                        strSql = "Execute USP_GetReportSourceForItemGroupItemWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"

                    ElseIf strReportType = "Item Sub Group wise Sales" Then

                        strSql = ("Execute USP_GetReportSourceForItemSubGroupItemWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'")


                    End If

                ElseIf strFormType = "Purchase Analysis" Then

                    If strReportType = "Party wise Purchase" Then

                        strSql = "Execute USP_GetReportSourceForPartyWisePurchaseAnalysis " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"

                    ElseIf strReportType = "Sales Man wise Purchase" Then

                        strSql = "Execute USP_GetReportSourceForSalesManWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"

                    ElseIf strReportType = "Item wise Purchase" Then

                        strSql = "Execute USP_GetReportSourceForItemGroupItemWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"

                    ElseIf strReportType = "Item Sub Group wise Purchase" Then

                        strSql = "Execute USP_GetReportSourceForItemSubGroupItemWisePurchaseAnalysis " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct, 1, 0) & "," & IIf(blnShowPer, 1, 0) & "," & IIf(blnInclExp, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"

                    End If

                End If

                ' Each range costs one round trip on the same open connection. The result is the
                ' full DataSet the procedure returns.
                dsSource = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
                ' Stores the result in the slot matching dtDateRange row i, which keeps results
                ' aligned with their ranges.
                dsSourceArray(intDateAdd - 1) = dsSource

                intDateAdd = intDateAdd + 1

                dtTempFromDate = DateAdd(DateInterval.Month, 1, dtTempFromDate)

                intToCompare1 = Format(dtTempFromDate, "yyyyMM")


            Next i

        Catch ex As Exception

            ' If any range's query throws, the loop stops. The array is still returned with the
            ' earlier slots filled and the later ones left Nothing.
            DT = Nothing

        Finally
            ' Closes the connection even if it was already open before this call, so callers
            ' cannot rely on it staying open afterwards.
            conn.Close()

        End Try

        Return dsSourceArray

    End Function
#End Region

#Region "Sales Register/Report Postion "

    ''' <summary>
    ''' Returns every table produced by the sales register procedure, driven by strType, strView,
    ''' strItemType and the logged company and period. Returns Nothing if the query fails.
    ''' </summary>
    Public Function fnGetAllDataSourcesForSalesRegister() As DataSet

        Dim dsSource As New DataSet
        Dim strSql As String

        Try

            If conn.State = 0 Then

                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()

            End If

            strSql = ""

            ' The three text arguments are quoted with their single quotes doubled. Company and
            ' period are numeric, so they are appended unquoted.
            strSql = "Execute Usp_GetDataSourceForSalesRegister '" & Replace(strType, "'", "''") & "', '" & Replace(strView, "'", "''") & "', " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", '" & Replace(strItemType, "'", "''") & "'"

            ' The New DataSet created above is replaced by the one SqlHelper returns.
            dsSource = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception

            dsSource = Nothing

        Finally
            conn.Close()

        End Try

        Return dsSource

    End Function
#End Region

#Region "Purchases"

    ''' <summary>
    ''' Returns all tables from the purchases procedure for the logged company, period and intDocID.
    ''' Returns Nothing on failure.
    ''' </summary>
    Public Function fnGetAllDataSourcesForPurchases() As DataSet

        Dim dsSource As New DataSet
        Dim strSql As String

        Try

            If conn.State = 0 Then

                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()

            End If

            strSql = ""

            ' All three arguments are numeric and unquoted. The trailing empty string adds nothing
            ' to the statement.
            strSql = "Execute Usp_GetAllDataSourcesForPurchses " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & intDocID & ""


            dsSource = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception

            dsSource = Nothing

        Finally
            conn.Close()

        End Try

        Return dsSource

    End Function
#End Region

#Region "Prefix Bill"
    ''' <summary>
    ''' Returns the first table from USP_GetBillPrefix, passing strCriteria as its only quoted
    ''' argument.
    ''' </summary>
    Public Function fnGetBillPrefix() As DataTable

        Dim dtResult As New DataTable
        Dim dsSource As New DataSet
        Dim strSql As String

        Try

            If conn.State = 0 Then

                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()

            End If

            strSql = "Execute USP_GetBillPrefix '" & Replace(strCriteria, "'", "''") & "'"

            dsSource = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ' Only the first result table is kept. If the procedure returns no tables, Tables(0)
            ' throws, and the catch turns this into a Nothing result.
            dtResult = dsSource.Tables(0)

        Catch ex As Exception

            dtResult = Nothing

        Finally
            conn.Close()

        End Try

        Return dtResult

    End Function
#End Region

#Region "Godownwise Stock"
    ''' <summary>
    ''' Returns the first table of godown names. A failed query, or a result with no tables, gives
    ''' Nothing.
    ''' </summary>
    Public Function fnGetGodownName() As DataTable

        Dim dtResult As New DataTable
        Dim dsSource As New DataSet
        Dim strSql As String

        Try

            If conn.State = 0 Then

                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()

            End If


            ' The flag is inverted for the procedure: blnShowAllGodown True sends 0, and False
            ' sends 1.
            strSql = "Execute USP_GetGodownName " & IIf(blnShowAllGodown, 0, 1)

            dsSource = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            dtResult = dsSource.Tables(0)

        Catch ex As Exception

            dtResult = Nothing

        Finally
            ' As in the other methods, the connection is closed whether or not the query
            ' succeeded.
            conn.Close()

        End Try

        Return dtResult


    End Function
#End Region

End Class
