''' <summary>
''' Holds one capital-gain line for a daybook: script name, quantity, purchase and sale dates,
''' rates, amounts and gain, plus lot, transaction and account fields. All of these are plain
''' read/write properties with no calculation between them. getCapGainDT separately builds an empty
''' DataTable whose columns mirror most of these properties, giving callers a typed shape to fill
''' with rows. It neither reads the property values nor stores the table in CapginTable.
''' </summary>
Public Class clsBLDaybookCapGain
#Region "Property Decleration"
    Private strScriptName As String
    Private intQty As Integer
    Private PurDatedt As Date
    Private SoldDatedt As Date
    Private dblPurrt As Double
    Private dblSalertdt As Double
    Private dblPuramt As Double
    Private dblSaleamt As Double
    ''' <summary>
    ''' Stored exactly as given; nothing in the class derives it from Saleamt and Puramt or from the
    ''' rates and quantity.
    ''' </summary>
    Private dblCapGain As Double
    Private strLotNo As String
    Private strShTransNo As String
    Private strAccountHead As String
    Private strLedgerAccount As String
    ''' <summary>
    ''' Reachable only through CapginTable; getCapGainDT builds its own table and never assigns this
    ''' field.
    ''' </summary>
    Private dtCapgain As DataTable
#End Region

#Region "Property Declaration"
    Public Property ScriptName() As String
        Get
            Return strScriptName
        End Get
        Set(ByVal value As String)
            strScriptName = value
        End Set
    End Property
    Public Property Qty() As Integer
        Get
            Return intQty
        End Get
        Set(ByVal value As Integer)
            intQty = value
        End Set
    End Property
    Public Property PurDate() As Date
        Get
            Return PurDatedt
        End Get
        Set(ByVal value As Date)
            PurDatedt = value
        End Set
    End Property
    Public Property SoldDate() As Date
        Get
            Return SoldDatedt
        End Get
        Set(ByVal value As Date)
            SoldDatedt = value
        End Set
    End Property
    Public Property Purrt() As Double
        Get
            Return dblPurrt
        End Get
        Set(ByVal value As Double)
            dblPurrt = value
        End Set
    End Property
    Public Property Salert() As Double
        Get
            Return dblSalertdt
        End Get
        Set(ByVal value As Double)
            dblSalertdt = value
        End Set
    End Property
    Public Property Puramt() As Double
        Get
            Return dblPuramt
        End Get
        Set(ByVal value As Double)
            dblPuramt = value
        End Set
    End Property
    Public Property Saleamt() As Double
        Get
            Return dblSaleamt
        End Get
        Set(ByVal value As Double)
            dblSaleamt = value
        End Set
    End Property
    Public Property CapGain() As Double
        Get
            Return dblCapGain
        End Get
        Set(ByVal value As Double)
            dblCapGain = value
        End Set
    End Property
    Public Property LotNo() As String
        Get
            Return strLotNo
        End Get
        Set(ByVal value As String)
            strLotNo = value
        End Set
    End Property
    Public Property ShTransNo() As String
        Get
            Return strShTransNo
        End Get
        Set(ByVal value As String)
            strShTransNo = value
        End Set
    End Property
    Public Property AccountHead() As String
        Get
            Return strAccountHead
        End Get
        Set(ByVal value As String)
            strAccountHead = value
        End Set
    End Property
    Public Property LedgerAccount() As String
        Get
            Return strLedgerAccount
        End Get
        Set(ByVal value As String)
            strLedgerAccount = value
        End Set
    End Property
    Public Property CapginTable() As DataTable
        Get
            Return dtCapgain
        End Get
        Set(ByVal value As DataTable)
            dtCapgain = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Declared without an As clause, so the result is typed Object even though it is always a
    ''' DataTable with 11 columns and no rows; callers may need to cast it.
    ''' </summary>
    Public Function getCapGainDT()
        Dim dtcg As New DataTable
        ' Every column name carries a Dcg prefix, and code that reads or fills rows by name must
        ' use these exact strings.
        dtcg.Columns.Add("DcgScriptName", GetType(String))
        ' This column is Double although the Qty property is Integer, so the table can hold
        ' fractional quantities that the property cannot.
        dtcg.Columns.Add("DcgQty", GetType(Double))
        dtcg.Columns.Add("DcgPurDate", GetType(Date))
        dtcg.Columns.Add("DcgSoldDate", GetType(Date))
        dtcg.Columns.Add("DcgPurrt", GetType(Double))
        dtcg.Columns.Add("DcgSalert", GetType(Double))
        dtcg.Columns.Add("DcgPuramt", GetType(Double))
        dtcg.Columns.Add("DcgSaleamt", GetType(Double))
        dtcg.Columns.Add("DcgCapGain", GetType(Double))
        ' ShTransNo and LedgerAccount have no column here; the table ends with the lot and the
        ' account head.
        dtcg.Columns.Add("DcgLot", GetType(String))
        dtcg.Columns.Add("DcgAcHead", GetType(String))
        Return dtcg
    End Function

End Class
