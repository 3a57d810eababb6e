' Holds filter values for a cash withdrawal and deposit report and hands them to one data-layer
' instance, created with the field and reused by every method. Each method copies only the fields
' its data-layer call needs, such as dates, flags, company and criteria for the report, or type,
' user and admin for the entry data source, and then returns the data layer's result. Every method
' catches any exception and returns Nothing, so callers must check for Nothing rather than wait
' for an error.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class clsBLCashWithdrawDeposit
    ''' <summary>
    ''' Built once per object with the parameterless constructor; each method picks the database by
    ''' setting DBName before its call.
    ''' </summary>
    Dim clsDL As DLPP.clsDataLayer = New DLPP.clsDataLayer
    Dim strdbname As String
    Dim dtStartDate As Date
    Dim dtEndDate As Date
    Dim intComID As Integer
    Dim blnWithdrawals As Boolean
    Dim blnDeposit As Boolean
    Dim strCriteria As String
    Dim strType As String
    Dim struserid As String
    Dim stradmin As String
    Public Property DBName() As String
        Get
            Return Me.strdbname
        End Get
        Set(ByVal Value As String)
            Me.strdbname = Value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return Me.dtStartDate
        End Get
        Set(ByVal Value As Date)
            Me.dtStartDate = Value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return Me.dtEndDate
        End Get
        Set(ByVal Value As Date)
            Me.dtEndDate = Value
        End Set
    End Property

    Public Property CompanyID() As Integer
        Get
            Return Me.intComID
        End Get
        Set(ByVal Value As Integer)
            Me.intComID = Value
        End Set
    End Property

    Public Property Withdrawals() As Boolean
        Get
            Return Me.blnWithdrawals
        End Get
        Set(ByVal Value As Boolean)
            Me.blnWithdrawals = Value
        End Set
    End Property

    Public Property Deposit() As Boolean
        Get
            Return Me.blnDeposit
        End Get
        Set(ByVal Value As Boolean)
            Me.blnDeposit = Value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return Me.strCriteria
        End Get
        Set(ByVal Value As String)
            Me.strCriteria = Value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return Me.strType
        End Get
        Set(ByVal Value As String)
            Me.strType = Value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return Me.struserid
        End Get
        Set(ByVal Value As String)
            Me.struserid = Value
        End Set
    End Property
    Public Property Admin() As String
        Get
            Return Me.stradmin
        End Get
        Set(ByVal Value As String)
            Me.stradmin = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends the dates, both flags, company, criteria and database; Type, UserId and Admin are not
    ''' set by this method.
    ''' </summary>
    Public Function fnGetReportSourceForCashWithdrawDeposit() As DataSet
        Try
            With clsDL
                .StartDate = Me.dtStartDate
                .EndDate = Me.dtEndDate
                .Withdrawals = Me.blnWithdrawals
                .Deposit = Me.blnDeposit
                .CompanyId = Me.intComID
                .Criteria = Me.strCriteria
                .DBName = Me.strdbname
                Return clsDL.fnGetReportSourceForCashWithdrawDeposit()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the data layer's fnGetCompanyList, with only the database name set.
    ''' </summary>
    Public Function fnGetPersoneName() As DataSet
        Try
            With clsDL
                .DBName = Me.strdbname
                Return clsDL.fnGetCompanyList()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' CompanyID is sent as LoggedCompanyId together with Type; the result is a DataTable, unlike
    ''' the DataSet the other methods return.
    ''' </summary>
    Public Function fnGetBankName() As DataTable
        Try
            With clsDL
                .DBName = Me.strdbname
                .Type = Me.strType
                .LoggedCompanyId = Me.intComID
                Return clsDL.fnGetBankAccounts()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same as fnGetBankName but without the company, so Type is the only value sent besides the
    ''' database.
    ''' </summary>
    Public Function fnGetBankAccountForAllPerson() As DataSet
        Try
            With clsDL
                .DBName = Me.strdbname
                .Type = Me.strType
                Return clsDL.fnGetBankAccountForAllPerson()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The only method that sends UserId and Admin; set both, plus Type and DBName, before calling.
    ''' </summary>
    Public Function fnGetDataSrcForCashWithdrawalDeposit() As DataSet
        Try
            With clsDL
                .DBName = Me.strdbname
                .Type = Me.strType
                .UserId = Me.struserid
                .Admin = Me.stradmin
                Return clsDL.fnGetDataSrcForCashWithdrawalDeposit()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
