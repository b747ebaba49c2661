Module conn
    ''' <summary>
    ''' Opens a new connection to the branch database named "branch" in App.config. When it can't
    ''' be opened the error is logged and the connection comes back closed, so callers test
    ''' State = ConnectionState.Open before they use it, and close and dispose it afterwards.
    ''' </summary>
    Public Function Get_Connection() As SqlClient.SqlConnection
        Dim _connection As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("branch").ConnectionString)
        Try
            _connection.Open()
        Catch ex As Exception
            code.Msgbox(ex.Message, EventLogEntryType.Error)
        End Try
        Return _connection
    End Function
End Module
