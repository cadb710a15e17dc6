' Drives a standard gas-laser controller card through an ExLaserDLL.ExLaser component. The class
' exposes one shared instance, obtained through GetInstance, and ClassReLoad must run before
' anything else because almost every method uses EX5. Warm-up, laser run, the three gas exchanges,
' pump-out and fill each run on their own background thread. Those threads report through events
' and mirror status flags into "LaserSource" registry keys through WindowsRegEdit. The gas
' routines read LaserPressure repeatedly and open or close valves with Pumpout, PremixFill and
' AllClose. The flags IsLaserRunning and gasexchanging are read and written by the caller's thread
' and by these worker threads alike.
Imports Octopus
Imports System.IO
Imports System.Threading

Public Class GamSTDLaser

    ''' <summary>
    ''' Holds the one instance. GetInstance creates it lazily under LSTDSync.
    ''' </summary>
    Shared STDSingleton As GamSTDLaser
    ''' <summary>
    ''' Registry wrapper used for every status key written under "LaserSource" and for the marking
    ''' and gas settings read here.
    ''' </summary>
    Dim Registry As New WindowsRegEdit
    Dim logs As Octopus.Logger = Octopus.Logger.GetInstance
    ''' <summary>
    ''' Receives the supply, pressure, temperature and thyratron readings that ClassReLoad takes
    ''' after the card is found.
    ''' </summary>
    Dim DBLog As New Octopus.QueryBuilder

    'Develop Laser STD Controller
    Dim WithEvents EX5 As ExLaserDLL.ExLaser ' Standard Baisc 5W Laser
    Dim TerminateAllThread As Boolean = False 'Terminate Alll Laser Thread When Changed Current

#Region "Singleton"

    ''' <summary>
    ''' Reads the file "Paramdata" from the current working directory. The content must equal
    ''' "28,0,0,4" exactly. Different content, or any read failure such as a missing file, makes
    ''' writeParamdata rewrite the file. Errors are only logged, so the caller never sees an
    ''' exception.
    ''' </summary>
    Private Sub CheckParamData()

        logs.Debug("Check Paramdata start")

        Try

            Dim Paramstr As String = ""

            Using sr As New StreamReader("Paramdata")

                logs.Debug("Reading Paramdata")
                Paramstr = sr.ReadToEnd()
                logs.Debug("Paramdata : " & Paramstr)

            End Using

            ' The comparison is exact, so a trailing newline or space counts as different content
            ' and causes a rewrite.
            If Not Paramstr = "28,0,0,4" Then
                logs.Debug("Paramdata content error : " & Paramstr)
                writeParamdata()
            Else
                logs.Debug("Paramdata ok : " & Paramstr)
            End If

        Catch e As Exception
            logs.Debug("Paramdata could not be read:" & e.Message.Replace("'", ""))
            writeParamdata()
        End Try

        logs.Debug("Check Paramdata end")

    End Sub

    ''' <summary>
    ''' Creates "Paramdata" if it is absent, then overwrites it (append False) with exactly the
    ''' string CheckParamData expects and no newline, so the next check passes. Failures are logged
    ''' and not rethrown.
    ''' </summary>
    Private Sub writeParamdata()

        Try

            logs.Debug("Writing Paramdata start")

            If Not File.Exists("Paramdata") Then
                ' File.Create returns an open stream; disposing it at once releases the handle
                ' before the StreamWriter opens the same path.
                File.Create("Paramdata").Dispose()
            End If

            Using SW As New StreamWriter("Paramdata", False)
                SW.Write("28,0,0,4")
            End Using

            logs.Debug("Writing Paramdata end")

        Catch e As Exception
            logs.Debug("Paramdata could not be writen:" & e.Message.Replace("'", ""))
        End Try

    End Sub

    ''' <summary>
    ''' Same rule as CheckParamData, for the file "Typedata": the whole content must equal "31,2",
    ''' otherwise writeTypedata rewrites it. A missing or unreadable file takes the Catch path and
    ''' is rewritten as well.
    ''' </summary>
    Private Sub CheckTypedata()

        logs.Debug("Check Typedata start")
        Try

            Dim Typestr As String = ""

            Using sr As New StreamReader("Typedata")

                logs.Debug("Reading Typedata")
                Typestr = sr.ReadToEnd()
                logs.Debug("Typedata : " & Typestr)

            End Using

            If Not Typestr = "31,2" Then
                logs.Debug("Typedata content error : " & Typestr)
                writeTypedata()
            Else
                logs.Debug("Typedata ok : " & Typestr)
            End If

        Catch e As Exception
            logs.Debug("Typedata could not be read:" & e.Message.Replace("'", ""))
            writeTypedata()
        End Try

        logs.Debug("Check Typedata end")

    End Sub

    ''' <summary>
    ''' Creates "Typedata" when absent and overwrites it with the exact value CheckTypedata tests,
    ''' with no trailing newline. Failures are only logged.
    ''' </summary>
    Private Sub writeTypedata()

        Try

            logs.Debug("Writing Typedata start")

            If Not File.Exists("Typedata") Then
                File.Create("Typedata").Dispose()
            End If

            Using SW As New StreamWriter("Typedata", False)
                SW.Write("31,2")
            End Using

            logs.Debug("Writing TypeData end")

        Catch e As Exception
            logs.Debug("Typedata could not be writen:" & e.Message.Replace("'", ""))
        End Try

    End Sub

    ''' <summary>
    ''' Tells the user, runs "regsvr32 ExLaser2Emb" through a hidden cmd.exe fed on redirected
    ''' standard input, and shows any error output. It then always ends the process with exit code
    ''' 0, so control never returns to ClassReLoad.
    ''' </summary>
    Private Sub RepairStdLibLink()

        MsgBox("LaserGUI has detected an issue with registration of library allowing communication with the laser " & vbLf &
               "We will now try to fix this by re-registering the library ")

        logs.Debug("Trying to register ExLaser2")

        Dim cmd As New Process()
        Dim stdInput As StreamWriter
        Dim stdErr As String = ""

        With cmd.StartInfo
            .CreateNoWindow = True
            .FileName = "cmd.exe"
            .UseShellExecute = False
            .RedirectStandardError = True
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
        End With

        cmd.Start()

        stdInput = cmd.StandardInput
        stdInput.WriteLine("regsvr32 ExLaser2Emb")
        ' Closing standard input ends cmd's command stream, so cmd exits after the single command
        ' and the error stream below reaches its end.
        stdInput.Close()

        ' The error stream is read to the end before WaitForExit, so the wait runs only after cmd
        ' has closed that stream.
        Using stdError As StreamReader = cmd.StandardError
            stdErr = stdError.ReadToEnd
        End Using

        If Not stdErr = "" Then
            MsgBox(stdErr)
            logs.Debug("CMD RESPONSE: " & stdErr)
        End If

        cmd.WaitForExit()
        cmd.Close()
        cmd.Dispose()

        logs.Debug("ExLaser2 Registred")
        MsgBox("Please restart application to apply configuration.")
        ' Environment.Exit stops the whole process here; the user must start the application
        ' again.
        Environment.Exit(0)

    End Sub

    ''' <summary>
    ''' Creates EX5 when needed and checks for the card. Card present: it clears TerminateAllThread
    ''' and logs and stores four readings. Card missing or constructor failure: EX5 ends up Nothing,
    ''' and the Catch rewrites Typedata and Paramdata and tries to construct EX5 again. If that
    ''' retry also throws, RepairStdLibLink ends the process. Other failures, with EX5 set, are only
    ''' logged.
    ''' </summary>
    Public Sub ClassReLoad()

        Try

            If EX5 Is Nothing Then
                EX5 = New ExLaserDLL.ExLaser
            End If

            logs.Debug("ExLaser Starteing instance as Standard version")

            ' On failure EX5 is cleared before the throw. The Catch below uses EX5 Is Nothing to
            ' pick the file-repair path.
            If Not EX5.StandardCard() Then
                logs.Debug("Can not find target Standard Card")
                MsgBox("Can not find PCI Standard Card.")
                EX5 = Nothing
                Throw New System.ArgumentException("No laser card was detected. Please check the hardware.")
            End If

            TerminateAllThread = False

            ' Each value is measured once for the log and again for DBLog, so the two records come
            ' from separate readings and can differ slightly.
            logs.Debug("12 Volts supply: " & Math.Round(Laser12VTest(), 2) & " Volts")
            DBLog.TwelveVoltsSupply(Math.Round(Laser12VTest(), 2).ToString)
            ' Torr are converted to mbar with the factor 1.33322, and Convert.ToInt16 rounds to
            ' the nearest even integer. Example: 3950 Torr gives 5266.22, logged as 5266 mbar. A
            ' pressure above 32767 overflows Int16 and lands in the Catch with EX5 set.
            logs.Debug("Pressure:" & Convert.ToInt16(LaserPressure()) & " Torrs (" & Convert.ToInt16(LaserPressure() * 1.33322) & " mbars)")
            DBLog.CavityPressure(Convert.ToInt16(LaserPressure()).ToString)
            ' The Fahrenheit value is C × 9/5 + 32, so 25.0 °C is logged as 77°F. "##.0" keeps one
            ' decimal for the logged and stored Celsius value.
            logs.Debug("Laser temperature:" & Format(Convert.ToDecimal(LaserTemperature()), "##.0") & " °C (" & Format(Convert.ToDecimal(LaserTemperature() * (9 / 5) + 32), "##") & "°F)")
            DBLog.LaserTemperature(Format(Convert.ToDecimal(LaserTemperature()), "##.0"))
            logs.Debug("Thyratron voltage:" & Math.Round(LaserThyVoltage(), 2) & " Volts")
            DBLog.ThyratronVoltage(Math.Round(LaserThyVoltage(), 2).ToString)

            logs.Debug("ExLaser successful singleton loaded.")

        Catch e As Exception

            ' EX5 is Nothing only when the card check failed or the constructor at the top threw.
            If EX5 Is Nothing Then

                logs.Debug("Is Paramdata not existing or empty? " & e.Message)

                ' Both data files are rewritten if their content differs from the fixed strings,
                ' before the component is constructed again.
                CheckTypedata()
                CheckParamData()

                Try

                    ' The retry only constructs the object. StandardCard and the readings are not
                    ' run again until ClassReLoad is called once more.
                    If EX5 Is Nothing Then
                        EX5 = New ExLaserDLL.ExLaser
                    End If

                Catch f As Exception

                    ' A second construction failure means the component itself could not be
                    ' created. RepairStdLibLink then re-registers it and exits the process.
                    If EX5 Is Nothing Then
                        logs.Debug("Is the EX5DLL properly installed and registered? " & e.Message)
                        RepairStdLibLink()
                    Else
                        logs.Debug("Error GLSt " & e.Message)
                    End If

                End Try

            Else
                logs.Debug("Error GLSt " & e.Message)
            End If

        End Try

        logs.Debug("ExLaser singleton loadeding finished.")


    End Sub

    ''' <summary>
    ''' Clears IsLaserRunning, writes the stopped values of the warm-up, running and blower keys,
    ''' and calls ExlaserStatus(False). EX5 must already exist, so ClassReLoad must have created it.
    ''' </summary>
    Public Sub ClassExit()
        IsLaserRunning = False

        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        EX5.ExlaserStatus(False)
        logs.Debug("Unload ExLaser Standard")
    End Sub

    ''' <summary>
    ''' Lazy creation inside the lock, so concurrent first calls still share one instance. The
    ''' constructor does no hardware work, so ClassReLoad still has to be called.
    ''' </summary>
    Public Shared Function GetInstance() As GamSTDLaser
        SyncLock LSTDSync
            If STDSingleton Is Nothing Then

                STDSingleton = New GamSTDLaser()

            End If
            Return STDSingleton
        End SyncLock
    End Function

    ''' <summary>
    ''' Shared lock object for GetInstance. Its shared initializer runs before any shared member is
    ''' used, so it is set before the first lock.
    ''' </summary>
    Private Shared LSTDSync As New Object()

    ''' <summary>
    ''' Private, so instances come only from GetInstance. EX5 stays Nothing until ClassReLoad.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Laser PGM Command" 'All Laser command

    ''' <summary>
    ''' Resets the warm-up, running and blower registry keys, restarts the card with
    ''' LaserRestart(True), sets the type flags and enables the LowCPU mode. EX5 must exist.
    ''' </summary>
    Public Sub ReInitLaser()

        logs.Debug("Hardware starting Checklist")

        'Eeprom Check ReInit Serial Daty Structure'
        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmingUp", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        EX5.LaserRestart(True)

        SetGasLaserType(2, 31)
        LowCpu()
        logs.Debug("Hardware end Checklist")

    End Sub

    ''' <summary>
    ''' Turns on the component's LowCPU setting and logs the value read back. An exception is logged
    ''' and does not stop ReInitLaser.
    ''' </summary>
    Private Sub LowCpu()

        Try
            EX5.LowCPU = True
            logs.Debug("Low CPU : Initialized " & EX5.LowCPU.ToString)
        Catch e As Exception
            logs.Debug("Low CPU : Can not Initialize > " & e.Message)
        End Try

    End Sub

#Region "WarmUp"
    ''' <summary>
    ''' Handles the component's Warmingup event with the seconds left. The first test is the
    ''' fractional part of seconds/30, so a log line appears every 30 s: 240 gives 8.0 and logs, 239
    ''' gives 7.97 and does not.
    ''' </summary>
    Private Sub EX5_Warmingup(WarmingTime As Single, ByRef Cancel As Boolean) Handles EX5.Warmingup
        If (CInt(WarmingTime) / 30 - Int(CInt(WarmingTime) / 30) = 0) Then
            logs.Debug("Warming up, " & CInt(WarmingTime) & " seconds left.")
        End If

        ' The Single is converted to the Integer field with rounding, so 12.6 s is stored as 13.
        tmpWarmingTime = WarmingTime
        Registry.REG_WriteKey("LaserSource", "EX5LaserRemainingWarmupTime", CInt(WarmingTime).ToString())

        ' WarmingCancelled is True while time remains and False once the count reaches zero or
        ' below; IsWarmingCancelled returns it as it stands.
        If (CInt(WarmingTime) > 0) Then
            WarmingCancelled = True
            Registry.REG_WriteKey("LaserSource", "EX5LaserWarmingUp", "TRUE")
        Else
            WarmingCancelled = False
            Registry.REG_WriteKey("LaserSource", "EX5LaserWarmingUp", "FALSE")
        End If
    End Sub

    ''' <summary>
    ''' Returns the last whole-second value stored by EX5_Warmingup. It stays 0 until the first
    ''' event arrives.
    ''' </summary>
    Public Function WarmingTimeLeft() As Integer
        Return tmpWarmingTime
    End Function

    Public Function IsWarmingCancelled() As Boolean
        Return WarmingCancelled
    End Function

    ''' <summary>
    ''' Worker thread for the warm-up. A new call to StartWarmUp replaces the reference without
    ''' checking whether the previous thread is still alive.
    ''' </summary>
    Private EnableWarmingRun As Thread
    Dim tmpWarmingTime As Integer
    Dim WarmingCancelled As Boolean

    ''' <summary>
    ''' Sets ThyTime to 240 before starting the thread, so StartWarmUpRun logs that value. The
    ''' method returns at once; WarmupEnd reports completion.
    ''' </summary>
    Public Sub StartWarmUp()

        EX5.ThyTime = 240
        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "FALSE")
        EnableWarmingRun = New Threading.Thread(AddressOf StartWarmUpRun)
        EnableWarmingRun.IsBackground = True
        EnableWarmingRun.Start()
    End Sub

    Public Event WarmupStarted()
    Public Event WarmupEnd()

    ''' <summary>
    ''' Runs the warm-up on the background thread: cooling fan off, WarmupStarted, then the blocking
    ''' ExlaserStatus(True). After it returns: EX5LaserWarmedUp set to "TRUE", fan back on,
    ''' WarmupEnd. Both events are raised on this worker thread, so UI subscribers must marshal to
    ''' their own thread.
    ''' </summary>
    Private Sub StartWarmUpRun()

        logs.Debug("Starting WarmUp " + EX5.ThyTime.ToString() + " Sec")
        Threading.Thread.Sleep(250)
        DisableCoolingFan()
        logs.Debug("ExlaserStatus(True) started on its own blocking thread.")

        RaiseEvent WarmupStarted()
        ' Blocks this thread until the component returns from the warm-up. Everything below waits
        ' for it.
        EX5.ExlaserStatus(True)
        logs.Debug("ExlaserStatus(True) returned - blocking thread is closed.")

        logs.Debug("WarmUp Finish")
        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "TRUE")
        Threading.Thread.Sleep(250)
        EnableCoolingFan()
        RaiseEvent WarmupEnd()

    End Sub
    ''' <summary>
    ''' Calls ThySkip and writes blower status "3". EX5LaserWarmedUp is not written here;
    ''' StartWarmUpRun writes it once ExlaserStatus returns.
    ''' </summary>
    Public Sub SkipWarmUp()
        logs.Debug("Calling Skipped thyratron warm up.")
        EX5.ThySkip()

        logs.Debug("Skipped thyratron warm up.")
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
    End Sub
