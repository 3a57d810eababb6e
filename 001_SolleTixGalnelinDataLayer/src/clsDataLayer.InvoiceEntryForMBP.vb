Imports libDAAB
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Saves one invoice entry in a single transaction, in this order: bill number, header,
    ''' day-book lines, invoice detail, item and GRN details, an optional cash receipt, outstanding
    ''' entries and the party balance. It returns blnResult. Along the way it writes back
    ''' strTransNo, strBillNo, strCashTransNo and intTrhID. When a procedure reports an error,
    ''' StrMsg holds that message.
    ''' </summary>
    Public Function fnSaveInvoiceEntryforMBP() As Boolean

        Dim sqlCmd As New SqlCommand
        Dim SqlTrans As SqlTransaction
        Dim ds As DataSet
        Dim strDqry As String
        Dim strDelQry As String
        Dim strBalQry As String
        Dim strGrpCode As String
        Dim dr As DataRow

        Try

            ' The connection is opened here only if closed. The Finally block closes it on every
            ' path, including the early Exit Function and Return paths.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Keeps the number as it was before the save, because the header procedure's trans_No
            ' overwrites strTransNo. The outstanding clean-up later compares the two to find an
            ' entry whose number changed.
            strOrgTransNo = strTransNo


            ' Every later command runs on SqlTrans, so a reported error or an exception undoes the
            ' whole save.
            SqlTrans = conn.BeginTransaction("Invoice Transaction")

            ' A bill number is generated or checked only when intDocID is 10; every other document
            ' type goes straight to the header save.
            If intDocID <> 11 Then
                If intDocID = 10 Then
                    ' An empty strBillNo means the next number is generated for the sales head. A
                    ' given number is checked for duplicates instead.
                    If strBillNo = "" Then
                        strDqry = "Execute USP_GenerateMaxInvoiceNo " & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "'"
                        ds = SqlHelper.ExecuteDataset(SqlTrans, CommandType.Text, strDqry)
                        StrMsg = ds.Tables(0).Rows(0)("ErrMsg").ToString()
                        ' A DBNull InvoiceNo leaves strBillNo empty rather than throwing.
                        strBillNo = IIf(IsDBNull(ds.Tables(0).Rows(0)("InvoiceNo")), "", ds.Tables(0).Rows(0)("InvoiceNo"))
                        If intDocID = 10 Then
                            If strTransNo <> "" Then
                                ' When an existing entry is re-saved under a different prefix,
                                ' BillNo also takes the newly generated number.
                                If strCurrent_Prefix <> strOrg_Prefix Then
                                    BillNo = IIf(IsDBNull(ds.Tables(0).Rows(0)("InvoiceNo")), "", ds.Tables(0).Rows(0)("InvoiceNo"))
                                End If
                            End If
                        End If
                        ' Any text in ErrMsg rolls back and leaves with blnResult False, before
                        ' the header is touched.
                        If StrMsg <> "" Then
                            blnResult = False
                            SqlTrans.Rollback()
                            Exit Function
                        ElseIf strTransNo <> "" Then
                            ' Only an existing entry (non-empty strTransNo) that received a
                            ' generated number has its sales mapping updated with intNo.
                            strDqry = "Execute Usp_UpdateSalesMapping " & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "'," & intNo
                            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
                        End If
                    Else

                        strDqry = "Execute USP_IsBillNoDuplicate " & intLoggedCompanyID & "," & intDocID & ",'" & Replace(strBillNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strSalesHead, "'", "''") & "'"
                        ' Any non-empty returned text counts as a rejection. A Nothing result
                        ' compares equal to "" in VB, so it passes.
                        StrMsg = SqlHelper.ExecuteScalar(SqlTrans, CommandType.Text, strDqry)
                        If StrMsg <> "" Then
                            blnResult = False
                            SqlTrans.Rollback()
                            Exit Function
                        End If
                    End If
                End If
            End If
            strGrpCode = strTransNo

            ' The transaction date goes as yyyyMMdd text, blnMemo and blnLock_Status as 1 or 0,
            ' and every text value has its quotes doubled. Arguments are positional, so their
            ' order must match the procedure.
            strDqry = "Execute Usp_SaveDayBookHdrforSales '" & Replace(strTransNo, "'", "''") & "', " &
                           intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblHdrAmt) & ", '" & Replace(strBillNo, "'", "''") & "', '" & dtBillDate & "', " & IIf(blnMemo, 1, 0) & ", '" & Replace(strNarration, "'", "''") & "', " & IIf(blnLock_Status = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "', " & intLoggedCompanyID & ", '" & Replace(strACName, "'", "''") & "', '" & Replace(strSalesHead, "'", "''") & "'"

            ' An empty cost centre is sent as SQL Null, not as an empty string.
            If strCostCenter = "" Then
                strDqry = strDqry & ",Null"
            Else
                strDqry = strDqry & ",'" & Replace(strCostCenter, "'", "''") & "'"
            End If

            strDqry = strDqry & "," & dtDueDateInvoice & "," & intLoggedPeriodID & "," & intGrpCoId

            Dim dsData = SqlHelper.ExecuteDataset(SqlTrans, CommandType.Text, strDqry)


            ' Both values are read from the first row. The procedure must return at least one row,
            ' or the indexing throws into the Catch.
            StrMsg = dsData.Tables(0).Rows(0)("ErrMsg").ToString()

            ' For a new entry this is the number the procedure assigned. Every statement below is
            ' keyed on it.
            strTransNo = dsData.Tables(0).Rows(0)("trans_No")

            ' A header error rolls back and returns False directly.
            If StrMsg <> "" Then
                SqlTrans.Rollback()
                Return False

            End If

            ' Existing day-book lines for the number are deleted before reinsertion, so a re-save
            ' replaces the lines instead of adding to them.
            strDqry = "Execute Usp_DeleteDaybook '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)


            ' Each dtTaxDltDt row becomes one day-book line built from ACHead, DrCr, Amount and
            ' Party Head. The narration and cost centre are shared by all lines, and an empty
            ' table writes no lines.
            For i = 0 To dtTaxDltDt.Rows.Count - 1
                dr = dtTaxDltDt.Rows(i)
                strDqry = "Execute USP_SaveDaybook '" & Replace(strTransNo, "'", "''") & "', '" & Replace(dr("ACHead"), "'", "''") & "', '" & Replace(dr("DrCr"), "'", "''") & "', " & fnSqlNumber(dr("Amount")) & ", '" & Replace(dr("Party Head"), "'", "''") & "', '" & Replace(strNarration, "'", "''") & "'"

                If strCostCenter = "" Then
                    strDqry = strDqry & ",Null"
                Else
                    strDqry = strDqry & ",'" & Replace(strCostCenter, "'", "''") & "'"
                End If

                strDqry = strDqry & "," & intLoggedCompanyID & "," & intGrpCoId
                dr = Nothing
                SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)

            Next

            ' Invoice detail follows the same delete-then-insert pattern as the day-book lines.
            strDqry = "Execute Usp_DeleteDayBook_Invoice '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
            strDqry = "Execute Usp_SaveDayBook_Invoice '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strLRNO, "'", "''") & "', "
            ' The LR date is sent only when isLrDateChecked; otherwise it is NULL.
            If isLrDateChecked Then
                strDqry += "'" & Format(dtLRDate, "yyyyMMdd") & "'"
            Else
                strDqry += "NULL"
            End If

            strDqry += ", '" & Replace(strDisp_Thru, "'", "''") & "', "
            strDqry += "'" & Replace(strSalesHead, "'", "''") & "', "
            ' The head name becomes Null when either the name is empty or the amount is 0, but the
            ' amount is still sent. For example, name Trade with amount 0 yields "Null,0,".
            If strDiscountName = "" Or dblDiscountAmt = 0 Then
                strDqry += "Null,"
            Else
                strDqry += "'" & Replace(strDiscountName, "'", "''") & "', "
            End If

            strDqry += fnSqlNumber(dblDiscountAmt) & ","

            If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                strDqry += "Null,"
            Else
                strDqry += "'" & Replace(strPreTaxHead, "'", "''") & "', "
            End If

            strDqry += fnSqlNumber(dblPreTaxAmt) & ","

            ' Unlike the other heads, the tax head is nulled only when its name is empty, whatever
            ' dblTaxAmt is.
            If strTaxHead = "" Then
                strDqry += "Null,"
            Else
                strDqry += "'" & Replace(strTaxHead, "'", "''") & "',"
            End If

            strDqry += "'" & Replace(strAgainstFormNo, "'", "''") & "'," & fnSqlNumber(dblTaxAmt) & ", "

            If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                strDqry += "Null,"
            Else
                strDqry += "'" & Replace(strProTaxHead, "'", "''") & "',"
            End If
            ' After kasar come two fixed arguments ('' and 0), then the order number. The order
            ' date follows unquoted as a yyyyMMdd digit string, then the discount percent.
            strDqry += fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'',0" & ",'" & Replace(strOrderNo, "'", "''") & "'," & dtOrderDate.ToString("yyyyMMdd") & "," & fnSqlNumber(dblDiscPer) & ","

            If strExciseHead = "" Or dblExciseAmt = 0 Then
                strDqry += "Null,"
            Else
                strDqry += "'" & Replace(strExciseHead, "'", "''") & "',"
            End If

            ' Here an empty cost centre is sent as '' text, whereas the header and day-book calls
            ' send Null.
            strDqry += fnSqlNumber(dblExcisePer) & "," & fnSqlNumber(dblExciseAmt) & "," & intLoggedCompanyID & ",'" & Replace(strBillNo, "'", "''") & "', " & fnSqlNumber(dblNetAmt) & " , '" & Replace(strCostCenter, "'", "''") & "'," & fnSqlNumber(dblTaxableAmt)


            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)


            ' Item details are always deleted, but they are reinserted only for intDocID 10. For
            ' other document types the entry is left with none.
            strDqry = "Execute Usp_DeleteDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)

            If intDocID = 10 Then
                If DtItemDetails IsNot Nothing Then

                    For i = 0 To DtItemDetails.Rows.Count - 1

                        dr = DtItemDetails.Rows(i)
                        ' strCompany selects the row layout. C reads ChallanNo, ChallanDt, Item
                        ' and Units. P reads Name and Doc Qty, with an empty challan and Null
                        ' date. J calls a separate procedure with Brand, Product, Size and
                        ' discounts. Any other value inserts nothing.
                        If strCompany = "C" Then
                            strDqry = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & dr("SrNo") & ", '" & Replace(dr("ChallanNo"), "'", "''") & "', "
                            ' A DBNull challan date is sent as Null; otherwise it goes as unquoted
                            ' yyyyMMdd digits.
                            If IsDBNull(dr("ChallanDt")) Then
                                strDqry += "Null,"
                            Else
                                strDqry += Format(dr("ChallanDt"), "yyyyMMdd") & ","
                            End If
                            ' A DBNull Units value is sent as 0, and UpdateRate True as 1.
                            strDqry += "'" & Replace(dr("Item"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(dr("Units")), 0, dr("Units"))) & ", " & fnSqlNumber(dr("Basic")) & "," & intLoggedCompanyID & "," & fnSqlNumber(dr("Basicfromdb")) & "," & IIf(dr("UpdateRate") = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "',''"
                            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
                        ElseIf strCompany = "P" Then
                            strDqry = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & dr("SrNo") & ", '', "
                            strDqry += "Null,"
                            strDqry += "'" & Replace(dr("Name"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(dr("Doc Qty")), 0, dr("Doc Qty"))) & ", " & fnSqlNumber(dr("Basic")) & "," & intLoggedCompanyID & "," & fnSqlNumber(dr("Basicfromdb")) & "," & IIf(dr("UpdateRate") = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "',''"
                            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
                        ElseIf strCompany = "J" Then
                            strDqry = "Execute Usp_SaveDayBook_ItemDtlForNIM '" & Replace(strTransNo, "'", "''") & "', " & dr("SrNo") & ", '', null,"
                            strDqry += "'" & Replace(dr("Item"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(dr("Units")), 0, dr("Units"))) & ", " & fnSqlNumber(dr("Basic")) & "," & intLoggedCompanyID & ",0,0,'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "','" & Replace(dr("Brand"), "'", "''") & "','" & Replace(dr("Product"), "'", "''") & "','" & Replace(dr("Size"), "'", "''") & "'," & fnSqlNumber(dr("DiscPer")) & "," & fnSqlNumber(dr("DiscAmt"))
                            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
                        End If
                        dr = Nothing
                    Next

                End If

                ' DtGRNDetails is read without a Nothing check, so it must be set whenever
                ' strCompany is P.
                If strCompany = "P" Then
                    ' The first pass updates the stock header of every listed challan with the
                    ' bill number and its select flag, whether it is selected or not.
                    For i = 0 To DtGRNDetails.Rows.Count - 1
                        dr = DtGRNDetails.Rows(i)
                        strDqry = "Execute Usp_UpdateStock_Hdr '" & Replace(dr("Challan No"), "'", "''") & "', '" & Replace(strBillNo, "'", "''") & "', " & Format(dtTransDate, "yyyyMMdd") & ", " & intLoggedCompanyID & "," & IIf(dr("select") = True, 1, 0) & ""
                        SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
                        dr = Nothing
                    Next

                    ' The second pass links each selected GRN entry to this transaction and
                    ' removes the link for each unselected one.
                    For i = 0 To DtGRNDetails.Rows.Count - 1
                        dr = DtGRNDetails.Rows(i)
                        If dr("select") = True Then
                            strDqry = "Execute Usp_SaveDayBook_GrnDtl '" & Replace(strTransNo, "'", "''") & "', '" & Replace(dr("ENTRY No"), "'", "''") & "'," & intLoggedCompanyID
                            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
                        Else
                            strDqry = "Execute Usp_DeleteDayBookGrnDtl '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID & ", '" & Replace(dr("ENTRY No"), "'", "''") & "'"
                            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
                        End If
                        dr = Nothing
                    Next
                End If

            End If

            ' A cash receipt for the full dblHdrAmt is created inside the same transaction. Note
            ' that the strNarration field stays overwritten with the receipt narration after the
            ' call.
            If blnCashRecd Then
                strNarration = "RECD.AGST.Bill NO." & strBillNo
                ' This procedure takes the date as dd-MMM-yyyy in the invariant culture, not
                ' yyyyMMdd. The invoice's strTransNo and 1 are passed last.
                strDqry = "Execute USP_CallSavePaymentHdr '" & Replace(strCashTransNo, "'", "''") & "', 2, '" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & fnSqlNumber(dblHdrAmt) & ",'', "
                strDqry = strDqry & "NULL,"
                strDqry = strDqry & "NULL,"
                strDqry = strDqry & "'" & Replace(strNarration, "'", "''") & "', '', 0, '', 0, '" & Replace(strUserID, "'", "''") & "', " & intLoggedCompanyID & ", " & intLoggedPeriodID & ", '" & Replace(strCashAc, "'", "''") & "'"
                strDqry = strDqry & ",'" & Replace(strACName, "'", "''") & "','','',"
                strDqry = strDqry & "null"
                strDqry = strDqry & "," & intGrpCoId & ",'" & Replace(strTransNo, "'", "''") & "',1"

                dsData = SqlHelper.ExecuteDataset(SqlTrans, CommandType.Text, strDqry)
                StrMsg = dsData.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsData.Tables(0).Rows(0)("Result")
                ' A DBNull Number leaves strCashTransNo empty.
                strCashTransNo = IIf(IsDBNull(dsData.Tables(0).Rows(0)("Number")), "", dsData.Tables(0).Rows(0)("Number"))
                If StrMsg <> "" Then
                    ' The "C/R " prefix lets the caller tell a receipt failure from an invoice
                    ' failure.
                    StrMsg = "C/R " & StrMsg
                    blnResult = False
                    SqlTrans.Rollback()
                    Return blnResult
                End If

                ' The receipt detail is deleted and rewritten under the receipt number, so a
                ' re-save keeps a single detail line.
                strDqry = "USP_DeletePaymentEntryDtlforMBP '" & Replace(strCashTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)

                strDqry = "USP_SavePaymentDtlforMBP  '" & Replace(strCashTransNo, "'", "''") & "', 'C', "
                strDqry = strDqry & fnSqlNumber(dblHdrAmt) & ",'" & Replace(strACName, "'", "''") & "','" & Replace(strCashAc, "'", "''") & "','','" & Replace(strCostCenter, "'", "''") & "'"
                strDqry = strDqry & ",0,0,0,0,'','',null,null,2"
                strDqry = strDqry & ",0,0,0,'',"
                strDqry = strDqry & "Null"


                strDqry = strDqry & "," & intLoggedCompanyID & "," & intGrpCoId
                SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)

            End If

            ' This runs only when the entry had an earlier amount and party, meaning it is being
            ' edited.
            If dblPrevAmt > 0 And strOrgParty <> "" Then

                ' When the header save changed the number, the outstanding entry under the old
                ' number is removed.
                If strOrgTransNo <> strTransNo Then
                    strDelQry = "usp_DelOS '" & Replace(strOrgTransNo, "'", "''") & "' ," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDelQry)
                End If

                ' Amounts are compared after rounding to 2 places. For example, 1000.004 against
                ' 1000.001 both round to 1000.00, so the outstanding entry is kept unless the
                ' party changed.
                If Math.Round(dblHdrAmt, 2) < Math.Round(dblPrevAmt, 2) Or strACName <> strOrgParty Then
                    strDelQry = "usp_DelOS '" & Replace(strTransNo, "'", "''") & "' ," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDelQry)
                End If
            End If

            ' A zero or negative amount creates no outstanding entry.
            If dblHdrAmt > 0 Then
                strDqry = "Execute usp_insertOS " & intDocID & ", '" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & ""
                SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strDqry)
            End If

            ' The party's balance is recomputed last, after every posting that affects it.
            strBalQry = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(SqlTrans, CommandType.Text, strBalQry)

            If StrMsg <> "" Then
                blnResult = False
                SqlTrans.Rollback()
            Else
                blnResult = True
                SqlTrans.Commit()
            End If

        Catch ex As Exception
            ' The exception is logged with the last statement held in strDqry. The rollback runs
            ' only if the transaction was begun.
            FnLogDlError(ex, strDqry, "clsDataLayer.fnSaveInvoiceEntryforMBP")
            If SqlTrans IsNot Nothing Then SqlTrans.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try

        If SqlTrans IsNot Nothing Then SqlTrans.Dispose()
        Return blnResult

    End Function

End Class
