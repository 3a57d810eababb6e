' Reads and saves item and party rates, feeds label, master-info and invoice reports, keeps the
' PDF output settings, and asks the database for the next bill number, all as members of the
' shared clsDataLayer class. Each method works on the class's single connection field conn: it
' attaches and opens it when closed, runs one stored procedure through SqlHelper, and closes it in
' Finally, so no call leaves it open for the next. Input comes from class fields (strName,
' strItemType, strCriteria, intLoggedCompanyID and others), which callers must set before the
' call. Most text arguments are embedded with single quotes doubled, and numbers and dates are
' left unquoted. Rate saves push the rows of dtSalesAll through a SqlDataAdapter inside one
' transaction. The PDF setting methods switch conn to the Master database and read or write one
' project parameter per key.
Imports System.Data.SqlClient
Imports libDAAB
Imports SolleTix.Galnelin.DataLayer.modDlErrorLog

Partial Public Class clsDataLayer
    ''' <summary>
    ''' Returns every table Usp_GetOMRateMaster produces for the party in strName. Any failure, from
    ''' attaching the connection to the query, is swallowed and gives Nothing, so callers must test
    ''' for Nothing before use.
    ''' </summary>
    Public Function fnGetOMRateMaster() As DataSet
        Try
            ' The attach-and-open step runs only when conn is Closed. Finally closes it again, so
            ' each call starts from a closed connection on the user database.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Doubling single quotes keeps the name inside one SQL literal: a name O'Hara becomes
            ' 'O''Hara', and the procedure receives O'Hara.
            strSql = "Usp_GetOMRateMaster " & "'" & Replace(strName, "'", "''") & "'"
            fnGetOMRateMaster = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetOMRateMaster = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetItemWithRate() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' The arguments go in the order item type, party name, company ID. The two texts are
            ' quoted and escaped, and the company ID is sent as a bare number.
            strSql = "Usp_PartyWiseSales " & "'" & Replace(strItemType, "'", "''") & "','" & Replace(strName, "'", "''") & "'," & CStr(intLoggedCompanyID) & ""
            fnGetItemWithRate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetItemWithRate = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnItemWiseRate() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Unlike fnGetItemWithRate, the item name comes first and the item type second, then
            ' the company ID. strItemName must be set by the caller.
            strSql = "Usp_ItemWiseRate " & "'" & Replace(strItemName, "'", "''") & "','" & Replace(strItemType, "'", "''") & "'," & CStr(intLoggedCompanyID) & ""
            fnItemWiseRate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnItemWiseRate = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetItemsForItemWiseRate() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Takes no arguments and does not filter by company.
            strSql = "Usp_GetItemsForItemWiseRate "
            fnGetItemsForItemWiseRate = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetItemsForItemWiseRate = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns only the first table of the result. If the procedure returns no table, Tables(0)
    ''' throws, and the catch turns that into Nothing.
    ''' </summary>
    Public Function fnPartyAddrforPriceList() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Usp_PartyAddrforPriceList" & " '" & Replace(strName, "'", "''") & "', " & CStr(intLoggedCompanyID) & ""
            fnPartyAddrforPriceList = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnPartyAddrforPriceList = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves dtSalesAll row by row through Usp_SavePartyWiseRate, then runs Usp_delRate, both
    ''' inside one transaction, so either both steps commit or both roll back. The result is also
    ''' left in the blnResult field, and errors are logged rather than rethrown.
    ''' </summary>
    Public Function fnSavePartyWiseRate() As Boolean
        Dim objTxn As SqlTransaction
        Dim strSql As String
        Dim cmd As New SqlCommand
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every command run on conn from here on must carry objTxn, because SqlClient refuses
            ' commands on a connection that has a pending local transaction unless they are
            ' enlisted in it.
            objTxn = conn.BeginTransaction("Sales All")
            ' Six columns is the shape the caller supplies. The four extra columns are added only
            ' then, so a table that has already been saved once is not given duplicate column
            ' names. On such a table the block is skipped, and the columns keep the defaults set
            ' the first time.
            If dtSalesAll.Columns.Count = 6 Then
                ' The DefaultValue fills this column for every row, stamping each one with the
                ' current user, company, party name and item type without a loop.
                Dim dc As New DataColumn("CreatedId", GetType(Integer))
                dc.AllowDBNull = False
                dc.DefaultValue = UserId
                dtSalesAll.Columns.Add(dc)
                dc = New DataColumn("CompanyId", GetType(Integer))
                dc.AllowDBNull = False
                dc.DefaultValue = LoggedCompanyId
                dtSalesAll.Columns.Add(dc)

                dc = New DataColumn("PartyName", GetType(String))
                dc.AllowDBNull = False
                dc.DefaultValue = strName
                dtSalesAll.Columns.Add(dc)

                dc = New DataColumn("RmSp", GetType(String))
                dc.AllowDBNull = False
                dc.DefaultValue = strItemType
                dtSalesAll.Columns.Add(dc)
            End If
            Dim dad As New SqlDataAdapter
            ' A single command serves as both InsertCommand and UpdateCommand, so the procedure
            ' gets the same parameters whether a row is new or edited.
            cmd = New SqlCommand("Usp_SavePartyWiseRate ", conn, objTxn)
            cmd.CommandType = CommandType.StoredProcedure
            With cmd.Parameters
                ' The fourth argument is the source column, so each parameter takes its value from
                ' that column of the row being saved. Name, Rate and Lock must come from the
                ' caller's six columns.
                .Add("@Rm_Name", SqlDbType.VarChar, 150, "Name")
                .Add("@AC_Name", SqlDbType.VarChar, 50, "PartyName")
                .Add("@Rm_Basic", SqlDbType.Float, 8, "Rate")
                .Add("@Lock_Status", SqlDbType.Bit, 1, "Lock")
                .Add("@Created_ID", SqlDbType.Int, 8, "CreatedID")
                .Add("@Rm_SP", SqlDbType.Char, 1, "RmSp")

                .Add("@coid", SqlDbType.Int, 8, "CompanyId")
            End With
            dad.InsertCommand = cmd
            dad.UpdateCommand = cmd
            ' Only Added and Modified rows produce a call, and unchanged rows are skipped. No
            ' DeleteCommand is set, so a row marked Deleted makes Update throw, and the whole save
            ' rolls back.
            dad.Update(dtSalesAll)
            strSql = "Usp_delRate "

            ' Runs with no parameters after all row saves, in the same transaction.
            SqlHelper.ExecuteNonQuery(objTxn, CommandType.StoredProcedure, strSql)
            objTxn.Commit()
            blnResult = True

        Catch ex As Exception
            ' strSql here is the local variable. It is still Nothing unless the failure happened
            ' after the Usp_delRate text was assigned.
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSavePartyWiseRate")
            ' objTxn is Nothing when attaching or opening the connection failed before the
            ' transaction began, so there is then nothing to roll back.
            If objTxn IsNot Nothing Then objTxn.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        ' Disposal happens after Finally has closed conn, on both the success and the failure
        ' paths.
        If objTxn IsNot Nothing Then objTxn.Dispose()
        Return blnResult
    End Function
    ''' <summary>
    ''' Same save pattern as fnSavePartyWiseRate, but against Usp_SaveOMRate, with only the
    ''' CreatedId column added and no follow-up delete step.
    ''' </summary>
    Public Function fnSaveOMRate() As Boolean
        Dim objTxn As SqlTransaction
        Dim cmd As New SqlCommand
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            objTxn = conn.BeginTransaction("Sales All")

            ' The column is added on every call. A table that already holds CreatedId makes Add
            ' throw, the transaction rolls back, and the method returns False.
            Dim dc As New DataColumn("CreatedId", GetType(Integer))
            dc.AllowDBNull = False
            dc.DefaultValue = UserId
            dtSalesAll.Columns.Add(dc)

            Dim dad As New SqlDataAdapter
            cmd = New SqlCommand("Usp_SaveOMRate", conn, objTxn)
            cmd.CommandType = CommandType.StoredProcedure
            With cmd.Parameters
                .Add("@Rm_Name", SqlDbType.VarChar, 150, "Name")
                .Add("@Rm_Basic", SqlDbType.Float, 8, "Rate")
                .Add("@Lock_Status", SqlDbType.Bit, 1, "Lock")
                .Add("@Created_ID", SqlDbType.Int, 8, "CreatedID")
            End With
            dad.InsertCommand = cmd
            dad.UpdateCommand = cmd
            dad.Update(dtSalesAll)
            objTxn.Commit()
            blnResult = True

        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSaveOMRate")
            If objTxn IsNot Nothing Then objTxn.Rollback()
            blnResult = False
        Finally
            conn.Close()
        End Try
        If objTxn IsNot Nothing Then objTxn.Dispose()
        Return blnResult
    End Function
    ''' <summary>
    ''' Sent as the third argument of Usp_GetReportSourceForAddLable by
    ''' fnGetReportSourceForAddLable, so set it before calling that method.
    ''' </summary>
    Public Property OnlyEmail() As Integer
        Get
            OnlyEmail = intOnlyEmail
        End Get
        Set(ByVal Value As Integer)
            intOnlyEmail = Value
        End Set
    End Property
    Public Function fnGetAccountsAndGroups() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String
            ' Scoped to the logged-in company only. The local strSql hides the class field, so
            ' that field stays unchanged by this call.
            strSql = "Execute Usp_GetAccountsAndGroups " & CStr(intLoggedCompanyID) & ""
            fnGetAccountsAndGroups = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetAccountsAndGroups = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table or Nothing. The Nothing check comes after Finally, so the connection
    ''' is closed before either result is returned.
    ''' </summary>
    Public Function fnGetReportSourceForAddLable() As DataTable
        Dim dsTemp As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String
            ' The arguments go in the order company, period, OnlyEmail flag, criteria text. Only
            ' the criteria is quoted.
            strSql = "Execute Usp_GetReportSourceForAddLable " & CStr(intLoggedCompanyID) _
            & ", " & CStr(intLoggedPeriodID) & ", " & CStr(intOnlyEmail) & ", '" & Replace(strCriteria, "'", "''") & "'"
            dsTemp = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)


        Catch ex As Exception
            dsTemp = Nothing
        Finally
            conn.Close()
        End Try
        If dsTemp Is Nothing Then Return Nothing
        Return dsTemp.Tables(0)
    End Function
    Public Function fnGetAccountsAndGroupsForMasterInfo() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String
            ' Takes the company ID only.
            strSql = "Execute Usp_GetMasterInfo " & CStr(intLoggedCompanyID) & ""
            fnGetAccountsAndGroupsForMasterInfo = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetAccountsAndGroupsForMasterInfo = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetReportSourceForMasterInfoDot() As DataTable
        Dim dsTemp As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String
            ' Takes the company ID and the quoted criteria. The result is reduced to its first
            ' table, as in fnGetReportSourceForAddLable.
            strSql = "Execute Usp_GetReportSourceForMasterInfo  " & CStr(intLoggedCompanyID) _
            & ", '" & Replace(strCriteria, "'", "''") & "'"
            dsTemp = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)


        Catch ex As Exception
            dsTemp = Nothing
        Finally
            conn.Close()
        End Try
        If dsTemp Is Nothing Then Return Nothing
        Return dsTemp.Tables(0)
    End Function
    ''' <summary>
    ''' Reads the PDFPATH project parameter from the Master database. Unlike the query methods
    ''' above, failures are rethrown, and a missing value is raised as an exception instead of being
    ''' returned as Nothing.
    ''' </summary>
    Public Function fnGetPdfServerPath() As String
        Dim strSql As String = ""
        Dim strPath As String
        Try
            ' Closing first is what makes the switch work: an open user-database connection would
            ' otherwise skip the attach, and the query would run on the wrong database.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute usp_getProjectParameter  'PDFPATH'"
            strPath = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
        ' ExecuteScalar returns Nothing when the procedure yields no row, which is the case this
        ' check turns into an error.
        If strPath Is Nothing Then
            Throw New Exception("pdf path for server Not set")
        End If
        fnGetPdfServerPath = strPath
    End Function

    ''' <summary>
    ''' Reads ISPDFSERV. Only a stored value that converts to 1 gives True: 1 gives True, while 0, 2
    ''' or no row, which CInt turns into 0, all give False.
    ''' </summary>
    Public Function fnGetIsServerPdf() As Boolean
        Dim strSql As String = ""
        Dim intIsPdfServer As Integer
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute usp_getProjectParameter  'ISPDFSERV'"
            intIsPdfServer = CInt(SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql))
            If intIsPdfServer = Nothing Then
                intIsPdfServer = False
            End If
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
        If intIsPdfServer = 1 Then
            fnGetIsServerPdf = True
        Else
            fnGetIsServerPdf = False
        End If

    End Function

    ''' <summary>
    ''' Reads PDFPRINTER. When no value is stored, the name PDFCreator is returned instead of an
    ''' error.
    ''' </summary>
    Public Function fnGetPdfPrinterName() As String
        Dim strSql As String = ""
        Dim strPrinter As String
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute usp_getProjectParameter  'PDFPRINTER'"
            strPrinter = SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
        If strPrinter Is Nothing Then
            fnGetPdfPrinterName = "PDFCreator"
        Else
            fnGetPdfPrinterName = strPrinter
        End If
    End Function
    ''' <summary>
    ''' Writes PDFPATH, the value fnGetPdfServerPath reads back. The same close-then-attach step
    ''' points conn at the Master database, and failures are rethrown.
    ''' </summary>
    Public Sub prcSetPdfServerPath(ByVal value As String)
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute usp_SetProjectParameter  'PDFPATH','" & Replace(value, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
    End Sub
    Public Sub prcSetIsServerPdf(ByVal blnIsPdfServer As Boolean)
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            ' IIf gives 1 or 0, appended unquoted, which fnGetIsServerPdf later reads as True for
            ' 1.
            strSql = "Execute usp_SetProjectParameter  'ISPDFSERV', " & IIf(blnIsPdfServer, 1, 0)
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the printer name that fnGetPdfPrinterName returns. The name is quoted with single
    ''' quotes doubled.
    ''' </summary>
    Public Sub prcSetPdfPrinterName(ByVal instance As String)
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute usp_SetProjectParameter  'PDFPRINTER','" & Replace(instance, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Asks USP_GenerateMaxInvoiceNoForMAH for the next bill number for the company and the sales
    ''' head in strSalesHead. The number is returned and also left in strBillNo, and the procedure's
    ''' ErrMsg goes to StrMsg.
    ''' </summary>
    Public Function fnGenrateBillNoFourDigit() As String
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' CStr(blnMemo) appends the text True or False, unquoted, as the third argument.
            strSql = "Execute USP_GenerateMaxInvoiceNoForMAH " & CStr(intLoggedCompanyID) & ",'" & Replace(strSalesHead, "'", "''") & "'," & CStr(blnMemo)
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            ' Reads only the first row. An empty result makes Rows(0) throw, so the method returns
            ' "" and StrMsg keeps its previous value.
            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
            ' IIf evaluates both branches, which is harmless here because reading a DBNull item
            ' does not throw. A NULL InvoiceNo becomes "".
            strBillNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("InvoiceNo")), "", ds.Tables(0).Rows(0).Item("InvoiceNo"))
        Catch ex As Exception
            strBillNo = ""
        Finally
            conn.Close()
        End Try
        Return strBillNo
    End Function
    ''' <summary>
    ''' Same flow as fnGenrateBillNoFourDigit, but calls the GST variant of the procedure with the
    ''' same three arguments.
    ''' </summary>
    Public Function fnGenrateBillNoFourDigitGST() As String
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GenerateMaxInvoiceNoForMAHGST " & CStr(intLoggedCompanyID) & ",'" & Replace(strSalesHead, "'", "''") & "'," & CStr(blnMemo)
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
            strBillNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("InvoiceNo")), "", ds.Tables(0).Rows(0).Item("InvoiceNo"))
        Catch ex As Exception
            strBillNo = ""
        Finally
            conn.Close()
        End Try
        Return strBillNo
    End Function
    ''' <summary>
    ''' Same flow, for return numbers. The procedure takes only the company and sales head, with no
    ''' memo flag.
    ''' </summary>
    Public Function fnGenrateSalesReturnNoFourDigit() As String
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GenerateMaxInvoiceReturnNoForMAH " & CStr(intLoggedCompanyID) & ",'" & Replace(strSalesHead, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
            strBillNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("InvoiceNo")), "", ds.Tables(0).Rows(0).Item("InvoiceNo"))
        Catch ex As Exception
            strBillNo = ""
        Finally
            conn.Close()
        End Try
        Return strBillNo
    End Function
    ''' <summary>
    ''' Same flow and the same two arguments as the return-number method, but calls
    ''' USP_GenerateMaxInvoiceNo.
    ''' </summary>
    Public Function fnGenrateBillNoFiveDigit() As String
        Dim ds As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute USP_GenerateMaxInvoiceNo " & CStr(intLoggedCompanyID) & ",'" & Replace(strSalesHead, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            StrMsg = ds.Tables(0).Rows(0).Item("ErrMsg").ToString
            strBillNo = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("InvoiceNo")), "", ds.Tables(0).Rows(0).Item("InvoiceNo"))
        Catch ex As Exception
            strBillNo = ""
        Finally
            conn.Close()
        End Try
        Return strBillNo
    End Function
    Public Property qty1() As Integer
        Get
            qty1 = intqty1
        End Get
        Set(ByVal Value As Integer)
            intqty1 = Value
        End Set
    End Property
    Public Property qty2() As Integer
        Get
            qty2 = intqty2
        End Get
        Set(ByVal Value As Integer)
            intqty2 = Value
        End Set
    End Property
    Public Property qty3() As Integer
        Get
            qty3 = intqty3
        End Get
        Set(ByVal Value As Integer)
            intqty3 = Value
        End Set
    End Property
    Public Property Lbl1() As Integer
        Get
            Lbl1 = intLbl1
        End Get
        Set(ByVal Value As Integer)
            intLbl1 = Value
        End Set
    End Property
    Public Property Lbl2() As Integer
        Get
            Lbl2 = intLbl2
        End Get
        Set(ByVal Value As Integer)
            intLbl2 = Value
        End Set
    End Property
    Public Property Lbl3() As Integer
        Get
            Lbl3 = intLbl3
        End Get
        Set(ByVal Value As Integer)
            intLbl3 = Value
        End Set
    End Property
    Public Property SubItemName() As String
        Get
            SubItemName = strSubItemName
        End Get
        Set(ByVal Value As String)
            strSubItemName = Value
        End Set
    End Property
    Public Function fnGetBillNoforInvoicePrinting() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String
            ' Sends the document ID, the company and the start and end dates. Format turns each
            ' date into an unquoted eight-digit number in yyyyMMdd order.
            strSql = "Execute Usp_GetBillNoforInvoicePrinting " & CStr(intDocID) & "," & CStr(intLoggedCompanyID) & "," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ""
            fnGetBillNoforInvoicePrinting = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetBillNoforInvoicePrinting = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGetItemMasterFGForLabel() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String
            ' Takes no arguments and does not filter by company.
            strSql = "Execute Usp_GetItemMasterFGForLabel "
            fnGetItemMasterFGForLabel = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnGetItemMasterFGForLabel = Nothing
        Finally
            conn.Close()
        End Try
    End Function
    Public Function fnGETREPORTSOURCEFORInvoicePrinting() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Dim strSql As String
            Dim dt As DataTable
            ' Passes the criteria, the two dates as eight-digit numbers, then the image path, user
            ' ID, logo path and QR path, each as an escaped quoted text. Every path field must be
            ' set, because Replace on Nothing gives an empty literal.
            strSql = "Execute USP_GETREPORTSOURCEFORInvoicePrinting '" & Replace(strCriteria, "'", "''") & "'," & Format(dtpSdate, "yyyyMMdd") & "," & Format(dtpEDate, "yyyyMMdd") & ",'" & Replace(strImagePath, "'", "''") & "','" & Replace(strUserID, "'", "''") & "','" & Replace(strLogoPath, "'", "''") & "','" & Replace(strqrPath, "'", "''") & "'"

            ' The whole DataSet is returned. Any failure, including a result with no table, gives
            ' Nothing.
            fnGETREPORTSOURCEFORInvoicePrinting = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dt = fnGETREPORTSOURCEFORInvoicePrinting.Tables(0)

        Catch ex As Exception
            fnGETREPORTSOURCEFORInvoicePrinting = Nothing
        Finally
            conn.Close()
        End Try
    End Function
End Class
