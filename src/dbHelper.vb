Imports System.Data.SqlClient

Namespace Global.melralin.solutions.swdbhelper

    Public Class dbHelper

        ''' <summary>
        ''' Opens the connection when it is closed and runs commandText on it. Closing the reader
        ''' closes the connection again.
        ''' </summary>
        Public Shared Function ExecuteReader(ByVal connection As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String) As SqlDataReader
            If connection.State = ConnectionState.Closed Then connection.Open()
            Dim cmd As New SqlCommand(commandText, connection)
            cmd.CommandType = commandType
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        End Function

    End Class

End Namespace
