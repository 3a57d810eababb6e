' Declares six private fields of the clsDL partial class, four strings and two integers; no code
' in this file reads or writes them.
Imports SolleTix.Galnelin.DataLayer
Namespace Global.SolleTix.Galnelin.libDL
Partial Public Class clsDL
#Region "Private Variable Declaration"
    Private strTransferfrom As String
    Private strTransferto As String
    Private strNarration As String
    Private intNarrationAutoNo As Integer
    Private intKeyid As Integer
    Private strformtype As String
#End Region


End Class
End Namespace
