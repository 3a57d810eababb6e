Imports System.Data
Imports SolleTix.Galnelin.DataLayer

Public Class ClsBLPendingForm
    ''' <summary>
    ''' Single data-layer instance shared by fnGetPendingSTDetails and fnUpdatePendingSTForm, so
    ''' values pushed onto it by one call stay set for the next.
    ''' </summary>
    Private clsDLPendingForm As New SolleTix.Galnelin.DataLayer.clsDataLayer
    Private strCriteria, strTransNo, StrTRFormNo, strDBName As String
    Private intComID, intPeriodID, intDocID As Integer
    Private dtPending As DataTable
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
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property
    Public Property PeriodID As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal Value As Integer)
            intPeriodID = Value
        End Set
    End Property
    Public Property TRFormNo() As String
        Get
            Return StrTRFormNo
        End Get
        Set(ByVal Value As String)
            StrTRFormNo = Value
        End Set
    End Property
    Public Property Doc_ID() As Integer
        Get
            Return intDocID
        End Get
        Set(ByVal Value As Integer)
            intDocID = Value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    ''' <summary>
    ''' Table that fnUpdatePendingSTForm hands to the data layer; the caller fills it before calling
    ''' that method.
    ''' </summary>
    Public Property Pending() As DataTable
        Get
            Return dtPending
        End Get
        Set(ByVal Value As DataTable)
            dtPending = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies only DBName, CompanyID and PeriodID to a fresh data-layer instance. Criteria and
    ''' Doc_ID play no part, and the DataSet is returned as the data layer produced it.
    ''' </summary>
    Public Function fnGetDataSourceForPendingSTForm() As DataSet
        ' A local instance is used here, so nothing set earlier on clsDLPendingForm reaches this
        ' call.
        Dim clsDataLayer As New SolleTix.Galnelin.DataLayer.clsDataLayer
        Dim dsDataSource As New DataSet
        clsDataLayer.DBName = strDBName
        clsDataLayer.LoggedCompanyId = intComID
        clsDataLayer.LoggedPeriodId = intPeriodID
        dsDataSource = clsDataLayer.fnGetDataSourceForPendingSTForm
        Return dsDataSource
    End Function
    ''' <summary>
    ''' Set DBName, Doc_ID, CompanyID, PeriodID and Criteria before calling. All five are pushed
    ''' onto the shared instance and the first table of the returned set is handed back.
    ''' </summary>
    Public Function fnGetPendingSTDetails() As DataTable
        Dim dsPendingDetail As New DataSet
        Dim dtPendingDetail As New DataTable
        With clsDLPendingForm
            .DBName = strDBName
            .Doc_ID = intDocID
            .LoggedCompanyId = intComID
            .LoggedPeriodId = intPeriodID
            .Criteria = strCriteria
            dsPendingDetail = .fnGetPendingSTDetails
        End With
        ' Only the first table is returned. A set with no tables makes this indexer throw instead
        ' of giving an empty table.
        dtPendingDetail = dsPendingDetail.Tables(0)
        Return dtPendingDetail
    End Function
    ''' <summary>
    ''' Sends only DBName and the Pending table. Company, period, document and criteria values left
    ''' on the shared instance by an earlier fnGetPendingSTDetails call remain set on it.
    ''' </summary>
    Public Function fnUpdatePendingSTForm() As Boolean
        With clsDLPendingForm
            .DBName = strDBName
            .Pending = dtPending
            ' Assigning to the function name sets the Boolean result that the method returns on
            ' exit.
            fnUpdatePendingSTForm = clsDLPendingForm.fnUpdatePendingSTForm
        End With
    End Function
End Class
