' Holds one inventory item's attributes in memory and relays them to a single data-layer instance
' created in the constructor. Each data method first copies DBName onto that shared instance, and
' where needed the item type, id and the other fields. It then calls the matching data-layer
' method and returns that result unchanged. fnAddNewItem and fnEditItem send the full set of
' fields, fnDeleteItem and fnIsDuplicateItem send only the keys they use, and the lookup methods
' send DBName alone or DBName plus the type. No method copies values back from the data layer into
' these fields, so callers fill the properties first and read results only from the return values.
Option Explicit On
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLItem

    ''' <summary>
    ''' Created once in New and shared by every method below; each method writes only the properties
    ''' it needs onto it before calling.
    ''' </summary>
    Private clsDataLayer As SolleTix.Galnelin.DataLayer.clsDataLayer

    Private strItemType As String = "" 'P-P, I - Implements, C - Consumables 
    Private strItemName As String = ""
    Private strItemShortName As String = ""
    ''' <summary>
    ''' Assigning Nothing to an Integer gives 0, so the decimal count starts at zero rather than
    ''' being empty.
    ''' </summary>
    Private intDecimalPoints As Integer = Nothing
    Private strItemRemarks As String = ""
    Private dtActiveStartDate As Date
    Private dtActiveEndDate As String
    Private blnLockStatus As Boolean
    Private intUserId As Integer = 0
    ''' <summary>
    ''' Kept as text even though ID exposes it as an Integer; fnEditItem, fnAddNewItem, fnDeleteItem
    ''' and fnIsDuplicateItem each pass it through CInt before sending it.
    ''' </summary>
    Private intId As String
    Private strUnit As String
    Private dblMinLevel As Double
    Private dblMaxLevel As Double
    Private dblReOrderLevel As Double
    Private blnInventoryReq As Boolean
    Private dblSTDWt As Double
    Private dblScrapWt As Double
    Private blnRatePerThousand As Boolean
    Private dblCoreWt As Double
    Private strGroupName As String
    Private strRollNoPrefix As String
    Private blnDiscAppl As Boolean
    Private blnMaintInvent As Boolean

    ''' <summary>
    ''' Starts as an empty string, so the add and edit methods send "" rather than Nothing when it
    ''' was never assigned.
    ''' </summary>
    Private strItemPackingType As String = ""

    Public Property ItemPackingType As String
        Get
            Return strItemPackingType
        End Get
        Set(ByVal value As String)
            strItemPackingType = value
        End Set
    End Property

    Private dblOpBal As Double
    Public Property Opbal_IM() As Double
        Get
            Return dblOpBal
        End Get
        Set(ByVal value As Double)
            dblOpBal = value
        End Set
    End Property
    Private strChHead As String
    ''' <summary>
    ''' Sent to the data layer under the name ChapterHd by fnEditItem and fnAddNewItem.
    ''' </summary>
    Public Property ChHead() As String
        Get
            Return strChHead
        End Get
        Set(ByVal value As String)
            strChHead = value
        End Set
    End Property
    Private strDBName As String
    ''' <summary>
    ''' Read by every data method in this class, which copies it onto the data layer before calling;
    ''' it stays Nothing until assigned.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property

    ''' <summary>
    ''' Converts on each access: setting 42 stores "42", and reading runs CInt on that text to give
    ''' 42 again, so a stored value that is not numeric makes the getter throw.
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return CInt(intId)
        End Get
        Set(ByVal Value As Integer)
            intId = CStr(Value)
        End Set
    End Property

    ''' <summary>
    ''' Read only by fnIsDuplicateItem, which sends it as the data layer's RollNo; the add and edit
    ''' methods do not send it.
    ''' </summary>
    Public Property RollNoPrefix() As String
        Get
            Return strRollNoPrefix
        End Get
        Set(ByVal Value As String)
            strRollNoPrefix = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as an Integer here but sent as text by fnEditItem and fnAddNewItem, so 7 goes across as
    ''' "7".
    ''' </summary>
    Public Property UserId() As Integer
        Get
            Return intUserId
        End Get
        Set(ByVal Value As Integer)
            intUserId = Value
        End Set
    End Property

    Private strHSNCode As String
    Public Property HSNCode() As String
        Get
            Return strHSNCode
        End Get
        Set(ByVal value As String)
            strHSNCode = value
        End Set
    End Property

    Public Property OrgName() As String
        Get
            Return intId
        End Get
        Set(ByVal Value As String)
            intId = Value
        End Set
    End Property

    Public Property ItemName() As String
        Get
            Return strItemName
        End Get
        Set(ByVal Value As String)
            strItemName = Value
        End Set
    End Property

    Public Property GroupName() As String
        Get
            Return strGroupName
        End Get
        Set(ByVal Value As String)
            strGroupName = Value
        End Set
    End Property
    Private strItemGroupName As String
    Public Property ItemGroupName As String
        Get
            Return strItemGroupName
        End Get
        Set(value As String)
            strItemGroupName = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as the data layer's Type by fnGetItems, fnGetItemsForEdit, fnGetReportSource,
    ''' fnEditItem and fnAddNewItem, so it must be set before those calls to pass anything but "".
    ''' </summary>
    Public Property ItemType() As String
        Get
            Return strItemType
        End Get
        Set(ByVal Value As String)
            strItemType = Value
        End Set
    End Property
    Public Property ItemShortName() As String
        Get
            Return strItemShortName
        End Get
        Set(ByVal Value As String)
            strItemShortName = Value
        End Set
    End Property

    Private intRatePer As Integer
    Public Property RatePer() As Integer
        Get
            Return intRatePer
        End Get
        Set(ByVal Value As Integer)
            intRatePer = Value
        End Set
    End Property

    Private strTaxAc As String
    Public Property TaxAc() As String
        Get
            Return strTaxAc
        End Get
        Set(ByVal Value As String)
            strTaxAc = Value
        End Set
    End Property

    Public Property Unit() As String
        Get
            Return strUnit
        End Get
        Set(ByVal Value As String)
            strUnit = Value
        End Set
    End Property

    Public Property MinLevel() As Double
        Get
            Return dblMinLevel
        End Get
        Set(ByVal Value As Double)
            dblMinLevel = Value
        End Set
    End Property

    Public Property MaxLevel() As Double
        Get
            Return dblMaxLevel
        End Get
        Set(ByVal Value As Double)
            dblMaxLevel = Value
        End Set
    End Property

    Public Property ReOrderLevel() As Double
        Get
            Return dblReOrderLevel
        End Get
        Set(ByVal Value As Double)
            dblReOrderLevel = Value
        End Set
    End Property

    Public Property STDWt() As Double
        Get
            Return dblSTDWt
        End Get
        Set(ByVal Value As Double)
            dblSTDWt = Value
        End Set
    End Property

    Public Property ScrapWt() As Double
        Get
            Return dblScrapWt
        End Get
        Set(ByVal Value As Double)
            dblScrapWt = Value
        End Set
    End Property

    Public Property CoreWt() As Double
        Get
            Return dblCoreWt
        End Get
        Set(ByVal Value As Double)
            dblCoreWt = Value
        End Set
    End Property

    Public Property RatePerThousand() As Boolean
        Get
            Return blnRatePerThousand
        End Get
        Set(ByVal Value As Boolean)
            blnRatePerThousand = Value
        End Set
    End Property

    Private blnIsCatalog As Boolean
    Public Property IsCatalog() As Boolean
        Get
            Return blnIsCatalog
        End Get
        Set(ByVal Value As Boolean)
            blnIsCatalog = Value
        End Set
    End Property

    Public Property DiscAppl() As Boolean
        Get
            Return blnDiscAppl
        End Get
        Set(ByVal value As Boolean)
            blnDiscAppl = value
        End Set
    End Property

    Public Property InventoryReq() As Boolean
        Get
            Return blnInventoryReq
        End Get
        Set(ByVal Value As Boolean)
            blnInventoryReq = Value
        End Set
    End Property

    Public Property DecimalPoints() As Integer
        Get
            Return intDecimalPoints
        End Get
        Set(ByVal Value As Integer)
            intDecimalPoints = Value
        End Set
    End Property

    Public Property ItemRemarks() As String
        Get
            Return strItemRemarks
        End Get
        Set(ByVal Value As String)
            strItemRemarks = Value
        End Set
    End Property

    Public Property ItemActiveStartDate() As Date
        Get
            Return dtActiveStartDate
        End Get
        Set(ByVal Value As Date)
            dtActiveStartDate = Value
        End Set
    End Property

    Public Property ItemActiveEndDate() As String
        Get
            Return dtActiveEndDate
        End Get
        Set(ByVal Value As String)
            dtActiveEndDate = Value
        End Set
    End Property

    Public Property LockStatus() As Boolean
        Get
            Return blnLockStatus
        End Get
        Set(ByVal Value As Boolean)
            blnLockStatus = Value
        End Set
    End Property

    Private dblWt As Double
    Public Property Wt() As Double
        Get
            Return dblWt
        End Get
        Set(ByVal Value As Double)
            dblWt = Value
        End Set
    End Property

    Private dblDP As Double
    Public Property DP() As Double
        Get
            Return dblDP
        End Get
        Set(ByVal Value As Double)
            dblDP = Value
        End Set
    End Property

    Private dblMRP As Double
    Public Property MRP() As Double
        Get
            Return dblMRP
        End Get
        Set(ByVal Value As Double)
            dblMRP = Value
        End Set
    End Property

    Private strZip1 As String
    Public Property Zip1() As String
        Get
            Return strZip1
        End Get
        Set(ByVal Value As String)
            strZip1 = Value
        End Set
    End Property

    Public Property Zip2() As String
        Get
            Return strZip2
        End Get
        Set(ByVal Value As String)
            strZip2 = Value
        End Set
    End Property

    Public Property Zip3() As String
        Get
            Return strZip3
        End Get
        Set(ByVal Value As String)
            strZip3 = Value
        End Set
    End Property

    Public Property Zip4() As String
        Get
            Return strZip4
        End Get
        Set(ByVal Value As String)
            strZip4 = Value
        End Set
    End Property

    Public Property Zip5() As String
        Get
            Return strZip5
        End Get
        Set(ByVal Value As String)
            strZip5 = Value
        End Set
    End Property

    Private strZip2 As String
    Private strZip3 As String
    Private strZip4 As String
    Private strZip5 As String
    Private strErrMsg As String
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return strErrMsg
        End Get
    End Property

    Private strPerson As String
    Public Property Person() As String
        Get
            Return strPerson
        End Get
        Set(ByVal Value As String)
            strPerson = Value
        End Set
    End Property
    Private intMinStock As Integer
    Public Property MinStock() As Integer
        Get
            Return intMinStock
        End Get
        Set(ByVal Value As Integer)
            intMinStock = Value
        End Set
    End Property
    Private blnIsDiscontinued As Boolean
    Public Property IsDiscontinued() As Boolean
        Get
            Return blnIsDiscontinued
        End Get
        Set(ByVal Value As Boolean)
            blnIsDiscontinued = Value
        End Set
    End Property
    Private dblBasic_IM As Double
    ''' <summary>
    ''' Backed by dblBasic_IM and sent as the data layer's Basic by the add and edit methods.
    ''' </summary>
    Public Property Basic() As Double
        Get
            Return dblBasic_IM
        End Get
        Set(ByVal Value As Double)
            dblBasic_IM = Value
        End Set
    End Property
    Public Property MaintInvent() As Boolean
        Get
            Return blnMaintInvent
        End Get
        Set(ByVal value As Boolean)
            blnMaintInvent = value
        End Set
    End Property
    Private dblGSTPer As Double
    Public Property GSTPer() As Double
        Get
            Return dblGSTPer
        End Get
        Set(ByVal value As Double)
            dblGSTPer = value
        End Set
    End Property

    ''' <summary>
    ''' Sends only DBName, then returns the data layer's tax-account table as it comes.
    ''' </summary>
    Public Function fnGetTaxAc() As DataTable
        Dim tblTaxAc As New DataTable
        clsDataLayer.DBName = strDBName
        tblTaxAc = clsDataLayer.fnGetTaxAc
        Return tblTaxAc
    End Function

    ''' <summary>
    ''' Returns whatever fnGetTypeDtlDLUN yields for the current DBName; no other property is sent
    ''' first.
    ''' </summary>
    Public Function fnGetUnits() As DataTable
        Dim tblUnits As New DataTable
        clsDataLayer.DBName = strDBName
        tblUnits = clsDataLayer.fnGetTypeDtlDLUN()
        Return tblUnits
    End Function

    ''' <summary>
    ''' Returns a DataSet rather than a table, as the data layer's fnGetGroups does, after sending
    ''' only DBName.
    ''' </summary>
    Public Function fnGetGroups() As DataSet
        Dim tblGroupItems As New DataSet
        clsDataLayer.DBName = strDBName
        tblGroupItems = clsDataLayer.fnGetGroups
        Return tblGroupItems
    End Function

    Public Function fnGetItemPerson() As DataTable
        Dim tblPerson As New DataTable
        clsDataLayer.DBName = strDBName
        tblPerson = clsDataLayer.fnGetItemPerson
        Return tblPerson
    End Function

    ''' <summary>
    ''' Sends the current ItemType along with DBName, so the rows returned depend on ItemType; if it
    ''' was never set, the empty string from its initializer is sent.
    ''' </summary>
    Public Function fnGetItems() As DataTable
        Dim tblItems As New DataTable
        clsDataLayer.DBName = strDBName
        clsDataLayer.Type = strItemType
        tblItems = clsDataLayer.fnGetItems
        Return tblItems
    End Function

    ''' <summary>
    ''' Follows the same steps as fnGetItems but calls the data layer's fnGetItemsForEdit, so
    ''' ItemType matters here too.
    ''' </summary>
    Public Function fnGetItemsForEdit() As DataTable
        Dim tblEditItems As New DataTable
        clsDataLayer.DBName = strDBName
        clsDataLayer.Type = strItemType
        tblEditItems = clsDataLayer.fnGetItemsForEdit
        Return tblEditItems
    End Function

    ''' <summary>
    ''' Copies the whole item onto the data layer and returns its fnEditItem Boolean. The id text
    ''' goes through CInt, so "15" becomes 15, and UserId goes through CStr, so 7 becomes "7".
    ''' ItemGroupName and GroupName are sent as two separate values.
    ''' </summary>
    Public Function fnEditItem() As Boolean
        With clsDataLayer
            .DBName = strDBName
            .Id = CInt(intId)
            .Id = CInt(intId)
            .Type = strItemType
            .Name = strItemName
            .ShortName = strItemShortName
            .ItemGroupName = strItemGroupName
            .Group = strGroupName
            .Unitstr = strUnit
            .DecimalPoints = intDecimalPoints
            .Remarks = strItemRemarks
            .DiscAppl = blnDiscAppl
            .Wt = dblWt
            .DP = dblDP
            .MRP = dblMRP
            ' Reads the property rather than the field; both give strTaxAc, and Zip1 to Zip5 below
            ' work the same way.
            .TaxAc = TaxAc
            .Zip1 = Zip1
            .Zip2 = Zip2
            .Zip3 = Zip3
            .Zip4 = Zip4
            .Zip5 = Zip5
            .UserId = CStr(intUserId)
            .Lock_Status = blnLockStatus
            .InventoryReq = blnInventoryReq
            .Person = strPerson
            .MinStock = intMinStock
            .IsDiscontinued = blnIsDiscontinued
            .IsCatalog = blnIsCatalog
            .ChapterHd = strChHead
            .Opbal_IM = dblOpBal
            .Basic = dblBasic_IM
            .GSTPer = dblGSTPer
            .HSNCode = strHSNCode
            .MaintInvent = blnMaintInvent
            .ItemPackingType = strItemPackingType
        End With
        Return clsDataLayer.fnEditItem
    End Function

    ''' <summary>
    ''' Sends the same values as fnEditItem, only in a slightly different order, and returns the
    ''' data layer's fnAddNewItem Boolean. The id is converted with CInt here as well.
    ''' </summary>
    Public Function fnAddNewItem() As Boolean
        With clsDataLayer
            .DBName = strDBName
            .Id = CInt(intId)
            .Type = strItemType
            .Name = strItemName
            .ShortName = strItemShortName
            .Group = strGroupName
            .ItemGroupName = strItemGroupName
            .Unitstr = strUnit
            .DecimalPoints = intDecimalPoints
            .Remarks = strItemRemarks
            .DiscAppl = blnDiscAppl
            .Wt = dblWt
            .DP = dblDP
            .MRP = dblMRP
            .TaxAc = TaxAc
            .Zip1 = Zip1
            .Zip2 = Zip2
            .Zip3 = Zip3
            .Zip4 = Zip4
            .Zip5 = Zip5
            .UserId = CStr(intUserId)
            .Lock_Status = blnLockStatus
            .Person = strPerson
            .MinStock = intMinStock
            .InventoryReq = blnInventoryReq
            .IsDiscontinued = blnIsDiscontinued
            .IsCatalog = blnIsCatalog
            .ChapterHd = strChHead
            .Opbal_IM = dblOpBal
            .Basic = dblBasic_IM
            .GSTPer = dblGSTPer
            .HSNCode = strHSNCode
            .MaintInvent = blnMaintInvent
            .ItemPackingType = strItemPackingType
        End With
        Return clsDataLayer.fnAddNewItem
    End Function

    ''' <summary>
    ''' Sends only DBName and the id as an Integer, then returns the data layer's string result
    ''' unchanged.
    ''' </summary>
    Public Function fnDeleteItem() As String
        With clsDataLayer
            .DBName = strDBName
            .Id = CInt(intId)
        End With
        Return clsDataLayer.fnDeleteItem
    End Function

    ''' <summary>
    ''' Sends the id, ItemName, ItemShortName and RollNoPrefix, the last under the data layer's
    ''' RollNo property, and returns its string result unchanged.
    ''' </summary>
    Public Function fnIsDuplicateItem() As String
        With clsDataLayer
            .DBName = strDBName
            .Id = CInt(intId)
            .Name = strItemName
            .ShortName = strItemShortName
            .RollNo = strRollNoPrefix
        End With
        Return clsDataLayer.fnIsDuplicateItem
    End Function

    ''' <summary>
    ''' Sets Type before DBName; both must be in place before fnGetReportSourceForItems runs, and
    ''' the table it returns is passed straight back.
    ''' </summary>
    Public Function fnGetReportSource() As DataTable
        With clsDataLayer
            .Type = strItemType
            .DBName = strDBName
        End With
        Dim tblItemsReportSource As DataTable
        tblItemsReportSource = clsDataLayer.fnGetReportSourceForItems
        Return tblItemsReportSource
    End Function
    ''' <summary>
    ''' Only DBName is sent before the data layer's fnGetRatePerForItem is called.
    ''' </summary>
    Public Function fnGetRatePerForItem() As DataTable
        With clsDataLayer
            .DBName = strDBName

        End With
        Dim tblForRatePer As DataTable
        tblForRatePer = clsDataLayer.fnGetRatePerForItem
        Return tblForRatePer
    End Function
    ''' <summary>
    ''' Returns the data layer's fnGetTypeDtlDLIG table for the current DBName, with nothing else
    ''' sent.
    ''' </summary>
    Public Function fnFillItemGroupMaster() As DataTable
        With clsDataLayer
            .DBName = strDBName
        End With
        Dim tblForGroup As DataTable
        tblForGroup = clsDataLayer.fnGetTypeDtlDLIG
        Return tblForGroup
    End Function

    ''' <summary>
    ''' Uses the data layer's parameterless constructor, so every method here picks the database by
    ''' copying DBName across first.
    ''' </summary>
    Public Sub New()
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub
End Class
