' Loads the scalar user functions (sysobjects xtype 'FN', category 0) of a SQL Server database
' into a Hashtable keyed by name, each entry a Functions object carrying id, name, optional body
' text and dependencies. GetValues picks a query with or without the syscomments text, runs it
' through SqlHelper and hands the rows to FillData. FillData attaches to each object the rows of
' the caller's dtdepends table that have its id, built by depends.FillData, and joins split text
' chunks under one name. ToTable flattens such a Hashtable back into an id/name/value DataTable.
Imports libDAAB
Imports System.Data.SqlClient
Public Class Functions
    Private _strSql As String
    Private _Id As Integer
    Private _Name As String
    Private _Value As String
    ''' <summary>
    ''' Dependency map that depends.FillData builds from the dtdepends rows whose id equals this
    ''' object's id.
    ''' </summary>
    Private _depends As Hashtable

    Sub New()

    End Sub

    Public Sub New(ByVal id As Integer, ByVal Name As String, Optional ByVal Value As String = "")
        Me._Id = id
        Me._Name = Name
        Me._Value = Value
    End Sub

    Public Property Id() As Integer
        Get
            Return _Id

        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _Name

        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return _Value

        End Get
        Set(ByVal value As String)
            _Value = value
        End Set
    End Property

#Region "Function"
    Public Property Depends() As Hashtable
        Get
            Return _depends
        End Get
        Set(ByVal value As Hashtable)
            _depends = value
        End Set
    End Property

    'Compare Functions objects
    Public Function Compare(ByVal _Function As Functions) As Boolean

        ' Equality looks only at Id and Name, so two functions with different bodies or
        ' dependencies compare equal.
        Return Me._Id = _Function.Id And Me._Name = _Function.Name
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty Hashtable, when the query yields no dataset or no rows. Any
    ''' exception is rethrown as a plain Exception with "From Functions" appended, and the Finally
    ''' block closes the connection on every path.
    ''' </summary>
    Public Function GetValues(ByVal conn As SqlConnection, ByVal readText As Boolean, ByVal dtdepends As DataTable)
        Try
            Dim _Functions As Hashtable = New Hashtable
            Dim DtFunctions As DataSet = New DataSet()
            fnSetConnection(conn)
            If readText = True Then

                ' Each syscomments row holds one chunk of an object's text. Ordering by id and
                ' then colid delivers a function's chunks consecutively and in sequence, which
                ' FillData relies on when it concatenates them.
                _strSql = "SELECT so.id,so.name,sc.text from sysobjects so 	INNER JOIN syscomments sc ON so.id = sc.id  WHERE so.xtype='FN' AND so.category=0 ORDER BY so.id, sc.colid"
            Else
                _strSql = "SELECT so.id,so.name from sysobjects so 	WHERE so.xtype='FN' AND so.category=0"
            End If
            DtFunctions = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If DtFunctions Is Nothing Then
                Return Nothing
            End If
            If DtFunctions.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If
            _Functions = FillData(DtFunctions.Tables(0), conn, readText, dtdepends)
            Return _Functions
        Catch ex As Exception
            Throw New Exception(ex.Message & "From Functions")
        Finally
            conn.Close()
        End Try
    End Function

    Private Function FillData(ByVal _Tempdt As DataTable, ByVal conn As SqlConnection, ByVal ReadText As Boolean, ByVal dtdepends As DataTable) As Hashtable
        Dim _Functions As New Hashtable
        For I As Integer = 0 To _Tempdt.Rows.Count - 1 Step 1
            Dim fn As New Functions
            If IsDBNull(_Tempdt.Rows(I).Item("id")) = False Then
                fn.Id = _Tempdt.Rows(I).Item("id")
            Else
                fn.Id = -1

            End If
            If IsDBNull(_Tempdt.Rows(I).Item("name")) = False Then
                fn.Name = _Tempdt.Rows(I).Item("name")
            Else
                fn.Name = ""
            End If
            If ReadText = True Then
                If IsDBNull(_Tempdt.Rows(I).Item("text")) = False Then
                    fn.Value = _Tempdt.Rows(I).Item("text")
                Else
                    fn.Value = ""
                End If
            Else
                fn.Value = ""
            End If
            Dim _depends As depends
            ' The filter is never cleared here, so dtdepends.DefaultView stays filtered to the
            ' last function's id after FillData returns. A row with a null id gets Id -1 and so
            ' filters on id=-1.
            dtdepends.DefaultView.RowFilter = "id=" & fn.Id
            _depends = New depends
            fn.Depends = _depends.FillData(dtdepends.DefaultView.ToTable())
            ' A repeated name is a further text chunk and is appended to the first entry's Value:
            ' chunks "CREATE FUNCTION f" and " RETURNS int" become one Value. The first row's Id
            ' and Depends are kept, and the later row's Depends is dropped.
            If _Functions.Contains(fn.Name) = False Then
                _Functions.Add(fn.Name, fn)
            Else
                Dim _Functiontmp As New Functions
                _Functiontmp = _Functions(fn.Name)
                _Functiontmp.Value += fn.Value
                _Functions(_Functiontmp.Name) = _Functiontmp

            End If
        Next
        Return _Functions
    End Function

    ''' <summary>
    ''' Columns are id, name and value. Row order follows Hashtable enumeration, not query order,
    ''' and Depends is not carried over.
    ''' </summary>
    Public Shared Function ToTable(ByVal h As Hashtable)
        Dim _Functions As New DataTable
        _Functions.Columns.Add("id", GetType(Integer))
        _Functions.Columns.Add("name", GetType(String))
        _Functions.Columns.Add("value", GetType(String))
        For Each fn As Functions In h.Values
            Dim dr As DataRow
            dr = _Functions.NewRow()
            dr("id") = fn._Id
            dr("name") = fn._Name
            dr("value") = fn._Value
            _Functions.Rows.Add(dr)
        Next
        Return _Functions
    End Function
#End Region
End Class
