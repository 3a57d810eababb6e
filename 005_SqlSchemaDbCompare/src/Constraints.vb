' Reads SQL Server constraint metadata from the legacy catalog views (sysconstraints,
' sysforeignkeys, sysobjects, syscolumns, syscomments), plus sys.foreign_keys for referential
' actions, and turns it into objects that can script themselves back as ALTER TABLE statements.
' Constraints is the per-table container, with separate lists for check, default, unique and
' primary key entries (ConstraintsBase), foreign keys (ConstraintForeignkeys) and indexes. It is
' filled in one of two ways. GetValues takes a parent object id and queries one table at a time.
' Alternatively, the GetValuesDt methods each run one database-wide query, and the resulting
' tables are handed to the public FillData overload. Each query method closes the connection it
' was given in its Finally block, whether it succeeds or fails.
Imports System.Data.SqlClient
Imports System.Text
Imports libDAAB
''' <summary>
''' Holds one foreign key constraint; after FillData, FColName and RColName hold comma-separated
''' column lists in key order, so a multi-column key is a single object.
''' </summary>
Public Class ConstraintForeignkeys
    ''' <summary>
    ''' Shared by GetValues and GetValuesDt; it holds the text of whichever query ran last.
    ''' </summary>
    Private _strSql As String

    ''' <summary>
    ''' Constraint object id (sysforeignkeys.constid), or -1 when the column was null.
    ''' </summary>
    Private _id As Integer
    Private _name As String
    ''' <summary>
    ''' Object id of the referencing table; the query resolves it to FTableName through sysobjects.
    ''' </summary>
    Private _fKeyID As Integer
    Private _fTableName As String
    ''' <summary>
    ''' Object id of the referenced table, resolved the same way to RTableName.
    ''' </summary>
    Private _rKeyID As Integer
    Private _rTableName As String
    ''' <summary>
    ''' Column id within the referencing table; together with FKeyID it identifies the syscolumns
    ''' row named in FColName.
    ''' </summary>
    Private _fKey As Integer
    Private _fColName As String
    ''' <summary>
    ''' Column id within the referenced table, paired with RKeyID to find RColName.
    ''' </summary>
    Private _rkey As Integer
    Private _rColName As String
    ''' <summary>
    ''' Position of this column within the key; FillData sorts on it when joining column names.
    ''' </summary>
    Private _keyno As Integer

    ''' <summary>
    ''' Referential action descriptions from sys.foreign_keys; FillData stores an empty string when
    ''' they are null, which addConstraints treats as "no clause".
    ''' </summary>
    Private _deleteAction As String
    Private _updateAction As String

    ''' <summary>
    ''' Compared with the upper-cased action text; an action equal to it is left out of the
    ''' generated script, since NO ACTION is the SQL Server default anyway.
    ''' </summary>
    Private _strNOAction = "NO_ACTION"

