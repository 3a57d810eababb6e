' Wraps the data layer for report sets. Callers first set properties such as DBName, Id, Name and
' MenuTag, then call a method. That method builds a fresh clsDataLayer for DBName, copies over
' only the fields its operation needs, and returns the data layer's result. No data layer state is
' kept between calls, because Dl is replaced each time. The two save methods copy the data layer's
' Id back afterwards, so Id then holds whatever the save left there.
Imports SolleTix.Galnelin.DataLayer
Imports System.Data

Public Class clsBLReportSet
    ''' <summary>
    ''' Replaced by a new instance in every data-access method, so values set on one instance never
    ''' carry over to the next call.
    ''' </summary>
    Dim Dl As clsDataLayer
    Dim dtMapping, dtReportDtls As DataTable
    Dim strMenuTag, strInstance, strName, StrUser, strdbname, strMsg As String
    Dim intId, intComID As Integer
#Region "Properties"
    ''' <summary>
    ''' Every data-access method reads this when constructing the data layer; if it was never set,
    ''' the constructor receives Nothing.
    ''' </summary>
    Public Property DBName() As String
        Get
            DBName = strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Name = strName
        End Get
        Set(ByVal value As String)
            strName = value
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            CompanyID = intComID
        End Get
        Set(ByVal value As Integer)
            intComID = value
        End Set
    End Property
    Public Property MenuTag() As String
        Get
            MenuTag = strMenuTag
        End Get
        Set(ByVal value As String)
            strMenuTag = value
        End Set
    End Property

    Public Property Instance() As String
        Get
            Instance = strInstance
        End Get
        Set(ByVal value As String)
            strInstance = value
        End Set
    End Property

    Public Property User() As String
        Get
            User = StrUser
        End Get
        Set(ByVal value As String)
            StrUser = value
        End Set
    End Property

    Public Property ReportDtlsDt() As DataTable
        Get
            ReportDtlsDt = dtReportDtls
        End Get
        Set(ByVal value As DataTable)
            dtReportDtls = value
        End Set
    End Property
    Public Property Mapping() As DataTable
        Get
            Mapping = dtMapping
        End Get
        Set(ByVal value As DataTable)
            dtMapping = value
        End Set
    End Property
    Public Property Id() As Integer
        Get
            Id = intId
        End Get
        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property
    Public Property Message() As String
        Get
            Message = strMsg
        End Get
        Set(ByVal value As String)
            strMsg = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Returns a new table with no rows on each call. Its columns are a String Control and Value,
    ''' two Boolean flags StartDate and EndDate, and an Integer Order. It is only a layout in
    ''' memory, does not touch the database, and is not tied to ReportDtlsDt unless a caller assigns
    ''' it there.
    ''' </summary>
    Public Function fnGetReportDtlDT() As DataTable
        fnGetReportDtlDT = New DataTable
        With fnGetReportDtlDT
            .Columns.Add("Control", GetType(String))
            .Columns.Add("Value", GetType(String))
            .Columns.Add("StartDate", GetType(Boolean))
            .Columns.Add("EndDate", GetType(Boolean))
            .Columns.Add("Order", GetType(Integer))
        End With
    End Function

    Public Function fnGetReportSetHdr() As DataTable
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        Dl.MenuTag = strMenuTag
        fnGetReportSetHdr = Dl.fnGetReportSetHdr
    End Function
    ''' <summary>
    ''' Sends Id, Name, MenuTag, Instance, the user and the ReportDtlsDt table; Mapping is not
    ''' passed here.
    ''' </summary>
    Public Function fnSaveReportDtls() As Boolean
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            .Name = strName
            .MenuTag = strMenuTag
            .Instance = strInstance
            .UserId = StrUser
            .RSD = dtReportDtls
            fnSaveReportDtls = .fnSaveReportSetDtl
            ' Read back after the save so this object's Id matches the data layer's, including any
            ' new Id the data layer assigned to a freshly saved record.
            intId = .Id
        End With
    End Function
    ''' <summary>
    ''' Looks up by Name and MenuTag rather than by Id.
    ''' </summary>
    Public Function fnGetReportSetDtl() As DataTable
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Name = strName
            .MenuTag = strMenuTag
            fnGetReportSetDtl = .fnGetReportSetDtl
        End With
    End Function
    ''' <summary>
    ''' Any result of the data layer call is discarded; fnCanDeleteReportSetHdr queries with the
    ''' same Id, so callers can ask it before deleting.
    ''' </summary>
    Public Sub fnDeleteReportSetHdr()
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            .fnDeleteReportSetHdr()
        End With
    End Sub
    Public Function fnCanDeleteReportSetHdr() As Boolean
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            fnCanDeleteReportSetHdr = .fnCanDeleteReportSetHdr()
        End With
    End Function
    Public Function fnDeleteReportSet() As Boolean
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            fnDeleteReportSet = .fnDeleteReportSet
        End With
    End Function

    Public Function fnReportHdrExists() As Boolean
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Name = strName
            .MenuTag = strMenuTag
            fnReportHdrExists = .fnReportHdrExists
        End With
    End Function
    ''' <summary>
    ''' Passes only the database name, so no property other than DBName affects the result.
    ''' </summary>
    Public Function fnGetReportSet() As DataTable
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        fnGetReportSet = Dl.fnGetReportSet
    End Function
    Public Function fnGetReportSetDetails() As DataTable
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            fnGetReportSetDetails = .fnGetReportSetDetails
        End With
    End Function
    ''' <summary>
    ''' Unlike fnSaveReportDtls, this sends Mapping rather than ReportDtlsDt and passes neither
    ''' MenuTag nor Instance; blnDeleteDtl goes straight through to the data layer.
    ''' </summary>
    Public Function fnSaveReportSet(ByVal blnDeleteDtl As Boolean) As Boolean
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            .Name = strName
            .UserId = StrUser
            .Mapping = dtMapping
            fnSaveReportSet = .fnSaveReportSet(blnDeleteDtl)
            ' Same read-back as in fnSaveReportDtls, so Id reflects the data layer's value after
            ' the save.
            intId = .Id
        End With
    End Function

    ''' <summary>
    ''' Both dates pass through as strings, unchanged; Id is the only property taken from this
    ''' object.
    ''' </summary>
    Public Function fnGetReportsetForReportSet(ByVal strStartdate As String, ByVal strEndDate As String) As DataSet
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            fnGetReportsetForReportSet = .fnGetReportsetForReportSet(strStartdate, strEndDate)
        End With
    End Function
    ''' <summary>
    ''' The parameter hides the strName field, so the name checked is the argument rather than the
    ''' Name property, while Id still comes from the field.
    ''' </summary>
    Public Function fnValidateReportSet(ByVal strName As String) As Boolean
        Dl = New clsDataLayer(DBName, clsDataLayer.DataBaseType.DotNet)
        With Dl
            .Id = intId
            fnValidateReportSet = .fnValidateReportSet(strName)
        End With
    End Function
End Class
