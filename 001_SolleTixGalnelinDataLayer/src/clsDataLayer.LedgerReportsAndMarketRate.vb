' Builds and runs SQL Server stored-procedure calls that return report data for ledger views and
' for market rates on a given date. None of the methods take arguments: each reads its inputs from
' clsDataLayer class fields, so callers must set the company, the date range, the criteria, the
' memo, the account list and the option flags before calling. Every method follows one path:
' attach and open the connection if it is closed, build an EXEC text by concatenation, run it
' through SqlHelper.ExecuteDataset, and close the connection in Finally. On any exception the
' methods return Nothing, and only the first two log the error.
Imports System.Data.SqlClient
Imports libDAAB
Imports System.Math
Imports SolleTix.MCX.DataLayer
Imports SolleTix.Galnelin.WObjects

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Chooses one of six procedures from strACName, blnTreegrid, blnShowNetAmtForGrpEntry and
    ''' blnentrywiseNetAmt. For example, an empty strACName with blnTreegrid False,
    ''' blnShowNetAmtForGrpEntry True and blnentrywiseNetAmt False runs
    ''' USP_GetReportSourceForSummaryLEDGER_NetAmt. The five multi-ledger branches send the same
    ''' nine arguments in the same order and differ only in the procedure name.
    ''' </summary>
    Public Function fnGetReportSourceForLedger_CrystalReport() As DataSet
        ' The text is declared outside Try so that the Catch block can log whatever has been
        ' built; it is still empty if the failure happens while connecting.
        Dim strQryForLoad As String = ""

        Try
            ' Only a closed connection is attached and opened, but Finally closes it in every
            ' case, including when it was already open on entry.
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' An empty account name selects the multi-ledger procedures; any other value selects
            ' the single-ledger procedure and is passed to it as the last argument.
            If strACName = "" Then
                If blnTreegrid Then
                    ' Without group net amounts, the plain tree-grid procedure is used.
                    If Not blnShowNetAmtForGrpEntry Then
                        strQryForLoad = "USP_GetReportSourceForLEDGERFromTreeGridview " & intLoggedCompanyID & ","
                        ' Invariant culture keeps the month abbreviation in English whatever the
                        ' machine culture is, so the procedure always gets the day, a three-letter
                        ' English month and a four-digit year inside quotes.
                        strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                        ' Each single quote is doubled so that the value stays inside its SQL
                        ' literal; for example, a'b is sent as 'a''b'.
                        strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
                        ' Boolean options are sent as bare 1 or 0 literals, built with IIf and
                        ' concatenated as text.
                        strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
                        strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
                        ' Inside the tree-grid branch blnTreegrid is already True, so the last
                        ' argument here is always 1.
                        strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""
                    Else
                        ' When entrywise net amounts are requested, the _Club variant of the
                        ' procedure is used; otherwise the plain net-amount procedure is used.
                        If blnentrywiseNetAmt Then
                            strQryForLoad = "USP_GetReportSourceForLEDGERFromTreeGridview_NETAMT_Club " & intLoggedCompanyID & ","
                            strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
                            strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
                            strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""
                        Else
                            strQryForLoad = "USP_GetReportSourceForLEDGERFromTreeGridview_NETAMT " & intLoggedCompanyID & ","
                            strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
                            strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
                            strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""
                        End If
                    End If
                Else
                    If Not blnShowNetAmtForGrpEntry Then
                        ' This is the only call here that has the EXEC prefix. The others work
                        ' without it because SQL Server runs a procedure name without EXEC when it
                        ' is the first statement of the batch.
                        strQryForLoad = "EXEC USP_GetReportSourceForLEDGER_CrystalReport " & intLoggedCompanyID & ","
                        strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                        strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
                        strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
                        strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
                        ' Outside the tree-grid branch blnTreegrid is False, so 0 is always sent
                        ' as the last argument.
                        strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""
                    Else
                        If blnentrywiseNetAmt Then
                            strQryForLoad = "USP_GetReportSourceForSummaryLEDGER_NetAmt_Club " & intLoggedCompanyID & ","
                            strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
                            strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
                            strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""
                        Else
                            strQryForLoad = "USP_GetReportSourceForSummaryLEDGER_NetAmt " & intLoggedCompanyID & ","
                            strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
                            strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
                            strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
                            strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""
                        End If
                    End If
                End If
            Else
                ' The single-ledger call takes seven arguments: the account name replaces the
                ' final-account flag, the account list and the tree-grid flag.
                strQryForLoad = "USP_GetReportSourceForSINGLELEDGER " & intLoggedCompanyID & ","
                strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
                strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
                strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & ",'" & Replace(strACName, "'", "''") & "'"
            End If
            ' The Return value is computed before Finally runs, so the dataset is complete when
            ' the connection is closed.
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryForLoad))
        Catch ex As Exception
            ' Any failure, including a failure to connect, is logged and returns Nothing, so
            ' callers must check for Nothing.
            FnLogDlError(ex, strQryForLoad, "clsDataLayer.fnGetReportSourceForLedger_CrystalReport")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Always runs the non-tree-grid CrystalReport procedure without branching. It appends
    ''' blnWithint as a tenth argument, 1 or 0, after the tree-grid flag.
    ''' </summary>
    Public Function fnGetReportSourceForLedger_CrystalReportNew() As DataSet
        Dim strQryForLoad As String = ""

        Try
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strQryForLoad = "EXEC USP_GetReportSourceForLEDGER_CrystalReport " & intLoggedCompanyID & ","
            strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
            strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
            strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
            ' The & "" adds nothing; the last two arguments are the tree-grid flag and then the
            ' blnWithint flag.
            strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & "" & "," & IIf(blnWithint = False, 0, 1)

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryForLoad))
        Catch ex As Exception
            FnLogDlError(ex, strQryForLoad, "clsDataLayer.fnGetReportSourceForLedger_CrystalReportNew")
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The first argument is the start date rather than a company id, so the procedure receives
    ''' eight arguments. Errors return Nothing without being logged.
    ''' </summary>
    Public Function fnGetReportSourceForMultiCoLedger() As DataSet
        Dim strQryForLoad As String = ""
        Try
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' No EXEC prefix is needed, because the procedure name is the first statement of the
            ' batch.
            strQryForLoad = "USP_GetReportSourceFormultiCoLEDGER "
            strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
            strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
            strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)
            strQryForLoad = strQryForLoad & ",'" & Replace(strAccounts, "'", "''") & "'," & IIf(blnTreegrid = False, 0, 1) & ""

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryForLoad))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends seven arguments that end with the final-account flag. No account list and no tree-grid
    ''' flag are sent.
    ''' </summary>
    Public Function fnGetReportSourceForLedgerForNav() As DataSet
        Dim strQryForLoad As String = ""

        Try
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strQryForLoad = "USP_GetReportSourceForLedgerforNav " & intLoggedCompanyID & ","
            strQryForLoad = strQryForLoad & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strQryForLoad = strQryForLoad & "'" & Replace(strCriteria, "'", "''") & "',"
            strQryForLoad = strQryForLoad & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
            strQryForLoad = strQryForLoad & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQryForLoad))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the text in the class field strQry rather than in a local variable, so the last query
    ''' text remains in that field after the call.
    ''' </summary>
    Public Function fnGetReportSourceForLedgerGroupByLedgerHead() As DataSet
        Try
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Sends the same seven arguments, in the same order, as
            ' fnGetReportSourceForLedgerForNav.
            strQry = "USP_GetReportSourceForLEDGERGroupByLedgerHead " & intLoggedCompanyID & ","
            strQry = strQry & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strQry = strQry & "'" & Replace(strCriteria, "'", "''") & "',"
            strQry = strQry & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
            strQry = strQry & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetReportSourceForLedgerStatementGroupByLedgerHead() As DataSet
        ' The flag is saved before Try so that Finally can restore it even when attaching or
        ' opening the connection fails.
        Dim blnPrevIndiSumm As Boolean = blnIsIndiSumm
        Try
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' This sets the shared field for this query only; the Finally block restores the
            ' previous value.
            blnIsIndiSumm = True
            strQry = "USP_GetReportSourceForLEDGERStatementGroupByLedgerHead " & intLoggedCompanyID & ","
            strQry = strQry & "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strQry = strQry & "'" & Replace(strCriteria, "'", "''") & "',"
            strQry = strQry & "'" & Replace(strMemo, "'", "''") & "'," & IIf(blnIgnoreOpBal, 1, 0)
            ' Because the flag was forced to True above, this argument is always 1, whatever the
            ' caller set.
            strQry = strQry & "," & IIf(blnIsIndiSumm = False, 0, 1) & "," & IIf(blnIsFinalACWise = False, 0, 1)

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry))
        Catch ex As Exception
            ' Unlike the first two methods, this one does not log the error before returning
            ' Nothing.
            Return Nothing
        Finally
            blnIsIndiSumm = blnPrevIndiSumm
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads and writes the blnShowourscript field directly; no method in this file reads that
    ''' field.
    ''' </summary>
    Public Property ShowOurScript() As Boolean
        Get
            Return blnShowourscript
        End Get
        Set(ByVal value As Boolean)
            blnShowourscript = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps dtpratedate, the date that fnGetMarketRate sends, so set it before calling that
    ''' method.
    ''' </summary>
    Public Property MarketRateDate() As DateTime
        Get
            Return (dtpratedate)
        End Get
        Set(value As DateTime)
            dtpratedate = value
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever table a caller assigns; fnGetMarketRate returns its own DataSet and does not
    ''' fill this table.
    ''' </summary>
    Public Property MarketRateDtl() As DataTable
        Get
            Return (dtMarketRateDetails)
        End Get
        Set(value As DataTable)
            dtMarketRateDetails = value
        End Set
    End Property
    ''' <summary>
    ''' Sends only the rate date; it does not send the company or any other field, unlike the ledger
    ''' methods.
    ''' </summary>
    Public Function fnGetMarketRate() As DataSet
        Dim Qry As String
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' The date goes out as eight digits, year then month then day, without quotes, so the
            ' procedure receives it as a numeric literal and not as a string.
            Qry = "Execute Usp_GetMarkratefromMarkRate_Dtl " & Format(dtpratedate, "yyyyMMdd") & " "

            ' ds replaces the empty DataSet created above; the empty DataSet and the DataTable are
            ' never filled.
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, Qry)
            Return ds
        Catch ex As Exception
            ' Any error, including a failure to connect, returns Nothing without logging, so
            ' callers must check for Nothing.
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

End Class
