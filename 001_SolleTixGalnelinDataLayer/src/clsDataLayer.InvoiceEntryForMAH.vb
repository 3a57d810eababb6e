Imports System.Data.Sql
Imports System.Data.SqlClient
Imports libDAAB
Imports System.Math
Imports SolleTix.Galnelin.Messages
Imports SolleTix.Galnelin.Messages.MGlobal

Partial Public Class clsDataLayer
    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Description  : Save & Update Invoice Entry
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Function fnSaveInvoiceEntryForMAH() As Boolean
        Dim StrQry As String
        ' One transaction wraps every statement below, so the generated bill number, the ledger
        ' lines, the invoice record, the item, packing and GRN rows and any cash receipt are
        ' committed together or rolled back together.
        Dim tran As System.Data.SqlClient.SqlTransaction
        Dim cmd As New System.Data.SqlClient.SqlCommand
        Dim ds As DataSet
        Dim i As Integer
        Dim StrQryOS As String, StrQryBal As String

        Try
            ' The connection is opened only when closed, and the Finally block always closes it,
            ' including on the early Exit Function paths inside the Try.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strOrgTransNo = strTransNo

            ' The transaction starts before the bill number is generated or checked, so a number
            ' taken here is released again if a later step rolls back.
            tran = conn.BeginTransaction("Invoice Transaction")
            ' Below code we check Duplicated Bill No 
            If intDocID <> DirectCast(clsDataLayer.DocumentID.Sales_Return, Integer) Then
                ' Sales with a blank bill number get a generated one; Sales with a typed bill
                ' number go to the duplicate check instead. Sales returns skip both checks because
                ' of the outer condition.
                If intDocID = DirectCast(DocumentID.Sales, Integer) Then
                    If strBillNo = "" Then ' We check Billno is not duplicate and New transaction
                        ' The generator is keyed by company and sales head and returns one row
                        ' with ErrMsg and InvoiceNo. Single quotes in the head are doubled so the
                        ' text literal stays intact.
                        StrQry = "Execute USP_GenerateMaxInvoiceNoForMAH " & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "'"
                        ds = SqlHelper.ExecuteDataset(tran, CommandType.Text, StrQry)
                        StrMsg = ds.Tables(0).Rows(0)("ErrMsg").ToString
                        ' A DBNull InvoiceNo becomes an empty string, so strBillNo is never DBNull
                        ' when it is later passed through Replace.
                        strBillNo = IIf(IsDBNull(ds.Tables(0).Rows(0)("InvoiceNo")) = True, "", ds.Tables(0).Rows(0)("InvoiceNo"))
                        If intDocID = DirectCast(DocumentID.Sales, Integer) Then
                            If strTransNo <> "" Then
                                ' The generated number is also copied into BillNo only when an
                                ' existing transaction is being edited and its current prefix
                                ' differs from the original prefix.
                                If strCurrent_Prefix <> strOrg_Prefix Then
                                    BillNo = IIf(IsDBNull(ds.Tables(0).Rows(0)("InvoiceNo")) = True, "", ds.Tables(0).Rows(0)("InvoiceNo"))
                                End If
                            End If
                        End If
                        ' A non-empty ErrMsg aborts the save. The function returns False because
                        ' its return value was never set, Finally closes the connection, and the
                        ' party-wise rate save at the end is not reached.
                        If StrMsg <> "" Then
                            blnResult = False
                            tran.Rollback()
                            Exit Function
                        Else
                            ' Only an existing transaction (non-blank number) calls
                            ' Usp_UpdateSalesMapping, passing intNo along with the company and
                            ' sales head.
                            If strTransNo <> "" Then
                                StrQry = "Execute Usp_UpdateSalesMapping " & intLoggedCompanyID & ",'" & Replace(strSalesHead, "'", "''") & "'," & intNo
                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                            End If
                        End If
                    Else ' Check if manual entry, if its duplicate or not
                        StrQry = "Execute USP_IsBillNoDuplicate " & intLoggedCompanyID & "," & intDocID & ",'" & Replace(strBillNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strSalesHead, "'", "''") & "'"
                        ' The scalar result is the duplicate message. If the procedure returns no
                        ' value, StrMsg becomes Nothing, and Visual Basic compares Nothing equal
                        ' to "", so the save continues.
                        StrMsg = SqlHelper.ExecuteScalar(tran, CommandType.Text, StrQry)
                        If StrMsg <> "" Then
                            blnResult = False
                            tran.Rollback()
                            Exit Function
                        End If
                    End If
                End If
                ' Debit notes never get a generated number; their bill number always goes through
                ' the same duplicate check, which also receives the document ID.
                If intDocID = DirectCast(DocumentID.Debit_Note, Integer) Then ' Check Credit Note No if duplicate
                    StrQry = "Execute USP_IsBillNoDuplicate " & intLoggedCompanyID & "," & intDocID & ",'" & Replace(strBillNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strSalesHead, "'", "''") & "'"
                    StrMsg = SqlHelper.ExecuteScalar(tran, CommandType.Text, StrQry)
                    If StrMsg <> "" Then
                        blnResult = False
                        tran.Rollback()
                        Exit Function
                    End If
                End If
            End If

            ' Save Hdr
            StrQry = "Execute Usp_SaveDayBookHdrforSales " & "'" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", " & _
                            "'" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblHdrAmt) & ", " & _
                            "'" & Replace(strBillNo, "'", "''") & "', " & _
                            "'" & dtBillDate & "', " & IIf(blnMemo = True, 1, 0) & ", '" & Replace(strNarration, "'", "''") & "', " & _
                            IIf(blnLock_Status = True, 1, 0) & ", '" & Replace(strUserID, "'", "''") & "', " & intLoggedCompanyID & ", '" & Replace(strACName, "'", "''") & "', '" & Replace(strSalesHead, "'", "''") & "'"
            ' An empty cost center is sent as an unquoted SQL Null. Otherwise it is sent as a
            ' quoted string, so the procedure receives NULL rather than ''.
            If strCostCenter = "" Then
                StrQry &= ",Null"
            Else
                StrQry &= ",'" & Replace(strCostCenter, "'", "''") & "'"
            End If
            ' The arguments are positional. Each appended piece must stay in the procedure's
            ' parameter order, or values shift into the wrong parameters.
            StrQry &= "," & dtDueDateInvoice & "," & intLoggedPeriodID & "," & intGrpCoId

            ' For a new entry strTransNo is blank, and the trans_No returned here becomes the key
            ' used by every later statement in this method.
            ds = SqlHelper.ExecuteDataset(tran, CommandType.Text, StrQry)

            StrMsg = ds.Tables(0).Rows(0)("ErrMsg").ToString
            ' strTransNo is overwritten before ErrMsg is tested. After a failed header save it
            ' therefore holds whatever number the procedure returned.
            strTransNo = ds.Tables(0).Rows(0)("trans_No")
            If StrMsg <> "" Then
                tran.Rollback()
                fnSaveInvoiceEntryForMAH = False
                Exit Function
            End If

            ' Existing day-book lines for this transaction are deleted before being re-inserted,
            ' so an edit replaces the lines instead of adding to them. This must run after the
            ' header has fixed the transaction number.
            StrQry = "Execute Usp_DeleteDaybook " & "'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

            ' Each row of dtTaxDltDt becomes one ledger line built from its ACHead, DrCr, Amount
            ' and Party Head columns. An empty table writes no lines.
            For i = 0 To dtTaxDltDt.Rows.Count - 1
                With dtTaxDltDt.Rows(i)

                    StrQry = "Execute USP_SaveDaybook " & "'" & Replace(strTransNo, "'", "''") & "', " & _
                                    "'" & Replace(.Item("ACHead"), "'", "''") & "', " & _
                                    "'" & Replace(.Item("DrCr"), "'", "''") & "', " & fnSqlNumber(.Item("Amount")) & ", " & _
                                    "'" & Replace(.Item("Party Head"), "'", "''") & "', '" & Replace(strNarration, "'", "''") & "'"

                    If strCostCenter = "" Then
                        StrQry &= ",Null"
                    Else
                        StrQry &= ",'" & Replace(strCostCenter, "'", "''") & "'"
                    End If
                    StrQry &= "," & intLoggedCompanyID & "," & intGrpCoId
                End With
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
            Next

            'end of party review
            If dblPrevAmt > 0 And strOrgParty <> "" Then
                ' When the header returned a new number, outstanding entries still stored under
                ' the original number are removed before outstanding is rebuilt for the new one.
                If strTransNo <> strOrgTransNo Then
                    StrQryOS = "usp_DelOS '" & Replace(strOrgTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQryOS)
                End If
                ' Amounts are compared after rounding to two places. For example, 100.004 against
                ' 100.001 gives 100.00 against 100.00, which is not a decrease, so the current
                ' outstanding is only dropped on a real decrease or a change of party.
                If Round(dblHdrAmt, 2) < Round(dblPrevAmt, 2) Or strACName <> strOrgParty Then
                    StrQryOS = "usp_DelOs '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQryOS)
                End If
            End If
            ' Outstanding for the invoice's party is inserted on every save, whatever happened in
            ' the previous block.
            StrQry = "Execute usp_insertOS " & intDocID & ", " & _
                            "'" & Replace(strTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID & ""
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

            ' The party's balance is recomputed only after its outstanding has been re-inserted,
            ' so it reflects this invoice.
            StrQryBal = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQryBal)

            ' Invoice detail rows are deleted only when the transaction number differs from the
            ' one passed in. When the number is unchanged, this delete does not run.
            If strOrgTransNo <> strTransNo Then
                StrQry = "Execute Usp_DeleteDayBook_Invoice " & "'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
            End If

            Dim StrParty_Head As String = "Null"
            StrQry = "Execute Usp_SaveDayBook_InvoiceForMAH  " & _
                        "'" & Replace(strTransNo, "'", "''") & "', " & _
                        "'" & Replace(strLRNO, "'", "''") & "', "
            ' The LR date is sent as a quoted yyyyMMdd string only when isLrDateChecked is set;
            ' otherwise NULL.
            If isLrDateChecked = True Then
                StrQry &= "'" & Format(dtLRDate, "yyyyMMdd") & "'"
            Else
                StrQry &= "NULL"
            End If
            StrQry &= ", '" & Replace(strDisp_Thru, "'", "''") & "', "
            StrQry &= "'" & Replace(strSalesHead, "'", "''") & "', "

            If strDiscountName = "" Or dblDiscountAmt = 0 Then
                StrQry &= "Null,"
            Else
                StrQry &= "'" & Replace(strDiscountName, "'", "''") & "', "
            End If
            StrQry &= fnSqlNumber(dblDiscountAmt) & ","

            If strPreTaxHead = "" Or dblPreTaxAmt = 0 Then
                StrQry &= "Null,"
            Else
                StrQry &= "'" & Replace(strPreTaxHead, "'", "''") & "', "
            End If
            StrQry &= fnSqlNumber(dblPreTaxAmt) & ","

            ' Unlike the discount, pre-tax and excise heads, the tax head is nulled only when
            ' empty, whatever dblTaxAmt is.
            If strTaxHead = "" Then
                StrQry &= "Null,"
            Else
                StrQry &= "'" & Replace(strTaxHead, "'", "''") & "',"
            End If
            StrQry &= "'" & Replace(strAgainstFormNo, "'", "''") & "'," & fnSqlNumber(dblTaxAmt) & ", "
            ' The pro tax head is nulled when empty or when its amount is zero; its amount is
            ' appended in the challan branch that follows.
            If strProTaxHead = "" Or dblProTaxAmt = 0 Then
                StrQry &= "Null,"
            Else
                StrQry &= "'" & Replace(strProTaxHead, "'", "''") & "',"
            End If

            ' When a challan date exists, it is parsed with Convert.ToDateTime under the current
            ' culture and sent as an unquoted yyyyMMdd number. Text that cannot be parsed throws,
            ' which the Catch turns into a rollback.
            If strChallandate = "" Then
                StrQry &= fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strChallanNo, "'", "''") & "'," & StrParty_Head & ",'" & Replace(strOrderNo, "'", "''") & "',"
            Else
                StrQry &= fnSqlNumber(dblProTaxAmt) & "," & fnSqlNumber(dblKasarAmt) & ",'" & Replace(strChallanNo, "'", "''") & "'," & Format(Convert.ToDateTime(strChallandate), "yyyyMMdd") & ",'" & Replace(strOrderNo, "'", "''") & "',"
            End If
            ' dtOrderDate equal to the nulldate value means no order date, so NULL is sent; any
            ' other date goes as an unquoted yyyyMMdd number.
            If dtOrderDate = DirectCast(nulldate, DateTime) Then
                StrQry &= "NULL"
            Else
                StrQry &= dtOrderDate.ToString("yyyyMMdd")
            End If
            StrQry &= "," & fnSqlNumber(dblDiscPer) & ","

            ' The excise head follows the same rule as the discount head: NULL when empty or when
            ' the excise amount is zero.
            If strExciseHead = "" Or dblExciseAmt = 0 Then
                StrQry &= "Null,"
            Else
                StrQry &= "'" & Replace(strExciseHead, "'", "''") & "',"
            End If

            ' Net amount, cost center, vehicle number, issue time, chapter head, cess,
            ' higher-education cess and taxable amount follow here in fixed parameter order.
            ' Numbers are formatted through fnSqlNumber; text is quoted with its quotes doubled.
            StrQry &= fnSqlNumber(dblExcisePer) & "," & fnSqlNumber(dblExciseAmt) & "," & intLoggedCompanyID & ",'" & Replace(strBillNo, "'", "''") & "', " & fnSqlNumber(dblNetAmt) & _
                " , '" & Replace(strCostCenter, "'", "''") & "','" & Replace(strVehNo, "'", "''") & "'," & fnSqlNumber(dblIssueTime) & ",'" & Replace(strChapterHead, "'", "''") & "'," & fnSqlNumber(dblCessAmt) & "," & fnSqlNumber(dblHECessAmt) & "," & fnSqlNumber(dblTaxableAmt)

            ' Excise gate-pass fields follow. dtCreditedDate is always sent as a yyyyMMdd number,
            ' with no NULL case.
            StrQry &= ",'" & Replace(strEx_GpNo, "'", "''") & "'," & fnSqlNumber(dblEx_Basic) & "," & fnSqlNumber(dblEx_BedPerc) & "," & fnSqlNumber(dblEx_Bed) & "," & fnSqlNumber(dblEx_CessPerc) & "," & _
                        fnSqlNumber(dblEx_Cess) & "," & fnSqlNumber(dblEx_HseCessPerc) & "," & fnSqlNumber(dblEX_HseCess) & "," & fnSqlNumber(dblEx_OthDuty) & ",'" & Replace(strEx_Particulars, "'", "''") & "','" & Replace(Ex_CHSHNo, "'", "''") & "','" & Replace(strPartyExcise, "'", "''") & "', " & fnSqlNumber(dblPretaxPer) & "," & Format(dtCreditedDate, "yyyyMMdd")

            ' Two fixed values, an empty string and 0, occupy their parameter slots.
            StrQry &= ",'',0"

            ' The second tax head is NULL only when empty, mirroring the first tax head.
            If strTaxHead2 = "" Then
                StrQry &= ",Null,"
            Else
                StrQry &= ",'" & Replace(strTaxHead2, "'", "''") & "',"
            End If

            StrQry &= fnSqlNumber(dblTaxAmt2) & "," & fnSqlNumber(dblTax1Per) & "," & fnSqlNumber(dblTax2Per)

            StrQry &= "," & intConsigneeId

            StrQry &= "," & blnRevChg
            StrQry &= ",'" & Replace(strGSTCategory, "'", "''") & "','" & Replace(strEligibility, "'", "''") & "'"

            StrQry &= ",'" & Replace(strRefInvNo, "'", "''") & "'"
            ' A reference invoice date equal to this midnight value is treated as no date and sent
            ' as 0; any other date goes as yyyyMMdd.
            If dtRefInvDate = CDate("#12:00:00 AM#") Then
                StrQry &= ",0"
            Else
                StrQry &= "," & Format(dtRefInvDate, "yyyyMMdd")
            End If
            StrQry &= ",'" & Replace(strReason, "'", "''") & "'," & blnIsSupplyPreGST

            StrQry &= "," & IIf(blnKasarChanged = True, 1, 0)
            ' The bag quantity is sent inside quotes, as a string.
            StrQry &= ",'" & intTotalBagQty & "'"

            StrQry &= ",'" & Replace(strHSNCode, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

            'Save Item Details

            StrQry = "Execute Usp_DeleteDayBook_ItemDtl " & "'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            ' Item rows are cleared before being rewritten, for the same replace-not-append reason
            ' as the ledger lines.
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

            ' strPkg is only assigned in the branch that reads Packing. On the Only Billing path
            ' it stays empty, so those rows always send ''.
            Dim strDtlChallanNo As String = "", strPkg As String = ""
            ' The first comparison is case-sensitive, and the second compares the upper-cased form
            ' type, so any casing of the sales-return text matches.
            If strFormType = "Only Billing" Or strFormType.ToUpper = "ONLY BILLING SALES RETURN" Then
                If DtItemDetails IsNot Nothing Then
                    For i = 0 To DtItemDetails.Rows.Count - 1
                        With DtItemDetails.Rows(i)
                            ' A DBNull ChallanNo becomes "". Without that, Replace below would
                            ' receive DBNull.
                            If Not IsDBNull(.Item("ChallanNo")) Then strDtlChallanNo = .Item("ChallanNo") Else strDtlChallanNo = ""
                            StrQry = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & .Item("SrNo") & ", '" & Replace(strDtlChallanNo, "'", "''") & "', "
                            If IsDBNull(.Item("ChallanDt")) Then
                                StrQry &= "Null,"
                            Else
                                StrQry &= Format(.Item("ChallanDt"), "yyyyMMdd") & ","
                            End If
                            ' DBNull Units become 0, and UpdateRate is turned into 1 or 0. The
                            ' literal 's' and the party name are passed to the procedure on every
                            ' row.
                            StrQry &= "'" & Replace(.Item("Item"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(.Item("Units")) = True, 0, .Item("Units"))) & ", " & fnSqlNumber(.Item("Basic")) & "," & intLoggedCompanyID & "," & fnSqlNumber(.Item("Basicfromdb")) & "," & IIf(.Item("UpdateRate") = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "','" & Replace(strPkg, "'", "''") & "'"
                            StrQry &= ",'" & Replace(.Item("HSNCode"), "'", "''") & "'"
                            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                        End With
                    Next
                End If
            Else
                ' Outside Only Billing, item rows are saved only for Sales and Debit Note
                ' documents. Other document types write no item rows here.
                If intDocID = DirectCast(DocumentID.Sales, Integer) Or intDocID = DirectCast(DocumentID.Debit_Note, Integer) Then

                    If DtItemDetails IsNot Nothing Then
                        For i = 0 To DtItemDetails.Rows.Count - 1
                            With DtItemDetails.Rows(i)
                                If Not IsDBNull(.Item("ChallanNo")) Then strDtlChallanNo = .Item("ChallanNo") Else strDtlChallanNo = ""
                                If Not IsDBNull(.Item("Packing")) Then strPkg = .Item("Packing") Else strPkg = ""
                                ' strCompany selects the column set and procedure. C uses the same
                                ' layout as Only Billing plus the packing text, P uses Name and
                                ' Doc Qty with no challan, and J uses the NIM procedure. Any other
                                ' value writes no item rows.
                                If strCompany = "C" Then
                                    StrQry = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & .Item("SrNo") & ", '" & Replace(strDtlChallanNo, "'", "''") & "', "
                                    If IsDBNull(.Item("ChallanDt")) Then
                                        StrQry &= "Null,"
                                    Else
                                        StrQry &= Format(.Item("ChallanDt"), "yyyyMMdd") & ","
                                    End If

                                    StrQry &= "'" & Replace(.Item("Item"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(.Item("Units")) = True, 0, .Item("Units"))) & ", " & fnSqlNumber(.Item("Basic")) & "," & intLoggedCompanyID & "," & fnSqlNumber(.Item("Basicfromdb")) & "," & IIf(.Item("UpdateRate") = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "','" & Replace(strPkg, "'", "''") & "'"
                                    StrQry &= ",'" & Replace(.Item("HSNCode"), "'", "''") & "'"
                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                                ElseIf strCompany = "P" Then
                                    ' The P layout sends an empty challan number, a NULL challan
                                    ' date and no HSN code.
                                    StrQry = "Execute Usp_SaveDayBook_ItemDtl '" & Replace(strTransNo, "'", "''") & "', " & .Item("SrNo") & ", '', "
                                    StrQry &= "Null,"
                                    StrQry &= "'" & Replace(.Item("Name"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(.Item("Doc Qty")) = True, 0, .Item("Doc Qty"))) & ", " & fnSqlNumber(.Item("Basic")) & "," & intLoggedCompanyID & "," & fnSqlNumber(.Item("Basicfromdb")) & "," & IIf(.Item("UpdateRate") = True, 1, 0) & ",'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "','" & Replace(strPkg, "'", "''") & "'"
                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                                ElseIf strCompany = "J" Then
                                    ' The J layout sends 0 for both the basic-from-database value
                                    ' and the update-rate flag, and adds Brand, Product, Size and
                                    ' the per-row discount percent and amount.
                                    StrQry = "Execute Usp_SaveDayBook_ItemDtlForNIM '" & Replace(strTransNo, "'", "''") & "', " & .Item("SrNo") & ", '', null,"
                                    StrQry &= "'" & Replace(.Item("Item"), "'", "''") & "', " & fnSqlNumber(IIf(IsDBNull(.Item("Units")) = True, 0, .Item("Units"))) & ", " & fnSqlNumber(.Item("Basic")) & "," & intLoggedCompanyID & ",0,0,'" & Replace(strACName, "'", "''") & "','s','" & Replace(strUserID, "'", "''") & "','" & Replace(.Item("Brand"), "'", "''") & "','" & Replace(.Item("Product"), "'", "''") & "','" & Replace(.Item("Size"), "'", "''") & "'," & fnSqlNumber(.Item("DiscPer")) & "," & fnSqlNumber(.Item("DiscAmt"))

                                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                                End If
                            End With
                        Next
                    End If
                End If

                ' For company P the GRN table is processed whenever this branch runs, regardless
                ' of document type.
                If strCompany = "P" Then
                    ' Every GRN row updates its stock header with the bill number and transaction
                    ' date. The select flag is passed as 1 or 0, so unselected rows are updated
                    ' too.
                    For i = 0 To DtGRNDetails.Rows.Count - 1
                        With DtGRNDetails.Rows(i)
                            StrQry = "Execute Usp_UpdateStock_Hdr '" & Replace(.Item("Challan No"), "'", "''") & "', " & _
                               "'" & Replace(strBillNo, "'", "''") & "', " & Format(dtTransDate, "yyyyMMdd") & ", " & intLoggedCompanyID & "," & IIf(.Item("select") = True, 1, 0) & ""
                            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                        End With
                    Next


                    ' A second pass links the selected GRN entries to this transaction and removes
                    ' the links of unselected ones, so toggling a selection on edit is reflected.
                    For i = 0 To DtGRNDetails.Rows.Count - 1
                        With DtGRNDetails.Rows(i)
                            If .Item("select") = True Then
                                StrQry = "Execute Usp_SaveDayBook_GrnDtl '" & Replace(strTransNo, "'", "''") & "', '" & Replace(.Item("ENTRY No"), "'", "''") & "'," & intLoggedCompanyID
                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                            Else
                                StrQry = "Execute Usp_DeleteDayBookGrnDtl '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID & ", '" & Replace(.Item("ENTRY No"), "'", "''") & "'"
                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                            End If
                        End With
                    Next
                End If
            End If

            ' Packing rows are rebuilt for Sales documents on either form-type path: deleted
            ' first, then re-inserted.
            If intDocID = DirectCast(clsDataLayer.DocumentID.Sales, Integer) Then
                'Save Packing wise Item Details
                StrQry = "Execute Usp_DeleteDayBook_ItemDtl_Packing " & "'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                If dtPackingBreakup IsNot Nothing Then
                    For i = 0 To dtPackingBreakup.Rows.Count - 1
                        Dim strItem As String = dtPackingBreakup.Rows(i)("Item_NAme")
                        ' The filter keeps a packing row only if an item with the same name is on
                        ' the invoice. Quotes in the name are doubled for the filter syntax, so an
                        ' item A'B becomes Item='A''B'.
                        DtItemDetails.DefaultView.RowFilter = "Item='" & Replace(strItem, "'", "''") & "'"
                        If DtItemDetails.DefaultView.ToTable.Rows.Count > 0 Then
                            With dtPackingBreakup.Rows(i)
                                StrQry = "Execute Usp_SaveDayBook_ItemDtl_Packing " & "'" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ","
                                StrQry &= .Item("DIP_SRNO") & "," & .Item("DIP_PackNo") & ",'" & Replace(.Item("DIP_Packing"), "'", "''") & "'"
                                ' DIP_Nos and DIP_TotalPiece are sent with DBNull turned into 0
                                ' but without fnSqlNumber, unlike the weight and metre columns.
                                StrQry &= ",'" & Replace(.Item("DIP_PkgType"), "'", "''") & "'," & IIf(IsDBNull(.Item("DIP_Nos")) = True, 0, .Item("DIP_Nos"))

                                StrQry &= "," & fnSqlNumber(IIf(IsDBNull(.Item("DIP_GrossWt")) = True, 0, .Item("DIP_GrossWt"))) & "," & fnSqlNumber(IIf(IsDBNull(.Item("DIP_TareWt")) = True, 0, .Item("DIP_TareWt")))
                                StrQry &= "," & fnSqlNumber(IIf(IsDBNull(.Item("DIP_NETWt")) = True, 0, .Item("DIP_NETWt"))) & "," & fnSqlNumber(IIf(IsDBNull(.Item("DIP_Mtr_Per")) = True, 0, .Item("DIP_Mtr_Per")))
                                StrQry &= "," & fnSqlNumber(IIf(IsDBNull(.Item("DIP_TotalMtr")) = True, 0, .Item("DIP_TotalMtr"))) & "," & fnSqlNumber(IIf(IsDBNull(.Item("DIP_Piece_Per")) = True, 0, .Item("DIP_Piece_Per")))
                                StrQry &= "," & IIf(IsDBNull(.Item("DIP_TotalPiece")) = True, 0, .Item("DIP_TotalPiece"))
                                StrQry &= "," & fnSqlNumber(IIf(IsDBNull(.Item("DIP_ReelWt")) = True, 0, .Item("DIP_ReelWt")))

                                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                            End With
                        End If
                        ' The filter is cleared after each row so the next iteration, and any
                        ' later user of DtItemDetails, sees all item rows.
                        DtItemDetails.DefaultView.RowFilter = ""

                    Next
                End If

            End If

            'save cash received 
            If blnCashRecd = True Then
                ' The shared strNarration field is overwritten. After a cash save it holds, for
                ' example, RECD.AGST.Bill NO.S/12 for bill S/12, not the invoice narration.
                strNarration = "RECD.AGST.Bill NO." & strBillNo
                ' A receipt header with document type 2 is saved for the full header amount. The
                ' date uses the invariant culture, so the month abbreviation is English whatever
                ' the machine's locale.
                StrQry = "Execute USP_CallSavePaymentHdr " & _
                            "'" & Replace(strCashTransNo, "'", "''") & "', " & _
                            "2, " & _
                            "'" & dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                            fnSqlNumber(dblHdrAmt) & ",'', "

                StrQry &= "NULL,"

                StrQry &= "NULL,"

                StrQry &= "'" & Replace(strNarration, "'", "''") & "', " & _
                        "'', 0, '', 0, " & _
                        "'" & Replace(strUserID, "'", "''") & "', " & _
                        "" & intLoggedCompanyID & ", " & _
                        "" & intLoggedPeriodID & ", '" & Replace(strCashAc, "'", "''") & "'"


                StrQry &= ",'" & Replace(strACName, "'", "''") & "','" & "" & "'" & ",'" & "" & "',"

                StrQry &= "null"

                StrQry &= "," & intGrpCoId & ",'" & Replace(strTransNo, "'", "''") & "',1"

                ' The procedure returns ErrMsg, the header ID in Result, and the receipt number in
                ' Number. A DBNull Number becomes "".
                ds = SqlHelper.ExecuteDataset(tran, CommandType.Text, StrQry)

                StrMsg = ds.Tables(0).Rows(0)("ErrMsg").ToString
                intTrhID = ds.Tables(0).Rows(0)("Result")
                ' The previous receipt number is kept so the code can tell whether the procedure
                ' issued a new number.
                Dim tmpCashTransNo As String = strCashTransNo
                strCashTransNo = IIf(IsDBNull(ds.Tables(0).Rows(0)("Number")) = True, "", ds.Tables(0).Rows(0)("Number"))

                ' The message is prefixed with C/R to mark a cash-receipt failure. The rollback
                ' also undoes the invoice saved above, so the invoice is not saved without its
                ' receipt.
                If StrMsg <> "" Then
                    StrMsg = "C/R " & StrMsg
                    blnResult = False
                    tran.Rollback()
                    fnSaveInvoiceEntryForMAH = blnResult
                    Exit Function
                End If

                ' Receipt detail rows are deleted and rewritten, keyed by the number just
                ' returned.
                StrQry = "USP_DeletePaymentEntryDtl  " & "'" & Replace(strCashTransNo, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

                ' One detail line, marked C, carries the header amount between the party and the
                ' cash account; the remaining positional values are fixed zeros, empties and
                ' NULLs.
                StrQry = "USP_SavePaymentDtlFORMAH   " & _
                        "'" & Replace(strCashTransNo, "'", "''") & "', " & _
                        "'" & "C" & "', "

                StrQry &= fnSqlNumber(dblHdrAmt) & ",'" & Replace(strACName, "'", "''") & "','" & Replace(strCashAc, "'", "''") & "','',"

                StrQry &= "'" & Replace(strCostCenter, "'", "''") & "'"

                StrQry &= ",0,0,0,0,'','',null,null,2"

                StrQry &= ",0,0,0,'',"

                StrQry &= "Null"

                StrQry &= "," & intLoggedCompanyID & "," & intGrpCoId
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

                ' If the receipt number changed, outstanding is removed under the old number
                ' before cash outstanding is inserted under the new one. Otherwise it is removed
                ' and re-inserted under the same number. Either way cash outstanding ends up
                ' inserted once.
                If tmpCashTransNo <> strCashTransNo Then
                    'save party OS 
                    StrQryOS = "Execute Usp_DelOsForMAD '" & Replace(tmpCashTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQryOS)

                    'save Cash OS   
                    StrQry = "Execute usp_insertOS 2 ,'" & Replace(strCashTransNo, "'", "''") & "', '" & Replace(strCashAc, "'", "''") & "', " & intLoggedCompanyID & ""
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                Else
                    'save cash OS 
                    StrQryOS = "Execute Usp_DelOsForMAD '" & Replace(strCashTransNo, "'", "''") & "'," & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQryOS)
                    'save Cash OS   
                    StrQry = "Execute usp_insertOS 2 ,'" & Replace(strCashTransNo, "'", "''") & "', '" & Replace(strCashAc, "'", "''") & "', " & intLoggedCompanyID & ""
                    SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

                End If
                'save party OS 
                StrQry = "Execute usp_insertOS 2, '" & Replace(strCashTransNo, "'", "''") & "', '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ""
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
                ' The existing adjustment for this receipt and party is removed before Usp_AgSave
                ' links the receipt to the invoice for the full header amount.
                StrQry = "USP_AgDeleteDtlForMAH '" & Replace(strCashTransNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

                StrQry = "Usp_AgSave  " & _
                       "'" & Replace(strCashTransNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strACName, "'", "''") & "'," & fnSqlNumber(dblHdrAmt) & "," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

                ' Balances of both the party and the cash account are recomputed, because the
                ' receipt changed both.
                StrQry = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)

                StrQry = "Usp_AgUpdatebalanceofSingleAC '" & Replace(strCashAc, "'", "''") & "'," & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(tran, CommandType.Text, StrQry)
            End If
            ' StrMsg here holds the header message or, when a cash receipt was saved, the receipt
            ' message. Both are empty on this path, so the transaction is committed.
            If StrMsg <> "" Then
                blnResult = False
                tran.Rollback()
            Else
                blnResult = True
                tran.Commit()
            End If
        Catch ex As Exception
            ' The log receives the last statement text that was built, which is usually the one
            ' that failed.
            FnLogDlError(ex, StrQry, "clsDataLayer.fnSaveInvoiceEntryForMAH")
            ' tran is Nothing when the failure happened before BeginTransaction, for example while
            ' opening the connection, so Rollback is called only when a transaction exists.
            If tran IsNot Nothing Then tran.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try

        If tran IsNot Nothing Then tran.Dispose()
        ' Party-wise rates are saved only after a successful commit and only when dtSalesAll has
        ' rows. This runs outside the transaction, so it cannot undo the invoice.
        If blnResult = True Then
            If dtSalesAll IsNot Nothing AndAlso dtSalesAll.Rows.Count > 0 Then
                fnSavePartyWiseRateFromSales()
            End If
        End If
        ' The return value is blnResult, which is False after any caught exception.
        fnSaveInvoiceEntryForMAH = blnResult
    End Function

End Class
