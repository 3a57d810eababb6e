' Business layer for a script master screen. It keeps field values in properties, and each method
' builds a fresh data-layer object for the company database. The database name comes from the
' constructor or the DBName property. Each method copies only the values its operation needs, for
' example Id for edit, delete and lock checks, Name for lookups and duplicate checks, or a
' DataTable for imports and grid saves. It then returns the data layer's result unchanged. Nothing
' set on the data-layer object survives between calls, so all state lives in this object's fields
' and must be set before each call.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLScriptSchemeMasterDtlsEdit
    ''' <summary>
    ''' Reassigned at the start of every method, so it only ever refers to the most recent call's
    ''' data-layer object.
    ''' </summary>
    Dim Dl As clsDataLayer


#Region "PROPERTIES"
    ''' <summary>
    ''' Sent as EntryTable by fnSaveDetailsForScriptSchemeMasterDtlsEdit. No other method reads it.
    ''' </summary>
    Private dtTable As DataTable  'For Grid
    ''' <summary>
    ''' Despite the grid comment, this value is sent as QuotedinSE by both fnSaveDetails and
    ''' fnEditDetails.
    ''' </summary>
    Private blnQuoted As Boolean 'For Grid
    ''' <summary>
    ''' Set by the constructor and read by every method when it builds its data-layer object. A
    ''' later change through DBName affects all calls made after it.
    ''' </summary>
    Private strdbname As String
    Property Table() As DataTable
        Get
            Return dtTable
        End Get
        Set(ByVal Value As DataTable)
            dtTable = Value
        End Set
    End Property
    Property QuotedinSE() As Boolean
        Get
            Return blnQuoted
        End Get
        Set(ByVal Value As Boolean)
            blnQuoted = Value
        End Set
    End Property

    Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal Value As String)
            strdbname = Value
        End Set
    End Property

    Private intId As Integer
    Private strFormType As String
    Private struserId As String
    Private strName As String
    Private stradd1 As String
    Private stradd2 As String
    Private stradd3 As String
    Private stradd4 As String
    Private blnlock As Boolean

    ''' <summary>
    ''' Unit and FaceValue are stored as Double even though the prefix suggests a decimal type.
    ''' </summary>
    Private decUnit As Double
    Private decFaceValue As Double
    Private intMarLot As Integer
    Private strSecurityType As String
    Private strScriptType As String
    Private strGroup As String
    Private strSector As String
    Private dateRedem As Date
    Private dateClo As Date
    Private strBSEcode As String
    Private strNSEcode As String
    Private strISINNo As String
    Private blnConvertible As Boolean
    Private blnExempted As Boolean
    ''' <summary>
    ''' Exposed as ImportBSEScript and sent as ImportScriptBSE by fnSaveScriptBSEcode and
    ''' fnSaveScriptBSEinSbyMaster.
    ''' </summary>
    Private dtScriptBSE As DataTable



    Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal Value As Integer)
            intId = Value
        End Set
    End Property
    Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal Value As String)
            strFormType = Value
        End Set
    End Property
    Property UserId() As String
        Get
            Return struserId
        End Get
        Set(ByVal Value As String)
            struserId = Value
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
    Property Address1() As String
        Get
            Return stradd1
        End Get
        Set(ByVal Value As String)
            stradd1 = Value
        End Set
    End Property
    Property Address2() As String
        Get
            Return stradd2
        End Get
        Set(ByVal Value As String)
            stradd2 = Value
        End Set
    End Property
    Property Address3() As String
        Get
            Return stradd3
        End Get
        Set(ByVal Value As String)
            stradd3 = Value
        End Set
    End Property
    Property Address4() As String
        Get
            Return stradd4
        End Get
        Set(ByVal Value As String)
            stradd4 = Value
        End Set
    End Property
    Property Lock() As Boolean
        Get
            Return blnlock
        End Get
        Set(ByVal Value As Boolean)
            blnlock = Value
        End Set
    End Property

    Property Unit() As Double
        Get
            Return decUnit
        End Get
        Set(ByVal Value As Double)
            decUnit = Value
        End Set
    End Property
    Property FaceValue() As Double
        Get
            Return decFaceValue
        End Get
        Set(ByVal Value As Double)
            decFaceValue = Value
        End Set
    End Property
    Property MarLot() As Integer
        Get
            Return intMarLot
        End Get
        Set(ByVal Value As Integer)
            intMarLot = Value
        End Set
    End Property
    Property SecurityType() As String
        Get
            Return strSecurityType
        End Get
        Set(ByVal Value As String)
            strSecurityType = Value
        End Set
    End Property
    Property ScriptType() As String
        Get
            Return strScriptType
        End Get
        Set(ByVal Value As String)
            strScriptType = Value
        End Set
    End Property
    Property Group() As String
        Get
            Return strGroup
        End Get
        Set(ByVal Value As String)
            strGroup = Value
        End Set
    End Property
    Property Sector() As String
        Get
            Return strSector
        End Get
        Set(ByVal Value As String)
            strSector = Value
        End Set
    End Property
    Property RedemDate() As Date
        Get
            Return dateRedem
        End Get
        Set(ByVal Value As Date)
            dateRedem = Value
        End Set
    End Property
    Property ClosingDate() As Date
        Get
            Return dateClo
        End Get
        Set(ByVal Value As Date)
            dateClo = Value
        End Set
    End Property
    Property BSECode() As String
        Get
            Return strBSEcode
        End Get
        Set(ByVal Value As String)
            strBSEcode = Value
        End Set
    End Property
    Property NSECode() As String
        Get
            Return strNSEcode
        End Get
        Set(ByVal Value As String)
            strNSEcode = Value
        End Set
    End Property
    Property ISINNO() As String
        Get
            Return strISINNo
        End Get
        Set(ByVal Value As String)
            strISINNo = Value
        End Set
    End Property
    Property Convertible() As Boolean
        Get
            Return blnConvertible
        End Get
        Set(ByVal Value As Boolean)
            blnConvertible = Value
        End Set
    End Property
    Property Exempted() As Boolean
        Get
            Return blnExempted
        End Get
        Set(ByVal Value As Boolean)
            blnExempted = Value
        End Set
    End Property


    Property ImportBSEScript() As DataTable
        Get
            Return dtScriptBSE
        End Get
        Set(ByVal Value As DataTable)
            dtScriptBSE = Value
        End Set
    End Property
    Private blnShowInTicker As Boolean
    Property ShowInTicker() As Boolean
        Get
            Return blnShowInTicker
        End Get
        Set(ByVal Value As Boolean)
            blnShowInTicker = Value
        End Set
    End Property
    ''' <summary>
    ''' fnSaveDetails and fnEditDetails send Debt to the data layer. Equity is only stored on this
    ''' object.
    ''' </summary>
    Private rbtDebt, rbtEquity As Boolean
    Property Debt() As Boolean
        Get
            Return rbtDebt
        End Get
        Set(ByVal Value As Boolean)
            rbtDebt = Value
        End Set
    End Property
    Property Equity() As Boolean
        Get
            Return rbtEquity
        End Get
        Set(ByVal Value As Boolean)
            rbtEquity = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' The parameter shadows the field, so Me is needed to assign the field rather than the
    ''' parameter to itself.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        Me.strdbname = strdbname
    End Sub


    ''' <summary>
    ''' Looks up the script by Id.
    ''' </summary>
    Function fnGetScriptOnEdit() As DataTable
        ' A new data-layer object is built for each call, so only Id reaches this lookup. Other
        ' properties set on this object have no effect here.
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Id = intId
            fnGetScriptOnEdit = .fnGetScriptOnEdit()
        End With
    End Function

    ''' <summary>
    ''' Name lookup, like fnGetScriptOnEdit.
    ''' </summary>
    Function fnGetIdOfScriptName() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Name = strName
            fnGetIdOfScriptName = .fnGetIdOfScriptName
        End With
    End Function

    ''' <summary>
    ''' Needs no input beyond the database name and returns the data layer's grid table directly.
    ''' </summary>
    Function fnfillDgv() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        fnfillDgv = Dl.fnFillDgvForScriptSchemeMasterDtlsEdit
    End Function

    Function fnGetSecurityType() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        fnGetSecurityType = Dl.fnGetSecurityType()
    End Function

    Function fnGetSector() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        fnGetSector = Dl.fnGetSector
    End Function

    ''' <summary>
    ''' Checks by Name only, for a new script. fnCheckduplicateScriptInEdit also sends Id.
    ''' </summary>
    Function fnCheckDuplicateName() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Name = strName
            fnCheckDuplicateName = .fnCheckduplicateScript
        End With

    End Function

    ''' <summary>
    ''' Sends every script field except Id and FormType, together with UserId. fnEditDetails sends
    ''' the same set plus Id, so keep the two lists in step when adding a field.
    ''' </summary>
    Function fnSaveDetails() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl

            .Name = strName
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

            fnSaveDetails = .fnSaveScript
        End With
    End Function

    ''' <summary>
    ''' The import table comes in as a parameter, not from ImportBSEScript. UserId is the only
    ''' property copied before the call.
    ''' </summary>
    Function fnSaveScriptImport(ByVal dt As DataTable) As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)

        Dl.UserId = struserId
        fnSaveScriptImport = Dl.fnSaveScriptImport(dt)

    End Function


    ''' <summary>
    ''' Sends Id together with Name, unlike fnCheckDuplicateName, which sends Name alone.
    ''' </summary>
    Function fnCheckduplicateScriptInEdit() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)

        With Dl
            .Name = strName
            .Id = intId
            fnCheckduplicateScriptInEdit = .fnCheckduplicateScriptInEdit
        End With

    End Function

    ''' <summary>
    ''' Sends the same fields as fnSaveDetails plus Id, and calls fnEditScript instead of
    ''' fnSaveScript.
    ''' </summary>
    Function fnEditDetails() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Id = intId
            .Name = strName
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
            fnEditDetails = .fnEditScript
        End With
    End Function

    ''' <summary>
    ''' Returns a DataSet rather than a DataTable, looked up by Name alone.
    ''' </summary>
    Function fncheckDetailsUsed() As DataSet
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Name = strName
            fncheckDetailsUsed = .fncheckScriptUsed
        End With

    End Function

    Function fncheckScriptIsPresent() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Name = strName
            fncheckScriptIsPresent = .fncheckScriptIsPresent
        End With
    End Function

    ''' <summary>
    ''' Looked up by Id alone. Name and the other fields are not sent.
    ''' </summary>
    Function fncheckLockstatusForAdmin() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Id = intId
            fncheckLockstatusForAdmin = .fncheckLockstatusForScript()
        End With
    End Function

    ''' <summary>
    ''' Only Id is sent, so set Id before calling.
    ''' </summary>
    Function fnDeleteDetails() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Id = intId
            fnDeleteDetails = .fnDeleteScript
        End With

    End Function

    ''' <summary>
    ''' Sends the import table and UserId. fnSaveScriptBSEinSbyMaster below sends the same table
    ''' without UserId.
    ''' </summary>
    Function fnSaveScriptBSEcode() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .ImportScriptBSE = dtScriptBSE
            .UserId = struserId
            fnSaveScriptBSEcode = .fnSaveScriptBSE
        End With
    End Function

    Function fnSaveScriptBSEinSbyMaster() As Boolean
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .ImportScriptBSE = dtScriptBSE
            fnSaveScriptBSEinSbyMaster = .fnSaveScriptinSbyMaster
        End With
    End Function

    ''' <summary>
    ''' Sends both Id and BSECode.
    ''' </summary>
    Function fncheckDuplicateBSECode() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .Id = intId
            .BSECode = strBSEcode
            fncheckDuplicateBSECode = .fnCheckDuplicateBSECode()
        End With
    End Function

    ''' <summary>
    ''' Passes the database name twice: once to the constructor and once through the data layer's
    ''' DBName property. UserId is sent as well.
    ''' </summary>
    Sub prcAddNAInSector()
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .UserId = struserId
            .DBName = strdbname
            .prcAddNAInSector()
        End With
    End Sub

    Function fngetScript() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .DBName = strdbname
            fngetScript = .fngetScript()
        End With
    End Function

    Function fngetMappingScript() As DataTable
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .DBName = strdbname
            fngetMappingScript = .fngetMappingScript()
        End With
    End Function

    ''' <summary>
    ''' Table must already be set.
    ''' </summary>
    Function fnSaveDetailsForScriptSchemeMasterDtlsEdit() As Boolean
        ' Only the grid table is sent. None of the other fields on this object reach this save.
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.DLPP_Company)
        With Dl
            .EntryTable = dtTable
            fnSaveDetailsForScriptSchemeMasterDtlsEdit = .fnSaveDetailsForScriptSchemeMasterDtlsEdit()
        End With
    End Function


End Class
