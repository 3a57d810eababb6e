Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.sqlclient
Imports libDAAB.SqlHelper
Imports libDAAB

Partial Public Class clsDataLayer


    ''' <summary>
    ''' Connection that the attach methods rebuild and that fnCheckDbExists, fnGetSQLTransaction,
    ''' the login lookups, fnBackUp, fnbackupdatabase and fnRestoreDB run their commands on. ADO.NET
    ''' refuses a ConnectionString change while a connection is open, so each method here that
    ''' rewrites the string closes the connection first when it is open.
    ''' </summary>
    Dim conn As New SqlConnection
    Public intindex As Integer = 0
    Public ConnectionString As String = ""
    Dim cnSQL As New SqlConnection
    Dim strMsg1 As String
    Dim strUserID As String = ""
    Dim intLoggedCompanyID As Integer = 0
    Dim intLoggedPeriodID As Integer = 0
    Dim intNewCompanyID As Integer = 0
    Dim dtOPBal As New DataTable
    Dim blnGroupCompany As Boolean = False ''Added on 30042008 
    Dim strIT_Head As String = "" ' Added to store it head 02/10/2008
    Dim strIT_Schedule As String = "" ' Added to store it Schedule 02/10/2008
    Dim blnIs_Disallow As Boolean = False 'Added to check if head is disallow 02/10/2008
    Dim strDisallow_Section As String = "" 'Added to check disallow section 02/10/2008
    Dim blnAC_IT_Override As Boolean = False 'Added to check if override with account is checked 02/10/2008
    Dim strAC_IT_Head As String = "" ' Added to store it head if override with account is yes 02/10/2008
    Dim blnAC_Is_Disallow As Boolean = False 'Added to check if disallow  02/10/2008
    Dim blnAC_Is_Exempt As Boolean = False 'Added to check if head is disallow 02/10/2008
    Dim strOrgLotHead As String = "" ' Added to store orginal head in case of elat lot in lot module 02/10/2008
    Dim intIncludeE As Integer = 0 'this int value added to check if include e is checked & e column there in grid for 
    Dim strTransactionNo As String = ""

    ''' <summary>
    ''' Sets nothing. A caller must fill DBName or NewDbName before a User-type attach, because the
    ''' attach methods throw on an empty name.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Stores the catalog name that fnAttachConnection uses for a User attach, and the type that
    ''' DBType exposes; nothing is opened here.
    ''' </summary>
    Public Sub New(ByVal strdbname As String, Optional ByVal intType As DataBaseType = DataBaseType.User)
        Me.strdbname = strdbname
        Me.intDBType = intType
    End Sub

    ''' <summary>
    ''' Selects which catalog and credentials fnAttachConnection and fnAttachNewDBConnection use.
    ''' Master and Model take their names from the MasterDatabase and ModelDatabase settings; User
    ''' takes the caller's name. ppMaster (3) has no Case in either attach method, so the name stays
    ''' as already set and the settings-file credentials are kept.
    ''' </summary>
    Public Enum DataBaseType
        Master = 0
        Model = 1
        User = 2
        ppMaster = 3
        ' The names the business layer passes: the database named by the first argument ...
        SQL_SERVER = User
        Company = User
        DLPP_Company = User
        SqlServer = User
        DotNet = User
        SQL = User
        AccessType = User
        SqlDataBase = User
        LogMaster = User
        ERPSQLType = User
        MSSql = User
        AccountsDB = User
        SqlServerType = User
        Transactions = User
        DBLPP = User
        BLPP = User
        ' ... and, for FnCreateNewModelDb, the master and the model database.
        MasterDb = Master
        CompanyDb = Model
    End Enum

    ''' <summary>
    ''' The properties down to NewCompanyId only store and return backing fields. LoginDatabase and
    ''' NewDbName are read by the connection code below: LoginDatabase replaces the name
    ''' SelsaraMaster in fnAttachConnection, and NewDbName is the catalog for
    ''' fnAttachNewDBConnection and fnCheckDbExists.
    ''' </summary>
    Public Property PDFPassword() As String
        Get
            Return _PDFPassword
        End Get
        Set(ByVal Value As String)
            _PDFPassword = Value
        End Set
    End Property

    Public Property DT() As String
        Get
            Return strDT
        End Get
        Set(ByVal Value As String)
            strDT = Value
        End Set
    End Property

    Public Property ItemPackingType() As String
        Get
            Return strItemPackingType
        End Get
        Set(ByVal Value As String)
            strItemPackingType = Value
        End Set
    End Property

    Public Property IsDateOfCommencement() As Boolean
        Get
            Return blnIsDateOfCommencement
        End Get
        Set(ByVal Value As Boolean)
            blnIsDateOfCommencement = Value
        End Set
    End Property

    Public Property FromItem() As String
        Get
            Return strFromItem
        End Get
        Set(ByVal Value As String)
            strFromItem = Value
        End Set
    End Property

    Public Property ToItem() As String
        Get
            Return strToItem
        End Get
        Set(ByVal Value As String)
            strToItem = Value
        End Set
    End Property

    Public Property MSMENO() As String
        Get
            Return strMSMENO
        End Get
        Set(ByVal Value As String)
            strMSMENO = Value
        End Set
    End Property

    Public Property DateOfCommencement() As Date
        Get
            Return dtpDateOfCommencement
        End Get
        Set(ByVal Value As Date)
            dtpDateOfCommencement = Value
        End Set
    End Property

    Public Property Gender() As String
        Get
            Return strGender
        End Get
        Set(ByVal Value As String)
            strGender = Value
        End Set
    End Property

    Public Property AadharNo() As String
        Get
            Return strAadharNo
        End Get
        Set(ByVal Value As String)
            strAadharNo = Value
        End Set
    End Property

    Public Property MobileITR() As String
        Get
            Return strMobileITR
        End Get
        Set(ByVal Value As String)
            strMobileITR = Value
        End Set
    End Property

    Public Property FatherName() As String
        Get
            Return strFatherName
        End Get
        Set(ByVal Value As String)
            strFatherName = Value
        End Set
    End Property

    Public Property Ward() As String
        Get
            Return strWard
        End Get
        Set(ByVal Value As String)
            strWard = Value
        End Set
    End Property

    Public Property ResStatus() As String
        Get
            Return strResStatus
        End Get
        Set(ByVal Value As String)
            strResStatus = Value
        End Set
    End Property

    Public Property AgeCategory() As String
        Get
            Return strAgeCategoryITR
        End Get
        Set(ByVal Value As String)
            strAgeCategoryITR = Value
        End Set
    End Property

    Public Property ITLoginPW() As String
        Get
            Return strITLoginPW
        End Get
        Set(ByVal Value As String)
            strITLoginPW = Value
        End Set
    End Property

    Public Property ITAISPW() As String
        Get
            Return strITAISPW
        End Get
        Set(ByVal Value As String)
            strITAISPW = Value
        End Set
    End Property

    Public Property CO_First_Name() As String
        Get
            Return strCO_First_Name
        End Get
        Set(ByVal Value As String)
            strCO_First_Name = Value
        End Set
    End Property

    Public Property CO_Middle_Name() As String
        Get
            Return strCO_Middle_Name
        End Get
        Set(ByVal Value As String)
            strCO_Middle_Name = Value
        End Set
    End Property

    Public Property CO_Last_Name() As String
        Get
            Return strCO_Last_Name
        End Get
        Set(ByVal Value As String)
            strCO_Last_Name = Value
        End Set
    End Property

    Public Property CO_Employer_Category() As String
        Get
            Return strCO_Employer_Category
        End Get
        Set(ByVal Value As String)
            strCO_Employer_Category = Value
        End Set
    End Property

    Public Property CO_Return_Filed_Us() As String
        Get
            Return strCO_Return_Filed_Us
        End Get
        Set(ByVal Value As String)
            strCO_Return_Filed_Us = Value
        End Set
    End Property

    Public Property CO_Is_Revised_Return() As Boolean
        Get
            Return blnCO_Is_Revised_Return
        End Get
        Set(ByVal Value As Boolean)
            blnCO_Is_Revised_Return = Value
        End Set
    End Property

    Public Property CO_Original_Return_Date() As Date
        Get
            Return dtCO_Original_Return_Date
        End Get
        Set(ByVal Value As Date)
            dtCO_Original_Return_Date = Value
        End Set
    End Property

    Public Property CO_Original_Ack_No() As String
        Get
            Return strCO_Original_Ack_No
        End Get
        Set(ByVal Value As String)
            strCO_Original_Ack_No = Value
        End Set
    End Property

    Public Property CO_Is_Audit_Applicable() As Boolean
        Get
            Return blnCO_Is_Audit_Applicable
        End Get
        Set(ByVal Value As Boolean)
            blnCO_Is_Audit_Applicable = Value
        End Set
    End Property

    Public Property CO_Audit_Date() As Date
        Get
            Return dtCO_Audit_Date
        End Get
        Set(ByVal Value As Date)
            dtCO_Audit_Date = Value
        End Set
    End Property

    Public Property CO_Auditor_Name() As String
        Get
            Return strCO_Auditor_Name
        End Get
        Set(ByVal Value As String)
            strCO_Auditor_Name = Value
        End Set
    End Property

    Public Property CO_Auditor_PAN() As String
        Get
            Return strCO_Auditor_PAN
        End Get
        Set(ByVal Value As String)
            strCO_Auditor_PAN = Value
        End Set
    End Property

    Public Property CO_Auditor_Membership_No() As String
        Get
            Return strCO_Auditor_Membership_No
        End Get
        Set(ByVal Value As String)
            strCO_Auditor_Membership_No = Value
        End Set
    End Property

    Public Property CO_Representative_Capacity() As String
        Get
            Return strCO_Representative_Capacity
        End Get
        Set(ByVal Value As String)
            strCO_Representative_Capacity = Value
        End Set
    End Property

    Public Property CO_Representative_Name() As String
        Get
            Return strCO_Representative_Name
        End Get
        Set(ByVal Value As String)
            strCO_Representative_Name = Value
        End Set
    End Property

    Public Property CO_Representative_PAN() As String
        Get
            Return strCO_Representative_PAN
        End Get
        Set(ByVal Value As String)
            strCO_Representative_PAN = Value
        End Set
    End Property

    Public Property CO_CA_FirmStatus() As String
        Get
            Return strCO_CA_FirmStatus
        End Get
        Set(ByVal Value As String)
            strCO_CA_FirmStatus = Value
        End Set
    End Property

    Public Property CO_CA_FRN() As String
        Get
            Return strCO_CA_FRN
        End Get
        Set(ByVal Value As String)
            strCO_CA_FRN = Value
        End Set
    End Property

    Public Property CO_CA_SignName() As String
        Get
            Return strCO_CA_SignName
        End Get
        Set(ByVal Value As String)
            strCO_CA_SignName = Value
        End Set
    End Property

    Public Property CO_CA_SignDesig() As String
        Get
            Return strCO_CA_SignDesig
        End Get
        Set(ByVal Value As String)
            strCO_CA_SignDesig = Value
        End Set
    End Property

    Public Property CO_CA_UDIN() As String
        Get
            Return strCO_CA_UDIN
        End Get
        Set(ByVal Value As String)
            strCO_CA_UDIN = Value
        End Set
    End Property

    Public Property Loc() As String
        Get
            Return strLoc
        End Get
        Set(ByVal Value As String)
            strLoc = Value
        End Set
    End Property

    Public Property PrintLUTdtls() As Boolean
        Get
            Return blnPrintLUTdtls
        End Get
        Set(ByVal Value As Boolean)
            blnPrintLUTdtls = Value
        End Set
    End Property

    Public Property IsValidUpTo() As Boolean
        Get
            Return blnIsValidUpTo
        End Get
        Set(ByVal Value As Boolean)
            blnIsValidUpTo = Value
        End Set
    End Property

    Public Property ValidUpTo() As Date
        Get
            Return dtpValidUpTo
        End Get
        Set(ByVal Value As Date)
            dtpValidUpTo = Value
        End Set
    End Property

    Public Property LUTNO() As String
        Get
            Return strLUTNO
        End Get
        Set(ByVal Value As String)
            strLUTNO = Value
        End Set
    End Property

    Public Property GstRange() As String
        Get
            Return strGstRange
        End Get
        Set(ByVal Value As String)
            strGstRange = Value
        End Set
    End Property

    Public Property BankCo5() As String
        Get
            Return strBankCo5
        End Get
        Set(ByVal Value As String)
            strBankCo5 = Value
        End Set
    End Property

    Public Property BankCo4() As String
        Get
            Return strBankCo4
        End Get
        Set(ByVal Value As String)
            strBankCo4 = Value
        End Set
    End Property

    Public Property BankCo3() As String
        Get
            Return strBankCo3
        End Get
        Set(ByVal Value As String)
            strBankCo3 = Value
        End Set
    End Property

    Public Property BankCo2() As String
        Get
            Return strBankCo2
        End Get
        Set(ByVal Value As String)
            strBankCo2 = Value
        End Set
    End Property

    Public Property BankCo1() As String
        Get
            Return strBankCo1
        End Get
        Set(ByVal Value As String)
            strBankCo1 = Value
        End Set
    End Property

    Public Property LoginDatabase() As String
        Get
            Return strLoginDatabase
        End Get
        Set(ByVal Value As String)
            strLoginDatabase = Value
        End Set
    End Property

    Public Property PersonId() As Integer
        Get
            Return intPersonId
        End Get
        Set(ByVal Value As Integer)
            intPersonId = Value
        End Set
    End Property

    Public Property NewDbName() As String
        Get
            Return strNewDbName
        End Get
        Set(ByVal Value As String)
            strNewDbName = Value
        End Set
    End Property

    Public Property Result() As Boolean
        Get
            Return blnResult
        End Get
        Set(ByVal Value As Boolean)
            blnResult = Value
        End Set
    End Property

    Public Property ServiceParty() As String
        Get
            Return strServiceParty
        End Get
        Set(ByVal Value As String)
            strServiceParty = Value
        End Set
    End Property

    Public Property TransType() As String
        Get
            Return strTransType
        End Get
        Set(ByVal Value As String)
            strTransType = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the enum as text. The getter turns intDBType into its number, so User reads back as
    ''' "2". The setter converts with CInt, so "3" selects ppMaster, while a non-numeric string
    ''' raises InvalidCastException.
    ''' </summary>
    Public Property DBType() As String
        Get
            Return CInt(intDBType)
        End Get
        Set(ByVal Value As String)
            intDBType = CInt(Value)
        End Set
    End Property

    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal Value As String)
            strUserID = Value
        End Set
    End Property

    Public Property UsersId() As String
        Get
            Return strUsersID
        End Get
        Set(ByVal Value As String)
            strUsersID = Value
        End Set
    End Property

    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal Value As Integer)
            intLoggedCompanyID = Value
        End Set
    End Property

    Public Property LoggedPeriodId() As Integer
        Get
            Return intLoggedPeriodID
        End Get
        Set(ByVal Value As Integer)
            intLoggedPeriodID = Value
        End Set
    End Property


    Public Property NewCompanyId() As Integer
        Get
            Return intNewCompanyID
        End Get
        Set(ByVal Value As Integer)
            intNewCompanyID = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the server has no database named NewDbName. SQL Server's DB_ID returns
    ''' NULL for an unknown name, so the query yields DBNull and the function returns True; a found
    ''' database, or any error, returns False.
    ''' </summary>
    Public Function fnCheckDbExists() As Boolean
        Try
            ' State is tested as a number: Closed is 0, so any other state counts as True and the
            ' connection is closed.
            If conn.State Then conn.Close()
            conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = master; User id = " & user & "; password = " & DbPassword
            ' The master-catalog connection from fnGetmasterDBConnection replaces the shared conn
            ' object and stays open afterwards. A following fnBackUp, which only attaches when
            ' conn is closed, therefore runs on this master connection.
            conn = fnGetmasterDBConnection()
            If Conn.State = ConnectionState.Closed Then Conn.Open()
            ' Single quotes in the name are doubled so it stays one T-SQL literal; for example A'B
            ' becomes 'A''B'.
            strSql = "Select DB_ID" & "('" & Replace(strNewDbName, "'", "''") & "')"
            If IsDBNull(libDAAB.SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, strSql).Tables(0).Rows(0).Item(0)) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    ''' <summary>
    ''' Names the database that fnBackUp, fnbackupdatabase and fnRestoreDB act on.
    ''' </summary>
    Public Property BackupDBName() As String
        Get
            Return strBackupDBName
        End Get
        Set(ByVal Value As String)
            strBackupDBName = Value
        End Set
    End Property

    ''' <summary>
    ''' Points conn at the databasename catalog, using the Server, User and password settings; it
    ''' does not open the connection.
    ''' </summary>
    Public Sub fnSetConnection()
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        prcReadSettings()
        conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & databasename & "; User id = " & user & "; password = " & DbPassword
    End Sub

    ''' <summary>
    ''' Attaches conn to the given catalog with the settings-file credentials and records the name
    ''' in strdbname, which later User attaches reuse; the connection is left closed.
    ''' </summary>
    Public Sub fnAttachConnection(ByVal strDb As String)
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        prcReadSettings()
        strdbname = strDb
        conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & strdbname & "; User id = " & user & "; password = " & DbPassword
    End Sub

    ''' <summary>
    ''' Builds a separate, unopened connection that the caller owns and must open and close. It
    ''' still overwrites strdbname, so a later User attach on conn also targets this catalog.
    ''' </summary>
    Public Function fnGetNewConnection(ByVal strDb As String) As Data.SqlClient.SqlConnection
        Dim cnSQL As New SqlConnection
        prcReadSettings()
        strdbname = strDb
        cnSQL.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & strdbname & "; User id = " & user & "; password = " & DbPassword
        Return cnSQL
    End Function
    ''' <summary>
    ''' Uses the DBServer setting with the sa login and SaPassword, so it can reach a different host
    ''' from the one the Server setting names.
    ''' </summary>
    Public Function fnGetmasterDBConnection() As Data.SqlClient.SqlConnection
        Dim cnSQL As New SqlConnection
        prcReadSettings()
        cnSQL.ConnectionString = "Data Source = " & strPPServer & "; Initial Catalog =master; User id =sa; password =" & strSaPassword
        Return cnSQL
    End Function
    ''' <summary>
    ''' Same sa login as fnGetmasterDBConnection, but on the Server setting's host and the named
    ''' catalog.
    ''' </summary>
    Public Function fnGetperosonalDBConnectionWithSa(ByVal strDB As String) As Data.SqlClient.SqlConnection
        Dim cnSQL As New SqlConnection
        prcReadSettings()

        cnSQL.ConnectionString = "Data Source = " & server & "; Initial Catalog =" & strDB & "; User id =sa; password =" & strSaPassword
        Return cnSQL
    End Function

    ''' <summary>
    ''' This and the next builder give fixed-catalog sa connections on the Server setting's host;
    ''' like the other builders, they return the connection unopened.
    ''' </summary>
    Public Function fnGetSelsaraMasterDBConnectionWithSa() As Data.SqlClient.SqlConnection
        Dim cnSQL As New SqlConnection
        prcReadSettings()
        cnSQL.ConnectionString = "Data Source = " & server & "; Initial Catalog =selsaraMaster; User id =sa; password =" & strSaPassword
        Return cnSQL
    End Function

    Public Function fnGetSbyMasterDBConnectionWithSa() As Data.SqlClient.SqlConnection
        Dim cnSQL As New SqlConnection
        prcReadSettings()
        cnSQL.ConnectionString = "Data Source = " & server & "; Initial Catalog =sbyMaster; User id =sa; password =" & strSaPassword
        Return cnSQL
    End Function

    ''' <summary>
    ''' Main attach used by the backup, restore, transaction and lookup code. prcReadSettings first
    ''' resets server, user and DbPassword to the settings-file values, and the chosen type then
    ''' overrides them; the connection string is written only at the end, after every override.
    ''' </summary>
    Public Sub fnAttachConnection(Optional ByVal intType As DataBaseType = DataBaseType.User, _
            Optional ByVal isGetUserFromDataMaster As Boolean = False)
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        prcReadSettings()
        Select Case intType
            Case DataBaseType.Master
                strdbname = strMasterDbName
                ' The Master branch swaps only the login name; the server and password stay as
                ' read from the Server and password settings.
                user = "sbmaster"
            Case DataBaseType.Model
                strdbname = strModelDbName
            Case DataBaseType.User
                ' An empty name throws with the text from clsMessages before anything is attached.
                ' Nothing also compares equal to "" in VB.
                If strdbname = "" Then
                    clsm = New libMessages.Personalpack.Messages.clsMessages
                    Throw New Exception(clsm.fnThrowException)
                Else
                    ' The literal name SelsaraMaster is redirected to the LoginDatabase property,
                    ' so that property must be set beforehand.
                    If strdbname = "SelsaraMaster" Then
                        strdbname = strLoginDatabase
                    End If
                    ' With the flag False, credentials come from DBServer, DBUserName and DBPWD.
                    ' With True, fnGetLoginDtl looks them up per database and writes them into
                    ' user, DbPassword and server through its ByRef parameters.
                    If isGetUserFromDataMaster = False Then
                        server = strPPServer
                        user = strPPUserName
                        DbPassword = strPPPassord
                    Else
                        fnGetLoginDtl(strdbname, user, DbPassword, server)
                    End If
                End If
        End Select
        ' Needed a second time: fnGetLoginDtl may have opened conn on the master catalog for its
        ' lookup, and the string cannot change while conn is open.
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & strdbname & "; User id = " & user & "; password = " & DbPassword
    End Sub

    ''' <summary>
    ''' Mirror of fnAttachConnection that targets strNewDbName instead of strdbname. It has no
    ''' SelsaraMaster redirect and resolves per-database credentials through fnGetNewDBLoginDtl.
    ''' </summary>
    Public Sub fnAttachNewDBConnection(Optional ByVal intType As DataBaseType = DataBaseType.User, _
        Optional ByVal isGetUserFromDataMaster As Boolean = False)
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        prcReadSettings()
        Select Case intType
            Case DataBaseType.Master
                strNewDbName = strMasterDbName
                user = "sbmaster"
            Case DataBaseType.Model
                strNewDbName = strModelDbName
            Case DataBaseType.User
                If strNewDbName = "" Then
                    clsm = New libMessages.Personalpack.Messages.clsMessages
                    Throw New Exception(clsm.fnThrowException)
                Else
                    If isGetUserFromDataMaster = False Then
                        server = strPPServer
                        user = strPPUserName
                        DbPassword = strPPPassord
                    Else
                        fnGetNewDBLoginDtl(strNewDbName, user, DbPassword, server)
                    End If
                End If
        End Select
        ' fnGetNewDBLoginDtl leaves conn open on the master catalog after its lookup, so conn is
        ' closed again before the string is rewritten.
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        conn.ConnectionString = "Data Source = " & server & "; Initial Catalog = " & strNewDbName & "; User id = " & user & "; password = " & DbPassword
    End Sub

    ''' <summary>
    ''' Called at the start of nearly every connection method. AppSettingsReader.GetValue throws
    ''' when a key is missing, whereas ConfigurationManager.AppSettings returns Nothing. So the
    ''' first five keys are required, and a missing later key simply becomes Nothing.
    ''' </summary>
    Private Sub prcReadSettings()
        Dim config As New Configuration.AppSettingsReader
        strModelDbName = config.GetValue("ModelDatabase", GetType(System.String))
        strMasterDbName = config.GetValue("MasterDatabase", GetType(System.String))
        server = config.GetValue("Server", GetType(System.String))
        user = config.GetValue("User", GetType(System.String))
        DbPassword = config.GetValue("password", GetType(System.String))

        strPPServer = System.Configuration.ConfigurationManager.AppSettings("DBServer")
        strPPUserName = System.Configuration.ConfigurationManager.AppSettings("DBUserName")
        strPPPassord = System.Configuration.ConfigurationManager.AppSettings("DBPWD")
        strSaPassword = System.Configuration.ConfigurationManager.AppSettings("SaPassword")
        strAppUserPassword = System.Configuration.ConfigurationManager.AppSettings("AppUserPassword")
        strSbMasterPassword = System.Configuration.ConfigurationManager.AppSettings("SbMasterPassword")
    End Sub

    ''' <summary>
    ''' Returns a transaction on the shared conn, attaching as User and opening only if conn is
    ''' closed; an already open conn is used on whatever catalog it points at. On failure it shows a
    ''' message box and returns Nothing, so callers must test the result before using it.
    ''' </summary>
    Public Function fnGetSQLTransaction() As SqlTransaction
        Try
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(, False)
                Conn.Open()
            End If
            ' The name is passed to SqlConnection.BeginTransaction and becomes the SQL Server
            ' transaction name.
            Return conn.BeginTransaction("Daybook Transaction")
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The host comes from the Server setting; the caller supplies catalog, login and password. The
    ''' connection is returned unopened and is not stored on the instance.
    ''' </summary>
    Public Function fnGetConnection(ByVal strDB As String, ByVal strPwd As String, ByVal strUser As String) As Data.SqlClient.SqlConnection
    
        Dim cnSQL As New SqlConnection
        prcReadSettings()
        cnSQL.ConnectionString = "Data Source = " & server & "; Initial Catalog =" & strDB & "; User id =" & strUser & " ; password = " & strPwd
        Return cnSQL

    End Function

    ''' <summary>
    ''' Resolves the login for a database. Four names, compared case-insensitively through ToLower,
    ''' get fixed logins built from settings. Any other name is looked up in the master catalog
    ''' through usp_getConnectionDtl. At the end strdbname is set to strDb, which undoes the
    ''' overwrite made by the Master attach inside; when called from fnAttachConnection, strDb is
    ''' strdbname itself.
    ''' </summary>
    Public Sub fnGetLoginDtl(ByVal strDb As String, ByRef strUserName As String, ByRef strPwd As String, ByRef strServer As String)
        Dim strVal As String
        prcReadSettings()
        strval = strDb

        If strDb.ToLower = "ppmodel" Then
            strUserName = "appuser"
            strPwd = strAppUserPassword
            strServer = server
        ElseIf strDb.ToLower = "sbymaster" Then
            strUserName = user
            strPwd = DbPassword
            strServer = server
        ElseIf strDb.ToLower = "sbymodel" Then
            strUserName = "sbMaster"
            strPwd = strSbMasterPassword
            strServer = server

        ElseIf strDb.ToLower = "ppmasters" Then
            strUserName = "appuser"
            strPwd = strAppUserPassword
            strServer = server
        Else
            ' Only a closed conn is switched to the master catalog; an open conn runs the lookup
            ' on whatever catalog it is already attached to.
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                Conn.Open()
            End If ''User name and Database name are intverted due to DatabaseMasterProce

            Dim dr As DataRow

            strSql = "Exec  usp_getConnectionDtl" & " '" & Replace(strDb, "'", "''") & "'"
            ' Takes the first row of the first result set. If the procedure returns no row,
            ' Rows(0) throws IndexOutOfRangeException, which reaches the caller because this
            ' method has no handler.
            dr = libDAAB.SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, strSql).Tables(0).Rows(0)
            ' Each column is converted to String on assignment, so a NULL DM_User, DM_password or
            ' DM_Server raises InvalidCastException.
            strUserName = dr("DM_User")
            strPwd = dr("DM_password")
            strServer = dr("DM_Server")
            dr = Nothing
        End If
        strdbname = strVal
    End Sub

    ''' <summary>
    ''' Same resolution as fnGetLoginDtl, but for strNewDbName. Here conn is always closed first, so
    ''' the lookup always runs through a fresh Master attach. strNewDbName is then reset to strDb,
    ''' because that attach replaced it with the master name.
    ''' </summary>
    Public Sub fnGetNewDBLoginDtl(ByVal strDb As String, ByRef strUserName As String, ByRef strPwd As String, ByRef strServer As String)
        Dim strVal As String
        Try
            prcReadSettings()
            strval = strDb
            If strDb.ToLower = "ppmodel" Then
                strUserName = "appuser"
                strPwd = strAppUserPassword
                strServer = server
            ElseIf strDb.ToLower = "sbymaster" Then
                strUserName = user
                strPwd = DbPassword
                strServer = server
            ElseIf strDb.ToLower = "sbymodel" Then
                strUserName = "sbMaster"
                strPwd = strSbMasterPassword
                strServer = server
            ElseIf strDb.ToLower = "ppmasters" Then
                strUserName = "appuser"
                strPwd = strAppUserPassword
                strServer = server
            Else
                conn.Close()
                If Conn.State = ConnectionState.Closed Then
                    fnAttachNewDBConnection(DataBaseType.Master, False)
                    Conn.Open()
                End If ''User name and Database name are intverted due to DatabaseMasterProce

                Dim dr As DataRow
                strSql = "Exec  usp_getConnectionDtl" & " '" & Replace(strDb, "'", "''") & "'"
                dr = libDAAB.SqlHelper.ExecuteDataset(Me.conn, CommandType.Text, strSql).Tables(0).Rows(0)
                strUserName = dr("DM_User")
                strPwd = dr("DM_password")
                strServer = dr("DM_Server")
                dr = Nothing

            End If
            Me.strNewDbName = strVal
        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its original stack trace.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns an unopened connection to the licensing database, with the host from the
    ''' LicenceServer setting and a fixed catalog and login. The local server variable is declared
    ''' here, so the shared server value used by the other methods stays untouched.
    ''' </summary>
    Public Function fnGetLicensingServer() As SqlClient.SqlConnection
        Dim config As New Configuration.AppSettingsReader
        Dim server As String
        server = config.GetValue("LicenceServer", GetType(System.String))
        Dim CnStr As String
        CnStr = "User ID=appuser;Initial Catalog=SBSupport;Data Source=" & server & ";password=<licence-db-password>"
        Dim c As New SqlClient.SqlConnection
        c.ConnectionString = CnStr
        Return c
    End Function

    Public Property Name() As String
        '********************************************************************
        ' Property Name    : Name
        ' Type             : Public
        ' Return           : String
        ' Arguments        : NA
        ' Purpose          : Returns or sets the Backup name
        '
        '********************************************************************
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property
    Private strMessages As String
    Private backupName As Object
    Public Property Backup() As String
        '********************************************************************
        ' Property Name    : Backup
        ' Type             : Public
        ' purpose          : SGets and Sets the name of backup path
        ' Access Paths     : This is used for Full path of backup path
        '                    Also for get the backup path with corresponding Name
        '
        '********************************************************************
        Get
            Return filepath
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    Public Property CompanyId() As Integer
        Get
            Return intCompanyId
        End Get
        Set(ByVal Value As Integer)
            intCompanyId = Value
        End Set
    End Property
    Public Property Id() As Integer
        '********************************************************************
        ' Property Name    : Id
        ' Type             : Public
        ' Return           : String
        ' Arguments        : NA
        ' Purpose          : Gets or Sets the Backup id
        ' Access Paths     : This is used for de fining index for backup
        '********************************************************************
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property
    '********************************************************************
    ' Property Name    : Path
    ' Type             : Public
    ' Return           : String
    ' Arguments        : NA
    ' Purpose          : Get or Sets the new file path for backup (FolderPath)
    ' Access Paths     : This is used for sets new file path to file
    '
    '********************************************************************
    Public Property Path() As String
        Get
            ' strfilepath holds the backup folder for fnBackUp but the full backup file path for
            ' fnRestoreDB.
            Return strfilepath
        End Get
        Set(ByVal Value As String)
            strfilepath = Value
        End Set
    End Property
    '********************************************************************
    ' Property Name    : Move
    ' Type             : Public
    ' Return           : String
    ' Arguments        : NA
    ' Purpose          : Get or Sets the new file path for In move operation
    ' Access Paths     : This is used for caretaking files path,where old files should
    '                    be move
    '********************************************************************

    Public Property Move() As String
        Get
            Return strmovepath
        End Get
        Set(ByVal Value As String)
            strmovepath = Value
        End Set
    End Property

    ''' <summary>
    ''' backupName is declared Object, but this property reads and writes it as a string; fnBackUp
    ''' uses it as the backup file name.
    ''' </summary>
    Public Property BackupbName() As String
        Get
            Return backupName
        End Get
        Set(ByVal Value As String)
            backupName = Value
        End Set
    End Property

    ''' <summary>
    ''' Backs up strBackupDBName to the file strfilepath\backupName. It attaches as User only when
    ''' conn is closed, so right after fnCheckDbExists it runs on that open master connection.
    ''' Errors go to StrMsg with False returned, and the Finally closes conn on every path.
    ''' </summary>
    Public Function fnBackUp() As Boolean
        '****************************************************************************************************
        '   Function Name    : fnBackup
        '   Type             : Public
        '   Return           : Boolean
        '   Arguments        : NA
        '   Purpose          : Takes the Backup of database source file 
        '   Access Paths     : This is used for taking backup of Database file
        '***************************************************************************************************

        Try
            If Conn.State = ConnectionState.Closed Then
                fnAttachConnection(, False)
                Conn.Open()
            End If

            ' The comparison is case-sensitive: daily becomes daily.bak, and Daily.BAK becomes
            ' Daily.BAK.bak. The suffix is written back into backupName, so the property returns
            ' it afterwards.
            If Not Right(backupName, 4) = ".bak" Then
                backupName = backupName & ".bak"
            End If
            ' The database name sits in brackets with ] doubled, so x]y becomes [x]]y]; the path
            ' and name are literals with ' doubled. The target is the folder, a backslash, then
            ' the file name. STATS = 10 makes the server report progress in steps of ten percent.
            strSql = " BACKUP DATABASE [" & Replace(strBackupDBName, "]", "]]") & "] TO DISK ='" & Replace(strfilepath, "'", "''") & "\" & Replace(backupName, "'", "''") & "'" & " WITH NAME = '" & Replace(backupName, "'", "''") & "', DESCRIPTION = '', " & _
                "MEDIANAME = '', MEDIADESCRIPTION = '', " & _
                "STATS = 10"
            libDAAB.SqlHelper.ExecuteNonQuery(Me.conn, CommandType.Text, strSql)
            fnBackUp = True
        Catch ex As Exception
            StrMsg = ex.Message & vbCrLf
            Return False
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Backs up and then removes the database named in BackupDBName. The backup is taken only when
    ''' fnCheckDbExists returns False, that is, when DB_ID found the database; if that backup fails,
    ''' the method returns before anything is deleted. It then runs Usp_DeleteDataBase, drops the
    ''' database in that same found case, and runs Usp_DelDataMaster, all on a Master attach.
    ''' </summary>
    Public Function fnbackupdatabase() As Boolean
        Try
            StrMsg = ""
            'Added to back up user from data master
            strNewDbName = strBackupDBName
            Dim blnIsUserExists As Boolean
            blnIsUserExists = fnCheckDbExists()

            If blnIsUserExists = False Then
                If Not fnBackUp() Then
                    Return False
                End If
            End If

            ' fnBackUp closes conn in its Finally, but when no backup was taken conn is still open
            ' from fnCheckDbExists, so it is closed before the Master attach rewrites its string.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            ' The Master branch switches to the MasterDatabase catalog with user sbmaster; SQL
            ' Server cannot drop a database through a connection that is using it.
            fnAttachConnection(DataBaseType.Master, False)
            conn.Open()
            strSql = "Usp_DeleteDataBase '" & Replace(strBackupDBName, "'", "''") & "'"
            libDAAB.SqlHelper.ExecuteNonQuery(Me.conn, CommandType.Text, strSql)
            Try
                ' The DROP runs only in the case that took a backup, so a database is dropped here
                ' only after fnBackUp has returned True.
                If blnIsUserExists = False Then
                    strSql = "Drop DataBase [" & Replace(strBackupDBName, "]", "]]") & "]"
                    libDAAB.SqlHelper.ExecuteNonQuery(Me.conn, CommandType.Text, strSql)
                End If
                strSql = "Usp_DelDataMaster " & "'" & Replace(strBackupDBName, "'", "''") & "'"
                libDAAB.SqlHelper.ExecuteNonQuery(Me.conn, CommandType.Text, strSql)
                Return True
            Catch sqlex As SqlException
                StrMsg = sqlex.Message & vbCrLf & sqlex.Errors.ToString
                Return False
            Finally
                conn.Close()
            End Try
        Catch ex As Exception
            ' This path assigns no return value, so the function returns False, the Boolean
            ' default.
            StrMsg = ex.Message & vbCrLf
        End Try
    End Function

    Public Property RestoreDbMdfPath() As String

        '********************************************************************
        ' Property Name    : RestoreDbMdfPath
        ' Type             : Public
        ' Return           : String 
        ' Arguments        : NA
        ' Purpose          : Gets or Sets the MDF file path for Restore Db
        '
        '********************************************************************
        Get
            Return strRestoreDbMdfPath
        End Get
        Set(ByVal Value As String)
            strRestoreDbMdfPath = Value
        End Set
    End Property

    Public Property RestoreDbDLdfPath() As String
        '********************************************************************
        ' Property Name    : RestoreDbDLdfPath
        ' Type             : Public
        ' Return           : String 
        ' Arguments        : NA
        ' Purpose          : Gets or Sets the LDF file path for Restore Db
        '
        '********************************************************************
        Get
            Return strRestoreDbDLdfPath
        End Get
        Set(ByVal Value As String)
            strRestoreDbDLdfPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Restores strBackupDBName from the backup file in strfilepath. Unlike in fnBackUp,
    ''' strfilepath is the full file path here, and the .bak suffix is appended to it in place. The
    ''' existing database is first removed through Usp_DeleteDataBase, then sp_db_restore recreates
    ''' it with data and log files at RestoreDbMdfPath and RestoreDbDLdfPath.
    ''' </summary>
    Public Function fnRestoreDB() As Boolean
        Try
            ' Closed first so the check below always makes a fresh Master attach instead of
            ' reusing a connection on another catalog.
            If conn.State = ConnectionState.Open Then conn.Close()
            ' A second restore with the same value does not append again, since strfilepath
            ' already ends with .bak after the first call.
            If Not (Right(strfilepath, 4) = ".bak") Then
                strfilepath = strfilepath & ".bak"
            End If
            If conn.State = ConnectionState.Closed Then
                fnAttachConnection(DataBaseType.Master, False)
                conn.Open()
            End If
            strSql = " Usp_DeleteDataBase '" & Replace(strBackupDBName, "'", "''") & "'"
            libDAAB.SqlHelper.ExecuteNonQuery(Me.conn, CommandType.Text, strSql)
            ' Arguments in order: database name, backup file, logical data name (the database
            ' name), data file path, logical log name, log file path, and two empty strings. For a
            ' database Acc1, the logical names passed are 'Acc1' and 'Acc1_log'.
            strSql = "exec [sp_db_restore] '" & Replace(strBackupDBName, "'", "''") & "',"
            strSql = strSql & "'" & Replace(strfilepath, "'", "''") & "','" & Replace(strBackupDBName, "'", "''") & "','"
            strSql = strSql & Replace(strRestoreDbMdfPath, "'", "''") & "', '" & Replace(strBackupDBName, "'", "''") & "_log','"
            strSql = strSql & Replace(strRestoreDbDLdfPath, "'", "''") & "',''," & "''"
          
            libDAAB.SqlHelper.ExecuteNonQuery(Me.conn, CommandType.Text, strSql)
            Return True
        Catch ex As SqlException
            MsgBox(ex.Message)
            Return False
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        Finally
            ' Closes conn on every path, so a restore never leaves the shared connection open.
            conn.Close()
        End Try

    End Function

End Class
