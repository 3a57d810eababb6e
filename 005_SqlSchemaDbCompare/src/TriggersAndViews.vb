' Reads SQL Server trigger and view definitions from the sysobjects and syscomments catalog tables
' and loads them into Hashtables keyed by object name; it can also drop a trigger by name. Each
' GetValues method sets up the connection, runs a query through SqlHelper, turns the rows into
' Triggers or View objects with FillData, and closes the connection in Finally on every path. Only
' objects with category 0 are read, and when ReadText is false the definition text is left empty.
' Loading views also needs a dependency table, which is filtered for each view and handed to
' depends.
Imports System.Data.SqlClient
Imports libDAAB

''' <summary>
''' The values are explicit integers, and None is -1 so it stays apart from the positive codes.
''' </summary>
Public Enum ObjectType
      None = -1
    C = 1
    D = 2
    F = 3
    PK = 4
    UQ = 5
    Functions = 6
    StoredProcedure = 7
    view = 8
End Enum
Public Enum ModType
    add = 1
    alter = 2
    drop = 3
End Enum
Public Class Triggers

    ''' <summary>
    ''' Holds the query built by the last GetValues or GetValuesDT call; Drop builds its statement
    ''' in a local variable instead.
    ''' </summary>
    Private _strSql As String
    Private _Id As Integer
    Private _Name As String
    Private _Value As String

    Public Sub New()
    End Sub
    Public Sub New(ByVal id As Integer, ByVal Name As String, Optional ByVal Value As String = "")
        _Id = id
        _Name = Name
        _Value = Value
    End Sub
#Region "Property"

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return Me._Value
        End Get
        Set(ByVal Value As String)
            Me._Value = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Two objects match only when both the id and the name are equal.
    ''' </summary>
    Public Function Compare(ByVal _Function As Functions) As Boolean
        Return (Me._Id = _Function.Id And Me._Name = _Function.Name)
    End Function
    ''' <summary>
    ''' Returns a Hashtable of Triggers keyed by name, holding the triggers whose parent object is
    ''' tableId. It returns Nothing when no DataSet or no rows come back, so callers must test for
    ''' Nothing rather than for an empty table. The return type is not declared, so it is Object.
    ''' </summary>
    Public Function GetValues(ByVal tableId As Integer, ByVal conn As SqlConnection, ByVal ReadText As Boolean)

        Try
            Dim ht As New Hashtable
            Dim ds As New DataSet()

            fnSetConnection(conn)

            If ReadText Then
                ' The subquery joins every syscomments row of a trigger, in colid order, into one
                ' text value.
                _strSql = "select so.id,so.name,(select sc.text as [text()] from syscomments sc where sc.id = so.id order by sc.colid for xml path(''), type).value('.','nvarchar(max)')as text   from sysobjects so where so.xtype='TR' and so.category=0 and parent_obj =" & tableId
            Else
                _strSql = "select so.id,so.name   from sysobjects so where so.xtype='TR' and so.category=0 and parent_obj =" & tableId
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)

            If ds Is Nothing Then
                Return Nothing

            End If

            If ds.Tables(0).Rows.Count = 0 Then

                Return Nothing

            End If


            ht = FillData(ds.Tables(0), ReadText)


            Return ht

        Catch ex As Exception
            ' Only the message is kept, with "From Trigger" appended directly and no separator;
            ' Finally still closes the connection.
            Throw New Exception(ex.Message & "From Trigger")

        Finally
            conn.Close()

        End Try

    End Function
    ''' <summary>
    ''' Unlike GetValues, this returns the triggers of every table and includes parent_obj so the
    ''' caller can group them. It returns the DataTable as it is, so no triggers gives an empty
    ''' table rather than Nothing.
    ''' </summary>
    Public Function GetValuesDT(ByVal conn As SqlConnection, ByVal ReadText As Boolean) As DataTable

        Try
            Dim ht As New Hashtable
            Dim ds As New DataSet()

            fnSetConnection(conn)

            If ReadText Then
                _strSql = "select so.id,so.name,so.parent_obj,(select text from syscomments where id in (so.id))as text   from sysobjects so where so.xtype='TR' and so.category=0 "
            Else
                _strSql = "select so.id,so.name,so.parent_obj   from sysobjects so where so.xtype='TR' and so.category=0 "
            End If
            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)

            If ds Is Nothing Then
                Return Nothing

            End If

            Return ds.Tables(0)



        Catch ex As Exception
            Throw New Exception(ex.Message & "From Trigger")

        Finally
            conn.Close()

        End Try

    End Function
    ''' <summary>
    ''' Builds one Triggers object per row. A null id becomes -1, and a null name becomes "". Null
    ''' text also becomes "", as does text that was not read.
    ''' </summary>
    Public Function FillData(ByVal _Tempdt As DataTable, ByVal ReadText As Boolean) As Hashtable
        Dim ht As New Hashtable
        Dim j_Temp As Integer

        For j_Temp = 0 To _Tempdt.Rows.Count - 1
            Dim i As New Triggers
            'id
            If Not IsDBNull(_Tempdt.Rows(j_Temp)("id")) Then
                i.Id = Convert.ToInt32(_Tempdt.Rows(j_Temp)("id"))
            Else

                'created=null
                i.Id = -1
            End If
            'name
            If Not IsDBNull(_Tempdt.Rows(j_Temp)("name")) Then
                i.Name = Convert.ToString(_Tempdt.Rows(j_Temp)("name"))
            Else

                'created=null
                i.Name = ""
            End If
            'text
            If ReadText Then
                If Not IsDBNull(_Tempdt.Rows(j_Temp)("text")) Then
                    i.Value = Convert.ToString(_Tempdt.Rows(j_Temp)("text"))
                Else

                    'created=null
                    i.Value = ""
                End If
            Else
                i.Value = ""
            End If

            
            ' Hashtable.Add throws when the key is already present. Two rows with the same name,
            ' or two null names that both became "", therefore make the whole call fail.
            ht.Add(i.Name, i)


        Next

        Return ht
    End Function

    Public Sub Drop(ByVal conn As SqlConnection)
        Try
            fnSetConnection(conn)

            ' Each closing bracket in the name is doubled so the bracketed identifier stays
            ' intact; for example, a]b becomes [a]]b].
            Dim _strSql As String = " DROP TRIGGER [" & Replace(_Name, "]", "]]") & "]"

            SqlHelper.ExecuteNonQuery(conn, CommandType.Text, _strSql)
        Catch ex As Exception
            ' Failures are only logged, so the caller cannot tell from Drop whether the trigger
            ' was removed.
            Log.write(ex.Message)
        Finally

            conn.Close()
        End Try


    End Sub


