' Data access for removing a company: it reads the company's details, checks whether deletion is
' allowed, backs up the database before deleting the company's people, and checks for duplicate
' short names. Each method opens the shared conn only when it is closed, attaching the user
' database first, and closes it in Finally, so no call leaves it open. The company is chosen by
' the field intId, and the name fields must be set before the calls that use them. Exceptions are
' swallowed and turned into a return value.
Imports libDAAB
Imports System.Drawing
Imports System.Data.SqlClient
Imports libMessages

Partial Public Class clsDataLayer
#Region "Private Variables"
#End Region


    'Get Company Details
    Public Function fnGetCompanyDetails() As DataSet
        Dim strSql As String = ""
        Dim dsGetCompanyDetails As New DataSet
        Try
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute usp_GetCompanyDetails " & intId & ""
            dsGetCompanyDetails = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)
            Return dsGetCompanyDetails
        Catch ex As Exception
            ' On any exception the caller gets Nothing rather than an empty DataSet, so it must
            ' check for Nothing before reading tables.
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in a file name on this machine with an underscore,
    ''' so "A/B" becomes "A_B". Nothing becomes "".
    ''' </summary>
    Private Function fnSafeFileNamePart(ByVal value As String) As String
        If value Is Nothing Then Return ""
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            value = value.Replace(c, "_"c)
        Next
        ' The file lands on the SQL Server's Windows disk, where the backslash also separates folders.
        Return value.Replace("\"c, "_"c)
    End Function

    'Delete Company
    Public Function fnDeleteCompany() As Boolean
        Try

            Dim strSql As String = ""
            Dim strSqlBackup As String = ""
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If

            'Backing up datatbase

            strBackupDBName = strdbname
            ' With strName "X" and database "Y" this gives "B4Del_X_Y" followed by a 12-digit
            ' stamp; HH is the 24-hour clock.
            backupName = "B4Del_" + fnSafeFileNamePart(strName) + "_" + strdbname + Now.ToString("yyyyMMddHHmm")
            ' backupName is both the file name under strBackupPath and the backup set's NAME.
            strfilepath = strBackupPath & "\" & backupName

            strSqlBackup = " BACKUP DATABASE @BackupDBName TO DISK = @FilePath WITH NAME = @BackupName, DESCRIPTION = '', " & _
            "MEDIANAME = '', MEDIADESCRIPTION = '', " & _
            "STATS = 10"

            ' The backup runs first. If it throws, the Catch returns False before
            ' Usp_DeletePersonData runs, so no data is deleted without a backup.
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSqlBackup, _
                New SqlParameter("@BackupDBName", If(strBackupDBName, "")), _
                New SqlParameter("@FilePath", If(strfilepath, "")), _
                New SqlParameter("@BackupName", CStr(backupName)))

            'Delete all the user who is associated to the company
            strSql = "Execute Usp_DeletePersonData " & intId & ""
            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, strSql)

            ' True only when both the backup and the delete finished without an exception.
            Return True

        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    'Validate Delete Company
    Public Function fnValidateDeleteCompany() As Boolean
        Try
            Dim strSql As String = ""
            Dim dsValidateDeleteCompany As New DataSet
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_ValidateDeleteCompany " & intId
            dsValidateDeleteCompany = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql)


            ' Any returned row blocks the delete. An exception also returns False, so a failed
            ' check reads as "cannot delete".
            If dsValidateDeleteCompany.Tables(0).Rows.Count > 0 Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    Public Property PersonName() As String
        Get
            Return strPersonName
        End Get
        Set(ByVal Value As String)
            strPersonName = Value
        End Set
    End Property

    Public Function fnDuplicateShortName() As Boolean
        Try
            Dim strSql As String = ""
            Dim dsDuplicateShortName As New DataSet
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.User, False)
                conn.Open()
            End If
            strSql = "Execute Usp_DuplicateShortName @ShortName, @PersonName"
            dsDuplicateShortName = SqlHelper.ExecuteDataset(conn, CommandType.Text, strSql, _
                New SqlParameter("@ShortName", If(strShortName, "")), _
                New SqlParameter("@PersonName", If(strPersonName, "")))

            ' Any row means the short name is taken. The Catch returns True, so a failed check is
            ' treated as a duplicate.
            If dsDuplicateShortName.Tables(0).Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return True
        Finally
            conn.Close()
        End Try

    End Function

End Class
