' Holds account master fields and student detail fields as plain properties, and hands them field
' by field to a clsDataLayer instance whose methods of matching names do the reading, saving,
' deleting and validating. Every function copies the strdbname field onto the data layer as
' DBName, adds whatever other fields that operation needs, and returns the data layer's DataTable,
' DataSet or Boolean; only the two criteria-builder lookups reduce the result, to its first table.
' The clsDataLayer field is the one piece of shared state: the account lookups and the account
' save replace it with a fresh instance, while the account delete, the party-head lookup, the
' student methods and the state check reuse whichever instance it holds. Callers therefore assign
' DBName and the properties an operation reads before calling it.
Imports System.Data.OleDb
Imports System.Data.DataTable
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports System.Data.SqlClient
''' <summary>
''' Both constructors build the shared data-layer instance at once, so the methods that reuse it can
''' be called straight after construction without first calling a method that creates one.
''' </summary>
Public Class clsBLAccountDetails

    ''' <summary>
    ''' Shared by every method. The account lookup and save functions overwrite it with a new
    ''' instance, while the delete, party-head, student and validation functions act on the current
    ''' one, so values an earlier call assigned to it are not cleared before the next call.
    ''' </summary>
    Dim clsDataLayer As SolleTix.Galnelin.DataLayer.clsDataLayer

    Dim intAccountId As Integer

    ''' <summary>
    ''' fnSaveAccountDetails sends each of these address, contact and tax fields under a shorter
    ''' data-layer name, for example strAC_TelNos as Telephone, strAC_TanNo as Tan and
    ''' strAC_ContactPerson as ContPerson1.
    ''' </summary>
    Dim strAC_Address1 As String
    Dim strAC_Address2 As String
    Dim strAC_City As String
    Dim strAC_PinCode As String
    Dim strAC_ContactPerson As String
    Dim strAC_TelNos As String
    Dim strAC_Fax As String
    Dim strAC_Email As String
    Dim strAC_TanNo As String
    Dim strAC_PanNo As String
    ''' <summary>
    ''' Filled through LoggedInCompanyId. It is the company value sent by the account list,
    ''' tax-account, fill-controls, save, party-head and most student functions, under the
    ''' data-layer names CompanyId, LoggedInCompanyId or LoggedCompanyId depending on the function.
    ''' </summary>
    Dim intCompanyId As Integer
    ''' <summary>
    ''' Filled through LoggedInGrpId and read only by fnSaveAccountDetails, which sends it as GrpId.
    ''' </summary>
    Dim intGrpId As Integer
    Dim strPaymentTerms As String
    Dim strbillprefix As String
    Dim strwebsite As String
    Dim blnPrintLUTdtls As Boolean
    Public Property PrintLUTdtls() As Boolean
        Get
            Return blnPrintLUTdtls
        End Get
        Set(ByVal Value As Boolean)
            blnPrintLUTdtls = Value
        End Set
    End Property
    ''' <summary>
    ''' This field and the DocThro, DocAddress and PartyHead fields below are written only by their
    ''' properties and read only by fnSaveAccountDetails, which sends them under the same names.
    ''' </summary>
    Dim strPartyEccNo As String
    Public Property PartyEccNo() As String
        Get
            Return strPartyEccNo
        End Get
        Set(ByVal Value As String)
            strPartyEccNo = Value
        End Set
    End Property
    Dim strDocThro As String
    Public Property DocThro() As String
        Get
            Return strDocThro
        End Get
        Set(ByVal Value As String)
            strDocThro = Value
        End Set
    End Property

    Dim strDocAddress As String
    Public Property DocAddress() As String
        Get
            Return strDocAddress
        End Get
        Set(ByVal Value As String)
            strDocAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' Backed by strPartHead, which the save sends as PartyHead. fnGetPartyHeadForaccount_Dtl does
    ''' not read this value; it sends only DBName and the company.
    ''' </summary>
    Dim strPartHead As String
    Public Property PartyHead() As String
        Get
            Return strPartHead
        End Get
        Set(ByVal Value As String)
            strPartHead = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the prefix fnSaveAccountDetails sends as BillPrefix. Bill_Prefix, further down, is
    ''' backed by a separate field, str_Bill_Prefix.
    ''' </summary>
    Public Property BillPrefix() As String
        Get
            Return strbillprefix
        End Get
        Set(ByVal Value As String)
            strbillprefix = Value
        End Set
    End Property
    ''' <summary>
    ''' Must be assigned through DBName before any function is called, because each function copies
    ''' this field onto the data layer's DBName. A String field that is never assigned holds
    ''' Nothing, and that is the value sent.
    ''' </summary>
    Dim strdbname As String
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property
    Public Property AC_Address1() As String
        Get
            Return Me.strAC_Address1
        End Get
        Set(ByVal Value As String)
            Me.strAC_Address1 = Value
        End Set
    End Property
    Public Property AC_Address2() As String
        Get
            Return Me.strAC_Address2
        End Get
        Set(ByVal Value As String)
            Me.strAC_Address2 = Value
        End Set
    End Property
    Public Property AC_City() As String
        Get
            Return Me.strAC_City
        End Get
        Set(ByVal Value As String)
            Me.strAC_City = Value
        End Set
    End Property
    Public Property AC_PinCode() As String
        Get
            Return Me.strAC_PinCode
        End Get
        Set(ByVal Value As String)
            Me.strAC_PinCode = Value
        End Set
    End Property

    Public Property AC_ContactPerson() As String
        Get
            Return Me.strAC_ContactPerson
        End Get
        Set(ByVal Value As String)
            Me.strAC_ContactPerson = Value
        End Set
    End Property
    Public Property AC_TelNos() As String
        Get
            Return Me.strAC_TelNos
        End Get
        Set(ByVal Value As String)
            Me.strAC_TelNos = Value
        End Set
    End Property
    Public Property AC_Fax() As String
        Get
            Return Me.strAC_Fax
        End Get
        Set(ByVal Value As String)
            Me.strAC_Fax = Value
        End Set
    End Property
    Public Property AC_Email() As String
        Get
            Return Me.strAC_Email
        End Get
        Set(ByVal Value As String)
            Me.strAC_Email = Value
        End Set
    End Property
    Public Property AC_TanNo() As String
        Get
            Return Me.strAC_TanNo
        End Get
        Set(ByVal Value As String)
            Me.strAC_TanNo = Value
        End Set
    End Property
    ''' <summary>
    ''' strState and strStateCode are sent by fnSaveAccountDetails as State and StateCode, and by
    ''' fnValidateStateAndStateCode as ConsigneeState and ConsigneeStateCode. The udyam, GSTIN and
    ''' TaxAc2 fields go only to the save.
    ''' </summary>
    Dim strState As String
    Dim strStateCode As String
    Dim strudyam As String
    Dim strAC_GSTINNo As String
    Dim strTaxAc2 As String

    Public Property State() As String
        Get
            Return Me.strState
        End Get
        Set(ByVal Value As String)
            Me.strState = Value
        End Set
    End Property
    Public Property StateCode() As String
        Get
            Return Me.strStateCode
        End Get
        Set(ByVal Value As String)
            Me.strStateCode = Value
        End Set
    End Property
    Public Property udyamNo() As String
        Get
            Return Me.strudyam
        End Get
        Set(ByVal Value As String)
            Me.strudyam = Value
        End Set
    End Property
    Public Property AC_GSTINNo() As String
        Get
            Return Me.strAC_GSTINNo
        End Get
        Set(ByVal Value As String)
            Me.strAC_GSTINNo = Value
        End Set
    End Property
    Public Property TaxAc2() As String
        Get
            Return Me.strTaxAc2
        End Get
        Set(ByVal Value As String)
            Me.strTaxAc2 = Value
        End Set
    End Property
    ''' <summary>
    ''' Writes intCompanyId rather than intLoggedInCompanyId, so this is the company value the
    ''' functions forward.
    ''' </summary>
    Public Property LoggedInCompanyId() As Integer
        Get
            Return Me.intCompanyId
        End Get
        Set(ByVal Value As Integer)
            Me.intCompanyId = Value
        End Set
    End Property
    Public Property LoggedInGrpId() As Integer
        Get
            Return Me.intGrpId
        End Get
        Set(ByVal Value As Integer)
            Me.intGrpId = Value
        End Set
    End Property
    ''' <summary>
    ''' Sent as Name by the account fill-controls, save and delete functions, and as Ac_Name by the
    ''' student save, read, delete, edit-read and report-card functions.
    ''' </summary>
    Dim strACName As String
    Dim strContPerson As String
    Dim strSName As String
    Dim strGstcountry As String
    Dim strGstcurr As String
    Dim strbillingPlan As String
    ''' <summary>
    ''' Copied to the data layer's MRate on save with no rounding or range check here, so a value
    ''' such as 82.456 arrives unchanged.
    ''' </summary>
    Dim dblMRate As Double
    Dim strTypeOfSupp As String
    Dim StrServTaxRegNo As String
    Dim StrServProvided As String
    ''' <summary>
    ''' Set this before fnFillControlsForAccountDtl, fnDeleteAccountDetails or any per-student
    ''' function, since each of them passes it to the data layer to pick out the record.
    ''' </summary>
    Public Property Ac_Name() As String
        Get
            Return Me.strACName
        End Get
        Set(ByVal Value As String)
            Me.strACName = Value
        End Set
    End Property
    Public Property ContPerson() As String
        Get
            Return Me.strContPerson
        End Get
        Set(ByVal Value As String)
            Me.strContPerson = Value
        End Set
    End Property
    Public Property SName() As String
        Get
            Return Me.strSName
        End Get
        Set(ByVal Value As String)
            Me.strSName = Value
        End Set
    End Property
    ''' <summary>
    ''' Visual Basic names are case-insensitive, so strGSTCountry here, like strGSTCurr and
    ''' strBillingPlan in the next two properties, refers to the field declared above with different
    ''' casing, the one fnSaveAccountDetails sends.
    ''' </summary>
    Public Property GSTCountry() As String
        Get
            Return Me.strGSTCountry
        End Get
        Set(ByVal Value As String)
            Me.strGSTCountry = Value
        End Set
    End Property
    Public Property GSTCurr() As String
        Get
            Return Me.strGSTCurr
        End Get
        Set(ByVal Value As String)
            Me.strGSTCurr = Value
        End Set
    End Property

    Public Property BillingPlan() As String
        Get
            Return Me.strBillingPlan
        End Get
        Set(ByVal Value As String)
            Me.strBillingPlan = Value
        End Set
    End Property
    Public Property MRate() As Double
        Get
            Return Me.dblMRate
        End Get
        Set(ByVal Value As Double)
            Me.dblMRate = Value
        End Set
    End Property
    Public Property TypeOfSupplier() As String
        Get
            Return Me.strTypeOfSupp
        End Get
        Set(ByVal Value As String)
            Me.strTypeOfSupp = Value
        End Set
    End Property
    Public Property ServTaxRegNo() As String
        Get
            Return Me.StrServTaxRegNo
        End Get
        Set(ByVal Value As String)
            Me.StrServTaxRegNo = Value
        End Set
    End Property
    Public Property ServProvided() As String
        Get
            Return Me.StrServProvided
        End Get
        Set(ByVal Value As String)
            Me.StrServProvided = Value
        End Set
    End Property
    Public Property PaymentTerms() As String
        Get
            Return Me.strPaymentTerms
        End Get
        Set(ByVal Value As String)
            Me.strPaymentTerms = Value
        End Set
    End Property

    Dim intAC_PartyGroupID As Integer
    Dim intAC_FMPlaceID As Integer

    ''' <summary>
    ''' The CST and TIN numbers, their two dates and intAC_Credit_Days go to the data layer on save
    ''' under AC_ names of the same form.
    ''' </summary>
    Dim strAC_CSTNo As String
    ''' <summary>
    ''' A Date field that is never assigned holds Date.MinValue, the Visual Basic default, and the
    ''' save passes that value on when AC_CSTDate or AC_TINDate is left unset.
    ''' </summary>
    Dim dtAC_CSTDate As Date
    Dim strAC_TINNo As String
    Dim dtAC_TINDate As Date
    Dim strAC_ECCNo As String
    Dim strAC_STaxNo As String
    ''' <summary>
    ''' When AC_Credit_Days is not set, its Integer default of 0 is sent on save. No range check
    ''' happens here, so a negative count is passed through as given.
    ''' </summary>
    Dim intAC_Credit_Days As Integer
    Dim strAC_Aging As String


    Dim intLoggedInCompanyId As Integer
    Dim intLoggedInPeriodId As Integer
    ''' <summary>
    ''' Division and Range are read only by fnSaveAccountDetails, which sends them under the same
    ''' names.
    ''' </summary>
    Dim strdivision As String
    Public Property Division() As String
        Get
            Return Me.strdivision
        End Get
        Set(ByVal Value As String)
            Me.strdivision = Value
        End Set
    End Property
    Dim strRange As String
    Public Property Range() As String
        Get
            Return Me.strRange
        End Get
        Set(ByVal Value As String)
            Me.strRange = Value
        End Set
    End Property
    Dim strAlt_Address1 As String
    Dim strAlt_Address2 As String
    Dim strBank_Address As String
    Dim strAlt_City As String
    Dim dtAC_StDate As Date

    Public Property Alt_Address1() As String
        Get
            Return Me.strAlt_Address1
        End Get
        Set(ByVal Value As String)
            Me.strAlt_Address1 = Value
        End Set
    End Property
    Public Property Alt_Address2() As String
        Get
            Return Me.strAlt_Address2
        End Get
        Set(ByVal Value As String)
            Me.strAlt_Address2 = Value
        End Set
    End Property
    Public Property Bank_Address() As String
        Get
            Return Me.strBank_Address
        End Get
        Set(ByVal Value As String)
            Me.strBank_Address = Value
        End Set
    End Property
    Public Property Alt_City() As String
        Get
            Return Me.strAlt_City
        End Get
        Set(ByVal Value As String)
            Me.strAlt_City = Value
        End Set
    End Property
    Public Property AC_PartyGroupID() As Integer
        Get
            Return intAC_PartyGroupID
        End Get
        Set(ByVal Value As Integer)
            intAC_PartyGroupID = Value
        End Set
    End Property
    Public Property AC_FMPlaceID() As String
        Get
            Return intAC_FMPlaceID
        End Get
        Set(ByVal Value As String)
            intAC_FMPlaceID = Value
        End Set
    End Property
    Public Property AC_CSTNo() As String
        Get
            Return Me.strAC_CSTNo
        End Get
        Set(ByVal Value As String)
            Me.strAC_CSTNo = Value
        End Set
    End Property
    Public Property AC_CSTDate() As Date
        Get
            Return Me.dtAC_CSTDate
        End Get
        Set(ByVal Value As Date)
            Me.dtAC_CSTDate = Value
        End Set
    End Property
    Public Property AC_TINNo() As String
        Get
            Return Me.strAC_TINNo
        End Get
        Set(ByVal Value As String)
            Me.strAC_TINNo = Value
        End Set
    End Property
    Public Property AC_TINDate() As Date
        Get
            Return Me.dtAC_TINDate
        End Get
        Set(ByVal Value As Date)
            Me.dtAC_TINDate = Value
        End Set
    End Property
    Public Property AC_STDate() As Date
        Get
            Return Me.dtAC_StDate
        End Get
        Set(ByVal Value As Date)
            Me.dtAC_StDate = Value
        End Set
    End Property
    Public Property AC_ECCNo() As String
        Get
            Return Me.strAC_ECCNo
        End Get
        Set(ByVal Value As String)
            Me.strAC_ECCNo = Value
        End Set
    End Property
    Public Property AC_PanNo() As String
        Get
            Return Me.strAC_PanNo
        End Get
        Set(ByVal Value As String)
            Me.strAC_PanNo = Value
        End Set
    End Property
    Public Property AC_STaxNo() As String
        Get
            Return Me.strAC_STaxNo
        End Get
        Set(ByVal Value As String)
            Me.strAC_STaxNo = Value
        End Set
    End Property
    Public Property AC_Credit_Days() As Integer
        Get
            Return Me.intAC_Credit_Days
        End Get
        Set(ByVal Value As Integer)
            Me.intAC_Credit_Days = Value
        End Set
    End Property
    Public Property AC_Aging() As String
        Get
            Return Me.strAC_Aging
        End Get
        Set(ByVal Value As String)
            Me.strAC_Aging = Value
        End Set
    End Property


    Public Property LoggedInPeriodId() As Integer
        Get
            Return Me.intLoggedInPeriodId
        End Get
        Set(ByVal Value As Integer)
            Me.intLoggedInPeriodId = Value
        End Set
    End Property
    Dim ChrUpdateFlag As Char
    Dim str_Bill_Prefix As String
    Dim str_Ch_Head_No As String
    Dim str_Name_OF_Goods As String
    ''' <summary>
    ''' CrLimit and Discount are Doubles forwarded unchanged on save. Nothing here bounds them, so
    ''' values such as 12.5 and 125 both reach the data layer as given.
    ''' </summary>
    Dim dblCrLimit As Double
    Dim dblDiscount As Double
    Dim strScheme As String
    Dim blnIsOMS As Boolean
    Dim strArea As String
    Dim strContPerson1 As String
    Dim strContPerson2 As String
    Dim strContPerson3 As String
    Dim strCPMobileNo1 As String
    Dim strCPMobileNo2 As String
    Dim strCPMobileNo3 As String
    Dim strSalesMan As String
    ''' <summary>
    ''' Kept apart from strTaxAc2. The save sends the two as TaxAc and TaxAc2 respectively.
    ''' </summary>
    Dim strTaxAc As String
    Dim strAlt_PinCode As String
    ''' <summary>
    ''' fnSaveAccountDetails sends this value to the data layer property spelled Disp_Thru.
    ''' strDispThGST beside it is sent as DispThGST.
    ''' </summary>
    Dim strDispThro As String
    Dim strDispThGST As String
    Dim DBLDistance As String
    Public Property Update_Flag() As Char
        Get
            Update_Flag = ChrUpdateFlag
        End Get
        Set(ByVal Value As Char)
            ChrUpdateFlag = Value
        End Set
    End Property

    Public Property Bill_Prefix() As String
        Get
            Bill_Prefix = str_Bill_Prefix
        End Get
        Set(ByVal Value As String)
            str_Bill_Prefix = Value
        End Set
    End Property

    Public Property Ch_Head_No() As String
        Get
            Ch_Head_No = str_Ch_Head_No
        End Get
        Set(ByVal Value As String)
            str_Ch_Head_No = Value
        End Set
    End Property

    Public Property Name_OF_Goods() As String
        Get
            Name_OF_Goods = str_Name_OF_Goods
        End Get
        Set(ByVal Value As String)
            str_Name_OF_Goods = Value
        End Set
    End Property


    Public Property CrLimit() As Double
        Get
            CrLimit = dblCrLimit
        End Get
        Set(ByVal Value As Double)
            dblCrLimit = Value
        End Set
    End Property
    Public Property Discount() As Double
        Get
            Discount = dblDiscount
        End Get
        Set(ByVal Value As Double)
            dblDiscount = Value
        End Set
    End Property
    Public Property Scheme() As String
        Get
            Scheme = strScheme
        End Get
        Set(ByVal Value As String)
            strScheme = Value
        End Set
    End Property

    Public Property IsOMS() As Boolean
        Get
            IsOMS = blnIsOMS
        End Get
        Set(ByVal Value As Boolean)
            blnIsOMS = Value
        End Set
    End Property

    Public Property Area() As String
        Get
            Area = strArea
        End Get
        Set(ByVal Value As String)
            strArea = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept apart from AC_ContactPerson. The save fills the data layer's ContPerson1 from
    ''' AC_ContactPerson, while the data layer's ContPerson2 and ContPerson3 come from the
    ''' properties of those names.
    ''' </summary>
    Public Property ContPerson1() As String
        Get
            ContPerson1 = strContPerson1
        End Get
        Set(ByVal Value As String)
            strContPerson1 = Value
        End Set
    End Property
    Public Property ContPerson2() As String
        Get
            ContPerson2 = strContPerson2
        End Get
        Set(ByVal Value As String)
            strContPerson2 = Value
        End Set
    End Property
    Public Property ContPerson3() As String
        Get
            ContPerson3 = strContPerson3
        End Get
        Set(ByVal Value As String)
            strContPerson3 = Value
        End Set
    End Property

    ''' <summary>
    ''' The save sends all three mobile numbers under the same names as these properties.
    ''' </summary>
    Public Property CPMobileNo1() As String
        Get
            CPMobileNo1 = strCPMobileNo1
        End Get
        Set(ByVal Value As String)
            strCPMobileNo1 = Value
        End Set
    End Property
    Public Property CPMobileNo2() As String
        Get
            CPMobileNo2 = strCPMobileNo2
        End Get
        Set(ByVal Value As String)
            strCPMobileNo2 = Value
        End Set
    End Property
    Public Property CPMobileNo3() As String
        Get
            CPMobileNo3 = strCPMobileNo3
        End Get
        Set(ByVal Value As String)
            strCPMobileNo3 = Value
        End Set
    End Property

    Public Property SalesMan() As String
        Get
            SalesMan = strSalesMan
        End Get
        Set(ByVal Value As String)
            strSalesMan = Value
        End Set
    End Property
    Public Property TaxAc() As String
        Get
            TaxAc = strTaxAc
        End Get
        Set(ByVal Value As String)
            strTaxAc = Value
        End Set
    End Property
    Public Property Alt_PinCode() As String
        Get
            Alt_PinCode = strAlt_PinCode
        End Get
        Set(ByVal Value As String)
            strAlt_PinCode = Value
        End Set
    End Property
    Public Property Disp_Thro() As String
        Get
            Disp_Thro = strDispThro
        End Get
        Set(ByVal value As String)
            strDispThro = value

        End Set
    End Property

    Public Property DispThGST() As String
        Get
            DispThGST = strDispThGST
        End Get
        Set(ByVal value As String)
            strDispThGST = value

        End Set
    End Property
    Public Property Distance() As Double
        Get
            Distance = DBLDistance
        End Get
        Set(ByVal value As Double)
            DBLDistance = value

        End Set
    End Property


    Dim strCountry As String
    Public Property Country() As String
        Get
            Return Me.strCountry
        End Get
        Set(ByVal Value As String)
            Me.strCountry = Value
        End Set
    End Property
    Public Property Website() As String
        Get
            Return Me.strwebsite
        End Get
        Set(ByVal Value As String)
            Me.strwebsite = Value
        End Set
    End Property
    ''' <summary>
    ''' The service, excise and GST user-name and password pairs are held as ordinary strings.
    ''' fnSaveAccountDetails hands them to the data layer like any other field, and nothing here
    ''' transforms them.
    ''' </summary>
    Dim strServiceUserName As String
    Public Property ServiceUserName() As String
        Get
            Return Me.strServiceUserName
        End Get
        Set(ByVal Value As String)
            Me.strServiceUserName = Value
        End Set
    End Property
    Dim strServicePassword As String
    Public Property ServicePassword() As String
        Get
            Return Me.strServicePassword
        End Get
        Set(ByVal Value As String)
            Me.strServicePassword = Value
        End Set
    End Property
    Dim strExciseUserName As String
    Public Property ExciseUserName() As String
        Get
            Return Me.strExciseUserName
        End Get
        Set(ByVal Value As String)
            Me.strExciseUserName = Value
        End Set
    End Property
    Dim strExcisePassword As String
    Public Property ExcisePassword() As String
        Get
            Return Me.strExcisePassword
        End Get
        Set(ByVal Value As String)
            Me.strExcisePassword = Value
        End Set
    End Property
    Dim strGSTUserName As String
    Public Property GSTUserName() As String
        Get
            Return Me.strGSTUserName
        End Get
        Set(ByVal Value As String)
            Me.strGSTUserName = Value
        End Set
    End Property
    Dim strGSTPassword As String
    Public Property GSTPassword() As String
        Get
            Return Me.strGSTPassword
        End Get
        Set(ByVal Value As String)
            Me.strGSTPassword = Value
        End Set
    End Property
    ''' <summary>
    ''' A Char field that is never assigned holds Chr(0), and the save passes that value for
    ''' SerExciseType, ReturnType or SSI if the property was never set.
    ''' </summary>
    Dim chrSerExciseType As Char
    Public Property SerExciseType() As Char
        Get
            Return Me.chrSerExciseType
        End Get
        Set(ByVal Value As Char)
            Me.chrSerExciseType = Value
        End Set
    End Property
    Dim chrReturnType As Char
    Public Property ReturnType() As Char
        Get
            Return Me.chrReturnType
        End Get
        Set(ByVal Value As Char)
            Me.chrReturnType = Value
        End Set
    End Property
    Dim chrSSI As Char
    Public Property SSI() As Char
        Get
            Return Me.chrSSI
        End Get
        Set(ByVal Value As Char)
            Me.chrSSI = Value
        End Set
    End Property
    Dim blnRevenue As Boolean
    Public Property revenue() As Boolean
        Get
            Return Me.blnRevenue
        End Get
        Set(ByVal Value As Boolean)
            Me.blnRevenue = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds a fresh instance with the data layer's parameterless constructor and configures it
    ''' with DBName and the company only, so the account list depends on both. The previous instance
    ''' is dropped, and later reuse functions act on this one.
    ''' </summary>
    Function fnFillComboForAccount() As DataTable
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
            .CompanyId = intCompanyId
        End With
        Return clsDataLayer.fnFillComboForAccount()
    End Function


    ''' <summary>
    ''' The fresh instance gets DBName alone. No company is set on it, so the result does not follow
    ''' LoggedInCompanyId.
    ''' </summary>
    Function fnFillComboForState() As DataTable
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
        End With
        Return clsDataLayer.fnFillComboForState()
    End Function
    ''' <summary>
    ''' Like the state lookup, this configures a new instance with DBName only and returns the data
    ''' layer's table as it comes.
    ''' </summary>
    Function fnFillComboForGstCurr() As DataTable
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
        End With
        Return clsDataLayer.fnFillComboForGstCurr()
    End Function
    ''' <summary>
    ''' Replaces the shared instance in the same way as the currency lookup, with DBName as the only
    ''' setting.
    ''' </summary>
    Function fnFillComboForGstCountry() As DataTable
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
        End With
        Return clsDataLayer.fnFillComboForGstCountry()

    End Function
    ''' <summary>
    ''' Sends the company as LoggedInCompanyId, where the account list uses CompanyId. The
    ''' data-layer function it calls is spelled fnGetTaxAccountforAcc_Dtl.
    ''' </summary>
    Function fnGetaxAcForAcc_Dtl() As DataTable
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
            .LoggedInCompanyId = intCompanyId

        End With
        Return clsDataLayer.fnGetTaxAccountforAcc_Dtl()
    End Function
    ''' <summary>
    ''' Returns the DataSet the data layer selects for the account named by Ac_Name within the
    ''' company. A new instance has no Name of its own, so Ac_Name must be set on this object first.
    ''' The data-layer function is spelled fnFillControlsForAccountDtyl.
    ''' </summary>
    Function fnFillControlsForAccountDtl() As DataSet
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
            .Name = strACName
            .CompanyId = intCompanyId
        End With
        Return clsDataLayer.fnFillControlsForAccountDtyl()
    End Function
    ''' <summary>
    ''' Copies the account fields onto a brand-new instance and returns the data layer's Boolean.
    ''' Because the instance is new, any data-layer property not assigned below holds whatever a new
    ''' instance starts with, not a value left from an earlier call.
    ''' </summary>
    Function fnSaveAccountDetails() As Boolean

        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
            .Name = strACName
            .Address1 = strAC_Address1
            .Address2 = strAC_Address2
            .City = strAC_City
            .PinCode = strAC_PinCode
            .State = strState
            .StateCode = strStateCode
            .AC_GSTINNo = strAC_GSTINNo
            .udyamNo = strudyam
            .TaxAc2 = strTaxAc2
            .Fax = strAC_Fax
            .Email = strAC_Email
            .Tan = strAC_TanNo
            .Pan = strAC_PanNo
            .Telephone = strAC_TelNos
            ' The data layer's first contact person is taken from AC_ContactPerson. The second and
            ' third come from ContPerson2 and ContPerson3 a few assignments below.
            .ContPerson1 = strAC_ContactPerson
            .CompanyId = intCompanyId
            .GrpId = intGrpId
            .BillPrefix = strbillprefix
            .Area = strArea
            .Country = strCountry
            .Website = strwebsite
            .CPMobileNo1 = strCPMobileNo1
            .ContPerson2 = strContPerson2
            .CPMobileNo2 = strCPMobileNo2
            .CPMobileNo3 = strCPMobileNo3
            .ContPerson3 = strContPerson3
            .AC_TINNo = strAC_TINNo
            .AC_TINDate = dtAC_TINDate
            .AC_CSTNo = strAC_CSTNo
            .AC_CSTDate = dtAC_CSTDate
            .IsOMS = blnIsOMS
            .TaxAc = strTaxAc
            .AC_Credit_Days = intAC_Credit_Days
            .CrLimit = dblCrLimit
            .Disp_Thru = strDispThro
            .SalesMan = strSalesMan
            .PaymentTerms = strPaymentTerms
            .Discount = dblDiscount
            .SalesMan = strSalesMan
            .DocThro = strDocThro
            .DocAddress = strDocAddress
            .PartyHead = strPartHead
            .PartyEccNo = strPartyEccNo
            .SName = strSName
            .BillingPlan = strbillingPlan
            .GSTCountry = strGstcountry
            .GSTCurr = strGstcurr
            .MRate = dblMRate
            .TypeOfSupplier = strTypeOfSupp
            .Division = strdivision
            .Range = strRange
            .ServTaxRegNo = StrServTaxRegNo
            .ServProvided = StrServProvided
            .ServiceUserName = strServiceUserName
            .ServicePassword = strServicePassword
            .ExciseUserName = strExciseUserName
            .ExcisePassword = strExcisePassword
            .SerExciseType = chrSerExciseType
            .ReturnType = chrReturnType
            .SSI = chrSSI
            .revenue = blnRevenue
            .GSTUserName = strGSTUserName
            .GSTPassword = strGSTPassword
            .PrintLUTdtls = blnPrintLUTdtls
            .Distance = DBLDistance
            .DispThGST = strDispThGST
            ' The Boolean comes straight from the data layer. Returning inside the With block
            ' exits the function there.
            Return .fnSaveAccountDetails()

        End With
    End Function

    ''' <summary>
    ''' Creates no instance. It sets DBName and Name on the current one, which still carries every
    ''' other value an earlier save or lookup put there, then returns the data layer's Boolean.
    ''' Ac_Name is the only identifying value sent, and no company is set here.
    ''' </summary>
    Public Function fnDeleteAccountDetails() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .Name = strACName
            Return .fnDeleteAccountDetails()
        End With
    End Function
    ''' <summary>
    ''' A fresh instance configured with DBName only. The DataSet is returned as the data layer
    ''' builds it.
    ''' </summary>
    Function fnGetAutocompletedataforAcc_Dtl() As DataSet
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
        With clsDataLayer
            .DBName = strdbname
            Return .fnGetAutocompleteDataforAcc_Dtl()
        End With
    End Function
    ''' <summary>
    ''' Reuses the current instance and sends the company as LoggedCompanyId, a third spelling
    ''' beside CompanyId and LoggedInCompanyId.
    ''' </summary>
    Public Function fnGetPartyHeadForaccount_Dtl() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            Return .fnGetPartyHeadForaccount_Dtl()
        End With
    End Function

    ''' <summary>
    ''' The argument goes straight to the data layer's constructor together with DataBaseType.SQL.
    ''' The parameter shadows the strdbname field, so the field stays Nothing until DBName is
    ''' assigned, and each function then overwrites the data layer's DBName with that field.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)

        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.SQL)
    End Sub

    ''' <summary>
    ''' Student detail fields, read only by fnSaveStudentdtls. The dbl-prefixed ones are Date
    ''' values, and the Points ones are Doubles, so half points such as 3.5 are kept.
    ''' </summary>
    Dim strFirstName As String
    Dim strMiddleName As String
    Dim strLastName As String
    Dim strSchoolName As String
    Dim strClass As String
    Dim strUniversity As String
    Dim dblSchFrom As Date
    Dim dblSchTimingTo As Date
    Dim strWeeklyOff As String
    Dim intChessSince As Integer
    Dim intInterNationalPlayed As Integer
    Dim intInterNationalPoints As Double
    Dim intNationalPlayed As Integer
    Dim intNationalPoints As Double
    Dim intStatePlayed As Integer
    Dim intStatePoints As Double
    Dim intDistrictPlayed As Integer
    Dim intDistrictPoints As Double
    Dim intInterSchPlayed As Integer
    Dim intInterSchPoints As Double
    Dim intLocalPlayed As Integer
    Dim intLocalPoints As Double
    Dim intFideRating As Integer
    Dim strFideId As String
    Dim blnIsTuition As Boolean
    Dim strTuitiondtls As String
    Dim strTuitionSchedule As String
    Dim dblTuitionFrm As Date
    Dim dblTuitionTo As Date
    Dim blnIsExtraAct As Boolean
    Dim strActivitydtls As String
    Dim strActivitySchedule As String
    Dim dblActivityFrm As Date
    Dim dblActivityTo As Date
    Dim blnIsTransportFac As Boolean
    Dim strPickUpAddr As String
    Dim dtpConfirmDate As Date
    Dim dtpBirtDate As Date
    Dim strImagePath As String
    Dim strCentre As String

    ''' <summary>
    ''' Filter inputs read only by GetStudentdtlsRegister. They are forwarded without checks, so
    ''' AgeFrm 15 with AgeTo 10 reaches the data layer in that order, unchanged.
    ''' </summary>
    Dim strCriteria As String
    Dim intAgeFrm As Integer
    Dim intAgeTo As Integer
    ''' <summary>
    ''' Read only by fngetStudentForReportCard, which sends it as UserId.
    ''' </summary>
    Dim IntUserID As Integer

    Public Property FirstName() As String
        Get
            Return strFirstName
        End Get
        Set(ByVal Value As String)
            strFirstName = Value
        End Set
    End Property
    Public Property MiddleName() As String
        Get
            Return strMiddleName
        End Get
        Set(ByVal Value As String)
            strMiddleName = Value
        End Set
    End Property
    Public Property LastName() As String
        Get
            Return strLastName
        End Get
        Set(ByVal Value As String)
            strLastName = Value
        End Set
    End Property
    Public Property SchoolName() As String
        Get
            Return strSchoolName
        End Get


        Set(ByVal Value As String)
            strSchoolName = Value
        End Set
    End Property
    ''' <summary>
    ''' Backed by strClass, which fnSaveStudentdtls sends as Standard.
    ''' </summary>
    Public Property Standard() As String
        Get
            Return strClass
        End Get
        Set(ByVal Value As String)
            strClass = Value
        End Set
    End Property
    Public Property University() As String
        Get
            Return strUniversity
        End Get
        Set(ByVal Value As String)
            strUniversity = Value
        End Set
    End Property

    Public Property SchoolFrom() As Date
        Get
            Return dblSchFrom
        End Get
        Set(ByVal Value As Date)
            dblSchFrom = Value
        End Set
    End Property
    Public Property SchTimingTo() As Date
        Get
            Return dblSchTimingTo
        End Get
        Set(ByVal Value As Date)
            dblSchTimingTo = Value
        End Set
    End Property
    Public Property WeeklyOff() As String
        Get
            Return strWeeklyOff
        End Get
        Set(ByVal Value As String)
            strWeeklyOff = Value
        End Set
    End Property
    Public Property ChessSince() As Integer
        Get
            Return intChessSince
        End Get
        Set(ByVal Value As Integer)
            intChessSince = Value
        End Set
    End Property

    Public Property InterNationalPlayed() As Integer
        Get
            Return intInterNationalPlayed
        End Get
        Set(ByVal Value As Integer)
            intInterNationalPlayed = Value
        End Set
    End Property
    Public Property InterNationalPoints() As Double
        Get
            Return intInterNationalPoints
        End Get
        Set(ByVal Value As Double)
            intInterNationalPoints = Value
        End Set
    End Property
    Public Property NationalPlayed() As Integer
        Get
            Return intNationalPlayed
        End Get
        Set(ByVal Value As Integer)
            intNationalPlayed = Value
        End Set
    End Property
    Public Property NationalPoints() As Double
        Get
            Return intNationalPoints
        End Get
        Set(ByVal Value As Double)
            intNationalPoints = Value
        End Set
    End Property
    Public Property StatePlayed() As Integer
        Get
            Return intStatePlayed
        End Get
        Set(ByVal Value As Integer)
            intStatePlayed = Value
        End Set
    End Property
    Public Property StatePoints() As Double
        Get
            Return intStatePoints
        End Get
        Set(ByVal Value As Double)
            intStatePoints = Value
        End Set
    End Property
    Public Property DistrictPlayed() As Integer
        Get
            Return intDistrictPlayed
        End Get
        Set(ByVal Value As Integer)
            intDistrictPlayed = Value
        End Set
    End Property
    Public Property DistrictPoints() As Double
        Get
            Return intDistrictPoints
        End Get
        Set(ByVal Value As Double)
            intDistrictPoints = Value
        End Set
    End Property
    Public Property InterSchPlayed() As Integer
        Get
            Return intInterSchPlayed
        End Get
        Set(ByVal Value As Integer)
            intInterSchPlayed = Value
        End Set
    End Property
    Public Property InterSchPoints() As Double
        Get
            Return intInterSchPoints
        End Get
        Set(ByVal Value As Double)
            intInterSchPoints = Value
        End Set
    End Property
    Public Property LocalPlayed() As Integer
        Get
            Return intLocalPlayed
        End Get
        Set(ByVal Value As Integer)
            intLocalPlayed = Value
        End Set
    End Property

    Public Property LocalPoints() As Double
        Get
            Return intLocalPoints
        End Get
        Set(ByVal Value As Double)
            intLocalPoints = Value
        End Set
    End Property
    Public Property FideRating() As Integer
        Get
            Return intFideRating
        End Get
        Set(ByVal Value As Integer)
            intFideRating = Value
        End Set
    End Property
    Public Property FideId() As String
        Get
            Return strFideId
        End Get
        Set(ByVal Value As String)
            strFideId = Value
        End Set
    End Property

    Public Property IsTuition() As Boolean
        Get
            Return blnIsTuition
        End Get
        Set(ByVal Value As Boolean)
            blnIsTuition = Value
        End Set
    End Property
    Public Property Tuitiondtls() As String
        Get
            Return strTuitiondtls
        End Get
        Set(ByVal Value As String)
            strTuitiondtls = Value
        End Set
    End Property
    Public Property TuitionSchedule() As String
        Get
            Return strTuitionSchedule
        End Get
        Set(ByVal Value As String)
            strTuitionSchedule = Value
        End Set
    End Property

    Public Property TuitionFrm() As Date
        Get
            Return dblTuitionFrm
        End Get
        Set(ByVal Value As Date)
            dblTuitionFrm = Value
        End Set
    End Property
    Public Property TuitionTo() As Date
        Get
            Return dblTuitionTo
        End Get
        Set(ByVal Value As Date)
            dblTuitionTo = Value
        End Set
    End Property
    Public Property IsExtraActivity() As Boolean
        Get
            Return blnIsExtraAct
        End Get
        Set(ByVal Value As Boolean)
            blnIsExtraAct = Value
        End Set
    End Property
    Public Property Activitydtls() As String
        Get
            Return strActivitydtls
        End Get
        Set(ByVal Value As String)
            strActivitydtls = Value
        End Set
    End Property
    Public Property ActivitySchedule() As String
        Get
            Return strActivitySchedule
        End Get
        Set(ByVal Value As String)
            strActivitySchedule = Value
        End Set
    End Property

    Public Property ActivityFrm() As Date
        Get
            Return dblActivityFrm
        End Get
        Set(ByVal Value As Date)
            dblActivityFrm = Value
        End Set
    End Property
    Public Property ActivityTo() As Date
        Get
            Return dblActivityTo
        End Get
        Set(ByVal Value As Date)
            dblActivityTo = Value
        End Set
    End Property
    Public Property IsTransportFac() As Boolean
        Get
            Return blnIsTransportFac
        End Get
        Set(ByVal Value As Boolean)
            blnIsTransportFac = Value
        End Set
    End Property
    Public Property PickUpAddr() As String
        Get
            Return strPickUpAddr
        End Get
        Set(ByVal Value As String)
            strPickUpAddr = Value
        End Set
    End Property
    Public Property ConfirmDate() As Date
        Get
            Return dtpConfirmDate
        End Get
        Set(ByVal Value As Date)
            dtpConfirmDate = Value
        End Set
    End Property

    Public Property BirtDate() As Date
        Get
            Return dtpBirtDate
        End Get
        Set(ByVal Value As Date)
            dtpBirtDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by two functions: fnSaveStudentdtls, which stores it with the student, and
    ''' fngetStudentForReportCard, which sends it along with the account name and user id.
    ''' </summary>
    Public Property ImagePath() As String
        Get
            Return strImagePath
        End Get
        Set(ByVal Value As String)
            strImagePath = Value
        End Set
    End Property
    Public Property Centre() As String
        Get
            Return strCentre
        End Get
        Set(ByVal Value As String)
            strCentre = Value
        End Set
    End Property

    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal Value As String)
            strCriteria = Value
        End Set
    End Property
    Public Property AgeFrm() As Integer
        Get
            Return intAgeFrm
        End Get
        Set(ByVal Value As Integer)
            intAgeFrm = Value
        End Set
    End Property
    Public Property AgeTo() As Integer
        Get
            Return intAgeTo
        End Get
        Set(ByVal Value As Integer)
            intAgeTo = Value
        End Set
    End Property
    Public Property UserID() As Integer
        Get
            Return IntUserID
        End Get
        Set(ByVal Value As Integer)
            IntUserID = Value
        End Set
    End Property

    ''' <summary>
    ''' Reuses the current instance, so values left on it by earlier calls, such as View from the
    ''' criteria lookups or Criteria and the ages from the register, are not cleared. It sends the
    ''' account name and company with every student field and returns the data layer's Boolean.
    ''' </summary>
    Public Function fnSaveStudentdtls() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .Ac_Name = strACName
            .LoggedCompanyId = intCompanyId
            .FirstName = strFirstName
            .MiddleName = strMiddleName
            .LastName = strLastName
            .SchoolName = strSchoolName
            .Standard = strClass
            .University = strUniversity
            .SchoolFrom = dblSchFrom
            .SchTimingTo = dblSchTimingTo
            .WeeklyOff = strWeeklyOff
            .ChessSince = intChessSince
            .InterNationalPlayed = intInterNationalPlayed
            .InterNationalPoints = intInterNationalPoints
            .NationalPlayed = intNationalPlayed
            .NationalPoints = intNationalPoints
            .StatePlayed = intStatePlayed
            .StatePoints = intStatePoints
            .DistrictPlayed = intDistrictPlayed
            .DistrictPoints = intDistrictPoints
            .InterSchPlayed = intInterSchPlayed
            .InterSchPoints = intInterSchPoints
            .LocalPlayed = intLocalPlayed
            .LocalPoints = intLocalPoints
            .FideRating = intFideRating
            .FideId = strFideId
            .IsTuition = blnIsTuition
            .Tuitiondtls = strTuitiondtls
            .TuitionSchedule = strTuitionSchedule
            .TuitionFrm = dblTuitionFrm
            .TuitionTo = dblTuitionTo
            .IsExtraActivity = blnIsExtraAct
            .Activitydtls = strActivitydtls
            .ActivitySchedule = strActivitySchedule
            .ActivityFrm = dblActivityFrm
            .ActivityTo = dblActivityTo
            .IsTransportFac = blnIsTransportFac
            .PickUpAddr = strPickUpAddr
            .ConfirmDate = dtpConfirmDate
            .BirtDate = dtpBirtDate
            .ImagePath = strImagePath
            .Centre = strCentre
            Return .fnSaveStudentdtls()
        End With
    End Function

    ''' <summary>
    ''' Picks out the student by Ac_Name within the company and returns the DataSet unchanged.
    ''' </summary>
    Public Function GetStudentdtls() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .Ac_Name = strACName
            .LoggedCompanyId = intCompanyId
            Return .GetStudentdtls()
        End With
    End Function
    ''' <summary>
    ''' Only DBName is set, so nothing here narrows the combo data by company or account.
    ''' </summary>
    Public Function GetStudentdtlsCombo() As DataSet
        With clsDataLayer
            .DBName = strdbname
            Return .GetStudentdtlsCombo()
        End With
    End Function
    ''' <summary>
    ''' Points the criteria builder at vwStudent_Details and returns only the first table of its
    ''' result. View stays set on the shared instance afterwards. If the returned DataSet has no
    ''' tables, Tables(0) throws IndexOutOfRangeException.
    ''' </summary>
    Public Function fnGetDataForStudentCriteria() As DataTable
        ' The empty DataSet is replaced by the criteria-builder result. It exists only so ds has a
        ' value before the call.
        Dim ds = New DataSet
        With clsDataLayer

            .DBName = strdbname
            .View = "vwStudent_Details"

            ds = .fnGetFieldsForCriteriaBuilder()
        End With
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' Forwards the criteria string, the age range and the company on the reused instance, and
    ''' returns the data layer's table as it comes.
    ''' </summary>
    Public Function GetStudentdtlsRegister() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .Criteria = strCriteria
            .AgeFrm = intAgeFrm
            .AgeTo = intAgeTo
            .LoggedCompanyId = intCompanyId

            Return .GetStudentdtlsRegister()
        End With
    End Function
    ''' <summary>
    ''' Identifies the student by Ac_Name and company and returns the data layer's Boolean. Ac_Name
    ''' must be set on this object beforehand.
    ''' </summary>
    Public Function fnDeleteStudentDetails() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .Ac_Name = strACName
            .LoggedCompanyId = intCompanyId
            Return .fnDeleteStudentDetails()
        End With
    End Function
    ''' <summary>
    ''' Set through dtTable before fnSaveEditStudentdtls, the only function that sends it.
    ''' </summary>
    Dim dTable As DataTable
    Public Property dtTable() As DataTable
        Get
            Return dTable
        End Get
        Set(ByVal Value As DataTable)
            dTable = Value
        End Set
    End Property
    ''' <summary>
    ''' Scoped by DBName and company only, with no account name.
    ''' </summary>
    Public Function fnGetDataStudentdName() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .LoggedCompanyId = intCompanyId
            Return .fnGetDataStudentdName()
        End With
    End Function

    ''' <summary>
    ''' Uses the same Ac_Name and company pair as GetStudentdtls, but calls the data layer's
    ''' edit-data function.
    ''' </summary>
    Public Function fnGetDataForStudentdtlEdit() As DataSet
        With clsDataLayer
            .DBName = strdbname
            .Ac_Name = strACName
            .LoggedCompanyId = intCompanyId
            Return .fnGetDataForStudentdtlEdit()
        End With
    End Function
    ''' <summary>
    ''' Sends the whole dtTable rather than the individual student fields, plus DBName and company.
    ''' If dtTable was never set, Nothing is sent.
    ''' </summary>
    Public Function fnSaveEditStudentdtls() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .dtTable = dTable
            .LoggedCompanyId = intCompanyId
            Return .fnSaveEditStudentdtls()


        End With
    End Function

    ''' <summary>
    ''' Same first-table rule as fnGetDataForStudentCriteria, but against vwStudent_Master. It
    ''' leaves View set to that name on the shared instance.
    ''' </summary>
    Public Function fnGetDataForStudentColForCombo() As DataTable
        Dim ds = New DataSet
        With clsDataLayer

            .DBName = strdbname
            .View = "vwStudent_Master"

            ds = .fnGetFieldsForCriteriaBuilder()
        End With
        Return ds.Tables(0)
    End Function
    ''' <summary>
    ''' At this point the strdbname field has not been assigned, so the data layer is created with a
    ''' name of Nothing. The database name reaches it only through the DBName assignment each
    ''' function makes later.
    ''' </summary>
    Public Sub New()

        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.SQL)
    End Sub
    ''' <summary>
    ''' Sends the account name, user id and image path, but no company, and returns the data layer's
    ''' table.
    ''' </summary>
    Public Function fngetStudentForReportCard() As DataTable
        With clsDataLayer
            .DBName = strdbname
            .Ac_Name = strACName
            .UserId = IntUserID
            .ImagePath = strImagePath
            Return .fngetStudentForReportCard()
        End With
    End Function
    ''' <summary>
    ''' Passes State and StateCode through the data layer's consignee properties and returns its
    ''' Boolean. Both must be set on this object first, because nothing here compares them.
    ''' </summary>
    Public Function fnValidateStateAndStateCode() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .ConsigneeState = strState
            .ConsigneeStateCode = strStateCode
            Return .fnValidateStateAndStateCode()
        End With
    End Function
End Class
