''' <summary>
''' Reads and writes string values under the GEMScriptor key of HKEY_CURRENT_USER, with REG_GetValue
''' optionally calling REG_WriteKey to store its result.
''' </summary>
Public Class WindowsRegEdit
    'Registry reader and writer into the Current User Section using the Registry class
    Public Function REG_GetValue(ByVal DirName As String, ByVal name As String, Optional ByVal ReturnIfNotExist As String = "", Optional ByVal WriteIfNotExist As Boolean = False) As String
        Try
            ' If the value is missing, the default comes back; if the key is missing, GetValue
            ' returns Nothing, ToString throws, and the default is kept.
            ReturnIfNotExist = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\" & DirName, name, ReturnIfNotExist).ToString
        Catch ex As Exception
        End Try


        ' This rewrites any non-empty result, even one that already existed, but never stores an
        ' empty string.
        If WriteIfNotExist = True And ReturnIfNotExist <> "" Then
            REG_WriteKey(DirName, name, ReturnIfNotExist)
        End If

        Return (ReturnIfNotExist)
    End Function
    Public Sub REG_WriteKey(ByVal DirName As String, ByVal KeyName As String, ByVal KeyValue As String)
        Try
            ' SetValue creates the key path if it is missing.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\" & DirName, KeyName, KeyValue)
        Catch ex As Exception
            MsgBox("Unable to write Registry!" & vbLf & ex.Message)
        End Try
    End Sub
End Class
