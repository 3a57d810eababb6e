Imports System
Imports System.Data

''' <summary>
''' Business object for one company record. Callers fill the properties, then call an fn or prc
''' method. That method copies the fields it needs onto the data-layer object and returns the data
''' layer's result unchanged. Setters store values as given and check nothing; every check happens
''' inside the data-layer calls.
''' </summary>
Public Class clsBLCompany

    'Private Members
    Private clsDataLayer As SolleTix.Galnelin.DataLayer.clsDataLayer

    ''' <summary>
    ''' Zero until set. Sent as Id for edit, delete and lookups. Sent as LoggedCompanyId when adding
    ''' a company and when reading or saving the GP percentage.
    ''' </summary>
    Private intCompanyID As Integer
    ''' <summary>
    ''' Sent as Name on add, edit and delete, and read with ShortName and CompanyId by
    ''' fnIsDuplicateCompany.
    ''' </summary>
    Private strName As String                           'Company Name
    ''' <summary>
    ''' Read in four places: fnDuplicateShortName with PersonName, fnIsDuplicateCompany with Name
    ''' and CompanyId, and both the add and edit calls.
    ''' </summary>
    Private strShortName As String                      'Short Name For the Company
    Private strAddress1 As String                       'Address1 
    Private strAddress2 As String                       'Address2
    Private strCity As String
    Private strPinCode As String
    ''' <summary>
    ''' The data layer receives this under a different name: add and edit assign it to Telephone,
    ''' not Contact_No.
    ''' </summary>
    Private strContact_No As String
    Private strFax As String
    Private strEmail As String
    Private strWebSite As String
    Private strRemarks As String
    Private strPan As String
    Private strCircle As String
    Private strEccNo As String
    Private strTDSAcNo As String
    Private strTDSPersonDesg As String                  'TDS Person Designation
    Private strTDSPersonName As String
    ''' <summary>
    ''' Booleans start as False. A freshly built object is therefore inactive and unlocked, and it
    ''' is sent that way on add unless a caller sets these flags first.
    ''' </summary>
    Private blnActive_Status As Boolean
    Private blnLock_Status As Boolean
    ''' <summary>
    ''' Sent only by fnAddNewCompany and fnEditCompany. The lookups and validations do not pass a
    ''' user id.
    ''' </summary>
    Private intUserID As Integer
    Private dtCreated_Date As Date
    Private dtModified_Date As Date
    ''' <summary>
    ''' Filled only by fnGetCompanyList and prcGetCompanyDetails, which replace it together with
    ''' dtGroupCompany.
    ''' </summary>
    Private dtCompany As DataTable
    ''' <summary>
    ''' Second table of the data layer's result in fnGetCompanyList and prcGetCompanyDetails. It
    ''' stays Nothing until one of them succeeds in reading Tables(1).
    ''' </summary>
    Private dtGroupCompany As DataTable
    ''' <summary>
    ''' Held as a plain string and passed to the data layer as is on add and edit. This class
    ''' neither reads nor checks any image behind it.
    ''' </summary>
    Private strLogoImg As String
    Private strLetterHeadImg As String
    Private strExpAuthPerson As String
    Private strExpAuthDesg As String
    Private strExpAuthAddress As String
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
    Private strCoDrugLic11 As String
    Private strCoDrugLic12 As String
    ''' <summary>
    ''' Backs IsInventoryMaintained. It defaults to False, so a company added without setting it
    ''' goes out as not maintaining inventory.
    ''' </summary>
    Private blnInventory As Boolean
    ''' <summary>
    ''' Unset, this holds Date.MinValue. It is sent by add, edit, fnValidateCompanyStartDate and
    ''' fnValidateCompanyStartDateInPeriodMaster, so set it before any of them.
    ''' </summary>
    Private dtStartDate As Date
    Private strTDSBankName As String
    Private dblTDSSurChargePer As Double
    ''' <summary>
    ''' The five BankCo fields are independent strings. Each one maps one to one onto the data
    ''' layer's BankCo1 to BankCo5 on add and edit, and none depends on another.
    ''' </summary>
    Private strBankCo1 As String
    Private strBankCo2 As String
    Private strBankCo3 As String
    Private strBankCo4 As String
    Private strBankCo5 As String

    ''' <summary>
    ''' This flag travels with dtpDateOfCommencement on add and edit. The date is a value type, so
    ''' when never set it holds Date.MinValue (1 January 0001), never Nothing.
    ''' </summary>
    Private blnIsDateOfCommencement As Boolean
    Private strMSMENO As String
    Private dtpDateOfCommencement As Date

    ''' <summary>
    ''' These personal fields, and the CO_ fields further down, are sent only by add and edit. No
    ''' method copies values from ComDataTable back into them, so after a load they still hold
    ''' whatever the caller last set.
    ''' </summary>
    Private strGender As String
    Private strAadharNo As String
    Private strMobileITR As String
    Private strFatherName As String
    Private strWard As String
    Private strResStatus As String
    Private strAgeCategory As String

    ''' <summary>
    ''' Both are stored exactly as assigned and handed to the data layer by add and edit. This class
    ''' applies no transformation, so any encoding happens outside it.
    ''' </summary>
    Private strITLoginPW As String
    Private strITAISPW As String

    Private strCO_First_Name As String
    Private strCO_Middle_Name As String
    Private strCO_Last_Name As String
    Private strCO_Employer_Category As String
    Private strCO_Return_Filed_Us As String
    ''' <summary>
    ''' This flag pairs with dtCO_Original_Return_Date and strCO_Original_Ack_No. All three are sent
    ''' whatever the flag says, so with the flag False an unset date still goes out as
    ''' Date.MinValue.
    ''' </summary>
    Private blnCO_Is_Revised_Return As Boolean
    Private dtCO_Original_Return_Date As Date
    Private strCO_Original_Ack_No As String
    ''' <summary>
    ''' This flag pairs with dtCO_Audit_Date and the auditor fields. Add and edit send the date even
    ''' when the flag is False, in which case an unset date is Date.MinValue.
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

    ''' <summary>
    ''' Sent with dtpValidUpTo on add and edit. An unset date here is Date.MinValue, not Nothing.
    ''' </summary>
    Private blnIsValidUpTo As Boolean
    ''' <summary>
    ''' Sent on add and edit with GstRange and the ValidUpTo pair. No method here relates the three
    ''' to each other.
    ''' </summary>
    Private strLUTNO As String
    Private strGstRange As String
    Private dtpValidUpTo As Date

    ''' <summary>
    ''' Each Co*Code field is forwarded on add and edit under the same property name on the data
    ''' layer. The values are not trimmed or checked here.
    ''' </summary>
    Private strCoDivCode As String
    Private strCoRangeCode As String
    Private strCoAcCode As String
    Private strCoCommCode As String
    Private strCoCatgCode As String
    Private strCoECessCode As String
    Private strCoHCessCode As String

    ''' <summary>
    ''' Sent on add and edit beside the excise code fields. Those fields are sent whether this flag
    ''' is True or False.
    ''' </summary>
    Private blnIsExcise As Boolean
    Private strTan As String

    Private strregaddr As String
    Private strauthhead As String
    ''' <summary>
    ''' The Authamt property exposes this Double as a String. Reading it turns the number into text,
    ''' and assigning text converts it back to Double. For example, "2500.75" becomes 2500.75, and
    ''' text that does not parse as a number throws InvalidCastException in the setter.
    ''' </summary>
    Private dblauthamt As Double
    ''' <summary>
    ''' Kept apart from strTDSPersonName and strTDSPersonDesg. Add and edit send all four, so
    ''' setting one pair leaves the other as it was.
    ''' </summary>
    Private strTDSPerson As String
    Private strTDSDesig As String
    Private strBSRCode As String
    ''' <summary>
    ''' Public field that BackupFilePath also reads and writes, so a change through either one is
    ''' seen by both. Only fnDeleteCompany sends it to the data layer.
    ''' </summary>
    Public strBackupPath As String

    ''' <summary>
    ''' State and StateCode are sent twice over: as State and StateCode on add and edit, and as
    ''' ConsigneeState and ConsigneeStateCode by fnValidateState.
    ''' </summary>
    Private strState As String
    Private strStateCode As String
    Private strAddress3 As String
    Private strAddress4 As String
    Private dtpBirtDate As Date
    Private strCountry As String

    ''' <summary>
    ''' The private field is named IsNri, but the public property over it is Nri. Add and edit send
    ''' it as the data layer's Nri.
    ''' </summary>
    Private IsNri As Boolean

    Private strServiceAcCode As String

    Private strGSTINNo As String
    Private dblGSTPer As Double

    Private intGrpCoId As Integer
    Private strGreetings As String
    ''' <summary>
    ''' Kept as one string. This class neither splits it nor checks it against GrpCoId or
    ''' IsGroupCompany before sending it on add and edit.
    ''' </summary>
    Private strGroupCos As String
    ''' <summary>
    ''' Sent only by fnDuplicateShortName. Add and edit do not pass PersonName to the data layer.
    ''' </summary>
    Private strPersonName As String
    ''' <summary>
    ''' Five methods send this flag: fnCanGroupFlagChange, fnIsUSedasGroup, fnDeleteCompany,
    ''' fnAddNewCompany and fnEditCompany. fnIsGroupCompany and fnIsLastGroupCompany ask by
    ''' CompanyId alone and do not touch it.
    ''' </summary>
    Private blnGroupCo As Boolean
    Private dblTDSCessPer As Double
    Private strVATNO As String
    Private strCSTNO As String
    Private intReplicaComID As Integer
    ''' <summary>
    ''' Backs the property spelled IsMarkrting, which is also the data-layer member it is sent to on
    ''' add and edit.
    ''' </summary>
    Private blnMarketing As Boolean
    ''' <summary>
    ''' Sent on add and edit with strSCAcHead. The amount is not rounded or sign-checked here.
    ''' </summary>
    Private dblSCAmt As Double
    Private strSCAcHead As String
    ''' <summary>
    ''' Nothing until DBName is set. Methods that pass it on write it to the data layer before their
    ''' call, so changing DBName between calls points the next call at the new name.
    ''' </summary>
    Private strdbname As String
    ''' <summary>
    ''' Sent with dtpBirtDate on add and edit. An unset birth date is Date.MinValue, not Nothing.
    ''' </summary>
    Private blnIsBirthDate As Boolean
    ''' <summary>
    ''' An Integer behind the String property ImportCoId. The setter converts text to Integer, and
    ''' the getter returns it as decimal text. For example, setting "12" stores 12 and reads back as
    ''' "12", while "12.6" is rounded to 13 on the way in. This field goes out only through
    ''' fnAddNewCompany.
    ''' </summary>
    Private intImportCoId As Integer

    'Excise Info
    Private strServiceTaxNo As String
    Private strEccCodeNo As String
    Private strDivisions As String
    Private strRegn As String
    ''' <summary>
    ''' One of three separate range values, alongside strCoRangeCode and strGstRange. Each travels
    ''' under its own data-layer name.
    ''' </summary>
    Private strRangeNo As String
    Private strCommissionrate As String
    Private strPLACurrent As String
    ''' <summary>
    ''' Backs RG23II_OpBal. The four excise opening balances that follow are separate Doubles sent
    ''' one to one on add and edit.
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

    'IT Bank accounts

    Private intBankID As Integer
    Private strBankName As String
    Private strBranchName As String
    Private strIFSCCode As String
    Private strAccountType As String
    Private strAccountNumber As String
    Private blnIsRefundAccount As Boolean
    ''' <summary>
    ''' Sent only by fnSaveGPPercent. fnGetGPPercent returns a table and leaves this field
    ''' unchanged.
    ''' </summary>
    Private dblGpPercent As Double

    Public Property IsDateOfCommencement() As Boolean
        Get
            Return blnIsDateOfCommencement
        End Get
        Set(value As Boolean)
            blnIsDateOfCommencement = value
        End Set
    End Property

    Public Property MSMENO() As String
        Get
            Return strMSMENO
        End Get
        Set(value As String)
            strMSMENO = value
        End Set
    End Property
    ''' <summary>
    ''' A value type, so reading it before it is set returns Date.MinValue. The IsDateOfCommencement
    ''' flag is the only marker here of whether it was set.
    ''' </summary>
    Public Property DateOfCommencement() As Date
        Get
            Return dtpDateOfCommencement
        End Get
        Set(value As Date)
            dtpDateOfCommencement = value
        End Set
    End Property
    Public Property Gender() As String
        Get
            Return strGender
        End Get
        Set(value As String)
            strGender = value
        End Set
    End Property
    Public Property AadharNo() As String
        Get
            Return strAadharNo
        End Get
        Set(value As String)
            strAadharNo = value
        End Set
    End Property

    Public Property MobileITR() As String
        Get
            Return strMobileITR
        End Get
        Set(value As String)
            strMobileITR = value
        End Set
    End Property
    Public Property FatherName() As String
        Get
            Return strFatherName
        End Get
        Set(value As String)
            strFatherName = value
        End Set
    End Property
    Public Property Ward() As String
        Get
            Return strWard
        End Get
        Set(value As String)
            strWard = value
        End Set
    End Property
    Public Property ResStatus() As String
        Get
            Return strResStatus
        End Get
        Set(value As String)
            strResStatus = value
        End Set
    End Property
    Public Property AgeCategory() As String
        Get
            Return strAgeCategory
        End Get
        Set(value As String)
            strAgeCategory = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored text as is. The getter performs no masking, so anything that reads this
    ''' property sees the full value.
    ''' </summary>
    Public Property ITLoginPW() As String
        Get
            Return strITLoginPW
        End Get
        Set(value As String)
            strITLoginPW = value
        End Set
    End Property
    Public Property ITAISPW() As String
        Get
            Return strITAISPW
        End Get
        Set(value As String)
            strITAISPW = value
        End Set
    End Property
    Public Property CO_First_Name() As String
        Get
            Return strCO_First_Name
        End Get
        Set(value As String)
            strCO_First_Name = value
        End Set
    End Property
    Public Property CO_Middle_Name() As String
        Get
            Return strCO_Middle_Name
        End Get
        Set(value As String)
            strCO_Middle_Name = value
        End Set
    End Property
    Public Property CO_Last_Name() As String
        Get
            Return strCO_Last_Name
        End Get
        Set(value As String)
            strCO_Last_Name = value
        End Set
    End Property
    Public Property CO_Employer_Category() As String
        Get
            Return strCO_Employer_Category
        End Get
        Set(value As String)
            strCO_Employer_Category = value
        End Set
    End Property
    Public Property CO_Return_Filed_Us() As String
        Get
            Return strCO_Return_Filed_Us
        End Get
        Set(value As String)
            strCO_Return_Filed_Us = value
        End Set
    End Property
    Public Property CO_Is_Revised_Return() As Boolean
        Get
            Return blnCO_Is_Revised_Return
        End Get
        Set(value As Boolean)
            blnCO_Is_Revised_Return = value
        End Set
    End Property
    ''' <summary>
    ''' Reading this before it is set returns Date.MinValue, and that is what add and edit send in
    ''' that case.
    ''' </summary>
    Public Property CO_Original_Return_Date() As Date
        Get
            Return dtCO_Original_Return_Date
        End Get
        Set(value As Date)
            dtCO_Original_Return_Date = value
        End Set
    End Property
    Public Property CO_Original_Ack_No() As String
        Get
            Return strCO_Original_Ack_No
        End Get
        Set(value As String)
            strCO_Original_Ack_No = value
        End Set
    End Property
    Public Property CO_Is_Audit_Applicable() As Boolean
        Get
            Return blnCO_Is_Audit_Applicable
        End Get
        Set(value As Boolean)
            blnCO_Is_Audit_Applicable = value
        End Set
    End Property
    Public Property CO_Audit_Date() As Date
        Get
            Return dtCO_Audit_Date
        End Get
        Set(value As Date)
            dtCO_Audit_Date = value
        End Set
    End Property
    Public Property CO_Auditor_Name() As String
        Get
            Return strCO_Auditor_Name
        End Get
        Set(value As String)
            strCO_Auditor_Name = value
        End Set
    End Property
    Public Property CO_Auditor_PAN() As String
        Get
            Return strCO_Auditor_PAN
        End Get
        Set(value As String)
            strCO_Auditor_PAN = value
        End Set
    End Property
    Public Property CO_Auditor_Membership_No() As String
        Get
            Return strCO_Auditor_Membership_No
        End Get
        Set(value As String)
            strCO_Auditor_Membership_No = value
        End Set
    End Property
    Public Property CO_Representative_Capacity() As String
        Get
            Return strCO_Representative_Capacity
        End Get
        Set(value As String)
            strCO_Representative_Capacity = value
        End Set
    End Property
    Public Property CO_Representative_Name() As String
        Get
            Return strCO_Representative_Name
        End Get
        Set(value As String)
            strCO_Representative_Name = value
        End Set
    End Property
    Public Property CO_Representative_PAN() As String
        Get
            Return strCO_Representative_PAN
        End Get
        Set(value As String)
            strCO_Representative_PAN = value
        End Set
    End Property
    Public Property CO_CA_FirmStatus() As String
        Get
            Return strCO_CA_FirmStatus
        End Get
        Set(value As String)
            strCO_CA_FirmStatus = value
        End Set
    End Property
    Public Property CO_CA_FRN() As String
        Get
            Return strCO_CA_FRN
        End Get
        Set(value As String)
            strCO_CA_FRN = value
        End Set
    End Property
    Public Property CO_CA_SignName() As String
        Get
            Return strCO_CA_SignName
        End Get
        Set(value As String)
            strCO_CA_SignName = value
        End Set
    End Property
    Public Property CO_CA_SignDesig() As String
        Get
            Return strCO_CA_SignDesig
        End Get
        Set(value As String)
            strCO_CA_SignDesig = value
        End Set
    End Property
    Public Property CO_CA_UDIN() As String
        Get
            Return strCO_CA_UDIN
        End Get
        Set(value As String)
            strCO_CA_UDIN = value
        End Set
    End Property

    Public Property IsValidUpTo() As Boolean
        Get
            Return blnIsValidUpTo
        End Get
        Set(value As Boolean)
            blnIsValidUpTo = value
        End Set
    End Property
    Public Property LUTNO() As String
        Get
            Return strLUTNO
        End Get
        Set(value As String)
            strLUTNO = value
        End Set
    End Property
    Public Property GstRange() As String
        Get
            Return strGstRange
        End Get
        Set(value As String)
            strGstRange = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other dates, this never returns Nothing. When unset it returns Date.MinValue.
    ''' </summary>
    Public Property ValidUpTo() As Date
        Get
            Return dtpValidUpTo
        End Get
        Set(value As Date)
            dtpValidUpTo = value
        End Set
    End Property
    Public Property BankCo1() As String
        Get
            Return strBankCo1
        End Get
        Set(value As String)
            ' Value here is the setter's value parameter. Visual Basic names are case-insensitive,
            ' so this matches the lowercase form used in the other setters.
            strBankCo1 = Value
        End Set
    End Property

    Public Property BankCo2() As String
        Get
            Return strBankCo2
        End Get
        Set(value As String)
            strBankCo2 = Value
        End Set
    End Property


    Public Property BankCo3() As String
        Get
            Return strBankCo3
        End Get
        Set(value As String)
            strBankCo3 = Value
        End Set
    End Property

    Public Property BankCo4() As String
        Get
            Return strBankCo4
        End Get
        Set(value As String)
            strBankCo4 = Value
        End Set
    End Property

    Public Property BankCo5() As String
        Get
            Return strBankCo5
        End Get
        Set(value As String)
            strBankCo5 = Value
        End Set
    End Property


    Public Property CoDivCode() As String
        Get
            Return strCoDivCode
        End Get
        Set(value As String)
            strCoDivCode = Value
        End Set
    End Property

    Public Property CoRangeCode() As String
        Get
            Return strCoRangeCode
        End Get
        Set(value As String)
            strCoRangeCode = Value
        End Set
    End Property

    Public Property CoAcCode() As String
        Get
            Return strCoAcCode
        End Get
        Set(value As String)
            strCoAcCode = Value
        End Set
    End Property
    Public Property CoCommCode() As String
        Get
            Return strCoCommCode
        End Get
        Set(value As String)
            strCoCommCode = Value
        End Set
    End Property
    Public Property CoCatgCode() As String
        Get
            Return strCoCatgCode
        End Get
        Set(value As String)
            strCoCatgCode = Value
        End Set
    End Property

    Public Property CoECessCode() As String
        Get
            Return strCoECessCode
        End Get
        Set(value As String)
            strCoECessCode = Value
        End Set
    End Property


    ''' <summary>
    ''' The property name's casing differs from its field strCoHCessCode, which makes no difference
    ''' in Visual Basic. Add and edit send it as the data layer's CoHcessCode.
    ''' </summary>
    Public Property CoHcessCode() As String
        Get
            Return strCoHCessCode
        End Get
        Set(value As String)
            strCoHCessCode = Value
        End Set
    End Property

    Public Property IsExcise() As Boolean
        Get
            Return blnIsExcise
        End Get
        Set(value As Boolean)
            blnIsExcise = value
        End Set
    End Property

    Public Property Tan() As String
        Get
            Return strTan
        End Get
        Set(value As String)
            strTan = value
        End Set
    End Property

    Public Property RegAddr() As String
        Get
            Return strregaddr
        End Get
        Set(value As String)
            strregaddr = value
        End Set
    End Property

    Public Property AuthHead() As String
        Get
            Return strauthhead
        End Get
        Set(value As String)
            strauthhead = value
        End Set
    End Property

    ''' <summary>
    ''' Both accessors take and give a String while storing a Double. For example, the getter turns
    ''' 1500 into "1500". A caller that needs arithmetic must convert the text again.
    ''' </summary>
    Public Property Authamt() As String
        Get
            Return dblauthamt
        End Get
        Set(value As String)
            dblauthamt = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from TDSPersonName, as noted on its field. The two values are never copied into
    ''' each other.
    ''' </summary>
    Public Property TDSPerson() As String
        Get
            Return strTDSPerson
        End Get
        Set(value As String)
            strTDSPerson = value
        End Set
    End Property

    Public Property TDSDesig() As String
        Get
            Return strTDSDesig
        End Get
        Set(value As String)
            strTDSDesig = Value
        End Set
    End Property

    Public Property BSRCode() As String
        Get
            Return strBSRCode
        End Get
        Set(value As String)
            strBSRCode = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the public field strBackupPath, so code that sets that field directly
    ''' changes what this property returns.
    ''' </summary>
    Public Property BackupFilePath() As String
        Get
            Return strBackupPath
        End Get
        Set(value As String)
            strBackupPath = value
        End Set
    End Property

    Public Property State() As String
        Get
            Return strState
        End Get
        Set(value As String)
            strState = value
        End Set
    End Property

    Public Property StateCode() As String
        Get
            Return strStateCode
        End Get
        Set(value As String)
            strStateCode = value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return strAddress3
        End Get
        Set(value As String)
            strAddress3 = value
        End Set
    End Property

    Public Property Address4() As String
        Get
            Return strAddress4
        End Get
        Set(value As String)
            strAddress4 = value
        End Set
    End Property

    ''' <summary>
    ''' When unset this returns Date.MinValue, and add and edit still send it. IsBirthDate is sent
    ''' alongside it.
    ''' </summary>
    Public Property BirtDate() As Date
        Get
            Return dtpBirtDate
        End Get
        Set(value As Date)
            dtpBirtDate = value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return strCountry
        End Get
        Set(value As String)
            strCountry = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps the private field IsNri, whose name resembles a property name. Only this property is
    ''' public.
    ''' </summary>
    Public Property Nri() As Boolean
        Get
            Return IsNri
        End Get
        Set(value As Boolean)
            IsNri = value
        End Set
    End Property

    Public Property ServiceAcCode() As String
        Get
            Return strServiceAcCode
        End Get
        Set(value As String)
            strServiceAcCode = value
        End Set
    End Property

    Public Property GSTINNo() As String
        Get
            Return strGSTINNo
        End Get
        Set(value As String)
            strGSTINNo = value
        End Set
    End Property

    ''' <summary>
    ''' Like the TDS percentages, this is passed on without range or scale checks.
    ''' </summary>
    Public Property GSTPer() As Double
        Get
            Return dblGSTPer
        End Get
        Set(value As Double)
            dblGSTPer = value
        End Set
    End Property
    ''' <summary>
    ''' Sent on add and edit together with IsGroupCompany and GroupCompanies. Zero until set.
    ''' </summary>
    Public Property GrpCoId() As Integer
        Get
            Return intGrpCoId
        End Get
        Set(value As Integer)
            intGrpCoId = value
        End Set
    End Property

    Public Property Greetings() As String
        Get
            Return strGreetings
        End Get
        Set(value As String)
            strGreetings = value
        End Set
    End Property
    Public Property GroupCompanies() As String
        Get
            Return strGroupCos
        End Get
        Set(value As String)
            strGroupCos = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a table here writes nothing back to the database; the add and edit methods never
    ''' read it.
    ''' </summary>
    Public Property ComDataTable() As DataTable
        Get
            Return dtCompany
        End Get
        Set(value As DataTable)
            dtCompany = value
        End Set
    End Property

    Public Property GroupComDataTable() As DataTable
        Get
            Return dtGroupCompany
        End Get
        Set(value As DataTable)
            dtGroupCompany = value
        End Set
    End Property

    Public Property CompanyId() As Integer
        Get
            Return intCompanyID
        End Get
        Set(value As Integer)
            intCompanyID = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return strName
        End Get
        Set(value As String)
            strName = value
        End Set
    End Property

    Public Property ShortName() As String
        Get
            Return strShortName
        End Get
        Set(value As String)
            strShortName = value
        End Set
    End Property
    Public Property PersonName() As String
        Get
            Return strPersonName
        End Get
        Set(value As String)
            strPersonName = value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return strAddress1
        End Get
        Set(value As String)
            strAddress1 = value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return strAddress2
        End Get
        Set(value As String)
            strAddress2 = value
        End Set
    End Property

    Public Property Contact_No() As String
        Get
            Return strContact_No
        End Get
        Set(value As String)
            strContact_No = value
        End Set
    End Property

    Public Property Fax() As String
        Get
            Return strFax
        End Get
        Set(value As String)
            strFax = value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return strEmail
        End Get
        Set(value As String)
            strEmail = value
        End Set
    End Property

    Public Property WebSite() As String
        Get
            Return strWebSite
        End Get
        Set(value As String)
            strWebSite = value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(value As String)
            strRemarks = value
        End Set
    End Property

    Public Property Pan() As String
        Get
            Return strPan
        End Get
        Set(value As String)
            strPan = value
        End Set
    End Property

    Public Property Circle() As String
        Get
            Return strCircle
        End Get
        Set(value As String)
            strCircle = value
        End Set
    End Property

    Public Property EccNo() As String
        Get
            Return strEccNo
        End Get
        Set(value As String)
            strEccNo = value
        End Set
    End Property

    Public Property TDSAcNo() As String

        Get
            Return strTDSAcNo
        End Get
        Set(value As String)
            strTDSAcNo = value
        End Set
    End Property

    Public Property TDSPersonDesg() As String
        Get
            Return strTDSPersonDesg
        End Get
        Set(value As String)
            strTDSPersonDesg = value
        End Set
    End Property

    Public Property TDSPersonName() As String
        Get
            Return strTDSPersonName
        End Get
        Set(value As String)
            strTDSPersonName = value
        End Set
    End Property

    Public Property City() As String
        Get
            Return strCity
        End Get
        Set(value As String)
            strCity = value
        End Set
    End Property

    Public Property PinCode() As String
        Get
            Return strPinCode
        End Get
        Set(value As String)
            strPinCode = value
        End Set
    End Property

    Public Property Active_Status() As Boolean
        Get
            Return blnActive_Status
        End Get
        Set(value As Boolean)
            blnActive_Status = value
        End Set
    End Property

    Public Property Lock_Status() As Boolean
        Get
            Return blnLock_Status
        End Get
        Set(value As Boolean)
            blnLock_Status = value
        End Set
    End Property

    ''' <summary>
    ''' Not sent by any lookup or validation method. Only add and edit pass it to the data layer.
    ''' </summary>
    Public Property UserId() As Integer
        Get
            Return intUserID
        End Get
        Set(value As Integer)
            intUserID = value
        End Set
    End Property

    ''' <summary>
    ''' Sent by add and edit, and by fnValidateCompanyStartDate before a save.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(value As Date)
            dtStartDate = value
        End Set
    End Property

    ''' <summary>
    ''' Sent to the data layer as IsInventoryMaintained on add and edit.
    ''' </summary>
    Public Property IsInventoryMaintained() As Boolean
        Get
            Return blnInventory
        End Get
        Set(value As Boolean)
            blnInventory = value
        End Set
    End Property

    Public Property TDSBankName() As String
        Get
            Return strTDSBankName
        End Get
        Set(value As String)
            strTDSBankName = value
        End Set
    End Property

    ''' <summary>
    ''' Sent twice in add and edit; both sends carry the same value, so the order has no effect.
    ''' </summary>
    Public Property IsGroupCompany() As Boolean
        Get
            Return blnGroupCo
        End Get
        Set(value As Boolean)
            blnGroupCo = value
        End Set
    End Property

    ''' <summary>
    ''' Percentages are stored as entered with no range check. For example, 10 and 0.10 both reach
    ''' the data layer unchanged.
    ''' </summary>
    Public Property TDSSurChargePer() As Double
        Get
            Return dblTDSSurChargePer
        End Get
        Set(value As Double)
            dblTDSSurChargePer = value
        End Set
    End Property
    Public Property TDSCessPer() As Double
        Get
            Return dblTDSCessPer
        End Get
        Set(value As Double)
            dblTDSCessPer = value
        End Set
    End Property

    Public Property VATNO() As String
        Get
            Return strVATNO
        End Get
        Set(value As String)
            strVATNO = value
        End Set
    End Property

    Public Property CSTNO() As String
        Get
            Return strCSTNO
        End Get
        Set(value As String)
            strCSTNO = value
        End Set
    End Property

    Public Property ReplicaCompanyID() As Integer
        Get
            Return intReplicaComID
        End Get
        Set(value As Integer)
            intReplicaComID = value
        End Set
    End Property

    Public Property ExpAuthPerson() As String
        Get
            Return strExpAuthPerson
        End Get
        Set(value As String)
            strExpAuthPerson = value
        End Set
    End Property

    Public Property ExpAuthDesg() As String
        Get
            Return strExpAuthDesg
        End Get
        Set(value As String)
            strExpAuthDesg = value
        End Set
    End Property
    Public Property ExpAuthAddress() As String
        Get
            Return strExpAuthAddress
        End Get
        Set(value As String)
            strExpAuthAddress = value
        End Set
    End Property

    Public Property Bank1() As String
        Get
            Return strBank1
        End Get
        Set(value As String)
            strBank1 = value
        End Set
    End Property

    Public Property Bank1Address() As String
        Get
            Return strBank1Address
        End Get
        Set(value As String)
            strBank1Address = value
        End Set
    End Property

    Public Property Bank1PayTerms() As String
        Get
            Return strBank1PayTerms
        End Get
        Set(value As String)
            strBank1PayTerms = value
        End Set
    End Property

    Public Property Bank2() As String
        Get
            Return strBank2
        End Get
        Set(value As String)
            strBank2 = value
        End Set
    End Property
    Public Property Bank2Address() As String
        Get
            Return strBank2Address
        End Get
        Set(value As String)
            strBank2Address = value
        End Set
    End Property

    Public Property Bank2PayTerms() As String
        Get
            Return strBank2PayTerms
        End Get
        Set(value As String)
            strBank2PayTerms = value
        End Set
    End Property

    Public Property IECode() As String
        Get
            Return strIECode
        End Get
        Set(value As String)
            strIECode = value
        End Set
    End Property

    Public Property RBICode() As String
        Get
            Return strRBICode
        End Get
        Set(value As String)
            strRBICode = value
        End Set
    End Property

    Public Property DepbCode() As String
        Get
            Return strDepbCode
        End Get
        Set(value As String)
            strDepbCode = value
        End Set
    End Property

    Public Property RCMC() As String
        Get
            Return strRCMC
        End Get
        Set(value As String)
            strRCMC = value
        End Set
    End Property
    ''' <summary>
    ''' The property is named CoDrugLic1 but reads strCoDrugLic11. Add and edit send it as the data
    ''' layer's CoDrugLic1.
    ''' </summary>
    Public Property CoDrugLic1() As String
        Get
            Return strCoDrugLic11
        End Get
        Set(value As String)
            strCoDrugLic11 = value
        End Set
    End Property

    ''' <summary>
    ''' Add and edit send this as the data layer's CoDrugLic2.
    ''' </summary>
    Public Property CoDrugLic12() As String
        Get
            Return strCoDrugLic12
        End Get
        Set(value As String)
            strCoDrugLic12 = value
        End Set
    End Property

    ''' <summary>
    ''' The property name is spelled IsMarkrting, which is also the data-layer member name that add
    ''' and edit write to.
    ''' </summary>
    Public Property IsMarkrting() As Boolean
        Get
            Return blnMarketing
        End Get
        Set(value As Boolean)
            blnMarketing = value
        End Set
    End Property
    Public Property SCAmount() As Double
        Get
            Return dblSCAmt
        End Get
        Set(value As Double)
            dblSCAmt = value
        End Set
    End Property

    Public Property SCAccountHead() As String
        Get
            Return strSCAcHead
        End Get
        Set(value As String)
            strSCAcHead = value
        End Set
    End Property

    ''' <summary>
    ''' Every data-layer call in this class passes this name on, so set it before calling any
    ''' method.
    ''' </summary>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(value As String)
            strdbname = value
        End Set
    End Property

    Public Property IsBirthDate() As Boolean
        Get
            Return blnIsBirthDate
        End Get
        Set(value As Boolean)
            blnIsBirthDate = value
        End Set
    End Property

    ''' <summary>
    ''' The getter turns the Integer field into text and the setter parses text back. A blank or
    ''' non-numeric string therefore throws InvalidCastException in the setter rather than being
    ''' stored.
    ''' </summary>
    Public Property ImportCoId() As String
        Get
            Return intImportCoId
        End Get
        Set(value As String)
            intImportCoId = value
        End Set
    End Property

    Public Property ServiceTaxNo() As String
        Get
            Return strServiceTaxNo
        End Get
        Set(value As String)
            strServiceTaxNo = value
        End Set
    End Property

    Public Property EccCodeNo() As String
        Get
            Return strEccCodeNo
        End Get
        Set(value As String)
            strEccCodeNo = value
        End Set
    End Property

    ''' <summary>
    ''' Reads strDivisions, which is separate from CoDivCode. Add and edit send both.
    ''' </summary>
    Public Property DivisionCode() As String
        Get
            Return strDivisions
        End Get
        Set(value As String)
            strDivisions = value
        End Set
    End Property

    Public Property RegnNumber() As String
        Get
            Return strRegn
        End Get
        Set(value As String)
            strRegn = value
        End Set
    End Property
    ''' <summary>
    ''' Separate from CoRangeCode and GstRange; all three are sent on add and edit.
    ''' </summary>
    Public Property RangeNumber() As String
        Get
            Return strRangeNo
        End Get
        Set(value As String)
            strRangeNo = value
        End Set
    End Property

    Public Property CommissionerateNo() As String
        Get
            Return strCommissionrate
        End Get
        Set(value As String)
            strCommissionrate = value
        End Set
    End Property

    Public Property PLACurrent() As String
        Get
            Return strPLACurrent
        End Get
        Set(value As String)
            strPLACurrent = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as entered, with no rounding or sign check before it reaches the data layer.
    ''' </summary>
    Public Property RG23II_OpBal() As Double
        Get
            Return dblRG23II
        End Get
        Set(value As Double)
            dblRG23II = value
        End Set
    End Property
    Public Property PLA_OpBal() As Double
        Get
            Return dblPLAOpBal
        End Get
        Set(value As Double)
            dblPLAOpBal = value
        End Set
    End Property
    Public Property RG23II_OpBal_AddlEx() As Double
        Get
            Return dblRG23IIAddlEx
        End Get
        Set(value As Double)
            dblRG23IIAddlEx = value
        End Set
    End Property
    Public Property RG23II_OpBal_Cess() As Double
        Get
            Return dblRG23IICess
        End Get
        Set(value As Double)
            dblRG23IICess = value
        End Set
    End Property
    Public Property RG23II_OpBal_HSECess() As Double
        Get
            Return dblRG23IIHSECess
        End Get
        Set(value As Double)
            dblRG23IIHSECess = value
        End Set
    End Property

    Public Property MfgrsOf() As String
        Get
            Return strMfgrsOf
        End Get
        Set(value As String)
            strMfgrsOf = value
        End Set
    End Property

    Public Property Co_Place() As String
        Get
            Return strCo_Place
        End Get
        Set(value As String)
            strCo_Place = value
        End Set
    End Property

    Public Property STExempt() As String
        Get
            Return strSTExempt
        End Get
        Set(value As String)
            strSTExempt = value
        End Set
    End Property

    Public Property Terms1() As String
        Get
            Return strTerms1
        End Get
        Set(value As String)
            strTerms1 = value
        End Set
    End Property

    Public Property Terms2() As String
        Get
            Return strTerms2
        End Get
        Set(value As String)
            strTerms2 = value
        End Set
    End Property

    Public Property TinNo() As String
        Get
            Return strTinNo
        End Get
        Set(value As String)
            strTinNo = value
        End Set
    End Property

    ''' <summary>
    ''' Only a string value is stored here. The file or image it refers to is not opened by this
    ''' class.
    ''' </summary>
    Public Property LogoImg() As String
        Get
            Return strLogoImg
        End Get
        Set(value As String)
            strLogoImg = value
        End Set
    End Property

    Public Property LetterHeadImg() As String
        Get
            Return strLetterHeadImg
        End Get
        Set(value As String)
            strLetterHeadImg = value
        End Set
    End Property

    Sub main()
        ' Loads .NET Remoting settings from the current AppDomain's configuration file. The True
        ' argument makes security required on the channels it configures.
        System.Runtime.Remoting.RemotingConfiguration.Configure(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, True)
    End Sub

    'Function to get the List of Companies from the Company Master
    Public Sub fnGetCompanyList()
        ' Reads the company list. The returned set must hold at least two tables: the first
        ' becomes ComDataTable and the second GroupComDataTable. If the second table is missing,
        ' Tables(1) throws after dtCompany has already been replaced, so the two tables no longer
        ' match.
        Dim dsCompany As New DataSet
        With clsDataLayer
            ' Set before each call so the data layer works against the database named by DBName.
            ' It stays Nothing until a caller sets DBName.
            .DBName = strdbname
            dsCompany = .fnGetCompanyList()
            ' Tables are taken by position, not by name. The data layer must therefore return the
            ' company table first and the group-company table second, or the two properties
            ' receive each other's data.
            dtCompany = dsCompany.Tables(0)
            dtGroupCompany = dsCompany.Tables(1)
        End With
    End Sub

    ''' <summary>
    ''' Only the database name is passed; the data layer's table is returned as is.
    ''' </summary>
    Public Function fnFillComboForState() As DataTable
        With clsDataLayer
            .DBName = strdbname
            Return .fnFillComboForState()
        End With
    End Function

    ''' <summary>
    ''' The data layer takes State and StateCode as its consignee state fields. Set both before
    ''' calling.
    ''' </summary>
    Public Function fnValidateState() As Boolean

        With clsDataLayer
            .DBName = strdbname
            ' These consignee values are left on the shared data layer after the call.
            ' fnValidateState writes them each time it runs, and add and edit send State and
            ' StateCode through their own properties.
            .ConsigneeState = strState
            .ConsigneeStateCode = strStateCode
            Return .fnValidateStateAndStateCode()
        End With
    End Function

    'Function to get the details of a Company
    Public Sub prcGetCompanyDetails(ByVal intCompanyId As Integer)
        ' Loads one company by the id passed in, not by CompanyId, and leaves CompanyId unchanged.
        ' The same two-table rule as fnGetCompanyList applies, including the partial update if the
        ' second table is missing.
        Dim dsCompany As New DataSet
        Dim dtCompa As New DataTable
        With clsDataLayer
            .DBName = strdbname
            ' After this call the shared data layer's Id holds the parameter until another method
            ' overwrites it. fnAddNewCompany does not set Id, so it leaves whatever value was last
            ' written.
            .Id = intCompanyId
            dsCompany = .fnGetCompanyDetails()
            dtCompany = dsCompany.Tables(0)
            dtGroupCompany = dsCompany.Tables(1)

        End With
    End Sub

    ''' <summary>
    ''' Sends the group flag as currently set on this object together with CompanyId, so set
    ''' IsGroupCompany before calling.
    ''' </summary>
    Public Function fnCanGroupFlagChange() As Boolean
        With clsDataLayer
            ' CompanyId is zero on a new object, and that zero is what is sent if the caller has
            ' not set it.
            .Id = intCompanyID
            .DBName = strdbname
            ' This is the group flag value the caller wants to check, not one read back from the
            ' database.
            .IsGroupCompany = blnGroupCo
            Return .fnCanGroupFlagChange()
        End With
    End Function

    ''' <summary>
    ''' Like fnCanGroupFlagChange, this sends CompanyId with the group flag as currently set.
    ''' </summary>
    Public Function fnIsUSedasGroup() As Boolean
        With clsDataLayer
            .Id = intCompanyID
            .DBName = strdbname
            .IsGroupCompany = blnGroupCo
            Return .fnIsUSedasGroup()
        End With
    End Function

    ''' <summary>
    ''' Sends Name, the group flag and BackupFilePath along with the id, so set all of them before
    ''' deleting. fnValidateDeleteCompany is a separate call and is not made here.
    ''' </summary>
    Public Function fnDeleteCompany() As Boolean
        With clsDataLayer
            .Id = intCompanyID
            .DBName = strdbname
            .Name = strName
            .IsGroupCompany = blnGroupCo
            ' BackupFilePath is Nothing unless a caller set it or the public field directly, and
            ' that is what reaches the data layer in that case.
            .BackupFilePath = strBackupPath
            Return .fnDeleteCompany()
        End With
    End Function

    'Function to get the IT Bank Accounts of a Company
    Public Function fnGetITBankAccounts() As DataTable
        ' Needs CompanyId and DBName set. BankID is not used by this lookup.
        With clsDataLayer
            ' Id on the shared data layer is rewritten here, so a previous prcGetCompanyDetails
            ' call with a different id does not leak into this lookup.
            .Id = intCompanyID
            .DBName = strdbname
            Return .fnGetITBankAccounts()
        End With
    End Function

    'Function to Insert/Update the IT bank Account of a Company
    Public Function fnSaveITBankAccount() As Boolean
        ' One call serves both insert and update. BankID is passed along with the account fields,
        ' and this method does not choose between the two.
        With clsDataLayer
            .Id = intCompanyID
            .DBName = strdbname
            .BankID = intBankID
            .BankName = strBankName
            .BranchName = strBranchName
            .IFSCCode = strIFSCCode
            .AccountType = strAccountType
            .AccountNumber = strAccountNumber
            ' IsRefundAccount defaults to False. A second save on the same object reuses all of
            ' these bank fields unless each one is reset.
            .IsRefundAccount = blnIsRefundAccount
            Return .fnSaveITBankAccount()
        End With
    End Function

    'Function to Delete the IT Bank Account of a Company
    Public Function fnDeleteITBankAccount() As Boolean
        ' Only CompanyId and BankID are sent to identify the account; the other bank fields are
        ' not passed.
        With clsDataLayer
            .Id = intCompanyID
            .DBName = strdbname
            ' The other bank fields stay on the data layer from any earlier save. This call does
            ' not clear them.
            .BankID = intBankID
            Return .fnDeleteITBankAccount()
        End With
    End Function

    ''' <summary>
    ''' BankID and the bank fields below are sent only by the IT bank account methods, not by add or
    ''' edit.
    ''' </summary>
    Public Property BankID As Integer
        Get
            Return intBankID
        End Get
        Set(value As Integer)
            intBankID = value
        End Set
    End Property

    Public Property BankName As String
        Get
            Return strBankName
        End Get
        Set(value As String)
            strBankName = value
        End Set
    End Property

    Public Property BranchName As String
        Get
            Return strBranchName
        End Get
        Set(value As String)
            strBranchName = value
        End Set
    End Property

    Public Property IFSCCode As String
        Get
            Return strIFSCCode
        End Get
        Set(value As String)
            strIFSCCode = value
        End Set
    End Property

    Public Property AccountType As String
        Get
            Return strAccountType
        End Get
        Set(value As String)
            strAccountType = value
        End Set
    End Property

    Public Property AccountNumber As String
        Get
            Return strAccountNumber
        End Get
        Set(value As String)
            strAccountNumber = value
        End Set
    End Property

    Public Property IsRefundAccount As Boolean
        Get
            Return blnIsRefundAccount
        End Get
        Set(value As Boolean)
            blnIsRefundAccount = value
        End Set
    End Property

    ''' <summary>
    ''' Only asks the data layer about CompanyId; nothing is deleted by this call.
    ''' </summary>
    Public Function fnValidateDeleteCompany() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .Id = intCompanyID
            Return .fnValidateDeleteCompany()

        End With
    End Function

    ''' <summary>
    ''' Sends ShortName with PersonName but not CompanyId. The Boolean result comes straight from
    ''' the data layer, and Id keeps whatever an earlier call left on it.
    ''' </summary>
    Public Function fnDuplicateShortName() As Boolean
        With clsDataLayer
            .DBName = strdbname
            .ShortName = strShortName
            .PersonName = strPersonName
            Return .fnDuplicateShortName()

        End With
    End Function

    'Function to Append New Company Record in Company Master
    Public Function fnAddNewCompany() As Boolean
        ' Copies every company field onto the data layer and inserts a record. CompanyId goes out
        ' as LoggedCompanyId; this method does not set Id. When adding a new company field, add it
        ' here and in fnEditCompany, or one path will not save it.
        With clsDataLayer
            ' DBName is written first. The remaining assignments only copy fields and do not read
            ' anything back from the data layer.
            .DBName = strdbname
            ' Sent separately from BirtDate, which goes out further down even when it is unset and
            ' holds Date.MinValue.
            .IsBirthDate = blnIsBirthDate
            .Name = strName
            .ShortName = strShortName
            .Address1 = strAddress1
            .Address2 = strAddress2
            .City = strCity
            .PinCode = strPinCode
            .Telephone = strContact_No
            .Fax = strFax
            .Email = strEmail
            .Website = strWebSite
            .Remarks = strRemarks
            .Greetings = strGreetings
            .Pan = strPan
            .Circle = strCircle
            .EccNo = strEccNo
            .TDSAcNo = strTDSAcNo
            .TDSPersonDesg = strTDSPersonDesg
            .TDSPersonName = strTDSPersonName
            .Active_Status = blnActive_Status
            .Lock_Status = blnLock_Status
            .UserId = intUserID
            .StartDate = dtStartDate
            .IsInventoryMaintained = blnInventory
            .LoggedCompanyId = intCompanyID
            .TDSSurChargePer = dblTDSSurChargePer
            .TDSCessPer = dblTDSCessPer
            .TDSBankName = strTDSBankName
            .IsGroupCompany = blnGroupCo
            .GroupCompanies = strGroupCos
            .VATNO = strVATNO
            .CSTNO = strCSTNO
            .CoDrugLic1 = strCoDrugLic11
            .CoDrugLic2 = strCoDrugLic12
            .IsMarkrting = blnMarketing
            .SCAccountHead = strSCAcHead
            .SCAmount = dblSCAmt
            .Country = strCountry
            .State = strState
            .StateCode = strStateCode
            ' City and PinCode were already assigned above from these same fields. This second
            ' assignment sends identical values.
            .City = strCity
            .PinCode = strPinCode
            .BirtDate = dtpBirtDate
            .Nri = IsNri
            .Address3 = strAddress3
            .Address4 = strAddress4
            .GrpCoId = intGrpCoId
            .IsGroupCompany = blnGroupCo
            .RegAddr = strregaddr
            ' VATNO and CSTNO are assigned a second time from the same fields, so the values the
            ' data layer holds do not change.
            .VATNO = strVATNO
            .CSTNO = strCSTNO
            .AuthHead = strauthhead
            ' The data layer receives the Double field directly. Only this object's own property
            ' goes through String.
            .Authamt = dblauthamt
            .Tan = strTan
            .TDSPerson = strTDSPerson
            .TDSDesig = strTDSDesig
            .BSRCode = strBSRCode
            ' Only the add path sends the import company id; fnEditCompany leaves it off.
            .ImportCoId = intImportCoId
            .IsExcise = blnIsExcise
            .ServiceTaxNo = strServiceTaxNo
            .CoDivCode = strCoDivCode
            .CoRangeCode = strCoRangeCode
            .CoCommCode = strCoCommCode
            .CoAcCode = strCoAcCode
            .ServiceAcCode = strServiceAcCode
            .GSTINNo = strGSTINNo
            .GSTPer = dblGSTPer
            .CoECessCode = strCoECessCode
            .CoHcessCode = strCoHCessCode
            .CoCatgCode = strCoCatgCode
            .EccCodeNo = strEccCodeNo
            .DivisionCode = strDivisions
            .RegnNumber = strRegn
            .RangeNumber = strRangeNo
            .CommissionerateNo = strCommissionrate
            .PLACurrent = strPLACurrent
            .RG23II_OpBal = dblRG23II
            .PLA_OpBal = dblPLAOpBal
            .RG23II_OpBal_AddlEx = dblRG23IIAddlEx
            .RG23II_OpBal_Cess = dblRG23IICess
            .RG23II_OpBal_HSECess = dblRG23IIHSECess
            .MfgrsOf = strMfgrsOf
            .Co_Place = strCo_Place
            .STExempt = strSTExempt
            .Terms1 = strTerms1
            .Terms2 = strTerms2
            .TinNo = strTinNo
            .LogoImg = strLogoImg
            .LetterHeadImg = strLetterHeadImg
            .BankCo1 = strBankCo1
            .BankCo2 = strBankCo2
            .BankCo3 = strBankCo3
            .BankCo4 = strBankCo4
            .BankCo5 = strBankCo5
            .LUTNO = strLUTNO
            .GstRange = strGstRange
            .IsValidUpTo = blnIsValidUpTo
            ' An unset ValidUpTo goes out as Date.MinValue together with IsValidUpTo False. Both
            ' are sent in every add.
            .ValidUpTo = dtpValidUpTo
            .MSMENO = strMSMENO
            .IsDateOfCommencement = blnIsDateOfCommencement
            .DateOfCommencement = dtpDateOfCommencement
            .Gender = strGender
            .AadharNo = strAadharNo
            .MobileITR = strMobileITR
            .FatherName = strFatherName
            .Ward = strWard
            .ResStatus = strResStatus
            .AgeCategory = strAgeCategory
            ' Both IT passwords are copied exactly as stored, with the same assignments repeated
            ' in fnEditCompany.
            .ITLoginPW = strITLoginPW
            .ITAISPW = strITAISPW
            .CO_First_Name = strCO_First_Name
            .CO_Middle_Name = strCO_Middle_Name
            .CO_Last_Name = strCO_Last_Name
            .CO_Employer_Category = strCO_Employer_Category
            .CO_Return_Filed_Us = strCO_Return_Filed_Us
            .CO_Is_Revised_Return = blnCO_Is_Revised_Return
            ' Sent whether or not CO_Is_Revised_Return is True, so an unset date reaches the data
            ' layer as Date.MinValue.
            .CO_Original_Return_Date = dtCO_Original_Return_Date
            .CO_Original_Ack_No = strCO_Original_Ack_No
            .CO_Is_Audit_Applicable = blnCO_Is_Audit_Applicable
            .CO_Audit_Date = dtCO_Audit_Date
            .CO_Auditor_Name = strCO_Auditor_Name
            .CO_Auditor_PAN = strCO_Auditor_PAN
            .CO_Auditor_Membership_No = strCO_Auditor_Membership_No
            .CO_Representative_Capacity = strCO_Representative_Capacity
            .CO_Representative_Name = strCO_Representative_Name
            .CO_Representative_PAN = strCO_Representative_PAN
            .CO_CA_FirmStatus = strCO_CA_FirmStatus
            .CO_CA_FRN = strCO_CA_FRN
            .CO_CA_SignName = strCO_CA_SignName
            .CO_CA_SignDesig = strCO_CA_SignDesig
            .CO_CA_UDIN = strCO_CA_UDIN
            ' Returns the data layer's Boolean unchanged. No field on this object, CompanyId
            ' included, is updated from the insert, so a new company id has to be read back some
            ' other way.
            Return .fnAddNewCompany()
        End With
    End Function

    'Function to Update a Company Record in Company Master
    Public Function fnEditCompany() As Boolean
        ' Sends CompanyId as both Id and LoggedCompanyId. The field list matches fnAddNewCompany
        ' except for ImportCoId, which only the add path sends.
        With clsDataLayer
            ' Id is set before anything else so the update targets CompanyId. The same value is
            ' also sent as LoggedCompanyId further down.
            .Id = intCompanyID
            .DBName = strdbname
            .IsBirthDate = blnIsBirthDate
            .Name = strName
            .ShortName = strShortName
            .Address1 = strAddress1
            .Address2 = strAddress2
            .City = strCity
            .PinCode = strPinCode
            .Telephone = strContact_No
            .Fax = strFax
            .Email = strEmail
            .Website = strWebSite
            .Remarks = strRemarks
            .Greetings = strGreetings
            .Pan = strPan
            .Circle = strCircle
            .EccNo = strEccNo
            .TDSAcNo = strTDSAcNo
            .TDSPersonDesg = strTDSPersonDesg
            .TDSPersonName = strTDSPersonName
            .Active_Status = blnActive_Status
            .Lock_Status = blnLock_Status
            .UserId = intUserID
            .StartDate = dtStartDate
            .IsInventoryMaintained = blnInventory
            .LoggedCompanyId = intCompanyID
            .TDSSurChargePer = dblTDSSurChargePer
            .TDSCessPer = dblTDSCessPer
            .TDSBankName = strTDSBankName
            .IsGroupCompany = blnGroupCo
            .GroupCompanies = strGroupCos
            .VATNO = strVATNO
            .CSTNO = strCSTNO
            .CoDrugLic1 = strCoDrugLic11
            .CoDrugLic2 = strCoDrugLic12
            .IsMarkrting = blnMarketing
            .SCAccountHead = strSCAcHead
            .SCAmount = dblSCAmt
            .Country = strCountry
            .State = strState
            .StateCode = strStateCode
            .City = strCity
            .PinCode = strPinCode
            .BirtDate = dtpBirtDate
            .Nri = IsNri
            .Address3 = strAddress3
            .Address4 = strAddress4
            .GrpCoId = intGrpCoId
            ' IsGroupCompany is assigned again with the value already sent above, so the data
            ' layer ends with the same flag.
            .IsGroupCompany = blnGroupCo
            .RegAddr = strregaddr
            .VATNO = strVATNO
            .CSTNO = strCSTNO
            .AuthHead = strauthhead
            .Authamt = dblauthamt
            .Tan = strTan
            .TDSPerson = strTDSPerson
            .TDSDesig = strTDSDesig
            .BSRCode = strBSRCode
            .IsExcise = blnIsExcise
            .ServiceTaxNo = strServiceTaxNo
            .CoDivCode = strCoDivCode
            .CoRangeCode = strCoRangeCode
            .CoCommCode = strCoCommCode
            .CoAcCode = strCoAcCode
            .ServiceAcCode = strServiceAcCode
            .GSTINNo = strGSTINNo
            .GSTPer = dblGSTPer
            .CoECessCode = strCoECessCode
            .CoHcessCode = strCoHCessCode
            .EccCodeNo = strEccCodeNo
            .DivisionCode = strDivisions
            .RegnNumber = strRegn
            .RangeNumber = strRangeNo
            .CommissionerateNo = strCommissionrate
            .PLACurrent = strPLACurrent
            .RG23II_OpBal = dblRG23II
            .PLA_OpBal = dblPLAOpBal
            .RG23II_OpBal_AddlEx = dblRG23IIAddlEx
            .RG23II_OpBal_Cess = dblRG23IICess
            .RG23II_OpBal_HSECess = dblRG23IIHSECess
            ' CoCatgCode sits later in this list than in fnAddNewCompany, but it is the same field
            ' with the same value.
            .CoCatgCode = strCoCatgCode
            .MfgrsOf = strMfgrsOf
            .Co_Place = strCo_Place
            .STExempt = strSTExempt
            .Terms1 = strTerms1
            .Terms2 = strTerms2
            .TinNo = strTinNo
            .LogoImg = strLogoImg
            .LetterHeadImg = strLetterHeadImg
            .BankCo1 = strBankCo1
            .BankCo2 = strBankCo2
            .BankCo3 = strBankCo3
            .BankCo4 = strBankCo4
            .BankCo5 = strBankCo5
            .LUTNO = strLUTNO
            .GstRange = strGstRange
            .IsValidUpTo = blnIsValidUpTo
            .ValidUpTo = dtpValidUpTo
            .MSMENO = strMSMENO
            .IsDateOfCommencement = blnIsDateOfCommencement
            .DateOfCommencement = dtpDateOfCommencement
            .Gender = strGender
            .AadharNo = strAadharNo
            .MobileITR = strMobileITR
            .FatherName = strFatherName
            .Ward = strWard
            .ResStatus = strResStatus
            .AgeCategory = strAgeCategory
            .ITLoginPW = strITLoginPW
            .ITAISPW = strITAISPW
            .CO_First_Name = strCO_First_Name
            .CO_Middle_Name = strCO_Middle_Name
            .CO_Last_Name = strCO_Last_Name
            .CO_Employer_Category = strCO_Employer_Category
            .CO_Return_Filed_Us = strCO_Return_Filed_Us
            .CO_Is_Revised_Return = blnCO_Is_Revised_Return
            .CO_Original_Return_Date = dtCO_Original_Return_Date
            .CO_Original_Ack_No = strCO_Original_Ack_No
            .CO_Is_Audit_Applicable = blnCO_Is_Audit_Applicable
            .CO_Audit_Date = dtCO_Audit_Date
            .CO_Auditor_Name = strCO_Auditor_Name
            .CO_Auditor_PAN = strCO_Auditor_PAN
            .CO_Auditor_Membership_No = strCO_Auditor_Membership_No
            .CO_Representative_Capacity = strCO_Representative_Capacity
            .CO_Representative_Name = strCO_Representative_Name
            .CO_Representative_PAN = strCO_Representative_PAN
            .CO_CA_FirmStatus = strCO_CA_FirmStatus
            .CO_CA_FRN = strCO_CA_FRN
            .CO_CA_SignName = strCO_CA_SignName
            .CO_CA_SignDesig = strCO_CA_SignDesig
            .CO_CA_UDIN = strCO_CA_UDIN
            ' Nothing on this object is refreshed after the update. ComDataTable and
            ' GroupComDataTable keep their old rows until prcGetCompanyDetails or fnGetCompanyList
            ' runs again.
            Return .fnEditCompany()
        End With
    End Function

    ''' <summary>
    ''' Sends StartDate with CompanyId and returns the data layer's string unchanged.
    ''' </summary>
    Public Function fnValidateCompanyStartDate() As String
        With clsDataLayer
            .DBName = strdbname
            .StartDate = dtStartDate
            .Id = intCompanyID
            ' The data layer's string is returned without inspection. This method does not itself
            ' decide whether the start date is accepted.
            Return .fnValidateCompanyStartDate()
        End With
    End Function

    'Function to the run the Stored Procedure to check the Duplicate Company generate a message accordingly
    Public Function fnIsDuplicateCompany() As String
        ' Sends CompanyId with Name and ShortName. The String result comes straight from the data
        ' layer.
        With clsDataLayer
            ' A fresh object has CompanyId zero, and that zero is what goes out as Id when
            ' checking a company that has not been saved yet.
            .DBName = strdbname
            .Id = intCompanyID
            .Name = strName
            .ShortName = strShortName
            Return .fnIsDuplicateCompany()
        End With
    End Function

    ''' <summary>
    ''' Only StartDate is set here. DBName and Id on the shared data layer keep whatever an earlier
    ''' call on this object left in them.
    ''' </summary>
    Public Function fnValidateCompanyStartDateInPeriodMaster() As Boolean
        With clsDataLayer
            .StartDate = dtStartDate
            Return .fnValidateCompanyStartDateInPeriodMaster()
        End With
    End Function

    ''' <summary>
    ''' Asks by CompanyId only. The local IsGroupCompany flag is neither sent nor updated, so the
    ''' two can disagree after this call.
    ''' </summary>
    Public Function fnIsGroupCompany() As Boolean
        With clsDataLayer
            .Id = intCompanyID
            .DBName = strdbname
            Return .fnIsGroupCompany()
        End With
    End Function

    ''' <summary>
    ''' Like fnIsGroupCompany, this sends only CompanyId and DBName and leaves every field on this
    ''' object unchanged.
    ''' </summary>
    Public Function fnIsLastGroupCompany() As Boolean
        With clsDataLayer
            .Id = intCompanyID
            .DBName = strdbname
            Return .fnIsLastGroupCompany()
        End With
    End Function

    ''' <summary>
    ''' Stored as a Double with no range check. For example, 12.5 reaches the data layer as 12.5
    ''' when fnSaveGPPercent runs.
    ''' </summary>
    Public Property GpPercent() As Double
        Get
            Return dblGpPercent
        End Get
        Set(value As Double)
            dblGpPercent = value
        End Set
    End Property

    ''' <summary>
    ''' Stores GpPercent against CompanyId, which the data layer receives as LoggedCompanyId.
    ''' </summary>
    Public Function fnSaveGPPercent() As Boolean
        ' LoggedCompanyId stays on the shared data layer after this call, where the add and edit
        ' methods will overwrite it with CompanyId again.
        With clsDataLayer
            .LoggedCompanyId = intCompanyID
            .GpPercent = dblGpPercent
            .DBName = strdbname
            Return .fnSaveGPPercent()
        End With
    End Function

    ''' <summary>
    ''' Reads by CompanyId, passed as LoggedCompanyId.
    ''' </summary>
    Public Function fnGetGPPercent() As DataTable
        ' The returned table is handed straight back and is not copied into GpPercent, so that
        ' property keeps its last assigned value.
        With clsDataLayer
            .LoggedCompanyId = intCompanyID
            .DBName = strdbname
            Return .fnGetGPPercent()
        End With
    End Function

    ''' <summary>
    ''' Apart from clsDataLayer, every field keeps its default: Nothing for strings and tables, zero
    ''' for numbers, False for flags and Date.MinValue for dates.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Every method dereferences clsDataLayer, so it must exist before any call. Otherwise a
        ' NullReferenceException is thrown.
        clsDataLayer = New SolleTix.Galnelin.DataLayer.clsDataLayer
    End Sub
End Class
