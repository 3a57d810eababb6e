' Gathers filter values for outstanding-balance reports and lookups and passes them to one
' data-layer object created in the constructor, returning its DataSet or DataTable results. Each
' method copies its chosen fields onto that shared object just before calling the matching
' data-layer method. Properties must therefore be set before the call, and each method sends only
' the subset it names. The bill-to-bill methods share state, city, area, criteria and as-on-date
' filters and differ in whether they add the party name, the salesman or both. A separate method
' backs up the database and reports the backup file path. Some methods catch exceptions and return
' Nothing or False, while others let them reach the caller.
Option Explicit On
Imports SolleTix
Public Class clsBLOutstanding


    ''' <summary>
    ''' Shared by all methods and built without arguments; the database is chosen per call through
    ''' DBName instead.
    ''' </summary>
    Private clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer

    Private strCriteria As String
    Private strType As String
    ''' <summary>
    ''' Sent only by FnGetReportSourceForOutstandingRpt.
    ''' </summary>
    Private intdays As Integer

    Private blnIsMultComForOSStmt As Boolean

    Private intLoggedInCompanyId As Integer
    Private strdbname As String
    Private intLoggedInPeriodId As Integer
    ''' <summary>
    ''' As-on date for the report and bill-to-bill methods; if never set it is Date.MinValue.
    ''' </summary>
    Private dtAsOnDate As Date
    Private dtpEndDate As Date
    Private dtDueDate As Date
    Private intComId As Integer
    Private strState As String
    Private strCity As String
    Private strArea As String
    Private strACName As String
    Private strSalesMan As String
    Private blnIsOverAllDue As Boolean
    Private strReportType As String
    Private strAsPer As String
    ''' <summary>
    ''' Overwritten with the data layer's SummDT after FnGetReportSourceForOutstandingRpt. Before
    ''' that call it holds whatever a caller assigned, or Nothing.
    ''' </summary>
    Private dtSumm As DataTable
    Private blnIsPostDateOS As Boolean
    Private blnIsReminder As Boolean
    ''' <summary>
    ''' Replaced with a new instance on every backup call and used only there.
    ''' </summary>
    Private clsbackuprestore As clsBLDatabaseBackup

    Public Property Days() As Integer
        Get
            Return intdays
        End Get
        Set(ByVal Value As Integer)
            intdays = Value
        End Set
    End Property
    Property IsMultComForOSStmt() As Boolean
        Get
            Return blnIsMultComForOSStmt
        End Get
        Set(ByVal Value As Boolean)
            blnIsMultComForOSStmt = Value
        End Set
    End Property
    Public Property LoggedInCompanyId() As Integer
        Get
            Return intLoggedInCompanyId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInCompanyId = Value
        End Set
    End Property
    Public Property DBName As String
        Get
            Return Me.strdbname
        End Get
        Set(ByVal Value As String)
            Me.strdbname = Value
        End Set
    End Property
    Public Property LoggedInPeriodId() As Integer
        Get
            Return intLoggedInPeriodId
        End Get
        Set(ByVal Value As Integer)
            intLoggedInPeriodId = Value
        End Set
    End Property
    Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal Value As String)
            strType = Value
        End Set
    End Property
    Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property
    Property AsOnDate() As Date
        Get
            Return dtAsOnDate
        End Get
        Set(ByVal Value As Date)
            dtAsOnDate = Value
        End Set
    End Property
    Property EndDate() As Date
        Get
            Return dtpEndDate
        End Get
        Set(ByVal Value As Date)
            dtpEndDate = Value
        End Set
    End Property
    Property DueDate() As Date
        Get
            Return dtDueDate
        End Get
        Set(ByVal Value As Date)
            dtDueDate = Value
        End Set
    End Property
    ''' <summary>
    ''' Typed String but stored in an Integer field through implicit conversion. Setting "12" stores
    ''' 12 and reading gives "12", while a non-numeric value such as "abc" throws
    ''' InvalidCastException in the setter.
    ''' </summary>
    Property ComId() As String
        Get
            Return intComId
        End Get
        Set(ByVal Value As String)
            intComId = Value
        End Set
    End Property
    Property State() As String
        Get
            Return strState
        End Get
        Set(ByVal Value As String)
            strState = Value
        End Set
    End Property
    Property City() As String
        Get
            Return strCity
        End Get
        Set(ByVal Value As String)
            strCity = Value
        End Set
    End Property
    Property Area() As String

        Get
            Return strArea
        End Get
        Set(ByVal Value As String)
            strArea = Value
        End Set
    End Property
    Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal Value As String)
            strACName = Value
        End Set
    End Property
    Property SalesMan() As String
        Get
            Return strSalesMan
        End Get
        Set(ByVal Value As String)
            strSalesMan = Value
        End Set
    End Property
    Public Property IsOverAllDue As Boolean
        Get
            Return blnIsOverAllDue
        End Get
        Set(ByVal Value As Boolean)
            blnIsOverAllDue = Value
        End Set
    End Property
    Public Property ReportType As String
        Get
            Return strReportType
        End Get
        Set(ByVal Value As String)
            strReportType = Value
        End Set
    End Property
    Public Property AsPer As String
        Get
            Return strAsPer
        End Get
        Set(ByVal Value As String)
            strAsPer = Value
        End Set
    End Property
    Public Property SummDT As DataTable
        Get
            Return dtSumm
        End Get
        Set(ByVal Value As DataTable)
            dtSumm = Value
        End Set
    End Property

    Public Property IsPostDateOS As Boolean
        Get
            Return Me.blnIsPostDateOS
        End Get
        Set(ByVal Value As Boolean)
            Me.blnIsPostDateOS = Value
        End Set
    End Property
    Public Property IsReminder() As Boolean
        Get
            Return blnIsReminder
        End Get
        Set(ByVal Value As Boolean)
            blnIsReminder = Value
        End Set
    End Property

    ''' <summary>
    ''' Backs up dbName into the folder named by the BackupPath application setting and returns the
    ''' backup file name through the ByRef path. With BackupPath "D:\Bk" and dbName "Acc", path
    ''' becomes "D:\Bk\Acc" followed by the stamp, "B4OS" and ".bak". Any exception returns False.
    ''' </summary>
    Public Function fnBackupBeforeOutstandingReport(ByRef path As String, ByVal dbName As String) As Boolean
        Dim blnResult As Boolean = True
        Dim settings As New Configuration.AppSettingsReader
        Try
            ' Taken once so the backup name and the returned path carry the same stamp. HH is the
            ' 24-hour hour, so a run at 14:05:09 gives 140509 as the time part.
            Dim strBackNo As String = Now.ToString("yyyyMMddHHmmss") & "B4OS"
            clsbackuprestore = New clsBLDatabaseBackup
            With clsbackuprestore
                .DBName = dbName
                ' GetValue throws when the BackupPath key is absent, and the Catch turns that into
                ' False with path still holding the caller's value.
                .Path = CStr(settings.GetValue("BackupPath", GetType(String)))
                .BackupName = dbName + strBackNo

                blnResult = .fnbackupdatabase
                ' Built from the same pieces as BackupName. It is assigned after the backup call
                ' whatever its result, so a False return can still come with a filled path.
                path = .Path & "\" & dbName & strBackNo & ".bak"
            End With
        Catch ex As Exception
            Return False
        End Try
        Return blnResult
    End Function

    Public Function fnGetMobNo() As DataTable
        Dim dtMobNo As New DataTable
        Try
            ' Only Ac_Name and LoggedCompanyId are sent; DBName is not assigned here. Any
            ' exception replaces the empty table with Nothing.
            With clsDL

                .Ac_Name = strACName
                .LoggedCompanyId = intLoggedInCompanyId
                dtMobNo = .fnGetMobNo()

            End With
        Catch ex As Exception
            dtMobNo = Nothing
        End Try
        Return dtMobNo
    End Function

    Public Function FnGetReportSourceForOutstandingRpt() As DataTable
        Dim ds As New DataTable
        ' Sends the widest filter set in this class, including Days, EndDate and all the flag
        ' properties, but not State, City, Area or SalesMan. There is no Try block, so data-layer
        ' errors reach the caller.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Type = Me.strType
            .Criteria = Me.strCriteria
            .AsOnDate = Me.dtAsOnDate
            .IsOverAllDue = Me.blnIsOverAllDue
            .ReportType = Me.strReportType
            .AsPer = Me.strAsPer
            .IsPostDateOS = Me.blnIsPostDateOS
            .EndDate = Me.dtpEndDate
            .IsReminder = Me.blnIsReminder
            .IsMultComForOSStmt = Me.blnIsMultComForOSStmt
            .Days = Me.intdays
            ds = .FnGetReportSourceForOutstandingRpt()
            ' Copied only after the call, so SummDT reflects this run only once the method has
            ' returned.
            dtSumm = .SummDT
        End With

        Return ds

    End Function
    Public Function FnGetReportSourceForOutstandingForCollection() As DataTable
        Dim ds As New DataTable
        ' Narrower than the main report: only database, company, period, as-on date and party name
        ' are sent, and errors propagate.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .AsOnDate = Me.dtAsOnDate
            .Ac_Name = Me.strACName
            ds = .FnGetReportSourceForOutstandingForCollection()


        End With

        Return ds
    End Function

    Public Function fnGetCompanyAddress() As DataTable
        Dim dtAddress As New DataTable
        Try
            With clsDL
                .DBName = Me.strdbname
                ' Uses ComId rather than LoggedInCompanyId, so ComId must be set first or 0 is
                ' sent. Errors give Nothing.
                .LoggedCompanyId = Me.intComId
                dtAddress = .fnGetCompanyAddress()
            End With
        Catch ex As Exception
            dtAddress = Nothing
        End Try
        Return dtAddress
    End Function

    Public Function fnGetDataSourceForStateCityArea() As DataSet
        Dim ds As DataSet
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            ds = .fnGetDataSourceForStateCityArea()

        End With

        Return ds

    End Function
    Public Function fnGetOSDaysAndParty() As DataSet
        Dim ds As DataSet
        Try
            With clsDL
                .DBName = Me.strdbname
                ' Only the database name is passed, and a failure returns Nothing instead of
                ' throwing.
                ds = .fnGetOSDaysAndParty()
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function

    Public Function fngetOSStateBilltoBillSalesMan() As DataSet
        Dim ds As DataSet

        ' All bill-to-bill methods send DBName, company, period, Criteria, State, City, Area and
        ' AsOnDate, and none of them catches exceptions. This one sends no SalesMan value.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria

            .State = Me.strState
            .City = Me.strCity
            .Area = Me.strArea
            .AsOnDate = Me.dtAsOnDate
            ds = .fngetOSStateBilltoBillSalesMan()
        End With

        Return ds
    End Function
    Public Function fngetOSStateBilltoBillCity() As DataSet
        Dim ds As DataSet

        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria

            .State = Me.strState
            .City = Me.strCity
            .Area = Me.strArea

            .AsOnDate = Me.dtAsOnDate

            ds = .fngetOSStateBilltoBillCity()

        End With

        Return ds
    End Function
    Public Function fngetOSStateBilltoBillArea() As DataSet
        Dim ds As DataSet

        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria
            .State = Me.strState
            .City = Me.strCity
            .Area = Me.strArea
            .AsOnDate = Me.dtAsOnDate

            ds = .fngetOSStateBilltoBillArea()
        End With

        Return ds
    End Function
    Public Function fngetOSStateBilltoBillParty() As DataSet
        Dim ds As DataSet
        ' Adds Ac_Name to the common bill-to-bill filters.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria
            .State = Me.strState
            .City = Me.strCity
            .Area = Me.strArea
            .Ac_Name = Me.strACName
            .AsOnDate = Me.dtAsOnDate
            ds = .fngetOSStateBilltoBillParty()

        End With
        Return ds
    End Function
    Public Function fngetOSStateBilltoBillAreaParty() As DataSet
        Dim ds As DataSet

        ' Sends only the common bill-to-bill filters, without Ac_Name or SalesMan.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria
            .State = Me.strState
            .City = Me.strCity
            .Area = Me.strArea

            .AsOnDate = Me.dtAsOnDate
            ds = .fngetOSStateBilltoBillAreaParty()

        End With
        Return ds
    End Function
    Public Function fnGetPartyName() As DataSet
        Dim ds As DataSet

        ' Sends only database, company and period, with no filters.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            ds = .fnGetPartyName()

        End With

        Return ds

    End Function

    Public Function fngetOSStateBilltoBillState() As DataSet
        Dim ds As DataSet

        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria
            .State = Me.strState
            .City = Me.strCity
            .Area = Me.strArea
            .AsOnDate = Me.dtAsOnDate
            ds = .fngetOSStateBilltoBillState()

        End With

        Return ds
    End Function
    Public Function fngetOSStateBilltoBillSalesManwiseParty() As DataSet

        Dim ds As DataSet
        ' Adds SalesMan but not Ac_Name.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria
            .State = Me.strState
            .City = Me.strCity
            .SalesMan = Me.strSalesMan
            .Area = Me.strArea
            .AsOnDate = Me.dtAsOnDate
            ds = .fngetOSStateBilltoBillSalesManwiseParty()
        End With

        Return ds
    End Function
    Public Function fngetOSStateBilltoBillSalesManParty() As DataSet
        Dim ds As DataSet
        ' Adds both SalesMan and Ac_Name, the fullest bill-to-bill filter set.
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            .LoggedPeriodId = Me.intLoggedInPeriodId
            .Criteria = Me.strCriteria
            .State = Me.strState
            .City = Me.strCity
            .Area = Me.strArea
            .SalesMan = Me.strSalesMan
            .Ac_Name = Me.strACName
            .AsOnDate = Me.dtAsOnDate
            ds = .fngetOSStateBilltoBillSalesManParty()
        End With

        Return ds
    End Function

    Public Function fngetCodetails() As DataSet
        Dim ds As DataSet
        With clsDL
            .DBName = Me.strdbname
            .LoggedCompanyId = Me.intLoggedInCompanyId
            ds = .fngetCodetails()

        End With

        Return ds
    End Function
    Public Function fnGetPayment_TermsFrmAccDtl() As DataTable
        Dim dt As New DataTable
        ' Assigns the data layer's LoggedInCompanyId and LoggedInPeriodId, whereas the other
        ' methods assign LoggedCompanyId and LoggedPeriodId.
        With clsDL
            .DBName = Me.strdbname
            .LoggedInCompanyId = Me.intLoggedInCompanyId
            .LoggedInPeriodId = Me.intLoggedInPeriodId
            dt = .fnGetPayment_TermsFrmAccDtl()
        End With

        Return dt
    End Function
    Public Sub New()
        ' Parameterless construction; every method supplies the database afterwards through
        ' DBName.
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer()
    End Sub
End Class
