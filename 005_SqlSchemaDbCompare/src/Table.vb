' Loads SQL Server user tables with their columns, constraints and triggers, and turns them into
' T-SQL scripts. GetValues reads the table list from sysobjects and passes it to FillData.
' FillData filters the caller's pre-read column, constraint, index, foreign-key and trigger
' DataTables down to each table id and builds one Table per row, keyed by name. From the filled
' tables, CreateTableScript writes a full CREATE script and getDiffScript writes ALTER steps from
' this (source) table to a destination table. SortTable orders tables so that referenced tables
' come before the tables whose foreign keys point at them, using the shared _sortVisiting list as
' a recursion guard.
Imports System.Data.SqlClient
Imports System.Text
Imports SqlSchema
Public Class Table
    ''' <summary>
    ''' Holds the last query text built by GetValues.
    ''' </summary>
    Private _strSql As String
    Private _id As Integer
    Private _Name As String
    ''' <summary>
    ''' Trigger object ids read from the deltrig, updtrig and instrig columns of sysobjects;
    ''' FillData sets them to 0 when the column is NULL.
    ''' </summary>
    Private _delTrId As Integer
    Private _updateTrId As Integer
    Private _insettrId As Integer
    ''' <summary>
    ''' Column objects keyed by column name; getDiffScript finds columns by name in both tables
    ''' through this key.
    ''' </summary>
    Private _Columns As Hashtable
    Private _constraints As Constraints
    Private _triggers As Hashtable
    ''' <summary>
    ''' Column order used by CreateTableScript, taken from Columns.SortedColumns in FillData; it
    ''' stays empty if no column DataTable was passed.
    ''' </summary>
    Private _sortedColumns As New List(Of Columns)
    ''' <summary>
    ''' Names of the tables sortR is currently working through. A name is added before its
    ''' referenced tables are visited and removed afterwards, so a foreign-key cycle ends the
    ''' recursion rather than looping. The list lives on the instance that SortTable is called on.
    ''' </summary>
    Private _sortVisiting As New List(Of String)
    ''' <summary>
    ''' Compared with the upper-cased foreign-key action, so an action of NO_ACTION in any letter
    ''' case writes no ON UPDATE or ON DELETE clause.
    ''' </summary>
    Private _strNOAction = "NO_ACTION"

