Imports libDAAB.SqlHelper

Partial Public Class clsDataLayer
#Region "Sales"
#Region "Sales MAH"

    ''' <summary>
    ''' Rewrites a sale from the class fields inside one transaction: it saves the daybook header,
    ''' rebuilds the ledger lines, refreshes stock and invoice headers, re-saves item, roll and
    ''' order lines, then commits only if the header procedure reported no error. It returns True
    ''' only on commit. Every step runs on the transaction tr, so a failure at any point rolls back
    ''' all of them.
    ''' </summary>
    Public Function fnEditSalesMAH() As Boolean
        Dim tr As SqlClient.SqlTransaction

        Dim StrInvNo As String
        Dim strSql As String
        Dim intDaybookHdrID As Integer
        Dim intDaybookDtlID As Integer
        Dim strItemHdr As String

        Dim cmdItemDetails As New SqlClient.SqlCommand
        Dim ds As DataSet
        Try

            ' The transaction below can only begin on an open connection, and the Finally block
            ' closes it whatever its state was on entry.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Every later command gets tr, or is built with conn and tr, so all writes share this
            ' transaction.
            tr = conn.BeginTransaction("Daybook Transaction")

            Dim OldTransNo As String

            ' The number is kept because the header procedure can hand back a different one, and
            ' later steps need both the old and the new number.
            OldTransNo = strTransNo
            strSql = "Execute USP_CallSaveSaleDaybookHdr '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & _
                         dtTransDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', " & _
                         fnSqlNumber(dblAmount) & ", '" & _
                         Replace(strBillNo, "'", "''") & "', "

            ' dtBillDate is compared as a string, and an empty one is sent as NULL. Any other
            ' value goes through CDate, so text that cannot be parsed as a date throws and the
            ' whole edit rolls back.
            If dtBillDate = "" Then
                strSql = strSql & "NULL,"
            Else
                strSql = strSql & "'" & CDate(dtBillDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If

            strSql = strSql & "'" & _
                         Replace(strNarration, "'", "''") & "', '" & _
                         Replace(strPaidTo, "'", "''") & "', " & _
                         IIf(blnMemo, 1, 0) & ", '" & _
                         Replace(strAuditRemark, "'", "''") & "', " & _
                         IIf(blnLock_Status, 1, 0) & ", '" & _
                         Replace(strUserID, "'", "''") & "', " & _
                         intLoggedCompanyID & ", " & intLoggedPeriodID & ", '" & _
                         Replace(strACName, "'", "''") & "', '" & _
                         Replace(strPrefixEntryNo, "'", "''") & "', '" & _
                         Replace("N", "'", "''") & "','" & Replace(strChequeNo, "'", "''") & "'"

            ' Only the first row of the first result set is read. If that set is empty, Rows(0)
            ' throws and the Catch rolls back.
            ds = libDAAB.SqlHelper.ExecuteDataset(tr, CommandType.Text, strSql)
            ' An error message from the header procedure does not stop the steps that follow. It
            ' is only checked at the end, where a non-empty message turns the commit into a
            ' rollback.
            StrMsg = ds.Tables(0).Rows(0)("ErrMsg").ToString
            intTrhID = ds.Tables(0).Rows(0)("Result")
            ' From here on strTransNo holds the number returned by the procedure, and all detail
            ' rows are saved under it.
            strTransNo = ds.Tables(0).Rows(0)("Number")

            ' Detail lines are deleted under both the old and the new number. This way no stale
            ' lines remain when the number changes, and none are doubled when it does not.
            strSql = "USP_DeletePaymentEntryDtl  '" & Replace(OldTransNo, "'", "''") & "'"
            libDAAB.SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strSql)

            strSql = "USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'"
            libDAAB.SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strSql)

            Dim iLoop As Integer
            With dtEntryDetails
                ' Each row of dtEntryDetails becomes one Usp_SavePaymentDtl call. An empty table
                ' leaves the entry with no ledger lines, since the deletes above have already run.
                For iLoop = 0 To .Rows.Count - 1
                    With .Rows(iLoop)
                        ' Only the first character of Dr_Cr is sent, so a value such as Dr goes as
                        ' D.
                        strSql = "Usp_SavePaymentDtl  '" & Replace(strTransNo, "'", "''") & "', '" & _
                        Microsoft.VisualBasic.Left(.Item("Dr_Cr"), 1) & "', "
                        strSql = strSql & fnSqlNumber(.Item("Amount")) & ",'" & _
                        Replace(.Item("Account"), "'", "''") & "','" & _
                        Replace(strACName, "'", "''") & "','" & _
                        Replace(.Item("Narration"), "'", "''") & "',"
                        ' A DBNull cost-centre name is sent as SQL null rather than as a quoted
                        ' string.
                        If IsDBNull(.Item("CC_Name")) Then
                            strSql = strSql & "null"
                        Else
                            strSql = strSql & "'" & Replace(.Item("CC_Name"), "'", "''") & "'"
                        End If

                        ' The trailing arguments are fixed zeros, empty strings and nulls, with
                        ' only intDocID taken from the class.
                        strSql = strSql & ",0,0,0,0,'','',null,null, " & intDocID & ",0,0,0,''"
                        ds = libDAAB.SqlHelper.ExecuteDataset(tr, CommandType.Text, strSql)
                    End With
                Next
            End With

            ' The stock header is re-keyed only when item details are present and the header
            ' procedure returned a different number.
            If Not DtItemDetails Is Nothing Then
                If OldTransNo <> strTransNo Then
                    strSql = "Execute USP_UpdateStockFGHdr '" & Replace(strItemType, "'", "''") & "','" & _
                    Replace(OldTransNo, "'", "''") & "','" & _
                    Replace(strTransNo, "'", "''") & "'"
                    libDAAB.SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strSql)
                End If
            End If

            If Not DtItemDetails Is Nothing Then
                ' For item type F the third argument is StrInvNo. Every other type sends the
                ' literal G in that place.
                If strItemType = "F" Then
                    strSql = "Execute Usp_UpdateStock_Hdr '" & Replace(strItemType, "'", "''") & "','" & _
                    Replace(strTransNo, "'", "''") & "', '" & _
                    Replace(StrInvNo, "'", "''") & "', '" & _
                    Replace(strJobType, "'", "''") & "', " & _
                    intDocID & ", '" & _
                    Replace(strType, "'", "''") & "', '" & _
                    Format(dtTransDate, "yyyyMMdd") & "', '" & _
                    Replace(strACName, "'", "''") & "', '" & _
                    Replace(strBillNo, "'", "''") & "', " & _
                    If(dtBillDate = "", "NULL", "'" & Format(CDate(dtBillDate), "yyyyMMdd") & "'") & ", " & _
                    intLoggedCompanyID & ", " & _
                    intLoggedPeriodID & ", " & _
                    IIf(blnLock_Status, 1, 0) & ", '" & _
                    Replace(strUserID, "'", "''") & "', '" & _
                    Replace("N", "'", "''") & "','" & Replace(strChallanNo, "'", "''") & "','" & _
                    strChallanDt.ToString("yyyyMMdd") & "'"
                Else
                    strSql = "Execute Usp_UpdateStock_Hdr '" & Replace(strItemType, "'", "''") & "','" & _
                    Replace(strTransNo, "'", "''") & "', '" & _
                    Replace("G", "'", "''") & "', '" & _
                    Replace(strJobType, "'", "''") & "', " & _
                    intDocID & ", '" & _
                    Replace(strType, "'", "''") & "', '" & _
                    Format(dtTransDate, "yyyyMMdd") & "', '" & _
                    Replace(strACName, "'", "''") & "', '" & _
                    Replace(strBillNo, "'", "''") & "', " & _
                    If(dtBillDate = "", "NULL", "'" & Format(CDate(dtBillDate), "yyyyMMdd") & "'") & ", " & _
                    intLoggedCompanyID & ", " & _
                    intLoggedPeriodID & ", " & _
                    IIf(blnLock_Status, 1, 0) & ", '" & _
                    Replace(strUserID, "'", "''") & "', '" & _
                    Replace("N", "'", "''") & "','" & Replace(strChallanNo, "'", "''") & "','" & _
                    strChallanDt.ToString("yyyyMMdd") & "'"
                End If
                libDAAB.SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strSql)

                ' dtLRDate is sent unquoted, as an eight-digit number. Each empty tax or excise
                ' head is sent as NULL rather than as an empty string.
                strSql = "Execute Usp_UpdateDayBook_Invoice '" & _
                Replace(strTransNo, "'", "''") & "', '" & _
                Replace(strLRNO, "'", "''") & "', " & _
                dtLRDate.ToString("yyyyMMdd") & ", '" & _
                Replace(strVehNo, "'", "''") & "', " & _
                fnSqlNumber(dblIssueTime) & ", '" & _
                Replace(strDespThrou, "'", "''") & "', '" & _
                Replace(strFrieghtDetails, "'", "''") & "', " & _
                IIf(strExciseHead = "", "NULL", "'" & Replace(strExciseHead, "'", "''") & "'") & ", " & _
                fnSqlNumber(dblExciseAmt) & ", " & _
                fnSqlNumber(dblCessAmt) & ", " & _
                fnSqlNumber(dblHECessAmt) & ", " & _
                IIf(strPreTaxHead = "", "NULL", "'" & Replace(strPreTaxHead, "'", "''") & "'") & ", " & _
                fnSqlNumber(dblPreTaxAmt) & ", " & _
                IIf(strTaxHead = "", "NULL", "'" & Replace(strTaxHead, "'", "''") & "'") & ", '" & _
                Replace(strAgainstFormNo, "'", "''") & "', " & _
                fnSqlNumber(dblTaxAmt) & ", " & _
                IIf(strProTaxHead = "", "NULL", "'" & Replace(strProTaxHead, "'", "''") & "'") & ", " & _
                fnSqlNumber(dblProTaxAmt) & ", " & _
                fnSqlNumber(dblKasarAmt) & ", '" & _
                Replace("N", "'", "''") & "'"

                strSql = strSql & " ,'" & Replace(strPreExciseHead, "'", "''") & "', " & fnSqlNumber(dblPreExciseAmt) & ", " & fnSqlNumber(dblPreExcisePer)
                strSql = strSql & " ,'" & Replace(strSalesHead, "'", "''") & "'"

                libDAAB.SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strSql)

                ' Existing sale lines under the new number are deleted, so every current item row
                ' must be inserted again below.
                strSql = "Exec Usp_DeleteSales '" & Replace(strTransNo, "'", "''") & "','" & Replace(strItemType, "'", "''") & "'"
                libDAAB.SqlHelper.ExecuteNonQuery(tr, CommandType.Text, strSql)

                Dim idx As Integer
                With DtItemDetails
                    For idx = 0 To .Rows.Count - 1
                        With .Rows(idx)
                            ' Rows loaded from the database come back Unchanged, and the adapter
                            ' would skip them. Marking them Added makes Update send each one to
                            ' the save procedure, which is needed after the delete above.
                            If .RowState = DataRowState.Unchanged Then
                                .SetAdded()
                            End If
                        End With
                    Next
                End With

                ' The table is passed through AddDataColumnsToSalesItemTable only when it has
                ' exactly 13 columns. A table with any other column count is used as it is.
                If DtItemDetails.Columns.Count = 13 Then
                    DtItemDetails = AddDataColumnsToSalesItemTable(DtItemDetails)
                End If

                ' The command names the open connection and tr, so the adapter's rows are saved
                ' inside the same transaction.
                Dim ItemCommand As New SqlClient.SqlCommand("Usp_SaveSalesItemDtl", conn, tr)  'Particular Command is Initialized
                ItemCommand.CommandType = CommandType.StoredProcedure
                Dim dscm As New SqlClient.SqlDataAdapter
                With ItemCommand.Parameters
                    ' Each parameter takes its value from the DataRow column named last, for
                    ' example Sr. No for @SrNo. Those column names must exist in DtItemDetails, or
                    ' Update throws and the edit rolls back.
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
                    .Add("@SrNo", SqlDbType.Int, 4, "Sr. No")
                End With
                dscm.InsertCommand = ItemCommand
                ' Insert and update share one procedure, so Added and Modified rows are saved the
                ' same way.
                dscm.UpdateCommand = ItemCommand
                ' The CurrentRows filter hands Update only rows that are not deleted, so rows
                ' removed from the table are not sent to any command.
                dscm.Update(DtItemDetails.Select("", "", DataViewRowState.CurrentRows))

                ' Roll-level stock lines are saved only for item types other than F.
                If strItemType <> "F" Then
                    Dim RollCommand As New SqlClient.SqlDataAdapter

                    With DtRollDetails
                        For idx = 0 To .Rows.Count - 1
                            With .Rows(idx)
                                ' As with the item rows, Unchanged rolls are marked Added so that
                                ' each one is re-saved after the earlier deletes.
                                If .RowState = DataRowState.Unchanged Then
                                    .SetAdded()
                                End If
                            End With
                        Next
                    End With

                    ' The roll table is passed through AddDataColumnsToSalesRollTable only when it
                    ' has exactly 5 columns.
                    If DtRollDetails.Columns.Count = 5 Then
                        DtRollDetails = AddDataColumnsToSalesRollTable(DtRollDetails)
                    End If

                    RollCommand.InsertCommand = New SqlClient.SqlCommand("Usp_SaveSalesStockRollDtl", conn, tr)
                    RollCommand.InsertCommand.CommandType = CommandType.StoredProcedure
                    With RollCommand.InsertCommand.Parameters
                        .Add("@STKHdrTransNo", SqlDbType.VarChar, 13, "TransNo")
                        .Add("@STKItem", SqlDbType.VarChar, 50, "Item")
                        .Add("@STKRollNo", SqlDbType.VarChar, 10, "RollNo")
                        .Add("@STKUnits", SqlDbType.Float, 8, "OutQty")
                        .Add("@UpdateFlag", SqlDbType.Char, 1, "UpdateFlag")
                    End With

                    RollCommand.UpdateCommand = RollCommand.InsertCommand
                    RollCommand.Update(DtRollDetails.Select("", "", DataViewRowState.CurrentRows))
                End If

                'Adding Order Numbers to the SalesOrderDetail table
                If Not DtOrderDetails Is Nothing AndAlso DtOrderDetails.Rows.Count > 0 Then
                    ' The two columns are added only when the table still has its 5 original
                    ' columns. Adding a column with a DefaultValue fills that value into rows that
                    ' already exist, so every order row gets flag N and the new strTransNo.
                    If DtOrderDetails.Columns.Count = 5 Then
                        Dim col As New DataColumn
                        col.ColumnName = "UpdateFlag"
                        col.DataType = GetType(Char)
                        col.DefaultValue = "N"
                        DtOrderDetails.Columns.Add(col)

                        col = New DataColumn
                        col.ColumnName = "TransNo"
                        col.DataType = GetType(String)
                        col.DefaultValue = strTransNo
                        DtOrderDetails.Columns.Add(col)

                    End If

                    Dim StockOrdCommand As New SqlClient.SqlDataAdapter

                    StockOrdCommand.InsertCommand = New SqlClient.SqlCommand("Usp_SaveSaleStockOrdDtl", conn, tr)
                    StockOrdCommand.InsertCommand.CommandType = CommandType.StoredProcedure
                    With StockOrdCommand.InsertCommand.Parameters
                        .Add("@STKHdrTransNo", SqlDbType.VarChar, 13, "TransNo")
                        .Add("@sTKItem", SqlDbType.VarChar, 50, "Item")
                        .Add("@ORDTransNo", SqlDbType.VarChar, 13, "Entry No")
                        .Add("@STKdOCQTY", SqlDbType.Float, 8, "UNITS")
                        .Add("@UpdateFlag", SqlDbType.Char, 1, "UpdateFlag")
                    End With

                    ' The whole table is passed, but no SetAdded pass runs here. Rows still
                    ' Unchanged are therefore not sent, and only rows in the Added state reach the
                    ' insert procedure.
                    StockOrdCommand.Update(DtOrderDetails)
                End If
            End If

            ' The message comes only from the header procedure. A non-empty message discards every
            ' write made above, even ones that succeeded.
            If StrMsg <> "" Then
                fnEditSalesMAH = False
                tr.Rollback()
            Else
                fnEditSalesMAH = True
                tr.Commit()
            End If

        Catch ex As Exception
            ' The last SQL text built is logged, so the log shows which step failed.
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditSalesMAH")
            If Not tr Is Nothing Then
                tr.Rollback()
            End If
            fnEditSalesMAH = False
        Finally
            conn.Close()
        End Try
        ' The transaction is disposed after the connection is closed, on both the success path and
        ' the failure path.
        If Not tr Is Nothing Then
            tr.Dispose()
        End If
    End Function
    ''' <summary>
    ''' Wraps strInvoiceNo, which is the number fnChkSalesDeleteMAH checks. Set it before calling
    ''' that method.
    ''' </summary>
    Public Property InvoiceNo() As String
        Get
            Return strInvoiceNo
        End Get
        Set(ByVal Value As String)
            strInvoiceNo = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the ErrMsg text from the first row that Usp_CheckSalesDelete yields. Callers read an
    ''' empty result as no objection reported by the procedure.
    ''' </summary>
    Public Function fnChkSalesDeleteMAH() As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = " Usp_CheckSalesDelete '" & Replace(strInvoiceNo, "'", "''") & "'"
            ' If the procedure returns no rows, Rows(0) throws, and the Catch turns that into an
            ' error string.
            fnChkSalesDeleteMAH = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0).Rows(0)("ErrMsg").ToString
        Catch ex As Exception
            ' Unlike the other methods, failures are not logged here. They are returned as text
            ' starting with "Error :- ", so callers see them as a non-empty message just like a
            ' refusal from the procedure.
            fnChkSalesDeleteMAH = "Error :- " & ex.Message
        Finally
            conn.Close()
        End Try
    End Function
#End Region
#End Region
End Class