#Region "Public Properties"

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

    Public Property FKeyID() As Integer
        Get
            Return _fKeyID
        End Get
        Set(ByVal value As Integer)
            _fKeyID = value
        End Set
    End Property

    Public Property FTableName() As String
        Get
            Return _fTableName
        End Get
        Set(ByVal value As String)
            _fTableName = value
        End Set
    End Property

    Public Property RKeyID() As Integer
        Get
            Return _rKeyID
        End Get
        Set(ByVal value As Integer)
            _rKeyID = value
        End Set
    End Property

    Public Property RTableName() As String
        Get
            Return _rTableName
        End Get
        Set(ByVal value As String)
            _rTableName = value
        End Set
    End Property

    Public Property FKey() As Integer
        Get
            Return _fKey
        End Get
        Set(ByVal value As Integer)
            _fKey = value
        End Set
    End Property

    Public Property FColName() As String
        Get
            Return _fColName
        End Get
        Set(ByVal value As String)
            _fColName = value
        End Set
    End Property

    Public Property Rkey() As Integer
        Get
            Return _rkey
        End Get
        Set(ByVal value As Integer)
            _rkey = value
        End Set
    End Property

    Public Property RColName() As String
        Get
            Return _rColName
        End Get
        Set(ByVal value As String)
            _rColName = value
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

    Public Property UpdateAction() As String
        Get
            Return _updateAction
        End Get
        Set(ByVal value As String)
            _updateAction = value
        End Set
    End Property

    Public Property DeleteAction() As String
        Get
            Return _deleteAction
        End Get
        Set(ByVal value As String)
            _deleteAction = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Returns the foreign keys whose constraint object has parent_obj equal to ParentId, built
    ''' through FillData. It returns Nothing rather than an empty list when there are no rows.
    ''' Errors are rethrown as a new Exception with the class name appended to the message.
    ''' </summary>
    Public Function GetValues(ByVal ParentId As Integer, _
    ByVal conn As SqlConnection) As List(Of ConstraintForeignkeys)
        Try

            Dim _ForeignKeysLst As New List(Of ConstraintForeignkeys)
            Dim ds As New DataSet

            ' Must run before the query executes, because the connection is closed in Finally
            ' after every call.
            fnSetConnection(conn)

            ' Produces one row per key column: a two-column key yields two rows with the same
            ' name, which FillData merges. ParentId is an Integer, so only numeric text is spliced
            ' in.
            _strSql = "select sf.constid,sf.fKeyID,sf.keyno,sf.rKeyID,sf.fKey,sf.rKey,so.[name] ,so.xtype," & _
            "(select name from sysobjects where id = sf.fKeyID ) as fTableName," & _
            "(select name from sysobjects where id = sf.rKeyID ) as rTableName," & _
            "(select name from syscolumns where id =sf.fKeyID and colid = sf.fKey)as fColName ," & _
            "(select name from syscolumns where id =sf.rKeyID and colid = sf.rKey)as rColName " & _
            "from sysforeignkeys sf inner join  sysconstraints sc " & _
            "on sf.constid =sc.constid inner join Sysobjects  so " & _
            "on sc.constid  = so.id  where  so.parent_obj =" & ParentId & " and so.xtype ='F'"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            ' Callers must test for Nothing in both cases below, a missing dataset and an empty
            ' result.
            If ds Is Nothing Then Return Nothing
            If ds.Tables(0).Rows.Count = 0 Then Return Nothing
            _ForeignKeysLst = FillData(ds.Tables(0))
            Return _ForeignKeysLst
        Catch ex As Exception
            Throw New Exception(ex.Message + "From ConstraintForeignkeys")
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same foreign key query across the whole database, without a parent filter. It adds
    ''' parent_obj so rows can be split per table, and takes the delete and update action
    ''' descriptions from sys.foreign_keys via a left join, so a missing match gives nulls rather
    ''' than dropping the row.
    ''' </summary>
    Public Function GetValuesDt(ByVal conn As SqlConnection) As DataTable
        Dim ds As New DataSet
        Try
            fnSetConnection(conn)
            _strSql = "select so.parent_obj,sf.constid,sf.fKeyID,sf.keyno,sf.rKeyID,sf.fKey,sf.rKey,so.[name] ,so.xtype," + _
                "(select name from sysobjects where id = sf.fKeyID ) as fTableName," + _
                "(select name from sysobjects where id = sf.rKeyID ) as rTableName," + _
                "(select name from syscolumns where id =sf.fKeyID and colid = sf.fKey)as fColName ," + _
                "(select name from syscolumns where id =sf.rKeyID and colid = sf.rKey)as rColName," + _
                "fk.delete_referential_action_desc as deleteAction," + _
                "fk.update_referential_action_desc as updateAction " + _
                "from sysforeignkeys sf inner join  sysconstraints sc " + _
                "	on sf.constid =sc.constid inner join Sysobjects  so " + _
                "	on sc.constid  = so.id  Left outer join  sys.foreign_keys fk " + _
                "on fk.object_id =sf.constid " + _
                "where   so.xtype ='F'"

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If ds Is Nothing Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message + "From ConstraintForeignkeys")
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Collapses the per-column rows into one object per constraint name, taking scalar values from
    ''' the first row seen for that name. It then gathers that constraint's column names from all
    ''' its rows in keyno order.
    ''' </summary>
    Public Function FillData(ByVal _Tempdt As DataTable) As List(Of ConstraintForeignkeys)

        ' The copy keeps filtering and sorting of its view from disturbing the caller's table; the
        ' outer loop walks the original rows in their own order.
        Dim Tempdt As DataTable = _Tempdt.DefaultView.ToTable
        Dim Result As New List(Of ConstraintForeignkeys)

        ' Comma-terminated list of names already turned into objects, used to skip later rows of
        ' the same constraint.
        Dim _NameList As String = ""
        For i As Integer = 0 To _Tempdt.Rows.Count - 1
            Dim _ConstraintForeignkeys As New ConstraintForeignkeys
            Dim dr As DataRow = _Tempdt.Rows(i)
            If Not IsDBNull(dr.Item("constid")) Then
                _ConstraintForeignkeys.ID = Convert.ToInt32(dr.Item("constid"))
            Else
                _ConstraintForeignkeys.ID = -1
            End If

            If Not IsDBNull(dr.Item("name")) Then
                _ConstraintForeignkeys.Name = Convert.ToString(dr.Item("name"))
            Else
                _ConstraintForeignkeys.Name = ""
            End If
            ' A later row of an already-built constraint jumps to the con label at the end of the
            ' loop body, acting as Continue For.
            If _NameList.Contains(_ConstraintForeignkeys.Name & ",") Then
                GoTo con
            End If

            If Not IsDBNull(dr.Item("fKeyID")) Then
                _ConstraintForeignkeys.FKeyID = Convert.ToInt32(dr.Item("fKeyID"))
            Else
                _ConstraintForeignkeys.FKeyID = -1
            End If

            If Not IsDBNull(dr.Item("fTableName")) Then
                _ConstraintForeignkeys.FTableName = Convert.ToString(dr.Item("fTableName"))
            Else
                _ConstraintForeignkeys.FTableName = ""
            End If

            If Not IsDBNull(dr.Item("rKeyID")) Then
                _ConstraintForeignkeys.RKeyID = Convert.ToInt32(dr.Item("rKeyID"))
            Else
                _ConstraintForeignkeys.RKeyID = -1
            End If

            If Not IsDBNull(dr.Item("rTableName")) Then
                _ConstraintForeignkeys.RTableName = Convert.ToString(dr.Item("rTableName"))
            Else
                _ConstraintForeignkeys.RTableName = ""
            End If

            If Not IsDBNull(dr.Item("fKey")) Then
                _ConstraintForeignkeys.FKey = Convert.ToInt32(dr.Item("fKey"))
            Else
                _ConstraintForeignkeys.FKey = -1
            End If

            If Not IsDBNull(dr.Item("rKey")) Then
                _ConstraintForeignkeys.Rkey = Convert.ToInt32(dr.Item("rKey"))
            Else
                _ConstraintForeignkeys.Rkey = -1
            End If

            If Not IsDBNull(dr.Item("keyno")) Then
                _ConstraintForeignkeys.Keyno = Convert.ToInt32(dr.Item("keyno"))
            Else
                _ConstraintForeignkeys.Keyno = -1
            End If
            If Not IsDBNull(dr.Item("updateAction")) Then
                ' Writes the backing fields directly, which has the same effect as going through
                ' the properties.
                _ConstraintForeignkeys._updateAction = Convert.ToString(dr.Item("updateAction"))
            Else
                _ConstraintForeignkeys._updateAction = ""
            End If

            If Not IsDBNull(dr.Item("deleteAction")) Then
                _ConstraintForeignkeys._deleteAction = Convert.ToString(dr.Item("deleteAction"))
            Else
                _ConstraintForeignkeys._deleteAction = ""
            End If

            dr = Nothing


            ' Selects every row with this constraint name; apostrophes are doubled for the filter
            ' expression, so a name O'Key becomes 'O''Key'.
            Tempdt.DefaultView.RowFilter = " name ='" + Replace(_ConstraintForeignkeys.Name, "'", "''") + "'"
            ' Ordering by keyno keeps the lists aligned: rows (keyno 2, B) and (keyno 1, A) give
            ' "A,B", and the matching referenced columns line up position by position.
            Tempdt.DefaultView.Sort = "keyno ASC"
            Dim _ColName As String = ""
            Dim _fColName As String = ""
            ' ToTable materialises the filtered, sorted view; the loop bound is evaluated once at
            ' the start.
            For j As Integer = 0 To Tempdt.DefaultView.ToTable.Rows.Count - 1

                Dim drcol As DataRow = Tempdt.DefaultView.ToTable.Rows(j)
                If Not IsDBNull(drcol.Item("rColName")) Then
                    ' Each name is prefixed with a comma, and a null name adds nothing, so that
                    ' column simply does not appear in the list.
                    _ColName &= "," & Convert.ToString(drcol.Item("rColName"))
                Else
                    _ColName &= ""
                End If
                If Not IsDBNull(drcol.Item("fColName")) Then
                    _fColName &= "," & Convert.ToString(drcol.Item("fColName"))
                Else
                    _fColName &= ""
                End If
                drcol = Nothing
            Next
            ' Clears the filter before the next constraint sets its own.
            Tempdt.DefaultView.RowFilter = ""
            _NameList &= _ConstraintForeignkeys.Name & ","
            ' Drops the leading comma, so ",A,B" becomes "A,B"; an empty list stays empty.
            If _ColName.Length > 0 Then
                _ColName = _ColName.Substring(1)
            End If
            If _fColName.Length > 0 Then
                _fColName = _fColName.Substring(1)
            End If
            _ConstraintForeignkeys.RColName = _ColName
            _ConstraintForeignkeys.FColName = _fColName
            Result.Add(_ConstraintForeignkeys)
