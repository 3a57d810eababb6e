' Stores a company, period, item name, database name and document number, and passes the last two
' to a data-layer object created in the constructor. fnCheckForDocNo is the only call; set DBName
' and DocNo first, and it returns the data layer's Boolean for that document number.
Imports DLPP = SolleTix.Galnelin.DataLayer

Public Class ClsBLItemSalesRateExcelImport
    Private clsdl As DLPP.clsDataLayer
    Private IntCompanyId As Integer
    Private IntPeriodId As Integer
    Private strItem_Name As String
    Private strDBName As String
    Private strDocNo As String

    ''' <summary>
    ''' CompanyId and PeriodId take Object but store into Integer fields, so a value that cannot
    ''' convert to Integer throws InvalidCastException in the setter, while Nothing becomes 0.
    ''' </summary>
    Public Property CompanyId As Object
        Get
            Return IntCompanyId
        End Get
        Set(value As Object)
            IntCompanyId = value
        End Set
    End Property
    Public Property PeriodId As Object
        Get
            Return IntPeriodId
        End Get
        Set(value As Object)
            IntPeriodId = value
        End Set
    End Property
    Public Property Item_Name As Object
        Get
            Return strItem_Name
        End Get
        Set(value As Object)
            strItem_Name = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property
    Public Property DocNo() As String
        Get
            Return strDocNo
        End Get
        Set(ByVal Value As String)
            strDocNo = Value
        End Set
    End Property

    Public Sub New()
        clsdl = New DLPP.clsDataLayer()
    End Sub

    Public Function fnCheckForDocNo() As Boolean

        With clsdl
            ' DocNo goes to the data layer as BillNo, with the database name as the only other
            ' value sent.
            .BillNo = strDocNo
            .DBName = strDBName
            Return .fnCheckForDocNo()
        End With

    End Function

End Class
