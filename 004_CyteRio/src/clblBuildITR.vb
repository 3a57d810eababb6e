' Builds the income-tax return JSON text in the ITR-2 layout from a sixteen-table DataSet, and
' passes load, validate, save and fetch requests for one company and assessment year through to
' Dl. DBName, CoID and AsstYear must be set before any fn method runs, since every one of those
' methods reads them. fnGenerateITRJSON resolves the form type, fetches the data, names its tables
' by position with NameDataSetTables, and then GenerateITR2JSON calls one builder per schedule.
' The builders turn DataTable rows into Json.NET objects through the GetSafe helpers, which turn
' missing columns, DBNull or unconvertible values into empty strings or zeros. Failures are
' rethrown with a message prefix added at each level.
Imports System.Data
Imports SolleTix.Galnelin.DataLayer
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Public Class clblBuildITR
    Private Dl As New clsDataLayer

    ' Company and Financial Year Properties
    Private strDBName As String
    ''' <summary>
    ''' CoID and AsstYear are passed to every Dl call made in this class, so both must be set before
    ''' any fn method is used. AsstYear is also written verbatim as AssessmentYear in Form_ITR2.
    ''' </summary>
    Private intCoID As Integer
    Private strAsstYear As String

    ' ITR Generation Properties
    Private strTaxRegime As String = "OLD_REGIME"
    ''' <summary>
    ''' Starts as ITR2 and is overwritten by fnGenerateITRJSON with the type it resolved. That
    ''' happens before the data is loaded, so after a failed generation this field still holds the
    ''' type that was attempted.
    ''' </summary>
    Private strITRType As String = "ITR2"
    ''' <summary>
    ''' The defaults for SoftwareName and IntermediaryCity are repeated as fallbacks in
    ''' GetCreationInfo and GetVerification. Setting either property to an empty string or Nothing
    ''' therefore still puts these values into the JSON.
    ''' </summary>
    Private strSoftwareName As String = "PERSONALPACK_ITR"
    Private strIntermediaryCity As String = "PUNE"
    ''' <summary>
    ''' Has no default. When it is left unset or empty, CreationInfo reports JSONCreatedBy as
    ''' TAXPAYER.
    ''' </summary>
    Private strCompanyName As String

    Property DBName() As String
        Get
            Return (strDBName)
        End Get
        Set(ByVal Value As String)
            strDBName = Value
        End Set
    End Property
    Property CoID() As Integer
        Get
            Return (intCoID)
        End Get
        Set(ByVal Value As Integer)
            intCoID = Value
        End Set
    End Property
    Property AsstYear() As String
        Get
            Return (strAsstYear)
        End Get
        Set(ByVal Value As String)
            strAsstYear = Value
        End Set
    End Property

    ' ITR-specific properties
    Property TaxRegime() As String
        Get
            ' Only fnLoadComputationForITR and fnGenerateITRJSON pass the regime on to Dl. Type
            ' detection, detail tables, validation, saving and fetching do not use it.
            Return (strTaxRegime)
        End Get
        Set(ByVal Value As String)
            strTaxRegime = Value
        End Set
    End Property

    Property ITRType() As String
        Get
            ' Setting this before generation has no effect, because fnGenerateITRJSON never reads
            ' it and always replaces it. Reading it afterwards gives the type used for that run:
            ' the override if one was given, otherwise the detected type.
            Return (strITRType)
        End Get
        Set(ByVal Value As String)
            strITRType = Value
        End Set
    End Property

    Property SoftwareName() As String
        Get
            Return (strSoftwareName)
        End Get
        Set(ByVal Value As String)
            strSoftwareName = Value
        End Set
    End Property

    Property IntermediaryCity() As String
        Get
            Return (strIntermediaryCity)
        End Get
        Set(ByVal Value As String)
            strIntermediaryCity = Value
        End Set
    End Property

    Property CompanyName() As String
        Get
            Return (strCompanyName)
        End Get
        Set(ByVal Value As String)
            strCompanyName = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns only the first table of fnGetComputationForITR's result and ignores any other
    ''' tables. Nothing is returned when Dl returns Nothing or a DataSet with no tables, so callers
    ''' must test for Nothing rather than for an empty table.
    ''' </summary>
    Function fnLoadComputationForITR() As DataTable
        Try
            With Dl
                ' DBName is reassigned before the call here and in each other fn method, so
                ' changing the DBName property between calls takes effect on the next call.
                .DBName = strDBName
                Dim dsResult As DataSet = .fnGetComputationForITR(intCoID, strAsstYear, strTaxRegime)

                ' Return first table (Computation table)
                If dsResult IsNot Nothing AndAlso dsResult.Tables.Count > 0 Then
                    Return dsResult.Tables(0)
                Else
                    Return Nothing
                End If
            End With

        Catch ex As Exception
            ' Only the message text is carried into the new exception, so callers do not get the
            ' original exception type or stack trace. The other rethrowing catch blocks in this
            ' class follow the same pattern.
            Throw New Exception("BL Error loading computation: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads the ITRType column from the first row of the first table. With no result, no table or
    ''' no rows it falls back to ITR2. A missing ITRType column makes the row lookup throw, and a
    ''' DBNull value becomes an empty string, which fnGenerateITRJSON then rejects as an invalid
    ''' type.
    ''' </summary>
    Function fnDetectITRType() As String
        Try
            With Dl
                .DBName = strDBName
                Dim dsResult As DataSet = .fnDetectITRType(intCoID, strAsstYear)

                If dsResult IsNot Nothing AndAlso dsResult.Tables.Count > 0 AndAlso dsResult.Tables(0).Rows.Count > 0 Then
                    Return dsResult.Tables(0).Rows(0)("ITRType").ToString()
                Else
                    Return "ITR2" ' Default to ITR-2
                End If
            End With

        Catch ex As Exception
            Throw New Exception("BL Error detecting ITR type: " & ex.Message)
        End Try
    End Function

    Function fnLoadDetailTablesForITR() As DataSet
        Try
            With Dl
                .DBName = strDBName
                ' The DataSet is passed through untouched and its tables are not renamed, unlike
                ' the generation path, which renames tables through NameDataSetTables before
                ' reading them.
                Return .fnGetDetailTablesForITR(intCoID, strAsstYear)
            End With

        Catch ex As Exception
            Throw New Exception("BL Error loading detail tables: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' An empty or Nothing override means the type is detected; any other value is used as given.
    ''' Example: with no override and detection returning ITR2, the complete data is loaded, its
    ''' tables are renamed, and GenerateITR2JSON builds the text. An unknown type such as ITR5
    ''' raises "Invalid ITR Type: ITR5", which the catch below turns into "BL Error generating ITR
    ''' JSON: Invalid ITR Type: ITR5".
    ''' </summary>
    Function fnGenerateITRJSON(Optional itrTypeOverride As String = "") As String
        Try
            Dim detectedITRType As String
            If String.IsNullOrEmpty(itrTypeOverride) Then
                detectedITRType = fnDetectITRType()
            Else
                detectedITRType = itrTypeOverride
            End If
            ' Stored before the data load, so the ITRType property reflects this run even if
            ' loading or generation then throws.
            strITRType = detectedITRType

            ' Load complete ITR data
            With Dl
                .DBName = strDBName
                ' The result must hold at least sixteen tables in a fixed order, because
                ' NameDataSetTables identifies them by position and throws otherwise.
                Dim dsRawData As DataSet = .fnGetCompleteITRData(intCoID, strAsstYear, strTaxRegime)

                ' Map SP output names to method-expected names
                Dim dsITRData = NameDataSetTables(dsRawData)

                ' ToUpper affects only this comparison, so an override of "itr2" selects the ITR-2
                ' generator while strITRType keeps the caller's casing.
                Select Case detectedITRType.ToUpper()
                    Case "ITR1"
                        Return GenerateITR1JSON(dsITRData)
                    Case "ITR2"
                        Return GenerateITR2JSON(dsITRData)
                    Case "ITR3"
                        Return GenerateITR3JSON(dsITRData)
                    Case "ITR4"
                        Return GenerateITR4JSON(dsITRData)
                    Case Else
                        Throw New Exception("Invalid ITR Type: " & detectedITRType)
                End Select
            End With

        Catch ex As Exception
            ' Catches errors from detection and loading, from the generator, and the Invalid ITR
            ' Type error raised above, and puts this method's prefix in front of the inner
            ' message.
            Throw New Exception("BL Error generating ITR JSON: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns Dl's table as it is; nothing in this class reads or acts on its contents.
    ''' </summary>
    Function fnValidateITRData() As DataTable
        Try
            With Dl
                .DBName = strDBName
                Return .fnValidateITRData(intCoID, strAsstYear)
            End With

        Catch ex As Exception
            Throw New Exception("BL Error validating ITR data: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Arguments are passed to Dl in the order company, year, type, content, which differs from
    ''' this method's own parameter order. The Integer result is returned unchanged.
    ''' </summary>
    Function fnSaveITRJSON(jsonContent As String, itrType As String) As Integer
        Try
            With Dl
                .DBName = strDBName
                Return .fnSaveITRJSON(intCoID, strAsstYear, itrType, jsonContent)
            End With

        Catch ex As Exception
            Throw New Exception("BL Error saving ITR JSON: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only CoID and AsstYear are passed to the lookup; no return type is given.
    ''' </summary>
    Function fnGetSavedITRJSON() As DataTable
        Try
            With Dl
                .DBName = strDBName
                Return .fnGetSavedITRJSON(intCoID, strAsstYear)
            End With

        Catch ex As Exception
            Throw New Exception("BL Error retrieving ITR JSON: " & ex.Message)
        End Try
    End Function

    ' ==========================================
    ' JSON GENERATION METHODS (MAIN LOGIC)
    ' ==========================================

    Private Function GenerateITR2JSON(dsITRData As DataSet) As String
        ' Properties appear in the output in the order of the Add calls below. CreationInfo,
        ' Form_ITR2, PartA_GEN1, ScheduleCYLA, ScheduleBFLA, PartB-TI, PartB_TTI and Verification
        ' are always present, sometimes as empty or zero-filled objects. Every other schedule
        ' appears only when its source data has rows.
        Try
            ' Create main ITR JSON object
            Dim mainJson As New JObject()
            ' The three objects nest as ITR, then ITR2, then the schedules, and that nesting is
            ' the shape returned to callers.
            Dim itrJson As New JObject()
            Dim itr2Json As New JObject()

            ' Add Creation Info (manually generated)
            itr2Json.Add("CreationInfo", GetCreationInfo())

            ' Add Form Data for ITR2
            itr2Json.Add("Form_ITR2", GetFormITR2())

            ' Add PartA GEN1 (Personal & Professional Info)
            itr2Json.Add("PartA_GEN1", GetPartA_GEN1(dsITRData))

            ' Add Salary Schedule
            If dsITRData.Tables.Contains("SalaryDetails") AndAlso
               dsITRData.Tables("SalaryDetails").Rows.Count > 0 Then
                ' Each optional schedule checks both that the table name exists and that the table
                ' has rows, so an empty table leaves the schedule out instead of emitting an empty
                ' array.
                itr2Json.Add("ScheduleS", GetScheduleS(dsITRData.Tables("SalaryDetails")))
            End If

            ' Add House Property Schedule
            If dsITRData.Tables.Contains("HPDetails") AndAlso
               dsITRData.Tables("HPDetails").Rows.Count > 0 Then
                itr2Json.Add("ScheduleHP", GetScheduleHP(dsITRData.Tables("HPDetails")))
            End If

            ' Add Capital Gains Schedules (CG & 112A)
            If dsITRData.Tables.Contains("CapitalGains") AndAlso
               dsITRData.Tables("CapitalGains").Rows.Count > 0 Then
                ' Both schedules read the same CapitalGains table. An LTCG row with Tax_Section
                ' 112A therefore appears both in ScheduleCGFor23's long-term list and in
                ' Schedule112A.
                itr2Json.Add("ScheduleCGFor23", GetScheduleCGFor23(dsITRData.Tables("CapitalGains")))
                itr2Json.Add("Schedule112A", GetSchedule112A(dsITRData.Tables("CapitalGains")))
            End If

            ' Add Other Sources Schedule
            If dsITRData.Tables.Contains("OtherSources") AndAlso
               dsITRData.Tables("OtherSources").Rows.Count > 0 Then
                itr2Json.Add("ScheduleOS", GetScheduleOS(dsITRData.Tables("OtherSources")))
            End If

            ' Add VIA (Chapter VIA Deductions)
            If dsITRData.Tables.Contains("VIADeductions") AndAlso
               dsITRData.Tables("VIADeductions").Rows.Count > 0 Then
                itr2Json.Add("ScheduleVIA", GetScheduleVIA(dsITRData.Tables("VIADeductions")))
            End If

            ' Add CYLA (Current Year Loss Adjustment)
            itr2Json.Add("ScheduleCYLA", GetScheduleCYLA(dsITRData))

            ' Add BFLA (Brought Forward Loss Adjustment)
            itr2Json.Add("ScheduleBFLA", GetScheduleBFLA(dsITRData))

            ' Add Part B Total Income
            itr2Json.Add("PartB-TI", GetPartB_TI(dsITRData.Tables("ComputationDetails")))

            ' Add Part B Total Tax Income
            itr2Json.Add("PartB_TTI", GetPartB_TTI(dsITRData.Tables("ComputationDetails")))

            ' Add TDS Schedule
            If dsITRData.Tables.Contains("TDSDetails") Then
                ' Here the table only has to exist; splitting it by Income_Type decides which TDS
                ' schedules appear. Rows whose Income_Type is exactly SALARY go to ScheduleTDS1.
                ' Every other row goes to ScheduleTDS2, including rows with an empty or DBNull
                ' type.
                Dim dtTDSSalary = FilterTDSByType(dsITRData.Tables("TDSDetails"), "SALARY")
                If dtTDSSalary.Rows.Count > 0 Then
                    itr2Json.Add("ScheduleTDS1", GetScheduleTDS1(dtTDSSalary))
                End If
            End If

            If dsITRData.Tables.Contains("TDSDetails") Then
                ' The value TDS_OTHER is not matched literally. FilterTDSByType treats any
                ' argument other than SALARY as a request for the complement of the salary rows.
                Dim dtTDSOther = FilterTDSByType(dsITRData.Tables("TDSDetails"), "TDS_OTHER")
                If dtTDSOther.Rows.Count > 0 Then
                    itr2Json.Add("ScheduleTDS2", GetScheduleTDS2(dtTDSOther))
                End If
            End If

            ' Add IT (Income Tax Payments)
            If dsITRData.Tables.Contains("TaxPayments") AndAlso
               dsITRData.Tables("TaxPayments").Rows.Count > 0 Then
                itr2Json.Add("ScheduleIT", GetScheduleIT(dsITRData.Tables("TaxPayments")))
            End If

            ' Add Foreign Assets Schedule
            If dsITRData.Tables.Contains("ForeignAssets") AndAlso
               dsITRData.Tables("ForeignAssets").Rows.Count > 0 Then
                itr2Json.Add("ScheduleFA", GetScheduleFA(dsITRData.Tables("ForeignAssets")))
            End If

            ' Add Tax Relief
            If dsITRData.Tables.Contains("TaxRelief") AndAlso
               dsITRData.Tables("TaxRelief").Rows.Count > 0 Then
                itr2Json.Add("ScheduleTR", GetScheduleTR(dsITRData.Tables("TaxRelief")))
            End If

            ' Add Verification
            itr2Json.Add("Verification", GetVerification(dsITRData.Tables("TaxpayerInfo")))

            ' Wrap in main structure
            itrJson.Add("ITR2", itr2Json)
            mainJson.Add("ITR", itrJson)

            ' Formatting.Indented produces multi-line, indented text. The JSON content is the same
            ' as unindented output.
            Return mainJson.ToString(Formatting.Indented)

        Catch ex As Exception
            ' Exceptions from any builder, including those GetScheduleBFLA has already wrapped,
            ' are wrapped again here and once more in fnGenerateITRJSON. This gives messages such
            ' as "BL Error generating ITR JSON: Error generating ITR-2 JSON: Error in
            ' GetScheduleBFLA: ...".
            Throw New Exception("Error generating ITR-2 JSON: " & ex.Message)
        End Try
    End Function

    Private Function GenerateITR1JSON(dsITRData As DataSet) As String
        Throw New NotImplementedException("ITR-1 generation will be implemented in next phase")
    End Function

    Private Function GenerateITR3JSON(dsITRData As DataSet) As String
        Throw New NotImplementedException("ITR-3 generation will be implemented in next phase")
    End Function

    Private Function GenerateITR4JSON(dsITRData As DataSet) As String
        Throw New NotImplementedException("ITR-4 generation will be implemented in next phase")
    End Function

    ' ==========================================
    ' MANUAL GENERATION METHODS (CreationInfo, FormITR2, Verification)
    ' ==========================================

    Private Function GetCreationInfo() As JObject
        ' Properties that are empty or Nothing fall back to fixed values. SWVersionNo is fixed at
        ' 1.0 and Digest is left as an empty string. The creation date is today's local date as
        ' dd/MM/yyyy, formatted with the invariant culture so the separator is always a slash.
        Dim creationInfo As New JObject()
        creationInfo.Add("SWVersionNo", "1.0")
        creationInfo.Add("SWCreatedBy", If(Not String.IsNullOrEmpty(strSoftwareName), strSoftwareName, "PERSONALPACK_ITR"))
        creationInfo.Add("JSONCreatedBy", If(Not String.IsNullOrEmpty(strCompanyName), strCompanyName, "TAXPAYER"))
        creationInfo.Add("JSONCreationDate", Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
        creationInfo.Add("IntermediaryCity", If(Not String.IsNullOrEmpty(strIntermediaryCity), strIntermediaryCity, "PUNE"))
        creationInfo.Add("Digest", "")
        Return creationInfo
    End Function

    Private Function GetFormITR2() As JObject
        ' The form name, description and both version strings are constants; only AssessmentYear
        ' comes from the instance, and it is taken verbatim from AsstYear.
        Dim formITR2 As New JObject()
        formITR2.Add("FormName", "ITR-2")
        formITR2.Add("Description", "For Individuals and HUFs not having income from profits and gains of business or profession")
        formITR2.Add("AssessmentYear", strAsstYear)
        formITR2.Add("SchemaVer", "Ver1.2")
        formITR2.Add("FormVer", "Ver1.2")
        Return formITR2
    End Function

    Private Function GetPartA_GEN1(dsITRData As DataSet) As JObject
        ' Returns an empty object when TaxpayerInfo is missing or has no rows. Otherwise only the
        ' first row is used, so any further taxpayer rows are ignored.
        Dim partA As New JObject()

        If dsITRData.Tables.Contains("TaxpayerInfo") AndAlso
           dsITRData.Tables("TaxpayerInfo").Rows.Count > 0 Then

            Dim taxpayerRow As DataRow = dsITRData.Tables("TaxpayerInfo").Rows(0)

            ' Personal Information
            Dim personalInfo As New JObject(
                New JProperty("AssesseeName", New JObject(
                    New JProperty("FirstName", GetSafeString(taxpayerRow, "First_Name")),
                    New JProperty("MiddleName", GetSafeString(taxpayerRow, "Middle_Name")),
                    New JProperty("LastName", GetSafeString(taxpayerRow, "Last_Name"))
                )),
                New JProperty("PAN", GetSafeString(taxpayerRow, "PAN")),
                New JProperty("DOB", GetSafeDate(taxpayerRow, "DOB")),
                New JProperty("AadhaarEnrolmentId", GetSafeString(taxpayerRow, "Aadhaar_Number")),
                New JProperty("Gender", GetSafeString(taxpayerRow, "Gender")),
                New JProperty("Status", "Individual"),
                New JProperty("ResidentialStatus", GetSafeString(taxpayerRow, "Residential_Status"))
            )
            ' Status is always Individual, whatever the data holds. DOB is dd/MM/yyyy, or empty
            ' when the column is missing, DBNull or not a date.
            partA.Add("PersonalInfo", personalInfo)

            ' Address
            Dim address As New JObject(
                New JProperty("ResidenceNo", GetSafeString(taxpayerRow, "Address_Line1")),
                New JProperty("ResidenceName", GetSafeString(taxpayerRow, "Address_Line2")),
                New JProperty("RoadOrStreet", ""),
                New JProperty("LocalityOrArea", ""),
                New JProperty("CityOrTownOrDistrict", GetSafeString(taxpayerRow, "City")),
                New JProperty("StateCode", GetSafeString(taxpayerRow, "State_Code")),
                New JProperty("PinCode", GetSafeInteger(taxpayerRow, "Pin_Code")),
                New JProperty("CountryCode", GetSafeString(taxpayerRow, "Country_Code")),
                New JProperty("Phone", New JObject(
                    New JProperty("STDcode", ""),
                    New JProperty("PhoneNo", "")
                )),
                New JProperty("MobileNo", GetSafeString(taxpayerRow, "Mobile_Number")),
                New JProperty("EmailAddress", GetSafeString(taxpayerRow, "Email_ID"))
            )
            ' Street, locality and phone fields are always empty strings. PinCode is written as a
            ' number, and a missing, DBNull or non-numeric Pin_Code becomes 0.
            partA.Add("Address", address)

            ' Filing Status
            Dim filingStatus As New JObject(
                New JProperty("ReturnFileSec", GetSafeString(taxpayerRow, "Return_Filed_Us")),
                New JProperty("SeventhProvisio139", "N"),
                New JProperty("FilingStatus", "O")
            )
            ' SeventhProvisio139 and FilingStatus are constants; only ReturnFileSec comes from the
            ' row.
            partA.Add("FilingStatus", filingStatus)
        End If

        Return partA
    End Function

    ''' <summary>
    ''' Adds one Salaries entry per row, in table order. Totals such as TotalSalary,
    ''' TotalDeductionUS16 and IncomeFromSal are copied from their own columns rather than computed
    ''' from the parts. For example, a row with Gross_Salary 500000 and Total_Sec17 0 outputs both
    ''' values unchanged.
    ''' </summary>
    Private Function GetScheduleS(dtSalary As DataTable) As JObject
        Dim scheduleS As New JObject()
        Dim salaries As New JArray()

        For Each row As DataRow In dtSalary.Rows
            Dim salaryDetail As New JObject(
                New JProperty("NameOfEmployer", GetSafeString(row, "Employer_Name")),
                New JProperty("TANofEmployer", GetSafeString(row, "Employer_TAN")),
                New JProperty("Salarydtls", New JObject(
                    New JProperty("Sec17_1", GetSafeDecimal(row, "Gross_Salary")),
                    New JProperty("Sec17_2", GetSafeDecimal(row, "Perquisites_Value")),
                    New JProperty("Sec17_3", GetSafeDecimal(row, "Profits_In_Lieu")),
                    New JProperty("TotalSalary", GetSafeDecimal(row, "Total_Sec17"))
                )),
                New JProperty("DeductionUS16", New JObject(
                    New JProperty("StandardDeduction", GetSafeDecimal(row, "Std_Deduction")),
                    New JProperty("EntertainmentAllow", GetSafeDecimal(row, "Entertainment_Allow")),
                    New JProperty("ProfessionalTax", GetSafeDecimal(row, "Professional_Tax")),
                    New JProperty("TotalDeductionUS16", GetSafeDecimal(row, "Total_Deductions_16"))
                )),
                New JProperty("IncomeFromSal", GetSafeDecimal(row, "Net_Salary"))
            )
            salaries.Add(salaryDetail)
        Next

        scheduleS.Add("Salaries", salaries)
        Return scheduleS
    End Function

    ''' <summary>
    ''' Each row becomes one HouseProperty entry with amounts copied as read. NetValue and
    ''' TotalIncomeHP are not recalculated from GrossRent, TaxPaid or DeductionUs24, and amounts
    ''' that are missing or DBNull become 0.
    ''' </summary>
    Private Function GetScheduleHP(dtHP As DataTable) As JObject
        Dim scheduleHP As New JObject()
        Dim houseProperty As New JArray()

        For Each row As DataRow In dtHP.Rows
            Dim hpDetail As New JObject(
                New JProperty("PropertyAddress", GetSafeString(row, "Property_Address")),
                New JProperty("PropertyType", GetSafeString(row, "Property_Type")),
                New JProperty("GrossRent", GetSafeDecimal(row, "Gross_Rent")),
                New JProperty("TaxPaid", GetSafeDecimal(row, "Tax_Paid")),
                New JProperty("NetValue", GetSafeDecimal(row, "Net_Value")),
                New JProperty("DeductionUs24", GetSafeDecimal(row, "Deduction_24")),
                New JProperty("InterestPayable", GetSafeDecimal(row, "Interest_Payable")),
                New JProperty("ArrearRent", GetSafeDecimal(row, "Arrear_Rent")),
                New JProperty("TotalIncomeHP", GetSafeDecimal(row, "Total_Income_HP"))
            )
            houseProperty.Add(hpDetail)
        Next

        scheduleHP.Add("HouseProperty", houseProperty)
        Return scheduleHP
    End Function

    ''' <summary>
    ''' Rows are split by DataTable.Select on Gain_Type: STCG rows fill the short-term list and LTCG
    ''' rows fill the long-term list, each in the order Select returns them. Rows with any other
    ''' Gain_Type appear in neither list. Select throws if the table has no Gain_Type column, and
    ''' that error surfaces as an ITR-2 generation error.
    ''' </summary>
    Private Function GetScheduleCGFor23(dtCG As DataTable) As JObject
        Dim scheduleCGFor23 As New JObject()

        ' STCG List
        Dim stcgList As New JArray()
        For Each row As DataRow In dtCG.Select("Gain_Type = 'STCG'")
            Dim stcg As New JObject(
                New JProperty("NameOfAsset", GetSafeString(row, "Scrip_Name")),
                New JProperty("DateOfAcquisition", GetSafeDate(row, "Buy_Date")),
                New JProperty("DateOfTransfer", GetSafeDate(row, "Sale_Date")),
                New JProperty("SaleValue", GetSafeDecimal(row, "Sale_Value")),
                New JProperty("CostOfAcquisition", GetSafeDecimal(row, "Total_Buy_Cost")),
                New JProperty("CostOfImprovement", GetSafeDecimal(row, "Improvement_Cost")),
                New JProperty("ExpensesOnTransfer", GetSafeDecimal(row, "Transfer_Expenses")),
                New JProperty("STCGRate", GetSafeString(row, "Tax_Rate")),
                New JProperty("ShortTermCapGain", GetSafeDecimal(row, "Net_Taxable_Gain"))
            )
            stcgList.Add(stcg)
        Next

        ' LTCG List
        Dim ltcgList As New JArray()
        ' Long-term entries use Indexed_Cost rather than Total_Buy_Cost, while Improvement_Cost is
        ' written unchanged as IndexedCostOfImprovement.
        For Each row As DataRow In dtCG.Select("Gain_Type = 'LTCG'")
            Dim ltcg As New JObject(
                New JProperty("NameOfAsset", GetSafeString(row, "Scrip_Name")),
                New JProperty("DateOfAcquisition", GetSafeDate(row, "Buy_Date")),
                New JProperty("DateOfTransfer", GetSafeDate(row, "Sale_Date")),
                New JProperty("SaleValue", GetSafeDecimal(row, "Sale_Value")),
                New JProperty("IndexedCostOfAcquisition", GetSafeDecimal(row, "Indexed_Cost")),
                New JProperty("IndexedCostOfImprovement", GetSafeDecimal(row, "Improvement_Cost")),
                New JProperty("ExpensesOnTransfer", GetSafeDecimal(row, "Transfer_Expenses")),
                New JProperty("LTCGRate", GetSafeString(row, "Tax_Rate")),
                New JProperty("LongTermCapGain", GetSafeDecimal(row, "Net_Taxable_Gain"))
            )
            ltcgList.Add(ltcg)
        Next

        scheduleCGFor23.Add("ShortTermCapGain", stcgList)
        scheduleCGFor23.Add("LongTermCapGain", ltcgList)

        Return scheduleCGFor23
    End Function

    ''' <summary>
    ''' Both conditions must hold, so a 112A row whose Gain_Type is not LTCG is skipped, and Select
    ''' needs both the Gain_Type and the Tax_Section column to exist. When no row matches,
    ''' LTCGUnderSec112A is written as an empty array rather than left out.
    ''' </summary>
    Private Function GetSchedule112A(dtCG As DataTable) As JObject
        Dim schedule112A As New JObject()
        Dim ltcgUnder112A As New JArray()

        ' Filter only 112A LTCG entries
        For Each row As DataRow In dtCG.Select("Gain_Type = 'LTCG' AND Tax_Section = '112A'")
            Dim ltcg112A As New JObject(
                New JProperty("NameOfAsset", GetSafeString(row, "Scrip_Name")),
                New JProperty("DateOfAcquisition", GetSafeDate(row, "Buy_Date")),
                New JProperty("DateOfTransfer", GetSafeDate(row, "Sale_Date")),
                New JProperty("SaleValue", GetSafeDecimal(row, "Sale_Value")),
                New JProperty("CostOfAcquisition", GetSafeDecimal(row, "Total_Buy_Cost")),
                New JProperty("ExpensesOnTransfer", GetSafeDecimal(row, "Transfer_Expenses")),
                New JProperty("FMVAson31Jan18", GetSafeDecimal(row, "FMV_As_On_31Jan2018")),
                New JProperty("CapitalGain", GetSafeDecimal(row, "Net_Taxable_Gain"))
            )
            ltcgUnder112A.Add(ltcg112A)
        Next

        schedule112A.Add("LTCGUnderSec112A", ltcgUnder112A)
        Return schedule112A
    End Function

    ''' <summary>
    ''' Every figure is a sum of Net_Amount over matching rows, so several rows for the same
    ''' sub-category add up. Example: INTEREST rows of 1200 for Fixed Deposit, 800 for Term Deposit
    ''' and 0 for Recurring Deposit give Deposits 2000. An INTEREST or DIVIDEND row whose
    ''' sub-category is not listed here is counted nowhere. OTHER and FAMILY_PENSION take every row
    ''' of their category, whatever the sub-category.
    ''' </summary>
    Private Function GetScheduleOS(dtOS As DataTable) As JObject
        Dim os As New JObject()

        ' Interest Income
        Dim interestIncome As New JObject(
            New JProperty("SavingsBank", GetSumForSubCategory(dtOS, "INTEREST", "Interest - Savings Bank")),
            New JProperty("Deposits", GetSumForSubCategory(dtOS, "INTEREST", "Interest - Term Deposit") +
                                       GetSumForSubCategory(dtOS, "INTEREST", "Interest - Recurring Deposit") +
                                       GetSumForSubCategory(dtOS, "INTEREST", "Interest - Fixed Deposit")),
            New JProperty("IncTaxRefund", GetSumForSubCategory(dtOS, "INTEREST", "Interest - Tax Refund")),
            New JProperty("Others", GetSumForSubCategory(dtOS, "INTEREST", "Interest - Others"))
        )
        os.Add("InterestIncome", interestIncome)

        ' Dividend Income
        Dim dividendIncome As New JObject(
            New JProperty("DomesticCompany", GetSumForSubCategory(dtOS, "DIVIDEND", "Dividend Income")),
            New JProperty("Others", GetSumForSubCategory(dtOS, "DIVIDEND", "Dividend - Others"))
        )
        os.Add("DividendIncome", dividendIncome)

        ' Other Income
        os.Add("OtherIncome", GetSumForIncomeCategoryOnly(dtOS, "OTHER"))

        ' Family Pension
        os.Add("FamilyPension", GetSumForIncomeCategoryOnly(dtOS, "FAMILY_PENSION"))

        Return os
    End Function

    ''' <summary>
    ''' The category comparison ignores case and surrounding spaces on the row side. The
    ''' sub-category must match exactly apart from trimming, so "interest - savings bank" does not
    ''' count toward "Interest - Savings Bank". A Nothing table gives 0.
    ''' </summary>
    Private Function GetSumForSubCategory(dt As DataTable, incomeCategory As String, subCategory As String) As Decimal
        Dim total As Decimal = 0
        If dt Is Nothing Then Return total

        For Each row As DataRow In dt.Rows
            Dim rowIncomeCategory As String = GetSafeString(row, "Income_Category").ToUpper().Trim()
            Dim rowSubCategory As String = GetSafeString(row, "Sub_Category").Trim()

            If rowIncomeCategory = incomeCategory.ToUpper() AndAlso rowSubCategory = subCategory Then
                total += GetSafeDecimal(row, "Net_Amount")
            End If
        Next

        Return total
    End Function

    ''' <summary>
    ''' Uses the same matching as GetSumForSubCategory but without the sub-category test. For
    ''' example, two OTHER rows of 3000 and 2000 return 5000.
    ''' </summary>
    Private Function GetSumForIncomeCategoryOnly(dt As DataTable, incomeCategory As String) As Decimal
        Dim total As Decimal = 0
        If dt Is Nothing Then Return total

        For Each row As DataRow In dt.Rows
            Dim rowIncomeCategory As String = GetSafeString(row, "Income_Category").ToUpper().Trim()

            If rowIncomeCategory = incomeCategory.ToUpper() Then
                total += GetSafeDecimal(row, "Net_Amount")
            End If
        Next

        Return total
    End Function

    ''' <summary>
    ''' Each recognised Section code becomes one property holding that row's Amount. The match is
    ''' exact and case-sensitive after trimming, so "80c" and codes not listed here are skipped.
    ''' JObject.Add throws when the property already exists, so the table must hold at most one row
    ''' per section. A repeated section would fail the whole ITR-2 generation.
    ''' </summary>
    Private Function GetScheduleVIA(dtVIA As DataTable) As JObject
        Dim scheduleVIA As New JObject()

        For Each row As DataRow In dtVIA.Rows
            Dim section As String = GetSafeString(row, "Section")
            Dim amount As Decimal = GetSafeDecimal(row, "Amount")

            Select Case section
                Case "80C"
                    scheduleVIA.Add("Section80C", amount)
                Case "80CCC"
                    scheduleVIA.Add("Section80CCC", amount)
                Case "80CCD1"
                    scheduleVIA.Add("Section80CCD1", amount)
                Case "80CCD1B"
                    scheduleVIA.Add("Section80CCD1B", amount)
                Case "80CCD2"
                    scheduleVIA.Add("Section80CCD2", amount)
                Case "80D"
                    scheduleVIA.Add("Section80D", amount)
                Case "80DD"
                    scheduleVIA.Add("Section80DD", amount)
                Case "80DDB"
                    scheduleVIA.Add("Section80DDB", amount)
                Case "80E"
                    scheduleVIA.Add("Section80E", amount)
                Case "80EE"
                    scheduleVIA.Add("Section80EE", amount)
                Case "80EEA"
                    scheduleVIA.Add("Section80EEA", amount)
                Case "80EEB"
                    scheduleVIA.Add("Section80EEB", amount)
                Case "80G"
                    scheduleVIA.Add("Section80G", amount)
                Case "80GG"
                    scheduleVIA.Add("Section80GG", amount)
                Case "80GGA"
                    scheduleVIA.Add("Section80GGA", amount)
                Case "80GGC"
                    scheduleVIA.Add("Section80GGC", amount)
                Case "80U"
                    scheduleVIA.Add("Section80U", amount)
                Case "80TTA"
                    scheduleVIA.Add("Section80TTA", amount)
                Case "80TTB"
                    scheduleVIA.Add("Section80TTB", amount)
            End Select
        Next

        Return scheduleVIA
    End Function

    Private Function GetScheduleCYLA(dsITRData As DataSet) As JObject
        ' Reads only the first CYLA row. Both branches emit the same eight keys, so the schedule
        ' always has the same shape. A column missing from the row also gives 0 through
        ' GetSafeDecimal.
        Dim scheduleCYLA As New JObject()

        If dsITRData.Tables.Contains("CYLA") AndAlso dsITRData.Tables("CYLA").Rows.Count > 0 Then
            Dim dr As DataRow = dsITRData.Tables("CYLA").Rows(0)

            ' Step 1: Add current year incomes before CYLA
            scheduleCYLA.Add("Salary", GetSafeDecimal(dr, "Salary"))
            scheduleCYLA.Add("HP", GetSafeDecimal(dr, "HP"))
            scheduleCYLA.Add("STCG15Per", GetSafeDecimal(dr, "STCG15Per"))
            scheduleCYLA.Add("STCG30Per", GetSafeDecimal(dr, "STCG30Per"))
            scheduleCYLA.Add("LTCG10Per", GetSafeDecimal(dr, "LTCG10Per"))
            scheduleCYLA.Add("LTCG20Per", GetSafeDecimal(dr, "LTCG20Per"))
            scheduleCYLA.Add("OthSrcNotFromRaceHorse", GetSafeDecimal(dr, "OthSrcNotFromRaceHorse"))
            scheduleCYLA.Add("OthSrcFromRaceHorse", GetSafeDecimal(dr, "OthSrcFromRaceHorse"))
        Else
            ' Default empty schedule
            scheduleCYLA.Add("Salary", 0)
            scheduleCYLA.Add("HP", 0)
            scheduleCYLA.Add("STCG15Per", 0)
            scheduleCYLA.Add("STCG30Per", 0)
            scheduleCYLA.Add("LTCG10Per", 0)
            scheduleCYLA.Add("LTCG20Per", 0)
            scheduleCYLA.Add("OthSrcNotFromRaceHorse", 0)
            scheduleCYLA.Add("OthSrcFromRaceHorse", 0)
        End If

        Return scheduleCYLA
    End Function

    Private Function GetPartB_TI(dtComputation As DataTable) As JObject
        ' Every figure is looked up by Category in ComputationDetails: the first match wins and an
        ' absent category counts as 0. CapGain is the only derived value, so STCG 15000 plus LTCG
        ' 40000 gives 55000. CurrentYearLoss and BroughtFwdLossSetOff are always 0, and
        ' IncAfterSetOffCurYearLosses and GrossTotIncome both repeat the GTI figure, so these keys
        ' do not draw on ScheduleCYLA or ScheduleBFLA.
        Dim partB As New JObject()

        If dtComputation IsNot Nothing AndAlso dtComputation.Rows.Count > 0 Then
            Dim netSalary As Decimal = GetAmountByCategory(dtComputation, "NET_SALARY")
            Dim incomeHP As Decimal = GetAmountByCategory(dtComputation, "INCOME_HP")

            Dim stcg As Decimal = GetAmountByCategory(dtComputation, "STCG")
            Dim ltcg As Decimal = GetAmountByCategory(dtComputation, "LTCG")
            Dim totalCapGain As Decimal = stcg + ltcg

            Dim otherSources As Decimal = GetAmountByCategory(dtComputation, "OTHER_SOURCES")
            Dim grossTotalIncome As Decimal = GetAmountByCategory(dtComputation, "GTI")
            Dim viaDeductions As Decimal = GetAmountByCategory(dtComputation, "VIA_DEDUCTIONS")
            Dim totalIncome As Decimal = GetAmountByCategory(dtComputation, "TOTAL_INCOME")

            partB.Add("Salaries", netSalary)
            partB.Add("IncomeFromHP", incomeHP)
            partB.Add("CapGain", totalCapGain)
            partB.Add("IncFromOS", otherSources)
            partB.Add("TotalTI", grossTotalIncome)
            partB.Add("CurrentYearLoss", 0)
            partB.Add("IncAfterSetOffCurYearLosses", grossTotalIncome)
            partB.Add("BroughtFwdLossSetOff", 0)
            partB.Add("GrossTotIncome", grossTotalIncome)
            partB.Add("DeductUndChapVIA", viaDeductions)
            partB.Add("TotalIncome", totalIncome)
        Else
            ' With no table or no rows, the same eleven keys are emitted as zeros, which keeps the
            ' shape of PartB-TI constant.
            partB.Add("Salaries", 0)
            partB.Add("IncomeFromHP", 0)
            partB.Add("CapGain", 0)
            partB.Add("IncFromOS", 0)
            partB.Add("TotalTI", 0)
            partB.Add("CurrentYearLoss", 0)
            partB.Add("IncAfterSetOffCurYearLosses", 0)
            partB.Add("BroughtFwdLossSetOff", 0)
            partB.Add("GrossTotIncome", 0)
            partB.Add("DeductUndChapVIA", 0)
            partB.Add("TotalIncome", 0)
        End If

        Return partB
    End Function

    ''' <summary>
    ''' The tax figures come from ComputationDetails categories. TaxOnSTCG15Per reads TAX_STCG,
    ''' TaxOnLTCG10Per reads TAX_LTCG, and TotalTaxAndCess reads TAX_AFTER_REBATE rather than
    ''' summing the other figures.
    ''' </summary>
    Private Function GetPartB_TTI(dtComputation As DataTable) As JObject
        Dim partBTTI As New JObject()

        If dtComputation IsNot Nothing AndAlso dtComputation.Rows.Count > 0 Then
            ' Computation of Tax Liability
            Dim taxAtNormalRate As Decimal = GetAmountByCategory(dtComputation, "TAX_NORMAL")
            Dim taxAtSpecialRate As Decimal = GetAmountByCategory(dtComputation, "TAX_STCG")
            Dim taxCap As Decimal = GetAmountByCategory(dtComputation, "TAX_LTCG")
            Dim rebate87A As Decimal = GetAmountByCategory(dtComputation, "REBATE_87A")
            Dim cess As Decimal = GetAmountByCategory(dtComputation, "CESS")
            Dim totalTaxCess As Decimal = GetAmountByCategory(dtComputation, "TAX_AFTER_REBATE")

            ' Taxes Paid
            Dim tds As Decimal = GetAmountByCategory(dtComputation, "TDS")
            Dim advanceTax As Decimal = GetAmountByCategory(dtComputation, "ADVANCE_TAX")
            Dim selfAssessmentTax As Decimal = GetAmountByCategory(dtComputation, "SELF_ASSESSMENT_TAX")
            Dim refund As Decimal = GetAmountByCategory(dtComputation, "REFUND")
            Dim balanceTaxPayable As Decimal = GetAmountByCategory(dtComputation, "BALANCE_TAX_PAYABLE")

            ' TotalTaxesPaid is the only computed figure here: TDS 30000, advance tax 10000 and
            ' self-assessment tax 5000 give 45000. Refund and BalanceTaxPayable are read
            ' separately and are not derived from this total.
            Dim totalTaxesPaid As Decimal = tds + advanceTax + selfAssessmentTax

            ' Build JSON objects
            partBTTI.Add("ComputationOfTaxLiability", New JObject(
                New JProperty("TaxAtNormalRate", taxAtNormalRate),
                New JProperty("TaxOnSTCG15Per", taxAtSpecialRate),
                New JProperty("TaxOnLTCG10Per", taxCap),
                New JProperty("Rebate87A", rebate87A),
                New JProperty("HealthEduCess", cess),
                New JProperty("TotalTaxAndCess", totalTaxCess)
            ))

            partBTTI.Add("TaxesPaid", New JObject(
                New JProperty("TDS", tds),
                New JProperty("AdvanceTax", advanceTax),
                New JProperty("SelfAssessmentTax", selfAssessmentTax),
                New JProperty("TotalTaxesPaid", totalTaxesPaid)
            ))

            partBTTI.Add("Refund", refund)
            partBTTI.Add("BalanceTaxPayable", balanceTaxPayable)
        Else
            ' Without computation rows the two nested objects are empty, whereas PartB-TI fills
            ' its keys with zeros.
            partBTTI.Add("ComputationOfTaxLiability", New JObject())
            partBTTI.Add("TaxesPaid", New JObject())
            partBTTI.Add("Refund", 0)
            partBTTI.Add("BalanceTaxPayable", 0)
        End If

        Return partBTTI
    End Function

    ''' <summary>
    ''' Builds the current-loss totals, the balances after set-off, and a list of set-offs per
    ''' assessment year. When LossCarryForward has rows it drives everything; otherwise only the
    ''' first LTCG_LOSS amount from the Computation table is used. Example: an HP row with
    ''' Original_Loss 50000 and Loss_Set_Off 20000, plus an LTCL row with Loss_Head 112A, 10000 and
    ''' 10000, both with Loss_AY A1, give HP 50000 and SplRateLoss 10000, balances of 30000 and 0,
    ''' and one A1 set-off entry.
    ''' </summary>
    Private Function GetScheduleBFLA(dsITRData As DataSet) As JObject
        Try
            Dim scheduleBFLA As New JObject()

            ' Initialize variables
            Dim currentHP As Decimal = 0, currentSTCL As Decimal = 0, currentLTCL As Decimal = 0
            ' Each loss head keeps two running sums, the original loss and the amount set off.
            ' Their difference later gives the balance.
            Dim currentSpecialRate As Decimal = 0, currentBusLoss As Decimal = 0, currentOther As Decimal = 0

            Dim setoffHP As Decimal = 0, setoffSTCL As Decimal = 0, setoffLTCL As Decimal = 0
            Dim setoffSpecialRate As Decimal = 0, setoffBusLoss As Decimal = 0, setoffOther As Decimal = 0

            ' Prefer loss carry forward table
            If dsITRData.Tables.Contains("LossCarryForward") AndAlso dsITRData.Tables("LossCarryForward").Rows.Count > 0 Then
                Dim dtFinal As DataTable = dsITRData.Tables("LossCarryForward")
                Dim lossSetoffList As New JArray()
                Dim setoffByAY As New Dictionary(Of String, JObject)

                For Each row As DataRow In dtFinal.Rows
                    ' Loss_Type and Loss_Head are upper-cased before matching, so the spelled-out
                    ' and underscore variants listed below are accepted in any case. A type that
                    ' matches none of them adds nothing to the totals.
                    Dim lossType As String = GetSafeString(row, "Loss_Type").ToUpper()
                    Dim lossHead As String = GetSafeString(row, "Loss_Head").ToUpper()
                    Dim originalLoss As Decimal = GetSafeDecimal(row, "Original_Loss")
                    Dim lossSetOff As Decimal = GetSafeDecimal(row, "Loss_Set_Off")
                    Dim lossRemaining As Decimal = GetSafeDecimal(row, "Loss_Remaining")
                    Dim lossAY As String = GetSafeString(row, "Loss_AY")

                    Select Case lossType
                        Case "HP", "HOUSE PROPERTY", "HOUSE_PROPERTY"
                            currentHP += originalLoss
                            setoffHP += lossSetOff
                        Case "STCL", "STCG", "SHORT TERM CAPITAL LOSS", "STCG_LOSS"
                            ' Short-term losses with Loss_Head 111A, and long-term losses with
                            ' Loss_Head 112A, go into the special-rate bucket instead of STCL or
                            ' LTCL.
                            If lossHead = "111A" OrElse lossType.Contains("111A") Then
                                currentSpecialRate += originalLoss
                                setoffSpecialRate += lossSetOff
                            Else
                                currentSTCL += originalLoss
                                setoffSTCL += lossSetOff
                            End If
                        Case "LTCL", "LTCG", "LONG TERM CAPITAL LOSS", "LTCG_LOSS"
                            If lossHead = "112A" OrElse lossType.Contains("112A") Then
                                currentSpecialRate += originalLoss
                                setoffSpecialRate += lossSetOff
                            Else
                                currentLTCL += originalLoss
                                setoffLTCL += lossSetOff
                            End If
                        Case "OS", "OTHER SOURCES", "OTHER_SOURCES"
                            currentOther += originalLoss
                            setoffOther += lossSetOff
                        ' Business and speculation losses are pooled into a single BusLoss figure.
                        Case "BUSINESS", "PGBP", "BP"
                            currentBusLoss += originalLoss
                            setoffBusLoss += lossSetOff
                        Case "SPECULATION"
                            currentBusLoss += originalLoss
                            setoffBusLoss += lossSetOff
                    End Select

                    ' Setoff entries by AY (only actual setoffs)
                    If lossSetOff > 0 AndAlso Not String.IsNullOrEmpty(lossAY) Then
                        ' Rows with a zero or negative set-off, or with no Loss_AY, still count in
                        ' the totals above but add nothing here. The first row for an AY creates
                        ' its entry with all six set-off fields at 0, so rows sharing an AY
                        ' accumulate into one entry. A row with an unrecognised Loss_Type still
                        ' creates that all-zero entry.
                        If Not setoffByAY.ContainsKey(lossAY) Then
                            setoffByAY(lossAY) = New JObject()
                            setoffByAY(lossAY).Add("AYOfSetoff", lossAY)
                            setoffByAY(lossAY).Add("HPLossSetoff", 0)
                            setoffByAY(lossAY).Add("STCLSetoff", 0)
                            setoffByAY(lossAY).Add("LTCLSetoff", 0)
                            setoffByAY(lossAY).Add("SplRateAsstSetoff", 0)
                            setoffByAY(lossAY).Add("BusLossSetoff", 0)
                            setoffByAY(lossAY).Add("OthSrcLossNoRaceHorseSetoff", 0)
                        End If
                        Select Case lossType
                            Case "HP", "HOUSE PROPERTY", "HOUSE_PROPERTY"
                                ' Each field is read back as a Decimal, added to and written back,
                                ' so repeated rows for one AY and head are summed. For example,
                                ' two HP rows of 5000 and 7000 for the same AY give HPLossSetoff
                                ' 12000.
                                setoffByAY(lossAY)("HPLossSetoff") = Convert.ToDecimal(setoffByAY(lossAY)("HPLossSetoff")) + lossSetOff
                            Case "STCL", "STCG", "SHORT TERM CAPITAL LOSS", "STCG_LOSS"
                                If lossHead = "111A" OrElse lossType.Contains("111A") Then
                                    setoffByAY(lossAY)("SplRateAsstSetoff") = Convert.ToDecimal(setoffByAY(lossAY)("SplRateAsstSetoff")) + lossSetOff
                                Else
                                    setoffByAY(lossAY)("STCLSetoff") = Convert.ToDecimal(setoffByAY(lossAY)("STCLSetoff")) + lossSetOff
                                End If
                            Case "LTCL", "LTCG", "LONG TERM CAPITAL LOSS", "LTCG_LOSS"
                                If lossHead = "112A" OrElse lossType.Contains("112A") Then
                                    setoffByAY(lossAY)("SplRateAsstSetoff") = Convert.ToDecimal(setoffByAY(lossAY)("SplRateAsstSetoff")) + lossSetOff
                                Else
                                    setoffByAY(lossAY)("LTCLSetoff") = Convert.ToDecimal(setoffByAY(lossAY)("LTCLSetoff")) + lossSetOff
                                End If
                            ' Business and speculation share one case here, matching how the
                            ' totals above pool them.
                            Case "BUSINESS", "PGBP", "BP", "SPECULATION"
                                setoffByAY(lossAY)("BusLossSetoff") = Convert.ToDecimal(setoffByAY(lossAY)("BusLossSetoff")) + lossSetOff
                            Case "OS", "OTHER SOURCES", "OTHER_SOURCES"
                                setoffByAY(lossAY)("OthSrcLossNoRaceHorseSetoff") = Convert.ToDecimal(setoffByAY(lossAY)("OthSrcLossNoRaceHorseSetoff")) + lossSetOff
                        End Select
                    End If
                Next

                ' Add setoffs only if there were actual setoffs
                For Each kvp As KeyValuePair(Of String, JObject) In setoffByAY
                    lossSetoffList.Add(kvp.Value)
                Next
                ' LossSetoff is left out entirely, rather than written as an empty array, when no
                ' row had a positive set-off together with an AY.
                If lossSetoffList.Count > 0 Then
                    scheduleBFLA.Add("LossSetoff", lossSetoffList)
                End If

            ElseIf dsITRData.Tables.Contains("Computation") Then
                ' Fallback: take the total LTCL from the computation table
                For Each row As DataRow In dsITRData.Tables("Computation").Rows
                    ' Reached only when LossCarryForward is missing or has no rows. Only the first
                    ' LTCG_LOSS row counts, and Math.Abs makes its Amount positive, so a stored
                    ' -25000 becomes 25000. No set-off is recorded, so the LTCL balance equals
                    ' that amount and LossSetoff is absent.
                    Dim category As String = GetSafeString(row, "Category").ToUpper()
                    If category = "LTCG_LOSS" Then
                        currentLTCL = Math.Abs(GetSafeDecimal(row, "Amount"))
                        Exit For
                    End If
                Next
            End If

            ' Loss adjustments for current year
            Dim currentLoss As New JObject()
            ' CurrentAYloss is always written, with zeros for any head that had no rows.
            currentLoss.Add("HP", currentHP)
            currentLoss.Add("STCL", currentSTCL)
            currentLoss.Add("LTCL", currentLTCL)
            currentLoss.Add("SplRateLoss", currentSpecialRate)
            currentLoss.Add("BusLoss", currentBusLoss)
            currentLoss.Add("OthSrcLossNoRaceHorse", currentOther)
            scheduleBFLA.Add("CurrentAYloss", currentLoss)

            ' Balance brought forward loss after set-off
            Dim balanceBF As New JObject()
            ' Each balance is the original loss minus the set-off, floored at zero: 50000 minus
            ' 20000 gives 30000, while 5000 minus 7000 gives 0 instead of -2000.
            balanceBF.Add("HP", Math.Max(Decimal.Zero, currentHP - setoffHP))
            balanceBF.Add("STCL", Math.Max(Decimal.Zero, currentSTCL - setoffSTCL))
            balanceBF.Add("LTCL", Math.Max(Decimal.Zero, currentLTCL - setoffLTCL))
            balanceBF.Add("SplRateLoss", Math.Max(Decimal.Zero, currentSpecialRate - setoffSpecialRate))
            balanceBF.Add("BusLoss", Math.Max(Decimal.Zero, currentBusLoss - setoffBusLoss))
            balanceBF.Add("OthSrcLossNoRaceHorse", Math.Max(Decimal.Zero, currentOther - setoffOther))
            scheduleBFLA.Add("BalBFLossAftSetoff", balanceBF)

            Return scheduleBFLA

        Catch ex As Exception
            Throw New Exception("Error in GetScheduleBFLA: " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Expects rows already limited to salary TDS by FilterTDSByType. It adds one TDSonSalary entry
    ''' per row, with amounts copied from Income_Charged and TDS_Amount.
    ''' </summary>
    Private Function GetScheduleTDS1(dtTDS As DataTable) As JObject
        Dim scheduleTDS1 As New JObject()
        Dim tdsOnSalary As New JArray()

        For Each row As DataRow In dtTDS.Rows
            Dim tdsSalary As New JObject(
                New JProperty("EmployerOrDeductorOrCollectDetl", New JObject(
                    New JProperty("TAN", GetSafeString(row, "TAN")),
                    New JProperty("NameOfEmployer", GetSafeString(row, "Deductor_Name"))
                )),
                New JProperty("IncChrgSal", GetSafeDecimal(row, "Income_Charged")),
                New JProperty("TotalTDSSal", GetSafeDecimal(row, "TDS_Amount"))
            )
            tdsOnSalary.Add(tdsSalary)
        Next

        scheduleTDS1.Add("TDSonSalary", tdsOnSalary)
        Return scheduleTDS1
    End Function

    ''' <summary>
    ''' Adds one entry per non-salary TDS row. AmtTaxDeducted and AmtClaimed come from separate
    ''' columns, so a claim that differs from the amount deducted is passed through as stored.
    ''' </summary>
    Private Function GetScheduleTDS2(dtTDS As DataTable) As JObject
        Dim scheduleTDS2 As New JObject()
        Dim tdsOther As New JArray()

        For Each row As DataRow In dtTDS.Rows
            Dim tdsOtherDetail As New JObject(
                New JProperty("TAN", GetSafeString(row, "TAN")),
                New JProperty("NameOfDeductor", GetSafeString(row, "Deductor_Name")),
                New JProperty("TDSClaimed", New JObject(
                    New JProperty("IncomeUnderHead", GetSafeString(row, "Income_Head")),
                    New JProperty("AmtTaxDeducted", GetSafeDecimal(row, "TDS_Amount")),
                    New JProperty("AmtClaimed", GetSafeDecimal(row, "Amount_Claimed"))
                ))
            )
            tdsOther.Add(tdsOtherDetail)
        Next

        scheduleTDS2.Add("TDSonOtherThanSalary", tdsOther)
        Return scheduleTDS2
    End Function

    ''' <summary>
    ''' Payments are split by Payment_Type into the two arrays, and any other type is left out of
    ''' both arrays and both totals. The totals are summed separately by GetSumForPaymentType over
    ''' Amount, so advance payments of 10000 and 15000 give TotalAdvanceTax 25000. Both arrays and
    ''' both totals are written even when a type has no rows, as an empty array and 0.
    ''' </summary>
    Private Function GetScheduleIT(dtTaxPayments As DataTable) As JObject
        Dim scheduleIT As New JObject()
        Dim advanceTax As New JArray()
        Dim selfAssessmentTax As New JArray()

        ' Advance Tax entries
        For Each row As DataRow In dtTaxPayments.Select("Payment_Type = 'ADVANCE_TAX'")
            Dim advanceTaxDetail As New JObject(
                New JProperty("BSRCode", GetSafeString(row, "BSR_Code")),
                New JProperty("DateOfDeposit", GetSafeDate(row, "Payment_Date")),
                New JProperty("ChallanSerialNo", GetSafeString(row, "Challan_Number")),
                New JProperty("TaxPaid", GetSafeDecimal(row, "Amount"))
            )
            advanceTax.Add(advanceTaxDetail)
        Next

        ' Self Assessment Tax entries
        For Each row As DataRow In dtTaxPayments.Select("Payment_Type = 'SELF_ASSESSMENT_TAX'")
            Dim selfAssTaxDetail As New JObject(
                New JProperty("BSRCode", GetSafeString(row, "BSR_Code")),
                New JProperty("DateOfDeposit", GetSafeDate(row, "Payment_Date")),
                New JProperty("ChallanSerialNo", GetSafeString(row, "Challan_Number")),
                New JProperty("TaxPaid", GetSafeDecimal(row, "Amount"))
            )
            selfAssessmentTax.Add(selfAssTaxDetail)
        Next

        scheduleIT.Add("AdvanceTax", advanceTax)
        scheduleIT.Add("SelfAssessmentTax", selfAssessmentTax)
        scheduleIT.Add("TotalAdvanceTax", GetSumForPaymentType(dtTaxPayments, "ADVANCE_TAX"))
        scheduleIT.Add("TotalSelfAssessmentTax", GetSumForPaymentType(dtTaxPayments, "SELF_ASSESSMENT_TAX"))

        Return scheduleIT
    End Function

    Private Function GetScheduleFA(dtFA As DataTable) As JObject
        ' Adds one ForeignAssets entry per row, in table order. String fields are trimmed, and
        ' amounts that are missing, DBNull or unconvertible become 0.
        Dim scheduleFA As New JObject()
        Dim foreignAssets As New JArray()

        For Each row As DataRow In dtFA.Rows
            Dim faDetail As New JObject(
                New JProperty("CountryName", GetSafeString(row, "Country_Name")),
                New JProperty("CountryCode", GetSafeString(row, "Country_Code")),
                New JProperty("AssetType", GetSafeString(row, "Asset_Type")),
                New JProperty("AssetDescription", GetSafeString(row, "Asset_Description")),
                New JProperty("OpeningBalance", GetSafeDecimal(row, "Opening_Balance")),
                New JProperty("ClosingBalance", GetSafeDecimal(row, "Closing_Balance")),
                New JProperty("TotalInvestment", GetSafeDecimal(row, "Total_Investment")),
                New JProperty("IncomeAccrued", GetSafeDecimal(row, "Income_Accrued")),
                New JProperty("TaxPaidOutsideIndia", GetSafeDecimal(row, "Tax_Paid_Outside"))
            )
            foreignAssets.Add(faDetail)
        Next

        scheduleFA.Add("ForeignAssets", foreignAssets)
        Return scheduleFA
    End Function

    Private Function GetScheduleTR(dtTR As DataTable) As JObject
        ' Uses the same one-entry-per-row mapping for foreign tax relief. TaxReliefClaimed is read
        ' from its own column rather than derived from the tax paid or payable figures.
        Dim scheduleTR As New JObject()
        Dim taxRelief As New JArray()

        For Each row As DataRow In dtTR.Rows
            Dim trDetail As New JObject(
                New JProperty("CountryCodeExcludingIndia", GetSafeString(row, "Country_Code")),
                New JProperty("CountryName", GetSafeString(row, "Country_Name")),
                New JProperty("TaxPayerIDNumber", GetSafeString(row, "TaxPayer_ID")),
                New JProperty("IncomeFromOutsideIndia", GetSafeDecimal(row, "Income_Outside_India")),
                New JProperty("TaxPaidOutsideIndia", GetSafeDecimal(row, "Tax_Paid_Outside")),
                New JProperty("TaxPayableInIndia", GetSafeDecimal(row, "Tax_Payable_India")),
                New JProperty("TaxReliefClaimed", GetSafeDecimal(row, "Tax_Relief_Claimed"))
            )
            taxRelief.Add(trDetail)
        Next

        scheduleTR.Add("TaxRelief", taxRelief)
        Return scheduleTR
    End Function

    Private Function GetVerification(dtTaxpayer As DataTable) As JObject
        ' Returns an empty object when there is no taxpayer row. Otherwise the name comes from
        ' Full_Name in the first row, not from the First, Middle and Last name parts used in
        ' PartA_GEN1. Place and Date are written both inside Declaration and at the top level,
        ' each using IntermediaryCity with the same fallback and today's local date.
        Dim verification As New JObject()

        If dtTaxpayer IsNot Nothing AndAlso dtTaxpayer.Rows.Count > 0 Then
            Dim taxpayerRow As DataRow = dtTaxpayer.Rows(0)

            Dim declaration As New JObject(
                New JProperty("AssesseeVerName", GetSafeString(taxpayerRow, "Full_Name")),
                New JProperty("FatherName", GetSafeString(taxpayerRow, "Father_Name")),
                New JProperty("Place", If(Not String.IsNullOrEmpty(strIntermediaryCity), strIntermediaryCity, "PUNE")),
                New JProperty("Date", Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            )

            verification.Add("Declaration", declaration)
            ' Capacity is fixed as SELF, whatever the data holds.
            verification.Add("Capacity", "SELF")
            verification.Add("Date", Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            verification.Add("Place", If(Not String.IsNullOrEmpty(strIntermediaryCity), strIntermediaryCity, "PUNE"))
        End If

        Return verification
    End Function

    ' ==========================================
    ' HELPER METHODS
    ' ==========================================

    Private Function FilterTDSByType(dtTDS As DataTable, incomeType As String) As DataTable
        ' Clone copies only the column layout, and ImportRow copies each chosen row into it, so
        ' the returned table is separate from dtTDS. Only the value SALARY is tested: asking for
        ' SALARY keeps the rows whose Income_Type is exactly SALARY, and any other argument keeps
        ' all the rest, so a lower-case "salary" lands in the non-salary set. A missing
        ' Income_Type column makes the row lookup throw.
        Dim dtFiltered As DataTable = dtTDS.Clone()

        For Each row As DataRow In dtTDS.Rows
            If incomeType = "SALARY" Then
                If row("Income_Type").ToString() = "SALARY" Then
                    dtFiltered.ImportRow(row)
                End If
            Else
                If row("Income_Type").ToString() <> "SALARY" Then
                    dtFiltered.ImportRow(row)
                End If
            End If
        Next

        Return dtFiltered
    End Function

    Private Function GetSumForIncomeType(dt As DataTable, incomeType As String) As Decimal
        Dim total As Decimal = 0
        If dt Is Nothing Then Return total

        For Each row As DataRow In dt.Rows
            If row("Income_Type").ToString() = incomeType Then
                total += GetSafeDecimal(row, "Amount")
            End If
        Next

        Return total
    End Function

    Private Function GetSumForPaymentType(dt As DataTable, paymentType As String) As Decimal
        ' Payment_Type must match exactly, including case. A Nothing table or no matching rows
        ' gives 0, and a missing Payment_Type column makes the row lookup throw.
        Dim total As Decimal = 0
        If dt Is Nothing Then Return total

        For Each row As DataRow In dt.Rows
            If row("Payment_Type").ToString() = paymentType Then
                total += GetSafeDecimal(row, "Amount")
            End If
        Next

        Return total
    End Function

    Private Function GetSafeString(dr As DataRow, columnName As String) As String
        ' Every error is swallowed: a missing column, DBNull or any exception while reading gives
        ' an empty string. Real values are trimmed, so "  ABC " becomes "ABC". Callers cannot tell
        ' an absent column from an empty value.
        Try
            If dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Return dr(columnName).ToString().Trim()
            End If
        Catch ex As Exception
            ' Return empty string if error
        End Try
        Return String.Empty
    End Function

    Private Function GetSafeDecimal(dr As DataRow, columnName As String) As Decimal
        ' A value Convert.ToDecimal cannot convert, such as the text N/A, is caught and becomes 0,
        ' the same as a missing column or DBNull. Numeric text is parsed using the current thread
        ' culture.
        Try
            If dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Return Convert.ToDecimal(dr(columnName))
            End If
        Catch ex As Exception
            ' Return 0 if error
        End Try
        Return 0
    End Function

    Private Function GetSafeInteger(dr As DataRow, columnName As String) As Integer
        ' Convert.ToInt32 rounds a fractional value to the nearest whole number, with ties going
        ' to the even number. An out-of-range or non-numeric value is caught and gives 0.
        Try
            If dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Return Convert.ToInt32(dr(columnName))
            End If
        Catch ex As Exception
            ' Return 0 if error
        End Try
        Return 0
    End Function

    Private Function GetSafeDate(dr As DataRow, columnName As String) As String
        ' A missing column, DBNull, or a value Convert.ToDateTime rejects gives an empty string
        ' instead of failing the caller.
        Try
            If dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Dim dateValue As DateTime = Convert.ToDateTime(dr(columnName))
                ' In a .NET format pattern, "/" stands for the culture's date separator, so the
                ' invariant culture is used to keep a slash whatever the thread culture.
                Return dateValue.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception
            ' Return empty string if error
        End Try
        Return String.Empty
    End Function

    Private Function GetSafeBoolean(dr As DataRow, columnName As String) As Boolean
        Try
            If dr.Table.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                Return Convert.ToBoolean(dr(columnName))
            End If
        Catch ex As Exception
            ' Return false if error
        End Try
        Return False
    End Function

    ' ==========================================
    ' CLONED TABLE NAMING FOR COMPATIBILITY
    ' ==========================================

    ''' <summary>
    ''' Maps raw table names from stored procedure to expected names used by GenerateITRxJSON methods.
    ''' </summary>
    Private Function NameDataSetTables(dsRaw As DataSet) As DataSet
        ' Tables are identified only by position, so the source must return its result sets in
        ' exactly this order. A Nothing DataSet, or one with fewer than sixteen tables, raises an
        ' error that states the count received. The tables are renamed in place and the same
        ' DataSet instance is returned; any table after the sixteenth keeps its own name.
        If dsRaw Is Nothing OrElse dsRaw.Tables.Count < 16 Then
            Throw New Exception("Expected 16 tables from SP, got " & If(dsRaw Is Nothing, 0, dsRaw.Tables.Count))
        End If

        dsRaw.Tables(0).TableName = "TaxpayerInfo"
        dsRaw.Tables(1).TableName = "Computation"
        dsRaw.Tables(2).TableName = "SalaryDetails"
        dsRaw.Tables(3).TableName = "HPDetails"
        dsRaw.Tables(4).TableName = "CapitalGains"
        dsRaw.Tables(5).TableName = "OtherSources"
        dsRaw.Tables(6).TableName = "TDSDetails"
        dsRaw.Tables(7).TableName = "TaxPayments"
        dsRaw.Tables(8).TableName = "VIASummary"
        dsRaw.Tables(9).TableName = "VIADeductions"
        dsRaw.Tables(10).TableName = "LossCarryForward"
        dsRaw.Tables(11).TableName = "Donations"
        dsRaw.Tables(12).TableName = "Agricultural"
        dsRaw.Tables(13).TableName = "ForeignAssets"
        dsRaw.Tables(14).TableName = "CYLA"
        dsRaw.Tables(15).TableName = "ComputationDetails"

        Return dsRaw
    End Function

    ''' <summary>
    ''' Gets amount from ComputationDetails table by category name (case-insensitive).
    ''' </summary>
    Private Function GetAmountByCategory(dt As DataTable, category As String) As Decimal
        ' Matching trims and ignores case on both sides, so a row with Category " gti " satisfies
        ' a lookup for GTI. Only the first matching row is used and later duplicates are ignored.
        ' An absent category gives 0, which cannot be told apart from a stored zero.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return 0
        End If

        For Each row As DataRow In dt.Rows
            If GetSafeString(row, "Category").ToUpper().Trim() = category.ToUpper().Trim() Then
                Return GetSafeDecimal(row, "Amount")
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Checks if a table with at least one row exists in the dataset.
    ''' </summary>
    Private Function HasData(ds As DataSet, tableName As String) As Boolean
        Return ds.Tables.Contains(tableName) AndAlso ds.Tables(tableName).Rows.Count > 0
    End Function


End Class