con:
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Scripts ALTER TABLE ... WITH NOCHECK ADD CONSTRAINT ... FOREIGN KEY (cols) REFERENCES table
    ''' (cols), adding ON UPDATE and ON DELETE lines when set. WITH NOCHECK means existing rows are
    ''' not validated when the key is created. Both action fields must be non-Nothing, which
    ''' FillData guarantees by storing empty strings.
    ''' </summary>
    Public Function addConstraints(ByVal TableName As String) As String
        Dim sb As New StringBuilder
        sb.Append("ALTER TABLE " + box(TableName))
        sb.Append(vbCrLf)
        sb.Append("WITH NOCHECK ADD CONSTRAINT")
        sb.Append(" ")
        sb.Append(box(_name))
        sb.Append(" ")
        sb.Append(" FOREIGN KEY  " + round(splitColName(FColName)))
        sb.Append(vbCrLf)
        sb.Append("REFERENCES ")
        sb.Append(" ")
        sb.Append(box(_rTableName) + " " + round(splitColName(RColName)))
        sb.Append(vbCrLf)
        ' The action text is appended exactly as stored; an empty value, or NO_ACTION in any case,
        ' adds no clause.
        If _updateAction.Length > 0 AndAlso _strNOAction <> _updateAction.ToUpper Then
            sb.Append("ON UPDATE ")
            sb.Append(_updateAction)
            sb.Append(vbCrLf)
        End If
        If _deleteAction.Length > 0 AndAlso _strNOAction <> _deleteAction.ToUpper Then
            sb.Append("ON DELETE ")
            sb.Append(_deleteAction)
            sb.Append(vbCrLf)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Produces a single drop statement by constraint name, with no trailing line break.
    ''' </summary>
    Public Function dropConstraints(ByVal TableName As String) As String
        Dim sb As New StringBuilder
        sb.Append("ALTER TABLE " + box(TableName) + " DROP constraint")
        sb.Append(" ")
        sb.Append(box(_name))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Brackets each comma-separated name, so "A,B" becomes "[A],[B]" and "A" becomes "[A]".
    ''' </summary>
    Private Function splitColName(ByVal ColName As String) As String
        Return "[" + ColName.Replace(",", "],[") + "]"
    End Function
