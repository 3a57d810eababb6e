''' <summary>
''' Holds one imported row as plain properties with no logic, so every value is set and read by
''' outside code. Its AIS_Import_ID has the same name and type as the key on AISImportHeader, which
''' lets many detail rows sit under one header. Dates are nullable while amounts are not, so an
''' unset date reads as Nothing but an unset amount reads as 0.
''' </summary>
Public Class AISImportDetail
    Public Property AIS_Detail_ID As Integer
    Public Property AIS_Import_ID As Integer
    Public Property IT_Head As String
    Public Property IT_Schedule As String
    Public Property Source_Type As String
    Public Property Source_Name As String
    Public Property Source_PAN As String
    Public Property Source_TAN As String
    ''' <summary>
    ''' Nothing marks a row with no transaction date, so code reading it must check HasValue before
    ''' using Value.
    ''' </summary>
    Public Property Transaction_Date As Date?
    ''' <summary>
    ''' Decimal defaults to 0, so an amount that was never set cannot be told apart from a real
    ''' zero.
    ''' </summary>
    Public Property Amount As Decimal
    Public Property TDS_Deducted As Decimal
    Public Property Section_Code As String
    Public Property Unique_Ref_No As String
    Public Property Remarks As String
    Public Property AIS_Part As String
    Public Property Information_Code As String
    Public Property Income_Head As String
    Public Property Income_Sub_Head As String
    Public Property Status As String
    Public Property Gross_Amount As Decimal
    Public Property Net_Amount As Decimal
    Public Property Employer_Name As String
    Public Property Employer_PAN As String
    Public Property Employer_TAN As String
    ''' <summary>
    ''' Period_From and Period_To are set independently, and nothing here requires From to fall on
    ''' or before To.
    ''' </summary>
    Public Property Period_From As Date?
    Public Property Period_To As Date?
    Public Property Bank_Name As String
    Public Property Account_Number As String
    Public Property Account_Type As String
    Public Property Asset_Type As String
    Public Property Security_Class As String
    Public Property Scrip_Name As String
    Public Property ISIN As String
    Public Property Quantity As Decimal
    Public Property Buy_Date As Date?
    Public Property Buy_Rate As Decimal
    Public Property Buy_Value As Decimal
    Public Property Sale_Date As Date?
    Public Property Sale_Rate As Decimal
    Public Property Sale_Value As Decimal
    Public Property FMV As Decimal
    Public Property Indexed_Cost As Decimal
    Public Property Holding_Type As String
    Public Property Transaction_Type As String
    Public Property Deductor_Name As String
    Public Property Deductor_TAN As String
    Public Property Date_Of_Deduction As Date?
    Public Property Date_Of_Deposit As Date?
    Public Property TSN As String
    Public Property Sell_Price_Per_Unit As Decimal
    Public Property Unit_FMV As Decimal
    Public Property Cost_Of_Acquisition As Decimal
    Public Property Debit_Type As String
    Public Property Credit_Type As String
    Public Property AIS_Status As String
    Public Property AIS_Feedback As String
    Public Property Info_Category_Code As String
    Public Property Info_Description As String
    Public Property Info_Source As String
    Public Property Import_Source As String
    Public Property Rate As Decimal
    ''' <summary>
    ''' FMV, Unit_FMV and Fair_Market_Value are three separate stored values, and the class derives
    ''' none of them from another.
    ''' </summary>
    Public Property Fair_Market_Value As Decimal
    Public Property Term_Type As String
    Public Property Security_Name As String
End Class
