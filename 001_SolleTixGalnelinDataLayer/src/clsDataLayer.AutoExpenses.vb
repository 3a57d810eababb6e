' Partial clsDataLayer members that fetch lookup and report data and save auto-expense day-book
' entries and exchange script records. Every method uses the same pattern. If the shared conn is
' closed, it attaches a user-database connection through fnAttachConnection and opens it. It then
' builds an Execute statement from class fields the caller must set first (user, company, document
' type, date range, entry table), runs it through SqlHelper, and closes conn in Finally. Read
' methods return Nothing on any exception. Save methods run all statements in one SqlTransaction,
' log failures through modDlErrorLog and return False.
#Region "References"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports SolleTix.Messages.Info
Imports SolleTix.Messages.Warnings
Imports SolleTix.Messages.Errors
Imports libDAAB
#End Region

Partial Public Class clsDataLayer

#Region " Properties "
#End Region
#Region "fn --->Get  Cash Details using sp"
    ''' <summary>
    ''' Passes strType, stradmin and strUserID as quoted string arguments, doubling any apostrophe
    ''' so a value like ab'c is sent as 'ab''c'. Returns the whole DataSet the procedure produces,
    ''' or Nothing if anything throws.
    ''' </summary>
    Public Function fnGetDataSrcForCashWithdrawalDeposit() As DataSet
        Dim dsDailyDeposit As DataSet
        Dim strSQL As String = ""
        Try
            ' The state check keeps an already open shared connection from being reopened. Finally
            ' still closes it, so the connection is always closed when the method returns.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Execute " & _
                     "[USP_GetDataSrcForCashWithdrawalDeposit] " & _
                        " '" & Replace(strType, "'", "''") & "','" & Replace(stradmin, "'", "''") & "', '" & Replace(strUserID, "'", "''") & "'"
            dsDailyDeposit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return dsDailyDeposit
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs after either Return, so the connection is closed even on the success
            ' path.
            conn.Close()
        End Try
    End Function
#End Region

#Region "fn --->Get Overdrawn  Amount  Details using SP"
    ''' <summary>
    ''' Sends stradmin and strUserID only, with the same apostrophe doubling as the cash
    ''' withdrawal/deposit query.
    ''' </summary>
    Public Function fnGetDataSrcForOverBelowReport() As DataSet
        Dim dsDailyDeposit As DataSet
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Execute " & _
                     "[USP_GetDataSrcForOverBelowReport] " & _
                        " '" & Replace(stradmin, "'", "''") & "', '" & Replace(strUserID, "'", "''") & "' "
            dsDailyDeposit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return dsDailyDeposit
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

#End Region
    ''' <summary>
    ''' Takes no arguments and returns only the first result table. If the procedure returns no
    ''' table, Tables(0) throws and the caller gets Nothing.
    ''' </summary>
    Public Function fnGetAllDocType() As DataTable
        Dim dsDailyDeposit As DataSet
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Execute " & _
                     "[USP_GetAllDocType] " & _
                        " "
            dsDailyDeposit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return dsDailyDeposit.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

#Region "fn --->Get Report Source  Details using SP"
    ''' <summary>
    ''' Both dates are formatted dd-MMM-yyyy under InvariantCulture, so the month is an English
    ''' abbreviation whatever the thread culture is. Day 5 of March becomes 05-Mar followed by the
    ''' four-digit year. strCriteria follows as a quoted string.
    ''' </summary>
    Public Function fnGetReportSourceForOverBelow() As DataSet
        Dim dsOverBelow As DataSet
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Execute " & _
                     "[USP_GetReportSourceForOverBelow] " & _
                        " '" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(strCriteria, "'", "''") & "'"
            dsOverBelow = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return dsOverBelow
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Row index into dtEntryDetails that fnSaveAutoExp saves as its detail line.
    ''' </summary>
    Public Property StartIndex() As Integer
        Get
            Return intStartIndex
        End Get
        Set(ByVal Value As Integer)
            intStartIndex = Value
        End Set
    End Property
#End Region

#Region "fn--->Get Expense Head "
    ''' <summary>
    ''' intLoggedCompanyID is appended unquoted as a numeric argument. Only the first result table
    ''' is returned.
    ''' </summary>
    Public Function fnGetExpenseHead() As DataTable
        Dim dtExpensehead As New DataTable
        Dim dsExpensehead As New DataSet
        Dim strSQL As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSQL = "Execute USP_GetExpenseHead " & intLoggedCompanyID
            dsExpensehead = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            dtExpensehead = dsExpensehead.Tables(0)
            Return dtExpensehead
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "fn--->Get Pay from (C/Ac/PDC Req)Head "
    ''' <summary>
    ''' Passes intDocID and then intLoggedCompanyID, both unquoted, and returns the first result
    ''' table.
    ''' </summary>
    Public Function fnGetCPCashHead() As DataTable
        Dim dtExpensehead As New DataTable
        Dim dsExpensehead As New DataSet
        Dim strSQL As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSQL = "Execute Usp_GetPayFromAc " & intDocID & ", " & intLoggedCompanyID
            dsExpensehead = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            dtExpensehead = dsExpensehead.Tables(0)
            Return dtExpensehead
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "fn--->Get HoliDates From Holiday Master"
    ''' <summary>
    ''' Unlike the over/below report, the dates go out in compact yyyyMMdd form inside quotes.
    ''' </summary>
    Public Function fnGetHoliDates() As DataTable
        Dim dsDailyDeposit As New DataSet
        Dim dtExecPrtData As New DataTable
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Execute " & _
                     "USP_GetReportSourceHolidayDates " _
                         & "'" & dtStartDate.ToString("yyyyMMdd") & "', '" & dtEndDate.ToString("yyyyMMdd") & "'"
            dsDailyDeposit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return dsDailyDeposit.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region


