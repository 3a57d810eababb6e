Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports System.Management
Imports System.ComponentModel
Imports System.Xml
Imports Ionic.Zip
Imports System.Runtime.InteropServices
Imports SolleTix.Galnelin.DataLayer
Imports System.Data.SqlClient

''' <summary>
''' Updates the application from a local zip or from a package downloaded from an update server, and
''' brings company databases up to the model schema. Each instance is bound to one database name.
''' The two Update... entry points build clsMaster and clsMasterModel instances and compare the
''' master's versions with the package's, which sets blnExeUpdate and blnDataUpdate. They then run a
''' fixed chain of steps (extract, back up the master, rebuild model databases, copy files, stamp
''' versions, log), each guarded by a running success flag, and they roll back versions and restore
''' the master backup when a step fails. Progress goes through setStatus, which needs Worker set
''' first and reports the instance itself, so a handler reads Message and UpdateStatusProp from it.
''' </summary>
Public Class clsBLUpdate
    ''' <summary>
    ''' Data-layer handle shared by many methods. Most of them replace it with a fresh instance for
    ''' strdbname, with or without the CompanyDb type, before use, so its target depends on the last
    ''' method that ran. The server-version readers use it as it stands.
    ''' </summary>
    Private clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer
#Region "Events"
    Public Event StatusChanged(ByVal sender As Object, ByVal e As EventArgs)
    Dim e As System.EventArgs = New System.EventArgs
#End Region
#Region "Member Variable"
    Private clsbackuprestore As clsBLDatabaseBackup
    ''' <summary>
    ''' Instances of this same class bound to the master and model databases. The Update... methods
    ''' create them fresh on each run; FnHasupdateWeb and FnCreateNewModelDb create clsMaster only
    ''' if it is still Nothing. Their private version fields are read directly, which Visual Basic
    ''' allows between instances of one class.
    ''' </summary>
    Private clsMaster As clsBLUpdate
    Private clsMasterModel As clsBLUpdate
    Private clsServer As clsBLUpdate
    Private blnAskForversion As Boolean = True 'if ther is no client database
    Private clsJob As clsBLJob
    ''' <summary>
    ''' Filled from app settings by prcReadSettings. server, user and DbPassword feed
    ''' fngetconnectionString; BackupPath and jobPath feed FnUpdateDatabase.
    ''' </summary>
    Private server, user, DbPassword, BackupPath, jobPath, strModelName As String
    ''' <summary>
    ''' Set to True by FnHasupdateLocal or FnHasupdateWeb when the package's database or exe version
    ''' differs from the master's. Nothing shown sets them back to False, so a True from an earlier
    ''' check stays for the life of the instance.
    ''' </summary>
    Private blnDataUpdate, blnExeUpdate As Boolean
    Private strServerDatabaseVersion, strServerExeVersion As String
    Private strMsg As String
    ''' <summary>
    ''' Last status passed to setStatus, read by the progress handler through UpdateStatusProp.
    ''' </summary>
    Private updateStatus As status
    ''' <summary>
    ''' The upper-case names below reuse the values of the first six members (CheckUpdate is 0
    ''' through CheckUpdateLocal at 5, None is 6), so an alias and its original compare equal.
    ''' </summary>
    Public Enum status
        CheckUpdate
        Download
        Extract
        Copy
        DatbaseUpdate
        CheckUpdateLocal
        None
        ' The names the update form uses (None is NONE already).
        CHECK_UPDATE = CheckUpdate
        CHECK_UPDATE_LOCAL = CheckUpdateLocal
        COPY_EXTRACTED_FILES = Copy
        DATABASE_UPDATE = DatbaseUpdate
        DOWNLOAD_ZIP = Download
        EXTRACT_UPDATE = Extract
    End Enum
    ''' <summary>
    ''' Process name checked for running instances; isAppliactionRunning reads it again from
    ''' settings on every call.
    ''' </summary>
    Private strProcessName As String
    ''' <summary>
    ''' True when the last update run found nothing to install. The failure branch checks it so that
    ''' a no-update run neither rolls back versions nor restores a backup.
    ''' </summary>
    Private blnNoUpdates As Boolean
    ''' <summary>
    ''' Must be set through Worker before any update method runs, because setStatus calls
    ''' ReportProgress on it; ReportProgress throws if the worker does not report progress.
    ''' </summary>
    Private bgWorker As System.ComponentModel.BackgroundWorker
#End Region
#Region "New"
    ''' <summary>
    ''' Binds the instance to strdbname as a company database. When clsDL.fnCheckDbExists returns
    ''' False, both versions are read at once and blnAskForversion is cleared, so FnHasupdateLocal
    ''' does not read them again. Otherwise exeVer and dbVer stay Nothing until something reads or
    ''' sets them.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb)
        clsDL.NewDbName = strdbname
        Me.strdbname = strdbname
        If Not clsDL.fnCheckDbExists() Then
            strdbVer = fnGetDataBaseVersion()
            strexeVer = fnGetExeVersion()
            blnAskForversion = False
        End If
    End Sub
    ''' <summary>
    ''' Reads the UpdateServerConnection setting. A missing key, any read error or an empty value
    ''' all fall through to the built-in connection string. The strConnectionString initializer
    ''' calls it, so every instance starts with this value.
    ''' </summary>
    Private Shared Function fnGetUpdateServerConnectionString() As String
        Try
            Dim s As New System.Configuration.AppSettingsReader
            Dim connStr As String = CStr(s.GetValue("UpdateServerConnection", GetType(System.String)))
            If connStr <> "" Then Return connStr
        Catch
        End Try
        Return "Data Source=tcp:sql-updates.example,1433;" &
                "Initial Catalog=sbsupport;User ID=<user-id>;Password=<password>;" &
                "Encrypt=True;Connection Timeout=60"
    End Function
    ''' <summary>
    ''' WebClient whose requests get a 600000 ms (ten-minute) timeout, plus the same read/write
    ''' timeout for HTTP requests, in place of the defaults; fnGetPackage downloads with it.
    ''' </summary>
    Private Class clsTimeoutWebClient
        Inherits WebClient
        Protected Overrides Function GetWebRequest(ByVal address As Uri) As WebRequest
            Dim result As WebRequest = MyBase.GetWebRequest(address)
            result.Timeout = 600000
            If TypeOf result Is HttpWebRequest Then
                CType(result, HttpWebRequest).ReadWriteTimeout = 600000
            End If
            Return result

        End Function

    End Class

#End Region
#Region "Properties"
    ''' <summary>
    ''' Evaluated once for each new instance. Setting ConnectionString points the server-version
    ''' reads and prcLogUpdateDetails at another server.
    ''' </summary>
    Private strConnectionString As String = fnGetUpdateServerConnectionString()
    Public Property ConnectionString() As String
        Get
            Return Me.strConnectionString
        End Get
        Set(ByVal Value As String)
            Me.strConnectionString = Value
        End Set
    End Property
    Private strdbname As String
    Public Property dbName() As String
        Get
            Return Me.strdbname
        End Get
        Set(ByVal Value As String)
            Me.strdbname = Value
        End Set
    End Property
    Private strexeVer As String
    Public Property exeVer() As String
        Get
            Return Me.strexeVer
        End Get
        Set(ByVal Value As String)
            Me.strexeVer = Value
        End Set
    End Property
    Private strdbVer As String
    Public Property dbVer() As String
        Get
            Return Me.strdbVer
        End Get
        Set(ByVal Value As String)
            Me.strdbVer = Value
        End Set
    End Property
    Public Property Message() As String
        Get
            Return Me.strMsg
        End Get
        Set(ByVal Value As String)
            Me.strMsg = Value
        End Set
    End Property
    Public Property UpdateStatusProp() As status
        Get
            Return Me.updateStatus
        End Get
        Set(ByVal Value As status)
            Me.updateStatus = Value
        End Set
    End Property
    Public Property Worker() As System.ComponentModel.BackgroundWorker
        Get
            Return Me.bgWorker
        End Get
        Set(value As System.ComponentModel.BackgroundWorker)
            Me.bgWorker = value
        End Set
    End Property

#End Region
#Region "Function Or Subs"
    ''' <summary>
    ''' Takes the first row's Value column from fnGetMasterVersion(True) and returns Nothing for a
    ''' null table or an empty one. The data layer is rebuilt for strdbname without the CompanyDb
    ''' type, unlike in fnGetExeVersion.
    ''' </summary>
    Function fnGetMasterExeVersion() As String

        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname)

        Dim dataTable As DataTable = New DataTable()

        dataTable = clsDL.fnGetMasterVersion(True)

        If dataTable Is Nothing Then

            Return Nothing

        ElseIf dataTable.Rows.Count = 0 Then

            Return Nothing

        Else

            Return dataTable.Rows(0)("Value").ToString()

        End If

    End Function

    ''' <summary>
    ''' Same pattern as fnGetMasterExeVersion with fnGetMasterVersion(False); it yields the database
    ''' version that fnDatabaseUpdatePresent and FnUpdateDatabase compare against and stamp.
    ''' </summary>
    Function fnGetMasterDataBaseVersion() As String
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname)
        Dim dataTable As DataTable = New DataTable
        dataTable = clsDL.fnGetMasterVersion(False)
        If dataTable Is Nothing Then
            Return Nothing
        ElseIf dataTable.Rows.Count = 0 Then
            Return Nothing
        Else
            Return dataTable.Rows(0)("Value").ToString()
        End If
    End Function

    ''' <summary>
    ''' Reads this database's own exe version through fnGetVersion(True, False) on a CompanyDb data
    ''' layer. It returns the first row's Value, or Nothing when no row comes back.
    ''' </summary>
    Function fnGetExeVersion() As String
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb)
        Dim dataTable As DataTable = New DataTable
        dataTable = clsDL.fnGetVersion(True, False)
        If dataTable Is Nothing Then
            Return Nothing
        ElseIf dataTable.Rows.Count = 0 Then
            Return Nothing
        Else
            Return dataTable.Rows(0)("Value").ToString()
        End If
    End Function

    ''' <summary>
    ''' Database-version counterpart of fnGetExeVersion, using fnGetVersion(False, False); the
    ''' constructor and FnHasupdateLocal use it to fill strdbVer.
    ''' </summary>
    Function fnGetDataBaseVersion() As String
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb)
        Dim dataTable As DataTable = New DataTable
        dataTable = clsDL.fnGetVersion(False, False)
        If dataTable Is Nothing Then
            Return Nothing
        ElseIf dataTable.Rows.Count = 0 Then
            Return Nothing
        Else
            Return dataTable.Rows(0)("Value").ToString()
        End If
    End Function

    ''' <summary>
    ''' Asks the update server, over strConnectionString, for the published exe version (procedure
    ''' argument 1). It uses clsDL as left by the constructor or the last method that rebuilt it.
    ''' </summary>
    Function fnGetServerExeVersion() As String
        Dim dataTable As DataTable = New DataTable
        dataTable = clsDL.fnGetServerVersion("exec Brarevo.Usp_GetVersion 1", strConnectionString)
        If dataTable Is Nothing Then
            Return Nothing
        ElseIf dataTable.Rows.Count = 0 Then
            Return Nothing
        Else
            Return dataTable.Rows(0)("Value").ToString()
        End If
    End Function

    ''' <summary>
    ''' Same query with argument 0, giving the published database version.
    ''' UpdateApplicationThroughWeb stores it in strServerDatabaseVersion and compares it with the
    ''' master's.
    ''' </summary>
    Function fnGetServerDataBaseVersion() As String
        Dim dataTable As DataTable = New DataTable
        dataTable = clsDL.fnGetServerVersion("exec Brarevo.Usp_GetVersion 0", strConnectionString)
        If dataTable Is Nothing Then
            Return Nothing
        ElseIf dataTable.Rows.Count = 0 Then
            Return Nothing
        Else
            Return dataTable.Rows(0)("Value").ToString()
        End If
    End Function

    ''' <summary>
    ''' exeVer changes in memory before the write, so later comparisons on this instance see the new
    ''' value even if the write returns False.
    ''' </summary>
    Function fnSetMasterExeVersion(ByVal strValue As String) As Boolean
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname)
        Me.exeVer = strValue
        Return clsDL.fnSetMasterVersion(True, strValue)
    End Function

    ''' <summary>
    ''' Sets the cached dbVer first, then writes the master database version. The rollback in the
    ''' Update... methods calls this with the value captured at the start.
    ''' </summary>
    Function fnSetMasterDataBaseVersion(ByVal strValue As String) As Boolean
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname)
        Me.dbVer = strValue
        Return clsDL.fnSetMasterVersion(False, strValue)
    End Function

    ''' <summary>
    ''' Company-database counterpart of fnSetMasterExeVersion. The cache and the database are
    ''' updated together, and the update methods' rollback rewrites both.
    ''' </summary>
    Function fnSetExeVersion(ByVal strValue As String) As Boolean
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb)
        Me.strexeVer = strValue
        Return clsDL.fnSetVersion(True, strValue)
    End Function

    Function fnSetDataBaseVersion(ByVal strValue As String) As Boolean
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb)
        Me.strdbVer = strValue
        Return clsDL.fnSetVersion(False, strValue)
    End Function

    ''' <summary>
    ''' Rebuilds a model database from the script at striptPath. The existence check runs against
    ''' the server's master catalogue for this instance's database name. When fnCheckDbExists
    ''' returns False, DBName is switched to SelsaraMaster and the model of intType is dropped
    ''' first. fnCreateNewDataBaseForUpdate runs either way, and its result is returned.
    ''' </summary>
    Function FnCreateNewModelDb(ByVal striptPath As String, ByVal intType As SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType) As Boolean
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer("master", SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb)
        Dim blnSuccess As Boolean
        clsDL.NewDbName = Me.strdbname
        If clsDL.fnCheckDbExists() = False Then
            If clsMaster Is Nothing Then
                clsMaster = New clsBLUpdate("selsaraMaster")
            End If
            clsDL.DBName = "SelsaraMaster"
            clsDL.fnDropmodelDataBaseForUpdate(intType)
        End If
        blnSuccess = clsDL.fnCreateNewDataBaseForUpdate(striptPath, intType)
        Return blnSuccess
    End Function

    ''' <summary>
    ''' True when the company version differs from the master version. Visual Basic treats Nothing
    ''' as an empty string in string comparison, so two missing versions count as equal and report
    ''' no update.
    ''' </summary>
    Function fnDatabaseUpdatePresent() As Boolean
        Dim strDbVersion As String = fnGetDataBaseVersion()
        Dim strMasterVersion As String = fnGetMasterDataBaseVersion()
        Return strDbVersion <> strMasterVersion
    End Function

    ''' <summary>
    ''' Upgrades one company database in place: backup, schema script, column-type sync, orphan
    ''' drops, job, then stamping the master's database version. A thrown error at any step lands in
    ''' the Catch, which logs it, shows it and restores the backup taken at the start.
    ''' </summary>
    Function FnUpdateDatabase(ByVal soure As String, ByVal destination As String) As Boolean
        Dim blnSuccess As Boolean = True
        Dim path As String
        Try
            prcReadSettings()
            path = BackupPath
            Dim bckupRes As New clsBLDatabaseBackup
            ' The job is built from the JobPath setting for destination at the start but runs only
            ' after all the schema steps have succeeded.
            Dim clsJob As New clsBLJob(jobPath, destination)
            ' The backup comes first so that the Catch has a file to restore. fnBackup writes the
            ' .bak location into path through its ByRef parameter.
            If Not fnBackup(path, destination) Then
                blnSuccess = False
                Throw New Exception("Unable To take backup : " + path)
            End If
            If blnSuccess Then
                Dim ar As New System.Configuration.AppSettingsReader
                ' The script is SchemaChanges.sql in the folder of the scriptPath setting; for
                ' example, a scriptPath of D:\App\Scripts\Copy_DB.sql gives
                ' D:\App\Scripts\SchemaChanges.sql.
                Dim Master As String = System.IO.Path.GetDirectoryName(CStr(ar.GetValue("scriptPath", GetType(System.String)))) & "\SchemaChanges.sql"
                ' The script runs before the type sync and the orphan drops, so the objects it
                ' creates or alters are already in place when both of those compare the database
                ' against PPModel.
                prcRunScript(Master, destination)
                ' Re-type columns in brarevo tables to match PPModel
                prcSyncColumnTypes(destination)
                ' Drop SPs/Views that no longer exist in PPModel
                prcDropOrphanedObjects(destination)
            End If

            ' A False from the job does not throw, so it skips the version stamp but does not
            ' restore the backup.
            If blnSuccess AndAlso Not clsJob.fnRunJob() Then
                blnSuccess = False
            End If
            If blnSuccess Then
                ' A fresh instance bound to destination makes the version write land on that
                ' database rather than on this instance's.
                Dim clsBL As New clsBLUpdate(destination)
                clsBL.fnSetDataBaseVersion(clsBL.fnGetMasterDataBaseVersion())
            End If
        Catch ex As Exception
            blnSuccess = False
            prcDebugLog("FnUpdateDatabase FAILED (" & destination & "): " & ex.ToString())
            MessageBox.Show(ex.Message)
            ' Restores from the path that fnBackup filled in. The restore result is not checked;
            ' the method returns False either way.
            Restore(path, destination)
        Finally
        End Try
        Return blnSuccess
    End Function
    ''' <summary>
    ''' Runs the same schema steps as FnUpdateDatabase but with no job, no version stamp and no
    ''' restore. The backup can be skipped with blnTakeBackUp. strSchemaFileOverride replaces the
    ''' default script only when it is non-empty and the file exists; otherwise the default applies
    ''' without notice. Any failure is logged, shown and returned as False.
    ''' </summary>
    Function FnUpdateDatabaseWithOutJob(ByVal soure As String, ByVal destination As String, Optional ByVal blnTakeBackUp As Boolean = True, Optional ByVal strSchemaFileOverride As String = "") As Boolean
        Dim blnSuccess As Boolean = True
        Dim clsDL As New clsDataLayer
        Dim path As String
        Try
            prcReadSettings()
            path = BackupPath
            Dim bckupRes As New clsBLDatabaseBackup
            If blnTakeBackUp AndAlso Not fnBackup(path, destination) Then
                blnSuccess = False
                Throw New Exception("Unable To take backup : " + path)
            End If
            If blnSuccess Then
                Dim ar As New System.Configuration.AppSettingsReader
                Dim Master As String = _
                    System.IO.Path.GetDirectoryName(CStr(ar.GetValue("scriptPath", GetType(System.String)))) & "\SchemaChanges.sql"
                ' An override that names a missing file is ignored, not reported; the log line
                ' below shows which script actually ran.
                If strSchemaFileOverride <> "" AndAlso IO.File.Exists(strSchemaFileOverride) Then
                    Master = strSchemaFileOverride
                End If
                prcDebugLog("Running schema script: " & Master & " on " & destination)
                prcRunScript(Master, destination)
                ' Re-type columns in brarevo tables to match PPModel
                prcSyncColumnTypes(destination)
                ' Drop SPs/Views that no longer exist in PPModel
                prcDropOrphanedObjects(destination)
            End If
        Catch ex As Exception
            blnSuccess = False
            prcDebugLog("FnUpdateDatabaseWithOutJob FAILED (" & destination & "): " & ex.ToString())
            MessageBox.Show(ex.Message)
        Finally

        End Try
        Return blnSuccess
    End Function
    ''' <summary>
    ''' The stray cleanup always runs first, even when the schema script is absent. A blank or
    ''' missing script path is logged and returned as success, so the update chain goes on. Only a
    ''' failing schema script returns False.
    ''' </summary>
    Function FnUpdateMasterDatabase(ByVal destination As String, _
            ByVal strMasterSchemaFile As String) As Boolean
        Dim blnSuccess As Boolean = True
        Try
            prcReadSettings()
            prcRunMasterStrayCleanup(destination, strMasterSchemaFile)
            If strMasterSchemaFile = "" OrElse Not File.Exists(strMasterSchemaFile) Then
                prcDebugLog("Master schema script not in update, skipped: " & strMasterSchemaFile)
                Return True
            End If
            prcDebugLog("Running master schema script: " & strMasterSchemaFile & " on " & destination)
            prcRunScript(strMasterSchemaFile, destination)
        Catch ex As Exception
            blnSuccess = False
            prcDebugLog("FnUpdateMasterDatabase FAILED (" & destination & "): " & ex.ToString())
            MessageBox.Show(ex.Message)
        End Try
        Return blnSuccess
    End Function
    ' Runs the SelsaraMaster stray-object cleanup sql in the update folder, if present.
    ' Failures are logged and swallowed so the main schema script still runs.
    Private Sub prcRunMasterStrayCleanup(ByVal destination As String, _
            ByVal strMasterSchemaFile As String)
        Dim strCleanupFile As String = ""
        Try
            ' The cleanup file is looked for beside the master schema script, in the same
            ' extracted PP_Database folder.
            strCleanupFile = Path.Combine( _
                Path.GetDirectoryName(strMasterSchemaFile), "SelsaraMaster_StrayCleanup.sql")
            If Not File.Exists(strCleanupFile) Then
                prcDebugLog("SelsaraMaster stray cleanup not in update, skipped: " & strCleanupFile)
                Return
            End If
            prcDebugLog("Running SelsaraMaster stray cleanup: " & strCleanupFile & " on " & destination)
            prcRunScript(strCleanupFile, destination)
            ' Confirm what survived
            Using conn As New SqlClient.SqlConnection(fngetconnectionString(destination))
                conn.Open()
                ' Counts the tables, procedures, views and functions left in schema brarevo. The
                ' number is only logged and does not affect the flow.
                Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.objects WHERE schema_id = SCHEMA_ID('brarevo') AND type IN ('U','P','V','FN','IF','TF')", conn)
                    prcDebugLog("SelsaraMaster stray cleanup done, brarevo objects left: " & Convert.ToString(cmd.ExecuteScalar()))
                End Using
            End Using
        Catch ex As Exception
            prcDebugLog("SelsaraMaster stray cleanup FAILED (" & destination & "), update continues: " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Only InvalidOperationException is caught, which AppSettingsReader.GetValue throws for a
    ''' missing key. A missing key therefore stops the reads that follow it (in the order Server,
    ''' User, password, ProcessName, BackupPath, JobPath), and those fields keep their earlier
    ''' values.
    ''' </summary>
    Private Sub prcReadSettings()
        Dim ar As New System.Configuration.AppSettingsReader
        Try
            server = CStr(ar.GetValue("Server", GetType(System.String)))
            user = CStr(ar.GetValue("User", GetType(System.String)))
            DbPassword = CStr(ar.GetValue("password", GetType(System.String)))
            strProcessName = CStr(ar.GetValue("ProcessName", GetType(System.String)))
            BackupPath = CStr(ar.GetValue("BackupPath", GetType(System.String)))
            jobPath = CStr(ar.GetValue("JobPath", GetType(System.String)))
        Catch ex As System.InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' Runs a SQL file as GO-separated batches over one connection to strTargetDb. A missing file
    ''' throws with its path. Each batch may take up to 300 seconds. The first failing batch stops
    ''' the run; earlier batches stay applied because no transaction wraps them.
    ''' </summary>
    Private Sub prcRunScript(ByVal strSchemaPath As String, ByVal strTargetDb As String)
        If Not File.Exists(strSchemaPath) Then
            Throw New Exception("SchemaChanges.sql not found: " & strSchemaPath)
        End If
        Dim sql As String = File.ReadAllText(strSchemaPath)
        ' Normalise bare \r to \n so the GO splitter catches \r-only line endings
        sql = System.Text.RegularExpressions.Regex.Replace(sql, "\r(?!\n)", Chr(10))
        ' Split on GO (word on its own line), handle \r\n and \n
        Dim strBatches() As String = System.Text.RegularExpressions.Regex.Split(
            sql, "\r?\nGO[ \t]*(?:\r?\n|$)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim strConnString As String = fngetconnectionString(strTargetDb)
        Using conn As New SqlClient.SqlConnection(strConnString)
            conn.Open()
            Dim n As Integer = 0
            For Each batch As String In strBatches
                ' n counts every piece, empty ones included, so the batch number in an error is
                ' the piece's position in the split file.
                n += 1
                Dim strTrimmed As String = batch.Trim()
                If String.IsNullOrEmpty(strTrimmed) Then Continue For
                Using cmd As New SqlClient.SqlCommand(strTrimmed, conn)
                    cmd.CommandTimeout = 300
                    Try
                        cmd.ExecuteNonQuery()
                    Catch ex As Exception
                        ' The new message keeps the batch number, the SQL Server error and at most
                        ' the first 500 characters of the failing batch.
                        Throw New Exception("Batch " & n & " failed." & vbCrLf &
                            "Error: " & ex.Message & vbCrLf &
                            "SQL: " & strTrimmed.Substring(0, Math.Min(500, strTrimmed.Length)))
                    End Try
                End Using
            Next
        End Using
    End Sub
    ' Alters column types in brarevo tables to match PPModel
    Private Sub prcSyncColumnTypes(ByVal strTargetDb As String)
        ' Keys are "table.column" and values are the type text from the query. If PPModel cannot
        ' be read, the method returns before it touches the target.
        Dim strMasterCols As New Dictionary(Of String, String)
        Try
            Using conn As New SqlClient.SqlConnection(fngetconnectionString("PPModel"))
                conn.Open()
                ' Describes each non-identity column of user tables in schema brarevo as a type
                ' text. nvarchar and nchar lengths are stored in bytes, so max_length 100 becomes
                ' nvarchar(50), and -1 becomes max. decimal and numeric get their precision and
                ' scale, for example decimal(18,2).
                Using cmd As New SqlClient.SqlCommand(
                    "SELECT t.name, c.name, " &
                    "CASE " &
                    " WHEN tp.name IN ('varchar','char')   THEN tp.name + '(' + CASE WHEN c.max_length=-1 THEN 'max' ELSE CAST(c.max_length AS varchar) END + ')' " &
                    " WHEN tp.name IN ('nvarchar','nchar')  THEN tp.name + '(' + CASE WHEN c.max_length=-1 THEN 'max' ELSE CAST(c.max_length/2 AS varchar) END + ')' " &
                    " WHEN tp.name IN ('decimal','numeric') THEN tp.name + '(' + CAST(c.precision AS varchar) + ',' + CAST(c.scale AS varchar) + ')' " &
                    " WHEN tp.name='varbinary'              THEN 'varbinary(' + CASE WHEN c.max_length=-1 THEN 'max' ELSE CAST(c.max_length AS varchar) END + ')' " &
                    " ELSE tp.name " &
                    "END " &
                    "FROM sys.tables t JOIN sys.columns c ON c.object_id=t.object_id " &
                    "JOIN sys.types tp ON c.user_type_id=tp.user_type_id " &
                    "WHERE t.schema_id=SCHEMA_ID('brarevo') AND t.is_ms_shipped=0 AND c.is_identity=0", conn)
                    Using r As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            strMasterCols(r.GetString(0) & "." & r.GetString(1)) = r.GetString(2)
                        End While
                    End Using
                End Using
            End Using
        Catch
            ' Returning here leaves the target database untouched; the caller goes on to
            ' prcDropOrphanedObjects.
            Return
        End Try
        Dim strTargetCols As New Dictionary(Of String, String)
        ' Errors on the target side are not caught here, so they reach the caller's Catch; in
        ' FnUpdateDatabase that Catch restores the backup.
        Using conn As New SqlClient.SqlConnection(fngetconnectionString(strTargetDb))
            conn.Open()
            Using cmd As New SqlClient.SqlCommand(
                "SELECT t.name, c.name, " &
                "CASE " &
                " WHEN tp.name IN ('varchar','char')   THEN tp.name + '(' + CASE WHEN c.max_length=-1 THEN 'max' ELSE CAST(c.max_length AS varchar) END + ')' " &
                " WHEN tp.name IN ('nvarchar','nchar')  THEN tp.name + '(' + CASE WHEN c.max_length=-1 THEN 'max' ELSE CAST(c.max_length/2 AS varchar) END + ')' " &
                " WHEN tp.name IN ('decimal','numeric') THEN tp.name + '(' + CAST(c.precision AS varchar) + ',' + CAST(c.scale AS varchar) + ')' " &
                " WHEN tp.name='varbinary'              THEN 'varbinary(' + CASE WHEN c.max_length=-1 THEN 'max' ELSE CAST(c.max_length AS varchar) END + ')' " &
                " ELSE tp.name " &
                "END " &
                "FROM sys.tables t JOIN sys.columns c ON c.object_id=t.object_id " &
                "JOIN sys.types tp ON c.user_type_id=tp.user_type_id " &
                "WHERE t.schema_id=SCHEMA_ID('brarevo') AND t.is_ms_shipped=0 AND c.is_identity=0", conn)
                ' The reader is closed before any ALTER runs, because a SqlConnection carries only
                ' one open reader by default.
                Using r As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        strTargetCols(r.GetString(0) & "." & r.GetString(1)) = r.GetString(2)
                    End While
                End Using
            End Using
            ' Only columns present in both databases whose type text differs are altered. Columns
            ' missing on either side are neither added nor dropped.
            For Each kv As KeyValuePair(Of String, String) In strMasterCols
                If strTargetCols.ContainsKey(kv.Key) Then
                    If strTargetCols(kv.Key) <> kv.Value Then
                        Dim strTbl As String = kv.Key.Split("."c)(0)
                        Dim strCol As String = kv.Key.Split("."c)(1)
                        ' Names are bracket-quoted with ] doubled. Every altered column is
                        ' declared NULL, whatever its nullability was before.
                        Dim strSql As String = "ALTER TABLE brarevo.[" & strTbl.Replace("]", "]]") &
                            "] ALTER COLUMN [" & strCol.Replace("]", "]]") & "] " & kv.Value & " NULL"
                        Using cmd As New SqlClient.SqlCommand(strSql, conn)
                            cmd.CommandTimeout = 300
                            ' A failing ALTER, for example one whose existing data does not fit
                            ' the new type, is swallowed and the loop moves on to the next column.
                            Try
                                cmd.ExecuteNonQuery()
                            Catch
                            End Try
                        End Using
                    End If
                End If
            Next
        End Using
    End Sub
    ' Drops SPs/views/functions that exist in the company DB but not in PPModel
    Private Sub prcDropOrphanedObjects(ByVal strTargetDb As String)
        ' Names are trimmed and lowercased, so matching is case-insensitive and ignores object
        ' type: a PPModel view named x keeps a target procedure named X.
        Dim strMasterNames As New HashSet(Of String)
        Try
            Using conn As New SqlClient.SqlConnection(fngetconnectionString("PPModel"))
                conn.Open()
                Using cmd As New SqlClient.SqlCommand(
                    "SELECT o.name, o.type " & _
                    "FROM sys.objects o " & _
                    "WHERE o.schema_id=SCHEMA_ID('brarevo') " & _
                    "AND o.type IN ('P','V','FN','IF','TF') " & _
                    "AND o.is_ms_shipped=0", conn)
                    Using r As SqlClient.SqlDataReader = cmd.ExecuteReader()
                        While r.Read()
                            strMasterNames.Add(r.GetString(0).Trim().ToLowerInvariant())
                        End While
                    End Using
                End Using
            End Using
        Catch
            ' If PPModel is unreachable, nothing is dropped.
            Return
        End Try
        Using conn As New SqlClient.SqlConnection(fngetconnectionString(strTargetDb))
            conn.Open()
            ' The drop statements are collected first and run after the reader closes, because the
            ' same connection cannot run commands while a reader is open.
            Dim lstDrops As New List(Of String)
            Using cmd As New SqlClient.SqlCommand(
                "SELECT o.name, o.type " & _
                "FROM sys.objects o " & _
                "WHERE o.schema_id=SCHEMA_ID('brarevo') " & _
                "AND o.type IN ('P','V','FN','IF','TF') " & _
                "AND o.is_ms_shipped=0", conn)
                Using r As SqlClient.SqlDataReader = cmd.ExecuteReader()
                    While r.Read()
                        Dim strName As String = r.GetString(0).Trim()
                        Dim strType As String = r.GetString(1).Trim()
                        If Not strMasterNames.Contains(strName.ToLowerInvariant()) Then
                            Dim strTypeName As String
                            ' The type code picks the DROP keyword. IF and TF objects are
                            ' table-valued functions and are dropped with DROP FUNCTION, like FN.
                            Select Case strType
                                Case "P" : strTypeName = "PROCEDURE"
                                Case "V" : strTypeName = "VIEW"
                                Case "FN", "IF", "TF" : strTypeName = "FUNCTION"
                                Case Else : strTypeName = ""
                            End Select
                            If strTypeName <> "" Then
                                lstDrops.Add("DROP " & strTypeName & " brarevo.[" & strName.Replace("]", "]]") & "]")
                            End If
                        End If
                    End While
                End Using
            End Using
            For Each strDropSql As String In lstDrops
                Using cmd As New SqlClient.SqlCommand(strDropSql, conn)
                    cmd.CommandTimeout = 60
                    ' Each drop may take up to 60 seconds. A failure, for example one caused by a
                    ' dependent object, is ignored.
                    Try
                        cmd.ExecuteNonQuery()
                    Catch
                    End Try
                End Using
            Next
        End Using
    End Sub
    ''' <summary>
    ''' Builds a SQL Server login connection string for strdatabasename. server, user and DbPassword
    ''' are first handed to fnGetLoginDtl on a data layer bound to selsaraMaster, and the string
    ''' uses whatever values the fields hold after that call, normally those loaded by
    ''' prcReadSettings.
    ''' </summary>
    Private Function fngetconnectionString(ByVal strdatabasename As String) As String
        Dim conn As String
        Dim clsDL As New clsDataLayer("selsaraMaster")
        clsDL.fnGetLoginDtl(strdatabasename, user, DbPassword, server)
        conn = "Data Source = " & server & "; Initial Catalog = " & strdatabasename & "; User id = " & user & "; password = " & DbPassword
        Return conn
    End Function
    ''' <summary>
    ''' Installs an update from a local zip. It snapshots versions, checks the database user,
    ''' extracts, reads the package versions from Jobs.xml, backs up the master, runs the database
    ''' steps when blnDataUpdate is set, waits for the application to close, copies files, stamps
    ''' versions, logs and shows the update log. It returns False when there is no update or when
    ''' any step fails.
    ''' </summary>
    Public Function UpdateApplicationThroughLocal(ByVal strPath As String, ByVal strExtractionPath As String, _
                                   ByVal strApplicationPath As String) As Boolean
        Dim clsDL As New clsDataLayer
        blnNoUpdates = False

        Dim strLocalExeVersion, strLocalDatabaseVersion As String
        Dim strMasterExeVersion, strMasterDatabaseVersion As String
        ' Declared as Object but only ever holds a Boolean; the If and And tests below treat it as
        ' one.
        Dim blnFlag As Object = True
        Dim path As String = ""
        ' Captured before anything changes, so the failure branch can write them back.
        strLocalExeVersion = Me.strexeVer
        strLocalDatabaseVersion = Me.strdbVer
        setStatus("Starting update...", status.DatbaseUpdate)
        ' Each run gets new master and model instances. Their constructors read versions only when
        ' fnCheckDbExists returned False for them.
        clsMaster = New clsBLUpdate("Sbymaster")
        clsMasterModel = New clsBLUpdate("SelsaraModel")
        strMasterExeVersion = clsMaster.exeVer
        strMasterDatabaseVersion = clsMaster.dbVer

        setStatus("Checking For database user...", status.DatbaseUpdate)
        If clsDL.UpdateDBWithUser = False Then
            ' Passing updateStatus keeps the current status and changes only the message.
            setStatus("Unable to Set database user...", updateStatus)
            blnFlag = False
        End If

        setStatus("Extracting update...", status.Extract)
        If Not fnExtractFromZip(strPath, strExtractionPath) Then
            setStatus("Unable to extract update...", updateStatus)
            blnFlag = False
        End If

        setStatus("Checking For Update...", status.CheckUpdateLocal)
        If blnFlag Then
            ' The package versions come from Jobs.xml inside the extracted Personal_Pack. The job
            ' gets no database yet; DBName is set just before its master script runs.
            clsJob = New clsBLJob(strExtractionPath + "\Personal_Pack\Jobs.xml", Nothing)
            ' No difference from the master's versions means nothing to install. blnNoUpdates
            ' makes the final branch skip rollback.
            If Not FnHasupdateLocal(clsJob) Then
                setStatus("There is no update...", status.None)
                blnFlag = False
                blnNoUpdates = True
            End If
            If blnFlag Then
                strServerExeVersion = clsJob.ExeVersion
                strServerDatabaseVersion = clsJob.DatabaseVersion
            End If
        End If

        If blnFlag Then
            setStatus("Taking backup of database...", status.None)
            ' path receives the .bak location through ByRef. It stays "" when this step is never
            ' reached, and the final branch relies on that to skip the restore.
            If Not fnBackup(path, "selsaraMaster") Then
                setStatus("Unable to backup database...", status.None)
                blnFlag = False
            End If
        End If

        ' Database steps run only when the package's database version differs. The order is:
        ' rebuild the master model from Master_DB.sql, apply MasterSchemaChanges.sql to the
        ' master, run the job's master script, then rebuild the company model from Copy_DB.sql.
        ' Each step is skipped once one has failed.
        If blnFlag And blnDataUpdate Then
            setStatus("Updating master database...", status.DatbaseUpdate)
            ' Called on clsMasterModel, so the existence check and creation use that instance's
            ' database name.
            If Not clsMasterModel.FnCreateNewModelDb(strExtractionPath + "\Personal_Pack\PP_Database\Master_DB.sql", _
              SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.MasterDb) Then
                blnFlag = False
                setStatus("Unable to Update master database...", status.None)
            End If

            If blnFlag Then
                setStatus("Updating master database...", status.DatbaseUpdate)
                If Not clsMaster.FnUpdateMasterDatabase(clsMaster.dbName, strExtractionPath & "\Personal_Pack\PP_Database\MasterSchemaChanges.sql") Then
                    blnFlag = False
                    setStatus("Unable to Update master database...", status.None)
                End If
            End If

            If blnFlag And blnDataUpdate Then
                If blnFlag Then
                    setStatus("Executing Database script...", status.DatbaseUpdate)
                    clsJob.DBName = "selsaraMaster"
                    If Not clsJob.fnRunMasterScript() Then
                        blnFlag = False
                        setStatus("Unable to execute Database script...", status.None)
                    End If
                End If
            End If

            If blnFlag Then
                setStatus("Updating model database...", status.DatbaseUpdate)
                If Not FnCreateNewModelDb(strExtractionPath + "\Personal_Pack\PP_Database\Copy_DB.sql", _
                   SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb) Then
                    blnFlag = False
                    setStatus("Unable to Update model database...", status.None)
                End If
            End If
        End If

        If blnFlag Then
' Retry loop target. Each Retry checks the process list again; Cancel clears blnFlag. The loop
' ends only when no process with the configured name is running or the user cancels.
CheckForRunningApp:
            setStatus("Checking for application running...", status.Copy)
            If isAppliactionRunning() Then
                setStatus("Instance of application is running please close application...", status.None)
                ' strMsg holds the text that setStatus has just set, so the dialog shows the
                ' close-the-application message.
                If MessageBox.Show(strMsg, "Information", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Retry Then
                    GoTo CheckForRunningApp
                Else
                    setStatus("Unable to copy update...", status.None)
                    blnFlag = False
                End If
            End If
        End If

        If blnFlag Then
            setStatus("Copy Update...", status.Copy)
            ' strApplicationPath must end with a separator because "Personal_Pack\" is appended
            ' directly. Existing files are overwritten.
            If Not fnCopyDirectory(strExtractionPath + "\Personal_Pack\", strApplicationPath + "Personal_Pack\", True) Then
                blnFlag = False
                setStatus("Unable to copy update...", status.None)
            End If
        End If

        ' Only the parts that were updated get new versions. The database version is written
        ' before the exe version here.
        If blnFlag Then
            If blnDataUpdate Then
                If Not fnSetDataBaseVersion(strServerDatabaseVersion) Then
                    blnFlag = False
                    setStatus("Unable to set database version...", status.None)
                End If
            End If
            If blnExeUpdate Then
                setStatus("Updating exe version...", status.DatbaseUpdate)
                If Not fnSetExeVersion(strServerExeVersion) Then
                    blnFlag = False
                    setStatus("Unable to set model exe version...", status.None)
                End If
            End If
        End If

        If blnFlag Then
            setStatus("Updating database version...", status.DatbaseUpdate)
            If blnExeUpdate Then
                ' The results of these master writes are not checked in this method.
                clsMaster.fnSetMasterExeVersion(strServerExeVersion)
            End If
            If blnDataUpdate Then
                clsMaster.fnSetMasterDataBaseVersion(strServerDatabaseVersion)
            End If
        End If

        If blnFlag Then
            setStatus("Logging update details...", status.DatbaseUpdate)
            ' Called on clsMaster, so the serials are read from the master database and logged to
            ' the update server over strConnectionString.
            clsMaster.prcLogUpdateDetails(strServerDatabaseVersion, strServerExeVersion)
        End If

        If blnFlag Then
            strMsg = "Application Updated"
            If blnDataUpdate Then
                ' Company databases are not migrated here; the message says they are updated when
                ' each one is selected.
                strMsg += vbCrLf & "Database will be updated when Database is selected in application"
            End If
            setStatus(strMsg, status.None)
            prcShowUpdateLog(strApplicationPath)
        ElseIf blnNoUpdates = False Then
            ' Keeps the failure text, since the setStatus calls below overwrite strMsg; it is put
            ' back at the end so the caller reads the original failure.
            Dim strMsgTemp = strMsg
            setStatus(strMsgTemp & vbCrLf & "Restoring Previous State...", status.None)
            ' The rollback writes back the versions captured at the start, whether or not the
            ' matching steps ran.
            fnSetDataBaseVersion(strLocalDatabaseVersion)
            fnSetExeVersion(strLocalExeVersion)
            clsMaster.fnSetMasterDataBaseVersion(strMasterDatabaseVersion)
            clsMaster.fnSetMasterExeVersion(strMasterExeVersion)
            ' path is non-empty only after fnBackup has returned normally.
            If path <> "" Then
                setStatus("Restoring master Database...", status.None)
                If Not Restore(path, "selsaraMaster") Then
                    setStatus("Restoring master Database failed...", status.None)
                End If
            Else
                prcDebugLog("Restore skipped: update failed before backup was taken, nothing to restore")
            End If
            strMsg = strMsgTemp
        End If
        Return blnFlag
    End Function

    ''' <summary>
    ''' Web variant. It reads the published versions from the update server, downloads V.zip for exe
    ''' version V, extracts it, then checks the database user and runs the same backup, database,
    ''' copy, stamp and log steps as the local path. Exceptions are logged and rethrown carrying
    ''' only the original message, and no rollback runs on that path.
    ''' </summary>
    Public Function UpdateApplicationThroughWeb(ByVal strUpdatePath As String, ByVal strDownloadPath As String, _
                                   ByVal strExtractionPath As String, ByVal strApplicationPath As String) As Boolean
        Dim clsDL As New clsDataLayer
        blnNoUpdates = False

        Dim strLocalExeVersion, strLocalDatabaseVersion As String
        Dim strMasterExeVersion, strMasterDatabaseVersion As String
        Dim blnFlag As Object = True
        Dim strUpdateUrl As String
        Dim path As String = ""
        strLocalExeVersion = Me.strexeVer
        strLocalDatabaseVersion = Me.strdbVer
        Try
            setStatus("Retrieving Update version...", status.CheckUpdate)
            strServerExeVersion = Me.fnGetServerExeVersion()
            strServerDatabaseVersion = Me.fnGetServerDataBaseVersion()
            ' strUpdatePath is concatenated directly, so it must end with its separator; a
            ' published exe version V gives strUpdatePath & "V.zip".
            strUpdateUrl = strUpdatePath + strServerExeVersion + ".zip"
            clsMaster = New clsBLUpdate("Sbymaster")
            clsMasterModel = New clsBLUpdate("SelsaraModel")
            strMasterExeVersion = clsMaster.exeVer
            strMasterDatabaseVersion = clsMaster.dbVer
            ' blnFlag is still True at this point, so the test holds exactly when FnHasupdateWeb
            ' returns False, which marks a no-update run.
            If blnFlag <> Me.FnHasupdateWeb() Then
                blnNoUpdates = True
                blnFlag = False
            End If

            If blnFlag Then
                setStatus("Downloading Update...", status.Download)
                If Not Directory.Exists(strDownloadPath) Then
                    Directory.CreateDirectory(strDownloadPath)
                End If
                ' strDownloadPath is joined directly to fngetFileName, so it needs a trailing
                ' separator.
                If Not fnGetPackage(strUpdateUrl, strDownloadPath & fngetFileName()) Then
                    ' strMsg still holds fnGetPackage's failure text, which is appended to the
                    ' status here.
                    setStatus("Unable to download update..." & vbCrLf & strMsg, status.Download)
                    blnFlag = False
                End If
            End If

            If blnFlag Then
                setStatus("Extracting update...", status.Extract)
                If Not fnExtractFromZip(strDownloadPath & fngetFileName(), strExtractionPath) Then
                    setStatus("Unable to extract update...", status.None)
                    blnFlag = False
                End If
            End If

            If blnFlag Then
                setStatus("Checking For database user...", status.DatbaseUpdate)
                If clsDL.UpdateDBWithUser = False Then
                    setStatus("Unable to Set database user...", updateStatus)
                    blnFlag = False
                End If
            End If

            If blnFlag Then
                setStatus("Taking backup of database...", status.None)
                If Not fnBackup(path, "selsaraMaster") Then
                    setStatus("Unable to backup database...", status.None)
                    blnFlag = False
                End If
            End If

            If blnFlag And blnDataUpdate Then
                setStatus("Updating master database...", status.DatbaseUpdate)
                If Not clsMasterModel.FnCreateNewModelDb(strExtractionPath + "\Personal_Pack\PP_Database\Master_DB.sql", _
                  SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.MasterDb) Then
                    blnFlag = False
                    setStatus("Unable to Update master database...", status.None)
                End If

                If blnFlag Then
                    setStatus("Updating master database...", status.DatbaseUpdate)
                    If Not clsMaster.FnUpdateMasterDatabase(clsMaster.dbName, strExtractionPath & "\Personal_Pack\PP_Database\MasterSchemaChanges.sql") Then
                        blnFlag = False
                        setStatus("Unable to Update master database...", status.None)
                    End If
                End If

                If blnFlag And blnDataUpdate Then
                    setStatus("Executing database script...", status.DatbaseUpdate)
                    ' Unlike the local path, the job is created here with the master database name
                    ' and Jobs.xml from the freshly extracted package.
                    clsJob = New clsBLJob(strExtractionPath + "\Personal_Pack\Jobs.xml", "selsaraMaster")
                    If Not clsJob.fnRunMasterScript() Then
                        blnFlag = False
                        setStatus("Unable to execute database script...", status.None)
                    End If
                End If

                If blnFlag Then
                    setStatus("Updating model database...", status.DatbaseUpdate)
                    If Not FnCreateNewModelDb(strExtractionPath + "\Personal_Pack\PP_Database\Copy_DB.sql", _
                       SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb) Then
                        blnFlag = False
                        setStatus("Unable to update model database...", status.None)
                    End If
                End If
            End If

            If blnFlag Then
CheckForRunningApp:
                setStatus("Checking for application running...", status.Copy)
                If isAppliactionRunning() Then
                    setStatus("instance of application is running please close application...", status.None)
                    If MessageBox.Show(strMsg, "Information", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Retry Then
                        GoTo CheckForRunningApp
                    Else
                        setStatus("Unable to copy update...", status.None)
                        blnFlag = False
                    End If
                End If
            End If

            If blnFlag Then
                setStatus("Copy update...", status.Copy)
                If Not fnCopyDirectory(strExtractionPath + "\Personal_Pack\", strApplicationPath + "Personal_Pack\", True) Then
                    blnFlag = False
                    setStatus("Unable to copy update...", status.None)
                End If
            End If

            ' Here the exe version is written before the database version, and the master writes
            ' below are checked. A failed write sends the run into rollback.
            If blnFlag Then
                If blnExeUpdate Then
                    setStatus("Updating database version...", status.DatbaseUpdate)
                    If Not fnSetExeVersion(strServerExeVersion) Then
                        blnFlag = False
                        setStatus("Unable to set model exe version...", status.None)
                    End If
                End If
                If blnDataUpdate Then
                    If Not fnSetDataBaseVersion(strServerDatabaseVersion) Then
                        blnFlag = False
                        setStatus("Unable to set database version...", status.None)
                    End If
                End If
            End If

            If blnFlag Then
                setStatus("Updating master database...", status.DatbaseUpdate)
                If blnExeUpdate Then
                    If Not clsMaster.fnSetMasterExeVersion(strServerExeVersion) Then
                        setStatus("Unable to update exe version...", status.DatbaseUpdate)
                        blnFlag = False
                    End If
                End If
                If blnDataUpdate Then
                    If Not clsMaster.fnSetMasterDataBaseVersion(strServerDatabaseVersion) Then
                        setStatus("Unable to update database version...", status.DatbaseUpdate)
                        blnFlag = False
                    End If
                End If
            End If

            If blnFlag Then
                setStatus("Logging update details...", status.DatbaseUpdate)
                clsMaster.prcLogUpdateDetails(strServerDatabaseVersion, strServerExeVersion)
            End If

            If blnFlag Then
                strMsg = "Application Updated"
                If blnDataUpdate Then
                    strMsg += vbCrLf & "Database will be updated when Database is selected in application"
                End If
                setStatus(strMsg, status.None)
                prcShowUpdateLog(strApplicationPath)
            ElseIf blnNoUpdates = False Then
                ' Saved because the setStatus calls below replace strMsg; put back at the end for
                ' the caller.
                Dim strMsgTemp = strMsg
                setStatus(strMsgTemp & vbCrLf & "Restoring previous state...", status.None)
                fnSetDataBaseVersion(strLocalDatabaseVersion)
                fnSetExeVersion(strLocalExeVersion)
                clsMaster.fnSetMasterDataBaseVersion(strMasterDatabaseVersion)
                clsMaster.fnSetMasterExeVersion(strMasterExeVersion)
                If path <> "" Then
                    setStatus("Restoring master database...", status.None)
                    If Not Restore(path, "selsaraMaster") Then
                        setStatus("Restoring master database failed...", status.None)
                    End If
                Else
                    prcDebugLog("Restore skipped: update failed before backup was taken, nothing to restore")
                End If
                strMsg = strMsgTemp
            End If
        Catch ex As Exception
            prcDebugLog("UpdateApplicationThroughWeb EXCEPTION: " & ex.ToString())
            ' Only the message survives in the rethrown exception; the full detail is in the debug
            ' log.
            Throw New Exception(ex.Message)
        End Try
        Return blnFlag
    End Function
#Region "External dlls"
    ''' <summary>
    ''' Copies the zip into a fresh Temp subfolder of the extraction path and reads that copy. It
    ''' checks that every entry lands inside strExtractpath before it deletes the old Personal_Pack
    ''' and extracts. Any failure is logged and returns False; a rejected entry leaves the old
    ''' Personal_Pack in place.
    ''' </summary>
    Private Function fnExtractFromZip(ByVal strZipFilePath As String, ByVal strExtractpath As String) As Boolean
        Dim strTempDirPath As String
        Try
            strTempDirPath = strExtractpath + "\Temp"
            If Directory.Exists(strTempDirPath) Then
                ' Temp is recreated empty on every call, so only the current copy is read.
                Directory.Delete(strTempDirPath, True)
            End If
            Directory.CreateDirectory(strTempDirPath)
            strTempDirPath = strTempDirPath + "\" + Path.GetFileName(strZipFilePath)
            File.Copy(strZipFilePath, strTempDirPath, True)
            Dim zip As ZipFile = ZipFile.Read(strTempDirPath)
            For Each entry As ZipEntry In zip
                If Not fnIsInsideFolder(strExtractpath, entry.FileName) Then
                    Throw New Exception("Zip entry outside extraction folder: " & entry.FileName)
                End If
            Next
            If Directory.Exists(strExtractpath + "\Personal_Pack") Then
                Directory.Delete(strExtractpath + "\Personal_Pack", True)
            End If
            zip.ExtractAll(strExtractpath)
            ' The temporary copy is removed only when the original zip still exists at its path.
            If File.Exists(strZipFilePath) Then
                File.Delete(strTempDirPath)
            End If
            Return True
        Catch ex As Exception
            prcDebugLog("Extract FAILED (" & strZipFilePath & "): " & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the entry name against the base folder and checks the prefix. With base C:\U,
    ''' "..\x.dll" resolves to C:\x.dll and is rejected, while "Personal_Pack\a.dll" gives
    ''' C:\U\Personal_Pack\a.dll and passes. The trailing separator stops C:\U from accepting
    ''' C:\U2\a.dll. An empty base means the current directory.
    ''' </summary>
    Private Shared Function fnIsInsideFolder(ByVal strBase As String, ByVal strEntryName As String) As Boolean
        Dim strRoot As String = Path.GetFullPath(If(String.IsNullOrEmpty(strBase), ".", strBase))
        If Not strRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            strRoot &= Path.DirectorySeparatorChar
        End If
        Dim strTarget As String = Path.GetFullPath(Path.Combine(strRoot, strEntryName))
        Return strTarget.StartsWith(strRoot, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Copies a directory tree recursively, adding trailing backslashes to both paths. A missing
    ''' source copies nothing and returns True. Any exception or failed subfolder returns False, and
    ''' files already copied stay in place.
    ''' </summary>
    Private Function fnCopyDirectory(ByVal SourcePath As String, ByVal DestinationPath As String, _
                                     ByVal overwriteexisting As Boolean) As Boolean
        Try
            SourcePath = CStr(IIf(SourcePath.EndsWith("\"), SourcePath, SourcePath + "\"))
            DestinationPath = CStr(IIf(DestinationPath.EndsWith("\"), DestinationPath, DestinationPath + "\"))
            If Directory.Exists(SourcePath) Then
                If Directory.Exists(DestinationPath) = False Then
                    Directory.CreateDirectory(DestinationPath)
                End If
                For Each fls In Directory.GetFiles(SourcePath)
                    Dim flinfo As New FileInfo(fls)

                    flinfo.CopyTo(DestinationPath & flinfo.Name, overwriteexisting)
                Next
                For Each sbdir In Directory.GetDirectories(SourcePath)
                    Dim dirinfo As New DirectoryInfo(sbdir)
                    If Not fnCopyDirectory(sbdir, DestinationPath & dirinfo.Name, overwriteexisting) Then
                        Return False
                    End If
                Next
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Compares the master's cached versions, not this instance's, with the versions named in
    ''' Jobs.xml. Each difference sets its own flag, and both can be set.
    ''' </summary>
    Private Function FnHasupdateLocal(ByVal clsjob As clsBLJob) As Boolean
        Dim blnFlag As Boolean
        ' This instance's cached versions are read here when the constructor did not read them.
        If blnAskForversion Then
            strdbVer = fnGetDataBaseVersion()
            strexeVer = fnGetExeVersion()
        End If
        If clsMaster.strexeVer <> clsjob.ExeVersion Then
            blnFlag = True
            blnExeUpdate = True
        End If
        If clsMaster.strdbVer <> clsjob.DatabaseVersion Then
            blnFlag = True
            blnDataUpdate = True
        End If
        Return blnFlag
    End Function
#End Region
#Region "Web"
    ''' <summary>
    ''' Matches the file name at the end of the download URL. It depends on strServerExeVersion, so
    ''' it is valid only after the server version has been read.
    ''' </summary>
    Private Function fngetFileName() As String
        Return strServerExeVersion + ".zip"
    End Function
    ''' <summary>
    ''' Downloads sRemoteUrl to sPath with the long-timeout client and logs the size on success. On
    ''' failure it puts the reason in strMsg, which UpdateApplicationThroughWeb appends to its
    ''' status.
    ''' </summary>
    Public Function fnGetPackage(ByVal sRemoteUrl As String, ByVal sPath As String) As Boolean
        Dim wc As New clsTimeoutWebClient()
        Try
            prcDebugLog("Downloading: " & sRemoteUrl & " -> " & sPath)
            wc.Headers.Add("User-Agent: Other")
            wc.DownloadFile(sRemoteUrl, sPath)
            prcDebugLog("Download completed: " & New IO.FileInfo(sPath).Length.ToString() & " bytes")
            Return True
        Catch ex As Exception
            prcDebugLog("Download FAILED: " & ex.ToString())
            strMsg = "Download failed: " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Compares clsMaster's cached versions with the server versions read just before. Each
    ''' difference sets its own flag, and a Nothing next to an empty string counts as equal.
    ''' </summary>
    Private Function FnHasupdateWeb() As Boolean
        If clsMaster Is Nothing Then
            clsMaster = New clsBLUpdate("selsaraMaster")
        End If
        Dim blnFlag As Boolean
        If clsMaster.exeVer <> strServerExeVersion Then
            blnFlag = True
            blnExeUpdate = True
        End If
        If clsMaster.strdbVer <> strServerDatabaseVersion Then
            blnFlag = True
            blnDataUpdate = True
        End If
        Return blnFlag
    End Function
#End Region
    ''' <summary>
    ''' Every progress step goes through here: the text goes into strMsg, the status is stored, the
    ''' line is logged, then ReportProgress(0, Me) hands the whole instance to the handler. The
    ''' percentage is always 0.
    ''' </summary>
    Private Sub setStatus(ByVal msg As String, ByVal valupdateStatus As status)
        strMsg = msg
        updateStatus = valupdateStatus
        prcDebugLog(msg)
        bgWorker.ReportProgress(0, Me)
    End Sub
    ' Appends a timestamped line to PP_UpdateDebug.log next to the exe.
    ' Kept simple and dependency-free so it survives silent failures.
    Public Shared Sub prcDebugLog(ByVal msg As String)
        ' Any write error is swallowed, so logging can never stop an update. Each line starts with
        ' a timestamp and two spaces.
        Try
            IO.File.AppendAllText( _
                AppDomain.CurrentDomain.BaseDirectory & "PP_UpdateDebug.log", _
                Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & msg & vbCrLf)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Backs up dbName into the BackupPath setting under dbName, a yyyyMMddHHmmss timestamp and
    ''' "B4U". path receives folder\name.bak after fnbackupdatabase returns, whatever it returned.
    ''' On an exception it returns False and path keeps its old value.
    ''' </summary>
    Public Function fnBackup(ByRef path As String, ByVal dbName As String) As Boolean
        Dim blnFlag As Boolean = True
        Dim ar As New System.Configuration.AppSettingsReader
        Try

            Dim strBackupPath, strBackupName, strBackupTime As String
            strBackupTime = Now.ToString("yyyyMMddHHmmss") & "B4U"
            clsbackuprestore = New clsBLDatabaseBackup()
            With clsbackuprestore
                .DBName = dbName
                .Path = CStr(ar.GetValue("BackupPath", GetType(System.String)))
                .BackupName = dbName & strBackupTime
                blnFlag = .fnbackupdatabase
                path = .Path & "\" & dbName & strBackupTime & ".bak"
            End With
        Catch ex As Exception
            prcDebugLog("Backup FAILED (" & dbName & "): " & ex.ToString())
            Return False
        End Try
        Return blnFlag
    End Function
    ''' <summary>
    ''' Restores dbName from the .bak at Path through fnReStoreDBNew. It returns that result, or
    ''' False on an exception.
    ''' </summary>
    Public Function Restore(ByVal Path As String, ByVal dbName As String) As Boolean
        Dim blnGlag As Boolean = True
        Try
            clsbackuprestore = New clsBLDatabaseBackup()
            With clsbackuprestore
                .DBName = dbName
                .Path = Path
                blnGlag = .fnReStoreDBNew()
            End With
        Catch ex As Exception
            Return False
        End Try
        Return blnGlag
    End Function
    ''' <summary>
    ''' Opens Personal_Pack\PP_update\Log.txt in Notepad when the file exists. strApplicationPath
    ''' needs its trailing separator.
    ''' </summary>
    Private Sub prcShowUpdateLog(ByVal strApplicationPath As String)
        Dim strTxtFileLog As String = strApplicationPath & "Personal_Pack\PP_update\Log.txt"
        If File.Exists(strTxtFileLog) = True Then
            Process.Start("notepad.exe", strTxtFileLog)
        End If
    End Sub
    ''' <summary>
    ''' True when at least one process with the configured name is running, including this one if it
    ''' carries that name.
    ''' </summary>
    Private Function isAppliactionRunning() As Boolean
        Dim ar As New System.Configuration.AppSettingsReader
        strProcessName = CStr(ar.GetValue("ProcessName", GetType(System.String)))
        Dim c As Integer = Diagnostics.Process.GetProcessesByName(strProcessName).Length
        If c = 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Checks modify rights for the current Windows identity on each file directly under
    ''' strApplicationPath\Personal_Pack. Any exception counts as no access.
    ''' </summary>
    Private Function canModify(ByVal strApplicationPath As String) As Boolean
        Dim clsFileAccess As New GCAWeb.Utils.UserFileAccessRights(strApplicationPath)
        Try
            strApplicationPath = CStr(IIf(strApplicationPath.EndsWith("\"), strApplicationPath, strApplicationPath + "\"))
            strApplicationPath += "Personal_Pack"
            If Directory.Exists(strApplicationPath) Then
                For Each fls In Directory.GetFiles(strApplicationPath)
                    If Not New GCAWeb.Utils.UserFileAccessRights(fls, System.Security.Principal.WindowsIdentity.GetCurrent()).canModify() Then
                        Return False
                    End If
                Next
                For Each sbdir In Directory.GetDirectories(strApplicationPath)
                    Dim subInfo As New System.IO.DirectoryInfo(sbdir)
                    If Not canModify(strApplicationPath) Then
                        Return False
                    End If
                Next
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Returns UpdateDBWithUser from a new data layer, the same check the two update paths run
    ''' before their database steps.
    ''' </summary>
    Public Function FNUpdateDataBaseUser() As Boolean
        Dim clsDL As New SolleTix.Galnelin.DataLayer.clsDataLayer
        Return clsDL.UpdateDBWithUser
    End Function
    ''' <summary>
    ''' Rebuilds clsDL for strdbname and returns its fnUpdatePPMasters result.
    ''' </summary>
    Public Function fnUpdatePPMasters() As Boolean
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname)
        Return clsDL.fnUpdatePPMasters()
    End Function
    Public Sub prcSetPPMastersUpdated()
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname)
        clsDL.prcSetPPMastersUpdated()
    End Sub
    ''' <summary>
    ''' Checks through "master" and returns the opposite of clsDL.fnCheckDbExists for DBName. It
    ''' also replaces clsDL, so later server-version reads use this handle.
    ''' </summary>
    Public Function fnCheckDbExists(ByVal DBName As String) As Boolean
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer("master", SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.CompanyDb)
        clsDL.NewDbName = DBName
        Return Not clsDL.fnCheckDbExists()
    End Function
    ''' <summary>
    ''' Writes one log row per serial from FnGetAllSerial, each carrying dbVersion and exeVersion,
    ''' to the server at strConnectionString. A null table ends it quietly, and any exception is
    ''' swallowed, so a logging failure never fails the update.
    ''' </summary>
    Public Sub prcLogUpdateDetails(ByVal dbVersion As String, ByVal exeVersion As String)
        Try
            clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname)
            Dim dt As DataTable = clsDL.FnGetAllSerial()
            If dt Is Nothing Then Exit Sub

            With clsDL
                For i As Integer = 0 To dt.Rows.Count - 1
                    .DataVersion = dbVersion : .ExeVersion = exeVersion : .Serial = CStr(dt.Rows(i)("serial")) : .fnLogUpdateDetails(strConnectionString)
                Next
            End With
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
