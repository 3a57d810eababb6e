' A small stand-in for GCAWeb.Utils.UserFileAccessRights, outside code that no package registry
' serves: it answers whether the current user may modify a file or folder, by opening the file
' for writing (a folder: by writing and deleting a scratch file in it).
Imports System.IO
Imports System.Security.Principal

Namespace GCAWeb.Utils
    Public Class UserFileAccessRights
        Private ReadOnly path As String

        Public Sub New(ByVal path As String)
            Me.New(path, WindowsIdentity.GetCurrent())
        End Sub

        ' The identity is the process's own here: the check is made as the user who runs it.
        Public Sub New(ByVal path As String, ByVal principal As WindowsIdentity)
            Me.path = path
        End Sub

        Public Function canModify() As Boolean
            Try
                If Directory.Exists(path) Then
                    Dim probe As String = IO.Path.Combine(path, "." & Guid.NewGuid().ToString("N"))
                    File.WriteAllBytes(probe, New Byte() {})
                    File.Delete(probe)
                    Return True
                End If
                If (File.GetAttributes(path) And FileAttributes.ReadOnly) <> 0 Then Return False
                Using fs As New FileStream(path, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
