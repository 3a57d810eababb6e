' Fetches the JvDrCr report source by passing a date range, company, document id, memo flag,
' criteria and database name to a data layer created with its parameterless constructor. All seven
' values are copied in one step just before the call, so each must be set on this object first.
' CompanyId goes across as LoggedCompanyId and DocID as Doc_ID. Any exception is caught and turned
' into a Nothing result.
Imports SolleTix.Galnelin.DataLayer
Imports SolleTix.Galnelin.DataLayer.clsDataLayer

Public Class clsBLJvDrCr
    Private clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer
    Private blnIsMemo As Boolean
    Private strCriteria As String
    Private dtpStartDate As Date
    Private dtpEndDate As Date
    Private intComId As Integer
    Private intDocId As Integer
    Public Property IsMemo() As Boolean
        Get
            Return blnIsMemo
        End Get
        Set(ByVal value As Boolean)
            blnIsMemo = value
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
    Public Property StartDate() As Date
        Get
            Return dtpStartDate
        End Get
        Set(ByVal value As Date)
            dtpStartDate = value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return dtpEndDate
        End Get
        Set(ByVal value As Date)
            dtpEndDate = value
        End Set
    End Property
    Public Property CompanyId() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal value As Integer)
            intComId = value
        End Set
    End Property
    Public Property DocID() As Integer
        Get
            Return intDocId
        End Get
        Set(ByVal value As Integer)
            intDocId = value
        End Set
    End Property
    Private strDBName As String
    Public Property DBName As String
        Get
            Return strDBName
        End Get
        Set(value As String)
            strDBName = value
        End Set
    End Property

    Public Function fnGetReportSourceForJvDrCr() As DataSet
        ' Callers get Nothing instead of an exception on any failure, whether while setting a
        ' property or while running the query, so they must test the result before using it.
        Try
            With clsDL
                .StartDate = dtpStartDate
                .EndDate = dtpEndDate
                .LoggedCompanyId = intComId
                .Doc_ID = intDocId
                .IsMemo = blnIsMemo
                .Criteria = strCriteria
                .DBName = strDBName
            End With
            fnGetReportSourceForJvDrCr = clsDL.fnGetReportSourceForJvDrCr
        Catch ex As Exception
            fnGetReportSourceForJvDrCr = Nothing
        End Try
    End Function
    ''' <summary>
    ''' No database name is passed at construction; DBName is sent with each call instead.
    ''' </summary>
    Public Sub New()
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub
End Class
