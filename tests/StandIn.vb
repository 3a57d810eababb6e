' Starts the SQL Server stand-in (stubs/SqlServerStandIn) once for the test run, on the port that
' the tests' app.config names, gives it the rows a test asks for, and reads back the commands it logged.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module StandIn
    Private server As SqlServerStandIn.StandInServer
    Private ReadOnly logPath As String = Path.GetFullPath("standin.log")
    Private ReadOnly rowsPath As String = Path.GetFullPath("standin.rows")

    ' Starts the stand-in when it is not yet running, has it answer from these rows (the rows
    ' file's text; none by default) and returns the log's length, to read from.
    Public Function Mark(Optional ByVal rows As String = Nothing) As Long
        If server Is Nothing Then
            server = New SqlServerStandIn.StandInServer(14331, logPath, rowsPath)
            server.Start()
        End If
        If rows Is Nothing Then File.Delete(rowsPath) Else File.WriteAllText(rowsPath, rows)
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

' Runs a test's work under another culture (the data layer's SQL text must not depend on it) and
' puts the thread's culture back afterwards.
Public Module TestCulture
    Public Sub Under(ByVal name As String, ByVal work As Action)
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
        Try
            work()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub
End Module
