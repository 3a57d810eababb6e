' Saves a share bill and all of its accounting postings inside one SQL transaction, reading its
' inputs from fields of the partial clsDataLayer class. The steps run in a fixed order: check the
' numbers queued for deletion, save the bill header, list old rows through USP_DeleteTradingDtl,
' save each detail row with its day book, lot and capital-gain postings, post the broker-bill
' lines, post sale and purchase totals per segment, post taxes, then delete the listed old rows.
' Most calls read a first result row holding ErrMsg, Result and Number, and a non-empty ErrMsg
' rolls everything back. Success commits; failure leaves the reason in StrMsg and clears
' strTransNo.
Imports System.Data.SqlTypes, System.Drawing.Graphics, System.Drawing, System.Math, System.Data, System.Data.SqlClient, System.Text, System.Configuration
Imports System.Security.Cryptography
Imports libMessages.clsMessages
Imports libDAAB.SqlHelper
Imports SolleTix.Galnelin.DataLayer.clsDataLayer
Imports zxing
Imports libDAAB


Partial Public Class clsDataLayer

    ''' <summary>
    ''' Returns True only after Commit. Any early exit, procedure error or exception returns False,
    ''' with the reason in StrMsg and strTransNo set to "". The code reads class fields set
    ''' beforehand: strTransNo, dtTransDate, strDeleted, dtEntryDetails, dtBrokerbill, dtTax,
    ''' dtShh_GainLoss and the segment totals. Early Exit Function paths never assign the function
    ''' name, so they return the Boolean default False.
    ''' </summary>
    Public Function fnSaveSharebill() As Boolean

        Dim blSave As Boolean

        ' sqlTrans stays Nothing if an exception occurs before BeginTransaction, which is why both
        ' the Catch and the Dispose after End Try test it first.
        Dim sqlTrans As SqlTransaction
        Dim strOldTransNo As String = ""
        ' strSQL always holds the last statement built, and the Catch appends it to StrMsg so a
        ' failure report shows which call broke.
        Dim strSQL As String
        ' The incoming number is kept because the header call replaces strTransNo with the number
        ' it returns; Usp_UpdateLotNo later needs this old number to move purchase lots onto the
        ' new detail numbers.
        strOldTransNo = strTransNo

        Try

            ' The connection is opened only when closed. The Finally closes it on every path,
            ' including the early Exit Function returns, which still run Finally.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Every later command, including the delete check in fnValidateDelShBillOnSave, is
            ' given sqlTrans, so all header, detail, day book, tax and delete writes commit or
            ' roll back as one unit.
            sqlTrans = conn.BeginTransaction("Daybook Transaction")

            Dim strPreDeleteNo As String = ""

            'Get Lotno information
            strSQL = "Execute Usp_getLotForShareBillEntry  '" & StartDate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & EndDate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ," & intLoggedCompanyID & ",'" & Replace(strTransNo, "'", "''") & "'"
            Dim dsLotInfo As DataTable = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL).Tables(0)


            ' strDeleted is taken to carry a leading separator, so Mid(...,2) drops its first
            ' character: ",T1,T2" becomes "T1,T2". When strDeleted is empty it stays empty; Split
            ' then returns one empty element and the loop below still runs once with "".
            If strDeleted <> "" Then
                strDeleted = Mid(strDeleted, 2)
            End If


            ' Untyped, so it simply holds the String array that Split returns.
            Dim strArrDel
            Dim i As Integer

            Dim strDeleteMsg As String = ""
            strArrDel = Split(strDeleted, ",")

            ' StrMsg is overwritten on each pass, so on its own it would reflect only the last
            ' number checked. strDeleteMsg collects every number whose check returned a message,
            ' and the block after the loop turns that list into StrMsg, so any failing number
            ' stops the save before anything is written.
            For i = 0 To UBound(strArrDel)
                strPreDeleteNo = strArrDel(i).ToString()
                StrMsg = fnValidateDelShBillOnSave(sqlTrans, strPreDeleteNo)
                If StrMsg <> "" Then
                    ' Removing the number before appending it keeps each failing number listed
                    ' once even when strDeleted repeats it; "T1,T1" yields a single "T1" line.
                    strDeleteMsg = strDeleteMsg.Replace(strPreDeleteNo & vbCrLf, "")
                    strDeleteMsg = strDeleteMsg & strPreDeleteNo & vbCrLf

                End If
            Next

            If strDeleteMsg <> "" Then
                StrMsg = "Following transaction(s) has corresponding Decrease entry so entry can't be Deleted." & vbCrLf & strDeleteMsg
            End If
            ' Nothing has been written yet, so the rollback only ends the transaction; strTransNo
            ' is cleared as on every other failure path.
            If StrMsg <> "" Then
                blSave = False
                sqlTrans.Rollback()
                strTransNo = ""
                Exit Function
            End If


            ' Dates go in as unquoted yyyyMMdd numbers and every text value has its single quotes
            ' doubled. The loss is forced negative whatever sign it arrives with: 250 and -250
            ' both become -250, while the gain is passed as given.
            strSQL = "Execute Usp_CallSaveTrading_Hdr '" & Replace(strTransNo, "'", "''") & "', " & Format(dtTransDate, "yyyyMMdd") & ", '" & Replace(strShh_SettNo, "'", "''") & "', " _
                & "'" & Replace(strShh_BillNo, "'", "''") & "', '" & Replace(strBroker, "'", "''") & "', '" & Replace(strBrokerhHD, "'", "''") & "', " & fnSqlNumber(dblTrade_TradingGain) _
                & ", " & fnSqlNumber(abs(dblTrade_TradingLoss) * -1) & ", " & fnSqlNumber(dblAmount) & ", " & intLoggedCompanyID & ", " & intGrpCompanyId & ",'" & Replace(strUserID, "'", "''") & "','" & Replace(strSupportDoc, "'", "''") & "'"


            Dim dsHeader As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)


            ' The header procedure answers with one row: ErrMsg, blank on success; Result, stored
            ' in intTrhID; and Number, which becomes strTransNo for every later call. A null
            ' Number becomes "".
            StrMsg = dsHeader.Tables(0).Rows(0)("ErrMsg").ToString()

            intTrhID = dsHeader.Tables(0).Rows(0)("Result")
            strTransNo = IIf(IsDBNull(dsHeader.Tables(0).Rows(0)("Number")), "", dsHeader.Tables(0).Rows(0)("Number"))

            If StrMsg <> "" Then
                blSave = False
                sqlTrans.Rollback()
                strTransNo = ""
                Exit Function
            End If

            strSQL = "USP_DeleteTradingDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""


            ' The dataset returned here is kept until the end of the save, where each Trd_TransNo
            ' it lists is removed with Usp_DelTrdDtl after the new details and postings have been
            ' written.
            Dim dsDelTrading As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)

            '-------------------------------------------------DETAIL-------------------------------------------------
            Dim i1 As Integer
            Dim i2 As Integer
            Dim strDTransNo As String
            Dim dtrow As DataRow

            Dim intDealDt As Integer
            Dim strScript As String
            Dim strDT As String
            Dim strPS As String
            Dim strDPName As String
            Dim strTranstype As String
            Dim strDrCr As String
            Dim strAccount As String
            Dim dblQty As Double
            Dim dblNetRate As Double
            Dim dblNetAmount As Double
            Dim dblBrokAmt As Double
            Dim dblRate As Double
            Dim dblTrdAmount As Double
            Dim strSettelment_No As String
            Dim strBILL_No As String
            Dim strAuction As Boolean

            Dim type As String
            ' Reused for the result of each detail save and each capital-gain voucher.
            Dim datasets As DataSet

            ' Collects the detail numbers, comma-joined, in dtEntryDetails order; the broker-bill
            ' loop later picks them up by position.
            Dim ArrTransFromDetail As String
            ArrTransFromDetail = ""

            Dim arryStrDTransNo() As String
            'Save Details
            For i1 = 0 To dtEntryDetails.Rows.Count - 1
                ' A blank detail number is sent, so Usp_CallSaveTrading_Dtl returns the number for
                ' this row, which then keys every posting made for the row.
                strDTransNo = ""
                dtrow = dtEntryDetails.Rows(i1)

                ' Format yields an eight-digit yyyyMMdd string that VB converts to Integer here,
                ' so the deal date travels as a plain number in every call below.
                intDealDt = Format(dtrow("Trd_DealDt"), "yyyyMMdd")
                strScript = dtrow("Trd_ScriptName")
                strDT = dtrow("Trd_DT")
                strPS = dtrow("Trd_Ps")

                If IsDBNull(dtrow("DP")) Then
                    strDPName = ""
                Else
                    strDPName = dtrow("DP")
                End If
                ' strShh_DPName is a class field overwritten on each row, so after the loop it
                ' holds the DP of the last detail row.
                strShh_DPName = strDPName


                ' Only "P" counts as a purchase; any other Trd_Ps value, including "S", is treated
                ' as DECREASE with credit side "C".
                If strPS = "P" Then
                    strTranstype = "INCREASE"
                    strDrCr = "D"
                Else
                    strTranstype = "DECREASE"
                    strDrCr = "C"
                End If


                ' The account head is quote-escaped once here, which is why the later statements
                ' in this loop insert strAccount without Replace.
                strAccount = Replace(IIf(IsDBNull(dtrow("AcHead")), "", dtrow("AcHead")), "'", "''")
                dblQty = dtrow("Trd_Qty")
                dblNetRate = dtrow("Trd_NetRate")
                dblNetAmount = dtrow("Trd_NetAmount")
                dblBrokAmt = dtrow("Trd_BrokAmt")
                dblRate = dtrow("Trd_Rate")
                dblTrdAmount = dtrow("Trd_Amount")
                strSettelment_No = strShh_SettNo
                strBILL_No = strShh_BillNo

                ' Trd_Auction is optional. When the column is missing, strAuction keeps its
                ' default False for every row; when present, a null counts as False. The value
                ' goes to the procedure as 1 or 0.
                If dtEntryDetails.Columns("Trd_Auction") IsNot Nothing Then
                    strAuction = IIf(IsDBNull(dtrow("Trd_Auction")), False, dtrow("Trd_Auction"))
                End If

                type = dtrow("Trd_Type")

                ' Arguments are positional and must follow the procedure's parameter order: deal
                ' date, blank detail number, bill number, script, DT, PS, quantity and amounts
                ' through fnSqlNumber, a null, company, transaction date and auction flag, with
                ' the row's Trd_Type appended on the next line.
                strSQL = "Usp_CallSaveTrading_Dtl " & intDealDt & ",'" & Replace(strDTransNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "','" & Replace(strScript, "'", "''") & "','" & Replace(strDT, "'", "''") & "'," _
                             & "'" & Replace(strPS, "'", "''") & "'," & fnSqlNumber(dblQty) & "," & fnSqlNumber(dblNetRate) & "," & fnSqlNumber(dblNetAmount) & "," _
                             & fnSqlNumber(dblBrokAmt) & "," & fnSqlNumber(dblRate) & "," & fnSqlNumber(dblTrdAmount) & ",null," & intLoggedCompanyID & "," & Format(dtTransDate, "yyyyMMdd") & "," & IIf(strAuction, 1, 0)
                strSQL = strSQL & ",'" & Replace(type, "'", "''") & "'"

                datasets = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)

                ' The detail number is appended to ArrTransFromDetail before ErrMsg is checked; on
                ' an error the whole transaction is rolled back, so the list is discarded with it.
                StrMsg = datasets.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = datasets.Tables(0).Rows(0)("Result")

                strDTransNo = IIf(IsDBNull(datasets.Tables(0).Rows(0)("Number")), "", datasets.Tables(0).Rows(0)("Number"))
                ArrTransFromDetail = ArrTransFromDetail & strDTransNo & ","
                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                ' Only rows with Trd_DT "I" or "B" get their own day book, lot and capital-gain
                ' postings here; rows with "S" are posted later through the segment totals and are
                ' skipped by the broker-bill loop.
                If strDT = "I" Or strDT = "B" Then
                    ' Writes the day book share entry for this detail number, with the opening and
                    ' allotted flags as 1 or 0, the movement type chosen above, both dates,
                    ' quantity, rate, trade amount, settlement, broker, bill, DP, account head and
                    ' DT. Its result is not read.
                    strSQL = "Execute Usp_SaveDayBookShHdr " & IIf(blnShh_IsOp, 1, 0) & ", '" & Replace(strDTransNo, "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(strScript, "'", "''") & "',"
                    strSQL = strSQL & " NuLL "
                    strSQL += ", '" & Replace(strTranstype, "'", "''") & "'," & Format(dtTransDate, "yyyyMMdd") & "," & intDealDt & ", '', '" & Replace(strPS, "'", "''") & "', " & fnSqlNumber(dblQty) & ", '" & Replace(strRemarks, "'", "''") & "', " & fnSqlNumber(dblRate) & ", " & fnSqlNumber(dblTrdAmount) & ", 0,0, " & IIf(blnShh_Allotted, 1, 0) & ",null, null,"
                    strSQL = strSQL & "Null"
                    strSQL = strSQL & ",'" & Replace(strSettelment_No, "'", "''") & "'"
                    strSQL = strSQL & ",'" & Replace(strBroker, "'", "''") & "'"
                    strSQL = strSQL & ", null, null, '" & Replace(strBILL_No, "'", "''") & "', "
                    strSQL = strSQL & "'" & Replace(strDPName, "'", "''") & "'"
                    strSQL = strSQL & ", " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & "'" & Replace(StrMsg, "'", "''") & "', " & "Null" & ",7"
                    strSQL = strSQL & ",'" & strAccount & "','" & Replace(strDT, "'", "''") & "'"
                    Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)


                    'Update LotNo
                    If strPS = "P" Then
                        ' For purchases, lots recorded under the number that arrived in strTransNo
                        ' are re-pointed to this row's new detail number, for the row's script and
                        ' company.
                        strSQL = "Execute Usp_UpdateLotNo  '" & Replace(strOldTransNo, "'", "''") & "','" & Replace(strDTransNo, "'", "''") & "','" & Replace(strScript, "'", "''") & "'," & intLoggedCompanyID & ""
                        Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
                    End If


                    ' Capital-gain rows already stored for this detail number are deleted first,
                    ' so the rows inserted below replace them rather than add to them.
                    If strPS = "S" Then


                        'Update capital Gain
                        strSQL = "exec Usp_DeleteDaybook_CapGain '" & Replace(strDTransNo, "'", "''") & "'," & intLoggedCompanyID
                        Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)

                        Dim strGainAccount As String = ""

                        ' When dtShh_GainLoss is Nothing, a sale row gets no capital-gain postings
                        ' and the save simply continues.
                        If (dtShh_GainLoss IsNot Nothing) Then
                            'FIFO Accounting for Sales

                            dtShh_GainLoss.DefaultView.RowFilter = ""
                            ' The filter is cleared, then set to this row's script and to lots
                            ' with a positive sale quantity; the script name has its quotes
                            ' doubled so the expression parses. Each ToTable call makes a fresh
                            ' copy of the filtered rows, so the per-account filter set on
                            ' dtGainLoss further down does not disturb this loop.
                            dtShh_GainLoss.DefaultView.RowFilter = "Script ='" & Replace(strScript, "'", "''") & "' and [Sales No.(s)] > 0"

                            Dim drGainLossTrans As DataRow
                            Dim dblOrgSaleAmt As Double
                            Dim dblOrgSaleRate As Double
                            Dim dblSaleQty As Double
                            Dim GainLoss As Double

                            strOrgLotHead = ""
                            ' Recreated for each sale row, so the one-voucher-per-account rule
                            ' applies within a row, not across rows.
                            Dim lstPostedHeads As New System.Collections.Generic.List(Of String)
                            For i2 = 0 To dtShh_GainLoss.DefaultView.ToTable.Rows.Count - 1
                                drGainLossTrans = dtShh_GainLoss.DefaultView.ToTable.Rows(i2)

                                ' For each lot, dblOrgSaleAmt is the lot's Rate times its sold
                                ' quantity and dblOrgSaleRate is this row's sale rate times the
                                ' same quantity, both rounded to 2 places. With Rate 100, 10 sold
                                ' and dblRate 120 they are 1000 and 1200. Gain/Loss is taken from
                                ' the table, not recomputed.
                                dblOrgSaleAmt = Math.Round(drGainLossTrans("Rate") * drGainLossTrans("Sales No.(s)"), 2)
                                dblOrgSaleRate = Math.Round(dblRate * drGainLossTrans("Sales No.(s)"), 2)
                                dblSaleQty = drGainLossTrans("Sales No.(s)")
                                GainLoss = Math.Round(drGainLossTrans("Gain/Loss"), 2)
                                strGainAccount = Replace(drGainLossTrans("Account"), "'", "''")

                                If dblSaleQty > 0 Then
                                    ' The gain account is checked first; any non-empty answer from
                                    ' usp_chkIsExistInAccount is treated as an error message and
                                    ' rolls back the whole save.
                                    strSQL = "Execute usp_chkIsExistInAccount '" & strGainAccount & "', " & intLoggedCompanyID
                                    StrMsg = SqlHelper.ExecuteScalar(sqlTrans, CommandType.Text, strSQL)
                                    If (StrMsg <> "") Then
                                        blSave = False
                                        sqlTrans.Rollback()
                                        strTransNo = ""
                                        Exit Function
                                    End If

                                    ' One capital-gain row is inserted per lot, linking the lot's
                                    ' own TransNo and deal date to this sale's detail number,
                                    ' rates, amounts and gain account.
                                    strSQL = "Execute Usp_InsertDaybook_CapGain '" & Replace(drGainLossTrans("Script"), "'", "''") & "', " & fnSqlNumber(dblSaleQty) & ", " _
                                        & "'" & Format(drGainLossTrans("Deal Date"), "yyyyMMdd") & "', " _
                                        & "'" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(drGainLossTrans("Rate")) & ", " & fnSqlNumber(dblRate) & ", " & fnSqlNumber(dblOrgSaleAmt) & ", " _
                                        & fnSqlNumber(dblOrgSaleRate) & ", " & fnSqlNumber(GainLoss) & ", '" & Replace(drGainLossTrans("TransNo"), "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", '" & Replace(strDTransNo, "'", "''") & "','" & strGainAccount & "'"



                                    Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)

                                    Dim strHeadList As String = ""


                                    ' lstPostedHeads holds the accounts already posted for this
                                    ' line, so this check matches whole account names.
                                    If Not lstPostedHeads.Contains(strGainAccount) Then

                                        ' The copy holds this script's sold lots. Summing
                                        ' Gain/Loss per account gives one net figure, so only one
                                        ' voucher is posted per account however many lots share
                                        ' it. A null sum becomes 0. Lots of +150 and -30 on the
                                        ' same account give 120.
                                        Dim dtGainLoss As DataTable = dtShh_GainLoss.DefaultView.ToTable
                                        'Because paid Ammount will be nagative so it will not reduce to amount to total
                                        Dim netGainLoss As Double = IIf(IsDBNull(dtGainLoss.Compute("sum([Gain/Loss])", "Account='" & strGainAccount & "'")), 0, dtGainLoss.Compute("sum([Gain/Loss])", "Account='" & strGainAccount & "'"))

                                        ' Narrows the copy to this account, so the narration lists
                                        ' only the lots behind the net figure.
                                        dtGainLoss.DefaultView.RowFilter = "Account='" & strGainAccount & "'"

                                        For j As Integer = 0 To dtGainLoss.DefaultView.Count - 1
                                            With dtGainLoss.DefaultView(j)

                                                ' Each lot adds "Script Qty: q Pur Rate: r Sale
                                                ' Rate: s,", where the sale rate is Sales Amount
                                                ' divided by the quantity: a Sales Amount of 1200
                                                ' over 10 sold gives 120. A zero quantity shows the
                                                ' Sales Amount itself instead of dividing.
                                                strHeadList = strHeadList + .Item("Script")
                                                strHeadList += " Qty: " & Math.Round(.Item("sales No.(s)"), 2)
                                                strHeadList += " Pur Rate: " & Math.Round(.Item("Rate"), 2)
                                                If .Item("sales No.(s)") = 0 Then
                                                    strHeadList += " Sale Rate: " & Math.Round(.Item("Sales Amount"), 2) & ","
                                                Else
                                                    strHeadList += " Sale Rate: " & Math.Round(.Item("Sales Amount") / .Item("sales No.(s)"), 2) & ","
                                                End If

                                            End With
                                        Next

                                        ' Drops the trailing comma left by the last lot.
                                        If strHeadList.Length > 0 Then
                                            strHeadList = strHeadList.Substring(0, strHeadList.Length - 1)
                                        End If

                                        Dim emptyVal As String = ""
                                        ' A blank first argument is passed; the amount is the
                                        ' absolute net gain or loss and the narration is the lot
                                        ' list. The returned Number, kept in strDaybookID, ties
                                        ' the payment detail below to this voucher.
                                        strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(emptyVal, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Abs(netGainLoss)) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "
                                        strSQL = strSQL & "NULL,"
                                        strSQL = strSQL & "NULL,"
                                        strSQL = strSQL & "'" & Replace(strHeadList, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & strAccount & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0, 1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strDTransNo, "'", "''") & "',0,'" & Replace(strSupportDoc, "'", "''") & "' "
                                        strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"

                                        datasets = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)

                                        StrMsg = datasets.Tables(0).Rows(0)("ErrMsg").ToString()
                                        intTrhID = datasets.Tables(0).Rows(0)("Result")

                                        Dim strDaybookID As String = IIf(IsDBNull(datasets.Tables(0).Rows(0)("Number")), "", datasets.Tables(0).Rows(0)("Number"))

                                        If StrMsg <> "" Then
                                            blSave = False
                                            sqlTrans.Rollback()
                                            strTransNo = ""
                                            Exit Function
                                        End If

                                        ' The sign of the net figure picks the side: a net of 150
                                        ' posts "C" for 150, a net of -80 posts "D" for 80, and
                                        ' zero posts "D" for 0. The gain account and the row's
                                        ' account head follow the amount.
                                        strSQL = "Usp_SavePaymentDtl  '" & Replace(strDaybookID, "'", "''") & "', '" & IIf(netGainLoss > 0, "C", "D") & "',"
                                        strSQL = strSQL & fnSqlNumber(Abs(netGainLoss)) & ",'" & strGainAccount & "','" & strAccount & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId

                                        strSQL = strSQL & ", 0,0,0,0,'','', "
                                        strSQL = strSQL & "Null"
                                        strSQL = strSQL & ",'',0,0,0,0,0,'' "
                                        Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
                                    End If
                                    ' strOrgLotHead is a class field that gathers account names
                                    ' with no separator across the lots of the current sale row;
                                    ' it is reset only where the lot loop starts for each row.
                                    strOrgLotHead = strOrgLotHead + strGainAccount
                                    ' Recording the account after posting makes later lots on the
                                    ' same account skip the voucher while still getting their own
                                    ' capital-gain row.
                                    lstPostedHeads.Add(strGainAccount)
                                End If
                            Next
                        End If
                    End If
                End If


            Next


            ' Removing the trailing comma keeps Split from adding an empty last element. With no
            ' details the string stays empty and Split yields one empty entry.
            If ArrTransFromDetail.Length > 0 Then
                ArrTransFromDetail = ArrTransFromDetail.Substring(0, ArrTransFromDetail.Length - 1)
            End If

            arryStrDTransNo = ArrTransFromDetail.Split(",")

            Dim strBankNamenew As String

            ' Broker-bill rows are paired with saved detail numbers by index, so dtBrokerbill must
            ' list its rows in the same order as dtEntryDetails. An index past the saved numbers
            ' raises IndexOutOfRangeException, which the Catch turns into a rollback.
            For i = 0 To dtBrokerbill.Rows.Count - 1
                strDTransNo = arryStrDTransNo(i)
                dtrow = dtBrokerbill.Rows(i)


                intDealDt = Format(dtrow("Trd_DealDt"), "yyyyMMdd")
                strScript = dtrow("Trd_ScriptName")
                strDT = dtrow("Trd_DT")
                strPS = dtrow("Trd_Ps")
                If strPS = "P" Then
                    strTranstype = "INCREASE"
                    strDrCr = "D"
                Else
                    strTranstype = "DECREASE"
                    strDrCr = "C"
                End If


                ' Unlike the detail loop, the account head is kept unescaped here, and Replace is
                ' applied where it is used.
                strAccount = IIf(IsDBNull(dtrow("AcHead")), "", dtrow("AcHead"))
                dblQty = dtrow("Trd_Qty")
                dblNetRate = dtrow("Trd_NetRate")
                dblNetAmount = dtrow("Trd_NetAmount")
                dblBrokAmt = dtrow("Trd_BrokAmt")
                dblRate = dtrow("Trd_Rate")
                dblTrdAmount = dtrow("Trd_Amount")
                strSettelment_No = strShh_SettNo
                strBILL_No = strShh_BillNo
                ' strNarration here is the class field, not a local. The segment blocks below
                ' declare their own local strNarration, and the tax voucher later writes to the
                ' class field again.
                strNarration = dtrow("Narr")

                strBankNamenew = ""
                ' The bill number takes precedence over the settlement number. Mid(Trim(...),2)
                ' removes the leading comma, so bill "B12" gives "VIDE BILL NO : B12". With
                ' neither number set, the suffix stays empty.
                If strBILL_No <> "" Then
                    strBankNamenew = ",BILL NO : " + strBILL_No
                ElseIf strSettelment_No <> "" Then
                    strBankNamenew = ",SETT. NO : " + strSettelment_No
                End If

                If strBankNamenew <> "" Then
                    strBankNamenew = "VIDE " + Mid(Trim(strBankNamenew), 2)

                End If


                strNarration = strNarration + " " + strBankNamenew
                ' Rows with DT "S" are skipped because their amounts go into the segment total
                ' vouchers below.
                If strDT <> "S" Then
                    ' The voucher reuses the detail number as its own number. The payment detail
                    ' posts the trade amount on the side chosen by Trd_Ps, between the row's
                    ' account head and the broker head. The voucher's result row is not read.
                    strSQL = "Execute [Usp_SaveShareBillDayBookHdr] '" & Replace(strDTransNo, "'", "''") & "', 7 , '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblTrdAmount) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "
                    strSQL = strSQL & "NULL,"
                    strSQL = strSQL & "NULL,"
                    strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strAccount, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status, 1, 0) & ", 1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strDTransNo, "'", "''") & "'"

                    Call SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)


                    strSQL = "Usp_SavePaymentDtl  '" & Replace(strDTransNo, "'", "''") & "','" & strDrCr & "',"
                    strSQL = strSQL & fnSqlNumber(dblTrdAmount) & ",'" & Replace(strAccount, "'", "''") & "','" & Replace(strBrokerhHD, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                    strSQL = strSQL & ", 0,0,0,0,'','', "
                    strSQL = strSQL & "Null"
                    strSQL = strSQL & ",'',0,0,0,0,0,'' "
                    Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
                End If

            Next

            '----------------------------------------------------------------------------------------------

            Dim strShareBknarration As String = ""

            ' Rebuilt from the last values of strBILL_No and strSettelment_No, which every loop
            ' pass copied from strShh_BillNo and strShh_SettNo. If no loop ran they are Nothing,
            ' which VB compares equal to "", so the suffix stays empty.
            strBankNamenew = ""
            If strBILL_No <> "" Then
                strBankNamenew = ",BILL NO : " + strBILL_No
            ElseIf strSettelment_No <> "" Then
                strBankNamenew = ",SETT. NO : " + strSettelment_No
            End If

            If strBankNamenew <> "" Then
                strBankNamenew = "VIDE " + Mid(Trim(strBankNamenew), 2)

            End If

            'Insert Trading Sales.
            If dbl_TradingSales <> 0 Then
                Dim strNarration As String = ""
                ' Trading sales cover every sale row with Trd_DT "S", whatever its type; the FO,
                ' COM and CUR blocks below narrow the same rows further by the type column.
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='S' and Trd_DT='S' "
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        ' Each row adds " Script NetAmount @ Qty,", with both numbers rounded to 2
                        ' places; a net amount of 1250.456 and a quantity of 10 give " ABC 1250.46
                        ' @ 10," for script ABC.
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If
                ' The trailing comma was trimmed above, and the bill or settlement suffix is
                ' appended after a space.
                strNarration = "SALE OF " + strNarration + " " + strBankNamenew


                ' strShareBknarration is still blank here. The returned Number is stored back into
                ' it and keys the payment detail. The amount is the absolute total, so the sign of
                ' dbl_TradingSales does not matter.
                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_TradingSales)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                ' Sales vouchers pass strTradingGL as the paid-to value and the broker head as the
                ' account. The payment detail then posts "D" with the broker head first and the
                ' trading account second.
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', " _
                    & "'" & Replace(strTradingGL, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '', '" & Replace(strBrokerhHD, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "
                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")


                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Profit or Loss Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_TradingSales)) & ",'" & Replace(strBrokerhHD, "'", "''") & "','" & Replace(strTradingGL, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""

                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"
                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)

            End If

            'Purchase

            If dbl_TradingPurchase <> 0 Then

                Dim strNarration As String = ""
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='P' and Trd_DT='S' "
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If


                strNarration = "PUR OF " + strNarration + " " + strBankNamenew

                ' Reset so the purchase voucher is not given the number the sales voucher returned
                ' above.
                strShareBknarration = ""
                'Save Purchase amount
                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_TradingPurchase)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                ' The roles swap against the sales voucher: the broker head is the paid-to value,
                ' the trading account is the account and memo is fixed at 0. The payment detail
                ' lists the trading account before the broker head.
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strBrokerhHD, "'", "''") & "', 0, '', '" & Replace(strTradingGL, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "

                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")

                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Profit or Loss Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_TradingPurchase)) & ",'" & Replace(strTradingGL, "'", "''") & "','" & Replace(strBrokerhHD, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""

                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"
                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)

            End If
            ' Clearing the filter returns the shared DefaultView to all rows before the next
            ' segment sets its own, and the number is reset so the next voucher starts blank.
            dtEntryDetails.DefaultView.RowFilter = Nothing
            strShareBknarration = ""
            'Insert FO Sales.
            If dbl_FOSales <> 0 Then
                Dim strNarration As String = ""
                ' FO sales narrate only sale rows of type FO and post against str_FoSpecAccount
                ' instead of the trading account; otherwise they follow the trading sales steps.
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='S' and Trd_DT='S' and type ='FO'"
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If
                strNarration = "SALE OF " + strNarration + " " + strBankNamenew


                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_FOSales)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', " _
                    & "'" & Replace(str_FoSpecAccount, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '', '" & Replace(strBrokerhHD, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "

                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")


                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Sold Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_FOSales)) & ",'" & Replace(strBrokerhHD, "'", "''") & "','" & Replace(str_FoSpecAccount, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""

                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"
                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
            End If
            'Purchase

            If dbl_FOPurchase <> 0 Then

                Dim strNarration As String = ""
                ' FO purchases follow the trading purchase pattern, with str_FoSpecAccount in
                ' place of the trading account.
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='P' and Trd_DT='S' and type ='FO'"
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If


                strNarration = "PUR OF " + strNarration + " " + strBankNamenew

                strShareBknarration = ""
                'Save Purchase amount
                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_FOPurchase)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strBrokerhHD, "'", "''") & "', 0, '', '" & Replace(str_FoSpecAccount, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "

                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")

                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Profit or Loss Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_FOPurchase)) & ",'" & Replace(str_FoSpecAccount, "'", "''") & "','" & Replace(strBrokerhHD, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"

                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)

            End If

            ' Same reset as after the FO and trading blocks, so the commodity vouchers start from
            ' an unfiltered view and a blank number.
            dtEntryDetails.DefaultView.RowFilter = Nothing
            strShareBknarration = ""
            'Insert Commodity Sales.
            If dbl_CommoditySales <> 0 Then
                Dim strNarration As String = ""
                ' Commodity sales use type COM rows and str_CommoditySpecAccount, with the same
                ' narration and posting steps as the other sale blocks.
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='S' and Trd_DT='S' and type ='COM'"
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If
                strNarration = "SALE OF " + strNarration + " " + strBankNamenew


                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_CommoditySales)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', " _
                    & "'" & Replace(str_CommoditySpecAccount, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '', '" & Replace(strBrokerhHD, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "

                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")


                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Sold Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_CommoditySales)) & ",'" & Replace(strBrokerhHD, "'", "''") & "','" & Replace(str_CommoditySpecAccount, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""

                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"
                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
            End If

            'Insert Commodity Purchase.
            If dbl_CommodityPurchase <> 0 Then

                Dim strNarration As String = ""
                ' Commodity purchases mirror the other purchase blocks, posting between
                ' str_CommoditySpecAccount and the broker head.
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='P' and Trd_DT='S' and type ='COM'"
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If


                strNarration = "PUR OF " + strNarration + " " + strBankNamenew
                strShareBknarration = ""
                'Save Purchase amount
                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_CommodityPurchase)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strBrokerhHD, "'", "''") & "', 0, '', '" & Replace(str_CommoditySpecAccount, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "

                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")


                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Profit or Loss Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_CommodityPurchase)) & ",'" & Replace(str_CommoditySpecAccount, "'", "''") & "','" & Replace(strBrokerhHD, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"
                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)

            End If

            ' Same reset before the currency vouchers.
            dtEntryDetails.DefaultView.RowFilter = Nothing
            strShareBknarration = ""
            'Insert Currency Sales.
            If dbl_CurrencySales <> 0 Then
                Dim strNarration As String = ""
                ' Currency sales use type CUR rows and str_currencySpecAccount.
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='S' and Trd_DT='S' and type ='CUR'"
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If
                strNarration = "SALE OF " + strNarration + " " + strBankNamenew


                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_CurrencySales)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', " _
                    & "'" & Replace(str_currencySpecAccount, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '', '" & Replace(strBrokerhHD, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "

                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")


                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Sold Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_CurrencySales)) & ",'" & Replace(strBrokerhHD, "'", "''") & "','" & Replace(str_currencySpecAccount, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""

                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"
                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
            End If

            'Insert Currency Purchase.
            If dbl_CurrencyPurchase <> 0 Then

                Dim strNarration As String = ""
                ' Currency purchases mirror the other purchase blocks, with
                ' str_currencySpecAccount.
                dtEntryDetails.DefaultView.RowFilter = "Trd_PS='P' and Trd_DT='S' and type ='CUR'"
                For i = 0 To dtEntryDetails.DefaultView.ToTable.Rows.Count - 1
                    With dtEntryDetails.DefaultView.ToTable.Rows(i)
                        strNarration = strNarration + " " & .Item("Trd_ScriptName") & " " + Math.Round(.Item("Trd_NetAmount"), 2).ToString + " @ " + Math.Round(.Item("Trd_Qty"), 2).ToString + ","
                    End With
                Next
                If strNarration.Length > 0 Then
                    strNarration = strNarration.Substring(0, strNarration.Length - 1)
                End If


                strNarration = "PUR OF " + strNarration + " " + strBankNamenew

                strShareBknarration = ""
                'Save Purchase amount
                strSQL = "Execute Usp_CallSaveDayBookHdr '" & Replace(strShareBknarration, "'", "''") & "', 7, '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(Math.Abs(dbl_CurrencyPurchase)) & ", '', '', '', "
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "NULL,"
                strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strBrokerhHD, "'", "''") & "', 0, '', '" & Replace(str_currencySpecAccount, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", 0,1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "',0,'' "

                strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
                Dim dsdayBook As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                StrMsg = dsdayBook.Tables(0).Rows(0)("ErrMsg").ToString()
                intTrhID = dsdayBook.Tables(0).Rows(0)("Result")


                strShareBknarration = IIf(IsDBNull(dsdayBook.Tables(0).Rows(0)("Number")), "", dsdayBook.Tables(0).Rows(0)("Number"))


                If StrMsg <> "" Then
                    blSave = False
                    sqlTrans.Rollback()
                    strTransNo = ""
                    Exit Function
                End If

                'Save Profit or Loss Amount
                strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBknarration, "'", "''") & "', 'D',"
                strSQL = strSQL & fnSqlNumber(Math.Abs(dbl_CurrencyPurchase)) & ",'" & Replace(str_currencySpecAccount, "'", "''") & "','" & Replace(strBrokerhHD, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                strSQL = strSQL & ", 0,0,0,0,'','', "
                strSQL = strSQL & "Null"
                strSQL = strSQL & ",'',0,0,0,0,0,'' "

                Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)

            End If

            ' Leaves the view unfiltered, so later readers of dtEntryDetails see all its rows
            ' after the save.
            dtEntryDetails.DefaultView.RowFilter = Nothing
            '-----------------Brokerage || Stt || Taxes Start

            Dim dtTaxTRD As DataRow
            Dim ipTax As Integer

            Dim strShareBkNo As String = ""
            ' A Decimal despite its prefix, so tax amounts add up without Integer truncation:
            ' 40.25 and 9.75 give 50.00.
            Dim intTotalTaxAmt As Decimal = 0

            If Not dtTax Is Nothing Then

                ' Each tax row is saved with a blank number. strShareBkNo is overwritten on each
                ' row, so after the loop it holds the Number from the last row, and that number
                ' keys the single tax voucher and all of its payment lines.
                For ipTax = 0 To dtTax.Rows.Count - 1
                    dtTaxTRD = dtTax.Rows(ipTax)

                    strSQL = "Execute Usp_CallSaveTradingTax_Dtl '', " & intLoggedCompanyID & ", " & intGrpCompanyID & ", " & dtTaxTRD("TT_SrNo") & ", '" & Replace(dtTaxTRD("TT_TaxHead"), "'", "''") & "', " & fnSqlNumber(dtTaxTRD("TT_TaxAmt")) & ", '" & Replace(strTransNo, "'", "''") & "', " & Format(dtTransDate, "yyyyMMdd") & ""

                    Dim dsTradingtTax As DataSet = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)
                    StrMsg = dsTradingtTax.Tables(0).Rows(0)("ErrMsg").ToString()
                    intTrhID = dsTradingtTax.Tables(0).Rows(0)("Result")

                    strShareBkNo = IIf(IsDBNull(dsTradingtTax.Tables(0).Rows(0)("Number")), "", dsTradingtTax.Tables(0).Rows(0)("Number"))
                    intTotalTaxAmt = intTotalTaxAmt + dtTaxTRD("TT_TaxAmt")

                    If StrMsg <> "" Then
                        blSave = False
                        sqlTrans.Rollback()
                        strTransNo = ""
                        Exit Function
                    End If
                Next

                ' One voucher carries the summed tax, then one "D" payment line per tax row posts
                ' that row's amount between its tax head and the broker head. Taxes of 40 and 10
                ' give a voucher of 50 with lines of 40 and 10.
                If dtTax.Rows.Count > 0 Then
                    ' Assigns the class-level strNarration; the locals declared inside the segment
                    ' blocks went out of scope at their End If.
                    strNarration = "Broker Bill Taxes " & strBankNamenew

                    strSQL = "Execute [Usp_SaveShareBillDayBookHdr] '" & Replace(strShareBkNo, "'", "''") & "', 7 , '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(intTotalTaxAmt) & ", '" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', '" & Replace(strChequeNo, "'", "''") & "', "
                    strSQL = strSQL & "NULL,"
                    strSQL = strSQL & "NULL,"
                    strSQL = strSQL & "'" & Replace(strNarration, "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " & IIf(blnMemo, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strBrokerhHD, "'", "''") & "', " & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status, 1, 0) & ", 1, '" & Replace(strUserID, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'"

                    Call SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strSQL)

                    For ipTax = 0 To dtTax.Rows.Count - 1
                        dtTaxTRD = dtTax.Rows(ipTax)

                        strSQL = "Usp_SavePaymentDtl  '" & Replace(strShareBkNo, "'", "''") & "', 'D',"
                        strSQL = strSQL & fnSqlNumber(dtTaxTRD("TT_TaxAmt")) & ",'" & Replace(dtTaxTRD("TT_TaxHead"), "'", "''") & "','" & Replace(strBrokerhHD, "'", "''") & "','',''," & intLoggedCompanyID & "," & intGrpCompanyId & ""
                        strSQL = strSQL & ", 0,0,0,0,'','', "
                        strSQL = strSQL & "Null"
                        strSQL = strSQL & ",'',0,0,0,0,0,'' "
                        Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
                    Next

                End If
            End If

            '------------------------------------------------- Ins Tax End ------------------------------------------------

            'Delete Transaction which saved for the forward tax.
            If Not dsDelTrading Is Nothing Then
                ' Each Trd_TransNo that USP_DeleteTradingDtl returned before the details were
                ' saved is now removed, inside the same transaction.
                Dim dtDeleteTrade As DataTable = dsDelTrading.Tables(0)

                For j As Integer = 0 To dtDeleteTrade.Rows.Count - 1
                    strSQL = "Usp_DelTrdDtl  " & intLoggedCompanyID & ",'" & Replace(dtDeleteTrade.Rows(j)("Trd_TransNo"), "'", "''") & "'"
                    Call SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSQL)
                Next
            End If


            ' StrMsg holds the last message any step set, and each earlier message was already
            ' checked, so a save that gets this far commits unless that last value is non-empty.
            If StrMsg <> "" Then
                blSave = False
                sqlTrans.Rollback()
                strTransNo = ""
            Else
                blSave = True
                sqlTrans.Commit()

            End If
        Catch ex As Exception
            ' Rollback runs only when a transaction was started and is still live. After Commit or
            ' Rollback, SqlTransaction.Connection is Nothing, so a failure after the commit does
            ' not attempt a second rollback.
            If sqlTrans IsNot Nothing AndAlso sqlTrans.Connection IsNot Nothing Then
                sqlTrans.Rollback()
            End If
            blSave = False
            ' The message joins the exception text, its inner exception and the last SQL built, so
            ' it shows the failing statement with its values.
            StrMsg = "Save failed: " + ex.Message
            If ex.InnerException IsNot Nothing Then
                StrMsg = StrMsg & " | Inner: " + ex.InnerException.Message
            End If
            If strSQL <> "" Then
                StrMsg = StrMsg & " | Last SQL: " + strSQL
            End If
            strTransNo = ""
        Finally
            conn.Close()

        End Try
        ' Reached only when the Try block finishes without Exit Function; the early-failure
        ' returns skip these lines.
        If sqlTrans IsNot Nothing Then
            sqlTrans.Dispose()
        End If
        fnSaveSharebill = blSave

    End Function


End Class
