' Imports accounts and groups into a SQL Server database through one data-layer object: it
' validates names, saves groups, imports account rows and drives a staged table import. State
' lives in private fields behind properties. Each method copies the fields it needs onto the
' data-layer instance and returns that instance's result unchanged, so callers must set the
' relevant properties first. Two company ids are kept apart. CoId feeds the validation, group and
' account-master import calls, while LoggedInCompanyId feeds the import-table account checks and
' saves.
Imports SolleTix.Galnelin.DataLayer
Public Class clsBLImportAccountMaster

#Region "Variables"
    ''' <summary>
    ''' Single data-layer instance that every method writes its parameters onto before calling it.
    ''' </summary>
    Private Dl As clsDataLayer
    Private intSGrpCoId As Integer
    Private intSCoId As Integer
    Private strUserId As String
    ''' <summary>
    ''' Public backing field for CoId, so other code can change the company id without going through
    ''' the property.
    ''' </summary>
    Public intCoId As Integer
    Private strGrpName As String
    Private strAcName As String
    Private dtAccountDetails As DataTable
    Private dtGroupDetails As DataTable
    Private intGrpCoId As Integer
    Private strTableName As String
    Private strForTempTable As String
    Private strQry1 As String
    ''' <summary>
    ''' Backing field for LoggedInCompanyId, kept separate from intCoId.
    ''' </summary>
    Private intCompanyId As Integer
    Private strColValMain As String
    Private strColValMaster As String
#End Region
#Region "Constructors"
    Public Sub New(ByVal strdbname As String)
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.SqlServer)
    End Sub
#End Region
#Region "Properties"
    Public Property SGrpCoId As Integer
        Get
            Return intSGrpCoId
        End Get
        Set(ByVal value As Integer)
            intSGrpCoId = value
        End Set
    End Property
    Public Property SCoId As Integer
        Get
            Return intSCoId
        End Get
        Set(ByVal value As Integer)
            intSCoId = value
        End Set
    End Property
    Public Property UserId As String
        Get
            Return strUserId
        End Get
        Set(ByVal value As String)
            strUserId = value
        End Set
    End Property
    Public Property CoId As Integer
        Get
            Return intCoId
        End Get
        Set(ByVal value As Integer)
            intCoId = value
        End Set
    End Property
    Public Property GrpName As String
        Get
            Return strGrpName
        End Get
        Set(ByVal value As String)
            strGrpName = value
        End Set
    End Property
    Public Property AccountName As String
        Get
            Return strAcName
        End Get
        Set(ByVal value As String)
            strAcName = value
        End Set
    End Property
    Public Property AccountDetails As DataTable
        Get
            Return dtAccountDetails
        End Get
        Set(ByVal value As DataTable)
            dtAccountDetails = value
        End Set
    End Property
    Public Property GroupDetails As DataTable
        Get
            Return dtGroupDetails
        End Get
        Set(ByVal value As DataTable)
            dtGroupDetails = value
        End Set
    End Property
    Public Property GrpCoId As Integer
        Get
            Return intGrpCoId
        End Get
        Set(ByVal value As Integer)
            intGrpCoId = value
        End Set
    End Property
    Public Property TableName As String
        Get
            Return strTableName
        End Get
        Set(ByVal value As String)
            strTableName = value
        End Set
    End Property
    ''' <summary>
    ''' Declared without a type, so the property is Object; storing the value into the String field
    ''' converts it implicitly.
    ''' </summary>
    Public Property ForTempTable
        Get
            Return strForTempTable
        End Get
        Set(ByVal value)
            strForTempTable = value
        End Set
    End Property
    Public Property Qry As String
        Get
            Return strQry1
        End Get
        Set(ByVal value As String)
            strQry1 = value
        End Set
    End Property
    Public Property LoggedInCompanyId As Integer
        Get
            Return intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
        End Set
    End Property
    Public Property ColValMain As String
        Get
            Return strColValMain
        End Get
        Set(ByVal value As String)
            strColValMain = value
        End Set
    End Property
    Public Property ColValMaster As String
        Get
            Return strColValMaster
        End Get
        Set(ByVal value As String)
            strColValMaster = value
        End Set
    End Property
#End Region

