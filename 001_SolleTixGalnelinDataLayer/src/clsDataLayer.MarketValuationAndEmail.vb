' Runs the SQL Server stored procedures behind the market valuation, email, cash-flow, fund-flow,
' statistics and report-template screens, and holds the class fields those calls read. Each query
' method opens the shared conn only if it is closed, builds the EXEC text by joining class fields
' into one string, runs it through SqlHelper and closes conn in Finally. The property setters only
' fill backing fields, so callers must set every field a procedure reads (dates, criteria, ids,
' email fields) before calling it. On any exception the methods return Nothing or False instead of
' throwing.
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports ZXing
Imports ZXing.Common
Imports ZXing.QrCode
Imports libDAAB


Partial Public Class clsDataLayer

    ''' <summary>
    ''' Person-wise detail valuation for one company and security type. blnOp chooses the procedure:
    ''' the as-on procedure takes start and end dates, and the Op procedure takes neither. Only the
    ''' first result table is returned.
    ''' </summary>
    Public Function fnGetMarketValuationRepPersonwiseDtl() As DataTable

        Try
            ' The connection is attached and opened only when closed, but Finally closes it every
            ' time, so a connection the caller had already opened is closed when this returns.
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String

            If blnOp = False Then
                ' Example: intCompanyId 3, strSecurityType "A'B", intHoldingType 1 gives Exec ...
                ' 3,'A''B','<start>','<end>','<criteria>',1,'<rate date>'. Numbers go in bare.
                ' Text and dates sit inside single quotes, and doubling any quote keeps the value
                ' inside one literal.
                strQuery = "Exec  Usp_GetReportSourceForMarketValuationPersonwiseAsOn " & intCompanyId & ",'" & Replace(strSecurityType, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"

            Else
                ' This branch sends company, security type, criteria, holding type and rate date
                ' but no start or end date, so dtpSdate and dtpEDate have no effect when blnOp is
                ' True.
                strQuery = "Exec Usp_GetReportSourceForMarketValuationPersonwiseOp " & intCompanyId & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "' "

            End If

            ' ExecuteDataset fills a whole DataSet and only Tables(0) is kept. If the procedure
            ' returns no result set, the index throws and the Catch turns that into Nothing.
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            ' Every failure, including a failed connect, ends here as Nothing, so callers must
            ' test the result for Nothing before binding it.
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Person-wise summary. Unlike the detail method it sends no company id or security type, only
    ''' dates, criteria, holding type and rate date.
    ''' </summary>
    Public Function fnGetMarketRateValuationRepPersonwise() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String
            If blnOp = False Then
                ' "dd-MMM-yyyy" takes the month abbreviation from the invariant culture, so the
                ' server always gets the English spelling.
                strQuery = " Exec Usp_getPersonwiseSummaryForMarketValuationWithCoID '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "', " & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                ' The Op summary drops both dates. The argument order is criteria, holding type,
                ' rate date.
                strQuery = "Exec Usp_getOpPersonSummaryForMarketValuation '" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Script-wise counterpart of the person-wise summary, with the same arguments and the same
    ''' blnOp switch. Only the procedure names differ.
    ''' </summary>
    Public Function fnGetMarketRateValuationRepScriptwise() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String
            If blnOp = False Then
                strQuery = "Exec Usp_getScriptSummaryforMarketValuation '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "', " & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                strQuery = "Exec Usp_getOpScriptSummaryForMarketValuation '" & Replace(strCriteria, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Drill-down for a chosen company. intCompanyId is inserted between criteria and holding type,
    ''' so the argument positions shift compared with the person-wise summary.
    ''' </summary>
    Public Function fnGetMarketRateValuationRepOnclickofCOID() As DataTable
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            If blnOp = False Then
                strQuery = "Exec Usp_getPersonSummryForMarketValuationwithSecurityType '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & "," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                strQuery = "Exec Usp_getOpPersonSummaryForMarketValuationwithSecurityType '" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & "," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Drill-down by security type. strSecurityType follows criteria as a quoted literal, and no
    ''' company id is sent.
    ''' </summary>
    Public Function fnGetMarketRateValuationRepOnclickofSecurityType() As DataTable
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            If blnOp = False Then
                strQuery = "Exec Usp_getScriptSummaryForMarketValuationwithScriptwise '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Else
                strQuery = "Exec Usp_getOpScriptSummaryForMarketValuationwithScriptwise '" & Replace(strCriteria, "'", "''") & "','" & Replace(strSecurityType, "'", "''") & "'," & intHoldingType & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            End If
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Tabular person-wise detail. It sends no holding type and ends with a 0/1 flag taken from
    ''' blnIgnoreZero.
    ''' </summary>
    Public Function fnGetReportSourceforMktValuationPersonwiseTabular() As DataTable
        Dim strQuery As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim intZero As Integer
            ' The flag goes out as an integer: blnIgnoreZero True makes the text end in ",1", and
            ' False makes it end in ",0".
            If blnIgnoreZero = True Then
                intZero = 1
            Else
                intZero = 0
            End If
            If blnOp = False Then
                ' The argument order is start date, end date, criteria, company id, rate date,
                ' zero flag. The Op form below keeps the same order without the two dates.
                strQuery = "Exec Usp_getPersonDtlForMarketValuationInPersonwiseTabular '" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intZero & ""
            Else
                strQuery = "Exec Usp_getPersonDtlForMarketValuationInPersonwiseTabularForOp '" & Replace(strCriteria, "'", "''") & "'," & intCompanyId & ",'" & dtpratedate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'," & intZero & ""
            End If
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' FromEmail, ToEmail, Subject and BodySummary only store their fields. fnSaveEmailLog reads
    ''' all four, so set them before calling it.
    ''' </summary>
    Public Property FromEmail() As String
        Get
            Return strFromEmail
        End Get
        Set(ByVal Value As String)
            strFromEmail = Value
        End Set
    End Property

    Public Property ToEmail() As String
        Get
            Return strToEmail
        End Get
        Set(ByVal Value As String)
            strToEmail = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return strSubject
        End Get
        Set(ByVal Value As String)
            strSubject = Value
        End Set
    End Property

    Public Property BodySummary() As String
        Get
            Return strBodySummary
        End Get
        Set(ByVal Value As String)
            strBodySummary = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Array, so any array can be assigned. fnSaveAddressBook calls ToString on each
    ''' element, so non-string elements are saved in their string form.
    ''' </summary>
    Public Property ArrEmail() As Array
        Get
            Return (ArrEmailid)
        End Get
        Set(ByVal Value As Array)
            ArrEmailid = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the list procedure with no arguments and returns the full DataSet, every result set,
    ''' not only the first table.
    ''' </summary>
    Public Function fnGetEmailList() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' strSql is a class field, not a local, so the last command text stays on the instance
            ' after the call returns.
            strSql = "Exec Usp_getEmailList "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the sender address and SMTP details for strUserID. Quotes in the user id are
    ''' doubled, as in the other query builders.
    ''' </summary>
    Public Function fngetFromEmailIdandSmtp() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Exec Usp_getFromEmailIdandSmtp '" & Replace(strUserID, "'", "''") & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Writes one log row from the user id and the four email fields. It returns True once
    ''' ExecuteNonQuery finishes and False on any exception, and the rows-affected count is not
    ''' checked.
    ''' </summary>
    Public Function fnSaveEmailLog() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Exec usp_SaveEmailLog '" & Replace(strUserID, "'", "''") & "','" & Replace(strFromEmail, "'", "''") & "','" & Replace(strToEmail, "'", "''") & "','" & Replace(strSubject, "'", "''") & "','" & Replace(strBodySummary, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnSaveAddressBook() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' A Nothing array sends nothing and still returns True. An empty array does the same,
            ' because the loop runs from 0 to -1.
            If Not ArrEmailid Is Nothing Then
                ' Each element gets its own Exec on the same open connection, with no transaction.
                ' Example: with three addresses where the second fails, the first stays saved, the
                ' third is never sent, and the method returns False. Duplicate entries are each
                ' sent.
                For i As Integer = 0 To ArrEmailid.Length - 1
                    strSql = "Exec Usp_SaveAddressBook '" & Replace(ArrEmailid(i).ToString(), "'", "''") & "'"
                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Cash-flow data source for the logged-in company. The text has no Exec keyword, which SQL
    ''' Server accepts only because the procedure call is the first statement of the batch.
    ''' </summary>
    Public Function fnGetDT() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            Dim strQuery As String = " Usp_GetDataSourceForCashFlow " & intLoggedCompanyID
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Cash-flow report source for the logged-in company, narrowed by strCriteria. Only the first
    ''' table is returned.
    ''' </summary>
    Public Function GetReportSourceForAccount() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = ""

            strQuery = "Execute Usp_GetReportSourceForCashFlow " & intLoggedCompanyID & ",'" & Replace(strCriteria, "'", "''") & "'"
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery).Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Group-wise ledger for the logged-in company and strMonth. The month goes in as quoted text,
    ''' not a formatted date, and the whole DataSet is returned.
    ''' </summary>
    Public Function fngerGrpwisecashflow() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = ""

            strQuery = "Execute Usp_getLedgerGrpWise " & intLoggedCompanyID & ", '" & Replace(strMonth, "'", "''") & "'"
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Account-wise ledger. It uses the same company and month as the group-wise call and adds
    ''' strGroup as a third, quoted argument.
    ''' </summary>
    Public Function fngerAcwisecashflow() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = ""

            strQuery = "Execute Usp_getLedgerAcWise " & intLoggedCompanyID & ", '" & Replace(strMonth, "'", "''") & "','" & Replace(strGroup, "'", "''") & "'"
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Backs strMonth, which is read by the group-wise and account-wise ledger calls and by both
    ''' sources-and-application methods.
    ''' </summary>
    Public Property selMonth() As String
        Get
            Return strMonth
        End Get
        Set(ByVal Value As String)
            strMonth = Value
        End Set
    End Property

    ''' <summary>
    ''' Filter and Level are read only by fnGetSourcesAppWCForInnerLvl, as its fourth and fifth
    ''' arguments.
    ''' </summary>
    Public Property Filter() As String
        Get
            Return strFilter
        End Get
        Set(ByVal Value As String)
            strFilter = Value
        End Set
    End Property

    Public Property Level() As Integer
        Get
            Return intLevel
        End Get
        Set(ByVal Value As Integer)
            intLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Fund flow for the logged-in company and period. It is also called without Exec, with both
    ''' arguments as bare integers, and the full DataSet is returned.
    ''' </summary>
    Public Function fnGetFundFlow() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = "Usp_GetReportSourceForFundFlow  " & intLoggedCompanyID & "," & intLoggedPeriodID & ""

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetSourcesAppWC() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' The argument order is company, period, month text, then dtStartDate and dtEndDate in
            ' dd-MMM-yyyy form. The space before the comma after the month literal does not matter
            ' in T-SQL.
            Dim strQuery As String = "Usp_GetReportSourceForSrcAppWC   " & intLoggedCompanyID & "," & intLoggedPeriodID & ",'" & Replace(strMonth, "'", "''") & "' ,'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetSourcesAppWCForInnerLvl() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' Example: strFilter "X" and intLevel 2 give ...,'<month>','X',2,'<start>','<end>'.
            ' This inner-level form differs from fnGetSourcesAppWC only by those two inserted
            ' arguments.
            Dim strQuery As String = "Usp_GetReportSourceForSrcAppWCGrpLvl   " & intLoggedCompanyID & "," & intLoggedPeriodID & ",'" & Replace(strMonth, "'", "''") & "','" & Replace(strFilter, "'", "''") & "'," & intLevel & ",'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "'"
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    Public Property ComName() As String
        Get
            Return strComName
        End Get
        Set(ByVal Value As String)
            strComName = Value
        End Set
    End Property

    Public Property ComShortName() As String
        Get
            Return strComShortName
        End Get
        Set(ByVal Value As String)
            strComShortName = Value
        End Set
    End Property

    Public Property AccOrTran() As String
        Get
            Return strAccess
        End Get
        Set(ByVal Value As String)
            strAccess = Value
        End Set
    End Property

    ''' <summary>
    ''' Backs strScript, the only argument of fnGetReportSourceForStats.
    ''' </summary>
    Public Property Script() As String
        Get
            Return strScript
        End Get
        Set(ByVal Value As String)
            strScript = Value
        End Set
    End Property

    ''' <summary>
    ''' Statistics for all data, with no arguments. The whole DataSet is returned, or Nothing on
    ''' failure.
    ''' </summary>
    Public Function fnGetAllDS() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            Dim strQuery As String = " usp_GetAllDSStats "

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetReportSourceForStats() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            ' strScript is sent as one quoted literal with its quotes doubled. The procedure's
            ' result sets come back unchanged as a DataSet.
            Dim strQuery As String = "Execute USP_GETReportSourceForStatistics '" & Replace(strScript, "'", "''") & "'"

            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fngetAllMasterTableList() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If

            ' The command text is kept in strQry, a separate class field from the strSql used by
            ' the email and template methods.
            strQry = "Execute Usp_getMasterTableList  " ' Using StoredProcedure 
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strQry)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function

    Public Property TemplateDt() As DataTable
        Get
            Return dttemplate
        End Get

        Set(ByVal Value As DataTable)
            dttemplate = Value
        End Set
    End Property

    Public Property ColWidth() As Integer
        Get
            Return (intcolwidth)
        End Get
        Set(ByVal Value As Integer)
            intcolwidth = Value
        End Set
    End Property

    Public Property Wrap() As Boolean
        Get
            Return (blnwrap)
        End Get
        Set(ByVal Value As Boolean)
            blnwrap = Value
        End Set
    End Property

    Public Property Colname() As String
        Get
            Return (strcolname)
        End Get
        Set(ByVal Value As String)
            strcolname = Value
        End Set
    End Property

    Public Property DisIndex() As Integer
        Get
            Return (intdisindex)
        End Get
        Set(ByVal Value As Integer)
            intdisindex = Value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return (blnvisible)
        End Get
        Set(ByVal Value As Boolean)
            blnvisible = Value
        End Set
    End Property

    Public Property Caption() As String
        Get
            Return (strcaption)
        End Get
        Set(ByVal Value As String)
            strcaption = Value
        End Set
    End Property

    Public Property TemplateId() As Integer
        Get
            Return (intTempId)
        End Get
        Set(ByVal Value As Integer)
            intTempId = Value
        End Set
    End Property
    Public Property Defaultbln() As Boolean
        Get
            Return (blnDefault)
        End Get
        Set(ByVal Value As Boolean)
            blnDefault = Value
        End Set
    End Property
    ''' <summary>
    ''' RepName and Template are read by fnFillTemplate as its two quoted arguments, report name
    ''' first.
    ''' </summary>
    Public Property RepName() As String
        Get
            Return (strRepname)
        End Get
        Set(ByVal Value As String)
            strRepname = Value
        End Set
    End Property
    Public Property Template() As String
        Get
            Return (strTemplate)
        End Get
        Set(ByVal Value As String)
            strTemplate = Value
        End Set
    End Property
    Public Property Orientation() As Boolean
        Get
            Return (blnOrientation)
        End Get
        Set(ByVal Value As Boolean)
            blnOrientation = Value
        End Set
    End Property
    Public Property Systemdefine() As Boolean
        Get
            Return (blnSysde)
        End Get
        Set(ByVal Value As Boolean)
            blnSysde = Value
        End Set
    End Property
    Public Property Papersize() As String
        Get
            Return (strpapaersize)
        End Get
        Set(ByVal Value As String)
            strpapaersize = Value
        End Set
    End Property

    Public Property RepTitle() As String
        Get
            Return (strRepTitle)
        End Get
        Set(ByVal Value As String)
            strRepTitle = Value
        End Set
    End Property

    Public Property UTempName() As String
        Get
            Return (strUTempName)
        End Get
        Set(ByVal Value As String)
            strUTempName = Value
        End Set
    End Property
    ''' <summary>
    ''' Loads template details for strRepname and strTemplate and returns every result set, or
    ''' Nothing if the query throws.
    ''' </summary>
    Public Function fnFillTemplate() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                Me.fnAttachConnection(clsDataLayer.DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetTemplateDtl '" & Replace(strRepname, "'", "''") & "', '" & Replace(strTemplate, "'", "''") & "' "
            Return (SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try

    End Function


End Class
