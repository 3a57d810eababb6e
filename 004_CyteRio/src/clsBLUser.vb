Imports SolleTix.Galnelin.DataLayer

''' <summary>
''' Most members only hold values. Only the three fn methods reach the database: each sets DBName
''' from the DBName property, forwards the call to the data layer, and on any exception logs it and
''' returns Nothing.
''' </summary>
Public Class clsBLUser
    ''' <summary>
    ''' The field has the same name as its type. Inside this class, clsDataLayer.X therefore
    ''' resolves to this instance, not to a shared member of the type.
    ''' </summary>
    Private clsDataLayer As clsDataLayer
    Private strDoWhat As String
    ''' <summary>
    ''' Despite the prefix, this holds a String. The rights methods convert it with CInt, so "12"
    ''' becomes 12, while Nothing, "" or "abc" throws and ends in the catch block, which returns
    ''' Nothing.
    ''' </summary>
    Private intUserId As String
    Private intComId As Integer
    Private intPeriodId As Integer
    Private strName As String
    Private strDesignation As String
    Private strPwd As String
    Private strRole As String
    Private dtSuspendDate As Date
    Private dtPassDate As Date
    Private intCreatedId As String
    Private blnExpiry As Boolean
    Private strModule As String
    Private intMenuId As Integer
    Private intMenuGroup As Integer
    Private strMenuAccess As String
    ''' <summary>
    ''' Starts at 0, and only the ModuleCnt setter changes it.
    ''' </summary>
    Private intModuleCnt As Integer = 0
    ''' <summary>
    ''' The constructor gives the data layer no database name. Assign DBName before calling
    ''' fnGetUserMainRights, fnGetUserRights or fnGetUserActAcess, because each copies this value
    ''' onto the layer.
    ''' </summary>
    Private strdbname As String
    Private dtUserAccess As DataTable
    Private intModuleItemCnt As Integer
    Private dtINS As DataTable
    Private dtMAS As DataTable
    Private dtACT As DataTable
    Private dtMIS As DataTable
    Private dtMNT As DataTable

    Public Property DBName As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property UserId As String
        Get
            Return intUserId
        End Get
        Set(ByVal Value As String)
            intUserId = Value
        End Set
    End Property

    Public Property ModuleCnt() As Integer
        Get
            Return intModuleCnt
        End Get
        Set(ByVal Value As Integer)
            intModuleCnt = Value
        End Set
    End Property

    Public Property SetdtUserAccess() As DataTable
        Get
            Return dtUserAccess
        End Get
        Set(ByVal value As DataTable)
            dtUserAccess = value
        End Set
    End Property

    Public Property SetdtINS() As DataTable
        Get
            Return dtINS
        End Get
        Set(ByVal value As DataTable)
            dtINS = value
        End Set
    End Property

    Public Property SetdtMAS() As DataTable
        Get
            Return dtMAS
        End Get
        Set(ByVal value As DataTable)
            dtMAS = value
        End Set
    End Property

    Public Property SetdtACT() As DataTable
        Get
            Return dtACT
        End Get
        Set(ByVal value As DataTable)
            dtACT = value
        End Set
    End Property

    Public Property SetdtMIS() As DataTable
        Get
            Return dtMIS
        End Get
        Set(ByVal value As DataTable)
            dtMIS = value
        End Set
    End Property

    Public Property SetdtMNT() As DataTable
        Get
            Return dtMNT
        End Get
        Set(ByVal value As DataTable)
            dtMNT = value
        End Set
    End Property

    Public Property DoWhat() As String
        Get
            Return strDoWhat
        End Get
        Set(ByVal Value As String)
            strDoWhat = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property

    Public Property PeriodId() As Integer
        Get
            Return intPeriodId
        End Get
        Set(ByVal Value As Integer)
            intPeriodId = Value
        End Set
    End Property

    Public Property UserDesignation() As String
        Get
            Return strDesignation
        End Get
        Set(ByVal Value As String)
            strDesignation = Value
        End Set
    End Property

    Public Property ComId() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal Value As Integer)
            intComId = Value
        End Set
    End Property

    Public Property UserPassword() As String
        Get
            Return strPwd
        End Get
        Set(ByVal Value As String)
            strPwd = Value
        End Set
    End Property

    Public Property UserRole() As String
        Get
            Return strRole
        End Get
        Set(ByVal Value As String)
            strRole = Value
        End Set
    End Property

    Public Property UserPassDate() As Date
        Get
            Return dtPassDate
        End Get
        Set(ByVal Value As Date)
            dtPassDate = Value
        End Set
    End Property

    Public Property UserSuspendDate() As Date
        Get
            Return dtSuspendDate
        End Get
        Set(ByVal Value As Date)
            dtSuspendDate = Value
        End Set
    End Property

    Public Property CreatedId() As String
        Get
            Return intCreatedId
        End Get
        Set(ByVal Value As String)
            intCreatedId = Value
        End Set
    End Property

    Public Property UserExpiry() As Boolean
        Get
            Return blnExpiry
        End Get
        Set(ByVal Value As Boolean)
            blnExpiry = Value
        End Set
    End Property

    Public Property UserModule() As String
        Get
            Return strModule
        End Get
        Set(ByVal Value As String)
            strModule = Value
        End Set
    End Property

    Public Property UserMenuGroup() As Integer
        Get
            Return intMenuGroup
        End Get
        Set(ByVal Value As Integer)
            intMenuGroup = Value
        End Set
    End Property

    Public Property UserMenuId() As Integer
        Get
            Return intMenuId
        End Get
        Set(ByVal Value As Integer)
            intMenuId = Value
        End Set
    End Property

    Public Property UserMenuAccess() As String
        Get
            Return strMenuAccess
        End Get
        Set(ByVal Value As String)
            strMenuAccess = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets DBName and the numeric Id on the shared layer, then returns its table. A bad CInt
    ''' conversion, a failed query or any other exception is written with Trace.TraceError,
    ''' including the stack trace, and Nothing is returned. Callers must therefore test for Nothing
    ''' rather than expect an exception.
    ''' </summary>
    Public Function fnGetUserMainRights() As System.Data.DataTable
        Try
            clsDataLayer.DBName = strdbname
            clsDataLayer.Id = CInt(intUserId)
            Return clsDataLayer.fnGetUserMainRights()
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetUserMainRights: " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Takes the same inputs and handles errors the same way as fnGetUserMainRights, but calls the
    ''' layer's general rights query.
    ''' </summary>
    Public Function fnGetUserRights() As DataTable
        Try
            clsDataLayer.Id = CInt(intUserId)
            clsDataLayer.DBName = strdbname
            Return clsDataLayer.fnGetUserRights()
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetUserRights: " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The id comes from the intId argument, not the UserId property, and the layer's Id is not
    ''' assigned. Any Id set by an earlier rights call stays on the layer.
    ''' </summary>
    Public Function fnGetUserActAcess(ByVal intId As Integer) As DataSet
        Try
            clsDataLayer.DBName = strdbname
            Return clsDataLayer.fnGetUserActAcess(intId)
        Catch ex As Exception
            System.Diagnostics.Trace.TraceError("fnGetUserActAcess: " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' No database name is known at this point, so DBName must be assigned after construction and
    ''' before any fn call.
    ''' </summary>
    Public Sub New()
        clsDataLayer = New clsDataLayer
    End Sub

End Class
