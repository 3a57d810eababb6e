#Region "Imports"
Imports System.Data.SqlClient
Imports libDAAB
Imports System.Data
#End Region

Partial Public Class clsDataLayer

    Public Function FnGetReportSourceForOutstandingRpt() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim strQuery As String = ""
        Try
            ' The connection is attached and opened only when closed, but the Finally block always
            ' closes it, even when the caller had it open before the call.
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If

            ' The shared fields choose the procedure. For example, strType "B", IsReminder False,
            ' IsMultComForOSStmt False and intdays 0 select USP_getOSStateBilltoBill. strType "F"
            ' selects USP_GetOSStatement. Any other strType leaves strQuery empty.
            If strType = "B" Then
                ' A reminder always takes the multi-company procedure, whatever IsMultComForOSStmt
                ' holds.
                If IsReminder = False Then
                    If IsMultComForOSStmt Then
                        ' The multi-company call takes no company ID. The as-on date is quoted as
                        ' dd-MMM-yyyy in the invariant culture, for example 05-Apr-2024. The end
                        ' date is quoted as yyyyMMdd, for example '20240331'. The two Booleans go
                        ' in as 1 or 0 through IIf.
                        strQuery = "Execute USP_getOSStateBilltoBill_MultiCo '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'," & IIf(blnIsOverAllDue, 1, 0) & ",'" & Replace(strReportType, "'", "''") & "','" & Replace(strAsPer, "'", "''") & "'," & IIf(blnIsPostDateOS, 1, 0) & ", '" & Format(dtEndDate, "yyyyMMdd") & "'"
                    Else
                        ' A positive intdays switches to the 180-detail procedure. That call takes
                        ' intdays after the end date and ends with strReportType. It leaves out
                        ' blnIsOverAllDue, strAsPer and the post-date flag, so its argument order
                        ' differs from the other calls.
                        If intdays > 0 Then
                            strQuery = "Execute USP_getOSStateBilltoBill_With180Detail " & intLoggedCompanyID & ", '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "','" & Format(dtEndDate, "yyyyMMdd") & "'," & intdays & ",'" & Replace(strReportType, "'", "''") & "'"
                        Else
                            ' The argument order here is company ID, as-on date, criteria,
                            ' overall-due flag, report type, strAsPer, post-date flag, end date.
                            ' The multi-company and "F" calls use the same order, minus the
                            ' company ID for multi-company.
                            strQuery = "Execute USP_getOSStateBilltoBill " & intLoggedCompanyID & ", '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'," & IIf(blnIsOverAllDue, 1, 0) & ",'" & Replace(strReportType, "'", "''") & "','" & Replace(strAsPer, "'", "''") & "'," & IIf(blnIsPostDateOS, 1, 0) & ", '" & Format(dtEndDate, "yyyyMMdd") & "'"
                        End If
                    End If
                Else
                    strQuery = "Execute USP_getOSStateBilltoBill_MultiCo '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'," & IIf(blnIsOverAllDue, 1, 0) & ",'" & Replace(strReportType, "'", "''") & "','" & Replace(strAsPer, "'", "''") & "'," & IIf(blnIsPostDateOS, 1, 0) & ", '" & Format(dtEndDate, "yyyyMMdd") & "'"

                End If

            ElseIf strType = "F" Then
                ' USP_GetOSStatement receives the same arguments, in the same order, as
                ' USP_getOSStateBilltoBill.
                strQuery = "Execute USP_GetOSStatement " & intLoggedCompanyID & ", '" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'," & IIf(blnIsOverAllDue, 1, 0) & ",'" & Replace(strReportType, "'", "''") & "','" & Replace(strAsPer, "'", "''") & "'," & IIf(blnIsPostDateOS, 1, 0) & ", '" & Format(dtEndDate, "yyyyMMdd") & "'"
            End If

            ' The whole DataSet is read, because the second result set feeds dtSumm below.
            ds = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, strQuery)

            If Not ds Is Nothing Then
                With ds
                    dt = .Tables(0)
                    ' This test looks only at intdays, not at which procedure ran. Any positive
                    ' intdays, even with strType "F", clears dtSumm. Otherwise Tables(1) must
                    ' exist: if the result has a single table, it throws and the catch returns
                    ' Nothing. Read dtSumm only after this call.
                    If intdays > 0 Then
                        dtSumm = Nothing
                    Else
                        dtSumm = .Tables(1)
                    End If

                End With
            End If

        Catch ex As Exception
            ' If the failure comes before dtSumm is assigned, dtSumm keeps the value from the
            ' previous call, while the method returns Nothing.
            dt = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dt
    End Function

    Public Function FnGetReportSourceForOutstandingForCollection() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim strQuery As String = ""
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If

            ' This call takes no company ID. The date is joined unquoted as a yyyyMMdd number, for
            ' example 31 March 2024 becomes 20240331, unlike the quoted dd-MMM-yyyy dates
            ' elsewhere in this file.
            strQuery = "Execute USP_getOSStateBilltoBillForCollection '" & Replace(strACName, "'", "''") & "'," & Format(dtAsOnDate, "yyyyMMdd")

            ds = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, strQuery)
            ' Only the first table is returned. Any exception, including one from the procedure,
            ' returns Nothing instead of an empty table.
            If Not ds Is Nothing Then
                dt = ds.Tables(0)
            End If

        Catch ex As Exception
            dt = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dt
    End Function
    Public Function fnGetMobNo() As DataTable
        Dim str As String = ""
        Dim dt As New DataSet
        Dim dts As New DataTable
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The account comes from Ac_Name, not from strACName as in the other account lookups,
            ' so that field must be set before the call. The company ID goes in unquoted.
            str = "Execute Usp_GetMobileNo '" & Replace(Ac_Name, "'", "''") & "'," & intLoggedCompanyID
            dt = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, str)

            ' There is no Nothing check before Tables(0). A missing result or missing table
            ' throws, and the catch turns it into a Nothing return.
            dts = dt.Tables(0)
        Catch ex As Exception
            dts = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dts
    End Function
    Public Function fnGetCompanyAddress() As DataTable
        Dim str As String = ""
        Dim dt As New DataSet
        Dim dts As New DataTable
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The company address is read for the logged company only.
            str = "Execute USP_GetCompanyAddress " & intLoggedCompanyID
            dt = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, str)

            dts = dt.Tables(0)
        Catch ex As Exception
            dts = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dts
    End Function
    Public Function fngetCodetails() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The statement is kept in the shared strSql field, so each call overwrites the text
            ' left there by any earlier call that set strSql.
            Me.strSql = " Exec Usp_GetCoDetails " & intLoggedCompanyID
            ' The result is assigned to the function name. The Catch sets it to Nothing, so the
            ' method returns either the full DataSet or Nothing.
            fngetCodetails = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetCodetails = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fngetOSStateBilltoBillSalesManParty() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' This call takes the company and period IDs, the quoted dd-MMM-yyyy as-on date, and
            ' then the criteria, salesman and account name. Each text value has its single quotes
            ' doubled, for example Jack's becomes Jack''s.
            Me.strSql = "Execute USP_getOSStateBilltoBillSalesManParty " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strSalesMan, "'", "''") & "','" & Replace(strACName, "'", "''") & "'"
            fngetOSStateBilltoBillSalesManParty = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillSalesManParty = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetDataSourceForStateCityArea() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Only the company ID is passed. The whole DataSet is returned, so every result set of
            ' the procedure reaches the caller.
            Me.strSql = "Execute USP_GetStateCityArea " & Me.intLoggedCompanyID
            fnGetDataSourceForStateCityArea = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fnGetDataSourceForStateCityArea = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetOSDaysAndParty() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' This is the only call here with no arguments, so its result is not limited to the
            ' logged company or period.
            Me.strSql = "Execute USP_GetOSDaysAndParty"
            fnGetOSDaysAndParty = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fnGetOSDaysAndParty = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function

    Public Function fngetOSStateBilltoBillSalesMan() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The salesman summary takes only company, period, date and criteria, with no salesman
            ' or account filter.
            Me.strSql = "Execute USP_getOSStateBilltoBillSalesMan " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            fngetOSStateBilltoBillSalesMan = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillSalesMan = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function

    Public Function fngetOSStateBilltoBillCity() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The drill-down calls add one filter each. The city call adds strState, the area call
            ' adds strCity, and the party calls add strArea and then strACName. Each of those
            ' fields must be set before its call, because the value left from an earlier call is
            ' used otherwise.
            Me.strSql = "Execute USP_getOSStateBilltoBillCity " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strState, "'", "''") & "'"
            fngetOSStateBilltoBillCity = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillCity = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fngetOSStateBilltoBillArea() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The state and city are passed in that fixed order after the criteria.
            Me.strSql = "Execute USP_getOSStateBilltoBillArea " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strState, "'", "''") & "','" & Replace(strCity, "'", "''") & "'"
            fngetOSStateBilltoBillArea = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillArea = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fngetOSStateBilltoBillParty() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Account name comes last, after state, city and area. An empty field is still sent as
            ' an empty quoted literal, ''.
            Me.strSql = "Execute USP_getOSStateBilltoBillParty " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strState, "'", "''") & "','" & Replace(strCity, "'", "''") & "','" & Replace(strArea, "'", "''") & "','" & Replace(strACName, "'", "''") & "'"
            fngetOSStateBilltoBillParty = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillParty = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fngetOSStateBilltoBillAreaParty() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' This call passes the same filters as the party call but leaves out the account name.
            Me.strSql = "Execute USP_getOSStateBilltoBillAreaParty " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strState, "'", "''") & "','" & Replace(strCity, "'", "''") & "','" & Replace(strArea, "'", "''") & "'"
            fngetOSStateBilltoBillAreaParty = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillAreaParty = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetPartyName() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            Me.strSql = "Execute USP_GetPartyNames " & Me.intLoggedCompanyID
            fnGetPartyName = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fnGetPartyName = Nothing
        Finally
            Me.conn.Close()
        End Try

    End Function
    Public Function fngetOSStateBilltoBillState() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' The state level takes only company, period, date and criteria, and so is the top of
            ' the drill-down.
            Me.strSql = "Execute USP_getOSStateBilltoBillState " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            fngetOSStateBilltoBillState = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillState = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fngetOSStateBilltoBillSalesManwiseParty() As DataSet
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ' Unlike fngetOSStateBilltoBillSalesManParty, this call passes strSalesMan with no
            ' account name.
            Me.strSql = "Execute USP_getOSStateBilltoBillSalesWiseMan " & Me.intLoggedCompanyID & "," & Me.intLoggedPeriodID & ",'" & dtAsOnDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strSalesMan, "'", "''") & "'"
            fngetOSStateBilltoBillSalesManwiseParty = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, Me.strSql)
        Catch ex As Exception
            fngetOSStateBilltoBillSalesManwiseParty = Nothing
        Finally
            Me.conn.Close()
        End Try
    End Function
    Public Function fnGetPayment_TermsFrmAccDtl() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Dim str As String = ""
        Try
            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If

            str = "Execute USP_getPayment_TermsFromAccDtl " & intLoggedCompanyID

            ds = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, str)
            ' Tables(0) is read without checking ds for Nothing, so any missing result ends in the
            ' Catch and the method returns Nothing.
            dt = ds.Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            Me.conn.Close()
        End Try
        Return dt
    End Function
    Public Property TRFormNo() As String
        Get
            Return StrTRFormNo
        End Get
        Set(ByVal Value As String)
            StrTRFormNo = Value
        End Set
    End Property

    ''' <summary>
    ''' fnUpdatePendingSTForm saves every row of this table. Each row needs FormNo, FormDate and
    ''' DBH_TransNo columns.
    ''' </summary>
    Public Property Pending() As DataTable
        Get
            Return dtPending
        End Get
        Set(ByVal Value As DataTable)
            dtPending = Value
        End Set
    End Property
    Public Function fnGetDataSourceForPendingSTForm() As DataSet

        Dim strQuery As String = ""
        Dim ds As New DataSet

        Try
            ' The query is built before the connection is opened. Only the company ID is passed,
            ' unquoted.
            strQuery = "Execute Usp_GetDataSourceForPendingSTForm " & intLoggedCompanyID & ""

            If Me.conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                Me.conn.Open()
            End If
            ds = SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, strQuery)
        Catch ex As Exception
            ' Unlike the other reads, an error here is shown in a message box and not rethrown.
            ' The method then returns the empty DataSet created above, with no tables, rather than
            ' Nothing, so callers must check the table count.
            MsgBox(ex.Message)

        Finally
            Me.conn.Close()
        End Try
        Return ds
    End Function


End Class
