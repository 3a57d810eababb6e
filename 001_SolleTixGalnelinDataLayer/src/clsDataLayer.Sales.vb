Imports System.Data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

#Region "Sales helpers"
    ''' <summary>Reads one value of usp_getProjectParameter; "" when no row or on failure.</summary>
    Private Function fnGetProjectParameterValue(ByVal strParName As String) As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The parameter name travels as a SqlParameter rather than being spliced into the
            ' text, so any name reaches usp_getProjectParameter unchanged, and only the first
            ' row's par_value is read.
            Dim dsParam As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Execute usp_getProjectParameter @ParName", New SqlParameter("@ParName", strParName))
            ' No result set and an empty table both give "". A caller cannot tell an unset
            ' parameter from a failed read, because the Catch below also returns "".
            If dsParam.Tables.Count = 0 OrElse dsParam.Tables(0).Rows.Count < 1 Then Return ""
            ' Convert.ToString turns a DBNull par_value into "", so a NULL value also reads as not
            ' set.
            Return Convert.ToString(dsParam.Tables(0).Rows(0)("par_value"))
        Catch ex As Exception
            Return ""
        Finally
            ' Finally closes conn on every path, including when the caller had it open before the
            ' call. A caller therefore cannot keep one open connection across these helpers.
            conn.Close()
        End Try
    End Function

    ''' <summary>Text of a column in the first row of the first table; "" when no row came back.</summary>
    Private Shared Function fnFirstRowText(ByVal ds As DataSet, ByVal strColumn As String) As String
        ' A missing dataset, a dataset with no tables and a table with no rows all give "". If the
        ' first row lacks strColumn, the DataRow indexer throws instead, and callers inside a Try
        ' end up in their Catch.
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return ""
        ' Convert.ToString maps DBNull to "", so a NULL ErrMsg counts the same as no message.
        Return Convert.ToString(ds.Tables(0).Rows(0)(strColumn))
    End Function

    ''' <summary>A row's value, or objDefault when the table lacks the column or it holds NULL.</summary>
    Private Shared Function fnCellOrDefault(ByVal dr As DataRow, ByVal strColumn As String, ByVal objDefault As Object) As Object
        ' OrElse short-circuits, so a row whose table has no such column is never indexed by that
        ' name. Rows built without optional columns such as Narration or ChallanDt still yield the
        ' default instead of throwing.
        If Not dr.Table.Columns.Contains(strColumn) OrElse IsDBNull(dr(strColumn)) Then Return objDefault
        Return dr(strColumn)
    End Function

    ''' <summary>
    ''' Deletes TransNo of the company through strHdrProc, then its rows through strDtlProc, in one
    ''' transaction. An ErrMsg from the first stays in Message and returns False.
    ''' </summary>
    Private Function fnDeleteHdrThenDtl(ByVal strTranName As String, ByVal strHdrProc As String, ByVal strDtlProc As String) As Boolean
        ' Declared outside Try so the Catch can test it. If attaching or opening the connection
        ' fails, it is still Nothing and no rollback is tried.
        Dim trDelete As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Both procedures run on trDelete, so the detail rows are only removed when the header
            ' delete is committed with them.
            trDelete = conn.BeginTransaction(strTranName)
            ' The procedure names are concatenated into the command text. Only the transaction
            ' number and company travel as parameters, and an unset strTransNo goes as "" rather
            ' than NULL.
            Dim dsDelete As DataSet = SqlHelper.ExecuteDataset(trDelete, CommandType.Text, "Execute " & strHdrProc & " @TransNo, @CompanyID",
                New SqlParameter("@TransNo", If(strTransNo, "")), New SqlParameter("@CompanyID", intLoggedCompanyID))
            ' StrMsg is overwritten on every call: it becomes "" when the header returns no row or
            ' an empty ErrMsg. A message from an earlier call does not linger into this one.
            StrMsg = fnFirstRowText(dsDelete, "ErrMsg")
            ' A non-empty ErrMsg means the header procedure refused. Rolling back undoes anything
            ' it wrote, and the detail procedure is never run.
            If StrMsg <> "" Then
                trDelete.Rollback()
                Return False
            End If
            SqlHelper.ExecuteNonQuery(trDelete, CommandType.Text, "Execute " & strDtlProc & " @TransNo, @CompanyID",
                New SqlParameter("@TransNo", If(strTransNo, "")), New SqlParameter("@CompanyID", intLoggedCompanyID))
            ' Commit happens only after both deletes succeed; either one throwing lands in the
            ' Catch and rolls both back.
            trDelete.Commit()
            Return True
        Catch ex As Exception
            ' The exception text replaces StrMsg, so the caller reads the same field whether the
            ' refusal came from ErrMsg or from an error.
            StrMsg = ex.Message
            If trDelete IsNot Nothing Then trDelete.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "clsBLSales"
    ''' <summary>GST cut-off date from the project parameters, as text ("" when not set).</summary>
    Public Function fnGetGSTCutOffDate() As String
        ' The key text is passed exactly as written. The cut-off comes back as whatever text
        ' par_value holds and is not parsed as a date here.
        Return fnGetProjectParameterValue("GSTCutoffDate")
    End Function

    ''' <summary>Bills of this party with this bill number in purchase/expense entries of the company.</summary>
    Public Function fnValidateDuplicateBillForPUREXP() As DataTable
        ' Unlike most calls in this file, the company comes from intLoggedInCompanyId. Party name
        ' and bill number go as "" when unset, never as NULL.
        Return fnGetProcedureTable("Execute Usp_ValidateDuplicateBillForPUREXP @CompanyID, @ACName, @BillNo",
            New SqlParameter("@CompanyID", intLoggedInCompanyId),
            New SqlParameter("@ACName", If(strACName, "")),
            New SqlParameter("@BillNo", If(strBillNo, "")))
    End Function

    ''' <summary>Service-tax-payable rows for the Excel export; the period goes as yyyyMMdd numbers.</summary>
    Public Function fngetRptSrcForExcelSevTax_Payable() As DataTable
        ' Each date becomes eight digits, year then month then day, turned into an Int32 by CInt.
        ' Later days therefore give larger numbers and the procedure can compare the range
        ' numerically. The two flags go as 1 or 0.
        Return fnGetProcedureTable("Execute USP_getRptSrcForExcelSevTax_Payable @SDate, @EDate, @PRA, @Criteria, @AsPerBilling, @IsOMS",
            New SqlParameter("@SDate", CInt(Format(dtpSdate, "yyyyMMdd"))),
            New SqlParameter("@EDate", CInt(Format(dtpEDate, "yyyyMMdd"))),
            New SqlParameter("@PRA", If(strPRA, "")),
            New SqlParameter("@Criteria", If(strCriteria, "")),
            New SqlParameter("@AsPerBilling", IIf(blnAsPerBilling, 1, 0)),
            New SqlParameter("@IsOMS", IIf(blnIsOMS, 1, 0)))
    End Function

    ''' <summary>Letterhead parameters of the document in Doc_ID.</summary>
    Public Function fnGetParamForLetterHead() As DataTable
        ' Only intDocID is sent; no company or period goes with it.
        Return fnGetProcedureTable("Execute Usp_GetParamForLetterHead @DocID", New SqlParameter("@DocID", intDocID))
    End Function
#End Region

#Region "clsBLSalesmah"
    ''' <summary>The CC project parameter ("" when not set).</summary>
    Public Function fnGetCCValueFromProjectParameter() As String
        ' Like the DigSign and Service readers below, this opens and closes the connection through
        ' fnGetProjectParameterValue on each call.
        Return fnGetProjectParameterValue("CC")
    End Function

    ''' <summary>The DigSign project parameter ("" when not set).</summary>
    Public Function fnGetDigSignValueFromProjectParameter() As String
        Return fnGetProjectParameterValue("DigSign")
    End Function

    ''' <summary>The Service project parameter ("" when not set).</summary>
    Public Function fnGetServiceValueFromProjectParameter() As String
        Return fnGetProjectParameterValue("Service")
    End Function

    ''' <summary>Marks the invoice TransNo of TransactionDate as mailed; False on failure.</summary>
    Public Function fnSaveSentMail() As Boolean
        ' Runs outside any transaction: the single procedure call either succeeds or throws.
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' @TransDate is typed SqlDbType.DateTime and carries the full value, time of day
            ' included. Most other dates in this file go as yyyyMMdd numbers or text.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, "Execute Usp_SaveSentMail @TransNo, @TransDate",
                New SqlParameter("@TransNo", If(strTransNo, "")),
                New SqlParameter("@TransDate", SqlDbType.DateTime) With {.Value = dtTransDate})
            ' True only means no exception was thrown. Rows affected are not checked, so an
            ' unknown TransNo still returns True, and StrMsg is left as it was.
            Return True
        Catch ex As Exception
            StrMsg = ex.Message
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Cost centre of Ac_Name in the company; "" when none or on failure.</summary>
    Public Function fnGetCostCentre_Master() As String
        ' Convert.ToString turns a Nothing or DBNull result into "", so the String result is never
        ' Nothing.
        Return Convert.ToString(fnGetProcedureValue("Execute Usp_GetCostCentre_Master @ACName, @CompanyID", "",
            New SqlParameter("@ACName", If(strACName, "")),
            New SqlParameter("@CompanyID", intLoggedCompanyID)))
    End Function

    ''' <summary>All consignee names, or Nothing on failure.</summary>
    Public Function fnGetAllConsigneeName() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetAllConsigneeName")
    End Function

    ''' <summary>
    ''' Deletes sales transaction TransNo of the company and its outstanding rows in one transaction.
    ''' An ErrMsg from the delete stays in Message and returns False.
    ''' </summary>
    Public Function fnDeleteSalesTrans() As Boolean
        ' Usp_DeleteTrans may refuse with ErrMsg; only when it does not is Usp_DelOS run, and both
        ' commit together.
        Return fnDeleteHdrThenDtl("Delete Sales Transaction", "Usp_DeleteTrans", "Usp_DelOS")
    End Function
