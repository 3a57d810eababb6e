' Handles TDS entries through a SQL data layer bound to one database at construction. It lists
' credit accounts and all accounts, fills entry data for an account over a date range, and saves
' an edited entry table. Each method copies the company id and its own parameters into the data
' layer and then calls the matching data layer method. None of the methods catch exceptions, so
' data layer errors reach the caller.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBlTDSEntry

    ''' <summary>
    ''' Assigned only in the constructor, so every instance is tied to the database name given to
    ''' New.
    ''' </summary>
    Private Dl As clsDataLayer

    Private blnGJV As Boolean
    Private strLedAcc As String
    Private dtTDSEntry As DataTable
    Private intCompanyId As Integer
    Private dtpSDate As Date
    Private dtpEDate As Date
    Private strACName As String
    Private intGrpCoId As Integer
    Private strUserId As String

    Public Property GJV() As Boolean
        Get
            GJV = blnGJV
        End Get
        Set(ByVal value As Boolean)
            blnGJV = value
        End Set
    End Property

    Public Property LedAcc() As String
        Get
            LedAcc = strLedAcc
        End Get
        Set(ByVal value As String)
            strLedAcc = value
        End Set
    End Property

    Public Property TDSEntry() As DataTable
        Get
            TDSEntry = dtTDSEntry
        End Get
        Set(ByVal value As DataTable)
            dtTDSEntry = value
        End Set
    End Property

    Public Property CompanyId() As Integer
        Get
            CompanyId = intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
        End Set
    End Property

    Public Property SDate() As Date
        Get
            SDate = dtpSDate
        End Get
        Set(ByVal value As Date)
            dtpSDate = value
        End Set
    End Property

    Public Property Edate() As Date
        Get
            Edate = dtpEDate
        End Get
        Set(ByVal value As Date)
            dtpEDate = value
        End Set
    End Property

    Public Property Ac_Name() As String
        Get
            Ac_Name = strACName
        End Get
        Set(ByVal value As String)
            strACName = value
        End Set
    End Property

    Public Property GrpCoId() As Integer
        Get
            GrpCoId = intGrpCoId
        End Get
        Set(ByVal value As Integer)
            intGrpCoId = value
        End Set
    End Property

    Public Property UserId() As String
        Get
            UserId = strUserId
        End Get
        Set(ByVal value As String)
            strUserId = value
        End Set
    End Property

    Public Function fnGetCreditAcc() As DataTable
        With Dl
            .CompanyId = intCompanyId
            Return .fnGetCreditAcc()
        End With
    End Function

    Public Function fnFillDataForTDSEntry() As DataSet
        With Dl
            .CompanyId = intCompanyId
            .Sdate = dtpSDate
            .Edate = dtpEDate
            .Ac_Name = strACName
            Return .fnFillDataForTDSEntry()
        End With
    End Function

    ''' <summary>
    ''' Pushes the group company id, entry table, ledger account, user id and GJV flag with the
    ''' company id; TDSEntry should be filled before calling, and the data layer's Boolean is
    ''' returned as is.
    ''' </summary>
    Public Function fnSaveTDSEntry() As Boolean
        With Dl
            .CompanyId = intCompanyId
            .GrpCoId = intGrpCoId
            .TDSEntry = dtTDSEntry
            .LedAcc = strLedAcc
            .UserId = strUserId
            .GJV = blnGJV
            Return .fnSaveTDSEntry()
        End With
    End Function

    ''' <summary>
    ''' Sets LoggedInCompanyId rather than CompanyId and returns only the first table of the
    ''' DataSet; a DataSet with no tables raises IndexOutOfRangeException here.
    ''' </summary>
    Public Function fnGetAllAccounts() As DataTable
        With Dl
            .LoggedInCompanyId = intCompanyId
            Return .fnGetAllAccounts().Tables(0)
        End With
    End Function

    Public Sub New(ByVal strdbname As String)
        MyBase.New()
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Sql)
    End Sub


End Class
