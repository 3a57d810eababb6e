' A plain stand-in for SQL Server, for running this project's code without one: speaks enough TDS
' on loopback for System.Data.SqlClient under Mono, keeps no data, and answers a command from the
' rows file a run or test gives it. This file: reading that file, anew for each command.
'
' The file, in sections; lines starting with # are comments, blank lines are skipped:
'   == database piece of command text      a section: the database (* for any), then the piece
'   col1<TAB>col2:int<TAB>@Out:int          a result set's column names, a type after a colon
'   a<TAB>12<TAB>7                          one line a row; NULL is a null, an empty non-text cell too
'   --                                      ends one result set; the next line names the next one's columns
' Types: int, bigint, decimal, float, date, bit; the rest are text. A column named @Name is no column
' but the value returned for the output parameter of that name.

''' <summary>One result set: column names and types, then its rows as the file's text.</summary>
Friend Class ResultSet
    Public ReadOnly Names As New List(Of String)
    Public ReadOnly Types As New List(Of String)
    Public ReadOnly Rows As New List(Of String())
End Class

''' <summary>The answer a section gives: its result sets and the output parameter values it names.</summary>
Friend Class Answer
    Public ReadOnly Sets As New List(Of ResultSet)
    Public ReadOnly Outputs As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) ' name -> {type, value}
End Class

Friend Module RowsFile
    Private ReadOnly Types As String() = {"int", "bigint", "decimal", "float", "date", "bit"}

    ''' <summary>The first section whose database fits and whose piece the command contains (case-insensitive); Nothing for none.</summary>
    Public Function Find(path As String, database As String, command As String) As Answer
        If String.IsNullOrEmpty(path) OrElse Not File.Exists(path) Then Return Nothing
        Dim lines = File.ReadAllLines(path)
        For i = 0 To lines.Length - 1
            If Not lines(i).StartsWith("== ") Then Continue For
            Dim head = lines(i).Substring(3).Trim(), cut = head.IndexOfAny({" "c, vbTab(0)})
            Dim db = If(cut < 0, head, head.Substring(0, cut)), piece = If(cut < 0, "", head.Substring(cut + 1).Trim())
            If (db = "*" OrElse String.Equals(db, database, StringComparison.OrdinalIgnoreCase)) AndAlso
               command.IndexOf(piece, StringComparison.OrdinalIgnoreCase) >= 0 Then Return Read(lines, i + 1)
        Next
        Return Nothing
    End Function

    Private Function Read(lines As String(), start As Integer) As Answer
        Dim answer As New Answer, current As ResultSet = Nothing
        For i = start To lines.Length
            Dim line = If(i < lines.Length, lines(i), "== ")
            If line.Trim() = "" OrElse line.StartsWith("#") Then Continue For
            If line.StartsWith("== ") OrElse line.Trim() = "--" Then ' the end of a result set
                If current IsNot Nothing Then Add(answer, current)
                If line.StartsWith("== ") Then Exit For
                current = Nothing
            ElseIf current Is Nothing Then
                current = New ResultSet
                For Each column In line.Split(vbTab(0))
                    Dim colon = column.LastIndexOf(":"c), type = If(colon > 0, column.Substring(colon + 1).Trim().ToLowerInvariant(), "")
                    If Not Types.Contains(type) Then type = "text" : colon = column.Length
                    current.Names.Add(column.Substring(0, colon).Trim()) : current.Types.Add(type)
                Next
            Else
                current.Rows.Add(line.Split(vbTab(0)))
            End If
        Next
        Return answer
    End Function

    ''' <summary>Adds the set without its @ columns, whose first-row values become the output parameters' values.</summary>
    Private Sub Add(answer As Answer, all As ResultSet)
        Dim result As New ResultSet, keep As New List(Of Integer)
        For c = 0 To all.Names.Count - 1
            If all.Names(c).StartsWith("@") Then
                answer.Outputs(all.Names(c)) = {all.Types(c), If(all.Rows.Count > 0 AndAlso c < all.Rows(0).Length, all.Rows(0)(c), "NULL")}
            Else
                keep.Add(c) : result.Names.Add(all.Names(c)) : result.Types.Add(all.Types(c))
            End If
        Next
        For Each row In all.Rows
            result.Rows.Add(keep.Select(Function(c) If(c < row.Length, row(c), "")).ToArray())
        Next
        If keep.Count > 0 Then answer.Sets.Add(result)
    End Sub
End Module