#Region "Properties"
    Property Id() As String
        Get
            Return _id
        End Get
        Set(ByVal Value As String)
            _id = Value
        End Set
    End Property

    Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Property InsertTrID() As Integer
        Get
            Return _insettrId
        End Get
        Set(ByVal Value As Integer)
            _insettrId = Value
        End Set
    End Property

    Property UpdateTrID() As Integer
        Get
            Return _updateTrId
        End Get
        Set(ByVal Value As Integer)
            _updateTrId = Value
        End Set
    End Property

    Property DelTrID() As Integer
        Get
            Return _delTrId
        End Get
        Set(ByVal Value As Integer)
            _delTrId = Value
        End Set
    End Property

    Property Coloumns() As Hashtable
        Get
            Return _Columns
        End Get
        Set(ByVal Value As Hashtable)
            _Columns = Value
        End Set
    End Property

    Property Constraints() As Constraints
        Get
            Return _constraints
        End Get
        Set(ByVal Value As Constraints)
            _constraints = Value
        End Set
    End Property

    Property Trigger() As Hashtable
        Get
            Return _triggers
        End Get
        Set(ByVal Value As Hashtable)
            _triggers = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' True only when both id and name match. And evaluates both sides, so the Id getter of _Table
    ''' runs even when the ids already differ.
    ''' </summary>
    Public Function Compare(ByVal _Table As Table) As Boolean
        Return (_id = _Table.Id And _Name = _Table.Name)
    End Function
    ''' <summary>
    ''' Returns Nothing when the query returns no dataset or no rows, so callers must handle Nothing
    ''' as well as an empty hashtable. Any failure is rethrown as a new exception whose message ends
    ''' in "From Table", which drops the original exception type. The Finally block closes conn on
    ''' every path, including both early returns.
    ''' </summary>
    Public Function GetValues(ByVal conn As Data.SqlClient.SqlConnection, ByVal ReadText As Boolean, ByVal dtTrigger As DataTable, ByVal dtColoum As DataTable, ByVal dtConstraints As DataTable, ByVal dtIndex As DataTable, ByVal dtFkey As DataTable) As Hashtable
        Try

            Dim _TempHash As New Hashtable
            Dim _ds As New DataSet
            fnSetConnection(conn)
            ' xtype 'U' limits the rows to user tables; the sysdiagrams table is excluded by name.
            _strSql = "select id,name,instrig,deltrig,updtrig from sysobjects where xtype='U' and name<>'sysdiagrams'"
            _ds = libDAAB.SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If _ds Is Nothing Then
                Return Nothing
            End If
            If _ds.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If
            _TempHash = FillData(_ds.Tables(0), conn, ReadText, dtTrigger, dtColoum, dtConstraints, dtIndex, dtFkey)
            Return _TempHash

        Catch ex As Exception
            Throw New Exception(ex.Message & "From Table")
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Each pre-read DataTable is shared by all tables. Its DefaultView is filtered to the current
    ''' table id, copied out with ToTable, and the filter is then reset to "" so the next table and
    ''' any later reader see every row again. Any DataTable passed as Nothing is skipped, which
    ''' leaves that collection Nothing on the new Table. The result is keyed by table name, so a
    ''' duplicate name makes Hashtable.Add throw; GetValues catches and rewraps that exception.
    ''' </summary>
    Private Function FillData(ByVal _Tempdt As DataTable, ByVal conn As Data.SqlClient.SqlConnection, ByVal ReadText As Boolean, ByVal dtTrigger As DataTable, ByVal dtColoum As DataTable, ByVal dtConstraints As DataTable, ByVal dtIndex As DataTable, ByVal dtFkey As DataTable) As Hashtable
        Dim _ColumnsData As Columns
        Dim _Constraint As Constraints
        Dim _Table As Table
        Dim _Trigger As Triggers
        Dim _hash As New Hashtable
        Dim i As Integer
        For i = 0 To _Tempdt.Rows.Count - 1
            _Table = New Table
            If Not IsDBNull(_Tempdt.Rows(i)("id")) Then
                _Table.Id = Convert.ToInt32(_Tempdt.Rows(i)("id"))
            Else
                ' A NULL id gives -1, which then becomes part of every "id=" and "parent_obj="
                ' filter below.
                _Table.Id = -1
            End If

            If Not IsDBNull(_Tempdt.Rows(i)("name")) Then
                _Table.Name = Convert.ToString(_Tempdt.Rows(i)("name"))
            Else
                _Table.Name = ""
            End If

            If Not IsDBNull(_Tempdt.Rows(i)("instrig")) Then
                _Table.InsertTrID = Convert.ToInt32(_Tempdt.Rows(i)("instrig"))
            Else
                _Table.InsertTrID = 0
            End If

            If Not IsDBNull(_Tempdt.Rows(i)("deltrig")) Then
                _Table.DelTrID = Convert.ToInt32(_Tempdt.Rows(i)("deltrig"))
            Else
                _Table.DelTrID = 0
            End If

            If Not IsDBNull(_Tempdt.Rows(i)("updtrig")) Then
                _Table.UpdateTrID = Convert.ToInt32(_Tempdt.Rows(i)("updtrig"))
            Else
                _Table.UpdateTrID = 0
            End If

            _ColumnsData = New Columns
            _Constraint = New Constraints
            _Trigger = New Triggers
            If Not dtColoum Is Nothing Then
                ' Columns match the table on id, while constraints, foreign keys and triggers
                ' match on parent_obj. For id 42 the filter text is "id=42".
                dtColoum.DefaultView.RowFilter = "id=" & _Table.Id
                ' _Columns and _sortedColumns are both taken from the same Columns helper, so the
                ' hashtable and the ordered list describe the same column set.
                _Table._Columns = _ColumnsData.FillData(dtColoum.DefaultView.ToTable)
                dtColoum.DefaultView.RowFilter = ""
                _Table._sortedColumns = _ColumnsData.SortedColumns
            End If

            If Not dtConstraints Is Nothing Then
                dtConstraints.DefaultView.RowFilter = "parent_obj=" & _Table.Id
                ' The index and foreign-key views stay Nothing when their source table is missing,
                ' and Constraints.FillData receives them that way.
                Dim _dtIndexView As DataTable = Nothing
                Dim _dtFkeyView As DataTable = Nothing
                If Not dtIndex Is Nothing Then
                    dtIndex.DefaultView.RowFilter = "id=" & _Table.Id
                    _dtIndexView = dtIndex.DefaultView.ToTable
                End If
                If Not dtFkey Is Nothing Then
                    dtFkey.DefaultView.RowFilter = "parent_obj=" & _Table.Id
                    _dtFkeyView = dtFkey.DefaultView.ToTable
                End If
                ' The constraint filter stays active until this call has copied it out with
                ' ToTable, so it is reset only afterwards.
                _Table._constraints = _Constraint.FillData(dtConstraints.DefaultView.ToTable, conn, _dtIndexView, _dtFkeyView)
                If Not dtIndex Is Nothing Then
                    dtIndex.DefaultView.RowFilter = ""
                End If
                If Not dtFkey Is Nothing Then
                    dtFkey.DefaultView.RowFilter = ""
                End If
                dtConstraints.DefaultView.RowFilter = ""
            End If

            If Not dtTrigger Is Nothing Then
                dtTrigger.DefaultView.RowFilter = "parent_obj=" & _Table.Id
                ' ReadText is passed on to the trigger loader unchanged.
                _Table._triggers = _Trigger.FillData(dtTrigger.DefaultView.ToTable, ReadText)
                dtTrigger.DefaultView.RowFilter = ""
            End If

            _hash.Add(_Table.Name, _Table)
        Next

        Return _hash

    End Function

    ''' <summary>
    ''' Builds a grid with a 1-based running number, the id and the name. Rows follow the
    ''' Hashtable's enumeration order, not id or name order. A Nothing hashtable gives an empty
    ''' table that still has the three columns.
    ''' </summary>
    Public Shared Function ToTable(ByVal h As Hashtable)
        Dim dtTable As New DataTable
        dtTable.Columns.Add("#", GetType(Integer))
        dtTable.Columns.Add("id", GetType(Integer))
        dtTable.Columns.Add("name", GetType(String))
        Dim dr As DataRow
        Dim _Table As Table
        Dim i As Integer = 1
        If Not h Is Nothing Then
            For Each _Table In h.Values
                dr = dtTable.NewRow
                dr("#") = i
                dr("id") = _Table._id
                dr("name") = _Table._Name
                dtTable.Rows.Add(dr)
                i = i + 1
            Next
        End If
        Return dtTable
    End Function

    ''' <summary>
    ''' Pieces are written in this order: CREATE TABLE, one line per column each ending in a comma,
    ''' check constraints, primary and unique keys, the closing ") ON [PRIMARY]", then foreign keys
    ''' as separate ALTER TABLE statements, then indexes. Foreign keys come after the closing
    ''' parenthesis because AddForeignKeyes writes complete ALTER statements, not inline clauses.
    ''' </summary>
    Public Function CreateTableScript() As String
        Dim _SB As New StringBuilder
        _SB.Append("CREATE TABLE " & box(_Name))
        _SB.Append(vbCrLf)
        _SB.Append("(")

        Dim i As Integer
        For i = 0 To _sortedColumns.Count - 1
            _SB.Append(CreateRow(_sortedColumns(i)))
            _SB.Append(",")
            _SB.Append(vbCrLf)
        Next

        ' The key block that AddUniqueAndPrimaryKey writes has no leading comma. When keys exist,
        ' the check block keeps its trailing comma to separate it from the keys; when none exist,
        ' that trailing comma is removed.
        Dim blnHaveUniqueAndPrimaryKey As Boolean = haveUniqueAndPrimaryKey()
        _SB.Append(AddCheckConstraints(Not blnHaveUniqueAndPrimaryKey))
        _SB.Append(vbCrLf)

        Dim _SBPrimary As New StringBuilder
        _SB.Append(vbCrLf)
        _SB.Append(AddUniqueAndPrimaryKey())
        _SB.Append(vbCrLf)
        _SB.Append(")")
        _SB.Append(" ")
        _SB.Append("ON [PRIMARY]")
        _SB.Append(vbCrLf)
        _SB.Append(vbCrLf)
        _SB.Append(AddForeignKeyes())
        _SB.Append(vbCrLf)
        _SB.Append(Addindex())

        Return _SB.ToString()
    End Function
    ''' <summary>
    ''' Writes one column line: name, type, optional length, IDENTITY (1,1) for identity columns,
    ''' then NULL or NOT NULL. Length is written only when it is not -1 and AllowLength accepts the
    ''' type. Default constraints are matched on column name ignoring case, and every default that
    ''' matches is appended, so two defaults on one column give two CONSTRAINT ... DEFAULT clauses.
    ''' </summary>
    Private Function CreateRow(ByVal _Columns As Columns) As String
        Dim _SB As New StringBuilder
        _SB.Append(box(_Columns.Name))
        _SB.Append(" ")
        _SB.Append(box(_Columns.DataType))
        _SB.Append(" ")
        If _Columns.Length <> -1 Then
            If AllowLength(_Columns.DataType) Then
                _SB.Append(_Columns.AddLengeth())
            End If
        End If
        _SB.Append(" ")
        If _Columns.IsIdentity Then
            _SB.Append("IDENTITY (1,1)")
        End If
        _SB.Append(" ")
        If _Columns.AllowNull Then
            _SB.Append("NULL")
        Else
            _SB.Append("NOT NULL")
        End If

        _SB.Append(" ")
        ' With no constraints loaded, or no default list, the column line ends after the
        ' nullability.
        If _constraints Is Nothing Then
            Return _SB.ToString
        End If
        If _constraints.DefaultC Is Nothing Then
            Return _SB.ToString
        End If
        'CONSTRAINT [DF_Header_currency] DEFAULT (1) FOR [currency]
        Dim _defaultconstraints As ConstraintsBase
        For Each _defaultconstraints In _constraints.DefaultC
            If _defaultconstraints.ColName.ToLower = _Columns.Name.ToLower Then
                _SB.Append(" ")
                _SB.Append("CONSTRAINT")
                _SB.Append(" ")
                _SB.Append(box(_defaultconstraints.Name))
                _SB.Append(" ")
                _SB.Append("DEFAULT")
                _SB.Append(" ")
                _SB.Append(_defaultconstraints.Text)
            End If
        Next
        Return _SB.ToString()
    End Function

    ''' <summary>
    ''' Each check is written as "constraint &lt;name&gt; check &lt;text&gt;" followed by a comma
    ''' and a line break. When blnRemoveComma is set, the text is cut at its last comma, which
    ''' removes both the final comma and its line break. With checks A and B, the result is
    ''' "constraint A check (...),\r\nconstraint B check (...)". Because every entry ends with the
    ''' appended comma, commas inside a check expression never become the last one.
    ''' </summary>
    Private Function AddCheckConstraints(ByVal blnRemoveComma As Boolean) As String
        ' ,CONSTRAINT [CK_Ledger_PeriodDays] CHECK (([PeriodDays]=(182) OR ([PeriodDays]=(365) OR [PeriodDays]=(730))))

        Dim _SB As New StringBuilder
        If _constraints Is Nothing Then
            Return ""
        End If
        If _constraints.CHECK Is Nothing Then
            ' A Nothing CHECK list jumps to A1 with an empty builder, which finds no comma and
            ' returns "".
            GoTo A1

        End If

        Dim _CheckConstraints As ConstraintsBase
        Dim i As Integer

        For i = 0 To _constraints.CHECK.Count - 1
            _CheckConstraints = _constraints.CHECK.Item(i)
            _SB.Append("constraint")
            _SB.Append(" ")
            _SB.Append(box(_CheckConstraints.Name))
            _SB.Append(" ")
            _SB.Append("check")
            _SB.Append(" ")
            _SB.Append(_CheckConstraints.Text)
            _SB.Append(",")
            _SB.Append(vbCrLf)
        Next i
A1:
        If _SB.ToString.LastIndexOf(",") = -1 Then
            Return ""
        End If
        If blnRemoveComma Then
            Return _SB.ToString.Substring(0, _SB.ToString.LastIndexOf(",")).ToString
        Else
            Return _SB.ToString
        End If


    End Function

    ''' <summary>
    ''' Primary keys are written first, then unique keys, each shaped as "CONSTRAINT
    ''' &lt;name&gt;PRIMARY KEY  &lt;index type&gt;" or "CONSTRAINT &lt;name&gt; UNIQUE   &lt;index
    ''' type&gt;" and followed by its column list. A constraint is written only if FindIndex finds
    ''' an index with the constraint's name; the index supplies both the type and the
    ''' comma-separated column names. Entries are joined with commas, and the last comma is cut off.
    ''' </summary>
    Private Function AddUniqueAndPrimaryKey() As String
        '  ,CONSTRAINT [PK_Ledger_ID] PRIMARY KEY  NONCLUSTERED 
        '  (
        '  [Ledger_ID] ASC
        '  )  ON [PRIMARY] ,
        '  CONSTRAINT [IX_Ledger_Code] UNIQUE  NONCLUSTERED 
        '  (
        '  [Code] ASC
        '  )  ON [PRIMARY]

        Dim _SB As New StringBuilder
            ' Returning here keeps the later _constraints.PRIMARY and _constraints.Unique reads
            ' from running on Nothing.
            If _constraints Is Nothing Then
                Return ""
            End If
        If Not _constraints.PRIMARY Is Nothing Then
            'CREATING PRIMARY KEY 
            Dim _primaryKeyConstraint As ConstraintsBase
            Dim _PrimaryIndex As Index
            Dim i As Integer
            Dim _SBPrimary As StringBuilder
            Dim k As Integer
            Dim strPrimarycolumns() As String
            For i = 0 To _constraints.PRIMARY.Count - 1
                _primaryKeyConstraint = _constraints.PRIMARY(i)
                _PrimaryIndex = _constraints.FindIndex(_primaryKeyConstraint.Name)
                If Not _PrimaryIndex Is Nothing Then
                    _SB.Append("CONSTRAINT")
                    _SB.Append(" ")
                    _SB.Append(box(_primaryKeyConstraint.Name))
                    _SB.Append("PRIMARY KEY  " & _PrimaryIndex.IndexType)
                    _SB.Append(vbCrLf)
                    'KEY DEF
                    _SBPrimary = New StringBuilder
                    ' For an index on "Code,Name", each column gets " ASC ," appended. Cutting at
                    ' the last comma leaves "<Code> ASC ,<Name> ASC " before round is applied.
                    strPrimarycolumns = _PrimaryIndex.ColName.Split(",")
                    Dim j As Integer
                    For j = 0 To strPrimarycolumns.Length - 1
                        _SBPrimary.Append(box(strPrimarycolumns(j)) & " ASC ,")
                    Next
                    _SB.Append(round(_SBPrimary.ToString.Substring(0, _SBPrimary.ToString.LastIndexOf(","))))
                    _SB.Append(",")
                    _SB.Append(vbCrLf)
                End If
            Next
        Else
            ' This jump lands on the next label, so the unique section runs whether or not primary
            ' keys exist.
            GoTo a0
        End If
        ' CREATE UNiQUE 
