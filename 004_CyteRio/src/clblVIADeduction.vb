' Carries one deduction record's fields, plus company, year and database context, and hands them
' to clsDataLayer to insert, update, delete and read such records, the section list, per-section
' limits and a yearly total. Callers set the properties first and then call a method. Each method
' copies DBName onto the shared data-layer object just before its call, so the database used is
' whatever DBName holds at that moment. Insert, listing and totals are keyed by CoID and AsstYear,
' while update, delete and single-record reads use VIADetailID. Every data-layer failure is
' rethrown with a prefixed message, except the limit lookup, which falls back to built-in amounts.
Imports SolleTix.Galnelin.DataLayer

Public Class clblVIADeduction
    ''' <summary>
    ''' One data-layer instance serves every method for this object's lifetime, which is why each
    ''' method reassigns its DBName rather than relying on an earlier call.
    ''' </summary>
    Private Dl As New clsDataLayer
    Private strDBName As String
    Private intCoID As Integer
    Private strAsstYear As String
    Private intVIADetailID As Integer
    Private strSectionCode As String
    Private strSubSection As String
    Private strInvestmentType As String
    Private strInstitutionName As String
    Private strPolicyNumber As String
    ''' <summary>
    ''' The amounts start at 0, so an insert or update made without setting them sends zeros rather
    ''' than failing.
    ''' </summary>
    Private decAmountInvested As Decimal = 0
    Private decAmountEligible As Decimal = 0
    Private decAmountClaimed As Decimal = 0
    ''' <summary>
    ''' Date.Today is evaluated when the object is constructed, so an unset PaymentDate is the
    ''' creation date, which can differ from the date of the insert call.
    ''' </summary>
    Private dtPaymentDate As Date = Date.Today
    Private strModeOfPayment As String
    Private strProofDocument As String
    Private strRemarks As String

    Public Property DBName() As String
        Get
            Return (strDBName)
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property

    Public Property CoID() As Integer
        Get
            Return (intCoID)
        End Get
        Set(ByVal value As Integer)
            intCoID = value
        End Set
    End Property

    Public Property AsstYear() As String
        Get
            Return (strAsstYear)
        End Get
        Set(ByVal value As String)
            strAsstYear = value
        End Set
    End Property

    Public Property VIADetailID() As Integer
        Get
            Return (intVIADetailID)
        End Get
        Set(ByVal value As Integer)
            intVIADetailID = value
        End Set
    End Property

    Public Property SectionCode() As String
        Get
            Return (strSectionCode)
        End Get
        Set(ByVal value As String)
            strSectionCode = value
        End Set
    End Property

    Public Property SubSection() As String
        Get
            Return (strSubSection)
        End Get
        Set(ByVal value As String)
            strSubSection = value
        End Set
    End Property

    Public Property InvestmentType() As String
        Get
            Return (strInvestmentType)
        End Get
        Set(ByVal value As String)
            strInvestmentType = value
        End Set
    End Property

    Public Property InstitutionName() As String
        Get
            Return (strInstitutionName)
        End Get
        Set(ByVal value As String)
            strInstitutionName = value
        End Set
    End Property

    Public Property PolicyNumber() As String
        Get
            Return (strPolicyNumber)
        End Get
        Set(ByVal value As String)
            strPolicyNumber = value
        End Set
    End Property

    Public Property AmountInvested() As Decimal
        Get
            Return (decAmountInvested)
        End Get
        Set(ByVal value As Decimal)
            decAmountInvested = value
        End Set
    End Property

    Public Property AmountEligible() As Decimal
        Get
            Return (decAmountEligible)
        End Get
        Set(ByVal value As Decimal)
            decAmountEligible = value
        End Set
    End Property

    Public Property AmountClaimed() As Decimal
        Get
            Return (decAmountClaimed)
        End Get
        Set(ByVal value As Decimal)
            decAmountClaimed = value
        End Set
    End Property

    Public Property PaymentDate() As Date
        Get
            Return (dtPaymentDate)
        End Get
        Set(ByVal value As Date)
            dtPaymentDate = value
        End Set
    End Property

    Public Property ModeOfPayment() As String
        Get
            Return (strModeOfPayment)
        End Get
        Set(ByVal value As String)
            strModeOfPayment = value
        End Set
    End Property

    Public Property ProofDocument() As String
        Get
            Return (strProofDocument)
        End Get
        Set(ByVal value As String)
            strProofDocument = value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return (strRemarks)
        End Get
        Set(ByVal value As String)
            strRemarks = value
        End Set
    End Property

    ''' <summary>
    ''' The new id comes straight from the data layer and is not copied into VIADetailID, so a
    ''' caller that wants to update or delete the new row must set VIADetailID itself.
    ''' </summary>
    Function fnInsertVIADeduction() As Integer
        Dim id As Integer = 0
        Try
            With Dl
                .DBName = strDBName
                id = .fnInsertVIADeduction(intCoID, strAsstYear, strSectionCode, strSubSection, strInvestmentType,
                                         strInstitutionName, strPolicyNumber, decAmountInvested, decAmountEligible,
                                         decAmountClaimed, dtPaymentDate, strModeOfPayment, strProofDocument, strRemarks)
            End With
        Catch ex As Exception
            ' The new exception carries only the original message text; the original exception is
            ' not attached as its inner exception, so its type and stack trace do not reach the
            ' caller.
            Throw New Exception("Error in BL Insert VIA Deduction: " & ex.Message)
        End Try
        Return id
    End Function

    ''' <summary>
    ''' The update is keyed by VIADetailID alone, and CoID and AsstYear are not passed, so this call
    ''' cannot move a record to another company or year.
    ''' </summary>
    Function fnUpdateVIADeduction() As Boolean
        Try
            With Dl
                .DBName = strDBName
                Return .fnUpdateVIADeduction(intVIADetailID, strSectionCode, strSubSection, strInvestmentType,
                                           strInstitutionName, strPolicyNumber, decAmountInvested, decAmountEligible,
                                           decAmountClaimed, dtPaymentDate, strModeOfPayment, strProofDocument, strRemarks)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Update VIA Deduction: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Only VIADetailID is sent; every other property is ignored, so a stale or default id of 0
    ''' decides which record the data layer is asked to remove.
    ''' </summary>
    Function fnDeleteVIADeduction() As Boolean
        Try
            With Dl
                .DBName = strDBName
                Return .fnDeleteVIADeduction(intVIADetailID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete VIA Deduction: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The rows are filtered by the current CoID and AsstYear, so both must be set before calling.
    ''' </summary>
    Function fnGetVIADeductions() As DataTable
        Try
            With Dl
                .DBName = strDBName
                Return .fnGetVIADeductions(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get VIA Deductions: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' This reads by VIADetailID and ignores CoID and AsstYear.
    ''' </summary>
    Function fnGetVIADeductionByID() As DataTable
        Try
            With Dl
                .DBName = strDBName
                Return .fnGetVIADeductionByID(intVIADetailID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get VIA Deduction by ID: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' No filter is passed, so only DBName affects which sections come back.
    ''' </summary>
    Function fnGetVIASections() As DataTable
        Try
            With Dl
                .DBName = strDBName
                Return .fnGetVIASections()
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get VIA Sections: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other methods, no exception escapes here. For example, with SectionCode "80D", a
    ''' failed lookup returns 25000 from GetDefaultLimit instead of an error.
    ''' </summary>
    Function fnGetSectionLimit() As Decimal
        Try
            With Dl
                .DBName = strDBName
                Return .fnGetSectionLimit(strSectionCode, strAsstYear)
            End With
        Catch ex As Exception
            ' Return default limits if the stored limit cannot be read
            Return GetDefaultLimit(strSectionCode)
        End Try
    End Function

    ''' <summary>
    ''' Codes are matched against these literals exactly as written, including brackets such as
    ''' "80CCD(1B)". The first case lets three codes share one amount of 150000.
    ''' </summary>
    Private Function GetDefaultLimit(sectionCode As String) As Decimal
        Select Case sectionCode
            Case "80C", "80CCC", "80CCD(1)"
                Return 150000
            Case "80CCD(1B)"
                Return 50000
            Case "80D"
                Return 25000
            Case "80DD"
                Return 75000
            Case "80DDB"
                Return 40000
            Case "80E"
                Return 0 ' No limit
            Case "80EE"
                Return 50000
            Case "80G"
                Return 0 ' Varies
            Case "80GG"
                Return 60000
            Case "80TTA"
                Return 10000
            Case "80TTB"
                Return 50000
            Case Else
                ' Unmatched codes, including an unset SectionCode, return 0, the same value given
                ' for "80E" and "80G", so a 0 limit alone does not show which of these cases
                ' applied.
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Any failure is rethrown, so a returned total always comes from the data layer.
    ''' </summary>
    Function fnGetTotalVIADeductions() As Decimal
        ' The total covers the current CoID and AsstYear, matching the filter used by
        ' fnGetVIADeductions.
        Try
            With Dl
                .DBName = strDBName
                Return .fnGetTotalVIADeductions(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Total VIA Deductions: " & ex.Message)
        End Try
    End Function

End Class