#End Region

#Region "Start Laser"
    ''' <summary>
    ''' Starts StartLaserRun on a background thread and returns immediately. Running state arrives
    ''' later through LaserStarted and LaserStoped.
    ''' </summary>
    Public Sub LaserStart()
        EnableLaserRun = New Threading.Thread(AddressOf StartLaserRun)
        EnableLaserRun.IsBackground = True
        EnableLaserRun.Start()
    End Sub

    Public Event LaserStarted()
    Public Event LaserStoped()

    Private EnableLaserRun As Thread
    ''' <summary>
    ''' Turns the fan on, derives the repetition rate from the marking settings, sets MaxNum and
    ''' calls the blocking LaserRun(1). When LaserRun returns it writes the stopped registry values,
    ''' clears IsLaserRunning, stops the motor and raises LaserStoped.
    ''' </summary>
    Private Sub StartLaserRun()
        EnableCoolingFan()
        logs.Debug("Starting Laser.")
        Dim newSpeed As Double = 160
        Dim PulseDistance As Double = 0.8

        Try
            newSpeed = 1000 * Convert.ToDouble(Registry.REG_GetValue("Marking", "MarkingSpeed", "0.16", True))
            logs.Debug("MarkingSpeed " & newSpeed / 1000)
            PulseDistance = Convert.ToDouble(Registry.REG_GetValue("Marking", "PulseDistance", "0.8", True))
            logs.Debug("PulseDistance " & PulseDistance.ToString())
        Catch e As Exception
            logs.Debug("Error while loading MarkingSpeed or/and PulseDistance from Registry to auto configure Reprate blower - Exception: " & e.ToString())
        End Try
        ' Logs the same rounded value that is assigned to RepRate below.
        logs.Debug("Reprate setted " + Math.Round(newSpeed / PulseDistance).ToString())
        logs.Debug("High Voltage " + EX5.VoltSet.ToString())

        ' Repetition rate = speed * 1000 / pulse distance, rounded half to even. With the
        ' defaults: 0.16 * 1000 / 0.8 = 200. A value that can't be read keeps its default.
        EX5.RepRate = Math.Round(newSpeed / PulseDistance)
        EX5.MaxNum = 1000000000
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
        logs.Debug("Laser started, setting EX5BlowerStatus to 3.")
        logs.Debug("LaserRun(1) started on its own blocking thread.")
        ' Blocks until the component ends the run. The running state meanwhile comes from
        ' EX5_LaserMessenger, which sets IsLaserRunning on "Laser Running".
        EX5.LaserRun(1)

        logs.Debug("LaserRun(1) returned - blocking thread is closed.")

        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
        logs.Debug("Laser Stoped, setting EX5BlowerStatus to 3.")
        IsLaserRunning = False
        EX5.MotorOff()

        ' LaserStoped can arrive twice for one run: once from the messenger handler on a "Laser
        ' Stopped" message and again here when LaserRun returns.
        RaiseEvent LaserStoped()

    End Sub

    ''' <summary>
    ''' EX5_LaserMessenger looks for these texts as substrings of the component's messages.
    ''' </summary>
    Private Const LASER_RUNNING As String = "Laser Running"
    Private Const LASER_STOPPED As String = "Laser Stopped"
    ''' <summary>
    ''' True between a "Laser Running" message and the next stop. IsRunningReady returns it, and
    ''' every gas start method refuses to run while it is True.
    ''' </summary>
    Private IsLaserRunning As Boolean = False

    ''' <summary>
    ''' Runs StopLaserRun on a background thread so the caller is not held during the blower
    ''' ramp-down.
    ''' </summary>
    Public Sub LaserStop()
        DisableLaserRun = New Threading.Thread(AddressOf StopLaserRun)
        DisableLaserRun.IsBackground = True
        DisableLaserRun.Start()
    End Sub
    Dim DisableLaserRun As Thread
    ''' <summary>
    ''' The blower ramps down first (about 1.1 s) before LaserStop is sent. EX5BlowerStatus passes
    ''' through "3" and "0" in DisableBlower and ends at "3" from the write below.
    ''' </summary>
    Private Sub StopLaserRun()
        DisableBlower()
        EX5.LaserStop()
        EX5.MotorOff()
        EnableCoolingFan()
        logs.Debug("Stop Laser")

        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
    End Sub

