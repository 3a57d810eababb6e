' Saves one invoice voucher in a single SQL transaction on the class's shared connection. It
' writes the day-book header through a stored procedure and reads back the number the procedure
' assigns. It then clears and rewrites the tax detail lines, the invoice record and the item
' lines, and refreshes the party's outstanding and balance records. When blnCashRecd is set, it
' also books a matching cash payment voucher linked to the invoice number. All inputs come from
' fields of the partial class that the caller fills before the call, and several fields
' (strTransNo, StrMsg, intTrhID, strCashTransNo, strNarration, blnResult) are overwritten with
' results. A non-empty message from a procedure, or any exception, rolls the whole transaction
' back and the function returns False.
Imports libDAAB
Imports System.Data.SqlClient

Partial Public Class clsDataLayer
    ''' <summary>
    ''' Returns True only when the transaction commits. The Finally block closes the shared
    ''' connection on every path, so a caller cannot keep it open across this call.
    ''' </summary>
    Public Function fnSaveInvoiceEntry() As Boolean
        ' No initial value is assigned, so if an exception happens before BeginTransaction this
        ' stays Nothing; the Catch block and the final Dispose test for that.
        Dim trInvoice As SqlTransaction
        Dim strSql As String
        Dim cmd As SqlCommand = New SqlCommand
        Try
            ' An already open connection is reused as it is; a closed one is first attached to the
            ' user database and then opened.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Keeps the number the voucher had before this save, so outstanding entries under the
            ' old number can be removed later if the header procedure returns a different number.
            strOrgTransNo = strTransNo
            ' Every later command passes this transaction to SqlHelper, so all writes commit or
            ' roll back together.
            trInvoice = conn.BeginTransaction("Invoice Transaction")
            Dim strHdrTransNo As String

            ' strHdrTransNo also holds the pre-save number. The delete calls below run under it
            ' and under the returned number, while every insert uses the returned strTransNo.
            strHdrTransNo = strTransNo

            ' The "PROF" company calls its own header procedure, whose argument list ends with
            ' rate, cheque number and supplier place; the other branch ends with the service party
            ' instead. The argument order must match each procedure exactly, because values are
            ' passed by position.
            If pbstrCompany = "PROF" Then

                ' Text values are wrapped in single quotes with any embedded quote doubled. The
                ' transaction date goes as yyyyMMdd.
                strSql = "Execute Usp_CallSaveDayBookHdr_LorlafenFA  '" & Replace(strTransNo, "'", "''") & "', " & _
                        intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & _
                        fnSqlNumber(dblHdrAmt) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "'," & _
                        " '" & Replace(strBillNo, "'", "''") & "', "

                ' Cheque dates are held as strings; an empty one means no date and is sent as SQL
                ' NULL. Otherwise CDate parses it under the current culture, and it is written as
                ' dd-MMM-yyyy in the invariant culture, so the month name does not depend on the
                ' machine's language.
                If dtChqDate = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If

                If dtChqClDate = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If

                ' Boolean flags are turned into 1 or 0 with IIf before they are concatenated.
                strSql = strSql & _
                    "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & _
                    IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & _
                    IIf(blnLock_Status, 1, 0) & ", " & IIf(blnIsSystemEntry, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "'," & fnSqlNumber(dblRate) & " , '" & Replace(strChqNo, "'", "''") & "'"

                strSql = strSql & ",'" & Replace(strSupPlace, "'", "''") & "'"

            Else

                ' Same argument list as the "PROF" branch up to the supporting document, built for
                ' the general header procedure.
                strSql = "Execute Usp_CallSaveDayBookHdr '" & Replace(strTransNo, "'", "''") & "', " & _
                    intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & _
                    fnSqlNumber(dblHdrAmt) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "'," & _
                    " '" & Replace(strBillNo, "'", "''") & "', "

                If dtChqDate = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If

                If dtChqClDate = "" Then
                    strSql = strSql & "NULL,"
                Else
                    strSql = strSql & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If

                strSql = strSql & _
                    "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & _
                    IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & _
                    IIf(blnLock_Status, 1, 0) & ", " & IIf(blnIsSystemEntry, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "' "

                ' Only this header procedure receives the service party as its last argument.
                strSql = strSql & ",'" & Replace(strServiceParty, "'", "''") & "'"

            End If

            Dim ds As DataSet

            ' The header procedure returns a one-row result. A non-empty ErrMsg marks a failure
            ' that is checked at the end, Result is kept in intTrhID, and Number is the voucher
            ' number in use. Rows(0) is read without a check, so a procedure that returns no row
            ' raises an error and the Catch block rolls back.
            ds = SqlHelper.ExecuteDataset(trInvoice, CommandType.Text, strSql)
            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString()
            intTrhID = ds.Tables(0).Rows(0).Item("Result")
            ' A NULL Number becomes an empty string, which skips the detail deletion block below.
            strTransNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("Number")), "", ds.Tables(0).Rows(0).Item("Number"))

            ' Detail rows are deleted under both the old and the returned number, so a renumbered
            ' voucher keeps no lines under either. When the number is unchanged, the second delete
            ' simply repeats the first.
            If Not strTransNo = "" Then 'case for changing transaction no in day book hdr
                strSql = "USP_DeletePaymentEntryDtl  '" & Replace(strHdrTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
                strSql = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
            End If

            Dim intCnt As Integer
            ' Looks for a Narration column, ignoring case, so each line's own narration is sent
            ' only when the tax table carries one; otherwise an empty narration is sent.
            Dim blnNarration As Boolean = False
            If Not DtTaxDltDt Is Nothing Then
                For intCnt = 0 To DtTaxDltDt.Columns.Count - 1
                    If DtTaxDltDt.Columns(intCnt).ColumnName.ToString.ToUpper = "NARRATION" Then
                        blnNarration = True
                        Exit For
                    End If
                Next
            End If

            Dim DR As DataRow
            If Not DtTaxDltDt Is Nothing Then
                ' Each row of the tax detail table becomes one detail line. DrCr is cut to its
                ' first character, so "Dr" becomes "D". Amount, ACHead and "Party Head" are read
                ' directly and must hold values.
                For Each DR In DtTaxDltDt.Rows 'Saving tax detail into daybook detail table
                    strSql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(Left(DR!DrCr, 1), "'", "''") & "', "

                    If blnNarration = False Then
                        strSql = strSql & "" & fnSqlNumber(DR!Amount) & ",'" & Replace(DR!ACHead, "'", "''") & "','" & Replace(DR("Party Head"), "'", "''") & "','','" & Replace(strCostCenter, "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                    Else
                        strSql = strSql & "" & fnSqlNumber(DR!Amount) & ",'" & Replace(DR!ACHead, "'", "''") & "','" & Replace(DR("Party Head"), "'", "''") & "','" & Replace(DR!Narration, "'", "''") & "','" & Replace(strCostCenter, "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                    End If

                    ' The remaining procedure arguments are fixed zeros, empty strings and one
                    ' NULL. Their count and order must stay aligned with the procedure's parameter
                    ' list.
                    strSql = strSql & ", 0,0,0,0,'','', "

                    strSql = strSql & "Null"

                    strSql = strSql & ",'',0,0,0,0,0,'' "

                    SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
                Next
            End If

            ' The invoice record is deleted under the old and the new number before it is inserted
            ' again, so saving an existing voucher replaces its invoice row instead of adding a
            ' second one.
            strSql = "Usp_DelInvoice  '" & Replace(strHdrTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
            SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

            strSql = "Usp_DelInvoice  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
            SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

            ' Exactly one invoice procedure runs, chosen by company code: "MAH" first, then "PROF"
            ' or "JOB", then every other code. Each builds a positional argument list whose order
            ' must match its procedure.
            If pbstrCompany = "MAH" Then
                Dim strNull As String = "Null"

                strSql = "Execute Usp_SaveDayBook_InvoiceForMAH  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strLRNO, "'", "''") & "', "

                ' isLrDateChecked decides whether the LR date is sent as yyyyMMdd or as NULL.
                If isLrDateChecked = True Then
                    strSql = strSql & "'" & Format(dtLRDate, "yyyyMMdd") & "'"
                Else
                    strSql = strSql & "NULL"
                End If

                strSql = strSql & ", '" & Replace(strDisp_Thru, "'", "''") & "', "
                strSql = strSql & "'" & Replace(strSalesHead, "'", "''") & "', "

                ' A head that is paired with an amount is sent as NULL when its name is empty or
                ' its amount is zero, but the amount itself is always sent. For example, a
                ' discount name with amount 0 sends "Null,0".
                If strDiscountName = "" Or dblDiscountAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strDiscountName, "'", "''") & "', "
                End If
                strSql = strSql & fnSqlNumber(dblDiscountAmt) & ","

                If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strPreTaxHead, "'", "''") & "', "
                End If
                strSql = strSql & fnSqlNumber(dblPreTaxAmt) & ","

                ' The tax head becomes NULL only when it is empty; its amount is always sent,
                ' placed after strAgainstFormNo.
                If strTaxHead = "" Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strTaxHead, "'", "''") & "',"
                End If
                strSql = strSql & "'" & Replace(strAgainstFormNo, "'", "''") & "'," & fnSqlNumber(dblTaxAmt) & ", "
                If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strProTaxHead, "'", "''") & "',"
                End If
                ' strNull puts literal NULLs at two fixed positions, around the challan and order
                ' values.
                strSql = strSql & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strChallanNo, "'", "''") & "'," & strNull & ",'" & Replace(strOrder, "'", "''") & "'," & strNull & "," & fnSqlNumber(dblDiscPer) & ","
                If strExciseHead = "" Or dblExciseAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strExciseHead, "'", "''") & "',"
                End If
                ' strBillNo, net amount, cost center, vehicle, issue time, chapter head, cess
                ' values and taxable amount follow the company ID in this fixed order.
                strSql = strSql & fnSqlNumber(dblExcisePer) & "," & fnSqlNumber(dblExciseAmt) & "," & intLoggedCompanyID & ",'" & Replace(strBillNo, "'", "''") & "', " & fnSqlNumber(dblNetAmt) & " , '" & Replace(strCostCenter, "'", "''") & "','" & Replace(strVehNo, "'", "''") & "'," & fnSqlNumber(dblIssueTime) & ",'" & Replace(strChapterHead, "'", "''") & "'," & fnSqlNumber(dblCessAmt) & "," & fnSqlNumber(dblHECessAmt) & "," & fnSqlNumber(dblTaxableAmt)

                ' Excise detail values follow, ending with dtCreditedDate, which is always
                ' formatted and sent with no empty check.
                strSql = strSql & ",'" & Replace(strEx_GpNo, "'", "''") & "'," & fnSqlNumber(dblEx_Basic) & "," & fnSqlNumber(dblEx_BedPerc) & "," & fnSqlNumber(dblEx_Bed) & "," & fnSqlNumber(dblEx_CessPerc) & "," & fnSqlNumber(dblEx_Cess) & "," & fnSqlNumber(dblEx_HseCessPerc) & "," & fnSqlNumber(dblEX_HseCess) & "," & fnSqlNumber(dblEx_OthDuty) & ",'" & Replace(strEx_Particulars, "'", "''") & "','" & Replace(Ex_CHSHNo, "'", "''") & "','" & Replace(strPartyExcise, "'", "''") & "'," & fnSqlNumber(dblPretaxPer) & ",'" & Format(dtCreditedDate, "yyyyMMdd") & "'"

                ' Unlike the other heads, a missing pre-excise head is sent as an empty string and
                ' 0 rather than NULL.
                If strPreExciseHead = "" Or dblPreExciseAmt = 0 Then
                    strSql = strSql & ",'',0"
                Else
                    strSql = strSql & ",'" & Replace(strPreExciseHead, "'", "''") & "'," & fnSqlNumber(dblPreExciseAmt) & ""
                End If

                If strTaxHead2 = "" Then
                    strSql = strSql & ",Null,"
                Else
                    strSql = strSql & ",'" & Replace(strTaxHead2, "'", "''") & "',"
                End If
                strSql = strSql & fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)

                ' blnRevChg is concatenated as the Boolean's own text, True or False, unlike the
                ' flags that IIf turns into 1 or 0.
                strSql = strSql & "," & strNull & "," & blnRevChg

                strSql = strSql & ",'" & Replace(strGSTCategory, "'", "''") & "'" & ",'" & Replace(strEligibility, "'", "''") & "'"

                strSql = strSql & ",'" & Replace(strRefInvNo, "'", "''") & "'"
                ' When dtRefInvDate matches this midnight text, the procedure receives 0;
                ' otherwise the date goes unquoted as yyyyMMdd digits.
                If dtRefInvDate = "#12:00:00 AM#" Then
                    strSql = strSql & ",0"
                Else
                    strSql = strSql & "," & Format(dtRefInvDate, "yyyyMMdd") & ""
                End If

                ' blnIsSupplyPreGST is also sent as Boolean text, while blnKasarChanged on the
                ' next line becomes 1 or 0.
                strSql = strSql & ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST

                strSql = strSql & "," & IIf(blnKasarChanged = True, 1, 0)
                ' Replace turns intTotalBagQty into text, and it is sent quoted.
                strSql = strSql & ",'" & Replace(intTotalBagQty, "'", "''") & "'"

                strSql = strSql & ",'" & Replace(strHSNCode, "'", "''") & "'"

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
            ElseIf pbstrCompany = "PROF" Or pbstrCompany = "JOB" Then
                ' The "PROF" and "JOB" invoice procedure starts with the number, company, sales
                ' head, bill number and net amount, then the tax heads, in the same pattern as the
                ' other branches.
                strSql = "Usp_SaveInvoice_LorlafenFA '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "','" & Replace(strBillNo, "'", "''") & "'," & fnSqlNumber(dblNetAmt) & ","

                If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strPreTaxHead, "'", "''") & "', "
                End If
                strSql = strSql & fnSqlNumber(dblPreTaxAmt) & ","

                If strTaxHead = "" Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strTaxHead, "'", "''") & "',"
                End If
                strSql = strSql & fnSqlNumber(dblTaxAmt) & ", "

                If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strProTaxHead, "'", "''") & "',"
                End If

                ' Document IDs 11 and 12 always send NULL billing start and end dates. Other
                ' documents send both dates as yyyyMMdd only when blnRegularBill is set, and NULL
                ' otherwise.
                If intDocID = 11 Or intDocID = 12 Then
                    strSql = strSql & "" & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt) & ",NULL,NULL,"
                Else
                    If blnRegularBill Then
                        strSql = strSql & "" & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt) & ",'" & Format(dtpBillSDate, "yyyyMMdd") & "','" & Format(dtpBillEDate, "yyyyMMdd") & "',"
                    Else
                        strSql = strSql & "" & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt) & ",null,null,"
                    End If
                End If

                If strExciseHead = "" Or dblExciseAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strExciseHead, "'", "''") & "',"
                End If
                ' This branch also sends dblKKCessAmt, which the "MAH" procedure does not receive.
                strSql = strSql & fnSqlNumber(dblExcisePer) & "," & fnSqlNumber(dblExciseAmt) & "," & fnSqlNumber(dblCessAmt) & "," & fnSqlNumber(dblHECessAmt) & "," & fnSqlNumber(dblKKCessAmt)

                If strPreExciseHead = "" Or dblPreExciseAmt = 0 Then
                    strSql = strSql & ",'',0"
                Else
                    strSql = strSql & ",'" & Replace(strPreExciseHead, "'", "''") & "'," & fnSqlNumber(dblPreExciseAmt) & ""
                End If

                If strTaxHead2 = "" Then
                    strSql = strSql & ",Null,"
                Else
                    strSql = strSql & ",'" & Replace(strTaxHead2, "'", "''") & "',"
                End If
                strSql = strSql & fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)

                ' Job number, fee amounts and invoice status are sent only by this branch.
                strSql = strSql & ",'" & Replace(strJobNo, "'", "''") & "'"

                strSql = strSql & "," & fnSqlNumber(dblFeesDue) & "," & fnSqlNumber(dblPrevFeesDue) & "," & fnSqlNumber(dblFeesRecd) & ",'" & Replace(strInvoiceStatus, "'", "''") & "'"

                ' blnRevChg goes as Boolean text here as well.
                strSql = strSql & "," & blnRevChg

                strSql = strSql & ",'" & Replace(strGSTCategory, "'", "''") & "'" & ",'" & Replace(strEligibility, "'", "''") & "'"

                strSql = strSql & ",'" & Replace(strRefInvNo, "'", "''") & "'"
                If dtRefInvDate = "#12:00:00 AM#" Then
                    strSql = strSql & ",0"
                Else
                    strSql = strSql & "," & Format(dtRefInvDate, "yyyyMMdd") & ""
                End If
                strSql = strSql & ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST

                strSql = strSql & "," & IIf(blnKasarChanged = True, 1, 0)
                strSql = strSql & ",'" & Replace(intTotalBagQty, "'", "''") & "'"

                strSql = strSql & ",'" & Replace(strHSNCode, "'", "''") & "'"

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

            Else
                ' The general invoice procedure takes a shorter list with no excise or job values.
                strSql = "Usp_SaveInvoice '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "','" & Replace(strBillNo, "'", "''") & "'," & fnSqlNumber(dblNetAmt) & ","

                If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strPreTaxHead, "'", "''") & "', "
                End If
                strSql = strSql & fnSqlNumber(dblPreTaxAmt) & ","

                If strTaxHead = "" Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strTaxHead, "'", "''") & "',"
                End If
                strSql = strSql & fnSqlNumber(dblTaxAmt) & ", "

                If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                    strSql = strSql & "Null,"
                Else
                    strSql = strSql & "'" & Replace(strProTaxHead, "'", "''") & "',"
                End If

                strSql = strSql & fnSqlNumber(dblProTaxAmt) & "," & _
                    fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt)

                ' The challan pair is fixed as an empty string and 0.
                strSql = strSql & ",'',0" 'strChallanNo
                strSql = strSql & "," & blnRevChg

                If strTaxHead2 = "" Then
                    strSql = strSql & ",Null,"
                Else
                    strSql = strSql & ",'" & Replace(strTaxHead2, "'", "''") & "',"
                End If
                strSql = strSql & fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)
                ' GST category, eligibility, reference invoice, reason and flags follow in the
                ' same form as the other branches.
                strSql = strSql & ",'" & Replace(strGSTCategory, "'", "''") & "'" & ",'" & Replace(strEligibility, "'", "''") & "'"

                strSql = strSql & ",'" & Replace(strRefInvNo, "'", "''") & "'"
                If dtRefInvDate = "#12:00:00 AM#" Then
                    strSql = strSql & ",0"
                Else
                    strSql = strSql & "," & Format(dtRefInvDate, "yyyyMMdd") & ""
                End If
                strSql = strSql & ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST

                strSql = strSql & "," & IIf(blnKasarChanged = True, 1, 0)
                strSql = strSql & ",'" & Replace(intTotalBagQty, "'", "''") & "'"

                strSql = strSql & ",'" & Replace(strHSNCode, "'", "''") & "'"

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
            End If

            If pbstrCompany <> "PROF" Or pbstrCompany = "PROF" Then
                ' Item rows are deleted under both the old and the returned number before any are
                ' inserted again.
                strSql = "Execute Usp_DeleteDayBook_ItemDtl '" & Replace(strHdrTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
                strSql = "Execute Usp_DeleteDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                Dim strChallanNo As String = ""
                Dim strPacking As String = ""
                Dim strCompanyType As String = ""
                ' Document IDs 11 and 18 set company type "P" and all others "S". Only these two
                ' IDs insert item lines, so any other document finishes with its item rows deleted
                ' and none written.
                If intDocID = 11 Or intDocID = 18 Then
                    strCompanyType = "P"
                Else
                    strCompanyType = "S"
                End If
                If intDocID = 11 Or intDocID = 18 Then
                    If Not DtItemDetails Is Nothing Then
                        For Each DR In DtItemDetails.Rows 'Saving item detail into daybook detail table
                            ' A DBNull challan number or packing becomes an empty string. A DBNull
                            ' challan date is sent as NULL, otherwise as unquoted yyyyMMdd digits.
                            If Not IsDBNull(DR!ChallanNo) Then
                                strChallanNo = DR!ChallanNo
                            Else
                                strChallanNo = ""
                            End If

                            If Not IsDBNull(DR!Packing) Then
                                strPacking = DR!Packing
                            Else
                                strPacking = ""
                            End If

                            If pbstrCompany <> "PROF" Or pbstrCompany = "PROF" Then
                                strSql = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & fnSqlNumber(DR!SrNo) & ", '" & Replace(strChallanNo, "'", "''") & "', "

                                If IsDBNull(DR!ChallanDt) Then
                                    strSql = strSql & "Null,"
                                Else
                                    strSql = strSql & "" & Format(CDate(DR!ChallanDt), "yyyyMMdd") & ","
                                End If

                                ' A null Units value defaults to 0. Item, Basic, Basicfromdb,
                                ' UpdateRate, HSNCode and the GST columns are read with no null
                                ' check and must hold values. UpdateRate is sent as 1 or 0.
                                strSql = strSql & _
                                    "'" & Replace(DR!Item, "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(DR!Units), 0, DR!Units)) & ", " & fnSqlNumber(DR!Basic) & "," & intLoggedCompanyID & "," & fnSqlNumber(DR!Basicfromdb) & "," & IIf(DR!UpdateRate = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','" & strCompanyType & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strPacking, "'", "''") & "'"
                                strSql = strSql & ",'" & Replace(DR!HSNCode, "'", "''") & "'"
                                strSql = strSql & "," & fnSqlNumber(DR!GSTPer1) & "," & fnSqlNumber(DR!GSTPer2)
                                strSql = strSql & "," & fnSqlNumber(DR!TaxAmt1) & "," & fnSqlNumber(DR!TaxAmt2)

                                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
                            Else
                                If strCompany = "P" Then
                                    strSql = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & fnSqlNumber(DR!SrNo) & ", '', "
                                    strSql = strSql & "Null,"
                                    strSql = strSql & "'" & Replace(DR!Name, "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(DR("Doc Qty")), 0, DR("Doc Qty"))) & ", " & _
                                    fnSqlNumber(DR!Basic) & "," & intLoggedCompanyID & "," & fnSqlNumber(DR!Basicfromdb) & "," & _
                                    IIf(DR!UpdateRate = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','" & strCompanyType & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strPacking, "'", "''") & "'"
                                    SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
                                ElseIf strCompany = "J" Then
                                    strSql = "Execute Usp_SaveDayBook_ItemDtlForNIM '" & Replace(strTransNo, "'", "''") & "', " & fnSqlNumber(DR!SrNo) & ", '', null,"
                                    strSql = strSql & "'" & Replace(DR!Item, "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(DR!Units), 0, DR!Units)) & ", " & fnSqlNumber(DR!Basic) & "," & intLoggedCompanyID & ",0,0,'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "','" & Replace(DR!Brand, "'", "''") & "','" & Replace(DR!Product, "'", "''") & "','" & Replace(DR!Size, "'", "''") & "'," & fnSqlNumber(DR!DiscPer) & "," & fnSqlNumber(DR!DiscAmt)
                                    SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
                                End If

                            End If
                        Next
                    End If
                End If
            End If

            Dim strDelOS As String
            ' Outstanding cleanup runs only for an edited voucher that had a positive previous
            ' amount and a known party. If the number changed, the entry under the old number is
            ' removed.
            If dblPrevAmt > 0 And Not strOrgParty = "" Then
                If Not strOrgTransNo = strTransNo Then
                    strDelOS = "usp_DelOS '" & Replace(strOrgTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strDelOS)
                End If
                ' The entry under the current number is removed when the amount dropped or the
                ' party changed, comparing at two decimals. For example, a previous 1000.00 that
                ' is now 950.00 deletes it, while 1000.004 against 1000.001 rounds to 1000.00 on
                ' both sides and keeps it.
                If Math.Round(dblHdrAmt, 2) < Math.Round(dblPrevAmt, 2) Or strACName <> strOrgParty Then
                    strDelOS = "usp_DelOS '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strDelOS)
                End If
            End If

            ' For a positive header amount, an outstanding entry is inserted for the party and
            ' then updated with the net, service tax, cess and KK cess figures; a zero or negative
            ' amount writes none.
            If dblHdrAmt > 0 Then
                strSql = "Execute usp_insertOS " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                strSql = "Execute USP_UpdateOSforNetandServTax " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & "," & fnSqlNumber(dblRNetAmt) & "," & fnSqlNumber(dblRServTax) & "," & fnSqlNumber(dblRCess) & "," & fnSqlNumber(dblRKKCess)

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)
            End If

            ' The party's balance is recalculated after all outstanding changes, inside the same
            ' transaction.
            Dim strOSParty As String = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strOSParty)

            ' The cash voucher is booked only when the flag is set and the header reported no
            ' error. strNarration is overwritten here, so after the call the field no longer holds
            ' the invoice narration.
            If blnCashRecd = True And StrMsg = "" Then
                strNarration = "Paid AGST CASH PURCHASE Bill NO." & strBillNo

                ' The payment header uses document ID 1 and sends the transaction date as
                ' dd-MMM-yyyy, where the invoice header used yyyyMMdd. Its last arguments carry
                ' the invoice number, which links the two vouchers.
                strSql = "Execute USP_CallSavePaymentHdr '" & Replace(strCashTransNo, "'", "''") & "', 1, '" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                        fnSqlNumber(dblHdrAmt) & ",'', "

                strSql = strSql & "NULL,"
                strSql = strSql & "NULL,"

                strSql = strSql & "'" & Replace(strNarration, "'", "''") & "', '', 0, '', 0, " & _
                        "'" & Replace(strUserID, "'", "''") & "', " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", " & _
                        "'" & Replace(strCashAc, "'", "''") & "'"
                strSql = strSql & ",'" & Replace(strACName, "'", "''") & "','','',"
                strSql = strSql & "null"
                strSql = strSql & "," & intGrpCompanyId & ",'" & Replace(strTransNo, "'", "''") & "',1"

                ' Same one-row contract as the invoice header. On an error the message gets the
                ' prefix "C/R " and the transaction rolls back at once, returning False before the
                ' final commit check; the Finally block still closes the connection.
                ds = SqlHelper.ExecuteDataset(trInvoice, CommandType.Text, strSql)
                StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString()
                intTrhID = ds.Tables(0).Rows(0).Item("Result")
                strCashTransNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("Number")), "", ds.Tables(0).Rows(0).Item("Number"))
                If Not StrMsg = "" Then
                    StrMsg = "C/R " & StrMsg
                    blnResult = False
                    trInvoice.Rollback()
                    Return blnResult
                End If


                'Saving of Voucher with By Cash Head
                strSql = "USP_DeletePaymentEntryDtl  '" & Replace(strCashTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                ' Clears any earlier lines of the cash voucher so that the save below rewrites
                ' them.
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                ' Writes one debit line for the full header amount, naming the party and then the
                ' cash account, with fixed filler values after the cost center.
                strSql = "USP_SavePaymentDtlFORMAH   '" & Replace(strCashTransNo, "'", "''") & "', " & "'D'" & ", "

                strSql = strSql & fnSqlNumber(dblHdrAmt) & ",'" & Replace(strACName, "'", "''") & "','" & Replace(strCashAc, "'", "''") & "','',"
                strSql = strSql & "'" & Replace(strCostCenter, "'", "''") & "'"

                strSql = strSql & ",0,0,0,0,'','',null,null,1"
                strSql = strSql & ",0,0,0,'',"
                strSql = strSql & "Null"
                strSql = strSql & "," & intLoggedCompanyID & "," & intGrpCompanyId


                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                ' Outstanding for the cash voucher is deleted, then inserted with document ID 1
                ' for both the cash account and the party.
                strDelOS = "Execute Usp_DelOsForMAD '" & Replace(strCashTransNo, "'", "''") & "'," & intLoggedCompanyID

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strDelOS)

                strSql = "Execute usp_insertOS 1 ,'" & Replace(strCashTransNo, "'", "''") & "', '" & Replace(strCashAc, "'", "''") & "', " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                'For Party
                strSql = "Execute usp_insertOS 1, '" & Replace(strCashTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                ' Existing adjustments of this cash voucher against the party are removed, then
                ' Usp_AgSave links the cash voucher to the invoice number for the full header
                ' amount.
                strSql = "USP_AgDeleteDtlForMAH '" & Replace(strCashTransNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                strSql = "Usp_AgSave  '" & Replace(strCashTransNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & fnSqlNumber(dblHdrAmt) & "," & intLoggedCompanyID

                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                'end of Saving of Voucher with By Cash Head
                strSql = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                ' Both the party and the cash account balances are recalculated after the cash
                ' voucher is written.
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

                strSql = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strCashAc, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(trInvoice, CommandType.Text, strSql)

            End If

            ' At this point StrMsg holds the header message, or the cash message when the cash
            ' branch ran; any non-empty text rolls back everything written above.
            If Not StrMsg = "" Then
                blnResult = False
                trInvoice.Rollback()
            Else
                blnResult = True
                trInvoice.Commit()
            End If

        Catch ex As Exception
            ' The exception is logged with the last SQL text built, which points to the statement
            ' that was running. The rollback only happens if the transaction was started;
            ' blnResult is a class field set to False here.
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveInvoiceEntry")
            If Not trInvoice Is Nothing Then trInvoice.Rollback()
            blnResult = False
        Finally
            ' Runs on every exit, including the early return from the cash branch.
            conn.Close()
        End Try

        ' Disposal happens after the Try block, so the early return from the cash branch does not
        ' reach this line.
        If Not trInvoice Is Nothing Then trInvoice.Dispose()
        Return blnResult
    End Function

End Class
