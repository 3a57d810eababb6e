' Data-access members for daybook transactions and for the cash book, bank book net amount, JV and
' DR/CR note reports; each one runs stored procedures on the user database and returns a
' DataTable, a DataSet or a success flag. Most inputs are not parameters but values such as
' intLoggedCompanyID, intDocID, strACName, strTransNo, the date pairs and strCriteria, so a caller
' must set them before the call. Every method except fnInsertDayBookHdrDeletedData opens the
' shared conn through fnAttachConnection when it is closed and closes it in Finally, so conn is
' always closed on return even if it was open before. Errors are caught rather than raised: the
' readers return Nothing and the delete path returns False.
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports System.Math
Imports libMessages.clsMsg

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Lists the daybook transactions for the logged company, period and document type, filtered by
    ''' account name, a date range and a free criteria string, and returns the first result table or
    ''' Nothing on any error.
    ''' </summary>
    Public Function fnGetAllTransactions() As DataTable
        Dim dtTemp As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Doubling single quotes keeps a value such as A'B inside its SQL literal as A''B, and
            ' formatting dates as dd-MMM-yyyy with the invariant culture gives English month
            ' abbreviations whatever the machine's regional settings are.
            Dim sSql As String = "USP_GetAllTransactions " & intLoggedCompanyID & "," & intLoggedPeriodID & "," & intDocID & ",'" & Replace(strACName, "'", "''") & "','" & dtpSdate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtpEDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & Replace(strCriteria, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sSql)
            ' Only the first result set is used; if the procedure returns no result set, Tables(0)
            ' throws and the Catch turns the result into Nothing.
            dtTemp = ds.Tables(0)
        Catch ex As Exception
            dtTemp = Nothing
        Finally
            ' The close runs on success and on failure, so a caller cannot expect conn to stay
            ' open after this call.
            conn.Close()
        End Try
        Return dtTemp
    End Function

    ''' <summary>
    ''' Keeps the daybook header of a transaction, with who deleted it, before fnDeleteTrans
    ''' deletes it. Runs on the caller's open connection; False stops the delete.
    ''' </summary>
    Public Function fnInsertDayBookHdrDeletedData(ByVal cn As SqlConnection, ByVal strTransNo As String, ByVal intDocID As Integer, ByVal intUserId As Integer, ByVal intCompanyId As Integer) As Boolean
        Try
            SqlHelper.ExecuteNonQuery(cn, CommandType.Text, "Execute Usp_InsertDayBookHdrDeletedData @TransNo, @DocID, @UserID, @CompanyID",
                New SqlParameter("@TransNo", strTransNo), New SqlParameter("@DocID", intDocID),
                New SqlParameter("@UserID", intUserId), New SqlParameter("@CompanyID", intCompanyId))
            Return True
        Catch ex As Exception
            ' The message stays in StrMsg, and fnDeleteTrans returns False without overwriting it,
            ' so the caller can show why the delete stopped.
            StrMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a transaction in a fixed order: copy the header to the deleted-data table, delete
    ''' strTransNo, then its linked JV if strTransNoJv is set, then the extra GR delete for document
    ''' type 7, then USP_DELOS for both numbers. Every step shares the one connection, and a False
    ''' from the first two steps stops the rest.
    ''' </summary>
    Public Function fnDeleteTrans() As Boolean
        Dim blnFlag As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' CInt throws if strUserID is not numeric; the Catch then returns False before
            ' anything is deleted.
            blnFlag = fnInsertDayBookHdrDeletedData(conn, strTransNo, intDocID, CInt(strUserID), intLoggedCompanyID)
            If blnFlag = False Then
                Return blnFlag
            Else
                Dim ds As DataSet
                ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_DeleteTrans '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID)
                ' The delete procedure reports failure through an ErrMsg column in its first row,
                ' and an empty string means success; if no row comes back, the indexing throws and
                ' the Catch returns False.
                StrMsg = ds.Tables(0).Rows(0)("ErrMsg").ToString
                If StrMsg <> "" Then
                    blnFlag = False
                    Return blnFlag
                End If
                ' The linked JV number goes through the same delete procedure, but its result set
                ' is not examined, so StrMsg still holds the message from the first delete.
                If strTransNoJv <> "" Then
                    ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_DeleteTrans '" & Replace(strTransNoJv, "'", "''") & "'," & intLoggedCompanyID)
                End If
                ' For intDocID 7 only, Usp_DeleteGrTrans also runs for the same transaction
                ' number.
                If intDocID = 7 Then
                    ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_DeleteGrTrans '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID)
                End If

                ' USP_DELOS runs only when StrMsg is empty, so it is skipped when the
                ' first delete reports an error.
                Dim sSql As String = "EXECUTE USP_DELOS '" & Replace(strTransNo, "'", "''") & "', " & intLoggedCompanyID
                SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sSql)
                If strTransNoJv <> "" Then
                    sSql = "EXECUTE USP_DELOS '" & Replace(strTransNoJv, "'", "''") & "', " & intLoggedCompanyID
                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, sSql)
                End If

                If StrMsg = "" Then
                    blnFlag = True
                    Return blnFlag
                Else
                    blnFlag = False
                    Return blnFlag
                End If
            End If
        Catch ex As Exception
            ' StrMsg is not set here, so it keeps whatever value it held before the exception.
            blnFlag = False
            Return blnFlag
        Finally
            ' Finally runs after each Return in the Try, including the early ones, so conn is
            ' closed on every exit path.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the whole DataSet from Usp_GetMainAcHead for the logged company, for use as filter
    ''' choices, or Nothing if the call fails.
    ''' </summary>
    Function fnGetAcHdForFilter() As DataSet
        Dim dtTemp As DataTable = New DataTable
        Dim ds As DataSet = New DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, "Usp_GetMainAcHead " & intLoggedCompanyID & "")
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns every table that Usp_GetDataForAutoComplete yields for the logged company, so
    ''' callers pick tables by position; Nothing on failure.
    ''' </summary>
    Public Function fnGetAutoCompleteDataSource() As DataSet
        Dim ds As DataSet = New DataSet

        Dim sSql As String = ""

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            sSql = "Usp_GetDataForAutoComplete " & intLoggedCompanyID & ""
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, sSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Function fnGenerateChequeNo() As DataSet
        Dim ds As DataSet = New DataSet
        Dim dtData As DataTable = New DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' strSql is not declared in this method, so the assignment writes to a variable shared
            ' outside it, unlike the local strSql in the report methods below.
            strSql = "Execute Usp_getChqNo '" & Replace(strACName, "'", "''") & "', " & intLoggedCompanyID & ",'" & Replace(strChequeNo, "'", "''") & "'"
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    '-----------------------------------CashBook Report----------------------
    Public Function fnGetReportSourceForCashBook() As DataSet
        Dim ds As DataSet
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' A strReportType of "T" selects the summary procedure, and any other value selects
            ' the detailed one, which takes one more argument.
            If strReportType = "T" Then
                strSql = "Execute USP_GetReportSourceForCashBookSumm "
                strSql = strSql + " " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "',"
                strSql = strSql + "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                strSql = strSql + "'" & Replace(strCriteria, "'", "''") & "'"
            Else
                strSql = "Execute USP_GetReportSourceForCashBook "
                strSql = strSql + " " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "',"
                strSql = strSql + "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
                strSql = strSql + "'" & Replace(strCriteria, "'", "''") & "'"
                ' The grid flag goes in as a number: True appends ",1" and False appends ",0",
                ' because IIf returns an Object that the concatenation turns into its digit.
                strSql = strSql + "," & IIf(blnIsGridRep, 1, 0)
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function
    ''' <summary>
    ''' Gives the same company, account, date range and criteria arguments as the cash book report
    ''' to the bank book net amount procedure, with no grid flag.
    ''' </summary>
    Public Function fnGetReportSourceForCashBookNetAmt() As DataSet
        Dim ds As DataSet
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetReportSourceforBankBookNetAmt "
            strSql = strSql + " " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "',"
            strSql = strSql + "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSql = strSql + "'" & Replace(strCriteria, "'", "''") & "'"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Function fnGetReportSourceForJVDRCRNote() As DataSet
        Dim ds As DataSet
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Unlike the data source methods below, this report call passes no account name; the
            ' document type is the last argument and selects which note type is reported.
            strSql = "USP_GetReportSourceForJvCRDR " & intLoggedCompanyID & ","
            strSql = strSql + "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSql = strSql + "'" & Replace(strCriteria, "'", "''") & "'," & intDocID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Function fnGetDataSourceForJVDRCRNote() As DataSet
        Dim ds As DataSet
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Takes the same arguments as the report call above plus the account name after the
            ' company ID, so both the argument order and the procedure name must match when
            ' changing either.
            strSql = "Usp_getDataSourceForDRCRJV " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "',"
            strSql = strSql + "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSql = strSql + "'" & Replace(strCriteria, "'", "''") & "'," & intDocID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function
    'DataSource for DR/CR Note GST Rep
    Function fnGetDataSourceForDRCRNoteGST() As DataSet
        Dim ds As DataSet
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Same argument layout as fnGetDataSourceForJVDRCRNote, but runs the GST procedure for
            ' DR/CR notes.
            strSql = "Usp_getDataSourceForDRCRGST " & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "',"
            strSql = strSql + "'" & dtStartDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','" & dtEndDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture) & "',"
            strSql = strSql + "'" & Replace(strCriteria, "'", "''") & "'," & intDocID
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            ds = Nothing
        Finally
            conn.Close()
        End Try
        Return ds
    End Function

    Public Function fnGetTotAmtFrmOSForServTax() As DataTable
        Dim dtData As DataTable = Nothing
        Dim strSql As String = ""
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Passes the transaction number, the company and the account name, and returns only
            ' the first result table, or Nothing when the procedure fails or returns no table.
            strSql = "Usp_GetTotAmtFrmOSForServTax '" & Replace(strTransNo, "'", "''") & "'," & intLoggedCompanyID & ",'" & Replace(strACName, "'", "''") & "'"
            dtData = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            dtData = Nothing
        Finally
            conn.Close()
        End Try
        Return dtData
    End Function

End Class
