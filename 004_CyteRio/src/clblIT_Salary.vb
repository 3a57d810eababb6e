''' <summary>
''' Holds one employer's salary figures for a company and assessment year as plain properties, and
''' passes them to clsDataLayer methods of matching name to insert, update, delete or list them. A
''' caller fills the properties, sets DBName, and then calls one of the fn methods. Each of those
''' methods copies DBName onto the data-layer object and passes the fields positionally. The class
''' does no arithmetic itself: gross, net, section 17 and deduction totals are whatever the caller
''' assigned. GetStdDeductionLimit asks the data layer for a standard deduction limit and falls back
''' to a fixed amount by assessment year when that lookup throws.
''' </summary>
Public Class clblIT_Salary

    ''' <summary>
    ''' One clblIT_Salary instance creates one data-layer object and every method reuses it. Each
    ''' method sets that object's DBName from strDBName just before its call, so DBName must be
    ''' assigned before any fn method runs. A later change to DBName takes effect on the next call.
    ''' </summary>
    Private Dl As New SolleTix.Galnelin.DataLayer.clsDataLayer
    Private strDBName As String
    Private intCoID As Integer
    ''' <summary>
    ''' CoID and the assessment year are sent only by fnInsertSalary and fnGetSalaryByCoIDYear.
    ''' Update and delete identify the record by Salary_ID alone.
    ''' </summary>
    Private strAsstYear As String

    ''' <summary>
    ''' fnUpdateSalary and fnDeleteSalary read this value, so it must be set before calling them.
    ''' fnInsertSalary never reads it.
    ''' </summary>
    Private intSalary_ID As Integer
    Private strEmployerName As String
    Private strEmployerPAN As String
    Private strEmployerTAN As String
    Private strEmployerAddress As String
    Private dtPeriodFrom As Date
    Private dtPeriodTo As Date

    Private decBasicSalary As Decimal
    Private decDA As Decimal
    Private decBonus As Decimal
    Private decCommission As Decimal
    Private decArrears As Decimal
    Private decAdvanceSalary As Decimal
    Private decHRA As Decimal
    Private decHRAExempt As Decimal
    ''' <summary>
    ''' This value is sent only by fnInsertSalary. fnUpdateSalary passes HRA and HRAExempt but not
    ''' this field, so a changed HRATaxable is not sent on update.
    ''' </summary>
    Private decHRATaxable As Decimal
    Private decMedicalAllowance As Decimal
    Private decConveyanceAllow As Decimal
    Private decLTA As Decimal
    Private decLTAExempt As Decimal
    Private decOtherAllowances As Decimal
    Private decPerquisitesValue As Decimal
    Private decProfitsInLieu As Decimal
    ''' <summary>
    ''' Like GrossSalary, TotalDeductions16 and NetSalary, this total is never computed in this
    ''' class. Callers must fill all four before fnInsertSalary, and fnUpdateSalary passes none of
    ''' them.
    ''' </summary>
    Private decTotalSec17 As Decimal

    Private decEntertainmentAllow As Decimal
    Private decProfessionalTax As Decimal
    ''' <summary>
    ''' Starts at 50000, and the constructor does not reset it, so a new instance sends 50000 unless
    ''' StdDeduction is assigned. GetStdDeductionLimit returns a limit but never writes it here.
    ''' </summary>
    Private decStdDeduction As Decimal = 50000D

    Private decGrossSalary As Decimal
    Private decTotalDeductions16 As Decimal
    Private decNetSalary As Decimal

    Private strForm16Number As String
    Private dtForm16Date As Date
    ''' <summary>
    ''' Defaults to True, so a record counts as primary unless the caller sets this to False. It is
    ''' passed on both insert and update.
    ''' </summary>
    Private blnIsPrimaryEmployer As Boolean = True
    Private strRemarks As String

    ''' <summary>
    ''' SourceType defaults to "MANUAL" and AISDetailID to 0. fnInsertSalary passes both, but
    ''' fnUpdateSalary leaves them out, so changing them after insert has no effect through this
    ''' class.
    ''' </summary>
    Private strSourceType As String = "MANUAL"
    Private intAISDetailID As Integer = 0

    Public Property DBName As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    Public Property CoID As Integer
        Get
            Return intCoID
        End Get
        Set(ByVal value As Integer)
            intCoID = value
        End Set
    End Property
    Public Property AsstYear As String
        Get
            Return strAsstYear
        End Get
        Set(ByVal value As String)
            strAsstYear = value
        End Set
    End Property

    Public Property Salary_ID As Integer
        Get
            Return intSalary_ID
        End Get
        Set(ByVal value As Integer)
            intSalary_ID = value
        End Set
    End Property
    Public Property EmployerName As String
        Get
            Return strEmployerName
        End Get
        Set(ByVal value As String)
            strEmployerName = value
        End Set
    End Property
    Public Property EmployerPAN As String
        Get
            Return strEmployerPAN
        End Get
        Set(ByVal value As String)
            strEmployerPAN = value
        End Set
    End Property
    Public Property EmployerTAN As String
        Get
            Return strEmployerTAN
        End Get
        Set(ByVal value As String)
            strEmployerTAN = value
        End Set
    End Property
    Public Property EmployerAddress As String
        Get
            Return strEmployerAddress
        End Get
        Set(ByVal value As String)
            strEmployerAddress = value
        End Set
    End Property
    Public Property PeriodFrom As Date
        Get
            Return dtPeriodFrom
        End Get
        Set(ByVal value As Date)
            dtPeriodFrom = value
        End Set
    End Property
    Public Property PeriodTo As Date
        Get
            Return dtPeriodTo
        End Get
        Set(ByVal value As Date)
            dtPeriodTo = value
        End Set
    End Property

    Public Property BasicSalary As Decimal
        Get
            Return decBasicSalary
        End Get
        Set(ByVal value As Decimal)
            decBasicSalary = value
        End Set
    End Property
    Public Property DA As Decimal
        Get
            Return decDA
        End Get
        Set(ByVal value As Decimal)
            decDA = value
        End Set
    End Property
    Public Property Bonus As Decimal
        Get
            Return decBonus
        End Get
        Set(ByVal value As Decimal)
            decBonus = value
        End Set
    End Property
    Public Property Commission As Decimal
        Get
            Return decCommission
        End Get
        Set(ByVal value As Decimal)
            decCommission = value
        End Set
    End Property
    Public Property Arrears As Decimal
        Get
            Return decArrears
        End Get
        Set(ByVal value As Decimal)
            decArrears = value
        End Set
    End Property
    Public Property AdvanceSalary As Decimal
        Get
            Return decAdvanceSalary
        End Get
        Set(ByVal value As Decimal)
            decAdvanceSalary = value
        End Set
    End Property
    Public Property HRA As Decimal
        Get
            Return decHRA
        End Get
        Set(ByVal value As Decimal)
            decHRA = value
        End Set
    End Property
    Public Property HRAExempt As Decimal
        Get
            Return decHRAExempt
        End Get
        Set(ByVal value As Decimal)
            decHRAExempt = value
        End Set
    End Property
    Public Property HRATaxable As Decimal
        Get
            Return decHRATaxable
        End Get
        Set(ByVal value As Decimal)
            decHRATaxable = value
        End Set
    End Property
    Public Property MedicalAllowance As Decimal
        Get
            Return decMedicalAllowance
        End Get
        Set(ByVal value As Decimal)
            decMedicalAllowance = value
        End Set
    End Property
    Public Property ConveyanceAllow As Decimal
        Get
            Return decConveyanceAllow
        End Get
        Set(ByVal value As Decimal)
            decConveyanceAllow = value
        End Set
    End Property
    Public Property LTA As Decimal
        Get
            Return decLTA
        End Get
        Set(ByVal value As Decimal)
            decLTA = value
        End Set
    End Property
    Public Property LTAExempt As Decimal
        Get
            Return decLTAExempt
        End Get
        Set(ByVal value As Decimal)
            decLTAExempt = value
        End Set
    End Property
    Public Property OtherAllowances As Decimal
        Get
            Return decOtherAllowances
        End Get
        Set(ByVal value As Decimal)
            decOtherAllowances = value
        End Set
    End Property
    Public Property PerquisitesValue As Decimal
        Get
            Return decPerquisitesValue
        End Get
        Set(ByVal value As Decimal)
            decPerquisitesValue = value
        End Set
    End Property
    Public Property ProfitsInLieu As Decimal
        Get
            Return decProfitsInLieu
        End Get
        Set(ByVal value As Decimal)
            decProfitsInLieu = value
        End Set
    End Property
    Public Property TotalSec17 As Decimal
        Get
            Return decTotalSec17
        End Get
        Set(ByVal value As Decimal)
            decTotalSec17 = value
        End Set
    End Property
    Public Property EntertainmentAllow As Decimal
        Get
            Return decEntertainmentAllow
        End Get
        Set(ByVal value As Decimal)
            decEntertainmentAllow = value
        End Set
    End Property
    Public Property ProfessionalTax As Decimal
        Get
            Return decProfessionalTax
        End Get
        Set(ByVal value As Decimal)
            decProfessionalTax = value
        End Set
    End Property
    Public Property StdDeduction As Decimal
        Get
            Return decStdDeduction
        End Get
        Set(ByVal value As Decimal)
            decStdDeduction = value
        End Set
    End Property

    Public Property GrossSalary As Decimal
        Get
            Return decGrossSalary
        End Get
        Set(ByVal value As Decimal)
            decGrossSalary = value
        End Set
    End Property
    Public Property TotalDeductions16 As Decimal
        Get
            Return decTotalDeductions16
        End Get
        Set(ByVal value As Decimal)
            decTotalDeductions16 = value
        End Set
    End Property
    Public Property NetSalary As Decimal
        Get
            Return decNetSalary
        End Get
        Set(ByVal value As Decimal)
            decNetSalary = value
        End Set
    End Property
    Public Property Form16Number As String
        Get
            Return strForm16Number
        End Get
        Set(ByVal value As String)
            strForm16Number = value
        End Set
    End Property
    Public Property Form16Date As Date
        Get
            Return dtForm16Date
        End Get
        Set(ByVal value As Date)
            dtForm16Date = value
        End Set
    End Property
    Public Property IsPrimaryEmployer As Boolean
        Get
            Return blnIsPrimaryEmployer
        End Get
        Set(ByVal value As Boolean)
            blnIsPrimaryEmployer = value
        End Set
    End Property
    Public Property Remarks As String
        Get
            Return strRemarks
        End Get
        Set(ByVal value As String)
            strRemarks = value
        End Set
    End Property
    Public Property SourceType As String
        Get
            Return strSourceType
        End Get
        Set(ByVal value As String)
            strSourceType = value
        End Set
    End Property

    Public Property AISDetailID As Integer
        Get
            Return intAISDetailID
        End Get
        Set(ByVal value As Integer)
            intAISDetailID = value
        End Set
    End Property

    ''' <summary>
    ''' Sends CoID, the assessment year, every amount and the derived totals in the fixed positional
    ''' order the data-layer method takes. Adding or reordering a field means changing this argument
    ''' list and that signature together. The result is the integer the data layer returns.
    ''' </summary>
    Public Function fnInsertSalary() As Integer
        fnInsertSalary = 0
        Try
            With Dl
                .DBName = strDBName
                fnInsertSalary = .fnInsertSalary(intCoID, strAsstYear,
                    strEmployerName, strEmployerPAN, strEmployerTAN, strEmployerAddress,
                    dtPeriodFrom, dtPeriodTo,
                    decBasicSalary, decDA, decBonus, decCommission, decArrears, decAdvanceSalary,
                    decHRA, decHRAExempt, decHRATaxable, decMedicalAllowance, decConveyanceAllow,
                    decLTA, decLTAExempt, decOtherAllowances, decPerquisitesValue, decProfitsInLieu,
                    decTotalSec17, decEntertainmentAllow, decProfessionalTax, decStdDeduction,
                    decGrossSalary, decTotalDeductions16, decNetSalary,
                    strForm16Number, dtForm16Date, blnIsPrimaryEmployer, strSourceType, intAISDetailID, strRemarks)
            End With
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is this prefix followed
            ' by the original message. The original exception is not attached as InnerException,
            ' so its type and stack trace do not reach the caller.
            Throw New Exception("Error in BL Insert Salary: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The record is identified only by Salary_ID. Left at its default, the data layer receives 0.
    ''' </summary>
    Public Function fnDeleteSalary() As Boolean
        Try
            With Dl
                .DBName = strDBName
                fnDeleteSalary = .fnDeleteSalary(intSalary_ID)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Delete Salary: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Filters on the CoID and AsstYear values current at the time of the call. The DataTable comes
    ''' back exactly as the data layer built it.
    ''' </summary>
    Public Function fnGetSalaryByCoIDYear() As DataTable
        Try
            With Dl
                .DBName = strDBName
                fnGetSalaryByCoIDYear = .fnGetSalaryByCoIDYear(intCoID, strAsstYear)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Get Salary: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Passes a narrower list than insert. It omits CoID, the assessment year, HRATaxable,
    ''' TotalSec17, the gross, deduction and net totals, SourceType and AISDetailID. Values set on
    ''' those properties are therefore not sent by this call.
    ''' </summary>
    Public Function fnUpdateSalary() As Boolean
        Try
            With Dl
                .DBName = strDBName
                fnUpdateSalary = .fnUpdateSalary(intSalary_ID,
                    strEmployerName, strEmployerPAN, strEmployerTAN, strEmployerAddress,
                    dtPeriodFrom, dtPeriodTo,
                    decBasicSalary, decDA, decBonus, decCommission, decArrears, decAdvanceSalary,
                    decHRA, decHRAExempt, decMedicalAllowance, decConveyanceAllow,
                    decLTA, decLTAExempt, decOtherAllowances, decPerquisitesValue, decProfitsInLieu,
                    decEntertainmentAllow, decProfessionalTax, decStdDeduction,
                    strForm16Number, dtForm16Date, blnIsPrimaryEmployer, strRemarks)
            End With
        Catch ex As Exception
            Throw New Exception("Error in BL Update Salary: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Zeroes the decimal amounts, which Decimal fields already are by default. decStdDeduction is
    ''' not in this list, and field initializers run before this body, so it keeps its 50000.
    ''' </summary>
    Public Sub New()
        decBasicSalary = 0
        decDA = 0
        decBonus = 0
        decCommission = 0
        decArrears = 0
        decAdvanceSalary = 0
        decHRA = 0
        decHRAExempt = 0
        decHRATaxable = 0
        decMedicalAllowance = 0
        decConveyanceAllow = 0
        decLTA = 0
        decLTAExempt = 0
        decOtherAllowances = 0
        decPerquisitesValue = 0
        decProfitsInLieu = 0
        decTotalSec17 = 0
        decEntertainmentAllow = 0
        decProfessionalTax = 0
        decGrossSalary = 0
        decTotalDeductions16 = 0
        decNetSalary = 0
    End Sub

    ''' <summary>
    ''' Uses the asstYear and taxRegime parameters, not the AsstYear field, and reads the DBName
    ''' property, which returns the same value as strDBName. The result is only returned and is not
    ''' stored on the instance.
    ''' </summary>
    Public Function GetStdDeductionLimit(asstYear As String, taxRegime As String) As Decimal
        Try
            Dl.DBName = DBName
            Return Dl.fnGetStdDeductionLimit(asstYear, taxRegime)
        Catch
            ' String.Compare orders "YYYY-YYYY" strings the same way as their years. "2024-2025"
            ' compares below "2025-2026" and gets 50000, while "2025-2026" (result 0) and
            ' "2026-2027" get 75000. A Nothing asstYear compares below any string, so it also gets
            ' 50000.
            Return If(String.Compare(asstYear, "2025-2026") >= 0, 75000D, 50000D)
        End Try
    End Function

End Class
