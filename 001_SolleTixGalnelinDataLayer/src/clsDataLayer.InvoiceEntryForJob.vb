Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports libMessages.Message
Imports System.Data
Imports System.Math
Imports System.Drawing.Printing
Imports System.Drawing
Imports zxing
Imports System.Drawing.Imaging
Imports libDAAB
Partial Public Class clsDataLayer

    ''' <summary>
    ''' Saves one invoice entry and all its dependent rows inside a single SQL transaction, reading
    ''' every input from fields of the class that the caller must set first. The header procedure
    ''' runs first and returns ErrMsg, Result and Number, and that Number then keys every
    ''' delete-and-reinsert step: ledger lines, invoice totals, item lines, job fees, outstanding
    ''' entries, balances and an optional cash voucher. Which procedures run, and with which
    ''' arguments, depends on pbstrCompany and intDocID. The entry is committed only when no message
    ''' came back; otherwise it is rolled back. The result is returned as a Boolean, and the
    ''' connection is closed on every path.
    ''' </summary>
    Function fnSaveInvoiceEntryJob() As Boolean
        Dim mTrans As SqlClient.SqlTransaction
        Dim strSQLQuery As String
        Dim objDataset As DataSet
        Try
            ' The connection is opened only when it is Closed, so a connection in any other state
            ' is used as it is. The Finally block closes it whether it was opened here or not.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The field strOrgTransNo keeps the number the caller passed in, for the outstanding
            ' cleanup further down. The local strOrgSaveTransNo keeps the same value for the
            ' detail deletes. Both are needed because strTransNo is overwritten by the header
            ' result.
            strOrgTransNo = strTransNo
            ' Every later command receives mTrans, so the header, the details and the cash voucher
            ' commit or roll back together.
            mTrans = conn.BeginTransaction("Invoice Transaction")
            Dim strOrgSaveTransNo As String = strTransNo
            ' PROF and JOB use a separate header procedure that takes a rate and a cheque number
            ' at the end. All other companies use the common procedure, which takes the service
            ' party as its last argument instead.
            If pbstrCompany = "PROF" Or pbstrCompany = "JOB" Then
                ' The transaction date is sent as a quoted yyyyMMdd literal, for example 5 March
                ' 2024 becomes '20240305'. Embedded quotes in text fields are doubled so each
                ' value stays inside its own literal.
                strSQLQuery = "Execute Usp_CallSaveDayBookHdr_LorlafenFA  '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblHdrAmt) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strBillNo, "'", "''") & "', "
                ' An empty cheque date string sends SQL NULL. Any other value must parse with
                ' CDate and is sent as dd-MMM-yyyy in the invariant culture, so month names do not
                ' depend on the machine locale.
                If dtChqDate = "" Then
                    strSQLQuery = strSQLQuery & "NULL,"
                Else
                    strSQLQuery = strSQLQuery & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If
                If dtChqClDate = "" Then
                    strSQLQuery = strSQLQuery & "NULL,"
                Else
                    strSQLQuery = strSQLQuery & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If
                ' Boolean flags are turned into 1 or 0 with IIf before they are concatenated,
                ' because the procedure expects numeric bits here.
                strSQLQuery = strSQLQuery & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status = True, 1, 0) & ", " & IIf(blnIsSystemEntry, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "'," & fnSqlNumber(dblRate) & " , '" & Replace(strChqNo, "'", "''") & "'"
            Else
                strSQLQuery = "Execute Usp_CallSaveDayBookHdr '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblHdrAmt) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strBillNo, "'", "''") & "', "
                If dtChqDate = "" Then
                    strSQLQuery = strSQLQuery & "NULL,"
                Else
                    strSQLQuery = strSQLQuery & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If
                If dtChqClDate = "" Then
                    strSQLQuery = strSQLQuery & "NULL,"
                Else
                    strSQLQuery = strSQLQuery & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If
                strSQLQuery = strSQLQuery & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status = True, 1, 0) & ", " & IIf(blnIsSystemEntry, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "' "
                strSQLQuery = strSQLQuery & ",'" & Replace(strServiceParty, "'", "''") & "'"
            End If

            ' The header procedure must return at least one row with the columns ErrMsg, Result
            ' and Number. If it does not, the indexing below throws and the catch block rolls the
            ' transaction back.
            objDataset = SqlHelper.ExecuteDataset(mTrans, CommandType.Text, strSQLQuery)
            ' StrMsg is not checked until the very end. All detail writes still run, and a
            ' non-empty message only takes effect at the final rollback.
            StrMsg = objDataset.Tables(0).Rows(0).Item("ErrMsg").ToString
            intTrhID = objDataset.Tables(0).Rows(0).Item("Result")
            ' A NULL Number becomes an empty string. That skips the payment-detail cleanup below,
            ' but later steps still use the empty value as the key.
            strTransNo = IIf(IsDBNull(objDataset.Tables(0).Rows(0).Item("Number")), "", objDataset.Tables(0).Rows(0).Item("Number"))

            ' Ledger lines are deleted under both the incoming number and the returned number.
            ' This means no stale lines survive when the header gives the entry a different number
            ' than the one it was loaded with.
            If strTransNo <> "" Then
                strSQLQuery = "USP_DeletePaymentEntryDtl  '" & Replace(strOrgSaveTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                strSQLQuery = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
            End If

            Dim dc As DataColumn
            Dim blnNarrationPresent As Boolean = False
            Dim strOSQuery As String
            ' The tax/ledger table may or may not carry a Narration column. The column name is
            ' matched case-insensitively, so "narration" also counts. For example, a table with
            ' only DrCr, Amount, ACHead and Party Head leaves the flag False.
            If dtTaxDltDt IsNot Nothing Then
                For Each dc In dtTaxDltDt.Columns
                    If dc.ColumnName.ToString.ToUpper = "NARRATION" Then
                        blnNarrationPresent = True
                        Exit For
                    End If
                Next
            End If
            If Not dtTaxDltDt Is Nothing Then
                For Each dr As DataRow In dtTaxDltDt.Rows()
                    ' Only the first character of DrCr is sent, so "Dr" becomes D and "Credit"
                    ' becomes C.
                    strSQLQuery = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(Microsoft.VisualBasic.Left(dr("DrCr"), 1), "'", "''") & "', "

                    ' Without a Narration column, an empty string is passed in the narration
                    ' position, so the argument count stays the same in both forms.
                    If Not blnNarrationPresent Then
                        strSQLQuery = strSQLQuery & fnSqlNumber(dr("Amount")) & ",'" & Replace(dr("ACHead"), "'", "''") & "','" & Replace(dr("Party Head"), "'", "''") & "','','" & Replace(strCostCenter, "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                    Else
                        strSQLQuery = strSQLQuery & fnSqlNumber(dr("Amount")) & ",'" & Replace(dr("ACHead"), "'", "''") & "','" & Replace(dr("Party Head"), "'", "''") & "','" & Replace(dr("Narration"), "'", "''") & "','" & Replace(strCostCenter, "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                    End If
                    ' These fixed zeros, blanks and a NULL fill the remaining positional
                    ' parameters of Usp_SavePaymentDtl, which this screen does not use. Their
                    ' order must match the procedure signature.
                    strSQLQuery = strSQLQuery & ", 0,0,0,0,'','', "
                    strSQLQuery = strSQLQuery & "Null"
                    strSQLQuery = strSQLQuery & ",'',0,0,0,0,0,'' "

                    SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                Next
            End If
            ' Invoice totals rows are cleared under both the original and the returned number
            ' before the company-specific save below recreates them.
            strSQLQuery = "Usp_DelInvoice  '" & Replace(strOrgSaveTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
            strSQLQuery = "Usp_DelInvoice  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

            ' Three mutually exclusive invoice-save forms follow: MAH, PROF/JOB, and all others.
            ' Each calls a different procedure with its own positional argument order.
            If pbstrCompany = "MAH" Then
                ' strQuery holds the literal text Null and is spliced in twice below as two unused
                ' NULL arguments.
                Dim strQuery As String = "Null"
                strSQLQuery = "Execute Usp_SaveDayBook_InvoiceForMAH  '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strLRNO, "'", "''") & "', "
                If isLrDateChecked Then
                    strSQLQuery = strSQLQuery & "'" & Format(dtLRDate, "yyyyMMdd") & "'"
                Else
                    strSQLQuery = strSQLQuery & "NULL"
                End If
                strSQLQuery = strSQLQuery & ", '" & Replace(strDisp_Thru, "'", "''") & "', "
                strSQLQuery = strSQLQuery & "'" & Replace(strSalesHead, "'", "''") & "', "
                ' A head name is sent only when the name is non-empty and its amount is non-zero.
                ' Otherwise NULL is sent. The amount itself is always sent, so a name of "Trade"
                ' with an amount of 0 produces Null, 0.
                If strDiscountName = "" Or dblDiscountAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strDiscountName, "'", "''") & "', "
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblDiscountAmt) & ","
                If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strPreTaxHead, "'", "''") & "', "
                End If

                strSQLQuery = strSQLQuery & fnSqlNumber(dblPreTaxAmt) & ","

                ' Unlike the other heads, the tax head becomes NULL only when the name is empty. A
                ' named head with a zero amount is still sent.
                If strTaxHead = "" Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strTaxHead, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & "'" & Replace(strAgainstFormNo, "'", "''") & "'," & fnSqlNumber(dblTaxAmt) & ", "

                If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strProTaxHead, "'", "''") & "',"
                End If
                ' Kasar amount, challan number and order are passed here, with the two Null
                ' placeholders between them, in the exact order the MAH procedure expects.
                strSQLQuery = strSQLQuery & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strChallanNo, "'", "''") & "'," & strQuery & ",'" & Replace(strOrder, "'", "''") & "'," & strQuery & "," & fnSqlNumber(dblDiscPer) & ","
                If strExciseHead = "" Or dblExciseAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strExciseHead, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblExcisePer) & "," & fnSqlNumber(dblExciseAmt) & "," & intLoggedCompanyID & ",'" & Replace(strBillNo, "'", "''") & "', " & fnSqlNumber(dblNetAmt) & " , '" & Replace(strCostCenter, "'", "''") & "','" & Replace(strVehNo, "'", "''") & "'," & fnSqlNumber(dblIssueTime) & ",'" & Replace(strChapterHead, "'", "''") & "'," & fnSqlNumber(dblCessAmt) & "," & fnSqlNumber(dblHECessAmt) & "," & fnSqlNumber(dblTaxableAmt)
                strSQLQuery = strSQLQuery & ",'" & Replace(strEx_GpNo, "'", "''") & "'," & fnSqlNumber(dblEx_Basic) & "," & fnSqlNumber(dblEx_BedPerc) & "," & fnSqlNumber(dblEx_Bed) & "," & fnSqlNumber(dblEx_CessPerc) & "," & fnSqlNumber(dblEx_Cess) & "," & fnSqlNumber(dblEx_HseCessPerc) & "," & fnSqlNumber(dblEX_HseCess) & "," & fnSqlNumber(dblEx_OthDuty) & ",'" & Replace(strEx_Particulars, "'", "''") & "','" & Replace(Ex_CHSHNo, "'", "''") & "','" & Replace(strPartyExcise, "'", "''") & "'," & fnSqlNumber(dblPretaxPer) & ",'" & Format(dtCreditedDate, "yyyyMMdd") & "'"

                ' The pre-excise head uses an empty string and 0 instead of NULL when absent. The
                ' procedure therefore receives '' rather than NULL for this head.
                If strPreExciseHead = "" Or dblPreExciseAmt = 0 Then
                    strSQLQuery = strSQLQuery & ",'',0"
                Else
                    strSQLQuery = strSQLQuery & ",'" & Replace(strPreExciseHead, "'", "''") & "'," & fnSqlNumber(dblPreExciseAmt) & ""
                End If
                If strTaxHead2 = "" Then
                    strSQLQuery = strSQLQuery & ",Null,"
                Else
                    strSQLQuery = strSQLQuery & ",'" & Replace(strTaxHead2, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)
                ' The reverse-charge Boolean is appended directly, so it arrives as VB's unquoted
                ' text form, True or False, rather than 1 or 0.
                strSQLQuery = strSQLQuery & ",Null," & blnBillUnderReverseCal
                strSQLQuery = strSQLQuery & ",'" & Replace(strGSTCategory, "'", "''") & "','" & Replace(strEligibility, "'", "''") & "'"
                strSQLQuery = strSQLQuery & ",'" & Replace(strRefInvNo, "'", "''") & "'"
                ' The reference invoice date is compared with the midnight default. A match sends
                ' 0. Any other date is sent as an unquoted yyyyMMdd number, for example 20240305.
                If dtRefInvDate = "#12:00:00 AM#" Then
                    strSQLQuery = strSQLQuery & ",0"
                Else
                    strSQLQuery = strSQLQuery & "," & Format(dtRefInvDate, "yyyyMMdd")
                End If
                strSQLQuery = strSQLQuery & ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST

                strSQLQuery = strSQLQuery & "," & IIf(blnKasarChanged = True, 1, 0)
                strSQLQuery = strSQLQuery & ",'" & intTotalBagQty & "'"
                strSQLQuery = strSQLQuery & ",'" & Replace(strHSNCode, "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
            ElseIf pbstrCompany = "PROF" Or pbstrCompany = "JOB" Then
                strSQLQuery = "Usp_SaveInvoice_LorlafenFA '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "','" & Replace(strBillNo, "'", "''") & "'," & fnSqlNumber(dblNetAmt) & ","
                If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strPreTaxHead, "'", "''") & "', "
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblPreTaxAmt) & ","
                If strTaxHead = "" Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strTaxHead, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblTaxAmt) & ", "

                If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strProTaxHead, "'", "''") & "',"
                End If
                ' Document types 11 and 12 always send NULL for the bill period. Other document
                ' types send the period start and end dates only when blnRegularBill is True, and
                ' NULL for both otherwise.
                If intDocID = 11 Or intDocID = 12 Then
                    strSQLQuery = strSQLQuery & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt) & ",NULL,NULL,"
                Else
                    If blnRegularBill = True Then
                        strSQLQuery = strSQLQuery & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt) & ",'" & Format(dtpBillSDate, "yyyyMMdd") & "','" & Format(dtpBillEDate, "yyyyMMdd") & "',"
                    Else
                        strSQLQuery = strSQLQuery & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt) & ",null,null,"
                    End If
                End If
                If strExciseHead = "" Or dblExciseAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strExciseHead, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblExcisePer) & "," & fnSqlNumber(dblExciseAmt) & "," & fnSqlNumber(dblCessAmt) & "," & fnSqlNumber(dblHECessAmt) & "," & fnSqlNumber(dblKKCessAmt)
                If strPreExciseHead = "" Or dblPreExciseAmt = 0 Then
                    strSQLQuery = strSQLQuery & ",'',0"
                Else
                    strSQLQuery = strSQLQuery & ",'" & Replace(strPreExciseHead, "'", "''") & "'," & fnSqlNumber(dblPreExciseAmt) & ""
                End If
                If strTaxHead2 = "" Then
                    strSQLQuery = strSQLQuery & ",Null,"
                Else
                    strSQLQuery = strSQLQuery & ",'" & Replace(strTaxHead2, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)
                strSQLQuery = strSQLQuery & ",'" & Replace(strJobNo, "'", "''") & "'"
                strSQLQuery = strSQLQuery & "," & fnSqlNumber(dblFeesDue) & "," & fnSqlNumber(dblPrevFeesDue) & "," & fnSqlNumber(dblFeesRecd) & ",'" & Replace(strInvoiceStatus, "'", "''") & "'"

                strSQLQuery = strSQLQuery & "," & blnBillUnderReverseCal
                strSQLQuery = strSQLQuery & ",'" & Replace(strGSTCategory, "'", "''") & "','" & Replace(strEligibility, "'", "''") & "'"
                strSQLQuery = strSQLQuery & ",'" & Replace(strRefInvNo, "'", "''") & "'"
                If dtRefInvDate = "#12:00:00 AM#" Then
                    strSQLQuery = strSQLQuery & ",0"
                Else
                    strSQLQuery = strSQLQuery & "," & Format(dtRefInvDate, "yyyyMMdd")
                End If
                strSQLQuery = strSQLQuery & ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST
                strSQLQuery = strSQLQuery & "," & IIf(blnKasarChanged = True, 1, 0)
                strSQLQuery = strSQLQuery & ",'" & intTotalBagQty & "'"
                strSQLQuery = strSQLQuery & ",'" & Replace(strHSNCode, "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
            Else
                ' The default form sends '' and 0 as fixed placeholders. It also places the
                ' reverse-charge flag before the second tax head, which differs from the MAH and
                ' PROF/JOB order.
                strSQLQuery = "Usp_SaveInvoice '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "','" & Replace(strBillNo, "'", "''") & "'," & fnSqlNumber(dblNetAmt) & ","
                If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strPreTaxHead, "'", "''") & "', "
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblPreTaxAmt) & ","
                If strTaxHead = "" Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strTaxHead, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblTaxAmt) & ", "

                If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                    strSQLQuery = strSQLQuery & "Null,"
                Else
                    strSQLQuery = strSQLQuery & "'" & Replace(strProTaxHead, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt)
                strSQLQuery = strSQLQuery & ",'',0"
                strSQLQuery = strSQLQuery & "," & blnBillUnderReverseCal
                If strTaxHead2 = "" Then
                    strSQLQuery = strSQLQuery & ",Null,"
                Else
                    strSQLQuery = strSQLQuery & ",'" & Replace(strTaxHead2, "'", "''") & "',"
                End If
                strSQLQuery = strSQLQuery & fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)
                strSQLQuery = strSQLQuery & ",'" & Replace(strGSTCategory, "'", "''") & "','" & Replace(strEligibility, "'", "''") & "'"
                strSQLQuery = strSQLQuery & ",'" & Replace(strRefInvNo, "'", "''") & "'"
                If dtRefInvDate = "#12:00:00 AM#" Then
                    strSQLQuery = strSQLQuery & ",0"
                Else
                    strSQLQuery = strSQLQuery & "," & Format(dtRefInvDate, "yyyyMMdd")
                End If
                strSQLQuery = strSQLQuery & ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST
                strSQLQuery = strSQLQuery & "," & IIf(blnKasarChanged = True, 1, 0)
                strSQLQuery = strSQLQuery & ",'" & intTotalBagQty & "'"
                strSQLQuery = strSQLQuery & ",'" & Replace(strHSNCode, "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
            End If
            ' Item lines are always deleted under both the original and the returned number. New
            ' lines are written only when intDocID is 11 or 18, so other document types end up
            ' with no item lines.
            If pbstrCompany <> "PROF" Or pbstrCompany = "PROF" Then
                strSQLQuery = "Execute Usp_DeleteDayBook_ItemDtl '" & Replace(strOrgSaveTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                strSQLQuery = "Execute Usp_DeleteDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                Dim strChallanNo As String = ""
                Dim strPacking As String = ""
                Dim strType As String = ""
                ' strType is P for document types 11 and 18 and S for every other type. It is
                ' passed to each item row as its type.
                If intDocID = 11 Or intDocID = 18 Then strType = "P" Else strType = "S"
                If intDocID = 11 Or intDocID = 18 Then
                    If Not DtItemDetails Is Nothing Then
                        For Each dr As DataRow In DtItemDetails.Rows()
                            ' DBNull challan and packing values become empty strings, so Replace
                            ' and concatenation below never see DBNull.
                            If Not IsDBNull(dr("ChallanNo")) Then
                                strChallanNo = dr("ChallanNo")
                            Else
                                strChallanNo = ""
                            End If
                            If Not IsDBNull(dr("Packing")) Then
                                strPacking = dr("Packing")
                            Else
                                strPacking = ""
                            End If


                            If pbstrCompany <> "PROF" Or pbstrCompany = "PROF" Then
                                strSQLQuery = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & dr("SrNo") & ", '" & Replace(strChallanNo, "'", "''") & "', "
                                ' A null challan date is sent as NULL. Otherwise it is sent as an
                                ' unquoted yyyyMMdd number.
                                If IsDBNull(dr("ChallanDt")) Then
                                    strSQLQuery = strSQLQuery & "Null,"
                                Else
                                    strSQLQuery = strSQLQuery & Format(dr("ChallanDt"), "yyyyMMdd") & ","
                                End If
                                ' Null Units are sent as 0. UpdateRate is turned into 1 or 0.
                                ' DtItemDetails must contain every column read here, including
                                ' HSNCode, GSTPer1/2 and TaxAmt1/2, or the row lookup throws and
                                ' the whole entry rolls back.
                                strSQLQuery = strSQLQuery & "'" & Replace(dr("Item"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(dr("Units")), 0, dr("Units"))) & ", " & fnSqlNumber(dr("Basic")) & "," & intLoggedCompanyID & "," & fnSqlNumber(dr("Basicfromdb")) & "," & IIf(dr("UpdateRate") = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','" & strType & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strPacking, "'", "''") & "'"
                                strSQLQuery = strSQLQuery & ",'" & Replace(dr("HSNCode"), "'", "''") & "'"
                                strSQLQuery = strSQLQuery & "," & fnSqlNumber(dr("GSTPer1")) & "," & fnSqlNumber(dr("GSTPer2"))
                                strSQLQuery = strSQLQuery & "," & fnSqlNumber(dr("TaxAmt1")) & "," & fnSqlNumber(dr("TaxAmt2"))
                                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                            Else
                                If strCompany = "P" Then
                                    strSQLQuery = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & dr("SrNo") & ", '', "
                                    strSQLQuery = strSQLQuery & "Null,"
                                    strSQLQuery = strSQLQuery & "'" & Replace(dr("Name"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(dr("Doc Qty")), 0, dr("Doc Qty"))) & ", " & fnSqlNumber(dr("Basic")) & "," & intLoggedCompanyID & "," & fnSqlNumber(dr("Basicfromdb")) & "," & IIf(dr("UpdateRate") = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','" & strType & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strPacking, "'", "''") & "'"
                                    SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                                ElseIf strCompany = "J" Then
                                    strSQLQuery = "Execute Usp_SaveDayBook_ItemDtlForNIM '" & Replace(strTransNo, "'", "''") & "', " & dr("SrNo") & ", '', null,"
                                    strSQLQuery = strSQLQuery & "'" & Replace(dr("Item"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(dr("Units")), 0, dr("Units"))) & ", " & fnSqlNumber(dr("Basic")) & "," & intLoggedCompanyID & ",0,0,'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "','" & Replace(dr("Brand"), "'", "''") & "','" & Replace(dr("Product"), "'", "''") & "','" & Replace(dr("Size"), "'", "''") & "'," & fnSqlNumber(dr("DiscPer")) & "," & fnSqlNumber(dr("DiscAmt")) & ""

                                    SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                                End If
                            End If
                        Next
                    End If
                End If
            End If
            ' Work stages are inserted only when strDoWhat is not EDIT, compared
            ' case-insensitively. No stage rows are deleted in this method, so on an edit the
            ' stored stages are left untouched.
            If pbstrCompany = "JOB" Then
                If strDoWhat.ToUpper <> "EDIT" Then
                    If Not DtWorkStages Is Nothing Then
                        If DtWorkStages.Rows.Count > 0 Then
                            For Each dr As DataRow In DtWorkStages.Rows()
                                strSQLQuery = "Execute Usp_SaveDayBookWorkStages '" & Replace(strTransNo, "'", "''") & "','" & Replace(strJobNo, "'", "''") & "'," & intLoggedCompanyID
                                strSQLQuery = strSQLQuery & "," & dr("Sr No") & "," & fnSqlNumber(dr("Per")) & ",'" & Replace(dr("Stage of Work"), "'", "''") & "'," & fnSqlNumber(dr("Per Of")) & ""
                                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                            Next
                        End If
                    End If
                End If

                ' Fees-due rows are deleted only under the returned number, not the original one,
                ' and then rewritten from DtWorkdone. An empty or missing table leaves none
                ' behind.
                strSQLQuery = "Execute Usp_DeleteDaybook_FeesDue '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                If Not DtWorkdone Is Nothing Then
                    If DtWorkdone.Rows.Count > 0 Then
                        For Each dr As DataRow In DtWorkdone.Rows()
                            strSQLQuery = "Execute Usp_SaveDayBookFeesDue '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strJobNo, "'", "''") & "',"
                            strSQLQuery = strSQLQuery & dr("Sr No") & "," & fnSqlNumber(dr("Per")) & ",'" & Replace(dr("Stage of Work"), "'", "''") & "'," & fnSqlNumber(dr("Per Of")) & "," & fnSqlNumber(dr("Amount")) & ""
                            SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                        Next
                    End If
                End If

                ' Previous-fees rows follow the same pattern: delete under the current number,
                ' then reinsert one row per DtFeesDue row. Each Invoice Date is sent as an
                ' unquoted yyyyMMdd number.
                strSQLQuery = "Execute Usp_DeleteDaybook_PrevFeesDue '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                If Not DtFeesDue Is Nothing Then
                    If DtFeesDue.Rows.Count > 0 Then
                        For Each dr As DataRow In DtFeesDue.Rows()
                            strSQLQuery = "Execute Usp_SaveDaybook_PrevFeesDue '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                            strSQLQuery = strSQLQuery & ",'" & Replace(strJobNo, "'", "''") & "','" & Replace(dr("Invoice No"), "'", "''") & "'," & Format(dr("Invoice Date"), "yyyyMMdd") & "," & fnSqlNumber(dr("Amount")) & ""
                            strSQLQuery = strSQLQuery & ",'" & Replace(dr("Remark"), "'", "''") & "'"
                            SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                        Next
                    End If
                End If
            End If

            ' Outstanding cleanup applies only to an entry that previously had a positive amount
            ' and a known party. If the entry was renumbered, the outstanding row under the old
            ' number is removed.
            If dblPrevAmt > 0 And strOrgParty <> "" Then
                If strOrgTransNo <> strTransNo Then
                    strOSQuery = "usp_DelOS '" & Replace(strOrgTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strOSQuery)
                End If
                ' Both amounts are rounded to 2 decimals before comparing. For example, previous
                ' 1000 and new 800 deletes the outstanding row and rebuilds it below. Previous
                ' 1000 and new 1200 with the same party keeps it. A change of party always deletes
                ' it.
                If Round(dblHdrAmt, 2) < Round(dblPrevAmt, 2) Or strACName <> strOrgParty Then
                    strOSQuery = "usp_DelOS '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strOSQuery)
                End If
            End If

            ' An outstanding row is inserted only for a positive header amount. It is then updated
            ' with the net, service tax, cess and KK cess figures held in the dblR fields.
            If dblHdrAmt > 0 Then
                strSQLQuery = "Execute usp_insertOS " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

                strSQLQuery = "Execute USP_UpdateOSforNetandServTax " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & "," & fnSqlNumber(dblRNetAmt) & "," & fnSqlNumber(dblRServTax) & "," & fnSqlNumber(dblRCess) & "," & fnSqlNumber(dblRKKCess)
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
            End If

            ' The party's balance is recalculated on every save, even when StrMsg already holds an
            ' error. In that case the final rollback discards the recalculation.
            Dim strSql As String = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSql)

            ' For a cash bill, a payment voucher of document type 1 settles the invoice
            ' immediately. Note that this step overwrites the class field strNarration, so the
            ' caller sees the generated narration afterwards.
            If blnCashRecd = True Then
                strNarration = "Paid AGST CASH PURCHASE Bill NO." & strBillNo
                ' Unlike the header, this date is sent as dd-MMM-yyyy in the invariant culture.
                ' strCashTransNo is the voucher number to reuse, and it is replaced by the number
                ' the procedure returns.
                strSQLQuery = "Execute USP_CallSavePaymentHdr '" & Replace(strCashTransNo, "'", "''") & "', 1, '" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & fnSqlNumber(dblHdrAmt) & ",'', "
                strSQLQuery = strSQLQuery & "NULL,"
                strSQLQuery = strSQLQuery & "NULL,"
                strSQLQuery = strSQLQuery & "'" & Replace(strNarration, "'", "''") & "', '', 0, '', 0, '" & Replace(strUserID, "'", "''") & "', " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", '" & Replace(strCashAc, "'", "''") & "'"
                strSQLQuery = strSQLQuery & ",'" & Replace(strACName, "'", "''") & "','','',"
                strSQLQuery = strSQLQuery & "null"
                strSQLQuery = strSQLQuery & "," & intGrpCompanyId & ",'" & Replace(strTransNo, "'", "''") & "',1"

                objDataset = SqlHelper.ExecuteDataset(mTrans, CommandType.Text, strSQLQuery)
                Dim strCashMsg As String = objDataset.Tables(0).Rows(0).Item("ErrMsg").ToString
                Dim intCashTrhID As Integer = objDataset.Tables(0).Rows(0).Item("Result")
                strCashTransNo = IIf(IsDBNull(objDataset.Tables(0).Rows(0).Item("Number")), "", objDataset.Tables(0).Rows(0).Item("Number"))

                ' A voucher error is reported with a C/R prefix and rolls back the invoice as
                ' well, because both share mTrans. The Finally block still closes the connection
                ' after this return.
                If strCashMsg <> "" Then
                    StrMsg = "C/R " & strCashMsg
                    blnResult = False
                    mTrans.Rollback()
                    Return blnResult
                End If

                ' The voucher gets exactly one detail line: a debit of the full header amount
                ' between the party and the cash account. Any earlier lines under that voucher
                ' number are deleted first.
                strSQLQuery = "USP_DeletePaymentEntryDtl  '" & Replace(strCashTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
                strSQLQuery = "USP_SavePaymentDtlFORMAH   '" & Replace(strCashTransNo, "'", "''") & "', 'D', "
                strSQLQuery = strSQLQuery & fnSqlNumber(dblHdrAmt) & ",'" & Replace(strACName, "'", "''") & "','" & Replace(strCashAc, "'", "''") & "','',"
                strSQLQuery = strSQLQuery & "'" & Replace(strCostCenter, "'", "''") & "'"
                strSQLQuery = strSQLQuery & ",0,0,0,0,'','',null,null,1"
                strSQLQuery = strSQLQuery & ",0,0,0,'',"
                strSQLQuery = strSQLQuery & "Null"
                strSQLQuery = strSQLQuery & "," & intLoggedCompanyID & "," & intGrpCompanyId
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

                ' Outstanding rows for the voucher are rebuilt for both sides: first the cash
                ' account, then the party.
                strOSQuery = "Execute Usp_DelOsForMAD '" & Replace(strCashTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strOSQuery)
                strSQLQuery = "Execute usp_insertOS 1 ,'" & Replace(strCashTransNo, "'", "''") & "', '" & Replace(strCashAc, "'", "''") & "', " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

                strSQLQuery = "Execute usp_insertOS 1, '" & Replace(strCashTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

                ' The voucher-to-invoice adjustment is recreated from scratch, linking the cash
                ' voucher number to the invoice number for the full header amount.
                strSQLQuery = "USP_AgDeleteDtlForMAH '" & Replace(strCashTransNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

                strSQLQuery = "Usp_AgSave  '" & Replace(strCashTransNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & fnSqlNumber(dblHdrAmt) & "," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

                ' Both affected accounts have their balances recalculated after the adjustment, so
                ' the party balance reflects the settlement.
                strSQLQuery = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)

                strSQLQuery = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strCashAc, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(mTrans, CommandType.Text, strSQLQuery)
            End If

            ' Only an empty header message commits the work. Any message from the header procedure
            ' discards every step above.
            If StrMsg <> "" Then
                blnResult = False
                mTrans.Rollback()
            Else
                blnResult = True
                mTrans.Commit()
            End If
        Catch ex As Exception
            ' The last SQL text built is logged with the error, which helps identify the failing
            ' step. The transaction is rolled back if one was started, and False is returned.
            FnLogDlError(ex, strSQLQuery, "clsDataLayer.fnSaveInvoiceEntryJob")
            If mTrans IsNot Nothing Then mTrans.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        ' The transaction object is disposed after the connection has been closed in Finally.
        If mTrans IsNot Nothing Then mTrans.Dispose()
        Return blnResult
    End Function
End Class
