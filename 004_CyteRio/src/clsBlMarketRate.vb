' Checks and saves market rates for one date through a data layer that the field initializer
' creates with its parameterless constructor. Both methods copy DBName and the integer date onto
' that instance first, and fnSaveMarketRate also sends the Temp table. The date travels in
' whatever integer form the caller stores in intDate.
Option Explicit On
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLMarketRate
    Private clsdl As New clsDataLayer
    Private dtTemp As DataTable
    Private strdbname As String
    Private intdtDate As Integer

    Public Property Temp() As DataTable
        Get
            Return dtTemp
        End Get
        Set(ByVal Value As DataTable)
            dtTemp = Value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Public Property intDate() As Integer
        Get
            Return intdtDate
        End Get
        Set(ByVal Value As Integer)
            intdtDate = Value
        End Set
    End Property
    Public Function fnCheckForRateExist() As String
        With clsdl
            .DBName = strdbname
            .intDate = intdtDate
        End With
        Return clsdl.fnCheckForRateExist
    End Function
    Public Function fnSaveMarketRate() As Boolean
        With clsdl
            .DBName = strdbname
            .Temp = dtTemp
            .intDate = intdtDate
        End With
        fnSaveMarketRate = clsdl.fnSaveMarketRate
    End Function
    ''' <summary>
    ''' Empty, because the field initializer has already created the data layer.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