a0:
        If Not _constraints.Unique Is Nothing Then
            Dim _UniqueConstraint As ConstraintsBase
            Dim _UniqueIndex As Index
            Dim i As Integer
            Dim _SBPrimary As StringBuilder
            Dim k As Integer
            Dim strPrimarycolumns() As String
            For i = 0 To _constraints.Unique.Count - 1
                _UniqueConstraint = _constraints.Unique(i)
                _UniqueIndex = _constraints.FindIndex(_UniqueConstraint.Name)
                If Not _UniqueIndex Is Nothing Then
                    _SB.Append("CONSTRAINT")
                    _SB.Append(" ")
                    _SB.Append(box(_UniqueConstraint.Name))
                    _SB.Append(" UNIQUE   " & _UniqueIndex.IndexType)
                    _SB.Append(vbCrLf)
                    _SBPrimary = New StringBuilder
                    strPrimarycolumns = _UniqueIndex.ColName.Split(",")
                    Dim j As Integer
                    For j = 0 To strPrimarycolumns.Length - 1
                        _SBPrimary.Append(box(strPrimarycolumns(j)) & " ASC ,")
                    Next
                    _SB.Append(round(_SBPrimary.ToString.Substring(0, _SBPrimary.ToString.LastIndexOf(","))))
                    _SB.Append(",")
                    _SB.Append(vbCrLf)
                End If
            Next
        End If
        ' With no written key entries, the builder has no comma and "" is returned, so
        ' CreateTableScript adds only line breaks here.
        If _SB.ToString.LastIndexOf(",") = -1 Then
            Return ""
        End If
        Return _SB.ToString.Substring(0, _SB.ToString.LastIndexOf(",")).ToString

    End Function


    ''' <summary>
    ''' Each foreign key becomes an ALTER TABLE ... WITH NOCHECK ADD CONSTRAINT on its FTableName
    ''' with FOREIGN KEY and REFERENCES column lists, followed by a second statement, ALTER TABLE
    ''' ... CHECK CONSTRAINT, for the same key. WITH NOCHECK adds the key without validating the
    ''' rows already in the table; CHECK CONSTRAINT then enables it for later changes.
    ''' </summary>
    Private Function AddForeignKeyes() As String
        '   ALTER TABLE [dbo].[Ledger] WITH NOCHECK ADD 
        '    CONSTRAINT [FK_Ledger_Group_ID] FOREIGN KEY 
        '    (
        '     [Group_ID]
        '    ) REFERENCES [dbo].[Group] (
        '    [Group_ID]
        '    ),
        '    CONSTRAINT [FK_Ledger_Group_level1] FOREIGN KEY 
        '    (
        '     [Group_Level1ID]
        '    ) REFERENCES [dbo].[Group_level1] (
        '    [Group_Level1ID]
        '    )

        Dim _SB As New StringBuilder

        If _constraints Is Nothing Then
            Return ""
        End If
        ' FOREIGN_KEY is read here without a Nothing test, unlike the other constraint lists in
        ' this class.
        If _constraints.FOREIGN_KEY.Count <> 0 Then
            Dim _FKey As ConstraintForeignkeys
            Dim i As Integer
            For i = 0 To _constraints.FOREIGN_KEY.Count - 1
                _FKey = _constraints.FOREIGN_KEY(i)

                _SB.Append(vbCrLf)
                _SB.Append(vbCrLf)
                _SB.Append("ALTER TABLE")
                _SB.Append(" ")
                _SB.Append(box(_FKey.FTableName))
                _SB.Append(" ")
                _SB.Append("WITH NOCHECK ADD CONSTRAINT")
                _SB.Append(box(_FKey.Name))
                _SB.Append(" ")
                _SB.Append("FOREIGN KEY")
                _SB.Append(" ")
                _SB.Append(round(splitColName(_FKey.FColName)))
                _SB.Append(vbCrLf)
                _SB.Append("REFERENCES")
                _SB.Append(box(_FKey.RTableName) & " " & round(splitColName(_FKey.RColName)))
                _SB.Append(vbCrLf)
                ' An action is written only when it is non-empty and differs from NO_ACTION once
                ' upper-cased. "CASCADE" writes "ON UPDATE CASCADE", while "no_action" writes
                ' nothing.
                If _FKey.UpdateAction.Length > 0 Then
                    If _strNOAction <> _FKey.UpdateAction.ToUpper Then
                        _SB.Append("ON UPDATE ")
                        _SB.Append(_FKey.UpdateAction)
                        _SB.Append(vbCrLf)
                    End If
                End If
                If _FKey.DeleteAction.Length > 0 Then
                    If _strNOAction <> _FKey.DeleteAction.ToUpper Then
                        _SB.Append("ON DELETE ")
                        _SB.Append(_FKey.DeleteAction)
                        _SB.Append(vbCrLf)
                    End If
                End If
                '    ALTER TABLE AdTypes CHECK CONSTRAINT FK_AdTypes_AdScripts;
                _SB.Append(vbCrLf)
                _SB.Append(" ALTER TABLE  " & box(_FKey.FTableName) & " CHECK CONSTRAINT " & box(_FKey.Name))
                _SB.Append(vbCrLf)
            Next
        End If
        Return _SB.ToString
    End Function

    ''' <summary>
    ''' Concatenates each index's own script, passing this table's constraints to AddIndex. Returns
    ''' "" when no constraints or no index list were loaded.
    ''' </summary>
    Private Function Addindex() As String
        Dim _SB As New StringBuilder

        If _constraints Is Nothing Then
            Return ""
        End If
        If _constraints.Index Is Nothing Then
            Return ""
        End If
        Dim i As Integer
        For i = 0 To _constraints.Index.Count - 1
            _SB.Append(_constraints.Index(i).AddIndex(_constraints))
        Next i
        Return _SB.ToString
    End Function

    ''' <summary>
    ''' Only tables whose Constraints is set start a walk. Tables without constraints enter the list
    ''' only when a foreign key reaches them through sortR. For Orders with a key to Customers, and
    ''' Customers with no keys, the result is Customers then Orders. Returns Nothing for a Nothing
    ''' input.
    ''' </summary>
    Public Function SortTable(ByVal hTable As Hashtable) As List(Of Table)

        Dim lstTable As New List(Of Table)
        Dim _Table As Table
        If hTable Is Nothing Then
            Return Nothing
        End If
        For Each _Table In hTable.Values
            If Not _Table.Constraints Is Nothing Then
                sortR(_Table, lstTable, hTable)
            End If
        Next
        Return lstTable
    End Function
    ''' <summary>
    ''' Puts tempTable into lstTable after every table it references. A table without constraints is
    ''' moved to the front, replacing any earlier entry. A table without foreign keys is inserted at
    ''' the front if absent. A table with foreign keys first visits each referenced table except
    ''' itself, then is appended at the end if it is still absent, which leaves it after its
    ''' referenced tables.
    ''' </summary>
    Private Sub sortR(ByVal tempTable As Table, ByRef lstTable As List(Of Table), ByVal hTable As Hashtable)
        If tempTable.Constraints Is Nothing Then
            Dim Count As Integer = -1
            Dim i As Integer
            For i = 0 To lstTable.Count - 1
                If lstTable(i).Name = tempTable.Name Then
                    Count = i
                End If
            Next
            If Count <> -1 Then
                lstTable.RemoveAt(Count)
            End If
            lstTable.Insert(0, tempTable)
            Exit Sub
        End If
        If tempTable.Constraints.FOREIGN_KEY.Count <> 0 Then
            ' Re-entering a table that is already on the visiting path returns at once, which
            ' stops a foreign-key cycle.
            If _sortVisiting.Contains(tempTable.Name) Then
                Exit Sub
            End If
            _sortVisiting.Add(tempTable.Name)
            Dim j As Integer
            For j = 0 To tempTable.Constraints.FOREIGN_KEY.Count - 1
                ' A foreign key that refers to its own table is skipped, so self-references
                ' neither recurse nor affect the order.
                If Not tempTable.Name = tempTable.Constraints.FOREIGN_KEY(j).RTableName Then
                    ' hTable is keyed by table name, so the referenced table is found by its
                    ' RTableName.
                    sortR(hTable(tempTable.Constraints.FOREIGN_KEY(j).RTableName), lstTable, hTable)
                End If
            Next
            _sortVisiting.Remove(tempTable.Name)

            Dim Count As Integer = -1
            Dim i As Integer
            For i = 0 To lstTable.Count - 1
                If lstTable(i).Name = tempTable.Name Then
                    Count = i
                End If
            Next
            If Count = -1 Then
                lstTable.Add(tempTable)
            End If
        Else
            Dim Count As Integer = -1
            Dim i As Integer
            For i = 0 To lstTable.Count - 1
                If lstTable(i).Name = tempTable.Name Then
                    Count = i
                End If
            Next
            If Count = -1 Then
                lstTable.Insert(0, tempTable)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares this (source) table with _DestinationTable and returns a script that makes the
    ''' destination match the source. Columns only in the source are added, columns in both that
    ''' fail Compare are altered, and columns only in the destination are dropped. All of the
    ''' destination's keys, defaults, checks and indexes are dropped first and the source's are
    ''' re-added last, so the column changes do not run against constraints that depend on those
    ''' columns. Every statement is followed by GO.
    ''' </summary>
    Public Function getDiffScript(ByVal _DestinationTable As Table) As String

        Dim _SB As New StringBuilder
        Dim _hashAlter As New Hashtable
        Dim _hashAdd As New Hashtable
        Dim _hashRemove As New Hashtable

        Dim _SourceColumn As Columns
        Dim _DestColumn As Columns
        For Each _SourceColumn In Me._Columns.Values
            ' A Hashtable indexer returns Nothing for a missing key, and that Nothing is how an
            ' absent column is detected. Names are matched with the hashtable's own key
            ' comparison.
            _DestColumn = _DestinationTable.Coloumns(_SourceColumn.Name)
            If _DestColumn Is Nothing Then
                _hashAdd.Add(_SourceColumn.Name, _SourceColumn)
            Else
                If Not _DestColumn.Compare(_SourceColumn) Then
                    _hashAlter.Add(_SourceColumn.Name, _SourceColumn)
                End If
            End If
        Next
        For Each _DestColumn In _DestinationTable.Coloumns.Values
            _SourceColumn = Me._Columns(_DestColumn.Name)
            If _SourceColumn Is Nothing Then
                _hashRemove.Add(_DestColumn.Name, _DestColumn)
            End If
        Next

        ' Drop order: primary keys, foreign keys, defaults, checks, unique keys, indexes, all read
        ' from the destination table.
        _SB.Append(alterPrimaryConstraints(_DestinationTable, ModType.drop))
        _SB.Append(alterForginKeys(_DestinationTable, ModType.drop))
        _SB.Append(alterDefaultConstraints(_DestinationTable, ModType.drop))
        _SB.Append(alterCheckConstraints(_DestinationTable, ModType.drop))
        _SB.Append(alterUniqueConstraints(_DestinationTable, ModType.drop))
        _SB.Append(alterIndex(_DestinationTable, ModType.drop))

        Dim _SourceColumnDefaultConstraint As ConstraintsBase
        Dim _DestColumn1 As Columns
        If Not _hashRemove Is Nothing Then
            For Each _DestColumn1 In _hashRemove.Values
                ' Removed columns come from the destination, so their drop script uses the
                ' destination's column definitions.
                _SB.Append(_DestColumn1.GetAlterScript(_DestinationTable.Name, ModType.drop, Nothing, Nothing))
                _SB.Append(vbCrLf)
                _SB.Append("GO")
                _SB.Append(vbCrLf)
            Next
        End If

        If Not _hashAlter Is Nothing Then
            For Each _DestColumn1 In _hashAlter.Values
                ' _hashAlter and _hashAdd hold the source's column objects. Each one is scripted
                ' against the destination table name with the source's default constraint for that
                ' column, if it has one.
                _SourceColumnDefaultConstraint = getDefaultConstraintsForColumns(_DestColumn1.Name)
                _SourceColumn = Me._Columns(_DestColumn1.Name)
                _SB.Append(_DestColumn1.GetAlterScript(_DestinationTable.Name, ModType.alter, _SourceColumnDefaultConstraint, _SourceColumn))
                _SB.Append(vbCrLf)
                _SB.Append("GO")
                _SB.Append(vbCrLf)
            Next
        End If
        If Not _hashAdd Is Nothing Then
            For Each _DestColumn1 In _hashAdd.Values
                _SourceColumnDefaultConstraint = getDefaultConstraintsForColumns(_DestColumn1.Name)
                _SB.Append(_DestColumn1.GetAlterScript(_DestinationTable.Name, ModType.add, _SourceColumnDefaultConstraint, Nothing))
                _SB.Append(vbCrLf)
                _SB.Append("GO")
                _SB.Append(vbCrLf)
            Next
        End If

        ' Re-add order differs from the drop order: defaults are added last, after indexes.
        _SB.Append(alterPrimaryConstraints(_DestinationTable, ModType.add))
        _SB.Append(alterForginKeys(_DestinationTable, ModType.add))
        _SB.Append(alterCheckConstraints(_DestinationTable, ModType.add))
        _SB.Append(alterUniqueConstraints(_DestinationTable, ModType.add))
        _SB.Append(alterIndex(_DestinationTable, ModType.add))
        _SB.Append(alterDefaultConstraints(_DestinationTable, ModType.add))


        Return _SB.ToString
    End Function
    ''' <summary>
    ''' Drop mode reads the destination's foreign keys and names the destination table. Add mode
    ''' reads this table's foreign keys and names this table. Any other mode returns "".
    ''' </summary>
    Private Function alterForginKeys(ByVal _DestinationTable As Table, ByVal Mode As ModType) As String
        Dim _SB As New StringBuilder
        If Mode = ModType.drop Then
            If Not _DestinationTable.Constraints Is Nothing Then
                If Not _DestinationTable.Constraints.FOREIGN_KEY Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _DestinationTable.Constraints.FOREIGN_KEY.Count - 1
                        _SB.Append(_DestinationTable.Constraints.FOREIGN_KEY(i).dropConstraints(_DestinationTable.Name))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        ElseIf Mode = ModType.add Then
            If Not _constraints Is Nothing Then
                If Not _constraints.FOREIGN_KEY Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _constraints.FOREIGN_KEY.Count - 1
                        _SB.Append(_constraints.FOREIGN_KEY(i).addConstraints(_Name))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If

        End If
        Return _SB.ToString
    End Function
    ''' <summary>
    ''' Same drop/add split as alterForginKeys, applied to default constraints. In add mode, Nothing
    ''' is passed as the second argument to addConstraints.
    ''' </summary>
    Private Function alterDefaultConstraints(ByVal _DestinationTable As Table, ByVal Mode As ModType) As String
        Dim _SB As New StringBuilder
        If Mode = ModType.drop Then
            If Not _DestinationTable.Constraints Is Nothing Then
                If Not _DestinationTable.Constraints.DefaultC Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _DestinationTable.Constraints.DefaultC.Count - 1
                        _SB.Append(_DestinationTable.Constraints.DefaultC(i).dropConstraints(_DestinationTable.Name))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        ElseIf Mode = ModType.add Then
            If Not _constraints Is Nothing Then
                If Not _constraints.DefaultC Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _constraints.DefaultC.Count - 1
                        _SB.Append(_constraints.DefaultC(i).addConstraints(_Name, Nothing))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        End If
        Return _SB.ToString
    End Function
    ''' <summary>
    ''' Returns the first default constraint whose ColName equals _Colname. This test is
    ''' case-sensitive, unlike the matching in CreateRow. Returns Nothing when there is no
    ''' constraint list or no match.
    ''' </summary>
    Private Function getDefaultConstraintsForColumns(ByVal _Colname As String) As ConstraintsBase
        Dim _SourceColumnDefaultConstraint As ConstraintsBase
        If _constraints Is Nothing Then
            Return Nothing
        End If
        If _constraints.DefaultC Is Nothing Then
            Return Nothing
        End If
        Dim i As Integer
        For i = 0 To _constraints.DefaultC.Count - 1
            If _constraints.DefaultC(i).ColName = _Colname Then
                Return Me.Constraints.DefaultC(i)
            End If
        Next i
        Return Nothing
    End Function
    ''' <summary>
    ''' Same drop/add split, applied to check constraints. Add mode passes Nothing as the second
    ''' argument, as for defaults.
    ''' </summary>
    Private Function alterCheckConstraints(ByVal _DestinationTable As Table, ByVal Mode As ModType) As String
        Dim _SB As New StringBuilder
        If Mode = ModType.drop Then
            If Not _DestinationTable.Constraints Is Nothing Then
                If Not _DestinationTable.Constraints.CHECK Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _DestinationTable.Constraints.CHECK.Count - 1
                        _SB.Append(_DestinationTable.Constraints.CHECK(i).dropConstraints(_DestinationTable.Name))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        ElseIf Mode = ModType.add Then
            If Not _constraints Is Nothing Then
                If Not _constraints.CHECK Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _constraints.CHECK.Count - 1
                        _SB.Append(_constraints.CHECK(i).addConstraints(_Name, Nothing))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        End If
        Return _SB.ToString

    End Function
    ''' <summary>
    ''' Same drop/add split, applied to unique constraints. Add mode passes this table's constraints
    ''' to addConstraints, as alterPrimaryConstraints does.
    ''' </summary>
    Private Function alterUniqueConstraints(ByVal _DestinationTable As Table, ByVal Mode As ModType) As String
        Dim _SB As New StringBuilder
        If Mode = ModType.drop Then
            If Not _DestinationTable.Constraints Is Nothing Then
                If Not _DestinationTable.Constraints.Unique Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _DestinationTable.Constraints.Unique.Count - 1
                        _SB.Append(_DestinationTable.Constraints.Unique(i).dropConstraints(_DestinationTable.Name))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        ElseIf Mode = ModType.add Then
            If Not _constraints Is Nothing Then
                If Not _constraints.Unique Is Nothing Then

                    Dim i As Integer
                    For i = 0 To _constraints.Unique.Count - 1
                        _SB.Append(_constraints.Unique(i).addConstraints(_Name, _constraints))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        End If
        Return _SB.ToString

    End Function
    ''' <summary>
    ''' Same drop/add split, applied to primary keys. Add mode passes this table's constraints along
    ''' with the table name.
    ''' </summary>
    Private Function alterPrimaryConstraints(ByVal _DestinationTable As Table, ByVal Mode As ModType) As String
        Dim _SB As New StringBuilder
        If Mode = ModType.drop Then
            If Not _DestinationTable.Constraints Is Nothing Then
                If Not _DestinationTable.Constraints.PRIMARY Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _DestinationTable.Constraints.PRIMARY.Count - 1
                        _SB.Append(_DestinationTable.Constraints.PRIMARY(i).dropConstraints(_DestinationTable.Name))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        ElseIf Mode = ModType.add Then
            If Not _constraints Is Nothing Then
                If Not _constraints.PRIMARY Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _constraints.PRIMARY.Count - 1
                        _SB.Append(_constraints.PRIMARY(i).addConstraints(_Name, _constraints))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        End If
        Return _SB.ToString
    End Function

    ''' <summary>
    ''' In drop mode, dropIndex receives this table's _constraints while iterating over the
    ''' destination's indexes. Add mode uses this table's indexes and constraints throughout.
    ''' </summary>
    Private Function alterIndex(ByVal _DestinationTable As Table, ByVal Mode As ModType) As String
        Dim _SB As New StringBuilder
        If Mode = ModType.drop Then
            If Not _DestinationTable.Constraints Is Nothing Then
                If Not _DestinationTable.Constraints.Index Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _DestinationTable.Constraints.Index.Count - 1
                        _SB.Append(_DestinationTable.Constraints.Index(i).dropIndex(_constraints))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        ElseIf Mode = ModType.add Then
            If Not _constraints Is Nothing Then
                If Not _constraints.Index Is Nothing Then
                    Dim i As Integer
                    For i = 0 To _constraints.Index.Count - 1
                        _SB.Append(_constraints.Index(i).AddIndex(_constraints))
                        _SB.Append(vbCrLf)
                        _SB.Append("GO")
                        _SB.Append(vbCrLf)
                    Next
                End If
            End If
        End If
        Return _SB.ToString
    End Function

    ''' <summary>
    ''' Writes only the drop statement, with no GO and no trailing line break.
    ''' </summary>
    Public Function Drop() As String
        Dim _SB As New StringBuilder
        _SB.Append("drop table")
        _SB.Append(" ")
        _SB.Append(box(_Name))
        Return _SB.ToString
    End Function
    ''' <summary>
    ''' Wraps each comma-separated name in brackets: "A,B" becomes "[A],[B]". Spaces around the
    ''' commas stay inside the brackets.
    ''' </summary>
    Private Function splitColName(ByVal ColName As String) As String
        Return "[" & ColName.Replace(",", "],[") & "]"
    End Function

    ''' <summary>
    ''' Passes Me as the destination so that each drop branch reads this table's own constraints.
    ''' Order: foreign keys, defaults, checks, unique keys, primary keys, indexes, each statement
    ''' followed by GO.
    ''' </summary>
    Public Function dropConstraints()
        Dim _SB As New StringBuilder
        _SB.Append(alterForginKeys(Me, ModType.drop))
        _SB.Append(alterDefaultConstraints(Me, ModType.drop))
        _SB.Append(alterCheckConstraints(Me, ModType.drop))
        _SB.Append(alterUniqueConstraints(Me, ModType.drop))
        _SB.Append(alterPrimaryConstraints(Me, ModType.drop))
        _SB.Append(alterIndex(Me, ModType.drop))
        Return _SB.ToString
    End Function

    ''' <summary>
    ''' True when at least one primary or unique constraint is loaded. The result only sets how
    ''' AddCheckConstraints treats its trailing comma.
    ''' </summary>
    Private Function haveUniqueAndPrimaryKey() As Boolean
        Dim _SB As New StringBuilder
        If Me.Constraints Is Nothing Then
            Return False
        End If
        If Not Me.Constraints.PRIMARY Is Nothing Then
            If Me.Constraints.PRIMARY.Count > 0 Then
                Return True
            End If
        End If
        If Not Me.Constraints.Unique Is Nothing Then
            If Me.Constraints.Unique.Count > 0 Then
                Return True
            End If
        End If
        Return False
    End Function
End Class
