''' <summary>
''' Holds one tax-deducted entry (deductor, section, income and amount deducted, quarter and dates)
''' for a company and assessment year, and passes it to clsDataLayer methods of matching name. A
''' caller sets DBName and the fields, then calls insert, update, delete, list or summary. Each of
''' those calls copies DBName onto the data-layer object first. Insert and the two fetches are
''' scoped by CoID and AsstYear, while update and delete are keyed by TDS_ID.
''' </summary>
Public Class clblIT_TDS

    ''' <summary>
    ''' One data-layer object serves every method of this instance. Its DBName is reassigned from
    ''' strDBName before each call, so DBName must be set first.
    ''' </summary>
    Private Dl As New SolleTix.Galnelin.DataLayer.clsDataLayer
    Private strDBName As String
    Private intCoID As Integer
    Private strAsstYear As String

    ''' <summary>
    ''' fnUpdateTDS and fnDeleteTDS depend on this value, so it must be set before calling them.
    ''' fnInsertTDS never reads it.
    ''' </summary>
    Private intTDS_ID As Integer
    Private strDeductorName As String
    Private strDeductorTAN As String
    Private strIncomeType As String
    Private strSectionCode As String
    ''' <summary>
    ''' Both amounts start at zero, so an insert made without setting them sends 0 for income and 0
    ''' for tax deducted.
    ''' </summary>
    Private decIncomeAmount As Decimal = 0
    Private decTDSDeducted As Decimal = 0
    Private strQuarter As String
    Private dtDateOfDeduction As Date
    Private dtDateOfDeposit As Date

    ''' <summary>
    ''' SourceType defaults to "MANUAL" and AISDetailID to 0. Both are passed only by fnInsertTDS;
    ''' fnUpdateTDS does not send them.
    ''' </summary>
    Private strSourceType As String = "MANUAL"
    Private intAISDetailID As Integer = 0
    ''' <summary>
    ''' A new entry is unverified but claimed by default. Both flags are passed on insert and on
    ''' update.
    ''' </summary>
    Private blnIsVerified As Boolean = False
    Private blnIsClaimed As Boolean = True
    Private strRemarks As String

    Public Property DBName As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    Public Property CoID As Integer
        Get
            Return intCoID
        End Get
        Set(ByVal value As Integer)
            intCoID = value
        End Set
    End Property
    Public Property AsstYear As String
        Get
            Return strAsstYear
        End Get
        Set(ByVal value As String)
            strAsstYear = value
        End Set
    End Property

    Public Property TDS_ID As Integer
        Get
            Return intTDS_ID
        End Get
        Set(ByVal value As Integer)
            intTDS_ID = value
        End Set
    End Property
    Public Property DeductorName As String
        Get
            Return strDeductorName
        End Get
        Set(ByVal value As String)
            strDeductorName = value
        End Set
    End Property
    Public Property DeductorTAN As String
        Get
            Return strDeductorTAN
        End Get
        Set(ByVal value As String)
            strDeductorTAN = value
        End Set
    End Property
    Public Property IncomeType As String
        Get
            Return strIncomeType
        End Get
        Set(ByVal value As String)
            strIncomeType = value
        End Set
    End Property
    Public Property SectionCode As String
        Get
            Return strSectionCode
        End Get
        Set(ByVal value As String)
            strSectionCode = value
        End Set
    End Property
    Public Property IncomeAmount As Decimal
        Get
            Return decIncomeAmount
        End Get
        Set(ByVal value As Decimal)
            decIncomeAmount = value
        End Set
    End Property
    Public Property TDSDeducted As Decimal
        Get
            Return decTDSDeducted
        End Get
        Set(ByVal value As Decimal)
            decTDSDeducted = value
        End Set
    End Property
    Public Property Quarter As String
        Get
            Return strQuarter
        End Get
        Set(ByVal value As String)
            strQuarter = value
        End Set
    End Property
    Public Property DateOfDeduction As Date
        Get
            Return dtDateOfDeduction
        End Get
        Set(ByVal value As Date)
            dtDateOfDeduction = value
        End Set
    End Property
    Public Property DateOfDeposit As Date
        Get
            Return dtDateOfDeposit
        End Get
        Set(ByVal value As Date)
            dtDateOfDeposit = value
        End Set
    End Property
    Public Property SourceType As String
        Get
            Return strSourceType
        End Get
        Set(ByVal value As String)
            strSourceType = value
        End Set
    End Property

    Public Property AISDetailID As Integer
        Get
            Return intAISDetailID
        End Get
        Set(ByVal value As Integer)
            intAISDetailID = value
        End Set
    End Property
    Public Property IsVerified As Boolean
        Get
            Return blnIsVerified
        End Get
        Set(ByVal value As Boolean)
            blnIsVerified = value
        End Set
    End Property
    Public Property IsClaimed As Boolean
        Get
            Return blnIsClaimed
        End Get
        Set(ByVal value As Boolean)
            blnIsClaimed = value
        End Set
    End Property
    Public Property Remarks As String
        Get
            Return strRemarks
        End Get
        Set(ByVal value As String)
            strRemarks = value
        End Set
    End Property

    ''' <summary>
    ''' Arguments are positional and must stay in the same order as the data-layer signature. The
    ''' integer returned is whatever the data layer returns.
    ''' </summary>
    Public Function fnInsertTDS() As Integer
        fnInsertTDS = 0
        Try
            With Dl
                .DBName = strDBName
                fnInsertTDS = .fnInsertTDS(intCoID, strAsstYear,
                    strDeductorName, strDeductorTAN, strIncomeType, strSectionCode,
                    decIncomeAmount, decTDSDeducted, strQuarter,
                    dtDateOfDeduction, dtDateOfDeposit,
                    strSourceType, intAISDetailID, blnIsVerified, blnIsClaimed, strRemarks)
            End With
        Catch ex As Exception
            ' Only the message text is carried forward, behind this prefix. The original exception
            ' is not attached as InnerException.
            Throw New Exception("Error in BL Insert TDS: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Omits CoID, AsstYear, SourceType and AISDetailID. Those properties have no effect on an
    ''' update made through this class.
    ''' </summary>
    Public Function fnUpdateTDS() As Boolean
        Try
            With Dl
                .DBName = strDBName
                fnUpdateTDS = .fnUpdateTDS(intTDS_ID,
                    strDeductorName, strDeductorTAN, strIncomeType, strSectionCode,
                    decIncomeAmount, decTDSDeducted, strQuarter,
                    dtDateOfDeduction, dtDateOfDeposit,
                    blnIsVerified, blnIsClaimed, strRemarks)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Update TDS: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses only TDS_ID. Left at its default, the data layer receives 0.
    ''' </summary>
    Public Function fnDeleteTDS() As Boolean
        Try
            With Dl
                .DBName = strDBName
                fnDeleteTDS = .fnDeleteTDS(intTDS_ID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete TDS: " & ex.Message)
        End Try
    End Function

    Public Function fnGetTDSByCoIDYear() As DataTable
        Try
            With Dl
                .DBName = strDBName
                fnGetTDSByCoIDYear = .fnGetTDSByCoIDYear(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get TDS: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Scoped by the same CoID and AsstYear pair as fnGetTDSByCoIDYear. The columns and grouping of
    ''' the returned DataTable come from the data layer.
    ''' </summary>
    Public Function fnGetTDSSummary() As DataTable
        Try
            With Dl
                .DBName = strDBName
                fnGetTDSSummary = .fnGetTDSSummary(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get TDS Summary: " & ex.Message)
        End Try
    End Function

End Class