End Class
Public Class View
    Private _strSql As String
    Private _Id As Integer
    Private _Name As String
    Private _Value As String
    ''' <summary>
    ''' Dependency entries for this view, built by depends.FillData from the rows of the dependency
    ''' table whose id matches the view's id.
    ''' </summary>
    Private _Depends As Hashtable

    Public Sub New()
    End Sub
    Public Sub New(ByVal id As Integer, ByVal Name As String, Optional ByVal Value As String = "")
        _Id = id
        _Name = Name
        _Value = Value

    End Sub
#Region "Property"

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal Value As String)
            Me._Name = Value
        End Set
    End Property
    Public Property Value() As String
        Get
            Return Me._Value
        End Get
        Set(ByVal Value As String)
            Me._Value = Value
        End Set

    End Property

    Public Property Depends() As Hashtable
        Get
            Return Me._Depends
        End Get
        Set(ByVal ht As Hashtable)
            Me._Depends = ht
        End Set
    End Property
#End Region

    Public Function Compare(ByVal _view As View) As Boolean
        Return (Me._Id = _view.Id And Me._Name = _view.Name)
    End Function
    ''' <summary>
    ''' dtdepends must have an id column. Its DefaultView filter is changed during the call and
    ''' cleared after each view. Like the trigger version, this returns Nothing when there are no
    ''' rows.
    ''' </summary>
    Public Function GetValues(ByVal conn As SqlConnection, ByVal ReadText As Boolean, ByVal dtdepends As DataTable)

        Try
            Dim ht As New Hashtable
            Dim ds As New DataSet()

            fnSetConnection(conn)

            If ReadText Then
                ' With text, a view stored in several syscomments chunks yields several rows with
                ' the same id and name. The rows are ordered by colid so FillData can join the
                ' chunks in sequence.
                _strSql = "SELECT so.id,so.name ,sc.text from sysobjects so " & _
                          " INNER JOIN syscomments sc ON so.id = sc.id " & _
                          " WHERE so.xtype='V' AND so.category=0 ORDER BY so.id, sc.colid"
            Else
                ' Without text there is one row per view, so FillData does no joining.
                _strSql = "SELECT so.id,so.name from sysobjects so " & _
                         " WHERE so.xtype='V' AND so.category=0"
            End If

            ds = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)

            If ds Is Nothing Then
                Return Nothing

            End If

            If ds.Tables(0).Rows.Count = 0 Then
                Return Nothing

            End If

            ht = FillData(ds.Tables(0), conn, ReadText, dtdepends)


            Return ht

        Catch ex As Exception
            ' The message gets "From View" appended with no separator, and the connection is still
            ' closed.
            Throw New Exception(ex.Message & "From View")
        Finally
            conn.Close()

        End Try

    End Function

    ''' <summary>
    ''' Reached only through GetValues, and it relies on the rows for one view arriving together and
    ''' in chunk order.
    ''' </summary>
    Private Function FillData(ByVal _Tempdt As DataTable, ByVal conn As SqlConnection, ByVal Readtext As Boolean, ByVal dtdepends As DataTable) As Hashtable
        Dim ht As New Hashtable
        For j_Temp As Integer = 0 To _Tempdt.Rows.Count - 1
            Dim i As New View
            'id
            If Not IsDBNull(_Tempdt.Rows(j_Temp)("id")) Then
                i.Id = Convert.ToInt32(_Tempdt.Rows(j_Temp)("id"))
            Else

                'created=null
                i.Id = -1
            End If
            'name
            If Not IsDBNull(_Tempdt.Rows(j_Temp)("name")) Then
                i.Name = Convert.ToString(_Tempdt.Rows(j_Temp)("name"))
            Else

                'created=null
                i.Name = ""
            End If

            'text
            If Readtext Then
                If Not IsDBNull(_Tempdt.Rows(j_Temp)("text")) Then
                    i.Value = Convert.ToString(_Tempdt.Rows(j_Temp)("text"))
                Else
                    'created=null
                    i.Value = ""
                End If
            Else
                i.Value = ""
            End If

            ' Filters the table to this view's id, passes a filtered copy through ToTable, and
            ' then clears the filter so the next row and later users see the full table.
            dtdepends.DefaultView.RowFilter = "id=" & i.Id
            Dim _depends As New depends
            i.Depends = _depends.FillData(dtdepends.DefaultView.ToTable)
            dtdepends.DefaultView.RowFilter = ""


            ' Begin for Join
            If Not ht.Contains(i.Name) Then
                ht.Add(i.Name, i)
            Else

                Dim o As New View
                o = ht.Item(i.Name)
                o.Value += i.Value

                ht.Remove(i.Name)
                ht.Add(o.Name, o)
            End If
        Next
        Return ht
    End Function
End Class
