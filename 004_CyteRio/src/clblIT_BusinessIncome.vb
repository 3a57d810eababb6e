''' <summary>
''' Holds one business-income record for a company and assessment year in properties, and passes
''' those values to a data-layer object to insert, update, delete or list records. A caller fills
''' the properties first and then calls a method. Insert and list read CoID and AsstYear, while
''' update and delete key on Business_ID. Each method copies DBName into the data layer just before
''' its call, so a DBName change takes effect on the next call. Any exception from the data layer is
''' rethrown as a plain Exception whose message names the operation.
''' </summary>
Public Class clblIT_BusinessIncome
    ''' <summary>
    ''' Created with the object and kept for its lifetime, so every call made through this instance
    ''' goes through the same data-layer object.
    ''' </summary>
    Private Dl As New SolleTix.Galnelin.DataLayer.clsDataLayer

    Private strDBName As String                                     '' It's For Database Name

    '' Properties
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

    Private intBusiness_ID As Integer
    Public Property Business_ID() As Integer
        Get
            Return (intBusiness_ID)
        End Get
        Set(ByVal Value As Integer)
            intBusiness_ID = Value
        End Set
    End Property

    Private strBusinessNature As String
    Public Property BusinessNature() As String
        Get
            Return (strBusinessNature)
        End Get
        Set(ByVal Value As String)
            strBusinessNature = Value
        End Set
    End Property

    Private strBusinessCode As String
    Public Property BusinessCode() As String
        Get
            Return (strBusinessCode)
        End Get
        Set(ByVal Value As String)
            strBusinessCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to NORMAL, so a record inserted without setting IncomeType is sent with that value;
    ''' update sends whatever the property holds at the time of the call.
    ''' </summary>
    Private strIncomeType As String = "NORMAL"
    Public Property IncomeType() As String
        Get
            Return (strIncomeType)
        End Get
        Set(ByVal Value As String)
            strIncomeType = Value
        End Set
    End Property

    Private decGrossReceipts As Decimal = 0
    Public Property GrossReceipts() As Decimal
        Get
            Return (decGrossReceipts)
        End Get
        Set(ByVal Value As Decimal)
            decGrossReceipts = Value
        End Set
    End Property

    Private decPresumptiveRate As Decimal = 0
    Public Property PresumptiveRate() As Decimal
        Get
            Return (decPresumptiveRate)
        End Get
        Set(ByVal Value As Decimal)
            decPresumptiveRate = Value
        End Set
    End Property

    Private decGrossProfit As Decimal = 0
    Public Property GrossProfit() As Decimal
        Get
            Return (decGrossProfit)
        End Get
        Set(ByVal Value As Decimal)
            decGrossProfit = Value
        End Set
    End Property

    Private decNetProfit As Decimal = 0
    Public Property NetProfit() As Decimal
        Get
            Return (decNetProfit)
        End Get
        Set(ByVal Value As Decimal)
            decNetProfit = Value
        End Set
    End Property

    Private decIncomeFromBusiness As Decimal = 0
    ''' <summary>
    ''' Sent on insert but not on update, unlike GrossProfit and NetProfit, which both calls pass.
    ''' </summary>
    Public Property IncomeFromBusiness() As Decimal
        Get
            Return (decIncomeFromBusiness)
        End Get
        Set(ByVal Value As Decimal)
            decIncomeFromBusiness = Value
        End Set
    End Property

    Private strRemarks As String
    Public Property Remarks() As String
        Get
            Return (strRemarks)
        End Get
        Set(ByVal Value As String)
            strRemarks = Value
        End Set
    End Property

    '' AIS Import Properties
    Private strSourceType As String = "MANUAL"
    ''' <summary>
    ''' Defaults to MANUAL and, together with AISDetailID, is sent only by the insert; the update
    ''' call passes neither, so neither can be changed through this class after insert.
    ''' </summary>
    Public Property SourceType() As String
        Get
            Return (strSourceType)
        End Get
        Set(ByVal Value As String)
            strSourceType = Value
        End Set
    End Property

    Private intAISDetailID As Integer = 0
    Public Property AISDetailID() As Integer
        Get
            Return (intAISDetailID)
        End Get
        Set(ByVal Value As Integer)
            intAISDetailID = Value
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnInsertBusinessIncome
    ''''' Paramerters    : Nil
    ''''' Returns        : 0/Business_ID
    ''''' Description    : This Function Is Used To Insert Business Income
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnInsertBusinessIncome() As Integer
        ' Starts at 0, and because the catch rethrows rather than returning, a 0 result can come
        ' only from the data layer's own return value.
        Dim intReturn As Integer = 0
        Try
            With Dl
                ' Set before each call so the data layer targets the database named by this
                ' object's DBName as it stands at that moment.
                .DBName = strDBName
                ' Arguments are positional, so their order must match the data-layer signature;
                ' Business_ID is not filled from the result, so a caller that wants to update or
                ' delete the new row must set it from the return value.
                intReturn = .fnInsertBusinessIncome(intCoID, strAsstYear, strBusinessNature, strBusinessCode, strIncomeType, decGrossReceipts, decPresumptiveRate, decGrossProfit, decNetProfit, decIncomeFromBusiness, strSourceType, intAISDetailID, strRemarks)
            End With
        Catch ex As Exception
            ' Only the message text is carried over into a new plain Exception; for a data-layer
            ' message X the caller sees the text "Error in BL Insert Business Income: X".
            Throw New Exception("Error in BL Insert Business Income: " + ex.Message)
        End Try
        Return intReturn
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnDeleteBusinessIncome
    ''''' Parameters     : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Delete Business Income
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnDeleteBusinessIncome() As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' Keys solely on Business_ID; CoID and AsstYear are not passed, so they need not
                ' be set for a delete.
                Return .fnDeleteBusinessIncome(intBusiness_ID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete Business Income: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnGetBusinessIncomeByCoIDYear
    ''''' Parameters     : Nil
    ''''' Returns        : DataTable
    ''''' Description    : This Function Is Used To Get Business Income
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnGetBusinessIncomeByCoIDYear() As DataTable
        Try
            With Dl
                .DBName = strDBName
                ' Lists by CoID and AsstYear alone; Business_ID plays no part, and the DataTable
                ' is handed back exactly as the data layer returns it.
                Return .fnGetBusinessIncomeByCoIDYear(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Business Income: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnUpdateBusinessIncome
    ''''' Parameters     : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Update Business Income
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnUpdateBusinessIncome() As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' Keys on Business_ID and omits CoID, AsstYear, IncomeFromBusiness, SourceType and
                ' AISDetailID, so none of those can be changed through this method.
                Return .fnUpdateBusinessIncome(intBusiness_ID, strBusinessNature, strBusinessCode, strIncomeType, decGrossReceipts, decPresumptiveRate, decGrossProfit, decNetProfit, strRemarks)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Update Business Income: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The data-layer object already exists from its field initializer, so the constructor has
    ''' nothing to set and each property starts at its declared default.
    ''' </summary>
    Sub New()
    End Sub
End Class
