' Declares the per-instance state of clsDataLayer: a SqlClient command and data reader, connection
' and path settings, and a long run of strings, numbers, dates, Booleans, DataTables and arrays
' grouped by region. No member here assigns any of it, so every field starts at its type's default
' until some other member of the class sets it: Nothing for strings, tables, arrays and objects,
' zero for numbers, False for Booleans, DateTime.MinValue for dates and ChrW(0) for Char. Because
' these are instance fields with no per-call scope, a value set while one operation runs is still
' there when the next call on the same instance starts, unless that call overwrites it. Outside
' code can reach only the Public fields and the two constants directly; the rest are reachable
' only from inside clsDataLayer.
Imports System.Data.SqlClient

Partial Public Class clsDataLayer
    ''' <summary>
    ''' Typed by the external libMessages library; it holds Nothing until assigned, so any member
    ''' call through it before assignment raises a NullReferenceException.
    ''' </summary>
    Private clsm As libMessages.Personalpack.Messages.clsMessages
    ''' <summary>
    ''' A single SQL text buffer for the whole instance: whatever one member writes here replaces
    ''' what the previous member left, so text must be rebuilt before each use rather than appended
    ''' to a leftover value.
    ''' </summary>
    Private strSql As String
    ''' <summary>
    ''' Public and without a property setter, so callers can store any path, including Nothing, and
    ''' nothing in these declarations checks that it exists.
    ''' </summary>
    Public ImportPath As String
    Public ExportPath As String
    ''' <summary>
    ''' Public connection settings with no validation; a caller may change them between calls, and
    ''' the instance keeps whatever was last written.
    ''' </summary>
    Public server As String
    Public databasename As String
    ''' <summary>
    ''' Public Const values are compiled into every assembly that reads them, so changing either
    ''' literal needs those callers rebuilt; both are one-character strings, so converting either to
    ''' a Char such as ChrUpdateFlag keeps the whole value.
    ''' </summary>
    Public Const constUpdateFlagYes As String = "Y"
    Public Const constUpdateFlagNo As String = "N"
    ''' <summary>
    ''' Stored as a plain String field for as long as the instance lives; it is public, so any
    ''' holder of the instance can read or overwrite it.
    ''' </summary>
    Public user As String
    Public DbPassword As String


    ''' <summary>
    ''' One shared SqlCommand per instance: a member that replaces its CommandText or parameters
    ''' also replaces whatever another member set on it earlier.
    ''' </summary>
    Private cmd As SqlCommand
    ''' <summary>
    ''' A SqlDataReader keeps its connection busy until it is closed; without Multiple Active Result
    ''' Sets, opening a second reader on the same connection throws InvalidOperationException, so
    ''' this reader must be closed before another command runs on that connection.
    ''' </summary>
    Private conndr As SqlDataReader
    Private strConsumedRollNo As String
    Private strConsumedRollNoLike As String
    ''' <summary>
    ''' Kept apart from strdbname and strNewDbName, so several database names can be held at once
    ''' without one overwriting another.
    ''' </summary>
    Private strModelDbName As String
    Private strMasterDbName As String
    ''' <summary>
    ''' Never assigned here, so it holds DateTime.MinValue; comparing a Date field against it tells
    ''' whether that field was ever set, since a Date can't be Nothing.
    ''' </summary>
    Private nulldate As Date
    ''' <summary>
    ''' A Boolean shared by the whole instance, so a result left by one member stays False or True
    ''' until another member overwrites it.
    ''' </summary>
    Private blnResult As Boolean
    Private blnMaintInvent As Boolean
    Private strLoginDatabase As String
    ''' <summary>
    ''' Five separate strings rather than an array, so code that walks them must name each field,
    ''' and adding a sixth means a new declaration.
    ''' </summary>
    Private strBankCo1 As String
    Private strBankCo2 As String
    Private strBankCo3 As String
    Private strBankCo4 As String
    Private strBankCo5 As String
    Private strItemPackingType As String
    ''' <summary>
    ''' Held in a private field backing-style name; as a String it is immutable, so replacing it
    ''' assigns a new string rather than changing the old one.
    ''' </summary>
    Private _PDFPassword As String
#Region "For CTE"
    ''' <summary>
    ''' Date is a value type and can't hold Nothing, so an unset dtpDateOfCommencement reads as
    ''' DateTime.MinValue; this Boolean beside it is what can mark whether that date is meaningful.
    ''' </summary>
    Private blnIsDateOfCommencement As Boolean
    Private strFromItem As String
    Private strToItem As String
    Private dtpDateOfCommencement As Date
    Private strGender As String
    ''' <summary>
    ''' Kept as a String, so leading zeros survive: a value such as "0123" stays "0123", where an
    ''' Integer would store 123.
    ''' </summary>
    Private strAadharNo As String
    Private strMobileITR As String
    Private strFatherName As String
    Private strWard As String
    Private strResStatus As String
    Private strAgeCategoryITR As String
    ''' <summary>
    ''' Both values are plain String fields that stay in memory for the life of the instance.
    ''' </summary>
    Private strITLoginPW As String
    Private strITAISPW As String
    Private strCO_First_Name As String
    Private strCO_Middle_Name As String
    Private strCO_Last_Name As String
    Private strCO_Employer_Category As String
    Private strCO_Return_Filed_Us As String
    ''' <summary>
    ''' Paired with dtCO_Original_Return_Date and strCO_Original_Ack_No; the Boolean can mark
    ''' whether those two carry real values, since the date field alone always holds some date.
    ''' </summary>
    Private blnCO_Is_Revised_Return As Boolean
    Private dtCO_Original_Return_Date As Date
    Private strCO_Original_Ack_No As String
    ''' <summary>
    ''' The same pairing as above: dtCO_Audit_Date reads DateTime.MinValue until set, so this flag
    ''' is what can say whether it applies.
    ''' </summary>
    Private blnCO_Is_Audit_Applicable As Boolean
    Private dtCO_Audit_Date As Date
    Private strCO_Auditor_Name As String
    Private strCO_Auditor_PAN As String
    Private strCO_Auditor_Membership_No As String
    Private strCO_Representative_Capacity As String
    Private strCO_Representative_Name As String
    Private strCO_Representative_PAN As String
    Private strCO_CA_FirmStatus As String
    Private strCO_CA_FRN As String
    Private strCO_CA_SignName As String
    Private strCO_CA_SignDesig As String
    Private strCO_CA_UDIN As String
#End Region

#Region "For LUT Details"
    Private strLoc As String
    Private blnPrintLUTdtls As Boolean
    ''' <summary>
    ''' Lets dtpValidUpTo be marked as not applicable; without the flag, an unset validity date
    ''' would read as DateTime.MinValue rather than as absent.
    ''' </summary>
    Private blnIsValidUpTo As Boolean
    Private dtpValidUpTo As Date
    Private strLUTNO As String
    Private strGstRange As String
#End Region

#Region "For Edit conflict"
    ''' <summary>
    ''' An Integer identifier; its default 0 stands until assigned, so code can't tell an unset id
    ''' from a stored 0 by this field alone.
    ''' </summary>
    Private intPersonId As Integer