#End Region

#Region "clsBLSalesForMBP"
    ''' <summary>True when the procedure reports the bill number as used by another transaction.</summary>
    Public Function fnIsBillNoExist() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' ExecuteScalar returns only the first column of the first row. Nothing comes back
            ' when the procedure yields no row, and DBNull when that cell is NULL.
            Dim objExist As Object = SqlHelper.ExecuteScalar(conn, CommandType.Text, "Execute Usp_IsBillNoExist @CompanyID, @PeriodID, @DocID, @BillNo, @TransNo",
                New SqlParameter("@CompanyID", intLoggedCompanyID),
                New SqlParameter("@PeriodID", intLoggedPeriodID),
                New SqlParameter("@DocID", intDocID),
                New SqlParameter("@BillNo", If(strBillNo, "")),
                New SqlParameter("@TransNo", If(strTransNo, "")))
            ' The checks run left to right so CBool never sees Nothing or DBNull. For example, 1
            ' gives True, 0 gives False, and no row gives False.
            Return objExist IsNot Nothing AndAlso Not IsDBNull(objExist) AndAlso CBool(objExist)
        Catch ex As Exception
            ' Any failure returns False, the same answer as a free bill number.
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Auto-complete lists for the NIM sales screen, or Nothing on failure.</summary>
    Public Function fnGetAutoCompleteDataSourceForNim() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetAutoCompleteForNim")
    End Function

    ''' <summary>The procedure's message for a clashing bill number ("" when free), or "Error.." on failure.</summary>
    Public Function fnIsDuplicateBillForMBP() As String
        ' "Error.." is the fallback text, so a caller that treats "" as free does not read a
        ' failure as free. Convert.ToString turns a NULL answer into "".
        Return Convert.ToString(fnGetProcedureValue("Execute USP_IsBillNoDuplicateForMBP @CompanyID, @PeriodID, @FormType, @BillNo, @TransNo", "Error..",
            New SqlParameter("@CompanyID", intLoggedCompanyID),
            New SqlParameter("@PeriodID", intLoggedPeriodID),
            New SqlParameter("@FormType", If(strFormType, "")),
            New SqlParameter("@BillNo", If(strBillNo, "")),
            New SqlParameter("@TransNo", If(strTransNo, ""))))
    End Function

    ''' <summary>Last bill's rate of ItemName for Ac_Name up to Date1, in LoggedInCompanyId.</summary>
    Public Function fnGetItemRateOfLastBillForMBP() As DataTable
        ' dtdate goes as an eight-digit yyyyMMdd number. The company comes from
        ' intLoggedInCompanyId, not intLoggedCompanyID.
        Return fnGetProcedureTable("Execute Usp_getRateOfLastBill @ItemName, @ACName, @Date, @CompanyID",
            New SqlParameter("@ItemName", If(strItemName, "")),
            New SqlParameter("@ACName", If(strACName, "")),
            New SqlParameter("@Date", CInt(Format(dtdate, "yyyyMMdd"))),
            New SqlParameter("@CompanyID", intLoggedInCompanyId))
    End Function

    ''' <summary>Parties for the challan screen by View and Doc_ID, or Nothing on failure.</summary>
    Public Function fngetChallanParty() As DataSet
        ' strView goes as "" when unset; intDocID is sent as it stands.
        Return fnGetProcedureSet("Execute Usp_GetChallanParty @CompanyID, @View, @DocID",
            New SqlParameter("@CompanyID", intLoggedCompanyID),
            New SqlParameter("@View", If(strView, "")),
            New SqlParameter("@DocID", intDocID))
    End Function

    ''' <summary>Challan grid for Sdate to Edate and Criteria; dates go as yyyyMMdd numbers.</summary>
    Public Function fngetDataSourceForChallanGrid() As DataSet
        ' Both dates go as yyyyMMdd numbers as in the service-tax export, so the range compares
        ' numerically.
        Return fnGetProcedureSet("Execute Usp_GetChallanGrid @CompanyID, @DocID, @SDate, @EDate, @Criteria",
            New SqlParameter("@CompanyID", intLoggedCompanyID),
            New SqlParameter("@DocID", intDocID),
            New SqlParameter("@SDate", CInt(Format(dtpSdate, "yyyyMMdd"))),
            New SqlParameter("@EDate", CInt(Format(dtpEDate, "yyyyMMdd"))),
            New SqlParameter("@Criteria", If(strCriteria, "")))
    End Function

    ''' <summary>Lookup lists for the challan screen, or Nothing on failure.</summary>
    Public Function fnGetDataSourceForChallan() As DataSet
        Return fnGetProcedureSet("Execute Usp_GetDataSourceForChallan @CompanyID", New SqlParameter("@CompanyID", intLoggedCompanyID))
    End Function

    ''' <summary>True when challan TransNo is locked; False when not, or on failure.</summary>
    Public Function fnGetIsChallanEntryLock() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim objLock As Object = SqlHelper.ExecuteScalar(conn, CommandType.Text, "Execute Usp_GetIsChallanLock @CompanyID, @TransNo",
                New SqlParameter("@CompanyID", intLoggedCompanyID), New SqlParameter("@TransNo", If(strTransNo, "")))
            ' Same reading as fnIsBillNoExist: a missing row or a NULL counts as not locked, and a
            ' non-zero number counts as locked.
            Return objLock IsNot Nothing AndAlso Not IsDBNull(objLock) AndAlso CBool(objLock)
        Catch ex As Exception
            ' A failed lookup reports the challan as unlocked.
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes challan TransNo and its lines in one transaction. An ErrMsg from the header delete
    ''' stays in Message and returns False.
    ''' </summary>
    Public Function fnDeleteChallan() As Boolean
        ' Usp_DeleteChallan may refuse with ErrMsg; Usp_DelChallanDtl runs only after it passes,
        ' inside the same transaction.
        Return fnDeleteHdrThenDtl("Delete Challan Transaction", "Usp_DeleteChallan", "Usp_DelChallanDtl")
    End Function

    ''' <summary>The procedure's message for a clashing challan number ("" when free), or "Error.." on failure.</summary>
    Public Function fnIsDuplicateChallanNo() As String
        ' Unlike fnIsDuplicateBillForMBP, the party name goes too, and intDocID takes the place of
        ' the period.
        Return Convert.ToString(fnGetProcedureValue("Execute Usp_IsChallanNoDuplicate @CompanyID, @DocID, @ChallanNo, @TransNo, @ACName", "Error..",
            New SqlParameter("@CompanyID", intLoggedCompanyID),
            New SqlParameter("@DocID", intDocID),
            New SqlParameter("@ChallanNo", If(strChallanNo, "")),
            New SqlParameter("@TransNo", If(strTransNo, "")),
            New SqlParameter("@ACName", If(strACName, ""))))
    End Function
