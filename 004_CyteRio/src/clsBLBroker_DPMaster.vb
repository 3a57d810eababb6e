' Wraps one data-layer object for two kinds of master record: brokers when FormType is "BR" and
' DPs when FormType is "DP". The caller sets the record's values through the properties, then
' calls one operation. The operation copies the values it needs onto the data layer and calls
' either the broker method or the DP method, chosen by FormType. The DP branch of save and edit
' also sends IDNo and ClientId. Any other FormType skips the data layer and returns the method's
' default. FormType must therefore be set before any method except fnGetBrkAcHead and fnfillDP.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLBroker_DPMaster

#Region "Declaration"
    ''' <summary>
    ''' Data-layer object built once in the constructor and reused by every method. Each method sets
    ''' only the values its call needs, so a value set by an earlier call is not cleared by a later
    ''' one.
    ''' </summary>
    Private Dl As clsDataLayer
#End Region


#Region "Properties"
    Public Property Broker_DP() As String
        Get
            Return strBroker_DP
        End Get
        Set(ByVal value As String)
            strBroker_DP = value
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

    ''' <summary>
    ''' Controls the branch in every dispatching method. Only "BR" and "DP" are handled; any other
    ''' value, including Nothing, means no data-layer call is made.
    ''' </summary>
    Public Property FormType() As String
        Get
            Return strFormType
        End Get
        Set(ByVal value As String)
            strFormType = value
        End Set
    End Property
    Public Property UserId() As String
        Get
            Return struserId
        End Get
        Set(ByVal value As String)
            struserId = value
        End Set
    End Property
    Public Property Remark() As String
        Get
            Return strremark
        End Get
        Set(ByVal value As String)
            strremark = value
        End Set
    End Property
    ''' <summary>
    ''' Identifies an existing record. Edit, duplicate-in-edit, lock check and delete send it; save
    ''' and the name-based checks do not.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return intId
        End Get
        Set(ByVal value As Integer)
            intId = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return strname
        End Get
        Set(ByVal value As String)
            strname = value
        End Set
    End Property
    Public Property Address1() As String
        Get
            Return stradd1
        End Get
        Set(ByVal value As String)
            stradd1 = value
        End Set
    End Property
    Public Property Address2() As String
        Get
            Return stradd2
        End Get
        Set(ByVal value As String)
            stradd2 = value
        End Set
    End Property
    Public Property Address3() As String
        Get
            Return stradd3
        End Get
        Set(ByVal value As String)
            stradd3 = value
        End Set
    End Property
    Public Property Address4() As String
        Get
            Return stradd4
        End Get
        Set(ByVal value As String)
            stradd4 = value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return stremailid
        End Get
        Set(ByVal value As String)
            stremailid = value
        End Set
    End Property
    Public Property Phone() As String
        Get
            Return strphoneno
        End Get
        Set(ByVal value As String)
            strphoneno = value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return strfax
        End Get
        Set(ByVal value As String)
            strfax = value
        End Set
    End Property
    Public Property Website() As String
        Get
            Return strwebsite
        End Get
        Set(ByVal value As String)
            strwebsite = value
        End Set
    End Property
    Public Property LogInId() As String
        Get
            Return strLogInId
        End Get
        Set(ByVal value As String)
            strLogInId = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return strpassword
        End Get
        Set(ByVal value As String)
            strpassword = value
        End Set
    End Property
    Public Property Lock() As Boolean
        Get
            Return blnlock
        End Get
        Set(ByVal value As Boolean)
            blnlock = value
        End Set
    End Property
    ''' <summary>
    ''' Sent to the data layer only on the DP branch of save and edit, together with ClientId.
    ''' </summary>
    Public Property IDNo() As String
        Get
            Return stridno
        End Get
        Set(ByVal value As String)
            stridno = value
        End Set
    End Property
    Public Property ClientId() As String
        Get
            Return strclientid
        End Get
        Set(ByVal value As String)
            strclientid = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strdbname
        End Get
        Set(ByVal value As String)
            strdbname = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by fnGetBrkAcHead; the FormType-based methods never send it.
    ''' </summary>
    Public Property LoggedCompanyId() As Integer
        Get
            Return intLoggedCompanyID
        End Get
        Set(ByVal value As Integer)
            intLoggedCompanyID = value
        End Set
    End Property