#End Region

#Region "Fan Control"

    ''' <summary>
    ''' Last fan state this class requested. FanStatusUpdate sets it after the component call
    ''' succeeds, and IsFansEnabled returns it.
    ''' </summary>
    Private _fansenabled As Boolean = False

    ''' <summary>
    ''' Sets FanMode, default 1, only when switching on. A log line is written only when the
    ''' recorded state changes. Exceptions from the component are swallowed, and the recorded state
    ''' is then left unchanged.
    ''' </summary>
    Private Sub FanStatusUpdate(runOn As Boolean, Optional ByVal mode As Short = 1)
        Try
            If runOn Then
                EX5.FanMode = mode
                EX5.Fan(True)
                If _fansenabled = False Then
                    logs.Debug("Enabled cooling fan.")
                End If
                _fansenabled = True
            Else
                EX5.Fan(False)
                If _fansenabled Then
                    logs.Debug("Disabled cooling fan.")
                End If
                _fansenabled = False
            End If
        Catch e As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Sets VoltSet directly. StartLaserRun logs the value in force when the laser starts.
    ''' </summary>
    Public Sub HighVoltageSetPoint(setPoint As Single)
        EX5.VoltSet = setPoint
    End Sub


    Public Sub EnableCoolingFan()
        FanStatusUpdate(True)
    End Sub

    Public Sub DisableCoolingFan()
        FanStatusUpdate(False)
    End Sub

#End Region

#Region "Blower Control"

    ''' <summary>
    ''' Runs on the caller's thread and blocks it about 2.3 s: slow for 11 × 100 ms, medium for 6 ×
    ''' 100 ms, fast for 6 × 100 ms. EX5BlowerStatus is "1" during the ramp and "2" at full speed.
    ''' </summary>
    Public Sub EnableBlower()
        logs.Debug("Enabling intracavity blower")
        EX5.MotorOn()
        EX5.MotorSlow()
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "1")
        For x = 0 To 10
            System.Threading.Thread.Sleep(100)
        Next
        EX5.MotorMedium()
        For x = 0 To 5
            System.Threading.Thread.Sleep(100)
        Next
        EX5.MotorFast()
        For x = 0 To 5
            System.Threading.Thread.Sleep(100)
        Next

        logs.Debug("Blower running at full speed", 1)
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "2")
    End Sub

    ''' <summary>
    ''' Writes "3" first, runs the motor slow for about 1.1 s, then stops it and writes "0". The
    ''' caller is blocked for the whole ramp.
    ''' </summary>
    Public Sub DisableBlower()
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        logs.Debug("Ramping down intracavity blower", 1)
        EX5.MotorSlow()
        For x = 0 To 10
            System.Threading.Thread.Sleep(100)
        Next
        EX5.MotorOff()
        logs.Debug("Intracavity blower disabled", 1)
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "0")

    End Sub

    ''' <summary>
    ''' Status values from the internal ramp: 1 after switching to medium, 2 after fast, 3 when the
    ''' up-ramp ends; the down-ramp reports 2 and then 0. These numbers differ from the
    ''' EX5BlowerStatus registry values.
    ''' </summary>
    Public Event BlowerStatusAsInternal(ByVal Status As Integer)

    ''' <summary>
    ''' Same ramp timing as EnableBlower, but it reports through BlowerStatusAsInternal and writes
    ''' no registry keys.
    ''' </summary>
    Public Sub EnableBlowerAsInternal()
        EX5.MotorOn()
        EX5.MotorSlow()
        For x = 0 To 10
            System.Threading.Thread.Sleep(100)
        Next
        EX5.MotorMedium()
        RaiseEvent BlowerStatusAsInternal(1)
        For x = 0 To 5
            System.Threading.Thread.Sleep(100)
        Next
        EX5.MotorFast()
        RaiseEvent BlowerStatusAsInternal(2)
        For x = 0 To 5
            System.Threading.Thread.Sleep(100)
        Next
        RaiseEvent BlowerStatusAsInternal(3)
    End Sub

    ''' <summary>
    ''' Reports 2 before slowing, waits about 1.1 s, stops the motor and reports 0. The registry is
    ''' not written.
    ''' </summary>
    Public Sub DisableBlowerAsInternal()
        RaiseEvent BlowerStatusAsInternal(2)
        EX5.MotorSlow()
        For x = 0 To 10
            System.Threading.Thread.Sleep(100)
        Next
        EX5.MotorOff()
        RaiseEvent BlowerStatusAsInternal(0)
    End Sub

#End Region

#Region "Laser is running"

    ''' <summary>
    ''' Runs on whatever thread the component raises LaserMessenger on. The raw message is logged
    ''' before the null check, so Nothing is logged as an empty message.
    ''' </summary>
    Private Sub EX5_LaserMessenger(message As String) Handles EX5.LaserMessenger
        logs.Debug("Messenger: " & message)

        If (message Is Nothing) Then
            Return
        End If

        ' The two checks are independent, so a message containing both texts runs both branches in
        ' this order.
        If (message.Contains(LASER_RUNNING)) Then
            Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "TRUE")
            Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")

            ' On start the intracavity blower is ramped down, which holds this handler for about
            ' 1.1 s before IsLaserRunning becomes True and LaserStarted is raised.
            DisableBlower()

            IsLaserRunning = True
            RaiseEvent LaserStarted()

        End If

        If (message.Contains(LASER_STOPPED)) Then
            Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
            Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
            IsLaserRunning = False

            RaiseEvent LaserStoped()
        End If
    End Sub

    ''' <summary>
    ''' Despite the name, returns whether the laser is currently running. The gas start methods use
    ''' it to refuse work while the laser runs.
    ''' </summary>
    Public Function IsRunningReady() As Boolean
        Return IsLaserRunning
    End Function

#End Region

#Region "Gas Exchange"

    ''' <summary>
    ''' ExchangeType codes used below: 0 total exchange, 1 single partial, 3 three partial, 4
    ''' pump-out, 5 fill. -1 marks the end or abort of any of them, usually with an empty message.
    ''' </summary>
    Public Event GasExchangeStatus(ExchangeType As Integer, message As String)

#Region "StartGasExchange"

    ''' <summary>
    ''' A start is refused while the matching thread is alive; otherwise it replaces the field, so
    ''' the stop methods act only on the most recent thread. A start must have happened first;
    ''' otherwise the field is Nothing.
    ''' </summary>
    Private gasthreepartialexchangetrd, gassinglepartialexchangetrd, gasautorefilltrd As Thread
    ''' <summary>
    ''' One flag shared by all five gas operations. Each start method sets it, and the first
    ''' operation to finish or abort clears it, even if another is still running.
    ''' </summary>
    Private gasexchanging As Boolean = False
#End Region

