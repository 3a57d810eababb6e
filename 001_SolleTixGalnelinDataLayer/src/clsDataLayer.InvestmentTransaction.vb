' Saves an investment entry inside one SQL transaction, reading its inputs from DataTables and
' fields of clsDataLayer that the caller fills beforehand. For each payment row it saves a daybook
' header, stores the transaction number that comes back, and replaces that number's detail line
' using the entry-details row at the same index. It then deletes previously saved numbers that
' were not saved again, writes one investment header keyed to the first row's number, and replaces
' the capital-gain rows. A blank error message from every step commits the transaction, while a
' message or an exception rolls it back, but only when this method began the transaction.
Imports libDAAB

Partial Public Class clsDataLayer

#Region "Save Functions"

    Public Function fnSaveInvestmentTransaction(ByVal trans As System.Data.SqlClient.SqlTransaction) As Boolean
        Dim tr As System.Data.SqlClient.SqlTransaction
        Dim myCommand As New System.Data.SqlClient.SqlCommand
        Dim strsql As String
        Dim retVal As Boolean
        Dim strAcPaidTo As String
        Dim i As Integer
        Dim dr As DataRow
        Try
            ' A closed connection is first attached to the user database and then opened, so each
            ' command below runs on conn.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' When the caller passes a transaction, all work joins it, and only the caller may
            ' commit or roll it back. The checks on trans Is Nothing further down follow the same
            ' rule.
            If trans Is Nothing Then
                tr = conn.BeginTransaction("Daybook Transaction")
            Else
                tr = trans
            End If


            For i = 0 To dtShh_PaymentDT.Rows.Count - 1

                dr = Shh_PaymentDT.Rows(i)

                ' Each DBNull column is replaced by a default: an empty string, 0, False, or Now()
                ' for the transaction date. An empty cheque date or clearing date later becomes
                ' SQL NULL.
                strTransNo = IIf(IsDBNull(dr("TransNo")), "", dr("TransNo"))
                intDocID = IIf(IsDBNull(dr("DocId")), 0, dr("DocId"))
                dtTransDate = IIf(IsDBNull(dr("TransDate")), Now(), dr("TransDate"))
                strbankname = IIf(IsDBNull(dr("BankName")), "", dr("BankName"))
                strChequeNo = IIf(IsDBNull(dr("ChequeNo")), "", dr("ChequeNo"))
                dtChqDate = IIf(IsDBNull(dr("ChequeDate")), "", dr("ChequeDate"))
                strPlace = IIf(IsDBNull(dr("PLACE")), "", dr("PLACE"))
                dtChqClDate = IIf(IsDBNull(dr("ChequeClearingDate")), "", dr("ChequeClearingDate"))
                strNarration = IIf(IsDBNull(dr("Narration")), "", dr("Narration"))
                strPaidTo = IIf(IsDBNull(dr("Paid_To")), "", dr("Paid_To"))
                blnMemo = IIf(IsDBNull(dr("blnMemo")), False, dr("blnMemo"))
                strAuditRemark = IIf(IsDBNull(dr("AuditRemark")), "", dr("AuditRemark"))
                strACName = IIf(IsDBNull(dr("Ac_Name")), "", dr("Ac_Name"))
                blnLock_Status = IIf(IsDBNull(dr("Lock_Status")), False, dr("Lock_Status"))
                dblAmount = IIf(IsDBNull(dr("Amount")), "", dr("Amount"))
                strGrTransNo = IIf(IsDBNull(dr("GrpTransID")), "", dr("GrpTransID"))
                strAcPaidTo = IIf(IsDBNull(dr("AC_Paid_To")), "", dr("AC_Paid_To"))
                ' Every entry written here is flagged as a system entry and is sent to the
                ' procedure as 1.
                blnIsSystemEntry = True

                ' Entries with DocId 3 first run the cheque-usage procedure in the same
                ' transaction. Its result is not read here.
                If intDocID = 3 Then
                    strsql = "Proc_UspIsChequeUsed  " & intLoggedCompanyID & ", '" & Replace(strACName, "'", "''") & "','" & Replace(strChequeNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'"
                    Call SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strsql)
                End If
                ' The amount goes as the @Amount parameter and not as literal text. The
                ' transaction date is written as yyyyMMdd. Text values have single quotes doubled
                ' so they stay inside their quoted literals.
                strsql = "Execute Usp_CallSaveDayBookHdr '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', @Amount, '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "

                If dtChqDate = "" Then
                    strsql = strsql & "NULL,"
                Else
                    ' Formatting with the invariant culture gives an English three-letter month
                    ' abbreviation on any machine locale.
                    strsql = strsql & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If

                If dtChqClDate = "" Then
                    strsql = strsql & "NULL,"
                Else
                    'For Investment, Posting Date should be NULL
                    If blnaddoninv Then
                        strsql = strsql & "NULL,"
                    Else
                        strsql = strsql & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                    End If

                End If

                ' Booleans are sent as 1 or 0. The account paid-to column is sent in this
                ' position, not Paid_To.
                strsql = strsql & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strAcPaidTo, "'", "''") & "', " & IIf(blnMemo, 1, 0) & _
                ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ", " & _
                intGrpCompanyId & ", " & IIf(blnLock_Status, 1, 0) & ", " & IIf(blnIsSystemEntry, 1, 0) & ", '" & Replace(strUserID, "'", "''") & _
                "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "' "
                strsql = strsql & ",'" & Replace(strServiceParty, "'", "''") & "'"

                ' The procedure's first row returns ErrMsg, the header id in Result, and the
                ' assigned number in Number. A non-blank ErrMsg jumps to MyExit and skips every
                ' later step, and that path rolls back a transaction this method owns.
                With SqlHelper.ExecuteDataset(tr, CommandType.Text, strsql, New System.Data.SqlClient.SqlParameter("@Amount", CObj(dblAmount))).Tables(0).Rows(0)
                    StrMsg = .Item("ErrMsg").ToString()
                    intTrhID = .Item("Result")
                    strTransNo = IIf(IsDBNull(.Item("Number")), "", .Item("Number"))
                    If StrMsg.Trim <> "" Then
                        GoTo MyExit
                    End If
                End With
                ' The assigned number is written back into the payment row because the investment
                ' header later reads the first row's TransNo.
                dr("TransNo") = strTransNo

                ' dtEdit_transNO holds the numbers of an entry being edited. Each number saved
                ' again is marked saved, and the numbers left unmarked are deleted after the loop.
                If Not dtEdit_transNO Is Nothing Then
                    Dim drtemp As DataRow
                    For Each drtemp In dtEdit_transNO.Rows
                        If drtemp.Item("TransNo") = strTransNo Then
                            drtemp.Item("saved") = True
                        End If
                    Next
                End If

                ' Only after the first row is saved are all rows given its number as GrpTransID.
                ' With three rows, row 0 returns number N, and rows 1 and 2 then read N at the
                ' GrpTransID column and pass it as their group id.
                If i = 0 Then
                    Dim j As Integer
                    'set same display transaction number to all entry
                    For j = 0 To dtShh_PaymentDT.Rows.Count - 1
                        dtShh_PaymentDT.Rows(j).Item("GrpTransID") = strTransNo
                    Next
                End If


                ' The detail line is replaced rather than added: existing details for the number
                ' are deleted, then one line is inserted from dtEntryDetails at the same index i.
                ' The two tables must therefore be in the same order.
                If strTransNo <> "" Then
                    strsql = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                    Call SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strsql)
                    Dim drCurrentRow As DataRow
                    drCurrentRow = dtEntryDetails.Rows(i)
                    ' Only the first character of Dr_Cr is passed, so "Debit" is sent as "D".
                    strsql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', " & _
                    "@DrCr, "
                    strsql = strsql & "@Amount,'" & Replace(drCurrentRow.Item("Account"), "'", "''") & _
                             "','" & Replace(drCurrentRow.Item("DB_LedgerName"), "'", "''") & "','" & Replace(drCurrentRow.Item("Narration"), "'", "''") & _
                             "','" & Replace(drCurrentRow.Item("CC_Name"), "'", "''") & "'," & _
                             intLoggedCompanyID & "," & intGrpCompanyId & ""
                    ' The remaining procedure arguments are always fixed zeros, empty strings and
                    ' one NULL.
                    strsql = strsql & ", 0,0,0,0,'','', "
                    strsql = strsql & "Null"
                    strsql = strsql & ",'',0,0,0,0,0,'' "
                    Call SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strsql, _
                        New System.Data.SqlClient.SqlParameter("@DrCr", CObj(Left(drCurrentRow.Item("Dr_Cr"), 1))), _
                        New System.Data.SqlClient.SqlParameter("@Amount", CObj(drCurrentRow.Item("Amount"))))
                End If
            Next

            ' Edited numbers that this save did not write again are deleted. A non-blank message
            ' throws, which sends control to Catch and rolls back an owned transaction.
            If Not dtEdit_transNO Is Nothing Then
                Dim dsDelete As DataSet
                Dim drTemp As DataRow
                For Each drTemp In dtEdit_transNO.Rows
                    If drTemp.Item("saved") = False Then
                        dsDelete = SqlHelper.ExecuteDataset(tr, CommandType.Text, "Usp_DeleteTrans '" & Replace(drTemp.Item("TransNo").ToString(), "'", "''") & "'," & intLoggedCompanyID)
                        StrMsg = dsDelete.Tables(0).Rows(0).Item("ErrMsg").ToString()

                        If StrMsg <> "" Then
                            Throw New Exception("unable to delete trans")
                        End If
                    End If
                Next
            End If
            '------------ To save data to daybookShhHdr Table
            strShh_TRHTransNo = CStr(Shh_PaymentDT.Rows(0).Item("TransNo"))

            ' The investment header is keyed to the number of the first payment row. Optional text
            ' fields are sent as NULL when they are empty.
            strsql = "Execute Usp_SaveDayBookShHdr " & IIf(blnShh_IsOp, 1, 0) & ", '" & Replace(strShh_TRHTransNo, "'", "''") & "',"

            If strShh_ScriptName = "" Then
                strsql = strsql & " NuLL "
            Else
                strsql = strsql & "'" & Replace(strShh_ScriptName, "'", "''") & "'"
            End If
            strsql = strsql & ","

            If strShh_OppScriptName = "" Then
                strsql = strsql & " NuLL "
            Else
                strsql = strsql & "'" & Replace(strShh_OppScriptName, "'", "''") & "'"
            End If

            ' Dates equal to nulldate become NULL, and -1 in quantity, refund quantity or refund
            ' amount also means NULL. The other numbers go through fnSqlNumber, and dates are
            ' written as yyyyMMdd.
            strsql = strsql + ", '" & Replace(strShh_OfferType, "'", "''") & "'," & Format(dtShh_Trans, "yyyyMMdd") & "," & _
                IIf(dtShh_Deal = nulldate, "NULL", Format(dtShh_Deal, "yyyyMMdd")) & ", '" & Replace(strShh_IssueType, "'", "''") & "', '" & Replace(strShh_PS, "'", "''") & "', " & _
                IIf(dblShh_Qty = -1, "NULL", fnSqlNumber(dblShh_Qty)) & ", '" & Replace(strShh_Remarks, "'", "''") & "', " & _
                fnSqlNumber(dblShh_Rate) & ", " & fnSqlNumber(dblShh_Amount) & ", " & IIf(intShh_RefundQty = -1, "NULL", intShh_RefundQty) & _
                ", " & IIf(dblShh_RefundAmt = -1, "NULL", fnSqlNumber(dblShh_RefundAmt)) & ", " & _
                IIf(blnShh_Allotted, 1, 0) & ", " & IIf(dtShh_RePurchaseDt = nulldate, "NULL", Format(dtShh_RePurchaseDt, "yyyyMMdd")) & ", " & IIf(dtShh_MaturityDt = nulldate, "NULL", Format(dtShh_MaturityDt, "yyyyMMdd")) & ","
            If strShh_RefTransNo = "" Then
                strsql = strsql & " NuLL "
            Else
                strsql = strsql & "'" & Replace(strShh_RefTransNo, "'", "''") & "'"
            End If

            If strShh_SettNo = "" Then
                strsql = strsql & ", NuLL "
            Else
                strsql = strsql & ",'" & Replace(strShh_SettNo, "'", "''") & "'"
            End If
            If strShh_BrokerName = "" Then
                strsql = strsql & ", NuLL "
            Else
                strsql = strsql & ",'" & Replace(strShh_BrokerName, "'", "''") & "'"
            End If

            strsql = strsql + ", " & IIf(strShh_LyingWith = "", "NULL", "'" & Replace(strShh_LyingWith, "'", "''") & "'") & ", " & IIf(strShh_PledgedWith = "", "NULL", "'" & Replace(strShh_PledgedWith, "'", "''") & "'") & ", " & IIf(strShh_BillNo = "", "NULL", "'" & Replace(strShh_BillNo, "'", "''") & "'") & ", "

            If strShh_DPName = "" Then
                strsql = strsql & " NuLL "
            Else
                strsql = strsql & "'" & Replace(strShh_DPName, "'", "''") & "'"
            End If

            ' Besides the company ids, the header number is passed a second time, and Doc_ID
            ' closes the fixed arguments.
            strsql = strsql & ", " & intLoggedCompanyID & ", " & intGrpCompanyId & ", '" & Replace(StrMsg, "'", "''") & "', '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & Doc_ID
            '<---- to pass AccountHead 
            If strShh_AccountHead = "" Then
                strsql = strsql & ",NULL"
            Else
                strsql = strsql + ",'" & strShh_AccountHead.Replace("'", "''") & "'"
            End If

            strsql = strsql & ",'" & Replace(strShh_IB, "'", "''") & "'"
            Call SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strsql)

            'Capital gain information

            strsql = "exec Usp_DeleteDaybook_CapGain '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intLoggedCompanyID
            ' Capital-gain rows for the header number are deleted before inserting, so saving
            ' again replaces them rather than duplicating them. When dtShh_GainLoss is Nothing,
            ' the old rows stay deleted.
            Call SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strsql)


            '<---- DayBook capital gain
            strsql = ""
            If Not dtShh_GainLoss Is Nothing Then
                Dim drD As DataRow
                For Each drD In dtShh_GainLoss.Rows
                    strsql = "Execute Usp_InsertDaybook_CapGain '" & _
                            Replace(CStr(drD("DcgScriptName")), "'", "''") & "', " & _
                            "@Qty, '" & _
                            Format(drD("DcgPurDate"), "yyyyMMdd") & "', '" & _
                            Format(drD("DcgSoldDate"), "yyyyMMdd") & "', " & _
                            "@PurRate, " & _
                            "@SaleRate, " & _
                            "@PurAmt, " & _
                            "@SaleAmt, " & _
                            "@CapGain, '" & _
                            Replace(drD("DcgLot").ToString(), "'", "''") & "', " & _
                            intLoggedCompanyID & ", " & _
                            intGrpCompanyId & ", '" & _
                            Replace(strShh_TRHTransNo, "'", "''") & "','" & _
                            Replace(CStr(drD("DcgAcHead")), "'", "''") & "'"

                    ' The numeric gain values are passed as parameters, while the names, lot and
                    ' dates are built into the text.
                    Call SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strsql, _
                        New System.Data.SqlClient.SqlParameter("@Qty", CObj(drD("DcgQty"))), _
                        New System.Data.SqlClient.SqlParameter("@PurRate", CObj(drD("DcgPurrt"))), _
                        New System.Data.SqlClient.SqlParameter("@SaleRate", CObj(drD("DcgSalert"))), _
                        New System.Data.SqlClient.SqlParameter("@PurAmt", CObj(drD("DcgPuramt"))), _
                        New System.Data.SqlClient.SqlParameter("@SaleAmt", CObj(drD("DcgSaleamt"))), _
                        New System.Data.SqlClient.SqlParameter("@CapGain", CObj(drD("DcgCapGain"))))
                Next
            End If
            '\-------END
            strTransNo = Shh_TRHTransNo

