' Data access for broker holdings, scrip master entries and share bills, where every database step
' is a stored procedure call built as SQL text. Methods without a transaction argument open the
' shared conn through fnAttachConnection when it is closed and close it in Finally. Methods that
' take a SqlTransaction run inside the caller's transaction and leave the connection alone. Inputs
' come mostly from class fields such as intCompanyId, strBroker, strTransNo and strShh_TRHTransNo,
' which must be set before the call. Text values have single quotes doubled before being embedded,
' and failures are handled differently per method: rethrow, Nothing, False or the text "Error...".
Option Strict Off
Option Explicit On

Imports System.data.SqlClient
Imports libDAAB

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Replaces the stored holdings of strBroker for intCompanyId with the rows of dtScriptMapping,
    ''' which must have the columns "Broker Scrip", "Scrip", "Qty" and "Value". Returns True only
    ''' when the delete, every insert and the final mapping call all succeed.
    ''' </summary>
    Public Function fnSaveBrokerHolding() As Boolean
        Dim strScriptMapping As String
        Dim strscriptName As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Clearing the broker's existing holdings first means that saving the same list again
            ' replaces rows instead of adding duplicates.
            strSql = "Execute Usp_DeleteBrokerHolding '" & Replace(strBroker, "'", "''") & "'," & intCompanyId
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            For Each dr As DataRow In dtScriptMapping.Rows
                ' With Option Strict Off these cell reads convert implicitly, so a DBNull or
                ' non-numeric cell raises an exception and the method returns False.
                strScriptMapping = dr("Broker Scrip")
                strscriptName = dr("Scrip")
                Shh_Qty = dr("Qty")
                Shh_Rate = dr("Value")
                strSql = "Execute Usp_SaveBrokerHolding  '" & Replace(strScriptMapping, "'", "''") & "'"
                strSql = strSql & ",'" & Replace(strBroker, "'", "''") & "'"
                strSql = strSql & ",'" & Replace(strscriptName, "'", "''") & "'"
                ' Quantity and value are formatted by fnSqlNumber and passed unquoted, followed by
                ' the company id as the last argument.
                strSql = strSql & "," & fnSqlNumber(Shh_Qty) & "," & fnSqlNumber(Shh_Rate) & "," & intCompanyId
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Next
            ' Runs without arguments, and only after every row of the mapping table has been
            ' inserted.
            strSql = "Execute Usp_SaveBrokerHoldingMapping"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            fnSaveBrokerHolding = True
        Catch excp As Exception
            ' The function result is never assigned on this path, so it stays at the Boolean
            ' default of False; the exception is not logged.
            blnResult = False
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetBrokerHolding() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The three Boolean fields are concatenated as their text form, True or False, into
            ' the argument list.
            strSql = "Execute Usp_getBrokerHolding  " & intCompanyId & ",'" & Replace(strBroker, "'", "''") & "'," & blnAllPerson & "," & blnAllBroker & "," & blnEquityMaster

            fnGetBrokerHolding = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch excp As Exception
            ' Rethrown as a plain Exception that carries only the original message; Finally still
            ' closes conn.
            Throw New Exception(excp.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Inserts a master row for scrip strscript inside its own transaction. Only strscript, decUnit
    ''' and strUserID come from the caller; the other fields are overwritten with fixed defaults,
    ''' replacing any values the caller set.
    ''' </summary>
    Public Function fnAddUpdateScript(ByVal strscript As String) As Boolean
        Dim blnadd As Boolean
        Dim trans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trans = conn.BeginTransaction("Daybook Transaction")
            strSecurityType = "MUT"
            strSector = "OTHERS"
            strScriptType = "EQ.SHARES"
            strGroup = ""
            ' strSector and strScriptType are assigned twice, and these later values, "NOT
            ' SPECIFIED" and an empty string, are the ones sent.
            strSector = "NOT SPECIFIED"
            strScriptType = ""
            decFaceValue = 1
            intMarLot = 1
            blnConvertible = 0
            stradd1 = "Address"
            stradd2 = ""
            stradd3 = ""
            stradd4 = ""
            strBSEcode = ""
            blnExempted = 0
            strISINNo = ""
            strNSEcode = ""
            blnlock = 0
            blnQuoted = 1
            blnShowInTicker = 0

            ' Face value and market lot are sent inside quotes, the two NULLs fill fixed argument
            ' positions, and the Boolean flags are turned into 1 or 0 with IIf.
            strSql = "Execute Usp_InsertScript_MasterForMapping      '" & Replace(strscript, "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strGroup, "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible, 1, 0) & ",NULL,NULL,'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(strBSEcode, "'", "''") & "'," & IIf(blnExempted, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(blnQuoted, 1, 0) & "," & IIf(blnShowInTicker, 1, 0)
            SqlHelper.ExecuteNonQuery(trans, CommandType.Text, strSql)
            trans.Commit()
            fnAddUpdateScript = True
        Catch excp As Exception
            FnLogDlError(excp, strSql, "clsDataLayer.fnAddUpdateScript")
            ' A SqlTransaction's Connection is Nothing once it has been committed or rolled back,
            ' so this check skips Rollback after a completed transaction. trans is also Nothing
            ' when BeginTransaction itself failed.
            If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then trans.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        ' Runs after Finally has closed conn, on both the success and the failure paths.
        If trans IsNot Nothing Then trans.Dispose()
    End Function
    ''' <summary>
    ''' Returns the bill for entry number strShh_TRHTransNo; errors rethrow with the message only.
    ''' </summary>
    Public Function fnGetShareBillByEntryNo() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getShareBillByEntryNo   " & intCompanyId & ",'" & Replace(strShh_TRHTransNo, "'", "''") & "'"

            fnGetShareBillByEntryNo = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch excp As Exception
            Throw New Exception(excp.Message)
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the share bill strShh_TRHTransNo in one transaction. Each purchase linked to the
    ''' bill is passed to Usp_Delete_SHPurchase, and a non-empty first cell from that call stops the
    ''' loop and blocks the delete. The trading header is removed only when StrMsg stays empty;
    ''' otherwise everything is rolled back and StrMsg tells the caller why.
    ''' </summary>
    Public Function fnDeleteShareBill() As Boolean
        Dim trans As SqlTransaction
        Dim ds As DataSet
        Dim tblPur As DataTable
        Dim i As Integer
        Dim dr As DataRow
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trans = conn.BeginTransaction()
            ' The validation query runs on the same transaction, so its reads and the later
            ' deletes see one consistent state.
            ds = SqlHelper.ExecuteDataset(trans, CommandType.Text, "Usp_getPurchaseForDelValidation '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId)
            If Not ds Is Nothing Then
                Dim tbl As DataTable = ds.Tables(0)
                For i = 0 To tbl.Rows.Count - 1
                    dr = tbl.Rows(i)
                    ds = SqlHelper.ExecuteDataset(trans, CommandType.Text, "Usp_Delete_SHPurchase '" & Replace(dr("TransNO").ToString, "'", "''") & "'," & intCompanyId & ",7,0")
                    ' StrMsg is assigned only here, so when no purchase rows come back the header
                    ' delete depends on StrMsg already being empty.
                    StrMsg = ds.Tables(0).Rows(0).Item(0).ToString
                    If StrMsg <> "" Then
                        If ds.Tables.Count > 1 Then
                            tblPur = ds.Tables(2)
                            If tblPur.Rows.Count > 0 Then
                                ' The first row of the third result set names the lot and scrip
                                ' that block the delete, kept in strUsedLot and strUsedScript for
                                ' the caller.
                                strUsedLot = tblPur.Rows(0)("LotNO")
                                strUsedScript = tblPur.Rows(0)("script")
                            End If
                        End If
                        ' The loop stops at the first blocking purchase; later purchases are not
                        ' checked.
                        Exit For
                    End If
                Next i
            End If

            If StrMsg = "" Then
                SqlHelper.ExecuteNonQuery(trans, CommandType.Text, "usp_DeleteTradingHdr '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId)
            End If

            If StrMsg = "" Then
                fnDeleteShareBill = True
                trans.Commit()
            Else
                fnDeleteShareBill = False
                trans.Rollback()
            End If

        Catch excp As Exception
            FnLogDlError(excp, strSql, "clsDataLayer.fnDeleteShareBill")
            fnDeleteShareBill = False
            ' Any exception undoes all deletes made so far and the method returns False.
            If trans IsNot Nothing Then trans.Rollback()
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads the bill for strTransNo; any failure returns Nothing instead of raising.
    ''' </summary>
    Public Function fnGetShareBill() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getShareBill   " & intCompanyId & ",'" & Replace(strTransNo, "'", "''") & "'"
            fnGetShareBill = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch excp As Exception
            fnGetShareBill = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the trading GL entries for intCompanyId, or returns Nothing on error.
    ''' </summary>
    Public Function fngetTradingGl() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_getTradingGL   " & intCompanyId

            fngetTradingGl = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch excp As Exception
            fngetTradingGl = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lots available between the two dates for intLoggedInCompanyId and strTransNo.
    ''' When the first table has no rows it returns Nothing rather than an empty table, so callers
    ''' test for Nothing.
    ''' </summary>
    Public Function fngetLotForShareBillEntry(ByVal startdate As Date, Enddate As Date, ByVal strScript As String, ByVal escId As String) As DataTable
        Dim exdt As DataTable
        Dim ds As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Dates are sent as "dd MMM yyyy" text so the month is a name, not a number that could
            ' be read as a day. The month abbreviation comes from the invariant culture.
            strSql = "Execute Usp_getLotForShareBillEntry  '" & startdate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Enddate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ," & intLoggedInCompanyId & ",'" & Replace(strTransNo, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            exdt = ds.Tables(0)
            If ds.Tables(0).Rows.Count = 0 Then
                fngetLotForShareBillEntry = Nothing
                ' Exit Function inside Try still runs Finally, so conn is closed on this path as
                ' well.
                Exit Function
            End If
        Catch excp As Exception
            Throw New Exception(excp.Message)
        Finally
            conn.Close()
        End Try
        fngetLotForShareBillEntry = exdt

    End Function
    ''' <summary>
    ''' Calls Usp_Delete_SHPurchase for the bill's own entry number with the same trailing arguments
    ''' fnDeleteShareBill uses, and returns the first cell. An empty result is the value
    ''' fnDeleteShareBill treats as not blocked, and any error returns "Error...", which is
    ''' non-empty.
    ''' </summary>
    Public Function fnValidateDelShBill() As String
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_Delete_SHPurchase '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId & ",7,0")
            StrMsg = ds.Tables(0).Rows(0).Item(0).ToString
        Catch excp As Exception
            StrMsg = "Error..."
        Finally
            conn.Close()
        End Try
        fnValidateDelShBill = StrMsg
    End Function
    ''' <summary>
    ''' Does the same check as fnValidateDelShBill for entry strTra on the caller's transaction and
    ''' intLoggedCompanyID; the connection is neither opened nor closed here.
    ''' </summary>
    Public Function fnValidateDelShBillOnSave(ByVal sqltrans As SqlTransaction, ByVal strTra As String) As String
        Dim ds As DataSet
        Try
            ds = SqlHelper.ExecuteDataset(sqltrans, CommandType.Text, "Usp_Delete_SHPurchase '" & Replace(strTra, "'", "''") & "'," & intLoggedCompanyID & ",7,0")
            StrMsg = ds.Tables(0).Rows(0).Item(0).ToString
        Catch excp As Exception
            StrMsg = "Error..."
        End Try
        fnValidateDelShBillOnSave = StrMsg
    End Function
    ''' <summary>
    ''' Fetches a single value for strShh_TRHTransNo with ExecuteScalar, converted implicitly to
    ''' text under Option Strict Off; failures return "Error...".
    ''' </summary>
    Public Function fngetScriptName() As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            StrMsg = SqlHelper.ExecuteScalar(conn, CommandType.Text, "Usp_getScriptName '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId)
        Catch excp As Exception
            StrMsg = "Error..."
        Finally
            conn.Close()
        End Try
        fngetScriptName = StrMsg
    End Function
    ''' <summary>
    ''' Returns the first table of the edit validation procedure for strShh_TRHTransNo, or Nothing
    ''' on error.
    ''' </summary>
    Public Function fnGetDecrShareBillForInCrease() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            fnGetDecrShareBillForInCrease = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_getDecForEditValidation '" & Replace(strShh_TRHTransNo, "'", "''") & "'," & intCompanyId).Tables(0)

        Catch excp As Exception
            fnGetDecrShareBillForInCrease = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes all capital gain and JV records for intCompanyId inside the caller's transaction;
    ''' errors go back to the caller, which owns the commit or rollback.
    ''' </summary>
    Public Sub fnDeleteCapgainAndJV(ByVal sqlTrans As SqlTransaction)
        Try
            strSql = "exec usp_deleteAll_Capgain_JV " & intCompanyId
            SqlHelper.ExecuteNonQuery(sqlTrans, CommandType.Text, strSql)
        Catch excp As Exception
            Throw excp
        End Try
    End Sub
    ''' <summary>
    ''' Reads lots between the StartDate and EndDate fields, passing an empty transaction number, on
    ''' the caller's transaction; errors propagate.
    ''' </summary>
    Public Function fngetASStockShareBill(ByVal sqlTrans As SqlTransaction) As DataTable
        Dim exdt As DataTable
        Dim ds As DataSet

        Try
            strsql = "Execute Usp_getLotForShareBillEntryForRecal  '" & StartDate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & EndDate.ToString("dd MMM yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' ," & intLoggedCompanyID & ",''"
            ds = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strsql)
            exdt = ds.Tables(0)

        Catch excp As Exception
            Throw excp
        End Try
        fngetASStockShareBill = exdt
    End Function
    ''' <summary>
    ''' Returns the sales details for intLoggedCompanyID on the caller's transaction; errors
    ''' propagate.
    ''' </summary>
    Public Function fngetSaleDtlForshare(ByVal sqlTrans As SqlTransaction) As DataTable
        Try
            strsql = "Execute usp_GetSalesDtlForShareBill  " & intLoggedCompanyID
            fngetSaleDtlForshare = SqlHelper.ExecuteDataset(sqlTrans, CommandType.Text, strsql).Tables(0)

        Catch excp As Exception
            Throw excp
        End Try
    End Function
End Class
