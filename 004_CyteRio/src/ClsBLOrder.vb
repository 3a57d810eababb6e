' Business layer for orders. It holds the order header, export terms and item table in private
' fields exposed as properties. One data-layer object is created in New and reused by every
' method. Each method copies the fields it needs onto that object, calls the data-layer method of
' the same name, and may copy Message, TransNo or PartyOrderNo back. Every method except
' fnGetFields sends DBName, so set DBName and CompanyID before calling anything. Values assigned
' to the shared data-layer object by one call stay on it for later calls.
Imports SolleTix.Galnelin.DataLayer
Public Class ClsBLOrder

    ''' <summary>
    ''' Assigned only in New and shared by all methods. A value set on it by an earlier call, such
    ''' as Criteria or StartDate, is still there when a later method runs unless that method
    ''' overwrites it.
    ''' </summary>
    Private clsDLOrder As clsDataLayer
    Private strItemName, strCriteria, strTransNo, strPartyOrderNo, strDeliverySch, strBornBy, strDispThro, strInspectionAt, strValidFor, strPaymentTerms, strSpecialRemark As String
    Private intAcID, intComID As Integer
    Private strACName As String
    Private intModifiedID As Integer
    Private dtTransDate As Date
    ''' <summary>
    ''' Holds a String even though its prefix suggests a date. Insert and update pass it unchanged
    ''' to the data layer's DueDt.
    ''' </summary>
    Private dtDueDate As String
    Private StrMsg As String
    Private strUserID As String
    Private blnLockStatus As Boolean
    Private dtItemDetails As DataTable
    ''' <summary>
    ''' Only fnInsertOrder sends these two dates to the data layer. fnUpdateOrder does not assign
    ''' StartDate or EndDate.
    ''' </summary>
    Private dtEndDate, dtStartDate As Date

    Private strPartyName1 As String
    Private strCurr As String
    Private strCif As String
    Private strConOri As String
    Private strConFi As String
    Private strFiaDes As String
    Private strPrecar As String
    Private strPlaPreCar As String
    Private strVessel As String
    Private strPortdis1 As String
    Private strPortLo As String
    Private strTemDel As String
    Private strPayTem As String
    Private strPartyPurchase As String
    Private INTDOCID As Integer
    Private dtDocTable As DataTable
    Private intDeletedBy As Integer
    Private strDBname As String

    Property ItemName() As String
        Get
            Return strItemName
        End Get
        Set(ByVal Value As String)
            strItemName = Value
        End Set
    End Property
    Property AsOnDate() As Date
        Get
            Return dtAsOnDate
        End Get
        Set(ByVal Value As Date)
            dtAsOnDate = Value
        End Set
    End Property
    Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property
    Private dtAsOnDate As Date

    Property TransNo() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal Value As String)
            strTransNo = Value
        End Set
    End Property

    Property PartyOrderNo() As String
        Get
            Return strPartyOrderNo
        End Get
        Set(ByVal Value As String)
            strPartyOrderNo = Value
        End Set
    End Property

    Property DelieverySch() As String
        Get
            Return strDeliverySch
        End Get
        Set(ByVal Value As String)
            strDeliverySch = Value
        End Set
    End Property

    Property BornBy() As String
        Get
            Return strBornBy
        End Get
        Set(ByVal Value As String)
            strBornBy = Value
        End Set
    End Property

    Property Disp_Thro() As String
        Get
            Return strDispThro
        End Get
        Set(ByVal Value As String)
            strDispThro = Value
        End Set
    End Property

    Property InspectionAt() As String
        Get
            Return strInspectionAt
        End Get
        Set(ByVal Value As String)
            strInspectionAt = Value
        End Set
    End Property

    Property ValidFor() As String
        Get
            Return strValidFor
        End Get
        Set(ByVal Value As String)
            strValidFor = Value
        End Set
    End Property

    Property PaymentTerms() As String
        Get
            Return strPaymentTerms
        End Get
        Set(ByVal Value As String)
            strPaymentTerms = Value
        End Set
    End Property

    Property SpecialRemark() As String
        Get
            Return strSpecialRemark
        End Get
        Set(ByVal Value As String)
            strSpecialRemark = Value
        End Set
    End Property

    Property AccountID() As Integer
        Get
            Return intAcID
        End Get
        Set(ByVal Value As Integer)
            intAcID = Value
        End Set
    End Property

    Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property

    Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property

    Property ModifiedID() As Integer
        Get
            Return intModifiedID
        End Get
        Set(ByVal Value As Integer)
            intModifiedID = Value
        End Set
    End Property

    Property TransactionDate() As Date
        Get
            Return dtTransDate
        End Get
        Set(ByVal Value As Date)
            dtTransDate = Value
        End Set
    End Property

    Property DueDt() As String
        Get
            Return dtDueDate
        End Get
        Set(ByVal Value As String)
            dtDueDate = Value
        End Set
    End Property

    Property Message() As String
        Get
            Return StrMsg
        End Get
        Set(ByVal Value As String)
            StrMsg = Value
        End Set
    End Property

    Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal Value As String)
            strUserID = Value
        End Set
    End Property

    Property Lock_Status() As Boolean
        Get
            Return blnLockStatus
        End Get
        Set(ByVal Value As Boolean)
            blnLockStatus = Value
        End Set
    End Property

    Property ItemTable() As DataTable
        Get
            Return dtItemDetails
        End Get
        Set(ByVal Value As DataTable)
            dtItemDetails = Value
        End Set
    End Property

    Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property

    Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property

    Property PartyName1() As String
        Get
            Return strPartyName1
        End Get
        Set(ByVal Value As String)
            strPartyName1 = Value
        End Set
    End Property

    Property Curr() As String
        Get
            Return strCurr
        End Get
        Set(ByVal Value As String)
            strCurr = Value
        End Set
    End Property

    Property Cif() As String
        Get
            Return strCif
        End Get
        Set(ByVal Value As String)
            strCif = Value
        End Set
    End Property

    Property ConOri() As String
        Get
            Return strConOri
        End Get
        Set(ByVal Value As String)
            strConOri = Value
        End Set
    End Property

    Property ConFi() As String
        Get
            Return strConFi
        End Get
        Set(ByVal Value As String)
            strConFi = Value
        End Set
    End Property

    Property FiaDes() As String
        Get
            Return strFiaDes
        End Get
        Set(ByVal Value As String)
            strFiaDes = Value
        End Set
    End Property

    Property Precar() As String
        Get
            Return strPrecar
        End Get
        Set(ByVal Value As String)
            strPrecar = Value
        End Set
    End Property

    Property PlaPreCar() As String
        Get
            Return strPlaPreCar
        End Get
        Set(ByVal Value As String)
            strPlaPreCar = Value
        End Set
    End Property

    Property Vessel() As String
        Get
            Return strVessel
        End Get
        Set(ByVal Value As String)
            strVessel = Value
        End Set
    End Property

    Property Portdis() As String
        Get
            Return strPortdis1
        End Get
        Set(ByVal Value As String)
            strPortdis1 = Value
        End Set
    End Property

    Property PortLo() As String
        Get
            Return strPortLo
        End Get
        Set(ByVal Value As String)
            strPortLo = Value
        End Set
    End Property

    Property TemDel() As String
        Get
            Return strTemDel
        End Get
        Set(ByVal Value As String)
            strTemDel = Value
        End Set
    End Property

    Property PayTem() As String
        Get
            Return strPayTem
        End Get
        Set(ByVal Value As String)
            strPayTem = Value
        End Set
    End Property

    Property PartyPurchase() As String
        Get
            Return strPartyPurchase
        End Get
        Set(ByVal Value As String)
            strPartyPurchase = Value
        End Set
    End Property

    Property DocumentID() As Integer
        Get
            Return INTDOCID
        End Get
        Set(ByVal Value As Integer)
            INTDOCID = Value
        End Set
    End Property
    Property DocumentTable() As DataTable
        Get
            Return dtDocTable
        End Get
        Set(ByVal Value As DataTable)
            dtDocTable = Value
        End Set
    End Property
    Property DeletedBy() As Integer
        Get
            Return intDeletedBy
        End Get
        Set(ByVal value As Integer)
            intDeletedBy = value
        End Set
    End Property
    Property DBName() As String
        Get
            Return strDBname
        End Get
        Set(ByVal Value As String)
            strDBname = Value
        End Set
    End Property
    ''' <summary>
    ''' Sends the company as CompanyId rather than the LoggedCompanyId used by the other methods.
    ''' The empty DataSet created on the next line is replaced by whatever the data layer returns.
    ''' </summary>
    Function fnGetAllDataSourceForOrder() As DataSet
        Dim dsTemp As New DataSet
        With clsDLOrder
            .CompanyId = intComID
            .DBName = strDBname
            dsTemp = .fnGetAllDataSourceForOrder()
        End With
        Return dsTemp
    End Function
    ''' <summary>
    ''' Sets only View, not DBName or the company, so the query runs with whatever state earlier
    ''' calls left on the shared data-layer object. Reading Tables(0) throws if the returned set is
    ''' Nothing or has no tables.
    ''' </summary>
    Function fnGetFields() As DataTable
        Dim dsFields As New DataSet
        clsDLOrder.View = "vwOrder"
        dsFields = clsDLOrder.fnGetFieldsForCriteriaBuilder
        Return dsFields.Tables(0)

    End Function

    ''' <summary>
    ''' The Criteria text is passed through exactly as the caller set it. Nothing here checks or
    ''' builds it.
    ''' </summary>
    Function FnGetAllOrders() As DataTable
        Dim dtTable As New DataTable
        With clsDLOrder
            .Criteria = strCriteria
            .LoggedCompanyId = intComID
            .DBName = strDBname
            dtTable = .fnGetAllOrders()
        End With

        Return dtTable
    End Function

    Function fnGetOrderNoForPurchaseOrder() As Integer
        With clsDLOrder
            .DBName = strDBname
            ' The data-layer result is turned into text and then parsed as an Integer. For
            ' example, 17 or "17" both give 17. Empty or non-numeric text makes CInt throw an
            ' InvalidCastException, which this method does not catch.
            fnGetOrderNoForPurchaseOrder = CInt(CStr(.fnGetOrderNoForPurchaseOrder))
        End With
    End Function

    ''' <summary>
    ''' The record is chosen by TransNo together with DocumentID, so set both before calling. The
    ''' data layer's DataSet is returned directly from inside the With block.
    ''' </summary>
    Function fnGetOrderDetails() As DataSet
        Dim dsOrder As New DataSet
        With clsDLOrder
            .TransNo = strTransNo
            .Doc_ID = INTDOCID
            .LoggedCompanyId = intComID
            .DBName = strDBname
            Return .fnGetOrderDetails()
        End With
    End Function

    ''' <summary>
    ''' Deletes by TransNo and Doc_ID in the logged company. Message is copied back
    ''' afterwards so the caller can show the data layer's text, whether or not the delete
    ''' succeeded.
    ''' </summary>
    Function fnDeleteOrder() As Boolean
        With clsDLOrder
            .TransNo = strTransNo
            .Doc_ID = INTDOCID
            .LoggedCompanyId = intComID
            .DBName = strDBname
            fnDeleteOrder = .fnDeleteOrder()
            StrMsg = .Message
        End With
    End Function

    ''' <summary>
    ''' Returns True only when the data layer's check yields an empty string, and False for any
    ''' other text. Nothing also counts as empty here, because VB's = treats Nothing and "" as equal
    ''' for strings. Callers must read True as "no text came back", not as "duplicate found".
    ''' </summary>
    Function fnIsDuplicateOrderNo() As Boolean
        With clsDLOrder
            .TransNo = strTransNo
            .PartyOrderNo = strPartyOrderNo
            .Ac_Name = strACName
            .LoggedCompanyId = intComID
            .DBName = strDBname
            If .fnIsDuplicateOrderNo() = "" Then
                Return True
            Else
                Return False
            End If
        End With

    End Function

    Private strPOExpShipmentTime, strPOExpPacking, strPOExpQaulityStandard, strPOExpCurrency As String
    Property POExpShipmentTime() As String
        Get
            Return strPOExpShipmentTime
        End Get
        Set(ByVal Value As String)
            strPOExpShipmentTime = Value
        End Set
    End Property
    Property POExpPacking() As String
        Get
            Return strPOExpPacking
        End Get
        Set(ByVal Value As String)
            strPOExpPacking = Value
        End Set
    End Property
    Property POExpQaulityStandard() As String
        Get
            Return strPOExpQaulityStandard
        End Get
        Set(ByVal Value As String)
            strPOExpQaulityStandard = Value
        End Set
    End Property
    Property POExpCurrency() As String
        Get
            Return strPOExpCurrency
        End Get
        Set(ByVal Value As String)
            strPOExpCurrency = Value
        End Set
    End Property
    ''' <summary>
    ''' Copies every header field, the extra shipping terms, StartDate, EndDate and the item table
    ''' onto the data layer, then inserts.
    ''' </summary>
    Function fnInsertOrder() As Boolean
        With clsDLOrder
            .TransNo = strTransNo
            .TransactionDate = dtTransDate
            .Ac_Name = strACName
            .PartyOrderNo = strPartyOrderNo
            .DelieverySch = strDeliverySch
            .InspectionAt = strInspectionAt
            .BornBy = strBornBy
            .Disp_Thro = strDispThro
            .DueDt = dtDueDate
            .ValidFor = strValidFor
            .PaymentTerms = strPaymentTerms
            .SpecialRemark = strSpecialRemark
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .LoggedCompanyId = intComID
            .DBName = strDBname
            .Lock_Status = blnLockStatus
            .UserId = strUserID
            .Curr = strCurr
            .PlaPreCar = strPlaPreCar
            .Portdis = strPortdis1
            .PortLo = strPortLo
            .Precar = strPrecar
            .Vessel = strVessel
            .Cif = strCif
            .ConFi = strConFi
            .ConOri = strConOri
            .FiaDes = strFiaDes
            .PartyPurchase = strPartyPurchase
            .ItemDetails = dtItemDetails

            ' The return value is the insert's success flag. The three copies below run whether it
            ' is True or False.
            fnInsertOrder = .fnInsertOrder()
            StrMsg = .Message
            ' TransNo and PartyOrderNo are read back from the data layer after the insert.
            ' Whatever values it holds then become this object's values, so read them from here
            ' after inserting.
            strTransNo = .TransNo
            strPartyOrderNo = .PartyOrderNo
        End With
    End Function

    ''' <summary>
    ''' Sends the same fields as fnInsertOrder except StartDate and EndDate. If this object inserted
    ''' earlier, those dates from the insert are still set on the shared data layer. Only Message is
    ''' copied back, so TransNo and PartyOrderNo keep the caller's values.
    ''' </summary>
    Function fnUpdateOrder() As Boolean
        With clsDLOrder
            .TransNo = strTransNo
            .TransactionDate = dtTransDate
            .Ac_Name = strACName
            .PartyOrderNo = strPartyOrderNo
            .DelieverySch = strDeliverySch
            .InspectionAt = strInspectionAt
            .BornBy = strBornBy
            .Disp_Thro = strDispThro
            .DueDt = dtDueDate
            .ValidFor = strValidFor
            .PaymentTerms = strPaymentTerms
            .SpecialRemark = strSpecialRemark
            .LoggedCompanyId = intComID
            .DBName = strDBname
            .Lock_Status = blnLockStatus
            .UserId = strUserID
            .Curr = strCurr
            .PlaPreCar = strPlaPreCar
            .Portdis = strPortdis1
            .PortLo = strPortLo
            .Precar = strPrecar
            .Vessel = strVessel
            .Cif = strCif
            .ConFi = strConFi
            .ConOri = strConOri
            .FiaDes = strFiaDes
            .PartyPurchase = strPartyPurchase
            .ItemDetails = dtItemDetails

            fnUpdateOrder = .fnUpdateOrder()
            StrMsg = .Message
        End With
    End Function
    ''' <summary>
    ''' Any exception from the data layer is swallowed and Nothing is returned. Callers must test
    ''' for Nothing rather than catch. The exception text is kept in Message.
    ''' </summary>
    Function fnGetSingleOrder() As DataSet

        ' Replaced by the data layer's result on success. On failure the Catch returns Nothing
        ' instead of this empty set.
        Dim dsOrder As New DataSet
        Try
            With clsDLOrder
                .TransNo = strTransNo
                .LoggedCompanyId = intComID
                .DBName = strDBname
                dsOrder = .fnGetSingleOrder()

            End With
            Return dsOrder
        Catch ex As Exception
            StrMsg = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Looks up by account name and item name for the logged company. Like fnGetSingleOrder, any
    ''' exception is caught, its text goes to Message, and Nothing is returned.
    ''' </summary>
    Function fnGetRateAsratePer() As DataTable
        Dim dtTable As New DataTable
        Try
            With clsDLOrder
                .Ac_Name = strACName
                .ItemName = strItemName
                .LoggedCompanyId = intComID
                .DBName = strDBname
                dtTable = .fnGetRateAsratePer()
            End With
            Return dtTable
        Catch ex As Exception
            StrMsg = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the two methods above, there is no Try here, so a data-layer exception reaches the
    ''' caller.
    ''' </summary>
    Function fnSuggestLocalOrderNoGST() As DataTable
        With clsDLOrder
            .LoggedCompanyId = intComID
            .DBName = strDBname
            fnSuggestLocalOrderNoGST = .fnSuggestLocalOrderNoGST
        End With
    End Function

    ''' <summary>
    ''' The only place clsDLOrder is assigned. Every method depends on this constructor having run.
    ''' </summary>
    Public Sub New()
        clsDLOrder = New clsDataLayer
    End Sub
End Class
