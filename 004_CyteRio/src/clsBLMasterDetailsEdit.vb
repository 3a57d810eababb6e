' Gathers company, period, database and filter settings through properties and hands them to one
' data layer object, which loads, looks up and saves master-detail records. Each function copies
' just the fields its data layer call needs onto that object and returns the call's result
' unchanged. Callers must therefore set the matching properties first: unset strings reach the
' data layer as Nothing and unset integers as zero. The data layer object is created once with the
' instance and serves every call, and nothing here resets values an earlier call assigned to it.
' No function catches exceptions, so data layer errors reach the caller.
Imports SolleTix.Galnelin
Public Class clsBLMasterDetailsEdit

#Region "Integration"
    ''' <summary>
    ''' Created with the instance and reused by every function below, so consecutive calls work on
    ''' the same data layer object.
    ''' </summary>
    Dim clsDataLayer As New DataLayer.clsDataLayer
#End Region

#Region "Variables"
    ''' <summary>
    ''' Backing fields for the properties. Among functions, only the show function passes
    ''' intPeroidId and only the save function passes intGrpCompanyId.
    ''' </summary>
    Dim dtTable As DataTable, strType As String, intCoId As Integer, intPeroidId As Integer, strDBName As String
    Dim intGrpCompanyId As Integer, intLoggedId As Integer, strgpname As String, strState As String, strView As String, strCriteria As String
    Public Property Criteria() As String
        Get
            Return strCriteria
        End Get
        Set(ByVal value As String)
            strCriteria = value
        End Set
    End Property
#End Region


#Region "Properties"
    Public Property Table() As DataTable
        Get
            Return dtTable
        End Get
        Set(ByVal value As DataTable)
            dtTable = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return strType
        End Get
        Set(ByVal value As String)
            strType = value
        End Set
    End Property
    Public Property CoId() As Integer
        Get
            Return intCoId
        End Get
        Set(ByVal value As Integer)
            intCoId = value
        End Set
    End Property

    Public Property PeroidId() As Integer
        Get
            Return intPeroidId
        End Get
        Set(ByVal value As Integer)
            intPeroidId = value
        End Set
    End Property
    Public Property DBName() As String
        Get
            Return strDBName
        End Get
        Set(ByVal value As String)
            strDBName = value
        End Set
    End Property
    Public Property GrpCompanyId() As Integer
        Get
            Return intGrpCompanyId
        End Get
        Set(ByVal value As Integer)
            intGrpCompanyId = value
        End Set
    End Property
    Public Property LoggedId() As Integer
        Get
            Return intLoggedId
        End Get
        Set(ByVal value As Integer)
            intLoggedId = value
        End Set
    End Property
    Public Property GPName() As String
        Get
            Return strgpname
        End Get
        Set(ByVal value As String)
            strgpname = value
        End Set
    End Property
    Public Property State() As String
        Get
            Return strState
        End Get
        Set(ByVal value As String)
            strState = value
        End Set
    End Property
    Public Property View() As String
        Get
            Return strView
        End Get
        Set(ByVal value As String)
            strView = value
        End Set
    End Property
#End Region


#Region "Functions"

    ''' <summary>
    ''' Only the database name and View are sent, so this call does not depend on company or period
    ''' being set.
    ''' </summary>
    Function fnGetColumnsforMasterdetail() As DataTable
        With clsDataLayer
            .DBName = strDBName
            .View = strView
            Return .fnGetColumnsforMasterdetail()
        End With
    End Function

    Public Function fnGetDataForCombos() As DataSet
        With clsDataLayer
            .DBName = strDBName
            .LoggedCompanyId = intCoId
            Return .fnGetAllCombosData
        End With
    End Function

    ''' <summary>
    ''' The company id goes out as LoggedCompanyId here, while other functions send the same intCoId
    ''' as LoggedInCompanyId or CompanyId, matching the property each data layer call reads.
    ''' </summary>
    Public Function fnShowDetailsForMasterDetailsEdit() As DataSet
        With clsDataLayer
            .LoggedCompanyId = intCoId
            .LoggedPeriodId = intPeroidId
            .Type = strType
            .GPName = strgpname
            .DBName = strDBName
            Return .fnShowDetailsForMasterDetailsEdit
        End With
    End Function

    Public Function fnGetaxAcForAcc_Dtl() As DataTable
        With clsDataLayer
            .DBName = strDBName
            .LoggedInCompanyId = intCoId
            Return .fnGetTaxAccountforAcc_Dtl()
        End With
    End Function

    ''' <summary>
    ''' Table must hold the rows to save before this is called. It goes to the data layer together
    ''' with LoggedId, Type, company and group company, and the Boolean result is returned as is.
    ''' </summary>
    Public Function fnSaveDetailsForMasterDetailsEdit() As Boolean
        With clsDataLayer
            .EntryTable = dtTable
            .DBName = strDBName
            .LoggedId = intLoggedId
            .Type = strType
            .CompanyId = intCoId
            .GrpCompanyId = intGrpCompanyId
            Return .fnSaveDetailsForMasterDetailsEdit()
        End With
    End Function

    ''' <summary>
    ''' Sends only the database name and State, so the check does not depend on the company
    ''' settings.
    ''' </summary>
    Public Function fnCheckForState() As Boolean
        With clsDataLayer
            .DBName = strDBName
            .State = strState
            Return .fnCheckForState
        End With
    End Function

    ''' <summary>
    ''' Criteria is forwarded with the company id. The filter text is passed as given, with no
    ''' checks at this layer.
    ''' </summary>
    Public Function fnSelectMasterForMasterDetailsEditForSelectedCol() As DataTable
        With clsDataLayer
            .DBName = strDBName
            .LoggedInCompanyId = intCoId
            .Criteria = strCriteria
            Return .fnSelectMasterForMasterDetailsEditForSelectedCol()
        End With
    End Function

    Public Function fnGetPartyHeadForaccount_Dtl() As DataTable
        With clsDataLayer
            .DBName = strDBName
            .LoggedCompanyId = intCoId
            Return .fnGetPartyHeadForaccount_Dtl()
        End With
    End Function

#End Region


End Class
