' Passes a cheque date range and database name to a data-layer object, created with the field, and
' returns the DataSet for the report.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBLChequeToBeDeposited
    Dim dl As DLPP.clsDataLayer = New DLPP.clsDataLayer
    Dim strdbname As String
    Dim dtCheEndDate As Date
    Dim dtCheStartDate As Date
    Public Property DBName() As String
        Get
            Return Me.strdbname
        End Get
        Set(ByVal Value As String)
            Me.strdbname = Value
        End Set
    End Property
    Public Property CheEndDate() As Date
        Get
            Return Me.dtCheEndDate
        End Get
        Set(ByVal Value As Date)
            Me.dtCheEndDate = Value
        End Set
    End Property
    Public Property CheStartDate() As Date
        Get
            Return Me.dtCheStartDate
        End Get
        Set(ByVal Value As Date)
            Me.dtCheStartDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Both dates go as set; an unset date is Date.MinValue, and nothing checks that the start
    ''' comes before the end.
    ''' </summary>
    Public Function fnGetReportSourceForCheque() As DataSet
        With dl
            .DBName = strdbname
            .CheStartDate = dtCheStartDate
            .CheEndDate = dtCheEndDate
            Return .fnGetReportSourceForCheque()
        End With

    End Function

    ''' <summary>
    ''' Empty, because the field initialiser already creates the data layer.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
