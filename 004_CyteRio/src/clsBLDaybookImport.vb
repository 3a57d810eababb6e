' Business-layer access to the data-layer operations used when importing daybook entries: account
' lists, broker and tax account handling, account-type mapping, and deletion of imported or
' opening-share entries. Each method replaces Dl with a fresh clsDataLayer and copies DBName,
' usually CompanyID and sometimes UserID onto it. It then returns the data-layer result directly.
' No method catches exceptions, so failures reach the caller.
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLDaybookImport

    ''' <summary>
    ''' The instance created here is discarded at the first method call, because every method builds
    ''' its own.
    ''' </summary>
    Private Dl As New clsDataLayer
    Private strdbname As String
    Private struserid As String
    Private intComID As Integer
    Private dt As DataTable

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return struserid
        End Get
        Set(ByVal value As String)
            struserid = value
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal value As Integer)
            intComID = value
        End Set
    End Property
    Public Property EntryData() As DataTable
        Get
            Return dt
        End Get
        Set(ByVal value As DataTable)
            dt = value
        End Set
    End Property
    Public Function fngetAllAccounts() As DataTable
        Dl = New clsDataLayer
        Dl.DBName = strdbname
        Dl.CompanyId = intComID

        Return Dl.fngetAllAccountsWithBelogsTo
    End Function

    Public Function fnManageBorker(ByVal strBrokerAccount As String) As String
        Dl = New clsDataLayer
        Dl.DBName = strdbname
        Dl.CompanyId = intComID
        Dl.UserId = struserid
        Return Dl.fnManageBrokerAccount(strBrokerAccount)
    End Function
    Public Function fnGetDP(strBroker As String) As String
        Dl = New clsDataLayer
        Dl.DBName = strdbname
        Dl.CompanyId = intComID
        Dl.UserId = struserid

        Return Dl.fngetDP(strBroker)
    End Function
    Public Sub fnManageTaxAccount(ByVal strBrokerAccount As String)
        Dl = New clsDataLayer
        Dl.DBName = strdbname
        Dl.CompanyId = intComID
        Dl.UserId = struserid
        Dl.fnManageTaxAccount(strBrokerAccount)
    End Sub
    Public Function fngetAccountTypeForImportMapping() As DataTable
        Dl = New clsDataLayer
        Dl.DBName = strdbname
        ' Only the database name is sent for this lookup; company and user are left unset.
        Return Dl.fngetAccountTypeForImportMapping
    End Function

    ''' <summary>
    ''' Round trip: EntryData goes in as EntryTable and is replaced by whatever EntryTable holds
    ''' after the update, so callers should reread EntryData afterwards.
    ''' </summary>
    Public Sub fnUpdateAccountType()
        Dl = New clsDataLayer
        With Dl
            .DBName = strdbname
            .CompanyId = intComID
            .EntryTable = dt
            .fnUpdateAccountType()
            dt = .EntryTable
        End With
    End Sub
    ''' <summary>
    ''' blnDeleteAll and both dates are forwarded unchanged; how the flag and the range combine is
    ''' decided inside the data layer.
    ''' </summary>
    Public Function fnDeleteImportEntry(ByVal blnDeleteAll As Boolean, ByVal stratDate As Date, ByVal endDate As Date) As Boolean
        Dl = New clsDataLayer
        With Dl
            .DBName = strdbname
            .CompanyId = intComID
            Return .fnDeleteImportEntry(blnDeleteAll, stratDate, endDate)
        End With
    End Function
    Public Function fnDeleteOpShareEntry(ByVal blnDeleteAll As Boolean, ByVal stratDate As Date, ByVal endDate As Date) As Boolean
        Dl = New clsDataLayer
        With Dl
            .DBName = strdbname
            .CompanyId = intComID
            Return .fnDeleteOpShareEntry(blnDeleteAll, stratDate, endDate)
        End With
    End Function
End Class
