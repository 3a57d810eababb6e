Imports CyteRio

Public Class UpdateTests
    ' The update's reads, as in stubs/SqlServerStandIn/autoupdate.rows: installed versions 9.0, the
    ' update server's 9.1 (exe) and 9.2 (database); the sbMaster login exists, appuser not, so the
    ' users are set up in the company database data_Master names. The serial read stays unanswered.
    Private Const Rows As String =
        "== sbsupport exec Brarevo.Usp_GetVersion 1" & vbLf & "Value" & vbLf & "9.1" & vbLf &
        "== sbsupport exec Brarevo.Usp_GetVersion 0" & vbLf & "Value" & vbLf & "9.2" & vbLf &
        "== * exec Usp_GetVersion" & vbLf & "Value" & vbLf & "9.0" & vbLf &
        "== master ='sbMaster'" & vbLf & "Cnt:int" & vbLf & "1" & vbLf &
        "== master ='Appuser'" & vbLf & "Cnt:int" & vbLf & "0" & vbLf &
        "== sbyMaster sbMaster.Usp_DeleteDataBase')" & vbLf & "Name" & vbLf & "Usp_DeleteDataBase" & vbLf &
        "== sbyMaster sbMaster.data_Master" & vbLf & "DM_Name" & vbLf & "Books2024"

    ' A folder holding the update package 9.1.zip: Personal_Pack with Jobs.xml (its versions and
    ' master script), the PP_Database scripts and a program file.
    Private Shared Function MakePackage(ByVal withJobs As Boolean) As String
        ' Each call gets a fresh GUID-named folder under the temp path, so packages from different
        ' tests never share files.
        Dim root As String = Path.Combine(Path.GetTempPath(), "upd" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        Using zip As New Ionic.Zip.ZipFile
            ' Jobs.xml names program version 9.1, database version 9.2 and the master script path
            ' with a backslash. Passing withJobs False leaves it out, for the refusal test.
            If withJobs Then zip.AddEntry("Personal_Pack/Jobs.xml", "<jobs><exeVer>9.1</exeVer><databaseVer>9.2</databaseVer><script>PP_Database\Job.sql</script></jobs>")
            For Each s In {"Master_DB", "MasterSchemaChanges", "Copy_DB", "Job"}
                ' Each script is a single PRINT batch ended by GO, so finding its text in the log
                ' shows the script was sent.
                zip.AddEntry("Personal_Pack/PP_Database/" & s & ".sql", "PRINT 'from " & s & "'" & vbCrLf & "GO" & vbCrLf)
            Next
            ' The program file's text "version 9.1" is what is read back from the app folder to
            ' prove the copy happened.
            zip.AddEntry("Personal_Pack/PersonalPack.exe", "version 9.1")
            zip.Save(Path.Combine(root, "9.1.zip"))
        End Using
        Return root
    End Function

    ' Runs the update, local from the zip or through the web from its folder, and checks its end.
    Private Shared Sub UpdateEnds(ByVal web As Boolean)
        Dim root As String = MakePackage(True)
        ' Mark runs before the update, so the log window and the answer rows cover the whole run.
        Dim m As Long = StandIn.Mark(Rows)
        ' SelsaraModel is the database the version write below is expected to name.
        Dim upd As New clsBLUpdate("SelsaraModel")
        upd.Worker = New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}
        ' The app path ends with a directory separator, so it is passed as a folder prefix rather
        ' than a file name.
        Dim extract As String = Path.Combine(root, "extract"), app As String = Path.Combine(root, "app") & Path.DirectorySeparatorChar
        If web Then
            Assert.True(upd.UpdateApplicationThroughWeb("file://" & root & "/", Path.Combine(root, "dl") & Path.DirectorySeparatorChar, extract, app))
        Else
            Assert.True(upd.UpdateApplicationThroughLocal(Path.Combine(root, "9.1.zip"), extract, app))
        End If
        Assert.Equal("version 9.1", File.ReadAllText(Path.Combine(app, "Personal_Pack", "PersonalPack.exe")))
        Dim sql As String = StandIn.LoggedSince(m)
        For Each s In {"Master_DB", "MasterSchemaChanges", "Copy_DB", "Job"}
            Assert.Contains("PRINT 'from " & s & "'", sql)
        Next
        ' The database version written is 9.2, the package's databaseVer. The master write records
        ' the program version 9.1, and its extra spaces must match exactly.
        Assert.Contains("SelsaraModel" & vbTab & "SQL" & vbTab & "exec Usp_updateVersion @IsExe, @Value" & vbTab & "@IsExe=0, @Value='9.2'", sql)
        Assert.Contains("exec  Usp_updateMasterVersion   1,'9.1'", sql)
    End Sub

    <Fact>
    Public Sub LocalUpdateFromAZipEnds()
        UpdateEnds(False)
    End Sub

    <Fact>
    Public Sub WebUpdateFromAFolderEnds()
        UpdateEnds(True)
    End Sub

    <Fact>
    Public Sub PackageWithoutJobFileIsRefused()
        Dim root As String = MakePackage(False)
        ' ThrowsAny accepts any exception type, but the message must equal the text exactly. The
        ' path is built with backslashes.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() New clsBLJob(root & "\Personal_Pack\Jobs.xml", Nothing))
        Assert.Equal("There is no Job file present", ex.Message)
    End Sub

    <Fact>
    Public Sub UpdateWhoseCopyFailsRaisesNoVersion()
        ' Both routes must fail the same way.
        For Each web As Boolean In {False, True}
            Dim root As String = MakePackage(True)
            ' A file where the Personal_Pack folder goes, so the update's files can't be copied.
            Dim app As String = Path.Combine(root, "app") & Path.DirectorySeparatorChar
            Directory.CreateDirectory(app)
            File.WriteAllText(Path.Combine(app, "Personal_Pack"), "")
            Dim m As Long = StandIn.Mark(Rows)
            Dim upd As New clsBLUpdate("SelsaraModel")
            upd.Worker = New ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True}
            Dim extract As String = Path.Combine(root, "extract")
            If web Then
                ' The update must report failure by returning False rather than throwing.
                Assert.False(upd.UpdateApplicationThroughWeb("file://" & root & "/", Path.Combine(root, "dl") & Path.DirectorySeparatorChar, extract, app))
            Else
                Assert.False(upd.UpdateApplicationThroughLocal(Path.Combine(root, "9.1.zip"), extract, app))
            End If
            Dim sql As String = StandIn.LoggedSince(m)
            ' After a failed copy, neither the database version 9.2 nor the master version 9.1 may
            ' be written, so versions are only recorded once the files are in place.
            Assert.DoesNotContain("@Value='9.2'", sql)
            Assert.DoesNotContain("Usp_updateMasterVersion   1,'9.1'", sql)
        Next
    End Sub

    <Fact>
    Public Sub ModelScriptRunsItsLastBatchWithOrWithoutAClosingGo()
        ' The three endings are no GO, a GO with no line break after it, and a GO followed by a
        ' line break.
        For Each ending As String In {"", vbCrLf & "GO", vbCrLf & "GO" & vbCrLf}
            Dim script As String = Path.Combine(Path.GetTempPath(), "model" & Guid.NewGuid().ToString("N") & ".sql")
            File.WriteAllText(script, "PRINT 'first'" & vbCrLf & "GO" & vbCrLf & "PRINT 'last'" & ending)
            Dim m As Long = StandIn.Mark()
            ' The script runs against ModelDb with the Model database type and must report success
            ' for every ending.
            Assert.True(New clsBLUpdate("ModelDb").FnCreateNewModelDb(script, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.Model))
            Assert.Contains("PRINT 'last'", StandIn.LoggedSince(m))
            ' No batch of only the line break after the closing GO is sent.
            Assert.DoesNotContain("BATCH" & vbTab & " " & vbLf, StandIn.LoggedSince(m))
        Next
    End Sub

    <Fact>
    Public Sub ScriptAfterPeriodCreateSplitsOnlyAtGoLinesAndRunsItsLastBatch()
        Dim script As String = Path.Combine(Path.GetTempPath(), "period" & Guid.NewGuid().ToString("N") & ".sql")
        ' The first line has "GO" inside a quoted string; a GO line follows, and then a last batch
        ' with no closing GO.
        File.WriteAllText(script, "PRINT 'READY TO GO'" & vbCrLf & "GO" & vbCrLf & "PRINT 'last'")
        Dim m As Long = StandIn.Mark()
        Assert.True(New clsBLPeriod With {.DBName = "Books2025"}.fnRunScriptAfterCreate(script))
        ' A GO word inside a batch does not cut it.
        Assert.Contains("PRINT 'READY TO GO'", StandIn.LoggedSince(m))
        ' The last batch, which has no closing GO, must still be sent.
        Assert.Contains("PRINT 'last'", StandIn.LoggedSince(m))
    End Sub
End Class
