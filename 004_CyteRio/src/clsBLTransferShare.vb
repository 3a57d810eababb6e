' Drives transfer operations from a source Access database into a destination database, with
' helpers to back up a database and to list companies. Callers set SourceDBName,
' DestinationDBName, DMID, UserID, CompanyNames and the period and company fields, then call a
' function. Each function opens a fresh data layer on the source database, copies the fields it
' needs onto it and runs one operation. Outcomes such as Result, blnScript and Ex are then copied
' back onto this object, and Result is the success flag to read after the transfer calls.
Imports SolleTix.Galnelin.DataLayer
Imports System.Configuration

Public Class clsBLTransferShare
    Private dl As clsDataLayer
    Private clsbackuprestore As clsBLDatabaseBackup
    Private strNewDbName As String
    Private strdbname As String
    Private intDMId As Integer
    Private blnResult As Boolean
    Private strUserID As String
    Private strCompanyNames As String

    Private dtPeriodStartDate As DateTime
    Property PeriodStartDate() As DateTime
        Get
            Return dtPeriodStartDate
        End Get
        Set(ByVal Value As DateTime)
            dtPeriodStartDate = Value
        End Set
    End Property

    Private intLoggedCompanyID As Integer
    Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal Value As Integer)
            intLoggedCompanyID = Value
        End Set
    End Property

    Private intLoggedPeriodID As Integer
    Property LoggedPeriodId() As Integer
        Get
            Return intLoggedPeriodID
        End Get
        Set(ByVal Value As Integer)
            intLoggedPeriodID = Value
        End Set
    End Property

    Private dtPeriodEndDate As DateTime
    Property PeriodEndDate() As DateTime
        Get
            Return dtPeriodEndDate
        End Get
        Set(ByVal Value As DateTime)
            dtPeriodEndDate = Value
        End Set
    End Property
    Property SourceDBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    Property DestinationDBName() As String
        Get
            Return strNewDbName
        End Get
        Set(ByVal Value As String)
            strNewDbName = Value
        End Set
    End Property

    Property DMID() As Integer
        Get
            Return intDMId
        End Get
        Set(ByVal Value As Integer)
            intDMId = Value
        End Set
    End Property

    Property Result() As Boolean
        Get
            Return blnResult
        End Get
        Set(ByVal Value As Boolean)
            blnResult = Value
        End Set
    End Property
    Property UserID() As String
        Get
            Return strUserID
        End Get
        Set(ByVal Value As String)
            strUserID = Value
        End Set
    End Property
    Property CompanyNames() As String
        Get
            Return strCompanyNames
        End Get
        Set(ByVal Value As String)
            strCompanyNames = Value
        End Set
    End Property

    Private dtEx As DataTable
    Property Ex() As DataTable
        Get
            Return dtEx
        End Get
        Set(ByVal Value As DataTable)
            dtEx = Value
        End Set
    End Property

    Private dtACName As DataTable
    Property ACNameTable() As DataTable
        Get
            Return dtACName
        End Get
        Set(ByVal Value As DataTable)
            dtACName = Value
        End Set
    End Property

    Private intSourceComId As Integer
    Property SourceComId() As Integer
        Get
            Return intSourceComId
        End Get
        Set(ByVal Value As Integer)
            intSourceComId = Value
        End Set
    End Property
    ''' <summary>
    ''' Copied from the data layer after FnTrnasferBalnceShare succeeds; it keeps its earlier value
    ''' when that call throws.
    ''' </summary>
    Public blnScript As Boolean
