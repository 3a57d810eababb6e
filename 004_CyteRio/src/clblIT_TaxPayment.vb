''' <summary>
''' Holds one tax payment (type, date, challan and bank codes, amount, bank name and verification
''' flag) for a company and assessment year. It passes that payment to clsDataLayer methods of
''' matching name. Every operation copies DBName onto the data-layer object before calling, so
''' DBName must be set first. Insert and the two fetches are scoped by CoID and AsstYear, and update
''' and delete are keyed by Payment_ID. Import batch and source details travel only with insert.
''' </summary>
Public Class clblIT_TaxPayment

    ''' <summary>
    ''' One data-layer object serves every method of this instance, and its DBName is reassigned
    ''' before each call.
    ''' </summary>
    Private Dl As New SolleTix.Galnelin.DataLayer.clsDataLayer
    Private strDBName As String
    Private intCoID As Integer
    Private strAsstYear As String

    ''' <summary>
    ''' fnUpdateTaxPayment and fnDeleteTaxPayment depend on this value. fnInsertTaxPayment never
    ''' reads it.
    ''' </summary>
    Private intPayment_ID As Integer
    ''' <summary>
    ''' Defaults to "ADVANCE_TAX", so an insert made without setting PaymentType sends that value.
    ''' </summary>
    Private strPaymentType As String = "ADVANCE_TAX"
    Private dtPaymentDate As Date
    Private strChallanNumber As String
    Private strBSRCode As String
    ''' <summary>
    ''' Amount starts at 0 and IsVerified at False. Both are passed on insert and on update.
    ''' </summary>
    Private decAmount As Decimal = 0
    Private strBankName As String
    Private blnIsVerified As Boolean = False
    Private strRemarks As String
    ''' <summary>
    ''' Unlike the Integer AISDetailID in the salary and TDS classes, this is a String. It is passed
    ''' on both insert and update.
    ''' </summary>
    Private strAIS_ID As String

    ''' <summary>
    ''' These two fields have no initializer, so they stay Nothing unless set. Only
    ''' fnInsertTaxPayment sends them.
    ''' </summary>
    Private strImportBatchID As String
    Private strImportSource As String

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

    Public Property Payment_ID As Integer
        Get
            Return intPayment_ID
        End Get
        Set(ByVal value As Integer)
            intPayment_ID = value
        End Set
    End Property
    Public Property PaymentType As String
        Get
            Return strPaymentType
        End Get
        Set(ByVal value As String)
            strPaymentType = value
        End Set
    End Property
    Public Property PaymentDate As Date
        Get
            Return dtPaymentDate
        End Get
        Set(ByVal value As Date)
            dtPaymentDate = value
        End Set
    End Property
    Public Property ChallanNumber As String
        Get
            Return strChallanNumber
        End Get
        Set(ByVal value As String)
            strChallanNumber = value
        End Set
    End Property
    Public Property BSRCode As String
        Get
            Return strBSRCode
        End Get
        Set(ByVal value As String)
            strBSRCode = value
        End Set
    End Property
    Public Property Amount As Decimal
        Get
            Return decAmount
        End Get
        Set(ByVal value As Decimal)
            decAmount = value
        End Set
    End Property
    Public Property BankName As String
        Get
            Return strBankName
        End Get
        Set(ByVal value As String)
            strBankName = value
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
    Public Property Remarks As String
        Get
            Return strRemarks
        End Get
        Set(ByVal value As String)
            strRemarks = value
        End Set
    End Property
    Public Property AIS_ID As String
        Get
            Return strAIS_ID
        End Get
        Set(ByVal value As String)
            strAIS_ID = value
        End Set
    End Property

    Public Property ImportBatchID As String
        Get
            Return strImportBatchID
        End Get
        Set(ByVal value As String)
            strImportBatchID = value
        End Set
    End Property
    Public Property ImportSource As String
        Get
            Return strImportSource
        End Get
        Set(ByVal value As String)
            strImportSource = value
        End Set
    End Property

    ''' <summary>
    ''' Arguments are positional, in the order the data-layer signature expects. The integer
    ''' returned is the data layer's result.
    ''' </summary>
    Public Function fnInsertTaxPayment() As Integer
        fnInsertTaxPayment = 0
        Try
            With Dl
                .DBName = strDBName
                fnInsertTaxPayment = .fnInsertTaxPayment(intCoID, strAsstYear,
                    strPaymentType, dtPaymentDate, strChallanNumber, strBSRCode,
                    decAmount, strBankName, blnIsVerified, strRemarks, strAIS_ID,
                    strImportBatchID, strImportSource)
            End With
        Catch ex As Exception
            ' Only the message text is carried forward, behind this prefix. The original exception
            ' is not attached as InnerException.
            Throw New Exception("Error in BL Insert Tax Payment: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Omits CoID, AsstYear, ImportBatchID and ImportSource. Changes to those properties are not
    ''' sent by an update.
    ''' </summary>
    Public Function fnUpdateTaxPayment() As Boolean
        Try
            With Dl
                .DBName = strDBName
                fnUpdateTaxPayment = .fnUpdateTaxPayment(intPayment_ID,
                    strPaymentType, dtPaymentDate, strChallanNumber, strBSRCode,
                    decAmount, strBankName, blnIsVerified, strRemarks, strAIS_ID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Update Tax Payment: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Uses only Payment_ID. Left at its default, the data layer receives 0.
    ''' </summary>
    Public Function fnDeleteTaxPayment() As Boolean
        Try
            With Dl
                .DBName = strDBName
                fnDeleteTaxPayment = .fnDeleteTaxPayment(intPayment_ID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete Tax Payment: " & ex.Message)
        End Try
    End Function

    Public Function fnGetTaxPaymentsByCoIDYear() As DataTable
        Try
            With Dl
                .DBName = strDBName
                fnGetTaxPaymentsByCoIDYear = .fnGetTaxPaymentsByCoIDYear(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Tax Payments: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Scoped by the same CoID and AsstYear pair as fnGetTaxPaymentsByCoIDYear. The shape of the
    ''' returned DataTable comes from the data layer.
    ''' </summary>
    Public Function fnGetTaxPaymentsSummary() As DataTable
        Try
            With Dl
                .DBName = strDBName
                fnGetTaxPaymentsSummary = .fnGetTaxPaymentsSummary(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Tax Payments Summary: " & ex.Message)
        End Try
    End Function

End Class
