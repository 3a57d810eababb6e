' Fetches account and group lists, address register sources, state-city-area autocomplete data,
' and address label or e-mail/SMS report rows. Every method creates a new data layer object in the
' field, so no setting survives from one call to the next, and the constructor creates none.
' Callers set DBName before calling. The report methods also need the company, period, OnlyEmail
' and Criteria. Results come back unchanged, with no exception handling.
Imports System
Imports System.Linq
Imports SolleTix.Galnelin
Public Class clsBlAddressLabelBook

    '************************************************************************************************************************************************
    ' PURPOSE: 1. Creating Reference variable for BL
    '          2. Getting all properties of Presentation layer
    '          3. Sending each property to Business layer
    '          4. Calling Function in Business layer & Receving return table from Business layer
    '          5. Sending return type table from Business layer to Form 
    '************************************************************************************************************************************************

    Dim DL As SolleTix.Galnelin.DataLayer.clsDataLayer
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
    ''' An integer flag passed as it is to both report methods; this class gives its values no
    ''' meaning.
    ''' </summary>
    Private intOnlyEmail As Integer
    Public Property OnlyEmail() As Integer
        Get
            Return intOnlyEmail
        End Get
        Set(ByVal Value As Integer)
            intOnlyEmail = Value
        End Set
    End Property

    Private intLoggedCompanyID As Integer
    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal Value As Integer)
            intLoggedCompanyID = Value
        End Set
    End Property

    Private intLoggedPeriodID As Integer
    Public Property LoggedPeriodId() As Integer
        Get
            Return intLoggedPeriodID
        End Get
        Set(ByVal Value As Integer)
            intLoggedPeriodID = Value
        End Set
    End Property

    ''' <summary>
    ''' Used only by fnGetDataSourcesForAddressReg.
    ''' </summary>
    Private strView As String
    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal Value As String)
            strView = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent unchanged as Criteria to both report methods.
    ''' </summary>
    Private strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property


    Public Function fnGetAccountsAndGroups() As DataSet
        ' A new data layer is made on every call, so the field holds only the one from the latest
        ' method.
        DL = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim ds As DataSet

        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeriodID

            ds = .fnGetAccountsAndGroups()

        End With
        Return ds
    End Function

    Public Function fnGetDataSourcesForAddressReg() As DataSet
        ' The View string and the database name are the only values passed.
        DL = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim ds As DataSet

        With DL
            .View = strView
            .DBName = strdbname
            ds = .fnGetDatasourcesForAddressReg()
        End With
        Return ds
    End Function


    Public Function fnGetReportSourceForAddLable() As DataTable
        DL = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim dt As DataTable

        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeriodID
            .OnlyEmail = intOnlyEmail
            .Criteria = strCriteria

            dt = .fnGetReportSourceForAddLable()
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Sends only the database name to the data layer's fnGetAutocompleteDataforAcc_Dtl, whose
    ''' DataSet is returned as it comes.
    ''' </summary>
    Public Function fnGetDataSourceForStateCityArea() As DataSet
        DL = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim ds As DataSet

        With DL
            .DBName = strdbname
            ds = .fnGetAutocompleteDataforAcc_Dtl()
        End With
        Return ds
    End Function

    ''' <summary>
    ''' Sends the same five values as fnGetReportSourceForAddLable; only the data layer method that
    ''' is called differs.
    ''' </summary>
    Public Function fnGetReportForEmailSmSICS() As DataTable
        DL = New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim dt As DataTable

        With DL
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeriodID
            .OnlyEmail = intOnlyEmail
            .Criteria = strCriteria

            dt = .fnGetReportForEmailSmSICS()
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Leaves DL as Nothing; each method creates its own data layer before using it.
    ''' </summary>
    Sub New()

    End Sub

End Class
