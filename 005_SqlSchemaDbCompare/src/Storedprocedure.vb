' Loads the user stored procedures (sysobjects xtype 'P', category 0) of a SQL Server database
' into a Hashtable keyed by name, in the same pattern as the function loader. GetValues chooses a
' query with or without the syscomments text, runs it through SqlHelper and passes the rows to
' FillData. FillData builds a Storedprocedure per row and attaches the caller's dtdepends rows for
' its id through depends.FillData. It then folds repeated names into one entry by concatenating
' their text.
Imports libDAAB
Imports System.Data.SqlClient
Public Class Storedprocedure
    Private _strSql As String
    Private _Id As Integer
    Private _Name As String
    Private _Value As String
    Private _Depends As Hashtable

    Public Sub New()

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
    Public Property Depends() As Hashtable
        Get
            Return _Depends

        End Get
        Set(ByVal value As Hashtable)
            _Depends = value
        End Set
    End Property

#Region "Storedprocedure"
    'Compare Storedprocedure objects
    Public Function Compare(ByVal _Storedprocedure As Storedprocedure) As Boolean

        ' Equality looks only at Id and Name, so differing bodies or dependencies still compare
        ' equal.
        Return Me._Id = _Storedprocedure.Id And Me._Name = _Storedprocedure.Name
    End Function
    ''' <summary>
    ''' Returns Nothing, not an empty Hashtable, when no dataset or no rows come back. Errors are
    ''' rethrown with "From Sp" appended, and the Finally block closes the connection on every path.
    ''' </summary>
    Public Function GetValues(ByVal conn As SqlConnection, ByVal ReadText As Boolean, ByVal dtdepends As DataTable)
        Try
            Dim _Storedprocedures As Hashtable = New Hashtable
            Dim DtSp As DataSet = New DataSet()
            fnSetConnection(conn)
            If ReadText = True Then
                ' Ordering by id, number and then colid keeps the text chunks of each procedure,
                ' and of each member of a numbered group, together and in sequence. FillData
                ' depends on this order when it concatenates them by name.
                _strSql = "SELECT so.id,so.name ,sc.text from sysobjects so 	INNER JOIN syscomments sc ON so.id = sc.id  WHERE so.xtype='P' AND so.category=0 ORDER BY so.id, sc.number, sc.colid"
            Else
                _strSql = "SELECT so.id,so.name  from sysobjects so   WHERE so.xtype='P' AND so.category=0"

            End If
            DtSp = SqlHelper.ExecuteDataset(conn, CommandType.Text, _strSql)
            If DtSp Is Nothing Then
                Return Nothing
            End If
            If DtSp.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If
            _Storedprocedures = FillData(DtSp.Tables(0), conn, ReadText, dtdepends)
            Return _Storedprocedures
        Catch ex As Exception
            Throw New Exception(ex.Message & "From Sp")
        Finally
            conn.Close()

        End Try
    End Function
    Private Function FillData(ByVal _Tempdt As DataTable, ByVal conn As SqlConnection, ByVal ReadText As Boolean, ByVal dtdepends As DataTable) As Hashtable
        Dim _Storedprocedures As New Hashtable
        For I As Integer = 0 To _Tempdt.Rows.Count - 1 Step 1
            Dim SP As New Storedprocedure
            If IsDBNull(_Tempdt.Rows(I).Item("id")) = False Then
                SP.Id = _Tempdt.Rows(I).Item("id")
            Else
                SP.Id = -1

            End If
            If IsDBNull(_Tempdt.Rows(I).Item("name")) = False Then
                SP.Name = _Tempdt.Rows(I).Item("name")
            Else
                SP.Name = ""
            End If
            If ReadText = True Then
                If IsDBNull(_Tempdt.Rows(I).Item("text")) = False Then
                    SP.Value = _Tempdt.Rows(I).Item("text")
                Else
                    SP.Value = ""
                End If
            Else
                SP.Value = ""
            End If
            Dim _depends As depends
            _depends = New depends
            ' A null id becomes -1 above, so such a row filters on id=-1.
            dtdepends.DefaultView.RowFilter = "id=" & SP.Id
            SP.Depends = _depends.FillData(dtdepends.DefaultView.ToTable())
            ' Clearing the filter after each row leaves dtdepends.DefaultView unfiltered when
            ' FillData returns.
            dtdepends.DefaultView.RowFilter = ""
            ' A repeated name appends its text to the first entry, whose Id and Depends are kept.
            ' Numbered procedures that share a name therefore merge into one Value, for example
            ' chunks "A" then "B" give "AB".
            If _Storedprocedures.Contains(SP.Name) = False Then
                _Storedprocedures.Add(SP.Name, SP)
            Else
                Dim _SPtmp As New Storedprocedure
                _SPtmp = _Storedprocedures(SP.Name)
                _SPtmp.Value += SP.Value
                _Storedprocedures(_SPtmp.Name) = _SPtmp
            End If
        Next
        Return _Storedprocedures
    End Function
#End Region
End Class
