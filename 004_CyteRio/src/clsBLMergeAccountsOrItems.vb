' Looks up accounts and merges one account into another through a single data layer object shared
' by all calls. Callers set DBName, LoggedCompanyId and, depending on the call, Criteria, AcName,
' FromAcName, ToAcName and TableName, then call a function. The lookups return Nothing instead of
' throwing. The merge reports its outcome as a Boolean and leaves the text in ErrorMessage.
Imports SolleTix.Galnelin
Public Class clsBLMergeAccountsOrItems
#Region "Integration"
    Dim clsDataLayer As New DataLayer.clsDataLayer
#End Region

    ''' <summary>
    ''' The account name fields start as empty strings, so an unset name reaches the data layer as
    ''' "" rather than Nothing. strMsg stays Nothing until a merge runs.
    ''' </summary>
    Dim strFromAcName As String = "", strTOAcName As String = "", strMsg As String, strAcName As String = ""
    Private intLoggedCompanyID As Integer
    Private strdbname As String
    Private strCriteria As String
    Private strTableName As String

    Public Property AcName() As String
        Get
            Return strAcName
        End Get
        Set(ByVal value As String)
            strAcName = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; the source and target names are read only by fnMergeAccounts.
    ''' </summary>
    Public WriteOnly Property FromAcName() As String
        Set(ByVal value As String)
            strFromAcName = value
        End Set
    End Property

    Public WriteOnly Property ToAcName() As String
        Set(ByVal value As String)
            strTOAcName = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return strMsg
        End Get
        Set(ByVal value As String)
            strMsg = value
        End Set
    End Property

    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property


    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property

    Public Property TableName() As String
        Get
            Return strTableName
        End Get
        Set(ByVal value As String)
            strTableName = value
        End Set
    End Property
    ''' <summary>
    ''' Any exception from the data layer is swallowed and the function returns Nothing, so callers
    ''' must test for Nothing as well as for an empty table. ErrorMessage is not updated here.
    ''' </summary>
    Function fnGetAccountDetails_WithFinalAc() As DataTable
        Dim dt As New DataTable
        Try
            With clsDataLayer
                .DBName = strdbname
                .Criteria = strCriteria
                .LoggedCompanyId = intLoggedCompanyID
                .Ac_Name = strAcName
                dt = .fnGetAccountDetails_WithFinalAc()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Handles errors the same way as the lookup above. Besides the database, the only inputs are
    ''' the Criteria filter and the company id; AcName is not sent.
    ''' </summary>
    Function fnGetAccountsIdName() As DataTable
        Dim dt As New DataTable
        Try
            With clsDataLayer
                .DBName = strdbname
                .Criteria = strCriteria
                .LoggedCompanyId = intLoggedCompanyID
                dt = .fnGetMergeAccountsIdName()
            End With
        Catch ex As Exception
            dt = Nothing
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' An exception returns False and ErrorMessage holds the exception's Message. On a normal return, ErrorMessage
    ''' holds the data layer's Message, whether the merge succeeded or not.
    ''' </summary>
    Function fnMergeAccounts() As Boolean
        Dim isMerged As Boolean
        Try
            With clsDataLayer
                ' FromAcName travels through the data layer's Ac_Name, the same property the
                ' account-details lookup fills from AcName, so every merge sets it again.
                .Ac_Name = strFromAcName
                .ToAccount = strTOAcName
                .LoggedCompanyId = intLoggedCompanyID
                .DBName = strdbname
                .TableName = strTableName
                isMerged = .fnMergeAccounts()
                strMsg = .Message
            End With
        Catch ex As Exception
            isMerged = False
            strMsg = ex.Message
        End Try
        Return isMerged
    End Function
End Class
