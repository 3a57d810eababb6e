Imports libDAAB.SqlHelper
Imports System.Data.SqlClient
Imports SolleTix.Galnelin
Imports SolleTix.Galnelin.DataLayer.clsDataLayer
Imports System
Partial Public Class clsDataLayer
    ''' <summary>
    ''' Saves each row of dtTDSEntry whose TDS is above zero, giving each row its own transaction.
    ''' Every such row goes through Usp_SaveTDSEntry. When blnGJV is True, it also gets a day book
    ''' header through Usp_CallSaveDayBookHdr and a replaced payment detail line. Rows are committed
    ''' one at a time, so a failure part way through keeps the rows already committed and rolls back
    ''' only the current one.
    ''' </summary>
    Public Function fnSaveTDSEntry() As Boolean
        Dim tn As SqlTransaction
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim intTransactionMode As Integer
            Dim stWarrant, stLF, stPayReceiptScript As String
            Dim intSlNo As Integer
            ' Rows with TDS of zero or less get no transaction and no procedure call. They are
            ' skipped without error.
            For i As Integer = 0 To dtTDSEntry.Rows.Count - 1
                Dim drows As DataRow
                drows = dtTDSEntry.Rows(i)
                If drows("TDS") > 0 Then

                    ' The transaction is begun per row, not once for the loop, so it commits at
                    ' the end of each row's work. The Catch can then roll back only the row in
                    ' progress.
                    tn = conn.BeginTransaction("TDSEntry")
                    ' The mode goes unquoted as the last argument of Usp_SaveTDSEntry: 0 when
                    ' blnGJV is True, otherwise 1.
                    If blnGJV = True Then
                        intTransactionMode = 0
                    Else
                        intTransactionMode = 1
                    End If
                    If IsDBNull(drows("Warrant No")) Then
                        stWarrant = ""
                    Else
                        stWarrant = drows("Warrant No")
                    End If
                    If IsDBNull(drows("LF")) Then
                        stLF = ""
                    Else
                        stLF = drows("LF")
                    End If
                    ' A null or empty Script becomes the marker text "NULL". A Script that is
                    ' literally the text NULL is treated the same way. The marker turns into
                    ' DBNull for @Script below and later picks the narration form without "from".
                    If IsDBNull(drows("Script")) Then
                        stPayReceiptScript = "NULL"
                    ElseIf drows("Script") = "" Then
                        stPayReceiptScript = "NULL"
                    Else
                        stPayReceiptScript = drows("Script")
                    End If
                    Dim objPayReceiptScript As Object
                    If stPayReceiptScript = "NULL" Then
                        objPayReceiptScript = DBNull.Value
                    Else
                        objPayReceiptScript = stPayReceiptScript
                    End If
                    ' Company ID, group company ID and mode are inlined as numbers. Every row
                    ' value goes as a parameter, so those values need no quote doubling.
                    strSql = "Execute Usp_SaveTDSEntry @EntryNo,@CreditAc,@TDS,@Gross,@LedAcc," & intCompanyId & ", " & intGrpCoId & ",@WarrantNo,@LF,@Script,@SlNo, " & intTransactionMode & " "
                    libDAAB.SqlHelper.ExecuteNonQuery(tn, CommandType.Text, strSql, _
                        fnTextParam("@EntryNo", CStr(drows("Entry No"))), _
                        fnTextParam("@CreditAc", Convert.ToString(drows("Credit A/c"))), _
                        New SqlParameter("@TDS", drows("TDS")), _
                        New SqlParameter("@Gross", drows("Gross")), _
                        fnTextParam("@LedAcc", strLedAcc), _
                        fnTextParam("@WarrantNo", stWarrant), _
                        fnTextParam("@LF", stLF), _
                        New SqlParameter("@Script", objPayReceiptScript), _
                        New SqlParameter("@SlNo", drows("No.")))
                    Dim strinfld As String
                    ' "D" is sent quoted as the second argument of Usp_SavePaymentDtl.
                    strinfld = "D"
                    If blnGJV = True Then

                        Dim dtpayrct As DataTable
                        Dim intTdsDud As Double
                        intTdsDud = drows("TDS")
                        ' Entry No is the @TransNo for the day book header unless strGrTransNo is
                        ' non-empty, in which case that value replaces it.
                        strTransNo = drows("Entry No")


                        ' Gets the bank, place, cheque number, narration and memo and
                        ' account-payee flags inside the row's transaction, so it can see the
                        ' entry just saved.
                        strSql = "Execute UsP_GetdataforGenerateJV " & intCompanyId & ",@EntryNo"
                        dtpayrct = libDAAB.SqlHelper.ExecuteDataset(tn, CommandType.Text, strSql, fnTextParam("@EntryNo", CStr(drows("Entry No")))).Tables(0)

                        ' These are reset before reading, so a row with no JV data does not keep
                        ' the previous row's bank, place, cheque or flags.
                        strbankname = ""
                        strPlace = ""
                        strChequeNo = ""
                        blnMemo = False
                        blnACPayeeOnly = False
                        If Not dtpayrct Is Nothing Then
                            ' Only the first returned row is used, and any further rows are
                            ' ignored. memo and acpayonly set their flags only when they equal 1.
                            If dtpayrct.Rows.Count >= 1 Then
                                If IsDBNull(dtpayrct.Rows(0)("bank")) = False Then
                                    strbankname = dtpayrct.Rows(0)("bank")
                                End If
                                If IsDBNull(dtpayrct.Rows(0)("place")) = False Then
                                    strPlace = dtpayrct.Rows(0)("place")
                                End If

                                If IsDBNull(dtpayrct.Rows(0)("chno")) = False Then
                                    strChequeNo = dtpayrct.Rows(0)("chno")
                                End If


                                If IsDBNull(dtpayrct.Rows(0)("chno")) = False Then
                                    strChequeNo = dtpayrct.Rows(0)("chno")
                                End If

                                If IsDBNull(dtpayrct.Rows(0)("narr")) = False Then
                                    strNarration = dtpayrct.Rows(0)("narr")
                                End If

                                If dtpayrct.Rows(0)("memo") = 1 Then
                                    blnMemo = True
                                Else
                                    blnMemo = False
                                End If

                                If dtpayrct.Rows(0)("acpayonly") = 1 Then
                                    blnACPayeeOnly = True
                                Else
                                    blnACPayeeOnly = False
                                End If


                            End If
                        End If


                        ' Example: Led ABC, No. 5, Net Amt 900, strLedAcc TDS, TDS 100, Gross 1000
                        ' gives "Recd ABC on 5 Net: 900 TDS:100 Gross:1000". With Script X it
                        ' gives "Recd ABC from X on 5 Net: 900 TDS:100 Gross:1000".
                        intSlNo = Convert.ToInt32(dtTDSEntry.Rows(i).Item("No."))
                        If stPayReceiptScript = "NULL" Then
                            strNarration = "Recd " & Convert.ToString(drows("Led")) & " on " & Convert.ToString(intSlNo) & " Net: " & Convert.ToString(dtTDSEntry.Rows(i).Item("Net Amt")) & " " & strLedAcc & ":" & Convert.ToString(drows("TDS")) & " Gross:" & Convert.ToString(drows("Gross"))
                        Else
                            strNarration = "Recd " & Convert.ToString(drows("Led")) & " from " & stPayReceiptScript & " on " & Convert.ToString(intSlNo) & " Net: " & Convert.ToString(dtTDSEntry.Rows(i).Item("Net Amt")) & " " & strLedAcc & ":" & Convert.ToString(drows("TDS")) & " Gross:" & Convert.ToString(drows("Gross"))
                        End If
                        blnIsSystemEntry = True



                        intDocID = 7
                        blnIsSystemEntry = True
                        ' The TDS amount is inlined through fnSqlNumber, and each remaining text
                        ' value is bound as a parameter. The cheque dates are appended next as
                        ' literals.
                        strSql = "Execute Usp_CallSaveDayBookHdr @TransNoJv, " & intDocID & ", " _
                                 & "@EntryDate, " & fnSqlNumber(intTdsDud) & ", @BankName, @Place" _
                                 & ", @ChequeNo, "

                        ' An empty cheque date is sent as NULL. Any other value is parsed and sent
                        ' quoted in invariant dd-MMM-yyyy form, so 5 July 2023 becomes
                        ' '05-Jul-2023'.
                        If dtChqDate = "" Then
                            strSql = strSql & "NULL" & ","
                        Else
                            strSql = strSql & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                        End If

                        If dtChqClDate = "" Then
                            strSql = strSql & "NULL" & ","
                        Else
                            strSql = strSql & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                        End If
                        If Not strGrTransNo = "" Then
                            strTransNo = strGrTransNo
                        End If
                        ' Memo, lock status, system entry and account-payee flags each go unquoted
                        ' as 0 or 1.
                        strSql = strSql & "@Narration, @LedAcc, " & IIf(blnMemo = False, 0, 1) & ", @AuditRemark, @Led, " & intCompanyId & ", " & intGrpCoId & ", " & IIf(blnLock_Status = False, 0, 1) & ", " & IIf(blnIsSystemEntry = False, 0, 1) & ", @UserID,@TransNo," & IIf(blnACPayeeOnly = False, 0, 1) & ",@SupportDoc "
                        strSql = strSql & ",@ServiceParty"
                        Dim ds1 As DataSet
                        ds1 = libDAAB.SqlHelper.ExecuteDataset(tn, System.Data.CommandType.Text, strSql, _
                            fnTextParam("@TransNoJv", strTransNoJv), _
                            fnTextParam("@EntryDate", Format(drows("Date"), "yyyyMMdd")), _
                            fnTextParam("@BankName", strbankname), _
                            fnTextParam("@Place", strPlace), _
                            fnTextParam("@ChequeNo", strChequeNo), _
                            fnTextParam("@Narration", strNarration), _
                            fnTextParam("@LedAcc", strLedAcc), _
                            fnTextParam("@AuditRemark", strAuditRemark), _
                            fnTextParam("@Led", CStr(drows("Led"))), _
                            fnTextParam("@UserID", strUserID), _
                            fnTextParam("@TransNo", strTransNo), _
                            fnTextParam("@SupportDoc", strSupportDoc), _
                            fnTextParam("@ServiceParty", strServiceParty))
                        ' The procedure must return at least one row with ErrMsg, Result and
                        ' Number. A missing row throws, and the Catch then rolls back this row's
                        ' transaction.
                        StrMsg = ds1.Tables(0).Rows(0)("ErrMsg").ToString
                        intTrhID = ds1.Tables(0).Rows(0)("Result")
                        ' A null Number leaves strTransNoJv empty, which skips the payment detail
                        ' step below.
                        strTransNoJv = IIf(IsDBNull(ds1.Tables(0).Rows(0)("Number")) = True, "", ds1.Tables(0).Rows(0)("Number"))


                        ' When a JV number comes back, its existing payment details are deleted
                        ' before one detail line is written. Saving again therefore replaces the
                        ' line rather than adding a second one.
                        If strTransNoJv <> "" Then
                            strSql = "USP_DeletePaymentEntryDtl " & " @TransNoJv," & intCompanyId & ""
                            libDAAB.SqlHelper.ExecuteNonQuery(tn, CommandType.Text, strSql, fnTextParam("@TransNoJv", strTransNoJv))
                            strSql = "Usp_SavePaymentDtl " & " @TransNoJv, '" & strinfld & "', "

                            ' The argument after @Narration is always an empty quoted string. The
                            ' fixed zeros, empty strings and Null that follow fill the remaining
                            ' positional arguments.
                            strSql = strSql & "@TDS,@LedAcc,@Led,@Narration,'" & Replace("", "'", "''") & "'," & intCompanyId & "," & intGrpCoId & ""

                            strSql = strSql & ", 0,0,0,0,'','', "
                            strSql = strSql & "Null"
                            strSql = strSql & ",'',0,0,0,0,0,'' "
                            libDAAB.SqlHelper.ExecuteNonQuery(tn, CommandType.Text, strSql, _
                                fnTextParam("@TransNoJv", strTransNoJv), _
                                New SqlParameter("@TDS", drows("TDS")), _
                                fnTextParam("@LedAcc", strLedAcc), _
                                fnTextParam("@Led", CStr(drows("Led"))), _
                                fnTextParam("@Narration", strNarration))
                        End If

                    End If

                    tn.Commit()
                    ' Clearing tn after the commit keeps the Catch from calling Rollback on a
                    ' transaction that has already committed.
                    tn = Nothing
                    ' Cleared so the next row's header call starts with an empty @TransNoJv rather
                    ' than the previous row's number.
                    strTransNoJv = ""
                End If
                drows = Nothing
            Next
            ' Reached only after every qualifying row has committed, including when no row has TDS
            ' above zero.
            fnSaveTDSEntry = True
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSaveTDSEntry")
            fnSaveTDSEntry = False
            ' Only the current row's uncommitted transaction is rolled back. Rows committed
            ' earlier in the loop stay saved.
            If tn IsNot Nothing Then tn.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' A Nothing value becomes an empty string, so the parameter always carries a string value.
    ''' </summary>
    Private Shared Function fnTextParam(ByVal strName As String, ByVal strValue As String) As SqlParameter
        Return New SqlParameter(strName, If(strValue, String.Empty))
    End Function
    '''/// <summary>
    '''This Function is used to get Account
    '''</summary>

    Public Function fnGetAccountForPayentry() As DataTable
        Dim strSq As String = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim ds As DataSet
            ' Only the logged company ID is passed, inlined as a number. The first result table is
            ' returned, or Nothing after the error is logged.
            strSq = "Usp_GetAccountNameForImportPayEntry " & intLoggedCompanyID & ""
            ds = libDAAB.SqlHelper.ExecuteDataset(conn, System.Data.CommandType.Text, strSq)
            fnGetAccountForPayentry = ds.Tables(0)
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSq, "clsDataLayer.fnGetAccountForPayentry")
            fnGetAccountForPayentry = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' dtplogindate is the third date argument of all four travel expense report queries below.
    ''' </summary>
    Public Property Logindate() As Date
        Get
            Return dtplogindate
        End Get
        Set(ByVal Val As Date)
            dtplogindate = Val
        End Set
    End Property
    Public Function fnClientandPlacelist() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Takes no arguments. An error is logged and gives Nothing instead of a DataSet.
            strSql = "Execute usp_GetClientandPlaceList "
            fnClientandPlacelist = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnClientandPlacelist")
            fnClientandPlacelist = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetReportSourceTrvExp() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The start, end and login dates go unquoted as yyyyMMdd, followed by the criteria
            ' quoted with single quotes doubled, so O'Neil is sent as 'O''Neil'. A result with no
            ' table throws and returns Nothing.
            strSql = "Execute Usp_GetReportsourceForTrvExp " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & "," & Format(dtplogindate, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnGetReportSourceTrvExp")
            fnGetReportSourceTrvExp = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same argument order as fnGetReportSourceTrvExp, but errors here return Nothing
    ''' without being logged.
    ''' </summary>
    Public Function fnGetReportSourceTrvExpforCredit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetReportsourceForTrvExpForCredit " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & "," & Format(dtplogindate, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetReportSourceTrvExpforCredit = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same arguments as the current-year report. Errors return Nothing without being
    ''' logged.
    ''' </summary>
    Public Function fnGetReportSourceTrvExpPrevYr() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetReportsourceForTrvExpPrevYr " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & "," & Format(dtplogindate, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetReportSourceTrvExpPrevYr = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same arguments as the other travel expense reports. Errors return Nothing without
    ''' being logged.
    ''' </summary>
    Public Function fnGetReportSourceTrvExpPrevYrforCredit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetReportsourceForTrvExpPrevYrForCredit " & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & "," & Format(dtplogindate, "yyyyMMdd") & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnGetReportSourceTrvExpPrevYrforCredit = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetDataSourceForAcwithGroupandCostCenter() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The admin value and the user ID are both quoted with single quotes doubled. The
            ' whole DataSet is returned, or Nothing after the error is logged.
            strSql = "Execute Usp_GetAccountsAndGroupsandCostCenter '" & Replace(stradmin, "'", "''") & "','" & Replace(strUserID, "'", "''") & "'  "

            fnGetDataSourceForAcwithGroupandCostCenter = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnGetDataSourceForAcwithGroupandCostCenter")
            fnGetDataSourceForAcwithGroupandCostCenter = Nothing
        Finally
            conn.Close()
        End Try
    End Function
End Class
