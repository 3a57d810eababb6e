' Business-layer wrapper for per-document parameters such as narration mode, posting, ledger
' display, voucher printing and letterhead. The constructor stores only the database name. Each
' method then creates a new clsDataLayer for that name with the SqlServer type, copies the
' properties it needs, and returns the data-layer result. fnFillDocName needs only the database,
' fnSetControlOnDocType sends only DocId, and fnSaveDocParam sends every setting except DocType.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBlDocParameter
    ''' <summary>
    ''' Nothing until a method runs; each call replaces it with a new instance, so no data-layer
    ''' state carries from one call to the next.
    ''' </summary>
    Private Dl As clsDataLayer

    Private strUserId As String
    Private intDocId As Integer
    Private intId As Integer
    ''' <summary>
    ''' Held for callers only; none of the methods pass it to the data layer.
    ''' </summary>
    Private strDocType As String

    Private blnCommonNarr As Boolean
    Private blnLogin As Boolean
    Private strNarrMode As String
    Private blnAllowpost As Boolean
    Private blnWarnOnNag As Boolean
    Private blnTakeVoucher As Boolean
    Private blnShowLedger As Boolean
    Private blnPrintVoucher As Boolean
    Private strdbname As String
    ''' <summary>
    ''' Text value forwarded unchanged as the data layer's LetterHead in fnSaveDocParam.
    ''' </summary>
    Private rbtLetterHead As String

    Public Property UserId() As String
        Get
            Return strUserId
        End Get
        Set(ByVal value As String)
            strUserId = value
        End Set
    End Property

    Public Property DocId() As Integer
        Get
            Return intDocId
        End Get
        Set(ByVal value As Integer)
            intDocId = value
        End Set
    End Property

    Public Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property

    Public Property DocType() As String
        Get
            Return strDocType
        End Get
        Set(ByVal value As String)
            strDocType = value
        End Set
    End Property

    Public Property CommonNarr() As Boolean
        Get
            Return blnCommonNarr
        End Get
        Set(ByVal value As Boolean)
            blnCommonNarr = value
        End Set
    End Property

    Public Property Logincom() As Boolean
        Get
            Return blnLogin
        End Get
        Set(ByVal value As Boolean)
            blnLogin = value
        End Set
    End Property

    Public Property NarrMode() As String
        Get
            Return strNarrMode
        End Get
        Set(ByVal value As String)
            strNarrMode = value
        End Set
    End Property

    Public Property AllowPost() As Boolean
        Get
            Return blnAllowpost
        End Get
        Set(ByVal value As Boolean)
            blnAllowpost = value
        End Set
    End Property
    Public Property WarnOnNag() As Boolean
        Get
            ' Copying through a local has no effect; the getter simply returns the stored flag.
            Dim blntemp As Boolean
            blntemp = blnWarnOnNag
            Return blntemp
        End Get
        Set(ByVal value As Boolean)
            blnWarnOnNag = value
        End Set
    End Property
    Public Property TakeVoucher() As Boolean
        Get
            Return blnTakeVoucher
        End Get
        Set(ByVal value As Boolean)
            blnTakeVoucher = value
        End Set
    End Property
    Public Property ShowLedger() As Boolean
        Get
            Return blnShowLedger
        End Get
        Set(ByVal value As Boolean)
            blnShowLedger = value
        End Set
    End Property
    Public Property PrintVoucher() As Boolean
        Get
            Return blnPrintVoucher
        End Get
        Set(ByVal value As Boolean)
            blnPrintVoucher = value
        End Set
    End Property

    ''' <summary>
    ''' Changing DBName after construction redirects the next method call, because every call builds
    ''' its data layer from strdbname.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property
    Public Property LetterHead() As String
        Get
            Return rbtLetterHead
        End Get
        Set(ByVal value As String)
            rbtLetterHead = value
        End Set
    End Property
    Public Function fnFillDocName() As DataTable
        ' The database type is fixed to SqlServer for every call in this class.
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
        Return Dl.fnFillDocName
    End Function

    Public Function fnSetControlOnDocType() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
        With Dl
            .Doc_ID = intDocId
            fnSetControlOnDocType = .fnSetControlOnDocType
        End With
    End Function

    Public Function fnSaveDocParam() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
        With Dl
            .Doc_ID = intDocId
            ' Both Id and DocId are sent; the data layer receives them as Id and Doc_ID.
            .Id = intId
            .UserId = strUserId
            .CommonNarr = blnCommonNarr
            .NarrMode = strNarrMode
            .WarnOnNag = blnWarnOnNag
            .Logincom = blnLogin
            .AllowPost = blnAllowpost
            .ShowLedger = blnShowLedger
            .PrintVoucher = blnPrintVoucher
            .TakeVoucher = blnTakeVoucher
            .LetterHead = rbtLetterHead
            fnSaveDocParam = .fnSaveDocParam
        End With
    End Function

    ''' <summary>
    ''' Only the database name is stored here; the data layer is created later by each method.
    ''' </summary>
    Sub New(ByVal DbName As String)
        strdbname = DbName
    End Sub
End Class
