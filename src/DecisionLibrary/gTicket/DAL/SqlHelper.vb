Imports System.Data.SqlClient

Namespace gTicket.DAL
''' <summary>
''' Runs stored procedures against the gTicket database.
''' </summary>
Public NotInheritable Class SqlHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the stored procedure with the given parameters. Closing the reader closes its
    ''' connection. The parameters are taken off the command afterwards, so the same objects can be
    ''' passed to another call.
    ''' </summary>
    Public Shared Function ExecuteReader(connectionString As String, storedProcedureName As String, commandParameters As SqlParameter()) As SqlDataReader
        Dim connection As New SqlConnection(connectionString)
        Dim command As New SqlCommand(storedProcedureName, connection)
        command.CommandType = CommandType.StoredProcedure
        Try
            command.Parameters.AddRange(commandParameters)
            connection.Open()
            Return command.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            connection.Close()
            Throw
        Finally
            command.Parameters.Clear()
        End Try
    End Function

End Class
End Namespace
