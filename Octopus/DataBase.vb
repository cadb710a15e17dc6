Imports MySqlConnector

''' <summary>
''' Runs one statement on the logging database of this machine, with the user, password and
''' database of the LoggingDatabase registry settings, read at every call.
''' </summary>
Public Class DataBase
    ''' <summary>
    ''' True when the statement ran. A failed connection or statement gives False, never an
    ''' exception, so the caller can keep the statement for recovery.
    ''' </summary>
    Public Function Exec(ByVal sql As String) As Boolean
        Const Settings As String = "HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase"
        Dim builder As New MySqlConnectionStringBuilder With {
            .Server = "localhost",
            .UserID = My.Computer.Registry.GetValue(Settings, "username", ""),
            .Password = My.Computer.Registry.GetValue(Settings, "password", ""),
            .Database = My.Computer.Registry.GetValue(Settings, "dbname", "")
        }
        Try
            Using connection As New MySqlConnection(builder.ConnectionString)
                connection.Open()
                Using command As New MySqlCommand(sql, connection)
                    command.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
