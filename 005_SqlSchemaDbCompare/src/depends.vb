' Describes one object that a function, procedure or view depends on, and reads such rows from SQL
' Server's sysdepends and sysobjects catalog views. GetValues fetches the dependencies of one
' object and turns them into a name-keyed Hashtable through FillData. GetValuesdT fetches every
' dependency row in the database at once, for loaders that share it. Only scalar functions (FN),
' procedures (P) and views (V) are returned as dependencies; on failure the error is logged and
' Nothing is returned.
Imports System.Data
Imports System.Data.SqlClient
Imports libDAAB

Public Class depends
    Private _strSql As String
    Private _Id As Integer
    Private _Name As String
    Private _type As ObjectType

    Public Property [Id]() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Public Property [Name]() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property [Type]() As ObjectType
        Get
            Return _type
        End Get
        Set(ByVal value As ObjectType)
            _type = value
        End Set
    End Property

    Public Function Compare(ByVal _depends As depends) As Boolean
        ' True only when id, name and type all match. And evaluates all three comparisons.
        Return _Id = _depends.Id And _Name = _depends.Name And _type = _depends.Type
    End Function

    Public Function GetValues(ByVal parentId As Integer, ByVal conn As SqlConnection) As Hashtable
        Try


            Dim _dtHash As New Hashtable
            Dim _ds As New DataSet
            StandardFunction.fnSetConnection(conn)
            ' In sysdepends, rows with id = parent hold the objects that parent uses in depid. The
            ' query returns those objects' id as depid, so FillData reads the same column here as
            ' for GetValuesdT.
            _strSql = "select id as depid,name,xtype from sysobjects where id in (select depid from sysdepends where id = @parentId)and xtype in ('FN','P','V')"
            Dim p As New SqlParameter("@parentId", SqlDbType.Int)
            p.Value = parentId

            'Fill Data in Dataset using comand.
            _ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql, New SqlParameter(0) {p})

            'if ds Empty than return null
            If _ds Is Nothing Then
                Return Nothing
            End If

            ' No dependencies gives Nothing rather than an empty Hashtable, so callers must test
            ' for Nothing.
            If _ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If

            _dtHash = FillData(_ds.Tables(0))

            Return _dtHash
        Catch ex As Exception
            'Useful write to console for debug
            Log.write(ex.Message)
            Return Nothing
        Finally
            ' Closes the caller's connection on every path, including after a successful read.
            conn.Close()
        End Try
    End Function

    Public Function GetValuesdT(ByVal conn As SqlConnection) As DataTable
        Try
            Dim _dtHash As New Hashtable
            Dim _ds As New DataSet
            StandardFunction.fnSetConnection(conn)
            ' DISTINCT applies to the whole row, despite the parentheses around sd.id. Each row
            ' pairs a dependent object (id), of any type, with a function, procedure or view it
            ' uses (depid, name, xtype).
            _strSql = "select Distinct (sd.id),sd.depid,so.name,so.xtype  from sysdepends sd  inner join sysobjects so on " & ControlChars.Tab & "sd.depid = so.id where sd.depid in (select id from sysobjects where xtype in ('FN','P','V'))"
            'Fill Data in Dataset using comand.
            _ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If _ds Is Nothing Then
                Return Nothing
            End If
            Return _ds.Tables(0)
        Catch ex As Exception
            'Useful write to console for debug
            Log.write(ex.Message)
            Return Nothing
        Finally
            conn.Close()
        End Try
    End Function

    Public Function FillData(ByVal _Tempdt As DataTable) As Hashtable
        Dim _objdt As New Hashtable
        For i As Integer = 0 To _Tempdt.Rows.Count - 1
            Dim _objdepends As New depends

            ' A missing depid becomes -1 and a missing name becomes an empty string. An xtype
            ' other than fn, v or p leaves Type at its default.
            If Not IsDBNull(_Tempdt.Rows(i)("depid")) Then
                _objdepends.Id = Convert.ToInt32(_Tempdt.Rows(i)("depid"))
            Else
                _objdepends.Id = -1
            End If

            If Not IsDBNull(_Tempdt.Rows(i)("name")) Then
                _objdepends.Name = Convert.ToString(_Tempdt.Rows(i)("name"))
            Else
                _objdepends.Name = ""
            End If

            Dim temptype As String = ""
            If Not IsDBNull(_Tempdt.Rows(i)("xtype")) Then
                temptype = Convert.ToString(_Tempdt.Rows(i)("xtype"))
            End If
            Select Case temptype.Trim().ToLower()
                Case "fn"
                    _objdepends.Type = ObjectType.Functions
                Case "v"
                    _objdepends.Type = ObjectType.view
                Case "p"
                    _objdepends.Type = ObjectType.StoredProcedure
            End Select

            ' Keyed by name, and Hashtable.Add throws on a repeated key, for example two rows with
            ' the same name or two with no name (both ''). When FillData is called from GetValues,
            ' that exception is caught there and logged, and Nothing is returned.
            _objdt.Add(_objdepends.Name, _objdepends)
        Next
        Return _objdt
    End Function

End Class