' Control reaches this label either from the GoTo or after all steps, and StrMsg alone decides the
' outcome. On success, strTransNo has just been set to the header number.
MyExit:
            If StrMsg <> "" Then
                retVal = False
                If trans Is Nothing Then
                    tr.Rollback()
                End If
                ' On failure, strTransNo is cleared so that no number is reported for an entry
                ' that was not saved.
                strTransNo = ""
                Try
                    ' The empty Catch means a failed diagnostic write cannot change the return
                    ' value.
                    System.IO.File.AppendAllText("C:\PPDiagnostic.txt", System.DateTime.Now.ToString + " fnSaveInvestmentTransaction StrMsg: " & StrMsg & vbCrLf)
                Catch
                End Try
            Else
                retVal = True
                If trans Is Nothing Then
                    tr.Commit()
                End If
            End If
        Catch ex As Exception
            ' The SQL text passed to the log is the last statement built, which is usually the one
            ' that failed.
            FnLogDlError(ex, strsql, "clsDataLayer.fnSaveInvestmentTransaction")
            ' tr is still Nothing if the failure came before the transaction was begun or
            ' assigned, so rollback is skipped then.
            If trans Is Nothing AndAlso tr IsNot Nothing Then
                tr.Rollback()
            End If
            retVal = False
            Try
                System.IO.File.AppendAllText("C:\PPDiagnostic.txt", System.DateTime.Now.ToString + " fnSaveInvestmentTransaction EXCEPTION: " & ex.ToString & vbCrLf)
            Catch
            End Try
        End Try
        ' True means every step returned a blank message. With a caller's transaction, nothing is
        ' committed yet, and the caller still has to commit.
        Return retVal
    End Function

#End Region

End Class
