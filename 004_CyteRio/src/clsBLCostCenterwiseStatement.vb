' Wraps a company-database data layer to supply a cost-center statement report: lookup lists of
' person names and of accounts with groups and cost centers, plus summary and detail report
' tables. The constructor opens the one data layer that every method uses, so a database name must
' be given up front. Callers set the public properties first. Each method then copies only the
' values its query needs onto the data layer and returns whatever that layer returns.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLCostCenterwiseStatement
    ''' <summary>
    ''' Created once in New and reused by every method in this class.
    ''' </summary>
    Dim DL As clsDataLayer
    Private dtEndDate As DateTime
    Private dtStartDate As DateTime
    Private strcriteria As String
    Private stradmin As String
    Private struserid As String

    Public Property EndDate() As DateTime
        Get
            Return dtEndDate
        End Get
        Set(ByVal value As DateTime)
            dtEndDate = value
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

    Public Property Criteria() As String
        Get
            Return strcriteria
        End Get
        Set(ByVal value As String)
            strcriteria = value
        End Set
    End Property
    Public Property Admin() As String
        Get
            Return stradmin
        End Get
        Set(ByVal Value As String)
            stradmin = Value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return struserid
        End Get
        Set(ByVal Value As String)
            struserid = Value
        End Set
    End Property

    ''' <summary>
    ''' Sends only UserId and Admin; StartDate, EndDate and Criteria play no part in this lookup or
    ''' in the account data source below.
    ''' </summary>
    Public Function fnGetPersonName() As DataTable
        Dim dtr As New DataTable
        Dim dts As New DataSet
        With DL
            .UserId = struserid
            .Admin = stradmin
            dtr = .fnFillPersonName()
        End With

        Return dtr
    End Function

    Public Function fnGetDataSourceForAcwithGroupandCostCenter() As DataSet
        Dim dtsrs As New DataSet
        With DL
            .UserId = struserid
            .Admin = stradmin
            dtsrs = .fnGetDataSourceForAcwithGroupandCostCenter()
        End With

        Return dtsrs
    End Function
    ''' <summary>
    ''' Summary and detail differ only in the data-layer call. Both send StartDate, EndDate and
    ''' Criteria, so an unset date goes through as DateTime's default value and an unset Criteria as
    ''' Nothing.
    ''' </summary>
    Public Function fnGetReportSourceForCostCenterStatementSummary() As DataTable
        Dim dtr As New DataTable
        With DL
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strcriteria
            dtr = .fnGetReportSourceForCostCenterStatementSummary()
        End With

        Return dtr
    End Function

    Public Function fnGetReportSourceForCostCenterStatementDetail() As DataTable
        Dim dtr As New DataTable
        With DL
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strcriteria
            dtr = .fnGetReportSourceForCostCenterStatementDetail()
        End With

        Return dtr
    End Function

    ''' <summary>
    ''' The database name is fixed here for the life of the object; the type is always Company.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        DL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
    End Sub
End Class
