' Starts the SQL Server stand-in (stubs/SqlServerStandIn) once for the test run, on the port that
' the tests' app.config names, and reads back the commands it logged.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module StandIn
    Private server As SqlServerStandIn.StandInServer
    Private ReadOnly logPath As String = Path.GetFullPath("standin.log")

    ' Starts the stand-in when it is not yet running and returns the log's length, to read from.
    Public Function Mark() As Long
        If server Is Nothing Then
            server = New SqlServerStandIn.StandInServer(14331, logPath)
            server.Start()
        End If
        Return If(File.Exists(logPath), New FileInfo(logPath).Length, 0)
    End Function

    ' What the stand-in logged after the mark: one line a command.
    Public Function LoggedSince(ByVal fromMark As Long) As String
        Using fs As New FileStream(logPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            fs.Seek(fromMark, SeekOrigin.Begin)
            Return New StreamReader(fs).ReadToEnd()
        End Using
    End Function
End Module