#End Region

#Region "Methods"

#Region "Fill DGV"
    ''' <summary>
    ''' Returns the broker grid for "BR" or the DP grid for "DP". For any other FormType it returns
    ''' Nothing, so callers binding the result must handle that case.
    ''' </summary>
    Public Function fnfillDgv() As DataTable
        Dim dtmaster As DataTable = Nothing
        If strFormType = "BR" Then
            dtmaster = Dl.fnFilldgvBroker
        ElseIf strFormType = "DP" Then
            dtmaster = Dl.fnFilldgvDP
        End If
        Return dtmaster
    End Function
#End Region

#Region "Duplicate"
    ''' <summary>
    ''' Sends only the name, so it checks the name against every record of the chosen kind. For
    ''' edits, fnCheckduplicateNameInEdit is used instead because it also sends Id. Returns Nothing
    ''' for an unknown FormType.
    ''' </summary>
    Public Function fnCheckDuplicateName() As DataTable
        Dim dtduplicate As DataTable = Nothing
        If strFormType = "BR" Then
            Dl.Name = strname
            dtduplicate = Dl.fnCheckduplicateBroker
        ElseIf strFormType = "DP" Then
            Dl.Name = strname
            dtduplicate = Dl.fnCheckduplicateDP
        End If
        Return dtduplicate
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' The shared fields are copied before the branch, so brokers and DPs receive the same base
    ''' values; the DP path adds IDNo and ClientId. Id is not sent because this creates a record.
    ''' Returns False when FormType matches neither value, because blnResult is never assigned.
    ''' </summary>
    Public Function fnSaveDetails() As Boolean
        Dim blnResult As Boolean
        Dl.Name = strname
        Dl.Address1 = stradd1
        Dl.Address2 = stradd2
        Dl.Address3 = stradd3
        Dl.Address4 = stradd4
        Dl.Phone = strphoneno
        Dl.Fax = strfax
        Dl.Email = stremailid
        Dl.Website = strwebsite
        Dl.LogInId = strLogInId
        Dl.Password = strpassword
        Dl.Lock = blnlock
        Dl.Remark = strremark
        Dl.Ac_Name = strACName
        Dl.UserId = struserId
        Dl.Broker_DP = strBroker_DP

        If strFormType = "BR" Then
            blnResult = Dl.fnSaveDetailsOfBroker
        ElseIf strFormType = "DP" Then
            Dl.IDNo = stridno
            Dl.ClientId = strclientid
            blnResult = Dl.fnSaveDetailsOfDP
        End If
        Return blnResult
    End Function
#End Region


#Region "Duplicate in EDIT "
    ''' <summary>
    ''' Sends Id along with the name, so the data layer can tell the record being edited apart from
    ''' other records that have the same name. Returns Nothing for an unknown FormType.
    ''' </summary>
    Public Function fnCheckduplicateNameInEdit() As DataTable
        Dim dtCheckduplicate As DataTable = Nothing
        If strFormType = "BR" Then
            Dl.Name = strname
            Dl.Id = intId
            dtCheckduplicate = Dl.fnCheckduplicatebrokernameInEdit
        ElseIf strFormType = "DP" Then
            Dl.Id = intId
            Dl.Name = strname
            dtCheckduplicate = Dl.fnCheckduplicateDPNameInEdit
        End If

        Return dtCheckduplicate

    End Function
#End Region

#Region "Edit Details"
    ''' <summary>
    ''' Copies the same fields as fnSaveDetails plus Id, which picks the row to change. The DP path
    ''' also sends IDNo and ClientId. Returns False when FormType is neither "BR" nor "DP".
    ''' </summary>
    Public Function fnEditDetails() As Boolean
        Dim BlnEditDetails As Boolean
        Dl.Id = intId
        Dl.Name = strname
        Dl.Address1 = stradd1
        Dl.Address2 = stradd2
        Dl.Address3 = stradd3
        Dl.Address4 = stradd4
        Dl.Phone = strphoneno
        Dl.Fax = strfax
        Dl.Email = stremailid
        Dl.Website = strwebsite
        Dl.LogInId = strLogInId
        Dl.Password = strpassword
        Dl.Lock = blnlock
        Dl.Remark = strremark
        Dl.UserId = struserId
        Dl.Ac_Name = strACName
        Dl.Broker_DP = strBroker_DP
        If strFormType = "BR" Then
            BlnEditDetails = Dl.fnEditDetailsOfBroker
        ElseIf strFormType = "DP" Then
            Dl.IDNo = stridno
            Dl.ClientId = strclientid
            BlnEditDetails = Dl.fnEditDPDetails
        End If
        Return BlnEditDetails
    End Function
