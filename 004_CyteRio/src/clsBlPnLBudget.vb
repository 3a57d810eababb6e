Imports SolleTix.Galnelin.DataLayer

Public Class clsBlPnLBudget
    ''' <summary>
    ''' Shared by all three methods, so settings such as BudgetName stay on it between calls.
    ''' </summary>
    Private DL As New clsDataLayer
    ''' <summary>
    ''' ComId is stored but never sent to the data layer; the company comes from LoggedCompanyId.
    ''' PeriodId is text converted only when saving.
    ''' </summary>
    Private strBname, strGroupname, strUserID, strComId, strPeriodId, strDBName As String
    Private dlbAmt As Double
    Private dateDate As Date
    Private dtbudget As DataTable
    Private intLoggedCompanyId As Integer
    Public Property UserId() As String
        Get
            Return strUserID
        End Get
        Set(ByVal value As String)
            strUserID = value
        End Set
    End Property
    Public Property ComId() As String
        Get
            Return strComId
        End Get
        Set(ByVal value As String)
            strComId = value
        End Set
    End Property
    Public Property PeriodId() As String
        Get
            Return strPeriodId
        End Get
        Set(ByVal value As String)
            strPeriodId = value
        End Set
    End Property
    Public Property BName() As String
        Get
            Return strBname
        End Get
        Set(ByVal value As String)
            strBname = value
        End Set
    End Property
    Public Property dtpdate() As Date
        Get
            Return dateDate
        End Get
        Set(ByVal value As Date)
            dateDate = value
        End Set
    End Property
    ''' <summary>
    ''' Sends the database, budget name and company, and returns the grid table. Any exception is
    ''' swallowed and Nothing is returned, with no message kept.
    ''' </summary>
    Public Function fnGetdatafordgvBudget() As DataTable
        Dim dtable As DataTable
        Try

            With DL
                .DBName = strDBName
                .BudgetName = strBname
                .LoggedCompanyId = intLoggedCompanyId
                dtable = .fnGetdatafordgvBudget()

            End With
        Catch ex As Exception
            dtable = Nothing
        End Try
        Return dtable
    End Function
    Public Property dtPnLBudget() As DataTable
        Get
            Return dtbudget
        End Get
        Set(ByVal value As DataTable)
            dtbudget = value
        End Set
    End Property
    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyId
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyId = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    ''' <summary>
    ''' Needs only the database and company. Returns the budget-name table, or Nothing on an
    ''' exception.
    ''' </summary>
    Public Function fnGetdataforBudgetname() As DataTable
        Dim dtable As DataTable
        Try
            With DL
                .DBName = strDBName
                .LoggedCompanyId = intLoggedCompanyId
                dtable = .fnGetdataforBudgetname()
            End With
        Catch ex As Exception
            dtable = Nothing
        End Try
        Return dtable
    End Function
    ''' <summary>
    ''' Sends the budget name, date, company, period, user and the dtPnLBudget table, and returns
    ''' the save status. Any exception becomes False.
    ''' </summary>
    Public Function fnSavedataforBudget() As Boolean
        Dim blnstatus As Boolean
        Try

            With DL
                .DBName = strDBName
                .BudgetName = strBname
                .Date1 = dateDate
                .LoggedCompanyId = intLoggedCompanyId
                ' CInt turns PeriodId text such as "12" into 12. Non-numeric text such as "abc"
                ' throws, and the Catch below turns that into a False result.
                .LoggedPeriodId = CInt(strPeriodId)
                .UserId = strUserID
                .DtPnLBudget = dtbudget
                blnstatus = .fnSavedataforBudget()
            End With

        Catch ex As Exception
            blnstatus = False
        End Try
        Return blnstatus
    End Function
End Class
