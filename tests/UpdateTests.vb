Imports CyteRio

Public Class UpdateTests
    ' An update package as the local update reads it: Personal_Pack with Jobs.xml (its versions and
    ' master script), the database scripts and the program files.
    Private Shared Function MakePackage(ByVal withJobs As Boolean) As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "upd" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        Using zip As New Ionic.Zip.ZipFile
            If withJobs Then zip.AddEntry("Personal_Pack/Jobs.xml", "<jobs><exeVer>9.1</exeVer><databaseVer>9.2</databaseVer><script>master1.sql</script></jobs>")
            zip.AddEntry("Personal_Pack/master1.sql", "UPDATE Settings SET Value = 'from-master1'" & vbCrLf & "GO" & vbCrLf)
            zip.AddEntry("Personal_Pack/PP_Database/Master_DB.sql", "CREATE TABLE FromMasterDb (a int)")
            zip.AddEntry("Personal_Pack/Bin/readme.txt", "version 9.1")
            zip.Save(Path.Combine(root, "update.zip"))
        End Using
        Return root
    End Function

    ' The form's local update, without the form: the package is extracted, then the database user
    ' is set up; the stand-in returns no rows, so the update stops there and restores the versions.
    <Fact>
    Public Sub LocalUpdateExtractsThePackageAndStopsWhereTheServerGivesNoRows()
        Dim root As String = MakePackage(True)
        Dim m As Long = StandIn.Mark()
        Dim upd As New clsBLUpdate("SelsaraModel")
        upd.Worker = New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}
        Dim extract As String = Path.Combine(root, "extract")
        Assert.False(upd.UpdateApplicationThroughLocal(Path.Combine(root, "update.zip"), extract, Path.Combine(root, "app") & Path.DirectorySeparatorChar))
        Assert.True(File.Exists(Path.Combine(extract, "Personal_Pack", "Bin", "readme.txt")))
        Dim sql As String = StandIn.LoggedSince(m)
        Assert.Contains("sys.sql_logins Where [Name] ='sbMaster'", sql)
        Assert.Contains("SelsaraModel" & vbTab & "SQL" & vbTab & "exec Usp_updateVersion @IsExe, @Value", sql)
    End Sub

    ' The extracted package's job file gives the versions, and its master script goes to sbyMaster.
    <Fact>
    Public Sub JobFileGivesTheVersionsAndSendsItsMasterScript()
        Dim root As String = MakePackage(True)
        Using zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(Path.Combine(root, "update.zip"))
            zip.ExtractAll(root)
        End Using
        Dim m As Long = StandIn.Mark()
        Dim job As New clsBLJob(root & "\Personal_Pack\Jobs.xml", Nothing)
        Assert.Equal("9.1", job.ExeVersion)
        Assert.Equal("9.2", job.DatabaseVersion)
        Assert.True(job.fnRunMasterScript())
        Assert.Contains("sbyMaster" & vbTab & "BATCH" & vbTab & "UPDATE Settings SET Value = 'from-master1'", StandIn.LoggedSince(m))
    End Sub

    <Fact>
    Public Sub PackageWithoutJobFileIsRefused()
        Dim root As String = MakePackage(False)
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New clsBLJob(root & "\Personal_Pack\Jobs.xml", Nothing))
        Assert.Equal("There is no Job file present", ex.Message)
    End Sub
End Class
