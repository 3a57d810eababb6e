' Supports the insurance policy report screens by passing report settings to one data layer bound
' to the given database as an accounts database. The constructor creates that data layer once, and
' every function reuses it. Each function copies the relevant settings onto it and then calls the
' data layer function of matching purpose. Because the instance is shared, a setting copied by one
' call stays assigned on the data layer for later calls that do not set it themselves.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLInsPolicyReport

    Private Dl As clsDataLayer
    Private strCriteria As String
    Private stradmin As String
    Private struserid As String
    Private dtpSdate As Date
    Private dtpEDate As Date
    Public Property Criteria() As Object
        Get
            Return strCriteria
        End Get
        Set(ByVal value As Object)
            strCriteria = value
        End Set
    End Property
    Public Property Admin() As String
        Get
            Return stradmin
        End Get
        Set(ByVal value As String)
            stradmin = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return struserid
        End Get
        Set(ByVal value As String)
            struserid = value
        End Set
    End Property
    Public Property Sdate() As Date

        Get
            Return dtpSdate
        End Get
        Set(ByVal value As Date)
            dtpSdate = value
        End Set
    End Property
    Public Property Edate() As Date

        Get
            Return dtpEDate
        End Get
        Set(ByVal value As Date)
            dtpEDate = value
        End Set
    End Property

    ''' <summary>
    ''' Points the data layer at the vwCriteriaForPolicyRep view before asking for criteria-builder
    ''' fields, then returns only the first table of the resulting set. A set with no tables raises
    ''' an error at the Tables(0) lookup.
    ''' </summary>
    Public Function fnGetDataForCriteria() As DataTable
        Dim ds As New DataSet
        With Dl
            .View = "vwCriteriaForPolicyRep"
            ds = .fnGetFieldsForCriteriaBuilder()

        End With
        Return ds.Tables(0)

    End Function

    Public Function fnFillControlsForPolicyRep() As DataSet
        Return Dl.fnfillControlsForPolicyRep()

    End Function

    ''' <summary>
    ''' Copies UserId and Admin before filling the person-name table. The table created on the first
    ''' line is replaced by the one the data layer returns.
    ''' </summary>
    Public Function fnGetPersonName() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        With Dl
            .UserId = struserid
            .Admin = stradmin
            dt = .fnFillPersonName()
        End With

        Return dt

    End Function

    Public Function fnShowPolicyRep() As DataTable
        With Dl
            .Criteria = strCriteria
            Return .fnShowPolicyRep()
        End With
    End Function
    Public Function fnGetReportSourceForInsPremiumPayReAnalysis() As DataTable
        With Dl
            .Sdate = dtpSdate
            .Edate = dtpEDate
            .Criteria = strCriteria
            Return .fnGetReportSourceForInsPremiumPayReAnalysis()
        End With

    End Function

    ''' <summary>
    ''' Copies only the two dates; Criteria is not set here, so the shared data layer still holds
    ''' whatever value an earlier call assigned.
    ''' </summary>
    Public Function fnShowPolicyRepAsOnDate() As DataTable
        With Dl
            .Sdate = dtpSdate
            .Edate = dtpEDate
            Return .fnShowPolicyRepAsOnDate()
        End With

    End Function

    Public Function fnShowPolicyReponDblClick() As DataTable
        With Dl
            .Criteria = strCriteria
            Return .fnShowPolicyReponDblClick()
        End With

    End Function
    Public Function fnfillDgv() As DataTable
        Return Dl.fnFillDgvForPolicy()
    End Function
    ''' <summary>
    ''' Binds the data layer to strdbname as an AccountsDB database for this object's whole life; no
    ''' function here changes that binding.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.AccountsDB)
    End Sub

End Class