End Class

''' <summary>
''' Per-table container; each list starts as an empty list, not Nothing, so lookups work before any
''' data is loaded.
''' </summary>
Public Class Constraints
    Private _strSql As String
    Private _CHECK As New List(Of ConstraintsBase)
    Private _Default As New List(Of ConstraintsBase)
    Private _FOREIGN_KEY As New List(Of ConstraintForeignkeys)
    Private _PRIMARY As New List(Of ConstraintsBase)
    Private _Unique As New List(Of ConstraintsBase)
    Private _Index As New List(Of Index)

    Public Property CHECK() As List(Of ConstraintsBase)
        Get
            Return _CHECK
        End Get
        Set(ByVal value As List(Of ConstraintsBase))
            _CHECK = value
        End Set
    End Property

    Public Property DefaultC() As List(Of ConstraintsBase)
        Get
            Return _Default
        End Get
        Set(ByVal value As List(Of ConstraintsBase))
            _Default = value
        End Set
    End Property

    Public Property FOREIGN_KEY() As List(Of ConstraintForeignkeys)
        Get
            Return _FOREIGN_KEY
        End Get
        Set(ByVal value As List(Of ConstraintForeignkeys))
            _FOREIGN_KEY = value
        End Set
    End Property

    Public Property PRIMARY() As List(Of ConstraintsBase)
        Get
            Return _PRIMARY
        End Get
        Set(ByVal value As List(Of ConstraintsBase))
            _PRIMARY = value
        End Set
    End Property

    Public Property Unique() As List(Of ConstraintsBase)
        Get
            Return _Unique
        End Get
        Set(ByVal value As List(Of ConstraintsBase))
            _Unique = value
        End Set
    End Property

    Public Property Index() As List(Of Index)
        Get
            Return _Index
        End Get
        Set(ByVal value As List(Of Index))
            _Index = value
        End Set
    End Property

    ''' <summary>
    ''' Loads every sysconstraints row whose parent is ParentId and sorts the rows into typed lists
    ''' via the private FillData. Indexes are loaded only when ParentId is not -1. The indexes are
    ''' also stored on this instance, and are then copied onto the new object that is returned.
    ''' </summary>
    Public Function GetValues(ByVal ParentId As Integer, _
       ByVal conn As SqlConnection) As Constraints
        Try
            Dim _Constraints As New Constraints()
            Dim ds As New DataSet
            Dim rindex As New Index
            fnSetConnection(conn)
            ' Yields one row per constraint and column; text comes from syscomments and holds the
            ' definition for check and default constraints.
            _strSql = "select sc.constid ,sc.colid,so.[name] ,so.xtype,sco.text," & _
            "(select name from syscolumns where id =sc.id and colid = sc.colid)as colname  " & _
            "from sysconstraints sc inner join Sysobjects so on sc.constid = so.id " & _
            "left outer join syscomments sco on sco.id = sc.constid where so.parent_obj =" & ParentId


            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If ParentId <> -1 Then
                Me.Index = rindex.GetValues(ParentId, conn)
            End If
            ' Returns Nothing only when both the dataset and the index list are Nothing; And
            ' evaluates both sides.
            If ds Is Nothing And Me.Index Is Nothing Then Return Nothing
            ' The private overload issues its own foreign key query, which closes Conn again in
            ' its Finally block.
            _Constraints = FillData(ds.Tables(0), ParentId, conn)
            _Constraints.Index = Me.Index
            Return _Constraints
        Catch ex As Exception
            Throw New Exception(ex.Message + "From Constraints")
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Database-wide form of the same constraint query, including parent_obj, so one round trip
    ''' serves every table; the raw table is returned for the public FillData overload.
    ''' </summary>
    Public Function GetValuesDt(ByVal conn As SqlConnection) As DataTable
        Try
            Dim _Constraints As New Constraints()
            Dim ds As New DataSet
            Dim rindex As New Index
            fnSetConnection(conn)
            _strSql = "select so.parent_obj, sc.constid ,sc.colid,so.[name] ,so.xtype,sco.text," + _
            "(select name from syscolumns where id =sc.id and colid = sc.colid)as colname  " + _
            "from sysconstraints sc inner join Sysobjects so on sc.constid = so.id " + _
            "left outer join syscomments sco on sco.id = sc.constid "

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            Return ds.Tables(0)
        Catch ex As Exception
            Throw New Exception(ex.Message + "From Constraints")
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sorts rows by xtype into the check, default, unique and primary key lists. For a row of type
    ''' F it fetches the table's foreign keys from the database, replacing FOREIGN_KEY each time, so
    ''' several F rows repeat the query with the same result. _Type keeps its previous value when a
    ''' row's xtype is null.
    ''' </summary>
    Private Function FillData(ByVal Tempdt As DataTable, _
    ByVal ParentId As Integer, ByVal Conn As SqlConnection) As Constraints
        Dim _Constraints As New Constraints()
        Dim _Type As String = ""
        For i As Integer = 0 To Tempdt.Rows.Count - 1
            Dim _ConstraintsBase As New ConstraintsBase
            If Not IsDBNull(Tempdt.Rows(i).Item("xtype")) Then
                _Type = Convert.ToString(Tempdt.Rows(i).Item("xtype"))
                ' xtype is a two-character code, so it is trimmed before matching; codes not
                ' listed here are ignored, and F is handled below.
                Select Case _Type.Trim.ToUpper
                    Case "C"
                        _Constraints.CHECK.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.C))
                    Case "D"
                        _Constraints.DefaultC.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.D))
                    Case "UQ"
                        _Constraints.Unique.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.UQ))
                    Case "PK"
                        _Constraints.PRIMARY.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.PK))
                End Select
            End If
            If ParentId <> -1 AndAlso _Type.Trim.ToUpper = "F" Then
                Dim rfkey As New ConstraintForeignkeys
                _Constraints.FOREIGN_KEY = rfkey.GetValues(ParentId, Conn)
            End If
        Next
        Return _Constraints
    End Function

    ''' <summary>
    ''' Bulk variant: it builds the lists from tables already fetched and runs no query. Every row
    ''' passed in is used, so the three tables must already be limited to one table's rows if the
    ''' result is meant to describe that table.
    ''' </summary>
    Public Function FillData(ByVal Tempdt As DataTable, _
    ByVal Conn As SqlConnection, ByVal dtIndex As DataTable, _
    ByVal dtFkey As DataTable) As Constraints
        Dim _Constraints As New Constraints()
        Dim _Type As String = ""
        For i As Integer = 0 To Tempdt.Rows.Count - 1
            Dim _ConstraintsBase As New ConstraintsBase
            If Not IsDBNull(Tempdt.Rows(i).Item("xtype")) Then
                _Type = Convert.ToString(Tempdt.Rows(i).Item("xtype"))
                Select Case _Type.Trim.ToUpper
                    Case "C"
                        _Constraints.CHECK.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.C))
                    Case "D"
                        _Constraints.DefaultC.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.D))
                    Case "UQ"
                        _Constraints.Unique.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.UQ))
                    Case "PK"
                        _Constraints.PRIMARY.Add(ConstraintsBase.FillData(Tempdt.Rows(i), ObjectType.PK))
                End Select
            End If
        Next
        Dim rfkey As New ConstraintForeignkeys
        Dim rindex As New Index
        ' Foreign keys and indexes are built once from their own tables, after the constraint rows
        ' have been sorted.
        _Constraints.FOREIGN_KEY = rfkey.FillData(dtFkey)
        _Constraints.Index = rindex.FillData(dtIndex)

        Return _Constraints
    End Function

    ''' <summary>
    ''' Returns id when a constraint with that object id exists in the list for the given type,
    ''' otherwise -1. PK has no case here, so it leaves Base as an empty list and yields -1. For
    ''' example, with CHECK ids {101, 205}, haveConstraints(205, C) gives 205 and
    ''' haveConstraints(300, C) gives -1.
    ''' </summary>
    Public Function haveConstraints(ByVal id As Integer, ByVal type As ObjectType) As Integer
        Dim Base As New List(Of ConstraintsBase)
        Dim foreign As New List(Of ConstraintForeignkeys)

        Select Case type
            Case ObjectType.C
                Base = _CHECK
            Case ObjectType.D
                Base = _Default
            Case ObjectType.F
                foreign = _FOREIGN_KEY
            Case ObjectType.UQ
                Base = _Unique
        End Select

        ' Both locals start as new lists, so this holds only when the chosen property has been set
        ' to Nothing.
        If Base Is Nothing And foreign Is Nothing Then Return -1

        If Not Base Is Nothing Then
            For i As Integer = 0 To Base.Count - 1
                Dim _ConstraintsBase As ConstraintsBase = Base(i)
                If _ConstraintsBase.Id = id Then
                    Return id
                End If
            Next
        End If
        If Not foreign Is Nothing Then
            For i As Integer = 0 To foreign.Count - 1
                Dim _ConstraintsBase As ConstraintForeignkeys = foreign(i)
                If _ConstraintsBase.ID = id Then
                    Return id
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first constraint of the given kind whose name equals key under VB string
    ''' equality, or Nothing. F has no case, so it searches an empty list and returns Nothing.
    ''' </summary>
    Public Function Find(ByVal key As String, ByVal type As ObjectType _
) As ConstraintsBase
        Dim item As New ConstraintsBase
        Dim List As New List(Of ConstraintsBase)
        Select Case type
            Case ObjectType.PK
                List = _PRIMARY
            Case ObjectType.UQ
                List = _Unique
            Case ObjectType.D
                List = _Default
            Case ObjectType.C
                List = _CHECK

        End Select
        If List Is Nothing Then
            Return Nothing
        End If
        For i As Integer = 0 To List.Count - 1
            item = List(i)
            If item.Name = key Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first index whose name equals key, or Nothing. addConstraints relies on primary
    ''' key and unique constraints having an index of the same name.
    ''' </summary>
    Public Function FindIndex(ByVal key As String) As Index
        Dim item As New ConstraintsBase

        If _Index Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To _Index.Count - 1
            If _Index(i).Name = key Then
                Return _Index(i)
            End If
        Next

        Return Nothing
    End Function


