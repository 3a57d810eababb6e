' Gathers the GSTR1 report inputs and hands them to one data layer object, which builds the report
' data. The inputs are the database name, the company id, the start and end dates and a company
' string. Callers set the properties first and then call one of the two report functions. Each
' function copies the current values onto the shared data layer instance just before asking it for
' a DataSet, so a property changed between calls takes effect on the next call. The class does no
' work of its own beyond this hand-off.
Imports System.Data.OleDb
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLGSTR1
#Region "Varaibles"

    ''' <summary>
    ''' Created once in the constructor and reused by both report functions, so values pushed by one
    ''' call stay on it until the next call overwrites them.
    ''' </summary>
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
    Private intLoggedInCompanyId As Integer
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property


    Private dtStartDate As DateTime
    Private dtEndDate As DateTime

    Public Property StartDate() As DateTime
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As DateTime)
            dtStartDate = Value
        End Set
    End Property
    'endDate
    Public Property EndDate() As DateTime
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As DateTime)
            dtEndDate = Value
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
    Public Function GetreportsourceforGSTR1() As DataSet
        With clsDLPayment
            .DBName = strdbname
            .LoggedInCompanyId = intLoggedInCompanyId
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .CompanyMAH = pbstrCompany
            Return .GetreportsourceforGSTR1()
        End With
    End Function
    ''' <summary>
    ''' Same hand-off as the function above, but asks the data layer for the CSV form of the GSTR1
    ''' data.
    ''' </summary>
    Public Function GetreportsourceforGSTR1_CSV() As DataSet
        With clsDLPayment
            .DBName = strdbname
            .LoggedInCompanyId = intLoggedInCompanyId
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .CompanyMAH = pbstrCompany
            Return .GetreportsourceforGSTR1_CSV()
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
