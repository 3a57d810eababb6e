' Fetches a quote for one script code over HTTP and reshapes it into a five-column table. It also
' reads and saves the list of ticker scripts through the data layer. FnGetModelDt defines the
' column layout shared by the quote table and the constructor's dtData. NetWorking reports whether
' the most recent quote request finished without an exception.
Imports SolleTix.Galnelin
Imports SolleTix.Galnelin.DataLayer
Imports SolleTix
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.Web
Imports System.IO
Imports System.IO.StringReader

Public Class clsBLTicker
    Private dl As clsDataLayer
    Private blnNetWorking As Boolean
    Private dtData As DataTable
    Private strdbname As String
    ''' <summary>
    ''' Zero-based positions, within the comma-split response, of the fields copied into the LTP,
    ''' Chenage_Net and Chenage_Net_P columns.
    ''' </summary>
    Private Const intLTP As Integer = 15
    Private Const intChenage_Net As Integer = 16
    Private Const intChenage_Net_P As Integer = 17

    Public Sub New(ByVal dbname As String)
        strdbname = dbname
        dtData = New DataTable()
        dtData = FnGetModelDt()
    End Sub

    Public Property DBName() As String
        Get
            DBName = strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property


    Public Function FnGetModelDt() As DataTable
        Dim dt As New DataTable()
        With dt
            .Columns.Add("Name", GetType(String))
            .Columns.Add("ScriptId", GetType(String))
            .Columns.Add("LTP", GetType(String))
            .Columns.Add("Chenage_Net", GetType(String))
            .Columns.Add("Chenage_Net_P", GetType(String))
        End With
        Return dt
    End Function

    Public Property NetWorking() As Boolean
        Get
            Return blnNetWorking
        End Get
        Set(ByVal value As Boolean)
            blnNetWorking = value

        End Set
    End Property

    ''' <summary>
    ''' Returns a table with the model columns, empty when nothing is parsed. The response is split
    ''' on commas and fields 15, 16 and 17 are copied; for an 18-field response those are its last
    ''' three fields. A response with 2 to 17 fields throws inside the Try, which sets NetWorking to
    ''' False and returns the empty table. An empty response leaves NetWorking True with no row.
    ''' </summary>
    Public Function fnGetStockQuate(ByVal ScriptCode As Integer, ByVal ScriptName As String) As DataTable
        Dim dt As DataTable = FnGetModelDt()
        Try
            blnNetWorking = True
            Dim req As HttpWebRequest = WebRequest.Create("http://www.bseindia.com/DotNetStockReachs/DetailedStockReach.aspx?GUID=YOUR_GUID&scripcd=" & ScriptCode)
            req.Referer = "http://www.bseindia.com/stockreach/stockreach.htm?scripcd=" & ScriptCode
            Dim response As HttpWebResponse = req.GetResponse()
            Dim sResponse As String
            Dim sdata As Stream = response.GetResponseStream()
            Dim reader As New StreamReader(sdata)
            sResponse = reader.ReadToEnd
            reader.Close()
            sdata.Close()
            response.Close()
            If sResponse <> String.Empty Then
                Dim strArray() As String = sResponse.Split(",")
                Dim dr As DataRow = dt.NewRow()
                If strArray.Length > 1 Then
                    dr("Name") = ScriptName
                    dr("ScriptId") = ScriptCode
                    dr("LTP") = strArray(intLTP)
                    dr("Chenage_Net") = strArray(intChenage_Net)
                    dr("Chenage_Net_P") = strArray(intChenage_Net_P)
                    dt.Rows.Add(dr)
                End If
            End If
        Catch ex As Exception
            blnNetWorking = False
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Each call builds a new data layer bound to the current DBName.
    ''' </summary>
    Public Function fnGetTickerScript() As DataTable
        dl = New clsDataLayer
        dl.DBName = strdbname
        Return dl.fnGetTickerScript()
    End Function

    Public Sub prcSaveTickerScript(ByVal dt As DataTable)
        dl = New clsDataLayer
        dl.DBName = strdbname
        dl.prcSaveTickerScript(dt)
    End Sub
End Class
