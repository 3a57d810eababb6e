' Wraps data layer lookups for a GST tracking screen and, in a second class, reads and writes the
' PDF server settings. clsBlTrackingGST is built with a database name and opens an Access data
' layer on it straight away. Before each query it copies the database name, the company id and
' either the user id or the account name onto that data layer. clsPdfServer forwards every call
' directly to a data layer made with no arguments.
Imports System.Data.OleDb
Imports SolleTix.Galnelin.DataLayer
Public Class clsBlTrackingGST
    ''' <summary>
    ''' One instance for the object's lifetime, bound at construction to the name given then; later
    ''' DBName changes reach it only through the .DBName set inside each query.
    ''' </summary>
    Private clsDataLayer As clsDataLayer

    Private intCompanyId As Integer
    Private strdbname As String
    Public Property DBName() As String

        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set

    End Property

    Public Property LoggedInCompanyId() As Integer

        Get
            Return intCompanyId
        End Get
        Set(ByVal Value As Integer)
            intCompanyId = Value
        End Set

    End Property
    Private dtExciseService As DataTable
    Public Property ExciseService() As DataTable
        Get
            Return dtExciseService
        End Get
        Set(ByVal Value As DataTable)
            dtExciseService = Value
        End Set
    End Property
    Private strUserID As String

    ''' <summary>
    ''' Login UserId of clsTracking login Form
    ''' </summary>
    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal Value As String)
            strUserID = Value
        End Set
    End Property

    Private strTrackingUserId As String

    ''' <summary>
    ''' Login in tracking user Id
    ''' </summary>
    Public Property TrackingUserId() As String
        Get
            Return strTrackingUserId
        End Get
        Set(ByVal Value As String)
            strTrackingUserId = Value
        End Set
    End Property

    ''' <summary>
    ''' An unset value is Chr(0), the Char default.
    ''' </summary>
    Private strServiceExcise As Char

    ''' <summary>
    ''' Service or Excise
    ''' </summary>
    Public Property ServiceExcise() As Char
        Get
            Return strServiceExcise
        End Get
        Set(ByVal Value As Char)
            strServiceExcise = Value
        End Set
    End Property

    Private strACName As String
    ''' <summary>
    ''' name of the user for whom tracking LoginID is assigned
    ''' </summary>
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property

    Private blnMultiUser As Boolean
    ''' <summary>
    ''' Single Login and multiuser flag
    ''' </summary>
    Public Property MultiUser() As Boolean
        Get
            Return blnMultiUser
        End Get
        Set(ByVal Value As Boolean)
            blnMultiUser = Value
        End Set
    End Property
    Private dtpLoginWebsiteDate As Date

    ''' <summary>
    ''' Website login date
    ''' </summary>
    Public Property pLoginWebsiteDate() As Date
        Get
            Return dtpLoginWebsiteDate
        End Get
        Set(ByVal Value As Date)
            dtpLoginWebsiteDate = Value
        End Set
    End Property
    Private strremark As String
    Public Property Remark() As String
        Get
            Return strremark
        End Get
        Set(ByVal Value As String)
            strremark = Value
        End Set
    End Property

    Private dtStartDate As DateTime
    Private dtEndDate As DateTime

    ''' <summary>
    ''' StartDate For Filteration
    ''' </summary>
    Public Property StartDate() As DateTime
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As DateTime)
            dtStartDate = Value
        End Set
    End Property

    ''' <summary>
    ''' End Date for Filteration
    ''' </summary>
    Public Property EndDate() As DateTime
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As DateTime)
            dtEndDate = Value
        End Set
    End Property

    Private strCriteria1 As String
    Public Property Criteria1() As String
        Get
            Return strCriteria1
        End Get
        Set(ByVal Value As String)
            strCriteria1 = Value
        End Set
    End Property

    ''' <summary>
    ''' fnGetDataSource_GST is to populate the data grid on form GST
    ''' </summary>
    Public Function fnGetDataSource_GST() As DataTable

        ' Sends the database name, company id and UserId but not Ac_Name, so any Ac_Name left by
        ' an earlier fnGetWebLogin_GST call stays on the shared data layer.
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .UserId = strUserID
            Return .fnGetDataSource_GST()
        End With
    End Function

    ''' <summary>
    ''' check entered user Id Already Exists or not?
    ''' </summary>
    Public Function fnGetWebLogin_GST() As DataTable
        ' Sends Ac_Name in place of UserId, while any UserId set by an earlier fnGetDataSource_GST
        ' call remains on the data layer.
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            .Ac_Name = strACName
            Return .fnGetWebLogin_GST()
        End With
    End Function

    Public Sub New(ByVal strdbname As String)
        MyBase.New()
        clsDataLayer = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccessType)
        ' The parameter shadows the field, so Me is needed to store the name in the field.
        Me.strdbname = strdbname
    End Sub

End Class

#Region "Pdf Server Path"
''' <summary>
''' Get path for Pdf server path
''' </summary>
Public Class clsPdfServer
    ''' <summary>
    ''' Created with the parameterless constructor, unlike the other classes here, which pass a
    ''' database name and type.
    ''' </summary>
    Private dl As clsDataLayer
    Public Sub New()
        dl = New clsDataLayer
    End Sub
    Public Function fnGetPdfServerPath() As String
        ' Each member is a one-line pass-through, so any storage, defaults or caching of these
        ' settings come from the data layer.
        Return dl.fnGetPdfServerPath()
    End Function

    Public Function fnGetIsServerPdf() As Boolean
        Return dl.fnGetIsServerPdf()
    End Function

    Public Function fnGetPdfPrinterName() As String
        Return dl.fnGetPdfPrinterName
    End Function
    ''' <summary>
    ''' Returns nothing; the value is handed on exactly as given.
    ''' </summary>
    Public Sub prcSetPdfServerPath(ByVal value As String)
        dl.prcSetPdfServerPath(value)
    End Sub

    Public Sub prcSetIsServerPdf(ByVal blnIsPdfServer As Boolean)
        dl.prcSetIsServerPdf(blnIsPdfServer)
    End Sub
    Public Sub prcSetPdfPrinterName(ByVal instance As String)
        dl.prcSetPdfPrinterName(instance)
    End Sub


End Class
#End Region
