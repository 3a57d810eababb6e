''' <summary>
''' Appends a timestamped entry to a daily text file one directory above the current working
''' directory, creating the file first when it does not exist.
''' </summary>
Public Class Log
    Public Shared Sub write(ByVal s As String)
        Dim LogFileName As String = Now.ToString("ddMMMyyyy") & ".txt"
        Dim Path As String = "../" & LogFileName
        If (System.IO.File.Exists(Path) = False) Then
            Dim st As System.IO.FileStream = System.IO.File.Create(Path)
            st.Close()
        End If
        Dim sblog As New System.Text.StringBuilder
        sblog.Append(vbCrLf)
        sblog.Append("Log Time :" & Now.ToString("hh mm ss"))
        sblog.Append(vbCrLf)
        sblog.Append(s)
        System.IO.File.AppendAllText(Path, sblog.ToString())


    End Sub
End Class
