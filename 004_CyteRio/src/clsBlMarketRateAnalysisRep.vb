' Feeds market-rate report queries to a data layer bound at construction to the given database
' name as a SQL database. The two report methods send the same three values, MarketRateDate,
' Criteria and MarketRateReportType, and differ only in the data-layer method they call.
' fnGetDateFromMark_Rt_Hdr sends Days and Criteria instead. The security-type and script-type
' lookups send nothing. Properties left unset go across with their defaults: the default Date, 0
' days and Nothing for the strings.
Imports SolleTix.Galnelin.DataLayer

Public Class clsBlMarketRateAnalysisRep
    Private Dl As clsDataLayer
    Private dtpratedate As Date
    Private intDays As Integer
    Private strcriteria As String
    Private strMarketRateReportType As String
    Public Property MarketRateDate() As Date
        Get
            Return dtpratedate
        End Get
        Set(ByVal Value As Date)
            dtpratedate = Value
        End Set
    End Property
    Public Property Days() As Integer
        Get
            Return intDays
        End Get
        Set(ByVal Value As Integer)
            intDays = Value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return strcriteria
        End Get
        Set(ByVal Value As String)
            strcriteria = Value
        End Set
    End Property
    Public Property MarketRateReportType() As String
        Get
            Return strMarketRateReportType
        End Get
        Set(ByVal Value As String)
            strMarketRateReportType = Value
        End Set
    End Property

    Public Function fnGetMakRateRepForAll() As DataTable

        With Dl
            .MarketRateDate = dtpratedate
            .Criteria = strcriteria
            .MarketRateReportType = strMarketRateReportType
        End With

        Return Dl.fnGetMakRateRepForAll
    End Function

    Public Function fnGetMarketRateRepForOnlyOurScripts() As DataTable

        With Dl
            .MarketRateDate = dtpratedate
            .Criteria = strcriteria
            .MarketRateReportType = strMarketRateReportType
        End With
        Return Dl.fnGetMarketRateRepForOnlyOurScripts
    End Function
    ''' <summary>
    ''' Shares the Criteria field with the report methods, so a value set for a report is also sent
    ''' here unless it is replaced first.
    ''' </summary>
    Public Function fnGetDateFromMark_Rt_Hdr() As DataTable
        With Dl
            .Days = intDays
            .Criteria = strcriteria
        End With
        Return Dl.fnGetDateFromMark_Rt_Hdr
    End Function
    Public Function fnSecuritytype() As DataTable
        Dim tblSecuritytype As New DataTable
        Return Dl.fnGetSecurityType
    End Function
    ''' <summary>
    ''' Neither script-type lookup sets any property before calling; the holding variant returns a
    ''' DataSet rather than a table.
    ''' </summary>
    Public Function fnGetScriptType() As DataTable
        Return Dl.fnGetScriptType
    End Function
    Public Function fnGetScriptTypeforHolding() As DataSet
        Return Dl.fnGetScriptTypeForHolding
    End Function
    Public Sub New(ByVal strdbname As String)
        Dl = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.SqlDataBase)
    End Sub
End Class