#End Region
    Private strNewDbName As String
    Private strServiceParty As String
    Private strTransType As String

    Private strPPServer As String
    Private strPPUserName As String
    Private strPPPassord As String
    Private strSaPassword As String
    Private strAppUserPassword As String
    Private strSbMasterPassword As String
    ''' <summary>
    ''' strdbname, strNewDbName and strBackupDBName are three independent strings; setting one does
    ''' not change the others.
    ''' </summary>
    Private strdbname As String
    Private strBackupDBName As String
    Private datecreateddate As Date
    Private filepath As String
    Private strfile As String
    ''' <summary>
    ''' Typed by the DataBaseType enum; an unassigned enum field holds the underlying value 0,
    ''' whichever member, if any, has that value.
    ''' </summary>
    Private intDBType As DataBaseType
    Private strUsersID As String
    ''' <summary>
    ''' One of several company-id Integers in this class (intCompanyId, intLoggedInCompanyId,
    ''' intGrpCompanyId, intGrpCoId, intCoId and others); none of these declarations ties them
    ''' together, so each must be set on its own.
    ''' </summary>
    Private intCompanyId As Integer
    Private intId As Integer
    Private strfilepath As String
    Private strmovepath As String
    ''' <summary>
    ''' Two separate path strings for the data and log files, so a restore can place them in
    ''' different folders.
    ''' </summary>
    Private strRestoreDbMdfPath As String
    Private strRestoreDbDLdfPath As String
    Private strbankname As String
    Private dateissue As Date
    ''' <summary>
    ''' Integers, so a number written with leading zeros such as 000123 is stored as 123, and values
    ''' above 2,147,483,647 overflow.
    ''' </summary>
    Private intfchno As Integer
    Private intnos As Integer
    Private intchbookno As Integer
    Private strusedch As String
    Private strcancelch As String
    Private strremark As String
    ''' <summary>
    ''' Nothing until a member creates or assigns it; reading Rows before then raises a
    ''' NullReferenceException.
    ''' </summary>
    Private dtchequenos As DataTable
    Private strgpname As String
    Private strBroker_DP As String
    Private stradd1 As String
    Private stradd2 As String
    Private stradd3 As String
    Private stradd4 As String
    Private stremailid As String
    Private strSmtp As String
    Private strphoneno As String
    Private strfax As String
    Private strwebsite As String
    Private strLogInId As String
    Private strpassword As String
    Private blnlock As Boolean
    Private stridno As String
    Private strclientid As String
    Private strduration As String
    Private strShortName As String
    Private strOrg_Name As String
    ''' <summary>
    ''' Typed Double despite the prefix, so it uses binary floating point: 0.1 + 0.2 gives
    ''' 0.30000000000000004, not exactly 0.3.
    ''' </summary>
    Private decUnit As Double
    Private decFaceValue As Double
    ''' <summary>
    ''' An Integer, so a lot size given as 2.5 under Option Strict Off is rounded to even on
    ''' assignment and stored as 2.
    ''' </summary>
    Private intMarLot As Integer
    Private strSecurityType As String
    Private strScriptType As String
    Private strGroup As String
    Private strSector As String
    Private dateRedem As Date
    Private dateClo As Date
    ''' <summary>
    ''' Exchange codes are kept as strings, so any leading zeros and letters in them are kept as
    ''' written.
    ''' </summary>
    Private strBSEcode As String
    Private strNSEcode As String
    Private strISINNo As String
    Private blnConvertible As Boolean
    Private blnExempted As Boolean
    Private blnQuoted As Boolean
    Private blnShowInTicker As Boolean
    ''' <summary>
    ''' Two independent Booleans: nothing in these declarations stops both from being True or both
    ''' False at once.
    ''' </summary>
    Private rbtDebt As Boolean
    Private rbtEquity As Boolean
    ''' <summary>
    ''' Nothing here requires dtPeriodStartDate to fall on or before dtPeriodEndDate; both default
    ''' to DateTime.MinValue.
    ''' </summary>
    Private dtPeriodStartDate As Date
    Private dtPeriodEndDate As Date
    ''' <summary>
    ''' Year labels are held as text, so comparing them compares characters, not numbers.
    ''' </summary>
    Private strAsseementYear As String
    Private strFinancialYear As String

    Private strSupportDoc As String
    Private dtJvDetails As DataTable
    ''' <summary>
    ''' Nothing until ReDim or an assignment; reading .Length on it before then throws
    ''' NullReferenceException, and UBound throws ArgumentNullException.
    ''' </summary>
    Private strDeletedPArty() As String
#Region "for Edit Conflict Import Payment Entry"
    Private blnisBankentry As Boolean
    ''' <summary>
    ''' Stored as Double, so money sums here can pick up binary rounding error in the last digits.
    ''' </summary>
    Private dblImAmt As Double
    Private strImAc As String
    Private strImNarr As String
    Private strImDrCr As String
#End Region

    Private strReportType As String
    Private intDocID As Integer
    Private strACName As String
    ''' <summary>
    ''' Defaults to DateTime.MinValue until set.
    ''' </summary>
    Private dtAsOnDate As Date


    Private strTransNo As String
    Private strTransNoJv As String
    Private strView As String
    Private dtpSdate As Date
    Private dtpEDate As Date
    Private dtStartDate As Date
    Private blnIsGridRep As Boolean
    Private dtEndDate As Date
    Private blnIsAllowAgingMainParty As Boolean
    ''' <summary>
    ''' Holds a date as an Integer, so it has none of Date's arithmetic; comparing it with a Date
    ''' field needs an explicit conversion first.
    ''' </summary>
    Private dtTransDateInt As Integer

    Private intTrhID As Integer
    Private strDRCR As String
    ''' <summary>
    ''' strPrevDRCR and dblPrevAmount sit beside strDRCR and dblAmount, so an earlier side and
    ''' amount can be kept while the current ones change.
    ''' </summary>
    Private strPrevDRCR As String
    Private IntCCID As Integer
    Private dblAmount As Double
    Private dblPrevAmount As Double
    Private strPaidTo As String
    Private strAuditRemark As String
    Private blnMemo As Boolean
    Private blnRevChg As Boolean
    ''' <summary>
    ''' Typed Integer despite the bln prefix, as is blnSnapStatus, so either can carry values other
    ''' than 0 and 1; treat them as numbers, not Booleans.
    ''' </summary>
    Private blnLockStatus As Integer
    Private blnSnapStatus As Integer
    Private strChequeNo As String
    ''' <summary>
    ''' Both cheque dates are Strings, not Dates, so they carry whatever text was stored and must be
    ''' parsed before any date arithmetic.
    ''' </summary>
    Private dtChqDate As String
    Private dtChqClDate As String
    Private dtEntryDetails As DataTable
    ''' <summary>
    ''' Ids held together in one String rather than a list, so splitting it is up to the code that
    ''' reads it.
    ''' </summary>
    Private strDelIDs As String
    Private intTrdID As Integer
    Private strNarration As String
    Private strMode As String
    Private strCriteria As String
    Private strPRA As String
    Private strCriteria1 As String
    Private blnNarComPeriod As Boolean
    Private blnConsiderSrNo As Boolean
    Private StrMsg As String
    Private intTrfIndex As Integer
    Private strPrevAcName As String
    Private strPlace As String
    Private strSupPlace As String
    Private strMainCC As String
    ''' <summary>
    ''' A DataTable reference: Nothing until assigned, and if it is assigned from another table
    ''' reference, both names point to the same object.
    ''' </summary>
    Private dtAging As DataTable
    Private strEditedParty As String
    Private intTDSNatureID As Integer
    Private dblCessPercent As Double
    Private dblCessAmount As Double
    Private dblSurAmount As Double
    Private strCheque As String
    ''' <summary>
    ''' Separate from dtDelRow and strDeleted, so each deleted-item store changes on its own.
    ''' </summary>
    Private DtDeleted As DataTable
    Private strOrgParty As String
    Private DtMfg As DataTable
    Private IsLabourBill As Boolean
    Private dtTransDate As Date
    Private blnLock_Status As Boolean
    ''' <summary>
    ''' intGrpCompanyId and intGrpCoId are separate Integers; setting one leaves the other at its
    ''' old value or 0.
    ''' </summary>
    Private intGrpCompanyId As Integer

#Region "For SYSTEM ENTRIES"
    '+++++++++++++++++++++For SYSTEM ENTRIES+++++++++++++++++++++++++++
    Private blnIsSystemEntry As Boolean
    Private strFormType As String
    Private strGrTransNo As String

#End Region
    '+++++++++++++++++++++++++++++POLICY ENTRY++++++++++++++++++++++++++
    Private dtPolicyentry As DataTable
    ''' <summary>
    ''' Short string fields whose defaults are Nothing; in VB, the = operator treats Nothing and an
    ''' empty string as equal.
    ''' </summary>
    Private strDC As String
    Private strTrNo As String

    '+++++++++++++++++++++++++++++To store Dividend Details++++++++++++++++++++++++++
    Private dtDividend As DataTable
    '++++++++++++++++++++++++++++++++++++++++++TRAVEL ENTRY++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private blnImportPayentry As Boolean
    ''' <summary>
    ''' Nothing until assigned; code reading it must check for Nothing first.
    ''' </summary>
    Private dtTrvExp As DataTable
    '++++++++++++++++++++++++++++++++++++++++++ for Jv List++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private strAcNameforJv As String
    '++++++++++++++++++++++++++Used in function FillNarrationHistory ++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private strAccounts As String
    ''' <summary>
    ''' Public, so outside code sets it directly; it defaults to False.
    ''' </summary>
    Public blnACPayeeOnly As Boolean

    ''' <summary>
    ''' Public Doubles; a percentage kept as Double can hold fractions such as 2.5.
    ''' </summary>
    Public dblChangeAmount As Double
    Public dblChangePercent As Double
    Private blnKasarChanged As Boolean

#Region "For Edit Conflict CHECK PARTY ENTRY"
    ''' <summary>
    ''' An Integer total, so it tops out at 2,147,483,647 and can't hold fractional bags.
    ''' </summary>
    Private intTotalBagQty As Integer
#End Region


    Private strMasterName As String
    Private strMasterType As String
    ''' <summary>
    ''' strQry1 and strQry are separate query-text fields, so building one does not disturb the
    ''' other.
    ''' </summary>
    Private strQry1 As String
    Private dtBrDtl As DataTable
    Private strDeletedTrans As String

    Private strType As String
    Private strAC_Address1 As String
    Private strAC_Address2 As String
    Private strAC_City As String
    Private strAC_PinCode As String
    Private strAC_ContactPerson As String
    Private strAC_TelNos As String
    Private strAC_Fax As String
    Private strAC_Email As String
    ''' <summary>
    ''' Defaults to 0 until set, like every Integer id here.
    ''' </summary>
    Private intAC_PartyGroupID As Integer
    Private intAC_FMPlaceID As Integer
    Private strAC_CSTNo As String
    ''' <summary>
    ''' dtAC_CSTDate and dtAC_TINDate read DateTime.MinValue until assigned.
    ''' </summary>
    Private dtAC_CSTDate As Date
    Private strAC_TINNo As String
    Private dtAC_TINDate As Date
    Private strAC_TanNo As String
    Private strAC_ECCNo As String
    Private strAC_PanNo As String
    Private strAC_STaxNo As String
    ''' <summary>
    ''' An Integer day count; added to a Date with AddDays, 30 moves the date thirty days forward
    ''' and a negative value moves it back.
    ''' </summary>
    Private intAC_Credit_Days As Integer
    Private strAC_Aging As String
    Private intLoggedInCompanyId As Integer
    Private intLoggedInPeriodId As Integer
    Private strPaymentTerms As String
    Private strAlt_Address1 As String
    Private strAlt_Address2 As String
    Private strBank_Address As String
    Private strAlt_City As String
    Private dtAC_StDate As Date
    ''' <summary>
    ''' A Char, while constUpdateFlagYes and constUpdateFlagNo are one-character Strings; a
    ''' comparison between them needs a conversion, and the unset Char is ChrW(0), matching neither
    ''' constant.
    ''' </summary>
    Private ChrUpdateFlag As Char

    Private str_Bill_Prefix As String
    Private str_Ch_Head_No As String
    Private str_Name_OF_Goods As String
    ''' <summary>
    ''' Doubles; nothing here keeps them non-negative or within any range.
    ''' </summary>
    Private dblCrLimit As Double
    Private dblDiscount As Double
    Private strScheme As String
    Private blnIsOMS As Boolean
    Private strState As String
    Private strArea As String
    Private strContPerson1 As String
    Private strContPerson2 As String
    Private strContPerson3 As String
    ''' <summary>
    ''' Phone numbers stay Strings, so a leading plus sign or zero is kept where a numeric type
    ''' would drop it.
    ''' </summary>
    Private strCPMobileNo1 As String
    Private strCPMobileNo2 As String
    Private strCPMobileNo3 As String
    Private strSalesMan As String
    Private strTaxAc As String
    Private strAlt_PinCode As String
    Private strDispThro As String
    Private strDispThGST As String
    ''' <summary>
    ''' A Double, so it can hold fractions of a unit.
    ''' </summary>
    Private DBLDistance As Double
    Private StrServTaxRegNo As String
    Private StrServProvided As String
    Private strServiceUserName As String
    Private strServicePassword As String
    Private strExciseUserName As String
    Private strExcisePassword As String
    ''' <summary>
    ''' Char fields such as this one and chrReturnType, chrSSI and chrSaleType default to ChrW(0)
    ''' until assigned.
    ''' </summary>
    Private chrSerExciseType As Char
    Private chrReturnType As Char
    Private chrSSI As Char
    Private blnRevenue As Boolean
    Private strStateCode As String
    Private strudyam As String
    Private strAC_GSTINNo As String
    Private strTaxAc2 As String

    ''' <summary>
    ''' Three independent Booleans; no declaration links their values.
    ''' </summary>
    Private blnSummaryLedger As Boolean
    Private blnIsIndiSumm As Boolean
    Private blnAC_IsSummaryLedger As Boolean

    Private strQry As String
    Private strTemplateName As String
    Private blnMonthly As Boolean
    Private blnIsSchedule As Boolean
    Private strMemo As String
    Private blnIgnoreOpBal As Boolean
    Private blnShowDollarAmt As Boolean
    Private blnPrintReport As Boolean
    Private blnLastYr As Boolean
    Private blnShowWorkingCap As Boolean
    ''' <summary>
    ''' Decimal, unlike most amounts here, so it holds base-ten fractions exactly: 0.1 + 0.2 is
    ''' exactly 0.3.
    ''' </summary>
    Private numFinalAcsFYStart As Decimal
    Private strFinalAcsDepAcName As String
    Private blnAskAgingDtl As Boolean
    Private blnIsGroupChanged As Boolean
    Private blnSysDefine As Boolean

#Region "For Edit Conflict ADD ACCOUNT"
    ''' <summary>
    ''' Typed Double despite the prefix; percentages here keep fractions but with binary rounding.
    ''' </summary>
    Private decInterestRate As Double
    Private decOpBal As Double
    ''' <summary>
    ''' Day count as an Integer; its default 0 stands until a member sets it.
    ''' </summary>
    Private intInterestdays As Integer
    Private decDepreciation As Double
    Private decacperc As Double
    Private blnPosting As Boolean
    Private blnHidden As Boolean
    Private blnIsBank As Boolean
    Private blnCapitalAc As Boolean
    Private strInterestType As String
    Private intBankTempId As Integer
    Private strBankTempName As String
#End Region

#Region "For BankDetails"
    ''' <summary>
    ''' Kept as a Double, so a rate such as 7.5 keeps its fraction.
    ''' </summary>
    Private dblTDSPer As Double
    Private strTableName As String
    Private strToAcName As String
    Private strErrMsg As String
    Private strOrgName As String
    Private intOrderNo As Integer
    ''' <summary>
    ''' Short fields hold only -32,768 to 32,767; assigning 40,000 throws an OverflowException.
    ''' </summary>
    Private intScheduled As Short
    Private intSnapShot As Short
    Private intContDtl As Short
    Private intTaxDtl As Short
    Private intAgDtl As Short
    Private intFlatDtl As Short
#End Region

    Private strGroupName As String
    Private strRemarks As String
    Private strCoRangeCode As String
    Private strCoAcCode As String
    Private strServiceAcCode As String
    Private strGSTINNo As String
    ''' <summary>
    ''' A Double percentage; 18 and 18.0 are the same value here.
    ''' </summary>
    Private dblGSTPer As Double
    Private strCoCatgCode As String
    Private strCoECessCode As String
    Private strCoHCessCode As String
    Private strregaddr As String
    Private strauthhead As String
    Private dblauthamt As Double

    Private strTDSPerson As String
    Private strTDSDesig As String
    Private strBSRCode As String
    ''' <summary>
    ''' Public path string callers can set; nothing checks that the folder exists.
    ''' </summary>
    Public strBackupPath As String
    ''' <summary>
    ''' Paired with blnIsBirthDate, which can mark whether this date holds a real value rather than
    ''' DateTime.MinValue.
    ''' </summary>
    Private dtpBirtDate As Date
    Private strCountry As String
    ''' <summary>
    ''' Defaults to False until set.
    ''' </summary>
    Private IsNri As Boolean
    Private strPan As String
    Private strCircle As String
    Private strEccNo As String

    Private strTDSAcNo As String
    Private strTDSPersonDesg As String
    Private strTDSPersonName As String
    Private strTDSBankName As String

    Private strExpAuthPerson As String
    Private strExpAuthDesg As String
    Private strExpAuthAddress As String

    ''' <summary>
    ''' Two fixed sets of bank fields, so a third bank would need new fields.
    ''' </summary>
    Private strBank1 As String
    Private strBank1Address As String
    Private strBank1PayTerms As String
    Private strBank2 As String
    Private strBank2Address As String
    Private strBank2PayTerms As String

    Private strIECode As String
    Private strRBICode As String
    Private strDepbCode As String
    Private strRCMC As String
    Private strCoDrugLic1 As String
    Private strCoDrugLic2 As String
    Private blnMarketing As Boolean
    ''' <summary>
    ''' Doubles, while intSurcharPer, intCessPer and intTDSPer further down are Integers; the same
    ''' kind of rate can keep a fraction in one field and lose it in the other.
    ''' </summary>
    Private dblTDSSurChargePer As Double
    Private dblTDSCessPer As Double
    Private blnInventory As Boolean
    Private strGroupCos As String
    Private dblSCAmt As Double
    Private strSCAcHead As String
    Private strGreetings As String
    Private strCity As String
    Private strPinCode As String
    Private blnActive_Status As Boolean
    Private strTelephone As String
    Private strVATNO As String
    Private strCSTNO As String
    Private blnIsBirthDate As Boolean
    ''' <summary>
    ''' Defaults to 0 until assigned.
    ''' </summary>
    Private intImportCoId As Integer
    Private blnIsExcise As Boolean
    Private strServiceTaxNo As String
    Private strEccCodeNo As String
    Private strDivisions As String
    Private strRegn As String
    Private strRangeNo As String
    Private strCommissionrate As String
    Private strPLACurrent As String
    ''' <summary>
    ''' Running balances kept as Doubles, so repeated additions can drift by small binary rounding
    ''' amounts.
    ''' </summary>
    Private dblRG23II As Double
    Private dblPLAOpBal As Double
    Private dblRG23IIAddlEx As Double
    Private dblRG23IICess As Double
    Private dblRG23IIHSECess As Double
    Private strMfgrsOf As String
    Private strCo_Place As String
    Private strSTExempt As String
    Private strTerms1 As String
    Private strTerms2 As String
    Private strTinNo As String
    Private strPersonName As String
    ''' <summary>
    ''' intBankID and intBank_Id are separate Integers with no link between them.
    ''' </summary>
    Private intBankID As Integer
    Private strITRBankName As String
    Private strBranchName As String
    Private strIFSCCode As String
    Private strAccountType As String
    Private strAccountNumber As String
    Private blnIsRefundAccount As Boolean

    Private strDocType As String
    Private blnCommonNarr As Boolean
    Private blnLogin As Boolean
    Private strNarrMode As String
    Private blnAllowpost As Boolean
    Private blnWarnOnNag As Boolean
    Private blnTakeVoucher As Boolean
    Private blnShowLedger As Boolean
    Private blnPrintVoucher As Boolean
    ''' <summary>
    ''' Typed String despite its prefix, so it holds text rather than a checked state.
    ''' </summary>
    Private rbtLetterHead As String
    Private strTypeOfSupp As String
    Private strPartyEccNo As String
    Private strbillprefix As String
    Private strTan As String
    Private intGrpId As Integer
    Private strDocThro As String
    Private strDocAddress As String

    Private strPartHead As String
    Private strSName As String
    Private strGstcountry As String
    Private strGstcurr As String
    Private strbillingPlan As String
    ''' <summary>
    ''' A Double rate defaulting to 0.
    ''' </summary>
    Private dblMRate As Double
    Private strdivision As String
    Private strRange As String

    Private dtDelRow As DataTable
    Private strRangeName As String
    Private strDRType As String
    Private intOrdNo As Integer
    ''' <summary>
    ''' dtpPrevSTDate and dtpPrevEDDate hold an earlier range beside the current one; nothing orders
    ''' them.
    ''' </summary>
    Private dtpPrevSTDate As Date
    Private dtpPrevEDDate As Date
    Private strPrevType As String
    Private dtDR As DataTable
#Region "For BackUP Report"
    Private strReportName As String
    Private strPageName As String
    Private strSize As String
#End Region
#Region "For SSL"
    Private blnIsSSL As Boolean
#End Region
    '+++++++++++++++++++ Appropriation ++++++++++++++++++++++
    Private strUserMasterId As String
    Private strDesignation As String
    Private strRole As String
    ''' <summary>
    ''' dateExpiry can't be Nothing, so blnExpiry is what can say whether it applies.
    ''' </summary>
    Private dateExpiry As Date
    Private blnExpiry As Boolean
    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Private dtUserAccess As DataTable
    Private stremailpass As String
    '+++++++++++++ For sign Grid ++++++++++++++++++++++
    Private arrCom() As String
    ''' <summary>
    ''' Eleven separate strings (ten numbered plus strSignTextImg) rather than an array, so each is
    ''' read and written by name.
    ''' </summary>
    Private strSignText1 As String
    Private strSignText2 As String
    Private strSignText3 As String
    Private strSignText4 As String
    Private strSignText5 As String
    Private strSignTextImg As String
    Private strSignText6 As String
    Private strSignText7 As String
    Private strSignText8 As String
    Private strSignText9 As String
    Private strSignText10 As String
    ' ++++++++++++++++++++++++++ FOR policy Entry +++++++++++++++++++++
    Private strPoNo As String
    ''' <summary>
    ''' dateMaturity, datePolicy and dateDueDate all default to DateTime.MinValue; nothing here
    ''' orders them.
    ''' </summary>
    Private dateMaturity As Date
    Private datePolicy As Date
    Private dbBal As Double
    Private strNominee As String
    Private strPeriodicity As String
    ''' <summary>
    ''' Doubles despite the dlb prefix, defaulting to 0.
    ''' </summary>
    Private dlbPremium As Double
    Private dateDueDate As Date
    Private dlbRecdBack As Double
    ''' <summary>
    ''' An Integer count, so a value such as 2.5 can't be held.
    ''' </summary>
    Private intreminderbefore As Integer
#Region "picks the values for selective lock"
    ''' <summary>
    ''' Both tables are Nothing until assigned.
    ''' </summary>
    Private dtpolicyReminder As DataTable
    Private dtSelectiveLock As DataTable
#End Region
    '  +++++++++++++++++ To pick values from zoom in party for account selection ++++++++++++++++++++++++++++++++++++++++++++++++
    Private strMeneTag As String
#Region "For Shares entry"
    Private blnShh_IsOp As Boolean
    Private strShh_TRHTransNo As String
    Private strShh_ScriptName As String
    Private strShh_OppScriptName As String
    Private strShh_OfferType As String
    Private dtShh_Trans As Date
    Private dtShh_Deal As Date
    Private strShh_IssueType As String
    Private strShh_PS As String
    ''' <summary>
    ''' dblShh_Qty is a Double while intShh_RefundQty is an Integer, so a quantity of 2.5 fits here
    ''' but assigned to the refund field under Option Strict Off becomes 2, since VB rounds halves
    ''' to even.
    ''' </summary>
    Private dblShh_Qty As Double
    Private strShh_Remarks As String
    Private dblShh_Rate As Double
    Private dblShh_Amount As Double
    Private intShh_RefundQty As Integer
    Private dblShh_RefundAmt As Double
    Private blnShh_Allotted As Boolean
    ''' <summary>
    ''' Both dates default to DateTime.MinValue; with no flag beside them, that value is what an
    ''' unset date looks like.
    ''' </summary>
    Private dtShh_RePurchaseDt As Date
    Private dtShh_MaturityDt As Date
    Private strShh_RefTransNo As String
    Private strShh_SettNo As String
    Private strShh_BrokerName As String
    Private strShh_LyingWith As String
    Private strShh_PledgedWith As String
    Private strShh_BillNo As String
    Private strShh_DPName As String
    Private strDraccount As String
    Private strCraccount As String
    Private strShh_AccountHead As String
    ''' <summary>
    ''' Each DataTable field is a separate reference, Nothing until assigned.
    ''' </summary>
    Private dtShh_GainLoss As DataTable
    Private strShh_LedgerAccount As String
    Private dtShh_PaymentDT As DataTable
    Private dtEdit_transNO As DataTable
    Private strShh_IB As String
#End Region

    Private blnaddoninv As Boolean
    Private strGrpName As String

    Private dtAccountDetails As DataTable
    Private dtGroupDetails As DataTable
    ''' <summary>
    ''' Company-group and sub-company ids as Integers defaulting to 0.
    ''' </summary>
    Private intGrpCoId As Integer
    Private intSGrpCoId As Integer
    Private intSCoId As Integer
    Private strusername As String
    Private strLog As String
    Private stradmin As String
    Private strty As String
    Private strentity As String
    Private intDMID As Integer
    Private strinitial As String
    '++++++++++++++++++++++++++++For Delete Company Data++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private blnIsNewDB As Boolean

    Private blnsummary As Boolean
    Private strGroupBy As String
    Private strfrmtype As String
    Private dtDateRange As DataTable
    ''' <summary>
    ''' Declared with no As clause, so it is typed Object and its members are resolved late, at run
    ''' time.
    ''' </summary>
    Private dtLastDates
    Private blnNetBalance As Boolean
    Private intLoggedId As Integer

    Private strProjectDesignation As String
    ''' <summary>
    ''' A Double rate, so fractional rates are kept.
    ''' </summary>
    Private dblRatePerHour As Double

#Region "To pick DCG values"

    Private strDcg_ScriptName As String
    ''' <summary>
    ''' intDcg_Qty is an Integer while dblShh_Qty above is a Double, so a fractional quantity loses
    ''' its fraction when moved into this field.
    ''' </summary>
    Private intDcg_Qty As Integer
    ''' <summary>
    ''' DateTime and Date are the same type in VB, so these two compare directly with the Date
    ''' fields.
    ''' </summary>
    Private Dcg_PurDatedt As DateTime
    Private Dcg_SoldDatedt As DateTime
    Private dblDcg_Purrt As Double
    Private dblDcg_Salertdt As Double
    Private dblDcg_Puramt As Double
    Private dblDcg_Saleamt As Double
    Private dblDcg_CapGain As Double
    Private strDcg_LotNo As String
    Private strDcg_ShTransNo As String
    Private strDcg_AccountHead As String
    Private dtCapgain As DataTable
#End Region

    ''' <summary>
    ''' Whole-number percentages: assigning 2.5 rounds to 2 and 3.5 rounds to 4, because VB rounds
    ''' halves to the nearest even Integer.
    ''' </summary>
    Private intSurcharPer As Integer
    Private intCessPer As Integer
    Private intTDSPer As Integer
    ''' <summary>
    ''' An Integer defaulting to 0; in VB, Integer \ 0 throws DivideByZeroException, while Integer /
    ''' 0 yields a Double Infinity or NaN.
    ''' </summary>
    Private intDivideBy As Integer
    Private dblInterest As Double
    ''' <summary>
    ''' A plain Integer code with no enum, so any Integer value can be stored.
    ''' </summary>
    Private intCalType As Integer
    Private strInterestAc As String

    Private strIntTDSAc As String
    Private dtInterestAC As DataTable
    Private dtIntACforTDS As DataTable
    Private dtpIntdate As Date
#Region "Search criteria save values"
    ''' <summary>
    ''' Independent Booleans, all False until set.
    ''' </summary>
    Private blnShowCurbal As Boolean
    Private blnNetAmtFirstInput As Boolean
    Private blnWarnNegBal As Boolean
    Private blnCrDr As Boolean
    Private blnPostDated As Boolean
    Private blnNarrCoPeriodWise As Boolean
    Private blnComNarr As Boolean
    Private blnNarr As Boolean
    Private blnWithdrawals As Boolean
    Private blnDeposit As Boolean
#End Region

    ''' <summary>
    ''' An Integer index defaulting to 0, which is also the first position of a zero-based list.
    ''' </summary>
    Private intStartIndex As Integer
    Private dtScriptBSE As DataTable
    ''' <summary>
    ''' A field of this same class type; it is Nothing until assigned, and it refers to a separate
    ''' instance with its own copy of every field declared here.
    ''' </summary>
    Private clsdl As clsDataLayer
    Private dtTemp As DataTable
    ''' <summary>
    ''' An Integer rather than a Date.
    ''' </summary>
    Private intdtDate As Integer
    Private strCapCriteriaforDtl As String

    Private blnIsFinalACWise As Boolean
    Private blnTreegrid As Boolean
    Private blnWithint As Boolean
    '+++++++++++++++++++++++++++for Group Company+++++++++++++++++++++++++++++++++++++++++++++++
    Public blnShowNetAmtForGrpEntry As Boolean
    Public blnentrywiseNetAmt As Boolean
#Region "for market rate"
    Private blnShowourscript As Boolean
    Private dtpratedate As Date
    Private dtMarketRateDetails As DataTable
    ''' <summary>
    ''' Day count as an Integer.
    ''' </summary>
    Private intdays As Integer
#End Region
    Private strMarketRateReportType As String

#Region "for report criteria"
    Private blnLotwise As Boolean
    ''' <summary>
    ''' Integer codes with no enum, so any Integer value is accepted.
    ''' </summary>
    Private intSummary As Integer
    Private intRepType As Integer
    Private intHoldingType As Integer
    Private blnOp As Boolean
    ''' <summary>
    ''' A Double threshold defaulting to 0.
    ''' </summary>
    Private dlbinvabove As Double

#End Region
    Private blnForPrintRep As Boolean
    Private blnfornavnew As Boolean
    Private blnUS88 As Boolean
    Private blnIgnoreZero As Boolean
    Private strFromEmail As String
    Private strToEmail As String
    Private strSubject As String
    Private strBodySummary As String
    ''' <summary>
    ''' An array of strings, Nothing until created; indexing it before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Private ArrEmailid() As String
    Private strMonth As String
    Private strFilter As String
    Private intLevel As Integer
    Private strComName As String
    Private strComShortName As String
    Private strAccess As String
    Private strScript As String

    Private dttemplate As DataTable
    ''' <summary>
    ''' Single-valued fields, so they describe one column at a time; a second column's values
    ''' replace the first.
    ''' </summary>
    Private intcolwidth As Integer
    Private blnwrap As Boolean
    Private strcolname As String
    Private intdisindex As Integer
    Private blnvisible As Boolean
    Private strcaption As String

    Private intTempId As Integer
    Private blnDefault As Boolean
    Private strRepname As String
    Private strTemplate As String
    Private blnOrientation As Boolean
    Private blnSysde As Boolean
    Private strpapaersize As String
    Private strRepTitle As String
    Private strUTempName As String
    ''' <summary>
    ''' Versions held as text compare character by character: "10" sorts before "9", so numeric
    ''' order needs parsing first.
    ''' </summary>
    Private strDataVersion As String
    Private strExeVersion As String
    Private strLedAcc As String
    Private dtTDSEntry As DataTable
    Private blnGJV As Boolean
    Private dtplogindate As Date
    Private strcoid As String
    Private strjoin1 As String
    Private strjoin As String
    Private strFinalCriteria As String
    Private blnIsCompanyId As Boolean
    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Private dtMasterTables As DataTable
    Private strfromdb As String
    Private strtodb As String
    Private strcoln As String
    Private strsetCol As String
    Private dtUpdatemastertbl As DataTable
    Private strpid As String
    Private strcri1 As String
    Private strcri2 As String
    Private strfieldname As String
    Private strtypecode As String
    Private blnisCompany As Boolean
    Private strcompanydb As String
    ''' <summary>
    ''' Public Boolean defaulting to False.
    ''' </summary>
    Public blnScript As Boolean
    Private strCompanyNames As String
    ''' <summary>
    ''' A year-end date held as a String, so it carries no date checks until parsed.
    ''' </summary>
    Private strNewYrEndDate As String
    Private dtEx As DataTable
    Private dtACName As DataTable
    ''' <summary>
    ''' Defaults to 0, as does every Integer id here.
    ''' </summary>
    Private intSourceComId As Integer
    Private strSourceDBName As String
    '++++++++++++++++++++++++++++++++++++++++For Bank Dtl Entry+++++++++++++++++++++++++++++++++++++++++++++
    Private strTrade_SettNo As String
    Private strTrade_BillNo As String
    ''' <summary>
    ''' Gain and loss are kept as separate Doubles rather than one signed figure.
    ''' </summary>
    Private dblTrade_TradingGain As Double
    Private dblTrade_TradingLoss As Double
    Private strBroker As String
    Private strBrokerhHD As String
    Private dblGainLoss As Double
    Private strTradingGL As String
    Private dtTax As DataTable

    Private strDeleted As String
    Private strUsedLot As String
    Private strUsedScript As String
    Private dtBrokerbill As DataTable
    Private dtScriptMapping As DataTable

    ''' <summary>
    ''' Four sale/purchase pairs kept as Doubles, each defaulting to 0.
    ''' </summary>
    Private dbl_TradingSales As Double
    Private dbl_TradingPurchase As Double
    Private dbl_CurrencySales As Double
    Private dbl_CurrencyPurchase As Double
    Private dbl_CommoditySales As Double
    Private dbl_CommodityPurchase As Double
    Private dbl_FOSales As Double
    Private dbl_FOPurchase As Double
    Private str_currencySpecAccount As String
    Private str_CommoditySpecAccount As String
    Private str_FoSpecAccount As String
    ''' <summary>
    ''' Independent Booleans, False until set.
    ''' </summary>
    Private blnAllPerson As Boolean
    Private blnAllBroker As Boolean
    Private blnEquityMaster As Boolean
    Private strBrokerName As String
    Private strMenuTag As String
    Private strInstance As String
    '++++++++++++++++++++++++++++++++++++++++For TAG MAPPING+++++++++++++++++++++++++++++++++++++++++++++++++++
    Private dtRSD As DataTable
    Private dtMapping As DataTable
    Private strPS As String
    Private strDT As String
    Private dtPosition As DataTable
#Region "for epson printing"
    Private intCDId As Integer
    Private intBank_Id As Integer
    ''' <summary>
    ''' Typed Double despite the int prefix, so measurements keep their fractions.
    ''' </summary>
    Private intChqHeight As Double
    Private intChqWidth As Double
    Private intRulerHeight As Double
    Private intRulerWidth As Double
#End Region
    Private strSignName As String
    Private strSignDesig As String
    Private dtTemplateData As DataTable
    ''' <summary>
    ''' Public path strings callers can set; nothing here checks them.
    ''' </summary>
    Public strDataPath As String
    Public strLogPath As String
    Private dtTStartDate As Date
    Private dtTEndDate As Date
    ''' <summary>
    ''' A public Date and a public DataTable; the table is Nothing until a caller or member assigns
    ''' one.
    ''' </summary>
    Public dtdate As Date
    Public dtbudget As DataTable
    Private strBudgetName As String
    Private blnIsLast As Boolean
    ''' <summary>
    ''' Integers with no range check; if passed to VB's DateSerial, a month of 13 rolls into January
    ''' of the next year.
    ''' </summary>
    Private intTOMonth As Integer
    Private intFromMonth As Integer
    Private strMainCostCenter As String
    Private strSubCostcenter As String
    Private strCostCenter As String
    Private strSerial As String
    Private strKey As String
    Private strdsc As String
    Private Li_Name As String
    Private Li_Address As String
    Private Li_Phone As String
    Private Li_Email As String
    Private Li_website As String
    Private Li_currentVersion As String
    ''' <summary>
    ''' A Date, defaulting to DateTime.MinValue.
    ''' </summary>
    Private Li_updateDate As Date
    Private intTrackId As Integer
    Private intCategoryID As Integer
    Private strTitle As String
    Private strCatetgory As String
    Private strSubCatetgory As String
    Private dtpdate As Date
    Private strFileName As String

    'GST
    Private strOrg_Prefix As String
    Private dblExcisePer As Double
    Private dblDiscPer As Double
    Private strCurrent_Prefix As String
    ''' <summary>
    ''' An Integer defaulting to 0.
    ''' </summary>
    Private intNo As Integer

    Private blnCashRecd As Boolean
    Private strCashTransNo As String
    Private strCashAc As String
    Private strCompany As String
    Private strOrgTransNo As String
    ''' <summary>
    ''' Three DataTables, each Nothing until assigned.
    ''' </summary>
    Private DtRollDetails As DataTable
    Private DtItemDetails As DataTable
    Private DtOrderDetails As DataTable
    Private strItemType As String
    Private strJobType As String
    Private strLRNO As String
    ''' <summary>
    ''' dtLRDate can't be Nothing, so the public isLrDateChecked flag is what can mark whether it is
    ''' meaningful.
    ''' </summary>
    Private dtLRDate As Date
    Private strVehNo As String
    ''' <summary>
    ''' A time held as a Double, not as a Date or TimeSpan.
    ''' </summary>
    Private dblIssueTime As Double
    Private strDespThrou As String
    Private strFrieghtDetails As String
    Private strAgainstFormNo As String
    Private strExciseHead As String
    Private strTaxHead As String
    Private strPreTaxHead As String
    Private strProTaxHead As String
    ''' <summary>
    ''' Two tax amounts held in separate fields rather than a table.
    ''' </summary>
    Private dblTaxAmt1 As Double
    Private dblTaxAmt2 As Double
    Private strReason As String
    Private strBelongsTo As String
    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Private blnIsSupplyPreGST As Boolean
    Private strRefInvNo As String
    Private dtRefInvDate As Date

    Private dblExciseAmt As Double
    Private dblCessAmt As Double
    Private dblHECessAmt As Double
    Private dblPreTaxAmt As Double
    Private dblProTaxAmt As Double
    Private dblTaxAmt As Double
    ''' <summary>
    ''' A Double amount defaulting to 0.
    ''' </summary>
    Private dblKasarAmt As Double

    Private DtGRNDetails As DataTable
    ''' <summary>
    ''' Several numbers held in one String, so splitting them is up to the code that reads it.
    ''' </summary>
    Private strGRNNos As String
    Private strBillNo As String
    Private strSalesHead As String
    Private dblHdrAmt As Double
    Private dtTaxDltDt As DataTable

    ''' <summary>
    ''' dblPrevAmt and dblPrevAmount are separate Doubles; setting one leaves the other unchanged.
    ''' </summary>
    Private dblPrevAmt As Double

    ' for due date
    Private dtDueDateInvoice As Integer
    Private dtBillDate As String
    Private dtCreditedDate As Date

    ''' <summary>
    ''' Public flag defaulting to False, which leaves dtLRDate marked as unset.
    ''' </summary>
    Public isLrDateChecked As Boolean

#Region "for Edit conflict"

    Private strPreTaxDRCR As String
    Private strProTaxDRCR As String

    ''' <summary>
    ''' Doubles, so percentages keep fractions.
    ''' </summary>
    Private dblPretaxPer As Double
    Private dblProtaxPer As Double
    Private strKasarHead As String
    Private strKasarDRCR As String

    ''' <summary>
    ''' pbstrCompany and strCompany are separate strings.
    ''' </summary>
    Private pbstrCompany As String
    Private strEx_GpNo As String
    ''' <summary>
    ''' Excise figures as Doubles, each defaulting to 0.
    ''' </summary>
    Private dblEx_Basic As Double
    Private dblEx_BedPerc As Double
    Private dblEx_Bed As Double
    Private dblEx_CessPerc As Double
    Private dblEx_Cess As Double
    Private dblEx_HseCessPerc As Double
    Private dblEX_HseCess As Double
    Private dblEx_OthDuty As Double
    Private strEx_Particulars As String
    Private strEx_CHSHNo As String

#End Region

    ''' <summary>
    ''' Nothing here orders the two dates; both default to DateTime.MinValue.
    ''' </summary>
    Private dtpBillSDate As Date
    Private dtpBillEDate As Date
#Region "for traces vai and rcm work"
    ''' <summary>
    ''' Rate and tax figures as Doubles.
    ''' </summary>
    Private dblRate As Double
    Private dblRNetAmt As Double
    Private dblRServTax As Double
    Private dblRCess As Double
    Private dblRKKCess As Double
    Private dblProfNetAmt As Double
    Private dblProfServTax As Double
    Private dblProfCess As Double
    Private dblProfKKCess As Double
#End Region
    Private strChqNo As String
    Private blnRegularBill As Boolean
    Private blnBillUnderReverseCal As Boolean

    Private blnEligibleForCredit As Boolean
    Private strEligibility As String

    Private strGSTCategory As String

    ''' <summary>
    ''' strOldReminderUser and strNewReminderUser let two user values be held at once.
    ''' </summary>
    Private strOldReminderUser As String ' For reminder entry
    Private strNewReminderUser As String
    Private intReminderUserId As Integer
    Private dtpRmDate As Date
    ''' <summary>
    ''' Integer day and hour counts with no range limits.
    ''' </summary>
    Private intRMDays As Integer
    Private strreminder As String
    Private intRmId As Integer
    Private strReminderUser As String
    Private strReminderRole As String
    Private intRMHours As Integer

    ''' <summary>
    ''' A String priority, while intPriority in the queue fields is an Integer; the two are not
    ''' linked.
    ''' </summary>
    Private strPriority As String
    Private strAssignTo As String
    Private blnClosed As Boolean
    Private strClosedRemark As String
    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Private dtReminder As DataTable
    Private intRMTime As Integer
    Private strUserMobNo As String
    Private strFinYear As String
    Private strOrdTransNo As String
    Private strDisp_Thru As String
    Private strTakenBy As String
    Private strGodown As String
    Private blnInsurance As Boolean
    Private strDiscountName As String
    Private strAddlDiscountName As String
    Private dblDiscountAmt As Double
    Private dblAddlDiscountAmt As Double
    Private dblAddlDiscPer As Double
    Private dblFinalAmount As Double
    Private chrSaleType As Char
    Private strOrderNo As String
    Private strChallanNo As String
    ''' <summary>
    ''' strChallanDt is typed Date despite the prefix, and strChallandate is a String; the two can
    ''' hold different values.
    ''' </summary>
    Private strChallanDt As Date
    Private strChallandate As String


    Private dtOrderDate As Date
    Private strItemName As String
    Private dblNetAmt As Double

    ''' <summary>
    ''' A separate company id Integer, defaulting to 0.
    ''' </summary>
    Private intCoId As Integer
    Private strUnadjusted As String
    Private strRollNo As String
    Private strUnit As String
    ''' <summary>
    ''' If passed to Math.Round as the digits argument, it must lie between 0 and 15 or an
    ''' ArgumentOutOfRangeException is thrown.
    ''' </summary>
    Private intDecimalPoints As Integer
    ''' <summary>
    ''' Three independent Doubles; nothing here keeps the minimum at or below the reorder level or
    ''' the maximum.
    ''' </summary>
    Private dblMinLevel As Double
    Private dblMaxLevel As Double
    Private dblReOrderLevel As Double
    Private blnInventoryReq As Boolean

    'Pending Order
    Private dblSTDWt As Double
    Private dblScrapWt As Double
    Private blnRatePerThousand As Boolean
    Private dblCoreWt As Double
    Private blnDiscAppl As Boolean
    Private strPerson As String
    ''' <summary>
    ''' An Integer, while dblMinLevel above is a Double.
    ''' </summary>
    Private intMinStock As Integer
    Private blnIsOmsAppl As Boolean

    Private dblWt As Double
    Private dblDP As Double
    Private dblMRP As Double
    ''' <summary>
    ''' An Integer with no range check.
    ''' </summary>
    Private intRatePer As Integer
    ''' <summary>
    ''' Five separate strings rather than an array.
    ''' </summary>
    Private strZip1 As String
    Private strZip2 As String
    Private strZip3 As String
    Private strZip4 As String
    Private strZip5 As String
    Private blnIsDiscontinued As Boolean
    Private strItemGroupName As String
    Private blnIsCatalog As Boolean
    ''' <summary>
    ''' dblOpBal and decOpBal are separate Doubles; one does not follow the other.
    ''' </summary>
    Private dblOpBal As Double
    Private dblBasic_IM As Double
    ''' <summary>
    ''' A String, so leading zeros in a code are kept.
    ''' </summary>
    Private strHSNCode As String
    Private dblGpPercent As Double

    Private blnIsOverAllDue As Boolean
    Private strAsPer As String
    Private dtSumm As DataTable

    Private blnIsPostDateOS As Boolean
    Private blnIsReminder As Boolean
    Private blnIsMultComForOSStmt As Boolean

    ''' <summary>
    ''' Defaults to Nothing until set.
    ''' </summary>
    Private StrTRFormNo As String

    ' Mile Stone Entry
    Private dtPending As DataTable

    Private blnDeduct As Boolean
    Private blnShowPer As Boolean
    Private blnInclExp As Boolean
    Private blnISNSV As Boolean
    Private blnShowAllGodown As Boolean
    Private blnISAcPartyWise As Boolean
    ''' <summary>
    ''' Both tables are Nothing until assigned.
    ''' </summary>
    Private dtMenulist As DataTable
    Private intmid As Integer
    Private dtTempMenulist As DataTable

    Private dtTaxMapping As DataTable
    Private dtimportOpShrHold As DataTable
    '' for check excise detail ''

    Private strPartyExcise As String
    Private strOrder As String ' for main voucher report
    Private strGrpTransNo As String

    ' For returnable gate pass
    Private strChapterHead As String
    ''' <summary>
    ''' Doubles defaulting to 0.
    ''' </summary>
    Private dblTaxableAmt As Double
    Private dtPackingBreakup As DataTable
    Private dblPreExciseAmt As Double
    Private dblPreExcisePer As Double
    Private strPreExciseHead As String
    Private strPrefixEntryNo As String
    Private strInvoiceNo As String

    ''' <summary>
    ''' A Double area figure.
    ''' </summary>
    Private dblAreaSFT As Double
    Private strReasonGroup As String
    ' For Knockoff Report 
    Private strParamCHHeadNo As String
    Private strParamNameOfGoods As String
    Private blnIsMain As Boolean

    'GST
    Private strOpStock As String
    Private strClStock As String
    Private strStockInHand As String
    Private strDoWhat As String

    Private dtSalesAll As DataTable
    ''' <summary>
    ''' Typed Integer though used as a flag-like value, so it can carry more than two states.
    ''' </summary>
    Private intOnlyEmail As Integer

    ' Label Printing
    Private intqty1 As Integer
    Private intqty2 As Integer
    Private intqty3 As Integer
    Private intLbl1 As Integer
    Private intLbl2 As Integer
    Private intLbl3 As Integer
    Private strSubItemName As String
    Private strLbAddress As String
    Private strLbCompany As String
    Private strLbCCTel As String
    Private strLbCCEmail As String
    ''' <summary>
    ''' Margins as Doubles, so fractional sizes are kept.
    ''' </summary>
    Private dblLbTMargin As Double
    Private dblLbBMargin As Double
    Private dblLbRTMargin As Double
    Private dblLbLtMargin As Double
    Private dblLbSpace As Double
    Private dblLbSpaceRows As Double
    Private strLbImportedon As String
    Private strLbLine1 As String
    Private strLbLine2 As String
    Private strLbLine3 As String
    Private strLbPkdOn As String
    Private strLabelType As String
    Private blnCertRecd As Boolean
#Region "TDS Certificate"
    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Private dtTDSCert As DataTable
    Private StrDgvName As String
    Private StrSortOrder As String
    Private StrRptType As String
#End Region
#Region "To add the KKC in purchase bill entry"
    Private strKKCessHead As String
    ''' <summary>
    ''' Doubles, so percentages keep fractions.
    ''' </summary>
    Private dblKKCessPer As Double
    Private dblKKCessAmt As Double
    Private strCessAccount As String
    Private strHECessAccount As String
    Private dblHCessPer As Double
#End Region
    Private strAC_M_Q_S_Y As String
    Private strPrevYrDatabase As String
    Private strTaxHead2 As String
    Private dblTax1Per As Double
    Private dblTax2Per As Double
    ''' <summary>
    ''' Defaults to False, and dtGSTCutoffdate defaults to DateTime.MinValue.
    ''' </summary>
    Private blnIsGST As Boolean
    Private dtGSTCutoffdate As Date

    Private blnAsPerBilling As Boolean
    '' Service Challan
    Private dtSChallanDtl As DataTable
    Private strSAddEdit As String
    Private strSChallan As String
    ''' <summary>
    ''' strSOldChallan sits beside strSChallan so an earlier number can be held while the current
    ''' one changes.
    ''' </summary>
    Private strSOldChallan As String
    Private dtpSChDate As Date
    Private strSDrawnBank As String
    Private strSChqNo As String
    Private dtpSChqDate As Date
    ''' <summary>
    ''' Doubles, each defaulting to 0.
    ''' </summary>
    Private dblSPaidAmt As Double
    Private dblSPayableAmt As Double
    Private dblSServTax As Double
    Private dblSCess As Double
    Private dblSHCess As Double

    Private stracCriteria As String

    Private dblBurningLoss As Double
    Private strItem As String
    Private intRType As Integer
    ''' <summary>
    ''' Both declared with no As clause, so both are typed Object and resolved late at run time.
    ''' </summary>
    Private strMonthNames
    Private intDocuID
    Private strSubReportType As String

    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Private Dt_Opening As DataTable

    'SMS
#Region "for Queue"
    Private strQueMsg As String
    Private strQueTo As String
    Private blnQueStatus As Boolean
    ''' <summary>
    ''' Dates defaulting to DateTime.MinValue, while intQueOut is typed Double despite its prefix.
    ''' </summary>
    Private dtQueIn As Date
    Private dtQueOut As Date
    Private intQueOut As Double
    Private strQueFailedMsg As String
    Private intMessageType As Integer
    Private blnQueSent As Boolean
    ''' <summary>
    ''' The Boolean and the path are separate; nothing here keeps the path set when the Boolean is
    ''' True.
    ''' </summary>
    Private blnQueHasAtt As Boolean
    Private strQueAttchPath As String
    Private intPriority As Integer
    Private strWorkstation As String
    ''' <summary>
    ''' An Integer count defaulting to 0.
    ''' </summary>
    Private intRetry As Integer
    Private intRef As Integer

    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Private dTable As DataTable
#End Region
    ''' <summary>
    ''' DateEndDate, dtCheEndDate and dtCheStartDate all default to DateTime.MinValue.
    ''' </summary>
    Private DateEndDate As Date
    Private dtCheEndDate As Date
    Private dtCheStartDate As Date

    '+++++++++++++++++++++++++++++AttendanceJournal+++++++++++++++++++++++++++++++++++++++++
#Region "AttendanceJournal"
    Private strImagePath As String
    Private strLogoPath As String
    Private strqrPath As String
    Private strLogoImg As String
    Private strLetterHeadimg As String
    Private strFirstName As String
    Private strMiddleName As String
    Private strLastName As String
    Private strSchoolName As String
    Private strClass As String
    Private strUniversity As String
    ''' <summary>
    ''' Typed Date despite the dbl prefix, as are the tuition and activity From/To fields below.
    ''' </summary>
    Private dblSchFrom As Date
    Private dblSchTimingTo As Date
    Private strWeeklyOff As String
    ''' <summary>
    ''' Counts are Integers, but the points fields are Doubles, so a score such as 3.5 keeps its
    ''' half.
    ''' </summary>
    Private intChessSince As Integer
    Private intInterNationalPlayed As Integer
    Private intInterNationalPoints As Double
    Private intNationalPlayed As Integer
    Private intNationalPoints As Double
    Private intStatePlayed As Integer
    Private intStatePoints As Double
    Private intDistrictPlayed As Integer
    Private intDistrictPoints As Double
    Private intInterSchPlayed As Integer
    Private intInterSchPoints As Double
    Private intLocalPlayed As Integer
    Private intLocalPoints As Double
    ''' <summary>
    ''' An Integer rating defaulting to 0.
    ''' </summary>
    Private intFideRating As Integer
    Private strFideId As String

    ''' <summary>
    ''' The Boolean and the detail strings are independent; nothing here clears the details when it
    ''' is False.
    ''' </summary>
    Private blnIsTuition As Boolean
    Private strTuitiondtls As String
    Private strTuitionSchedule As String
    Private dblTuitionFrm As Date
    Private dblTuitionTo As Date

    Private blnIsExtraAct As Boolean
    Private strActivitydtls As String
    Private strActivitySchedule As String
    Private dblActivityFrm As Date
    Private dblActivityTo As Date

    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Private blnIsTransportFac As Boolean
    Private strPickUpAddr As String

    Private dtpConfirmDate As Date


    Private strCentre As String
    ''' <summary>
    ''' Nothing here keeps intAgeFrm at or below intAgeTo.
    ''' </summary>
    Private intAgeFrm As Integer
    Private intAgeTo As Integer
#End Region
    Private dtExciseService As DataTable
    Private strTrackingUserId As String
    ''' <summary>
    ''' Typed Char despite the str prefix, so it holds a single character and defaults to ChrW(0).
    ''' </summary>
    Private strServiceExcise As Char
    Private blnMultiUser As Boolean
    ''' <summary>
    ''' Defaults to DateTime.MinValue.
    ''' </summary>
    Private dtpLoginWebsiteDate As Date
    Private intVisitId As Integer
    Private dtVisitDate As Date
    Private blnIsVisited As Boolean
    Private strVisitUserId As String
    ''' <summary>
    ''' Typed Date despite the str prefix, so both visit times carry a full date and time.
    ''' </summary>
    Private strVisitInTime As Date
    Private strVisitOutTime As Date
    Private strVisitRemark As String
    Private strDocFileName As String
    Private blnIsTransChanged As Boolean
    Private strForTempTable As String
    Private strColValMain As String
    Private strColValMaster As String
    ''' <summary>
    ''' An Integer id, defaulting to 0.
    ''' </summary>
    Private intSch_VisitId As Integer
    Private strTrackingTransNo As String
    Private dtpTrackingDate As Date
    Private strTrackingParty As String
    Private strTrackingType As String
    Private strTrackingReturnType As String
    Private strExReturnType As String
    Private strOriginalRevise As String
    Private dtpTrackingFrmDate As Date
    Private dtpTrackingTODate As Date
    ''' <summary>
    ''' A Double amount.
    ''' </summary>
    Private dblTracking_AmtPaid As Double
    Private strTracking_FileName As String
    Private strTracking_Remarks As String
    Private intTrackingid As Integer
    Private strTrackingRptType As String

    Private intConsigneeId As Integer
    Private strConsigneeName As String
    Private strConsigneeAddress1 As String
    Private strConsigneeAddress2 As String
    Private strConsigneeCity As String
    Private strConsigneePincode As String
    Private strConsigneeState As String
    ''' <summary>
    ''' A String, so leading zeros in a code are kept.
    ''' </summary>
    Private strConsigneeStateCode As String
    Private strConsigneeGSTINNo As String
    Private strConsigneeContactPerson As String
    Private strConsigneeTelNos As String
    Private strInvoiceStatus As String
#Region "For JOB CARD"
    ''' <summary>
    ''' Three DataTables, each Nothing until assigned.
    ''' </summary>
    Private DtWorkdone As DataTable
    Private DtWorkStages As DataTable
    Private DtFeesDue As DataTable
    Private strJobNo As String
    Private strJobName As String
    Private strWorkOrderNo As String
    Private dtWorkOrderDate As Date
    Private strRevisedWorkOrderNo As String
    Private dtRevisedWorkOrderDate As Date
    Private strValueOfWork As String
    ''' <summary>
    ''' Typed Integer despite the str prefix, so fractional fees are rounded on assignment under
    ''' Option Strict Off.
    ''' </summary>
    Private strTotalFees As Integer
    Private dtJobDetails As DataTable
    ''' <summary>
    ''' Separate Doubles for the current due, the earlier due and the amount received.
    ''' </summary>
    Private dblFeesDue As Double
    Private dblPrevFeesDue As Double
    Private dblFeesRecd As Double
    Private strPeriodOfCompletion As String
    Private dtJobUserMapping As DataTable
    Private dtJobServicesMapping As DataTable
    Private strJobStatus As String
    Private intJobID As Integer
    Private strJobUserName As String
    Private dtpJobDate As Date
    Private strJobCode As String
    Private strJobSrNo As String
    ''' <summary>
    ''' A Double, so part hours are kept.
    ''' </summary>
    Private dblJobHours As Double
    ''' <summary>
    ''' Three separate database-name strings.
    ''' </summary>
    Private strCurrentDBName As String
    Private strPrevDBName1 As String
    Private strPrevDBName2 As String
    Private strGSTUserName As String
    Private strGSTPassword As String
    Private dtCostCenterJob As DataTable


#End Region

    '+++++++++++++++++++++++++++++++DMS++++++++++++++++++++++++++++++++++++++++++++++++++
#Region "DMS"
    Private intRM_UID As Integer
    Private strRM_FromId As String
    Private strRM_Subject As String
    Private strRM_Body As String
    ''' <summary>
    ''' Defaults to DateTime.MinValue.
    ''' </summary>
    Private dtRM_DateTime As Date
    Private strMobNo As String
    Private strTalkedTo As String
    Private strTalkedBy As String
    Private blnIsAttachment As Boolean
    Private dtFollowUpDate As Date
    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Private blnIsJson As Boolean
    Private strPartyOrderNo As String
    Private strDeliverySch As String
    Private strBornBy As String
    Private strInspectionAt As String
    Private strValidFor As String
    Private strSpecialRemark As String

    ''' <summary>
    ''' Integer ids defaulting to 0.
    ''' </summary>
    Private intAcID As Integer
    Private intModifiedID As Integer

#End Region
    ''' <summary>
    ''' A due date held as a String.
    ''' </summary>
    Private dtDueDate As String



    Private strPartyName1 As String

    Private strCurr As String
    Private strCif As String
    Private strConOri As String
    Private strConFi As String
    Private strFiaDes As String
    Private strPrecar As String
    Private strPlaPreCar As String
    Private strVessel As String
    Private strPortdis1 As String
    Private strPortLo As String
    Private strTemDel As String
    Private strPayTem As String
    Private strPartyPurchase As String
    ''' <summary>
    ''' An Integer user id defaulting to 0.
    ''' </summary>
    Private intDeletedBy As Integer

    Private strPOExpShipmentTime As String
    Private strPOExpPacking As String
    Private strPOExpQaulityStandard As String
    Private strPOExpCurrency As String

#Region "for  ITR DICSOUNT ENTRY"
    ''' <summary>
    ''' Tax figures in this group are Decimal, so base-ten amounts add exactly: 0.1 + 0.2 is 0.3
    ''' with no binary drift.
    ''' </summary>
    Private strAsstYear As String
    Private strAgeCategory As String
    Private strTaxRegime As String
    ''' <summary>
    ''' Independent Booleans: nothing here stops both from being True.
    ''' </summary>
    Private blnIsMale As Boolean
    Private blnIsFemale As Boolean
    ''' <summary>
    ''' Separate Booleans with no rule tying them together.
    ''' </summary>
    Private blnIsSenior As Boolean
    Private blnIsSuperSenior As Boolean
    Private blnAllowLossSetOff As Boolean
    Private decIncome_From_Salary As Decimal
    Private decStd_Deduction As Decimal
    Private decNet_Salary As Decimal
    Private decIncome_From_Business As Decimal
    Private decSTCG_111A As Decimal
    Private decLTCG_112A As Decimal
    Private decIncome_From_Other_Sources As Decimal
    Private decGross_Total_Income As Decimal
    Private decTotal_VIA_Deductions As Decimal
    Private decTotal_Income_Before_Round As Decimal
    ''' <summary>
    ''' Two fields keep the figure before and after rounding; Math.Round on a Decimal rounds halves
    ''' to even by default, so 1234.5 becomes 1234.
    ''' </summary>
    Private decTotal_Income_Rounded As Decimal
    Private decNormal_Income_For_Tax As Decimal
    Private decSlab_Tax As Decimal
    Private decTax_STCG_111A As Decimal
    Private decTax_LTCG_112A As Decimal
    Private decRebate_87A As Decimal
    Private decSurcharge As Decimal
    Private decCess As Decimal
    Private decTotal_Tax As Decimal
    Private decTDS_Others As Decimal
    Private decAdvance_Tax As Decimal
    Private decSelf_Assessment_Tax As Decimal
    Private decTotal_Prepaid_Taxes As Decimal
    Private decTax_Before_Interest As Decimal
    ''' <summary>
    ''' Separate fields, so a refund and a balance payable can both hold non-zero values at once.
    ''' </summary>
    Private decRefund_Due As Decimal
    Private decBalance_Tax_Payable As Decimal
    Private decLTCG_Loss_CarryForward As Decimal
    Private decSTCG_Loss_CarryForward As Decimal
    ''' <summary>
    ''' strUser_ID and strUsersID are separate strings.
    ''' </summary>
    Private strUser_ID As String

    ''' <summary>
    ''' Gains, losses and the net are each stored; nothing here keeps the net equal to gains minus
    ''' losses.
    ''' </summary>
    Private decSTCG_111A_Gains As Decimal
    Private decSTCG_111A_Losses As Decimal
    Private decSTCG_111A_Net_Taxable As Decimal
    Private decLTCG_112A_Gains As Decimal
    Private decLTCG_112A_Losses As Decimal
    Private decLTCG_112A_Net_Taxable As Decimal
    Private decIncome_From_House_Property As Decimal

    ''' <summary>
    ''' An Integer id and count, each defaulting to 0.
    ''' </summary>
    Private intAISImportID As Integer
    Private strImportFileName As String
    Private intTotalRecords As Integer
    Private dtAISDetails As DataTable

#End Region
#Region "For Crypto"
    Private intCG_ID As Integer
    Private strAssetType As String
    Private strScripName As String
    Private strISIN As String
    Private strSymbol As String
    Private strScripCode As String
    Private strScripType As String
    ''' <summary>
    ''' Decimal, so fractional quantities are held exactly.
    ''' </summary>
    Private decQuantity As Decimal
    Private dtBuyDate As Date
    ''' <summary>
    ''' Buy-side figures as Decimals, defaulting to 0.
    ''' </summary>
    Private decBuyRate As Decimal
    Private decBuyValue As Decimal
    Private decBuyBrokerage As Decimal
    Private decBuySTT As Decimal
    Private decBuyOtherCharges As Decimal
    Private dtSaleDate As Date
    ''' <summary>
    ''' Sale-side figures mirror the buy side, each a Decimal defaulting to 0.
    ''' </summary>
    Private decSaleRate As Decimal
    Private decSaleValue As Decimal
    Private decSaleBrokerage As Decimal
    Private decSaleSTT As Decimal
    Private decSaleOtherCharges As Decimal
    Private decFMV31Jan2018 As Decimal
    Private strExemptionSection As String
    Private decExemptionAmount As Decimal
    ''' <summary>
    ''' Four independent Booleans: more than one may be True at once.
    ''' </summary>
    Private blnIsBonusShare As Boolean
    Private blnIsRightsShare As Boolean
    Private blnIsESOP As Boolean
    Private blnIsGiftInherited As Boolean
    Private decPreviousOwnerCost As Decimal
    ''' <summary>
    ''' Independent Booleans, False until set.
    ''' </summary>
    Private blnIsIntraDay As Boolean
    Private blnIsOffMarket As Boolean
    ''' <summary>
    ''' The flag and the country and amount fields are independent; nothing here clears them when it
    ''' is False.
    ''' </summary>
    Private blnIsDTAAApplicable As Boolean
    Private strDTAACountry As String
    Private decDTAAAmount As Decimal
    Private strDematAccount As String
    Private strContractNoteNo As String
    Private strSourceType As String
    ''' <summary>
    ''' A String id, so its value is kept exactly as written.
    ''' </summary>
    Private strImportBatchID As String
    Private strGainType As String
#End Region
End Class
