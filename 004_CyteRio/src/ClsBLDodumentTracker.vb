' Business-layer wrapper for a document tracker. Callers set the public properties, then call one
' of the fn methods. That method copies the values it needs onto one clsDataLayer instance made in
' the constructor and forwards to the data-layer method of the same name. Every method assigns
' DBName first, so that property must be set before any call. The two read methods catch
' exceptions and record the message in ErrorMessage; the add, save, edit, delete and
' duplicate-check methods let exceptions reach the caller, and only fnDeleteDocument copies the
' data layer's own error text back.
Imports SolleTix.Galnelin.DataLayer

Public Class ClsBLDodumentTracker
    ''' <summary>
    ''' Created once in Sub New and reused by every method, so all calls go through this one
    ''' data-layer object.
    ''' </summary>
    Private clsDL As clsDataLayer
    ''' <summary>
    ''' Written only when a read method fails or after a delete; nothing clears it, so a message
    ''' from an earlier call is still there after a later success.
    ''' </summary>
    Private strErrMsg As String
    Private intTrackId As Integer
    Private intCategoryID As Integer
    Private strTitle As String
    Private strPath As String
    Private strRemark As String
    Private intUserID As Integer
    Private strDBName As String
    Private strCatetgory As String
    Private strSubCatetgory As String
    Private dtpdate As Date
    Private strFileName As String

    Public Property Catetgory() As String
        Get
            Return strCatetgory
        End Get
        Set(ByVal value As String)
            strCatetgory = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    Public Property TrackID() As Integer
        Get
            Return intTrackId
        End Get
        Set(ByVal value As Integer)
            intTrackId = value
        End Set
    End Property

    Public Property CatetgoryID() As Integer
        Get
            Return intCategoryID
        End Get
        Set(ByVal value As Integer)
            intCategoryID = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return strErrMsg
        End Get
        Set(ByVal value As String)
            strErrMsg = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return strTitle
        End Get
        Set(ByVal value As String)
            strTitle = value
        End Set
    End Property
    Public Property Path() As String
        Get
            Return strPath
        End Get
        Set(ByVal value As String)
            strPath = value
        End Set
    End Property
    Public Property Remark() As String
        Get
            Return strRemark
        End Get
        Set(ByVal value As String)
            strRemark = value
        End Set
    End Property
    Public Property UserId() As Integer
        Get
            Return intUserID
        End Get
        Set(ByVal value As Integer)
            intUserID = value
        End Set
    End Property
    Public Property SubCatetgory() As String
        Get
            Return strSubCatetgory
        End Get
        Set(ByVal value As String)
            strSubCatetgory = value
        End Set
    End Property

    Public Property pdate() As Date
        Get
            Return dtpdate
        End Get
        Set(ByVal value As Date)
            dtpdate = value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return strFileName
        End Get
        Set(ByVal value As String)
            strFileName = value
        End Set
    End Property

    ''' <summary>
    ''' An exception yields an empty DataTable rather than Nothing, because dttable is created up
    ''' front and is replaced only when the data-layer call returns.
    ''' </summary>
    Public Function fnGetCategory() As DataTable
        Dim dttable As New DataTable
        Try
            With clsDL
                .DBName = strDBName
                dttable = .fnGetCategory()
            End With
        Catch ex As Exception
            strErrMsg = ex.Message
        End Try
        Return dttable
    End Function

    ''' <summary>
    ''' Same pattern as fnGetCategory: on error an empty DataSet comes back and the reason is left
    ''' in ErrorMessage.
    ''' </summary>
    Public Function fnGetDocTracker() As DataSet
        Dim ds As New DataSet
        Try
            With clsDL
                .DBName = strDBName
                ds = .fnGetDocTracker
            End With
        Catch ex As Exception
            strErrMsg = ex.Message
        End Try
        Return ds

    End Function
    ''' <summary>
    ''' Sends the category by its numeric ID, unlike fnSaveDocTracker, which sends category and
    ''' subcategory names; TrackID is not assigned here.
    ''' </summary>
    Public Function fnAddNewDocument() As Boolean
        With clsDL
            .DBName = strDBName
            .Title = strTitle
            .CatetgoryID = intCategoryID
            .Path = strPath
            .Remarks = strRemark
            ' The integer user ID is converted with CStr before it is assigned, so 42 is sent as
            ' "42".
            .UserId = CStr(intUserID)
            fnAddNewDocument = .fnAddNewDocument()
        End With
    End Function

    ''' <summary>
    ''' Saves a full tracker entry including the date and file name; category and subcategory go as
    ''' text, and CatetgoryID is not sent.
    ''' </summary>
    Public Function fnSaveDocTracker() As Boolean
        With clsDL
            .DBName = strDBName
            .pdate = dtpdate
            .TrackID = intTrackId
            .Catetgory = strCatetgory
            .SubCatetgory = strSubCatetgory
            .Title = strTitle
            .Path = strPath
            .Remarks = strRemark
            .UserId = CStr(intUserID)
            .FileName = strFileName
            fnSaveDocTracker = .fnSaveDocTracker()
        End With
    End Function

    ''' <summary>
    ''' Sends the same fields as fnAddNewDocument plus TrackID, which is the only property here that
    ''' identifies an existing record.
    ''' </summary>
    Public Function fnEditDocument() As Boolean
        With clsDL
            .DBName = strDBName
            .Title = strTitle
            .CatetgoryID = intCategoryID
            .Path = strPath
            .Remarks = strRemark
            .UserId = CStr(intUserID)
            .TrackID = intTrackId
            fnEditDocument = .fnEditDocument()
        End With
    End Function

    Public Function fnDeleteDocument() As Boolean
        With clsDL
            .DBName = strDBName
            .TrackID = intTrackId
            fnDeleteDocument = .fnDeleteDocument()
            ' Copied after the call, so the caller sees the data layer's message even when the
            ' delete returns False.
            strErrMsg = .ErrorMessage
        End With
    End Function

    ''' <summary>
    ''' Sends TrackID with the title, category and subcategory names and returns the data layer's
    ''' String result unchanged; there is no exception handling, so failures propagate.
    ''' </summary>
    Public Function fnIsDuplicateDocumentTitle() As String
        With clsDL
            .DBName = strDBName
            .TrackID = intTrackId
            .Title = strTitle
            .Catetgory = strCatetgory
            .SubCatetgory = strSubCatetgory
            fnIsDuplicateDocumentTitle = .fnIsDuplicateDocumentTitle
        End With
    End Function
    Sub New()
        clsDL = New clsDataLayer
    End Sub
End Class
