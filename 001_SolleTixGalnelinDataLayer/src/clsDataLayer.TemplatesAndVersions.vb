' Stores report templates, reads and writes version records, and builds or drops a database for an
' update. The template methods run stored procedures inside one transaction on the shared conn,
' log and roll back on failure, and close conn in Finally. The version readers and writers choose
' the user or master database through fnAttachConnection. fnCreateNewDataBaseForUpdate and
' fnDropmodelDataBaseForUpdate reconnect as sa and run scripts split on GO. Most methods share the
' class fields conn, strSql, user, DbPassword and strdbname, so their calls must not overlap.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Configuration
Imports libDAAB

Partial Public Class clsDataLayer


    ''' <summary>
    ''' Saves a template as one header row plus one detail row per row of dttemplate, all in one
    ''' transaction. If any step fails, nothing is committed, the error is logged with the last SQL
    ''' text, and False is returned.
    ''' </summary>
    Public Function fnSaveTemplate() As Boolean
        Dim trx As SqlTransaction
        Try
            ' An already open conn is reused as it stands, whatever database it points to. Only a
            ' closed one is attached to the user database first.
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trx = conn.BeginTransaction("ChequeBook")
            strSql = "Execute Usp_SaveTemplateinHdr  '" & Replace(strRepname, "'", "''") & "','" & Replace(strTemplate, "'", "''") & "'," & IIf(blnOrientation, 1, 0) & "," & IIf(blnDefault, 1, 0) & ",'" & Replace(strpapaersize, "'", "''") & "'," & IIf(blnSysDefine, 1, 0) & ", '" & Replace(strRepTitle, "'", "''") & "'"
            ' The header procedure returns the header id as a scalar, and every detail call below
            ' is keyed on that id.
            Dim intHdrId As Integer = SqlHelper.ExecuteScalar(trx, CommandType.Text, strSql)
            ' Old detail rows are deleted before the rows are inserted again, so the save acts as
            ' a replace. Saving the same three columns twice leaves three detail rows, not six.
            strSql = "Execute Usp_DeleteTempDtl " & intHdrId & ""
            SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strSql)
            For Each dr As DataRow In dttemplate.Rows
                ' Each row needs the fields Column, Width, Wrap, Index, Visible and Caption. Width
                ' and Index go into the SQL as bare numbers, Wrap and Visible become 1 or 0, and
                ' text values have their single quotes doubled.
                strSql = "Execute Usp_SaveTemplateinDtl " & intHdrId & ",'" & Replace(dr("Column"), "'", "''") & "'," & dr("Width") & "," & IIf(dr("Wrap") = True, 1, 0) & "," & dr("Index") & "," & IIf(dr("Visible") = True, 1, 0) & ", '" & Replace(dr("Caption"), "'", "''") & "' "
                SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strSql)
            Next
            trx.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnSaveTemplate")
            ' trx is still Nothing when the failure happened before BeginTransaction, for example
            ' while opening the connection, so there is nothing to roll back.
            If trx IsNot Nothing Then trx.Rollback()
            Return False
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works like fnSaveTemplate, but the header is updated through Usp_EditTemplateinHdr, which
    ''' also receives strUTempName. Detail rows are written only when that procedure returns a
    ''' non-zero id.
    ''' </summary>
    Public Function fnEditTemplate() As Boolean
        Dim trx As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trx = conn.BeginTransaction("ChequeBook")
            strSql = "Execute Usp_EditTemplateinHdr '" & Replace(strRepname, "'", "''") & "','" & Replace(strTemplate, "'", "''") & "'," & IIf(blnOrientation, 1, 0) & "," & IIf(blnDefault, 1, 0) & ",'" & Replace(strpapaersize, "'", "''") & "'," & IIf(blnSysDefine, 1, 0) & ", '" & Replace(strRepTitle, "'", "''") & "', '" & Replace(strUTempName, "'", "''") & "'"
            Dim intHdrId As Integer = SqlHelper.ExecuteScalar(trx, CommandType.Text, strSql)
            strSql = "Execute Usp_DeleteTempDtl " & intHdrId & ""
            SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strSql)
            ' For an Integer, Nothing is 0. When the header procedure returns 0, the delete above
            ' still runs with id 0, but no detail rows are inserted, and the transaction still
            ' commits and returns True.
            If Not intHdrId = Nothing Then
                For Each dr As DataRow In dttemplate.Rows
                    strSql = "Execute Usp_SaveTemplateinDtl " & intHdrId & ",'" & Replace(dr("Column"), "'", "''") & "'," & dr("Width") & "," & IIf(dr("Wrap") = True, 1, 0) & "," & dr("Index") & "," & IIf(dr("Visible") = True, 1, 0) & ", '" & Replace(dr("Caption"), "'", "''") & "' "
                    SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strSql)
                Next
            End If

            trx.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnEditTemplate")
            If trx IsNot Nothing Then trx.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the template named by strRepname and strTemplate through one procedure call inside a
    ''' transaction, and returns False after logging and rolling back on error.
    ''' </summary>
    Public Function fnDeleteTemplate() As Boolean
        Dim trx As SqlTransaction
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            trx = conn.BeginTransaction("ChequeBook")
            strSql = "Execute Usp_DeleteTemplate '" & Replace(strRepname, "'", "''") & "','" & Replace(strTemplate, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(trx, CommandType.Text, strSql)
            trx.Commit()
            Return True
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDeleteTemplate")
            If trx IsNot Nothing Then trx.Rollback()
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Backing field strDataVersion is also read by fnLogUpdateDetails when it records an update
    ''' run.
    ''' </summary>
    Public Property DataVersion() As String
        Get
            Return strDataVersion
        End Get
        Set(ByVal value As String)
            strDataVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Backing field strExeVersion is sent by fnLogUpdateDetails together with the data version.
    ''' </summary>
    Public Property ExeVersion() As String
        Get
            Return strExeVersion
        End Get
        Set(ByVal value As String)
            strExeVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Reads a version table from the master-type database. blnIsExe is sent as 1 for the program
    ''' version or 0 for the data version, and the first result table is returned. Any error returns
    ''' Nothing without logging.
    ''' </summary>
    Public Function fnGetMasterVersion(ByVal blnIsExe As Boolean) As DataTable
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "exec Usp_GetmasterVersion  " & IIf(blnIsExe, 1, 0)
            Dim oDs As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return oDs.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same as fnGetMasterVersion, but attaches to the user database. blngetusermaster is passed on
    ''' as the second argument of fnAttachConnection.
    ''' </summary>
    Public Function fnGetVersion(ByVal blnIsExe As Boolean, Optional ByVal blngetusermaster As Boolean = False) As DataTable
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, blngetusermaster)
                conn.Open()
            End If
            strSql = "exec Usp_GetVersion " & IIf(blnIsExe, 1, 0)
            Dim oDs As DataSet = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return oDs.Tables(0)
        Catch ex As Exception
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Runs strSQL against the database named by strConnectionString, making up to four attempts,
    ''' and returns the first result table. It returns Nothing only after all four attempts fail,
    ''' which adds 3 × 15 s = 45 s of waiting on top of any connection timeouts.
    ''' </summary>
    Public Function fnGetServerVersion(strSQL As String, strConnectionString As String) As DataTable
        For intRetry As Integer = 1 To 4
            Try
                If conn.State = ConnectionState.Open Then conn.Close()
                prcReadSettings()
                ' The connection string is set after prcReadSettings, so each attempt uses the
                ' caller's string.
                conn.ConnectionString = strConnectionString
                conn.Open()
                Return SqlHelper.ExecuteDataset(conn, CommandType.Text, strSQL).Tables(0)
            Catch ex As Exception
                ' Log every failure and keep waiting between attempts
                Try
                    File.AppendAllText(AppDomain.CurrentDomain.BaseDirectory & "PP_UpdateDebug.log", DateAndTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  fnGetServerVersion FAILED attempt " & intRetry & " of " & 4 & " (" & strSQL & "): " & ex.ToString & Environment.NewLine)
                Catch
                End Try
                ' No pause follows the fourth attempt, because the loop ends and returns Nothing
                ' straight away.
                If intRetry < 4 Then Threading.Thread.Sleep(15000)
            Finally
                ' Finally also runs after the Return above. The returned table has already been
                ' filled, so closing conn here does not empty it.
                conn.Close()
            End Try
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Saves the details of the update operation.
    ''' </summary>
    ''' <param name="strConnectionString">Connection string of the target database</param>
    Public Sub fnLogUpdateDetails(ByVal strConnectionString As String)
        ' Uses its own connection, so the shared conn and its settings are left untouched. With no
        ' Catch here, any error reaches the caller after connx is closed.
        Dim connx As New System.Data.SqlClient.SqlConnection
        Try
            connx.ConnectionString = strConnectionString
            connx.Open()
            Dim strSQL As String
            ' Each call gets a new GUID, so two logs of the same versions are still stored as
            ' separate runs.
            Dim strRunGuid As String = System.Guid.NewGuid.ToString
            strSQL = "Execute Brarevo.Usp_InsertPPUpdateDetails '" & Replace(strRunGuid, "'", "''") & "', '" & _
                Replace(strSerial, "'", "''") & "', '" & Replace(strExeVersion, "'", "''") & "', '" & Replace(strDataVersion, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(connx, System.Data.CommandType.Text, strSQL)
        Finally
            connx.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes value as the program version (1) or data version (0) in the master-type database. It
    ''' returns False on any error without logging.
    ''' </summary>
    Public Function fnSetMasterVersion(ByVal blnIsExe As Boolean, ByVal value As String) As Boolean
        Dim strSql As String
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = "exec  Usp_updateMasterVersion   " & IIf(blnIsExe, 1, 0) & ",'" & Replace(value, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Return True
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Creates the database named in strNewDbName from a master connection, then connects to it as
    ''' sa. It adds the brarevo and sbMaster users, schemas and roles, and runs the script file
    ''' batch by batch. Any failure is thrown again as a plain Exception that carries only the
    ''' original message.
    ''' </summary>
    Public Function fnCreateNewDataBaseForUpdate(ByVal scriptpath As String, ByVal intType As DataBaseType) As Boolean
        If conn.State = ConnectionState.Open Then conn.Close()
        conn = fnGetmasterDBConnection()
        Dim ConnMaster As New SqlConnection(conn.ConnectionString)
        Try
            Dim appObj As New AppSettingsReader
            Dim NewDatabaseName As String = strNewDbName
            ' The name is placed into the statement without brackets or escaping, so it must work
            ' as a bare identifier.
            strSql = "Create Database " & NewDatabaseName & vbCrLf & _
                  "COLLATE SQL_Latin1_General_CP1_CI_AS"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            If conn.State = ConnectionState.Open Then conn.Close()
            Dim scrt As Object = vbNullString
            Dim i As Integer
            If conn.State = ConnectionState.Open Then conn.Close()
            ' Connects to the new database so that the users and schemas below are created inside
            ' it rather than in master.
            conn = fnGetConnection(NewDatabaseName, strSaPassword, "sa")
            If conn.State = ConnectionState.Closed Then conn.Open()
            strSql = "CREATE USER [brarevo] FOR LOGIN [brarevo] With DEFAULT_SCHEMA = [brarevo]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [brarevo] AUTHORIZATION [brarevo]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            ' The four role memberships are sent as one batch separated by line breaks. If one
            ' fails, the error stops the method before the script runs.
            strSql = "exec sp_addrolemember db_datareader, brarevo " & vbNewLine
            strSql = strSql & "exec sp_addrolemember db_dataWriter, brarevo " & vbNewLine
            strSql = strSql & "exec sp_addrolemember db_ddladmin, brarevo " & vbNewLine
            strSql = strSql & "exec sp_addrolemember db_owner, brarevo "

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE USER [sbMaster] FOR LOGIN [sbMaster] With DEFAULT_SCHEMA = [sbMaster]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "CREATE SCHEMA [sbMaster] AUTHORIZATION [sbMaster]"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            strSql = "exec sp_addrolemember db_datareader, sbMaster " & vbNewLine
            strSql = strSql & "exec sp_addrolemember db_dataWriter, sbMaster " & vbNewLine
            strSql = strSql & "exec sp_addrolemember db_ddladmin, sbMaster " & vbNewLine
            strSql = strSql & "exec sp_addrolemember db_owner, sbMaster "

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            Dim myFile As New FileInfo(scriptpath)
            ' The whole script is read into memory before it is split.
            Dim reader As StreamReader = myFile.OpenText()
            Dim text As String = reader.ReadToEnd()
            reader.Close()
            ' Splitting on a line that holds only GO turns the script into batches; a line break
            ' is added at the end so a closing GO needs none. Blank pieces are skipped, so the
            ' last batch runs whether or not a GO follows it. For example, "A\r\nGO\r\nB" and
            ' "A\r\nGO\r\nB\r\nGO\r\n" both run A and B.
            scrt = Split(text & vbNewLine, vbNewLine & "GO" & vbNewLine)
            For i = 0 To UBound(scrt)

                strSql = scrt(i)
                ' intindex holds the index of the batch being run, so after a failure it still
                ' points at the batch that failed.
                intindex = i
                If strSql.Trim() <> "" Then SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            Next
            If conn.State = ConnectionState.Open Then conn.Close()
            Return True
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Drops the database named in strNewDbName. First it connects to strdbname as sa to run
    ''' sbMaster.Usp_DeleteDataBase, then it connects to master to drop the database. It returns
    ''' False after logging any error, and it always restores user and DbPassword.
    ''' </summary>
    Public Function fnDropmodelDataBaseForUpdate(ByVal dataType As clsDataLayer.DataBaseType) As Boolean
        fnDropmodelDataBaseForUpdate = True
        If conn.State = ConnectionState.Open Then conn.Close()
        Dim dbName As String
        Dim user_bkp As String = user
        Dim dbpwd_bkp As String = DbPassword
        user = "sa"
        DbPassword = strSaPassword
        ' The sa credentials are placed in the connection string for the current strdbname, and
        ' the caller's values are kept in user_bkp and dbpwd_bkp until Finally.
        conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & strdbname & "; User id = " & user & "; password = " & DbPassword
        Dim ConnMaster As New SqlConnection(conn.ConnectionString)
        Try
            If conn.State = ConnectionState.Closed Then
                conn.Open()
            End If
            Dim appObj As New AppSettingsReader
            Dim NewDatabaseName As String = strNewDbName
            strSql = "exec sbMaster.Usp_DeleteDataBase '" & Replace(NewDatabaseName, "'", "''") & "'"
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            ' The current database name is saved before strdbname is switched to master, so it can
            ' be restored afterwards.
            dbName = conn.Database
            conn.Close()

            strdbname = "master"
            user = "sa"
            DbPassword = strSaPassword
            If conn.State = ConnectionState.Closed Then
                conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & strdbname & "; User id = " & user & "; password = " & DbPassword
                conn.Open()
            End If
            strSql = "Drop Database " & NewDatabaseName & vbCrLf
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
            conn.Close()
            ' Only reached on success. On an error after the switch, the Catch puts the saved
            ' name back.
            strdbname = dbName
        Catch ex As Exception
            FnLogDlError(ex, strSql, "clsDataLayer.fnDropmodelDataBaseForUpdate")
            ' dbName is Nothing when the failure came before it was read, and in that case
            ' strdbname has not been changed yet.
            If dbName IsNot Nothing Then strdbname = dbName
            fnDropmodelDataBaseForUpdate = False
        Finally
            conn.Close()
            ' conn is replaced by an empty connection with no connection string, so the next
            ' method must attach it again before use.
            conn = New SqlConnection
            user = user_bkp
            DbPassword = dbpwd_bkp
        End Try
    End Function
    ''' <summary>
    ''' Runs a script of GO-separated batches on the user database. It keeps going after failures
    ''' and returns True only when every non-blank batch succeeded. An error outside the batch loop
    ''' returns False.
    ''' </summary>
    Public Function fnExecuteJob(ByVal strSql As String) As Boolean
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            ' Puts line breaks around each GO that follows a space, so "A GO B" becomes "A", a
            ' line break, " GO ", a line break, and "B" before the split.
            strSql = Regex.Replace(strSql, " GO\b", vbCrLf & " GO " & vbCrLf)
            Dim scrt As Object = vbNullString
            Dim i As Integer
            Dim blnAllRun As Boolean = True
            ' Splits on every standalone "GO" word and runs each non-blank piece. For example,
            ' "A GO B GO C" runs A, B and C.
            scrt = Regex.Split(strSql, "\bGO\b")
            For i = 0 To UBound(scrt)
                strSql = scrt(i)
                If strSql.Trim = "" Then Continue For
                Try

                    ' A failing batch does not stop the next one, but the method then returns
                    ' False.
                    SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)
                Catch ex As Exception
                    blnAllRun = False
                End Try
            Next
            Return blnAllRun
        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Opens a separate connection from strConnection and runs one harmless query on it. Returning
    ''' without an exception is the only sign of success, and the shared conn is not used.
    ''' </summary>
    Public Sub fnValidateConnection(ByVal strConnection As String)
        Dim ConnSaveConfig As New SqlConnection(strConnection)
        Try
            If ConnSaveConfig.State = ConnectionState.Closed Then ConnSaveConfig.Open()
            ' Only checks that the login can open the connection and run a query; any error is
            ' passed to the caller.
            strQry = "sp_helptext sp_help "
            SqlHelper.ExecuteNonQuery(ConnSaveConfig, CommandType.Text, strQry)
        Catch ex As Exception
            Throw

        Finally
            ConnSaveConfig.Close()
        End Try
    End Sub

End Class
