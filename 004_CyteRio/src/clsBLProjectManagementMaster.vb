' Business-layer wrapper for project management master entries, each identified by a type and a
' name, and for saving cost-centre-to-job assignments. Each method writes DBName and only the
' inputs it needs onto one clsDataLayer object created in New, then returns the matching
' data-layer result. No method catches exceptions. Because the data-layer object is shared across
' calls, inputs not rewritten by a call keep values from earlier calls.
Imports System
Imports System.Data
Imports SolleTix.Galnelin.DataLayer

Public Class clsBLProjectManagementMaster

    '//---------------Declaration part of Class---------------
    Dim clsDataLayer As clsDataLayer

    Private strMasterType As String
    Private strMasterName As String
    Private strDBName As String
    ''' <summary>
    ''' Handed to the data layer as is by fnSaveCostCenterForJob. Its expected columns are whatever
    ''' that data-layer save reads.
    ''' </summary>
    Private dtCostCenterJob As DataTable

    '//---------------Property Part of Class---------------
    Public Property MasterType() As String
        Get
            Return Me.strMasterType
        End Get
        Set(ByVal value As String)
            Me.strMasterType = value
        End Set
    End Property

    Public Property MasterName() As String
        Get
            Return Me.strMasterName
        End Get
        Set(ByVal value As String)
            Me.strMasterName = value
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return Me.strDBName
        End Get
        Set(ByVal value As String)
            Me.strDBName = value
        End Set
    End Property

    Public Property CostCenterJob() As DataTable
        Get
            Return Me.dtCostCenterJob
        End Get
        Set(ByVal value As DataTable)
            Me.dtCostCenterJob = value
        End Set
    End Property

    '//---------------Methods Part of Class---------------
    Public Function fnSaveProjectManagementMaster() As Boolean
        Dim blnResult As Boolean = True
        With Me.clsDataLayer
            .DBName = Me.strDBName
            .MasterType = Me.strMasterType
            .MasterName = Me.strMasterName

            If Not .fnSaveProjectManagementMaster Then
                blnResult = False
            End If

        End With
        Return blnResult
    End Function

    ''' <summary>
    ''' Sends both type and name, the same pair that save uses to describe an entry.
    ''' </summary>
    Public Function fnDeleteProjectManagementMaster() As Boolean
        Dim blnResult As Boolean = True
        With Me.clsDataLayer
            .DBName = Me.strDBName
            .MasterType = Me.strMasterType
            .MasterName = Me.strMasterName

            If Not .fnDeleteProjectManagementMaster Then
                blnResult = False
            End If

        End With
        Return blnResult
    End Function

    Public Function fnGetAllProjectManagementMaster() As DataTable
        Dim dtbDataSource As New DataTable
        With Me.clsDataLayer
            .DBName = Me.strDBName
            dtbDataSource = .fnGetAllProjectManagementMaster()
        End With
        Return dtbDataSource
    End Function

    Public Function fnGetDataSourceForCostCenterJob() As DataTable
        Dim dtbDataSource As New DataTable
        With Me.clsDataLayer
            .DBName = Me.strDBName
            dtbDataSource = .fnGetDataSourceForCostCenterJob()
        End With
        Return dtbDataSource
    End Function

    Public Function fnSaveCostCenterForJob() As Boolean
        Dim blnResult As Boolean = True
        With Me.clsDataLayer
            .DBName = Me.strDBName
            .CostCenterJob = Me.dtCostCenterJob

            If Not .fnSaveCostCenterForJob Then
                blnResult = False
            End If
        End With
        Return blnResult
    End Function

    ''' <summary>
    ''' Sends only DBName and MasterName and returns the data layer's answer, True or False.
    ''' MasterType is not written here, so any type already on the shared object comes from an
    ''' earlier save or delete.
    ''' </summary>
    Public Function fnIsDuplicateMasterName() As Boolean
        Dim blnResult As Boolean = True
        With Me.clsDataLayer
            .DBName = Me.strDBName
            .MasterName = Me.strMasterName

            If Not .fnIsDuplicateMasterName Then
                blnResult = False
            End If
        End With
        Return blnResult
    End Function
    '//---------------- Constructor of Class---------------
    Public Sub New()
        ' Without this instance, every method's With block would fail with NullReferenceException
        ' on its first member access.
        Me.clsDataLayer = New clsDataLayer()
    End Sub

End Class
