' Runs a Windows Forms auto-update screen. On load it writes database credentials into the
' program's config file, reads the path settings, and starts a background check that compares the
' master and server exe and database versions. The check's result string decides whether the OK
' button offers Update. An update runs on one of two BackgroundWorkers: one works from the web,
' the other from a local zip. Each worker builds a clsBLUpdate in clsModel, reports progress
' through DisplayState and leaves its final Message for its completed handler. The OK button's
' caption decides what a click does, and the form will not close while either update worker runs.
Imports CyteRio

Public Class frmUpdate

    Dim clsMaster As clsBLUpdate

    ''' <summary>
    ''' Set inside whichever update worker's DoWork ran last. The completed handlers read its
    ''' Message, so they depend on that instance and not a new one.
    ''' </summary>
    Private WithEvents clsModel As clsBLUpdate
    Dim clsServer As clsBLUpdate
    Dim appName As String = "PesronalpackAutoUpdate"
    Dim clsJob As clsBLJob
    Dim strMasterExeVersion As String
    Dim strMasterDatabaseVersion As String
    Dim strServerExeVersion As String
    Dim strServerDatabaseVersion As String
    Dim blnExeUpdate As Boolean
    Dim blnDataUpdate As Boolean
    Dim strUpdatePath As String
    Dim strDownloadPath As String
    Dim strExtractionPath As String
    Dim strApplicationPath As String
    Dim strModelName As String
    ''' <summary>
    ''' These two captions act as state. btnOk_Click compares the button text against them, so a
    ''' caption set elsewhere that matches neither makes a click do nothing.
    ''' </summary>
    Dim strUpdate As String = "&Update"
    Dim strCheckUpdate As String = "C&heck for update"

    'load event
    Private Sub frmUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The loaded appSettings are read-only: the values go into the program's config file, and
        ' the section is read again so that clsDataLayer sees them.
        Dim cfg As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None)
        cfg.AppSettings.Settings("DBUserName").Value = "update_user"
        cfg.AppSettings.Settings("DBPWD").Value = "YOUR_DB_PASSWORD"
        cfg.AppSettings.Settings("DBServer").Value = System.Configuration.ConfigurationManager.AppSettings("Server")
        cfg.Save()
        System.Configuration.ConfigurationManager.RefreshSection("appSettings")

        ' Must run before any update starts, because updateApp and the local-zip link pass these
        ' fields as worker arguments.
        prcReadSettings()
        PanMessage.Visible = True
        PanUpdate.Visible = False

        lblMessage.Text = "Checking for update please wait..."

        ' Load returns at once. The check runs on BWCheckUpdate, and the buttons stay disabled
        ' until its completed handler re-enables them.
        prcCallCheckForupdate()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click

        Dim s As String = btnOk.Text

        Select Case s

            Case strUpdate

                updateApp()

            Case strCheckUpdate

                prcCallCheckForupdate()


        End Select
    End Sub

    Private Sub getMasterVersion()
        ' Master versions come from an instance built with "sbymaster" and server versions from
        ' one built with an empty name. FnHasupdateWeb compares the two pairs.
        clsMaster = New clsBLUpdate("sbymaster")
        strMasterExeVersion = clsMaster.fnGetMasterExeVersion()
        strMasterDatabaseVersion = clsMaster.fnGetMasterDataBaseVersion()
    End Sub

    Private Sub getServerExeVersion()
        clsServer = New clsBLUpdate("")
        strServerExeVersion = clsServer.fnGetServerExeVersion()
        strServerDatabaseVersion = clsServer.fnGetServerDataBaseVersion()
    End Sub


    Public Sub New()

        Me.Hide()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    'method to check web for update
    Private Function FnHasupdateWeb() As Boolean
        Dim blnHasUpdateWeb As Boolean
        getMasterVersion()
        getServerExeVersion()

        ' An empty server exe version is treated as an unreachable server. fncheckForUpdate
        ' catches this exception and returns its message with "|FALSE".
        If strServerExeVersion = "" Then
            Throw New Exception("Please check internet connection")
        End If

        ' This is plain string inequality, not ordering. For example, master "2.1" against server
        ' "2.0" still counts as an update. These flags are only ever set to True here.
        If strMasterExeVersion <> strServerExeVersion Then
            blnHasUpdateWeb = True
            blnExeUpdate = True
        End If
        If strMasterDatabaseVersion <> strServerDatabaseVersion Then
            blnHasUpdateWeb = True
            blnDataUpdate = True
        End If


        Return blnHasUpdateWeb

    End Function

    'function to extract file
    Private Function fnExtractFromZip(ByVal strZipFilePath As String, ByVal strExtractpath As String) As Boolean

        'This function extract file from zip file to specified location
        Try
            Dim objZipFile As Ionic.Zip.ZipFile
            objZipFile = Ionic.Zip.ZipFile.Read(strZipFilePath)

            ' A trailing separator is added so the prefix test below matches whole folder names.
            ' Without it, a base of "C:\Ext" would accept the entry path "C:\Extra\a.txt".
            Dim strBasePath As String = IO.Path.GetFullPath(If(String.IsNullOrEmpty(strExtractpath), ".", strExtractpath))
            If Not strBasePath.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                strBasePath &= IO.Path.DirectorySeparatorChar
            End If
            ' Every entry is checked before anything is deleted or extracted. One entry such as
            ' "..\a.txt" that resolves outside the base makes the function return False and leaves
            ' the disk untouched.
            For Each objEntry As Ionic.Zip.ZipEntry In objZipFile
                Dim strTargetPath As String = IO.Path.GetFullPath(IO.Path.Combine(strBasePath, objEntry.FileName))
                If Not strTargetPath.StartsWith(strBasePath, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Next

            ' An existing Personal_Pack folder is removed as a whole, so files that are not in the
            ' new zip do not remain beside the extracted ones.
            If IO.Directory.Exists(strExtractpath & "\Personal_Pack") Then
                IO.Directory.Delete(strExtractpath & "\Personal_Pack", True)
            End If

            objZipFile.ExtractAll(strExtractpath)

            ' The zip is deleted only after ExtractAll succeeds. Any exception returns False and
            ' keeps the zip file.
            If IO.File.Exists(strZipFilePath) Then

                IO.File.Delete(strZipFilePath)
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try


    End Function

    Private Sub prcSetMessage(ByVal str As String)
        lblupdate.Text = str
        ' DoEvents lets the label repaint while the calling code keeps the UI thread busy.
        Application.DoEvents()
    End Sub

    Private Function fngetFileName() As String
        ' Builds the name from the server exe version, so "1.4.0" gives "1.4.0.zip". It is only
        ' meaningful after getServerExeVersion has run.
        Return strServerExeVersion & ".zip"
    End Function

    'read the settings from the configuration file
    Private Sub prcReadSettings()
        Dim objReader As New System.Configuration.AppSettingsReader

        ' AppSettingsReader.GetValue throws when a key is missing, and Load does not catch the
        ' exception.
        strUpdatePath = CStr(objReader.GetValue("UpdatePath", GetType(String)))
        strDownloadPath = CStr(objReader.GetValue("DownloadPath", GetType(String)))
        strExtractionPath = CStr(objReader.GetValue("ExtractionPath", GetType(String)))
        strApplicationPath = CStr(objReader.GetValue("ApplicationPath", GetType(String)))
        strModelName = CStr(objReader.GetValue("ModelDatabase", GetType(String)))

        objReader = Nothing
    End Sub

    'function to copy directory
    Private Function fnCopyDirectory(ByVal SourcePath As String, _
                            ByVal DestinationPath As String, ByVal overwriteexisting As Boolean) As Boolean
        'copy directory specified to a specified path
        Dim dir As String
        Dim strFile As String

        Dim fInfo As System.IO.FileInfo

        Try
            ' Both paths get a trailing backslash so that file and folder names can be appended
            ' directly.
            SourcePath = IIf(SourcePath.EndsWith("\"), SourcePath, SourcePath & "\")
            DestinationPath = IIf(DestinationPath.EndsWith("\"), DestinationPath, DestinationPath & "\")

            If System.IO.Directory.Exists(SourcePath) Then

                If System.IO.Directory.Exists(DestinationPath) = False Then
                    System.IO.Directory.CreateDirectory(DestinationPath)
                End If


                ' Files are copied first, then each subfolder recursively. With overwriteexisting
                ' False, an existing target makes CopyTo throw, and the Catch turns that into
                ' False.
                For Each strFile In System.IO.Directory.GetFiles(SourcePath)
                    fInfo = New System.IO.FileInfo(strFile)


                    Dim sPath As String = DestinationPath & fInfo.Name

                    prcSetMessage("Coping " & sPath)

                    fInfo.CopyTo(sPath, overwriteexisting)
                Next


                For Each dir In System.IO.Directory.GetDirectories(SourcePath)
                    Dim dirinfo As New System.IO.DirectoryInfo(dir)

                    fnCopyDirectory(dir, DestinationPath & dirinfo.Name, overwriteexisting)

                Next
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function


    'event lnkclick to select file and update the application
    Private Sub LinkLabel1_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkUpdateLocal.LinkClicked
        Dim dlg As New OpenFileDialog

        dlg.Filter = "Zip files|*.zip"
        dlg.Title = "Select File to Update Application"
        dlg.CheckFileExists = True
        dlg.Multiselect = False

        If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then


            PanMessage.Visible = False
            PanUpdate.Visible = True
            Application.DoEvents()

            ' The array order must match the indexes 0 to 3 that BwLocal_DoWork reads: model name,
            ' chosen zip, extraction path, application path.
            Dim Args() As Object = New Object(4) {strModelName, dlg.FileName, strExtractionPath, strApplicationPath, BWLocal}
            ' If the worker is already busy the click starts nothing, although the panels have
            ' already been switched.
            If Not BWLocal.IsBusy Then
                BWLocal.RunWorkerAsync(Args)
            End If
        End If

        dlg = Nothing

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub


    'to display status
    Private Sub DisplayState(ByVal clsMod As clsBLUpdate)

        ' Called on the UI thread from the ProgressChanged handlers, using the instance passed as
        ' UserState. NONE clears the image, and any status not listed leaves the previous image in
        ' place.
        lblupdate.Text = clsMod.Message

        Select Case clsMod.UpdateStatusProp

            Case clsBLUpdate.status.CHECK_UPDATE
                pbStatus.Image = My.Resources.Checkupdate

            Case clsBLUpdate.status.CHECK_UPDATE_LOCAL
                pbStatus.Image = My.Resources.Checkupdatelocal

            Case clsBLUpdate.status.COPY_EXTRACTED_FILES
                pbStatus.Image = My.Resources.copy

            Case clsBLUpdate.status.DATABASE_UPDATE
                pbStatus.Image = My.Resources.DatabaseUpdate
            Case clsBLUpdate.status.DOWNLOAD_ZIP
                pbStatus.Image = My.Resources.downloadupdate

            Case clsBLUpdate.status.EXTRACT_UPDATE
                pbStatus.Image = My.Resources.extract
            Case clsBLUpdate.status.NONE
                pbStatus.Image = Nothing
        End Select


    End Sub


    'call method to check update
    Private Sub prcCallCheckForupdate()
        'call check for update

        If Not BWCheckUpdate.IsBusy Then
            ' If a check is already running nothing happens. Otherwise the controls stay disabled
            ' until BWCheckUpdate_RunWorkerCompleted.
            lnkUpdateLocal.Enabled = False
            btnCancel.Enabled = False
            btnOk.Enabled = False
            BWCheckUpdate.RunWorkerAsync()
        End If

    End Sub

    'function to check for update
    Private Function fncheckForUpdate() As String
        ' Returns the text and a flag joined by "|". For example, if only the exe differs and the
        ' server version is 1.5, the result is "New Exe Version available 1.5" followed by CrLf
        ' and "|TRUE".
        Dim strMessage As String = ""
        Try
            If FnHasupdateWeb() = True Then
                If blnExeUpdate = True Then
                    strMessage = "New Exe Version available " & strServerExeVersion & vbCr & vbLf
                End If
                If blnDataUpdate = True Then
                    strMessage = strMessage & "New Database Version available " & strServerDatabaseVersion
                End If
                strMessage = strMessage + "|TRUE"
            Else
                strMessage = "There are no updates available.|FALSE"
            End If
        Catch ex As Exception

            strMessage = ex.Message + "|FALSE"
        End Try
        Return strMessage
    End Function

    Private Sub updateApp()

        Try
            'update
            PanMessage.Visible = False
            PanUpdate.Visible = True

            ' The array order must match the indexes 0 to 4 that BWWeb_DoWork reads.
            Dim Args() As Object = New Object(4) {strModelName, strUpdatePath, strDownloadPath, strExtractionPath, strApplicationPath}
            If Not BWWeb.IsBusy Then
                BWWeb.RunWorkerAsync(Args)
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message)

        End Try

    End Sub

    Private Sub BwLocal_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWLocal.DoWork

        Try
            Dim args() As Object = e.Argument
            Dim strModelName As String = args(0)
            Dim strFilePath As String = args(1)
            Dim strExtractPath As String = args(2)
            Dim strApplicationPath As String = args(3)
            ' Worker is set because the ProgressChanged handlers cast UserState to clsBLUpdate and
            ' display it.
            clsModel = New clsBLUpdate(strModelName)
            clsModel.Worker = BWLocal
            Dim blnUpdateResult As Boolean = clsModel.UpdateApplicationThroughLocal(strFilePath, strExtractPath, strApplicationPath)

            ' If an exception occurs, e.Result stays Nothing, and CBool(Nothing) is False, so the
            ' completed handler takes the failure branch.
            e.Result = blnUpdateResult

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub BWWeb_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWWeb.DoWork
        Try

            Dim args() As Object = e.Argument
            Dim strModelName As String = args(0)
            Dim strUpdatepath As String = args(1)
            Dim strDownloadpath As String = args(2)
            Dim strExtractPath As String = args(3)
            Dim strApplicationPath As String = args(4)

            clsModel = New clsBLUpdate(strModelName)
            ' Links this instance to BWWeb so its progress reaches BWWeb_ProgressChanged and then
            ' DisplayState.
            clsModel.Worker = BWWeb

            Dim blnUpdateResult As Boolean = clsModel.UpdateApplicationThroughWeb(strUpdatepath, strDownloadpath, strExtractPath, strApplicationPath)

            e.Result = blnUpdateResult

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    'handles runworkercompleted event of the local update worker
    Private Sub BWLocal_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWLocal.RunWorkerCompleted

        Try
            ' On success the OK button is hidden and Cancel is relabelled "&OK", so closing the
            ' form is the only remaining action.
            If CBool(e.Result) = True Then
                PanMessage.Visible = True
                PanUpdate.Visible = False
                lblMessage.Text = clsModel.Message
                btnOk.Visible = False
                btnCancel.Text = "&OK"
            Else
                PanMessage.Visible = True
                PanUpdate.Visible = False
                Dim s As String = clsModel.Message
                ' An empty Message from the update is replaced by a generic failure text, so the
                ' label and message box always show something.
                If s = "" Then
                    s = "Update failed."
                End If
                lblMessage.Text = s
                MessageBox.Show(s, "Information", MessageBoxButtons.OK)
            End If
            ' Resetting the caption means the next OK click runs a new check instead of repeating
            ' the update.
            btnOk.Text = strCheckUpdate
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BWLocal_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWLocal.ProgressChanged
        Try
            DisplayState(CType(e.UserState, clsBLUpdate))
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BWWeb_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWWeb.ProgressChanged
        Try
            DisplayState(CType(e.UserState, clsBLUpdate))
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub BWWeb_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWWeb.RunWorkerCompleted

        Try
            ' As in the local handler, a worker that threw leaves Nothing here, and that converts
            ' to False.
            Dim blnStatus As Boolean = CBool(e.Result)
            If blnStatus = True Then
                PanMessage.Visible = True
                PanUpdate.Visible = False
                lblMessage.Text = clsModel.Message
                btnOk.Visible = False
                btnCancel.Text = "&OK"
            Else
                PanMessage.Visible = True
                PanUpdate.Visible = False
                Dim s As String = clsModel.Message
                If s = "" Then
                    s = "Update failed."
                End If
                lblMessage.Text = s
                MessageBox.Show(s, "Information", MessageBoxButtons.OK)
            End If
            btnOk.Text = strCheckUpdate
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    'check for workers before closing
    Private Sub frmUpdate_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        ' Only the two update workers block closing. A running version check does not, though
        ' Cancel is disabled during a check.
        If BWLocal.IsBusy Then
            e.Cancel = True
            Exit Sub
        End If

        If BWWeb.IsBusy Then
            e.Cancel = True
            Exit Sub
        End If

    End Sub

    Private Sub BWCheckUpdate_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWCheckUpdate.DoWork
        'call check for update
        e.Result = fncheckForUpdate()

    End Sub

    Private Sub BWCheckUpdate_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWCheckUpdate.RunWorkerCompleted
        Dim resultUpdate As String = CStr(e.Result)
        ' The string has the form "message|flag". arrStr(1) is "TRUE" or "FALSE", which CBool
        ' parses.
        Dim arrStr() As String = resultUpdate.Split("|"c)
        resultUpdate = arrStr(0)
        ' Only a TRUE flag turns the OK button into Update. Otherwise it keeps its current caption
        ' and re-checks when clicked.
        If CBool(arrStr(1)) = True Then
            lblMessage.Text = resultUpdate
            btnOk.Text = strUpdate
            btnOk.Visible = True
        Else
            lblMessage.Text = resultUpdate
        End If
        lnkUpdateLocal.Enabled = True
        btnCancel.Enabled = True
        btnOk.Enabled = True

    End Sub
End Class
