Imports SolleTix.Galnelin.DataLayer

''' <summary>
''' Collects report filters as properties and copies only the ones each query needs onto one
''' data-layer object before calling the matching data-layer function. Each method hands that
''' function's result straight back to the caller.
''' </summary>
Public Class clsBlScriptLedger
    ''' <summary>
    ''' Assigned once in New and never replaced, so every method in this class talks to the same
    ''' data-layer instance and the same database.
    ''' </summary>
    Dim clsDL As SolleTix.Galnelin.DataLayer.clsDataLayer

    Dim dtpmarkdate As Date
    Public Property MarketRateDate() As Date
        Get
            Return dtpmarkdate
        End Get
        Set(ByVal Value As Date)
            dtpmarkdate = Value
        End Set
    End Property


    Dim blnLotwise As Boolean
    Public Property Lotwise() As Boolean
        Get
            Return blnLotwise
        End Get
        Set(ByVal Value As Boolean)
            blnLotwise = Value
        End Set
    End Property


    ''' <summary>
    ''' EndDate is read by both report methods, but StartDate is read only by the script-ledger
    ''' report.
    ''' </summary>
    Dim dtEndDate As Date
    Public Property EndDate() As Date
        Get
            Return dtEndDate
        End Get
        Set(ByVal Value As Date)
            dtEndDate = Value
        End Set
    End Property

    Dim dtStartDate As Date
    Public Property StartDate() As Date
        Get
            Return dtStartDate
        End Get
        Set(ByVal Value As Date)
            dtStartDate = Value
        End Set
    End Property

    Dim strtype As String
    Public Property Type() As String
        Get
            Return strtype
        End Get
        Set(ByVal Value As String)
            strtype = Value
        End Set
    End Property

    ''' <summary>
    ''' Criteria is copied by both report methods, and Criteria1 only by the all-in-one summary. A
    ''' value set for one report therefore still applies to the other unless it is reassigned.
    ''' </summary>
    Dim strcriteria As String
    Public Property Criteria() As String
        Get
            Return strcriteria
        End Get
        Set(ByVal Value As String)
            strcriteria = Value
        End Set
    End Property

    Dim strcriteria1 As String
    Public Property Criteria1() As String
        Get
            Return strcriteria1
        End Get
        Set(ByVal Value As String)
            strcriteria1 = Value
        End Set
    End Property

    Dim stradmin As String
    Public Property Admin() As String
        Get
            Return stradmin
        End Get
        Set(ByVal Value As String)
            stradmin = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only by fnGetPersonaName, which copies it to the data layer together with Admin.
    ''' </summary>
    Dim struserid As String
    Public Property UserId() As String
        Get
            Return struserid
        End Get
        Set(ByVal Value As String)
            struserid = Value
        End Set
    End Property

    Dim strScriptType As String
    Public Property ScriptType() As String
        Get
            Return strScriptType
        End Get
        Set(ByVal Value As String)
            strScriptType = Value
        End Set
    End Property

    Dim intRepType As Integer
    Public Property RepType() As Integer
        Get
            Return intRepType
        End Get
        Set(ByVal Value As Integer)
            intRepType = Value
        End Set
    End Property

    Dim intHoldingType As Integer
    Public Property HoldingType() As Integer
        Get
            Return intHoldingType
        End Get
        Set(ByVal Value As Integer)
            intHoldingType = Value
        End Set
    End Property

    Dim blnOp As Boolean
    Public Property OpeningData() As Boolean
        Get
            Return blnOp
        End Get
        Set(ByVal Value As Boolean)
            blnOp = Value
        End Set
    End Property

    Dim dlbinvabove As Double
    Public Property InvAbove() As Double
        Get
            Return dlbinvabove
        End Get
        Set(ByVal Value As Double)
            dlbinvabove = Value
        End Set
    End Property

    Dim dtpSdate As Date
    Public Property Sdate() As Date
        Get
            Return dtpSdate
        End Get
        Set(ByVal Value As Date)
            dtpSdate = Value
        End Set
    End Property

    Dim dtpEDate As Date
    Public Property Edate() As Date
        Get
            Return dtpEDate
        End Get
        Set(ByVal Value As Date)
            dtpEDate = Value
        End Set
    End Property

    Dim intcoid As Integer
    Public Property Coid() As Integer
        Get
            Return intcoid
        End Get
        Set(ByVal Value As Integer)
            intcoid = Value
        End Set
    End Property

    Dim strSecurityType As String
    Public Property SecurityType() As String
        Get
            Return strSecurityType
        End Get
        Set(ByVal Value As String)
            strSecurityType = Value
        End Set
    End Property

    Dim strTransNo As String
    Public Property TransNo() As String
        Get
            Return strTransNo
        End Get
        Set(ByVal Value As String)
            strTransNo = Value
        End Set
    End Property

    ''' <summary>
    ''' A Boolean field starts False, so if this is never set the ledger report passes False.
    ''' </summary>
    Dim blnus88 As Boolean
    Public Property US88() As Boolean
        Get
            Return blnus88
        End Get
        Set(ByVal Value As Boolean)
            blnus88 = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is assigned before the call, so the result depends only on the database given to the
    ''' constructor.
    ''' </summary>
    Public Function fnGetSecurityType() As DataTable
        Return clsDL.fnGetSecurityType()
    End Function

    ''' <summary>
    ''' Like fnGetSecurityType, this assigns nothing first and returns the data layer's table
    ''' unchanged.
    ''' </summary>
    Public Function fnGetScriptType() As DataTable
        Return clsDL.fnGetScriptType()
    End Function

    ''' <summary>
    ''' UserId and Admin must be set first, because both are passed to the fill.
    ''' </summary>
    Public Function fnGetPersonaName() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        With clsDL
            .UserId = struserid
            .Admin = stradmin
            Return .fnFillPersonName()
        End With
    End Function

    ''' <summary>
    ''' Nothing is copied before the fill. It runs with whatever values earlier calls left on the
    ''' shared data-layer object.
    ''' </summary>
    Public Function fnGetDP() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Return clsDL.fnFilldgvDP()
    End Function

    ''' <summary>
    ''' This returns a DataSet rather than a DataTable, so the caller picks the table it needs from
    ''' the set.
    ''' </summary>
    Public Function fnGetScriptTypeforHolding() As DataSet
        Return clsDL.fnGetScriptTypeForHolding()
    End Function

    ''' <summary>
    ''' This and fngetBroker below call two different data-layer functions, and neither sets any
    ''' value first.
    ''' </summary>
    Public Function fnGetBrokerName() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Return clsDL.fnGetBrokerName
    End Function

    ''' <summary>
    ''' The data layer's Sdate/Edate are taken from StartDate/EndDate, not from this class's
    ''' Sdate/Edate properties. US88 must be set before calling, because it is passed to the query.
    ''' </summary>
    Public Function fnGetReportsourceForScriptLedger() As DataTable
        Dim dt As New DataTable
        With clsDL
            ' A Date field that was never set holds Date.MinValue (1 January 0001), and that value
            ' is passed on unchanged as the data layer's Sdate or Edate.
            .Sdate = dtStartDate
            .Edate = dtEndDate
            .Criteria = strcriteria
            .US88 = blnus88
            ' The data layer's table is returned directly. Sdate, Edate, Criteria and US88 keep
            ' these values on the shared object after the call.
            Return .fnGetReportsourceForScriptLedger()
        End With
    End Function

    Public Function fngetBroker() As DataTable
        Dim dt As New DataTable
        Dim ds As New DataSet
        Return clsDL.fngetBroker
    End Function

    ''' <summary>
    ''' Only EndDate, Criteria and Criteria1 are assigned. Sdate and US88 on the shared object keep
    ''' values from any earlier ledger call.
    ''' </summary>
    Public Function fnGetReportsourceForAllInOneSumm() As DataTable
        Dim dt As New DataTable
        With clsDL
            ' EndDate is the only date sent here, so StartDate has no effect on this summary.
            .Edate = dtEndDate

            .Criteria = strcriteria
            ' Criteria1 is assigned only in this method, so it stays on the data layer with this
            ' value after the summary returns.
            .Criteria1 = strcriteria1
            Return .fnGetReportsourceForAllInOneSumm()
        End With

    End Function
    ''' <summary>
    ''' Every method uses this one SQL Server data-layer object. Values assigned by one call remain
    ''' on it for later calls.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        ' The name passed in goes straight to the data layer with the SQL Server type, and no
        ' other code in this class changes it afterwards.
        clsDL = New SolleTix.Galnelin.DataLayer.clsDataLayer(strdbname, SolleTix.Galnelin.DataLayer.clsDataLayer.DataBaseType.SQLServer)
    End Sub
End Class
