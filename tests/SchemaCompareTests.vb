Imports System.Reflection
Imports SqlSchema.DbCompare

' 005: the merge of two databases through db.SetValues and MeargeDB against the stand-in; for the
' script details, hand-built DataTables with the catalog's column names stand in for what SetValues reads.
Public Class SchemaCompareTests
    ''' <summary>
    ''' These column lists match the catalog columns FillData reads. Dt builds each test table from
    ''' one of them.
    ''' </summary>
    Private Const TabNames = "id,name,instrig,deltrig,updtrig"
    Private Const ColNames = "id,colid,name,typename,length,prec,scale,isidentity,isnullable"
    Private Const ConNames = "parent_obj,constid,colid,name,xtype,text,colname"
    Private Const IdxNames = "id,name,indid,colid,keyno,tablename,colname"
    Private Const FkNames = "parent_obj,constid,name,fKeyID,rKeyID,keyno,fKey,rKey,fTableName,rTableName,fColName,rColName,updateAction,deleteAction"

    ''' <summary>
    ''' R packs its arguments into an Object() so that each row reads as one call.
    ''' </summary>
    Private Shared Function R(ParamArray v As Object()) As Object()
        Return v
    End Function

    ''' <summary>
    ''' Each column takes its type from the first row's value, or Object when that value is DBNull
    ''' or there are no rows. For example, a first row of (1, "T", 0, 0, 0) gives an Integer id and
    ''' a String name.
    ''' </summary>
    Private Shared Function Dt(names As String, ParamArray rows As Object()()) As DataTable
        Dim t As New DataTable
        Dim n = names.Split(","c)
        For i = 0 To n.Length - 1
            t.Columns.Add(n(i), If(rows.Length > 0 AndAlso Not IsDBNull(rows(0)(i)), rows(0)(i).GetType(), GetType(Object)))
        Next
        For Each row In rows
            t.Rows.Add(row)
        Next
        Return t
    End Function

    ' The rows Table.GetValues hands to its (private) FillData once the catalog queries are back.
    Private Shared Function Load(tables As DataTable, cols As DataTable, Optional cons As DataTable = Nothing, Optional idx As DataTable = Nothing, Optional fks As DataTable = Nothing) As Hashtable
        ' FillData is private, so it is reached through reflection. Its arguments go in the order
        ' tables, Nothing, False, Nothing, columns, constraints, indexes, foreign keys. Any table
        ' not given is replaced by an empty one with the right columns. The result is a Hashtable
        ' keyed by table name.
        Dim fill = GetType(Table).GetMethod("FillData", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return fill.Invoke(New Table, New Object() {tables, Nothing, False, Nothing, cols, If(cons, Dt(ConNames)), If(idx, Dt(IdxNames)), If(fks, Dt(FkNames))})
    End Function

    ''' <summary>
    ''' This is one table, T, with id 1. The three trigger ids are zero.
    ''' </summary>
    Private Shared ReadOnly TableT As DataTable = Dt(TabNames, R(1, "T", 0, 0, 0))

    <Fact>
    Public Sub TableIsScriptedWithItsColumnsInOrder()
        ' The rows are listed out of colid order, so the script has to order columns by colid. A
        ' length of -1 should script as (max), and the decimal's precision and scale as (18,2).
        Dim cols = Dt(ColNames, R(1, 3, "Amount", "decimal", DBNull.Value, 18, 2, False, False),
                      R(1, 1, "Id", "int", DBNull.Value, 10, 0, True, False),
                      R(1, 4, "Note", "nvarchar", -1, 0, 0, False, True),
                      R(1, 2, "Name", "nvarchar", 50, 0, 0, False, True))
        ' The PK constraint sits on colid 1 (Id). The "D " default with text ((0)) sits on colid 3
        ' (Amount).
        Dim cons = Dt(ConNames, R(1, 5, 1, "PK_T", "PK", DBNull.Value, "Id"), R(1, 6, 3, "DF_T_Amount", "D ", "((0))", "Amount"))
        ' The index row ties PK_T to column Id, which gives the clustered primary key line.
        Dim script As String = Load(TableT, cols, cons, Dt(IdxNames, R(1, "PK_T", 1, 1, 1, "T", "Id")))("T").CreateTableScript()
        Assert.StartsWith("CREATE TABLE [T]", script)
        Assert.Contains("[Id] [int]  IDENTITY (1,1) NOT NULL", script)
        Assert.Contains("[Name] [nvarchar] (50)  NULL", script)
        Assert.Contains("[Amount] [decimal] (18,2)  NOT NULL  CONSTRAINT [DF_T_Amount] DEFAULT ((0))", script)
        Assert.Contains("[Note] [nvarchar] (max)  NULL", script)
        Assert.Contains("PRIMARY KEY  CLUSTERED", script)
        Assert.True(script.IndexOf("[Id]") < script.IndexOf("[Name]") AndAlso script.IndexOf("[Name]") < script.IndexOf("[Amount]") AndAlso script.IndexOf("[Amount]") < script.IndexOf("[Note]"), script)
    End Sub

    <Fact>
    Public Sub DiffScriptDropsAltersAndAddsColumns()
        ' The source widens Name to 100 and has Qty and Note. The target has Name at 50 and an
        ' extra column, Old.
        Dim source As Table = Load(TableT, Dt(ColNames, R(1, 1, "Id", "int", DBNull.Value, 10, 0, True, False),
                                              R(1, 2, "Name", "nvarchar", 100, 0, 0, False, True),
                                              R(1, 3, "Qty", "int", DBNull.Value, 10, 0, False, False),
                                              R(1, 4, "Note", "nvarchar", -1, 0, 0, False, True)),
                                   Dt(ConNames, R(1, 7, 3, "DF_T_Qty", "D ", "((0))", "Qty")))("T")
        Dim target As Table = Load(TableT, Dt(ColNames, R(1, 1, "Id", "int", DBNull.Value, 10, 0, True, False),
                                              R(1, 2, "Name", "nvarchar", 50, 0, 0, False, True),
                                              R(1, 3, "Old", "int", DBNull.Value, 10, 0, False, True)))("T")
        Dim script = source.getDiffScript(target)
        Dim drop = script.IndexOf("ALTER TABLE [T] DROP COLUMN [Old]")
        Dim alter = script.IndexOf("ALTER TABLE [T] ALTER COLUMN [Name] [nvarchar](100) NULL")
        Dim add = script.IndexOf("ALTER TABLE [T] ADD [Note] [nvarchar](max) NULL")
        ' Columns found only in the target are dropped first, then changed columns are altered,
        ' then new ones are added.
        Assert.True(drop >= 0 AndAlso drop < alter AndAlso alter < add, script)
        ' A NOT NULL column with a default is added as nullable, filled from the default, and only
        ' then made NOT NULL. Adding it as NOT NULL straight away would fail on existing rows.
        Assert.Contains("ALTER TABLE [T] ADD [Qty] [int] NULL" & vbCrLf & "GO" & vbCrLf & "UPDATE [T] SET [Qty] = ((0)) WHERE [Qty] IS NULL" & vbCrLf & "ALTER TABLE [T] ALTER COLUMN [Qty] [int] NOT NULL", script)
        ' Id is the same in both tables, so it must not appear anywhere in the script.
        Assert.DoesNotContain("[Id]", script)
    End Sub

    ' The example's rows (examples/schema.rows): the library loads both catalogs and sends the target
    ' its merge scripts, the referenced table created before the key that references it.
    <Fact>
    Public Sub MergeSendsTheTargetTheScriptsThatBringItInLine()
        ' schema.rows is read from the test output directory and holds the canned catalog results
        ' for both databases.
        Dim m = StandIn.Mark(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.rows")))
        Dim source As New db("Server=localhost,14331;Database=ShopSource;User Id=appuser;Password=placeholder")
        Dim target As New db("Server=localhost,14331;Database=ShopTarget;User Id=appuser;Password=placeholder")
        source.SetValues()
        target.SetValues()
        source.MeargeDB(target)
        ' Only log lines whose tab-separated database field is ShopTarget are kept, which are the
        ' scripts sent to the target.
        Dim sql = String.Join(vbLf, StandIn.LoggedSince(m).Split(vbLf(0)).Where(Function(l) l.Contains(vbTab & "ShopTarget" & vbTab)))
        Assert.Contains("ALTER TABLE [Orders] ADD [Amount] [decimal](18,2) NULL", sql)
        ' The CREATE TABLE for Customer must come before the foreign key that references it.
        Dim create = sql.IndexOf("@val='CREATE TABLE [Customer]"), fk = sql.IndexOf("FOREIGN KEY  ([CustomerId]) REFERENCES  [Customer] ([Id])")
        Assert.True(create >= 0 AndAlso create < fk, sql)
        Assert.Contains("@val='CREATE PROCEDURE dbo.usp_CustomerOrders @CustomerId int AS", sql)
        ' A procedure found only in the target is dropped with an inline batch.
        Assert.Contains("BATCH" & vbTab & "Drop procedure usp_OldReport", sql)
    End Sub

    <Fact>
    Public Sub TablesThatReferenceEachOtherAreSortedOnceEach()
        ' A references B and B references A, so the foreign keys form a cycle.
        Dim fks = Dt(FkNames, R(1, 11, "FK_A_B", 1, 2, 1, 2, 1, "A", "B", "BId", "Id", "NO_ACTION", "NO_ACTION"),
                     R(2, 12, "FK_B_A", 2, 1, 1, 2, 1, "B", "A", "AId", "Id", "NO_ACTION", "NO_ACTION"))
        Dim d As New db("Server=localhost;Database=A")
        d.Tables = Load(Dt(TabNames, R(1, "A", 0, 0, 0), R(2, "B", 0, 0, 0)), Dt(ColNames), fks:=fks)
        d.SortTable()
        ' The order is not checked, only that each table appears exactly once. The names are
        ' sorted before they are compared.
        Assert.Equal(New List(Of String) From {"A", "B"}, d.SortedTable.ConvertAll(Function(t) t.Name).OrderBy(Function(n) n).ToList())
    End Sub

    <Theory>
    <InlineData("CREATE PROCEDURE dbo.p AS SELECT 1", ObjectType.StoredProcedure, "ALTER PROCEDURE  dbo.p")>
    <InlineData("create proc p as select 1", ObjectType.StoredProcedure, "ALTER PROC  p")>
    <InlineData("CREATE FUNCTION dbo.f() RETURNS int AS BEGIN RETURN 1 END", ObjectType.Functions, "ALTER FUNCTION  dbo.f()")>
    <InlineData("CREATE  VIEW v AS SELECT 1 AS a", ObjectType.view, "ALTER VIEW  v")>
    Public Sub CreateBecomesAlter(script As String, type As ObjectType, expected As String)
        ' AlterScript turns the leading CREATE keyword into an uppercase ALTER keyword followed by
        ' two spaces, whatever the original case. PROC stays PROC.
        Assert.Contains(expected, New db("Server=localhost;Database=A").AlterScript(script, type))
    End Sub

    <Fact>
    Public Sub TriggerDropOnAnUnreachableServerOnlyLogs()
        ' Its Catch used to call FileSystem.Write, which threw; it writes to the log now.
        Using conn As New SqlClient.SqlConnection("Server=localhost,1;Database=A;User Id=u;Password=placeholder;Connect Timeout=2")
            ' The connection string points at port 1 with a two-second connect timeout, so Drop is
            ' expected to meet a connection failure and catch it.
            Call New Triggers(1, "trT").Drop(conn)
        End Using
        ' The log file's name is the current day formatted ddMMMyyyy in the current culture. It is
        ' looked for in the parent of the working directory.
        Assert.True(File.Exists(Path.Combine("..", Now.ToString("ddMMMyyyy") & ".txt")))
    End Sub
End Class
