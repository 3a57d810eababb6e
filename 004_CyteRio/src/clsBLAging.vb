' Passes aging-adjustment requests from callers to one data layer object created by the
' constructor. Callers set the logged company and period, database name, account, debit/credit
' type, transaction number and entry table through the properties, then call a method. Each method
' copies the values it needs onto the data layer and returns that object's result from the method
' of the same name. The one data layer instance lives as long as this object, so any value a
' method does not set keeps what an earlier call left there.
Imports System


Imports SolleTix.Galnelin
Public Class ClsBLAging
    ''*****************************************************************************************************************************************
    ' PURPOSE: Class for Aging Adjustment Presentaion Layer
    '******************************************************************************************************************************************

    Dim clsDLAging As SolleTix.Galnelin.DataLayer.clsDataLayer

    Private dtEntryDetails As DataTable
    Public Property EntryTable() As DataTable
        Get
            Return dtEntryDetails
        End Get
        Set(ByVal Value As DataTable)
            dtEntryDetails = Value
        End Set
    End Property

    Private intLoggedInCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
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

    Private intLoggedInPeriodId As Integer
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInPeriodId = Value
        End Set
    End Property

    Private strType As String
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    Private strAcName As String
    Public Property AccountName() As String
        Get
            Return strAcName
        End Get
        Set(ByVal Value As String)
            strAcName = Value
        End Set
    End Property

    Private strTransNo As String
    ''' <summary>
    ''' Backs the data layer's TransNo in fnAgAdjustment, fnGetDrCRAgAdjustment and fnSaveAging.
    ''' </summary>
    Public Property FirstTrNO() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal Value As String)
            strTransNo = Value
        End Set
    End Property

    Private strUnadjusted As String
    ''' <summary>
    ''' Held as a string and handed to the data layer unchanged; no check or conversion happens
    ''' here.
    ''' </summary>
    Public Property IsUnadjusted() As String
        Get
            Return strUnadjusted
        End Get
        Set(ByVal Value As String)
            strUnadjusted = Value
        End Set
    End Property

    Private strRefTransNo As String
    Public Property RefTransNo() As String
        Get
            Return strRefTransNo
        End Get
        Set(ByVal Value As String)
            strRefTransNo = Value
        End Set
    End Property

    Public Function fnAgAcHeads() As DataTable
        With clsDLAging
            .LoggedPeriodId = intLoggedInPeriodId
            .LoggedCompanyId = intLoggedInCompanyId
            .DBName = strdbname
            Return .fnAgAcHeads()
        End With
    End Function

    Public Function fnAgTransactions() As DataTable
        With clsDLAging
            .LoggedPeriodId = intLoggedInPeriodId
            .LoggedCompanyId = intLoggedInCompanyId
            .Ac_Name = strAcName
            ' The Type property travels as DR_CR, so it is sent along with the account name and
            ' the unadjusted flag.
            .DR_CR = strType
            .IsUnadjusted = strUnadjusted
            .DBName = strdbname
            Return .fnAgTransactions()
        End With
    End Function

    ''' <summary>
    ''' Takes the same inputs as fnAgTransactions, plus the transaction number from FirstTrNO.
    ''' </summary>
    Public Function fnAgAdjustment() As DataTable
        Dim dt As New DataTable
        With clsDLAging
            .LoggedPeriodId = intLoggedInPeriodId
            .LoggedCompanyId = intLoggedInCompanyId
            .Ac_Name = strAcName
            .TransNo = strTransNo
            .DR_CR = strType
            .IsUnadjusted = strUnadjusted
            .DBName = strdbname
            Return .fnAgAdjustment()
        End With
    End Function

    Public Function fnGetDrCRAgAdjustment() As DataTable
        Dim dt As New DataTable
        With clsDLAging
            .LoggedPeriodId = intLoggedInPeriodId
            .LoggedCompanyId = intLoggedInCompanyId
            .Ac_Name = strAcName
            .TransNo = strTransNo
            .DR_CR = strType
            .IsUnadjusted = strUnadjusted
            .DBName = strdbname
            Return .fnGetDrCRAgAdjustment()
        End With
    End Function

    ''' <summary>
    ''' Sets no period id, so the data layer keeps whatever LoggedPeriodId an earlier call on this
    ''' object left on it.
    ''' </summary>
    Public Function fnSaveAging() As Boolean
        With clsDLAging
            .TransNo = strTransNo
            .EntryTable = dtEntryDetails
            .Ac_Name = strAcName
            .DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnSaveAging()
        End With
    End Function

    ''' <summary>
    ''' Sends only the company and database name, so the account, type and transaction values from
    ''' earlier calls stay on the data layer untouched.
    ''' </summary>
    Public Function fnRefreshOutStanding() As Boolean
        With clsDLAging
            .LoggedCompanyId = intLoggedInCompanyId
            .DBName = strdbname
            Return .fnRefreshOutStanding()
        End With
    End Function

    ''' <summary>
    ''' Every method dereferences clsDLAging, so it must be created here before any of them runs.
    ''' </summary>
    Sub New()
        clsDLAging = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub

End Class