#End Region

#Region "clsBLPayment"
    ''' <summary>
    ''' Saves a GST debit/credit note in one transaction: daybook header, entry lines, GST details,
    ''' item lines, outstanding and ageing. ErrMsg from the header stays in Message and returns False.
    ''' </summary>
    Public Function fnSaveDebitCreditNoteGST() As Boolean
        Dim trNote As SqlTransaction = Nothing
        ' Kept outside Try and reassigned before each command, so the Catch can log the text of
        ' the step that failed.
        Dim strQry As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The number sent in is kept before the header can replace strTransNo. Rows filed
            ' under the old number can then be cleared below. strOrgTransNo is a field, so it
            ' still holds that number after the call.
            strOrgTransNo = strTransNo
            trNote = conn.BeginTransaction("DrCr Note GST Transaction")

            ' Same header procedure and argument order as fnSaveTrans.
            strQry = "Execute Usp_CallSaveDayBookHdr @TransNo, @DocID, @TransDate, @Amount, @Bank, @Place, @ChequeNo, @ChqDate, @ChqClDate, @Narration, @PaidTo, @Memo, @AuditRemark, @ACName, @CompanyID, @GrpCompanyID, @Lock, @IsSystemEntry, @UserID, @GrTransNo, @ACPayeeOnly, @SupportDoc, @ServiceParty"
            ' @TransDate goes as text in yyyyMMdd form, not as a number. The cheque dates are
            ' strings: empty or Nothing gives NULL, otherwise CDate parses them. Text that does
            ' not parse throws and rolls everything back.
            Dim dsHdr As DataSet = SqlHelper.ExecuteDataset(trNote, CommandType.Text, strQry,
                New SqlParameter("@TransNo", If(strTransNo, "")),
                New SqlParameter("@DocID", intDocID),
                New SqlParameter("@TransDate", Format(dtTransDate, "yyyyMMdd")),
                New SqlParameter("@Amount", dblAmount),
                New SqlParameter("@Bank", If(strbankname, "")),
                New SqlParameter("@Place", If(strPlace, "")),
                New SqlParameter("@ChequeNo", If(strChequeNo, "")),
                New SqlParameter("@ChqDate", If(String.IsNullOrEmpty(dtChqDate), CObj(DBNull.Value), CDate(dtChqDate).ToString("yyyyMMdd"))),
                New SqlParameter("@ChqClDate", If(String.IsNullOrEmpty(dtChqClDate), CObj(DBNull.Value), CDate(dtChqClDate).ToString("yyyyMMdd"))),
                New SqlParameter("@Narration", If(strNarration, "")),
                New SqlParameter("@PaidTo", If(strPaidTo, "")),
                New SqlParameter("@Memo", IIf(blnMemo, 1, 0)),
                New SqlParameter("@AuditRemark", If(strAuditRemark, "")),
                New SqlParameter("@ACName", If(strACName, "")),
                New SqlParameter("@CompanyID", intLoggedCompanyID),
                New SqlParameter("@GrpCompanyID", intGrpCompanyId),
                New SqlParameter("@Lock", IIf(blnLock_Status, 1, 0)),
                New SqlParameter("@IsSystemEntry", IIf(blnIsSystemEntry, 1, 0)),
                New SqlParameter("@UserID", If(strUserID, "")),
                New SqlParameter("@GrTransNo", If(strGrTransNo, "")),
                New SqlParameter("@ACPayeeOnly", IIf(blnACPayeeOnly, 1, 0)),
                New SqlParameter("@SupportDoc", If(strSupportDoc, "")),
                New SqlParameter("@ServiceParty", If(strServiceParty, "")))
            ' The header answers with ErrMsg and the saved Number; with no row back the number
            ' passed in stands.
            StrMsg = fnFirstRowText(dsHdr, "ErrMsg")
            ' strTransNo takes the header's Number before ErrMsg is checked, so it holds that
            ' number even when the header refuses. A returned row without a Number column throws
            ' here.
            If dsHdr.Tables.Count > 0 AndAlso dsHdr.Tables(0).Rows.Count > 0 Then strTransNo = fnFirstRowText(dsHdr, "Number")
            If StrMsg <> "" Then
                ' Nothing but the header call has run yet, so the rollback only undoes what that
                ' procedure wrote.
                trNote.Rollback()
                Return False
            End If

            ' With an empty number, the lines, GST details and items are skipped. The outstanding
            ' and ageing steps below still run, with "" as TransNo.
            If strTransNo <> "" Then
                ' Lines, GST details and items are cleared under both numbers, then written again.
                For Each strNo As String In New String() {If(strOrgTransNo, ""), strTransNo}
                    strQry = "Execute USP_DeletePaymentEntryDtl @TransNo, @CompanyID"
                    SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@TransNo", strNo), New SqlParameter("@CompanyID", intLoggedCompanyID))
                    strQry = "Execute Usp_DelInvoice @TransNo, @CompanyID"
                    SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@TransNo", strNo), New SqlParameter("@CompanyID", intLoggedCompanyID))
                    strQry = "Execute Usp_DeleteDayBook_ItemDtl @TransNo, @CompanyID"
                    SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@TransNo", strNo), New SqlParameter("@CompanyID", intLoggedCompanyID))
                Next

                ' A Nothing table writes no entry lines, but the lines deleted above stay deleted.
                If dtEntryDetails IsNot Nothing Then
                    ' Short layout of Usp_SavePaymentDtl, as fnSaveTrans sends for rows without TDS.
                    strQry = "Execute Usp_SavePaymentDtl @TransNo, @DrCr, @Amount, @Account, @ACName, @Narration, @CCName, @CompanyID, @GrpCompanyID, 0,0,0,0,'','',Null,'',@DocID,0,0,0,0,''"
                    For Each drEntry As DataRow In dtEntryDetails.Rows
                        ' Dr_Cr is cut to its first character, so "Dr" goes as "D". Dr_Cr, Amount
                        ' and Account must be present and non-NULL, or CStr or CDec throws and the
                        ' whole note rolls back.
                        SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry,
                            New SqlParameter("@TransNo", strTransNo),
                            New SqlParameter("@DrCr", Left(CStr(drEntry("Dr_Cr")), 1)),
                            New SqlParameter("@Amount", CDec(drEntry("Amount"))),
                            New SqlParameter("@Account", CStr(drEntry("Account"))),
                            New SqlParameter("@ACName", If(strACName, "")),
                            New SqlParameter("@Narration", CStr(fnCellOrDefault(drEntry, "Narration", ""))),
                            New SqlParameter("@CCName", CStr(fnCellOrDefault(drEntry, "CC_Name", ""))),
                            New SqlParameter("@CompanyID", intLoggedCompanyID),
                            New SqlParameter("@GrpCompanyID", intGrpCompanyId),
                            New SqlParameter("@DocID", intDocID))
                    Next
                End If

                ' One GST detail row is written per note after its old one was cleared.
                ' @RefInvDate uses Date.MinValue as "not set" and sends 0; any other date becomes
                ' a yyyyMMdd number.
                strQry = "Execute Usp_SaveDebitCreditNoteGST @TransNo, @CompanyID, @DebitCredit, @PreTaxHead, @PreTaxAmt, @TaxHead, @TaxAmt, @TaxHead2, @TaxAmt2, @Tax1Per, @Tax2Per, @ProTaxHead, @ProTaxAmt, @KasarAmt, @TaxableAmt, @FinalAmount, @HSNCode, @RefInvNo, @RefInvDate, @Reason, @BelongsTo, @IsSupplyPreGST"
                SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry,
                    New SqlParameter("@TransNo", strTransNo),
                    New SqlParameter("@CompanyID", intLoggedCompanyID),
                    New SqlParameter("@DebitCredit", If(strDC, "")),
                    New SqlParameter("@PreTaxHead", If(strPreTaxHead, "")),
                    New SqlParameter("@PreTaxAmt", dblPreTaxAmt),
                    New SqlParameter("@TaxHead", If(strTaxHead, "")),
                    New SqlParameter("@TaxAmt", dblTaxAmt),
                    New SqlParameter("@TaxHead2", If(strTaxHead2, "")),
                    New SqlParameter("@TaxAmt2", dblTaxAmt2),
                    New SqlParameter("@Tax1Per", dblTax1Per),
                    New SqlParameter("@Tax2Per", dblTax2Per),
                    New SqlParameter("@ProTaxHead", If(strProTaxHead, "")),
                    New SqlParameter("@ProTaxAmt", dblProTaxAmt),
                    New SqlParameter("@KasarAmt", dblKasarAmt),
                    New SqlParameter("@TaxableAmt", dblTaxableAmt),
                    New SqlParameter("@FinalAmount", dblFinalAmount),
                    New SqlParameter("@HSNCode", If(strHSNCode, "")),
                    New SqlParameter("@RefInvNo", If(strRefInvNo, "")),
                    New SqlParameter("@RefInvDate", If(dtRefInvDate = Date.MinValue, 0, CInt(Format(dtRefInvDate, "yyyyMMdd")))),
                    New SqlParameter("@Reason", If(strReason, "")),
                    New SqlParameter("@BelongsTo", If(strBelongsTo, "")),
                    New SqlParameter("@IsSupplyPreGST", IIf(blnIsSupplyPreGST, 1, 0)))

                ' Item lines are written only when a table is given. Item is the one column that
                ' must be present; every other column falls back through fnCellOrDefault.
                If DtItemDetails IsNot Nothing Then
                    ' Same argument order as the GST item lines of fnSaveInvoiceEntry.
                    strQry = "Execute Usp_SaveDayBook_ItemDtl @TransNo, @SrNo, @ChallanNo, @ChallanDt, @Item, @Units, @Basic, @CompanyID, @Basicfromdb, @UpdateRate, @ACName, @CompanyType, @UserID, @Packing, @HSNCode, @GSTPer1, @GSTPer2, @TaxAmt1, @TaxAmt2"
                    For Each drItem As DataRow In DtItemDetails.Rows
                        ' A missing or NULL ChallanDt stays DBNull and goes as NULL. Any other
                        ' value is read with CDate and sent as a yyyyMMdd number.
                        Dim objChallanDt As Object = fnCellOrDefault(drItem, "ChallanDt", DBNull.Value)
                        ' @CompanyType is "P" when intDocID is 11 or 18 and "S" otherwise.
                        ' UpdateRate is read as a Boolean and sent as 1 or 0.
                        SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry,
                            New SqlParameter("@TransNo", strTransNo),
                            New SqlParameter("@SrNo", CDec(fnCellOrDefault(drItem, "SrNo", 0))),
                            New SqlParameter("@ChallanNo", CStr(fnCellOrDefault(drItem, "ChallanNo", ""))),
                            New SqlParameter("@ChallanDt", If(IsDBNull(objChallanDt), objChallanDt, CObj(CInt(Format(CDate(objChallanDt), "yyyyMMdd"))))),
                            New SqlParameter("@Item", CStr(drItem("Item"))),
                            New SqlParameter("@Units", CDec(fnCellOrDefault(drItem, "Units", 0))),
                            New SqlParameter("@Basic", CDec(fnCellOrDefault(drItem, "Basic", 0))),
                            New SqlParameter("@CompanyID", intLoggedCompanyID),
                            New SqlParameter("@Basicfromdb", CDec(fnCellOrDefault(drItem, "Basicfromdb", 0))),
                            New SqlParameter("@UpdateRate", IIf(CBool(fnCellOrDefault(drItem, "UpdateRate", False)), 1, 0)),
                            New SqlParameter("@ACName", If(strACName, "")),
                            New SqlParameter("@CompanyType", IIf(intDocID = 11 Or intDocID = 18, "P", "S")),
                            New SqlParameter("@UserID", If(strUserID, "")),
                            New SqlParameter("@Packing", CStr(fnCellOrDefault(drItem, "Packing", ""))),
                            New SqlParameter("@HSNCode", CStr(fnCellOrDefault(drItem, "HSNCode", ""))),
                            New SqlParameter("@GSTPer1", CDec(fnCellOrDefault(drItem, "GSTPer1", 0))),
                            New SqlParameter("@GSTPer2", CDec(fnCellOrDefault(drItem, "GSTPer2", 0))),
                            New SqlParameter("@TaxAmt1", CDec(fnCellOrDefault(drItem, "TaxAmt1", 0))),
                            New SqlParameter("@TaxAmt2", CDec(fnCellOrDefault(drItem, "TaxAmt2", 0))))
                    Next
                End If
            End If

            ' Outstanding of the party is rebuilt under the saved number.
            If strOrgTransNo <> "" AndAlso strOrgTransNo <> strTransNo Then
                ' When the save renumbered the note, outstanding rows left under the old number
                ' are removed as well.
                strQry = "Execute Usp_DelOs @TransNo, @CompanyID"
                SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@TransNo", strOrgTransNo), New SqlParameter("@CompanyID", intLoggedCompanyID))
            End If
            ' The outstanding under the saved number is deleted before usp_insertOS, so saving the
            ' same note again does not add a second entry.
            strQry = "Execute Usp_DelOs @TransNo, @CompanyID"
            SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@TransNo", If(strTransNo, "")), New SqlParameter("@CompanyID", intLoggedCompanyID))
            strQry = "Execute usp_insertOS @DocID, @TransNo, @ACName, @CompanyID"
            SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@DocID", intDocID), New SqlParameter("@TransNo", If(strTransNo, "")),
                New SqlParameter("@ACName", If(strACName, "")), New SqlParameter("@CompanyID", intLoggedCompanyID))
            ' The R amounts come from the class fields, not from any table, and are applied after
            ' the outstanding row is recreated.
            strQry = "Execute USP_UpdateOSforNetandServTax @DocID, @TransNo, @ACName, @CompanyID, @RNetAmt, @RServTax, @RCess, @RKKCess"
            SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@DocID", intDocID), New SqlParameter("@TransNo", If(strTransNo, "")),
                New SqlParameter("@ACName", If(strACName, "")), New SqlParameter("@CompanyID", intLoggedCompanyID),
                New SqlParameter("@RNetAmt", dblRNetAmt), New SqlParameter("@RServTax", dblRServTax), New SqlParameter("@RCess", dblRCess), New SqlParameter("@RKKCess", dblRKKCess))

            ' Ageing adjustments against earlier bills, as fnSaveTrans writes them.
            If dtAging IsNot Nothing Then
                ' Tr_ID and Ac_Name are read without defaults, so a row reaching Usp_AgSave must
                ' carry both.
                For Each drAdj As DataRow In dtAging.Rows
                    Dim dblAdjAmt As Double = CDbl(fnCellOrDefault(drAdj, "AdjAmt", 0))
                    ' Only positive adjustments are saved; zero, negative or NULL AdjAmt rows are
                    ' skipped without touching any balance.
                    If dblAdjAmt > 0 Then
                        strQry = "Execute Usp_AgSave @TransNo, @TrID, @AcName, @AdjAmt, @CompanyID"
                        SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@TransNo", If(strTransNo, "")),
                            New SqlParameter("@TrID", CStr(drAdj("Tr_ID"))), New SqlParameter("@AcName", CStr(drAdj("Ac_Name"))),
                            New SqlParameter("@AdjAmt", dblAdjAmt), New SqlParameter("@CompanyID", intLoggedCompanyID))
                        ' The adjusted account's balance is refreshed right after each adjustment.
                        ' An account appearing in several rows is refreshed each time.
                        strQry = "Execute Usp_AgUpdatebalanceofSingleAC @AcName, @CompanyID"
                        SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@AcName", CStr(drAdj("Ac_Name"))), New SqlParameter("@CompanyID", intLoggedCompanyID))
                    End If
                Next
            End If
            ' The note's own party is refreshed last, even when there are no ageing rows.
            strQry = "Execute Usp_AgUpdatebalanceofSingleAC @AcName, @CompanyID"
            SqlHelper.ExecuteNonQuery(trNote, CommandType.Text, strQry, New SqlParameter("@AcName", If(strACName, "")), New SqlParameter("@CompanyID", intLoggedCompanyID))

            ' Every step from header to ageing becomes visible together; any exception before this
            ' point leaves none of them.
            trNote.Commit()
            Return True
        Catch ex As Exception
            ' strQry holds the text of the command last set, which names the failing step for the
            ' log.
            FnLogDlError(ex, strQry, "clsDataLayer.fnSaveDebitCreditNoteGST")
            StrMsg = ex.Message
            ' A failure while attaching or opening the connection leaves trNote as Nothing, so no
            ' rollback is attempted.
            If trNote IsNot Nothing Then trNote.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>Service heads of CompanyId, or Nothing on failure.</summary>
    Public Function fnGetServiceHead() As DataTable
        ' The company comes from intCompanyId, not from the logged-in company fields used
        ' elsewhere in this file.
        Return fnGetProcedureTable("Execute USP_GetServiceHead @CompanyID", New SqlParameter("@CompanyID", intCompanyId))
    End Function
#End Region

End Class
