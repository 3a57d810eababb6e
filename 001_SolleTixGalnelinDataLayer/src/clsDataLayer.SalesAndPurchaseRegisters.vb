Imports SolleTix.Galnelin.Messages
Imports System.Data.SqlClient
Imports libDAAB
Imports libDAAB.SqlHelper
Imports SolleTix.Galnelin.DataLayer.clsDataLayer
Imports SolleTix.Galnelin.DataLayer.Utility

Partial Public Class clsDataLayer

    'declare string varible

    'Declare an integer varible

    Public Function fnGetReminderForLoggedInUser() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                ' This attaches the Master database rather than User, so reminders come from a
                ' different database than the register reports below. The connection opens only if
                ' it is closed, but the Finally closes it either way, so a connection the caller
                ' had open is also closed on return.
                Call fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            ' This assigns the class-level strSql rather than a local, so the logger in the Catch
            ' receives the exact text that was sent. Both dates go as yyyyMMdd, e.g. 20240401 and
            ' 20240430, which SQL Server reads the same way under any language or date-format
            ' setting. The user name has its quotes doubled, while the numeric ID is joined in
            ' bare.
            strSql = "Execute Usp_GetReminderForLoggedInUser " & intReminderUserId & ",'" & _
                  Replace(strReminderUser, "'", "''") & "'," & _
                  "'" & Format(dtStartDate, "yyyyMMdd") & "'," & _
                  "'" & Format(dtEndDate, "yyyyMMdd") & "'"
            ' Only the first result table is returned. If the procedure yields no table, Tables(0)
            ' throws and the Catch turns that into Nothing.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            ' The error is logged and not rethrown, so callers see no exception and must test the
            ' result for Nothing before reading rows.
            FnLogDlError(ex, strSql, "clsDataLayer.fnGetReminderForLoggedInUser")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetReminderUserDetails() As DataSet
        Dim Ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            ' intRmId must be set before the call, since it is the only argument sent.
            strSql = "Execute Usp_GetReminderUserDetails " & intRmId
            Ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Dim dtConfirm As DataTable
            ' The table read here is not used further. Reading Tables(0) makes a result with no
            ' table throw, so the caller gets Nothing instead of an empty DataSet.
            dtConfirm = Ds.Tables(0)
            Return Ds
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnGetReminderUserDetails")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetAllSalesRegComboData() As DataSet
        Dim dsResults As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                ' From here on, the register methods attach the User database, unlike the two
                ' reminder methods above, which use Master.
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' This local strSql hides the class field of the same name. As a result, the Catch
            ' logs Nothing instead of the SQL text, and the field keeps whatever an earlier method
            ' left in it.
            Dim strSql As String = ""
            ' The company comes first and then the document ID, e.g. Execute
            ' Usp_GetDataSourceForSalesreg 3,12. The trailing empty string adds nothing.
            strSql = "Execute Usp_GetDataSourceForSalesreg " & intLoggedCompanyID & "," & intDocID & ""
            dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Return dsResults

        Catch ex As Exception

            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetAllSalesRegComboData")
            Return Nothing

        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetreportSourceForSalesReg() As DataSet
        Dim dsResults As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            ' strReportType is compared exactly, with case, against five names: Summary, Tax
            ' Summary, HSN Summary, A/c Summary and Detail. Any other value, including an empty
            ' string, falls to the item summary branch at the end.
            If strReportType = "Summary" Then
                ' The three GST form names route to the shared SALPUREXP procedures, which the
                ' purchase register also uses. Every other form type uses the sales-only
                ' procedures, and the names must match exactly, in upper case.
                If strFormType = "SALES REGISTER GST" Or strFormType = "CREDIT NOTE REGISTER GST" Or strFormType = "DEBIT NOTE REGISTER GST" Then
                    ' Arguments go in this order: document ID, start date, end date, company,
                    ' criteria. Dates use dd-MMM-yyyy under the invariant culture, e.g.
                    ' 01-Apr-2024, so English month abbreviations are sent whatever the machine's
                    ' culture. These methods read dtpSdate and dtpEDate, not dtStartDate and
                    ' dtEndDate.
                    strSql = "Execute USP_GETREPORTSOURCEFORSALPUREXPSummary " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                Else
                    strSql = "Execute USP_GETREPORTSOURCEFORSALESSummary " & _
                                  intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                  "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                End If


                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ElseIf strReportType = "Tax Summary" Then
                If strFormType = "SALES REGISTER GST" Or strFormType = "CREDIT NOTE REGISTER GST" Or strFormType = "DEBIT NOTE REGISTER GST" Then
                    strSql = "Execute USP_GETREPORTSOURCEFORSALPUREXP_TaxSummary " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                Else
                    strSql = "Execute USP_GETREPORTSOURCEFORSALESTaxSummary " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                End If

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ElseIf strReportType = "HSN Summary" Then
                ' The HSN procedure call is built only for the three GST form names; there is no
                ' separate non-GST procedure in this branch.
                If strFormType = "SALES REGISTER GST" Or strFormType = "CREDIT NOTE REGISTER GST" Or strFormType = "DEBIT NOTE REGISTER GST" Then
                    strSql = "Execute USP_GETREPORTSOURCEFORSALPUREXP_HSNSummary " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"

                End If

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ElseIf strReportType = "A/c Summary" Then


                ' A/c Summary calls the same procedure whatever the form type, with the same
                ' argument order as the summary branches.
                strSql = "Execute USP_GETREPORTSOURCEFORSALESAcsummary " & _
                                  intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                  "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ElseIf strReportType = "Detail" Then
                ' The Detail procedure takes the dates first and the document ID last, so the ID
                ' is appended after the criteria. For example: Execute
                ' USP_GETREPORTSOURCEFORSALESDetail '01-Apr-2024','31-Mar-2025',3,'x',12.
                strSql = "Execute USP_GETREPORTSOURCEFORSALESDetail '" & _
                                 dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                 "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                strSql = strSql & "," & intDocID & ""

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Else
                ' This text has no EXECUTE keyword, so the procedure name must stay the first
                ' thing in the batch. Unlike the other branches, dates go as yyyyMMdd, e.g.
                ' 20240401, and the document ID is appended last, as in Detail.
                strSql = "USP_GETREPORTSOURCEFORSALESItemSummary '" & _
                               Format(dtpSdate, "yyyyMMdd") & "'," & _
                               "'" & Format(dtpEDate, "yyyyMMdd") & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                strSql = strSql & "," & intDocID & ""

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            End If
            ' dsResults starts as an empty DataSet, but each of the six branches replaces it with
            ' the procedure's result.
            Return dsResults

        Catch ex As Exception

            ' As in every register method from here on, the log call receives Nothing for the SQL
            ' text, and the caller receives Nothing rather than an exception.
            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetreportSourceForSalesReg")
            Return Nothing

        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetreportSourceForSalesReg_ex() As DataSet
        Dim dsResults As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            ' There is no GST form split in this method. Summary calls the _ex summary procedure,
            ' while Tax Summary, A/c Summary, Detail and Item Summary reuse the non-GST procedures
            ' of fnGetreportSourceForSalesReg with the same argument orders.
            If strReportType = "Summary" Then
                strSql = "Execute USP_GETREPORTSOURCEFORSALESSummary_ex " & _
                                 intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                 "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "Tax Summary" Then
                strSql = "Execute USP_GETREPORTSOURCEFORSALESTaxSummary " & _
                                 intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                 "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "A/c Summary" Then
                strSql = "Execute USP_GETREPORTSOURCEFORSALESAcsummary " & _
                                 intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                 "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "Detail" Then
                strSql = "Execute USP_GETREPORTSOURCEFORSALESDetail '" & _
                               dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                               "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                strSql = strSql & "," & intDocID & ""
                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "Item Summary" Then
                strSql = "USP_GETREPORTSOURCEFORSALESItemSummary '" & _
                              Format(dtpSdate, "yyyyMMdd") & "'," & _
                              "'" & Format(dtpEDate, "yyyyMMdd") & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                strSql = strSql & "," & intDocID & ""
                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Else
                ' The excise summary takes the same argument order as the summary branches:
                ' document ID, two dates, company, criteria.
                strSql = "Execute USP_GETREPORTSOURCEFORSALESExciseSummary  " & _
                                 intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                 "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            End If

            Return dsResults

        Catch ex As Exception

            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetreportSourceForSalesReg_ex")
            Return Nothing

        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetreportSourceForSalesReg_ServiceTax() As DataSet
        Dim dsResults As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            ' Only Summary and A/c Summary are matched by name. Every other report type, Tax
            ' Summary included, takes the tax summary path in the Else.
            If strReportType = "Summary" Then
                If strFormType = "SALES REGISTER GST" Or strFormType = "CREDIT NOTE REGISTER GST" Or strFormType = "DEBIT NOTE REGISTER GST" Then
                    ' GST form names use the bill register GST procedures here, not the SALPUREXP
                    ' ones the plain sales register uses. Other form types use the service tax
                    ' procedures.
                    strSql = "Execute USP_GETREPORTSOURCEFORBillRegGST_Summary " & _
                                     intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                     "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                Else
                    strSql = "Execute USP_GETREPORTSOURCEFORSALESSummary_ServiceTax " & _
                                 intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                 "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                End If

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ElseIf strReportType = "A/c Summary" Then
                strSql = "Execute USP_GETREPORTSOURCEFORSALESAcsummary " & _
                                  intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                  "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Else
                ' The same three GST form names choose between the GST tax summary and the service
                ' tax summary, both called with document ID, dates, company and criteria.
                If strFormType = "SALES REGISTER GST" Or strFormType = "CREDIT NOTE REGISTER GST" Or strFormType = "DEBIT NOTE REGISTER GST" Then
                    strSql = "Execute USP_GETREPORTSOURCEFORBillRegGST_TaxSummary " & _
                                      intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                      "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                Else
                    strSql = "Execute USP_GETREPORTSOURCEFORSALESServiceTaxSummary  " & _
                                     intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                     "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                End If

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            End If

            Return dsResults

        Catch ex As Exception

            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetreportSourceForSalesReg_ServiceTax")
            Return Nothing

        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetreportSourceForPurchaseReg() As DataSet
        Dim dsResults As New DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String = ""

            If strReportType = "Summary" Then
                ' Only the single name PURCHASE REGISTER GST selects the GST procedures shared
                ' with the sales register. The credit and debit note names are not checked in this
                ' method.
                If strFormType = "PURCHASE REGISTER GST" Then
                    strSql = "Execute USP_GETREPORTSOURCEFORSALPUREXPSummary " & _
                                     intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                     "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                Else
                    strSql = "Execute USP_GetReportSourceForPurchaseSummary  " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                End If

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            ElseIf strReportType = "Tax Summary" Or strReportType = "GST Tax Summary" Then

                If strFormType = "PURCHASE REGISTER GST" Then
                    strSql = "Execute USP_GETREPORTSOURCEFORSALPUREXP_TaxSummary " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                Else
                    strSql = "Execute USP_GETREPORTSOURCEFORpURCHASETaxSummary  " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                End If

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "A/c Summary" Then


                ' This procedure name matches the sales register's A/c Summary procedure except
                ' for letter case. Under a case-insensitive database collation, both registers
                ' therefore call the same procedure.
                strSql = "Execute USP_GetReportSourceForSalesAcSummary   " & _
                                  intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                  "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "Detail" Then
                strSql = "Execute USP_GETREPORTSOURCEFORPurchaseDetail '" & _
                             dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                             "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"

                strSql = strSql & "," & intDocID & ""

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "Excise Detail" Then

                ' Excise Detail sends only the two dates as yyyyMMdd, e.g. 20240401, plus the
                ' company and the criteria. No document ID is passed, so intDocID does not affect
                ' this report.
                strSql = "Execute USP_GETREPORTSOURCEFORPurchaseExciseDtl '" & _
                           Format(dtpSdate, "yyyyMMdd") & "'," & _
                           "'" & Format(dtpEDate, "yyyyMMdd") & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"


                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ElseIf strReportType = "HSN Summary" Then
                ' Unlike the sales register, HSN Summary here builds the call for every form type,
                ' with no GST name check.
                strSql = "Execute USP_GETREPORTSOURCEFORSALPUREXP_HSNSummary " & _
                                   intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & _
                                   "'" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"

                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Else
                ' With no EXECUTE keyword, the procedure name must stay first in the batch. Any
                ' report type not matched above, including an empty one, ends here, with the
                ' document ID appended after the criteria.
                strSql = "USP_GETREPORTSOURCEFORPurchaseItemSummary '" & _
                               Format(dtpSdate, "yyyyMMdd") & "'," & _
                               "'" & Format(dtpEDate, "yyyyMMdd") & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                strSql = strSql & "," & intDocID & ""
                dsResults = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            End If

            ' Each of the seven branches assigns dsResults before this return, so the initial
            ' empty DataSet is replaced in every case that does not throw.
            Return dsResults

        Catch ex As Exception

            FnLogDlError(ex, Nothing, "clsDataLayer.fnGetreportSourceForPurchaseReg")
            Return Nothing

        Finally
            conn.Close()
        End Try
    End Function

End Class
