' Forwards aging-repair work to one data layer object created in the constructor. The two query
' methods send the database, company and PeriodEndDate and return what the data layer gives back.
' The two repair methods send the database, company and logged period instead, and return the data
' layer's Boolean result. Set the matching properties before each call, because nothing is checked
' here.
Imports System
Imports SolleTix.Galnelin
Public Class clsBLAgingRepair
    '******************************************************************************************************************************************************
    ' PURPOSE: For AgingRepair details.
    Dim DL As SolleTix.Galnelin.DataLayer.clsDataLayer

    Private intLoggedInCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property

    Private intLoggedInPeriodId As Integer
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInPeriodId = Value
        End Set
    End Property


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
    ''' Used only by fnGetOSBalAndACBalDiff and fnGetMatchAcBalAgBal; the repair methods do not send
    ''' it.
    ''' </summary>
    Private dtPeriodEndDate As Date
    Public Property PeriodEndDate() As Date
        Get
            Return dtPeriodEndDate
        End Get
        Set(ByVal value As Date)
            dtPeriodEndDate = value
        End Set
    End Property

    Public Function fnGetOSBalAndACBalDiff() As DataSet
        Dim ds As DataSet

        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .PeriodEndDate = dtPeriodEndDate
            ds = .fnGetOSBalAndACBalDiff()
        End With
        Return ds
    End Function

    Public Function fnGetMatchAcBalAgBal() As DataTable

        Dim dt As DataTable

        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .PeriodEndDate = dtPeriodEndDate
            dt = .fnGetMatchAcBalAgBal()
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Returns through the function name, so the Boolean is whatever the data layer's
    ''' fnDoOpeningOSRepair reports; exceptions are not caught here.
    ''' </summary>
    Public Function fnDoOpeningOSRepair() As Boolean
        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            .LoggedPeriodId = intLoggedInPeriodId

            fnDoOpeningOSRepair = .fnDoOpeningOSRepair
        End With
    End Function

    ''' <summary>
    ''' Sends the same three values as fnDoOpeningOSRepair, and any PeriodEndDate from an earlier
    ''' query call stays on the shared data layer.
    ''' </summary>
    Public Function fnDOAGINGREPAIR() As Boolean
        With DL
            .DBName = strdbname
            .LoggedPeriodId = intLoggedInPeriodId
            .LoggedCompanyId = intLoggedInCompanyId
            fnDOAGINGREPAIR = .fnDOAGINGREPAIR()
        End With
    End Function

    Sub New()
        DL = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub

End Class
