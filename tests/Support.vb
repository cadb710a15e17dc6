Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the logging database that .ci/run creates, and the message boxes that the
''' code shows, answered in-process.
''' </summary>
Module Support
    Public Const Settings As String = "HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase"

    ''' <summary>Points the LoggingDatabase settings at the database that the README sets up.</summary>
    Public Sub UseTestDatabase(Optional ByVal password As String = "octopus")
        My.Computer.Registry.SetValue(Settings, "username", "octopus")
        My.Computer.Registry.SetValue(Settings, "password", password)
        My.Computer.Registry.SetValue(Settings, "dbname", "gsoctopus")
    End Sub

    ''' <summary>Removes LaserSource settings, as on a new install.</summary>
    Public Sub ForgetSettings(ParamArray names() As String)
        Using key = My.Computer.Registry.CurrentUser.CreateSubKey("GEMScriptor\LaserSource")
            For Each name In names
                key.DeleteValue(name, False)
            Next
        End Using
    End Sub

    Public Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
        Using connection As New MySqlConnection("Server=localhost;User ID=octopus;Password=octopus;Database=gsoctopus")
            connection.Open()
            Using command As New MySqlCommand(sql, connection)
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Waits for the next message box, presses its button of that text and gives the box's message.
    ''' </summary>
    Public Function Answer(ByVal button As String, Optional ByVal seconds As Integer = 120) As Task(Of String)
        Return Task.Run(Function()
                            Dim limit = DateTime.Now.AddSeconds(seconds)
                            While DateTime.Now < limit
                                For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                    Dim pressed = box.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text = button)
                                    If pressed Is Nothing Then Continue For
                                    Dim message = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                    box.Invoke(Sub() pressed.PerformClick())
                                    While Application.OpenForms.Cast(Of Form).Contains(box)
                                        Thread.Sleep(20)
                                    End While
                                    Return message
                                Next
                                Thread.Sleep(50)
                            End While
                            Throw New TimeoutException("No message box with a " & button & " button")
                        End Function)
    End Function

    ''' <summary>Waits until the condition holds, failing after the time limit.</summary>
    Public Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 120)
        Dim limit = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > limit Then Throw New TimeoutException("Condition not met in " & seconds & " s")
            Thread.Sleep(50)
        End While
    End Sub
End Module

Module Logs
    ''' <summary>The log file as it stands, read while the laser threads may still write to it.</summary>
    Public Function LogText() As String
        Using reader As New IO.StreamReader(New IO.FileStream(Logger.LogFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function
End Module
