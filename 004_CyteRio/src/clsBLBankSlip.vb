' Sends bank slip and cheque listing requests to one data layer created in New and returns the
' tables it produces. Callers first set the company, period, document, bank account, date range
' and criteria. fnGetReportSourceForBankSlip and fnGetChequeDetails copy those values onto the
' shared data layer before calling it. fnGetChequeDetails also copies the data layer's
' TemplateData back into this object after the call. The last two methods read or set the data
' layer's cheque-position flag directly.
Imports System

Imports SolleTix.Galnelin
Public Class clsBLBankSlip
    ''*****************************************************************************************************************************************
    ' PURPOSE: Class for Cheque Printing Presentaion Layer
    '******************************************************************************************************************************************
    Dim dl As SolleTix.Galnelin.DataLayer.clsDataLayer

    Private dtpSdate As Date
    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal Value As Date)
            dtpSdate = Value
        End Set
    End Property
    Private dtpEDate As Date
    Public Property Edate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal Value As Date)
            dtpEDate = Value
        End Set
    End Property
    Private intCoId As Integer
    Public Property COId() As Integer
        Get
            Return intCoId
        End Get
        Set(ByVal Value As Integer)
            intCoId = Value
        End Set
    End Property
    Private strDBName As String
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property
    Private intDOCID As Integer
    Public Property DocumentID() As Integer
        Get
            Return intDOCID
        End Get
        Set(ByVal Value As Integer)
            intDOCID = Value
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
    Private strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property

    Private strBankName As String
    Public Property BankName() As String
        Get
            Return strBankName
        End Get
        Set(ByVal value As String)
            strBankName = value
        End Set
    End Property
    Private BankSlipDate As Date
    Public Property SlipDate() As Date
        Get
            Return BankSlipDate
        End Get
        Set(ByVal value As Date)
            BankSlipDate = value
        End Set
    End Property

    ''' <summary>
    ''' Refreshed only by fnGetChequeDetails, from the data layer after its query, so any value a
    ''' caller set is overwritten on that call.
    ''' </summary>
    Private dtTemplateData As DataTable
    Public Property TemplateData() As DataTable
        Get
            Return dtTemplateData
        End Get
        Set(ByVal Value As DataTable)
            dtTemplateData = Value
        End Set
    End Property

    ''' <summary>
    ''' SlipDate goes across as Edate, the same property fnGetChequeDetails fills from Edate, so the
    ''' last call decides its value.
    ''' </summary>
    Public Function fnGetReportSourceForBankSlip() As DataTable
        With dl
            ' The company goes across as LoggedCompanyId here but as CompanyId in
            ' fnGetChequeDetails, so setting COId serves both, each through its own data layer
            ' property.
            .LoggedCompanyId = intCoId
            .LoggedPeriodId = intPeriodId
            .Ac_Name = strBankName
            .Edate = BankSlipDate
            .DBName = strDBName
            fnGetReportSourceForBankSlip = .fnGetReportSourceForBankSlip
        End With
    End Function

    ''' <summary>
    ''' Sends Sdate and Edate as the range, along with the document id, the bank name and the
    ''' Criteria string as set, then returns the data layer's table.
    ''' </summary>
    Public Function fnGetChequeDetails() As DataTable
        Dim dt As DataTable
        With dl
            .CompanyId = intCoId
            .Doc_ID = intDOCID
            .Ac_Name = strBankName
            .Sdate = dtpSdate
            .Edate = dtpEDate
            .DBName = strDBName
            .Criteria = strCriteria
            dt = .fnGetChequeDetails
            dtTemplateData = .TemplateData
        End With
        Return dt
    End Function

    Public Sub New()
        dl = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub

    ''' <summary>
    ''' Reads the flag straight from the shared data layer, so it reports what
    ''' prcSetCalculateChequePos last set on this object, or the data layer's starting value if that
    ''' was never called.
    ''' </summary>
    Public Function fnGetCalculateChequePos() As Boolean
        fnGetCalculateChequePos = dl.fnGetCalculateChequePos
    End Function

    ''' <summary>
    ''' Writes through to the same data layer instance that fnGetCalculateChequePos reads.
    ''' </summary>
    Public Sub prcSetCalculateChequePos(ByVal blnCalculateChequePos As Boolean)
        dl.prcSetCalculateChequePos(blnCalculateChequePos)
    End Sub
End Class
