Imports SolleTix.Galnelin.DataLayer.clsDataLayer
Imports System.Data.Sql
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports libDAAB
Imports libMessages

Partial Public Class clsDataLayer

#Region "Report user defined"

#Region "For Ledger Report"

    ''' <summary>
    ''' Runs one of six ledger procedures, chosen by strACName, blnTreegrid,
    ''' blnShowNetAmtForGrpEntry and blnentrywiseNetAmt. On an exception the error is logged and the
    ''' function ends without a Return, so the caller gets Nothing.
    ''' </summary>
    Public Function fnGetReportSourceForLedger() As DataSet
        Dim ds As DataSet
        Dim strSQL As String = ""
        Try
            ' State 0 is ConnectionState.Closed.
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' An empty account name produces a multi-account ledger. A named account goes to the
            ' single-ledger procedure at the end.
            If strACName = "" Then

                If blnTreegrid Then

                    ' The plain tree-grid procedure is used unless group entries should show net
                    ' amounts. In that case blnentrywiseNetAmt picks the _Club variant.
                    If blnShowNetAmtForGrpEntry = False Then

                        strSQL = "USP_GetReportSourceForLEDGERFromTreeGridview " & intLoggedCompanyID & ","

                        ' Dates are formatted with the invariant culture, so the month
                        ' abbreviation stays English whatever the machine's culture.
                        strSQL &= "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"

                        strSQL &= "'" & Replace(strCriteria, "'", "''") & "',"

                        strSQL &= "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)

                        ' All five multi-account procedures take the same ten positional
                        ' arguments: company, dates, criteria, memo, then flags and the accounts
                        ' list. Booleans are sent as 1 or 0.
                        strSQL &= "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1) & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""

                    Else
                        If blnentrywiseNetAmt Then

                            strSQL = "USP_GetReportSourceForLEDGERFromTreeGridview_NETAMT_Club " & intLoggedCompanyID & ","

                            strSQL &= "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"

                            strSQL &= "'" & Replace(strCriteria, "'", "''") & "',"

                            strSQL &= "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)

                            strSQL &= "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1) & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""

                        Else


                            strSQL = "USP_GetReportSourceForLEDGERFromTreeGridview_NETAMT " & intLoggedCompanyID & ","

                            strSQL &= "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"

                            strSQL &= "'" & Replace(strCriteria, "'", "''") & "',"

                            strSQL &= "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)

                            strSQL &= "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1) & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""
                        End If


                    End If

                Else

                    ' In this non-tree branch the trailing tree flag always evaluates to 0, while
                    ' in the tree-grid branch it is always 1.
                    If blnShowNetAmtForGrpEntry = False Then


                        strSQL = "USP_GetReportSourceForLedger " & intLoggedCompanyID & ","

                        strSQL &= "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"

                        strSQL &= "'" & Replace(strCriteria, "'", "''") & "',"

                        strSQL &= "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)

                        strSQL &= "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1) & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""

                    Else

                        If blnentrywiseNetAmt Then
                            strSQL = "USP_GetReportSourceForSummaryLEDGER_NetAmt_Club " & intLoggedCompanyID & ","

                            strSQL &= "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"

                            strSQL &= "'" & Replace(strCriteria, "'", "''") & "',"

                            strSQL &= "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)

                            strSQL &= "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1) & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""

                        Else

                            strSQL = "USP_GetReportSourceForSummaryLEDGER_NetAmt " & intLoggedCompanyID & ","

                            strSQL &= "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"

                            strSQL &= "'" & Replace(strCriteria, "'", "''") & "',"

                            strSQL &= "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)

                            strSQL &= "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1) & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""

                        End If


                    End If

                End If


            Else

                ' The single-account procedure takes the account name instead of the final-account
                ' flag, accounts list and tree flag, which gives seven arguments in all.
                strSQL = "USP_GetReportSourceForSINGLELEDGER " & intLoggedCompanyID & ","

                strSQL &= "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"

                strSQL &= "'" & Replace(strCriteria, "'", "''") & "',"

                strSQL &= "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)

                strSQL &= "," & IIf(blnIsIndiSumm = False, 0, 1) & ",'" & Replace(strACName, "'", "''") & "'"

            End If

            ' The query runs on the bare connection without a transaction, since it only reads.
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return ds

        Catch ex As Exception
            FnLogDlError(ex, strSQL, "clsDataLayer.fnGetReportSourceForLedger")
            ds = Nothing
        Finally
            ' The connection is closed after both a successful read and a failure.
            conn.Close()
        End Try

    End Function


#End Region


#End Region

End Class
