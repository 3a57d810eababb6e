' Adds database maintenance and cheque-book handling to clsDataLayer. The maintenance routines
' restore a database from a .bak file, back up and shrink a second "data" database named in app
' settings, shrink logs, update statistics and list database files. The cheque-book routines read
' bank, numbering, date and cheque rows that callers first stage through the properties. They then
' call stored procedures that check, save, edit, delete and list books. Most methods share the
' class field conn and the strSql field: each opens conn if it is closed, runs text SQL through
' SqlHelper and closes conn in Finally. Cheque writes that touch several rows run in one
' SqlTransaction, which is rolled back on any exception.
Imports System.Data.SqlClient
Imports libDAAB.SqlHelper
Imports System.Configuration

Partial Public Class clsDataLayer
    ''' <summary>
    ''' Restores strBackupDBName from strfilepath while connected to master. It first kills other
    ''' user sessions on that database so RESTORE can get exclusive access, then restores with MOVE
    ''' and REPLACE. Last, it reconnects to the restored database to remap a login and grant it
    ''' bulkadmin. The True set after RESTORE is reset to False by the Catch if any later step
    ''' throws, so True means every step succeeded.
    ''' </summary>
    Public Function fnRestoreDBWithoutSp() As Boolean
        Try
            Dim dsDatabaseStatus As DataSet
            ' Closing first makes the State = 0 test below pass, so conn is always rebuilt against
            ' master before the session query.
            If conn.State = ConnectionState.Open Then conn.Close()

            ' Appends ".bak" only when the last four characters are not already ".bak", so
            ' "D:\bk\acct" becomes "D:\bk\acct.bak" and "D:\bk\acct.bak" is left as is.
            If Microsoft.VisualBasic.Right(strfilepath, 4) = ".bak" Then

            Else
                strfilepath = strfilepath & ".bak"
            End If

            If conn.State = 0 Then
                ' strdbname is a shared field and is left as "master" after this method.
                ' fnShrinkLogFile reads it later.
                strdbname = "master"
                conn = fnGetmasterDBConnection()
                conn.Open()
            End If

            ' Produces one row per user session on the target database, excluding this connection
            ' (@@spid), as text like "kill 57". The char(10) conversion pads the id with trailing
            ' spaces, which the kill statement tolerates.
            strSql = "select " & _
                    "  'kill ' + convert(char(10), session_id) + ' '  " & _
                    "from sys.dm_exec_sessions " & _
                    " where " & _
                    "  db_name(database_id) = '" & Replace(strBackupDBName, "'", "''") & "' and" & _
                    "  database_id <> 0 and" & _
                    "  session_id <> @@spid and is_user_process = 1 "

            dsDatabaseStatus = ExecuteDataset(conn, CommandType.Text, strSql)

            ' The kill statements are joined with CRLF into a single batch and sent in one call.
            ' With no other sessions, nothing is sent.
            If dsDatabaseStatus.Tables(0).Rows.Count > 0 Then
                strSql = ""
                For i As Integer = 0 To dsDatabaseStatus.Tables(0).Rows.Count - 1
                    strSql += dsDatabaseStatus.Tables(0).Rows(i).Item(0) & vbCrLf
                Next
                ExecuteNonQuery(conn, CommandType.Text, strSql)
            End If
            conn.Close()

            ' A fresh master connection is opened after the kills, so the RESTORE runs on a
            ' connection that held no earlier batch.
            strdbname = "master"
            conn = fnGetmasterDBConnection()
            conn.Open()

            ' Inside the brackets, "]" is doubled. Inside the quoted literals, "'" is doubled.
            strSql = "RESTORE DATABASE [" & Replace(strBackupDBName, "]", "]]") & "] FROM  DISK = '" & Replace(strfilepath, "'", "''") & "' With" & vbCrLf



            ' MOVE assumes the backup's logical file names are the database name and that name
            ' plus "_log". If they differ, RESTORE fails and the Catch returns False.
            strSql = strSql & "  Move '" & Replace(strBackupDBName, "'", "''") & "' TO '" & Replace(strRestoreDbMdfPath, "'", "''") & "'," & vbCrLf
            strSql = strSql & "  Move '" & Replace(strBackupDBName, "'", "''") & "_log' TO '" & Replace(strRestoreDbDLdfPath, "'", "''") & "'," & vbCrLf
            ' REPLACE lets RESTORE overwrite an existing database of the same name.
            strSql = strSql & " REPLACE"


            ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnRestoreDBWithoutSp = True
            conn.Close()

            If conn.State = 0 Then
                ' Points conn at the restored database so the user-mapping procedure below runs in
                ' its context.
                conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & strBackupDBName & "; User id = sa ; password = " & DbPassword
                conn.Open()
            End If

            ' Auto_Fix relinks the database user of that name to the server login of the same
            ' name. After a restore onto another server, the two can be out of step.
            strSql = "EXEC sp_change_users_login 'Auto_Fix', 'brarevo'"
            ExecuteNonQuery(conn, CommandType.Text, strSql)

            ' Runs through master..sp_addsrvrolemember, so it adds the login to the server-level
            ' bulkadmin role even though conn is on the restored database.
            strSql = "EXEC master..sp_addsrvrolemember @loginame = N'brarevo', @rolename = N'bulkadmin'"
            ExecuteNonQuery(conn, CommandType.Text, strSql)


        Catch ex As Exception
            MsgBox(ex.Message)
            fnRestoreDBWithoutSp = False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the target database name from the DataBackupDataBase setting and runs sp_DataTransfer
    ''' with it on the user connection. It then shrinks both logs and backs that database up into
    ''' filepath. Returns the full backup path, or "" on a SqlException. Other exception types
    ''' propagate after conn is closed.
    ''' </summary>
    Public Function fnBackupDataOnly() As String
        Dim strdatabasename As String
        Dim strbackupname As String

        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            Dim _ConfigSet As New AppSettingsReader
            strdatabasename = _ConfigSet.GetValue("DataBackupDataBase", GetType(String))


            strSql = " exec sp_DataTransfer '" & strdatabasename & "'"
            ExecuteNonQuery(conn, CommandType.Text, strSql)
            ' strfile holds a status text only briefly. It is overwritten with the backup path
            ' further down.
            strfile = "Backup of Data is done"

            ' Both calls close conn in their Finally blocks. After a normal run,
            ' fnShrinkDataLogFile leaves conn's connection string pointing at the data database,
            ' and the BACKUP below runs with conn in that state.
            fnShrinkLogFile()
            fnShrinkDataLogFile()

            ' Builds name + "_Backup" + yyyyMMddHHmm, padding each part with Right. For example,
            ' month 3 becomes "03" and hour 9 becomes "09". No file extension is added.
            strbackupname = strdatabasename & "_Backup" & Microsoft.VisualBasic.Right("0000" & Year(Today), 4) & Microsoft.VisualBasic.Right("00" & Month(Today), 2) & Microsoft.VisualBasic.Right("00" & Today.Day, 2) & Microsoft.VisualBasic.Right("00" & Hour(Now), 2) & Microsoft.VisualBasic.Right("00" & Minute(Now), 2)
            strName = strdatabasename & " Backup"
            strfile = filepath & "\" & strbackupname

            ' The database name is used unbracketed. STATS = 10 reports progress in ten-percent
            ' steps.
            strSql = " BACKUP DATABASE " & strdatabasename & " TO DISK ='" & Replace(strfile, "'", "''") & "' WITH NAME = '" & Replace(strName, "'", "''") & "', DESCRIPTION = '', MEDIANAME = '', MEDIADESCRIPTION = '', STATS = 10"
            ExecuteNonQuery(conn, CommandType.Text, strSql)

        Catch ex As SqlException
            strfile = ""
        Finally
            conn.Close()
        End Try

        Return strfile
    End Function

    ''' <summary>
    ''' Returns whatever strfile already holds, because fnShrinkLogFile never sets it.
    ''' fnShrinkLogFile also catches its own exceptions, so the "" branch here is rarely reached and
    ''' its Boolean result is ignored.
    ''' </summary>
    Public Function fnShrinkLog() As String
        Try
            fnShrinkLogFile()
        Catch ex As SqlException
            strfile = ""
        End Try

        Return strfile
    End Function

    Public Function fnUpdateStats() As Boolean
        ' This local conn shadows the class field, so the shared connection is not touched by this
        ' method.
        Dim conn As SqlConnection
        Try
            conn = fnGetperosonalDBConnectionWithSa(strdbname)

            strSql = "sp_UpdateStats"
            ' Sends sp_updatestats for strdbname as plain text. Only a SqlException yields False.
            ' Other exceptions propagate.
            ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnUpdateStats = True

        Catch ex As SqlException
            fnUpdateStats = False
        End Try
    End Function

    ''' <summary>
    ''' Returns the first table from USP_GetDBPath, or Nothing on any error.
    ''' </summary>
    Public Function fnFillDB() As DataTable
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "USP_GetDBPath "

            fnFillDB = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)
        Catch ex As Exception
            fnFillDB = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnDbFileName() As DataTable
        Dim strsql As String = ""
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Lists the files of whichever database conn is attached to. The file ids it shows are
            ' the ids DBCC SHRINKFILE takes below.
            strsql = "SELECT file_id AS fileid, name, physical_name AS filename FROM sys.database_files"
            fnDbFileName = ExecuteDataset(conn, CommandType.Text, strsql).Tables(0)
        Catch ex As Exception
            fnDbFileName = Nothing
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Attaches conn to the database type in intDBType and sends one batch. The batch selects the
    ''' recovery model, though ExecuteNonQuery discards that result. It then truncates the log of
    ''' strdbname and shrinks file id 2 of the current database. Returns False on any exception.
    ''' </summary>
    Public Function fnShrinkLogFile() As Boolean
        Try
            fnAttachConnection(intDBType, False)
            strSql = "Select Databasepropertyex ('" & strdbname & "','REcovery')" & vbCrLf
            strSql &= "Backup log  " & strdbname & " with truncate_only " & vbCrLf
            strSql &= "DBCC Shrinkfile(2) " & vbCrLf

            ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnShrinkLogFile = True
        Catch ex As Exception
            fnShrinkLogFile = False
        Finally
            conn.Close()
        End Try
    End Function


    Public Function fnShrinkDataLogFile() As Boolean
        Dim strdatabasename As String

        Try
            ' fnSetConnection prepares conn. The configured database name is then swapped into its
            ' connection string.
            fnSetConnection()

            Dim _ConfigSet As New AppSettingsReader
            strdatabasename = _ConfigSet.GetValue("DataBackupDataBase", GetType(String))

            ' An open SqlConnection rejects changes to ConnectionString, so it must be closed
            ' before the Replace.
            If conn.State = ConnectionState.Open Then conn.Close()
            ' Plain text replacement of databasename with the configured name, so the shrink runs
            ' against the data database rather than the user database.
            conn.ConnectionString = Replace(conn.ConnectionString, databasename, strdatabasename)
            If conn.State = 0 Then conn.Open()

            strSql = " Select Databasepropertyex ('" & strdatabasename & "','REcovery')" & vbCrLf
            strSql &= "Backup log  " & strdatabasename & " with truncate_only " & vbCrLf
            strSql &= "DBCC Shrinkfile(2) " & vbCrLf

            ExecuteNonQuery(conn, CommandType.Text, strSql)
            fnShrinkDataLogFile = True
        Catch ex As Exception
            fnShrinkDataLogFile = False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Bank through Chequedetails only store values. The cheque procedures below read the backing
    ''' fields, so callers must set them before calling check, save or edit.
    ''' </summary>
    Public Property Bank() As String

        Get
            Return strbankname
        End Get
        Set(ByVal Value As String)
            strbankname = Value
        End Set
    End Property
    ''' <summary>
    ''' A value equal to nulldate means "no issue date". Save and edit then send SQL NULL.
    ''' </summary>
    Public Property Issuedate() As Date

        Get
            Return dateissue
        End Get
        Set(ByVal Value As Date)
            dateissue = Value
        End Set
    End Property
    Public Property FirstCheque() As Integer

        Get
            Return intfchno
        End Get
        Set(ByVal Value As Integer)
            intfchno = Value
        End Set
    End Property
    Public Property NosOfCh() As Integer

        Get
            Return intnos
        End Get
        Set(ByVal Value As Integer)
            intnos = Value
        End Set
    End Property

    Public Property Chequebookno() As Integer

        Get
            Return intchbookno
        End Get
        Set(ByVal Value As Integer)
            intchbookno = Value
        End Set
    End Property

    Public Property Usedch() As String

        Get
            Return strusedch
        End Get
        Set(ByVal Value As String)
            strusedch = Value
        End Set
    End Property

    Public Property Cancelch() As String

        Get
            Return strcancelch
        End Get
        Set(ByVal Value As String)
            strcancelch = Value
        End Set
    End Property

    ''' <summary>
    ''' Save applies this one remark to every cheque row. Edit ignores it and uses each row's own
    ''' Remark column.
    ''' </summary>
    Public Property Remark() As String

        Get
            Return strremark
        End Get
        Set(ByVal Value As String)
            strremark = Value
        End Set
    End Property

    ''' <summary>
    ''' Save reads the row columns ChequeNos, Used and Cancelled. Edit also reads Remark.
    ''' </summary>
    Public Property Chequedetails() As DataTable

        Get

            Return dtchequenos
        End Get
        Set(ByVal Value As DataTable)
            dtchequenos = Value
        End Set
    End Property

    Public Function fncheckduplicateChequebooknoAndChNo() As DataSet
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Passes bank, book number, first cheque number, intId and company id. The numbers are
            ' sent as quoted strings. Returns the whole DataSet, or Nothing on error.
            strSql = "Execute Usp_Checkduplicatecheque'" & Replace(strbankname, "'", "''") & "','" & intchbookno & "', '" & intfchno & "', '" & intId & "'," & intCompanyId

            fncheckduplicateChequebooknoAndChNo = ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            fncheckduplicateChequebooknoAndChNo = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fncFillChqBookNo() As DataSet
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Asks Usp_MaxchequeBookNo about one bank within the current company. Returns Nothing
            ' on error.
            strSql = "Execute Usp_MaxchequeBookNo'" & Replace(strbankname, "'", "''") & "','" & intCompanyId & "'"
            fncFillChqBookNo = ExecuteDataset(conn, CommandType.Text, strSql)

        Catch ex As Exception
            fncFillChqBookNo = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts the book header, then one row per cheque in dtchequenos, all in one transaction. On
    ''' failure it logs the last SQL built (the statement that failed), rolls back and returns
    ''' False. No partial book is left behind.
    ''' </summary>
    Public Function fnSaveChequebookdetails() As Boolean
        Dim tnx As SqlTransaction
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tnx = conn.BeginTransaction("ChequeBook")
            Dim intchqBookid As Integer
            Dim strissuedate As String

            ' The date goes in as unquoted yyyyMMdd digits, or as the literal NULL for nulldate.
            If dateissue = nulldate Then
                strissuedate = "NULL"
            Else
                strissuedate = Format(dateissue, "yyyyMMdd")

            End If
            strSql = "Execute Usp_SaveChequebookdetails '" & Replace(strbankname, "'", "''") & "'," & strissuedate & ",'" & intchbookno & "', '" & intfchno & "','" & intnos & "' ,'" & intCompanyId & "', '" & Replace(strUserID, "'", "''") & "'"
            ' The procedure's first returned value is taken as the new book id. Every cheque row
            ' below is linked to that id.
            intchqBookid = ExecuteScalar(tnx, CommandType.Text, strSql)
            For Each row As DataRow In dtchequenos.Rows
                ' Used and Cancelled become 1 or 0. The cheque number goes through the @ChequeNo
                ' parameter, with & "" turning a DBNull cell into an empty string.
                strSql = "Execute Usp_SaveChequenos " & intchqBookid & ", @ChequeNo, " & IIf(row.Item("Used") = True, 1, 0) & "," & IIf(row.Item("Cancelled") = True, 1, 0) & ", '" & Replace(strremark, "'", "''") & "' "
                ExecuteNonQuery(tnx, CommandType.Text, strSql, New SqlParameter("@ChequeNo", row.Item("ChequeNos") & ""))
            Next

            tnx.Commit()

            fnSaveChequebookdetails = True

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveChequebookdetails")
            fnSaveChequebookdetails = False
            ' tnx is still Nothing if the failure happened before BeginTransaction, so only a
            ' started transaction is rolled back.
            If tnx IsNot Nothing Then tnx.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates book intId's header, deletes all its cheque rows and reinserts every row of
    ''' dtchequenos, all in one transaction. The table must hold the book's full cheque list,
    ''' because any row left out is gone after commit.
    ''' </summary>
    Public Function fnEditchequebook() As Boolean
        Dim tnx As SqlTransaction
        Dim strissuedate As String
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tnx = conn.BeginTransaction("ChequeBook")
            If dateissue = nulldate Then
                strissuedate = "NULL"
            Else
                strissuedate = Format(dateissue, "yyyyMMdd")

            End If
            strSql = " Execute Usp_EditChequebook '" & intId & "'," & strissuedate & ",'" & intchbookno & "','" & intfchno & "','" & intnos & "','" & Replace(strbankname, "'", "''") & "','" & Replace(strUserID, "'", "''") & "' "
            ExecuteNonQuery(tnx, CommandType.Text, strSql)

            strSql = "Execute Usp_DeletchnosForEdit  '" & intId & "' "
            ExecuteNonQuery(tnx, CommandType.Text, strSql)

            For Each row As DataRow In dtchequenos.Rows
                strSql = "Execute Usp_EditChequeNos '" & intId & "', @ChequeNo, " & IIf(row.Item("Used") = True, 1, 0) & "," & IIf(row.Item("Cancelled") = True, 1, 0) & ", '" & Replace(row.Item("Remark") & "", "'", "''") & "' "
                ExecuteNonQuery(tnx, CommandType.Text, strSql, New SqlParameter("@ChequeNo", row.Item("ChequeNos") & ""))
            Next

            tnx.Commit()

            fnEditchequebook = True

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditchequebook")
            fnEditchequebook = False
            If tnx IsNot Nothing Then tnx.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes book intId through Usp_DeleteCheques in its own transaction. Returns False after
    ''' logging and rollback on any error.
    ''' </summary>
    Public Function fnDeletecheques() As Boolean
        Dim tnx As SqlTransaction
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            tnx = conn.BeginTransaction("ChequeBook")

            strSql = "Execute Usp_DeleteCheques '" & intId & "' "
            ExecuteNonQuery(tnx, CommandType.Text, strSql)

            tnx.Commit()

            fnDeletecheques = True

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeletecheques")
            fnDeletecheques = False
            If tnx IsNot Nothing Then tnx.Rollback()
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Lists the company's cheque books. An empty result returns Nothing rather than an empty
    ''' table, so callers must test for Nothing. Errors are rethrown as a new Exception carrying
    ''' only the message.
    ''' </summary>
    Public Function fnFilldgvForchequebook() As DataTable
        Dim DTForAllChequebook As DataTable
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_getdetailschequebook " & intCompanyId & ""
            DTForAllChequebook = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

            If DTForAllChequebook.Rows.Count = 0 Then
                Return Nothing
            Else

            End If
            Return DTForAllChequebook
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists the cheques of book intId, with the same Nothing-on-empty and rethrow rules as the
    ''' book list.
    ''' </summary>
    Public Function fnFilldgvForChequeNos() As DataTable
        Dim DTForAllChequebook As DataTable
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            strSql = "Execute Usp_getdetailsofchequenos " & intId & ""
            DTForAllChequebook = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

            If DTForAllChequebook.Rows.Count = 0 Then
                Return Nothing
            Else

            End If
            Return DTForAllChequebook
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Unlike the list methods, an empty result is returned as an empty table. Nothing means an
    ''' error occurred.
    ''' </summary>
    Public Function fncheckChqBookIsPresent() As DataTable
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_CheckChqBookIsPresent   '" & Replace(strbankname, "'", "''") & "', " & intchbookno & " , " & intCompanyId & ""
            fncheckChqBookIsPresent = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

        Catch ex As Exception
            fncheckChqBookIsPresent = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs Usp_UpdateStatusofUsedChq for intCompanyId inside a transaction. Returns False after
    ''' logging and rollback.
    ''' </summary>
    Public Function fnRefreshUpdateStatus() As Boolean
        Dim tnx As SqlTransaction
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            tnx = conn.BeginTransaction("ChequeBook")

            strSql = "Execute Usp_UpdateStatusofUsedChq     '" & intCompanyId & "' "
            ExecuteNonQuery(tnx, CommandType.Text, strSql)

            tnx.Commit()

            fnRefreshUpdateStatus = True

        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnRefreshUpdateStatus")
            fnRefreshUpdateStatus = False
            If tnx IsNot Nothing Then tnx.Rollback()
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' The group name that fnGetByGroupName sends with the company id.
    ''' </summary>
    Public Property GPName() As String

        Get
            Return strgpname
        End Get
        Set(ByVal Value As String)
            strgpname = Value
        End Set
    End Property

    Public Function fnValidationForTaxACandPartyHd() As DataSet
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Checks strACName, set elsewhere in the class, together with the company id. Returns
            ' the whole DataSet, or Nothing on error.
            strSql = "Execute Usp_ValidationForTaxACandPartyHd  '" & Replace(strACName, "'", "''") & "', '" & intCompanyId & "'"
            fnValidationForTaxACandPartyHd = ExecuteDataset(conn, CommandType.Text, strSql)
        Catch ex As Exception
            fnValidationForTaxACandPartyHd = Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function fnGetByGroupName() As DataTable
        Dim DTForGetGroupName As DataTable
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            ' Returns Nothing when no rows match. Errors are rethrown with only the message.
            strSql = "Execute Usp_GetByGroupName  '" & Replace(strgpname, "'", "''") & "', '" & intCompanyId & "'"
            DTForGetGroupName = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

            If DTForGetGroupName.Rows.Count = 0 Then
                Return Nothing
            Else

            End If
            Return DTForGetGroupName
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    'Function for fill Account combo for TrialBalance
    Public Function fnGetAccountForTrialBalance() As DataTable
        Dim DtAllAccount As DataTable
        Try
            If conn.State = 0 Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Sends only the company id. As in the other list methods, an empty result gives
            ' Nothing and errors are rethrown as a new Exception.
            strSql = "Execute usp_getAccountForTrialBal   " & intCompanyId
            DtAllAccount = ExecuteDataset(conn, CommandType.Text, strSql).Tables(0)

            If DtAllAccount.Rows.Count = 0 Then
                Return Nothing
            Else

            End If
            Return DtAllAccount
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


End Class
