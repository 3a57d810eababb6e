Imports SolleTix.Galnelin.DataLayer
''' <summary>
''' Saves and reads a grid's sort order through one shared data-layer object created in the
''' constructor.
''' </summary>
Public Class ClsBLSaveSorting
    ''' <summary>
    ''' Created once in New and reused by every call, so whatever one method assigns stays on it
    ''' until another method overwrites it.
    ''' </summary>
    Dim Dl As SolleTix.Galnelin.DataLayer.clsDataLayer

    ''' <summary>
    ''' Both methods copy FormType, RptType and DBName to the data layer, so set all three before
    ''' calling either method.
    ''' </summary>
    Dim StrFormType As String
    Public Property FormType() As String
        Get
            Return StrFormType
        End Get
        Set(ByVal Value As String)
            StrFormType = Value
        End Set
    End Property

    Dim StrRptType As String
    Public Property RptType() As String
        Get
            Return StrRptType
        End Get
        Set(ByVal Value As String)
            StrRptType = Value
        End Set
    End Property

    Dim StrDgvName As String
    Public Property DgvName() As String
        Get
            Return StrDgvName
        End Get
        Set(ByVal Value As String)
            StrDgvName = Value
        End Set
    End Property

    Dim StrSortOrder As String
    Public Property SortOrder() As String
        Get
            Return StrSortOrder
        End Get
        Set(ByVal Value As String)
            StrSortOrder = Value
        End Set
    End Property

    Dim strDBName As String
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    ''' <summary>
    ''' MenuTag is stored here only, and neither method copies it to the data layer.
    ''' </summary>
    Dim strMenuTag As String
    Public Property MenuTag() As String
        Get
            Return strMenuTag
        End Get
        Set(ByVal Value As String)
            strMenuTag = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies five properties onto the data-layer object and returns the Boolean from its
    ''' fnSaveSort. An unset String property starts as Nothing and is passed as Nothing.
    ''' </summary>
    Public Function fnSaveSort() As Boolean
        With Dl
            .FormType = StrFormType
            .DgvName = StrDgvName
            .SortOrder = StrSortOrder
            .RptType = StrRptType
            ' DBName is assigned on every call, because New builds the data layer without a
            ' database name.
            .DBName = strDBName
            Return .fnSaveSort
        End With
    End Function

    ''' <summary>
    ''' Only FormType, RptType and DBName are sent. DgvName and SortOrder on the shared object keep
    ''' whatever an earlier fnSaveSort assigned.
    ''' </summary>
    Public Function fnGetSortOrder() As DataTable
        With Dl
            .FormType = StrFormType
            .RptType = StrRptType
            .DBName = strDBName
            Return .fnGetSortOrder
        End With
    End Function

    Sub New()
        ' This uses the parameterless data-layer constructor, unlike the ledger class, which
        ' passes a database name and type. Here that information arrives only through DBName on
        ' each call.
        Dl = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub
End Class
