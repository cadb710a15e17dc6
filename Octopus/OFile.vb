Imports System.IO

''' <summary>
''' The recovery file: statements that could not be written to the database are appended to
''' C:\temp_mysql\recovery.sql, which OProcess.Recovery("recovery.sql") replays. A new file first
''' selects the logging database of the dbname setting, since the replay names none.
''' </summary>
Public Class OFile
    Public Const RecoveryFile As String = "C:\temp_mysql\recovery.sql"

    Public Sub writeSQL(ByVal sql As String)
        SyncLock GetType(OFile)
            If Not File.Exists(RecoveryFile) Then
                Directory.CreateDirectory("C:\temp_mysql")
                File.WriteAllText(RecoveryFile, "USE `" & My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "dbname", "") & "`;" & vbLf)
            End If
            File.AppendAllText(RecoveryFile, sql & vbLf)
        End SyncLock
    End Sub
End Class
