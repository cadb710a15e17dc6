Imports System.IO

''' <summary>
''' One shared log for the whole program. Each message is appended to Octopus.log in the working
''' folder as one line with its time and level (0 for events, 1 for detail). Callers on several
''' threads may write at once; the lock keeps their lines whole.
''' </summary>
Public Class Logger
    Public Const LogFile As String = "Octopus.log"

    Private Shared Singleton As Logger
    Private Shared Sync As New Object

    Public Shared Function GetInstance() As Logger
        SyncLock (Sync)
            If Singleton Is Nothing Then
                Singleton = New Logger
            End If
            Return Singleton
        End SyncLock
    End Function

    Private Sub New()
    End Sub

    Public Sub Debug(ByVal message As String, Optional ByVal level As Integer = 0)
        SyncLock (Sync)
            File.AppendAllText(LogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " [" & level & "] " & message & vbLf)
        End SyncLock
    End Sub
End Class