#Region "fn--->Save Auto Expense "
    ''' <summary>
    ''' Saves one auto-expense entry as a header plus one detail line inside a single transaction.
    ''' If intDocID is 3, a cheque-usage procedure runs first. The header procedure then returns
    ''' ErrMsg, Result and Number. Existing details for that number are deleted and the row at
    ''' intStartIndex is inserted. The transaction commits only when ErrMsg is empty. On success
    ''' intTrhID and strTransNo hold the header's returned values.
    ''' </summary>
    Public Function fnSaveAutoExp() As Boolean
        Dim cmdTemp As New SqlCommand
        Dim dsDataSet As DataSet
        Dim Trans As SqlTransaction
        Dim strSQL As String
        Dim i As Integer
        Dim strTransID As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every later statement is passed Trans, so the cheque check, header, delete and
            ' detail insert commit or roll back together.
            Trans = conn.BeginTransaction("Daybook Transaction")
            strTransID = strTransNo
            'Cheque No Check
            If intDocID = 3 Then
                strSQL = "Execute Proc_UspIsChequeUsed  " & intLoggedCompanyID & ", '" & Replace(strPrevAcName, "'", "''") & "','" & Replace(strChequeNo, "'", "''") & "','" & Replace(strTransNo, "'", "''") & "'"
                ' Executed as a non-query with no result read. If the procedure raises an SQL
                ' error, SqlHelper throws and the Catch block rolls everything back.
                SqlHelper.ExecuteNonQuery(Trans, CommandType.Text, strSQL)
            End If

            'First Save Record in Header
            strSQL = "Execute Usp_CallSaveDayBookHdr " & _
            "" & _
            " '" & Replace(strTransNo, "'", "''") & "', " & intDocID & ", '" & Format(dtTransDate, "yyyyMMdd") & "', " & fnSqlNumber(dblAmount) & ", " & _
            "'" & Replace(strbankname, "'", "''") & "', '" & Replace(strPlace, "'", "''") & "', " & _
            "'" & Replace(strChequeNo, "'", "''") & "', "
            ' dtChqDate is a string. Empty sends an unquoted SQL NULL. Otherwise CDate parses it
            ' under the current culture and re-formats it as invariant dd-MMM-yyyy.
            If dtChqDate = "" Then
                strSQL = strSQL & "NULL,"
            Else
                strSQL = strSQL & "'" & CDate(dtChqDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            If dtChqClDate = "" Then
                strSQL = strSQL & "NULL,"
            Else
                strSQL = strSQL & "'" & CDate(dtChqClDate).ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            End If
            ' The header narration is read from row 0 of dtEntryDetails, not from the
            ' intStartIndex row. Booleans become 1 or 0, and a literal 0 sits between the lock
            ' status and the user ID.
            strSQL = strSQL & "'" & Replace(dtEntryDetails.Rows(0)("Narration"), "'", "''") & "', '" & Replace(strPaidTo, "'", "''") & "', " _
            & "" & IIf(blnMemo = True, 1, 0) & ", '" & Replace(strAuditRemark, "'", "''") & "', '" & Replace(strPrevAcName, "'", "''") & "'," & intLoggedCompanyID & ", " & intGrpCompanyId & ", " & IIf(blnLock_Status = True, 1, 0) & ",0, '" & Replace(strUserID, "'", "''") & "','" & Replace(strGrTransNo, "'", "''") & "'," & IIf(blnACPayeeOnly = False, 0, 1) & ",'" & Replace(strSupportDoc, "'", "''") & "' " _
            & "" & ""
            ' strServiceParty is appended as the final positional argument of the header call.
            strSQL = strSQL & ",'" & Replace(strServiceParty, "'", "''") & "'"
            dsDataSet = SqlHelper.ExecuteDataset(Trans, CommandType.Text, strSQL)

            ' The header result is expected in the first row of the first table. strTransNo is
            ' replaced by the returned Number, so the delete and detail insert below use the
            ' number the header procedure reports.
            StrMsg = dsDataSet.Tables(0).Rows(0)("ErrMsg").ToString
            intTrhID = dsDataSet.Tables(0).Rows(0)("Result")
            strTransNo = dsDataSet.Tables(0).Rows(0)("Number")

            'First Delete Record of Details
            strSQL = "Execute USP_DeletePaymentEntryDtl  '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ""
            ' Removing existing detail rows for this number and company first means a repeated
            ' save replaces the detail lines instead of adding to them.
            SqlHelper.ExecuteNonQuery(Trans, CommandType.Text, strSQL)

            'Then Save Record of Details
            With dtEntryDetails
                ' The loop runs exactly once. With StartIndex 2, only row 2 is saved. An index
                ' past the last row throws, and the whole transaction is rolled back.
                For i = intStartIndex To intStartIndex
                    With .Rows(i)
                        ' Row-dependent values go through named parameters. The remaining
                        ' procedure arguments are positional literal zeros, empty strings and a
                        ' Null.
                        strSQL = "Execute Usp_SavePaymentDtl  @TransNo, @DrCr, "
                        strSQL = strSQL & "@Amount, @ExpenseHead, @PrevAcName, @Narration, @CostCenter, @CompanyID, @GrpCompanyID"
                        strSQL = strSQL & ", 0,0,0,0,'','', "
                        strSQL = strSQL & "Null"
                        strSQL = strSQL & ",'',0,0,0,0,0,'' "
                        Dim objCostCenter As Object
                        ' If strMainCC is Nothing, the cost center is sent as database NULL
                        ' whatever the row holds. Otherwise a null row value becomes an empty
                        ' string, and any other value is sent as text.
                        If strMainCC Is Nothing Then
                            objCostCenter = DBNull.Value
                        ElseIf IsDBNull(.Item("CostCenter")) Then
                            objCostCenter = ""
                        Else
                            objCostCenter = CStr(.Item("CostCenter"))
                        End If
                        ' Company IDs are typed explicitly as Int. The other parameters take their
                        ' SQL type from the object value given.
                        Dim prmCompanyID As New SqlParameter("@CompanyID", SqlDbType.Int)
                        prmCompanyID.Value = intLoggedCompanyID
                        Dim prmGrpCompanyID As New SqlParameter("@GrpCompanyID", SqlDbType.Int)
                        prmGrpCompanyID.Value = intGrpCompanyId
                        Dim prmDetail() As SqlParameter = { _
                            New SqlParameter("@TransNo", CObj(strTransNo)), _
                            New SqlParameter("@DrCr", CObj(strDRCR)), _
                            New SqlParameter("@Amount", .Item("Amount")), _
                            New SqlParameter("@ExpenseHead", CObj(CStr(.Item("Expense Head")))), _
                            New SqlParameter("@PrevAcName", CObj(strPrevAcName)), _
                            New SqlParameter("@Narration", CObj(CStr(.Item("Narration")))), _
                            New SqlParameter("@CostCenter", objCostCenter), _
                            prmCompanyID, _
                            prmGrpCompanyID}
                        SqlHelper.ExecuteNonQuery(Trans, CommandType.Text, strSQL, prmDetail)
                    End With
                Next i
            End With
            ' A non-empty ErrMsg from the header call means the entry is rolled back even though
            ' no exception occurred. strTransNo is cleared, so after such a failure it holds no
            ' number.
            If StrMsg <> "" Then
                fnSaveAutoExp = False
                Trans.Rollback()
                strTransNo = ""
            Else
                'EXCEPTION DOESNOT HAPPENS U CAN COMMIT THE TRAN.
                fnSaveAutoExp = True
                Trans.Commit()
            End If
        Catch ex As Exception
            ' strSQL holds the statement that was running when the exception was raised, so the
            ' log records the failing call.
            modDlErrorLog.FnLogDlError(ex, strSQL, "clsDataLayer.fnSaveAutoExp") 'TRACEERR
            ' Trans is Nothing if the failure happened before BeginTransaction, for example while
            ' opening the connection.
            If Trans IsNot Nothing Then Trans.Rollback()
            fnSaveAutoExp = False
        Finally
            conn.Close()
        End Try
        ' Disposal happens after Finally has closed the connection, on both the success and the
        ' failure path.
        If Trans IsNot Nothing Then Trans.Dispose()
        Return fnSaveAutoExp
    End Function
#End Region

#Region "fn--->Get Cost Center "
    Public Function fnGetCostCenter() As DataTable
        Dim dsDailyDeposit As DataSet
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Company ID is appended unquoted. The first table is returned, or Nothing on error.
            strSQL = "Exec Usp_GetCostcenter " & intLoggedCompanyID
            dsDailyDeposit = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return dsDailyDeposit.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

#End Region


#Region "fn--->Get Data source for Auto Expense"
    ''' <summary>
    ''' Sends intDocID and intLoggedCompanyID unquoted, then the date range as quoted yyyyMMdd
    ''' strings. Returns the whole DataSet.
    ''' </summary>
    Public Function fnGetDataSourceForAutoExpense() As DataSet
        Dim dtAuto As DataSet
        Dim strSQL As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSQL = "Exec USP_GetDataSourceForAutoExpense " & intDocID & "," & intLoggedCompanyID & ", " & "'" & dtStartDate.ToString("yyyyMMdd") & "', '" & dtEndDate.ToString("yyyyMMdd") & "'"
            dtAuto = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL)
            Return dtAuto
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
#End Region

#Region "Properties"
    ''' <summary>
    ''' Source table for both script save methods. Each row needs Name and Code. fnSaveScriptBSE
    ''' also reads Select and Group.
    ''' </summary>
    Public Property ImportScriptBSE() As DataTable
        Get
            Return dtScriptBSE
        End Get
        Set(ByVal Value As DataTable)
            dtScriptBSE = Value
        End Set
    End Property
#End Region
#Region "fn--->Save Script In Script Master"
    ''' <summary>
    ''' Clears the script table through Usp_DeleteBSEScript, then inserts one Name/Code pair per row
    ''' of dtScriptBSE. Everything runs in one transaction, so a failure on any row rolls back the
    ''' delete as well. An empty table commits the delete alone.
    ''' </summary>
    Public Function fnSaveScriptinSbyMaster() As Boolean
        Dim Trans As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Trans = conn.BeginTransaction("Script")
            ' strSql is not declared here, so it is the class member. It keeps the last statement
            ' attempted for the error log.
            strSql = "Execute Usp_DeleteBSEScript"
            SqlHelper.ExecuteNonQuery(Trans, CommandType.Text, strSql)
            Dim i As Integer
            For i = 0 To dtScriptBSE.Rows.Count - 1
                strSql = "Execute Usp_InsertScriptandCodeinSbyMaster '" & Replace(dtScriptBSE.Rows(i)("Name"), "'", "''") & "','" & Replace(dtScriptBSE.Rows(i)("Code"), "'", "''") & "'"
                SqlHelper.ExecuteNonQuery(Trans, CommandType.Text, strSql)
            Next
            Trans.Commit()
            fnSaveScriptinSbyMaster = True
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSaveScriptinSbyMaster") 'TRACEERR
            fnSaveScriptinSbyMaster = False
            If Trans IsNot Nothing Then Trans.Rollback()
        Finally
            conn.Close()
        End Try
        Return fnSaveScriptinSbyMaster
    End Function
