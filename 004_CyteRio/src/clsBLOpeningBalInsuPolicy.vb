' Holds the fields of one opening-balance insurance policy and passes them to a data-layer object.
' That object's same-named method does the actual query or write, and its result is returned
' unchanged. The constructor builds the data-layer object once for the given database name. Each
' method then copies only the fields it needs from this class's private fields onto it just before
' calling. Callers therefore set the properties first and call a method afterwards: a property
' never assigned keeps its type's default, such as 0 for numbers, Nothing for strings and
' Date.MinValue for dates. Lookups and duplicate checks return a DataTable, while save, edit and
' delete return a Boolean.
Imports SolleTix
Public Class clsBLOpeningBalInsuPolicy
    ''' <summary>
    ''' Created only in the constructor and reused by every method. No method here clears what was
    ''' assigned to it, and each method overwrites only the properties it lists.
    ''' </summary>
    Dim Dl As SolleTix.Galnelin.DataLayer.clsDataLayer
    ''' <summary>
    ''' Table of reminder rows handed as a whole to the data layer on save and edit, together with
    ''' ReminderBefore. This class never reads or changes its contents.
    ''' </summary>
    Private dtpolicyReminder As DataTable
    Private strName As String
    Private intId As Integer
    Private intCoId As Integer
    Private strUId As String
    Private strPoNo As String
    Private dateMaturity As Date
    Private datePolicy As Date
    Private dbAmount As Double
    Private dbBal As Double
    Private strRemarks As String
    Private blnLock As Boolean
    Private strNominee As String
    Private strPeriodicity As String
    Private dlbPremium As Double
    Private dateDueDate As Date
    Private dlbRecdBack As Double
    Private intreminderbefore As Integer

    Property PolicyReminder As DataTable
        Get
            Return dtpolicyReminder
        End Get
        Set(value As DataTable)
            dtpolicyReminder = value
        End Set
    End Property
    Property Name() As String
        Get
            Return strName
        End Get
        Set(ByVal Value As String)
            strName = Value
        End Set
    End Property
    Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property
    Property CoId() As Integer
        Get
            Return intCoId
        End Get
        Set(ByVal Value As Integer)
            intCoId = Value
        End Set
    End Property
    Property UId() As String
        Get
            Return strUId
        End Get
        Set(ByVal Value As String)
            strUId = Value
        End Set
    End Property
    Property PolicyNo() As String
        Get
            Return strPoNo
        End Get
        Set(ByVal Value As String)
            strPoNo = Value
        End Set
    End Property
    Property Maturity() As Date
        Get
            Return dateMaturity
        End Get
        Set(ByVal Value As Date)
            dateMaturity = Value
        End Set
    End Property
    Property PolicyDate() As Date
        Get
            Return datePolicy
        End Get
        Set(ByVal Value As Date)
            datePolicy = Value
        End Set
    End Property

    Property Amount() As Double
        Get
            Return dbAmount
        End Get
        Set(ByVal Value As Double)
            dbAmount = Value
        End Set
    End Property
    Property Balance() As Double
        Get
            Return dbBal
        End Get
        Set(ByVal Value As Double)
            dbBal = Value
        End Set
    End Property
    Property Remarks() As String
        Get
            Return strRemarks
        End Get
        Set(ByVal Value As String)
            strRemarks = Value
        End Set
    End Property
    Property Lock() As Boolean
        Get
            Return blnLock
        End Get
        Set(ByVal Value As Boolean)
            blnLock = Value
        End Set
    End Property
    Property Nominee() As String
        Get
            Return strNominee
        End Get
        Set(ByVal value As String)
            strNominee = value
        End Set
    End Property
    Property Periodicity() As String
        Get
            Return strPeriodicity
        End Get
        Set(ByVal value As String)
            strPeriodicity = value
        End Set
    End Property
    Property Premium() As Double
        Get
            Return dlbPremium
        End Get
        Set(ByVal value As Double)
            dlbPremium = value
        End Set
    End Property
    Property DueDate() As Date
        Get
            Return dateDueDate
        End Get
        Set(ByVal value As Date)
            dateDueDate = value
        End Set
    End Property

    Property RecdBack() As Double
        Get
            Return dlbRecdBack
        End Get
        Set(ByVal value As Double)
            dlbRecdBack = value
        End Set
    End Property
    Property ReminderBefore() As Integer
        Get
            Return intreminderbefore
        End Get
        Set(ByVal value As Integer)
            intreminderbefore = value
        End Set
    End Property

    'fill the combo box field with insurace policy name
    Public Function fnGetPolicyName() As DataTable
        ' Only the company id is passed, so CoId must be set before the call or 0 is sent.
        With Dl
            .CompanyId = intCoId
            Return .fnGetPolicyName
        End With
    End Function
    Public Function fnFilldgvForInsurancePol() As DataTable
        ' Passes Name and CoId; an unset Name reaches the data layer as Nothing.
        With Dl
            .Name = strName
            .CompanyId = intCoId
            Return .fnFilldgvForInsurancePol
        End With
    End Function
    'show error msg if user enter same insurance policy in the data grid view
    Public Function fnCheckDuplicateOpBalInsu() As DataTable
        ' Policy number, policy date and company id are the inputs. The method returns the table
        ' as it comes, leaving the caller to decide from it whether a duplicate exists.
        With Dl
            .PolicyNo = strPoNo
            .PolicyDate = datePolicy
            .CompanyId = intCoId
            Return .fnCheckDuplicateOpBalInsu

        End With
    End Function
    Public Function fnSaveOpBalInsurancePol() As Boolean
        ' Copies every field except Id onto the data layer, including the reminder table, then
        ' returns the data layer's Boolean result. Id is not assigned here.
        With Dl
            .Name = strName
            .PolicyNo = strPoNo
            .PolicyDate = datePolicy
            .Maturity = dateMaturity
            .Remark = strRemarks
            .UserId = strUId
            .CompanyId = intCoId
            .Lock = blnLock
            .Amount = dbAmount
            .Balance = dbBal
            .Nominee = strNominee
            .Premium = dlbPremium
            .DueDate = dateDueDate
            .Periodicity = strPeriodicity
            .RecdBack = dlbRecdBack
            .PolicyReminder = dtpolicyReminder
            .ReminderBefore = intreminderbefore
            Return .fnSaveOpBalInsurancePol

        End With
    End Function
    'check duplicate msg in edit operation
    Public Function fnCheckDuplicateOpBalInsuInEdit() As DataTable
        ' Same inputs as fnCheckDuplicateOpBalInsu plus Id, so the check for an edit also receives
        ' the record's own key.
        With Dl
            .Id = intId
            .PolicyNo = strPoNo
            .PolicyDate = datePolicy
            .CompanyId = intCoId
            Return .fnCheckDuplicateOpBalInsuInEdit
        End With
    End Function
    Public Function fnEditOpBalInsurancePol() As Boolean
        ' Copies the same fields as the save method, but assigns Id in place of Name.
        With Dl
            .Id = intId
            .PolicyNo = strPoNo
            .PolicyDate = datePolicy
            .Maturity = dateMaturity
            .Remark = strRemarks
            .UserId = strUId
            .CompanyId = intCoId
            .Lock = blnLock
            .Amount = dbAmount
            .Balance = dbBal
            .Nominee = strNominee
            .Premium = dlbPremium
            .DueDate = dateDueDate
            .Periodicity = strPeriodicity
            .RecdBack = dlbRecdBack
            .ReminderBefore = intreminderbefore
            .PolicyReminder = dtpolicyReminder
            Return .fnEditOpBalInsurancePol
        End With
    End Function
    'function for deleting opening balance insurance policy record
    Public Function fnDeleteOpBalInsu() As Boolean
        With Dl
            ' Only Id is passed. Set it to the record's key first, since otherwise the default 0
            ' is sent.
            .Id = intId
            Return .fnDeleteOpBalInsu
        End With
    End Function

    Public Function fnGetPaymentPeriodicity() As DataTable
        ' Called directly with no properties assigned, so the result does not depend on any field
        ' of this class.
        Return Dl.fnGetPaymentPeriodicity()
    End Function

    Public Sub New(strdbname As String)
        ' The database name and the fixed DataBaseType.DBLPP decide what the data layer works
        ' against. Dl is never replaced, so an instance stays with that database for its lifetime.
        Me.Dl = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.DBLPP)
    End Sub
End Class