#Region "Gas Auto Three Prefill"

    ''' <summary>
    ''' Refuses while the laser runs or while the previous three-partial thread is alive. Otherwise
    ''' it sets gasexchanging and starts gasthreepartialexchange in the background.
    ''' </summary>
    Public Sub ThreePartialGasExchanges()

        If Not IsRunningReady() Then

            If gasthreepartialexchangetrd Is Nothing OrElse Not gasthreepartialexchangetrd.IsAlive Then
                gasthreepartialexchangetrd = New Threading.Thread(AddressOf gasthreepartialexchange)

                gasthreepartialexchangetrd.IsBackground = True
                gasexchanging = True
                gasthreepartialexchangetrd.Start()

            Else

                MsgBox("Three Partial Gas Exchange is renning, pease wait for finish")
                logs.Debug("Tree Partial Gas Exchange is renning, pease wait for finish")

            End If

        Else

            logs.Debug("User attempted to carry out gas exchange while laser was running. Laser will be stoped", 1)
            MsgBox("Please Stop laser before procede to gas exchange operations")

        End If


    End Sub

    ''' <summary>
    ''' Repeats three times: read and check the pressure limits, pump out to the minimum,
    ''' coarse-fill premix to 90 % of the refill pressure, then fine-fill in timed pulses up to the
    ''' refill pressure. Each failure path closes the valves, raises -1, clears gasexchanging and
    ''' aborts this thread. A full success ends with a message box and -1.
    ''' </summary>
    Private Sub gasthreepartialexchange()

        RaiseEvent GasExchangeStatus(3, "Three Partial Gas Exchange started")
        logs.Debug("Gas Three Partial Exchange Start " & LaserPressure().ToString & " Torr")

        ' x runs 0, 1, 2, so three full pump-and-fill cycles, and the registry limits are read
        ' again in each cycle.
        For x = 0 To 2

            'Setup Parameters Refill default to 3950 and minimal pressure 1600'
            Dim refillTorrs, minimalpressure As Integer
            refillTorrs = 3950
            minimalpressure = 1600

            ' An empty StdLaserDefaultPress is written back as 3950, and that default is used for
            ' this cycle.
            If Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", "") = "" Then
                Registry.REG_WriteKey("LaserSource", "StdLaserDefaultPress", refillTorrs.ToString)
            Else

                Dim stdlaserdefaultcheckpress As Boolean = True

                ' A DisableMaxPressSecurity value of "service" switches off the 4050 Torr ceiling
                ' check below. Any other value keeps it on.
                If Not Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity", "") Is Nothing And Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity", "") = "service" Then

                    stdlaserdefaultcheckpress = False

                End If

                ' Val reads the leading number and gives 0 for non-numeric text. Example: "4100"
                ' aborts unless the service setting is present, while "4050" passes.
                If Val(Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", "")) > 4050 And stdlaserdefaultcheckpress Then

                    MsgBox("Refill failure: current chamber pressure exceeds the set maximum pressure value of 4050 Torrs." & vbCrLf & "Please contact DorriVan Lasers")

                    RaiseEvent GasExchangeStatus(-1, "")
                    gasexchanging = False
                    ' Abort on the current thread throws ThreadAbortException here, so nothing
                    ' after this point runs and the thread ends.
                    gasthreepartialexchangetrd.Abort()

                Else

                    ' Val returns a Double, which is stored in the Integer with rounding, so
                    ' "3950.6" becomes 3951.
                    refillTorrs = Val(Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", ""))

                End If

            End If

            If Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal", "") = "" Then
                Registry.REG_WriteKey("LaserSource", "PartialGasExchangeMinVal", minimalpressure.ToString)
            Else
                ' A minimum above the refill pressure aborts; a minimum equal to it is accepted.
                If Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal", "")) > refillTorrs Then

                    MsgBox("Minimum pressure must be lower than refill pressure")

                    RaiseEvent GasExchangeStatus(-1, "")
                    gasexchanging = False
                    gasthreepartialexchangetrd.Abort()

                Else
                    minimalpressure = Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal", ""))
                End If
            End If

            'Setup Timeout Mesurment
            Dim oldpress As Single = LaserPressure()
            ' One count per pass of the pump-out loop, each pass sleeping 1 s, so the pump-out is
            ' bounded at about 90 s.
            Dim timeout As Integer = 90
            Dim pumpfailure As Boolean = False

            logs.Debug("Starting Pump Out")
            EX5.Pumpout()

            RaiseEvent GasExchangeStatus(3, "Pumping Out Gas")

            logs.Debug("Pump Out Started")
            ' Stops on the first detected failure, once pressure is at or below the minimum, or
            ' when timeout reaches 0. The pump stays open after the loop until AllClose.
            While Not pumpfailure And LaserPressure() > minimalpressure And timeout > 0

                Threading.Thread.Sleep(1000)

                ' Compares on even counts (90, 88, …) against the last reading that showed a drop,
                ' so pressure must fall across each two-second interval. A reading not lower than
                ' that one sets pumpfailure.
                If timeout Mod 2 = 0 Then
                    logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                    If LaserPressure() >= oldpress Then

                        pumpfailure = True
                        logs.Debug("Pressure is NOT decreasing correctly")
                        RaiseEvent GasExchangeStatus(3, "Pressure is NOT decreasing correctly, End in " & timeout.ToString & " Seconds")
                    Else
                        logs.Debug("Pressure is decreasing correctly", 1)
                        oldpress = LaserPressure()
                        RaiseEvent GasExchangeStatus(3, "Pressure is decreasing correctly, End in " & timeout.ToString & " Seconds")
                    End If
                End If

                timeout = timeout - 1

                logs.Debug("Timout " & timeout.ToString & " Seconds", 1)

            End While

            ' The loop leaves timeout at 0 or above, so whether the user is asked depends only on
            ' the pressure still being above the minimum. Up to two extra pump-outs are offered,
            ' one per prompt; a No sets timeout to -1, which skips the second prompt.
            If timeout >= 0 And LaserPressure() > minimalpressure Then
                EX5.AllClose()
                logs.Debug("Pressure is above " & minimalpressure.ToString & " suggest pumpout for more 15 sec", 1)

                Dim msgboxresl As MsgBoxResult
                msgboxresl = MsgBox("The current chamber pressure " & LaserPressure().ToString & " is above the set minimal pressure of " & minimalpressure.ToString & vbCrLf & " Would you like to pump out for 15 more seconds? ", vbYesNo)

                If msgboxresl = MsgBoxResult.Yes Then

                    logs.Debug("timout added by user", 1)
                    EX5.Pumpout()

                    ' The loop runs 16 times, i from 0 to 15, so about 16 s of extra pumping, with
                    ' the reported countdown going from 15 to 0.
                    For i As Integer = 0 To 15

                        RaiseEvent GasExchangeStatus(3, "Pumping Out Gas for more " & (15 - i).ToString & " seconds")

                        System.Threading.Thread.Sleep(1000)

                    Next

                    EX5.AllClose()
                Else

                    timeout = -1

                End If

            End If

            If timeout >= 0 And LaserPressure() > minimalpressure Then

                EX5.AllClose()
                logs.Debug("Pressure is above 1600 suggest pumpout for more 15 sec", 1)

                Dim msgboxresl As MsgBoxResult
                msgboxresl = MsgBox("The current chamber pressure " & LaserPressure().ToString & " is above the set minimal pressure of " & minimalpressure.ToString & vbCrLf & " Would you like to pump out for another 15 seconds? ", vbYesNo)

                If msgboxresl = MsgBoxResult.Yes Then

                    logs.Debug("timout added by user", 1)
                    EX5.Pumpout()

                    For i As Integer = 0 To 15

                        RaiseEvent GasExchangeStatus(3, "Pumping Out Gas for more " & (15 - i).ToString & " seconds")

                        System.Threading.Thread.Sleep(1000)

                    Next

                    EX5.AllClose()

                End If

            End If

            ' Only a pressure stall in the loop sets pumpfailure. This path closes the valves,
            ' informs the user and aborts the thread before any filling.
            If pumpfailure Then
                EX5.AllClose()
                MsgBox("Pump out failure, please contact DorriVan.")

                logs.Debug("Stop Pump Out")
                logs.Debug("Pump Out Stoped")

                logs.Debug("Abort Gas Exchange: Pump out failure")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False
                gasthreepartialexchangetrd.Abort()

            End If

            logs.Debug("Stop Pump Out")
            RaiseEvent GasExchangeStatus(3, "Pumping Out Gas end")
            ' Valves are closed, followed by a one-second pause, before the premix fill opens.
            EX5.AllClose()
            logs.Debug("Pump Out Stoped", 1)

            System.Threading.Thread.Sleep(1000)

            RaiseEvent GasExchangeStatus(3, "Start Filling Premix")
            logs.Debug("Start Filling Premix")

            EX5.PremixFill()
            ' The coarse target is 90 % of the refill pressure: 3950 − 395 = 3555 Torr with the
            ' default.
            logs.Debug("Filling Premix... to 90% = " & (refillTorrs - (refillTorrs / 100) * 10), 1)

            Dim fillFailur As Boolean = False

            oldpress = LaserPressure()

            Try

                ' Checks once per second that pressure has strictly risen since the last rise. A
                ' stall closes the valves and asks the user: OK reopens PremixFill and continues,
                ' Cancel aborts the thread.
                While Not fillFailur And LaserPressure() < (refillTorrs - (refillTorrs / 100) * 10)

                    Threading.Thread.Sleep(1000)
                    logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr", 1)

                    ' oldpress is updated only after a rise. After a resume, the next reading is
                    ' still compared with the value from before the stall.
                    If Not LaserPressure() > oldpress Then

                        EX5.AllClose()
                        logs.Debug("Pressure is NOT increasing properly")
                        fillFailur = True

                        Dim msgboxresl As MsgBoxResult
                        msgboxresl = MsgBox("Pressure is not increasing properly. This may either indicate:" & vbCrLf & " - that the pressure set at the regulator is too low (below 4.5 bars) or " & vbCrLf & "- that there is a problem with the refill sequence." & vbCrLf & "Please first check the pressure setting at the resgulator and increase it to 4.5 bars if applicable." & vbCrLf & " Press on 'OK' to try again refilling the laser or 'Cancel' to abort refill", vbOKCancel)

                        If msgboxresl = MsgBoxResult.Ok Then

                            logs.Debug("Resumed By User")
                            fillFailur = False
                            EX5.PremixFill()
                            RaiseEvent GasExchangeStatus(3, "Filling Premix Resumed By User")
                        Else

                            EX5.AllClose()
                            RaiseEvent GasExchangeStatus(-1, "")
                            gasexchanging = False
                            ' This Abort is inside the Try, so the Catch below receives
                            ' ThreadAbortException and runs AllClose. The runtime then rethrows it
                            ' at the end of the Catch, so the thread still ends.
                            gasthreepartialexchangetrd.Abort()

                        End If

                    Else
                        oldpress = LaserPressure()
                        logs.Debug("Pressure is increasing correctly", 1)
                        RaiseEvent GasExchangeStatus(3, "Pressure is increasing correctly, please wait...")

                    End If

                End While

            Catch e As Exception
                ' Any other exception ends the coarse fill with valves closed, and execution
                ' continues into the fine fill.
                EX5.AllClose()
            End Try

            If pumpfailure Then

                MsgBox("Gas filling failure.")
                logs.Debug("Stop Gas Filling")
                logs.Debug("Gas Filling Stoped")

                logs.Debug("Abort Gas Exchange: Gas filling failure")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False
                gasthreepartialexchangetrd.Abort()

            End If

            EX5.AllClose()

            ' The first fine-fill pass starts from a reading taken 4 s after the valves closed.
            System.Threading.Thread.Sleep(4000)

            Dim PreCycleTimeMiliSeconds As Integer = 1000

            Try

                ' Each pass opens PremixFill for PreCycleTimeMiliSeconds, closes, waits 4 s, then
                ' sets the next open time from the measured rise per millisecond and the pressure
                ' still missing. It repeats until the refill pressure is reached.
                While LaserPressure() < refillTorrs

                    RaiseEvent GasExchangeStatus(3, "Presision Premix fill timing " & (PreCycleTimeMiliSeconds / 1000).ToString & " Seconds, please wait")
                    logs.Debug("Next Fill Time " & PreCycleTimeMiliSeconds.ToString())

                    oldpress = LaserPressure()

                    ' A zero or negative computed time skips opening the valve for this pass, so
                    ' only the 4 s wait and a new measurement happen.
                    If PreCycleTimeMiliSeconds > 0 Then
                        EX5.PremixFill()
                        Threading.Thread.Sleep(PreCycleTimeMiliSeconds)
                    End If

                    EX5.AllClose()

                    System.Threading.Thread.Sleep(4000)

                    Dim pressdelta As Double = (LaserPressure() - oldpress)
                    Dim RestPress As Double = (refillTorrs - LaserPressure())

                    Dim pressdeltadiv As Double = (pressdelta / PreCycleTimeMiliSeconds)
                    ' Example: 1000 ms raised pressure from 3555 to 3605 Torr, 0.05 Torr/ms, with
                    ' 345 Torr left, so the next opening is 6900 ms. With no rise the quotient is
                    ' infinite and CInt throws OverflowException; the Catch then closes the valves
                    ' and the cycle moves on.
                    PreCycleTimeMiliSeconds = CInt(RestPress / pressdeltadiv)

                    oldpress = LaserPressure()

                End While

                EX5.AllClose()

            Catch ex As Exception
                EX5.AllClose()
            End Try

        Next


        logs.Debug("Stop Gas Filling")
        logs.Debug("Gas Filling Stoped")
        logs.Debug("Gas Exchange Done")
        ' The message box blocks this worker thread until the user closes it, so the end status
        ' and the final -1 follow only after that.
        MsgBox("Gas Exchange Done")

        gasexchanging = False
        RaiseEvent GasExchangeStatus(3, "Gas Three Partial Exchange end")

        logs.Debug("Gas Three Partial Exchange Done" & LaserPressure.ToString & " Torr")

        System.Threading.Thread.Sleep(1000)
        RaiseEvent GasExchangeStatus(-1, "")


    End Sub

    ''' <summary>
    ''' Closes the valves before and after aborting. Aborting raises ThreadAbortException inside the
    ''' worker, so the Catch blocks there also call AllClose. -1 is raised even when no thread was
    ''' alive.
    ''' </summary>
    Public Sub stopthreeprefill()
        EX5.AllClose()
        If gasthreepartialexchangetrd.IsAlive Then
            gasthreepartialexchangetrd.Abort()
            gasexchanging = False
        End If
        EX5.AllClose()
        RaiseEvent GasExchangeStatus(-1, "")
    End Sub

#End Region

#Region "Gas Single Partial Exchange"

    ''' <summary>
    ''' Same guards as ThreePartialGasExchanges, for one cycle on its own thread field; the laser
    ''' running or an alive previous thread refuses the start.
    ''' </summary>
    Public Sub SinglePartialGasExchange()

        If Not IsRunningReady() Then

            If gassinglepartialexchangetrd Is Nothing OrElse Not gassinglepartialexchangetrd.IsAlive Then
                gassinglepartialexchangetrd = New Threading.Thread(AddressOf gassinglepartialexchange)

                gassinglepartialexchangetrd.IsBackground = True
                gasexchanging = True
                gassinglepartialexchangetrd.Start()

            Else

                MsgBox("Single Partial Gas Exchange is renning, pease wait for finish")
                logs.Debug("Single Partial Gas Exchange is renning, pease wait for finish")

            End If

        Else

            logs.Debug("User attempted to carry out gas exchange while laser was running. Laser will be stoped")
            MsgBox("Please Stop laser before procede to gas exchange operations")

        End If


    End Sub

    ''' <summary>
    ''' Runs a single cycle of the sequence in gasthreepartialexchange: limit checks, pump-out to
    ''' PartialGasExchangeMinVal, coarse fill to 90 %, fine fill to the refill pressure. It reports
    ''' with type code 1 and aborts its own thread on any failure path.
    ''' </summary>
    Private Sub gassinglepartialexchange()

        RaiseEvent GasExchangeStatus(1, "Single Partial Gas Exchange started")
        logs.Debug("Gas Single Partial Exchange Start " & LaserPressure().ToString & " Torr")

        'Setup Parameters Refill default to 3950 and minimal pressure 1600'
        Dim refillTorrs, minimalpressure As Integer
        refillTorrs = 3950
        minimalpressure = 1600

        ' An empty setting is replaced by the default 3950 and stored back, as in the three-cycle
        ' version.
        If Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", "") = "" Then
            Registry.REG_WriteKey("LaserSource", "StdLaserDefaultPress", refillTorrs.ToString)
        Else

            Dim stdlaserdefaultcheckpress As Boolean = True

            If Not Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity", "") Is Nothing And Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity", "") = "service" Then

                stdlaserdefaultcheckpress = False

            End If

            ' Val yields 0 for text that does not start with a number, so such a setting passes
            ' this check and gives a refill pressure of 0.
            If Val(Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", "")) > 4050 And stdlaserdefaultcheckpress Then

                MsgBox("Refill failure: current chamber pressure exceeds the set maximum pressure value of 4050 Torrs." & vbCrLf & "Please contact DorriVan Lasers")

                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False
                gassinglepartialexchangetrd.Abort()

            Else

                refillTorrs = Val(Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", ""))

            End If

        End If

        If Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal", "") = "" Then
            Registry.REG_WriteKey("LaserSource", "PartialGasExchangeMinVal", minimalpressure.ToString)
        Else
            If Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal", "")) > refillTorrs Then

                MsgBox("Minimum pressure must be lower than refill pressure ")

                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False
                gassinglepartialexchangetrd.Abort()

            Else
                minimalpressure = Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal", ""))
            End If
        End If

        'Setup Timeout Mesurment
        Dim oldpress As Single = LaserPressure()
        ' Counts one-second passes, so the pump-out stops after at most about 90 s even while
        ' pressure keeps falling.
        Dim timeout As Integer = 90
        Dim pumpfailure As Boolean = False

        logs.Debug("Starting Pump Out", 1)
        EX5.Pumpout()

        RaiseEvent GasExchangeStatus(1, "Pumping Out Gas")

        logs.Debug("Pump Out Started")
        While Not pumpfailure And LaserPressure() > minimalpressure And timeout > 0

            Threading.Thread.Sleep(1000)

            ' Every second count compares pressure with the last reading that showed a drop; any
            ' reading not below it stops the loop as a pump failure.
            If timeout Mod 2 = 0 Then
                logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                If LaserPressure() >= oldpress Then

                    pumpfailure = True
                    logs.Debug("Pressure is NOT decreasing correctly")
                    RaiseEvent GasExchangeStatus(1, "Pressure is NOT decreasing correctly, End in " & timeout.ToString & " Seconds")
                Else
                    logs.Debug("Pressure is decreasing correctly", 1)
                    oldpress = LaserPressure()
                    RaiseEvent GasExchangeStatus(1, "Pressure is decreasing correctly, End in " & timeout.ToString & " Seconds")
                End If
            End If

            timeout = timeout - 1

            logs.Debug("Timout " & timeout.ToString & " Seconds", 1)

        End While

        ' Pressure still above the minimum after the loop offers up to two 15-second extensions.
        ' Answering No sets timeout to -1, which skips the second offer.
        If timeout >= 0 And LaserPressure() > minimalpressure Then
            EX5.AllClose()
            logs.Debug("Pressure is above " & minimalpressure.ToString & " suggest pumpout for more 15 sec")

            Dim msgboxresl As MsgBoxResult
            msgboxresl = MsgBox("The current chamber pressure " & LaserPressure().ToString & " is above the set minimal pressure of " & minimalpressure.ToString & vbCrLf & " Would you like to pump out for 15 more seconds? ", vbYesNo)

            If msgboxresl = MsgBoxResult.Yes Then

                logs.Debug("timout added by user", 1)
                EX5.Pumpout()

                ' Here the sleep comes before the status event, so the first "15 seconds" message
                ' appears after one second has passed.
                For i As Integer = 0 To 15

                    System.Threading.Thread.Sleep(1000)
                    RaiseEvent GasExchangeStatus(1, "Pumping Out Gas for more " & (15 - i).ToString & " seconds")

                Next

                EX5.AllClose()
            Else

                timeout = -1

            End If

        End If

        If timeout >= 0 And LaserPressure() > minimalpressure Then

            EX5.AllClose()
            logs.Debug("Pressure is above 1600 suggest pumpout for more 15 sec")

            Dim msgboxresl As MsgBoxResult
            msgboxresl = MsgBox("The current chamber pressure " & LaserPressure().ToString & " is above the set minimal pressure of " & minimalpressure.ToString & vbCrLf & " Would you like to pump out for another 15 seconds? ", vbYesNo)

            If msgboxresl = MsgBoxResult.Yes Then

                logs.Debug("timout added by user", 1)
                EX5.Pumpout()

                For i As Integer = 0 To 15

                    RaiseEvent GasExchangeStatus(1, "Pumping Out Gas for more " & (15 - i).ToString & " seconds")

                    System.Threading.Thread.Sleep(1000)

                Next

                EX5.AllClose()

            End If

        End If

        ' A stalled pump-out closes the valves, informs the user and aborts this thread, so no
        ' premix is added.
        If pumpfailure Then
            EX5.AllClose()
            MsgBox("Pump out failure, please contact DorriVan.")

            logs.Debug("Stop Pump Out")
            logs.Debug("Pump Out Stoped")

            logs.Debug("Abort Gas Exchange: Pump out failure")
            RaiseEvent GasExchangeStatus(-1, "")
            gasexchanging = False
            gassinglepartialexchangetrd.Abort()

        End If

        logs.Debug("Stop Pump Out")
        RaiseEvent GasExchangeStatus(1, "Pumping Out Gas end")
        EX5.AllClose()
        logs.Debug("Pump Out Stoped", 1)

        System.Threading.Thread.Sleep(1000)

        RaiseEvent GasExchangeStatus(1, "Start Filling Premix")
        logs.Debug("Start Filling Premix")

        EX5.PremixFill()
        logs.Debug("Filling Premix... to 90% = " & (refillTorrs - (refillTorrs / 100) * 10), 1)

        Dim fillFailur As Boolean = False

        oldpress = LaserPressure()

        Try

            ' Coarse fill to 90 % of refillTorrs with a one-second rise check. OK on the prompt
            ' reopens the fill, Cancel aborts the thread.
            While Not fillFailur And LaserPressure() < (refillTorrs - (refillTorrs / 100) * 10)

                Threading.Thread.Sleep(1000)
                logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr", 1)

                If Not LaserPressure() > oldpress Then

                    EX5.AllClose()
                    logs.Debug("Pressure is NOT increasing properly")
                    fillFailur = True

                    Dim msgboxresl As MsgBoxResult
                    msgboxresl = MsgBox("Pressure is not increasing properly. This may either indicate:" & vbCrLf & " - that the pressure set at the regulator is too low (below 4.5 bars) or " & vbCrLf & "- that there is a problem with the refill sequence." & vbCrLf & "Please first check the pressure setting at the resgulator and increase it to 4.5 bars if applicable." & vbCrLf & " Press on 'OK' to try again refilling the laser or 'Cancel' to abort refill", vbOKCancel)

                    If msgboxresl = MsgBoxResult.Ok Then

                        logs.Debug("Resumed By User")
                        fillFailur = False
                        EX5.PremixFill()
                        RaiseEvent GasExchangeStatus(1, "Filling Premix Resumed By User")
                    Else

                        EX5.AllClose()
                        RaiseEvent GasExchangeStatus(-1, "")
                        gasexchanging = False
                        ' Inside the Try, so the Catch below still closes the valves before the
                        ' abort exception leaves the method.
                        gassinglepartialexchangetrd.Abort()

                    End If

                Else
                    oldpress = LaserPressure()
                    logs.Debug("Pressure is increasing correctly", 1)
                    RaiseEvent GasExchangeStatus(1, "Pressure is increasing correctly, please wait...")

                End If

            End While

        Catch e As Exception
            EX5.AllClose()
        End Try

        If pumpfailure Then

            MsgBox("Gas filling failure.")
            logs.Debug("Stop Gas Filling")
            logs.Debug("Gas Filling Stoped")

            logs.Debug("Abort Gas Exchange: Gas filling failure")
            RaiseEvent GasExchangeStatus(-1, "")
            gasexchanging = False
            gassinglepartialexchangetrd.Abort()

        End If

        EX5.AllClose()

        System.Threading.Thread.Sleep(4000)

        Dim PreCycleTimeMiliSeconds As Integer = 1000

        Try

            ' Fine fill by timed pulses, as in the three-cycle version. The loop ends when a
            ' reading reaches refillTorrs or when an exception, such as CInt overflowing after a
            ' pass with no rise, reaches the Catch.
            While LaserPressure() < refillTorrs

                RaiseEvent GasExchangeStatus(1, "Presision Premix fill timing " & (PreCycleTimeMiliSeconds / 1000).ToString & " Seconds, please wait")
                logs.Debug("Next Fill Time " & PreCycleTimeMiliSeconds.ToString(), 1)

                oldpress = LaserPressure()

                If PreCycleTimeMiliSeconds > 0 Then
                    EX5.PremixFill()
                    Threading.Thread.Sleep(PreCycleTimeMiliSeconds)
                End If

                EX5.AllClose()

                System.Threading.Thread.Sleep(4000)

                Dim pressdelta As Double = (LaserPressure() - oldpress)
                Dim RestPress As Double = (refillTorrs - LaserPressure())

                Dim pressdeltadiv As Double = (pressdelta / PreCycleTimeMiliSeconds)
                ' Next open time = missing Torr ÷ (Torr gained per ms in the last pass). An
                ' overshoot makes RestPress negative, and the loop condition then ends the loop
                ' anyway.
                PreCycleTimeMiliSeconds = CInt(RestPress / pressdeltadiv)

                oldpress = LaserPressure()

            End While

            EX5.AllClose()

        Catch ex As Exception
            EX5.AllClose()
        End Try

        logs.Debug("Stop Gas Filling")
        logs.Debug("Gas Filling Stoped")
        logs.Debug("Gas Exchange Done")
        MsgBox("Gas Exchange Done")

        gasexchanging = False
        RaiseEvent GasExchangeStatus(1, "Gas Single Partial Exchange end")

        logs.Debug("Gas Single Partial Exchange Done" & LaserPressure.ToString & " Torr")

        System.Threading.Thread.Sleep(1000)
        RaiseEvent GasExchangeStatus(-1, "")

    End Sub

    ''' <summary>
    ''' Same stop pattern as stopthreeprefill, applied to the single-exchange thread: valves closed
    ''' around the abort, and -1 always raised.
    ''' </summary>
    Public Sub stopsingleprefill()
        EX5.AllClose()
        If gassinglepartialexchangetrd.IsAlive Then
            gassinglepartialexchangetrd.Abort()
            gasexchanging = False
        End If
        EX5.AllClose()
        RaiseEvent GasExchangeStatus(-1, "")
    End Sub

#End Region

#Region "Auto Gas Reffil"

    ''' <summary>
    ''' Total exchange with type code 0: pumps down to TotalGasExchangeMinVal (default 40 Torr),
    ''' keeps pumping for up to 15 more seconds, then coarse and fine fill as in the partial
    ''' exchanges. Failures close the valves, raise -1, clear gasexchanging and abort
    ''' gasautorefilltrd.
    ''' </summary>
    Private Sub gasautorefillfn()
        'Gas Refill Type 0

        RaiseEvent GasExchangeStatus(0, "Total Gas Exchange started")
        logs.Debug("Gas Full Exchange start " & LaserPressure().ToString & " Torr")

        'Setup Parameters Refill default to 3950 and minimal pressure 40'

        Dim refillTorrs, minimalpressure As Integer
        refillTorrs = 3950
        minimalpressure = 40

        If Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", "") = "" Then
            Registry.REG_WriteKey("LaserSource", "StdLaserDefaultPress", refillTorrs.ToString)
        Else

            Dim stdlaserdefaultcheckpress As Boolean = True

            If Not Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity", "") Is Nothing And Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity", "") = "service" Then

                stdlaserdefaultcheckpress = False

            End If

            ' The 4050 Torr ceiling applies unless DisableMaxPressSecurity reads "service", the
            ' same rule as in the partial exchanges.
            If Val(Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", "")) > 4050 And stdlaserdefaultcheckpress Then

                MsgBox("Refill failure: current chamber pressure exceeds the set maximum pressure value of 4050 Torrs." & vbCrLf & "Please contact DorriVan Lasers")

                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False
                gasautorefilltrd.Abort()

            Else

                refillTorrs = Val(Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress", ""))

            End If

        End If

        ' The total exchange uses its own minimum key, defaulting to 40, and must not be above the
        ' refill pressure.
        If Registry.REG_GetValue("LaserSource", "TotalGasExchangeMinVal", "") = "" Then
            Registry.REG_WriteKey("LaserSource", "TotalGasExchangeMinVal", minimalpressure.ToString)
        Else
            If Val(Registry.REG_GetValue("LaserSource", "TotalGasExchangeMinVal", "")) > refillTorrs Then

                MsgBox("Minimum pressure must be lower than refill pressure ")

                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False
                gasautorefilltrd.Abort()

            Else
                minimalpressure = Val(Registry.REG_GetValue("LaserSource", "TotalGasExchangeMinVal", ""))
            End If
        End If

        'Setup Timeout Mesurment
        Dim oldpress As Single = LaserPressure()
        Dim timeout As Integer = 90
        Dim pumpfailure As Boolean = False

        logs.Debug("Starting Pump Out", 1)
        EX5.Pumpout()

        RaiseEvent GasExchangeStatus(0, "Pumping Out Gas")

        logs.Debug("Pump Out Started")
        ' Same bounded pump-out as the partial exchanges: one-second passes, a two-second fall
        ' check, at most 90 passes.
        While Not pumpfailure And LaserPressure() > minimalpressure And timeout > 0

            Threading.Thread.Sleep(1000)

            If timeout Mod 2 = 0 Then
                logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                If LaserPressure() >= oldpress Then

                    pumpfailure = True
                    logs.Debug("Pressure is NOT decreasing correctly")
                    RaiseEvent GasExchangeStatus(0, "Pressure is NOT decreasing correctly, End in " & timeout.ToString & " Seconds")
                Else
                    logs.Debug("Pressure is decreasing correctly", 1)
                    oldpress = LaserPressure()
                    RaiseEvent GasExchangeStatus(0, "Pressure is decreasing correctly, End in " & timeout.ToString & " Seconds")
                End If
            End If

            timeout = timeout - 1

            logs.Debug("Timout " & timeout.ToString & " Seconds")

        End While

        ' Example: the minimum is reached with 60 s left, so timeout becomes 15 and pumping
        ' continues for 15 s. With 10 s left, only those 10 s follow; with 0 left, none.
        If 15 < timeout And Not pumpfailure Then
            logs.Debug("Pressure is below " & minimalpressure & ", Timout reduced to 15 Seconds")
            timeout = 15
        End If

        If Not pumpfailure Then

            ' The pump opened before the first loop is still open during this countdown; AllClose
            ' below ends it.
            While timeout > 0
                Threading.Thread.Sleep(1000)
                timeout = timeout - 1
                logs.Debug("Finish in " & timeout.ToString & " Seconds")
                RaiseEvent GasExchangeStatus(0, "Finalize Pumping Out Gas, please wait " & timeout.ToString & " seconds")
            End While

        Else

            EX5.AllClose()
            MsgBox("Pump out failure, please contact DorriVan.")

            logs.Debug("Stop Pump Out")
            logs.Debug("Pump Out Stoped")

            logs.Debug("Abort Gas Exchange: Pump out failure")
            RaiseEvent GasExchangeStatus(-1, "")
            gasexchanging = False
            ' Aborts before any filling, so the chamber is left pumped down with valves closed.
            gasautorefilltrd.Abort()

        End If

        logs.Debug("Stop Pump Out")
        RaiseEvent GasExchangeStatus(0, "Pumping Out Gas end")
        EX5.AllClose()
        logs.Debug("Pump Out Stoped", 1)

        System.Threading.Thread.Sleep(1000)

        RaiseEvent GasExchangeStatus(0, "Start Filling Premix")
        logs.Debug("Start Filling Premix")

        EX5.PremixFill()
        logs.Debug("Filling Premix... to 90% = " & (refillTorrs - (refillTorrs / 100) * 10), 1)

        Dim fillFailur As Boolean = False

        oldpress = LaserPressure()

        Try

            ' Coarse fill to 90 % with a shorter prompt than the partial exchanges and no
            ' per-second status event while pressure rises.
            While Not fillFailur And LaserPressure() < (refillTorrs - (refillTorrs / 100) * 10)

                Threading.Thread.Sleep(1000)
                logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")

                If Not LaserPressure() > oldpress Then

                    EX5.AllClose()
                    logs.Debug("Pressure is NOT increasing correctly", 0)
                    fillFailur = True

                    Dim msgboxresl As MsgBoxResult
                    msgboxresl = MsgBox("Pressure is NOT increasing correctly Continue?", vbOKCancel)

                    If msgboxresl = MsgBoxResult.Ok Then

                        logs.Debug("Resumed By User")
                        fillFailur = False
                        EX5.PremixFill()
                        RaiseEvent GasExchangeStatus(0, "Filling Premix Resumed By User")
                    Else
                        EX5.AllClose()
                        RaiseEvent GasExchangeStatus(-1, "")
                        gasexchanging = False
                        ' Inside the Try: the Catch closes the valves, and the abort exception
                        ' then continues to end the thread.
                        gasautorefilltrd.Abort()
                    End If

                Else

                    oldpress = LaserPressure()
                    logs.Debug("Pressure is increasing correctly", 1)

                End If


            End While

        Catch e As Exception
            EX5.AllClose()
        End Try

        If pumpfailure Then

            EX5.AllClose()
            MsgBox("Gas filling failure.")
            logs.Debug("Stop Gas Filling")
            logs.Debug("Gas Filling Stoped")

            logs.Debug("Abort Gas Exchange: Gas filling failure")
            RaiseEvent GasExchangeStatus(-1, "")
            gasexchanging = False
            gasautorefilltrd.Abort()

        End If

        EX5.AllClose()

        System.Threading.Thread.Sleep(4000)

        Dim PreCycleTimeMiliSeconds As Integer = 1000

        Try

            ' Timed-pulse fine fill, identical in arithmetic to the partial exchanges, reporting
            ' with type code 0.
            While LaserPressure() < refillTorrs

                RaiseEvent GasExchangeStatus(0, "Presision Premix fill timing " & (PreCycleTimeMiliSeconds / 1000).ToString & " Seconds, please wait")
                logs.Debug("Next Fill Time " & PreCycleTimeMiliSeconds.ToString())

                oldpress = LaserPressure()

                If PreCycleTimeMiliSeconds > 0 Then
                    EX5.PremixFill()
                    Threading.Thread.Sleep(PreCycleTimeMiliSeconds)
                End If

                EX5.AllClose()

                System.Threading.Thread.Sleep(4000)

                Dim pressdelta As Double = (LaserPressure() - oldpress)
                Dim RestPress As Double = (refillTorrs - LaserPressure())

                Dim pressdeltadiv As Double = (pressdelta / PreCycleTimeMiliSeconds)
                ' Example: a 1000 ms pulse gained 40 Torr (0.04 Torr/ms) with 200 Torr missing, so
                ' the next pulse lasts 5000 ms.
                PreCycleTimeMiliSeconds = CInt(RestPress / pressdeltadiv)

                oldpress = LaserPressure()

            End While

            EX5.AllClose()

        Catch ex As Exception
            EX5.AllClose()
        End Try

        logs.Debug("Stop Gas Filling")
        logs.Debug("Gas Filling Stoped")
        logs.Debug("Gas Full Exchange Done")
        MsgBox("Gas Full Exchange Done")

        gasexchanging = False
        RaiseEvent GasExchangeStatus(0, "Gas Total Exchange end")

        logs.Debug("Gas Full Exchange Done " & LaserPressure.ToString & " Torr")

        System.Threading.Thread.Sleep(1000)
        RaiseEvent GasExchangeStatus(-1, "")

    End Sub

    ''' <summary>
    ''' Valves closed before and after aborting the total-exchange thread; -1 is raised even when no
    ''' thread was alive.
    ''' </summary>
    Public Sub stopautorefill()
        EX5.AllClose()
        If gasautorefilltrd.IsAlive Then
            gasautorefilltrd.Abort()
            gasexchanging = False
        End If
        EX5.AllClose()
        RaiseEvent GasExchangeStatus(-1, "")
    End Sub

#End Region

    ''' <summary>
    ''' Returns the shared gasexchanging flag, which any gas operation can set or clear.
    ''' </summary>
    Public Function gazexchangerunning() As Boolean
        Return gasexchanging
    End Function

#Region "Start Gas Exchange"


    ''' <summary>
    ''' Starts gasautorefillfn on a background thread. It refuses while the laser runs or while a
    ''' previous total exchange is still alive.
    ''' </summary>
    Public Sub TotalGasExchange()

        If Not IsRunningReady() Then

            If gasautorefilltrd Is Nothing OrElse Not gasautorefilltrd.IsAlive Then
                gasautorefilltrd = New Threading.Thread(AddressOf gasautorefillfn)

                gasautorefilltrd.IsBackground = True
                gasexchanging = True
                gasautorefilltrd.Start()

            Else

                MsgBox("Total Gas Exchange is renning, pease wait for finish")
                logs.Debug("Total Gas Exchange is renning, pease wait for finish")

            End If

        Else

            logs.Debug("User attempted to carry out gas exchange while laser was running. Laser will be stoped")
            MsgBox("Please Stop laser before procede to gas exchange operations")

        End If


    End Sub

#End Region

#End Region

#Region "Gas Partial Exchange"


    ''' <summary>
    ''' Threads for the stand-alone pump-out and fill. Each start replaces its field once the
    ''' previous thread has ended; each abort method uses the latest one.
    ''' </summary>
    Private pumpoutgastotrd, fillgastotrd As Thread

    ''' <summary>
    ''' Starts pumpoutgasto with the target pressure in Torr. It refuses while the laser runs or
    ''' while a previous pump-out is alive.
    ''' </summary>
    Public Sub StartPumpOutGas(PressureTorrs As Integer)

        If Not IsRunningReady() Then

            If pumpoutgastotrd Is Nothing OrElse Not pumpoutgastotrd.IsAlive Then
                pumpoutgastotrd = New Threading.Thread(AddressOf pumpoutgasto)

                pumpoutgastotrd.IsBackground = True
                gasexchanging = True
                ' Thread.Start passes the Integer as an object argument, which reaches
                ' pumpoutgasto as press.
                pumpoutgastotrd.Start(PressureTorrs)

            Else

                MsgBox("Pump Out Gas Exchange is renning, pease wait for finish")
                logs.Debug("Pump Out Gas Exchange is renning, pease wait for finish")

            End If

        Else

            logs.Debug("User attempted to carry out gas exchange while laser was running. Laser will be stoped")
            MsgBox("Please Stop laser before procede to gas exchange operations")

        End If


    End Sub

    ''' <summary>
    ''' Pumps down to the given pressure in 250 ms passes, for at most 360 passes (about 90 s).
    ''' Success, stall and timeout all end the same way: valves closed, gasexchanging cleared and -1
    ''' raised with "Pumping Out Gas end".
    ''' </summary>
    Private Sub pumpoutgasto(press As Integer)
        ' Gas Total pumpOut 
        'Setup Timeout Mesurment

        Dim timeout As Integer = 360
        Dim pumpfailure As Boolean = False
        Dim minimalpressure As Integer = press

        Dim oldpress As Single = LaserPressure()

        gasexchanging = True
        EX5.Pumpout()
        RaiseEvent GasExchangeStatus(4, "Pumping Out Gas")
        logs.Debug("Pump Out Started")
        ' The stall check runs on every second pass, every 0.5 s. timeout/4 converts passes to
        ' seconds, so 360 shows as 90.
        While Not pumpfailure And LaserPressure() > minimalpressure And timeout > 0

            Threading.Thread.Sleep(250)

            If timeout Mod 2 = 0 Then
                logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                If LaserPressure() >= oldpress Then
                    pumpfailure = True
                    logs.Debug("Pressure is NOT decreasing correctly")
                    RaiseEvent GasExchangeStatus(4, "Pressure is NOT decreasing correctly, End in " & (timeout / 4).ToString & " Seconds")
                Else
                    logs.Debug("Pressure is decreasing correctly", 1)
                    oldpress = LaserPressure()
                    RaiseEvent GasExchangeStatus(4, "Pressure is decreasing correctly, End in " & (timeout / 4).ToString & " Seconds")
                End If
                logs.Debug("Timout " & (timeout / 4).ToString & " Seconds", 1)
            End If

            timeout = timeout - 1

        End While

        ' No message box distinguishes a stall or timeout from success; pumpfailure only ends the
        ' loop early.
        EX5.AllClose()
        logs.Debug("Stop Pump Out")
        gasexchanging = False
        RaiseEvent GasExchangeStatus(-1, "Pumping Out Gas end")

    End Sub

    ''' <summary>
    ''' Closes the valves and aborts the pump-out thread. The -1 event is raised only if the thread
    ''' was still alive.
    ''' </summary>
    Public Sub AbortPumpOutGas()
        EX5.AllClose()
        If pumpoutgastotrd.IsAlive Then
            pumpoutgastotrd.Abort()
            gasexchanging = False
            RaiseEvent GasExchangeStatus(-1, "Pumping Out Gas Abort")
        End If
        EX5.AllClose()
    End Sub


    ''' <summary>
    ''' Starts fillgasto with the target pressure. It refuses while the laser runs or while a
    ''' previous fill thread is alive.
    ''' </summary>
    Public Sub StartFillGas(PressureTorrs As Integer)

        If Not IsRunningReady() Then

            If fillgastotrd Is Nothing OrElse Not fillgastotrd.IsAlive Then
                fillgastotrd = New Threading.Thread(AddressOf fillgasto)

                fillgastotrd.IsBackground = True
                gasexchanging = True
                fillgastotrd.Start(PressureTorrs)

            Else

                MsgBox("Fill Gas is renning, pease wait for finish")
                logs.Debug("Fill Gas is renning, pease wait for finish")

            End If

        Else

            logs.Debug("User attempted to carry out gas exchange while laser was running. Laser will be stoped")
            MsgBox("Please Stop laser before procede to gas exchange operations")

        End If

    End Sub

    ''' <summary>
    ''' Fills to the given pressure: a coarse fill to 90 % checked every 500 ms, then timed pulses
    ''' that also poll pressure every 10 ms and close early once it exceeds the target. Targets
    ''' above 4480 Torr fill nothing and only clear the flag and raise -1.
    ''' </summary>
    Private Sub fillgasto(press As Integer)

        gasexchanging = True

        Dim refillTorrs As Integer = press

        ' Setup Timout bevor next Refill
        Dim PreCycleTimeMiliSeconds As Integer = 500

        Dim oldpress As Single = LaserPressure()

        RaiseEvent GasExchangeStatus(5, "Premix fill to " + press.ToString + " Torr")
        If refillTorrs <= 4480 Then

            logs.Debug("Filling Premix... to 90% = " & (refillTorrs - (refillTorrs / 100) * 10), 1)

            Dim fillFailur As Boolean = False

            oldpress = LaserPressure()

            Try

                EX5.PremixFill()

                ' Example: a 4000 Torr target gives a coarse stop at 3600 Torr. Each 500 ms pass
                ' must show a strict rise, otherwise the user is asked to continue or cancel.
                While Not fillFailur And LaserPressure() < (refillTorrs - (refillTorrs / 100) * 10)

                    Threading.Thread.Sleep(500)
                    logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")

                    If Not LaserPressure() > oldpress Then

                        EX5.AllClose()
                        logs.Debug("Pressure is NOT increasing correctly", 0)
                        fillFailur = True

                        Dim msgboxresl As MsgBoxResult
                        msgboxresl = MsgBox("Pressure is NOT increasing correctly please make sure thas the regulator is set on 5 Bars" & vbLf & "Continue?", vbOKCancel)

                        If msgboxresl = MsgBoxResult.Ok Then

                            logs.Debug("Resumed By User", 0)
                            fillFailur = False
                            EX5.PremixFill()
                            RaiseEvent GasExchangeStatus(5, "Filling Premix Resumed By User")
                        Else

                            EX5.AllClose()
                            RaiseEvent GasExchangeStatus(-1, "")
                            gasexchanging = False
                            ' Inside the Try, so the Catch closes the valves before the abort ends
                            ' this thread.
                            fillgastotrd.Abort()

                        End If

                    Else
                        oldpress = LaserPressure()
                        logs.Debug("Pressure is increasing correctly", 1)
                    End If

                End While

            Catch e As Exception
                EX5.AllClose()
            End Try


            Try
                While LaserPressure() < refillTorrs

                    RaiseEvent GasExchangeStatus(5, "Presision Premix fill timing " & (PreCycleTimeMiliSeconds / 1000).ToString & " Seconds, please wait")
                    logs.Debug("Next Fill Time " & PreCycleTimeMiliSeconds.ToString())

                    oldpress = LaserPressure()

                    If PreCycleTimeMiliSeconds > 0 Then

                        EX5.PremixFill()

                        ' The Double bound is rounded to Integer, so a 500 ms pulse gives i = 0 to
                        ' 50, that is 51 polls of about 10 ms each plus the time of the pressure
                        ' reads.
                        For i As Integer = 0 To (PreCycleTimeMiliSeconds / 10)
                            If LaserPressure() > press Then
                                EX5.AllClose()
                                Exit For
                            End If
                            Threading.Thread.Sleep(10)
                        Next

                    End If

                    EX5.AllClose()

                    System.Threading.Thread.Sleep(4000)

                    Dim pressdelta As Double = (LaserPressure() - oldpress)
                    Dim RestPress As Double = (refillTorrs - LaserPressure())

                    Dim pressdeltadiv As Double = (pressdelta / PreCycleTimeMiliSeconds)
                    ' The same pulse-length formula as the exchanges, starting from 500 ms instead
                    ' of 1000 ms.
                    PreCycleTimeMiliSeconds = CInt(RestPress / pressdeltadiv)
                    ' Negative results become positive here, so after an overshoot or a drop the
                    ' next pass still opens the valve. The 10 ms poll then closes it once pressure
                    ' exceeds press.
                    PreCycleTimeMiliSeconds = Math.Abs(PreCycleTimeMiliSeconds)

                    oldpress = LaserPressure()

                End While

                EX5.AllClose()
            Catch ex As Exception
                EX5.AllClose()
            End Try

            logs.Debug("Gas fill Done" + LaserPressure.ToString() + " Torr")

            System.Threading.Thread.Sleep(1000)

        End If
        ' Runs whether or not the fill ran, so a rejected target still ends with -1.
        gasexchanging = False
        RaiseEvent GasExchangeStatus(-1, "")


    End Sub

    ''' <summary>
    ''' Closes the valves and aborts the fill thread. The -1 event is raised only when the thread
    ''' was alive.
    ''' </summary>
    Public Sub AbortFillGas()
        EX5.AllClose()
        If fillgastotrd.IsAlive Then
            fillgastotrd.Abort()
            gasexchanging = False
            RaiseEvent GasExchangeStatus(-1, "")
        End If
        EX5.AllClose()
    End Sub

#End Region

#Region "GetLaserData"

    Private _measuredenergy As Single = 0
    Private _poweron As Boolean = False

    ''' <summary>
    ''' Reads EnergyMes from the component on each call and caches it in _measuredenergy.
    ''' </summary>
    Public Function MeasuredEnergy() As Single
        _measuredenergy = EX5.EnergyMes
        Return _measuredenergy
    End Function

    ''' <summary>
    ''' Reads PowerOn from the component on each call and caches it in _poweron.
    ''' </summary>
    Public Function LaserPowerStatus() As Boolean
        _poweron = EX5.PowerOn
        Return _poweron
    End Function

    Public Function IsFansEnabled() As Boolean
        Return _fansenabled
    End Function

    Private _pressure As Double = 0

    ''' <summary>
    ''' Takes four pressure readings and returns only the last, discarding the first three. One call
    ''' costs four component reads, and the gas loops call it several times per pass.
    ''' </summary>
    Public Function LaserPressure() As Double
        For i As Integer = 0 To 2
            EX5.PressMes()
        Next
        _pressure = EX5.PressMes()
        Return _pressure
    End Function

    Private _temperature As Double = 0

    ''' <summary>
    ''' Same four-reading pattern as LaserPressure, returning the last TempMes value.
    ''' </summary>
    Public Function LaserTemperature() As Double
        For i As Integer = 0 To 2
            EX5.TempMes()
        Next
        _temperature = EX5.TempMes()

        Return _temperature
    End Function

    Private _thyvoltage As Double = 0

    ''' <summary>
    ''' Four ThyratronMes reads; the last one is cached and returned.
    ''' </summary>
    Public Function LaserThyVoltage() As Double
        For i As Integer = 0 To 2
            EX5.ThyratronMes()
        Next
        _thyvoltage = EX5.ThyratronMes()
        Return _thyvoltage
    End Function

    Private _laser12vtest As Double = 0

    ''' <summary>
    ''' Four VoltTest12 reads; the last one is cached and returned. ClassReLoad calls this twice at
    ''' startup.
    ''' </summary>
    Public Function Laser12VTest() As Double
        For i As Integer = 0 To 2
            EX5.VoltTest12()
        Next
        _laser12vtest = EX5.VoltTest12()
        Return _laser12vtest
    End Function
#End Region

#Region "Laser Comfiguration"

    ''' <summary>
    ''' Sets RepRate directly, default 250. StartLaserRun overwrites RepRate with its computed value
    ''' each time the laser starts.
    ''' </summary>
    Public Sub SetFreq(Optional ByVal hz As Short = 250)
        EX5.RepRate = hz
    End Sub

    ''' <summary>
    ''' Sets the laser-type and gas flags on the component; ReInitLaser calls this with the default
    ''' values 2 and 31.
    ''' </summary>
    Public Sub SetGasLaserType(Optional ByVal Gas As Short = 2, Optional ByVal Laser As Short = 31)
        EX5.LaserTypeFlag = Laser
        EX5.GasFlag = Gas
    End Sub

#End Region

#End Region

End Class
