' Maintains consignee records by copying a consignee's name, address, city, pincode, state, state
' code, GSTIN, distance, contact and phone into a data-layer object created in the constructor. It
' then calls add, edit, delete, duplicate, usage and state checks, or list queries. Every method
' sets DBName first, so DBName must be set before any call, and the functions have no access
' modifier, so they are Public by default. Add sends no ConsigneeId, while edit, delete, the usage
' check and the duplicate check send one.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBLConsigneeMaster
    ''' <summary>
    ''' Created once in the constructor and reused by every call, so each method sets all the values
    ''' its call needs.
    ''' </summary>
    Private clsDataLayer As DLPP.clsDataLayer
    Private intConsigneeId As Integer
    Private strConsigneeName As String
    Private strConsigneeAddress1 As String
    Private strDBName As String
    Private strConsigneeAddress2 As String
    Private strConsigneeCity As String
    Private strConsigneePincode As String
    Private strConsigneeState As String
    Private strConsigneeStateCode As String
    Private strConsigneeGSTINNo As String
    ''' <summary>
    ''' Kept as Double and sent as Distance by add and edit only.
    ''' </summary>
    Private DBLDistance As Double
    Private strConsigneeContactPerson As String
    Private strConsigneeTelNos As String
    ''' <summary>
    ''' Integer here, sent as UserId by add and edit.
    ''' </summary>
    Private intUserId As Integer
    Private strErrMsg As String
    Private strACName As String

    Private dtTable As DataTable

    Public Property ConsigneeId() As Integer
        Get
            Return Me.intConsigneeId
        End Get
        Set(ByVal Value As Integer)
            Me.intConsigneeId = Value
        End Set
    End Property
    Public Property ConsigneeName() As String
        Get
            Return Me.strConsigneeName
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeName = Value
        End Set
    End Property
    Public Property ConsigneeAddress1() As String
        Get
            Return Me.strConsigneeAddress1
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeAddress1 = Value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return Me.strDBName
        End Get
        Set(ByVal Value As String)
            Me.strDBName = Value
        End Set
    End Property
    Public Property ConsigneeAddress2() As String
        Get
            Return Me.strConsigneeAddress2
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeAddress2 = Value
        End Set
    End Property
    Public Property ConsigneeCity() As String
        Get
            Return Me.strConsigneeCity
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeCity = Value
        End Set
    End Property
    ''' <summary>
    ''' A string, so leading zeros in a pincode are kept.
    ''' </summary>
    Public Property ConsigneePincode() As String
        Get
            Return Me.strConsigneePincode
        End Get
        Set(ByVal Value As String)
            Me.strConsigneePincode = Value
        End Set
    End Property
    Public Property ConsigneeState() As String
        Get
            Return Me.strConsigneeState
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeState = Value
        End Set
    End Property
    Public Property ConsigneeStateCode() As String
        Get
            Return Me.strConsigneeStateCode
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeStateCode = Value
        End Set
    End Property
    Public Property ConsigneeGSTINNo() As String
        Get
            Return Me.strConsigneeGSTINNo
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeGSTINNo = Value
        End Set
    End Property
    Public Property Distance() As Double
        Get
            Return Me.DBLDistance
        End Get
        Set(ByVal Value As Double)
            Me.DBLDistance = Value
        End Set
    End Property
    Public Property ConsigneeContactPerson() As String
        Get
            Return Me.strConsigneeContactPerson
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeContactPerson = Value
        End Set
    End Property
    Public Property ConsigneeTelNos() As String
        Get
            Return Me.strConsigneeTelNos
        End Get
        Set(ByVal Value As String)
            Me.strConsigneeTelNos = Value
        End Set
    End Property
    Public Property UserId() As Integer
        Get
            Return Me.intUserId
        End Get
        Set(ByVal Value As Integer)
            Me.intUserId = Value
        End Set
    End Property
    ''' <summary>
    ''' ErrorMessage, Ac_Name and Table are stored for callers, and no method here sends them.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return Me.strErrMsg
        End Get
        Set(ByVal Value As String)
            Me.strErrMsg = Value
        End Set
    End Property

    Public Property Ac_Name() As String
        Get
            Return Me.strACName
        End Get
        Set(ByVal Value As String)
            Me.strACName = Value
        End Set
    End Property
    Public Property Table() As DataTable
        Get
            Return Me.dtTable
        End Get
        Set(ByVal Value As DataTable)
            Me.dtTable = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends every consignee field except ConsigneeId, so the new record's id is not chosen here;
    ''' returns the data layer's Boolean.
    ''' </summary>
    Function fnAddNewConsignee() As Boolean
        With clsDataLayer
            .DBName = strDBName
            .UserId = intUserId
            .ConsigneeName = strConsigneeName
            .ConsigneeAddress1 = strConsigneeAddress1
            .ConsigneeAddress2 = strConsigneeAddress2
            .ConsigneeCity = strConsigneeCity
            .ConsigneePincode = strConsigneePincode
            .ConsigneeState = strConsigneeState
            .ConsigneeContactPerson = strConsigneeContactPerson
            .ConsigneeTelNos = strConsigneeTelNos
            .ConsigneeStateCode = strConsigneeStateCode
            .ConsigneeGSTINNo = strConsigneeGSTINNo
            .Distance = DBLDistance
            Return .fnAddNewConsignee()
        End With
    End Function

    ''' <summary>
    ''' Sends the same fields as add plus ConsigneeId; keep the two lists in step when a field is
    ''' added.
    ''' </summary>
    Function fnEditConsigneeMaster() As String
        With clsDataLayer
            .DBName = strDBName
            .UserId = intUserId
            .ConsigneeId = intConsigneeId
            .ConsigneeName = strConsigneeName
            .ConsigneeAddress1 = strConsigneeAddress1
            .ConsigneeAddress2 = strConsigneeAddress2
            .ConsigneeCity = strConsigneeCity
            .ConsigneePincode = strConsigneePincode
            .ConsigneeState = strConsigneeState
            .ConsigneeContactPerson = strConsigneeContactPerson
            .ConsigneeTelNos = strConsigneeTelNos
            .ConsigneeStateCode = strConsigneeStateCode
            .ConsigneeGSTINNo = strConsigneeGSTINNo
            .Distance = DBLDistance
            ' Returns the data layer's string as is; it is not stored in ErrorMessage.
            Return .fnEditConsigneeMaster()
        End With
    End Function

    ''' <summary>
    ''' Sends only the state name and state code, along with the database.
    ''' </summary>
    Function fnValidateState() As Boolean
        With clsDataLayer
            .DBName = strDBName
            .ConsigneeState = strConsigneeState
            .ConsigneeStateCode = strConsigneeStateCode
            Return .fnValidateStateAndStateCode
        End With
    End Function

    ''' <summary>
    ''' Deletes by ConsigneeId alone; fnCheckForUsedofConsigneeMaster sends that same Id.
    ''' </summary>
    Function fnDeleteConsigneeMaster() As Boolean
        With clsDataLayer
            .DBName = strDBName
            .ConsigneeId = intConsigneeId
            Return .fnDeleteConsigneeMaster()
        End With
    End Function

    Function fnCheckForUsedofConsigneeMaster() As Boolean
        With clsDataLayer
            .DBName = strDBName
            .ConsigneeId = intConsigneeId
            Return .fnCheckForUsedofConsigneeMaster()
        End With
    End Function

    ''' <summary>
    ''' Returns the data layer's table directly, with only DBName set.
    ''' </summary>
    Function fnGetAllConsigneeMaster() As DataTable
        Dim dtTable As New DataTable
        With clsDataLayer
            .DBName = strDBName
            Return .fnGetAllConsigneeMaster
        End With
    End Function

    ''' <summary>
    ''' Calls the data layer's fnFillComboForState with only DBName sent.
    ''' </summary>
    Function fnGetAllStateForConsigneeMaster() As DataTable
        Dim dtTable As New DataTable
        With clsDataLayer
            .DBName = strDBName
            Return .fnFillComboForState
        End With
    End Function

    ''' <summary>
    ''' Sends only the Id, name and first address line; Address2, city and the other fields are not
    ''' among the values sent.
    ''' </summary>
    Function fnIsDuplicateConsignee() As Boolean
        With clsDataLayer
            .DBName = strDBName
            ' For a new consignee, ConsigneeId is still 0 unless set, and that 0 is sent.
            .ConsigneeId = intConsigneeId
            .ConsigneeName = strConsigneeName
            .ConsigneeAddress1 = strConsigneeAddress1
            Return .fnIsDuplicateConsignee()
        End With
    End Function
    ''' <summary>
    ''' Uses the parameterless data layer; the database is chosen per call from DBName.
    ''' </summary>
    Public Sub New()
        clsDataLayer = New DLPP.clsDataLayer()
    End Sub
End Class
