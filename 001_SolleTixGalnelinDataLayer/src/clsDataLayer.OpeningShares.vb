' Writes, deletes and reads opening-balance share entries, plus the insurance-policy report data,
' by running stored procedures against the shared user-database connection. Each method opens
' `conn` through `fnAttachConnection(DataBaseType.User, False)` only when it is closed, and closes
' it in `Finally`, so no connection stays open between calls. The parameters come from class
' fields the caller must set first, such as the `strShh_*`, `dtShh_*` and `Shh_*` values,
' `strTransNo`, `intCompanyId`, `strCriteria` and the report dates. `StrMsg` carries messages
' between the check method and the purchase-delete methods. Write methods run inside a transaction
' that is committed on success and rolled back on an exception.
Option Strict Off
Imports libDAAB
Imports System.Data.SqlClient
Imports libDAAB.SqlHelperParameterCache
Imports libMessages


Partial Public Class clsDataLayer


    ' Start: Objects of class clsDataLayer
    ' Global Connection String

    ' Global string to build the SQL Statement

#Region " Properties"

#End Region
    '--------------------------------------------------------------
#Region " Methods "

    ''Method saves Op Balance Share Entry data
    Public Function fnSaveOpBalShareEntry() As String
        ' Inserts one entry built from the current `Shh` fields and returns the procedure's scalar
        ' result, or "" on any failure. The arguments are positional, so their order must match
        ' the parameter order of `Usp_InsertOpening_BalanceShareEntry`.
        Dim trnShare As SqlTransaction
        Dim StrOpBSMAtchSQL As String
        Dim strResult As String
        Dim sqlOp As New SqlCommand
        Try

            ' Reuses an already open connection; otherwise it attaches the user database and opens
            ' it.
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            trnShare = conn.BeginTransaction("Share Transaction")

            ' Every text value has single quotes doubled, so O'Neil is sent as 'O''Neil'. Booleans
            ' become 1 or 0. Dates go as yyyyMMdd text, and a deal or maturity date equal to
            ' `nulldate` is sent as an unquoted NULL. The transaction date and repurchase date are
            ' always formatted.
            StrOpBSMAtchSQL = "Execute Usp_InsertOpening_BalanceShareEntry '" & Replace(strACName, "'", "''") & "'," & IIf(blnShh_IsOp = True, 1, 0) & ",'" & Replace(strShh_TRHTransNo, "'", "''") & _
                                "','" & Replace(strShh_ScriptName, "'", "''") & "','" & Replace(strShh_OfferType, "'", "''") & "','" & Format(dtShh_Trans, "yyyyMMdd") & "'," & IIf(dtShh_Deal = nulldate, "NULL", Format(dtShh_Deal, "yyyyMMdd")) & _
                                ",'" & Replace(strShh_IssueType, "'", "''") & "','" & Replace(strShh_PS, "'", "''") & "','" & fnSqlNumber(Shh_Qty) & "','" & Replace(strShh_Remarks, "'", "''") & "','" & fnSqlNumber(Shh_Rate) & "','" & fnSqlNumber(Shh_Amount) & "'," & IIf(blnShh_Allotted = True, 1, 0) & _
                                ",'" & Format(dtShh_RePurchaseDt, "yyyyMMdd") & "'," & IIf(dtShh_MaturityDt = nulldate, "NULL", Format(dtShh_MaturityDt, "yyyyMMdd")) & ","

            ' An empty reference transaction number is sent as NULL rather than as an empty
            ' string.
            If strShh_RefTransNo = "" Then
                StrOpBSMAtchSQL = StrOpBSMAtchSQL & "NULL"
            Else
                StrOpBSMAtchSQL = StrOpBSMAtchSQL & "'" & Replace(strShh_RefTransNo, "'", "''") & "'"
            End If

            StrOpBSMAtchSQL = StrOpBSMAtchSQL & ",'" & Replace(strShh_SettNo, "'", "''") & "',"

            ' The broker and DP name follow the same empty-to-NULL rule as the reference number.
            If strShh_BrokerName = "" Then
                StrOpBSMAtchSQL = StrOpBSMAtchSQL & " NuLL "
            Else
                StrOpBSMAtchSQL = StrOpBSMAtchSQL & "'" & Replace(strShh_BrokerName, "'", "''") & "'"
            End If

            StrOpBSMAtchSQL = StrOpBSMAtchSQL & ", '" & Replace(strShh_LyingWith, "'", "''") & "','" & Replace(strShh_PledgedWith, "'", "''") & "','" & Replace(strShh_BillNo, "'", "''") & "',"

            If strShh_DPName = "" Then
                StrOpBSMAtchSQL = StrOpBSMAtchSQL & " NuLL "
            Else
                StrOpBSMAtchSQL = StrOpBSMAtchSQL & "'" & Replace(strShh_DPName, "'", "''") & "'"
            End If

            ' Company and group-company ids are sent quoted. They are followed by a literal
            ' empty-string argument and then `strShh_IB`, which the import method replaces with
            ' 'I'.
            StrOpBSMAtchSQL = StrOpBSMAtchSQL & ",'" & intCompanyId & "','" & intGrpCoId & "', ''" & ",'" & Replace(strShh_IB, "'", "''") & "'"

            ' `ExecuteScalar` yields the first column of the first row the procedure returns. That
            ' value is the method's return value.
            strResult = SqlHelper.ExecuteScalar(trnShare, CommandType.Text, StrOpBSMAtchSQL)

            '-----------------------------------------------------------------
            trnShare.Commit()
            Return strResult
            '-----------------------------------------------------------------

        Catch sqlexc As Exception
            ' Logs the exception together with the SQL text built so far. It then rolls back when
            ' a transaction was started and returns "" so callers can tell that the save failed.
            Call FnLogDlError(sqlexc, StrOpBSMAtchSQL, "clsDataLayer.fnSaveOpBalShareEntry")
            If trnShare IsNot Nothing Then trnShare.Rollback()
            Return ""
        Finally
            conn.Close()
        End Try
    End Function

    ''Method deletes Op Balance Share Entry data
    Public Function fnDeleteOpShareEntry() As Boolean
        ' Removes the entry identified by `strShh_TRHTransNo` in its own transaction. It returns
        ' True after commit and False after a logged and rolled-back exception.
        Dim trnShare As SqlTransaction
        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            trnShare = conn.BeginTransaction("Share")
            strSql = "Execute Usp_DeleteOpShareentry  '" & Replace(strShh_TRHTransNo, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(trnShare, CommandType.Text, strSql)
            trnShare.Commit()
            Return True

        Catch sqlexc As Exception
            Call FnLogDlError(sqlexc, strSql, "clsDataLayer.fnDeleteOpShareEntry")
            fnDeleteOpShareEntry = False
            If trnShare IsNot Nothing Then trnShare.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''Method Delete Purchase During Increase of Share
    Public Function fnDeletePurchaseForIncrease() As Boolean
        ' Runs the opening purchase delete only when `StrMsg` is empty on entry. A message left by
        ' an earlier check therefore makes this return False and roll back without executing
        ' anything.
        Dim trnShare As SqlTransaction
        Dim dttable As DataTable
        Dim ds As DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            trnShare = conn.BeginTransaction

            If StrMsg = "" Then
                ' The procedure reports refusal through the first cell of its first result table.
                ' That cell is copied into `StrMsg`, where an empty value means the delete is
                ' allowed.
                ds = SqlHelper.ExecuteDataset(trnShare, CommandType.Text, "Usp_Delete_SHPurchase_Op '" & Replace(strTransNo, "'", "''") & "'," & intCompanyId & ",0,0")
                dttable = ds.Tables(0)
                StrMsg = dttable.Rows(0).Item(0).ToString
            End If
            ' An empty message commits and returns True. Any text rolls back the delete and stays
            ' in `StrMsg` for the caller to show.
            If StrMsg = "" Then
                fnDeletePurchaseForIncrease = True
                trnShare.Commit()
            Else
                fnDeletePurchaseForIncrease = False
                trnShare.Rollback()
            End If

        Catch sqlexc As Exception
            Call FnLogDlError(sqlexc, strSql, "clsDataLayer.fnDeletePurchaseForIncrease")
            fnDeletePurchaseForIncrease = False
            If trnShare IsNot Nothing Then trnShare.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''Method Delete RA of particulor Purchase
    Public Function fnDeletePurchaseForRA() As Boolean
        ' Works like `fnDeletePurchaseForIncrease` but calls `Usp_Delete_SHRA` with one trailing 0
        ' argument. The same `StrMsg` gate and first-cell result decide between commit and
        ' rollback.
        Dim trnShare As SqlTransaction
        Dim dttable As DataTable
        Dim ds As DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            trnShare = conn.BeginTransaction

            If StrMsg = "" Then
                ' The first cell of the returned table becomes `StrMsg`. An empty cell commits;
                ' anything else rolls back.
                ds = SqlHelper.ExecuteDataset(trnShare, CommandType.Text, "Usp_Delete_SHRA '" & Replace(strTransNo, "'", "''") & "'," & intCompanyId & ",0")
                dttable = ds.Tables(0)
                StrMsg = dttable.Rows(0).Item(0).ToString
            End If
            If StrMsg = "" Then
                fnDeletePurchaseForRA = True
                trnShare.Commit()
            Else
                fnDeletePurchaseForRA = False
                trnShare.Rollback()
            End If

        Catch sqlexc As Exception
            Call FnLogDlError(sqlexc, strSql, "clsDataLayer.fnDeletePurchaseForRA")
            fnDeletePurchaseForRA = False
            If trnShare IsNot Nothing Then trnShare.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''Method Delete RA of particulor Purchase For Op
    Public Function fnDeletePurchaseForRAforOp() As Boolean
        ' Same gate, result handling and commit/rollback rule as `fnDeletePurchaseForRA`, using
        ' the opening variant `Usp_Delete_SHRA_Op`.
        Dim trnShare As SqlTransaction
        Dim dttable As DataTable
        Dim ds As DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            trnShare = conn.BeginTransaction
            If StrMsg = "" Then
                ' The transaction number is quote-escaped. The company id and the trailing 0 are
                ' appended unquoted.
                ds = SqlHelper.ExecuteDataset(trnShare, CommandType.Text, "Usp_Delete_SHRA_Op '" & Replace(strTransNo, "'", "''") & "'," & intCompanyId & ",0")
                dttable = ds.Tables(0)
                StrMsg = dttable.Rows(0).Item(0).ToString
            End If
            If StrMsg = "" Then
                fnDeletePurchaseForRAforOp = True
                trnShare.Commit()
            Else
                fnDeletePurchaseForRAforOp = False
                trnShare.Rollback()
            End If

        Catch sqlexc As Exception
            Call FnLogDlError(sqlexc, strSql, "clsDataLayer.fnDeletePurchaseForRAforOp")
            fnDeletePurchaseForRAforOp = False
            If trnShare IsNot Nothing Then trnShare.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''Functions Checks that transection no used can be deleted or not
    Public Function fnCheckTransNoInEditDelete() As Boolean
        ' Asks `Usp_canDelete_SHOpening` whether `strTransNo` is still in use, without a
        ' transaction. Any non-empty first cell sets `StrMsg` and makes the result False.
        Dim dtCanDelete As DataTable
        Dim dsCanDelete As DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If


            strSql = "Execute Usp_canDelete_SHOpening" & " '" & Replace(strTransNo, "'", "''") & "', " & intCompanyId & ""
            dsCanDelete = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtCanDelete = dsCanDelete.Tables(0)
            ' `StrMsg` is only ever set here, never cleared. Callers must reset it beforehand, or
            ' an older message also yields False. With `Option Strict Off`, the cell value is
            ' compared to "" late-bound.
            If dsCanDelete.Tables(0).Rows(0).Item(0) <> "" Then
                StrMsg = "record can not be deleted as transcation is being used."
            End If

            If StrMsg = "" Then
                fnCheckTransNoInEditDelete = True
            Else
                fnCheckTransNoInEditDelete = False
            End If

        Catch sqlexc As Exception
            ' Exceptions are swallowed without logging, and the method simply returns False.
            fnCheckTransNoInEditDelete = False
        Finally
            conn.Close()
        End Try
    End Function

    ''Function fills Autocomplete text of Remarks
    Public Function fnGetDTForAutoComplRemarks() As DataTable
        ' Returns the first table from `Usp_GetAutoCompleteRemarks` as the source list for remarks
        ' autocompletion, or Nothing if the call throws.
        Dim ds As DataSet
        Try

            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetAutoCompleteRemarks"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Return ds.Tables(0)

        Catch sqlexc As Exception
            fnGetDTForAutoComplRemarks = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Imports every row of `dt` as an opening purchase entry inside one transaction, so one
    ''' failing row rolls back all rows. The same `dt` is always returned unchanged, whether or not
    ''' the import succeeded. A Nothing or empty table returns at once without touching the
    ''' connection.
    ''' </summary>
    Public Function fnSaveOpShareEntryImport(ByVal dt As DataTable, ByVal dtScript As DataTable) As DataTable
        Dim trnCust As SqlTransaction
        If dt Is Nothing Then
            Return dt
        End If
        If dt.Rows.Count = 0 Then
            Return dt
        End If
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trnCust = conn.BeginTransaction("Op")
            ' These values are set once for the whole import and apply to every row. Other fields
            ' such as the transaction number, remarks and settlement number keep whatever the
            ' instance already holds and are repeated on every row.
            blnShh_IsOp = True
            Me.Shh_OfferType = "INCREASE"
            Me.strShh_PS = "P" 'default all are purchase
            For i As Integer = 0 To dt.Rows.Count - 1
                With dt.Rows(i)
                    ' DBNull cells fall back to defaults: "" for the script, 0 for the numbers and
                    ' the current time for the deal date. A DBNull DP becomes 0, which is not "",
                    ' so it is sent as '0' rather than NULL.
                    Me.strShh_ScriptName = IIf(IsDBNull(.Item("DBScript")) = True, "", .Item("DBScript"))
                    Me.Shh_Qty = IIf(IsDBNull(.Item("qty")) = True, 0, .Item("qty"))
                    Me.Shh_Rate = IIf(IsDBNull(.Item("Rate")) = True, 0, .Item("Rate"))
                    Me.Shh_Amount = IIf(IsDBNull(.Item("Amount")) = True, 0, .Item("Amount"))
                    Me.strShh_DPName = IIf(IsDBNull(.Item("DP")) = True, 0, .Item("Dp"))
                    Me.dtShh_Deal = IIf(IsDBNull(.Item("DealDate")) = True, Now, .Item("DealDate"))
                    ' Finds the account head by filtering `dtScript` on the row's script name and
                    ' taking the first match. If nothing matches, the account name is "". The
                    ' filter stays set on `dtScript.DefaultView` after the method returns.
                    dtScript.DefaultView.RowFilter = "Script_name ='" & Replace(Me.strShh_ScriptName, "'", "''") & "'"
                    If dtScript.DefaultView.ToTable().Rows.Count > 0 Then
                        Me.strACName = dtScript.DefaultView.ToTable().Rows(0)("shh_AccountHead")
                    Else
                        Me.strACName = ""
                    End If

                End With
                ' Builds the same positional argument list as `fnSaveOpBalShareEntry`, from the
                ' fields just loaded for this row.
                strSql = "Execute Usp_InsertOpening_BalanceShareEntry '" & Replace(strACName, "'", "''") & "'," & IIf(blnShh_IsOp = True, 1, 0) & ",'" & Replace(strShh_TRHTransNo, "'", "''") & _
                                "','" & Replace(strShh_ScriptName, "'", "''") & "','" & Replace(strShh_OfferType, "'", "''") & "','" & Format(dtShh_Trans, "yyyyMMdd") & "'," & IIf(dtShh_Deal = nulldate, "NULL", Format(dtShh_Deal, "yyyyMMdd")) & _
                                ",'" & Replace(strShh_IssueType, "'", "''") & "','" & Replace(strShh_PS, "'", "''") & "','" & fnSqlNumber(Shh_Qty) & "','" & Replace(strShh_Remarks, "'", "''") & "','" & fnSqlNumber(Shh_Rate) & "','" & fnSqlNumber(Shh_Amount) & "'," & IIf(blnShh_Allotted = True, 1, 0) & _
                                ",'" & Format(dtShh_RePurchaseDt, "yyyyMMdd") & "'," & IIf(dtShh_MaturityDt = nulldate, "NULL", Format(dtShh_MaturityDt, "yyyyMMdd")) & ","

                If strShh_RefTransNo = "" Then
                    strSql = strSql & "NULL"
                Else
                    strSql = strSql & "'" & Replace(strShh_RefTransNo, "'", "''") & "'"
                End If

                strSql = strSql & ",'" & Replace(strShh_SettNo, "'", "''") & "',"

                If strShh_BrokerName = "" Then
                    strSql = strSql & " NuLL "
                Else
                    strSql = strSql & "'" & Replace(strShh_BrokerName, "'", "''") & "'"
                End If

                strSql = strSql & ", '" & Replace(strShh_LyingWith, "'", "''") & "','" & Replace(strShh_PledgedWith, "'", "''") & "','" & Replace(strShh_BillNo, "'", "''") & "',"

                If strShh_DPName = "" Then
                    strSql = strSql & " NuLL "
                Else
                    strSql = strSql & "'" & Replace(strShh_DPName, "'", "''") & "'"
                End If

                ' The last argument is the literal 'I' in place of `strShh_IB`. Each row is
                ' executed with `ExecuteNonQuery`, so the procedure's result is not read.
                strSql = strSql & ",'" & intCompanyId & "','" & intGrpCoId & "', ''" & ",'I'"

                SqlHelper.ExecuteNonQuery(trnCust, CommandType.Text, strSql)
            Next i
            trnCust.Commit()
        Catch sqlexc As Exception
            ' Logs the SQL of the row that failed and rolls back every row inserted so far. No
            ' error is returned: `dt` is still handed back.
            Call FnLogDlError(sqlexc, strSql, "clsDataLayer.fnSaveOpShareEntryImport")
            If trnCust IsNot Nothing Then trnCust.Rollback()
        Finally
            conn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the whole dataset from `Usp_GetCriteriaForPolicy`, including all of its tables, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function fnfillControlsForPolicyRep() As DataSet
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetCriteriaForPolicy"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return ds
        Catch sqlexc As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes `strCriteria` as one quote-escaped string argument and returns the first result
    ''' table, or Nothing on failure.
    ''' </summary>
    Public Function fnShowPolicyRep() As DataTable
        Dim dttable As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetPolicyRep '" & Replace(strCriteria, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dttable = ds.Tables(0)
            Return dttable
        Catch sqlexc As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends `dtpSdate` and `dtpEDate` as unquoted yyyyMMdd digit strings, start date first. It
    ''' returns the first result table, or Nothing if the call throws.
    ''' </summary>
    Public Function fnShowPolicyRepAsOnDate() As DataTable
        Dim dttable As DataTable
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetReportSourceforInsPolAsOnDate  " & Format(dtpSdate, "yyyyMMdd") & ", " & Format(dtpEDate, "yyyyMMdd") & ""
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dttable = ds.Tables(0)
            Return dttable
        Catch sqlexc As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


#End Region
End Class
