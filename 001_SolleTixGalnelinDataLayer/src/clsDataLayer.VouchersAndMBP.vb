' Builds calls to stored procedures for the purchase and expense registers, voucher entry and
' sales invoice screens, and runs them against the user database through SqlHelper. The fetch
' methods take no parameters and read their inputs from class fields that callers fill beforehand,
' many through the properties declared here: company ID, document ID, date range, criteria text,
' financial year and transaction number. Each fetch opens conn only when it is closed, builds one
' T-SQL command with its text arguments quote-doubled, runs it, and closes conn in Finally. Errors
' are swallowed, so a fetch returns Nothing, or an empty string for the scalar lookup, and callers
' must test the result instead of catching exceptions.
Imports libDAAB
Imports System.Data.SqlClient
Partial Public Class clsDataLayer
#Region "Class Variable Declaration"
#End Region
#Region "PurchaseRegister "

    ''' <summary>
    ''' Picks one purchase report procedure from strReportType and passes it the document ID, the
    ''' dtpSdate to dtpEDate range, the logged company and the criteria text. The argument order is
    ''' not the same for every procedure, so keep each string in step with its procedure's parameter
    ''' list when editing it.
    ''' </summary>
    Public Function fnGetreportSourceForPurchaseReg_Ex() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            ' Opens only a closed connection, but the Finally below closes conn unconditionally,
            ' so a caller that had conn open before the call finds it closed afterwards.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            ' The report type is compared to these literal captions, so a caller must pass one of
            ' them exactly as written to reach its branch.
            If strReportType = "Summary" Then
                ' Doubling single quotes keeps the criteria inside one T-SQL string literal, so
                ' Men's becomes Men''s. The dd-MMM-yyyy format uses the invariant culture's month
                ' abbreviation.
                strSql = "Execute USP_GetReportSourceForPurchaseSummary_Ex  " & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            ElseIf strReportType = "Tax Summary" Then
                ' Same argument layout as the Summary call: document ID first, then start date,
                ' end date, company and quoted criteria.
                strSql = "Execute USP_GETREPORTSOURCEFORpURCHASETaxSummary  " & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            ElseIf strReportType = "A/c Summary" Then
                strSql = "Execute USP_GetReportSourceForSalesAcSummary   " & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            ElseIf strReportType = "Detail" Then
                ' Detail starts with the two dates, and the document ID goes on last on the next
                ' line, unquoted because it is numeric.
                strSql = "Execute USP_GETREPORTSOURCEFORPurchaseDetail '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                strSql = strSql & "," & intDocID & ""
            ElseIf strReportType = "Item Summary" Then
                ' With no Execute keyword, SQL Server still runs a procedure name that begins the
                ' batch. The yyyyMMdd dates are eight digits, year first, with no separators or
                ' month names.
                strSql = "USP_GETREPORTSOURCEFORPurchaseItemSummary '" & Format(dtpSdate, "yyyyMMdd") & "','" & Format(dtpEDate, "yyyyMMdd") & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
                strSql = strSql & "," & intDocID & ""
            ElseIf strReportType = "Excise Detail" Then
                ' Excise Detail passes only the dates, company and criteria, with no document ID.
                strSql = "Execute USP_GETREPORTSOURCEFORPurchaseExciseDtl '" & Format(dtpSdate, "yyyyMMdd") & "','" & Format(dtpEDate, "yyyyMMdd") & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            Else
                ' Every report type not matched above lands here, including an empty or misspelled
                ' one, so an unknown caption yields the excise summary and not an error.
                strSql = "Execute USP_GETREPORTSOURCEFORPurchaseExciseSummary    " & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            End If
            ' The command is sent as plain text, and the procedure's result sets come back as the
            ' tables of the returned DataSet.
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ' Any failure, whether attaching, opening or running the query, gives Nothing instead
            ' of the empty DataSet created at the top.
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)

    End Function
#End Region

