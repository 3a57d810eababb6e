' Saves a sales voucher inside one SQL transaction and reads a single voucher back. fnSaveSalesMAH
' takes all of its input from class fields such as conn, intDocID, strTransNo, dtEntryDetails and
' DtItemDetails. It may first generate an invoice or cheque number, then writes the daybook
' header, replaces the detail rows, and for vouchers with items writes the stock header, the sales
' invoice header and the item, roll and order rows. Every procedure call is built by
' fnCreateProcCommand, and result rows are read through fnFillProcDataset. The connection opens on
' demand and is closed in Finally, so callers set the fields first and read back strTransNo,
' strBillNo and StrMsg afterwards.
Imports SolleTix.Galnelin
Imports libDAAB
Imports System.data
Imports System.data.SqlClient
Imports System.DateTime

Partial Public Class clsDataLayer
#Region " Private Members "
    'SalesMAH
#End Region

    ''' <summary>
    ''' Returns True only when no exception occurs and the header procedure's ErrMsg is empty. On
    ''' failure the transaction is rolled back and False is returned. Besides the return value, it
    ''' writes strBillNo, strChallanNo, strChequeNo, intTrhID, strTransNo and StrMsg.
    ''' </summary>
    Public Function fnSaveSalesMAH() As Boolean
        Dim strWITransNo As String
        Dim strBatchNumber As String
        Dim trans As SqlTransaction

        'Used for Invoice number
        Dim objDsInvNo As DataSet
        Dim CmdInvoice As New SqlClient.SqlCommand
        Dim objDs As DataSet
        Dim strSQL As String
        Dim objDsChequeNo As DataSet
        Dim i As Integer
        Dim cmd As SqlCommand

        Try
            ' A state of 0 is ConnectionState.Closed. The connection is attached and opened only
            ' in that case, so an already open connection is reused.
            If conn.State = 0 Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            'Begin transaction
            trans = conn.BeginTransaction("Daybook Transaction")
            ' Document ID 5 takes the invoice-number branch and 11 takes the cheque-number branch.
            ' Every other ID keeps strBillNo and strChallanNo as they were set before the call.
            If intDocID = 5 Then
                ' A number is generated only for a new entry (empty strTransNo) that has prefix
                ' "D". An edited voucher keeps the bill number already held in strBillNo.
                If strTransNo = "" And strPrefixEntryNo = "D" Then
                    ' Get Invoice No

                    cmd = fnCreateProcCommand(trans, "USP_GenerateInvoiceNo", intLoggedCompanyID, intLoggedPeriodID, strSalesHead, dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture), strPrefixEntryNo)
                    strSQL = cmd.CommandText

                    objDsInvNo = New DataSet
                    objDsInvNo = fnFillProcDataset(cmd)
                    ' The procedure reports failure through an ErrMsg column in its first row
                    ' rather than by raising an error. A non-empty message abandons the whole
                    ' save.
                    StrMsg = objDsInvNo.Tables(0).Rows(0).Item("ErrMsg")

                    If StrMsg <> "" Then
                        trans.Rollback()
                        fnSaveSalesMAH = False
                        conn.Close()
                        ' Exit Try skips the remaining steps, Finally still closes the connection,
                        ' and the function returns False.
                        Exit Try
                    Else
                        strBillNo = objDsInvNo.Tables(0).Rows(0).Item("InvoiceNo") ' to be binded at the time of saving
                        strChallanNo = objDsInvNo.Tables(0).Rows(0).Item("ChallanNo")
                    End If
                End If
                ' The cheque number is cleared for document 5, so the header receives an empty
                ' string for it.
                strChequeNo = ""
            Else
                strBillNo = strBillNo ' to be binded at the time of saving
                strChallanNo = strChallanNo
                If intDocID = 11 Then
                    'Get ChequeNo
                    If strTransNo = "" Then
                        ' The generated value from column "No" becomes strChequeNo, which is
                        ' passed as the last header parameter.
                        cmd = fnCreateProcCommand(trans, "USP_GenerateCRDRJVNO", strWITransNo, intDocID, intLoggedPeriodID, intLoggedCompanyID)
                        strSQL = cmd.CommandText
                        objDsChequeNo = New DataSet
                        objDsChequeNo = fnFillProcDataset(cmd)
                        strChequeNo = objDsChequeNo.Tables(0).Rows(0).Item("No")
                    End If
                End If
            End If
            'Add Transaction Header Record
            Dim strTrNo As String = strTransNo
            Dim objBillDate As Object
            ' An empty bill date is stored as NULL in the header. The stock header calls below
            ' also send NULL for it.
            If dtBillDate = "" Then
                objBillDate = DBNull.Value
            Else
                ' Dates are sent as dd-MMM-yyyy text. The month abbreviation comes from the
                ' invariant culture.
                objBillDate = CDate(dtBillDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
            End If

            ' The eighteen values bind positionally to @p0 through @p17, so their order must match
            ' the procedure's parameter list. Memo and lock flags are sent as 1 or 0. strTrNo
            ' above still holds the number from before this save.
            cmd = fnCreateProcCommand(trans, "USP_CallSaveSaleDaybookHdr", strTransNo, intDocID, dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture), dblAmount, strBillNo, objBillDate, _
                    strNarration, strPaidTo, If(blnMemo = True, 1, 0), strAuditRemark, If(blnLock_Status = True, 1, 0), _
                    strUserID, intLoggedCompanyID, intLoggedPeriodID, strACName, strPrefixEntryNo, "N", strChequeNo)
            strSQL = cmd.CommandText

            objDs = fnFillProcDataset(cmd)
            ' A non-empty ErrMsg here does not stop the steps that follow. It is checked only at
            ' the end, where it causes a rollback. strTransNo is overwritten with the returned
            ' number, so every later row is tied to the number the database assigned.
            StrMsg = objDs.Tables(0).Rows(0).Item("ErrMsg").ToString
            intTrhID = objDs.Tables(0).Rows(0).Item("Result")
            strTransNo = objDs.Tables(0).Rows(0).Item("Number")

            'Add Detail Record
            cmd = fnCreateProcCommand(trans, "USP_DeletePaymentEntryDtl", strTrNo)
            strSQL = cmd.CommandText
            ' Existing detail rows are deleted by the pre-save number strTrNo, which is empty for
            ' a new voucher. Every row of dtEntryDetails is then inserted again, so the detail set
            ' is replaced rather than merged.
            cmd.ExecuteNonQuery()
            With dtEntryDetails
                For i = 0 To .Rows.Count - 1
                    Dim row As DataRow = .Rows(i)
                    Dim objCCName As Object
                    ' CStr would throw on DBNull, so a missing cost-centre name is passed through
                    ' as DBNull instead.
                    If IsDBNull(row.Item("CC_Name")) Then
                        objCCName = DBNull.Value
                    Else
                        objCCName = CStr(row.Item("CC_Name"))
                    End If

                    ' Left keeps only the first character of Dr_Cr; for example, "Dr" is sent as
                    ' "D". The trailing zeros, empty strings and DBNull values fill the
                    ' procedure's remaining positional parameters.
                    cmd = fnCreateProcCommand(trans, "Usp_SavePaymentDtl", strTransNo, Left(row.Item("Dr_Cr"), 1), row.Item("Amount"), CStr(row.Item("Account")), strACName, CStr(row.Item("Narration")), objCCName, _
                            0, 0, 0, 0, "", "", DBNull.Value, DBNull.Value, intDocID, 0, 0, 0, "")
                    strSQL = cmd.CommandText

                    ' The returned rows are not read.
                    objDs = fnFillProcDataset(cmd)

                Next
            End With
            'SalesMAH
            If Not DtItemDetails Is Nothing Then
                ' Item type "F" uses the FG stock header and passes strBatchNumber second. Every
                ' other type uses Usp_SaveSalesStockHdr with a fixed "G" in that position. Dates
                ' are sent as yyyyMMdd text, and an empty bill date is sent as NULL.
                If strItemType = "F" Then
                    cmd = fnCreateProcCommand(trans, "Usp_SaveSaleStockFGHdr", strTransNo, strBatchNumber, strJobType, intDocID, strType, Format(dtTransDate, "yyyyMMdd"), strACName, strBillNo, If(dtBillDate = "", CObj(DBNull.Value), CObj(Format(CDate(dtBillDate), "yyyyMMdd"))), intLoggedCompanyID, intLoggedPeriodID, If(blnLock_Status = True, 1, 0), strUserID, "N", strChallanNo, strChallanDt.ToString("yyyyMMdd"))
                Else
                    cmd = fnCreateProcCommand(trans, "Usp_SaveSalesStockHdr", strTransNo, "G", strJobType, intDocID, strType, Format(dtTransDate, "yyyyMMdd"), strACName, strBillNo, If(dtBillDate = "", CObj(DBNull.Value), CObj(Format(CDate(dtBillDate), "yyyyMMdd"))), intLoggedCompanyID, intLoggedPeriodID, If(blnLock_Status = True, 1, 0), strUserID, "N", strChallanNo, strChallanDt.ToString("yyyyMMdd"))
                End If
                strSQL = cmd.CommandText
                cmd.ExecuteNonQuery()
                'Add Header Record into Sales Invoice Table======================
                cmd = fnCreateProcCommand(trans, "Usp_SaveSalesInvoice", strTransNo, strLRNO, CInt(dtLRDate.ToString("yyyyMMdd")), strVehNo, dblIssueTime, strDespThrou, strFrieghtDetails, _
                        If(strExciseHead = "", CObj(DBNull.Value), CObj(strExciseHead)), dblExciseAmt, dblCessAmt, dblHECessAmt, _
                        If(strPreTaxHead = "", CObj(DBNull.Value), CObj(strPreTaxHead)), dblPreTaxAmt, _
                        If(strTaxHead = "", CObj(DBNull.Value), CObj(strTaxHead)), strAgainstFormNo, dblTaxAmt, _
                        If(strProTaxHead = "", CObj(DBNull.Value), CObj(strProTaxHead)), dblProTaxAmt, dblKasarAmt, "N", _
                        strPreExciseHead, dblPreExciseAmt, dblPreExcisePer, strSalesHead)
                ' Empty tax and excise head names are sent as NULL, while their amounts are sent
                ' as given. dtLRDate is converted to an integer in yyyyMMdd form.
                strSQL = cmd.CommandText
                cmd.ExecuteNonQuery()
                '================================================================
                'Add Detail Record into Stock Item Detail Table=================
                '=================================================================
                'Add the dtitemdetail Date object from outside 
                If DtItemDetails.Columns.Count = 13 Then
                    DtItemDetails = AddDataColumnsToSalesItemTable(DtItemDetails)
                End If
                Dim daDebitItemdetail As New SqlDataAdapter
                ' The adapter shares the open connection and the transaction, so these inserts
                ' commit or roll back together with the header.
                daDebitItemdetail.InsertCommand = New SqlClient.SqlCommand("Usp_SaveSalesItemDtl", conn, trans)
                daDebitItemdetail.InsertCommand.CommandType = CommandType.StoredProcedure

                With daDebitItemdetail.InsertCommand.Parameters
                    .Add("@DITransNo", SqlDbType.VarChar, 13, "TransNo")
                    .Add("@AcName", SqlDbType.VarChar, 50, "AcName")
                    .Add("@ItemName", SqlDbType.VarChar, 50, "Item")
                    .Add("@ROLLS", SqlDbType.Float, 10, "ROLLS")
                    .Add("@Units", SqlDbType.Float, 10, "UNITS")
                    .Add("@Basic", SqlDbType.Float, 8, "Rate")

                    .Add("@BoxQty", SqlDbType.Int, 4, "BoxQty")
                    .Add("@BoxSr", SqlDbType.VarChar, 12, "BoxSrNo")
                    .Add("@NoPerBox", SqlDbType.Float, 8, "NoPerBox")
                    .Add("@Packing", SqlDbType.VarChar, 50, "Packing")
                    .Add("@ChheadNo", SqlDbType.VarChar, 10, "ChheadNo")
                    .Add("@NameOfGoods", SqlDbType.VarChar, 150, "NameOfGoods")

                    .Add("@UpdateFlag", SqlDbType.Char, 1, "UpdateFlag")

                    .Add("@BeforeBasic", SqlDbType.Float, 8, "RateFrmDB")
                    .Add("@Date", SqlDbType.SmallDateTime, 8, "Date")
                    .Add("@JobType", SqlDbType.Char, 1, "JobType")
                    .Add("@RMSP", SqlDbType.Char, 1, "RMSP")
                    .Add("@ComID", SqlDbType.Int, 4, "ComID")
                    .Add("@PeriodID", SqlDbType.Int, 4, "PeriodID")
                    .Add("@CrId", SqlDbType.VarChar, 4, "UserID")
                    .Add("@Itemtype", SqlDbType.VarChar, 4, "Itemtype")
                    ' Each source column name, including "Sr. No" with its space and period, must
                    ' match a column of DtItemDetails exactly.
                    .Add("@SrNo", SqlDbType.Int, 4, "Sr. No")

                End With
                ' Update runs the insert command once for each row in the Added state. By default
                ' it then marks those rows Unchanged, so calling again on the same table does not
                ' insert them twice.
                daDebitItemdetail.Update(DtItemDetails)
                'save StockRollDetail
                If strItemType <> "F" Then
                    ' The same shape check applies here: only a roll table with exactly 6 columns
                    ' is extended.
                    If DtRollDetails.Columns.Count = 6 Then
                        DtRollDetails = AddDataColumnsToSalesRollTable(DtRollDetails)
                    End If
                    Dim daDebitRollDetail As New SqlDataAdapter
                    daDebitRollDetail.InsertCommand = New SqlClient.SqlCommand("Usp_SaveSalesStockRollDtl", conn, trans)
                    daDebitRollDetail.InsertCommand.CommandType = CommandType.StoredProcedure

                    With daDebitRollDetail.InsertCommand.Parameters
                        .Add("@STKHdrTransNo", SqlDbType.VarChar, 13, "TransNo")
                        .Add("@STKItem", SqlDbType.VarChar, 50, "Item")
                        .Add("@STKRollNo", SqlDbType.VarChar, 10, "RollNo")
                        ' The OutQty column supplies the roll quantity written as STKUnits.
                        .Add("@STKUnits", SqlDbType.Float, 8, "OutQty")
                        .Add("@UpdateFlag", SqlDbType.Char, 1, "UpdateFlag")
                    End With
                    daDebitRollDetail.Update(DtRollDetails)
                End If

                'save StockOrderDetail
                If Not DtOrderDetails Is Nothing Then
                    ' An order table that is missing or empty is skipped.
                    If DtOrderDetails.Rows.Count > 0 Then
                        ' With exactly 5 columns, UpdateFlag (default "N") and TransNo (default
                        ' the newly assigned strTransNo) are added. Existing rows take these
                        ' defaults, so every order row carries the header number.
                        If DtOrderDetails.Columns.Count = 5 Then
                            Dim dc As DataColumn = New DataColumn

                            dc.ColumnName = "UpdateFlag"
                            dc.DataType = GetType(Char)
                            dc.DefaultValue = "N"
                            DtOrderDetails.Columns.Add(dc)

                            dc = New DataColumn
                            dc.ColumnName = "TransNo"
                            dc.DataType = GetType(String)
                            dc.DefaultValue = strTransNo
                            DtOrderDetails.Columns.Add(dc)
                        End If

                        Dim daDebitOrderDetail As New SqlDataAdapter
                        daDebitOrderDetail.InsertCommand = New SqlClient.SqlCommand("Usp_SaveSaleStockOrdDtl", conn, trans)
                        daDebitOrderDetail.InsertCommand.CommandType = CommandType.StoredProcedure

                        With daDebitOrderDetail.InsertCommand.Parameters
                            .Add("@STKHdrTransNo", SqlDbType.VarChar, 13, "TransNo")
                            .Add("@sTKItem", SqlDbType.VarChar, 50, "Item")
                            .Add("@ORDTransNo", SqlDbType.VarChar, 13, "Entry No")
                            .Add("@STKdOCQTY", SqlDbType.Float, 8, "UNITS")
                            .Add("@UpdateFlag", SqlDbType.Char, 1, "UpdateFlag")
                        End With
                        daDebitOrderDetail.Update(DtOrderDetails)
                    End If
                End If

            End If
            ' The commit decision rests on StrMsg from the header save, since the invoice-number
            ' failure has already exited.
            If StrMsg <> "" Then
                fnSaveSalesMAH = False
                trans.Rollback()
            Else
                fnSaveSalesMAH = True
                trans.Commit()
            End If

        Catch ex As Exception
            ' strSQL holds the text of the last command built, which identifies the procedure call
            ' that was running when the error occurred.
            FnLogDlError(ex, strSQL, "clsDataLayer.fnSaveSalesMAH")
            If Not trans Is Nothing Then trans.Rollback()
            fnSaveSalesMAH = False
        Finally
            conn.Close()
        End Try
        If Not trans Is Nothing Then trans.Dispose()
    End Function
    ''' <summary>
    ''' Loads one voucher by strTransNo outside any transaction. Any error returns Nothing without
    ''' logging, and the connection is closed in Finally.
    ''' </summary>
    Public Function fnGetSingleVoucherMAH() As DataSet
        Dim objDs As New DataSet
        Dim strSQL As String
        Try
            If conn.State = 0 Then
                fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim cmd As SqlCommand = fnCreateProcCommand(Nothing, "Usp_GetSingleVoucher", strTransNo)
            strSQL = cmd.CommandText
            objDs = fnFillProcDataset(cmd)
            Return objDs
        Catch Excp As Exception
            objDs = Nothing
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Private Function fnCreateProcCommand(ByVal trans As SqlTransaction, ByVal strProcName As String, ByVal ParamArray values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(String.Empty, conn, trans)
        Dim strNames(values.Length - 1) As String
        For j As Integer = 0 To values.Length - 1
            strNames(j) = "@p" & j
            cmd.Parameters.AddWithValue(strNames(j), If(values(j) Is Nothing, CObj(String.Empty), values(j)))
        Next
        cmd.CommandType = CommandType.Text
        cmd.CommandText = "Execute " & strProcName & " " & String.Join(", ", strNames)
        Return cmd
    End Function

    ''' <summary>
    ''' Fill leaves an already open connection open, so the caller's connection and transaction stay
    ''' in use. Callers read Tables(0).Rows(0), so a procedure that returns no rows raises an
    ''' exception, which the caller's Catch handles.
    ''' </summary>
    Private Function fnFillProcDataset(ByVal cmd As SqlCommand) As DataSet
        Dim objDsResult As New DataSet
        Using da As New SqlDataAdapter(cmd)
            da.Fill(objDsResult)
        End Using
        Return objDsResult
    End Function
End Class
