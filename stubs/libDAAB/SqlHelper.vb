' A small stand-in for the Data Access Application Block's SqlHelper, which no package registry
' serves. It holds only the overloads this project calls and hands each call on to
' System.Data.SqlClient: a closed connection is opened for the call and closed again, a
' transaction runs on its own connection, and a DataSet is filled with a SqlDataAdapter.
Namespace libDAAB
    ''' <summary>
    ''' Each overload builds its command and runs it through Run, which opens a closed connection
    ''' only for that call. Unlike the Data Access Application Block, which throws an argument
    ''' exception for a null connection or for a transaction already committed or rolled back,
    ''' nothing is checked here, so such calls fail only when the missing connection is first used.
    ''' </summary>
    Public NotInheritable Class SqlHelper
        Private Sub New()
        End Sub

        Private Shared Function MakeCommand(ByVal connection As SqlConnection, ByVal transaction As SqlTransaction, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters As SqlParameter()) As SqlCommand
            Dim cmd As New SqlCommand(commandText, connection, transaction)
            cmd.CommandType = commandType
            If commandParameters IsNot Nothing Then
                For Each p As SqlParameter In commandParameters
                    If p Is Nothing Then Continue For
                    If p.Value Is Nothing AndAlso (p.Direction = ParameterDirection.Input OrElse p.Direction = ParameterDirection.InputOutput) Then p.Value = DBNull.Value
                    cmd.Parameters.Add(p)
                Next
            End If
            Return cmd
        End Function

        ' Runs work on the connection, opening it first and closing it after when it came closed.
        Private Shared Function Run(Of T)(ByVal connection As SqlConnection, ByVal transaction As SqlTransaction, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters As SqlParameter(), ByVal work As Func(Of SqlCommand, T)) As T
            Dim mustClose As Boolean = connection.State <> ConnectionState.Open
            If mustClose Then connection.Open()
            Dim cmd As SqlCommand = MakeCommand(connection, transaction, commandType, commandText, commandParameters)
            Try
                Return work(cmd)
            Finally
                cmd.Parameters.Clear()
                If mustClose Then connection.Close()
            End Try
        End Function

        Private Shared Function Fill(ByVal cmd As SqlCommand) As DataSet
            Dim ds As New DataSet
            Using da As New SqlDataAdapter(cmd)
                da.Fill(ds)
            End Using
            Return ds
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Integer
            Return Run(connection, Nothing, commandType, commandText, commandParameters, Function(c) c.ExecuteNonQuery())
        End Function

        Public Shared Function ExecuteNonQuery(ByVal transaction As SqlTransaction, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Integer
            Return Run(transaction.Connection, transaction, commandType, commandText, commandParameters, Function(c) c.ExecuteNonQuery())
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Integer
            Using cn As New SqlConnection(connectionString)
                Return ExecuteNonQuery(cn, commandType, commandText, commandParameters)
            End Using
        End Function

        Public Shared Function ExecuteDataset(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As DataSet
            Return Run(connection, Nothing, commandType, commandText, commandParameters, AddressOf Fill)
        End Function

        Public Shared Function ExecuteDataset(ByVal transaction As SqlTransaction, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As DataSet
            Return Run(transaction.Connection, transaction, commandType, commandText, commandParameters, AddressOf Fill)
        End Function

        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As DataSet
            Using cn As New SqlConnection(connectionString)
                Return ExecuteDataset(cn, commandType, commandText, commandParameters)
            End Using
        End Function

        Public Shared Function ExecuteScalar(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Object
            Return Run(connection, Nothing, commandType, commandText, commandParameters, Function(c) c.ExecuteScalar())
        End Function

        Public Shared Function ExecuteScalar(ByVal transaction As SqlTransaction, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters As SqlParameter()) As Object
            Return Run(transaction.Connection, transaction, commandType, commandText, commandParameters, Function(c) c.ExecuteScalar())
        End Function
    End Class
End Namespace
