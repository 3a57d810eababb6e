' Lists items of a given type and merges one item into another through a data-layer object created
' in the constructor. Set DBName and IType before fnGetItems, and DBName, FromItem and ToItem
' before fnMergeItems, which returns the data layer's String result unchanged.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBLMergeItem
    Private strIType As String
    Private strFromItem As String
    Private strToItem As String

    Private clsDataLayer As DLPP.clsDataLayer
    Private strdbname As String
    Private dtGRNJW As DataTable
    Private dtPriceList As DataTable
    Public Property IType() As String
        Get
            Return strIType
        End Get
        Set(ByVal value As String)
            strIType = value
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    Public Property FromItem() As String
        Get
            Return strFromItem
        End Get
        Set(ByVal value As String)
            strFromItem = value
        End Set
    End Property

    Public Property ToItem() As String
        Get
            Return strToItem
        End Get
        Set(ByVal value As String)
            strToItem = value
        End Set
    End Property
    ''' <summary>
    ''' GRNJW and PriceList hold caller tables; neither method here sends them.
    ''' </summary>
    Public Property GRNJW() As DataTable
        Get
            Return dtGRNJW
        End Get
        Set(ByVal Value As DataTable)
            dtGRNJW = Value
        End Set
    End Property
    Public Property PriceList() As DataTable
        Get
            Return dtPriceList
        End Get
        Set(ByVal Value As DataTable)
            dtPriceList = Value
        End Set
    End Property

    ''' <summary>
    ''' IType is sent as the data layer's Type.
    ''' </summary>
    Public Function fnGetItems() As DataTable
        Dim dtTable As New DataTable
        With clsDataLayer
            .DBName = strdbname
            .Type = strIType
            Return .fnGetItems()
        End With
    End Function

    ''' <summary>
    ''' Calls fnMergeItem with the from and to item strings; nothing here checks that they differ or
    ''' are non-empty.
    ''' </summary>
    Public Function fnMergeItems() As String
        With clsDataLayer
            .DBName = strdbname
            .FromItem = strFromItem
            .ToItem = strToItem
            Return .fnMergeItem()
        End With
    End Function

    ''' <summary>
    ''' The database is chosen per call through DBName.
    ''' </summary>
    Public Sub New()
        clsDataLayer = New DLPP.clsDataLayer()
    End Sub

End Class
