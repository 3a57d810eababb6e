' Wraps stored procedures for policy, sector, narration and group master records behind methods
' that take their parameters from the class's shared fields rather than from arguments. Each
' method opens the shared connection if it is closed and builds an Execute statement in strSql by
' concatenating those fields, then runs it through SqlHelper. The caller must therefore set fields
' such as strName, intId, strremark, blnlock and strUserID before calling. Lookups return a
' DataSet or its first DataTable, or Nothing on any error, while save, edit and delete run one
' call inside a transaction, log failures and return a Boolean. Every query method closes the
' connection in Finally, so none leaves it open.
Imports System.Data.OleDb
Imports libDAAB
Imports System.Data.SqlClient

Partial Public Class clsDataLayer


    ''' <summary>
    ''' Returns the whole DataSet rather than one table, so the caller can inspect every result set
    ''' the procedure produces; strName is the only input. Any exception yields Nothing and is not
    ''' logged, so a Nothing result gives the caller no detail about whether the connection or the
    ''' SQL failed.
    ''' </summary>
    Public Function fncheckDPUsed() As DataSet

        Try
            ' The connection is attached and opened only when closed; because Finally closes it
            ' after every call, later calls normally take this branch again.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Single quotes in strName are doubled so the value stays within one T-SQL string
            ' literal; for example A'B is sent as 'A''B'.
            strSql = "Execute Usp_CheckDPUsed   '" & Replace(strName, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            ' Runs after both the Return and the Catch, so the connection is closed even if the
            ' caller had it open before the call.
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as fncheckDPUsed but returns only the first table; if the procedure yields no
    ''' result set, Tables(0) throws and the Catch turns that into Nothing.
    ''' </summary>
    Public Function fncheckDPIsPresent() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_IsDPPresent   '" & Replace(strName, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Backs strduration, which fnSavePolicy and fnEditPolicy send as a quoted text argument with
    ''' its single quotes doubled.
    ''' </summary>
    Public Property Duration() As String
        Get
            Return strduration
        End Get
        Set(ByVal value As String)
            strduration = value
        End Set
    End Property


    ''' <summary>
    ''' Lists policies with no parameters, so it does not depend on any field the caller sets.
    ''' </summary>
    Public Function fnFillDgvForPolicy() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetDetailsOfPolicy"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks strName for a new policy; the procedure decides what the returned rows mean, and
    ''' Nothing here means the check itself failed rather than that no duplicate exists.
    ''' </summary>
    Public Function fnCheckduplicateForPolicy() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckduplicateForPolicy '" & Replace(strName, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one policy from strName, strduration, strremark, blnlock and strUserID in a
    ''' transaction named Policy, returning True after commit and False after any failure.
    ''' </summary>
    Public Function fnSavePolicy() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Policy")
            ' blnlock becomes a bare 1 or 0, not a quoted value; with name A, duration 12, remark
            ' r, lock True and user u1 the text is Execute Usp_InsertPolicy_Master
            ' 'A','12','r',1,'u1'.
            strSql = "Execute Usp_InsertPolicy_Master  " & "'" & Replace(strName, "'", "''") & "','" & Replace(strduration, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception
            ' strSql is logged with the exception so the failing statement is recorded; if the
            ' failure came before strSql was assigned, the log holds the text left there by the
            ' previous call.
            FnLogDlError(ex, strSql, "clsDataLayer.fnSavePolicy")
            ' Assigning the function name sets the return value without leaving, so the rollback
            ' and the Finally still run before False is returned.
            fnSavePolicy = False
            ' tran is still Nothing when attaching, opening or beginning the transaction failed,
            ' and then there is nothing to roll back.
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' intId is placed between quotes without quote doubling, so a value of 5 is sent as '5' and
    ''' reaches the procedure as a string literal.
    ''' </summary>
    Public Function fncheckLockstatusForPolicy() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckLockStatusForPolicy  '" & intId & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike fnCheckduplicateForPolicy this also sends intId as a second argument, for example
    ''' 'A', '5', so the procedure knows which record is being edited.
    ''' </summary>
    Public Function fnCheckduplicatePolicyInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckduplicatePolicyInEdit '" & Replace(strName, "'", "''") & "', '" & intId & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Updates the policy identified by intId with the same fields as fnSavePolicy, in a
    ''' transaction named Policy.
    ''' </summary>
    Public Function fnEditPolicy() As Boolean
        Dim tran As SqlTransaction = Nothing
        ' This open happens before the Try, so an exception from attaching or opening reaches the
        ' caller directly: it is not logged, False is not returned and the Finally block does not
        ' run.
        If conn.State = ConnectionState.Closed Then
            fnAttachConnection(DataBaseType.User, False)
            conn.Open()
        End If
        Try

            tran = conn.BeginTransaction("Policy")
            ' intId comes first and the rest follow the insert's order, so any change to the
            ' procedure's parameter list must be mirrored in this concatenation.
            strSql = "Execute Usp_UpdatePolicy_Master  " & "'" & intId & "','" & Replace(strName, "'", "''") & "','" & Replace(strduration, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditPolicy")
            fnEditPolicy = False
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Looks up by strName, not by intId, so a caller checking before a delete must set the name as
    ''' well as the id.
    ''' </summary>
    Public Function fnCheckPolicyUsedInOpBal() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckPolicyUsedInOpBal  '" & Replace(strName, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends only intId and runs no usage check of its own before the delete; any check has to be
    ''' made by the caller first.
    ''' </summary>
    Public Function fnDeletePolicy() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Policy")
            strSql = "Execute Usp_DeletePolicy_Master  '" & intId & "' "
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception

            FnLogDlError(ex, strSql, "clsDataLayer.fnDeletePolicy")
            fnDeletePolicy = False
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Keyed on strName and, like fncheckDPUsed, returns the full DataSet so every result set
    ''' reaches the caller.
    ''' </summary>
    Public Function fncheckPolicyUsed() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckpolicyUsed   '" & Replace(strName, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table for strName, or Nothing on any error, including a procedure that
    ''' returns no result set.
    ''' </summary>
    Public Function fncheckPolicyIsPresent() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckPolicyIsPresent   '" & Replace(strName, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists sectors with no parameters; the result is the first table of the procedure's output.
    ''' </summary>
    Public Function fnFillDgvForSector() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetDetailsOfSector"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Same duplicate check as for policies, keyed on strName with quotes doubled.
    ''' </summary>
    Public Function fnCheckduplicateForSector() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckduplicateForSector '" & Replace(strName, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Mirrors fnSavePolicy without a duration argument: strName, strremark, the 1 or 0 lock flag
    ''' and strUserID, in a transaction named Sector.
    ''' </summary>
    Public Function fnSaveSector() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Sector")
            strSql = "Execute Usp_InsertSector_Master  " & "'" & Replace(strName, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveSector")
            fnSaveSector = False
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' intId is sent quoted without doubling, for example '5', matching fncheckLockstatusForPolicy.
    ''' </summary>
    Public Function fncheckLockstatusForSector() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckLockStatusForSector  '" & intId & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends the name and intId, as in fnCheckduplicatePolicyInEdit, for example 'A', '5'.
    ''' </summary>
    Public Function fnCheckduplicateSectorInEdit() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckduplicateSectorInEdit '" & Replace(strName, "'", "''") & "', '" & intId & "'"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unlike fnEditPolicy, the connection is opened inside the Try, so a failure to open is logged
    ''' and the method returns False.
    ''' </summary>
    Public Function fnEditSector() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            tran = conn.BeginTransaction("Sector")
            ' Argument order is intId, name, remark, lock flag as 1 or 0, then user id, with no
            ' duration.
            strSql = "Execute Usp_UpdateSector_Master  " & "'" & intId & "','" & Replace(strName, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditSector")
            fnEditSector = False
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes by intId inside a transaction named Sector; a failure is logged, rolled back and
    ''' reported as False.
    ''' </summary>
    Public Function fnDeleteSector() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Sector")
            strSql = "Execute Usp_DeleteSector_Master  '" & intId & "' "
            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception

            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteSector")
            fnDeleteSector = False
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the full DataSet for strName so the caller can read every result set the procedure
    ''' produces.
    ''' </summary>
    Public Function fncheckSectorUsed() As DataSet

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckSectorUsed   '" & Replace(strName, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the first table for strName, or Nothing if the call fails.
    ''' </summary>
    Public Function fncheckSectorIsPresent() As DataTable

        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckSectorIsPresent   '" & Replace(strName, "'", "''") & "' "
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
#Region "Narration Master"

    ''' <summary>
    ''' Backs strShortName, which the narration and group master duplicate checks and fnSaveNarr
    ''' send as their second argument.
    ''' </summary>
    Public Property ShortName() As String
        Get
            Return strShortName
        End Get
        Set(ByVal value As String)
            strShortName = value
        End Set
    End Property

    ''' <summary>
    ''' Lists narrations with no parameters, returning the first table or Nothing.
    ''' </summary>
    Public Function fnFillDgvForNarr() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetDetailsOfNarr"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists group masters with no parameters, returning the first table or Nothing.
    ''' </summary>
    Public Function fnFillDgvForGroupMaster() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_GetDetailsOfGroupMaster"
            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Passes both strName and strShortName, each with quotes doubled, so a name A with short name
    ''' B is sent as 'A','B'.
    ''' </summary>
    Public Function fnCheckduplicateForGroupMaster() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckduplicateForGroupMaster '" & Replace(strName, "'", "''") & "','" & Replace(strShortName, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Property Org_Name() As String
        Get
            Return strOrg_Name
        End Get
        Set(ByVal value As String)
            strOrg_Name = value
        End Set
    End Property
    ''' <summary>
    ''' Same two-argument check as for group masters, sending name and short name to the narration
    ''' procedure.
    ''' </summary>
    Public Function fnCheckduplicateForNarr() As DataTable
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_CheckduplicateForNarr '" & Replace(strName, "'", "''") & "','" & Replace(strShortName, "'", "''") & "'"

            Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts one narration in a transaction named Narr, returning True after commit and False
    ''' after a logged, rolled-back failure.
    ''' </summary>
    Public Function fnSaveNarr() As Boolean
        Dim tran As SqlTransaction = Nothing
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tran = conn.BeginTransaction("Narr")

            ' The statement spans three source lines; argument order is name, short name, remark,
            ' lock flag as a bare 1 or 0, then user id.
            strSql = "Execute Usp_InsertNarr_Master  " & "'" & Replace(strName, "'", "''") & "','" & _
             Replace(strShortName, "'", "''") & "','" & Replace(strremark, "'", "''") & "'," & _
                     IIf(blnlock = True, 1, 0) & ",'" & Replace(strUserID, "'", "''") & "'"

            SqlHelper.ExecuteNonQuery(tran, CommandType.Text, strSql)
            tran.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveNarr")
            fnSaveNarr = False
            If tran IsNot Nothing Then
                tran.Rollback()
            End If
        Finally
            ' Closes the connection whether the insert committed or rolled back, matching every
            ' other method here.
            conn.Close()
        End Try
    End Function

#End Region


End Class