#Region "ExpenseRegister "

    ''' <summary>
    ''' Runs one of three expense report procedures chosen by strReportType, with the same document
    ''' ID, date range, company and criteria arguments as the purchase register.
    ''' </summary>
    Public Function fnGetreportSourceForExpenseReg() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            ' There is no Else branch here. A report type other than these three leaves strSql as
            ' the empty string set above when it reaches ExecuteDataset.
            If strReportType = "Summary" Then
                strSql = "Execute USP_GetReportSourceForExpenseSummary       " & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            ElseIf strReportType = "Tax Summary" Then
                strSql = "Execute USP_GETREPORTSOURCEFOREXPENSETaxSummary    " & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            ElseIf strReportType = "A/c Summary" Then
                strSql = "Execute USP_GetReportSourceForSalesAcSummary   " & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            End If
            ' Whatever this call throws is caught below and turned into a Nothing result.
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)

    End Function
#End Region
#Region "Voucher Entry"

    ''' <summary>
    ''' Stores the financial year that the voucher report queries below send, quote-doubled, as a
    ''' text argument.
    ''' </summary>
    Public Property FinYear() As String
        Get
            FinYear = strFinYear
        End Get
        Set(ByVal Value As String)
            strFinYear = Value
        End Set
    End Property

    ''' <summary>
    ''' Arguments go in this order: document ID, criteria, company, financial year, image path and
    ''' user ID. Every text value has its single quotes doubled so it stays one literal.
    ''' </summary>
    Public Function fnGetReportSourceForOtherVoucher() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_ReportSourceForOtherVoucher  " & intDocID & ",'" & Replace(strCriteria, "'", "''") & "', " & intLoggedCompanyID & ", '" & Replace(strFinYear, "'", "''") & "','" & Replace(strImagePath, "'", "''") & "','" & Replace(strUserID, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    ''' <summary>
    ''' Same first four arguments as the voucher report above, without the image path and user ID.
    ''' </summary>
    Public Function fnGetReportSourceVoucherAging() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_ReportSourceVoucherAging  " & intDocID & ",'" & Replace(strCriteria, "'", "''") & "', " & intLoggedCompanyID & ", '" & Replace(strFinYear, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    ''' <summary>
    ''' Same argument layout as the aging query, but it runs the voucher item procedure.
    ''' </summary>
    Public Function fnGetReportSourceVoucheritemDtl() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_ReportSourceVoucherItem   " & intDocID & ",'" & Replace(strCriteria, "'", "''") & "', " & intLoggedCompanyID & ", '" & Replace(strFinYear, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    ''' <summary>
    ''' Unlike the register queries, the company ID comes first and the document ID last. Both dates
    ''' are sent as yyyyMMdd text.
    ''' </summary>
    Public Function fnGetDataSourceForDailyReq() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_DatasourceForDailyReq  " & intLoggedCompanyID & ", '" & Format(dtpSdate, "yyyyMMdd") & "','" & Format(dtpEDate, "yyyyMMdd") & "'," & intDocID & ""
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    ''' <summary>
    ''' Passes only the two numeric IDs, so no quoting or escaping is needed.
    ''' </summary>
    Public Function fnGetNos() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_GetNos " & intDocID & "," & intLoggedCompanyID & ""
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    ''' <summary>
    ''' Takes no arguments, so the result does not depend on the company, the document or the date
    ''' fields.
    ''' </summary>
    Public Function fnGetPartyForVoucher() As DataSet
        Dim ds As New DataSet
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_GetPartyForVoucher"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    ''' <summary>
    ''' Returns just the first table of the result. If the procedure returns no result set,
    ''' Tables(0) throws, and the catch turns that into Nothing.
    ''' </summary>
    Public Function fnCallVoucer() As DataTable
        Dim ds As New DataSet
        Dim dt As DataTable = Nothing
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            ' The transaction number, image path and user name are each quote-doubled before being
            ' wrapped in single quotes.
            strSql = "Execute Usp_CallVoucher " & intLoggedCompanyID & ",'" & Replace(strTransNo, "'", "''") & "'"
            strSql = strSql & ",'" & Replace(strImagePath, "'", "''") & "','" & Replace(UserId, "'", "''") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Loads the item rows for the transaction in strTransNo under the logged company, and returns
    ''' only the first table.
    ''' </summary>
    Public Function fnCallVoucherItemDtl() As DataTable
        Dim ds As New DataSet
        Dim dt As DataTable = Nothing
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_CallVoucherItemDtl " & intLoggedCompanyID & ",'" & Replace(strTransNo, "'", "''") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Identical to fnCallVoucherItemDtl apart from the procedure it calls, so a change to one
    ''' usually needs the same change in the other.
    ''' </summary>
    Public Function fnCallVoucherItemDtl_GST() As DataTable
        Dim ds As New DataSet
        Dim dt As DataTable = Nothing
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_CallVoucherItemDtl_GST " & intLoggedCompanyID & ",'" & Replace(strTransNo, "'", "''") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return (dt)
    End Function

    ''' <summary>
    ''' Same company and transaction number arguments, returning the first table of the aging
    ''' procedure's result.
    ''' </summary>
    Public Function fnCallVoucherAging() As DataTable
        Dim ds As New DataSet
        Dim dt As DataTable = Nothing
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = ""
            strSql = "Execute Usp_CallVoucherAging " & intLoggedCompanyID & ",'" & Replace(strTransNo, "'", "''") & "'"
            dt = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dt = Nothing
        Finally
            conn.Close()
        End Try
        Return (dt)
    End Function

#End Region
#Region " Sales Invoice "


    ''' <summary>
    ''' The sales invoice properties below only read and write backing fields. No query in this file
    ''' reads those fields.
    ''' </summary>
    Public Property OrdTransNo() As String
        Get
            OrdTransNo = strOrdTransNo
        End Get
        Set(ByVal Value As String)
            strOrdTransNo = Value
        End Set
    End Property

    Public Property Disp_Thru() As String
        Get
            Disp_Thru = strDisp_Thru
        End Get
        Set(ByVal Value As String)
            strDisp_Thru = Value
        End Set
    End Property

    Public Property TakenBy() As String
        Get
            TakenBy = strTakenBy
        End Get
        Set(ByVal Value As String)
            strTakenBy = Value
        End Set
    End Property

    Public Property Godown() As String
        Get
            Godown = strGodown
        End Get
        Set(ByVal Value As String)
            strGodown = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by a Boolean field, so an unset value reads as False.
    ''' </summary>
    Public Property Insurance() As Boolean
        Get
            Insurance = blnInsurance
        End Get
        Set(ByVal Value As Boolean)
            blnInsurance = Value
        End Set
    End Property
    Public Property DiscountName() As String
        Get
            DiscountName = strDiscountName
        End Get
        Set(ByVal Value As String)
            strDiscountName = Value
        End Set
    End Property
    Public Property AddlDiscountName() As String
        Get
            AddlDiscountName = strAddlDiscountName
        End Get
        Set(ByVal Value As String)
            strAddlDiscountName = Value
        End Set
    End Property

    ''' <summary>
    ''' The discount amounts and percentage are Doubles, so an unset value reads as zero.
    ''' </summary>
    Public Property DiscountAmt() As Double
        Get
            DiscountAmt = dblDiscountAmt
        End Get
        Set(ByVal Value As Double)
            dblDiscountAmt = Value
        End Set
    End Property
    Public Property AddlDiscountAmt() As Double
        Get
            AddlDiscountAmt = dblAddlDiscountAmt
        End Get
        Set(ByVal Value As Double)
            dblAddlDiscountAmt = Value
        End Set
    End Property

    Public Property AddlDiscPer() As Double
        Get
            AddlDiscPer = dblAddlDiscPer
        End Get
        Set(ByVal Value As Double)
            dblAddlDiscPer = Value
        End Set
    End Property
    Public Property FinalAmount() As Double
        Get
            FinalAmount = dblFinalAmount
        End Get
        Set(ByVal Value As Double)
            dblFinalAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds a single Char in chrSaleType. Assigning a longer String under implicit conversion
    ''' keeps only its first character.
    ''' </summary>
    Public Property SalesType() As Char
        Get
            SalesType = chrSaleType
        End Get
        Set(ByVal Value As Char)
            chrSaleType = Value
        End Set
    End Property

    Public Property OrderNostr() As String
        Get
            OrderNostr = strOrderNo
        End Get
        Set(ByVal Value As String)
            strOrderNo = Value
        End Set
    End Property
    Public Property ChallanNo() As String
        Get
            ChallanNo = strChallanNo
        End Get
        Set(ByVal Value As String)
            strChallanNo = Value
        End Set
    End Property
    ''' <summary>
    ''' ChallanDt is typed Date even though its backing field is named strChallanDt. It is
    ''' independent of Challandate below, which holds text, so setting one does not update the
    ''' other.
    ''' </summary>
    Public Property ChallanDt() As Date
        Get
            ChallanDt = strChallanDt
        End Get
        Set(ByVal Value As Date)
            strChallanDt = Value
        End Set
    End Property
    Public Property Challandate() As String
        Get
            Challandate = strChallandate
        End Get
        Set(ByVal Value As String)
            strChallandate = Value
        End Set
    End Property
    Public Property OrderDate() As Date
        Get
            OrderDate = dtOrderDate
        End Get
        Set(ByVal Value As Date)
            dtOrderDate = Value
        End Set
    End Property
    Public Property ItemName() As String
        Get
            ItemName = strItemName
        End Get
        Set(ByVal Value As String)
            strItemName = Value
        End Set
    End Property
    ''' <summary>
    ''' From here on strSql is the class field, not a local, so each call overwrites the last
    ''' command text stored on the object. The procedure name begins the batch, which lets it run
    ''' without Execute.
    ''' </summary>
    Public Function fnGetReportSourceForInvoiceMBP() As DataSet
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "USP_GetReportSourceForInvoiceMBP " & intLoggedCompanyID & "," & intDocID & " ,'" & Replace(strCriteria, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function
    ''' <summary>
    ''' Passes only the company ID and returns the first table of the result, or Nothing if there is
    ''' none or the call fails.
    ''' </summary>
    Public Function fnGetLasrBillTax() As DataTable
        Dim ds As DataTable = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetLasrBillTax " & intLoggedCompanyID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function
    ''' <summary>
    ''' Returns every table the procedure produces for this company and document, so callers index
    ''' the tables by position.
    ''' </summary>
    Public Function fngetDataSourceForComboforMBP() As DataSet
        Dim ds As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetAllDataSourceforCombo " & intLoggedCompanyID & "," & intDocID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function
    ''' <summary>
    ''' Takes no arguments. The trailing space in the command text does no harm.
    ''' </summary>
    Public Function fngetAutocompleteDataSourceForMBP() As DataSet
        Dim ds As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_GetAutoComplete "
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    ''' <summary>
    ''' Looks up a single value for the account name in strACName. ExecuteScalar gives the first
    ''' column of the first row, which is converted implicitly to String. Any exception, including a
    ''' failed conversion, returns an empty string.
    ''' </summary>
    Public Function fngetDispThroughForMBP() As String
        Dim str As String

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_getDispThrou '" & Replace(strACName, "'", "''") & "'," & intLoggedCompanyID
            str = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            str = ""
        Finally
            conn.Close()
        End Try
        Return (str)

    End Function
    ''' <summary>
    ''' Dates use the dd-MMM-yyyy invariant format here, unlike the yyyyMMdd text used by the daily
    ''' requirement query. The criteria text is quote-doubled as the last argument.
    ''' </summary>
    Public Function fngetDataSourceForSaleExpPurGridForMBP() As DataSet
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Usp_GetSaleExpPurGrid " & intLoggedCompanyID & "," & intDocID & ",'" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)
    End Function

    Public Function fngetDataSourceOnLoadForMBP() As DataSet
        Dim ds As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The strView text goes in first, quoted and escaped, followed by the numeric company
            ' and document IDs.
            strSql = "USP_GetDataForAllObjOnLoad '" & Replace(strView, "'", "''") & "'," & intLoggedCompanyID & "," & intDocID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return (ds)

    End Function

    ''' <summary>
    ''' Stores the net amount on the object. No query in this file sends it to the database.
    ''' </summary>
    Public Property NetAmt() As Double
        Get
            NetAmt = dblNetAmt
        End Get
        Set(ByVal Value As Double)
            dblNetAmt = Value
        End Set
    End Property


#End Region


End Class
