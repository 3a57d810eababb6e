' Drives maintenance of company databases through the data layer: backing up, restoring, shrinking
' the log, updating statistics, listing databases, and creating or dropping a database through the
' master database. Callers set DBName and Path, plus BackupName for a backup, before calling. Each
' of those maintenance methods builds a fresh data layer and stores it in clsDL. Restores connect
' to master, while backup, shrink and statistics connect to the database named in DBName. A
' restore first calls FnGetDataFilePath, which fills the data and log file paths from the target
' database's own file list, and hands those paths on.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLDatabaseBackup
    ''' <summary>
    ''' Reassigned at the start of every method that uses it, so it carries nothing from one
    ''' operation to the next.
    ''' </summary>
    Dim clsDL As clsDataLayer
    ''' <summary>
    ''' Set only by FnGetDataFilePath; when no returned file name matches, these stay Nothing or
    ''' keep a value from an earlier call.
    ''' </summary>
    Dim strMdfPath As String
    Dim strLdfPath As String
    Private strdbname As String
    Private strfilepath As String
    Private strmovepath As String
    Private strbackupName As String
    Private strRestordbpath As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal strValue As String)
            strdbname = strValue
        End Set
    End Property
    Public Property Path() As String
        Get
            Return strfilepath
        End Get
        Set(ByVal strValue As String)
            strfilepath = strValue
        End Set
    End Property
    Public Property Move() As String
        Get
            Return strmovepath
        End Get
        Set(ByVal strValue As String)
            strmovepath = strValue
        End Set
    End Property
    Public Property BackupName() As String
        Get
            Return strbackupName
        End Get
        Set(ByVal strValue As String)
            strbackupName = strValue
        End Set
    End Property
    Public Property Restordbpath() As String
        Get
            Return strRestordbpath
        End Get
        Set(ByVal strValue As String)
            strRestordbpath = strValue
        End Set
    End Property
    ''' <summary>
    ''' Any exception, from the data-layer constructor or the backup itself, is rethrown as a new
    ''' Exception with a fixed message, and the original is not attached as its InnerException.
    ''' </summary>
    Public Function fnbackupdatabase() As Boolean
        Try
            clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
            With clsDL
                .BackupDBName = strdbname
                .Path = strfilepath
                .BackupbName = strbackupName
                Return .fnBackUp()
            End With
        Catch ex As Exception
            Throw New Exception("Exception Occured")
        End Try
    End Function

    Public Function fnReStoreDB() As Boolean
        ' Connects to master rather than to the database being restored; the file paths come from
        ' a separate data layer opened on DBName inside FnGetDataFilePath.
        clsDL = New clsDataLayer("master", clsDataLayer.DataBaseType.Company)
        With clsDL
            .BackupDBName = strdbname
            .Path = strfilepath
            ' Must run before the two paths are copied below, because it is what sets strMdfPath
            ' and strLdfPath.
            FnGetDataFilePath()
            .RestoreDbMdfPath = strMdfPath
            .RestoreDbDLdfPath = strLdfPath
            Return .fnRestoreDBWithoutSp()
        End With
    End Function

    ''' <summary>
    ''' Runs exactly the same steps as fnReStoreDB.
    ''' </summary>
    Public Function fnReStoreDBNew() As Boolean
        clsDL = New clsDataLayer("master", clsDataLayer.DataBaseType.Company)
        With clsDL
            .BackupDBName = strdbname
            .Path = strfilepath
            FnGetDataFilePath()
            .RestoreDbMdfPath = strMdfPath
            .RestoreDbDLdfPath = strLdfPath
            Return .fnRestoreDBWithoutSp()
        End With
    End Function

    ''' <summary>
    ''' An exception is caught and discarded, and the function then returns False, the Boolean
    ''' default, since no Return is reached.
    ''' </summary>
    Public Function fnShrinkLog() As Boolean
        Try
            clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
            With clsDL
                .DBName = strdbname
                Return .fnShrinkLogFile()
            End With
        Catch ex As Exception
        End Try
    End Function

    Public Function fnUPdateStats() As Boolean
        fnUPdateStats = False
        Try
            clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
            With clsDL
                .DBName = strdbname
                Return .fnUpdateStats()
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function fnFillDB() As DataTable
        ' Uses the parameterless data-layer constructor rather than the DBName one, and returns
        ' only the first table of the list it gets back.
        clsDL = New clsDataLayer
        Return clsDL.fngetDataBaseList().Tables(0)
    End Function

    Public Sub FnGetDataFilePath()
        ' Asks the target database itself for its file list, so DBName must already be set and
        ' that database reachable; a Nothing result raises an exception naming the database.
        Dim dtr As DataTable = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company).fnDbFileName()
        If dtr Is Nothing Then
            Throw New Exception($"Unable to read data file path for database '{strdbname}'. The database may be in an inaccessible or inconsistent state.")
        Else
            Dim Filepath As String
            ' Each row's filename is sorted by a case-insensitive substring test: for example,
            ' 'D:\Data\Acc.MDF' lowercases to contain '.mdf' and goes to strMdfPath. A later
            ' matching row overwrites an earlier one, and rows matching neither are ignored.
            For i = 0 To dtr.Rows.Count - 1
                Filepath = dtr.Rows(i).Item("filename")
                If Filepath.ToLower.Contains(".mdf") Then
                    strMdfPath = Filepath
                ElseIf Filepath.ToLower.Contains(".ldf") Then
                    strLdfPath = Filepath
                End If
            Next
        End If
    End Sub

    Public Function fnCreateAndAddDatabase(ByVal strnewdatabase As String, ByVal Fromdt As Date, ByVal ToDate As Date, ByVal strFinancialYear As String,
                                           ByVal strAssesmentYear As String, strpath As String, ByVal intUserID As Integer) As Boolean
        ' Works through the 'sbymaster' database with the Master type, unlike the company-type
        ' data layers above; any exception yields False.
        Dim dlMaster As New clsDataLayer("sbymaster", clsDataLayer.DataBaseType.Master)
        Try
            Return dlMaster.fnCreateAndAddDatabase(strnewdatabase, Fromdt, ToDate, strFinancialYear, strAssesmentYear, strpath, intUserID)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub dropDb(ByVal strnewdatabase As String)
        ' Exceptions from the drop are caught and discarded, so the Sub returns normally either
        ' way.
        Dim dlMaster As New clsDataLayer("sbymaster", clsDataLayer.DataBaseType.Master)
        Try
            Call dlMaster.dropDb(strnewdatabase)
        Catch ex As Exception
        End Try
    End Sub
End Class
