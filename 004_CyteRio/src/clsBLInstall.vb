' Runs database setup steps through one data layer created in the constructor. The steps are:
' finding the server's data folder, setting the default data and log paths, attaching or restoring
' a database, updating the server name and setting up the user. Each step copies only what it
' needs onto that shared instance, so a DBName written by one step is still assigned for a step
' that writes none.
Imports System.Data.SqlClient
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLInstall
    Private dl As clsDataLayer
    Public strdbname As String
    Public strDataPath As String
    Public strLogPath As String

    Public Property DataPath() As String
        Get
            Return strDataPath
        End Get
        Set(value As String)
            strDataPath = value
        End Set
    End Property
    Public Property logPath() As String
        Get
            Return strLogPath
        End Get
        Set(value As String)
            strLogPath = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    ''' <summary>
    ''' Sets no DBName, so the update runs with whatever name the last step here assigned on the
    ''' data layer, or none if no step has set one.
    ''' </summary>
    Public Sub PrcSetUPuser()
        dl.UpdateDBWithUser()
    End Sub
    Public Sub prcRestoreBackupOnNewDB()
        With dl
            .DBName = strdbname
            .prcRestoreBackupOnNewDB()
        End With
    End Sub
    Public Sub prcAttchDatabase()
        With dl
            .DBName = strdbname
            .DataPath = strDataPath
            .logPath = strLogPath
            .prcAttchDatabase()
        End With
    End Sub
    ''' <summary>
    ''' Takes the Filename column of the first row the data layer returns and drops everything from
    ''' its last backslash on, which leaves the folder; for example C:\Data\master.mdf becomes
    ''' C:\Data. A missing table, no rows, a null value, an empty name or a name with no backslash
    ''' all leave str empty or unusable. In each of those cases an exception is raised instead of an
    ''' empty path being returned.
    ''' </summary>
    Public Function PrcGetDataPathForInstall() As String
        Dim dt As DataTable
        Dim str As String = ""
        dt = dl.PrcGetDataPathForInstall()
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                If IsDBNull(dt.Rows(0)("Filename")) = False Then str = dt.Rows(0)("Filename")
            End If
        End If
        If str = "" OrElse str.LastIndexOf("\") < 0 Then
            Throw New Exception("Unable to determine the SQL Server data folder for this instance. Check that the application can connect to the instance as sa.")
        Else
            Return str.Substring(0, str.LastIndexOf("\"))
        End If
    End Function


    Public Sub PrcSetDefaultData_AND_LOG_PATH(ByVal strPath As String)
        dl.PrcSetDefaultData_AND_LOG_PATH(strPath)
    End Sub
    ''' <summary>
    ''' Always targets SelsaraMaster whatever DBName holds. It also leaves that name on the shared
    ''' data layer for later calls here that do not set DBName themselves.
    ''' </summary>
    Public Sub prcUpdateServerName()
        With dl
            .DBName = "SelsaraMaster"
            .prcUpdateServerName()
        End With
    End Sub

    Public Sub New()
        dl = New clsDataLayer
    End Sub


End Class
