Imports SolleTix.Galnelin.DataLayer
Public Class clsBLPeriod
    ''' <summary>
    ''' Shared data-layer instance. fnbackupdatabase, fnCreateNewDataBase and fnValidateInitial
    ''' replace it with a new one. The other methods reuse whichever instance was assigned last,
    ''' together with every property already set on it.
    ''' </summary>
    Private clsdl As New clsDataLayer
    ''' <summary>
    ''' Plain holders. Each method copies only the fields it needs onto the data layer just before
    ''' calling it.
    ''' </summary>
    Private strLoc, strentity, strdbname, strfilepath, strPath, strBackupDBName, strbackupName, strNewDbName As String
    Private dtPeriodStartDate, dtPeriodEndDate As Date
    Private strAsseesmentYear, strFinancialYear, strUserID As String
    Private blnActive_Status, blnLock_Status As Boolean

    Private intDMID, intLoggedCompanyID As Integer
    Private strinitial As String
    Private blnIsNewDB As Boolean
    Private strComName, strComShortName, strMessage As String

    Public Property Loc() As String
        Get
            Return strLoc
        End Get
        Set(ByVal value As String)
            strLoc = value
        End Set
    End Property

    Public Property Entity() As String
        Get
            Return strentity
        End Get
        Set(ByVal value As String)
            strentity = value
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

    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
        End Set
    End Property

    Public Property filepath() As String
        Get
            Return strfilepath
        End Get
        Set(ByVal value As String)
            strfilepath = value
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

    Public Property BackupDBName() As String
        Get
            Return strBackupDBName
        End Get
        Set(ByVal value As String)
            strBackupDBName = value
        End Set
    End Property

    Public Property backupName() As String
        Get
            Return strbackupName
        End Get
        Set(ByVal value As String)
            strbackupName = value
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

    Public Property PeriodStartDate() As Date
        Get
            Return dtPeriodStartDate
        End Get
        Set(ByVal value As Date)
            dtPeriodStartDate = value
        End Set
    End Property

    Public Property PeriodEndDate() As Date
        Get
            Return dtPeriodEndDate
        End Get
        Set(ByVal value As Date)
            dtPeriodEndDate = value
        End Set
    End Property

    Public Property AsseesmentYear() As String
        Get
            Return strAsseesmentYear
        End Get
        Set(ByVal value As String)
            strAsseesmentYear = value
        End Set
    End Property

    Public Property FinancialYear() As String
        Get
            Return strFinancialYear
        End Get
        Set(ByVal value As String)
            strFinancialYear = value
        End Set
    End Property

    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal value As String)
            strUserID = value
        End Set
    End Property

    Public Property Active_Status() As Boolean
        Get
            Return blnActive_Status
        End Get
        Set(ByVal value As Boolean)
            blnActive_Status = value
        End Set
    End Property

    Public Property Lock_Status() As Boolean
        Get
            Return blnLock_Status
        End Get
        Set(ByVal value As Boolean)
            blnLock_Status = value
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

    Public Property initial() As String
        Get
            Return strinitial
        End Get
        Set(ByVal value As String)
            strinitial = value
        End Set
    End Property

    Public Property IsNewDB() As Boolean
        Get
            Return blnIsNewDB
        End Get
        Set(ByVal value As Boolean)
            blnIsNewDB = value
        End Set
    End Property

    Public Property ComName() As String
        Get
            Return strComName
        End Get
        Set(ByVal value As String)
            strComName = value
        End Set
    End Property

    Public Property ComShortName() As String
        Get
            Return strComShortName
        End Get
        Set(ByVal value As String)
            strComShortName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the last text reported by a method. fnGetDataSourceForPeriod sets it only on an
    ''' exception; fnbackupdatabase and fnCreateNewDataBase also copy the data layer's own message.
    ''' </summary>
    Public Property Message() As String
        Get
            Return strMessage
        End Get
        Set(ByVal value As String)
            strMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Any exception is caught: its text goes to Message and Nothing is returned. Callers test for
    ''' Nothing and then read Message.
    ''' </summary>
    Public Function fnGetDataSourceForPeriod() As DataSet
        Dim ds As New DataSet
        Try
            With clsdl
                .DBName = strdbname
                ds = .fnGetDataSourceForPeriod()
            End With
        Catch ex As Exception
            strMessage = ex.Message
            ds = Nothing
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Builds a new data layer from the database name and sets the backup database name, path and
    ''' backup file name. It returns the data layer's status. An exception gives False, with the
    ''' exception text in Message.
    ''' </summary>
    Public Function fnbackupdatabase() As Boolean
        Dim blnStatus As Boolean
        Try

            ' Replacing clsdl here means later calls such as fnChkDbExist run on this new
            ' instance.
            clsdl = New clsDataLayer(strdbname)
            With clsdl
                .DBName = strdbname
                .BackupDBName = strBackupDBName
                .Path = strPath
                .BackupbName = strbackupName
                blnStatus = .fnbackupdatabase

                ' Message is copied whatever the status, so it holds the data layer's text even
                ' after a successful backup.
                strMessage = .Message
            End With
        Catch ex As Exception
            blnStatus = False
            strMessage = ex.Message
        Finally

        End Try
        Return blnStatus
    End Function
    ''' <summary>
    ''' Copies every period, company and status field onto a new data layer and returns its status
    ''' along with its Message. There is no Try here, so an exception reaches the caller and Message
    ''' keeps its previous value.
    ''' </summary>
    Public Function fnCreateNewDataBase() As Boolean
        Dim blnStatus As Boolean
        clsdl = New clsDataLayer
        With clsdl
            .initial = strinitial
            .DBName = strdbname
            .NewDbName = strNewDbName
            .DMID = intDMID
            .Path = strPath
            .UserId = strUserID
            .PeriodStartDate = dtPeriodStartDate
            .PeriodEndDate = dtPeriodEndDate
            .FinancialYear = strFinancialYear
            .AsseementYear = strAsseesmentYear
            .Active_Status = blnActive_Status
            .Lock_Status = blnLock_Status
            .LoggedCompanyId = intLoggedCompanyID
            .UserId = strUserID
            .IsNewDB = blnIsNewDB
            .Entity = strentity
            ' ComName and ComShortName map to the data layer's Name and ShortName properties.
            .Name = strComName
            .ShortName = strComShortName
            .Loc = strLoc
            blnStatus = .fnCreateNewDataBase()
            strMessage = .Message
        End With

        Return blnStatus
    End Function
    ''' <summary>
    ''' Uses a fresh data layer and returns whatever string it produces for DBName and NewDbName.
    ''' </summary>
    Public Function fnValidateInitial() As String
        Dim initial As String
        clsdl = New clsDataLayer
        With clsdl
            .DBName = strdbname
            .NewDbName = strNewDbName
            initial = .fnValidateInitial()
        End With
        Return initial
    End Function

    ''' <summary>
    ''' Does not recreate clsdl, so every property left on the current instance by earlier calls is
    ''' still in effect when the existence check runs.
    ''' </summary>
    Public Function fnChkDbExist() As Boolean
        Dim blnStatus As Boolean

        With clsdl
            .DBName = strdbname
            .NewDbName = strNewDbName
            blnStatus = .fnChkDbExist()
        End With
        Return blnStatus
    End Function

    ''' <summary>
    ''' Sends the lock and active flags and the entity for NewDbName on the current instance, then
    ''' returns the data layer's result.
    ''' </summary>
    Public Function fnUpdateDataMaster() As Boolean
        Dim blnStatus As Boolean
        With clsdl
            .DBName = strdbname
            .NewDbName = strNewDbName
            .Lock_Status = blnLock_Status
            .Active_Status = blnActive_Status
            .Entity = strentity
            blnStatus = .fnUpdateDataMaster()
        End With
        Return blnStatus
    End Function

    ''' <summary>
    ''' Passes only initial and PeriodStartDate. The returned flag is not stored in IsNewDB; the
    ''' caller must assign it there if needed.
    ''' </summary>
    Public Function fnISNewDB() As Boolean
        Dim blnStatus As Boolean
        Dim ds As New DataSet
        With clsdl
            .initial = strinitial
            .PeriodStartDate = dtPeriodStartDate
            blnStatus = .fnIsNewDb
        End With
        Return blnStatus
    End Function

    ''' <summary>
    ''' The script path goes straight through to the data layer, together with DBName.
    ''' </summary>
    Public Function fnRunScriptAfterCreate(ByVal scriptpath As String) As Boolean
        Dim blnstatus As Boolean
        With clsdl
            .DBName = strdbname
            blnstatus = .fnRunScriptAfterCreate(scriptpath)
        End With
        Return blnstatus
    End Function

    ''' <summary>
    ''' Sets no property first, so the result depends on DBName and whatever else an earlier call
    ''' left on clsdl.
    ''' </summary>
    Public Function fngetDefaultUser() As DataSet
        Dim dsdata As DataSet
        dsdata = clsdl.fngetDefaultUser
        Return dsdata
    End Function
End Class
