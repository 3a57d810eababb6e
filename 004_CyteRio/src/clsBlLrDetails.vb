' Gathers company, period, date range, document id and a JSON flag for e-invoice details and hands
' them to a data-layer object created in the constructor. getDataSouceforEInvoiceDetails returns a
' DataSet for those values, and fnRetrieveJSonStruct returns an Object for a report name.
' lrDataTable, Criteria, TransNo, DocumentTable, DespatchThrough and Message are only stored here.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBlLrDetails
    Private dl As DLPP.clsDataLayer
    Private dtpSdate As Date
    Private dtpEDate As Date
    Private dt As DataTable
    Private intLoggedCompanyID As Integer
    ''' <summary>
    ''' Backs LoggedPeriodId and is sent to the data layer under that name.
    ''' </summary>
    Private intLoggedPeroidID As Integer
    ''' <summary>
    ''' Backs the FromType property.
    ''' </summary>
    Private strFormType As String
    Private strCriteria As String
    Private strTransNo As String
    Private intDocId As Integer
    Private dtDocTable As DataTable
    Private strDespThrou As String
    Private strDBName As String
    Private blnIsJson As Boolean
    Private strMessage As String

    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal Value As Date)
            dtpSdate = Value
        End Set
    End Property

    Public Property FromType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal Value As String)
            strFormType = Value
        End Set
    End Property

    Public Property Edate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal Value As Date)
            dtpEDate = Value
        End Set
    End Property

    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal Value As Integer)
            intLoggedCompanyID = Value
        End Set
    End Property

    Public Property LoggedPeriodId() As Integer
        Get
            Return intLoggedPeroidID
        End Get
        Set(ByVal Value As Integer)
            intLoggedPeroidID = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the caller's DataTable reference without copying it.
    ''' </summary>
    Public Property lrDataTable() As DataTable
        Get
            Return dt
        End Get
        Set(ByVal Value As DataTable)
            dt = Value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property

    Public Property TransNo() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal Value As String)
            strTransNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as Doc_ID; an unset value goes as 0.
    ''' </summary>
    Public Property DocId() As Integer
        Get
            Return intDocId
        End Get
        Set(ByVal Value As Integer)
            intDocId = Value
        End Set
    End Property

    Public Property DocumentTable() As DataTable
        Get
            Return dtDocTable
        End Get
        Set(ByVal Value As DataTable)
            dtDocTable = Value
        End Set
    End Property

    Public Property DespatchThrough() As String
        Get
            Return strDespThrou
        End Get
        Set(ByVal Value As String)
            strDespThrou = Value
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed to the data layer as IsJson, which decides its effect.
    ''' </summary>
    Public Property IsJson() As Boolean
        Get
            Return blnIsJson
        End Get
        Set(ByVal Value As Boolean)
            blnIsJson = Value
        End Set
    End Property
    ''' <summary>
    ''' Sends the database, company, period, date range, DocId and IsJson. Criteria, TransNo
    ''' and the tables are not sent.
    ''' </summary>
    Public Function getDataSouceforEInvoiceDetails() As DataSet
        ' Every value is read from the fields at call time, so later property changes affect only
        ' later calls.
        With dl
            .DBName = strDBName
            .LoggedCompanyId = intLoggedCompanyID
            .LoggedPeriodId = intLoggedPeroidID
            .Sdate = dtpSdate
            .Edate = dtpEDate
            .Doc_ID = intDocId
            .IsJson = blnIsJson
            Return .getDataSouceforEInvoiceDetails()
        End With
    End Function
    ''' <summary>
    ''' Plain storage that neither method reads or writes.
    ''' </summary>
    Public Property Message() As String
        Get
            Return strMessage
        End Get
        Set(ByVal Value As String)
            strMessage = Value
        End Set
    End Property

    ''' <summary>
    ''' No database is given here, so DBName must be set before either method.
    ''' </summary>
    Public Sub New()
        dl = New DLPP.clsDataLayer
    End Sub

    ''' <summary>
    ''' Sets the database before the call. Only the report name is passed.
    ''' </summary>
    Public Function fnRetrieveJSonStruct(ByVal strReportName As String) As Object
        ' Returns Object, so callers must cast the result to the type they expect.
        dl.DBName = strDBName
        Return dl.fnRetrieveJSonStruct(strReportName)
    End Function

End Class
