Imports SolleTix
''' <summary>
''' Form for Rate Master
''' </summary>
Public Class clsBLRateMaster
#Region "Variable Decleration"

    ''' <summary>
    ''' One data-layer instance serves every method. Each method copies the fields it needs onto it,
    ''' and fields it does not set are left as earlier calls wrote them.
    ''' </summary>
    Dim clsdl As Galnelin.DataLayer.clsDataLayer

    Private blnLock_Status As Boolean
    ''' <summary>
    ''' Gets or sets Lock_Status
    ''' </summary>
    ''' <Returns>Lock_Status</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Lock_Status() As Boolean
        Get
            Return blnLock_Status
        End Get
        Set(Value As Boolean)
            blnLock_Status = Value
        End Set
    End Property
    Private strUserID As String
    ''' <summary>
    ''' Gets or sets UserID
    ''' </summary>
    ''' <Returns>UserID</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(Value As String)
            strUserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Company scope for debtors, item rates, party addresses and saves. It is sent on most calls,
    ''' but not by fnGetItemsForItemWiseRate.
    ''' </summary>
    Private intLoggedCompanyID As Integer
    ''' <summary>
    ''' Gets or sets LoggedCompanyID
    ''' </summary>
    ''' <Returns>LoggedCompanyID</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property LoggedCompanyID() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(Value As Integer)
            intLoggedCompanyID = Value
        End Set
    End Property
    Private strName As String
    ''' <summary>
    ''' Gets or sets Name
    ''' </summary>
    ''' <Returns>Name</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(Value As String)
            strName = Value
        End Set
    End Property
    Private strItemType As String
    ''' <summary>
    ''' Gets or sets ItemType Name
    ''' </summary>
    ''' <Returns>ItemType</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property ItemType() As String
        Get
            Return strItemType
        End Get
        Set(Value As String)
            strItemType = Value
        End Set
    End Property
    ''' <summary>
    ''' Table of rate rows handed to the data layer by the party-wise and Om rate saves. It must be
    ''' filled before calling either save.
    ''' </summary>
    Private dtSalesAll As DataTable
    ''' <summary>
    ''' Gets or sets SalesAll
    ''' </summary>
    ''' <Returns>SalesAll</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property SalesAll() As DataTable
        Get
            Return dtSalesAll
        End Get
        Set(Value As DataTable)
            dtSalesAll = Value
        End Set
    End Property

    Private strdbname As String
    ''' <summary>
    ''' Gets or sets Database Name
    ''' </summary>
    ''' <Returns>DBName</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(Value As String)
            strdbname = Value
        End Set
    End Property

    Private strItemName As String
    ''' <summary>
    ''' Gets or sets Item Name
    ''' </summary>
    ''' <Returns>ItemName</Returns>
    ''' <history>
    '''  05/06/2012
    ''' </history>
    Public Property ItemName() As String
        Get
            Return strItemName
        End Get
        Set(Value As String)
            strItemName = Value
        End Set
    End Property
    Public dblChangeAmount As Double
    ''' <summary>
    ''' Gets or sets ChangeAmount
    ''' </summary>
    ''' <Returns>ChangeAmount</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property ChangeAmount() As Double
        Get
            Return dblChangeAmount
        End Get
        Set(Value As Double)
            dblChangeAmount = Value
        End Set
    End Property
    Public dblChangePercent As Double
    ''' <summary>
    ''' Gets or sets ChangePercent
    ''' </summary>
    ''' <Returns>ChangePercent</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property ChangePercent() As Double
        Get
            Return dblChangePercent
        End Get
        Set(Value As Double)
            dblChangePercent = Value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Create Constructor
    ''' </summary>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Sub New()
        MyBase.New()

        clsdl = New Galnelin.DataLayer.clsDataLayer

    End Sub
    ''' <summary>
    ''' Gets a list of all debtors
    ''' </summary>
    ''' <Returns>Dataset</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnGetAllDebtors() As DataSet
        With clsdl
            ' Only the company and database are sent. Name and ItemType do not limit the debtor
            ' list.
            .LoggedCompanyId = intLoggedCompanyID
            .DBName = strdbname
            Return .fnGetAllDebtors()
        End With
    End Function

    ''' <summary>
    ''' Gets a list of items with rate details if rate detatils of any item is available 
    ''' otherwise gets a list of all items
    ''' </summary>
    ''' <Returns>Dataset</Returns>
    ''' <history>
    ''' 11/12/2012 For international format
    ''' </history>
    Public Function fnGetItemWithRate() As DataSet
        ' Name, company and ItemType are all sent. Whether rate details or the plain item list
        ' come back is decided inside the data layer.
        With clsdl
            .Name = strName
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .ItemType = strItemType
            Return .fnGetItemWithRate()
        End With
    End Function
    ''' <summary>
    ''' Gets a List of Om Rate members with Om Rate 
    ''' </summary>
    ''' <Returns>Dataset</Returns>
    ''' <history>23112012
    ''' </history>
    Public Function fnGetOMRateMaster() As DataSet
        With clsdl
            .Name = strName
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnGetOMRateMaster()
        End With
    End Function
    ''' <summary>
    ''' Gets party address details for the price list
    ''' </summary>
    ''' <Returns>Datatable</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnPartyAddrforPriceList() As DataTable
        With clsdl
            .LoggedCompanyId = intLoggedCompanyID
            .Name = strName
            .DBName = strdbname
            Return .fnPartyAddrforPriceList()
        End With
    End Function

    ''' <summary>
    ''' Saves the PartyWise Rate of items for a particular company
    ''' </summary>
    ''' <Returns>boolean</Returns>
    ''' <history>
    ''' 05/06/2012 intLoggedCompanyID set as public property
    ''' </history> 
    Public Function fnSavePartyWiseRate() As Boolean
        ' The party-wise save sends the whole SalesAll table together with Name, ItemType, lock
        ' state and user.
        With clsdl
            .Name = strName
            .DBName = strdbname
            .SalesAll = dtSalesAll
            .LoggedCompanyId = intLoggedCompanyID
            .Lock_Status = blnLock_Status
            .UserId = strUserID
            .ItemType = strItemType
            Return .fnSavePartyWiseRate()
        End With
    End Function

    ''' <summary>
    ''' Saves the Rate of Om Rate members
    ''' </summary>
    ''' <Returns>Boolean</Returns>
    ''' <history>
    ''' 05/06/2012 intLoggedCompanyID set as public property
    ''' </history>  
    Public Function fnSaveOMRate() As Boolean
        With clsdl
            ' Unlike the party-wise save, this one sends neither Name nor ItemType. Only the
            ' database, table, company, lock state and user go across.
            .DBName = strdbname
            .SalesAll = dtSalesAll
            .LoggedCompanyId = intLoggedCompanyID
            .Lock_Status = blnLock_Status
            .UserId = strUserID
            Return .fnSaveOMRate()
        End With
    End Function

    ''' <summary>
    ''' Saves the rate changes
    ''' </summary>
    ''' <Returns>Boolean</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnSaveData() As Boolean
        ' Applies a change to an item for the party in Name. Both ChangeAmount and ChangePercent
        ' are sent on every call, whatever their values.
        With clsdl
            .Name = strName
            ' The item comes from ItemName here. fnItemWiseRate takes the item from Name instead.
            .ItemName = strItemName
            .DBName = strdbname
            .LoggedCompanyId = intLoggedCompanyID
            .Lock_Status = blnLock_Status
            .UserId = strUserID
            .ItemType = strItemType
            .ChangeAmount = dblChangeAmount
            .ChangePercent = dblChangePercent
            Return .fnSaveData()
        End With
    End Function
    Private intGrpCompanyId As Integer
    ''' <summary>
    ''' Gets or sets GrpCompanyId
    ''' </summary>
    ''' <Returns>GrpCompanyId</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property GrpCompanyId() As Integer
        Get
            Return intGrpCompanyId
        End Get
        Set(Value As Integer)
            intGrpCompanyId = Value
        End Set
    End Property

    ''' <summary>
    ''' Get PartyWise op stk only
    ''' </summary>
    ''' <Returns>Dataset</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnGetPartyWiseOPStk() As DataSet
        Dim DV As DataSet
        With clsdl
            .Name = strName
            .DBName = strdbname
            .ItemType = strItemType
            DV = .fnGetPartyWiseOPStk()
            Return DV
        End With
    End Function
    ''' <summary>
    ''' Saves the PartyWise op stk only
    ''' </summary>
    ''' <Returns>Boolean</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnSavePartyWiseOpStk() As Boolean
        With clsdl
            .Name = strName
            .DBName = strdbname
            .SalesAll = dtSalesAll
            .LoggedCompanyId = intLoggedCompanyID
            .GrpCompanyId = intGrpCompanyId
            .Lock_Status = blnLock_Status
            .UserId = strUserID
            .ItemType = strItemType
            Dim blnFlag As New Boolean
            blnFlag = .fnSavePartyWiseOpStk()
            Return blnFlag
        End With
    End Function
    ''' <summary>
    ''' Gets item Wise rate
    ''' </summary>
    ''' <Returns>DataSet</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnItemWiseRate() As DataSet
        With clsdl
            .DBName = strdbname
            ' The item name is taken from Name, not ItemName, so Name must hold the item before
            ' calling.
            .ItemName = strName
            .ItemType = strItemType
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnItemWiseRate()
        End With
    End Function
    ''' <summary>
    ''' Gets items for item wise rate
    ''' </summary>
    ''' <Returns>DataSet</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Function fnGetItemsForItemWiseRate() As DataSet
        With clsdl
            ' Only DBName is sent. Company and item type from earlier calls are neither passed nor
            ' cleared.
            .DBName = strdbname
            Return .fnGetItemsForItemWiseRate()
        End With
    End Function
End Class
