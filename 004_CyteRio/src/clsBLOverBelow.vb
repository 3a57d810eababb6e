' Collects date, criteria and user values and forwards selected ones to a data-layer object
' created in the constructor, returning its DataSet or DataTable. Each method assigns DBName plus
' its own inputs just before calling the matching data-layer method, so the properties must be set
' first. All three methods catch any exception and return Nothing. Callers therefore test the
' result for Nothing rather than catching errors.
Imports SolleTix
Imports SolleTix.Galnelin
Public Class clsBLOverBelow
    Private clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer
    Private strdbname As String
    Private dtStartDate As Date
    Private dtEndDate As Date
    Private intComID As Integer
    Private blnOver As Boolean
    Private blnBelow As Boolean
    Private strCriteria As String
    Private strType As String
    Private struserid As String
    Private stradmin As String

    Public Property DBName As String
        Get
            Return Me.strdbname
        End Get
        Set(ByVal Value As String)
            Me.strdbname = Value
        End Set
    End Property

    Public Property StartDate As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property
    Public Property EndDate As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property
    Public Property CompanyID As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property
    Public Property Over As Boolean
        Get
            Return blnOver
        End Get
        Set(ByVal Value As Boolean)
            blnOver = Value
        End Set
    End Property
    Public Property Below As Boolean
        Get
            Return blnBelow
        End Get
        Set(ByVal Value As Boolean)
            blnBelow = Value
        End Set
    End Property

    Property Criteria As String
        Get
            Return Me.strCriteria
        End Get
        Set(ByVal Value As String)
            Me.strCriteria = Value
        End Set
    End Property

    Property Type As String
        Get
            Return Me.strType
        End Get
        Set(ByVal Value As String)
            Me.strType = Value
        End Set
    End Property
    Public Property UserId As String
        Get
            Return Me.struserid
        End Get
        Set(ByVal Value As String)
            Me.struserid = Value
        End Set
    End Property

    Public Property Admin As String
        Get
            Return Me.stradmin
        End Get
        Set(ByVal Value As String)
            Me.stradmin = Value
        End Set
    End Property
    Public Function fnGetDataSrcForOverBelowReport() As DataSet
        Dim dstmp As DataSet
        Try
            ' Sends the user id and admin value along with the database name; dates and criteria
            ' are not passed.
            With clsDL
                .DBName = Me.strdbname
                .UserId = Me.struserid
                .Admin = Me.stradmin
                dstmp = .fnGetDataSrcForOverBelowReport()

            End With
        Catch ex As Exception
            dstmp = Nothing
        End Try
        Return dstmp
    End Function

    Public Function fnGetAllDocType() As DataTable
        Dim dt As DataTable
        Try
            ' Depends only on the database name.
            With clsDL
                .DBName = Me.strdbname
                dt = .fnGetAllDocType()


            End With
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function
    Public Function fnGetReportSourceForOverBelow() As DataSet
        Dim ds As DataSet
        Try
            ' Sends StartDate, EndDate and Criteria, and unset dates arrive as Date.MinValue.
            With clsDL
                .DBName = Me.strdbname
                .StartDate = Me.dtStartDate
                .EndDate = Me.dtEndDate

                .Criteria = Me.strCriteria
                ds = .fnGetReportSourceForOverBelow()
            End With
        Catch ex As Exception
            ds = Nothing
        End Try
        Return ds
    End Function

    Public Sub New()
        ' Built without arguments; each method picks the database through DBName.
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer()
    End Sub
End Class
