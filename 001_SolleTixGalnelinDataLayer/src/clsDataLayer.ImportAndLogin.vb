Option Strict Off
Imports System.Data.SqlClient

Imports libDAAB

Partial Public Class clsDataLayer


#Region "Class Member Variables"

    'User variables
    'Login 

#End Region

#Region "User Interface Functions"

#Region "AccountMaster"

    ''' <summary>
    ''' Imports the rows of dtAccountDetails whose Select column is True, all inside one transaction
    ''' on conn, and returns a "~"-separated message string. Each row the import procedure reports
    ''' as existing adds "name= Already Exists.~", so duplicates A and B give "A= Already Exists.~B=
    ''' Already Exists.~". An empty result means nothing was reported. Trim removes only whitespace,
    ''' so the trailing "~" stays for the caller to split on.
    ''' </summary>
    Public Function fnImportAccountMaster() As String

        Dim cmd As SqlTransaction
        Dim i As Integer
        Dim ds As DataSet
        Dim dr As DataRow
        Dim strMsg As String = ""
        ' strSql is a class field that the Catch logs. Clearing it means an error before any
        ' statement is built logs empty text instead of an earlier call's statement.
        strSql = ""

        Try
            ' The connection is opened only when closed, but Finally closes it in every case,
            ' including when it was already open before the call.
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Every ExecuteDataset below passes this transaction, so the whole import either
            ' commits or rolls back as a unit.
            cmd = conn.BeginTransaction("ChequeBook")

            For i = 0 To dtAccountDetails.Rows.Count - 1 Step 1

                ' Unticked rows are skipped and never reach the database.
                If dtAccountDetails.Rows(i).Item("Select") = True Then
                    dr = dtAccountDetails.Rows(i)

                    ' A capital account is imported only when Usp_CheckCapAccount returns no rows
                    ' for the company. If it returns any row, the import is skipped and this row's
                    ' own Account Name is reported instead.
                    If dr("IsCap") = True Then
                        ' intCompanyId is an Integer, so it is concatenated into the literal
                        ' without escaping.
                        strSql = "Execute Usp_CheckCapAccount '" & intCompanyId & "'"
                        ds = SqlHelper.ExecuteDataset(cmd, CommandType.Text, strSql)

                        If ds.Tables(0).Rows.Count <= 0 Then
                            strSql = "Execute Usp_ImportAccount_Master @AccountName, @CompanyId, @GrpCoId, @SysDefined, @SummaryLedger, @Hidden, @IsCap, @Posting, @InterestRate, @InterestDays, @DepRate, @Type, @Remarks, @Group, @OpBal, @Lock, @UserID"

                            ds = SqlHelper.ExecuteDataset(cmd, CommandType.Text, strSql, fnImportAccountParameters(dr))
                            If ds.Tables(0).Rows.Count > 0 Then
                                ' The import procedure signals a duplicate by returning a non-null
                                ' Column1. The text reported is the first column of that result
                                ' row, not the Account Name from the grid.
                                If Not IsDBNull(ds.Tables(0).Rows(0).Item("Column1")) Then
                                    strMsg = strMsg + ds.Tables(0).Rows(0).Item(0) + "= Already Exists.~"
                                End If
                            End If
                        Else
                            ' This branch is reached only when the capital check returned at least
                            ' one row.
                            If ds.Tables(0).Rows.Count > 0 Then
                                strMsg = strMsg + dr("Account Name") + "= Is Capital A/c. and its already exists~"
                            End If
                        End If
                    Else

                        ' Non-capital rows go straight to the import with the same statement and
                        ' the same parameter set that the capital branch uses.
                        strSql = "Execute Usp_ImportAccount_Master @AccountName, @CompanyId, @GrpCoId, @SysDefined, @SummaryLedger, @Hidden, @IsCap, @Posting, @InterestRate, @InterestDays, @DepRate, @Type, @Remarks, @Group, @OpBal, @Lock, @UserID"

                        ds = SqlHelper.ExecuteDataset(cmd, CommandType.Text, strSql, fnImportAccountParameters(dr))
                        If ds.Tables(0).Rows.Count > 0 Then
                            If Not IsDBNull(ds.Tables(0).Rows(0).Item("Column1")) Then
                                strMsg = strMsg + ds.Tables(0).Rows(0).Item(0) + "= Already Exists.~"
                            End If
                        End If
                    End If
                End If

            Next i

            ' Commit comes only after every selected row has run. An exception on any row rolls
            ' back the rows before it too, even those that already added messages.
            cmd.Commit()
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnImportAccountMaster")
            ' The failure line replaces any messages collected so far, so the caller sees only
            ' this one entry.
            strMsg = "Import failed, no accounts were imported: " & ex.Message & "~"
            If cmd IsNot Nothing Then
                cmd.Rollback()
            End If
        Finally
            conn.Close()
        End Try

        Return strMsg.Trim

    End Function

    Private Function fnImportAccountParameters(ByVal dr As DataRow) As SqlParameter()
        Return New SqlParameter() { _
            New SqlParameter("@AccountName", CStr(dr("Account Name"))), _
            New SqlParameter("@CompanyId", intCompanyId), _
            New SqlParameter("@GrpCoId", intGrpCoId), _
            New SqlParameter("@SysDefined", IIf(dr("SysDefined") = True, 1, 0)), _
            New SqlParameter("@SummaryLedger", IIf(dr("SummaryLedger") = True, 1, 0)), _
            New SqlParameter("@Hidden", IIf(dr("Hidden") = True, 1, 0)), _
            New SqlParameter("@IsCap", IIf(dr("IsCap") = True, 1, 0)), _
            New SqlParameter("@Posting", IIf(dr("Posting") = True, 1, 0)), _
            New SqlParameter("@InterestRate", Convert.ToString(dr("InterestRate"))), _
            New SqlParameter("@InterestDays", Convert.ToString(dr("InterestDays"))), _
            New SqlParameter("@DepRate", Convert.ToString(dr("DepRate"))), _
            New SqlParameter("@Type", CStr(dr("Type"))), _
            New SqlParameter("@Remarks", Convert.ToString(dr("Remarks"))), _
            New SqlParameter("@Group", CStr(dr("Group"))), _
            New SqlParameter("@OpBal", Convert.ToString(dr("OpBal"))), _
            New SqlParameter("@Lock", Convert.ToString(dr("Lock"))), _
            New SqlParameter("@UserID", If(strUserID, ""))}
    End Function
#End Region

#Region "Account Form"

    ''' <summary>
    ''' Sends every row of dtGroupDetails, with no Select filter, to Usp_CreateGroupNew inside one
    ''' transaction. It returns True only after all rows succeed and the commit runs. Any exception
    ''' logs the current statement, rolls back every row and returns False.
    ''' </summary>
    Public Function fnSaveGroup() As Boolean

        Dim cmd As SqlTransaction
        Dim i As Integer
        Dim drow As DataRow
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            cmd = conn.BeginTransaction("ChequeBook")

            For i = 0 To dtGroupDetails.Rows.Count - 1 Step 1
                drow = dtGroupDetails.Rows(i)

                ' The statement text is the same on each pass. Only the parameter values change
                ' from row to row.
                strSql = "Execute Usp_CreateGroupNew @Name, @Belongs, @Remarks, @DisplayOrder, @Parent, @Schedule, @Ask, @Snap, @Lock, @UserID, @CompanyId, @GrpCoId, @SCoId, @SGrpCoId"

                ' Name uses CStr, which throws on DBNull. Belongs and Parent use ToString, which
                ' turns DBNull into an empty string. The two pairs of company ids come from class
                ' fields, not from the row.
                Dim params() As SqlParameter = { _
                    New SqlParameter("@Name", CStr(drow("Name"))), _
                    New SqlParameter("@Belongs", drow("Belongs").ToString()), _
                    New SqlParameter("@Remarks", Convert.ToString(drow("Remarks"))), _
                    New SqlParameter("@DisplayOrder", Convert.ToString(drow("DisplayOrder"))), _
                    New SqlParameter("@Parent", drow("Parent").ToString()), _
                    New SqlParameter("@Schedule", IIf(drow("Schedule") = True, 1, 0)), _
                    New SqlParameter("@Ask", IIf(drow("Ask") = True, 1, 0)), _
                    New SqlParameter("@Snap", IIf(drow("Snap") = True, 1, 0)), _
                    New SqlParameter("@Lock", IIf(drow("Lock") = True, 1, 0)), _
                    New SqlParameter("@UserID", If(strUserID, "")), _
                    New SqlParameter("@CompanyId", intCompanyId), _
                    New SqlParameter("@GrpCoId", intGrpCoId), _
                    New SqlParameter("@SCoId", intSCoId), _
                    New SqlParameter("@SGrpCoId", intSGrpCoId)}

                SqlHelper.ExecuteNonQuery(cmd, CommandType.Text, strSql, params)

            Next i
            cmd.Commit()

            ' Return sits inside Try, and Finally still runs afterwards to close the connection.
            Return True
        Catch ex As Exception
            Call FnLogDlError(ex, strSql, "clsDataLayer.fnSaveGroup")
            If cmd IsNot Nothing Then
                cmd.Rollback()
            End If
            Return False
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "UserLogin"
    ''' <summary>
    ''' The value in strusername is what fnAuthenticateUser, fnGetReminderUserRole and fnGetCoId
    ''' send, so it must be set before those calls.
    ''' </summary>
    Public Property UserName As String
        Get
            Return strusername
        End Get
        Set(ByVal value As String)
            strusername = value
        End Set
    End Property

    ''' <summary>
    ''' The value in strLog is the second argument that fnUpdateLoggedIn sends.
    ''' </summary>
    Public Property Log As String
        Get
            Return strLog
        End Get
        Set(ByVal value As String)
            strLog = value
        End Set
    End Property


    ''' <summary>
    ''' The value in stradmin is the first argument that fnFillPersonName sends.
    ''' </summary>
    Public Property Admin As String
        Get
            Return stradmin
        End Get
        Set(ByVal value As String)
            stradmin = value
        End Set
    End Property

    ''' <summary>
    ''' Attaches to the Master database type rather than User, and returns the first table of
    ''' Usp_GetDatabaseName, or Nothing on any error.
    ''' </summary>
    Public Function fnFillDatabaseName() As DataTable
        Dim dtResult As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetDatabaseName"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            dtResult = ds.Tables(0)

        Catch ex As Exception
            dtResult = Nothing
        End Try
        conn.Close()
        Return dtResult
    End Function

    ''' <summary>
    ''' Sends strusername and strpassword, with embedded quotes doubled, so O'Neil goes out as
    ''' 'O''Neil'. It returns the first table. Any error returns Nothing with the exception
    ''' discarded, so callers cannot tell a failure from a missing table.
    ''' </summary>
    Public Function fnAuthenticateUser() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_AuthenticateUser '" & Replace(strusername, "'", "''") & "', '" & Replace(strpassword, "'", "''") & "'"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return (ds.Tables(0))

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the Master connection, unlike fnAuthenticateUser, but sends the same escaped user name.
    ''' </summary>
    Public Function fnGetReminderUserRole() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute UspCheckDuplicateReminderUser '" & Replace(strusername, "'", "''") & "'"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return (ds.Tables(0))

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Sends stradmin and strUserID as two quoted arguments and returns the first table, or Nothing
    ''' on error.
    ''' </summary>
    Public Function fnFillPersonName() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_FillPersonName '" & Replace(stradmin, "'", "''") & "', '" & Replace(strUserID, "'", "''") & "'"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)

            Return (ds.Tables(0))

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up by strusername, so it depends on UserName being set first.
    ''' </summary>
    Public Function fnGetCoId() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_GetComId '" & Replace(strusername, "'", "''") & "'"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return (ds.Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads from the User database. fnGetReminderDtlsNew below runs a different procedure against
    ''' Master.
    ''' </summary>
    Public Function fnGetReminderDtls() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetReminderDtls "
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return (ds.Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetReminderDtlsNew() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetReminderDtlsNew "
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return (ds.Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' The text has no Execute keyword. It still runs because SQL Server executes a procedure named
    ''' as the first statement of a batch. It uses a local string, so strSql is left untouched.
    ''' </summary>
    Public Function fnGetHelpData() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            Dim strQuery As String = ""
            strQuery = "Usp_GetHelpData "
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strQuery)
            Return (ds.Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works on the connection passed in, not on conn. It opens C if needed, runs a query on
    ''' Brarevo.tblUserMaster whose result is discarded, and swallows errors. Finally closes C, and
    ''' ClearAllPools empties every pool in the process, so later opens, including conn's, get fresh
    ''' physical connections.
    ''' </summary>
    Public Sub fnResetConnection(ByVal C As SqlConnection)
        Try
            If C.State = ConnectionState.Closed Then

                C.Open()

            End If

            Dim strQuery As String = ""
            strQuery = "SELECT * FROM Brarevo.tblUserMaster"
            Dim ds As DataSet = SqlHelper.ExecuteDataset(C, CommandType.Text, strQuery)

        Catch ex As Exception

        Finally
            C.Close()
            SqlClient.SqlConnection.ClearAllPools()
        End Try
    End Sub
    ''' <summary>
    ''' Checks strpassword against strUserID, not against strusername as fnAuthenticateUser does.
    ''' </summary>
    Public Function fnValidatePassword() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_ValidatePassword '" & Replace(strUserID, "'", "''") & "','" & Replace(strpassword, "'", "''") & "'"

            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return (ds.Tables(0))

        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends the same user id and password pair to Usp_ChangePassword. It returns True whenever no
    ''' exception is raised, without checking how many rows changed.
    ''' </summary>
    Public Function fnSetNewPassword() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_ChangePassword '" & Replace(strUserID, "'", "''") & "', '" & Replace(strpassword, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return (True)

        Catch ex As Exception
            Return (False)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Passes strLog, which is set through the Log property, together with the user id.
    ''' </summary>
    Public Function fnUpdateLoggedIn() As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_UpdateLoggedIn '" & Replace(strUserID, "'", "''") & "', '" & Replace(strLog, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True

        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#Region "Share Entry"
    ''' <summary>
    ''' Holds the value that fnFillDgvShareEntry sends as its first argument.
    ''' </summary>
    Public Property Ty As String
        Get
            Return strty
        End Get
        Set(ByVal value As String)
            strty = value
        End Set
    End Property

    ''' <summary>
    ''' The type string is quoted with its quotes doubled, while the company id is appended bare as
    ''' a number. The trailing empty string adds nothing to the text.
    ''' </summary>
    Public Function fnFillDgvShareEntry() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                Call fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetOpBalShareEntry '" & Replace(strty, "'", "''") & "', " & intCompanyId & ""
            Dim ds As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return (ds.Tables(0))
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

#End Region

#End Region

End Class
