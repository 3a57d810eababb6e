' Runs, checks, saves, loads, lists and deletes income-tax computations for one company and
' assessment year by wrapping a single clsDataLayer instance. Callers set the public properties
' first. Each method then copies the ones it needs onto the data layer, calls its matching method,
' and maps the returned DataSet rows into TaxComputationResult, TaxComputationPackage,
' ComputationDetail or ComputationAnnexure objects. A typical sequence runs fnRunTaxComputation
' and hands its result to fnSaveTaxComputation, which records the saved computation id.
' fnLoadSavedComputation also sets that id, and fnDeleteComputation requires it to be positive.
' Most methods rethrow failures as a new Exception carrying the original message, while the data
' check, regime lookup and year conversion fall back to default values instead.
Imports System.Data
Imports System.Data.SqlClient
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLTaxComputation

#Region " Properties "

    ''' <summary>
    ''' Every method shares this one instance. Each method assigns only the properties it needs
    ''' before calling, and nothing here resets the others between calls.
    ''' </summary>
    Private Dl As New clsDataLayer
    Private strdbname As String

    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    ''' <summary>
    ''' Company key passed to the data layer as CompanyId. It is distinct from intCompID, which
    ''' holds the Comp_ID of a saved computation.
    ''' </summary>
    Private intComId As Integer
    Public Property ComId() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal value As Integer)
            intComId = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to the data layer only by the run and save methods.
    ''' </summary>
    Private dateAsOnDate As Date
    Public Property AsOnDate() As Date
        Get
            Return dateAsOnDate
        End Get
        Set(ByVal value As Date)
            dateAsOnDate = value
        End Set
    End Property

    ''' <summary>
    ''' Expected in a form like "2025-26". GetFinancialYear derives the financial year from it when
    ''' saving.
    ''' </summary>
    Private strAsstYear As String
    Public Property AssessmentYear() As String
        Get
            Return strAsstYear
        End Get
        Set(ByVal value As String)
            strAsstYear = value
        End Set
    End Property

    ''' <summary>
    ''' Besides feeding the run and save, this selects which saved computation the existence check
    ''' and the load look for.
    ''' </summary>
    Private strTaxRegime As String
    Public Property TaxRegime() As String
        Get
            Return strTaxRegime
        End Get
        Set(ByVal value As String)
            strTaxRegime = value
        End Set
    End Property

    ''' <summary>
    ''' Together with the gender, senior and loss set-off flags, this describes the taxpayer to the
    ''' data layer. fnLoadSavedComputation overwrites all of them from the saved row.
    ''' </summary>
    Private strAgeCategory As String
    Public Property AgeCategory() As String
        Get
            Return strAgeCategory
        End Get
        Set(ByVal value As String)
            strAgeCategory = value
        End Set
    End Property

    Private blnIsMale As Boolean
    Public Property IsMale() As Boolean
        Get
            Return blnIsMale
        End Get
        Set(ByVal value As Boolean)
            blnIsMale = value
        End Set
    End Property

    Private blnIsFemale As Boolean
    Public Property IsFemale() As Boolean
        Get
            Return blnIsFemale
        End Get
        Set(ByVal value As Boolean)
            blnIsFemale = value
        End Set
    End Property

    Private blnIsSenior As Boolean
    Public Property IsSenior() As Boolean
        Get
            Return blnIsSenior
        End Get
        Set(ByVal value As Boolean)
            blnIsSenior = value
        End Set
    End Property

    Private blnIsSuperSenior As Boolean
    Public Property IsSuperSenior() As Boolean
        Get
            Return blnIsSuperSenior
        End Get
        Set(ByVal value As Boolean)
            blnIsSuperSenior = value
        End Set
    End Property

    Private blnAllowLossSetOff As Boolean
    Public Property AllowLossSetOff() As Boolean
        Get
            Return blnAllowLossSetOff
        End Get
        Set(ByVal value As Boolean)
            blnAllowLossSetOff = value
        End Set
    End Property

    ''' <summary>
    ''' Sent with saves and deletes.
    ''' </summary>
    Private strUserId As String
    Public Property UserId() As String
        Get
            Return strUserId
        End Get
        Set(ByVal value As String)
            strUserId = value
        End Set
    End Property

    ' Properties for Save/Load operations
    Private intCompID As Integer
    ''' <summary>
    ''' Set from the returned id by fnSaveTaxComputation and from Comp_ID by fnLoadSavedComputation,
    ''' then reset to 0 after a successful delete. fnDeleteComputation rejects 0 or less.
    ''' </summary>
    Public Property CompID() As Integer
        Get
            Return intCompID
        End Get
        Set(ByVal value As Integer)
            intCompID = value
        End Set
    End Property

    Private strRemarks As String
    ''' <summary>
    ''' Stored alongside the computation on save.
    ''' </summary>
    Public Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(ByVal value As String)
            strRemarks = value
        End Set
    End Property

#End Region

#Region " Methods "

    ' Run tax computation and return result (does NOT save)
    Public Function fnRunTaxComputation() As TaxComputationResult
        ' When the data layer returns no table or no rows, the result comes back with every field
        ' at its default value rather than as Nothing.
        Dim ds As DataSet
        Dim result As New TaxComputationResult

        Try
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                .AsOnDate = dateAsOnDate
                .Asst_Year = strAsstYear
                .Age_Category = strAgeCategory
                .Tax_Regime = strTaxRegime
                .IsMale = blnIsMale
                .IsFemale = blnIsFemale
                .IsSenior = blnIsSenior
                .IsSuperSenior = blnIsSuperSenior
                .Allow_Loss_SetOff = blnAllowLossSetOff
                ' The call comes after all assignments because the data layer receives the inputs
                ' as object state, not as arguments.
                ds = .fnRunTaxComputation()
            End With

            ' Map DataTable to TaxComputationResult object
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                Dim dr As DataRow = ds.Tables(0).Rows(0)
                ' ComID, year and regime come from this object's inputs, not from the returned
                ' row.
                result.ComID = intComId
                result.AssessmentYear = strAsstYear
                result.TaxRegime = strTaxRegime
                ' Each required column goes through CDec. A missing column or a DBNull value
                ' throws here and is rewrapped by the Catch, so no partially filled result reaches
                ' the caller.
                result.Income_From_Salary = CDec(dr("Income_From_Salary"))
                result.Std_Deduction = CDec(dr("Std_Deduction"))
                result.Net_Salary = CDec(dr("Net_Salary"))
                result.Income_From_Business = CDec(dr("Income_From_Business"))
                ' Handle House Property column if present
                If dr.Table.Columns.Contains("Income_From_House_Property") Then
                    ' When the column is absent the property keeps its default, so result shapes
                    ' without it still map.
                    result.Income_From_House_Property = CDec(dr("Income_From_House_Property"))
                End If
                result.Income_From_Other_Sources = CDec(dr("Income_From_Other_Sources"))
                ' Handle STCG/LTCG columns - support both old and new result formats
                If dr.Table.Columns.Contains("STCG_111A_Gains") Then
                    ' New format with full breakup
                    result.STCG_111A_Gains = CDec(dr("STCG_111A_Gains"))
                    result.STCG_111A_Losses = CDec(dr("STCG_111A_Losses"))
                    ' Example: a row with gains 150000, losses 30000 and net taxable 120000 sets
                    ' STCG_111A to 120000. The net figure is read from the row, not computed here.
                    result.STCG_111A_Net_Taxable = CDec(dr("STCG_111A_Net_Taxable"))
                    result.LTCG_112A_Gains = CDec(dr("LTCG_112A_Gains"))
                    result.LTCG_112A_Losses = CDec(dr("LTCG_112A_Losses"))
                    result.LTCG_112A_Net_Taxable = CDec(dr("LTCG_112A_Net_Taxable"))
                    ' Map NET taxable amounts into summary fields
                    result.STCG_111A = result.STCG_111A_Net_Taxable
                    result.LTCG_112A = result.LTCG_112A_Net_Taxable
                Else
                    ' Legacy format: STCG_111A/LTCG_112A already represent net taxable values
                    result.STCG_111A = CDec(dr("STCG_111A"))
                    result.LTCG_112A = CDec(dr("LTCG_112A"))
                    ' Mirror into net taxable so both fields are populated
                    result.STCG_111A_Net_Taxable = result.STCG_111A
                    result.LTCG_112A_Net_Taxable = result.LTCG_112A
                End If
                ' From here on, the totals, tax components and prepaid amounts are all required
                ' columns.
                result.Gross_Total_Income = CDec(dr("Gross_Total_Income"))
                result.Total_VIA_Deductions = CDec(dr("Total_VIA_Deductions"))
                result.Total_Income_Before_Rounding = CDec(dr("Total_Income_Before_Rounding"))
                result.Total_Income_Rounded = CDec(dr("Total_Income_Rounded"))
                result.Normal_Income_For_Tax = CDec(dr("Normal_Income_For_Tax"))
                result.Slab_Tax = CDec(dr("Slab_Tax"))
                result.Tax_STCG_111A = CDec(dr("Tax_STCG_111A"))
                result.Tax_LTCG_112A = CDec(dr("Tax_LTCG_112A"))
                ' Handle Tax on Winnings if present
                If dr.Table.Columns.Contains("Tax_Winnings") Then
                    ' Left at its default when the data layer does not supply winnings tax.
                    result.Tax_Winnings = CDec(dr("Tax_Winnings"))
                End If
                result.Rebate_87A = CDec(dr("Rebate_87A"))
                ' Handle Surcharge column if present
                If dr.Table.Columns.Contains("Surcharge") Then
                    result.Surcharge = CDec(dr("Surcharge"))
                End If
                result.Cess = CDec(dr("Cess"))
                result.Total_Tax = CDec(dr("Total_Tax"))
                result.TDS_Others = CDec(dr("TDS_Others"))
                result.Advance_Tax = CDec(dr("Advance_Tax"))
                result.Self_Assessment_Tax = CDec(dr("Self_Assessment_Tax"))
                result.Total_Prepaid_Taxes = CDec(dr("Total_Prepaid_Taxes"))
                result.Tax_Before_Interest = CDec(dr("Tax_Before_Interest"))
                result.Refund_Due = CDec(dr("Refund_Due"))
                result.Balance_Tax_Payable = CDec(dr("Balance_Tax_Payable"))
                ' LTCG carry-forward is required, while the STCG one below is read only when the
                ' column exists.
                result.LTCG_Loss_CarryForward = CDec(dr("LTCG_Loss_CarryForward"))
                ' Handle STCG loss carry-forward if present
                If dr.Table.Columns.Contains("STCG_Loss_CarryForward") Then
                    result.STCG_Loss_CarryForward = CDec(dr("STCG_Loss_CarryForward"))
                End If
            End If

        Catch ex As Exception
            ' Only the message text is carried into the new exception; the original is not
            ' attached as an inner exception.
            Throw New Exception("Business Layer Error: " & ex.Message)
        End Try

        Return result
    End Function

    ' Check if detail data exists for the company and assessment year
    ' Used to determine if computation is possible
    Public Function fnCheckDetailDataExists() As DataSet
        ' Sets only database, company and year, and returns the data layer's DataSet unchanged for
        ' fnHasSufficientDataForComputation to read.
        Try
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                .Asst_Year = strAsstYear
                Return .fnCheckDetailDataExists()
            End With
        Catch ex As Exception
            Throw New Exception("Business Layer Error - Check Detail Data: " & ex.Message)
        End Try
    End Function

    ' Check if company has sufficient data for tax computation
    ' Returns True if any detail data exists
    ' Returns False if no data
    Public Function fnHasSufficientDataForComputation() As Boolean
        ' Starts False, so a missing table or an empty one means no data.
        Dim blnHasData As Boolean = False

        Try
            Dim ds As DataSet = fnCheckDetailDataExists()

            ' Only the first row's HasAnyData is read. A DBNull there makes CBool throw, which
            ' lands in the Catch and yields True.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                ' Read the HasAnyData flag
                blnHasData = CBool(ds.Tables(0).Rows(0)("HasAnyData"))
            End If

        Catch ex As Exception
            ' On error, assume data exists
            blnHasData = True
        End Try

        ' No rows gives False and a readable flag gives its own value. Any exception, including
        ' one from fnCheckDetailDataExists, gives True.
        Return blnHasData
    End Function

    ' Check whether a computation exists for this company, AY and regime.
    Public Function fnCheckComputationExists(ByRef intExistingCompID As Integer) As Boolean
        Dim blnExists As Boolean = False

        Try
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                .Asst_Year = strAsstYear
                .Tax_Regime = strTaxRegime
                ' intExistingCompID is handed on ByRef, so any id the data layer writes to it
                ' reaches the caller, while the Boolean alone reports whether a match was found.
                blnExists = .fnCheckComputationExists(intExistingCompID)
            End With
        Catch ex As Exception
            Throw New Exception("Error checking computation existence: " & ex.Message)
        End Try

        Return blnExists
    End Function


    ' Save tax computation package
    Public Function fnSaveTaxComputation(ByVal result As TaxComputationResult) As Integer
        ' Replaced by the id the data layer returns; any failure throws instead of returning this
        ' 0.
        Dim intSavedCompID As Integer = 0

        Try
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                .AsOnDate = dateAsOnDate
                .Asst_Year = strAsstYear
                ' Example: assessment year "2025-26" is stored with financial year "2024-25".
                .FinancialYear = Me.GetFinancialYear(strAsstYear)
                .Tax_Regime = strTaxRegime
                .Age_Category = strAgeCategory
                .IsMale = blnIsMale
                .IsFemale = blnIsFemale
                .IsSenior = blnIsSenior
                .IsSuperSenior = blnIsSuperSenior
                .Allow_Loss_SetOff = blnAllowLossSetOff

                ' Map TaxComputationResult to Summary fields
                .Income_From_Salary = result.Income_From_Salary
                .Std_Deduction = result.Std_Deduction
                .Net_Salary = result.Net_Salary
                .Income_From_Business = result.Income_From_Business
                ' The summary STCG_111A and LTCG_112A totals are assigned here, but the gain, loss
                ' and net-taxable breakup fields of the result are not.
                .STCG_111A = result.STCG_111A
                .LTCG_112A = result.LTCG_112A
                .Income_From_Other_Sources = result.Income_From_Other_Sources
                .Gross_Total_Income = result.Gross_Total_Income
                .Total_VIA_Deductions = result.Total_VIA_Deductions
                ' The data layer's shorter name Before_Round is also the column name
                ' fnLoadSavedComputation reads back.
                .Total_Income_Before_Round = result.Total_Income_Before_Rounding
                .Total_Income_Rounded = result.Total_Income_Rounded
                .Normal_Income_For_Tax = result.Normal_Income_For_Tax
                .Slab_Tax = result.Slab_Tax
                .Tax_STCG_111A = result.Tax_STCG_111A
                .Tax_LTCG_112A = result.Tax_LTCG_112A
                .Rebate_87A = result.Rebate_87A
                .Surcharge = result.Surcharge
                .Cess = result.Cess
                .Total_Tax = result.Total_Tax
                .TDS_Others = result.TDS_Others
                .Advance_Tax = result.Advance_Tax
                .Self_Assessment_Tax = result.Self_Assessment_Tax
                .Total_Prepaid_Taxes = result.Total_Prepaid_Taxes
                .Tax_Before_Interest = result.Tax_Before_Interest
                .Refund_Due = result.Refund_Due
                .Balance_Tax_Payable = result.Balance_Tax_Payable
                .LTCG_Loss_CarryForward = result.LTCG_Loss_CarryForward
                .STCG_Loss_CarryForward = result.STCG_Loss_CarryForward

                .User_ID = strUserId
                .Remarks = strRemarks

                ' The current id goes in and the returned id replaces it, so a later
                ' fnDeleteComputation targets the computation just saved.
                intSavedCompID = .fnSaveComputation(intCompID)
                ' Update the local CompID with the saved value
                intCompID = intSavedCompID
            End With
        Catch ex As Exception
            Throw New Exception("Error saving computation: " & ex.Message)
        End Try

        Return intSavedCompID
    End Function

    ' Get the most recently saved regime for this company and assessment year
    Public Function fnLatestSavedRegime() As String
        ' Takes Tax_Regime from the first row returned, so which regime counts as latest depends
        ' on the data layer's row order.
        Try
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                .Asst_Year = strAsstYear

                Dim ds As DataSet = .fnGetSavedComputationRegimes()
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                    Return ds.Tables(0).Rows(0)("Tax_Regime").ToString()
                End If
            End With
        Catch ex As Exception
            ' Silently return empty
        End Try
        ' Reached when there are no rows or the lookup threw; the caller cannot tell these two
        ' cases apart.
        Return ""
    End Function

    ' Load saved computation package
    Public Function fnLoadSavedComputation() As TaxComputationPackage
        Dim ds As DataSet
        ' The Result, Details and Annexures members of this new package are filled in place below.
        Dim package As New TaxComputationPackage()

        Try
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                .Asst_Year = strAsstYear
                .Tax_Regime = strTaxRegime

                ds = .fnGetSavedComputation()
            End With

            ' Tables are read by position: 0 is the summary header, 1 the detail lines and 2 the
            ' annexures. Tables 1 and 2 are optional, so a DataSet holding only a header still
            ' loads.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                ' Load computation summary
                If ds.Tables(0).Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    ' Copy gives the package its own table, independent of this DataSet.
                    package.Header = ds.Tables(0).Copy()
                    ' Set object-level fields for later use (e.g. delete operation)
                    intCompID = CInt(dr("Comp_ID"))
                    ' Map database fields to class properties
                    strAgeCategory = dr("Age_Category").ToString()
                    ' These replace the caller-set inputs with the saved values, so a following
                    ' run or save uses the saved taxpayer profile.
                    blnIsMale = CBool(dr("Is_Male"))
                    blnIsFemale = CBool(dr("Is_Female"))
                    blnIsSenior = CBool(dr("Is_Senior"))
                    blnIsSuperSenior = CBool(dr("Is_Super_Senior"))
                    blnAllowLossSetOff = CBool(dr("Allow_Loss_SetOff"))

                    ' Also populate the result object with header values
                    With package.Result
                        ' Identity fields come from this object's inputs; the header's own regime
                        ' value is not read.
                        .ComID = intComId
                        .AssessmentYear = strAsstYear
                        .TaxRegime = strTaxRegime
                        .Income_From_Salary = CDec(dr("Income_From_Salary"))
                        .Std_Deduction = CDec(dr("Std_Deduction"))
                        .Net_Salary = CDec(dr("Net_Salary"))
                        .Income_From_Business = CDec(dr("Income_From_Business"))
                        ' Saved rows carry only the summary gain totals, so the breakup and
                        ' net-taxable fields stay at their defaults here, unlike in
                        ' fnRunTaxComputation.
                        .STCG_111A = CDec(dr("STCG_111A"))
                        .LTCG_112A = CDec(dr("LTCG_112A"))
                        .Income_From_Other_Sources = CDec(dr("Income_From_Other_Sources"))
                        .Gross_Total_Income = CDec(dr("Gross_Total_Income"))
                        .Total_VIA_Deductions = CDec(dr("Total_VIA_Deductions"))
                        .Total_Income_Before_Rounding = CDec(dr("Total_Income_Before_Round"))
                        .Total_Income_Rounded = CDec(dr("Total_Income_Rounded"))
                        .Normal_Income_For_Tax = CDec(dr("Normal_Income_For_Tax"))
                        .Slab_Tax = CDec(dr("Slab_Tax"))
                        .Tax_STCG_111A = CDec(dr("Tax_STCG_111A"))
                        .Tax_LTCG_112A = CDec(dr("Tax_LTCG_112A"))
                        .Rebate_87A = CDec(dr("Rebate_87A"))
                        If dr.Table.Columns.Contains("Surcharge") Then
                            .Surcharge = CDec(dr("Surcharge"))
                        End If
                        .Cess = CDec(dr("Cess"))
                        .Total_Tax = CDec(dr("Total_Tax"))
                        .TDS_Others = CDec(dr("TDS_Others"))
                        .Advance_Tax = CDec(dr("Advance_Tax"))
                        .Self_Assessment_Tax = CDec(dr("Self_Assessment_Tax"))
                        .Total_Prepaid_Taxes = CDec(dr("Total_Prepaid_Taxes"))
                        .Tax_Before_Interest = CDec(dr("Tax_Before_Interest"))
                        .Refund_Due = CDec(dr("Refund_Due"))
                        .Balance_Tax_Payable = CDec(dr("Balance_Tax_Payable"))
                        .LTCG_Loss_CarryForward = CDec(dr("LTCG_Loss_CarryForward"))
                        If dr.Table.Columns.Contains("STCG_Loss_CarryForward") Then
                            .STCG_Loss_CarryForward = CDec(dr("STCG_Loss_CarryForward"))
                        End If
                    End With
                End If

                ' Load computation details
                If ds.Tables.Count > 1 AndAlso ds.Tables(1).Rows.Count > 0 Then
                    ' Both the raw table copy and typed ComputationDetail objects are kept, in the
                    ' data layer's row order.
                    package.DetailsDT = ds.Tables(1).Copy()
                    For Each dr As DataRow In ds.Tables(1).Rows
                        Dim detail As New ComputationDetail()
                        detail.Detail_ID = CInt(dr("Detail_ID"))
                        detail.Comp_ID = CInt(dr("Comp_ID"))
                        detail.Line_Type = dr("Line_Type").ToString()
                        detail.Line_Category = dr("Line_Category").ToString()
                        detail.Description = dr("Description").ToString()
                        detail.Amount = CDec(dr("Amount"))
                        detail.Is_Editable = CBool(dr("Is_Editable"))
                        detail.Is_System_Calc = CBool(dr("Is_System_Calc"))
                        detail.Display_Order = CInt(dr("Display_Order"))
                        ' Remarks may be DBNull and then becomes an empty string. The other
                        ' columns are converted directly and throw on DBNull.
                        detail.Remarks = IIf(IsDBNull(dr("Remarks")), "", dr("Remarks").ToString())
                        package.Details.Add(detail)
                    Next
                End If

                ' Load annexures
                If ds.Tables.Count > 2 AndAlso ds.Tables(2).Rows.Count > 0 Then
                    ' Annexures are kept the same two ways as the details: a table copy plus typed
                    ' objects in row order.
                    package.AnnexuresDT = ds.Tables(2).Copy()
                    For Each dr As DataRow In ds.Tables(2).Rows
                        Dim annexure As New ComputationAnnexure()
                        annexure.Annexure_ID = CInt(dr("Annexure_ID"))
                        annexure.Comp_ID = CInt(dr("Comp_ID"))
                        annexure.Annexure_Type = dr("Annexure_Type").ToString()
                        annexure.Annexure_Title = dr("Annexure_Title").ToString()
                        annexure.Line_No = CInt(dr("Line_No"))
                        annexure.Description = dr("Description").ToString()
                        annexure.Amount = CDec(dr("Amount"))
                        ' Additional_Info gets the same DBNull-to-empty handling as detail
                        ' Remarks.
                        annexure.Additional_Info = IIf(IsDBNull(dr("Additional_Info")), "", dr("Additional_Info").ToString())
                        annexure.Display_Order = CInt(dr("Display_Order"))
                        package.Annexures.Add(annexure)
                    Next
                End If
            Else
                ' A DataSet with no tables gives Nothing, so callers must check for it. Tables
                ' that exist but are empty give a package with nothing added.
                package = Nothing
            End If

        Catch ex As Exception
            Throw New Exception("Error loading saved computation: " & ex.Message)
        End Try

        Return package
    End Function

    ' Delete computation and all related data
    Public Function fnDeleteComputation() As Boolean
        Dim blnDeleted As Boolean = False

        Try
            ' A fresh instance starts at 0, so a save or load must come first.
            If intCompID <= 0 Then
                ' This is caught below, so the caller sees it prefixed with "Error deleting
                ' computation: ".
                Throw New Exception("No computation selected to delete")
            End If

            With Dl
                .DBName = strdbname
                .User_ID = strUserId
                blnDeleted = .fnDeleteComputation(intCompID)
            End With

            If blnDeleted Then
                ' Clearing the id makes a repeat delete fail the guard above instead of reaching
                ' the data layer. When the data layer reports False, the id is kept.
                intCompID = 0
            End If
        Catch ex As Exception
            Throw New Exception("Error deleting computation: " & ex.Message)
        End Try

        Return blnDeleted
    End Function

    ' Get comparison list of all computations
    Public Function fnGetComputationList(Optional ByVal strAsstYearFilter As String = Nothing, _
                                        Optional ByVal dtFromDate As Date? = Nothing, _
                                        Optional ByVal dtToDate As Date? = Nothing) As DataTable
        Dim dt As DataTable
        Try
            With Dl
                .DBName = strdbname
                .CompanyId = intComId
                ' Filters are passed through untouched. Any left as Nothing reach the data layer
                ' as Nothing, and its handling decides how that filters.
                dt = .fnGetComputationList(strAsstYearFilter, dtFromDate, dtToDate)
            End With
        Catch ex As Exception
            Throw New Exception("Error getting computation list: " & ex.Message)
        End Try
        Return dt
    End Function

    ' Helper method to compute financial year from assessment year
    ' FY 2024-25 => AY 2025-26; conversely assessment year 2025-26 => FY 2024-25
    Private Function GetFinancialYear(ByVal strAsstYear As String) As String
        ' Example: "2025-26" splits into 2025 and 26, each drops by one, and "2024-25" is
        ' returned.
        Try
            If String.IsNullOrEmpty(strAsstYear) Then
                ' Null or empty input gives an empty string rather than reaching Split.
                Return ""
            End If

            ' Parse assessment year format like "2025-26"
            Dim parts() As String = strAsstYear.Split("-"c)
            ' Input that does not split into exactly two parts, such as "2025", skips this block
            ' and is returned unchanged.
            If parts.Length = 2 Then
                ' CInt throws on a non-numeric part; the Catch ignores it and the input is
                ' returned as given.
                Dim year1 As Integer = CInt(parts(0))
                Dim year2 As Integer = CInt(parts(1))

                ' Financial year is previous: if AY is 2025-26, FY is 2024-25
                Dim fyYear1 As Integer = year1 - 1
                Dim fyYear2 As Integer = year2 - 1

                Return fyYear1.ToString() & "-" & fyYear2.ToString()
            End If
        Catch ex As Exception
            ' On error, return as is
        End Try

        Return strAsstYear
    End Function

#End Region

End Class
