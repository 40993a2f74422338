' Stands in for the DotNetNuke host's Microsoft.ApplicationBlocks.Data: SqlHelper's calls, done with System.Data.SqlClient.
Namespace Microsoft.ApplicationBlocks.Data

    Public NotInheritable Class SqlHelper

        ' Runs the command on a new connection; a reader keeps its connection until it is closed.
        ' The parameters are detached when the call is done, so that a caller can hand them to another.
        Private Shared Function Execute(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal commandParameters() As SqlParameter, ByVal keepOpen As Boolean, ByVal work As Func(Of SqlCommand, Object)) As Object
            Dim connection As New SqlConnection(connectionString)
            Dim command As New SqlCommand(commandText, connection)
            command.CommandType = commandType
            ' Parameters are attached exactly as given, so one whose Value is Nothing stays
            ' Nothing; the library's SqlHelper first sets such input parameters to DBNull.
            If commandParameters IsNot Nothing Then command.Parameters.AddRange(commandParameters)
            Try
                connection.Open()
                Return work(command)
            Catch When keepOpen
                connection.Close()
                Throw
            Finally
                command.Parameters.Clear()
                If Not keepOpen Then connection.Close()
            End Try
        End Function

        Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As SqlDataReader
            Return Execute(connectionString, commandType, commandText, commandParameters, True, Function(command) command.ExecuteReader(CommandBehavior.CloseConnection))
        End Function

        Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Object
            Return Execute(connectionString, commandType, commandText, commandParameters, False, Function(command) command.ExecuteScalar())
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As Integer
            Return Execute(connectionString, commandType, commandText, commandParameters, False, Function(command) command.ExecuteNonQuery())
        End Function

        Public Shared Function ExecuteDataset(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String, ByVal ParamArray commandParameters() As SqlParameter) As DataSet
            Return Execute(connectionString, commandType, commandText, commandParameters, False,
                Function(command)
                    Dim result As New DataSet
                    Dim adapter As New SqlDataAdapter(command)
                    adapter.Fill(result)
                    Return result
                End Function)
        End Function

    End Class

End Namespace
