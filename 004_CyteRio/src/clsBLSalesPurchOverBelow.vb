' Gathers company, period, document, date-range, criteria and form-type settings through
' properties and passes them to the data layer, which returns the lookup and report data for these
' sales and purchase reports. Callers set the properties first. Each fetch method then builds a
' fresh data-layer object, copies only the values that call needs and returns its result
' unchanged. The two over/below report-source methods catch any exception and return Nothing,
' while the others let exceptions reach the caller. The tax-account lookup reuses whatever
' data-layer object an earlier call left in the field.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLSalesPurchOverBelow

    ''' <summary>
    ''' Every fetch method replaces this with a new instance, except fnGetTaxAc, which creates one
    ''' only when none exists yet.
    ''' </summary>
    Dim clsDLPayment As SolleTix.Galnelin.DataLayer.clsDataLayer

    Dim intComID As Integer
    Public Property CompanyID() As Integer
        Get
            Return intComID
        End Get
        Set(ByVal Value As Integer)
            intComID = Value
        End Set
    End Property

    Dim intPeriodID As Integer
    Public Property PeriodID() As Integer
        Get
            Return intPeriodID
        End Get
        Set(ByVal Value As Integer)
            intPeriodID = Value
        End Set
    End Property

    Dim INTDOCID As Integer
    Public Property DocumentID() As Integer
        Get
            Return INTDOCID
        End Get
        Set(ByVal Value As Integer)
            INTDOCID = Value
        End Set
    End Property

    Dim dtEndDate As Date
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property

    Dim dtStartDate As Date
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property

    Dim strDBName As String
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    Dim strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property

    Dim strFormType As String
    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal Value As String)
            strFormType = Value
        End Set
    End Property

    ''' <summary>
    ''' The lookup data for the form needs only the database and the context IDs; dates, criteria
    ''' and form type are not passed.
    ''' </summary>
    Public Function fnGetAllDataSourcesForSalesPurchOverBelow() As DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer

        With clsDLPayment
            .DBName = strDBName
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = INTDOCID
            Return .fnGetAllDataSourcesForSalesPurchOverBelow()
        End With
    End Function

    Public Function fnGetAllDataSourcesForItemGroupWiseSalesAnalysis() As DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer

        With clsDLPayment
            .DBName = strDBName
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = INTDOCID
            Return .fnGetAllDataSourcesForItemGroupWiseSalesAnalysis()
        End With
    End Function

    ''' <summary>
    ''' Unlike the lookup call above, the report source also needs the date range and criteria, so
    ''' these must be set before calling.
    ''' </summary>
    Public Function fnGetReportSourceForItemGroupWiseSalesAnalysis() As DataSet
        clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer

        With clsDLPayment
            .DBName = strDBName
            .LoggedPeriodId = intPeriodID
            .LoggedCompanyId = intComID
            .Doc_ID = INTDOCID
            .StartDate = dtStartDate
            .EndDate = dtEndDate
            .Criteria = strCriteria
            Return .fnGetReportSourceForItemGroupWiseSalesAnalysis()
        End With
    End Function

    ''' <summary>
    ''' Adds FormType to the date range and criteria. Any failure while building or querying the
    ''' data layer yields Nothing instead of an exception, so callers must check for Nothing.
    ''' </summary>
    Public Function fnGetReportSrcForSalesPurchOverBelow() As DataSet
        Dim dt As New DataTable
        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .Doc_ID = INTDOCID
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCriteria
                .FormType = strFormType
                Return .fnGetReportSrcForSalesPurchOverBelow
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Takes the same inputs and handles errors the same way as
    ''' fnGetReportSrcForSalesPurchOverBelow; only the data-layer method it calls differs.
    ''' </summary>
    Public Function fnGetReportSrcForSalesPurchOverBelowGST() As DataSet
        Dim dt As New DataTable
        Try
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
            With clsDLPayment
                .DBName = strDBName
                .LoggedCompanyId = intComID
                .LoggedPeriodId = intPeriodID
                .Doc_ID = INTDOCID
                .StartDate = dtStartDate
                .EndDate = dtEndDate
                .Criteria = strCriteria
                .FormType = strFormType

                Return .fnGetReportSrcForSalesPurchOverBelowGST
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Only DBName and the company ID are set here. If an earlier fetch created the data-layer
    ''' object, it is reused, and this class does not clear the other values that fetch assigned.
    ''' There is no exception handling, so failures reach the caller.
    ''' </summary>
    Public Function fnGetTaxAc() As DataTable
        Dim dt As New DataTable
        If clsDLPayment Is Nothing Then
            clsDLPayment = New SolleTix.Galnelin.DataLayer.clsDataLayer
        End If
        With clsDLPayment
            .DBName = strDBName
            .LoggedCompanyId = intComID
            Return .fnGetTaxAc
        End With
    End Function
End Class
