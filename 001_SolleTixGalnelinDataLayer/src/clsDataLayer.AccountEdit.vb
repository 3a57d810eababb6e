' Saves, deletes and looks up account-master records by running stored procedures on the shared
' conn, using class-level fields (strName, intId, intCompanyId, flags and amounts) that the caller
' must set first. Each method opens conn if it is closed, builds an Execute statement into strSql
' by concatenation with single quotes doubled, runs it through SqlHelper and closes conn in
' Finally. The edit and delete methods run every statement in one SqlTransaction and commit only
' at the end. On error they log strSql, roll back and return False. The lookup methods run without
' a transaction and return Nothing, or 1 for the capital check, on error.
Option Strict Off
Option Explicit On

Imports libDAAB
Imports System.Data
Imports System.Data.SqlClient
Imports libMessages.clsMessage.Constants
Imports SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType

Partial Public Class clsDataLayer

    ''' <summary>
    ''' Updates the account master and then runs the follow-up procedures that depend on it. The
    ''' master update, the "DIV" day-book inserts, the bank template mapping and the outstanding
    ''' rebuild all share one transaction, so either all of them take effect or none do.
    ''' </summary>
    Public Function fnEditAccount() As Boolean
        ' Stays Nothing if the failure happens before BeginTransaction, which is why the Catch
        ' tests it before calling Rollback.
        Dim transaction As SqlTransaction
        Try
            ' An already open conn is reused as it is; only a closed one is attached to the user
            ' database and opened.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If
            transaction = conn.BeginTransaction("Sector")
            Dim dsDiv As DataSet
            Dim dtTrNo, dtDayBook As DataTable
            Dim i As Integer
            ' The transaction numbers are read before the master update runs, so the list reflects
            ' the state as it was before this edit.
            If strInterestType = "DIV" Then
                strSql = " Execute Usp_GetTrNoforDiv '" & Replace(strName, "'", "''") & "', " & intCompanyId & ""
                dsDiv = SqlHelper.ExecuteDataset(transaction, CommandType.Text, strSql)
            End If

            ' The values are positional and must follow the procedure's parameter order. Booleans
            ' are sent as 1 or 0 through IIf, decimals go through fnSqlNumber, and text has each '
            ' doubled, so A'B is sent as 'A''B'.
            strSql = "Execute Usp_UpdateAccount_Master '" & intId & "','" & Replace(strName, "'", "''") & "','" & intCompanyId & "','" _
                              & IIf(blnSysDefine = True, 1, 0) & "','" _
                              & IIf(blnSummaryLedger = True, 1, 0) & "','" _
                              & IIf(blnHidden = True, 1, 0) & "','" _
                              & IIf(blnCapitalAc = True, 1, 0) & "','" _
                              & IIf(blnPosting = True, 1, 0) & "','" _
                              & fnSqlNumber(decInterestRate) & "',' " _
                              & intInterestdays & "','" _
                              & fnSqlNumber(decDepreciation) & "','" _
                              & Replace(strremark, "'", "''") & "','" _
                              & Replace(strGroup, "'", "''") & "','" _
                              & fnSqlNumber(decOpBal) & "'," _
                              & IIf(blnlock = True, 1, 0) & ",'" _
                              & Replace(strUserID, "'", "''") & "', '" _
                              & Replace(strInterestType, "'", "''") & "'," _
                              & fnSqlNumber(dblTDSPer) & ",'" _
                              & IIf(blnExempted = True, 1, 0) & "'"
            strSql = strSql & "," & fnSqlNumber(decacperc)


            strSql = strSql & "," & IIf(blnAC_IT_Override = True, 1, 0)
            ' An empty strAC_IT_Head sends SQL NULL instead of an empty string. For example, ""
            ' gives ",NULL" and "X1" gives ",'X1'".
            strSql = strSql & "," & IIf(strAC_IT_Head = "", "NULL", "'" & Replace(strAC_IT_Head, "'", "''") & "'")

            strSql = strSql & "," & IIf(blnAC_Is_Disallow = True, 1, 0)
            strSql = strSql & "," & IIf(blnAC_Is_Exempt = True, 1, 0)
            SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
            If strInterestType = "DIV" Then
                ' Uses the dataset filled at the top under the same "DIV" test. Each DBH_TransNo
                ' row is inserted with intCompanyId and intGrpCoId.
                For i = 0 To dsDiv.Tables(0).Rows.Count - 1
                    strSql = " Execute Usp_InsertDivAccInDayBook_DivFromAccMaster '" & Replace(dsDiv.Tables(0).Rows(i).Item("DBH_TransNo"), "'", "''") & "', " & intCompanyId & ", " & intGrpCoId & ""
                    SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
                Next
            End If

            ' Maps the bank template only when the account is a bank and a template name was
            ' given. An empty name skips the call even if blnIsBank is True.
            If blnIsBank = True And strBankTempName <> "" Then
                strSql = "Execute [USP_InsertOrUpdateACBankTemplateMapping] " & intBankTempId & ", '" & Replace(strBankTempName, "'", "''") & "', " & intCompanyId & "," & intId & ",'" & Replace(strName, "'", "''") & "'" '' InsertTempMapping
                SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
            End If

            If blnIsGroupChanged = True AndAlso blnAskAgingDtl = True Then
                ' Reuses dsDiv. Table 0 holds header rows, read through DBH_TransNo and
                ' DBH_MainAcName, and table 1 holds day-book rows, read through DB_TransNo and
                ' AC_Name.
                strSql = "Execute USP_GetDayBookAndHdrInfo '" & Replace(strName, "'", "''") & "'"
                dsDiv = SqlHelper.ExecuteDataset(transaction, CommandType.Text, strSql)
                If Not dsDiv Is Nothing Then
                    With dsDiv
                        dtTrNo = .Tables(0)
                        dtDayBook = .Tables(1)
                        ' Both tables must have rows; if either is empty, no outstanding rows are
                        ' inserted at all.
                        If dtTrNo.Rows.Count <> 0 And dtDayBook.Rows.Count <> 0 Then

                            ' Each pass clears the filter, applies its DocID set, loops and clears
                            ' again, so the next pass starts from an unfiltered view. The passes
                            ' run in this order: headers for DocIDs 1 to 7, day-book rows for 1 to
                            ' 7, headers for 10 and 11, headers for 12, 8 and 9, then day-book
                            ' rows for 12, 8 and 9.
                            dtTrNo.DefaultView.RowFilter = ""
                            dtTrNo.DefaultView.RowFilter = "DBH_DocID in (1, 2, 3, 4, 5, 6, 7)"
                            ' The upper bound is fixed once, while ToTable inside the With builds
                            ' a fresh copy of the filtered rows on every iteration. Row i is the
                            ' same row each time because nothing changes the table during the
                            ' loop.
                            For i = 0 To dtTrNo.DefaultView.ToTable.Rows.Count - 1
                                With dtTrNo.DefaultView.ToTable.Rows(i)
                                    strSql = " Execute usp_insertOS " & .Item("DBH_DocID") & ",'" & Replace(.Item("DBH_TransNo").ToString(), "'", "''") & "','" & Replace(.Item("DBH_MainAcName").ToString(), "'", "''") & "'," & intCompanyId
                                    SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
                                End With
                            Next
                            dtTrNo.DefaultView.RowFilter = ""

                            dtDayBook.DefaultView.RowFilter = ""
                            dtDayBook.DefaultView.RowFilter = "DBH_DocID in (1, 2, 3, 4, 5, 6, 7)"
                            For i = 0 To dtDayBook.DefaultView.ToTable.Rows.Count - 1
                                With dtDayBook.DefaultView.ToTable.Rows(i)
                                    strSql = " Execute usp_insertOS " & .Item("DBH_DocID") & ",'" & Replace(.Item("DB_TransNo").ToString(), "'", "''") & "','" & Replace(.Item("AC_Name").ToString(), "'", "''") & "'," & intCompanyId
                                    SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
                                End With
                            Next
                            dtDayBook.DefaultView.RowFilter = ""


                            dtTrNo.DefaultView.RowFilter = ""
                            dtTrNo.DefaultView.RowFilter = "DBH_DocID in (10, 11)"
                            For i = 0 To dtTrNo.DefaultView.ToTable.Rows.Count - 1
                                With dtTrNo.DefaultView.ToTable.Rows(i)
                                    strSql = " Execute usp_insertOS " & .Item("DBH_DocID") & ",'" & Replace(.Item("DBH_TransNo").ToString(), "'", "''") & "','" & Replace(.Item("DBH_MainAcName").ToString(), "'", "''") & "'," & intCompanyId
                                    SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
                                End With
                            Next
                            dtTrNo.DefaultView.RowFilter = ""

                            dtTrNo.DefaultView.RowFilter = ""
                            dtTrNo.DefaultView.RowFilter = "DBH_DocID in (12, 8, 9)"
                            For i = 0 To dtTrNo.DefaultView.ToTable.Rows.Count - 1
                                With dtTrNo.DefaultView.ToTable.Rows(i)
                                    strSql = " Execute usp_insertOS " & .Item("DBH_DocID") & ",'" & Replace(.Item("DBH_TransNo").ToString(), "'", "''") & "','" & Replace(.Item("DBH_MainAcName").ToString(), "'", "''") & "'," & intCompanyId
                                    SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
                                End With
                            Next
                            dtTrNo.DefaultView.RowFilter = ""

                            dtDayBook.DefaultView.RowFilter = ""
                            dtDayBook.DefaultView.RowFilter = "DBH_DocID in (12, 8, 9)"
                            ' Day-book rows for DocIDs 12, 8 and 9 go to usp_insertOSDBookDtl,
                            ' which also receives DB_DrCr. Day-book rows for DocIDs 10 and 11 are
                            ' not sent anywhere.
                            For i = 0 To dtDayBook.DefaultView.ToTable.Rows.Count - 1
                                With dtDayBook.DefaultView.ToTable.Rows(i)
                                    strSql = " Execute usp_insertOSDBookDtl  " & .Item("DBH_DocID") & ",'" & Replace(.Item("DB_TransNo").ToString(), "'", "''") & "','" & Replace(.Item("AC_Name").ToString(), "'", "''") & "','" & Replace(.Item("DB_DrCr").ToString(), "'", "''") & "'," & intCompanyId
                                    SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
                                End With
                            Next
                            dtDayBook.DefaultView.RowFilter = ""


                        End If
                    End With
                End If
            End If
            ' Commit is reached only after every step above has succeeded.
            transaction.Commit()
            Return True
        Catch ex As Exception
            ' strSql still holds the last statement that was built, so the log shows the statement
            ' that was running when the exception was raised.
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditAccount")
            If transaction IsNot Nothing Then transaction.Rollback()
            Return False
        Finally
            ' Closes conn on success as well, even if it was open before the call, so callers find
            ' it closed afterwards.
            conn.Close()                                   ' close connection
        End Try
    End Function

    ''' <summary>
    ''' Removes the account in two steps inside one transaction: first by name through
    ''' Usp_DelAccountDtlFrmAccMaster, then by intId through Usp_DelAccount. A failure in either
    ''' step rolls back both.
    ''' </summary>
    Public Function fnDeleteAccount() As Boolean
        Dim transaction As SqlTransaction
        Try

            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If
            transaction = conn.BeginTransaction("Sector")
            strSql = "Execute Usp_DelAccountDtlFrmAccMaster '" & Replace(strName, "'", "''") & "'," & intCompanyId & " "
            SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)
            strSql = "Execute Usp_DelAccount '" & intId & "'," & intCompanyId & " "
            SqlHelper.ExecuteNonQuery(transaction, CommandType.Text, strSql)


            transaction.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteAccount")
            If transaction IsNot Nothing Then transaction.Rollback()
            Return False
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

    ''' <summary>
    ''' Returns every table the procedure produces for strName and intCompanyId. Failures return
    ''' Nothing without calling FnLogDlError, so callers must test for Nothing.
    ''' </summary>
    Public Function fncheckAccountUsed() As DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If

            strSql = "Execute Usp_CheckAccountUsed    '" & Replace(strName, "'", "''") & "'," & intCompanyId & "  "

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

    Public Function fncheckAccountIsPresent() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If


            strSql = "Execute Usp_IsAccountPresent    '" & Replace(strName, "'", "''") & "', " & intCompanyId & " "
            ' Only the first table is returned. A dataset with no tables raises an exception
            ' inside the Try, which also yields Nothing.
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

    Public Function fnGetInterestType() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If


            strSql = "Execute Usp_GetInterestType "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

    Public Function fnGetInvestmentType() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If


            strSql = "Execute Usp_Getinvestmenttypefromsby "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

    Public Function fnCheckCapitalAccount() As Integer

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If


            strSql = "Execute Usp_CheckCapitalAccount '" & intId & "', '" & intCompanyId & "'"
            ' With Option Strict Off, the scalar result is converted to Integer implicitly. A
            ' value that cannot convert fails inside the Try and also returns 1.
            Return SqlHelper.ExecuteScalar(conn, CommandType.Text, strSql)

        Catch ex As Exception
            ' Any failure returns 1 instead of raising, so the caller cannot tell an error apart
            ' from a result of 1.
            Return 1
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

    Public Function fnCheckDulicateCESSHCESS() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If


            ' Both intId and intCompanyId are sent quoted, as text, and the procedure receives
            ' them in that order.
            strSql = "Execute Usp_CheckDuplicateCESSHCESS '" & intId & "', '" & intCompanyId & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

    Public Function fnGetAccountDtl() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()                                    ' open connection
            End If


            ' Looks the account up by strACName, not strName, so that field must be set before the
            ' call; the company id goes first here.
            strSql = "Execute Usp_Account_Dtl '" & intCompanyId & "','" & Replace(strACName, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)


        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()                                   ' close connection
        End Try

    End Function

End Class
