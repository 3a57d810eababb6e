Imports SolleTix.Galnelin.DataLayer
''' <summary>
''' Business-layer holder for one script-master record. Callers fill the properties and then call a
''' method. Each method builds a new clsDataLayer on the Company database named by strdbname, copies
''' over only the fields that routine needs, and returns the data-layer result unchanged.
''' </summary>
Public Class clsBLScriptMaster
    ''' <summary>
    ''' Replaced on every method call, so no data-layer state carries from one call to the next;
    ''' only the fields of this class persist between calls.
    ''' </summary>
    Dim Dl As clsDataLayer
    ''' <summary>
    ''' Sent to the data layer only by fnSaveDetails and fnEditDetails.
    ''' </summary>
    Public Property QuotedinSE As Boolean
        Get
            Return blnQuoted
        End Get
        Set(value As Boolean)
            blnQuoted = value
        End Set
    End Property
    Dim blnQuoted As Boolean
    ''' <summary>
    ''' Read by every method when it builds the data layer, so changing it after construction
    ''' redirects all later calls to another company database.
    ''' </summary>
    Public Property DBName As String
        Get
            Return strdbname
        End Get
        Set(value As String)
            strdbname = value
        End Set
    End Property
    Dim strdbname As String
    ''' <summary>
    ''' Key for the Id-based calls: fnGetScriptOnEdit, fncheckLockstatusForAdmin, fnDeleteDetails,
    ''' fnEditDetails, fncheckDuplicateBSECode and fnCheckduplicateScriptInEdit. fnSaveDetails does
    ''' not send it.
    ''' </summary>
    Public Property Id As Integer
        Get
            Return intId
        End Get
        Set(value As Integer)
            intId = value
        End Set
    End Property
    Dim intId As Integer
    Public Property FormType As String
        Get
            Return strFormType
        End Get
        Set(value As String)
            strFormType = value
        End Set
    End Property
    Dim strFormType As String
    ''' <summary>
    ''' Sent by the save, edit, import and NA-sector methods. The lookup and delete methods do not
    ''' send it.
    ''' </summary>
    Public Property UserId As String
        Get
            Return struserId
        End Get
        Set(value As String)
            struserId = value
        End Set
    End Property
    Dim struserId As String
    ''' <summary>
    ''' Key for the name-based lookups and duplicate checks. It is also the stored script name on
    ''' save and edit.
    ''' </summary>
    Public Property Name As String
        Get
            Return strname
        End Get
        Set(value As String)
            strname = value
        End Set
    End Property
    Dim strname As String
    Public Property Address1 As String
        Get
            Return stradd1
        End Get
        Set(value As String)
            stradd1 = value
        End Set
    End Property
    Dim stradd1 As String
    Public Property Address2 As String
        Get
            Return stradd2
        End Get
        Set(value As String)
            stradd2 = value
        End Set
    End Property
    Dim stradd2 As String
    Public Property Address3 As String
        Get
            Return stradd3
        End Get
        Set(value As String)
            stradd3 = value
        End Set
    End Property
    Dim stradd3 As String
    Public Property Address4 As String
        Get
            Return stradd4
        End Get
        Set(value As String)
            stradd4 = value
        End Set
    End Property
    Dim stradd4 As String
    Public Property Lock As Boolean
        Get
            Return blnlock
        End Get
        Set(value As Boolean)
            blnlock = value
        End Set
    End Property
    Dim blnlock As Boolean
    ''' <summary>
    ''' Declared Double although the backing field carries a dec prefix, so values follow
    ''' floating-point rules and not Decimal rules.
    ''' </summary>
    Public Property Unit As Double
        Get
            Return decUnit
        End Get
        Set(value As Double)
            decUnit = value
        End Set
    End Property
    Dim decUnit As Double
    ''' <summary>
    ''' Double like Unit; sent unchanged by save and edit.
    ''' </summary>
    Public Property FaceValue As Double
        Get
            Return decFaceValue
        End Get
        Set(value As Double)
            decFaceValue = value
        End Set
    End Property
    Dim decFaceValue As Double
    Public Property MarLot As Integer
        Get
            Return intMarLot
        End Get
        Set(value As Integer)
            intMarLot = value
        End Set
    End Property
    Dim intMarLot As Integer
    Public Property SecurityType As String
        Get
            Return strSecurityType
        End Get
        Set(value As String)
            strSecurityType = value
        End Set
    End Property
    Dim strSecurityType As String
    Public Property ScriptType As String
        Get
            Return strScriptType
        End Get
        Set(value As String)
            strScriptType = value
        End Set
    End Property
    Dim strScriptType As String
    Public Property Group As String
        Get
            Return strGroup
        End Get
        Set(value As String)
            strGroup = value
        End Set
    End Property
    Dim strGroup As String
    Public Property Sector As String
        Get
            Return strSector
        End Get
        Set(value As String)
            strSector = value
        End Set
    End Property
    Dim strSector As String
    Public Property RedemDate As Date
        Get
            Return dateRedem
        End Get
        Set(value As Date)
            dateRedem = value
        End Set
    End Property
    Dim dateRedem As Date
    Public Property ClosingDate As Date
        Get
            Return dateClo
        End Get
        Set(value As Date)
            dateClo = value
        End Set
    End Property
    Dim dateClo As Date
    Public Property BSECode As String
        Get
            Return strBSEcode
        End Get
        Set(value As String)
            strBSEcode = value
        End Set
    End Property
    Dim strBSEcode As String
    Public Property NSECode As String
        Get
            Return strNSEcode
        End Get
        Set(value As String)
            strNSEcode = value
        End Set
    End Property
    Dim strNSEcode As String
    Public Property ISINNO As String
        Get
            Return strISINNo
        End Get
        Set(value As String)
            strISINNo = value
        End Set
    End Property
    Dim strISINNo As String
    Public Property Convertible As Boolean
        Get
            Return blnConvertible
        End Get
        Set(value As Boolean)
            blnConvertible = value
        End Set
    End Property
    Dim blnConvertible As Boolean
    Public Property Exempted As Boolean
        Get
            Return blnExempted
        End Get
        Set(value As Boolean)
            blnExempted = value
        End Set
    End Property
    Dim blnExempted As Boolean
    ''' <summary>
    ''' Must be set before fnSaveScriptBSEcode or fnSaveScriptBSEinSbyMaster. Both hand this table
    ''' to the data layer's ImportScriptBSE. fnSaveScriptImport takes its table as a parameter
    ''' instead.
    ''' </summary>
    Public Property ImportBSEScript As DataTable
        Get
            Return dtScriptBSE
        End Get
        Set(value As DataTable)
            dtScriptBSE = value
        End Set
    End Property
    Dim dtScriptBSE As DataTable
    Public Property ShowInTicker As Boolean
        Get
            Return blnShowInTicker
        End Get
        Set(value As Boolean)
            blnShowInTicker = value
        End Set
    End Property
    Dim blnShowInTicker As Boolean
    ''' <summary>
    ''' Sent by save and edit as the data layer's Debt flag.
    ''' </summary>
    Public Property Debt As Boolean
        Get
            Return rbtDebt
        End Get
        Set(value As Boolean)
            rbtDebt = value
        End Set
    End Property
    Dim rbtDebt As Boolean
    Public Property Equity As Boolean
        Get
            Return rbtEquity
        End Get
        Set(value As Boolean)
            rbtEquity = value
        End Set
    End Property
    Dim rbtEquity As Boolean

    ''' <summary>
    ''' Needs Id set first and returns whatever rows the data layer finds for that Id.
    ''' </summary>
    Public Function fnGetScriptOnEdit() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Id = intId
            Return .fnGetScriptOnEdit()
        End With

    End Function

    ''' <summary>
    ''' Looks the record up by Name alone; an unset Name is sent as Nothing.
    ''' </summary>
    Public Function fnGetIdOfScriptName() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Name = strname
            Return .fnGetIdOfScriptName()
        End With

    End Function

    ''' <summary>
    ''' Needs only DBName; no record fields are sent.
    ''' </summary>
    Public Function fnfillDgv() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        Return Dl.fnFillDgvForScript()
    End Function

    Public Function fnGetSecurityType() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        Return Dl.fnGetSecurityType()
    End Function

    Public Function fnGetSector() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        Return Dl.fnGetSector
    End Function


    ''' <summary>
    ''' Sends Name only, with no Id. fnCheckduplicateScriptInEdit is the variant that also sends Id.
    ''' </summary>
    Public Function fnCheckDuplicateName() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Name = strname
            Return .fnCheckduplicateScript()
        End With

    End Function

    ''' <summary>
    ''' Copies every record field except Id, then lets the data layer insert and report success.
    ''' Duplicate checks are separate calls; this method does not run them.
    ''' </summary>
    Public Function fnSaveDetails() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Name = strname
            .Address1 = stradd1
            .Address2 = stradd2
            .Address3 = stradd3
            .Address4 = stradd4
            .Convertible = blnConvertible
            .Sector = strSector
            .Group = strGroup
            .ScriptType = strScriptType
            .Lock = blnlock
            .Unit = decUnit
            .FaceValue = decFaceValue
            .SecurityType = strSecurityType
            .MarLot = intMarLot
            .ClosingDate = dateClo
            .RedemDate = dateRedem
            .BSECode = strBSEcode
            .NSECode = strNSEcode
            .ISINNO = strISINNo
            .Exempted = blnExempted
            .QuotedinSE = blnQuoted
            .UserId = struserId
            .ShowInTicker = blnShowInTicker
            .Debt = rbtDebt
            Return .fnSaveScript()
        End With

    End Function

    ''' <summary>
    ''' Only UserId is copied from this object, and the rows come from dt. The returned table is
    ''' whatever fnSaveScriptImport in the data layer produces.
    ''' </summary>
    Public Function fnSaveScriptImport(ByVal dt As DataTable) As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        Dl.UserId = struserId
        Return Dl.fnSaveScriptImport(dt)
    End Function

    ''' <summary>
    ''' Sends both Name and Id, so the data-layer check can take the record being edited into
    ''' account, unlike fnCheckDuplicateName.
    ''' </summary>
    Public Function fnCheckduplicateScriptInEdit() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Name = strname
            .Id = intId
            Return .fnCheckduplicateScriptInEdit
        End With
    End Function

    ''' <summary>
    ''' Sends the same field set as fnSaveDetails plus Id, which tells the data layer which stored
    ''' record to update.
    ''' </summary>
    Public Function fnEditDetails() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Id = intId
            .Name = strname
            .Address1 = stradd1
            .Address2 = stradd2
            .Address3 = stradd3
            .Address4 = stradd4
            .Convertible = blnConvertible
            .Group = strGroup
            .ScriptType = strScriptType
            .Sector = strSector
            .Lock = blnlock
            .Unit = decUnit
            .FaceValue = decFaceValue
            .SecurityType = strSecurityType
            .MarLot = intMarLot
            .ClosingDate = dateClo
            .RedemDate = dateRedem
            .BSECode = strBSEcode
            .NSECode = strNSEcode
            .ISINNO = strISINNo
            .Exempted = blnExempted
            .QuotedinSE = blnQuoted
            .ShowInTicker = blnShowInTicker
            .UserId = struserId
            .Debt = rbtDebt
            Return .fnEditScript()
        End With

    End Function

    ''' <summary>
    ''' Returns a DataSet rather than a DataTable, so callers can receive several result tables for
    ''' the one Name.
    ''' </summary>
    Public Function fncheckDetailsUsed() As DataSet
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Name = strname
            Return .fncheckScriptUsed()
        End With

    End Function

    ''' <summary>
    ''' Name-based presence check; it sends nothing but Name.
    ''' </summary>
    Public Function fncheckScriptIsPresent() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Name = strname
            Return .fncheckScriptIsPresent()
        End With

    End Function

    ''' <summary>
    ''' Sends only Id to the data layer's script lock-status query.
    ''' </summary>
    Public Function fncheckLockstatusForAdmin() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Id = intId
            Return .fncheckLockstatusForScript()
        End With

    End Function

    ''' <summary>
    ''' Deletes by Id alone. Any usage check, such as fncheckDetailsUsed, has to be called
    ''' separately beforehand.
    ''' </summary>
    Public Function fnDeleteDetails() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Id = intId
            Return .fnDeleteScript()
        End With

    End Function

    ''' <summary>
    ''' Sends both the ImportBSEScript table and UserId.
    ''' </summary>
    Public Function fnSaveScriptBSEcode() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .ImportScriptBSE = dtScriptBSE
            .UserId = struserId
            Return .fnSaveScriptBSE()
        End With
    End Function


    ''' <summary>
    ''' Sends the same ImportBSEScript table as fnSaveScriptBSEcode but without UserId.
    ''' </summary>
    Public Function fnSaveScriptBSEinSbyMaster() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .ImportScriptBSE = dtScriptBSE
            Return .fnSaveScriptinSbyMaster()
        End With
    End Function

    ''' <summary>
    ''' Sends both Id and BSECode, so the data layer can compare the code against records other than
    ''' the current one.
    ''' </summary>
    Public Function fncheckDuplicateBSECode() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .Id = intId
            .BSECode = strBSEcode
            Return .fnCheckDuplicateBSECode()
        End With
    End Function

    ''' <summary>
    ''' Besides UserId, this also sets the data layer's DBName property, which the plain lookups
    ''' leave unset.
    ''' </summary>
    Public Sub prcAddNAInSector()
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .UserId = struserId
            .DBName = strdbname
            Call .prcAddNAInSector()
        End With
    End Sub

    ''' <summary>
    ''' Me is required because the parameter hides the field of the same name; without it the
    ''' assignment would write back into the parameter.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        Me.strdbname = strdbname
    End Sub

    ''' <summary>
    ''' Sets DBName on the data layer explicitly, besides passing it to the constructor.
    ''' </summary>
    Public Function fngetScript() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .DBName = strdbname
            Return .fngetScript()
        End With
    End Function
    ''' <summary>
    ''' Same pattern as fngetScript, calling the mapping query instead.
    ''' </summary>
    Public Function fngetMappingScript() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Company)
        With Dl
            .DBName = strdbname
            Return .fngetMappingScript()
        End With
    End Function

End Class
