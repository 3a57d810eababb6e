' Passes the GSTR2 report inputs through to a data layer object and returns the DataSet it builds.
' The caller fills DBName, LoggedInCompanyId, StartDate, EndDate and CompanyMAH, then calls the
' report function. That function copies those five values onto the data layer instance made in the
' constructor and asks it for the report.
Imports System.Data.OleDb
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLGSTR2
#Region "Varaibles"

    Private clsDLPayment As clsDataLayer
    Private strdbname As String

#End Region

#Region "Properties"

    Public Property DBName() As String

        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value

        End Set

    End Property
    ''*************************
    Private dtpSdate As Date
    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal Value As Date)

            dtpSdate = Value
        End Set
    End Property
    ''***************************
    Private dtEndDate As Date
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)

            dtEndDate = Value
        End Set
    End Property
    ''***************************
    Private intLoggedInCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property
    'startdate
    Private dtStartDate As DateTime
    Public Property StartDate() As DateTime
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As DateTime)
            dtStartDate = Value
        End Set
    End Property
    'CompanyMAh
    Private pbstrCompany As String
    Public Property CompanyMAH() As String

        Get
            Return pbstrCompany
        End Get
        Set(ByVal Value As String)
            pbstrCompany = Value
        End Set
    End Property

#End Region
#Region "Functions"
    ''' <summary>
    ''' The values are written onto the shared data layer on every call, so each call sends the
    ''' properties as they stand at that moment. A property never set goes through as its default:
    ''' Nothing for strings and the default Date value for dates.
    ''' </summary>
    Public Function GetreportsourceforGSTR2() As DataSet
        With clsDLPayment
            .DBName = strdbname
            .LoggedInCompanyId = intLoggedInCompanyId
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .CompanyMAH = pbstrCompany
            Return .GetreportsourceforGSTR2()
        End With
    End Function

#End Region
#Region "Constructor"
    Public Sub New()
        MyBase.New()
        clsDLPayment = New clsDataLayer
    End Sub
#End Region

End Class
