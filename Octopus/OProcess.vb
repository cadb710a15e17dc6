Imports System.IO

''' <summary>
''' Drives mysql and mysqldump for script updates, recovery and export. Every file passes through
''' C:\temp_mysql, and each applied script is archived in its backup folder.
''' </summary>
Public Class OProcess
    Dim logs As Logger = Logger.GetInstance
    Public Sub New()
        Try
            'make temp directory if not exists
            If (Not System.IO.Directory.Exists("C:\temp_mysql\backup")) Then
                ' CreateDirectory also creates C:\temp_mysql. All scripts, dumps and backups are
                ' expected under that folder.
                System.IO.Directory.CreateDirectory("C:\temp_mysql\backup")
            End If
            If (Not System.IO.Directory.Exists("C:\temp_mysql\Errors")) Then
                System.IO.Directory.CreateDirectory("C:\temp_mysql\Errors")
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    '***************************************************'
    '**       Import Database from .sql to GEM        **'
    '***************************************************'

    Public Event ImportdbStatus(ByVal status As Integer)

    ''' <summary>
    ''' import Database from sql
    ''' </summary>
    ''' <param name="path">file path</param>
    Public Sub importDB(ByVal path As String, ByVal admin As Boolean)
        'Declare USERNAME and PASSWORD from registry
        Dim USERNAME As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "username", Nothing)
        Dim PASSWORD As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "password", Nothing)

        'Declare MSG error Length from registry(Default : 74)
        If (My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", Nothing) Is Nothing) Then
            ' The default is written to the registry so the read below never returns Nothing.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", "74")
        End If
        'Declare DB version from registry(Default : 1.0.0.0)
        If (My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "updatev", Nothing) Is Nothing) Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "updatev", "1.0.0.0")
        End If

        Dim msgLength As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", Nothing)

        'Declare DB version from registry
        Dim regver As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "updatev", Nothing)

        Dim answer As MsgBoxResult

        'check saved version
        If version(path) Is Nothing Then Exit Sub
        If vCompare(regver, version(path)) = True Then
            answer = MsgBox("The current databse version is more recent than the one you are going to apply." & vbLf & "Force update?", MsgBoxStyle.YesNo)
        End If
        ' answer stays at its default and never equals Yes unless the prompt was shown. An older
        ' registry version therefore runs without asking.
        If answer = MsgBoxResult.Yes Or Not vCompare(regver, version(path)) Then

            Dim cmd As New Process
            Dim message As String = "" ' declare message error
            Dim swr As StreamWriter

            'Define process to run(mysql) with parameters.
            With cmd.StartInfo
                .CreateNoWindow = True
                .FileName = "mysql.exe"
                ' The password is attached to -p with no space, as mysql requires. path is a file
                ' name relative to C:\temp_mysql.
                .Arguments = QuoteArg("-u" & USERNAME) & " " & QuoteArg("-p" & PASSWORD) & " -e " & QuoteArg("source C:\temp_mysql\" & path)
                .UseShellExecute = False
                .RedirectStandardError = True
                .RedirectStandardInput = True
                .RedirectStandardOutput = True
            End With
            'Run Proccess
            cmd.Start()
            ' The script's result output is read and dropped, so a full pipe never blocks mysql.
            cmd.BeginOutputReadLine()

            ' Closing standard input gives the tool an immediate end of input, so it never waits
            ' for keyboard input.
            swr = cmd.StandardInput
            swr.Close()
            'Wait to exit from mysql
            Using reader As StreamReader = cmd.StandardError

                'Read message error
                message = reader.ReadToEnd()
            End Using

            'Get warning messages
            If Not message = "" And message.Length > Val(msgLength) Then
                If admin Then
                    MsgBox(message)
                Else
                    MsgBox("Error while updating Database")
                End If
                'Wait to exit from mysql proccess
                cmd.WaitForExit()
                cmd.Close()
                cmd.Dispose()

                logs.Debug("UPDATE DB ERROR:" & message.Replace("\\", "\\").Replace("'", "`"), 0)
            Else
                Try
                    'Everything is ok. error Is 0
                    MsgBox("Update Done")
                    'Wait to exit from mysql proccess
                    cmd.WaitForExit()
                    cmd.Close()
                    cmd.Dispose()

                    logs.Debug("WarningMessage DB:" & message.Replace("\\", "\\").Replace("'", "`"), 0)
                    Dim NowTime As DateTime = DateTime.Now
                    Dim timeForBackup As String = NowTime.ToString("yyyy_MM_dd HH_mm_ss")
                    'backup old db
                    File.Copy("C:\temp_mysql\" + path, "C:\temp_mysql\backup\Update " + timeForBackup + ".sql")
                    'register new version
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "updatev", version(path))
                    logs.Debug("Success db update : " & version(path), 0)
                    'delete db file
                    My.Computer.FileSystem.DeleteFile("C:\temp_mysql\" & path)
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
            End If
        End If

    End Sub
    ''' <summary>
    ''' Get Db version from file
    ''' </summary>
    ''' <param name="filename">your file</param>
    ''' <returns>Version, or Nothing when the file or its first line can't be read</returns>
    Private Function version(ByVal filename As String) As String
        Dim ver As String = ""
        Try
            ' Reads the same file that importDB later runs. importDB calls this once to check that
            ' it can be read, once for each version comparison and once more to register it.
            Dim sr As StreamReader = New StreamReader("C:\temp_mysql\" & filename)
            ver = sr.ReadLine
            sr.Close()
            sr.Dispose()
            Return ver.Substring(3, 7)
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' comapre two version number
    ''' </summary>
    ''' <param name="regV">base version</param>
    ''' <param name="fileV">new Version</param>
    ''' <returns>True when the base version is equal or newer</returns>
    Private Function vCompare(ByVal regV As String, ByVal fileV As String) As Boolean

        ' When the registry version is equal or newer => answer = true.
        Dim answer As Boolean = False
        Dim fv As String
        Dim rv As String = regV.Chars(0) + regV.Chars(2) + regV.Chars(4) + regV.Chars(6)  'total numeric charakters of registry EX : 1.0.0.0 To 1000.
        fv = fileV.Chars(0) + fileV.Chars(2) + fileV.Chars(4) + fileV.Chars(6)
        ' Equal versions also return True, so reapplying the same script asks for confirmation.
        If Val(rv) >= Val(fv) Then answer = True

        Return answer
    End Function

    '***************************************************'
    '**       Recovery Database from .sql to GEM      **'
    '***************************************************'

    Public Event RecoveryStatus(ByVal status As Integer)

    ''' <summary>
    ''' recover Database from sql
    ''' </summary>
    ''' <param name="path">file path</param>
    Public Sub Recovery(ByVal path As String)
        'Declare USERNAME and PASSWORD from registry
        Dim USERNAME As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "username", Nothing)
        Dim PASSWORD As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "password", Nothing)

        'Declare MSG error Length from registry(Default : 74)
        If (My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", Nothing) Is Nothing) Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", "74")
        End If
        Dim msgLength As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", Nothing)


        Dim cmd As New Process

        Dim message As String = "" 'declare message error
        Dim swr As StreamWriter
        'Define process to run(mysql) with parameters.
        With cmd.StartInfo
            .CreateNoWindow = True
            .FileName = "mysql.exe"
            .Arguments = QuoteArg("-u" & USERNAME) & " " & QuoteArg("-p" & PASSWORD) & " -e " & QuoteArg("source C:\temp_mysql\" & path)
            .UseShellExecute = False
            .RedirectStandardError = True
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
        End With
        'Run Proccess
        cmd.Start()
        cmd.BeginOutputReadLine()

        swr = cmd.StandardInput
        swr.Close()
        'Wait to exit from mysql
        Using reader As StreamReader = cmd.StandardError

            'Read message error
            message = reader.ReadToEnd()
        End Using

        'Get Warning messages
        If Not message = "" And message.Length > Val(msgLength) Then
            MsgBox(message)
            'Wait to exit from mysql proccess
            cmd.WaitForExit()
            cmd.Close()
            cmd.Dispose()

            logs.Debug("Recovery ERROR:" & message.Replace("\\", "\\").Replace("'", "`"), 0)
        Else
            Try
                'Everything is ok. error Is 0
                If (My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "silentmode", "0") = "0") Then MsgBox("Recovery Done")

                'Wait to exit from mysql proccess
                cmd.WaitForExit()
                cmd.Close()
                cmd.Dispose()

                logs.Debug("WarningMessage DB:" & message.Replace("\\", "\\").Replace("'", "`"), 0)
                Dim NowTime As DateTime = DateTime.Now
                Dim timeForBackup As String = NowTime.ToString("yyyy_MM_dd HH_mm_ss")

                'backup old db
                File.Copy("C:\temp_mysql\" + path, "C:\temp_mysql\backup\Recovery " + timeForBackup + ".sql")
                logs.Debug("Recovery Success.", 0)
                'delete db file
                My.Computer.FileSystem.DeleteFile("C:\temp_mysql\" & path)
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try

        End If
    End Sub

    '***************************************************'
    '**       Export Database form GEM 2 .sql         **'
    '***************************************************'

    Public Event ExportdbStatus(ByVal status As Integer)

    ''' <summary>
    ''' export Database to sql
    ''' </summary>
    ''' <param name="path">file path</param>
    Public Sub ExportDB(ByVal path As String, ByVal admin As Boolean)
        'Declare USERNAME and PASSWORD from registry
        Dim DBname As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\Administration", "MachineNumber", Nothing)
        Dim USERNAME As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "username", Nothing)
        Dim PASSWORD As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "password", Nothing)
        Dim DATABASE As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "dbname", Nothing)

        If (My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "RecoveryDBName", Nothing) Is Nothing) Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "RecoveryDBName", "gsoctopusbackup")
        End If

        'Declare Recovery DbName from registry
        Dim DbRECOVERY As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "RecoveryDBName", Nothing)

        'Declare MSG error Length from registry(Default : 74)
        If (My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", Nothing) Is Nothing) Then
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", "74")
        End If
        Dim msgLength As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\LoggingDatabase", "warningmsglength", Nothing)

        Dim cmd As New Process
        Dim message As String = "" 'declare message error
        Dim swr As StreamWriter
        'Define process to run(mysqldump) with parameters.
        With cmd.StartInfo
            .CreateNoWindow = True
            .FileName = "mysqldump.exe"
            ' -t leaves out CREATE TABLE statements, so the export holds row data only. -K wraps
            ' the inserts with key disabling.
            .Arguments = "-t -K " & QuoteArg("-u" & USERNAME) & " " & QuoteArg("-p" & PASSWORD) & " " & QuoteArg(DATABASE)
            .UseShellExecute = False
            .RedirectStandardError = True
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
        End With
        'Run Proccess
        cmd.Start()

        swr = cmd.StandardInput
        ' Milliseconds in the name keep repeated exports from overwriting each other.
        Dim filename As String = DBname + "_" + "measurement_export" + "_" + TimeNow()
        Dim dumpFile As FileStream = New FileStream("C:\temp_mysql\" & filename & ".sql", FileMode.Create)
        ' Standard output is copied on its own thread while standard error is read here. Reading
        ' both pipes in turn on one thread can block once the other pipe's buffer fills.
        Dim dumpWriter As New System.Threading.Thread(Sub()
                                                          Try
                                                              cmd.StandardOutput.BaseStream.CopyTo(dumpFile)
                                                          Finally
                                                              dumpFile.Close()
                                                          End Try
                                                      End Sub)
        dumpWriter.Start()
        swr.Close()
        'Wait to exit from mysqldump Proccess
        Using reader As StreamReader = cmd.StandardError
            'Read message error
            message = reader.ReadToEnd()
        End Using
        ' The dump file is only complete and closed after this join, so Compress must not run
        ' before it.
        dumpWriter.Join()

        'Get Warning messages
        If Not message = "" And message.Length > Val(msgLength) Then
            If admin Then
                MsgBox(message)
            Else
                MsgBox("Error while exporting Database")
            End If
            'Wait to exit from mysqldump proccess
            cmd.WaitForExit()
            cmd.Close()
            cmd.Dispose()

        Else
            Try
                'Everything is ok. error Is 0
                Compress("C:\temp_mysql\" & filename & ".sql", path & "\" & filename & ".go")
                MsgBox("Database successfully exported to " & path & "\" & filename & ".go")
                'Wait to exit from mysqldump proccess
                cmd.WaitForExit()
                cmd.Close()
                cmd.Dispose()
            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Get now time
    ''' </summary>
    ''' <returns>yyyy_MM_dd_HH_mm_ss_fff</returns>
    Private Function TimeNow() As String
        Return DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss_fff")
    End Function

    ''' <summary>
    ''' Quotes one argument by the Windows command-line rules, so that user names, passwords and
    ''' paths with spaces, quotes or backslashes reach the tool unchanged. A Nothing value becomes
    ''' "". Example: a\"b becomes "a\\\"b" and C:\dir\ becomes "C:\dir\\".
    ''' </summary>
    Private Function QuoteArg(ByVal value As String) As String
        If value Is Nothing Then value = ""
        Dim sb As New System.Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In value
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                ' A quote must be escaped, and any backslashes just before it must be doubled. Two
                ' pending backslashes become five, then the quote.
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(c)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(c)
                backslashes = 0
            End If
        Next
        ' Trailing backslashes are doubled so the closing quote is not read as escaped.
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' compress file
    ''' </summary>
    ''' <param name="filetogz">your file</param>
    ''' <param name="gzfile">outputfile.gz</param>
    Private Sub Compress(ByVal filetogz As String, ByVal gzfile As String)
        Dim fileToCompress As FileStream = Nothing
        Try
            fileToCompress = New FileStream(filetogz, FileMode.Open)
            ' The whole dump is held in memory. Its size must fit in an Integer, just under 2 GB.
            Dim rawData(CInt(fileToCompress.Length) - 1) As Byte
            fileToCompress.Read(rawData, 0, CInt(fileToCompress.Length))
            fileToCompress.Close()

            fileToCompress = New FileStream(gzfile, FileMode.Create)
            Dim CompressionStream As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(fileToCompress, IO.Compression.CompressionMode.Compress, False)
            CompressionStream.Write(rawData, 0, rawData.Length)
            ' Closing the GZip stream writes the gzip trailer and, since leaveOpen is False, also
            ' closes the output file.
            CompressionStream.Close()

            ' The uncompressed dump is removed only after the .go file is fully written.
            My.Computer.FileSystem.DeleteFile(filetogz)
        Catch ex As Exception
            MsgBox(ex.Message)
            ' ExportDB reports the export as failed instead of done.
            Throw
        Finally
            ' Closes the file that was open when an error struck; closing it again does nothing.
            If fileToCompress IsNot Nothing Then fileToCompress.Close()
        End Try
    End Sub
End Class
