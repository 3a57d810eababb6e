' Shared helpers for the schema classes: connection preparation, the bracket and parenthesis
' wrappers used in generated scripts, and checks for which SQL types take a length or a scale.
Imports System.Data.SqlClient

Module StandardFunction
    Public Const space As String = " "
    Private connectionCount As Integer = 0
    ''' <summary>
    ''' Creates a connection when given Nothing, and closes an open one before replacing its
    ''' connection string.
    ''' </summary>
    Public Function fnSetConnection(ByVal conn As SqlConnection, ByVal connString As String) As SqlConnection
        If conn Is Nothing Then
            conn = New SqlConnection()
        End If
        If conn.State = ConnectionState.Open Then
            conn.Close()
        End If
        conn.ConnectionString = connString
        Return conn
    End Function
    ''' <summary>
    ''' Closes an open connection and counts the call in connectionCount. Passing Nothing fails when
    ''' State is read, and that error is rethrown as a plain Exception.
    ''' </summary>
    Public Function fnSetConnection(ByVal conn As SqlConnection) As SqlConnection
        Try
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If

            connectionCount += 1
            Return conn
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function
    Function box(ByVal s As String) As String
        Return "[" & s & "]"
    End Function
    Function round(ByVal s As String) As String
        Return "(" & s & ")"
    End Function
    Public Function AllowLength(ByVal dataType As String) As Boolean
        Dim dtType As String = dataType.ToLower()
        ' Matching ignores case and surrounding spaces. decimal and numeric pass here and also in
        ' AllowScale.
        Return dtType.Trim() = "varchar" Or dtType.Trim() = "char" Or _
        dtType.Trim() = "nvarchar" Or dtType.Trim() = "nchar" Or _
        dtType.Trim() = "decimal" Or dtType.Trim() = "numeric" Or _
         dtType.Trim() = "varbinary"
    End Function
    Public Function AllowScale(ByVal dataType As String) As Boolean
        Dim dtType As String = dataType.ToLower()

        Return dtType.Trim() = "decimal" Or dtType.ToLower().Trim() = "numeric"
    End Function
End Module
