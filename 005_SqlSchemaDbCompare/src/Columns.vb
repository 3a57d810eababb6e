''' <summary>
''' One column of a user table. An instance used as a loader (GetValuesDT, FillData) also keeps the
''' columns it last filled in column order, in SortedColumns.
''' </summary>
Public Class Columns
    Private _strSql As String
    Private _name As String
    Private _dataType As String
    Private _length As Integer = -1
    Private _scale As Integer
    Private _isIdentity As Boolean
    Private _allowNull As Boolean
    Private _sortedColumns As New List(Of Columns)

#Region "Public Properties"
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
    End Property

    Public ReadOnly Property DataType() As String
        Get
            Return _dataType
        End Get
    End Property

    ''' <summary>
    ''' Characters (bytes for varbinary) for the types that take a length, the precision for decimal
    ''' and numeric, 0 for (max), and -1 for a type that takes none.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get
            Return _length
        End Get
    End Property

    Public ReadOnly Property IsIdentity() As Boolean
        Get
            Return _isIdentity
        End Get
    End Property

    Public ReadOnly Property AllowNull() As Boolean
        Get
            Return _allowNull
        End Get
    End Property

    Public ReadOnly Property SortedColumns() As List(Of Columns)
        Get
            Return _sortedColumns
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Reads the columns of every user table at once; id is the table's object id, so callers split
    ''' the rows per table. length is the catalog's length in characters (-1 for max, null for a type
    ''' without one); prec and scale are read for decimal and numeric.
    ''' </summary>
    Public Function GetValuesDT(ByVal conn As SqlConnection) As DataTable
        Try
            Dim ds As New DataSet
            fnSetConnection(conn)
            _strSql = "select c.object_id as id, c.column_id as colid, c.name, ty.name as typename," + _
                " columnproperty(c.object_id, c.name, 'charmaxlen') as length," + _
                " c.precision as prec, c.scale, c.is_identity as isidentity, c.is_nullable as isnullable" + _
                " from sys.columns c inner join sys.tables t on t.object_id = c.object_id" + _
                " inner join sys.types ty on ty.user_type_id = c.user_type_id"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If ds Is Nothing Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message + "From Columns")
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' One Columns per row, keyed by name; SortedColumns gets the same columns in colid order. Null
    ''' strings become "" and null flags False. The catalog's -1 for (max) is kept as 0, since -1
    ''' here means no length.
    ''' </summary>
    Public Function FillData(ByVal _Tempdt As DataTable) As Hashtable
        Dim _hash As New Hashtable
        _sortedColumns = New List(Of Columns)
        For Each drv As DataRowView In New DataView(_Tempdt, "", "colid ASC", DataViewRowState.CurrentRows)
            Dim dr As DataRow = drv.Row
            Dim _Column As New Columns
            _Column._name = If(IsDBNull(dr.Item("name")), "", Convert.ToString(dr.Item("name")))
            _Column._dataType = If(IsDBNull(dr.Item("typename")), "", Convert.ToString(dr.Item("typename")))
            _Column._isIdentity = Not IsDBNull(dr.Item("isidentity")) AndAlso Convert.ToBoolean(dr.Item("isidentity"))
            _Column._allowNull = Not IsDBNull(dr.Item("isnullable")) AndAlso Convert.ToBoolean(dr.Item("isnullable"))
            If AllowScale(_Column._dataType) Then
                _Column._length = If(IsDBNull(dr.Item("prec")), -1, Convert.ToInt32(dr.Item("prec")))
                _Column._scale = If(IsDBNull(dr.Item("scale")), 0, Convert.ToInt32(dr.Item("scale")))
            ElseIf AllowLength(_Column._dataType) AndAlso Not IsDBNull(dr.Item("length")) Then
                _Column._length = Math.Max(Convert.ToInt32(dr.Item("length")), 0)
            End If
            _hash.Add(_Column._name, _Column)
            _sortedColumns.Add(_Column)
        Next
        Return _hash
    End Function

    ''' <summary>
    ''' The text after the type in a script: (50), (max), or (18,2) for decimal and numeric; "" when
    ''' the type takes no length.
    ''' </summary>
    Public Function AddLengeth() As String
        If _length = -1 OrElse Not AllowLength(_dataType) Then Return ""
        If AllowScale(_dataType) Then Return round(_length & "," & _scale)
        If _length = 0 Then Return round("max")
        Return round(_length.ToString())
    End Function

    ''' <summary>
    ''' False when the type, length, scale or nullability differ. Identity is not compared: ALTER
    ''' COLUMN cannot add or remove it.
    ''' </summary>
    Public Function Compare(ByVal _Column As Columns) As Boolean
        Return _name = _Column._name And _
        _dataType.ToLower() = _Column._dataType.ToLower() And _
        _length = _Column._length And _
        _scale = _Column._scale And _
        _allowNull = _Column._allowNull
    End Function

    ''' <summary>
    ''' drop: DROP COLUMN for this column. add and alter write the definition of Source (this column
    ''' when Source is Nothing). Defaults are not written inline, as getDiffScript adds every default
    ''' of the source afterwards; a NOT NULL column with a default is first added as NULL (add), its
    ''' nulls are set to the default, and then it is made NOT NULL, so a table with rows takes it.
    ''' </summary>
    Public Function GetAlterScript(ByVal TableName As String, ByVal Mode As ModType, ByVal DefaultConstraint As ConstraintsBase, ByVal Source As Columns) As String
        Dim col As Columns = If(Source Is Nothing, Me, Source)
        Dim alterTable As String = "ALTER TABLE " + box(TableName) + space
        If Mode = ModType.drop Then Return alterTable + "DROP COLUMN " + box(_name)

        Dim fill As Boolean = Not col._allowNull AndAlso DefaultConstraint IsNot Nothing
        Dim sb As New StringBuilder
        If Mode = ModType.add Then
            sb.Append(alterTable + "ADD " + col.Definition(col._allowNull Or fill, True))
            If Not fill Then Return sb.ToString
            ' A column added in a batch can only be named in a later one.
            sb.Append(vbCrLf + "GO" + vbCrLf)
        End If
        If fill Then
            sb.Append("UPDATE " + box(TableName) + " SET " + box(col._name) + " = " + DefaultConstraint.Text + _
                " WHERE " + box(col._name) + " IS NULL" + vbCrLf)
        End If
        sb.Append(alterTable + "ALTER COLUMN " + col.Definition(col._allowNull, False))
        Return sb.ToString
    End Function

    Private Function Definition(ByVal allowNull As Boolean, ByVal withIdentity As Boolean) As String
        Dim sb As New StringBuilder
        sb.Append(box(_name) + space + box(_dataType) + AddLengeth())
        If withIdentity AndAlso _isIdentity Then sb.Append(" IDENTITY (1,1)")
        sb.Append(If(allowNull, " NULL", " NOT NULL"))
        Return sb.ToString
    End Function
End Class
