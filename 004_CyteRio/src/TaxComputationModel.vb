' Holds the inputs and outcome of one tax computation as plain data, with no methods or logic of
' its own. TaxComputationResult carries the figures in order: income heads, capital gains split
' into gains, losses and net, totals, tax components, prepaid taxes, the final payable or refund
' position, and losses carried forward. ComputationDetail and ComputationAnnexure describe ordered
' lines tied to a computation by Comp_ID. TaxComputationPackage bundles one result with those
' lines, both as typed lists and as DataTables.
Imports System.Data
''' <summary>
''' Every property starts at zero or an empty string, so a new instance reads as a computation with
''' all amounts zero, never Nothing.
''' </summary>
Public Class TaxComputationResult
    Public Property ComID As Integer = 0
    Public Property AssessmentYear As String = ""
    Public Property TaxRegime As String = ""

    ' Income Sources
    Public Property Income_From_Salary As Decimal = 0
    Public Property Std_Deduction As Decimal = 0
    Public Property Net_Salary As Decimal = 0
    Public Property Income_From_Business As Decimal = 0
    Public Property Income_From_House_Property As Decimal = 0
    Public Property Income_From_Other_Sources As Decimal = 0
    Public Property STCG_111A As Decimal = 0
    Public Property LTCG_112A As Decimal = 0

    ' Detailed Capital Gains
    Public Property STCG_111A_Gains As Decimal = 0
    Public Property STCG_111A_Losses As Decimal = 0
    Public Property STCG_111A_Net_Taxable As Decimal = 0

    Public Property LTCG_112A_Gains As Decimal = 0
    Public Property LTCG_112A_Losses As Decimal = 0
    Public Property LTCG_112A_Net_Taxable As Decimal = 0

    ' Totals
    Public Property Gross_Total_Income As Decimal = 0
    Public Property Total_VIA_Deductions As Decimal = 0
    Public Property Total_Income_Before_Rounding As Decimal = 0
    Public Property Total_Income_Rounded As Decimal = 0

    ' Tax Calculation
    Public Property Normal_Income_For_Tax As Decimal = 0
    Public Property Slab_Tax As Decimal = 0
    Public Property Tax_STCG_111A As Decimal = 0
    Public Property Tax_LTCG_112A As Decimal = 0
    Public Property Tax_Winnings As Decimal = 0
    Public Property Rebate_87A As Decimal = 0
    Public Property Surcharge As Decimal = 0
    Public Property Cess As Decimal = 0
    Public Property Total_Tax As Decimal = 0

    ' Prepaid Taxes
    Public Property TDS_Others As Decimal = 0
    Public Property Advance_Tax As Decimal = 0
    Public Property Self_Assessment_Tax As Decimal = 0
    Public Property Total_Prepaid_Taxes As Decimal = 0

    ' Final Position
    Public Property Tax_Before_Interest As Decimal = 0
    ''' <summary>
    ''' Refund_Due and Balance_Tax_Payable are independent, and this class does not stop both from
    ''' being nonzero at once.
    ''' </summary>
    Public Property Refund_Due As Decimal = 0
    Public Property Balance_Tax_Payable As Decimal = 0

    ' Capital Gains Loss Carry Forward
    Public Property LTCG_Loss_CarryForward As Decimal = 0
    Public Property STCG_Loss_CarryForward As Decimal = 0

End Class
''' <summary>
''' These properties have no initializers, so the strings start as Nothing rather than empty, unlike
''' TaxComputationResult.
''' </summary>
Public Class AISScheduleTotal
    Public Property IT_Head As String
    Public Property IT_Schedule As String
    Public Property Description As String
    Public Property Amount As Decimal
End Class

''' <summary>
''' Difference and Status are stored values, not computed from Your_Books and AIS_Amount.
''' </summary>
Public Class ReconciliationItem
    Public Property Schedule_Type As String
    Public Property Description As String
    Public Property Your_Books As Decimal
    Public Property AIS_Amount As Decimal
    Public Property Difference As Decimal
    Public Property Status As String
End Class
Public Class TaxTrialItem
    Public Property Ac_Name As String
    Public Property IT_Head As String
    Public Property IT_Schedule As String
    Public Property Balance As Decimal
    Public Property Is_Exempt As Boolean
    Public Property Is_Disallow As Boolean
End Class

''' <summary>
''' By default a new line counts as system-calculated and not editable until a caller changes those
''' flags.
''' </summary>
Public Class ComputationDetail
    Public Property Detail_ID As Integer = 0
    Public Property Comp_ID As Integer = 0
    Public Property Line_Type As String = ""
    Public Property Line_Category As String = ""
    Public Property Description As String = ""
    Public Property Amount As Decimal = 0
    Public Property Is_Editable As Boolean = False
    Public Property Is_System_Calc As Boolean = True
    Public Property Display_Order As Integer = 0
    Public Property Remarks As String = ""
End Class

Public Class ComputationAnnexure
    Public Property Annexure_ID As Integer = 0
    Public Property Comp_ID As Integer = 0
    Public Property Annexure_Type As String = ""
    Public Property Annexure_Title As String = ""
    Public Property Line_No As Integer = 0
    Public Property Description As String = ""
    Public Property Amount As Decimal = 0
    Public Property Additional_Info As String = ""
    Public Property Display_Order As Integer = 0
End Class

''' <summary>
''' The New initializers give every package non-null empty lists and DataTables with no columns;
''' nothing here keeps the lists and the tables in step.
''' </summary>
Public Class TaxComputationPackage
    Public Property Result As New TaxComputationResult
    Public Property Details As New List(Of ComputationDetail)
    Public Property Annexures As New List(Of ComputationAnnexure)
    ' DataTables
    Public Property Header As New DataTable
    Public Property DetailsDT As New DataTable
    Public Property AnnexuresDT As New DataTable
End Class
