Imports SolleTix
''' <summary>
''' Parameter Generation 
''' </summary>
Public Class clsBLProjParameter
#Region "Variables Declaration"
    ''' <summary>
    ''' Created once in the constructor and reused by every method. Each method copies DBName onto
    ''' it first, so DBName must be set on this object before any call.
    ''' </summary>
    Dim clsDataLayer As Galnelin.DataLayer.clsDataLayer
    Private strdbname As String
    ''' <summary>
    ''' Gets or sets DBName
    ''' </summary>
    ''' <Returns>DBName</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(Value As String)
            strdbname = Value
        End Set
    End Property

    ''' <summary>
    ''' Selects the document type whose voucher parameters fnGetProjParameter loads. It is only sent
    ''' by that method.
    ''' </summary>
    Private intDocID As Integer
    ''' <summary>
    ''' Gets or sets Doc_ID
    ''' </summary>
    ''' <Returns>Doc_ID</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Doc_ID() As Integer
        Get
            Return intDocID
        End Get
        Set(Value As Integer)
            intDocID = Value
        End Set
    End Property

    Private blnPrintVoucher As Boolean
    ''' <summary>
    ''' Gets or sets PrintVoucher
    ''' </summary>
    ''' <Returns>PrintVoucher</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property PrintVoucher() As Boolean
        Get
            Return blnPrintVoucher
        End Get
        Set(Value As Boolean)
            blnPrintVoucher = Value
        End Set
    End Property

    Private blnShowCurbal As Boolean
    ''' <summary>
    ''' Gets or sets ShowCurrentbalance
    ''' </summary>
    ''' <Returns>ShowCurrentbalance</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property ShowCurrentbalance() As Boolean
        Get
            Return blnShowCurbal
        End Get
        Set(Value As Boolean)
            blnShowCurbal = Value
        End Set
    End Property

    Private blnNetAmtFirstInput As Boolean
    ''' <summary>
    ''' Gets or sets NetAmtFirstInput
    ''' </summary>
    ''' <Returns>NetAmtFirstInput</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property NetAmtFirstInput() As Boolean
        Get
            Return blnNetAmtFirstInput
        End Get
        Set(Value As Boolean)
            blnNetAmtFirstInput = Value
        End Set
    End Property

    Private blnWarnNegBal As Boolean
    ''' <summary>
    ''' Gets or sets WarnOnNegativeBalance
    ''' </summary>
    ''' <Returns>WarnOnNegativeBalance</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property WarnOnNegativeBalance() As Boolean
        Get
            Return blnWarnNegBal
        End Get
        Set(Value As Boolean)
            blnWarnNegBal = Value
        End Set
    End Property

    Private blnCrDr As Boolean
    ''' <summary>
    ''' Gets or sets CrDr
    ''' </summary>
    ''' <Returns>CrDr</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property CrDr() As Boolean
        Get
            Return blnCrDr
        End Get
        Set(Value As Boolean)
            blnCrDr = Value
        End Set
    End Property

    Private blnPostDated As Boolean
    ''' <summary>
    ''' Gets or sets PostDatedEntries
    ''' </summary>
    ''' <Returns>PostDatedEntries</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property PostDatedEntries() As Boolean
        Get
            Return blnPostDated
        End Get
        Set(Value As Boolean)
            blnPostDated = Value
        End Set
    End Property

    Private blnNarCoMPeriod As Boolean
    ''' <summary>
    ''' Gets or sets NarrCoPeriodWise
    ''' </summary>
    ''' <Returns>NarrCoPeriodWise</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property NarrCoPeriodWise() As Boolean
        Get
            Return blnNarCoMPeriod
        End Get
        Set(Value As Boolean)
            blnNarCoMPeriod = Value
        End Set
    End Property

    Private blnComNarr As Boolean
    ''' <summary>
    ''' Gets or sets ComNarr
    ''' </summary>
    ''' <Returns>ComNarr</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property ComNarr() As Boolean
        Get
            Return blnComNarr
        End Get
        Set(Value As Boolean)
            blnComNarr = Value
        End Set
    End Property

    Private blnNarr As Boolean
    ''' <summary>
    ''' Gets or sets Narr
    ''' </summary>
    ''' <Returns>Narr</Returns>
    ''' <history>
    ''' 05/06/2012
    ''' </history>
    Public Property Narr() As Boolean
        Get
            Return blnNarr
        End Get
        Set(Value As Boolean)
            blnNarr = Value
        End Set
    End Property
#End Region

    ''' <summary>
    '''  Creates Constructor
    ''' </summary>
    ''' <history>
    ''' 05/06/2012
    '''</history>
    Public Sub New()
        MyBase.New()
        clsDataLayer = New Galnelin.DataLayer.clsDataLayer
    End Sub

    ''' <summary>
    ''' Calls Functions and gets DocumentName
    ''' </summary>
    ''' <Returns>dtDoccName</Returns>
    ''' <history>
    ''' 05/06/2012
    '''</history>
    Public Function fnGetDocumentName() As DataTable
        ' DBName is copied to the data layer before the call, so the value current at call time is
        ' the one used.
        Dim dtDoccName As New DataTable
        With clsDataLayer
            .DBName = strdbname
            dtDoccName = .fnGetDocumentName()
        End With
        Return dtDoccName
    End Function

    ''' <summary>
    ''' Calls Functions and gets ProjectParameter
    ''' </summary>
    ''' <Returns>dtGetProjParameter</Returns>
    ''' <history>
    ''' 05/06/2012
    '''</history>
    Public Function fnGetProjParameter() As DataTable
        ' The table returned is the empty one created here. The parameters come back only through
        ' the nine Boolean properties filled below, so callers must read those properties.
        Dim dtGetProjParameter As New DataTable
        With clsDataLayer
            .DBName = strdbname
            .Doc_ID = intDocID
            ' The copies below read the data layer's flags after this call, so they reflect the
            ' Doc_ID set just above.
            .fnGetProjectParameter()
            ' Every flag on this object is overwritten here, so values assigned to these
            ' properties before the call are lost.
            blnNarr = .Narr
            blnComNarr = .ComNarr
            blnNarCoMPeriod = .NarrCoPeriodWise
            blnPostDated = .PostDatedEntries
            blnCrDr = .CrDr
            blnWarnNegBal = .WarnOnNegativeBalance
            blnNetAmtFirstInput = .NetAmtFirstInput
            blnShowCurbal = .ShowCurrentbalance
            blnPrintVoucher = .PrintVoucher

        End With
        Return dtGetProjParameter
    End Function

    ''' <summary>
    ''' Calls Functions and gets AllProjectParameters
    ''' </summary>
    ''' <Returns>dtAllProjParam</Returns>
    ''' <history>
    ''' 05/06/2012
    '''</history>
    Public Function fnGetAllProjParameter() As DataTable
        Dim dtAllProjParam As New DataTable
        With clsDataLayer
            .DBName = strdbname
            ' Unlike fnGetProjParameter, this call returns its rows directly, one table covering
            ' all document types, and Doc_ID is not sent.
            dtAllProjParam = .fnGetAllProjectParameters
        End With
        Return dtAllProjParam
    End Function
End Class
