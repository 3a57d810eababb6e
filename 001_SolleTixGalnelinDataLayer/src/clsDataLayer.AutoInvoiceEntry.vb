' Computes and posts one fee invoice inside a single SQL transaction, using clsDataLayer fields
' set beforehand for the account, bill period, tax percentages and heads. A stored procedure
' suggests the bill start date and monthly rate. The amount is the rate times the inclusive month
' count, plus either the older excise and cess taxes or, when blnIsGST applies from
' dtGSTCutoffdate, two GST tax amounts and a kasar rounding line. Those lines feed a day book
' header, payment detail rows, an invoice row and outstanding records, and then the account
' balance is refreshed. The transaction commits only when the header procedure returns an empty
' ErrMsg; the outcome is left in blnResult and StrMsg, and the connection is closed at the end.
Imports System.Data.SqlClient
Imports libDAAB
Imports SolleTix.clsColumnHead.Conditions

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Returns blnResult, which is True only after a commit; on False, callers read StrMsg for the
    ''' reason. The non-positive rate check is the exception: it returns True with a message set and
    ''' nothing written.
    ''' </summary>
    Public Function fnSaveAutoInvoiceEntry() As Boolean

        Dim dsTemp As DataSet
        Dim strSQL As String
        Dim trnSave As SqlClient.SqlTransaction
        Dim i As Integer
        Dim dtTemp As DataTable = Nothing
        Dim dbAmount As Double
        Dim dr As DataRow
        Dim cmdTemp As SqlCommand = New SqlCommand
        ' Clearing strTransNo means the header procedure receives an empty number, and
        ' strTempRemTransno below captures this same empty value.
        strTransNo = ""
        strOrgTransNo = strTransNo
        Try
            ' The connection is opened here only when it is closed, but the Finally block closes
            ' it in every case, including when the caller had it open.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Every later SqlHelper call passes trnSave, so all lookups and writes run on this
            ' connection inside one transaction and are undone together on rollback.
            trnSave = conn.BeginTransaction("Invoice Transaction")

            'this is to consider any single date which is letter used as billstartdate.
            If dtpBillEDate.Month = 3 And dtpBillEDate.Day = 31 And dtpBillEDate.Year = PeriodStartDate.Year Then
                ' AC_M_Q_S_Y equal to "M" picks the monthly procedure; any other value calls the
                ' Q_S_Y procedure, which also takes strAC_M_Q_S_Y.
                If AC_M_Q_S_Y = "M" Then
                    strSQL = "Execute Usp_GetSuggestedBillStartDate_LastYear '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID & ",'" & Replace(strPrevYrDatabase, "'", "''") & "'"
                    dsTemp = SqlHelper.ExecuteDataset(trnSave, CommandType.Text, strSQL)
                Else
                    strSQL = "Execute Usp_GetSuggestedBillStartDateFor_Q_S_Y_LastYear '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID & ",'" & Replace(strAC_M_Q_S_Y, "'", "''") & "','" & Replace(strPrevYrDatabase, "'", "''") & "'"
                    dsTemp = SqlHelper.ExecuteDataset(trnSave, CommandType.Text, strSQL)
                End If
            Else
                If AC_M_Q_S_Y = "M" Then
                    strSQL = "Execute Usp_GetSuggestedBillStartDate '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID
                    dsTemp = SqlHelper.ExecuteDataset(trnSave, CommandType.Text, strSQL)
                Else
                    strSQL = "Execute Usp_GetSuggestedBillStartDateFor_Q_S_Y '" & Replace(strACName, "'", "''") & "'," & Format(dtpBillEDate, "yyyyMMdd") & "," & intLoggedCompanyID & ",'" & Replace(strAC_M_Q_S_Y, "'", "''") & "'"
                    dsTemp = SqlHelper.ExecuteDataset(trnSave, CommandType.Text, strSQL)
                End If
            End If

            ' Only the first row of the first result table is read. An empty result throws, and
            ' the Catch then rolls back and puts the exception text in StrMsg.
            dblRate = dsTemp.Tables(0).Rows(0).Item("Rate")
            ' A zero or negative rate stops here with a message and a True return, before anything
            ' is written in the open transaction.
            If dblRate <= 0 Then
                StrMsg = "Rate should be greater than 0"
                Return True
            End If


            dtpBillSDate = dsTemp.Tables(0).Rows(0).Item("StartDate")
            ' A start date later than the end date means the period is already billed, so a
            ' message is set, False is returned and nothing is written.
            If dtpBillSDate <= dtpBillEDate Then

                ' Holds strTransNo as it stands before the header save, for clearing detail and
                ' invoice rows later; since strTransNo was cleared at the start, it is empty here.
                Dim strTempRemTransno As String = strTransNo
                ' DateDiff by month counts month boundaries crossed and ignores days, and the +1
                ' makes the period inclusive: start 1 Apr and end 30 Jun give 2 + 1 = 3 months, so
                ' a rate of 1500 gives 4500.
                dbAmount = dblRate * (DateDiff(DateInterval.Month, dtpBillSDate, dtpBillEDate) + 1)
                dbAmount = Math.Round(dbAmount, 0, MidpointRounding.AwayFromZero)
                ' Math.Round without a mode rounds halves to even, unlike the AwayFromZero calls
                ' around it: 12.5 becomes 12 here but 13 in those. Example: 4500 at 12 percent
                ' excise gives 540.
                dblExciseAmt = Math.Round((dbAmount * dblExcisePer) / 100, 0)

                Dim refDate As DateTime = New DateTime(2015, 11, 15)

                ' Before refDate the cess is a percentage of the excise amount; from refDate on it
                ' is a percentage of the base amount.
                If dtTransDate < refDate Then
                    dblCessAmount = Math.Round((dblExciseAmt * dblCessPercent) / 100, 0, MidpointRounding.AwayFromZero)
                Else
                    dblCessAmount = Math.Round((dbAmount * dblCessPercent) / 100, 0, MidpointRounding.AwayFromZero)
                End If

                dblHECessAmt = Math.Round((dblExciseAmt * dblHCessPer) / 100, 0)
                'changes for kkc
                Dim refKKCDate As DateTime = New DateTime(2016, 6, 1)
                ' Transactions before refKKCDate get no KK cess, and the zeroed dblKKCessPer field
                ' is also what the invoice and any later reader see.
                If dtTransDate < refKKCDate Then
                    dblKKCessPer = 0
                End If
                dblKKCessAmt = Math.Round((dbAmount * dblKKCessPer) / 100, 0, MidpointRounding.AwayFromZero)
                ' This legacy total of base, excise, cess, HE cess and KK cess stands unless the
                ' GST branch below replaces it.
                dblHdrAmt = dblExciseAmt + dblCessAmount + dblHECessAmt + dblKKCessAmt + dbAmount
                dblHdrAmt = Math.Round(dblHdrAmt, 0, MidpointRounding.AwayFromZero)

                'Auto GST

                If blnIsGST AndAlso (dtTransDate >= dtGSTCutoffdate) Then
                    dblExciseAmt = 0
                    dblExcisePer = 0
                    dblCessPercent = 0
                    dblCessAmount = 0
                    dblHCessPer = 0
                    dblHECessAmt = 0
                    dblKKCessPer = 0
                    dblKKCessAmt = 0

                    ' dbAmount is recomputed here without the whole-number rounding applied above,
                    ' so a fractional rate keeps its fraction in the base amount.
                    dbAmount = dblRate * (DateDiff(DateInterval.Month, dtpBillSDate, dtpBillEDate) + 1)
                    ' With blnPrintLUTdtls set, both tax percentages become zero, so the total
                    ' equals the base amount before rounding.
                    If blnPrintLUTdtls = True Then

                        dblTax1Per = 0
                        dblTax2Per = 0
                    End If
                    ' Worked example: a rate of 1000.3 for one month with 9 percent each gives
                    ' taxes of 90.03 and 90.03 and a total of 1180.36. The total rounds to 1180,
                    ' so dblKasarAmt is 1180 - 1180.36 = -0.36.
                    dblTaxAmt1 = Math.Round(dbAmount * dblTax1Per / 100, 2)
                    dblTaxAmt2 = Math.Round(dbAmount * dblTax2Per / 100, 2)
                    dblHdrAmt = dbAmount + dblTaxAmt1 + dblTaxAmt2
                    Dim dblKasarcalAmt As Double = Math.Round(dblHdrAmt, 2)
                    ' dblKasarAmt is the rounded total minus the unrounded total. It is negative
                    ' when the total is rounded down and positive when it is rounded up.
                    dblKasarAmt = Math.Round(Math.Round(dblKasarcalAmt, 0, MidpointRounding.AwayFromZero) - dblKasarcalAmt, 2, MidpointRounding.AwayFromZero)
                    dblHdrAmt = Math.Round(dblKasarcalAmt, 0, MidpointRounding.AwayFromZero)

                End If


                ' A one-month period gets a FOR THE MONTH OF narration naming the end month; a
                ' longer period names both the start and end months.
                If (DateDiff(DateInterval.Month, dtpBillSDate, dtpBillEDate) + 1) = 1 Then
                    ' The professional-fees wording, which leaves the rate out, is used when the
                    ' rate has a fraction or when characters 7 to 9 of strdbname read HKM or RGP
                    ' in any case.
                    If dblRate <> Int(dblRate) Or Mid(strdbname, 7, 3).ToUpper() = "HKM" Or Mid(strdbname, 7, 3).ToUpper() = "RGP" Then
                        strNarration = "PROFESSIONAL FEES FOR THE MONTH OF " & Format(dtpBillEDate, "MMMM-yy").ToUpper
                    Else
                        strNarration = "OUR CONSULTANCY FEES FOR THE MONTH OF " & Format(dtpBillEDate, "MMMM-yy").ToUpper & " @ RS " & dblRate & "/-"
                    End If
                Else
                    If dblRate <> Int(dblRate) Or Mid(strdbname, 7, 3).ToUpper() = "HKM" Or Mid(strdbname, 7, 3).ToUpper() = "RGP" Then
                        strNarration = "PROFESSIONAL FEES FROM " & Format(dtpBillSDate, "MMMM-yy").ToUpper & " TO " & Format(dtpBillEDate, "MMMM-yy").ToUpper
                    Else
                        strNarration = "OUR CONSULTANCY FEES FROM " & Format(dtpBillSDate, "MMMM-yy").ToUpper & " TO " & Format(dtpBillEDate, "MMMM-yy").ToUpper & " @ RS " & dblRate & "/-"
                    End If

                End If

                '--------------
                dtTemp = New DataTable
                ' dtTemp lists the credit lines of the entry. The first row is the party head with
                ' the base amount and the narration, followed by one row, with an empty narration,
                ' for each applicable tax, kasar, excise or cess amount.
                With dtTemp.Columns
                    .Add("AC_Name", GetType(String))
                    .Add("Amt", GetType(Double))
                    .Add("Narration", GetType(String))
                End With

                dr = dtTemp.NewRow
                dr("AC_Name") = strPartHead
                dr("Amt") = dbAmount
                dr("Narration") = strNarration
                dtTemp.Rows.Add(dr)
                If blnIsGST AndAlso (dtTransDate >= dtGSTCutoffdate) Then
                    ' Tax rows are added only for positive amounts, but the kasar row is added for
                    ' any non-zero amount, negative ones included.
                    If dblTaxAmt1 > 0 Then
                        dr = dtTemp.NewRow
                        dr("AC_Name") = strTaxHead
                        dr("Amt") = dblTaxAmt1
                        dr("Narration") = ""
                        dtTemp.Rows.Add(dr)
                    End If
                    If dblTaxAmt2 > 0 Then
                        dr = dtTemp.NewRow
                        dr("AC_Name") = strTaxHead2
                        dr("Amt") = dblTaxAmt2
                        dr("Narration") = ""
                        dtTemp.Rows.Add(dr)
                    End If

                    If dblKasarAmt <> 0 Then
                        dr = dtTemp.NewRow
                        dr("AC_Name") = strKasarHead
                        dr("Amt") = dblKasarAmt
                        dr("Narration") = ""
                        dtTemp.Rows.Add(dr)
                    End If
                End If
                ' After the GST branch these legacy amounts are all zero, so these rows appear
                ' only on the pre-GST path.
                If dblExciseAmt > 0 Then
                    dr = dtTemp.NewRow
                    dr("AC_Name") = strExciseHead
                    dr("Amt") = dblExciseAmt
                    dr("Narration") = ""
                    dtTemp.Rows.Add(dr)
                End If
                If dblCessAmount > 0 Then
                    dr = dtTemp.NewRow
                    dr("AC_Name") = strCessAccount
                    dr("Amt") = dblCessAmount
                    dr("Narration") = ""
                    dtTemp.Rows.Add(dr)
                End If
                If dblKKCessAmt > 0 Then
                    dr = dtTemp.NewRow


                    dr("AC_Name") = strKKCessHead
                    dr("Amt") = dblKKCessAmt
                    dr("Narration") = ""
                    dtTemp.Rows.Add(dr)
                End If
                If dblHECessAmt > 0 Then
                    dr = dtTemp.NewRow
                    dr("AC_Name") = strHECessAccount
                    dr("Amt") = dblHECessAmt
                    dr("Narration") = ""
                    dtTemp.Rows.Add(dr)
                End If
                '--------------
                strSQL = "Execute  Usp_GenerateBillNoForAutoBilling  " & intDocID & "," & intLoggedCompanyID
                ' The bill number is produced by a procedure inside the transaction from intDocID
                ' and the company ID, and is then used in both the header and the invoice row.
                strBillNo = SqlHelper.ExecuteScalar(trnSave, CommandType.Text, strSQL)

                ' The header carries the rounded total dblHdrAmt. The procedure returns ErrMsg,
                ' Result and Number in the first row of its result.
                strSQL = "Execute Usp_CallSaveDayBookHdr_LorlafenFA  '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblHdrAmt) & ", " _
                  & "'" & Replace(strbankname, "'", "''") & "', " _
                  & "'" & Replace(strPlace, "'", "''") & "', " _
                  & "'" & Replace(strBillNo, "'", "''") & "', "

                ' An empty cheque date is sent as NULL. Other dates are formatted with the
                ' invariant culture, so the month abbreviation is English whatever the machine's
                ' locale.
                If dtChqDate = "" Then
                    strSQL = strSQL & "NULL,"
                Else
                    strSQL = strSQL & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If
                If dtChqClDate = "" Then
                    strSQL = strSQL & "NULL,"
                Else
                    strSQL = strSQL & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                End If

                ' Booleans are sent as 1 or 0 through IIf, and the first parameter in this part is
                ' an empty string literal.
                strSQL = strSQL & "'', '" & Replace(strPaidTo, "'", "''") & "', " &
                IIf(blnMemo, 1, 0) & ", '" &
                Replace(strAuditRemark, "'", "''") & "', '" &
                Replace(strACName, "'", "''") & "', " &
                intLoggedCompanyID & ", " &
                intGrpCompanyId & ", " &
                IIf(blnLock_Status, 1, 0) & ", " &
                IIf(blnIsSystemEntry, 1, 0) & ", '" &
                Replace(strUserID, "'", "''") & "','" &
                       Replace(strGrTransNo, "'", "''") & "'," &
                        IIf(blnACPayeeOnly, 1, 0) & ",'" & Replace(strSupportDoc, "'", "''") & "'," & fnSqlNumber(dblRate) & ", '" & Replace(strChqNo, "'", "''") & "' "
                dsTemp = SqlHelper.ExecuteDataset(trnSave, CommandType.Text, strSQL)
                ' A non-empty ErrMsg does not stop the writes that follow, but it triggers the
                ' rollback at the end.
                StrMsg = dsTemp.Tables(0).Rows(0).Item("ErrMsg").ToString
                intTrhID = dsTemp.Tables(0).Rows(0).Item("Result")
                ' A NULL Number leaves strTransNo empty, which skips the detail deletes below.
                strTransNo = IIf(IsDBNull(dsTemp.Tables(0).Rows(0).Item("Number")), "", dsTemp.Tables(0).Rows(0).Item("Number"))

                'Deleting added entries
                If strTransNo <> "" Then
                    ' Detail rows for both the earlier number and the returned number are cleared
                    ' before the loop inserts fresh ones, so saving again under the same number
                    ' does not duplicate lines.
                    strSQL = "USP_DeletePaymentEntryDtl  '" & Replace(strTempRemTransno, "'", "''") & "'," & intLoggedCompanyID & ""
                    SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)
                    strSQL = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                    SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)
                End If
                With dtTemp
                    Dim strDC As String = "C"
                    ' Each dtTemp row becomes one payment detail row. The kasar row is a debit
                    ' when its amount is negative and a credit otherwise, every other row is a
                    ' credit, and the amount is passed with its sign.
                    For i = 0 To .Rows.Count - 1
                        With .Rows(i)
                            If dtTemp.Rows(i).Item("Ac_Name") = strKasarHead And dtTemp.Rows(i).Item("Amt") > 0 Then
                                strDC = "C"
                            ElseIf dtTemp.Rows(i).Item("Ac_Name") = strKasarHead And dtTemp.Rows(i).Item("Amt") < 0 Then
                                strDC = "D"
                            Else
                                strDC = "C"
                            End If
                            strSQL = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "','" & strDC & "',"
                            strSQL = strSQL & fnSqlNumber(.Item("Amt")) & ",'" & Replace(.Item("Ac_Name"), "'", "''") & "','" & Replace(strACName, "'", "''") & "','" & Replace(.Item("Narration"), "'", "''") & "','" & Replace(strCostCenter, "'", "''") & "'," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                            ' The remaining positional parameters are fixed zeros, empty strings
                            ' and a NULL.
                            strSQL = strSQL & ", 0,0,0,0,'','', "
                            strSQL = strSQL & "Null"
                            strSQL = strSQL & ",'',0,0,0,0,0,'' "
                            SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)
                        End With
                    Next
                End With

                ' Invoice rows are removed before Usp_SaveInvoice_LorlafenFA writes the invoice for
                ' the same number.
                strSQL = "Usp_DelInvoice  '" & Replace(strTempRemTransno, "'", "''") & "'," & intLoggedCompanyID & ""
                SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)
                strSQL = "Usp_DelInvoice  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
                SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)

                ' dbAmount is the rounded base amount on the legacy path, but on the GST path it
                ' holds the unrounded value computed in that branch.
                strSQL = "Usp_SaveInvoice_LorlafenFA '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strPartHead, "'", "''") & "','" & Replace(strBillNo, "'", "''") & "'," & fnSqlNumber(dbAmount) & ","
                ' strPreTaxHead and strProTaxHead go as NULL when the head is empty or its amount
                ' is zero, while the matching amounts are sent either way.
                If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                    strSQL = strSQL & "Null,"
                Else
                    strSQL = strSQL & "'" & Replace(strPreTaxHead, "'", "''") & "', "
                End If
                strSQL = strSQL & fnSqlNumber(dblPreTaxAmt) & ","

                If strTaxHead = "" Then
                    strSQL = strSQL & "Null,"
                Else
                    strSQL = strSQL & "'" & Replace(strTaxHead, "'", "''") & "',"
                End If
                strSQL = strSQL & fnSqlNumber(dblTaxAmt1) & ", "
                If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                    strSQL = strSQL & "Null,"
                Else
                    strSQL = strSQL & "'" & Replace(strProTaxHead, "'", "''") & "',"
                End If
                strSQL = strSQL & fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt) & ",'" & Format(dtpBillSDate, "yyyyMMdd") & "','" & Format(dtpBillEDate, "yyyyMMdd") & "','" & Replace(strExciseHead, "'", "''") & "'," & fnSqlNumber(dblExcisePer) & "," & fnSqlNumber(dblExciseAmt) & "," & fnSqlNumber(dblCessAmount) & "," & fnSqlNumber(dblHECessAmt) & "," & fnSqlNumber(dblKKCessAmt)
                ' Unlike the other optional heads, an absent pre-excise head is sent as an empty
                ' string with amount 0 rather than NULL.
                If strPreExciseHead = "" Or dblPreExciseAmt = 0 Then   'added on 18.01.05
                    strSQL = strSQL & ",'',0"
                Else
                    strSQL = strSQL & ",'" & Replace(strPreExciseHead, "'", "''") & "'," & fnSqlNumber(dblPreExciseAmt) & ""
                End If
                If strTaxHead2 = "" Then
                    strSQL = strSQL & ",Null,"
                Else
                    strSQL = strSQL & ",'" & Replace(strTaxHead2, "'", "''") & "',"
                End If
                strSQL = strSQL & fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)                 'added on 22.06.05
                strSQL = strSQL & ",'" & Replace(strJobNo, "'", "''") & "'"
                strSQL = strSQL & "," & fnSqlNumber(dblFeesDue) & "," & fnSqlNumber(dblPrevFeesDue) & "," & fnSqlNumber(dblFeesRecd) & ",'" & Replace(strInvoiceStatus, "'", "''") & "'" 'added on 23.04.2007
                strSQL = strSQL & "," & blnBillUnderReverseCal
                strSQL = strSQL & ",'" & Replace(strGSTCategory, "'", "''") & "','" & Replace(strEligibility, "'", "''") & "'"
                strSQL = strSQL & ",'" & Replace(strRefInvNo, "'", "''") & "'"

                ' When dtRefInvDate matches this literal, 0 is sent for the reference invoice
                ' date; otherwise the date goes as an unquoted yyyyMMdd number.
                If dtRefInvDate = "#12:00:00 AM#" Then
                    strSQL = strSQL & ",0"
                Else
                    strSQL = strSQL & "," & Format(dtRefInvDate, "yyyyMMdd")
                End If
                strSQL = strSQL & ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST
                strSQL = strSQL & "," & IIf(blnKasarChanged, 1, 0)
                ' intTotalBagQty is sent inside quotes, as a string literal.
                strSQL = strSQL & ",'" & intTotalBagQty & "'"
                strSQL = strSQL & ",'" & Replace(strHSNCode, "'", "''") & "'"                       'added on 16.01.2009

                SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)

                ' The existing outstanding record for this number is removed first when a previous
                ' amount and party are known and either the new total is lower or the party has
                ' changed.
                If dblPrevAmt > 0 And strOrgParty <> "" Then
                    If (Math.Round(dblHdrAmt, 2) < Math.Round(dblPrevAmt, 2)) Or (strACName <> strOrgParty) Then
                        strSQL = "usp_DelOS '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                        SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)
                    End If
                End If
                'If any bill amount genrated update OS. if bill amount is 0 then no need to update OS
                If dblHdrAmt > 0 Then

                    strSQL = "Execute usp_insertOS " & intDocID & ", " & "'" & Replace(strTransNo, "'", "''") & "', " _
                             & "'" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)

                    ' to update service tax/ no taxes in OS for the above inserted OS.
                    dbAmount = dblRate * (DateDiff(DateInterval.Month, dtpBillSDate, dtpBillEDate) + 1)

                    ' The outstanding record is then updated with the base amount (rate times
                    ' months, unrounded), the excise, the cess plus HE cess as one figure, and the
                    ' KK cess.
                    strSQL = "Execute USP_UpdateOSforNetandServTax " & intDocID & ", " & "'" & Replace(strTransNo, "'", "''") & "', " _
                             & "'" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & "," & fnSqlNumber(dbAmount) & "," & fnSqlNumber(dblExciseAmt) & "," & fnSqlNumber(dblCessAmount + dblHECessAmt) & "," & fnSqlNumber(dblKKCessAmt)
                    SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)
                End If

                ' The account balance is refreshed on every path that reaches here; the commit or
                ' rollback that follows decides whether the refresh stands.
                strSQL = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(trnSave, CommandType.Text, strSQL)

                ' Only an ErrMsg from the header procedure causes a rollback here; exceptions
                ' thrown by any call go to the Catch instead.
                If StrMsg <> "" Then
                    blnResult = False
                    trnSave.Rollback()
                Else
                    blnResult = True
                    trnSave.Commit()
                End If
            Else
                ' If billenddate <  nextbillsdate , message will apear and user has to provide invoicse amount manually.
                StrMsg = "Bill is already made upto" & Format(dtpBillEDate, "dd/MM/yyyy").ToString
                blnResult = False
                trnSave.Rollback()
            End If

        Catch Exp As Exception
            ' trnSave is tested for Nothing because an exception before BeginTransaction leaves it
            ' unset.
            If trnSave IsNot Nothing Then trnSave.Rollback()
            blnResult = False
            StrMsg = Exp.Message.ToString

        Finally
            conn.Close()
        End Try
        If trnSave IsNot Nothing Then trnSave.Dispose()
        Return blnResult

    End Function

End Class