#Region "Functions"
    Public Function fnGetSourceCompanyId() As DataTable
        Dim dtResult As DataTable = Nothing
        Try
            ' A new data layer is built on each call, so no settings carry over from earlier calls
            ' on this object.
            dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccessType)
            With dl
                .SourceDBName = strdbname
                .NewDbName = strNewDbName
                .CompanyNames = strCompanyNames
                dtResult = .fnGetSourceCompanyId
                ' An exception in this block is swallowed: the function then returns Nothing and
                ' Result keeps its earlier value.
                blnResult = .Result
            End With
        Catch ex As Exception
        End Try
        Return dtResult
    End Function
    Public Function FnTrnasferBalnceShare() As DataSet
        Dim dsResult As DataSet = Nothing
        Try
            dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccessType)
            With dl
                .NewDbName = strNewDbName
                .DMID = intDMId
                .UserId = strUserID
                ' CompanyNames goes on as a WHERE ... IN clause. It must hold a ready IN list
                ' such as "('A','B')". An empty value means no filter.
                .CompanyNames = strCompanyNames
                If strCompanyNames <> "" Then
                    .CompanyNames = " WHERE  CO_ShortName in " & strCompanyNames
                End If
                ' If anything in this block throws, the DataSet stays Nothing and Result becomes
                ' False; on success Result and blnScript come from the data layer.
                dsResult = .fnTranceFerShares
                blnResult = .Result
                blnScript = .blnScript
            End With
        Catch ex As Exception
            blnResult = False
        End Try
        Return dsResult
    End Function

    ''' <summary>
    ''' Backs up dbName into the folder named by the BackupPath app setting and returns the full
    ''' .bak path through path. For example, dbName "Acc" gives the backup folder, then "\Acc", then
    ''' the 14-digit stamp and "B4T.bak".
    ''' </summary>
    Public Function fnBackup(ByRef path As String, ByVal dbName As String) As Boolean
        Dim blnResult As Boolean
        blnResult = True
        Dim appSetting As New AppSettingsReader
        Try
            Dim strbackupdate As String
            ' The stamp is 14 digits on the 24-hour clock followed by "B4T".
            strbackupdate = Now.ToString("yyyyMMddHHmmss") & "B4T"
            clsbackuprestore = New clsBLDatabaseBackup
            With clsbackuprestore
                .DBName = dbName
                ' AppSettingsReader.GetValue throws when the key is missing; the catch then
                ' returns False and leaves path unchanged.
                .Path = CStr(appSetting.GetValue("BackupPath", GetType(String)))
                .BackupName = dbName & strbackupdate
                blnResult = .fnbackupdatabase
                ' path is filled even when fnbackupdatabase returns False, so the return value has
                ' to be checked before the path is used.
                path = .Path & "\" & dbName & strbackupdate & ".bak"
            End With
        Catch ex As Exception
            Return False
        End Try

        Return blnResult
    End Function

    Public Function fnGetMissingCompany() As DataTable
        Try
            dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccessType)
            With dl
                .NewDbName = strNewDbName
                .CompanyNames = strCompanyNames
                If strCompanyNames <> "" Then
                    ' The inverse of the transfer filter: the same ready IN list is used with NOT
                    ' IN, so "('A')" becomes " WHERE co_shortName not in ('A')". An exception
                    ' returns Nothing.
                    .CompanyNames = " WHERE co_shortName not in " & strCompanyNames
                End If
                Return .fnGetMissingCompany
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function fnGetCompanyList() As System.Data.DataTable
        Try
            dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccessType)
            ' Only the source database is used here, since CompanyNames and DestinationDBName are
            ' not passed on; an exception returns Nothing.
            Return dl.fnGetCompanyListWithShortName
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Backing field for Ac_Name, whose property is declared below FnTrnasferOS.
    ''' </summary>
    Private strACName As String
    ''' <summary>
    ''' Sends the widest set of inputs of any function here, including the period end, the logged
    ''' company and period ids, the source company id and the account name table. Afterwards Ex
    ''' receives the data layer's Ex table.
    ''' </summary>
    Public Function FnTrnasferOS() As DataTable
        Dim dtResult As DataTable = Nothing
        Try
            dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccessType)
            With dl
                .NewDbName = strNewDbName
                .DBName = strdbname
                .DMID = intDMId
                .UserId = strUserID
                .CompanyNames = strCompanyNames
                If strCompanyNames <> "" Then
                    .CompanyNames = " WHERE  CO_ShortName in " & strCompanyNames
                End If
                .PeriodEndDate = dtPeriodEndDate
                .LoggedCompanyId = intLoggedCompanyID
                .LoggedPeriodId = intLoggedPeriodID
                .SourceComId = intSourceComId
                .Ac_Name = strACName
                .ACNameTable = dtACName
                dtResult = .fnTranceFerOS
                ' fnTranceFerOS leaves Result True when it fails; its failure is a Nothing table.
                blnResult = .Result AndAlso dtResult IsNot Nothing
                dtEx = .Ex
            End With
        Catch ex As Exception
            ' Sets Result through its property; dtEx keeps whatever it held if the exception came
            ' before it was copied.
            Result = False
        End Try
        Return dtResult
    End Function
    Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Does nothing beyond the base constructor, so every field keeps its default until the caller
    ''' sets it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

End Class
