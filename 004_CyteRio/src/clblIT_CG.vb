''' <summary>
''' Holds one capital-gains transaction for a company and assessment year: buy and sale legs with
''' their charges, plus a set of flag, exemption and broker fields. It forwards these values to a
''' data layer. Single-record insert works from CoID and AsstYear, while update and delete key on
''' CG_ID. Listing, summary, recalculation and delete-all act on a whole CoID and AsstYear pair
''' instead. Each method sets DBName on the shared data-layer object before calling it and rewraps
''' any failure as a plain Exception whose message names the operation.
''' </summary>
Public Class clblIT_CG
    ''' <summary>
    ''' One data-layer instance per object, reused by every method below.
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

    Private intCoID As Integer                                     '' Company Id
    Public Property CoID() As Integer
        Get
            Return (intCoID)
        End Get
        Set(ByVal Value As Integer)
            intCoID = Value
        End Set
    End Property

    Private strAsstYear As String                                    ' Assessment Year
    Public Property AsstYear() As String
        Get
            Return (strAsstYear)
        End Get
        Set(ByVal Value As String)
            strAsstYear = Value
        End Set
    End Property

    Private strUserId As String                                    ' User ID 
    ''' <summary>
    ''' Passed as the last argument of both insert and update and used nowhere else; with no default
    ''' it goes down as Nothing when unset.
    ''' </summary>
    Public Property UserId() As String
        Get
            Return (strUserId)
        End Get
        Set(ByVal Value As String)
            strUserId = Value
        End Set
    End Property

    Private intCG_ID As Integer
    Public Property CG_ID() As Integer
        Get
            Return (intCG_ID)
        End Get
        Set(ByVal Value As Integer)
            intCG_ID = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to EQUITY_LISTED, so a record whose asset type is never set is inserted and updated
    ''' with that value.
    ''' </summary>
    Private strAssetType As String = "EQUITY_LISTED"
    Public Property AssetType() As String
        Get
            Return (strAssetType)
        End Get
        Set(ByVal Value As String)
            strAssetType = Value
        End Set
    End Property

    Private strScripName As String
    Public Property ScripName() As String
        Get
            Return (strScripName)
        End Get
        Set(ByVal Value As String)
            strScripName = Value
        End Set
    End Property

    Private strISIN As String
    Public Property ISIN() As String
        Get
            Return (strISIN)
        End Get
        Set(ByVal Value As String)
            strISIN = Value
        End Set
    End Property

    Private strSymbol As String
    Public Property Symbol() As String
        Get
            Return (strSymbol)
        End Get
        Set(ByVal Value As String)
            strSymbol = Value
        End Set
    End Property

    Private strScripCode As String
    Public Property ScripCode() As String
        Get
            Return (strScripCode)
        End Get
        Set(ByVal Value As String)
            strScripCode = Value
        End Set
    End Property

    Private strScripType As String
    Public Property ScripType() As String
        Get
            Return (strScripType)
        End Get
        Set(ByVal Value As String)
            strScripType = Value
        End Set
    End Property

    ''' <summary>
    ''' Quantities, values and charges are stored as given and nothing here computes them. BuyValue
    ''' is not derived from Quantity times BuyRate by this class. For example, 100 units at a
    ''' BuyRate of 250 still send a BuyValue of 0 unless the caller sets 25000 explicitly.
    ''' </summary>
    Private decQuantity As Decimal = 0
    Public Property Quantity() As Decimal
        Get
            Return (decQuantity)
        End Get
        Set(ByVal Value As Decimal)
            decQuantity = Value
        End Set
    End Property

    ''' <summary>
    ''' Dates have no initializer and so hold Date.MinValue until set; unlike the other-sources
    ''' class, these go to the data layer unchanged, with no test for that value.
    ''' </summary>
    Private dtBuyDate As Date
    Public Property BuyDate() As Date
        Get
            Return (dtBuyDate)
        End Get
        Set(ByVal Value As Date)
            dtBuyDate = Value
        End Set
    End Property

    Private decBuyRate As Decimal
    ''' <summary>
    ''' No initializer, but a Decimal field still starts at 0, the same as the fields given an
    ''' explicit 0.
    ''' </summary>
    Public Property BuyRate() As Decimal
        Get
            Return (decBuyRate)
        End Get
        Set(ByVal Value As Decimal)
            decBuyRate = Value
        End Set
    End Property

    Private decBuyValue As Decimal = 0
    Public Property BuyValue() As Decimal
        Get
            Return (decBuyValue)
        End Get
        Set(ByVal Value As Decimal)
            decBuyValue = Value
        End Set
    End Property

    Private decBuyBrokerage As Decimal = 0
    Public Property BuyBrokerage() As Decimal
        Get
            Return (decBuyBrokerage)
        End Get
        Set(ByVal Value As Decimal)
            decBuyBrokerage = Value
        End Set
    End Property

    Private decBuySTT As Decimal = 0
    Public Property BuySTT() As Decimal
        Get
            Return (decBuySTT)
        End Get
        Set(ByVal Value As Decimal)
            decBuySTT = Value
        End Set
    End Property

    Private decBuyOtherCharges As Decimal = 0
    Public Property BuyOtherCharges() As Decimal
        Get
            Return (decBuyOtherCharges)
        End Get
        Set(ByVal Value As Decimal)
            decBuyOtherCharges = Value
        End Set
    End Property

    Private dtSaleDate As Date
    Public Property SaleDate() As Date
        Get
            Return (dtSaleDate)
        End Get
        Set(ByVal Value As Date)
            dtSaleDate = Value
        End Set
    End Property

    Private decSaleRate As Decimal
    Public Property SaleRate() As Decimal
        Get
            Return (decSaleRate)
        End Get
        Set(ByVal Value As Decimal)
            decSaleRate = Value
        End Set
    End Property

    Private decSaleValue As Decimal = 0
    Public Property SaleValue() As Decimal
        Get
            Return (decSaleValue)
        End Get
        Set(ByVal Value As Decimal)
            decSaleValue = Value
        End Set
    End Property

    Private decSaleBrokerage As Decimal = 0
    Public Property SaleBrokerage() As Decimal
        Get
            Return (decSaleBrokerage)
        End Get
        Set(ByVal Value As Decimal)
            decSaleBrokerage = Value
        End Set
    End Property

    Private decSaleSTT As Decimal = 0
    Public Property SaleSTT() As Decimal
        Get
            Return (decSaleSTT)
        End Get
        Set(ByVal Value As Decimal)
            decSaleSTT = Value
        End Set
    End Property

    Private decSaleOtherCharges As Decimal = 0
    Public Property SaleOtherCharges() As Decimal
        Get
            Return (decSaleOtherCharges)
        End Get
        Set(ByVal Value As Decimal)
            decSaleOtherCharges = Value
        End Set
    End Property

    Private decFMV31Jan2018 As Decimal = 0
    Public Property FMV31Jan2018() As Decimal
        Get
            Return (decFMV31Jan2018)
        End Get
        Set(ByVal Value As Decimal)
            decFMV31Jan2018 = Value
        End Set
    End Property

    Private strExemptionSection As String
    Public Property ExemptionSection() As String
        Get
            Return (strExemptionSection)
        End Get
        Set(ByVal Value As String)
            strExemptionSection = Value
        End Set
    End Property

    Private decExemptionAmount As Decimal = 0
    Public Property ExemptionAmount() As Decimal
        Get
            Return (decExemptionAmount)
        End Get
        Set(ByVal Value As Decimal)
            decExemptionAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' The share-origin flags all start False and are passed independently; this class does not
    ''' check combinations of them.
    ''' </summary>
    Private blnIsBonusShare As Boolean = False
    Public Property IsBonusShare() As Boolean
        Get
            Return (blnIsBonusShare)
        End Get
        Set(ByVal Value As Boolean)
            blnIsBonusShare = Value
        End Set
    End Property

    Private blnIsRightsShare As Boolean = False
    Public Property IsRightsShare() As Boolean
        Get
            Return (blnIsRightsShare)
        End Get
        Set(ByVal Value As Boolean)
            blnIsRightsShare = Value
        End Set
    End Property

    Private blnIsESOP As Boolean = False
    Public Property IsESOP() As Boolean
        Get
            Return (blnIsESOP)
        End Get
        Set(ByVal Value As Boolean)
            blnIsESOP = Value
        End Set
    End Property

    Private blnIsGiftInherited As Boolean = False
    Public Property IsGiftInherited() As Boolean
        Get
            Return (blnIsGiftInherited)
        End Get
        Set(ByVal Value As Boolean)
            blnIsGiftInherited = Value
        End Set
    End Property

    Private decPreviousOwnerCost As Decimal = 0
    ''' <summary>
    ''' Starts at 0 and is sent whether or not IsGiftInherited is True; this class does not tie the
    ''' two together.
    ''' </summary>
    Public Property PreviousOwnerCost() As Decimal
        Get
            Return (decPreviousOwnerCost)
        End Get
        Set(ByVal Value As Decimal)
            decPreviousOwnerCost = Value
        End Set
    End Property

    Private blnIsIntraDay As Boolean = False
    Public Property IsIntraDay() As Boolean
        Get
            Return (blnIsIntraDay)
        End Get
        Set(ByVal Value As Boolean)
            blnIsIntraDay = Value
        End Set
    End Property

    Private blnIsOffMarket As Boolean = False
    Public Property IsOffMarket() As Boolean
        Get
            Return (blnIsOffMarket)
        End Get
        Set(ByVal Value As Boolean)
            blnIsOffMarket = Value
        End Set
    End Property

    Private blnIsDTAAApplicable As Boolean = False
    ''' <summary>
    ''' IsDTAAApplicable, DTAACountry and DTAAAmount are sent as three separate values; DTAACountry
    ''' has no default and goes down as Nothing when unset, even when the flag is True.
    ''' </summary>
    Public Property IsDTAAApplicable() As Boolean
        Get
            Return (blnIsDTAAApplicable)
        End Get
        Set(ByVal Value As Boolean)
            blnIsDTAAApplicable = Value
        End Set
    End Property

    Private strDTAACountry As String
    Public Property DTAACountry() As String
        Get
            Return (strDTAACountry)
        End Get
        Set(ByVal Value As String)
            strDTAACountry = Value
        End Set
    End Property

    Private decDTAAAmount As Decimal = 0
    Public Property DTAAAmount() As Decimal
        Get
            Return (decDTAAAmount)
        End Get
        Set(ByVal Value As Decimal)
            decDTAAAmount = Value
        End Set
    End Property

    Private strBrokerName As String
    Public Property BrokerName() As String
        Get
            Return (strBrokerName)
        End Get
        Set(ByVal Value As String)
            strBrokerName = Value
        End Set
    End Property

    Private strDematAccount As String
    Public Property DematAccount() As String
        Get
            Return (strDematAccount)
        End Get
        Set(ByVal Value As String)
            strDematAccount = Value
        End Set
    End Property

    Private strContractNoteNo As String
    Public Property ContractNoteNo() As String
        Get
            Return (strContractNoteNo)
        End Get
        Set(ByVal Value As String)
            strContractNoteNo = Value
        End Set
    End Property

    Private strSourceType As String = "MANUAL"
    ''' <summary>
    ''' Defaults to MANUAL; it and ImportBatchID are sent on insert only, since the update call
    ''' passes neither.
    ''' </summary>
    Public Property SourceType() As String
        Get
            Return (strSourceType)
        End Get
        Set(ByVal Value As String)
            strSourceType = Value
        End Set
    End Property

    Private strImportBatchID As String
    Public Property ImportBatchID() As String
        Get
            Return (strImportBatchID)
        End Get
        Set(ByVal Value As String)
            strImportBatchID = Value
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

    Private strGainType As String
    ''' <summary>
    ''' Read only by the list method, where it is passed as a third filter beside CoID and AsstYear;
    ''' no other method uses it. It has no default, so an unset value is passed as Nothing.
    ''' </summary>
    Public Property GainType() As String
        Get
            Return (strGainType)
        End Get
        Set(ByVal Value As String)
            strGainType = Value
        End Set
    End Property

    '' FUNCTIONS   
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnInsertCapitalGains
    ''''' Paramerters    : Nil
    ''''' Returns        : 0/CG_ID
    ''''' Description    : This Function Is Used To Insert Capital Gains 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnInsertCapitalGains() As Integer
        ' Stays 0 unless the data layer returns a value; because the catch rethrows, a 0 result
        ' can come only from the data layer itself.
        Dim intReturn As Integer = 0
        Try
            With Dl
                .DBName = strDBName   '' Setting The Database Name
                ' Carries CoID, AsstYear and the record fields except CG_ID and GainType, in
                ' positional order that must match the data layer's parameter list; CG_ID is not
                ' set from the returned value, so a caller must assign it before update or delete.
                intReturn = .fnInsertCapitalGains(intCoID, strAsstYear, strAssetType, strScripName, strISIN, strSymbol, strScripCode, strScripType, decQuantity, dtBuyDate, decBuyRate, decBuyValue, decBuyBrokerage, decBuySTT, decBuyOtherCharges, dtSaleDate, decSaleRate, decSaleValue, decSaleBrokerage, decSaleSTT, decSaleOtherCharges, decFMV31Jan2018, strExemptionSection, decExemptionAmount, blnIsBonusShare, blnIsRightsShare, blnIsESOP, blnIsGiftInherited, decPreviousOwnerCost, blnIsIntraDay, blnIsOffMarket, blnIsDTAAApplicable, strDTAACountry, decDTAAAmount, strBrokerName, strDematAccount, strContractNoteNo, strSourceType, strImportBatchID, strRemarks, strUserId)
            End With
        Catch ex As Exception
            ' Only the message text is carried over; the caller receives a new plain Exception
            ' prefixed with the operation name.
            Throw New Exception("Error in BL Insert Capital Gains: " + ex.Message)
        End Try
        Return intReturn
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnUpdateCapitalGains
    ''''' Parameters     : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Update Capital Gains
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnUpdateCapitalGains() As Boolean
        Try
            With Dl
                .DBName = strDBName  '' Setting The Database Name
                ' Keys on CG_ID and resends the record fields without CoID, AsstYear, SourceType
                ' or ImportBatchID, so none of those four can be changed through this method.
                Return .fnUpdateCapitalGains(intCG_ID, strAssetType, strScripName, strISIN, strSymbol, strScripCode, strScripType, decQuantity, dtBuyDate, decBuyRate, decBuyValue, decBuyBrokerage, decBuySTT, decBuyOtherCharges, dtSaleDate, decSaleRate, decSaleValue, decSaleBrokerage, decSaleSTT, decSaleOtherCharges, decFMV31Jan2018, strExemptionSection, decExemptionAmount, blnIsBonusShare, blnIsRightsShare, blnIsESOP, blnIsGiftInherited, decPreviousOwnerCost, blnIsIntraDay, blnIsOffMarket, blnIsDTAAApplicable, strDTAACountry, decDTAAAmount, strBrokerName, strDematAccount, strContractNoteNo, strRemarks, strUserId)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Update Capital Gains: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnDeleteCapitalGains
    ''''' Parameters     : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Delete Capital Gains
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnDeleteCapitalGains() As Boolean
        Try
            With Dl
                .DBName = strDBName 'Setting The Database Name
                ' Only CG_ID is passed, so CoID and AsstYear need not be set for a single delete.
                Return .fnDeleteCapitalGains(intCG_ID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete Capital Gains: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnGetCapitalGainsByCoIDYear
    ''''' Parameters     : Nil
    ''''' Returns        : DataTable
    ''''' Description    : This Function Is Used To Get Capital Gains Records
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnGetCapitalGainsByCoIDYear() As DataTable
        Try
            With Dl
                .DBName = strDBName
                ' Filters by CoID, AsstYear and GainType; the DataTable is returned as the data
                ' layer builds it.
                Return .fnGetCapitalGainsByCoIDYear(intCoID, strAsstYear, strGainType)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Capital Gains: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnGetCapitalGainsSummary
    ''''' Parameters     : Nil
    ''''' Returns        : DataTable
    ''''' Description    : This Function Is Used To Get CG Summary
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnGetCapitalGainsSummary() As DataTable
        Try
            With Dl
                .DBName = strDBName
                ' Scoped by CoID and AsstYear only; GainType does not narrow the summary the way
                ' it narrows the list.
                Return .fnGetCapitalGainsSummary(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Summary: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnRecalculateAllCapitalGains
    ''''' Parameters     : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Recalculate All CG
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnRecalculateAllCapitalGains() As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' Works from the company and year alone and never from CG_ID or the record fields
                ' held in the properties; the Boolean comes straight from the data layer.
                Return .fnRecalculateAllCapitalGains(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Recalculate All: " + ex.Message)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''''' Name           : fnDeleteAllCapitalGains
    ''''' Parameters     : Nil
    ''''' Returns        : Boolean
    ''''' Description    : This Function Is Used To Delete All CG Records
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function fnDeleteAllCapitalGains() As Boolean
        Try
            With Dl
                .DBName = strDBName
                ' Removes by CoID and AsstYear with CG_ID ignored, so a caller meaning to remove
                ' one row must use fnDeleteCapitalGains instead.
                Return .fnDeleteAllCapitalGains(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete All: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The data-layer object already exists from its field initializer, so nothing is set here.
    ''' </summary>
    Sub New()
    End Sub

End Class
