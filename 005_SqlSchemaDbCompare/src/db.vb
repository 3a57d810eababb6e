' Represents one SQL Server database as hashtables of tables, functions, stored procedures and
' views, and pushes the schema of this instance onto another instance by running scripts against
' that instance's database. SetValues must run first on both sides: it reads shared catalog
' DataTables once and hands them to the Table, Functions, Storedprocedure and View loaders.
' MeargeDB then sorts tables and works through table changes, functions, views, stored procedures
' and triggers in that order. Each step matches objects by name, creates or alters what this side
' has, and drops what only the destination has. Scripts run through AddObject, AddObjectWithGo or
' Drop on the destination instance, and each of these logs and swallows failures so one bad
' statement doesn't stop the merge.
Imports System.Collections.Generic
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data
Imports libDAAB
Imports System.Text.RegularExpressions

Public Class db
    Dim _conn As SqlConnection 'authentication Variable
    Dim _connString As String
    Dim _id As Integer
    Dim _Name As String
    ''' <summary>
    ''' Tables, functions, procedures and views are looked up by object name in these hashtables.
    ''' Indexing a Hashtable with a missing key returns Nothing, and the merge methods use that to
    ''' tell new objects from existing ones. Each hashtable stays Nothing until SetValues fills it.
    ''' </summary>
    Dim _Tables As Hashtable
    Dim _Functions As Hashtable
    Dim _Storedprocedure As Hashtable
    Dim _View As Hashtable
    ''' <summary>
    ''' Holds the order produced by Table.SortTable. It can only be read through SortedTable once
    ''' _IsTableSorted is set.
    ''' </summary>
    Dim _SortedTable As List(Of Table)
    ''' <summary>
    ''' These instances are used only to call their loaders (GetValues, GetValuesDT, SortTable).
    ''' They are never stored in the hashtables.
    ''' </summary>
    Dim _objTable As Table
    Dim _objFunction As Functions
    Dim _objTrigger As Triggers
    Dim _objColumns As Columns
    Dim _objConstraints As Constraints
    Dim _objForginKey As ConstraintForeignkeys
    Dim _objIndex As Index
    Dim _objStoredprocedure As Storedprocedure
    Dim _objView As View
    Dim _objDepends As depends
    Dim _IsTableSorted As Boolean
    ''' <summary>
    ''' Defaults to True and is passed to the trigger, table, function, procedure and view loaders
    ''' in SetValues.
    ''' </summary>
    Dim _ReadText As Boolean = True
    ''' <summary>
    ''' Catalog rows are read once per SetValues call, and the same rows are shared by all the
    ''' loaders in that call.
    ''' </summary>
    Private _dtTrigger As DataTable
    Private _dtColumns As DataTable
    Private _dtconstraints As DataTable
    Private _dtIndex As DataTable
    Private _dtFkey As DataTable
    Private _dtDepends As DataTable
    ''' <summary>
    ''' Holds the keys of routines whose dependencies are being scripted right now. The F:, V: and
    ''' P: prefixes keep a function and a view of the same name apart. A routine already in the list
    ''' is skipped, which stops cyclic dependencies from recursing forever.
    ''' </summary>
    Private _dependsInProgress As New List(Of String)


    'Constructor
    Sub New(ByVal connectionString As String)
        ' Only stores the connection and creates the loaders; no schema is read until SetValues
        ' runs.
        _connString = connectionString
        _conn = StandardFunction.fnSetConnection(_conn, _connString)
        _objTable = New Table
        _objFunction = New Functions
        _objStoredprocedure = New Storedprocedure
        _objTrigger = New Triggers
        _objColumns = New Columns
        _objConstraints = New Constraints
        _objIndex = New Index
        _objForginKey = New ConstraintForeignkeys
        _objView = New View
        _objDepends = New depends()
    End Sub

    'Set or Get Connection String
    Public Property [ConnString]() As String
        Get
            Return _connString
        End Get
        Set(ByVal value As String)
            _connString = value
        End Set
    End Property
    'SetOr Get Conection
    Public Property [Conn]() As SqlConnection
        Get
            Return _conn
        End Get
        Set(ByVal Value As SqlConnection)
            _conn = Value
        End Set
    End Property
    Public Property [Id]() As Integer
        Get
            Return _id
        End Get
        Set(ByVal value As Integer)
            _id = value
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

    Public Property [Functions]() As Hashtable
        Get
            Return _Functions
        End Get
        Set(ByVal value As Hashtable)
            _Functions = value
        End Set
    End Property
    Public Property [Storedprocedure]() As Hashtable
        Get
            Return _Storedprocedure
        End Get
        Set(ByVal value As Hashtable)
            _Storedprocedure = value
        End Set
    End Property

    Public Property [View]() As Hashtable
        Get
            Return _View
        End Get
        Set(ByVal value As Hashtable)
            _View = value
        End Set
    End Property

    Public Property [Tables]() As Hashtable
        Get
            Return _Tables
        End Get
        Set(ByVal value As Hashtable)
            _Tables = value
        End Set
    End Property
    Public Property [ReadText]() As Boolean
        Get
            Return _ReadText
        End Get
        Set(ByVal value As Boolean)
            _ReadText = value
        End Set
    End Property

    Public ReadOnly Property ISTableSorted() As Boolean
        Get
            Return _IsTableSorted
        End Get
    End Property

    Public ReadOnly Property SortedTable() As List(Of Table)
        Get
            ' Throws unless SortTable has run. The flag is never cleared, so after a later
            ' SetValues the list still reflects the earlier sort until SortTable is called again.
            If ISTableSorted Then
                Return _SortedTable
            End If
            Throw New Exception("Table not sorted")
        End Get
    End Property

    'Store the Value in the hashtable.
    Public Sub SetValues()
        ' The DataTables must be loaded before the GetValues calls below, which take them as
        ' input. _dtDepends is shared by the function, procedure and view loaders.
        _dtTrigger = _objTrigger.GetValuesDT(_conn, _ReadText)
        _dtColumns = _objColumns.GetValuesDT(_conn)
        _dtconstraints = _objConstraints.GetValuesDt(_conn)
        _dtIndex = _objIndex.GetValuesDt(Conn)
        _dtFkey = _objForginKey.GetValuesDt(Conn)
        _dtDepends = _objDepends.GetValuesdT(Conn)
        _Tables = _objTable.GetValues(_conn, _ReadText, _dtTrigger, _dtColumns, _dtconstraints, _dtIndex, _dtFkey)
        _Functions = _objFunction.GetValues(_conn, _ReadText, _dtDepends)
        _Storedprocedure = _objStoredprocedure.GetValues(_conn, _ReadText, _dtDepends)
        _View = _objView.GetValues(_conn, ReadText, _dtDepends)
    End Sub

    'This Function merge this DB to target DB
    Public Sub MeargeDB(ByVal _dbDestination As db)
        ' Order matters here. Tables go first, then functions, views and procedures, and triggers
        ' come last, after their tables have been created or changed. This side is re-sorted
        ' unconditionally; MeargeTable sorts the destination itself if needed.
        SortTable()
        MeargeTable(_dbDestination)
        meargeFunction(_dbDestination)
        meargeView(_dbDestination)
        meargeStoredProcedure(_dbDestination)
        meargeTrigger(_dbDestination)
        Log.write("End maearging data.")
    End Sub

    'This function create Merge Table script.
    Public Sub MeargeTable(ByVal _DBDestination As db)
        ' Both sorted lists are needed: this side's order drives creation, and the destination's
        ' order drives the drop pass.
        If ISTableSorted = False Then
            SortTable()

        End If

        If _DBDestination.ISTableSorted = False Then
            _DBDestination.SortTable()
        End If

        Dim tempTable As New Table
        Dim i As Integer = 0
        Dim scriptValue As String

        ' In the first pass, every destination table that also exists here has its constraints
        ' dropped. All of these drops run before any table is created or altered in the second
        ' pass.
        For i = 0 To _SortedTable.Count - 1
            If _DBDestination.Tables IsNot Nothing Then
                tempTable = _DBDestination.Tables(SortedTable(i).Name)
                If tempTable IsNot Nothing Then
                    scriptValue = tempTable.dropConstraints()
                    ' Goes through AddObjectWithGo, so a script made of several GO-separated
                    ' batches runs batch by batch.
                    _DBDestination.AddObjectWithGo(scriptValue)
                End If
            End If
        Next

        ' The second pass follows this side's sorted order. A table missing from the destination
        ' gets its full create script, sent as a single batch through AddObject. An existing table
        ' gets the diff against the destination copy, split on GO.
        For i = 0 To _SortedTable.Count - 1
            If _DBDestination.Tables IsNot Nothing Then
                tempTable = _DBDestination.Tables(SortedTable(i).Name)
            Else
                tempTable = Nothing
            End If
            If tempTable Is Nothing Then
                scriptValue = _SortedTable(i).CreateTableScript()
                _DBDestination.AddObject(scriptValue)
            Else
                scriptValue = _SortedTable(i).getDiffScript(tempTable)
                _DBDestination.AddObjectWithGo(scriptValue)
            End If
        Next


        ' The third pass drops every destination table this side lacks, in the reverse of the
        ' destination's sort order. Example: destination order [A, B, C] and this side has A and
        ' C, so only B is dropped, after C has been checked.
        If _DBDestination.SortedTable IsNot Nothing Then
            For i = _DBDestination.SortedTable.Count - 1 To 0 Step -1
                Dim dropTable As Table = _DBDestination.SortedTable(i)
                If _Tables(dropTable.Name) Is Nothing Then
                    _DBDestination.AddObject(dropTable.Drop())
                End If
            Next
        End If

    End Sub

    'This function Compare the 2 db's Function and create the difference scripts.
    ' Function call during meargeDB Function.
    Private Sub meargeFunction(ByVal _DBDestination As db)
        ' Every function here is sent to the destination after its dependencies. One that exists
        ' there by name is rewritten to ALTER by AlterScript; otherwise its stored CREATE text
        ' runs as is. Example: this side has {f1, f2} and the destination has {f2, f3}, so f1 is
        ' created, f2 altered and f3 dropped below.
        If _Functions IsNot Nothing Then
            For Each fun As Functions In _Functions.Values
                'create/drop/alter function
                If _DBDestination.Functions IsNot Nothing Then
                    If _DBDestination.Functions(fun.Name) IsNot Nothing Then
                        AddDependenciesObjectForFunction(fun, _DBDestination)
                        _DBDestination.AddObject(AlterScript(fun.Value, ObjectType.Functions))
                    Else
                        AddDependenciesObjectForFunction(fun, _DBDestination)
                        _DBDestination.AddObject(fun.Value)
                    End If
                Else
                    AddDependenciesObjectForFunction(fun, _DBDestination)
                    _DBDestination.AddObject(fun.Value)
                End If
            Next
        End If

        ' Remove the Dropped Functions
        If _DBDestination.Functions IsNot Nothing Then
            If _Functions IsNot Nothing Then
                For Each fun As Functions In _DBDestination.Functions.Values
                    If _Functions(fun.Name) Is Nothing Then
                        _DBDestination.Drop(fun.Name, ObjectType.Functions)
                    End If
                Next
            Else
                ' This side has no functions at all, so every destination function is dropped.
                For Each fun As Functions In _DBDestination.Functions.Values
                    _DBDestination.Drop(fun.Name, ObjectType.Functions)
                Next
            End If

        End If
    End Sub

    'This function Compare the 2 db's storedprocedure and create the difference scripts.
    ' Function call during meargeDB Function.
    Private Sub meargeStoredProcedure(ByVal _DBDestination As db)
        ' Uses the same create, alter and drop scheme as meargeFunction, applied to stored
        ' procedures. MeargeDB runs it after meargeView.
        If _Storedprocedure IsNot Nothing Then
            For Each fun As Storedprocedure In _Storedprocedure.Values
                'create/drop/alter function
                If _DBDestination.Storedprocedure IsNot Nothing Then
                    If _DBDestination.Storedprocedure(fun.Name) IsNot Nothing Then
                        AddDependenciesObjectForStoredProc(fun, _DBDestination)
                        _DBDestination.AddObject(AlterScript(fun.Value, ObjectType.StoredProcedure))
                    Else
                        AddDependenciesObjectForStoredProc(fun, _DBDestination)
                        _DBDestination.AddObject(fun.Value)
                    End If
                Else
                    AddDependenciesObjectForStoredProc(fun, _DBDestination)
                    _DBDestination.AddObject(fun.Value)
                End If
            Next
        End If

        ' Remove the Dropped Storedprocedure
        If _DBDestination.Storedprocedure IsNot Nothing Then
            If _Storedprocedure IsNot Nothing Then
                For Each fun As Storedprocedure In _DBDestination.Storedprocedure.Values
                    If _Storedprocedure(fun.Name) Is Nothing Then
                        _DBDestination.Drop(fun.Name, ObjectType.StoredProcedure)
                    End If
                Next
            Else
                For Each fun As Storedprocedure In _DBDestination.Storedprocedure.Values
                    _DBDestination.Drop(fun.Name, ObjectType.StoredProcedure)
                Next
            End If
        End If
    End Sub

    'This function Compare the 2 db's view and create the difference scripts.
    ' Function call during meargeDB Function.
    Private Sub meargeView(ByVal _DBDestination As db)
        ' Uses the same scheme for views. A procedure or function that a view depends on is sent
        ' first through AddDependenciesObjectForView, even though procedures get their own pass
        ' later.
        If _View IsNot Nothing Then
            For Each fun As View In _View.Values
                'create/drop/alter VIEW
                If _DBDestination.View IsNot Nothing Then
                    If _DBDestination.View(fun.Name) IsNot Nothing Then
                        AddDependenciesObjectForView(fun, _DBDestination)
                        _DBDestination.AddObject(AlterScript(fun.Value, ObjectType.view))
                    Else
                        AddDependenciesObjectForView(fun, _DBDestination)
                        _DBDestination.AddObject(fun.Value)
                    End If
                Else
                    AddDependenciesObjectForView(fun, _DBDestination)
                    _DBDestination.AddObject(fun.Value)
                End If
            Next
        End If

        ' Remove the Dropped View
        If _DBDestination.View IsNot Nothing Then
            If _View IsNot Nothing Then
                For Each fun As View In _DBDestination.View.Values
                    If _View(fun.Name) Is Nothing Then
                        _DBDestination.Drop(fun.Name, ObjectType.view)
                    End If
                Next
            Else
                For Each fun As View In _DBDestination.View.Values
                    _DBDestination.Drop(fun.Name, ObjectType.view)
                Next
            End If
        End If
    End Sub
    'This function compare the dependencies child Function and add child object for merge.
    Private Sub AddDependenciesObjectForFunction(ByVal fun As Functions, ByVal _destinationDB As db)
        ' Works depth-first. For each dependency that is a function, view or procedure found in
        ' this side's hashtables, its own dependencies are sent first, then its CREATE text runs
        ' on the destination. Dependencies are always sent as CREATE, never ALTER, and names not
        ' found on this side are skipped. An object sent here is still handled again later in its
        ' own merge loop.
        If fun.Depends Is Nothing Then
            Exit Sub
        End If
        ' Returning here breaks cycles. Example: F:a depends on V:b, which depends on F:a; the
        ' second visit to F:a stops at once, so each is expanded only once along that path.
        If _dependsInProgress.Contains("F:" & fun.Name) Then
            Exit Sub
        End If
        _dependsInProgress.Add("F:" & fun.Name)
        For Each depends As depends In fun.Depends.Values
            Select Case depends.Type
                Case ObjectType.Functions
                    If _Functions IsNot Nothing Then
                        Dim newFun As Functions = _Functions(depends.Name)
                        If newFun IsNot Nothing Then
                            'Recurisvely add the nested dependent objects also
                            AddDependenciesObjectForFunction(newFun, _destinationDB)
                            _destinationDB.AddObject(newFun.Value)
                        End If
                    End If
                Case ObjectType.view
                    If _View IsNot Nothing Then
                        Dim newView As View = _View(depends.Name)
                        If newView IsNot Nothing Then
                            AddDependenciesObjectForView(newView, _destinationDB)
                            _destinationDB.AddObject(newView.Value)
                        End If
                    End If
                Case ObjectType.StoredProcedure
                    If _Storedprocedure IsNot Nothing Then
                        Dim newSP As Storedprocedure = _Storedprocedure(depends.Name)
                        If newSP IsNot Nothing Then
                            AddDependenciesObjectForStoredProc(newSP, _destinationDB)
                            _destinationDB.AddObject(newSP.Value)
                        End If
                    End If
            End Select
        Next
        ' Removed on the way out, so the same object can be expanded again from a different
        ' caller. The guard blocks cycles, not repeats.
        _dependsInProgress.Remove("F:" & fun.Name)
    End Sub


    'This function compare the dependencies child view and add child object for merge.
    Private Sub AddDependenciesObjectForView(ByVal currentView As View, ByVal _destinationDB As db)
        ' Follows the same traversal as AddDependenciesObjectForFunction, keyed with V:. The three
        ' methods call one another, so the guard list is shared across object types.
        If currentView.Depends Is Nothing Then
            Exit Sub
        End If
        If _dependsInProgress.Contains("V:" & currentView.Name) Then
            Exit Sub
        End If
        _dependsInProgress.Add("V:" & currentView.Name)
        For Each depends As depends In currentView.Depends.Values
            Select Case depends.Type
                Case ObjectType.view
                    If _View IsNot Nothing Then
                        Dim newView As View = _View(depends.Name)
                        If newView IsNot Nothing Then
                            'Recurisvely add the nested dependent objects also
                            AddDependenciesObjectForView(newView, _destinationDB)
                            _destinationDB.AddObject(newView.Value)
                        End If
                    End If
                Case ObjectType.StoredProcedure
                    If _Storedprocedure IsNot Nothing Then
                        Dim newSP As Storedprocedure = _Storedprocedure(depends.Name)
                        If newSP IsNot Nothing Then
                            AddDependenciesObjectForStoredProc(newSP, _destinationDB)
                            _destinationDB.AddObject(newSP.Value)
                        End If
                    End If
                Case ObjectType.Functions
                    If _Functions IsNot Nothing Then
                        Dim newFun As Functions = _Functions(depends.Name)
                        If newFun IsNot Nothing Then
                            AddDependenciesObjectForFunction(newFun, _destinationDB)
                            _destinationDB.AddObject(newFun.Value)
                        End If
                    End If
            End Select
        Next
        _dependsInProgress.Remove("V:" & currentView.Name)
    End Sub

    'This function compare the dependencies child storedProce and add child object for merge.
    Private Sub AddDependenciesObjectForStoredProc(ByVal storedProc As Storedprocedure, ByVal _destinationDB As db)
        If storedProc.Depends Is Nothing Then
            Exit Sub
        End If
        ' This is the procedure counterpart, keyed with P:.
        If _dependsInProgress.Contains("P:" & storedProc.Name) Then
            Exit Sub
        End If
        _dependsInProgress.Add("P:" & storedProc.Name)
        For Each depends As depends In storedProc.Depends.Values
            Select Case depends.Type
                Case ObjectType.StoredProcedure
                    If _Storedprocedure IsNot Nothing Then
                        Dim newSP As Storedprocedure = _Storedprocedure(depends.Name)
                        If newSP IsNot Nothing Then
                            'Recurisvely add the nested dependent objects also
                            AddDependenciesObjectForStoredProc(newSP, _destinationDB)
                            _destinationDB.AddObject(newSP.Value)
                        End If
                    End If
                Case ObjectType.view
                    If _View IsNot Nothing Then
                        Dim newView As View = _View(depends.Name)
                        If newView IsNot Nothing Then
                            AddDependenciesObjectForView(newView, _destinationDB)
                            _destinationDB.AddObject(newView.Value)
                        End If
                    End If
                Case ObjectType.Functions
                    If _Functions IsNot Nothing Then
                        Dim newFun As Functions = _Functions(depends.Name)
                        If newFun IsNot Nothing Then
                            AddDependenciesObjectForFunction(newFun, _destinationDB)
                            _destinationDB.AddObject(newFun.Value)
                        End If
                    End If
            End Select
        Next
        _dependsInProgress.Remove("P:" & storedProc.Name)
    End Sub

    'This function drops the triggers of the target DB and recreates the triggers of this DB there.
    'Function call during meargedb script.
    Private Sub meargeTrigger(ByVal _DBDestination As db)
        ' Triggers are not compared. Every trigger listed on a destination table is dropped
        ' through the destination connection, then every trigger here is re-created from its
        ' stored text as one batch each. Both lists are the ones SetValues loaded, not the tables
        ' as changed by MeargeTable.
        If _DBDestination.Tables IsNot Nothing Then
            For Each tempTable As Table In _DBDestination.Tables.Values
                If tempTable.Trigger IsNot Nothing Then
                    'Drop operation on Trigger
                    For Each Triggers As Triggers In tempTable.Trigger.Values
                        Triggers.Drop(_DBDestination.Conn)
                    Next
                End If
            Next
        End If
        If _Tables IsNot Nothing Then
            For Each tempTable As Table In _Tables.Values
                If tempTable.Trigger IsNot Nothing Then
                    For Each Triggers As Triggers In tempTable.Trigger.Values
                        'Create operation on Trigger
                        _DBDestination.AddObject(Triggers.Value)

                    Next
                End If
            Next
        End If
    End Sub

    'This Function storted the SortedTable in sortedTable Varival.
    Public Sub SortTable()
        ' Rebuilds the sorted list from the current _Tables on every call; the order itself comes
        ' from Table.SortTable.
        _SortedTable = _objTable.SortTable(_Tables)
        _IsTableSorted = True
    End Sub
    'This function alter the Functions script.moreover externally ALTER object not required.
    Public Function AlterScript(ByVal script As String, ByVal [Type] As ObjectType) As String

        ' Upgrade to Alter the object and the comparison with the result will just fail because of the change so host needs to handle this
        Dim tempregex As Regex
        ' Replaces every case-insensitive match, not only the first, and pads the replacement with
        ' spaces. The pattern needs CREATE, an optional whitespace character and then a literal
        ' space before the keyword: 'create procedure dbo.p' becomes ' ALTER PROCEDURE dbo.p'. Any
        ' other type returns the script unchanged.
        Select Case [Type]
            Case ObjectType.StoredProcedure
                tempregex = New Regex("\bCreate\s? PROCEDURE\b", RegexOptions.IgnoreCase)
                If tempregex.IsMatch(script) Then
                    script = tempregex.Replace(script, " ALTER PROCEDURE ")
                Else
                    ' For a procedure the only alternative at this point is a flat 'create proc'
                    tempregex = New Regex("\bCreate\s? PROC\b", RegexOptions.IgnoreCase)
                    ' \bPROC\b can't match inside PROCEDURE, so this branch rewrites only the
                    ' short form.
                    script = tempregex.Replace(script, " ALTER PROC ")
                End If
            Case ObjectType.Functions
                tempregex = New Regex("\bCreate\s? FUNCTION\b", RegexOptions.IgnoreCase)
                script = tempregex.Replace(script, " ALTER FUNCTION ")
            Case ObjectType.view
                tempregex = New Regex("\bCreate\s? VIEW\b", RegexOptions.IgnoreCase)
                script = tempregex.Replace(script, " ALTER VIEW ")
        End Select
        Return script
    End Function

    'This Function generate all SQL scripts for Function ,SP and View.
    Public Function FnGetScript() As String
        ' Builds one text with three sections in the order functions, views, procedures. Each
        ' section starts with a header comment and GO, and each script is followed by its own GO
        ' line. A Nothing hashtable is swapped for an empty one, so its section holds only its
        ' header. Within a section, scripts follow the Hashtable's enumeration order, which isn't
        ' sorted.
        Dim strValue As New StringBuilder
        strValue.Append(ControlChars.CrLf)
        strValue.Append("--genrating Script for Function")
        strValue.Append(ControlChars.CrLf)
        strValue.Append("GO")
        For Each fun As Functions In If(_Functions, New Hashtable).Values
            strValue.Append(ControlChars.CrLf)
            strValue.Append(fun.Value)
            strValue.Append(ControlChars.CrLf)
            strValue.Append("GO")
        Next

        strValue.Append(ControlChars.CrLf)
        strValue.Append("--genrating Script for View")
        strValue.Append(ControlChars.CrLf)
        strValue.Append("GO")
        For Each fun As View In If(_View, New Hashtable).Values
            strValue.Append(ControlChars.CrLf)
            strValue.Append(fun.Value)
            strValue.Append(ControlChars.CrLf)
            strValue.Append("GO")
        Next

        strValue.Append(ControlChars.CrLf)
        strValue.Append("--genrating Script for Sp")
        strValue.Append(ControlChars.CrLf)
        strValue.Append("GO")
        For Each fun As Storedprocedure In If(_Storedprocedure, New Hashtable).Values
            strValue.Append(ControlChars.CrLf)
            strValue.Append(fun.Value)
            strValue.Append(ControlChars.CrLf)
            strValue.Append("GO")
        Next
        Return strValue.ToString()
    End Function

    'This function drop the object form DB.
    Private Sub Drop(ByVal objectName As String, ByVal ObjType As ObjectType)
        ' Runs DROP FUNCTION, DROP PROCEDURE or DROP VIEW with the name exactly as given, executed
        ' via _connString rather than _conn. Any other type leaves the text empty. Errors are
        ' logged and swallowed, so the caller's loop carries on.
        Try
            If _conn.State = ConnectionState.Closed Then
                _conn = StandardFunction.fnSetConnection(_conn, _connString)
                _conn.Open()

            End If
            Dim CommandText As String = ""
            Select Case ObjType
                Case ObjectType.Functions
                    CommandText = "DROP FUNCTION " & objectName
                Case ObjectType.StoredProcedure
                    CommandText = ("Drop procedure " & objectName)
                Case ObjectType.view
                    CommandText = "DROP VIEW " & objectName
            End Select
            SqlHelper.ExecuteNonQuery(_connString, CommandType.Text, CommandText)
        Catch ex As Exception
            'Useful write to console for debug
            Log.write(ex.Message)
        Finally
            _conn.Close()
        End Try
    End Sub

    'This function drops all fucntions.
    Public Sub DropFunctions()
        ' Drops this instance's own functions from its own database, unlike the merge methods,
        ' which drop on the destination.
        If _Functions IsNot Nothing Then

            For Each fun As Functions In _Functions.Values
                Drop(fun.Name, ObjectType.Functions)
            Next
        End If

    End Sub

    'This function drops all Stored prcedures.
    Public Sub DropStoredProcedure()
        ' Drops this instance's own procedures from its own database.
        If _Storedprocedure IsNot Nothing Then

            For Each fun As Storedprocedure In _Storedprocedure.Values
                Drop(fun.Name, ObjectType.StoredProcedure)
            Next
        End If

    End Sub

    'This function drops all views.
    Public Sub DropView()
        ' Drops this instance's own views from its own database.
        If _View IsNot Nothing Then

            For Each fun As View In _View.Values
                Drop(fun.Name, ObjectType.view)
            Next
        End If

    End Sub

    Private Sub AddObject(ByVal value As String)
        ' Sends the whole script to sp_executesql as one NVARCHAR parameter, so it runs as a
        ' single batch with no GO splitting. GO is a client-side separator that SQL Server rejects
        ' inside such a batch; AddObjectWithGo handles scripts that contain it. Because the text
        ' is passed as a parameter, it needs no quote escaping.
        Try
            If _conn.State = ConnectionState.Closed Then
                _conn = StandardFunction.fnSetConnection(_conn, _connString)
                _conn.Open()

            End If
            Dim commandText As String = "exec sp_executesql  @val"
            Dim p As New SqlClient.SqlParameter("@val", SqlDbType.NVarChar)
            p.Value = value
            Dim params() As SqlParameter = New SqlParameter(0) {p}
            SqlHelper.ExecuteNonQuery(_connString, System.Data.CommandType.Text, commandText, params)
        Catch ex As Exception
            'Useful write to console for debug
            Log.write(ex.Message)
        Finally
            _conn.Close()
        End Try
    End Sub

    Private Sub AddObjectWithGo(ByVal value As String)
        Try
            If _conn.State = ConnectionState.Closed Then
                _conn = StandardFunction.fnSetConnection(_conn, _connString)
                _conn.Open()
            End If
            ' Pads every GO keyword onto its own line before splitting on lines holding only GO, so
            ' each batch is run by itself. Example: "A GO B GO" splits into "A", "B" and a trailing blank piece.
            value = Regex.Replace(value, "\sGO\b", ControlChars.CrLf & " GO " & ControlChars.CrLf)
            Dim str As Object
            str = Regex.Split(value, "^\s*GO\s*$", RegexOptions.Multiline)
            ' The final piece from the split is not executed; for a script that ends in GO, that
            ' piece is the blank remainder.
            For i As Integer = 0 To (UBound(str) - 1)
                ' A failing batch is logged and skipped so the batches after it still run.
                Try
                    value = str(i)
                    ' Batches run on Me.Conn, the connection opened above, whereas AddObject and
                    ' Drop execute via the connection string.
                    SqlHelper.ExecuteNonQuery(Me.Conn, CommandType.Text, value)
                Catch ex As Exception
                    Log.write(ex.Message)
                End Try

            Next

        Catch ex As Exception
            'Useful write to console for debug
            Log.write(ex.Message)
        Finally
            _conn.Close()
        End Try
    End Sub

End Class
