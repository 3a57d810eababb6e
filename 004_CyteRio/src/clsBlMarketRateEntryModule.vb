' Reads and updates market rates through a data layer bound at construction to the given database
' name as a SQL database. Each method first copies the properties it needs onto that instance.
' fnGetMarketRate and fnGetRateforEntryModule send MarketRateDate and ShowOurScript, fnGetRate
' sends ShowOurScript alone, fnUpdateMarketRate sends the detail table and the date, and the
' duplicate check sends Id with BSECode. Results come back unchanged, as a DataSet, a DataTable
' or, for the update, a String.
Option Explicit On
Imports SolleTix.Galnelin.DataLayer


Public Class clsBLMarketRateEntryModule
    Private Dl As clsDataLayer
    Private intId As Integer
    Private strBSEcode As String
    Private blnShowourscript As Boolean
    Private dtpratedate As Date
    Private dtMarketRateDetails As DataTable
    Public Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property
    Public Property BSECode() As String
        Get
            Return strBSEcode
        End Get
        Set(ByVal Value As String)
            strBSEcode = Value
        End Set
    End Property
    Public Property ShowOurScript() As Boolean
        Get
            Return blnShowourscript
        End Get
        Set(ByVal Value As Boolean)
            blnShowourscript = Value
        End Set
    End Property
    Public Property MarketRateDate() As Date
        Get
            Return dtpratedate
        End Get
        Set(ByVal Value As Date)
            dtpratedate = Value
        End Set
    End Property
    Public Property MarketRateDtl() As DataTable
        Get
            Return dtMarketRateDetails
        End Get
        Set(ByVal Value As DataTable)
            dtMarketRateDetails = Value
        End Set
    End Property
    Public Function fnGetMarketRate() As DataSet
        With Dl
            .MarketRateDate = dtpratedate
            .ShowOurScript = blnShowourscript
        End With
        Return Dl.fnGetMarketRate
    End Function
    ''' <summary>
    ''' The table has to be assigned to MarketRateDtl first; if it never was, Nothing is sent along
    ''' with the date.
    ''' </summary>
    Public Function fnUpdateMarketRate() As String
        With Dl
            .MarketRateDtl = dtMarketRateDetails
            .MarketRateDate = dtpratedate
        End With
        Return Dl.fnUpdateMarketRate
    End Function
    Public Function fnGetRate() As DataTable
        With Dl
            .ShowOurScript = blnShowourscript
        End With
        Return Dl.fnGetRate
    End Function
    Public Function fnGetRateforEntryModule() As DataTable
        With Dl
            .ShowOurScript = blnShowourscript
            .MarketRateDate = dtpratedate
        End With
        Return Dl.fnGetRateForEntryModule
    End Function
    ''' <summary>
    ''' Sends Id along with BSECode; Id is 0 when it was never set.
    ''' </summary>
    Public Function fncheckDuplicateBSECode() As DataTable
        With Dl
            .Id = intId
            .BSECode = strBSEcode
        End With
        Return Dl.fnCheckDuplicateBSECode
    End Function
    Public Sub New(ByVal strdbname As String)
        Dl = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.SqlDataBase)
    End Sub
End Class
