' Carries the many fields of a challan screen as properties and passes some of them to a
' data-layer object, created in the constructor, for two report queries.
' fngetPartyForChallanreport needs only the database and logged company, while
' fngetReportSourceForChallanreport also needs the account name, item, date range, burning loss
' and criteria. Neither method catches exceptions, so a database failure reaches the caller. The
' other properties are stored for callers and are not sent by either method.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBLChallanReport
    ''' <summary>
    ''' Assigned only in the constructor; both methods read their inputs from the fields at call
    ''' time, so properties must be set before the call.
    ''' </summary>
    Private clsdl As DLPP.clsDataLayer
    Private strItemMessage As String
    Private strView As String
    Private intLoggedCompanyID As Integer
    Private intLoggedPeriodID As Integer
    Private strItemType As String
    ''' <summary>
    ''' Sent as Criteria by the report-source query only.
    ''' </summary>
    Private strCriteria As String
    Private strTransNo As String
    Private StrMsg As String
    Private strChallanNo As String
    Private chrGRNType As Char
    Private strGrnNo As String
    Private strGodown As String
    Private dtTransDate As Date
    Private strACName As String
    ''' <summary>
    ''' Typed Date, backing ChallanDt.
    ''' </summary>
    Private strChallanDt As Date
    Private strRemarks As String
    Private blnLock_Status As Boolean
    Private strUserID As String
    Private DtItemDetails As DataTable
    Private strGodownShortName As String
    Private strDeleted As String
    Private strType As String
    Private strItem As String
    Private dtBrDtl As DataTable
    Private strBatchNo As String
    Private strDD As String
    Private strMM As String
    Private dtEditedTransDate As Date
    Private strBillNo As String
    Private dtpSdate As Date
    Private dtpEDate As Date
    ''' <summary>
    ''' Passed unchanged to the report query as BurningLoss; no rounding or range check is applied
    ''' here.
    ''' </summary>
    Private dblBurningLoss As Double
    Private strDBName As String

    Public Property ItemMessage() As String
        Get
            Return strItemMessage
        End Get
        Set(ByVal Value As String)
            strItemMessage = Value
        End Set
    End Property

    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal Value As String)
            strView = Value
        End Set
    End Property

    ''' <summary>
    ''' The one value both queries send besides DBName.
    ''' </summary>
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
            Return intLoggedPeriodID
        End Get
        Set(ByVal Value As Integer)
            intLoggedPeriodID = Value
        End Set
    End Property

    Public Property ItemType() As String
        Get
            Return strItemType
        End Get
        Set(ByVal Value As String)
            strItemType = Value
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

    Public Property Message() As String
        Get
            Return StrMsg
        End Get
        Set(ByVal value As String)
            StrMsg = value
        End Set
    End Property

    Public Property ChallanNo() As String
        Get
            Return strChallanNo
        End Get
        Set(ByVal Value As String)
            strChallanNo = Value
        End Set
    End Property

    Public Property GRNType() As Char
        Get
            Return chrGRNType
        End Get
        Set(ByVal Value As Char)
            chrGRNType = Value
        End Set
    End Property

    Public Property GrnNo() As String
        Get
            Return strGrnNo
        End Get
        Set(ByVal Value As String)
            strGrnNo = Value
        End Set
    End Property

    Public Property Godown() As String
        Get
            Return strGodown
        End Get
        Set(ByVal Value As String)
            strGodown = Value
        End Set
    End Property

    Public Property TransactionDate() As Date
        Get
            Return dtTransDate
        End Get
        Set(ByVal Value As Date)
            dtTransDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as Ac_Name by the report-source query only.
    ''' </summary>
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property

    Public Property ChallanDt() As Date
        Get
            Return strChallanDt
        End Get
        Set(ByVal Value As Date)
            strChallanDt = Value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(ByVal Value As String)
            strRemarks = Value
        End Set
    End Property

    Public Property Lock_Status() As Boolean
        Get
            Return blnLock_Status
        End Get
        Set(ByVal Value As Boolean)
            blnLock_Status = Value
        End Set
    End Property

    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal Value As String)
            strUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the caller's DataTable reference, so changes made through either side are seen by the
    ''' other.
    ''' </summary>
    Public Property ItemDetails() As DataTable
        Get
            Return DtItemDetails
        End Get
        Set(ByVal Value As DataTable)
            DtItemDetails = Value
        End Set
    End Property

    Public Property GodownShortName() As String
        Get
            Return strGodownShortName
        End Get
        Set(ByVal Value As String)
            strGodownShortName = Value
        End Set
    End Property

    Public Property Deleted() As String
        Get
            Return strDeleted
        End Get
        Set(ByVal Value As String)
            strDeleted = Value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the data layer as IM by the report-source query.
    ''' </summary>
    Public Property Item() As String
        Get
            Return strItem
        End Get
        Set(ByVal Value As String)
            strItem = Value
        End Set
    End Property

    Public Property BrDtl() As DataTable
        Get
            Return dtBrDtl
        End Get
        Set(ByVal Value As DataTable)
            dtBrDtl = Value
        End Set
    End Property

    Public Property BatchNo() As String
        Get
            Return strBatchNo
        End Get
        Set(ByVal Value As String)
            strBatchNo = Value
        End Set
    End Property

    Public Property DD() As String
        Get
            Return strDD
        End Get
        Set(ByVal Value As String)
            strDD = Value
        End Set
    End Property

    Public Property MM() As String
        Get
            Return strMM
        End Get
        Set(ByVal Value As String)
            strMM = Value
        End Set
    End Property

    Public Property EditedTransactionDate() As Date
        Get
            Return dtEditedTransDate
        End Get
        Set(ByVal Value As Date)
            dtEditedTransDate = Value
        End Set
    End Property

    Public Property BillNo() As String
        Get
            Return strBillNo
        End Get
        Set(ByVal Value As String)
            strBillNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Sdate and Edate form the report date range; nothing here checks their order, so a start
    ''' after the end is passed as is.
    ''' </summary>
    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal Value As Date)
            dtpSdate = Value
        End Set
    End Property

    Public Property BurningLoss() As Double
        Get
            Return dblBurningLoss
        End Get
        Set(ByVal Value As Double)
            dblBurningLoss = Value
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

    ''' <summary>
    ''' Must be set before either query; an unset DBName is sent as Nothing.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the party list for the logged company; only DBName and LoggedCompanyId are set
    ''' before the call.
    ''' </summary>
    Public Function fngetPartyForChallanreport() As DataSet
        With clsdl
            .DBName = strDBName
            .LoggedCompanyId = intLoggedCompanyID
            Return .fngetPartyForChallanreport()
        End With
    End Function

    ''' <summary>
    ''' Sets eight values on the shared data-layer object and then runs the report query; any field
    ''' left unset goes as its default, such as Nothing for strings, 0 for BurningLoss and
    ''' Date.MinValue for the dates.
    ''' </summary>
    Public Function fngetReportSourceForChallanreport() As DataSet
        With clsdl
            .DBName = strDBName
            .LoggedCompanyId = intLoggedCompanyID
            ' Account name and item are strings, so an empty or unset value reaches the data layer
            ' unchanged.
            .Ac_Name = strACName
            .IM = strItem
            .Sdate = dtpSdate
            .Edate = dtpEDate
            .BurningLoss = dblBurningLoss
            .Criteria = strCriteria
            ' The DataSet comes straight from the data layer, with no processing here.
            Return .fngetReportSourceForChallanreport()
        End With
    End Function

    ''' <summary>
    ''' Creates the data-layer object with its parameterless constructor; the database is given per
    ''' call through DBName.
    ''' </summary>
    Public Sub New()
        Me.clsdl = New DLPP.clsDataLayer()
    End Sub

End Class
