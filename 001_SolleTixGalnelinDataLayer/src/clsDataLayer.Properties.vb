' The properties the business layer (004) sets and reads on clsDataLayer, each over the
' Private field that clsDataLayer.vb declares for it.
Partial Public Class clsDataLayer

    ''' <summary>
    ''' The getter and setter read and write blnMaintInvent directly, with no check and no side
    ''' effect, so a read returns whatever was last assigned on this instance. A caller passing
    ''' Nothing stores False, because Nothing becomes the default of the Boolean parameter.
    ''' </summary>
    Public Property MaintInvent() As Boolean
        Get
            Return blnMaintInvent
        End Get
        Set(ByVal Value As Boolean)
            blnMaintInvent = Value
        End Set
    End Property

    ''' <summary>
    ''' Any String is kept exactly as passed, including Nothing and the empty string. The property
    ''' does not trim, check or convert it, so a caller that needs a non-empty value must test it
    ''' itself.
    ''' </summary>
    Public Property PS() As String
        Get
            Return strPS
        End Get
        Set(ByVal Value As String)
            strPS = Value
        End Set
    End Property

    ''' <summary>
    ''' DataTable is a reference type, so the getter returns the same table held in dtPosition, not
    ''' a copy. Rows that a caller adds or removes through that reference show up in every later
    ''' read of Position. Nothing is accepted and is read back as Nothing, so callers should test it
    ''' before touching Rows.
    ''' </summary>
    Public Property Position() As DataTable
        Get
            Return dtPosition
        End Get
        Set(ByVal Value As DataTable)
            dtPosition = Value
        End Set
    End Property

    ''' <summary>
    ''' The parameter is an Integer, so Nothing arrives as 0. A zero or negative id is stored
    ''' without complaint, and the property does not look the id up anywhere.
    ''' </summary>
    Public Property Bank_Id() As Integer
        Get
            Return intBank_Id
        End Get
        Set(ByVal Value As Integer)
            intBank_Id = Value
        End Set
    End Property

    ''' <summary>
    ''' ChqHeight, ChqWidth, RulerHeight and RulerWidth are four separate Double slots. Setting one
    ''' leaves the other three unchanged, and no bounds are checked, so zero, negative or NaN values
    ''' are stored and read back as given.
    ''' </summary>
    Public Property ChqHeight() As Double
        Get
            Return intChqHeight
        End Get
        Set(ByVal Value As Double)
            intChqHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here ties the width to ChqHeight. Setting only one of them, or swapping them, is
    ''' stored as given.
    ''' </summary>
    Public Property ChqWidth() As Double
        Get
            Return intChqWidth
        End Get
        Set(ByVal Value As Double)
            intChqWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Like the cheque sizes, the ruler height is kept as a plain Double, with no rounding and no
    ''' unit conversion in the property.
    ''' </summary>
    Public Property RulerHeight() As Double
        Get
            Return intRulerHeight
        End Get
        Set(ByVal Value As Double)
            intRulerHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' It is independent of RulerHeight. A caller that changes one ruler size keeps the other from
    ''' its earlier assignment on this instance.
    ''' </summary>
    Public Property RulerWidth() As Double
        Get
            Return intRulerWidth
        End Get
        Set(ByVal Value As Double)
            intRulerWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' SignName and SignDesig are two separate strings. Setting the name does not clear or change
    ''' the designation, so after a new name is set, a designation left over from an earlier use of
    ''' the instance remains.
    ''' </summary>
    Public Property SignName() As String
        Get
            Return strSignName
        End Get
        Set(ByVal Value As String)
            strSignName = Value
        End Set
    End Property

    Public Property SignDesig() As String
        Get
            Return strSignDesig
        End Get
        Set(ByVal Value As String)
            strSignDesig = Value
        End Set
    End Property

    ''' <summary>
    ''' This table is shared by reference in the same way as Position. If the setter later swaps in
    ''' a new table, a caller that already took the old table from the getter still holds the old
    ''' one and will not see the new rows.
    ''' </summary>
    Public Property TemplateData() As DataTable
        Get
            Return dtTemplateData
        End Get
        Set(ByVal Value As DataTable)
            dtTemplateData = Value
        End Set
    End Property

    ''' <summary>
    ''' The path is stored verbatim. There is no normalising and no existence check, so a relative
    ''' path or a trailing separator is kept exactly as passed.
    ''' </summary>
    Public Property DataPath() As String
        Get
            Return strDataPath
        End Get
        Set(ByVal Value As String)
            strDataPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic identifiers are not case-sensitive, so callers may write LogPath or logPath and
    ''' reach this same property. Like DataPath, it does no file checks.
    ''' </summary>
    Public Property logPath() As String
        Get
            Return strLogPath
        End Get
        Set(ByVal Value As String)
            strLogPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so a caller passing Nothing stores the minimum Date value, not an
    ''' empty one. TStartDate and TEndDate are held separately, and nothing here checks that the
    ''' start falls on or before the end.
    ''' </summary>
    Public Property TStartDate() As Date
        Get
            Return dtTStartDate
        End Get
        Set(ByVal Value As Date)
            dtTStartDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Each setter touches only its own field. Setting the end before the start therefore leaves
    ''' the same state as the reverse order, and a start later than the end is kept as given.
    ''' </summary>
    Public Property TEndDate() As Date
        Get
            Return dtTEndDate
        End Get
        Set(ByVal Value As Date)
            dtTEndDate = Value
        End Set
    End Property

    ''' <summary>
    ''' This holds a single Date in dtdate. As with the other Date properties, it carries both a
    ''' date part and a time part, and neither is dropped here.
    ''' </summary>
    Public Property Date1() As Date
        Get
            Return dtdate
        End Get
        Set(ByVal Value As Date)
            dtdate = Value
        End Set
    End Property

    ''' <summary>
    ''' The budget table is returned and stored by reference. Edits made to the returned table
    ''' change the table this instance holds.
    ''' </summary>
    Public Property DtPnLBudget() As DataTable
        Get
            Return dtbudget
        End Get
        Set(ByVal Value As DataTable)
            dtbudget = Value
        End Set
    End Property

    ''' <summary>
    ''' The budget name is stored apart from DtPnLBudget. Replacing the table does not update the
    ''' name, and replacing the name does not update the table.
    ''' </summary>
    Public Property BudgetName() As String
        Get
            Return strBudgetName
        End Get
        Set(ByVal Value As String)
            strBudgetName = Value
        End Set
    End Property

    ''' <summary>
    ''' ToMonth is an Integer with no range check, so 0, 13 or -1 are all stored. Nothing here
    ''' requires FromMonth to be at most ToMonth. For example, FromMonth = 10 and ToMonth = 3 are
    ''' both kept as given, and any wrap-around meaning belongs to the code that reads them.
    ''' </summary>
    Public Property ToMonth() As Integer
        Get
            Return intTOMonth
        End Get
        Set(ByVal Value As Integer)
            intTOMonth = Value
        End Set
    End Property

    ''' <summary>
    ''' FromMonth is independent of ToMonth. It can be assigned before or after ToMonth and the
    ''' result is the same.
    ''' </summary>
    Public Property FromMonth() As Integer
        Get
            Return intFromMonth
        End Get
        Set(ByVal Value As Integer)
            intFromMonth = Value
        End Set
    End Property

    ''' <summary>
    ''' The cost centre text is kept verbatim, including case and surrounding spaces. Any lookup
    ''' that compares it must allow for that.
    ''' </summary>
    Public Property CostCenter() As String
        Get
            Return strCostCenter
        End Get
        Set(ByVal Value As String)
            strCostCenter = Value
        End Set
    End Property

    ''' <summary>
    ''' Serial is held as a String, so leading zeros survive. For example, "0042" is read back as
    ''' "0042", whereas an Integer would hold 42.
    ''' </summary>
    Public Property Serial() As String
        Get
            Return strSerial
        End Get
        Set(ByVal Value As String)
            strSerial = Value
        End Set
    End Property

    ''' <summary>
    ''' Key only holds a String in strKey. It does no hashing, checking or encoding on the way in or
    ''' out.
    ''' </summary>
    Public Property Key() As String
        Get
            Return strKey
        End Get
        Set(ByVal Value As String)
            strKey = Value
        End Set
    End Property

    ''' <summary>
    ''' Dsc stores a String in strdsc with no length limit applied in the property.
    ''' </summary>
    Public Property Dsc() As String
        Get
            Return strdsc
        End Get
        Set(ByVal Value As String)
            strdsc = Value
        End Set
    End Property

    ''' <summary>
    ''' The five prop_Li_ properties expose the fields Li_Name, Li_Address, Li_Phone, Li_Email and
    ''' Li_website. Only the properties carry the prop_ prefix. Each is a separate String, so
    ''' setting one leaves the rest as they were.
    ''' </summary>
    Public Property prop_Li_Name() As String
        Get
            Return Li_Name
        End Get
        Set(ByVal Value As String)
            Li_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' The address is one String. Line breaks and commas inside it are kept as passed and are not
    ''' split into parts.
    ''' </summary>
    Public Property prop_Li_Address() As String
        Get
            Return Li_Address
        End Get
        Set(ByVal Value As String)
            Li_Address = Value
        End Set
    End Property

    ''' <summary>
    ''' The phone number is kept as text, so a leading zero, a plus sign or spaces stay exactly as
    ''' entered.
    ''' </summary>
    Public Property prop_Li_Phone() As String
        Get
            Return Li_Phone
        End Get
        Set(ByVal Value As String)
            Li_Phone = Value
        End Set
    End Property

    ''' <summary>
    ''' The e-mail text is stored without any format check. An empty string or Nothing is accepted.
    ''' </summary>
    Public Property prop_Li_Email() As String
        Get
            Return Li_Email
        End Get
        Set(ByVal Value As String)
            Li_Email = Value
        End Set
    End Property

    ''' <summary>
    ''' The website text is stored as passed. Note the lower-case w in the field and property names;
    ''' it makes no difference to callers, because identifiers are not case-sensitive.
    ''' </summary>
    Public Property prop_Li_website() As String
        Get
            Return Li_website
        End Get
        Set(ByVal Value As String)
            Li_website = Value
        End Set
    End Property

    ''' <summary>
    ''' Despite its Is prefix, this property is typed String, not Boolean. The property keeps
    ''' whatever text is passed and does not map it to True or False, so a reader must compare the
    ''' text itself.
    ''' </summary>
    Public Property IsUnadjusted() As String
        Get
            Return strUnadjusted
        End Get
        Set(ByVal Value As String)
            strUnadjusted = Value
        End Set
    End Property

    ''' <summary>
    ''' Being a String, the roll number keeps leading zeros and letters. For example, "007" stays
    ''' "007".
    ''' </summary>
    Public Property RollNo() As String
        Get
            Return strRollNo
        End Get
        Set(ByVal Value As String)
            strRollNo = Value
        End Set
    End Property

    ''' <summary>
    ''' The unit text is stored in strUnit unchanged. The property name Unitstr differs from the
    ''' field name, so a search for strUnit leads here.
    ''' </summary>
    Public Property Unitstr() As String
        Get
            Return strUnit
        End Get
        Set(ByVal Value As String)
            strUnit = Value
        End Set
    End Property

    ''' <summary>
    ''' The count is an Integer with no range check. Zero or a negative number is stored as given,
    ''' and nothing in this property applies it to any other value.
    ''' </summary>
    Public Property DecimalPoints() As Integer
        Get
            Return intDecimalPoints
        End Get
        Set(ByVal Value As Integer)
            intDecimalPoints = Value
        End Set
    End Property

    ''' <summary>
    ''' InventoryReq and MaintInvent are separate Booleans. Setting one does not change the other.
    ''' </summary>
    Public Property InventoryReq() As Boolean
        Get
            Return blnInventoryReq
        End Get
        Set(ByVal Value As Boolean)
            blnInventoryReq = Value
        End Set
    End Property

    ''' <summary>
    ''' This Boolean is stored on its own. A caller passing Nothing stores False.
    ''' </summary>
    Public Property DiscAppl() As Boolean
        Get
            Return blnDiscAppl
        End Get
        Set(ByVal Value As Boolean)
            blnDiscAppl = Value
        End Set
    End Property

    Public Property Person() As String
        Get
            Return strPerson
        End Get
        Set(ByVal Value As String)
            strPerson = Value
        End Set
    End Property

    ''' <summary>
    ''' MinStock is an Integer. Where implicit narrowing is allowed, a Double such as 2.5 passed in
    ''' is rounded to even, giving 2, and 3.5 becomes 4, before the setter runs.
    ''' </summary>
    Public Property MinStock() As Integer
        Get
            Return intMinStock
        End Get
        Set(ByVal Value As Integer)
            intMinStock = Value
        End Set
    End Property

    ''' <summary>
    ''' Wt, DP and MRP are three independent Doubles. The setters keep any fraction exactly as the
    ''' Double can represent it.
    ''' </summary>
    Public Property Wt() As Double
        Get
            Return dblWt
        End Get
        Set(ByVal Value As Double)
            dblWt = Value
        End Set
    End Property

    ''' <summary>
    ''' No relation between DP and MRP is enforced. For example, DP = 120 with MRP = 100 is stored
    ''' just as given.
    ''' </summary>
    Public Property DP() As Double
        Get
            Return dblDP
        End Get
        Set(ByVal Value As Double)
            dblDP = Value
        End Set
    End Property

    ''' <summary>
    ''' MRP is a Double, so a decimal amount such as 0.1 is held as the nearest binary fraction, not
    ''' an exact decimal.
    ''' </summary>
    Public Property MRP() As Double
        Get
            Return dblMRP
        End Get
        Set(ByVal Value As Double)
            dblMRP = Value
        End Set
    End Property

    ''' <summary>
    ''' Zip1 through Zip5 are five unrelated String slots, each with its own field. Setting Zip3
    ''' does not touch Zip1, Zip2, Zip4 or Zip5.
    ''' </summary>
    Public Property Zip1() As String
        Get
            Return strZip1
        End Get
        Set(ByVal Value As String)
            strZip1 = Value
        End Set
    End Property

    Public Property Zip2() As String
        Get
            Return strZip2
        End Get
        Set(ByVal Value As String)
            strZip2 = Value
        End Set
    End Property

    Public Property Zip3() As String
        Get
            Return strZip3
        End Get
        Set(ByVal Value As String)
            strZip3 = Value
        End Set
    End Property

    Public Property Zip4() As String
        Get
            Return strZip4
        End Get
        Set(ByVal Value As String)
            strZip4 = Value
        End Set
    End Property

    ''' <summary>
    ''' Zip5 holds a String as passed, like Zip1 to Zip4. Nothing here requires them to be filled in
    ''' order.
    ''' </summary>
    Public Property Zip5() As String
        Get
            Return strZip5
        End Get
        Set(ByVal Value As String)
            strZip5 = Value
        End Set
    End Property

    ''' <summary>
    ''' IsDiscontinued and IsCatalog are independent flags. Both may be True at once.
    ''' </summary>
    Public Property IsDiscontinued() As Boolean
        Get
            Return blnIsDiscontinued
        End Get
        Set(ByVal Value As Boolean)
            blnIsDiscontinued = Value
        End Set
    End Property

    ''' <summary>
    ''' The item group is identified here only by its name text. No id is kept alongside it.
    ''' </summary>
    Public Property ItemGroupName() As String
        Get
            Return strItemGroupName
        End Get
        Set(ByVal Value As String)
            strItemGroupName = Value
        End Set
    End Property

    Public Property IsCatalog() As Boolean
        Get
            Return blnIsCatalog
        End Get
        Set(ByVal Value As Boolean)
            blnIsCatalog = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name Opbal_IM differs from its field dblOpBal. The value is a Double and may be
    ''' negative, because nothing here checks its sign.
    ''' </summary>
    Public Property Opbal_IM() As Double
        Get
            Return dblOpBal
        End Get
        Set(ByVal Value As Double)
            dblOpBal = Value
        End Set
    End Property

    ''' <summary>
    ''' HSNCode is a String, so a code with leading zeros keeps them. For example, "0401" is not
    ''' shortened to 401.
    ''' </summary>
    Public Property HSNCode() As String
        Get
            Return strHSNCode
        End Get
        Set(ByVal Value As String)
            strHSNCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name DtpEndDate differs from its field DateEndDate. It is a plain Date holder,
    ''' independent of TEndDate and CheEndDate.
    ''' </summary>
    Public Property DtpEndDate() As Date
        Get
            Return DateEndDate
        End Get
        Set(ByVal Value As Date)
            DateEndDate = Value
        End Set
    End Property

    ''' <summary>
    ''' CheEndDate is declared before CheStartDate, but order does not matter. Each writes only its
    ''' own field, and an end earlier than the start is not rejected.
    ''' </summary>
    Public Property CheEndDate() As Date
        Get
            Return dtCheEndDate
        End Get
        Set(ByVal Value As Date)
            dtCheEndDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The start date is stored as given. Passing Nothing stores the minimum Date value.
    ''' </summary>
    Public Property CheStartDate() As Date
        Get
            Return dtCheStartDate
        End Get
        Set(ByVal Value As Date)
            dtCheStartDate = Value
        End Set
    End Property

    ''' <summary>
    ''' ImagePath, LogoPath and qrPath are stored verbatim. Nothing here checks that a file or
    ''' folder exists at the path.
    ''' </summary>
    Public Property ImagePath() As String
        Get
            Return strImagePath
        End Get
        Set(ByVal Value As String)
            strImagePath = Value
        End Set
    End Property

    Public Property LogoPath() As String
        Get
            Return strLogoPath
        End Get
        Set(ByVal Value As String)
            strLogoPath = Value
        End Set
    End Property

    Public Property qrPath() As String
        Get
            Return strqrPath
        End Get
        Set(ByVal Value As String)
            strqrPath = Value
        End Set
    End Property

    ''' <summary>
    ''' LogoImg is kept apart from LogoPath. Changing one does not update the other.
    ''' </summary>
    Public Property LogoImg() As String
        Get
            Return strLogoImg
        End Get
        Set(ByVal Value As String)
            strLogoImg = Value
        End Set
    End Property

    ''' <summary>
    ''' The letterhead string is stored in strLetterHeadimg with no processing.
    ''' </summary>
    Public Property LetterHeadImg() As String
        Get
            Return strLetterHeadimg
        End Get
        Set(ByVal Value As String)
            strLetterHeadimg = Value
        End Set
    End Property

    ''' <summary>
    ''' FirstName, MiddleName and LastName are three separate strings. No combined full name is
    ''' built here, so a caller joining them must handle a middle name that is Nothing or empty.
    ''' </summary>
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
    ''' The property Standard reads and writes the field strClass, so a search for strClass leads
    ''' here.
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

    ''' <summary>
    ''' SchoolFrom and SchTimingTo are Date values, even though their fields carry a dbl prefix.
    ''' When only a time of day matters, the date part assigned with it is still kept.
    ''' </summary>
    Public Property SchoolFrom() As Date
        Get
            Return dblSchFrom
        End Get
        Set(ByVal Value As Date)
            dblSchFrom = Value
        End Set
    End Property

    ''' <summary>
    ''' SchTimingTo is not checked against SchoolFrom. A "to" value earlier than the "from" value is
    ''' stored as given.
    ''' </summary>
    Public Property SchTimingTo() As Date
        Get
            Return dblSchTimingTo
        End Get
        Set(ByVal Value As Date)
            dblSchTimingTo = Value
        End Set
    End Property

    ''' <summary>
    ''' The weekly off day is free text. No day name or number is checked or converted.
    ''' </summary>
    Public Property WeeklyOff() As String
        Get
            Return strWeeklyOff
        End Get
        Set(ByVal Value As String)
            strWeeklyOff = Value
        End Set
    End Property

    ''' <summary>
    ''' ChessSince is an Integer with no range check. Any value, including 0, is stored as given.
    ''' </summary>
    Public Property ChessSince() As Integer
        Get
            Return intChessSince
        End Get
        Set(ByVal Value As Integer)
            intChessSince = Value
        End Set
    End Property

    ''' <summary>
    ''' Each Played count is an Integer and each matching Points value is a Double, so half points
    ''' fit. For example, 9 games with 6.5 points is stored as 9 and 6.5. Nothing checks that points
    ''' stay at or below the games played.
    ''' </summary>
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

    ''' <summary>
    ''' The state count is stored without reference to the national, district or other levels. No
    ''' totals across levels are kept here.
    ''' </summary>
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

    ''' <summary>
    ''' InterSchPlayed and InterSchPoints pair up like the other levels. Each has its own field, so
    ''' updating one leaves the other as before.
    ''' </summary>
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

    ''' <summary>
    ''' LocalPlayed is the last of the played counts. Like the others, it is not summed or checked
    ''' in this class.
    ''' </summary>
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

    ''' <summary>
    ''' FideRating is an Integer, while FideId is a String. So an id with leading zeros keeps them,
    ''' and the rating holds whole numbers only.
    ''' </summary>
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

    ''' <summary>
    ''' IsTuition does not gate the four Tuition properties that follow. Details, schedule and dates
    ''' are stored even when the flag is False.
    ''' </summary>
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

    ''' <summary>
    ''' TuitionFrm and TuitionTo are independent Dates. A "to" earlier than the "from" is kept as
    ''' given.
    ''' </summary>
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

    ''' <summary>
    ''' IsExtraActivity and its Activity properties behave like the Tuition group. The flag and the
    ''' details are set separately and never cleared by each other.
    ''' </summary>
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

    ''' <summary>
    ''' ActivityFrm is a Date stored in a dbl-prefixed field. Passing Nothing stores the minimum
    ''' Date value.
    ''' </summary>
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

    ''' <summary>
    ''' PickUpAddr is stored whether or not IsTransportFac is True. The flag does not clear the
    ''' address.
    ''' </summary>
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

    Public Property Centre() As String
        Get
            Return strCentre
        End Get
        Set(ByVal Value As String)
            strCentre = Value
        End Set
    End Property

    ''' <summary>
    ''' AgeFrm and AgeTo are Integers with no ordering check. For example, AgeFrm = 12 with AgeTo =
    ''' 8 is stored as given.
    ''' </summary>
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

    ''' <summary>
    ''' ExciseService is a DataTable shared by reference. Changes a caller makes to the returned
    ''' table are seen by later reads.
    ''' </summary>
    Public Property ExciseService() As DataTable
        Get
            Return dtExciseService
        End Get
        Set(ByVal Value As DataTable)
            dtExciseService = Value
        End Set
    End Property

    Public Property TrackingUserId() As String
        Get
            Return strTrackingUserId
        End Get
        Set(ByVal Value As String)
            strTrackingUserId = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is typed Char, so it holds exactly one character and never an empty value.
    ''' Nothing becomes ChrW(0). Where implicit narrowing is allowed, a String passed in is cut to
    ''' its first character, so "Service" is stored as "S".
    ''' </summary>
    Public Property ServiceExcise() As Char
        Get
            Return strServiceExcise
        End Get
        Set(ByVal Value As Char)
            strServiceExcise = Value
        End Set
    End Property

    ''' <summary>
    ''' MultiUser is a plain Boolean. Setting it has no effect beyond storing the value.
    ''' </summary>
    Public Property MultiUser() As Boolean
        Get
            Return blnMultiUser
        End Get
        Set(ByVal Value As Boolean)
            blnMultiUser = Value
        End Set
    End Property

    ''' <summary>
    ''' The login date is a Date. Its time part, if any, is kept as passed.
    ''' </summary>
    Public Property pLoginWebsiteDate() As Date
        Get
            Return dtpLoginWebsiteDate
        End Get
        Set(ByVal Value As Date)
            dtpLoginWebsiteDate = Value
        End Set
    End Property

    ''' <summary>
    ''' VisitId and Sch_VisitId are separate Integers. Setting one does not copy into the other.
    ''' </summary>
    Public Property VisitId() As Integer
        Get
            Return intVisitId
        End Get
        Set(ByVal Value As Integer)
            intVisitId = Value
        End Set
    End Property

    Public Property VisitDate() As Date
        Get
            Return dtVisitDate
        End Get
        Set(ByVal Value As Date)
            dtVisitDate = Value
        End Set
    End Property

    Public Property IsVisited() As Boolean
        Get
            Return blnIsVisited
        End Get
        Set(ByVal Value As Boolean)
            blnIsVisited = Value
        End Set
    End Property

    Public Property VisitUserId() As String
        Get
            Return strVisitUserId
        End Get
        Set(ByVal Value As String)
            strVisitUserId = Value
        End Set
    End Property

    ''' <summary>
    ''' VisitInTime and VisitOutTime are Date values, even though their fields carry a str prefix.
    ''' Nothing checks that the out time is after the in time.
    ''' </summary>
    Public Property VisitInTime() As Date
        Get
            Return strVisitInTime
        End Get
        Set(ByVal Value As Date)
            strVisitInTime = Value
        End Set
    End Property

    Public Property VisitOutTime() As Date
        Get
            Return strVisitOutTime
        End Get
        Set(ByVal Value As Date)
            strVisitOutTime = Value
        End Set
    End Property

    ''' <summary>
    ''' The remark is free text stored as passed.
    ''' </summary>
    Public Property VisitRemark() As String
        Get
            Return strVisitRemark
        End Get
        Set(ByVal Value As String)
            strVisitRemark = Value
        End Set
    End Property

    ''' <summary>
    ''' DocFileName is stored verbatim. No path is combined with it here, and no file check is made.
    ''' </summary>
    Public Property DocFileName() As String
        Get
            Return strDocFileName
        End Get
        Set(ByVal Value As String)
            strDocFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' IsTransChanged only stores the value a caller gives. No other setter in this class turns it
    ''' on or off.
    ''' </summary>
    Public Property IsTransChanged() As Boolean
        Get
            Return blnIsTransChanged
        End Get
        Set(ByVal Value As Boolean)
            blnIsTransChanged = Value
        End Set
    End Property

    ''' <summary>
    ''' ForTempTable, ColValMain and ColValMaster are plain Strings with no escaping or checking.
    ''' Their text reaches readers exactly as it was assigned.
    ''' </summary>
    Public Property ForTempTable() As String
        Get
            Return strForTempTable
        End Get
        Set(ByVal Value As String)
            strForTempTable = Value
        End Set
    End Property

    Public Property ColValMain() As String
        Get
            Return strColValMain
        End Get
        Set(ByVal Value As String)
            strColValMain = Value
        End Set
    End Property

    Public Property ColValMaster() As String
        Get
            Return strColValMaster
        End Get
        Set(ByVal Value As String)
            strColValMaster = Value
        End Set
    End Property

    ''' <summary>
    ''' This id is held separately from VisitId, with its own field.
    ''' </summary>
    Public Property Sch_VisitId() As Integer
        Get
            Return intSch_VisitId
        End Get
        Set(ByVal Value As Integer)
            intSch_VisitId = Value
        End Set
    End Property

    ''' <summary>
    ''' The Tracking properties are independent slots. Setting TrackingTransNo, for example, does
    ''' not reset the type, dates, amount or remarks from an earlier use of the same instance.
    ''' </summary>
    Public Property TrackingTransNo() As String
        Get
            Return strTrackingTransNo
        End Get
        Set(ByVal Value As String)
            strTrackingTransNo = Value
        End Set
    End Property

    Public Property TrackingDate() As Date
        Get
            Return dtpTrackingDate
        End Get
        Set(ByVal Value As Date)
            dtpTrackingDate = Value
        End Set
    End Property

    Public Property TrackingParty() As String
        Get
            Return strTrackingParty
        End Get
        Set(ByVal Value As String)
            strTrackingParty = Value
        End Set
    End Property

    Public Property TrackingType() As String
        Get
            Return strTrackingType
        End Get
        Set(ByVal Value As String)
            strTrackingType = Value
        End Set
    End Property

    Public Property TrackingReturnType() As String
        Get
            Return strTrackingReturnType
        End Get
        Set(ByVal Value As String)
            strTrackingReturnType = Value
        End Set
    End Property

    Public Property ExReturnType() As String
        Get
            Return strExReturnType
        End Get
        Set(ByVal Value As String)
            strExReturnType = Value
        End Set
    End Property

    Public Property OriginalRevise() As String
        Get
            Return strOriginalRevise
        End Get
        Set(ByVal Value As String)
            strOriginalRevise = Value
        End Set
    End Property

    ''' <summary>
    ''' TrackingFrmDate and TrackingTODate are not compared. A range with its ends swapped is stored
    ''' as given.
    ''' </summary>
    Public Property TrackingFrmDate() As Date
        Get
            Return dtpTrackingFrmDate
        End Get
        Set(ByVal Value As Date)
            dtpTrackingFrmDate = Value
        End Set
    End Property

    Public Property TrackingTODate() As Date
        Get
            Return dtpTrackingTODate
        End Get
        Set(ByVal Value As Date)
            dtpTrackingTODate = Value
        End Set
    End Property

    ''' <summary>
    ''' The amount paid is a Double with no sign check. A negative value is stored as passed.
    ''' </summary>
    Public Property Tracking_AmtPaid() As Double
        Get
            Return dblTracking_AmtPaid
        End Get
        Set(ByVal Value As Double)
            dblTracking_AmtPaid = Value
        End Set
    End Property

    Public Property Tracking_FileName() As String
        Get
            Return strTracking_FileName
        End Get
        Set(ByVal Value As String)
            strTracking_FileName = Value
        End Set
    End Property

    Public Property Tracking_Remarks() As String
        Get
            Return strTracking_Remarks
        End Get
        Set(ByVal Value As String)
            strTracking_Remarks = Value
        End Set
    End Property

    ''' <summary>
    ''' Trackingid is an Integer. Passing Nothing stores 0.
    ''' </summary>
    Public Property Trackingid() As Integer
        Get
            Return intTrackingid
        End Get
        Set(ByVal Value As Integer)
            intTrackingid = Value
        End Set
    End Property

    Public Property TrackingRptType() As String
        Get
            Return strTrackingRptType
        End Get
        Set(ByVal Value As String)
            strTrackingRptType = Value
        End Set
    End Property

    ''' <summary>
    ''' ConsigneeId is the only Integer in the consignee group; the rest are Strings. Setting a new
    ''' id does not clear the name, address or GSTIN kept from earlier.
    ''' </summary>
    Public Property ConsigneeId() As Integer
        Get
            Return intConsigneeId
        End Get
        Set(ByVal Value As Integer)
            intConsigneeId = Value
        End Set
    End Property

    Public Property ConsigneeName() As String
        Get
            Return strConsigneeName
        End Get
        Set(ByVal Value As String)
            strConsigneeName = Value
        End Set
    End Property

    Public Property ConsigneeAddress1() As String
        Get
            Return strConsigneeAddress1
        End Get
        Set(ByVal Value As String)
            strConsigneeAddress1 = Value
        End Set
    End Property

    Public Property ConsigneeAddress2() As String
        Get
            Return strConsigneeAddress2
        End Get
        Set(ByVal Value As String)
            strConsigneeAddress2 = Value
        End Set
    End Property

    Public Property ConsigneeCity() As String
        Get
            Return strConsigneeCity
        End Get
        Set(ByVal Value As String)
            strConsigneeCity = Value
        End Set
    End Property

    ''' <summary>
    ''' The pincode is a String, so a code with leading zeros keeps them intact.
    ''' </summary>
    Public Property ConsigneePincode() As String
        Get
            Return strConsigneePincode
        End Get
        Set(ByVal Value As String)
            strConsigneePincode = Value
        End Set
    End Property

    Public Property ConsigneeState() As String
        Get
            Return strConsigneeState
        End Get
        Set(ByVal Value As String)
            strConsigneeState = Value
        End Set
    End Property

    ''' <summary>
    ''' ConsigneeStateCode is kept apart from ConsigneeState. Nothing here keeps the two in step.
    ''' </summary>
    Public Property ConsigneeStateCode() As String
        Get
            Return strConsigneeStateCode
        End Get
        Set(ByVal Value As String)
            strConsigneeStateCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The GSTIN text is stored without a length or format check.
    ''' </summary>
    Public Property ConsigneeGSTINNo() As String
        Get
            Return strConsigneeGSTINNo
        End Get
        Set(ByVal Value As String)
            strConsigneeGSTINNo = Value
        End Set
    End Property

    Public Property ConsigneeContactPerson() As String
        Get
            Return strConsigneeContactPerson
        End Get
        Set(ByVal Value As String)
            strConsigneeContactPerson = Value
        End Set
    End Property

    Public Property ConsigneeTelNos() As String
        Get
            Return strConsigneeTelNos
        End Get
        Set(ByVal Value As String)
            strConsigneeTelNos = Value
        End Set
    End Property

    ''' <summary>
    ''' The invoice status is free text. No set of allowed values is enforced here.
    ''' </summary>
    Public Property InvoiceStatus() As String
        Get
            Return strInvoiceStatus
        End Get
        Set(ByVal Value As String)
            strInvoiceStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' WorkdoneTable, WorkStagesTable and FeesDueTable each share their DataTable by reference. A
    ''' caller editing a returned table edits the one this instance holds.
    ''' </summary>
    Public Property WorkdoneTable() As DataTable
        Get
            Return DtWorkdone
        End Get
        Set(ByVal Value As DataTable)
            DtWorkdone = Value
        End Set
    End Property

    Public Property WorkStagesTable() As DataTable
        Get
            Return DtWorkStages
        End Get
        Set(ByVal Value As DataTable)
            DtWorkStages = Value
        End Set
    End Property

    Public Property FeesDueTable() As DataTable
        Get
            Return DtFeesDue
        End Get
        Set(ByVal Value As DataTable)
            DtFeesDue = Value
        End Set
    End Property

    ''' <summary>
    ''' JobNo is a String. Leading zeros and letters are kept as passed.
    ''' </summary>
    Public Property JobNo() As String
        Get
            Return strJobNo
        End Get
        Set(ByVal Value As String)
            strJobNo = Value
        End Set
    End Property

    Public Property JobName() As String
        Get
            Return strJobName
        End Get
        Set(ByVal Value As String)
            strJobName = Value
        End Set
    End Property

    Public Property WorkOrderNo() As String
        Get
            Return strWorkOrderNo
        End Get
        Set(ByVal Value As String)
            strWorkOrderNo = Value
        End Set
    End Property

    ''' <summary>
    ''' WorkOrderDate and RevisedWorkOrderDate are independent. A revised date earlier than the
    ''' first is not rejected.
    ''' </summary>
    Public Property WorkOrderDate() As Date
        Get
            Return dtWorkOrderDate
        End Get
        Set(ByVal Value As Date)
            dtWorkOrderDate = Value
        End Set
    End Property

    Public Property RevisedWorkOrderNo() As String
        Get
            Return strRevisedWorkOrderNo
        End Get
        Set(ByVal Value As String)
            strRevisedWorkOrderNo = Value
        End Set
    End Property

    Public Property RevisedWorkOrderDate() As Date
        Get
            Return dtRevisedWorkOrderDate
        End Get
        Set(ByVal Value As Date)
            dtRevisedWorkOrderDate = Value
        End Set
    End Property

    ''' <summary>
    ''' ValueOfWork is held as text and is not parsed as a number, while TotalFees is an Integer.
    ''' Where implicit narrowing is allowed, a fee of 1500.75 passed to TotalFees would be rounded
    ''' to 1501.
    ''' </summary>
    Public Property ValueOfWork() As String
        Get
            Return strValueOfWork
        End Get
        Set(ByVal Value As String)
            strValueOfWork = Value
        End Set
    End Property

    Public Property TotalFees() As Integer
        Get
            Return strTotalFees
        End Get
        Set(ByVal Value As Integer)
            strTotalFees = Value
        End Set
    End Property

    ''' <summary>
    ''' JobDetails is another DataTable held by reference. Assigning Nothing leaves a later read
    ''' returning Nothing.
    ''' </summary>
    Public Property JobDetails() As DataTable
        Get
            Return dtJobDetails
        End Get
        Set(ByVal Value As DataTable)
            dtJobDetails = Value
        End Set
    End Property

    ''' <summary>
    ''' FeesDueAmt, PrevFeesDueAmt and FeesRecd are separate Doubles. No balance is derived here, so
    ''' with 5000 due and 3000 received, the 2000 left must be worked out by the code that reads
    ''' them.
    ''' </summary>
    Public Property FeesDueAmt() As Double
        Get
            Return dblFeesDue
        End Get
        Set(ByVal Value As Double)
            dblFeesDue = Value
        End Set
    End Property

    Public Property PrevFeesDueAmt() As Double
        Get
            Return dblPrevFeesDue
        End Get
        Set(ByVal Value As Double)
            dblPrevFeesDue = Value
        End Set
    End Property

    Public Property FeesRecd() As Double
        Get
            Return dblFeesRecd
        End Get
        Set(ByVal Value As Double)
            dblFeesRecd = Value
        End Set
    End Property

    Public Property PeriodOfCompletion() As String
        Get
            Return strPeriodOfCompletion
        End Get
        Set(ByVal Value As String)
            strPeriodOfCompletion = Value
        End Set
    End Property

    ''' <summary>
    ''' JobUserMapping and JobServicesMapping are shared by reference like the other tables.
    ''' Replacing one leaves the other unchanged.
    ''' </summary>
    Public Property JobUserMapping() As DataTable
        Get
            Return dtJobUserMapping
        End Get
        Set(ByVal Value As DataTable)
            dtJobUserMapping = Value
        End Set
    End Property

    Public Property JobServicesMapping() As DataTable
        Get
            Return dtJobServicesMapping
        End Get
        Set(ByVal Value As DataTable)
            dtJobServicesMapping = Value
        End Set
    End Property

    ''' <summary>
    ''' JobStatus is free text with no allowed set enforced here.
    ''' </summary>
    Public Property JobStatus() As String
        Get
            Return strJobStatus
        End Get
        Set(ByVal Value As String)
            strJobStatus = Value
        End Set
    End Property

    ''' <summary>
    ''' JobID is an Integer, while JobNo is a String. The two are stored separately and never
    ''' checked against each other.
    ''' </summary>
    Public Property JobID() As Integer
        Get
            Return intJobID
        End Get
        Set(ByVal Value As Integer)
            intJobID = Value
        End Set
    End Property

    Public Property JobUserName() As String
        Get
            Return strJobUserName
        End Get
        Set(ByVal Value As String)
            strJobUserName = Value
        End Set
    End Property

    ''' <summary>
    ''' JobDate is a Date. Passing Nothing stores the minimum Date value, and any time part passed
    ''' in is kept.
    ''' </summary>
    Public Property JobDate() As Date
        Get
            Return dtpJobDate
        End Get
        Set(ByVal Value As Date)
            dtpJobDate = Value
        End Set
    End Property
End Class
