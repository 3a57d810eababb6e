' Passes export, validation and listing requests to the data layer, and holds the settings each
' request needs. Callers set the properties first, then call one of the functions. Each function
' builds a fresh clsDataLayer, copies onto it only the properties that request uses, and returns
' the data layer's result unchanged. No data layer instance is kept between calls, so nothing set
' on one request carries over to the next; only the values held in this object do.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLImportExport
    ''' <summary>
    ''' Each function replaces this with a new instance at its start, so it only ever holds the data
    ''' layer of the most recent call.
    ''' </summary>
    Private clsDl As clsDataLayer
    Private strdbname As String
    Private intPersonId As Integer
    Private strNewDbName As String
    Private dtPeriodStartDate As Date
    Private dtPeriodEndDate As Date
    Private strAsseesmentYear As String
    Private strFinancialYear As String
    Private strUserID As String
    Private strFormType As String

    Public Property DBName() As String
        Get
            Return strdbname
        End Get

        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property PersonId() As Integer
        Get
            Return intPersonId
        End Get

        Set(ByVal value As Integer)
            intPersonId = value
        End Set
    End Property
    Public Property NewDbName() As String
        Get
            Return strNewDbName
        End Get

        Set(ByVal value As String)
            strNewDbName = value
        End Set
    End Property
    Public Property PeriodStartDate() As Date
        Get
            Return dtPeriodStartDate
        End Get

        Set(ByVal value As Date)
            dtPeriodStartDate = value
        End Set
    End Property
    Public Property PeriodEndDate() As Date
        Get
            Return dtPeriodEndDate
        End Get

        Set(ByVal value As Date)
            dtPeriodEndDate = value
        End Set
    End Property
    Public Property AsseesmentYear() As String
        Get
            Return strAsseesmentYear
        End Get

        Set(ByVal value As String)
            strAsseesmentYear = value
        End Set
    End Property
    Public Property FinancialYear() As String
        Get
            Return strFinancialYear
        End Get

        Set(ByVal value As String)
            strFinancialYear = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return strUserID
        End Get

        Set(ByVal value As String)
            strUserID = value
        End Set
    End Property
    Public Property FormType() As String
        Get
            Return strFormType
        End Get

        Set(ByVal value As String)
            strFormType = value
        End Set
    End Property
    ''' <summary>
    ''' Creates the data layer without setting DBName or any other property, so the list it returns
    ''' does not depend on anything set on this object.
    ''' </summary>
    Public Function fngetDataBaseList() As DataSet
        clsDl = New clsDataLayer
        Return clsDl.fngetDataBaseList()
    End Function
    Public Function fngetPersons() As DataSet
        clsDl = New clsDataLayer
        With clsDl
            .DBName = strdbname
            .FormType = strFormType
            Return .fngetPersons()
        End With
    End Function
    ''' <summary>
    ''' Passes all nine settings held here to the data layer's export and returns its success flag.
    ''' Properties that were never set arrive as their type defaults, for example PersonId as 0 and
    ''' the dates as Date's default value.
    ''' </summary>
    Public Function fnExportData() As Boolean
        clsDl = New clsDataLayer
        With clsDl
            .DBName = strdbname
            .NewDbName = strNewDbName
            .PersonId = intPersonId
            .UserId = strUserID
            .PeriodStartDate = dtPeriodStartDate
            .PeriodEndDate = dtPeriodEndDate
            .FinancialYear = strFinancialYear
            .AsseementYear = strAsseesmentYear
            .FormType = strFormType
            Return .fnExportData()
        End With


    End Function
    ''' <summary>
    ''' Copies only NewDbName, so the validation sees none of the other settings; DBName in
    ''' particular is never set on this fresh data layer.
    ''' </summary>
    Public Function fnValidateInitial() As String
        clsDl = New clsDataLayer
        With clsDl
            .NewDbName = strNewDbName
            Return .fnValidateInitial()
        End With
    End Function
    ''' <summary>
    ''' Copies only DBName before asking the data layer for the count, so FormType and the other
    ''' settings play no part here.
    ''' </summary>
    Public Function fngetgrpCompanyCnt() As Integer
        clsDl = New clsDataLayer
        With clsDl
            .DBName = strdbname
            Return .fngetgrpCompanyCnt()
        End With
    End Function


End Class
