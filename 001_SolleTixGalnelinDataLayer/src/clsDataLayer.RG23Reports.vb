' Runs report and account-check stored procedures through the shared connection field conn, and
' exposes a few settings as properties. Each query method opens conn only when it is closed, after
' fnAttachConnection prepares it. It then builds an Execute statement from class fields such as
' intLoggedCompanyID and the report dates, runs it with SqlHelper.ExecuteDataset, and closes conn
' in Finally. Callers must set the fields a method reads before calling it. The DataTable methods
' return Nothing when any exception occurs.
Imports System.Data.SqlClient
Imports SolleTix.Galnelin.Constants.Constant
Imports libDAAB
Partial Public Class clsDataLayer

    ''' <summary>
    ''' Passes the company ID and both dates as unquoted yyyyMMdd numbers, so 1 April 2024 becomes
    ''' 20240401. Returns only the first result table.
    ''' </summary>
    Public Function fnGetReportSourceForRG23_2() As DataTable
        Dim strQuery As String = ""
        Try
            ' Opening only a closed connection avoids the exception SqlConnection.Open raises on
            ' one that is already open.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strQuery = "Execute USP_GetReportSourceForRG23_2 " & intLoggedCompanyID & "," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd")
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs even after the Return in Try, so conn is closed once the result is
            ' fetched. The DataSet is disconnected, so the returned table stays readable after the
            ' close.
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same open, execute and close sequence and uses the same three parameters as
    ''' fnGetReportSourceForRG23_2, but for the opening-balance procedure.
    ''' </summary>
    Public Function fnGetOpBalForRG23_2() As DataTable
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strQuery = "Execute USP_GetOpBalForRG23_2  " & intLoggedCompanyID & "," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd")
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()

        End Try
    End Function

    ''' <summary>
    ''' Returns one DataSet per row of dtDateRange, at the same index as that row, so three rows
    ''' give slots 0 to 2 and an empty table gives an empty array. Each row's RangeName, Start Date
    ''' and End Date feed the procedure chosen by strFormType and strReportType. A slot stays
    ''' Nothing when blnGroupCompany is True or when no branch matches the pair.
    ''' </summary>
    Public Function fnArrangeDataMonthly_New() As DataSet()
        Dim intRange As Integer, dtStrt As Date, intStartMonth As Integer, intEndMonth As Integer
        Dim dsRef As DataSet
        Dim i As Integer, dsRes As DataSet()

        intRange = DateDiff(DateInterval.Month, dtStartDate, dtEndDate)
        dtStrt = dtStartDate
        ' Formatting as yyyyMM and converting to Integer gives a month key that sorts in calendar
        ' order, so 5 April 2024 becomes 202404.
        intStartMonth = CInt(Format(dtStartDate, "yyyyMM"))
        intEndMonth = CInt(Format(dtEndDate, "yyyyMM"))

        ReDim dsRes(dtDateRange.Rows.Count - 1)
        ' The connection is opened once and shared by every range query in the loop, then closed
        ' in Finally.
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        ' intcount starts at 1 and grows by one per row, so dsRes(intcount - 1) is always the slot
        ' for row i.
        Dim intcount As Integer = 1
        Try
            For i = 0 To dtDateRange.Rows.Count - 1
                strSql = ""
                If blnGroupCompany = False Then

                    intStartMonth = CInt(Format(dtDateRange.Rows(i)("Start Date"), "yyyyMM"))
                    ' Matches on exact, case-sensitive text. Any other strFormType or
                    ' strReportType leaves strSql empty and produces no query.
                    If strFormType = "Sales Analysis" Then
                        If strReportType = "Party wise Sales with State,City,Area" Then
                            ' Quotes in RangeName and strCriteria are doubled so they stay inside
                            ' their literals. Dates go as quoted dd-MMM-yyyy text with the month
                            ' abbreviation of the invariant culture, e.g. 05-Apr-2024.
                            strSql = "Execute USP_GetReportSourceForPartywiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        ElseIf strReportType = "Sales Man wise Sales" Then
                            strSql = "Execute USP_GetReportSourceForSalesManWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        ElseIf strReportType = "Item Group wise Sales" Then
                            strSql = "Execute USP_GetReportSourceForItemGroupItemWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        ElseIf strReportType = "Item Sub Group wise Sales" Then
                            strSql = "Execute USP_GetReportSourceForItemSubGroupItemWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        End If
                    ElseIf strFormType = "Purchase Analysis" Then
                        If strReportType = "Party wise Purchase" Then
                            strSql = "Execute USP_GetReportSourceForPartyWisePurchaseAnalysis " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        ElseIf strReportType = "Sales Man wise Purchase" Then
                            ' Sales Man wise Purchase runs the same procedure as Sales Man wise
                            ' Sales.
                            strSql = "Execute USP_GetReportSourceForSalesManWiseSales " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        ElseIf strReportType = "Item Group wise Purchase" Then
                            strSql = "Execute USP_GetReportSourceForItemGroupItemWisePurchaseAnalysis " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        ElseIf strReportType = "Item Sub Group wise Purchase" Then
                            strSql = "Execute USP_GetReportSourceForItemSubGroupItemWisePurchaseAnalysis " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & IIf(blnDeduct = True, 1, 0) & "," & IIf(blnShowPer = True, 1, 0) & "," & IIf(blnInclExp = True, 1, 0) & ",'" & Replace(dtDateRange.Rows(i)("RangeName"), "'", "''") & "','" & CDate(dtDateRange.Rows(i)("Start Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & CDate(dtDateRange.Rows(i)("End Date")).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'" & ",'" & Replace(strCriteria, "'", "''") & "'"
                        End If
                    End If

                End If
                ' Resetting dsRef on every pass makes a row with no query store Nothing rather
                ' than the previous row's result.
                dsRef = Nothing
                If strSql <> "" Then dsRef = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

                dsRes(intcount - 1) = dsRef
                intcount = intcount + 1
                ' Moves dtStrt forward one calendar month per row. DateAdd clamps to the month's
                ' last day, so 31 January 2024 becomes 29 February 2024.
                dtStrt = DateAdd(DateInterval.Month, 1, dtStrt)

                intStartMonth = CInt(Format(dtStrt, "yyyyMM"))
            Next i
        Catch ex As Exception
            ' An exception ends the loop, and the slots for the remaining rows stay Nothing. The
            ' partly filled array is still returned below.
            DT = Nothing
        Finally
            conn.Close()
        End Try
        Return dsRes

    End Function
    ''' <summary>
    ''' With a nonzero intNewCompanyID, returns the first table of usp_trEnt_CheckAcinNewCo as it
    ''' is. With zero, it checks each value in that table's first column against the login database,
    ''' one at a time, and stops at the first value that returns no rows.
    ''' </summary>
    Public Function fnCheckACNoExist() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strQry = "Execute usp_trEnt_CheckAcinNewCo  " & intLoggedCompanyID & "," & intNewCompanyID & ",'" & Replace(strTransNo, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
            Dim ds1 As DataSet
            If intNewCompanyID = 0 Then
                If conn.State = ConnectionState.Open Then
                    conn.Close()
                    ' strdbname keeps the value of strLoginDatabase after this method returns. The
                    ' loop below runs on the connection attached and opened here.
                    strdbname = strLoginDatabase
                    fnAttachConnection(DataBaseType.User, False)
                    conn.Open()

                End If

                For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                    ' Apostrophes in each account value are doubled so the value stays inside its
                    ' quoted literal.
                    strQry = "Execute Usp_trfEntry_CheckAcinCurrentDb  " & intLoggedCompanyID & ",'" & Replace(ds.Tables(0).Rows(i)(0).ToString, "'", "''") & "'"
                    ds1 = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
                    If ds1.Tables(0).Rows.Count = 0 Then
                        Exit For
                    End If
                Next
            End If

            If intNewCompanyID = 0 Then
                ' ds1 is Nothing when the first query returned no rows. An empty table is returned
                ' in that case and whenever the last check returned exactly one row. Otherwise the
                ' last check's table is returned: for example, an empty table when the loop
                ' stopped early, or the rows of a final check that returned two.
                If ds1 Is Nothing OrElse ds1.Tables(0).Rows.Count = 1 Then
                    fnCheckACNoExist = New DataTable
                Else
                    fnCheckACNoExist = ds1.Tables(0)
                End If
            Else
                fnCheckACNoExist = ds.Tables(0)
            End If

        Catch ex As Exception
            ' Returning Nothing on an exception lets callers tell a failure apart from an empty
            ' result.
            fnCheckACNoExist = Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Reads and writes intRType directly, with no validation.
    ''' </summary>
    Public Property RType() As Integer
        Get
            RType = intRType
        End Get
        Set(ByVal value As Integer)
            intRType = value
        End Set
    End Property

    ''' <summary>
    ''' Without an As clause the property is of type Object, and any value passes straight to
    ''' strMonthNames.
    ''' </summary>
    Public Property MonthNames()
        Get
            MonthNames = strMonthNames
        End Get
        Set(ByVal value)
            strMonthNames = value
        End Set
    End Property

    ''' <summary>
    ''' The property is of type Object like MonthNames, and values go unchanged to intDocuID.
    ''' </summary>
    Public Property DOCID()
        Get
            DOCID = intDocuID
        End Get
        Set(ByVal value)
            intDocuID = value
        End Set
    End Property
    ''' <summary>
    ''' Stores the sub-report selection in strSubReportType without checking it.
    ''' </summary>
    Public Property SubReportType() As String
        Get
            SubReportType = strSubReportType
        End Get
        Set(ByVal Value As String)
            strSubReportType = Value
        End Set
    End Property


End Class
