Imports System

Imports SolleTix.Galnelin

''' <summary>
''' One data layer object from the constructor serves both methods.
''' </summary>
Public Class ClsBLBankSlipStatement
    ''' <summary>
    ''' The constructor creates dl and nothing here replaces it, so every call on this instance
    ''' works on the same data layer object; fnGetBankNames sets only DBName and LoggedCompanyId, so
    ''' values an earlier report call put on dl are not overwritten by it.
    ''' </summary>
    Dim dl As SolleTix.Galnelin.DataLayer.clsDataLayer

    Private intCoId As Integer
    ''' <summary>
    ''' COId and PeriodId are not sent by either method; the company comes from LoggedInCompanyId.
    ''' </summary>
    Public Property COId() As Integer
        Get
            Return intCoId
        End Get
        Set(ByVal Value As Integer)
            intCoId = Value
        End Set
    End Property

    Private intPeriodId As Integer
    Public Property PeriodId() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal Value As Integer)
            intPeriodId = Value
        End Set
    End Property


    Private strBankName As String
    Public Property BankName() As String
        Get
            Return strBankName
        End Get
        Set(ByVal Value As String)
            strBankName = Value
        End Set
    End Property

    ''' <summary>
    ''' Both methods copy this to dl.DBName at the start of each call, so a change to DBName between
    ''' calls takes effect on the next call.
    ''' </summary>
    Private strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    ''' <summary>
    ''' If SlipDate is never set, this holds Date's default value (midnight, 1 January of year 1),
    ''' and the report method passes that value on as DtpEndDate.
    ''' </summary>
    Private BankSlipDate As Date
    Public Property SlipDate() As Date
        Get
            Return BankSlipDate
        End Get
        Set(ByVal Value As Date)
            BankSlipDate = Value
        End Set
    End Property

    ''' <summary>
    ''' If LoggedInCompanyId is never set, this stays 0 and 0 is what both methods send.
    ''' </summary>
    Private intLoggedInCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property

    ''' <summary>
    ''' ImagePath and UserId are read only by the report method.
    ''' </summary>
    Private strImagePath As String
    Public Property ImagePath() As String
        Get
            Return strImagePath
        End Get
        Set(ByVal value As String)
            strImagePath = value
        End Set
    End Property

    Private struserId As String
    Public Property UserId() As String
        Get
            Return struserId
        End Get
        Set(ByVal Value As String)
            struserId = Value
        End Set
    End Property


    ''' <summary>
    ''' Sends only the DB name and LoggedInCompanyId.
    ''' </summary>
    Public Function fnGetBankNames() As DataTable
        ' The result is returned by assigning to the function name inside the With block.
        With dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            fnGetBankNames = .FnGetBankNamesForBankSlipStatement()
        End With
    End Function

    ''' <summary>
    ''' BankName goes to Bank and SlipDate to DtpEndDate, and the user id and image path are sent
    ''' with them.
    ''' </summary>
    Public Function fnGetReportSourceForBankSlipStatement() As DataTable
        ' This method sets all six data layer properties on every call, so values left on the
        ' shared dl by an earlier call are replaced before the report query runs.
        With dl
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .Bank = strBankName
            .DtpEndDate = BankSlipDate
            .UserId = struserId
            .ImagePath = strImagePath
            fnGetReportSourceForBankSlipStatement = .fnGetReportSourceForBankSlipStatement()
        End With
    End Function

    ''' <summary>
    ''' The shared data layer is built here, once per instance.
    ''' </summary>
    Public Sub New()
        dl = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub

End Class
