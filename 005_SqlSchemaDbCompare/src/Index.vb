' Reads index key columns from the sysindexkeys, sysindexes, sysobjects and syscolumns system
' tables and turns them into Index objects, one per index name, whose ColName holds the key
' columns joined by commas. GetValues loads the indexes of one table and passes the rows through
' FillData. GetValuesDt returns the same rows for every table as a raw DataTable, and since
' FillData is public such a table can be grouped the same way. AddIndex and dropIndex render a
' CREATE INDEX or DROP INDEX statement from one object's fields. Both return an empty string when
' the supplied Constraints has no Index collection or Find returns a primary key or unique
' constraint of the same name.
Imports libDAAB
Imports System.Data.SqlClient
Imports System.Text
Public Class Index
    Private _strSql As String
    Private _id As Integer
    Private _name As String
    Private _colname As String
    Private _colid As Integer
    Private _indid As Integer
    ''' <summary>
    ''' Set only by FillData, from indid.
    ''' </summary>
    Private _type As String
    Private _tableName As String
    ''' <summary>
    ''' The column's position within the index key, as read from sysindexkeys.
    ''' </summary>
    Private _keyno As Integer
    Public Property ID() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Public Property ColName() As String
        Get
            Return _colname
        End Get
        Set(ByVal value As String)
            _colname = value
        End Set
    End Property
    Public Property ColID() As Integer
        Get
            Return _colid
        End Get
        Set(ByVal value As Integer)
            _colid = value
        End Set
    End Property
    Public Property IndexId() As Integer
        Get
            Return _indid
        End Get
        Set(ByVal value As Integer)
            _indid = value
        End Set
    End Property
    Public Property IndexType() As String
        Get
            Return _type
        End Get
        Set(ByVal value As String)
            _type = value
        End Set
    End Property
    Public Property TableName() As String
        Get
            Return _tableName
        End Get
        Set(ByVal value As String)
            _tableName = value
        End Set
    End Property
    Public Property Keyno() As Integer
        Get
            Return _keyno
        End Get
        Set(ByVal value As Integer)
            _keyno = value
        End Set
    End Property


    ''' <summary>
    ''' Returns the indexes of the table whose object id is ParentId, or Nothing when no rows come
    ''' back. Failures are rethrown with "From ConstraintForeignkeys" appended, and the Finally
    ''' block closes the connection on every path.
    ''' </summary>
    Public Function GetValues(ByVal ParentId As Integer, ByVal conn As SqlConnection) As List(Of Index)
        Try
            Dim _Index As List(Of Index) = New List(Of Index)
            Dim DtIndex As DataSet = New DataSet()
            fnSetConnection(conn)

            ' ParentId is joined directly into the SQL text, and each column name comes from a
            ' correlated subquery on syscolumns. Sorting by indid and then keyno delivers each
            ' index's key columns together and in key order, which gives ColName its column order
            ' in FillData.
            _strSql = "select si.id ,si.name,sis.indid,sis.colid,sis.keyno,so.name as tablename" _
                       & ",(select [name] as colName from syscolumns where id =sis.id and colid=sis.Colid )as colName  from  " _
                       & " sysindexkeys sis left outer JOIN sysindexes  si on sis.id = si.id and sis.indid =si.indid " _
                       & "inner join sysobjects so on sis.id =so.id  " _
                       & "where si.id =" & ParentId & " order by sis.indid, sis.keyno"

            DtIndex = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If DtIndex Is Nothing Then
                Return Nothing
            End If
            If DtIndex.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If
            _Index = FillData(DtIndex.Tables(0))
            Return _Index
        Catch ex As Exception
            Throw New Exception(ex.Message & "From ConstraintForeignkeys")
        Finally
            conn.Close()

        End Try
    End Function

    ''' <summary>
    ''' Runs the same query with no table filter and no ordering and returns the rows ungrouped. An
    ''' empty result comes back as an empty table rather than Nothing.
    ''' </summary>
    Public Function GetValuesDt(ByVal conn As SqlConnection) As DataTable
        Try
            Dim DtIndex As DataSet = New DataSet()
            fnSetConnection(conn)

            _strSql = "select si.id ,si.name,sis.indid,sis.colid,sis.keyno,so.name as tablename" _
                       & ",(select [name] as colName from syscolumns where id =sis.id and colid=sis.Colid )as colName  from  " _
                       & " sysindexkeys sis left outer JOIN sysindexes  si on sis.id = si.id and sis.indid =si.indid " _
                       & "inner join sysobjects so on sis.id =so.id  "


            DtIndex = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If DtIndex Is Nothing Then
                Return Nothing
            End If

            Return DtIndex.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message & "From ConstraintForeignkeys")
        Finally
            conn.Close()

        End Try
    End Function
    ''' <summary>
    ''' Rows are grouped by index name only. Rows from different tables that share an index name
    ''' therefore collapse into one Index, which keeps the first row's ID, table, indid, keyno and
    ''' type.
    ''' </summary>
    Public Function FillData(ByVal _Tempdt As DataTable) As List(Of Index)
        Dim _Indexes As New List(Of Index)
        Dim hsIndex As New Hashtable
        For I As Integer = 0 To _Tempdt.Rows.Count - 1 Step 1
            Dim _Index As New Index
            ' Null numeric columns fall back to -1 and null text columns to "". All rows with a
            ' null index name therefore group under the empty name.
            If IsDBNull(_Tempdt.Rows(I).Item("id")) = False Then
                _Index.ID = _Tempdt.Rows(I).Item("id")
            Else
                _Index.ID = -1

            End If

            If IsDBNull(_Tempdt.Rows(I).Item("colname")) = False Then
                _Index.ColName = _Tempdt.Rows(I).Item("colname")
            Else
                _Index.ColName = ""
            End If
            If IsDBNull(_Tempdt.Rows(I).Item("indid")) = False Then
                _Index.IndexId = _Tempdt.Rows(I).Item("indid")
            Else
                _Index.IndexId = -1
            End If
            If IsDBNull(_Tempdt.Rows(I).Item("colid")) = False Then
                _Index.ColID = _Tempdt.Rows(I).Item("colid")
            Else
                _Index.ColID = -1
            End If
            If IsDBNull(_Tempdt.Rows(I).Item("keyno")) = False Then
                _Index.Keyno = _Tempdt.Rows(I).Item("keyno")
            Else
                _Index.Keyno = -1

            End If
            If IsDBNull(_Tempdt.Rows(I).Item("name")) = False Then
                _Index.Name = _Tempdt.Rows(I).Item("name")
            Else
                _Index.Name = ""
            End If
            If IsDBNull(_Tempdt.Rows(I).Item("tablename")) = False Then
                _Index.TableName = _Tempdt.Rows(I).Item("tablename")
            Else
                _Index.TableName = ""
            End If
            ' indid 1 is the clustered index, and higher ids are nonclustered. For indid 0 or -1,
            ' IndexType stays Nothing, which AddIndex scripts the same way as nonclustered.
            If _Index.IndexId = 1 Then
                _Index.IndexType = "CLUSTERED"
            ElseIf _Index.IndexId > 1 Then
                _Index.IndexType = "NONCLUSTERED"
            End If
            ' A Hashtable lookup of a missing key yields Nothing, which marks the first row seen
            ' for this name.
            If hsIndex(_Index.Name) Is Nothing Then
                hsIndex.Add(_Index.Name, _Index)
            Else
                Dim _Indextmp As Index
                _Indextmp = hsIndex(_Index.Name)
                ' A column is appended only when it is not already in the list. Rows for a, b, a
                ' give "a,b". The order is the order the rows are read in, which the query sorts by
                ' keyno.
                Dim strcolnames() As String = _Indextmp.ColName.Split(",")
                Dim flag As Boolean = True
                For x As Integer = 0 To strcolnames.Length - 1 Step 1
                    If strcolnames(x) = _Index.ColName Then
                        flag = False
                    End If
                Next
                If flag = True Then
                    Dim _IndexExisting As Index
                    _IndexExisting = hsIndex(_Index.Name)
                    _IndexExisting.ColName += "," & _Index.ColName
                End If

            End If

        Next
        ' The output follows Hashtable enumeration order, not indid order.
        For Each idx As Index In hsIndex.Values
            _Indexes.Add(idx)
        Next
        Return _Indexes
    End Function
    ''' <summary>
    ''' Builds the script from this instance's fields. For example, name IX_a, table t, columns a,b
    ''' and type CLUSTERED give "CREATE CLUSTERED Index [IX_a] ON t (a,b)" plus a CRLF.
    ''' </summary>
    Public Function AddIndex(ByVal _Constraints As Constraints) As String
        Dim _StrScript As New StringBuilder
        If _Constraints.Index Is Nothing Then
            Return ""
        End If
        If _Constraints.Find(_name, ObjectType.PK) IsNot Nothing Then
            Return ""
        End If
        If _Constraints.Find(_name, ObjectType.UQ) IsNot Nothing Then
            Return ""
        End If

        _StrScript.Append("CREATE")
        _StrScript.Append(space)

        If _type = "CLUSTERED" Then
            _StrScript.Append("CLUSTERED")
            _StrScript.Append(space)
        End If
        _StrScript.Append("Index")
        _StrScript.Append(space)
        _StrScript.Append(StandardFunction.box(Me._name))
        _StrScript.Append(space)
        _StrScript.Append("ON")
        _StrScript.Append(space)
        _StrScript.Append(_tableName)
        _StrScript.Append(space)
        ' ColName is the comma list that FillData built, so it becomes the column list inside the
        ' parentheses.
        _StrScript.Append(StandardFunction.round(_colname))
        _StrScript.Append(vbCrLf)
        Return _StrScript.ToString()
    End Function

    ''' <summary>
    ''' Skips the same cases as AddIndex. IX_a on table t gives "DROP INDEX IX_a ON t", with neither
    ''' name bracketed.
    ''' </summary>
    Public Function dropIndex(ByVal _Constraints As Constraints) As String
        Dim _StrScript As New StringBuilder
        If _Constraints.Index Is Nothing Then
            Return ""
        End If
        If _Constraints.Find(_name, ObjectType.UQ) IsNot Nothing Then
            Return ""
        End If
        If _Constraints.Find(_name, ObjectType.PK) IsNot Nothing Then
            Return ""
        End If
        _StrScript.Append("DROP INDEX")
        _StrScript.Append(space)
        _StrScript.Append(Me._name)
        _StrScript.Append(space)
        _StrScript.Append("ON")
        _StrScript.Append(space)
        _StrScript.Append(_tableName)
        _StrScript.Append(vbCrLf)
        Return _StrScript.ToString()
    End Function

End Class
