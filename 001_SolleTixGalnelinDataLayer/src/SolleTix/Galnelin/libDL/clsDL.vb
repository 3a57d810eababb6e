' Declares more private fields of the clsDL partial class: a SQL text buffer plus criteria, a date
' range, identifier, list, image file name and path values.
Imports SolleTix.Galnelin.DataLayer
Namespace Global.SolleTix.Galnelin.libDL
Partial Public Class clsDL

#Region "Private Variable Declaration"
    ''' <summary>
    ''' A class-level Dim is private, the same as the Private fields below.
    ''' </summary>
    Dim strsql As String

    Private strCriteria As String
    Private dtStartdate As Date
    Private dtEndDate As Date
    Private strInstaId As String
    Private strMemoType As String
    Private intPriceListId As Integer
    Private strStockName As String
    Private strCompanyList As String
    Private strFinYearList As String
    Private strPriceList As String
    Private strImageFilename As String
    Private strPath As String


#End Region


End Class
End Namespace
