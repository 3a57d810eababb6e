' Wraps a data layer for TDS certificate receipts: it lists accounts that carry TDS, loads receipt
' details for one account and saves an edited receipt table. It also produces a receipt statement
' and a party account list. One data layer instance is created with the object, and each method
' copies the database name and its own parameters into it just before calling. Two company ids are
' kept: ComId feeds the account, detail and save calls, while LoggedInCompanyId feeds only
' fnGetpartyAccounts.
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLTDSCertificate

    Private Dl As clsDataLayer = New clsDataLayer()

    Private dtTDSCert As DataTable
    Private strACName As String
    Private strdbname As String
    Private intComId As Integer
    Private strCriteria As String
    Private strAcCriteria As String
    Private intLoggedInCompanyId As Integer
    Private dtEndDate As Date
    Private dtStartDate As Date


    Public Property TDSCert() As DataTable
        Get
            TDSCert = dtTDSCert
        End Get
        Set(ByVal value As DataTable)
            dtTDSCert = value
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

    Public Property DBName() As String
        Get
            DBName = strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    Public Property ComId() As Integer
        Get
            ComId = intComId
        End Get
        Set(ByVal value As Integer)
            intComId = value
        End Set
    End Property

    ''' <summary>
    ''' The empty table created first is replaced by the data layer result; any exception yields
    ''' Nothing rather than an empty table, so callers must test for Nothing.
    ''' </summary>
    Public Function fnGetAccountsWithTDS() As DataTable
        Dim dt As DataTable = New DataTable()
        Try
            Dl.DBName = strdbname
            Dl.LoggedCompanyId = intComId
            dt = Dl.fnGetAccountsWithTDS()
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function fnGetDetailsForTDSCertificateReceipt() As DataTable
        Dim dt As DataTable = New DataTable()
        Try
            With Dl
                Dl.DBName = strdbname
                .LoggedCompanyId = intComId
                .Ac_Name = strACName
                dt = .fnGetDetailsForTDSCertificateReceipt()
            End With
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends TDSCert, which the caller must set beforehand, and returns the data layer's success
    ''' flag; an exception is reported as False, the same value as a save the data layer rejects.
    ''' </summary>
    Public Function fnSaveTDSCertificateReceipt() As Boolean
        Try
            With Dl
                Dl.DBName = strdbname
                .LoggedCompanyId = intComId
                .TDSCert = dtTDSCert
                Return .fnSaveTDSCertificateReceipt()
            End With
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Property LoggedInCompanyId() As Integer
        Get
            LoggedInCompanyId = intLoggedInCompanyId
        End Get
        Set(ByVal value As Integer)
            intLoggedInCompanyId = value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Criteria = strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property

    Public Property AcCriteria() As String
        Get
            AcCriteria = strAcCriteria
        End Get
        Set(ByVal value As String)
            strAcCriteria = value
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            EndDate = dtEndDate
        End Get
        Set(ByVal value As Date)
            dtEndDate = value
        End Set
    End Property

    Public Property StartDate() As Date
        Get
            StartDate = dtStartDate
        End Get
        Set(ByVal value As Date)
            dtStartDate = value
        End Set
    End Property

    ''' <summary>
    ''' Filters by StartDate, EndDate, Criteria and AcCriteria; no company id is pushed here, and
    ''' unlike the three methods above an exception is not caught.
    ''' </summary>
    Public Function fnGetReportSourceForReceiptStatement() As DataTable
        With Dl
            Dl.DBName = strdbname
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Criteria = strCriteria
            .AcCriteria = strAcCriteria
            Return .fnGetReportSourceForReceiptStatement()
        End With
    End Function

    ''' <summary>
    ''' Uses LoggedInCompanyId, not ComId, so that property must be set for this call; exceptions
    ''' propagate.
    ''' </summary>
    Public Function fnGetpartyAccounts() As DataTable
        With Dl
            Dl.DBName = strdbname
            .LoggedCompanyId = intLoggedInCompanyId
            Return .fnGetpartyAccounts()
        End With
    End Function

End Class