End Class

''' <summary>
''' One single-column constraint row: object id, name, column id and name, definition text and kind
''' (check, default, unique or primary key).
''' </summary>
Public Class ConstraintsBase
    Private _id As Integer
    Private _name As String
    Private _Colid As Integer
    Private _Columntype As ObjectType
    Private _text As String
    Private _ColName As String

#Region "Public Properties"

    Public Property Id() As Integer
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

    Public Property ColId() As Integer
        Get
            Return _Colid
        End Get
        Set(ByVal value As Integer)
            _Colid = value
        End Set
    End Property


    Public Property ColumnType() As ObjectType
        Get
            Return _Columntype
        End Get
        Set(ByVal value As ObjectType)
            _Columntype = value
        End Set
    End Property

    Public Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property

    Public Property ColName() As String
        Get
            Return _ColName
        End Get
        Set(ByVal value As String)
            _ColName = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' True only when name, kind, definition text and column name all match. Id and ColId are
    ''' ignored, so the same constraint in two databases with different object ids compares equal;
    ''' And evaluates every operand.
    ''' </summary>
    Public Function Compare(ByVal _constraintsBase As ConstraintsBase) As Boolean
        Return _name = _constraintsBase.Name And _
        _Columntype = _constraintsBase._Columntype And _
        _text = _constraintsBase._text And _
        _ColName = _constraintsBase._ColName
    End Function

    ''' <summary>
    ''' Maps one constraint query row to an object, with null ids becoming -1 and null strings "".
    ''' The row must carry constid, name, colid, text and colname, which both constraint queries
    ''' provide.
    ''' </summary>
    Public Shared Function FillData(ByVal dr As DataRow, ByVal Type As ObjectType) As ConstraintsBase
        Dim _ConstraintsBase As New ConstraintsBase
        If Not IsDBNull(dr.Item("constid")) Then
            _ConstraintsBase.Id = Convert.ToInt32(dr.Item("constid"))
        Else
            _ConstraintsBase.Id = -1
        End If

        If Not IsDBNull(dr.Item("name")) Then
            _ConstraintsBase.Name = Convert.ToString(dr.Item("name"))
        Else
            _ConstraintsBase.Name = ""
        End If

        If Not IsDBNull(dr.Item("colid")) Then
            _ConstraintsBase.ColId = Convert.ToInt32(dr.Item("colid"))
        Else
            _ConstraintsBase.ColId = -1
        End If


        If Not IsDBNull(dr.Item("text")) Then
            _ConstraintsBase.Text = Convert.ToString(dr.Item("text"))
        Else
            _ConstraintsBase.Text = ""
        End If

        If Not IsDBNull(dr.Item("colname")) Then
            _ConstraintsBase.ColName = Convert.ToString(dr.Item("colname"))
        Else
            _ConstraintsBase.ColName = ""
        End If
        _ConstraintsBase.ColumnType = Type
        Return _ConstraintsBase
    End Function

    ''' <summary>
    ''' Scripts ALTER TABLE ... Add constraint for this kind. A check wraps its stored text, and a
    ''' default strips every parenthesis, so "((0))" becomes "DEFAULT 0 for col". Primary key and
    ''' unique take their column list from the index with the constraint's name in _Constraints.
    ''' </summary>
    Public Function addConstraints(ByVal TableName As String, ByVal _Constraints As Constraints) As String
        Dim sb As New StringBuilder
        sb.Append("ALTER TABLE " + box(TableName))
        sb.Append(vbCrLf)
        sb.Append("Add constraint  " + box(_name))
        sb.Append(vbCrLf)
        Select Case _Columntype
            Case ObjectType.C
                sb.Append("check " + round(_text))
            Case ObjectType.D
                sb.Append("DEFAULT " + _text.Replace("(", "").ToString.Replace(")", "") + " for " + _ColName)
            Case ObjectType.PK
                Dim rindex As Index = _Constraints.FindIndex(_name)
                ' An empty string means no script; callers must check for it before executing.
                If rindex Is Nothing Then Return ""
                sb.Append("PRIMARY KEY " + round(rindex.ColName))
            Case ObjectType.UQ
                Dim rindex As Index = _Constraints.FindIndex(_name)
                If rindex Is Nothing Then Return ""
                sb.Append("UNIQUE " + round(rindex.ColName))
        End Select
        sb.Append(vbCrLf)
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Same single-statement drop as the foreign key version, keyed on the constraint name.
    ''' </summary>
    Public Function dropConstraints(ByVal TableName As String) As String
        Dim sb As New StringBuilder
        sb.Append("ALTER TABLE " + box(TableName) + " DROP constraint")
        sb.Append(" ")
        sb.Append(box(_name))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Returns an inline fragment, " CONSTRAINT [name] DEFAULT value", with the same parenthesis
    ''' stripping but no ALTER TABLE or FOR clause, so it fits only after a column definition.
    ''' </summary>
    Public Function addDefaultConstraints() As String
        Return " CONSTRAINT " + box(_name) + " DEFAULT " + _text.Replace("(", "").ToString.Replace(")", "")
    End Function
End Class
