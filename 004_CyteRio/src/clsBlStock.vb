' Holds stock report parameters and passes them to one data layer instance created with the
' object, returning the stock statement, stock register and item list DataSets. Each method pushes
' DBName plus only the settings its query reads, then returns the data layer's result. Every
' method catches all exceptions and returns Nothing, so a Nothing result is how failure reaches
' the caller.
Imports SolleTix.Galnelin.DataLayer

Public Class clsBlStock
    ''' <summary>
    ''' Created once and reused, so each method re-pushes DBName before calling.
    ''' </summary>
    Private clsDl As New clsDataLayer()
    Private strdbname As String
    Private intLoggedCompanyID As Integer
    Private dtStartDate As Date
    Private dtEndDate As Date
    ''' <summary>
    ''' Sent to the data layer only by the stock statement query, as is FormType.
    ''' </summary>
    Private blnIgnoreOpBal As Boolean
    Private strCriteria As String
    Private strMemo As String
    Private strFormType As String

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property

    Public Property IgnoreOpBal() As Boolean
        Get
            Return blnIgnoreOpBal
        End Get
        Set(ByVal value As Boolean)
            blnIgnoreOpBal = value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property

    Public Property Memo() As String
        Get
            Return strMemo
        End Get
        Set(ByVal value As String)
            strMemo = value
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

    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal value As String)
            strFormType = value
        End Set
    End Property


    ''' <summary>
    ''' Bounded by EndDate only, since StartDate is not sent; IgnoreOpBal and FormType are used only
    ''' here.
    ''' </summary>
    Public Function fnGetReportSourceForStockStatement() As DataSet
        Try
            With clsDl
                .DBName = strdbname
                .LoggedCompanyId = intLoggedCompanyID
                .EndDate = dtEndDate
                .IgnoreOpBal = blnIgnoreOpBal
                .Memo = strMemo
                .Criteria = strCriteria
                .FormType = strFormType
                Return .fnGetReportSourceForStockStatement()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Uses the full StartDate to EndDate range with Memo and Criteria, but not IgnoreOpBal or
    ''' FormType.
    ''' </summary>
    Public Function fnGetReportSourceForStockReg() As DataSet
        Try
            With clsDl
                .DBName = strdbname
                .LoggedCompanyId = intLoggedCompanyID
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Memo = strMemo
                .Criteria = strCriteria
                Return .fnGetReportSourceForStockReg()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Needs only DBName; no company id is pushed for this call.
    ''' </summary>
    Public Function fnGetItemForStock() As DataSet
        Try
            With clsDl
                .DBName = strdbname
                Return .fnGetItemForStock()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
