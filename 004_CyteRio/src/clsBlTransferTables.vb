' Moves master table rows from one database to another through a SQL data layer bound at
' construction. Callers set source and destination databases plus column and company settings,
' then use the fnGet methods to read database names, master tables, company ids and rows to insert
' or update. The edited table is then passed through UpdateMasterTbl to fnUpdateMasterTable,
' fnInsertMasterTable or fnInsertMasterTableNew. The read methods return Nothing on any exception.
' The three write methods do not catch; once the data layer returns, they copy its Message back
' onto this object, and fnInsertMasterTableNew also copies its TrfIndex.
Imports SolleTix.Galnelin.DataLayer

Public Class clsBlTransferTables
    ''' <summary>
    ''' Created in the constructor from the database name passed to New, with the SQL database type,
    ''' and shared by every method.
    ''' </summary>
    Private Dl As clsDataLayer

    Private dtMasterTables As DataTable
    Private strfromdb As String
    Private strtodb As String
    Private strcoln As String
    Private strsetCol As String
    Private dtUpdatemastertbl As DataTable
    Private strpid As String
    Private strcri1 As String
    Private strcri2 As String
    ''' <summary>
    ''' Filled from the data layer after each write method returns, so a value set directly is
    ''' overwritten by the next write.
    ''' </summary>
    Private StrMsg As String
    ''' <summary>
    ''' Sent to the data layer as Colname, not under its own name.
    ''' </summary>
    Private strfieldname As String
    Private strtypecode As String
    Private strcoid As String
    ''' <summary>
    ''' Sent as IsCompany by both insert methods.
    ''' </summary>
    Private blnisCompany As Boolean
    Private intCompanyId As Integer
    Private strcompanydb As String
    Private strFinalCriteria As String
    Private strTblName As String
    ''' <summary>
    ''' Sent as IsCompanyId by fnGetMasterTableForInsertNew and fnGetAcMasterOnTrfToCheck.
    ''' </summary>
    Private blnIsCompanyId As Boolean
    ''' <summary>
    ''' Copied back from the data layer after fnInsertMasterTableNew; none of the methods here send
    ''' it to the data layer.
    ''' </summary>
    Private intTrfIndex As Integer
    Private strComName As String
    Private strComShortName As String

    Public Property MasterTables() As DataTable
        Get
            Return dtMasterTables
        End Get
        Set(ByVal value As DataTable)
            dtMasterTables = value
        End Set
    End Property
    Public Property FromDB() As String
        Get
            Return strfromdb
        End Get
        Set(ByVal value As String)
            strfromdb = value
        End Set
    End Property

    Public Property ToDb() As String
        Get
            Return strtodb
        End Get
        Set(ByVal value As String)
            strtodb = value
        End Set
    End Property
    Public Property ColN() As String
        Get
            Return strcoln
        End Get
        Set(ByVal value As String)
            strcoln = value
        End Set
    End Property

    Public Property SetCol() As String
        Get
            Return strsetCol
        End Get
        Set(ByVal value As String)
            strsetCol = value
        End Set
    End Property
    Public Property UpdateMasterTbl() As DataTable
        Get
            Return dtUpdatemastertbl
        End Get
        Set(ByVal value As DataTable)
            dtUpdatemastertbl = value
        End Set
    End Property
    Public Property Pid() As String
        Get
            Return strpid
        End Get
        Set(ByVal value As String)
            strpid = value
        End Set
    End Property
    Public Property Cri1() As String
        Get
            Return strcri1
        End Get
        Set(ByVal value As String)
            strcri1 = value
        End Set
    End Property

    Public Property Cri2() As String
        Get
            Return strcri2
        End Get
        Set(ByVal value As String)
            strcri2 = value
        End Set
    End Property
    Public Property Message() As String
        Get
            Return StrMsg
        End Get
        Set(ByVal value As String)
            StrMsg = value
        End Set
    End Property

    Public Property Fieldname() As String
        Get
            Return strfieldname
        End Get
        Set(ByVal value As String)
            strfieldname = value
        End Set
    End Property
    Public Property TypeCode() As String
        Get
            Return strtypecode
        End Get
        Set(ByVal value As String)
            strtypecode = value
        End Set
    End Property

    Public Property Coidfortrnf() As String
        Get
            Return strcoid
        End Get
        Set(ByVal value As String)
            strcoid = value
        End Set
    End Property

    Public Property IsCompany() As Boolean
        Get
            Return blnisCompany
        End Get
        Set(ByVal value As Boolean)
            blnisCompany = value
        End Set
    End Property

    Public Property CompanyId() As Integer
        Get
            Return intCompanyId
        End Get
        Set(ByVal value As Integer)
            intCompanyId = value
        End Set
    End Property
    Public Property companyDb() As String
        Get
            Return strcompanydb
        End Get
        Set(ByVal value As String)
            strcompanydb = value
        End Set
    End Property
    Public Property FinalCriteria() As String
        Get
            Return strFinalCriteria
        End Get
        Set(ByVal value As String)
            strFinalCriteria = value
        End Set
    End Property
    Public Property TblName() As String
        Get
            Return strTblName
        End Get
        Set(ByVal value As String)
            strTblName = value
        End Set
    End Property
    Public Property IsCompanyId() As Boolean
        Get
            Return blnIsCompanyId
        End Get
        Set(ByVal value As Boolean)
            blnIsCompanyId = value
        End Set
    End Property
    Public Property TrfIndex() As Integer
        Get
            Return intTrfIndex
        End Get
        Set(ByVal value As Integer)
            intTrfIndex = value
        End Set
    End Property
    Public Property ComName() As String
        Get
            Return strComName
        End Get
        Set(ByVal value As String)
            strComName = value
        End Set
    End Property
    Public Property ComShortName() As String
        Get
            Return strComShortName
        End Get
        Set(ByVal value As String)
            strComShortName = value
        End Set
    End Property


    ''' <summary>
    ''' Pushes no parameters before calling; any exception becomes Nothing.
    ''' </summary>
    Public Function fnGetMasterTable() As DataTable
        Try
            With Dl
                Return .fnGetMasterTable()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends FromDB, ToDb and ColN, so all three must be set first; ColN is read only by this
    ''' method.
    ''' </summary>
    Public Function fnGetMasterTableForUpdate() As DataTable
        Try
            With Dl
                .FromDB = strfromdb
                .ToDb = strtodb
                .ColN = strcoln
                Return .fnGetMasterTableForUpdate()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fnFillDatabaseName() As DataTable
        Try
            With Dl
                Return .fnFillDatabaseName()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sends Fieldname as Colname and Coidfortrnf with both database names;
    ''' fnGetMasterTableForInsertNew below makes the same call plus the IsCompanyId flag.
    ''' </summary>
    Public Function fnGetMasterTableForInsert() As DataTable
        Try
            With Dl
                .FromDB = strfromdb
                .ToDb = strtodb
                .Colname = strfieldname
                .Coidfortrnf = strcoid
                Return .fnGetMasterTableForInsert()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fnGetMasterTableForInsertNew() As DataTable
        Try
            With Dl
                .FromDB = strfromdb
                .ToDb = strtodb
                .Colname = strfieldname
                .Coidfortrnf = strcoid
                .IsCompanyId = blnIsCompanyId
                Return .fnGetMasterTableForInsertNew()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Adds CompanyId to the fnGetMasterTableForInsertNew inputs and returns a DataSet instead of a
    ''' single table.
    ''' </summary>
    Public Function fnGetAcMasterOnTrfToCheck() As DataSet
        Try
            With Dl
                .FromDB = strfromdb
                .ToDb = strtodb
                .Colname = strfieldname
                .Coidfortrnf = strcoid
                .IsCompanyId = blnIsCompanyId
                .CompanyId = intCompanyId
                Return .fnGetAcMasterOnTrfToCheck()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The result is set by assigning the function name, so the data layer's Boolean is returned
    ''' after Message is copied; if the data layer throws, the exception propagates and Message
    ''' keeps its earlier value.
    ''' </summary>
    Public Function fnUpdateMasterTable() As Boolean
        With Dl
            .UpdateMasterTbl = dtUpdatemastertbl
            fnUpdateMasterTable = .fnUpdateMasterTable()
            StrMsg = .Message
        End With
    End Function
    ''' <summary>
    ''' Besides the edited table, sends companyDb, IsCompany and TblName (as TableName), all of
    ''' which the caller must set first.
    ''' </summary>
    Public Function fnInsertMasterTable() As Boolean
        With Dl
            .UpdateMasterTbl = dtUpdatemastertbl
            .companyDb = strcompanydb
            .IsCompany = blnisCompany
            .TableName = strTblName
            fnInsertMasterTable = .fnInsertMasterTable()
            StrMsg = .Message
        End With
    End Function

    ''' <summary>
    ''' Same inputs as fnInsertMasterTable; TrfIndex is also read back, so callers can read it from
    ''' this object afterwards.
    ''' </summary>
    Public Function fnInsertMasterTableNew() As Boolean
        With Dl
            .UpdateMasterTbl = dtUpdatemastertbl
            .companyDb = strcompanydb
            .IsCompany = blnisCompany
            .TableName = strTblName
            fnInsertMasterTableNew = .fnInsertMasterTableNew()
            StrMsg = .Message
            intTrfIndex = .TrfIndex
        End With
    End Function

    ''' <summary>
    ''' Needs only FromDB; fnGetCompanyIdForTransfer below looks up by ComShortName alone and does
    ''' not send ComName.
    ''' </summary>
    Public Function fnGetCoidforMasterTrf() As DataTable
        Try
            With Dl
                .FromDB = strfromdb
                Return .fnGetCoidforMasterTrf()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function fnGetCompanyIdForTransfer() As DataTable
        Try
            With Dl
                .ComShortName = strComShortName
                Return .fnGetCompanyIdForTransfer()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Needs only ToDb; like the other reads, a failure returns Nothing.
    ''' </summary>
    Public Function fnGetComidfrmDestDB() As DataTable
        Try
            With Dl
                .ToDb = strtodb
                Return .fnGetComidfrmDestDB()
            End With
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Binds the data layer to strdbname with the SQL type; FromDB and ToDb are separate inputs
    ''' sent on each call.
    ''' </summary>
    Public Sub New(ByVal strdbname As String)
        MyBase.New()
        Dl = New clsDataLayer(strdbname, clsDataLayer.DataBaseType.Sql)
    End Sub
   
End Class
