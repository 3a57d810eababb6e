' Holds one share holding entry's values and the company settings, and passes them to a data layer
' object opened on the transactions database. That object lists, saves, imports, checks and
' deletes opening share entries. The constructor takes the database name, so each instance stays
' bound to one database. Each function copies only the fields its call needs onto that object and
' returns the result untouched. The same object serves every call, nothing here clears what
' earlier calls set on it, and no function catches exceptions.
Imports SolleTix.Galnelin
Public Class clsBlOpBalShareEntry
    ''' <summary>
    ''' Created once in the constructor and never replaced, so every function works on the same data
    ''' layer object.
    ''' </summary>
    Private Dl As DataLayer.clsDataLayer

#Region "Properties "
    ''' <summary>
    ''' Backing fields for the entry properties below. Most of them are copied to the data layer
    ''' only by the two save functions.
    ''' </summary>
    Private blnShh_IsOp As Boolean
    Private strShh_TRHTransNo As String
    Private strShh_ScriptName As String
    Private strShh_OppScriptName As String
    Private strShh_OfferType As String
    Private dtShh_Trans As Date
    Private dtShh_Deal As Date
    Private strShh_IssueType As String
    Private strShh_PS As String
    ''' <summary>
    ''' Declared Double, like Shh_Qty, so fractional quantities are kept; the refund quantity below
    ''' is an Integer.
    ''' </summary>
    Private intShh_Qty As Double
    Private strShh_Remarks As String
    Private dblShh_Rate As Double
    Private dblShh_Amount As Double
    Private intShh_RefundQty As Integer
    Private dblShh_RefundAmt As Double
    Private blnShh_Allotted As Boolean
    Private dtShh_RePurchaseDt As Date
    Private dtShh_MaturityDt As Date
    Private strShh_RefTransNo As String
    Private strShh_SettNo As String
    Private strShh_BrokerName As String
    Private strShh_LyingWith As String
    Private strShh_PledgedWith As String
    Private strShh_BillNo As String
    Private strShh_DPName As String
    Private intComId As Integer
    Private intGrpCoId As Integer
    Private intId As Integer
    Private strty As String
    Private strACName As String
    Private strIB As String
    Public Property Shh_IsOp() As Boolean
        Get
            Return blnShh_IsOp
        End Get
        Set(ByVal value As Boolean)
            blnShh_IsOp = value
        End Set
    End Property
    Public Property Shh_TRHTransNo() As String
        Get
            Return strShh_TRHTransNo
        End Get
        Set(ByVal value As String)
            strShh_TRHTransNo = value
        End Set
    End Property
    Public Property Shh_ScriptName() As String
        Get
            Return strShh_ScriptName
        End Get
        Set(ByVal value As String)
            strShh_ScriptName = value
        End Set
    End Property
    Public Property Shh_OppScriptName() As String
        Get
            Return strShh_OppScriptName
        End Get
        Set(ByVal value As String)
            strShh_OppScriptName = value
        End Set
    End Property
    Public Property Shh_OfferType() As String
        Get
            Return strShh_OfferType
        End Get
        Set(ByVal value As String)
            strShh_OfferType = value
        End Set
    End Property
    Public Property Shh_Trans() As Date
        Get
            Return dtShh_Trans
        End Get
        Set(ByVal value As Date)
            dtShh_Trans = value
        End Set
    End Property
    Public Property Shh_Deal() As Date
        Get
            Return dtShh_Deal
        End Get
        Set(ByVal value As Date)
            dtShh_Deal = value
        End Set
    End Property
    Public Property Shh_IssueType() As String
        Get
            Return strShh_IssueType
        End Get
        Set(ByVal value As String)
            strShh_IssueType = value
        End Set
    End Property
    Public Property Shh_PS() As String
        Get
            Return strShh_PS
        End Get
        Set(ByVal value As String)
            strShh_PS = value
        End Set
    End Property
    Public Property Shh_Qty() As Double
        Get
            Return intShh_Qty
        End Get
        Set(ByVal value As Double)
            intShh_Qty = value
        End Set
    End Property
    Public Property Shh_Remarks() As String
        Get
            Return strShh_Remarks
        End Get
        Set(ByVal value As String)
            strShh_Remarks = value
        End Set
    End Property
    Public Property Shh_Rate() As Double
        Get
            Return dblShh_Rate
        End Get
        Set(ByVal value As Double)
            dblShh_Rate = value
        End Set
    End Property
    Public Property Shh_Amount() As Double
        Get
            Return dblShh_Amount
        End Get
        Set(ByVal value As Double)
            dblShh_Amount = value
        End Set
    End Property
    Public Property Shh_RefundQty() As Integer
        Get
            Return intShh_RefundQty
        End Get
        Set(ByVal value As Integer)
            intShh_RefundQty = value
        End Set
    End Property
    Public Property Shh_RefundAmt() As Double
        Get
            Return dblShh_RefundAmt
        End Get
        Set(ByVal value As Double)
            dblShh_RefundAmt = value
        End Set
    End Property
    Public Property Shh_Allotted() As Boolean
        Get
            Return blnShh_Allotted
        End Get
        Set(ByVal value As Boolean)
            blnShh_Allotted = value
        End Set
    End Property
    Public Property Shh_RePurchaseDt() As Date
        Get
            Return dtShh_RePurchaseDt
        End Get
        Set(ByVal value As Date)
            dtShh_RePurchaseDt = value
        End Set
    End Property
    Public Property Shh_MaturityDt() As Date
        Get
            Return dtShh_MaturityDt
        End Get
        Set(ByVal value As Date)
            dtShh_MaturityDt = value
        End Set
    End Property
    Public Property Shh_RefTransNo() As String
        Get
            Return strShh_RefTransNo
        End Get
        Set(ByVal value As String)
            strShh_RefTransNo = value
        End Set
    End Property
    Public Property Shh_SettNo() As String
        Get
            Return strShh_SettNo
        End Get
        Set(ByVal value As String)
            strShh_SettNo = value
        End Set
    End Property
    Public Property Shh_BrokerName() As String
        Get
            Return strShh_BrokerName
        End Get
        Set(ByVal value As String)
            strShh_BrokerName = value
        End Set
    End Property
    Public Property Shh_LyingWith() As String
        Get
            Return strShh_LyingWith
        End Get
        Set(ByVal value As String)
            strShh_LyingWith = value
        End Set
    End Property
    Public Property Shh_PledgedWith() As String
        Get
            Return strShh_PledgedWith
        End Get
        Set(ByVal value As String)
            strShh_PledgedWith = value
        End Set
    End Property
    Public Property Shh_BillNo() As String
        Get
            Return strShh_BillNo
        End Get
        Set(ByVal value As String)
            strShh_BillNo = value
        End Set
    End Property
    Public Property Shh_DPName() As String
        Get
            Return strShh_DPName
        End Get
        Set(ByVal value As String)
            strShh_DPName = value
        End Set
    End Property
    Public Property ComId() As Integer
        Get
            Return intComId
        End Get
        Set(ByVal value As Integer)
            intComId = value
        End Set
    End Property
    Public Property GrpCoId() As Integer
        Get
            Return intGrpCoId
        End Get
        Set(ByVal value As Integer)
            intGrpCoId = value
        End Set
    End Property
    Public Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property
    Public Property Ty() As String
        Get
            Return strty
        End Get
        Set(ByVal value As String)
            strty = value
        End Set
    End Property
    Public Property Ac_Name() As String
        Get
            Return strACName
        End Get
        Set(ByVal value As String)
            strACName = value
        End Set
    End Property
    Public Property IB() As String
        Get
            Return strIB
        End Get
        Set(ByVal value As String)
            strIB = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Fixes the database name and opens the data layer with the Transactions database type; no
    ''' property changes either of them afterwards.
    ''' </summary>
    Sub New(ByVal strdbname As String)
        Dl = New DataLayer.clsDataLayer(strdbname, DataLayer.clsDataLayer.DataBaseType.Transactions)
    End Sub
    ''' <summary>
    ''' Sends Ty and the company id, then returns the data layer's table for the grid.
    ''' </summary>
    Public Function fnFillDgvShareEntry() As DataTable
        With Dl
            .Ty = strty
            .CompanyId = intComId
            Return .fnFillDgvShareEntry()
        End With
    End Function

    ''' <summary>
    ''' The offer type and entry number arrive as arguments instead of properties; only the company
    ''' id comes from the instance.
    ''' </summary>
    Public Function fngetScript(offertype As String, TransNo As String) As DataTable
        With Dl
            .CompanyId = intComId
            Return .fngetScript(offertype, TransNo)
        End With
    End Function

    ''' <summary>
    ''' Returns only the first table of the data set from fngetAutoCompletDT. If that set holds no
    ''' tables, Tables(0) throws instead of returning Nothing.
    ''' </summary>
    Public Function fngetAutoCompletDTforIssueType() As DataTable
        With Dl
            .CompanyId = intComId
            Dim ds = .fngetAutoCompletDT
            Return ds.Tables(0)
        End With
    End Function

    ''' <summary>
    ''' Copies the entry values, account name, company and group company onto the data layer and
    ''' returns its string result unchanged. A property without a line here never reaches the save,
    ''' so a new field must be added both here and in fnSaveImportOpBalShareEntry.
    ''' </summary>
    Public Function fnSaveOpBalShareEntry() As String
        With Dl
            .Ac_Name = strACName
            .Shh_IsOp = blnShh_IsOp
            .Shh_TRHTransNo = strShh_TRHTransNo
            .Shh_ScriptName = strShh_ScriptName
            .Shh_OfferType = strShh_OfferType
            .Shh_Trans = dtShh_Trans
            .Shh_Deal = dtShh_Deal
            .Shh_IssueType = strShh_IssueType
            .Shh_PS = strShh_PS
            .Shh_Qty = intShh_Qty
            .Shh_Remarks = strShh_Remarks
            .Shh_Rate = dblShh_Rate
            .Shh_Amount = dblShh_Amount
            .Shh_Allotted = blnShh_Allotted
            .Shh_MaturityDt = dtShh_MaturityDt
            .Shh_RePurchaseDt = dtShh_RePurchaseDt
            .Shh_RefTransNo = strShh_RefTransNo
            .Shh_SettNo = strShh_SettNo
            ' Reads the public property rather than the field; both return strShh_BrokerName, so
            ' the value is the same.
            .Shh_BrokerName = Shh_BrokerName
            .Shh_LyingWith = strShh_LyingWith
            .Shh_PledgedWith = strShh_PledgedWith
            .Shh_BillNo = strShh_BillNo
            .Shh_DPName = strShh_DPName
            ' IB is sent under the data layer's Shh_IB name.
            .Shh_IB = strIB
            .CompanyId = intComId
            .GrpCoId = intGrpCoId
            Return .fnSaveOpBalShareEntry()
        End With
    End Function
    ''' <summary>
    ''' Only the transaction date, company and group company come from the instance. The entry rows
    ''' and script table are passed in, and the data layer's result table is returned.
    ''' </summary>
    Public Function fnSaveOpShareEntryImport(dt As DataTable, dtScript As DataTable) As DataTable
        With Dl
            .Shh_Trans = dtShh_Trans
            .CompanyId = intComId
            .GrpCoId = intGrpCoId
            Return .fnSaveOpShareEntryImport(dt, dtScript)
        End With
    End Function

    ''' <summary>
    ''' Assigns nothing before the call, as does fnGetBroker below, so the result rests on the
    ''' constructor's database and on the data layer's own state.
    ''' </summary>
    Public Function fnGetDp() As DataTable
        Return Dl.fngetDP
    End Function
    Public Function fnGetBroker() As DataTable
        Return Dl.fngetBroker
    End Function

    ''' <summary>
    ''' Carries the entry number into the edit/delete check through the data layer's TransNo rather
    ''' than Shh_TRHTransNo, together with the company id.
    ''' </summary>
    Public Function fncanEditApplication() As Boolean
        With Dl
            .TransNo = strShh_TRHTransNo
            .CompanyId = intComId
            Return .fnCheckTransNoInEditDelete()
        End With
    End Function
    ''' <summary>
    ''' Sends only the entry number; no company id is assigned here.
    ''' </summary>
    Public Function fnDeleteOpShareEntry() As Boolean
        With Dl
            .Shh_TRHTransNo = strShh_TRHTransNo
            Return .fnDeleteOpShareEntry()
        End With
    End Function

    Public Function fnGetDTForAutoComplRemarks() As DataTable
        Return Dl.fnGetDTForAutoComplRemarks
    End Function
    ''' <summary>
    ''' Takes the same inputs as fncanEditApplication: the entry number through TransNo, plus the
    ''' company id. The data layer returns a Boolean.
    ''' </summary>
    Public Function fnDeletePurchaseForIncrease() As Boolean
        With Dl
            .TransNo = strShh_TRHTransNo
            .CompanyId = intComId
            Return .fnDeletePurchaseForIncrease()
        End With
    End Function
    ''' <summary>
    ''' Calls the data layer's fnDeletePurchaseForRAforOp with the entry number and company id.
    ''' </summary>
    Public Function fnDeletePurchaseForRA() As Boolean
        With Dl
            .TransNo = strShh_TRHTransNo
            .CompanyId = intComId
            Return .fnDeletePurchaseForRAforOp()
        End With
    End Function

    ''' <summary>
    ''' Passes the entry number through Shh_TRHTransNo, unlike the delete functions, and always
    ''' sends zero for Doc_ID.
    ''' </summary>
    Public Function fncanEditPurchaseforIncrease() As Boolean
        With Dl
            .Shh_TRHTransNo = strShh_TRHTransNo
            .CompanyId = intComId
            .Doc_ID = 0
            Return .fncanEditPurchaseforIncrease()
        End With
    End Function
    ''' <summary>
    ''' IsIncrease is passed ByRef straight to fncanEditRAForOp, so the caller sees any value the
    ''' data layer assigns to it.
    ''' </summary>
    Public Function fncanEditRA(ByRef IsIncrease As Boolean) As Boolean
        Dim ds As New DataSet

        With Dl
            .Shh_TRHTransNo = strShh_TRHTransNo
            ' Doc_ID is set to zero here as well, matching fncanEditPurchaseforIncrease.
            .Doc_ID = 0
            .CompanyId = intComId
            Return .fncanEditRAForOp(IsIncrease)
        End With
    End Function

    ''' <summary>
    ''' Assign this before fnSaveImportOpBalShareEntry; no other function reads it.
    ''' </summary>
    Private dtimportOpShrHold As DataTable
    Public Property ImportOpShrHold() As DataTable
        Get
            Return dtimportOpShrHold
        End Get
        Set(ByVal value As DataTable)
            dtimportOpShrHold = value
        End Set
    End Property
    ''' <summary>
    ''' Read only by fnValidateBrokerandDPExists, which sends it as the data layer's Broker; the
    ''' save functions send Shh_BrokerName instead.
    ''' </summary>
    Private strBroker As String
    Public Property Broker() As String
        Get
            Return strBroker
        End Get
        Set(ByVal value As String)
            strBroker = value
        End Set
    End Property
    ''' <summary>
    ''' Sends the same values as fnSaveOpBalShareEntry, adds the ImportOpShrHold table, and returns
    ''' the data layer's string result.
    ''' </summary>
    Public Function fnSaveImportOpBalShareEntry() As String
        With Dl
            .Ac_Name = strACName
            .Shh_IsOp = blnShh_IsOp
            .Shh_TRHTransNo = strShh_TRHTransNo
            .Shh_ScriptName = strShh_ScriptName
            .Shh_OfferType = strShh_OfferType
            .Shh_Trans = dtShh_Trans
            .Shh_Deal = dtShh_Deal
            .Shh_IssueType = strShh_IssueType
            .Shh_PS = strShh_PS
            .Shh_Qty = intShh_Qty
            .Shh_Remarks = strShh_Remarks
            .Shh_Rate = dblShh_Rate
            .Shh_Amount = dblShh_Amount
            .Shh_Allotted = blnShh_Allotted
            .Shh_MaturityDt = dtShh_MaturityDt
            .Shh_RePurchaseDt = dtShh_RePurchaseDt
            .Shh_RefTransNo = strShh_RefTransNo
            .Shh_SettNo = strShh_SettNo
            .Shh_BrokerName = Shh_BrokerName
            .Shh_LyingWith = strShh_LyingWith
            .Shh_PledgedWith = strShh_PledgedWith
            .Shh_BillNo = strShh_BillNo
            .Shh_DPName = strShh_DPName
            .Shh_IB = strIB
            .CompanyId = intComId
            .GrpCoId = intGrpCoId
            .ImportOpShrHold = dtimportOpShrHold
            Return .fnSaveImportOpBalShareEntry()
        End With
    End Function
    ''' <summary>
    ''' Checks the broker and account name together. Ac_Name goes to the data layer's Name property,
    ''' and the data set comes back as returned.
    ''' </summary>
    Public Function fnValidateBrokerandDPExists() As DataSet
        With Dl
            .Broker = strBroker
            .Name = strACName
            Return .fnValidateBrokerandDPExists()
        End With
    End Function

    ''' <summary>
    ''' Takes no values from the instance before calling the data layer.
    ''' </summary>
    Public Function fnFillDgvForScript() As DataTable
        Return Dl.fnFillDgvForScript()
    End Function
End Class
