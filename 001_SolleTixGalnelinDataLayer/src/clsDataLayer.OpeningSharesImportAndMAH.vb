' Data-access routines of clsDataLayer for importing opening share balances, reading investment
' holding reports and market rates, feeding MAH form lookups and job masters, and saving
' party-wise rates, FG data and sales packing details. Every routine opens the shared conn if it
' is closed and closes it in Finally or after the call. Each routine reads its inputs from class
' fields set beforehand, such as strCriteria, strACName, intLoggedCompanyID, intDocID and the date
' fields. Those fields must be assigned before the call. Several routines also write back to
' shared fields: strACName, strCriteria, strSql and blnResult.
Imports System.Data.SqlClient
Imports libDAAB
Imports System.Math

Partial Public Class clsDataLayer

#Region " Master Form Properties "
#End Region
#Region "Chart Properties"
#End Region

#Region " Share PS Class Properties "
#End Region

#Region "Sales "

#End Region

#Region "Funds -SaleForm3Rate"

#End Region

    ''' <summary>
    ''' Sends each row of dtimportOpShrHold to Usp_InsertOpening_BalanceShareEntry inside one
    ''' transaction. If any row fails, all earlier rows are rolled back, and the function returns an
    ''' empty string.
    ''' </summary>
    Public Function fnSaveImportOpBalShareEntry() As String
        Dim sqlTrans As SqlTransaction
        Dim strTRHTransNo As String
        Dim sqlCmd As New SqlCommand
        Try
            ' A connection left open by an earlier call is reused as is; only a closed one is
            ' reattached and opened.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            sqlTrans = conn.BeginTransaction("Share Transaction")
            ' Every imported row is flagged as an opening entry (blnShh_IsOp sends 1). strShh_PS
            ' is set again for each row further down.
            blnShh_IsOp = True : strShh_PS = "P"
            'Share PS Save
            Dim i As Integer
            For i = 0 To dtimportOpShrHold.Rows.Count - 1 Step 1
                With dtimportOpShrHold.Rows(i)

                    ' A row with a null or empty ScriptName is skipped by jumping to endfn, which
                    ' falls straight to Next, so no statement is built for it.
                    If IsDBNull(.Item("ScriptName")) = True Then strShh_ScriptName = "" : GoTo endfn
                    If .Item("ScriptName") = "" Then strShh_ScriptName = "" : GoTo endfn
                    strShh_ScriptName = CType(.Item("ScriptName"), String)
                    ' Qty is stored as an absolute value, and its sign is read again below to pick
                    ' the side. For example, Qty -50 gives Shh_Qty 50, PS "S" and offer type
                    ' DECREASE.
                    Shh_Qty = Abs(.Item("Qty")) : Shh_Rate = CType(.Item("Rate"), Double) : Shh_Amount = CType(.Item("Amt"), Double)
                    strShh_DPName = CType(.Item("DP"), String) : strShh_IB = CType(.Item("Type"), String) : strShh_BrokerName = CType(.Item("Broker"), String) : dtShh_Deal = CDate(.Item("Date"))


                    ' The investment account is picked from Script Type without regard to case, so
                    ' "fo scripts" still maps to INVESTMENT (FO). Any other or empty value falls
                    ' back to SHARE INVESTMENT. strACName keeps the last row's account after the
                    ' loop, which affects later calls that read it.
                    If .Item("Script Type").ToString.ToUpper = "FO SCRIPTS" Then
                        strACName = "INVESTMENT (FO)"
                    ElseIf .Item("Script Type").ToString.ToUpper = "COMMODITY" Then
                        strACName = "INVESTMENT IN COMMODITIES"
                    ElseIf .Item("Script Type").ToString.ToUpper = "CURRENCY" Then
                        strACName = "INVESTMENT IN CURRENCY"
                    Else
                        strACName = "SHARE INVESTMENT"
                    End If

                    ' A zero quantity counts as a purchase (P / INCREASE).
                    If .Item("Qty") < 0 Then
                        strShh_PS = "S" : strShh_OfferType = "DECREASE"
                    ElseIf .Item("Qty") >= 0 Then
                        strShh_PS = "P" : strShh_OfferType = "INCREASE"
                    End If
                End With
                ' Builds the call as literal SQL text. Every text value has its single quotes
                ' doubled so it stays inside its quoted argument. Dates are sent as yyyyMMdd. A
                ' deal or maturity date equal to nulldate is sent as SQL NULL. Fields not taken
                ' from the row (trans no, issue type, remarks, settlement, lying/pledged, bill no,
                ' etc.) come from class fields, so they are the same for every row.
                strTRHTransNo = "Execute Usp_InsertOpening_BalanceShareEntry '" & Replace(strACName, "'", "''") _
                & "'," & IIf(blnShh_IsOp, 1, 0) & ",'" _
                & Replace(strShh_TRHTransNo, "'", "''") _
                & "','" & Replace(strShh_ScriptName, "'", "''") & "','" & Replace(strShh_OfferType, "'", "''") & "','" _
                & Format(dtShh_Trans, "yyyyMMdd") & "'," & IIf(dtShh_Deal = nulldate, "NULL", Format(dtShh_Deal, "yyyyMMdd")) & ",'" & Replace(strShh_IssueType, "'", "''") & "','" _
                & Replace(strShh_PS, "'", "''") & "','" & fnSqlNumber(Shh_Qty) & "','" & Replace(strShh_Remarks, "'", "''") & "','" _
                & fnSqlNumber(Shh_Rate) & "','" & fnSqlNumber(Shh_Amount) & "'," & IIf(blnShh_Allotted, 1, 0) & ",'" _
                & Format(dtShh_RePurchaseDt, "yyyyMMdd") & "'," & IIf(dtShh_MaturityDt = nulldate, "NULL", Format(dtShh_MaturityDt, "yyyyMMdd")) & ","

                ' An empty reference number, broker or DP name is sent as NULL rather than as an
                ' empty string.
                If strShh_RefTransNo = "" Then
                    strTRHTransNo += "NULL"
                Else
                    strTRHTransNo += "'" & Replace(strShh_RefTransNo, "'", "''") & "'"
                End If
                strTRHTransNo += ",'" & Replace(strShh_SettNo, "'", "''") & "',"
                If strShh_BrokerName = "" Then
                    strTRHTransNo += " NuLL "
                Else
                    strTRHTransNo += "'" & Replace(strShh_BrokerName, "'", "''") & "'"
                End If
                strTRHTransNo += ", '" & Replace(strShh_LyingWith, "'", "''") & "','" & Replace(strShh_PledgedWith, "'", "''") & "','" & Replace(strShh_BillNo, "'", "''") & "',"
                If strShh_DPName = "" Then
                    strTRHTransNo += " NuLL "
                Else
                    strTRHTransNo += "'" & Replace(strShh_DPName, "'", "''") & "'"
                End If
                ' Company and group ids are passed as quoted text, followed by a fixed
                ' empty-string argument and then the row's Type value.
                strTRHTransNo += ",'" & intCompanyId & "','" & intGrpCoId & "', '','" & Replace(strShh_IB, "'", "''") & "'"
                ' Each row overwrites the function's return value, so a successful run returns the
                ' scalar from the last saved row. If every row is skipped or the table is empty,
                ' the transaction still commits and the result stays Nothing.
                fnSaveImportOpBalShareEntry = SqlHelper.ExecuteScalar(sqlTrans, CommandType.Text, strTRHTransNo)
endfn:
            Next
            sqlTrans.Commit()

        Catch Ex As Exception
            Call FnLogDlError(Ex, strSql, "clsDataLayer.fnSaveImportOpBalShareEntry")
            ' Rollback only runs if BeginTransaction succeeded, so a failure while opening the
            ' connection just logs the error and returns an empty string.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Return ""

        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Runs Usp_ValidateBrokerANDDP and returns its whole DataSet. Any exception is swallowed, and
    ''' the function returns Nothing.
    ''' </summary>
    Public Function fnValidateBrokerandDPExists() As DataSet
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Exec Usp_ValidateBrokerANDDP "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' blnOp selects the opening-balance report, which takes only the criteria, or the business
    ''' report, which adds the start and end dates.
    ''' </summary>
    Public Function fnGetINVReportforTotalHolding() As DataTable
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            If blnOp = False Then
                ' Dates use dd-MMM-yyyy with the invariant culture, so the month abbreviation
                ' stays English whatever the thread culture is.
                strSQL = "Exec Usp_getInvBusinessForTotalHold '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            Else
                strSQL = "Exec Usp_getOpReportForINVTotHold '" & Replace(strCriteria, "'", "''") & "'"
            End If
            ' Only the first result table is returned. A result with no tables raises inside the
            ' Try, so the caller gets Nothing.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)

        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lot-wise holding table, either the business version with a date range or the
    ''' opening version, both filtered by strCriteria and intHoldingType.
    ''' </summary>
    Public Function fnGetOpReportForINVBusinessforLotwiseHold() As DataTable
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            If blnOp = False Then
                ' In business mode the zero-holding filter is appended to the shared strCriteria
                ' field itself and stays there after the call. For example, "" becomes " (Qty <>0
                ' or amount <>0)", and "A=1" becomes "A=1  and (Qty <>0 or amount <>0)".
                If strCriteria <> "" Then
                    strCriteria = strCriteria & "  and (Qty <>0 or amount <>0)"
                Else
                    strCriteria = strCriteria & " (Qty <>0 or amount <>0)"
                End If
            End If
            If blnOp = False Then
                ' The whole criteria text has its quotes doubled because it travels as one string
                ' argument. intHoldingType is appended unquoted as a number.
                strSQL = "Exec Usp_GetINVBusinessforLotWiseHolding  '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
            Else
                strSQL = "Exec Usp_GetOPReportForINVLotWiseHolding  '" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ""
            End If
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)

        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Fetches market rates as of dtpratedate, sent as yyyyMMdd. Any error returns Nothing.
    ''' </summary>
    Public Function fnGetMarketRateForINVReport() As DataTable
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Exec Usp_getMarketRateForINVBusiness '" & Format(dtpratedate, "yyyyMMdd") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)

        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Property PartyExcise() As String
        Get
            Return strPartyExcise
        End Get
        Set(ByVal Value As String)
            strPartyExcise = Value
        End Set
    End Property

    ''' <summary>
    ''' The procedure name starts the batch text, so SQL Server runs it without EXEC. The company
    ''' and document ids are appended unquoted.
    ''' </summary>
    Public Function fngetDataSourceForComboForMAH() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetAllDataSourceforCombo " & intLoggedCompanyID & "," & intDocID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads autocomplete sources; the command text is also kept in the shared strSql field.
    ''' </summary>
    Public Function fngetAutocompleteDataSourceForMAH() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetAutoComplete "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a single dispatch-through value for the account in strACName. The scalar object is
    ''' converted to String on return, and any exception, including a failed conversion, yields an
    ''' empty string.
    ''' </summary>
    Public Function fngetDispThroughForMAH() As String
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_getDispThrou '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch
            Return ""
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the sale/expense/purchase grid data for the company, document, date range and
    ''' criteria, with criteria quotes doubled.
    ''' </summary>
    Public Function fngetDataSourceForSaleExpPurGridForMAH() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetSaleExpPurGridForMAH " & intLoggedCompanyID & "," & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' strView is passed as the first quoted argument, together with the company and document ids,
    ''' to load data for every object on the form.
    ''' </summary>
    Public Function fngetDataSourceOnLoadForMAH() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "USP_GetDataForAllObjOnLoad '" & Replace(strView, "'", "''") & "'," & intLoggedCompanyID & "," & intDocID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Job master lookup keyed by strACName and company. It reads the account name that
    ''' fnSaveImportOpBalShareEntry may have overwritten.
    ''' </summary>
    Public Function fnGetJobMaster() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetJobMasterData '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the detail rows for the job number in strJobNo.
    ''' </summary>
    Public Function fnGetJobMasterDetailsData() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetJobMasterDetailsData '" & Replace(strJobNo, "'", "''") & "'," & intLoggedCompanyID
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Property ChapterHd() As String
        Get
            Return strChapterHead
        End Get
        Set(ByVal Value As String)
            strChapterHead = Value
        End Set

    End Property

    Public Property TaxableAmt() As Double
        Get
            Return dblTaxableAmt
        End Get
        Set(ByVal Value As Double)
            dblTaxableAmt = Value
        End Set
    End Property

    ''' <summary>
    ''' Saves the rows of dtSalesAll as party-wise sale rates, then runs Usp_delRate in the same
    ''' transaction. The outcome is returned and also stored in blnResult.
    ''' </summary>
    Public Function fnSavePartyWiseRateFromSales() As Boolean
        Dim sqltrans As SqlTransaction
        Dim strSql As String
        Dim sqlcmd As New SqlCommand
        Dim sqldataadp As New SqlDataAdapter
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            sqltrans = conn.BeginTransaction("Sales All")
            ' The four extra columns are added only while the table has exactly six columns, so a
            ' second call does not add them again. Their defaults, including PartyName from
            ' strACName, are fixed when they are first added. Adding a column with a default fills
            ' that value into rows already present.
            If dtSalesAll.Columns.Count = 6 Then
                Dim dc As DataColumn

                dc = New DataColumn("CreatedId", GetType(System.Int32))
                dc.AllowDBNull = False : dc.DefaultValue = strUserID
                dtSalesAll.Columns.Add(dc)

                dc = New DataColumn("CompanyId", GetType(System.Int32))
                dc.AllowDBNull = False : dc.DefaultValue = intLoggedCompanyID
                dtSalesAll.Columns.Add(dc)

                dc = New DataColumn("PartyName", GetType(System.String))
                dc.AllowDBNull = False : dc.DefaultValue = strACName
                dtSalesAll.Columns.Add(dc)

                dc = New DataColumn("RmSp", GetType(System.String))
                dc.AllowDBNull = False : dc.DefaultValue = "S"
                dtSalesAll.Columns.Add(dc)
            End If

            ' One stored-procedure command serves as both insert and update. Each parameter is
            ' bound to a source column, and the adapter fills it from each changed row.
            sqlcmd = New SqlCommand("Usp_SavePartyWiseRate ", conn, sqltrans)
            sqlcmd.CommandType = CommandType.StoredProcedure

            With sqlcmd.Parameters
                .Add("@Rm_Name", SqlDbType.VarChar, 150, "Name")
                .Add("@AC_Name", SqlDbType.VarChar, 50, "PartyName")
                .Add("@Rm_Basic", SqlDbType.Float, 8, "Rate")
                .Add("@Lock_Status", SqlDbType.Bit, 1, "Lock")
                ' The parameter maps to "CreatedID" while the column is "CreatedId"; DataTable
                ' column lookup ignores case when only one column matches.
                .Add("@Created_ID", SqlDbType.Int, 8, "CreatedID")
                .Add("@Rm_SP", SqlDbType.Char, 1, "RmSp")
                .Add("@coid", SqlDbType.Int, 8, "CompanyId")
            End With

            sqldataadp.InsertCommand = sqlcmd
            sqldataadp.UpdateCommand = sqlcmd
            ' Update sends only Added and Modified rows through sqlcmd. Unchanged rows are not
            ' sent.
            sqldataadp.Update(dtSalesAll)

            strSql = "Usp_delRate "
            ' Usp_delRate runs after the rate rows within the same transaction, so both steps
            ' commit or roll back together.
            SqlHelper.ExecuteNonQuery(sqltrans, CommandType.StoredProcedure, strSql)
            sqltrans.Commit()
            blnResult = True

        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSavePartyWiseRateFromSales")
            If sqltrans IsNot Nothing Then sqltrans.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        ' The transaction is disposed after the connection is closed, whichever path was taken.
        If sqltrans IsNot Nothing Then sqltrans.Dispose()
        Return blnResult
    End Function
    ''' <summary>
    ''' Saves FG data through USP_SaveFGData with parameters. The procedure's third argument is a
    ''' literal 0.
    ''' </summary>
    Public Function fnSaveData() As Boolean
        Dim sqlParams As SqlParameter() = New SqlParameter() {}
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' A locked record returns False without running anything; the connection opened above
            ' is still closed in Finally.
            If blnLock_Status = False Then
                strSql = "USP_SaveFGData @ItemName, @Name, 0, @UserID, @ItemType, @ChangeAmount, @ChangePercent"
                ' Null strings are sent as empty strings.
                sqlParams = New SqlParameter() { _
                    New SqlParameter("@ItemName", If(strItemName, "")), _
                    New SqlParameter("@Name", If(strName, "")), _
                    New SqlParameter("@UserID", If(strUserID, "")), _
                    New SqlParameter("@ItemType", If(strItemType, "")), _
                    New SqlParameter("@ChangeAmount", dblChangeAmount), _
                    New SqlParameter("@ChangePercent", dblChangePercent)}
            Else
                Return False
            End If
            ' Success means the first cell of the first returned row compares equal to the text
            ' "True". Any other value, an empty result or an exception gives False.
            If SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql, sqlParams).Tables(0).Rows(0).Item(0) = "True" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Property PackingBreakup() As DataTable
        Get
            Return dtPackingBreakup
        End Get
        Set(ByVal Value As DataTable)
            dtPackingBreakup = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the packing details for the invoice in strTransNo, or Nothing if the query fails.
    ''' The connection is closed on both paths.
    ''' </summary>
    Public Function fnGetSalesPackingDetails() As DataTable
        Dim sqlCmd As New SqlCommand
        Dim datatbl As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GetInvoicePackingDetails '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID
            datatbl = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            datatbl = Nothing
            conn.Close()
        End Try
        conn.Close()
        Return datatbl
    End Function

End Class