#Region "Functions/Methods"
    ''' <summary>
    ''' Needs no properties set.
    ''' </summary>
    Public Function fnFillPerson() As DataSet
        Return Dl.fnFillPerson()
    End Function
    Public Function fnFillAccountName() As DataTable
        Dl.CompanyId = intCoId
        Return Dl.fnFillAccountName()
    End Function
    ''' <summary>
    ''' Checks the account name within the company given by CoId.
    ''' </summary>
    Public Function fnValidateAccount() As DataTable
        Dl.CompanyId = intCoId
        Dl.Ac_Name = strAcName
        Return Dl.fnValidateAccount()
    End Function
    Public Function fnValidateGroup() As DataTable
        Dl.GrpName = strGrpName
        Dl.CompanyId = intCoId
        Return Dl.fnValidateGroup()
    End Function

    Public Function fnGetGroupDetails() As DataTable
        Dl.GrpName = strGrpName
        Dl.CompanyId = intCoId
        Return Dl.fnGetGroupDetails()
    End Function

    ''' <summary>
    ''' Needs AccountDetails, GroupDetails, CoId, UserId and GrpCoId set first; returns the data
    ''' layer's String result.
    ''' </summary>
    Public Function fnImportAccountMaster() As String
        Dl.AccountDetails = dtAccountDetails
        Dl.GroupDetails = dtGroupDetails
        Dl.CompanyId = intCoId
        Dl.UserId = strUserId
        Dl.GrpCoId = intGrpCoId
        Return Dl.fnImportAccountMaster()
    End Function

    ''' <summary>
    ''' Also copies SGrpCoId and SCoId, which no other method uses.
    ''' </summary>
    Public Function fnSaveGroup() As Boolean
        Dl.GroupDetails = dtGroupDetails
        Dl.SGrpCoId = intSGrpCoId
        Dl.SCoId = intSCoId
        Dl.CompanyId = intCoId
        Dl.UserId = strUserId
        Dl.GrpCoId = intGrpCoId
        Return Dl.fnSaveGroup()
    End Function

#Region "Import Table Functions"

    ''' <summary>
    ''' The table-import steps are keyed by TableName; this one returns the table's columns.
    ''' </summary>
    Public Function fnGetCOls() As DataTable
        Dim dsImprtTable As New DataSet
        Dl.TableName = strTableName
        Return Dl.fnGetCOls()
    End Function

    Public Function fnDropTable() As Boolean
        Dl.TableName = strTableName
        Return Dl.fnDropTable()
    End Function

    ''' <summary>
    ''' Passes ForTempTable along with TableName.
    ''' </summary>
    Public Function fnExcelImportNormalContinueStep1() As Boolean
        Dl.TableName = strTableName
        Dl.ForTempTable = strForTempTable
        Return Dl.fnExcelImportNormalContinueStep1()
    End Function

    ''' <summary>
    ''' Passes the Qry text to the data layer as it is.
    ''' </summary>
    Public Function fnExecuteQry() As Boolean
        Dl.Qry = strQry1
        Return Dl.fnExecuteQry()
    End Function

    ''' <summary>
    ''' Uses LoggedInCompanyId, not CoId, with AccountName.
    ''' </summary>
    Public Function fnValidateAccountInMaster() As DataTable
        Dim dsImprtTable As New DataSet
        Dl.CompanyId = intCompanyId
        Dl.Ac_Name = strAcName
        Return Dl.fnValidateAccountInMaster()
    End Function

    ''' <summary>
    ''' Uses LoggedInCompanyId with AccountName, TableName and ColValMain.
    ''' </summary>
    Public Function fnSaveImport_AccountDtl() As Boolean
        Dl.CompanyId = intCompanyId
        Dl.Ac_Name = strAcName
        Dl.TableName = strTableName
        Dl.ColValMain = strColValMain
        Return Dl.fnSaveImport_AccountDtl()
    End Function

    ''' <summary>
    ''' Master counterpart of the detail save: uses ColValMaster instead of ColValMain and also
    ''' copies UserId.
    ''' </summary>
    Public Function fnSaveImport_AccountMaster() As Boolean
        Dl.CompanyId = intCompanyId
        Dl.Ac_Name = strAcName
        Dl.TableName = strTableName
        Dl.ColValMaster = strColValMaster
        Dl.UserId = strUserId
        Return Dl.fnSaveImport_AccountMaster()
    End Function

    ''' <summary>
    ''' CoId is passed as LoggedCompanyId here, not as the CompanyId used by the validation methods.
    ''' </summary>
    Public Function fnGetGroupAndAccountTypeFromMaster() As DataSet
        Dim dt As New DataSet
        Dl.LoggedCompanyId = intCoId
        Return Dl.fnGetGroupAndAccountTypeFromMaster()
    End Function

    Public Function fnGetGroupAndAccountTypeFromAccountMaster() As DataTable
        Dim dt As New DataTable
        Dl.LoggedCompanyId = intCoId
        Dl.Ac_Name = strAcName
        Return Dl.fnGetGroupAndAccountTypeFromAccountMaster
    End Function

#End Region
#End Region
End Class
