''' <summary>
''' Holds one import batch's summary as plain properties. Asst_Year and Assessment_Year are separate
''' strings, and Total_Records is stored rather than counted from detail rows.
''' </summary>
Public Class AISImportHeader
    Public Property AIS_Import_ID As Integer
    Public Property Co_ID As Integer
    Public Property Asst_Year As String
    Public Property Import_Date As DateTime
    Public Property Import_File_Name As String
    Public Property PAN As String
    Public Property Assessment_Year As String
    Public Property Financial_Year As String
    Public Property Total_Records As Integer
    Public Property Import_By As String
    Public Property Is_Active As Boolean
    Public Property Remarks As String
End Class
