Imports SolleTix.Galnelin.DataLayer
Imports System.Configuration
''' <summary>
''' Forwards a balance transfer to the data layer and wraps a database backup. The company filter
''' string is turned into an SQL WHERE clause here rather than in the layer.
''' </summary>
Public Class clsBlTrfBalanceforAccandBRS

    Private Dl As clsDataLayer
    ''' <summary>
    ''' A new instance is created on every fnBackup call.
    ''' </summary>
    Private clsbackuprestore As clsBLDatabaseBackup

    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property

    Public Property NewDbName() As String
        Get
            Return strNewDbName
        End Get
        Set(ByVal value As String)
            strNewDbName = value
        End Set
    End Property

    Public Property UserId() As Integer
        Get
            Return intUserId
        End Get
        Set(ByVal value As Integer)
            intUserId = value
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

    Public Property DMID() As Integer
        Get
            Return intDMID
        End Get
        Set(ByVal value As Integer)
            intDMID = value
        End Set
    End Property

    Public Property CompanyNames() As String
        Get
            Return strCompanyNames
        End Get
        Set(ByVal value As String)
            strCompanyNames = value
        End Set
    End Property

    ''' <summary>
    ''' These fields are declared after the properties that use them, which VB allows.
    ''' </summary>
    Private strType As String

    Private intUserId As Integer
    Private strNewDbName As String
    Private strdbname As String
    Private intDMID As Integer
    Private strCompanyNames As String

    ''' <summary>
    ''' Copies the transfer fields onto Dl. When a company list is given, CompanyNames is
    ''' overwritten with a WHERE clause: for example, "('A','B')" becomes " WHERE  CO_ShortName in
    ''' ('A','B')". The caller must supply the parentheses and quotes. An empty string, or Nothing
    ''' (which VB compares equal to ""), leaves the raw value on Dl with no WHERE clause.
    ''' </summary>
    Public Function fnTransfer() As Boolean
        With Dl
            .NewDbName = strNewDbName
            .Type = strType
            .UserId = CStr(intUserId)
            .DMID = intDMID
            .CompanyNames = strCompanyNames
            If Not strCompanyNames = "" Then
                .CompanyNames = " WHERE  CO_ShortName in " & strCompanyNames
            End If

            Return .fnTransferBalanceforAccandBRS
        End With
    End Function

    ''' <summary>
    ''' The backup name is dbName, then a 14-digit timestamp from Now, then the literal "B4T". The
    ''' folder comes from the BackupPath app setting. path is assigned only after fnbackupdatabase
    ''' returns, as folder, backslash, name and ".bak". If anything throws, including
    ''' AppSettingsReader on a missing key, the method returns False and path keeps its incoming
    ''' value.
    ''' </summary>
    Public Function fnBackup(ByRef path As String, ByVal dbName As String) As Boolean
        Dim blnBackDb As Boolean = True
        'Backup database
        Dim _settings As New AppSettingsReader
        Try
            Dim name As String
            name = Now.ToString("yyyyMMddHHmmss") & "B4T"
            clsbackuprestore = New clsBLDatabaseBackup
            With clsbackuprestore
                .DBName = dbName
                .Path = CStr(_settings.GetValue("BackupPath", GetType(System.String)))
                .BackupName = dbName & name
                blnBackDb = .fnbackupdatabase
                path = .Path & "\" & dbName & name & ".bak"
            End With
        Catch ex As Exception
            Return False
        End Try
        Return blnBackDb
    End Function

    ''' <summary>
    ''' Rebuilds Dl from the current DBName. A DBName changed after construction therefore takes
    ''' effect here and in later fnTransfer calls. Any exception returns Nothing.
    ''' </summary>
    Public Function fnGetMissingCompany() As DataTable
        Try
            Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
            With Dl
                .NewDbName = strNewDbName
                Return .fnGetMissingCompany
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds Dl the same way and returns the layer's company list with short names, or Nothing
    ''' on an exception.
    ''' </summary>
    Public Function fnGetCompanyList() As DataTable
        Try
            Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
            With Dl
                Return .fnGetCompanyListWithShortName()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The database name is stored through the DBName property, so the later rebuilds in
    ''' fnGetMissingCompany and fnGetCompanyList target the same database unless it is reassigned.
    ''' </summary>
    Public Sub New(strdbname As String)
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
        DBName = strdbname
    End Sub

End Class