#End Region


#Region "Check Is Used"
    ''' <summary>
    ''' Unlike the other lookups, the result starts as a new empty DataSet, so an unknown FormType
    ''' returns an empty set rather than Nothing.
    ''' </summary>
    Public Function fncheckDetailsUsed() As DataSet
        Dim dtcheckUsed As New DataSet

        If strFormType = "BR" Then
            Dl.Name = strname
            dtcheckUsed = Dl.fncheckBrokerUsed
        ElseIf strFormType = "DP" Then
            Dl.Name = strname
            dtcheckUsed = Dl.fncheckDPUsed
        End If
        Return dtcheckUsed
    End Function
#End Region

#Region "Check Name is present"
    ''' <summary>
    ''' Looks the record up by name only. The result is Nothing when FormType is neither code.
    ''' </summary>
    Public Function fncheckNameIsPresent() As DataTable
        Dim dtcheckUsed As DataTable = Nothing
        If strFormType = "BR" Then
            Dl.Name = strname
            dtcheckUsed = Dl.fncheckBrokerIsPresent
        ElseIf strFormType = "DP" Then
            Dl.Name = strname
            dtcheckUsed = Dl.fncheckDPIsPresent
        End If
        Return dtcheckUsed
    End Function
#End Region

#Region "Check Lock"
    ''' <summary>
    ''' Sends only Id, so the lock status is read for one specific record.
    ''' </summary>
    Public Function fncheckLockstatusForAdmin() As DataTable
        Dim dtCheckLock As DataTable = Nothing
        If strFormType = "BR" Then
            Dl.Id = intId
            dtCheckLock = Dl.fncheckLockstatusForBrokerAdmin
        ElseIf strFormType = "DP" Then
            Dl.Id = intId
            dtCheckLock = Dl.fncheckLockstatusForDPAdmin
        End If
        Return dtCheckLock
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Deletes by Id alone. Name and the other fields are not sent, so Id must be set first.
    ''' Returns False for an unknown FormType.
    ''' </summary>
    Public Function fnDeleteDetails() As Boolean
        Dim blnDelete As Boolean
        If strFormType = "BR" Then
            Dl.Id = intId
            blnDelete = Dl.fnDeleteBrokerdetails
        ElseIf strFormType = "DP" Then
            Dl.Id = intId

            blnDelete = Dl.fnDeleteDPdetails
        End If
        Return blnDelete
    End Function
#End Region

    ''' <summary>
    ''' Does not depend on FormType; it needs only LoggedCompanyId, which it sends to the data
    ''' layer.
    ''' </summary>
    Public Function fnGetBrkAcHead() As DataSet
        Dl.LoggedCompanyId = intLoggedCompanyID
        Return Dl.fnGetBrkAcHead
    End Function

    ''' <summary>
    ''' Always returns the DP grid, whatever FormType holds.
    ''' </summary>
    Public Function fnfillDP() As DataTable
        Return Dl.fnFilldgvDP
    End Function

    ''' <summary>
    ''' The database name given here and the LogMaster type fix the data layer for the life of this
    ''' object. The DBName property does not feed into this constructor.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.LogMaster)
    End Sub
    Private strBroker_DP As String
    Private strACName As String
    Private strFormType As String
    Private struserId As String
    Private strremark As String
    Private intId As Integer
    Private strname As String
    Private stradd1 As String
    Private stradd2 As String
    Private stradd3 As String
    Private stradd4 As String
    Private stremailid As String
    Private strphoneno As String
    Private strfax As String
    Private strwebsite As String
    Private strLogInId As String
    Private strpassword As String
    Private blnlock As Boolean
    Private stridno As String
    Private strclientid As String
    Private strdbname As String
    Private intLoggedCompanyID As Integer
#End Region
End Class
