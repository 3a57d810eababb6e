' Reads and saves opening balances, outstanding breakups and opening stock for a company and year
' through one data layer object that lives as long as the instance. Callers fill properties such
' as OpBal, BrDtl, DeletedTrans or OpeningDt, then call the matching function. That function
' copies those values onto the data layer and returns its result. No function catches exceptions.
Imports SolleTix.Galnelin
Public Class clsBLOpBalAccountOrItem
#Region "Integration"
    Dim clsDataLayer As New DataLayer.clsDataLayer
#End Region

    Dim strUserID As String
    ''' <summary>
    ''' Starts as an empty table, so OpBal is never Nothing unless a caller assigns Nothing.
    ''' </summary>
    Private dtOpBal As New DataTable
    Dim intLoginComID, intLoginYrId As Integer
    Dim dtStartDate As DateTime
    Dim dtBrDtl As DataTable
    Dim strDeletedTrans As String
    Private strdbname As String
    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal value As String)
            strUserID = value
        End Set
    End Property

    Public Property OpBal() As DataTable
        Get
            Return dtOpBal
        End Get
        Set(ByVal value As DataTable)
            dtOpBal = value
        End Set
    End Property

    Public Property LoginCompanyId() As Integer
        Get
            Return intLoginComID
        End Get
        Set(ByVal value As Integer)
            intLoginComID = value
        End Set
    End Property

    Public Property LoginYearID() As Integer
        Get
            Return intLoginYrId
        End Get
        Set(ByVal value As Integer)
            intLoginYrId = value
        End Set
    End Property

    Public Property StartDate() As DateTime
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As DateTime)
            dtStartDate = value
        End Set
    End Property

    Public Property BrDtl() As DataTable
        Get
            Return dtBrDtl
        End Get
        Set(value As DataTable)
            dtBrDtl = value
        End Set
    End Property

    Public Property DeletedTrans() As String
        Get
            Return strDeletedTrans
        End Get
        Set(value As String)
            strDeletedTrans = value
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

    ''' <summary>
    ''' Sends company, database and period, and returns the data set exactly as the data layer gave
    ''' it.
    ''' </summary>
    Function fnGetAccOpeningBalances() As DataSet
        Dim ds As DataSet
        Dim dtBr As New DataTable
        With clsDataLayer
            .LoggedCompanyId = intLoginComID
            .DBName = strdbname
            .LoggedPeriodId = intLoginYrId
            ds = .fnGetAccOpeningBalances
        End With
        Return ds
    End Function

    ''' <summary>
    ''' Sends the same seven values as fnInsertOutstandingBreakups; the two functions differ only in
    ''' which data layer routine runs, so any new input must be added to both.
    ''' </summary>
    Function fnEditAccOpeningBalances() As Boolean
        Dim blnSaved As Boolean
        With clsDataLayer
            .LoggedCompanyId = intLoginComID
            .LoggedPeriodId = intLoginYrId
            .UserId = strUserID
            .DBName = strdbname
            .OPBal = dtOpBal
            .DeletedTrans = strDeletedTrans
            .BrDtl = dtBrDtl
            blnSaved = .fnEditAccOpeningBalances
        End With
        Return blnSaved
    End Function

    Function fnInsertOutstandingBreakups() As Boolean
        Dim blnSaved As Boolean
        With clsDataLayer
            .LoggedCompanyId = intLoginComID
            .LoggedPeriodId = intLoginYrId
            .UserId = strUserID
            .DBName = strdbname
            .OPBal = dtOpBal
            .DeletedTrans = strDeletedTrans
            .BrDtl = dtBrDtl
            blnSaved = .fnInsertOutstandingBreakups()
        End With
        Return blnSaved
    End Function

    ''' <summary>
    ''' The rows come in as a parameter instead of through OpBal. Only company, user and database
    ''' are set, with no period id, and the returned table comes straight from the data layer.
    ''' </summary>
    Public Function fnSaveOpBalanceImport(dt As DataTable) As DataTable
        With clsDataLayer
            .LoggedCompanyId = intLoginComID
            .UserId = strUserID
            .DBName = strdbname
            Return .fnSaveOpBalanceImport(dt)
        End With
    End Function

    ''' <summary>
    ''' Sends company, user and database; the period is not sent.
    ''' </summary>
    Function fnGetCess_HCESS_SERVTAX() As DataSet
        Dim ds As DataSet
        With clsDataLayer
            .LoggedCompanyId = intLoginComID
            .UserId = strUserID
            .DBName = strdbname
            ds = .fnGetCess_HCESS_SERVTAX
        End With
        Return ds
    End Function

    Private Dt_Opening As DataTable
    Public Property OpeningDt() As DataTable
        Get
            Return Dt_Opening
        End Get
        Set(ByVal value As DataTable)
            Dt_Opening = value
        End Set
    End Property

    ''' <summary>
    ''' Returns by assigning to the function name rather than with Return; the result is the data
    ''' layer's table unchanged.
    ''' </summary>
    Function fnGetOpeningBalStk() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intLoginComID
            fnGetOpeningBalStk = .fnGetOpeningBalStk
        End With
    End Function

    ''' <summary>
    ''' Assign OpeningDt first; it goes to the data layer with company, user and database, and the
    ''' Boolean result is returned.
    ''' </summary>
    Function fnSaveOpStock() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intLoginComID
            .UserId = strUserID
            .OpeningDt = Dt_Opening
            Return .fnSaveOpStock()
        End With
    End Function


End Class
