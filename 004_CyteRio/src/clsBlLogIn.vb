' Relays login-time queries and updates to one data layer bound in the constructor to the given
' database name as a SQL database. Callers fill the properties first, and each method copies the
' ones it needs onto the data layer and returns its result. Three database names are kept apart:
' DB goes across as the data layer's DBName, DBName goes across as its NewDbName, and
' LoginDatabase is sent only by fnUpdateLoggedIn. fnAgingValue is the only method that catches
' errors; the rest let data-layer exceptions reach the caller.
Imports SolleTix.Galnelin.DataLayer.clsDataLayer
Imports SolleTix.Galnelin.DataLayer

Public Class clsBlLogIn
    Private Dl As SolleTix.Galnelin.DataLayer.clsDataLayer
    ''' <summary>
    ''' Sent as the data layer's DBName by fnGetECessAndHCess, fnGetProjParamforSales,
    ''' fnGetDataMasterParam, fnSetDataMasterDaily and fnAgingValue.
    ''' </summary>
    Private strdb As String
    Private intCompanyId As Integer
    Private strLoginDatabase As String
    ''' <summary>
    ''' Sent as the data layer's NewDbName by fnCheckDbExists, fnGetHelpData, fnGetReminderDtls,
    ''' fnGetDataMasterParam and fnSetDataMasterDaily; the constructor argument with the same name
    ''' does not set it.
    ''' </summary>
    Private strdbname As String
    Private strusername As String
    Private strLog As String
    Private strPassword As String
    Private struseId As String
    Private stradmin As String
    Public Property DB() As String
        Get
            Return (strdb)
        End Get
        Set(ByVal Value As String)
            strdb = Value
        End Set
    End Property
    Public Property CompanyId() As Integer
        Get
            Return (intCompanyId)
        End Get
        Set(ByVal Value As Integer)
            intCompanyId = Value
        End Set
    End Property
    Public Property LoginDatabase() As String
        Get
            Return (strLoginDatabase)
        End Get
        Set(ByVal Value As String)
            strLoginDatabase = Value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return (strdbname)
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return (strusername)
        End Get
        Set(ByVal Value As String)
            strusername = Value
        End Set
    End Property
    Public Property Log() As String
        Get
            Return (strLog)
        End Get
        Set(ByVal Value As String)
            strLog = Value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return (strPassword)
        End Get
        Set(ByVal Value As String)
            strPassword = Value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return (struseId)
        End Get
        Set(ByVal Value As String)
            struseId = Value
        End Set
    End Property

    Public Property Admin() As String
        Get
            Return (stradmin)
        End Get
        Set(ByVal Value As String)
            stradmin = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets nothing on the data layer before calling it; fnGetReminder below does the same.
    ''' </summary>
    Public Function fnFillDatabaseName() As DataTable
        Return Dl.fnFillDatabaseName
    End Function
    ''' <summary>
    ''' CompanyId goes across as the data layer's LoggedCompanyId, together with DB.
    ''' </summary>
    Public Function fnGetECessAndHCess() As DataTable
        With Dl
            .LoggedCompanyId = intCompanyId
            .DBName = strdb
        End With
        Return Dl.fnGetECessAndHCess
    End Function
    ''' <summary>
    ''' Sends only UserName and Password and returns the data layer's table for them unchanged.
    ''' </summary>
    Public Function fnAuthenticateUser() As DataTable
        With Dl
            .UserName = strusername
            .Password = strPassword
        End With
        Return Dl.fnAuthenticateUser
    End Function
    Public Function fnGetReminderUserRole() As DataTable
        With Dl
            .UserName = strusername
        End With
        Return Dl.fnGetReminderUserRole
    End Function
    ''' <summary>
    ''' UserId and Log are passed as the strings held here, with LoginDatabase, and the data layer's
    ''' Boolean is returned.
    ''' </summary>
    Public Function fnUpdateLoggedIn() As Boolean
        With Dl
            .UserId = struseId
            .Log = strLog
            .LoginDatabase = strLoginDatabase
        End With
        Return Dl.fnUpdateLoggedIn
    End Function
    Public Function fnFillPersonName() As DataTable
        With Dl
            .UserId = struseId
            .Admin = stradmin
        End With
        Return Dl.fnFillPersonName
    End Function
    Public Function fnGetCoId() As DataTable
        With Dl
            .UserName = strusername
        End With
        Return Dl.fnGetCoId
    End Function
    Public Function fnCheckDbExists() As Boolean
        With Dl
            .NewDbName = strdbname
        End With
        Return Dl.fnCheckDbExists
    End Function
    Public Function fnGetHelpData() As DataTable
        With Dl
            .NewDbName = strdbname
        End With
        Return Dl.fnGetHelpData
    End Function
    ''' <summary>
    ''' Sends both DBName, as NewDbName, and CompanyId; CompanyId is 0 when never set.
    ''' </summary>
    Public Function fnGetReminderDtls() As DataTable
        With Dl
            .NewDbName = strdbname
            .CompanyId = intCompanyId
        End With
        Return Dl.fnGetReminderDtls
    End Function
    ''' <summary>
    ''' Passes the fixed arguments False and True to fnGetVersion without setting any property
    ''' first.
    ''' </summary>
    Public Function fnGetDataVersion() As DataTable
        Return Dl.fnGetVersion(False, True)
    End Function

    Public Function fnGetExeVersion() As DataTable
        Return Dl.fnGetMasterVersion(True)
    End Function
    Public Function fnGetProjParamforSales() As DataTable
        With Dl
            .DBName = strdb
        End With
        Return Dl.fnGetProjParamforSales
    End Function

    Public Function fnGetDataMasterParam() As DataTable
        With Dl
            .DBName = strdb
            .NewDbName = strdbname
        End With
        Return Dl.fnGetDataMasterParam
    End Function

    ''' <summary>
    ''' Sends both DB and DBName, the same pair fnGetDataMasterParam sends, before the update runs.
    ''' </summary>
    Public Function fnSetDataMasterDaily() As Boolean
        With Dl
            .DBName = strdb
            .NewDbName = strdbname
        End With
        Return Dl.fnSetDataMasterDaily
    End Function

    Public Function fnGetReminder() As DataTable
        Return Dl.fnGetReminder
    End Function
    ''' <summary>
    ''' Any exception, whether from setting DBName or from the call, ends in False, so a False
    ''' result alone does not tell a failure apart from a real False.
    ''' </summary>
    Public Function fnAgingValue() As Boolean
        Try
            With Dl
                .DBName = strdb
            End With
            fnAgingValue = Dl.fnAgingValue
        Catch ex As Exception
            fnAgingValue = False
        End Try
    End Function

    ''' <summary>
    ''' The argument only reaches the data layer constructor; it hides the field of the same name,
    ''' which stays Nothing until DBName is set.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        Dl = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.SqlDataBase)
    End Sub

End Class
