''' <summary>
''' Holds one other-sources income record and forwards it to a data layer for insert, update,
''' delete, listing and duplicate checks. The record keeps bank-interest, dividend and
''' client-invoice fields side by side in one flat set. Callers set the properties first. CoID and
''' AsstYear scope insert, listing, the duplicate and AIS checks and the bulk deletes, while OS_ID
''' keys single-row update and delete. Insert, update and the duplicate check each pass Date
''' properties through a Date.MinValue test before sending them on. Every method sets DBName on the
''' shared data-layer object first and rethrows failures as a plain Exception with a fixed prefix.
''' </summary>
Public Class clblIT_OtherSources
    ''' <summary>
    ''' One data-layer instance per object, reused by every method below.
    ''' </summary>
    Private Dl As New SolleTix.Galnelin.DataLayer.clsDataLayer

    Private strDBName As String
    Public Property DBName() As String
        Get
            Return (strDBName)
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property

    Private intCoID As Integer
    Public Property CoID() As Integer
        Get
            Return (intCoID)
        End Get
        Set(ByVal Value As Integer)
            intCoID = Value
        End Set
    End Property

    Private strAsstYear As String
    Public Property AsstYear() As String
        Get
            Return (strAsstYear)
        End Get
        Set(ByVal Value As String)
            strAsstYear = Value
        End Set
    End Property

    Private intOS_ID As Integer
    Public Property OS_ID() As Integer
        Get
            Return (intOS_ID)
        End Get
        Set(ByVal Value As Integer)
            intOS_ID = Value
        End Set
    End Property

    Private strIncomeCategory As String
    ''' <summary>
    ''' Also used as the listing filter and as part of the duplicate check, so it must be set before
    ''' those calls as well as before insert.
    ''' </summary>
    Public Property IncomeCategory() As String
        Get
            Return (strIncomeCategory)
        End Get
        Set(ByVal Value As String)
            strIncomeCategory = Value
        End Set
    End Property

    Private strSubCategory As String
    Public Property SubCategory() As String
        Get
            Return (strSubCategory)
        End Get
        Set(ByVal Value As String)
            strSubCategory = Value
        End Set
    End Property

    Private strSourceName As String
    Public Property SourceName() As String
        Get
            Return (strSourceName)
        End Get
        Set(ByVal Value As String)
            strSourceName = Value
        End Set
    End Property

    Private strSourcePAN As String
    Public Property SourcePAN() As String
        Get
            Return (strSourcePAN)
        End Get
        Set(ByVal Value As String)
            strSourcePAN = Value
        End Set
    End Property

    Private strSourceTAN As String
    Public Property SourceTAN() As String
        Get
            Return (strSourceTAN)
        End Get
        Set(ByVal Value As String)
            strSourceTAN = Value
        End Set
    End Property

    '' Savings Interest Column
    Private strBankName As String
    Public Property BankName() As String
        Get
            Return (strBankName)
        End Get
        Set(ByVal Value As String)
            strBankName = Value
        End Set
    End Property

    Private intBankID As Integer = 0
    ''' <summary>
    ''' Defaults to 0 and is sent on both insert and update alongside BankName.
    ''' </summary>
    Public Property BankID() As Integer
        Get
            Return (intBankID)
        End Get
        Set(ByVal Value As Integer)
            intBankID = Value
        End Set
    End Property

    Private strAccountNumber As String
    Public Property AccountNumber() As String
        Get
            Return (strAccountNumber)
        End Get
        Set(ByVal Value As String)
            strAccountNumber = Value
        End Set
    End Property

    Private strAccountType As String
    Public Property AccountType() As String
        Get
            Return (strAccountType)
        End Get
        Set(ByVal Value As String)
            strAccountType = Value
        End Set
    End Property

    '' OtherSources_Dividend
    Private strCompanyName As String
    Public Property CompanyName() As String
        Get
            Return (strCompanyName)
        End Get
        Set(ByVal Value As String)
            strCompanyName = Value
        End Set
    End Property

    Private strCompanyPAN As String
    Public Property CompanyPAN() As String
        Get
            Return (strCompanyPAN)
        End Get
        Set(ByVal Value As String)
            strCompanyPAN = Value
        End Set
    End Property

    Private dtDividendDate As Date
    ''' <summary>
    ''' A Date with no initializer holds Date.MinValue until assigned, which is the value the
    ''' insert, update and duplicate-check methods test for.
    ''' </summary>
    Public Property DividendDate() As Date
        Get
            Return (dtDividendDate)
        End Get
        Set(ByVal Value As Date)
            dtDividendDate = Value
        End Set
    End Property

    Private strDividendType As String
    Public Property DividendType() As String
        Get
            Return (strDividendType)
        End Get
        Set(ByVal Value As String)
            strDividendType = Value
        End Set
    End Property

    '' OtherSources_Business
    Private strClientName As String
    Public Property ClientName() As String
        Get
            Return (strClientName)
        End Get
        Set(ByVal Value As String)
            strClientName = Value
        End Set
    End Property

    Private strClientPAN As String
    Public Property ClientPAN() As String
        Get
            Return (strClientPAN)
        End Get
        Set(ByVal Value As String)
            strClientPAN = Value
        End Set
    End Property

    Private strInvoiceNumber As String
    Public Property InvoiceNumber() As String
        Get
            Return (strInvoiceNumber)
        End Get
        Set(ByVal Value As String)
            strInvoiceNumber = Value
        End Set
    End Property

    Private dtInvoiceDate As Date
    Public Property InvoiceDate() As Date
        Get
            Return (dtInvoiceDate)
        End Get
        Set(ByVal Value As Date)
            dtInvoiceDate = Value
        End Set
    End Property

    Private decGrossAmount As Decimal = 0
    ''' <summary>
    ''' GrossAmount, Expenses, TDSDeducted and NetAmount are stored as given and NetAmount is not
    ''' computed from the others here. For example, with GrossAmount 1000 and Expenses 200,
    ''' NetAmount still goes out as 0 unless the caller assigns it.
    ''' </summary>
    Public Property GrossAmount() As Decimal
        Get
            Return (decGrossAmount)
        End Get
        Set(ByVal Value As Decimal)
            decGrossAmount = Value
        End Set
    End Property

    Private decExpenses As Decimal = 0
    Public Property Expenses() As Decimal
        Get
            Return (decExpenses)
        End Get
        Set(ByVal Value As Decimal)
            decExpenses = Value
        End Set
    End Property

    Private decTDSDeducted As Decimal = 0
    Public Property TDSDeducted() As Decimal
        Get
            Return (decTDSDeducted)
        End Get
        Set(ByVal Value As Decimal)
            decTDSDeducted = Value
        End Set
    End Property

    Private decNetAmount As Decimal = 0
    Public Property NetAmount() As Decimal
        Get
            Return (decNetAmount)
        End Get
        Set(ByVal Value As Decimal)
            decNetAmount = Value
        End Set
    End Property

    '' Family Pension
    Private decExemptionAmount As Decimal = 0
    Public Property ExemptionAmount() As Decimal
        Get
            Return (decExemptionAmount)
        End Get
        Set(ByVal Value As Decimal)
            decExemptionAmount = Value
        End Set
    End Property

    '' Family Pension
    Private strExemptionSection As String
    Public Property ExemptionSection() As String
        Get
            Return (strExemptionSection)
        End Get
        Set(ByVal Value As String)
            strExemptionSection = Value
        End Set
    End Property

    '' AIS Import Properties
    Private strSourceType As String = "MANUAL"
    Public Property SourceType() As String
        Get
            Return (strSourceType)
        End Get
        Set(ByVal Value As String)
            strSourceType = Value
        End Set
    End Property

    Private intAISDetailID As Integer = 0
    ''' <summary>
    ''' Defaults to 0; it and SourceType are passed on insert only, because update sends neither.
    ''' </summary>
    Public Property AISDetailID() As Integer
        Get
            Return (intAISDetailID)
        End Get
        Set(ByVal Value As Integer)
            intAISDetailID = Value
        End Set
    End Property

    '' Transaction Date - used for duplicate checking
    Private dtTransactionDate As Date
    ''' <summary>
    ''' Passed on insert and update as well as to the duplicate check, each time after the same
    ''' Date.MinValue test.
    ''' </summary>
    Public Property TransactionDate() As Date
        Get
            Return (dtTransactionDate)
        End Get
        Set(ByVal Value As Date)
            dtTransactionDate = Value
        End Set
    End Property

    '' Remarks field
    Private strRemarks As String
    Public Property Remarks() As String
        Get
            Return (strRemarks)
        End Get
        Set(ByVal Value As String)
            strRemarks = Value
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnInsertOtherSources
    ''''' Paramerters    : Nil
    ''''' Returns        : 0/OS_ID
    ''''' Description    : This Function Is Used To Insert Other Sources
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnInsertOtherSources() As Integer
        ' Stays 0 unless the data layer returns a value; because the catch rethrows, a 0 result
        ' can come only from the data layer itself.
        Dim intReturn As Integer = 0
        Try
            With Dl
                .DBName = strDBName   '' Setting The Database Name

                '' Handle null DateTime values
                Dim dtDividend As Date = If(dtDividendDate = Date.MinValue, Nothing, dtDividendDate)
                ' Date fields never assigned keep Date.MinValue, the value these conditionals
                ' test. The locals, not the fields, go to the data layer, so the properties
                ' themselves are left as they were.
                Dim dtInvoice As Date = If(dtInvoiceDate = Date.MinValue, Nothing, dtInvoiceDate)
                Dim dtTransaction As Date = If(dtTransactionDate = Date.MinValue, Nothing, dtTransactionDate)

                ' Argument order is positional and must match the data layer's parameter list; the
                ' returned id is not written back to OS_ID, so a caller must assign it before
                ' update or delete.
                intReturn = .fnInsertOtherSources(intCoID, strAsstYear, strIncomeCategory, strSubCategory, strSourceName, strSourcePAN, strSourceTAN, strBankName, intBankID, strAccountNumber, strAccountType, strCompanyName, strCompanyPAN, dtDividend, strDividendType, strClientName, strClientPAN, strInvoiceNumber, dtInvoice, decGrossAmount, decExpenses, decTDSDeducted, decNetAmount, decExemptionAmount, strExemptionSection, strSourceType, intAISDetailID, dtTransaction, strRemarks)
            End With
        Catch ex As Exception
            ' Only the message text is carried over; the caller receives a new plain Exception
            ' prefixed with the operation name.
            Throw New Exception("Error in BL Insert Other Sources: " + ex.Message)
        End Try
        Return intReturn
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnDeleteOtherSources
    ''''' Paramerters    : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Delete Other Sources
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnDeleteOtherSources() As Boolean
        Try
            With Dl
                .DBName = strDBName   '' Setting The Database Name
                ' Only OS_ID is passed, so CoID and AsstYear need not be set for a single delete.
                Return (.fnDeleteOtherSources(intOS_ID))
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete Other Sources: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnHasAISSourcedRecords
    ''''' Paramerters    : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Checks If AIS records exist
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnHasAISSourcedRecords() As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' Asks only about the CoID and AsstYear pair, with the record fields playing no
                ' part; the Boolean is returned as the data layer gives it.
                Return .fnHasAISSourcedRecords(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error checking AIS records: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnDeleteBySourceType
    ''''' Paramerters    : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Deletes records by SourceType
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnDeleteBySourceType(ParamArray sourceTypes() As String) As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' ParamArray lets a caller list types directly: fnDeleteBySourceType("MANUAL")
                ' arrives here as a one-element array. A call with no arguments passes an empty
                ' array, and the data layer decides what that means. The SourceType property is
                ' not used here.
                Return .fnDeleteOtherSourcesBySourceType(intCoID, strAsstYear, sourceTypes)
            End With
        Catch ex As Exception
            Throw New Exception("Error deleting by source type: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnDeleteAllOtherSourcesByCoIDYear
    ''''' Paramerters    : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Deletes ALL records (MANUAL and AIS)
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnDeleteAllOtherSourcesByCoIDYear() As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' Clears the company-year pair with no source-type filter, unlike
                ' fnDeleteBySourceType, which narrows by the types passed.
                Return .fnDeleteAllOtherSourcesByCoIDYear(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error deleting all records: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnGetOtherSourcesByCoIDYear
    ''''' Paramerters    : Nil
    ''''' Returns        : Table
    ''''' Description    : This Function Is Used To Get Other Sources
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnGetOtherSourcesByCoIDYear() As DataTable
        Try
            With Dl
                .DBName = strDBName   '' Setting The Database Name
                ' IncomeCategory is passed as a third filter; it has no default, so a list
                ' requested before setting it passes Nothing.
                Return (.fnGetOtherSourcesByCoIDYear(intCoID, strAsstYear, strIncomeCategory))
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Other Sources: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnUpdateOtherSources
    ''''' Paramerters    : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Update Other Sources
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnUpdateOtherSources() As Boolean
        Try
            With Dl
                .DBName = strDBName   '' Setting The Database Name

                '' Handle null DateTime values
                Dim dtDividend As Date = If(dtDividendDate = Date.MinValue, Nothing, dtDividendDate)
                ' Same Date.MinValue test as in insert, applied to fresh locals so the fields stay
                ' unchanged.
                Dim dtInvoice As Date = If(dtInvoiceDate = Date.MinValue, Nothing, dtInvoiceDate)
                Dim dtTransaction As Date = If(dtTransactionDate = Date.MinValue, Nothing, dtTransactionDate)

                ' Keys on OS_ID and omits CoID, AsstYear, SourceType and AISDetailID, so none of
                ' those can be changed through an update.
                Return (.fnUpdateOtherSources(intOS_ID, strIncomeCategory, strSubCategory, strSourceName, strSourcePAN, strSourceTAN, strBankName, intBankID, strAccountNumber, strAccountType, strCompanyName, strCompanyPAN, dtDividend, strDividendType, strClientName, strClientPAN, strInvoiceNumber, dtInvoice, decGrossAmount, decExpenses, decTDSDeducted, decNetAmount, decExemptionAmount, strExemptionSection, dtTransaction, strRemarks))
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Update Other Sources: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnCheckDuplicateOS
    ''''' Paramerters    : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Checks for duplicate entries
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnCheckDuplicateOS() As Boolean
        Try
            With Dl
                .DBName = strDBName

                '' Handle null DateTime values
                Dim dtTransaction As Date = If(dtTransactionDate = Date.MinValue, Nothing, dtTransactionDate)

                ' Matches on company, year, IncomeCategory, SourceName, transaction date and
                ' GrossAmount. Calling this before fnInsertOtherSources with the same property
                ' values checks the exact row about to be inserted; the Boolean comes from the
                ' data layer.
                Return .fnCheckDuplicateOtherSources(intCoID, strAsstYear, strIncomeCategory, strSourceName, dtTransaction, decGrossAmount)
            End With
        Catch ex As Exception
            Throw New Exception("Error checking duplicate: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The data-layer object already exists from its field initializer, so nothing is set here.
    ''' </summary>
    Sub New()
    End Sub
End Class
