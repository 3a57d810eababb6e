' Wraps database file operations: it reads data file names, attaches a database from the given mdf
' and ldf paths, makes a detach call that also takes a backup database name, and reads a
' master-data table. Each method builds its own data layer object, so nothing carries between
' calls. The data layer calls sit inside handlers that turn an exception into Nothing or False;
' only the data layer constructor runs outside them.
Imports System

Imports SolleTix.Galnelin
Public Class clsBLAttachDb
    ''' <summary>
    ''' No method assigns this field; each declares a local clsDL of the same name that shadows it.
    ''' </summary>
    Dim clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer
    Private strdbname As String
    Private strMdfPath As String
    Private strLdfPath As String
    Private strBackupDBName As String
    Private strRestoreDbMdfPath As String
    Private strRestoreDbDLdfPath As String

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property


    Public Property BackupDBName() As String
        Get
            Return strBackupDBName
        End Get
        Set(ByVal Value As String)
            strBackupDBName = Value
        End Set
    End Property


    Public Property RestoreDbMdfPath() As String
        Get
            Return strRestoreDbMdfPath
        End Get
        Set(ByVal value As String)
            strRestoreDbMdfPath = value
        End Set
    End Property


    Public Property RestoreDbDLdfPath() As String
        Get
            Return strRestoreDbDLdfPath
        End Get
        Set(ByVal value As String)
            strRestoreDbDLdfPath = value
        End Set
    End Property

    Public Function FnGetDataFilePath() As DataTable

        ' Built with the database name and the SqlServer type through the two-argument
        ' constructor, unlike the other methods, which use the default constructor and set DBName
        ' afterward.
        Dim clsDM As New DataLayer.clsDataLayer(strdbname, DataLayer.clsDataLayer.DataBaseType.SqlServer)
        Dim dtFileName As DataTable
        Try
            dtFileName = clsDM.fnDbFileName()
        Catch ex As Exception
            dtFileName = Nothing
        End Try
        Return dtFileName
    End Function

    ''' <summary>
    ''' A False result means either that the data layer reported failure or that an exception was
    ''' thrown; the caller cannot tell the two apart.
    ''' </summary>
    Public Function fnAttachdatabase() As Boolean
        Dim clsDL As New SolleTix.Galnelin.DataLayer.clsDataLayer
        Try
            clsDL.DBName = strdbname
            clsDL.RestoreDbMdfPath = strRestoreDbMdfPath
            clsDL.RestoreDbDLdfPath = strRestoreDbDLdfPath
            fnAttachdatabase = clsDL.fnAttachdatabase()
        Catch ex As Exception
            fnAttachdatabase = False
        End Try
    End Function

    Public Function fnDetachSbyMaster() As Boolean
        Dim clsDL As New SolleTix.Galnelin.DataLayer.clsDataLayer
        Try
            clsDL.DBName = strdbname
            clsDL.BackupDBName = strBackupDBName
            fnDetachSbyMaster = clsDL.fnDetachSbyMaster()

        Catch ex As Exception
            fnDetachSbyMaster = False
        End Try
    End Function

    ''' <summary>
    ''' Passes no properties to the data layer, and a failure in the call returns Nothing.
    ''' </summary>
    Public Function fnGetDataMaster() As DataTable
        Dim clsDL As New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim dt As DataTable
        Try
            dt = clsDL.fnGetDataMaster()
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

End Class