#End Region

    ''' <summary>
    ''' Inserts each selected row of dtScriptBSE as an equity script, using fixed defaults for type,
    ''' sector, face value and lot. The caller must set the other fields first: decUnit, dateRedem,
    ''' dateClo, blnConvertible, address lines, ISIN and NSE codes, and lock flag. All inserts share
    ''' one transaction.
    ''' </summary>
    Public Function fnSaveScriptBSE() As Boolean
        Dim Trans As SqlTransaction
        Dim strExpiryDate, strRedemDate As String
        Dim bln_UnitType As Boolean = True
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            Trans = conn.BeginTransaction("Script")

            ' These assignments overwrite class fields, so after the call the fields keep these
            ' default values.
            strSecurityType = "SHR"
            strScriptType = "EQ.SHARES"
            strSector = "Others"
            decFaceValue = 0
            intMarLot = 1

            ' A date equal to nulldate becomes an unquoted NULL. Any other date is written as
            ' yyyyMMdd and inserted into the statement without quotes.
            If dateRedem = nulldate Then
                strRedemDate = "NULL"
            Else
                strRedemDate = Format(dateRedem, "yyyyMMdd")
            End If
            If dateClo = nulldate Then
                strExpiryDate = "NULL"
            Else
                strExpiryDate = Format(dateClo, "yyyyMMdd")
            End If
            Dim i As Integer
            For i = 0 To dtScriptBSE.Rows.Count - 1
                ' Only rows whose Select column is True are inserted. Others are skipped, and a
                ' table with none selected commits nothing.
                If dtScriptBSE.Rows(i)("Select") = True Then
                    ' Face value and market lot are passed inside quotes, unlike decUnit.
                    ' bln_UnitType is set True above and never changed, so the last argument is 1.
                    strSql = "Execute Usp_InsertScriptandBSECODE_Master '" & Replace(dtScriptBSE.Rows(i)("Name"), "'", "''") & "'," & fnSqlNumber(decUnit) & ",'" & Replace(strSecurityType, "'", "''") & "','" & Replace(dtScriptBSE.Rows(i)("Group"), "'", "''") & "','" & Replace(strSector, "'", "''") & "','" & Replace(strScriptType, "'", "''") & "','" & fnSqlNumber(decFaceValue) & "','" & intMarLot & "'," & IIf(blnConvertible = True, 1, 0) & "" & "," & strRedemDate & "," & strExpiryDate & "" & ",'" & Replace(stradd1, "'", "''") & "','" & Replace(stradd2, "'", "''") & "','" & Replace(stradd3, "'", "''") & "','" & Replace(stradd4, "'", "''") & "','" & Replace(dtScriptBSE.Rows(i)("Code"), "'", "''") & "'," & IIf(blnExempted = True, 1, 0) & ",'" & Replace(strISINNo, "'", "''") & "','" & Replace(strNSEcode, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'," & IIf(bln_UnitType = True, 1, 0) & ""
                    SqlHelper.ExecuteNonQuery(Trans, CommandType.Text, strSql)
                End If
            Next
            Trans.Commit()
            fnSaveScriptBSE = True
        Catch ex As Exception
            modDlErrorLog.FnLogDlError(ex, strSql, "clsDataLayer.fnSaveScriptBSE") 'TRACEERR
            fnSaveScriptBSE = False
            If Trans IsNot Nothing Then Trans.Rollback()
        Finally
            conn.Close()
        End Try
        Return fnSaveScriptBSE
    End Function

#Region "Property"
    ''' <summary>
    ''' Exposes dtTemp for reading and replacement.
    ''' </summary>
    Public Property Temp() As DataTable
        Get
            Return dtTemp
        End Get
        Set(ByVal Value As DataTable)
            dtTemp = Value
        End Set
    End Property
#End Region

#Region "property"
    ''' <summary>
    ''' Exposes intdtDate as an Int32 value.
    ''' </summary>
    Public Property intDate() As Int32
        Get
            Return intdtDate
        End Get
        Set(ByVal Value As Int32)
            intdtDate = Value
        End Set
    End Property
#End Region

End Class
