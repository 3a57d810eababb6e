' A plain stand-in for SQL Server, for running this project's code without one: speaks enough TDS
' on loopback for System.Data.SqlClient under Mono, keeps no data, answers a command from the rows
' file it is given (RowsFile.vb) or else as done with no rows, and logs what it receives. This file:
' the listener, its log and the program entry.

''' <summary>Listens on 127.0.0.1, one thread per connection; writes each command it receives as one line.</summary>
Public Class StandInServer
    Implements IDisposable

    Private ReadOnly _requestedPort As Integer
    Private ReadOnly _logPath As String
    Private ReadOnly _rowsPath As String
    Private ReadOnly _logLock As New Object
    Private ReadOnly _clients As New List(Of TcpClient)
    Private _log As TextWriter
    Private _listener As TcpListener
    Private _port As Integer
    Private _nextSpid As Integer = 50

    ''' <param name="port">Loopback port to listen on; 0 picks a free one (see <see cref="Port"/>).</param>
    ''' <param name="logPath">File the command lines are appended to; empty or Nothing = standard output.</param>
    ''' <param name="rowsPath">Rows file read anew for each command (RowsFile.vb); empty, Nothing or missing = no rows.</param>
    Public Sub New(port As Integer, logPath As String, Optional rowsPath As String = "")
        _requestedPort = port
        _port = port
        _logPath = If(logPath, "")
        _rowsPath = rowsPath
    End Sub

    ''' <summary>The port actually bound once started (the requested one before).</summary>
    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    Public Sub Start()
        If _listener IsNot Nothing Then Return
        If _logPath = "" Then
            _log = Console.Out
        Else
            _log = New StreamWriter(New FileStream(_logPath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite Or FileShare.Delete), New UTF8Encoding(False))
        End If
        _listener = New TcpListener(IPAddress.Loopback, _requestedPort)
        _listener.Start()
        _port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "SqlServerStandIn accept"}
        t.Start()
    End Sub

    Public Sub [Stop]()
        If _listener Is Nothing Then Return
        _listener.Stop()
        _listener = Nothing
        SyncLock _clients
            For Each c In _clients
                c.Close()
            Next
            _clients.Clear()
        End SyncLock
        SyncLock _logLock
            If _logPath <> "" Then _log.Dispose()
            _log = Nothing
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    Private Sub AcceptLoop()
        Dim listener = _listener
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch
                Return ' stopped
            End Try
            client.NoDelay = True
            SyncLock _clients
                _clients.Add(client)
            End SyncLock
            Dim session As New TdsSession(Me, client, Interlocked.Increment(_nextSpid))
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True, .Name = "SqlServerStandIn connection"}
            t.Start()
        Loop
    End Sub

    Friend Sub Forget(client As TcpClient)
        SyncLock _clients
            _clients.Remove(client)
        End SyncLock
        client.Close()
    End Sub

    ''' <summary>One line: timestamp, database, kind, command text, parameters; tab-separated.</summary>
    Friend Sub Log(database As String, kind As String, text As String, params As String)
        Dim line = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & vbTab & database & vbTab & kind & vbTab & OneLine(text)
        If Not String.IsNullOrEmpty(params) Then line &= vbTab & params
        SyncLock _logLock
            If _log Is Nothing Then Return
            _log.WriteLine(line)
            _log.Flush()
        End SyncLock
    End Sub

    ''' <summary>What the rows file answers to a command in this database; Nothing when no section fits.</summary>
    Friend Function Answer(database As String, command As String) As Answer
        Return RowsFile.Find(_rowsPath, database, command)
    End Function

    Friend Shared Function OneLine(s As String) As String
        Return If(s, "").Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
    End Function
End Class

''' <summary>mono SqlServerStandIn.exe [port] [logfile] [rowsfile] — defaults from app.config (Port, LogFile); runs until killed.</summary>
Public Module Program
    Public Function Main(args As String()) As Integer
        Dim port = 14330
        Dim setting = ConfigurationManager.AppSettings("Port")
        If Not String.IsNullOrEmpty(setting) Then port = Integer.Parse(setting, CultureInfo.InvariantCulture)
        Dim logFile = If(ConfigurationManager.AppSettings("LogFile"), "")
        If args.Length > 0 Then port = Integer.Parse(args(0), CultureInfo.InvariantCulture)
        If args.Length > 1 Then logFile = args(1)
        Using server As New StandInServer(port, logFile, If(args.Length > 2, args(2), ""))
            server.Start()
            Console.Error.WriteLine("SqlServerStandIn listening on 127.0.0.1:" & server.Port & If(logFile = "", "", ", logging to " & logFile))
            Thread.Sleep(Timeout.Infinite)
        End Using
        Return 0
    End Function
End Module
