' Reads a small XML job file when constructed, then runs the SQL script files it lists against two
' databases. The constructor collects the database and exe version strings and two ordered lists
' of script file names. fnRunJob runs the job list against the Access database named by DBName,
' and fnRunMasterScript runs the script list over a SQL Server connection. Script names are
' resolved relative to the folder holding the XML file. The XML is read only once, so setting Path
' later moves that folder but does not reload the lists.
Imports SolleTix.Galnelin.DataLayer
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Forms
Public Class clsBLJob

    Private clsDataLayer As clsDataLayer
    Private strdbname As String
    Private strpath As String
    Private strdatabaseversion As String
    Private strexeversion As String
    Private xr As System.Xml.XmlTextReader
    ''' <summary>
    ''' Each array stays Nothing until the constructor finds a non-blank entry of its kind, and it
    ''' keeps the document order of those elements.
    ''' </summary>
    Private jobs As String()
    Private masterScripts As String()


    ''' <summary>
    ''' Element names matched while reading the XML; a match either fills a version field or appends
    ''' to one of the two lists.
    ''' </summary>
    Private databaseVer As String = "databaseVer"
    Private exeVer As String = "exeVer"
    Private job As String = "job"
    Private masterScript As String = "script"

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Return strpath
        End Get
        Set(ByVal Value As String)
            strpath = Value
        End Set
    End Property

    Public Property DatabaseVersion() As String
        Get
            Return strdatabaseversion
        End Get
        Set(ByVal Value As String)
            strdatabaseversion = Value
        End Set
    End Property

    Public Property ExeVersion() As String
        Get
            Return strexeversion
        End Get
        Set(ByVal Value As String)
            strexeversion = Value
        End Set
    End Property

    Public Function fnRunJob() As Boolean
        Dim pblnResult As Boolean
        pblnResult = True
        Try
            If jobs Is Nothing Then
                Return True
            ElseIf jobs.Length = 0 Then
                Return True
            End If
            Dim strQuery As String
            Dim fInfo As FileInfo
            Dim strActualPath As String
            ' Keeps everything up to and including the last backslash, e.g. "C:\app\jobs.xml"
            ' gives "C:\app\". With no backslash, LastIndexOf gives -1, the result is empty and
            ' the file names resolve against the current directory.
            strActualPath = strpath.Substring(0, strpath.LastIndexOf("\") + 1)

            clsDataLayer = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccessType)
            ' Files run one at a time in list order. The first exception stops the loop, shows its
            ' message and makes the function return False, and nothing in this method undoes the
            ' scripts already run.
            For i As Integer = 0 To jobs.Length - 1
                fInfo = New FileInfo(strActualPath & jobs(i))
                Using sr As StreamReader = fInfo.OpenText
                    strQuery = sr.ReadToEnd
                End Using
                clsDataLayer.fnExecuteJob(strQuery)
            Next
        Catch ex As Exception
            pblnResult = False
            MessageBox.Show(ex.Message)
        End Try
        Return pblnResult
    End Function

    Public Function fnRunMasterScript() As Boolean
        Dim pblnResult As Boolean
        pblnResult = True
        Try
            If masterScripts Is Nothing Then
                Return True
            ElseIf masterScripts.Length = 0 Then
                Return True
            End If
            Dim strQuery As String
            Dim fInfo As FileInfo
            Dim strActualPath As String
            strActualPath = strpath.Substring(0, strpath.LastIndexOf("\") + 1)
            ' Unlike fnRunJob, this ignores DBName and opens a SQL Server data layer under the
            ' fixed name given here.
            clsDataLayer = New clsDataLayer("sbyMaster", clsDataLayer.DataBaseType.SqlServerType)
            For i As Integer = 0 To masterScripts.Length - 1
                fInfo = New FileInfo(strActualPath & masterScripts(i))
                Using sr As StreamReader = fInfo.OpenText
                    strQuery = sr.ReadToEnd
                End Using
                clsDataLayer.fnExecuteJob(strQuery)
            Next
        Catch ex As Exception
            pblnResult = False
            MessageBox.Show(ex.Message)
        End Try
        Return pblnResult
    End Function
    Public Sub New(ByVal path As String, ByVal strdbName As String)
        strpath = path
        Me.strdbname = strdbName
        If Not (File.Exists(path)) Then
            Throw New System.Exception("There is no Job file present")
        End If
        xr = New System.Xml.XmlTextReader(path)
        ' With no resolver, external entities or DTDs referenced by the file are not fetched while
        ' reading.
        xr.XmlResolver = Nothing
        Dim idx1 As Integer = 0
        Dim idx2 As Integer = 0

        Try
        While xr.Read()
            If xr.NodeType = Xml.XmlNodeType.Element Then
                Select Case xr.Name
                    Case databaseVer
                        ' Steps to the node right after the start tag and takes that node's value
                        ' as the element's text.
                        xr.Read()
                        strdatabaseversion = xr.Value
                    Case exeVer
                        xr.Read()
                        strexeversion = xr.Value
                    Case job
                        xr.Read()
                        ' Line breaks are stripped and the text trimmed; an entry that ends up
                        ' empty is skipped, so it never takes an array slot or advances the index.
                        If xr.Value.Replace(vbCrLf, "").Trim <> "" Then
                            ReDim Preserve jobs(idx2)
                            jobs(idx2) = xr.Value.Replace(vbCrLf, "").Trim
                            idx2 += 1
                        End If
                    Case masterScript
                        xr.Read()
                        If xr.Value.Replace(vbCrLf, "").Trim <> "" Then
                            ReDim Preserve masterScripts(idx1)
                            masterScripts(idx1) = xr.Value.Replace(vbCrLf, "").Trim
                            idx1 += 1
                        End If
                End Select
            End If
        End While
        Finally
            ' Runs even when parsing throws, so the file is not left open if the constructor
            ' fails.
            xr.Close()
            xr = Nothing
        End Try
    End Sub
End Class
