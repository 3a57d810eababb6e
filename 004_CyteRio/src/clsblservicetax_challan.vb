' Collects service-tax challan values and forwards them to one clsDataLayer created for MS SQL in
' the constructor. These values are the tax and cess amounts, the period, challan and cheque
' details, and a detail table. Each function copies the company id and its own subset of fields
' onto that object, then returns the data layer's result. There is no DBName property, so the
' database given at construction is used for the object's whole life. Fields persist between
' calls, so values set for a lookup are still present for a later save.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports SolleTix.Galnelin.DataLayer
Imports NPOI.Util
Imports NPOI.HSSF.Util

Public Class clsBLServiceTax_Challan
    ''' <summary>
    ''' Public, so callers can reach the data layer directly; the functions here overwrite only the
    ''' properties they use before each call.
    ''' </summary>
    Public clsDL As clsDataLayer
    ''' <summary>
    ''' The tax amount and two cess amounts; only fnSaveServiceTax_Challan sends them.
    ''' </summary>
    Private dblSServTax As Double
    Private dblSCess As Double
    Private dblSHCess As Double
    Public Property SServTax() As Double
        Get
            SServTax = dblSServTax
        End Get
        Set(ByVal value As Double)
            dblSServTax = value
        End Set
    End Property
    Public Property SCess() As Double
        Get
            SCess = dblSCess
        End Get
        Set(ByVal value As Double)
            dblSCess = value
        End Set
    End Property
    Public Property SHCess() As Double
        Get
            SHCess = dblSHCess
        End Get
        Set(ByVal value As Double)
            dblSHCess = value
        End Set
    End Property
    ''' <summary>
    ''' Sdate and Edate bound the period sent by fnGetChallanHdr, fnGetChallanDtl and
    ''' fnSaveServiceTax_Challan.
    ''' </summary>
    Private dtpEDate As DateTime
    Private dtpSdate As DateTime
    Private intLoggedCompanyID As Integer
    Private dtSChallanDtl As DataTable
    Public Property Sdate() As DateTime
        Get
            Sdate = dtpSdate
        End Get
        Set(ByVal value As DateTime)
            dtpSdate = value
        End Set
    End Property
    Public Property Edate() As DateTime
        Get
            Edate = dtpEDate
        End Get
        Set(ByVal value As DateTime)
            dtpEDate = value
        End Set
    End Property
    Public Property LoggedCompanyId() As Integer
        Get
            LoggedCompanyId = intLoggedCompanyID
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
        End Set
    End Property
    Public Property ChallanDtl() As DataTable
        Get
            ChallanDtl = dtSChallanDtl
        End Get
        Set(ByVal value As DataTable)
            dtSChallanDtl = value
        End Set
    End Property
    ''' <summary>
    ''' Sent, together with SOldChallan, by the detail lookup and the duplicate check, but not by
    ''' the save.
    ''' </summary>
    Private strSAddEdit As String
    Public Property SAddEdit() As String
        Get
            SAddEdit = strSAddEdit
        End Get
        Set(ByVal value As String)
            strSAddEdit = value
        End Set
    End Property
    Private strSChallan As String
    Public Property SChallan() As String
        Get
            SChallan = strSChallan
        End Get
        Set(ByVal value As String)
            strSChallan = value
        End Set
    End Property
    ''' <summary>
    ''' Sent alongside SChallan by the detail lookup, the duplicate check and the save.
    ''' </summary>
    Private strSOldChallan As String
    Public Property SOldChallan() As String
        Get
            SOldChallan = strSOldChallan
        End Get
        Set(ByVal value As String)
            strSOldChallan = value
        End Set
    End Property
    Private dtpSChDate As DateTime
    Public Property SChDate() As DateTime
        Get
            SChDate = dtpSChDate
        End Get
        Set(ByVal value As DateTime)
            dtpSChDate = value
        End Set
    End Property
    Private strSDrawnBank As String
    Public Property SDrawnBank() As String
        Get
            SDrawnBank = strSDrawnBank
        End Get
        Set(ByVal value As String)
            strSDrawnBank = value
        End Set
    End Property
    Private strSChqNo As String
    Public Property SChqNo() As String
        Get
            SChqNo = strSChqNo
        End Get
        Set(ByVal value As String)
            strSChqNo = value
        End Set
    End Property
    Private dtpSChqDate As DateTime
    Public Property SChqDate() As DateTime
        Get
            SChqDate = dtpSChqDate
        End Get
        Set(ByVal value As DateTime)
            dtpSChqDate = value
        End Set
    End Property
    Private dblSPaidAmt As Double
    Public Property SPaidAmt() As Double
        Get
            SPaidAmt = dblSPaidAmt
        End Get
        Set(ByVal value As Double)
            dblSPaidAmt = value
        End Set
    End Property
    Private dblSPayableAmt As Double
    Public Property SPayableAmt() As Double
        Get
            SPayableAmt = dblSPayableAmt
        End Get
        Set(ByVal value As Double)
            dblSPayableAmt = value
        End Set
    End Property
    ''' <summary>
    ''' Has no Try block, so any data-layer exception reaches the caller, unlike the two lookups
    ''' that follow.
    ''' </summary>
    Public Function fnGetChallanHdr() As DataTable
        Dim dt As DataTable
        With clsDL
            .LoggedCompanyId = intLoggedCompanyID
            .Sdate = dtpSdate
            .Edate = dtpEDate
            dt = .fnGetChallanHdr
        End With
        Return dt
    End Function
    ''' <summary>
    ''' Any exception is caught and returned as Nothing, so callers must test for Nothing before
    ''' using the table.
    ''' </summary>
    Public Function fnGetChallanDtl() As DataTable
        Try
            Dim dt As DataTable
            With clsDL
                .LoggedCompanyId = intLoggedCompanyID
                .Sdate = dtpSdate
                .Edate = dtpEDate
                .SOldChallan = strSOldChallan
                .SAddEdit = strSAddEdit
                dt = .fnGetChallanDtl
            End With
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' SChallan, SOldChallan and SAddEdit all go to the data layer. Like the detail lookup, this
    ''' returns Nothing on any exception.
    ''' </summary>
    Public Function fnCheckDuplicateChallanNo() As DataTable
        Try
            Dim dt As DataTable
            With clsDL
                .LoggedCompanyId = intLoggedCompanyID
                .SChallan = strSChallan
                .SOldChallan = strSOldChallan
                .SAddEdit = strSAddEdit
                dt = .fnCheckDuplicateChallanNo
            End With
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends every header, cheque and amount field, plus ChallanDtl and the three tax values, in
    ''' one call; SAddEdit is not among them.
    ''' </summary>
    Public Function fnSaveServiceTax_Challan() As Boolean
        Dim blnSave As Boolean
        With clsDL
            .LoggedCompanyId = intLoggedCompanyID
            .SChallan = strSChallan
            .SOldChallan = strSOldChallan
            .SChDate = dtpSChDate
            .Sdate = dtpSdate
            .Edate = dtpEDate
            .SChqDate = dtpSChqDate
            .SChqNo = strSChqNo
            .SDrawnBank = strSDrawnBank
            .SPaidAmt = dblSPaidAmt
            .SPayableAmt = dblSPayableAmt
            .ChallanDtl = dtSChallanDtl
            .SServTax = dblSServTax
            .SCess = dblSCess
            .SHCess = dblSHCess
            blnSave = .fnSaveServiceTax_Challan
        End With
        Return blnSave
    End Function
    ''' <summary>
    ''' Identifies the challan by number within the logged company only.
    ''' </summary>
    Public Function fnDeleteServiceTax_Challan() As Boolean
        Dim blnDelete As Boolean
        With clsDL
            .LoggedCompanyId = intLoggedCompanyID
            .SChallan = strSChallan
            blnDelete = .fnDeleteServiceTax_Challan
        End With
        Return blnDelete
    End Function
    Public Function fnGetReportSourceforServiceTaxChallan() As DataTable
        Dim dt As DataTable
        With clsDL
            .LoggedCompanyId = intLoggedCompanyID
            .SChallan = strSChallan
            dt = .fnGetReportSourceforServiceTaxChallan
        End With
        Return dt
    End Function

    ''' <summary>
    ''' Declared without a return type, so callers receive the result as Object and must cast it to
    ''' the type the data layer returns.
    ''' </summary>
    Public Function fnGetECessAndHCess()
        With clsDL
            .LoggedCompanyId = intLoggedCompanyID
            Return .fnGetECessAndHCess()
        End With
    End Function

    ''' <summary>
    ''' The database name goes only to the data layer's constructor and is not kept in this class.
    ''' </summary>
    Public Sub New(strdbname As String)
        clsDL = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.MSSql)
    End Sub
End Class
