' Wraps one ExLaser device object in a lazily created singleton and turns its calls into start-up
' checks, warm-up, run and stop sequences, blower and fan ramps, and gas pump-out and refill
' procedures. ClassReLoad must run first, because it creates the device object that every other
' member dereferences; ReInitLaser, StartWarmUp and LaserStart are then called in that order. Long
' operations run on background threads whose bodies block inside device calls. State is published
' in three ways: class events, status keys under LaserSource written through the registry wrapper,
' and private flags read through small query functions. The gas procedures share one gasexchanging
' flag and refuse to start while the laser is marked running. Each one reads its pressure limits
' from the registry, pumps out under a watchdog on falling pressure, fills premix to 90 percent
' and then tops up with bursts timed from the measured fill rate.
Imports ExLaserLT_DLL

Imports System.IO

Public Class GamENHLaser

#Region "RegEdit"
    ''' <summary>
    ''' Every status flag this class publishes goes through REG_WriteKey under the LaserSource
    ''' section, so those keys mirror the warm-up, run, blower and thyratron state held in fields
    ''' here.
    ''' </summary>
    Dim Registry As New WindowsRegEdit
#End Region

#Region "Logger"
    ''' <summary>
    ''' Shared logger instance; DBLog separately receives the supply voltage, pressure, temperature
    ''' and thyratron readings taken once in ClassReLoad.
    ''' </summary>
    Dim logs As Octopus.Logger = Octopus.Logger.GetInstance()
    Dim DBLog As New Octopus.QueryBuilder
#End Region

#Region "Properties"
    ''' <summary>
    ''' WithEvents lets the Handles clauses of EX5_Warmingup and EX5_LaserMessenger attach to the
    ''' device. The field stays Nothing until ClassReLoad succeeds, and ClassReLoad sets it back to
    ''' Nothing when no card is found, so every other member assumes a successful load has already
    ''' happened.
    ''' </summary>
    Private WithEvents EX5 As ExLaser
#End Region

#Region "TerminateAllThread"
    Private TerminateAllThread As Boolean = False
#End Region

#Region "GetInstance"
    Private Shared LENHSync As New Object

    Private Shared EnhSingleton As GamENHLaser

    ''' <summary>
    ''' SyncLock on the shared lock object means two threads making the first call at the same time
    ''' still produce only one instance. The constructor does no hardware work, so creating the
    ''' instance is cheap and the device is only opened later by ClassReLoad.
    ''' </summary>
    Public Shared Function GetInstance() As GamENHLaser
        SyncLock (LENHSync)
            If EnhSingleton Is Nothing Then
                EnhSingleton = New GamENHLaser()

            End If

            Return EnhSingleton

        End SyncLock
    End Function

    ''' <summary>
    ''' Private so that GetInstance is the only way to obtain the object.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region "Paramdata"

    ''' <summary>
    ''' Reads the file named Paramdata from the current working directory and rewrites it when the
    ''' content is not exactly the expected string or when reading fails, for example because the
    ''' file is missing. It is only called from the recovery branch of ClassReLoad, just before the
    ''' device object is created again.
    ''' </summary>
    Private Sub CheckParamData()
        logs.Debug("Check Paramdata start")
        Try
            Dim content As String = ""
            Using sr As New StreamReader("Paramdata")
                logs.Debug("Reading Paramdata")
                content = sr.ReadToEnd()
                logs.Debug("Paramdata : " + content)
            End Using

            ' Plain string inequality with no trimming, so a trailing newline or space in the file
            ' also counts as a mismatch and causes a rewrite.
            If content <> "28,0,0,4" Then
                logs.Debug("Paramdata content error : " + content)
                writeParamdata()
            Else
                logs.Debug("Paramdata ok : " + content)
            End If
        Catch ex As Exception
            logs.Debug("Paramdata could not be read:" + ex.Message.Replace("'", ""))
            writeParamdata()
        End Try
        logs.Debug("Check Paramdata end")

    End Sub

    ''' <summary>
    ''' Writes the expected Paramdata content and replaces whatever was there, because the writer
    ''' opens the file with append set to False. Failures are only logged; CheckParamData and
    ''' ClassReLoad carry on as if the write had worked.
    ''' </summary>
    Private Sub writeParamdata()
        Try
            logs.Debug("Writing Paramdata start")

            If Not File.Exists("Paramdata") Then
                ' File.Create returns an open stream, so it is disposed at once to release the
                ' handle before the StreamWriter opens the same path.
                File.Create("Paramdata").Dispose()
            End If

            Using sw2 As New StreamWriter("Paramdata", False)
                sw2.Write("28,0,0,4")
            End Using

            logs.Debug("Writing Paramdata end")
        Catch ex As Exception
            logs.Debug("Paramdata could not be writen:" + ex.Message.Replace("'", ""))
        End Try
    End Sub
#End Region

#Region "Typedata"

    ''' <summary>
    ''' Same check-and-rewrite pattern as CheckParamData, applied to the Typedata file with its own
    ''' expected string. ClassReLoad calls it first, before the Paramdata check.
    ''' </summary>
    Private Sub CheckTypedata()
        logs.Debug("Check Typedata start")
        Try
            Dim content As String = ""
            Using sr As New StreamReader("Typedata")
                logs.Debug("Reading Typedata")
                content = sr.ReadToEnd()
                logs.Debug("Typedata : " + content)
            End Using

            If content <> "63,2" Then
                logs.Debug("Typedata content error : " + content)
                writeTypedata()
            Else
                logs.Debug("Typedata ok : " + content)
            End If
        Catch ex As Exception
            logs.Debug("Typedata could not be read:" + ex.Message.Replace("'", ""))
            writeTypedata()
        End Try
        logs.Debug("Check Typedata end")
    End Sub

    ''' <summary>
    ''' Overwrites Typedata with the expected string, creating the file first if needed; errors are
    ''' logged and not rethrown.
    ''' </summary>
    Private Sub writeTypedata()
        Try
            logs.Debug("Writing Typedata start")

            If Not File.Exists("Typedata") Then
                File.Create("Typedata").Dispose()
            End If

            Using sw2 As New StreamWriter("Typedata", False)
                sw2.Write("63,2")
            End Using

            logs.Debug("Writing TypeData end")
        Catch ex As Exception
            logs.Debug("Typedata could not be writen:" + ex.Message.Replace("'", ""))
        End Try
    End Sub

#End Region

#Region "FixIssues"

    ''' <summary>
    ''' Re-registers the device library through regsvr32 in a hidden cmd.exe, shows any error text,
    ''' and then ends the whole process. It only runs from ClassReLoad when creating the ExLaser
    ''' object fails twice.
    ''' </summary>
    Private Sub RepairEnhLibLink()
        MsgBox("LaserGUI has detected an issue with registration of library allowing communication with the laser " & vbLf & "We will now try to fix this by re-registering the library ")
        logs.Debug("Trying to register ExLaserLT")
        Dim p As New Process()
        Dim sIn As StreamWriter
        Dim sOut As String = ""
        With p.StartInfo
            .CreateNoWindow = True
            .FileName = "cmd.exe"
            ' UseShellExecute must be False for the standard streams to be redirected.
            .UseShellExecute = False ' to redirect or not
            .RedirectStandardError = True
            .RedirectStandardInput = True
            .RedirectStandardOutput = True
        End With
        p.Start()
        sIn = p.StandardInput
        ' Closing standard input after the single command makes cmd reach the end of its input and
        ' exit, which is what lets the stream read below finish.
        sIn.WriteLine("regsvr32 ExLaserLTEmb")
        sIn.Close()
        ' The error stream is read to its end before WaitForExit; the read only returns once cmd
        ' closes the stream, and waiting first could stall if the redirected buffer filled up.
        Using sOutR As StreamReader = p.StandardError
            sOut = sOutR.ReadToEnd()
        End Using
        If (sOut <> "") Then
            MsgBox(sOut)
            logs.Debug("CMD RESPONSE: " & sOut)
        End If
        p.WaitForExit()
        p.Close()
        p.Dispose()
        logs.Debug("ExLaserLT Registred")
        MsgBox("Please restart application to apply configuration.")
        ' Environment.Exit terminates the process, so control never returns to ClassReLoad and the
        ' user must start the application again.
        Environment.Exit(0)
    End Sub

#End Region

#Region "ClassInit"

    ''' <summary>
    ''' Creates the device object if needed, confirms the card is present, and logs and stores four
    ''' readings. Any exception is handled here and not passed to the caller. When EX5 is Nothing at
    ''' that point, the data files are checked and the object is created again; if that also fails,
    ''' the library is re-registered and the process exits. When EX5 exists, the error is only
    ''' logged.
    ''' </summary>
    Public Sub ClassReLoad()
        logs.Debug("ExLaser Starteing instance as Enhanced version")
        Try
            If EX5 Is Nothing Then
                EX5 = New ExLaser()
            End If

            ' The Throw is caught by this method's own Catch with EX5 already set to Nothing, so a
            ' missing card leads into the recovery branch below and not out to the caller.
            If Not EX5.StandardCard Then
                logs.Debug("Can not find target Standard Card")
                MsgBox("Can not find PCI Standard Card.")
                EX5 = Nothing
                Throw New ArgumentException("No laser card was detected. Please check the hardware.")
            End If

            ' Clears the flag on each successful load.
            TerminateAllThread = False

            ' Laser12VTest is called twice here, once for the log and once for the database. Each
            ' call makes four device reads, so the logged and stored values come from different
            ' samples.
            logs.Debug("12 Volts supply: " & Math.Round(Laser12VTest(), 2) & " Volts")
            DBLog.TwelveVoltsSupply(Math.Round(Laser12VTest(), 2).ToString)

            ' Torr is converted to millibar with the factor 1.33322. For example, 4120 Torr gives
            ' 5492.87, and Convert.ToInt16 rounds that to 5493. The pressure is read three times
            ' on this line and the next one, four device reads each time.
            logs.Debug("Pressure:" & Convert.ToInt16(LaserPressure) & " Torrs" & " (" & Convert.ToInt16(LaserPressure() * 1.33322) & " mbars)")
            DBLog.CavityPressure(Convert.ToInt16(LaserPressure).ToString)
            ' The "##.0" format keeps one decimal, so 25.04 °C logs as "25.0". With the Fahrenheit
            ' formula, 25 °C gives 77 and formats as "77".
            logs.Debug("Laser temperature:" & Format(Convert.ToDecimal(LaserTemperature), "##.0") & " °C (" & Format(Convert.ToDecimal((LaserTemperature * 9 / 5) + 32), "##") & "°F)") 'F=C*(9/5)+32
            DBLog.LaserTemperature(Format(Convert.ToDecimal(LaserTemperature), "##.0"))


            logs.Debug("Thyratron voltage:" & Math.Round(LaserThyVoltage, 2) & " Volts")
            DBLog.ThyratronVoltage(Math.Round(LaserThyVoltage, 2).ToString)


            logs.Debug("ExLaser successful singleton loaded.")

        Catch ex As Exception


            ' EX5 is Nothing here when the constructor threw or when the card check cleared it.
            ' Measurement failures leave it set and only reach the else branch.
            If EX5 Is Nothing Then
                logs.Debug("Is Paramdata not existing or empty? " & ex.Message)
                CheckTypedata()
                CheckParamData()
                ' The inner Try guards the second creation attempt. It is the failure of this
                ' attempt, with EX5 still Nothing, that sends control into RepairEnhLibLink.
                Try
                    'redeclare laser
                    If EX5 Is Nothing Then
                        EX5 = New ExLaser()
                    End If


                Catch ei As Exception
                    If EX5 Is Nothing Then
                        logs.Debug("Is the EX5DLL properly installed and registered? " & ex.Message)
                        RepairEnhLibLink()
                    Else
                        logs.Debug("Error GLSt " & ex.Message)
                    End If
                End Try
            Else

                logs.Debug("Error GLSt " & ex.Message)
            End If

        End Try
        logs.Debug("ExLaser singleton loadeding finished.")

    End Sub

    ''' <summary>
    ''' Clears the running flag and the warm-up, run and blower keys before telling the device to
    ''' turn its status off. It uses EX5 directly, so ClassReLoad must have succeeded before it is
    ''' called.
    ''' </summary>
    Public Sub ClassExit()
        IsLaserRunning = False

        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")

        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")

        EX5.ExlaserStatus(False)

        logs.Debug("Unload ExLaser Enhanced")
    End Sub

#End Region

#Region "ReInitializeLaserSet"

    ''' <summary>
    ''' The registry flags are reset first, so that anything reading them during re-initialisation
    ''' does not see stale warm-up or run values. The device is then restarted, taken out of
    ''' thyratron standby, given its laser and gas type, and switched to low-CPU mode, all on the
    ''' caller's thread.
    ''' </summary>
    Public Sub ReInitLaser()
        logs.Debug("Hardware starting Checklist")

        'Reset Registre for security.
        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmingUp", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")

        'Set LaserRestart on Ex5
        EX5.LaserRestart(True)

        'Set Thy In StandBy mode
        SetThyOutStandby()

        'set laser Gas type for Enhanced Laser
        SetGasLaserType(2, 63)

        'Set Low CPU mode
        LowCpu()

        logs.Debug("Hardware end Checklist")
    End Sub

#End Region

#Region "LowCpu"

    ''' <summary>
    ''' A device error while setting LowCPU is only logged, so ReInitLaser finishes even when the
    ''' mode cannot be set.
    ''' </summary>
    Private Sub LowCpu()
        Try
            EX5.LowCPU = True
            logs.Debug("Low CPU : Initialized " + EX5.LowCPU.ToString())
        Catch ex As Exception
            logs.Debug("Low CPU : Can not Initialize > " + ex.Message)
        End Try

    End Sub

#End Region

#Region "Warmingup"
    ''' <summary>
    ''' Raised by the device while ExlaserStatus(True) is blocking in StartWarmUpRun. It stores the
    ''' remaining seconds for WarmingTimeLeft, mirrors them to the registry and sets the warming-up
    ''' key. The Cancel argument is never assigned here.
    ''' </summary>
    Private Sub EX5_Warmingup(WarmingTime As Single, ByRef Cancel As Boolean) Handles EX5.Warmingup
        ' Floating division by 30 equals its integer part only for multiples of 30, so a line is
        ' logged every 30 s. For example, 90 gives 3 − 3 = 0 and logs, while 95 gives 3.17 − 3 and
        ' is skipped. CInt rounds first, so 89.6 counts as 90.
        If CInt(WarmingTime) / 30 - Int(CInt(WarmingTime) / 30) = 0 Then
            logs.Debug("Warming up, " & CInt(WarmingTime) & " seconds left.")
        End If

        tmpWarmingTime = CInt(WarmingTime)

        Registry.REG_WriteKey("LaserSource", "EX5LaserRemainingWarmupTime", (CInt(WarmingTime)).ToString)
        ' WarmingCancelled is True while any whole second of warm-up remains and becomes False
        ' when the count reaches 0. The EX5LaserWarmingUp key follows the same rule.
        If CInt(WarmingTime) > 0 Then
            WarmingCancelled = True

            Registry.REG_WriteKey("LaserSource", "EX5LaserWarmingUp", "TRUE")
        Else
            WarmingCancelled = False

            Registry.REG_WriteKey("LaserSource", "EX5LaserWarmingUp", "FALSE")
        End If
    End Sub

    ''' <summary>
    ''' Last remaining warm-up time in whole seconds, as reported by the device event; it stays at
    ''' its last value after warm-up ends.
    ''' </summary>
    Dim tmpWarmingTime As Integer = 0
    Public Function WarmingTimeLeft() As Integer
        Return tmpWarmingTime
    End Function

    Dim WarmingCancelled As Boolean = False
    Public Function IsWarmingCancelled() As Boolean
        Return WarmingCancelled
    End Function

#End Region

#Region "StartWarmUp"
    ''' <summary>
    ''' Holds only the most recent warm-up thread. StartWarmUp does not check whether an earlier one
    ''' is still running.
    ''' </summary>
    Dim EnableWarmingRun As Threading.Thread

    ''' <summary>
    ''' ThyTime is set to 240 on the caller's thread before the worker starts, so the worker's first
    ''' log line reports that value. EX5LaserWarmedUp is forced to FALSE and only returns to TRUE
    ''' when the worker finishes.
    ''' </summary>
    Public Sub StartWarmUp()
        EX5.ThyTime = 240

        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "FALSE")
        EnableWarmingRun = New Threading.Thread(AddressOf Me.StartWarmUpRun)
        EnableWarmingRun.IsBackground = True
        EnableWarmingRun.Start()
    End Sub

    Public Event WarmupStarted()
    Public Event WarmupEnd()

    ''' <summary>
    ''' Runs the warm-up on a background thread. The cooling fan is switched off, WarmupStarted is
    ''' raised before the blocking ExlaserStatus(True) call, and Warmingup events arrive while it
    ''' blocks. Afterwards the thread marks the laser warmed up, puts the thyratron into standby,
    ''' restores the fan and raises WarmupEnd. Both events are raised on this background thread, not
    ''' on the caller's thread.
    ''' </summary>
    Private Sub StartWarmUpRun()

        logs.Debug("Starting WarmUp " + EX5.ThyTime.ToString() + " Sec")

        ' The 250 ms pauses separate device commands issued back to back, before the fan change
        ' here and before the standby change after warm-up.
        Threading.Thread.Sleep(250)
        DisableCoolingFan()

        logs.Debug("ExlaserStatus(True) started on its own blocking thread.")
        RaiseEvent WarmupStarted()
        EX5.ExlaserStatus(True)
        logs.Debug("ExlaserStatus(True) returned - blocking thread is closed.")

        logs.Debug("WarmUp Finish")

        Registry.REG_WriteKey("LaserSource", "EX5LaserWarmedUp", "TRUE")

        Threading.Thread.Sleep(250)

        SetThyInStandby()

        EnableCoolingFan()
        RaiseEvent WarmupEnd()
    End Sub

#End Region

#Region "SkipWarmUp"

    ''' <summary>
    ''' Calls ThySkip synchronously on the caller's thread and resets the blower key. It does not
    ''' write EX5LaserWarmedUp itself.
    ''' </summary>
    Public Sub SkipWarmUp()
        logs.Debug("Calling Skipped thyratron warm up.")
        EX5.ThySkip()
        logs.Debug("Skipped thyratron warm up.")

        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
    End Sub

#End Region

#Region "StartLaser"
    Dim EnableLaserRun As Threading.Thread

    ''' <summary>
    ''' Each call starts a new background thread without checking for an earlier run thread, so
    ''' LaserStart returns at once while StartLaserRun blocks.
    ''' </summary>
    Public Sub LaserStart()
        EnableLaserRun = New Threading.Thread(AddressOf Me.StartLaserRun)
        EnableLaserRun.IsBackground = True
        EnableLaserRun.Start()
    End Sub

    Public Event LaserStarted()
    Public Event LaserStoped()

    ''' <summary>
    ''' Prepares and runs the laser on a background thread. It turns the fan on, leaves thyratron
    ''' standby, derives the repetition rate from the registry marking settings, and then blocks in
    ''' LaserRun(1) until the device stops. On return it clears the flags, stops the blower motor
    ''' and raises LaserStoped.
    ''' </summary>
    Private Sub StartLaserRun()

        EnableCoolingFan()

        SetThyOutStandby()

        logs.Debug("Starting Laser.")

        ' These defaults stay in place if the registry read or the conversion throws. Because
        ' MarkingSpeed is assigned first, a failure on PulseDistance keeps the newly read speed
        ' together with the default distance.
        Dim MarkingSpeed As Double = 160
        Dim PulseDistance As Double = 0.8
        Try
            ' The registry speed is multiplied by 1000. With the default "0.16" and a
            ' PulseDistance of 0.8, the rate is 160 / 0.8 = 200. Math.Round rounds half to even,
            ' so 160 / 0.7 = 228.57 becomes 229.
            MarkingSpeed = 1000 * Convert.ToDouble(Registry.REG_GetValue("Marking", "MarkingSpeed", "0.16", True))
            logs.Debug("MarkingSpeed " & MarkingSpeed / 1000)
            PulseDistance = Convert.ToDouble(Registry.REG_GetValue("Marking", "PulseDistance", "0.8", True))
            logs.Debug("PulseDistance " & PulseDistance.ToString())
        Catch e As Exception
            logs.Debug("Error while loading MarkingSpeed or/and PulseDistance from Registry to auto configure Reprate blower - Exception: " & e.ToString())
        End Try

        logs.Debug("Reprate setted " & Math.Round(MarkingSpeed / PulseDistance).ToString())
        logs.Debug("High Voltage " & EX5.VoltSet.ToString())

        ' RepRate and MaxNum must be set before LaserRun, because that call blocks until the run
        ' is over.
        EX5.RepRate = Math.Round(MarkingSpeed / PulseDistance)
        EX5.MaxNum = 1000000000


        ' Running is written as FALSE before the run starts; only the messenger handler turns it
        ' to TRUE, once the device reports "Laser Running".
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
        logs.Debug("Laser started, setting EX5BlowerStatus to 3.")

        logs.Debug("LaserRun(1) started on its own blocking thread.")
        ' Blocks this thread until the device ends the run; EX5_LaserMessenger keeps handling
        ' messages while it waits.
        EX5.LaserRun(1)
        logs.Debug("LaserRun(1) returned - blocking thread is closed.")

        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
        logs.Debug("Laser Stoped, setting EX5BlowerStatus to 3.")

        ' The messenger handler can already have cleared this flag and raised LaserStoped for a
        ' "Laser Stopped" message, so subscribers may receive LaserStoped twice for one run.
        IsLaserRunning = False

        EX5.MotorOff()

        RaiseEvent LaserStoped()
    End Sub
#End Region

#Region "StopLaser"

    Dim DisableLaserRun As Threading.Thread

    ''' <summary>
    ''' Runs the stop sequence on a background thread so the caller is not held for the blower
    ''' ramp-down of about 1.1 s.
    ''' </summary>
    Public Sub LaserStop()

        DisableLaserRun = New Threading.Thread(AddressOf Me.StopLaserRun)
        DisableLaserRun.IsBackground = True
        DisableLaserRun.Start()
    End Sub

    ''' <summary>
    ''' The blower is ramped down before the device stop call, and MotorOff follows it. The fan is
    ''' then turned back on, the run and blower keys are reset, and the thyratron goes into standby
    ''' last.
    ''' </summary>
    Private Sub StopLaserRun()
        DisableBlower()
        EX5.LaserStop()
        EX5.MotorOff()

        EnableCoolingFan()

        logs.Debug("Stop Laser")
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")

        SetThyInStandby()


    End Sub
#End Region

#Region "EnableFan"
    ''' <summary>
    ''' Turns the cooling fan on, with the given mode, or off, and tracks the result in
    ''' _fansenabled. A log line is written only when the state actually changes, so repeated enable
    ''' calls stay quiet. If a device call throws, the empty Catch leaves _fansenabled unchanged and
    ''' nothing is logged.
    ''' </summary>
    Private Sub FanStatusUpdate(runOn As Boolean, Optional mode As Short = 1)
        Try
            If runOn Then
                EX5.FanMode = mode
                EX5.Fan(True)

                If Not _fansenabled Then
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

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "SetHighVoltage"
    ''' <summary>
    ''' Passes the value to the device unchanged; StartLaserRun logs whatever VoltSet holds when a
    ''' run begins.
    ''' </summary>
    Public Sub HighVoltageSetPoint(setPoint As Single)
        EX5.VoltSet = setPoint
    End Sub
#End Region

#Region "CntlCoolingFan"
    ''' <summary>
    ''' Both fan helpers pass mode 1; the mode is only applied when switching on.
    ''' </summary>
    Public Sub EnableCoolingFan()
        FanStatusUpdate(True, 1)

    End Sub

    Public Sub DisableCoolingFan()
        FanStatusUpdate(False, 1)

    End Sub

#End Region

#Region "CntlBlower"

    ''' <summary>
    ''' Ramps the blower up on the caller's thread. Each For 0 To 10 loop runs 11 sleeps of 100 ms,
    ''' which is 1.1 s, and each 0 To 5 loop runs 6 sleeps, which is 0.6 s, so the call blocks for
    ''' about 2.3 s. BlowerStatus is written as 1 during the ramp and 2 at full speed. The final
    ''' speed comes from MotorVStart with the current RepRate, so the rate should be set before this
    ''' call.
    ''' </summary>
    Public Sub EnableBlower()      '!!!
        Dim i As Integer

        logs.Debug("Enabling intracavity blower")
        EX5.MotorOn()
        EX5.MotorSlow()

        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "1")

        For i = 0 To 10

            Threading.Thread.Sleep(100)
        Next i
        EX5.MotorMedium()

        For i = 0 To 5

            Threading.Thread.Sleep(100)
        Next i
        EX5.MotorVStart(EX5.RepRate)

        For i = 0 To 5

            Threading.Thread.Sleep(100)
        Next i
        logs.Debug("Blower running at full speed", 1)
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "2")

    End Sub

    ''' <summary>
    ''' Writes BlowerStatus 3 first, runs the motor slow for about 1.1 s, switches it off and writes
    ''' 0. The caller is blocked for that time, which includes the device event thread when this is
    ''' called from the messenger handler.
    ''' </summary>
    Public Sub DisableBlower()      '!!!
        Dim i As Integer

        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
        logs.Debug("Ramping down intracavity blower", 1)
        EX5.MotorSlow()

        For i = 0 To 10

            Threading.Thread.Sleep(100)
        Next i

        EX5.MotorOff()
        logs.Debug("Intracavity blower disabled", 1)
        Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "0")

    End Sub

#End Region

#Region "StartEnhanced BlowerAsInternal"

    ''' <summary>
    ''' Reports the ramp through this event and not through the registry. It uses MotorFast in place
    ''' of MotorVStart and raises 1 after the medium step, 2 after the fast step and 3 once the last
    ''' 0.6 s wait is over, about 2.3 s after the call.
    ''' </summary>
    Public Event BlowerStatusAsInternal(ByVal Status As Integer)
    Public Sub EnableBlowerAsInternal()      '!!!
        Dim i As Integer

        EX5.MotorOn()
        EX5.MotorSlow()

        For i = 0 To 10

            Threading.Thread.Sleep(100)

        Next i
        EX5.MotorMedium()
        RaiseEvent BlowerStatusAsInternal(1)

        For i = 0 To 5

            Threading.Thread.Sleep(100)

        Next i

        EX5.MotorFast()
        RaiseEvent BlowerStatusAsInternal(2)

        For i = 0 To 5

            Threading.Thread.Sleep(100)

        Next i

        RaiseEvent BlowerStatusAsInternal(3)

    End Sub
    ''' <summary>
    ''' Raises 2 before slowing down and 0 after the motor is off, about 1.1 s later, with no
    ''' registry writes.
    ''' </summary>
    Public Sub DisableBlowerAsInternal()      '!!!
        Dim i As Integer

        RaiseEvent BlowerStatusAsInternal(2)

        EX5.MotorSlow()

        For i = 0 To 10

            Threading.Thread.Sleep(100)

        Next i

        EX5.MotorOff()

        RaiseEvent BlowerStatusAsInternal(0)

    End Sub

#End Region

#Region "LaserMesseger"

    ''' <summary>
    ''' Messages are matched with Contains, so any device text that includes these phrases counts,
    ''' whatever else it says.
    ''' </summary>
    Const LASER_RUNNING As String = "Laser Running"
    Const LASER_STOPPED As String = "Laser Stopped"


    ''' <summary>
    ''' Device message handler. When a message contains the running phrase, it sets the run key,
    ''' ramps the blower down on the raising thread (about 1.1 s), marks the laser running and
    ''' raises LaserStarted. When it contains the stopped phrase, it clears the flags and raises
    ''' LaserStoped. The two checks are independent, so a message containing both runs both, in that
    ''' order.
    ''' </summary>
    Private Sub EX5_LaserMessenger(ByVal message As String) Handles EX5.LaserMessenger

        logs.Debug("Messenger: " & message)

        If message IsNot Nothing Then
            If message.Contains(LASER_RUNNING) Then
                'RESET REGISTER WITH ANON LASER STOP CONTROL
                Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "TRUE")
                Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
                DisableBlower()
                IsLaserRunning = True
                RaiseEvent LaserStarted()
            End If
            If message.Contains(LASER_STOPPED) Then
                Registry.REG_WriteKey("LaserSource", "EX5BlowerStatus", "3")
                Registry.REG_WriteKey("LaserSource", "EX5LaserRunning", "FALSE")
                IsLaserRunning = False
                RaiseEvent LaserStoped()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set by the messenger handler and cleared by stop messages, by StartLaserRun on return and by
    ''' ClassExit. All five gas start methods read it through IsRunningReady and refuse to start
    ''' while it is True.
    ''' </summary>
    Private IsLaserRunning As Boolean = False

    Public Function IsRunningReady() As Boolean
        Return IsLaserRunning
    End Function
#End Region

#Region "GasExchangeStatus"
    ''' <summary>
    ''' The first argument identifies the procedure: 0 total, 1 single partial, 3 three partial, 4
    ''' pump-out and 5 fill, with −1 when a procedure ends or is stopped. The message may be empty.
    ''' Most raises come from worker threads, and the stop methods raise it on the caller's thread.
    ''' </summary>
    Public Event GasExchangeStatus(ByVal ExchangeType As Integer, ByVal message As String)
#End Region

#Region "Three partial gas exchange"

    Dim gasthreepartialexchangetrd As Threading.Thread

    ''' <summary>
    ''' The procedure starts only when the laser is not marked running and this procedure's own
    ''' thread is not alive; the other gas threads are not checked here. gasexchanging is set before
    ''' Start, so gazexchangerunning reports True as soon as this method returns.
    ''' </summary>
    Public Sub ThreePartialGasExchanges()
        If Not IsRunningReady() Then

            If gasthreepartialexchangetrd Is Nothing OrElse Not gasthreepartialexchangetrd.IsAlive Then
                gasthreepartialexchangetrd = New Threading.Thread(AddressOf Me.gasthreepartialexchange)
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
    ''' Runs the partial exchange three times (execnum 0 to 2). Each cycle reads the limits again,
    ''' pumps down to the minimum, fills premix to 90 percent and tops up to the refill pressure.
    ''' The done message and the final −1 event come only after the third cycle.
    ''' </summary>
    Private Sub gasthreepartialexchange()
        RaiseEvent GasExchangeStatus(3, "Three Partial Gas Exchange started")
        logs.Debug("Gas Three Partial Exchange Start " + LaserPressure.ToString + " Torr")

        For execnum As Integer = 0 To 2
            '''''''Declartion des variable'''''
            Dim SetedLaserDefaultPress As Integer = 4120 ' Setted by the regitery value EnhLaserDefaultPress or if void by default value of 4120

            Dim SetedPartialGasExchangeMinVal As Integer = 1600
            '''''''Declaration des functions'''''
            If Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress") = "" Then
                Registry.REG_WriteKey("LaserSource", "EnhLaserDefaultPress", (SetedLaserDefaultPress).ToString)
            Else
                Dim SecurityActived As Boolean = True
                If Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity") IsNot Nothing And Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity") = "service" Then
                    SecurityActived = False
                End If
                If Val(Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress")) > 4220 And SecurityActived Then 'if it is laser 5 4640
                    MsgBox("Refill failure: current chamber pressure exceeds the set maximum pressure value of 4220 Torrs." & vbNewLine & "Please contact IxterenPelrazo Lasers")
                    RaiseEvent GasExchangeStatus(-1, "")
                    gasexchanging = False

                    ' Aborting the worker's own thread raises ThreadAbortException at this point
                    ' and unwinds the method, so no later step of the exchange runs.
                    gasthreepartialexchangetrd.Abort()
                Else
                    SetedLaserDefaultPress = Val(Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress"))

                End If
            End If
            ' The minimum is written as 1600 when empty. A stored minimum above the refill
            ' pressure aborts, because pumping down would then end above the pressure the fill is
            ' meant to reach.
            If Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal") = "" Then
                Registry.REG_WriteKey("LaserSource", "PartialGasExchangeMinVal", (SetedPartialGasExchangeMinVal).ToString)
            Else
                If Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal")) > SetedLaserDefaultPress Then 'if it is laser 5 4640
                    MsgBox("Minimum pressure must be lower than refill pressure")
                    RaiseEvent GasExchangeStatus(-1, "")
                    gasexchanging = False

                    gasthreepartialexchangetrd.Abort()
                Else
                    SetedPartialGasExchangeMinVal = Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal"))

                End If
            End If

            ' Pump-out watchdog: one-second steps for up to 90 steps, ending early once the
            ' pressure is at or below the minimum. On even counts (90, 88, and so on), meaning
            ' every 2 s, the reading is compared with the last good sample. For example, 3000
            ' followed by 2950 passes and becomes the new reference, while a second 2950 sets
            ' pumpoutfailed and ends the loop.
            Dim Pumpoutoldpress As Single = LaserPressure()
            Dim PumpoutTimeout As Integer = 90
            Dim pumpoutfailed As Boolean = False
            logs.Debug("Starting Pump Out")
            EX5.Pumpout()
            RaiseEvent GasExchangeStatus(3, "Pumping Out Gas")
            logs.Debug("Pump Out Started")

            While Not pumpoutfailed And LaserPressure() > SetedPartialGasExchangeMinVal And 0 < PumpoutTimeout
                Threading.Thread.Sleep(1000)
                If PumpoutTimeout Mod 2 = 0 Then
                    logs.Debug("Old Pressure " & Pumpoutoldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                    If LaserPressure() >= Pumpoutoldpress Then
                        pumpoutfailed = True
                        logs.Debug("Pressure is NOT decreasing correctly")
                        RaiseEvent GasExchangeStatus(3, "Pressure is NOT decreasing correctly, End in " + PumpoutTimeout.ToString + " Seconds")

                    Else
                        logs.Debug("Pressure is decreasing correctly", 1)
                        Pumpoutoldpress = LaserPressure()
                        RaiseEvent GasExchangeStatus(3, "Pressure is decreasing correctly, End in " + PumpoutTimeout.ToString + " Seconds")
                    End If
                End If
                PumpoutTimeout = PumpoutTimeout - 1
                logs.Debug("Timout " & PumpoutTimeout.ToString & " Seconds", 1)

            End While

            ' PumpoutTimeout never drops below 0 in the loop, so this test passes whenever the
            ' pressure is still above the minimum, whether the loop ended on timeout or on a
            ' failed sample. The valves are closed while the user decides. For 0 To 15 is 16
            ' one-second steps, counting down from 15 to 0.
            If 0 <= PumpoutTimeout And LaserPressure() > SetedPartialGasExchangeMinVal Then
                EX5.AllClose()
                logs.Debug("Pressure is above " + SetedPartialGasExchangeMinVal.ToString + " suggest pumpout for more 15 sec", 1)
                Dim result As MsgBoxResult = MsgBox("The current chamber pressure " & LaserPressure.ToString & " is above the set minimal pressure of " & SetedPartialGasExchangeMinVal.ToString & vbNewLine & " Would you like to pump out for 15 more seconds? ", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    logs.Debug("timout added by user", 1)
                    EX5.Pumpout()
                    For i As Integer = 0 To 15
                        RaiseEvent GasExchangeStatus(3, "Pumping Out Gas for more " + (15 - i).ToString + " seconds")
                        Threading.Thread.Sleep(1000)
                    Next
                    EX5.AllClose()
                Else
                    PumpoutTimeout = -1
                End If

            End If
            ' A second, separate offer, asked again whenever pressure is still above the minimum
            ' after a Yes to the first one; a No set PumpoutTimeout to -1.
            If 0 <= PumpoutTimeout And LaserPressure() > SetedPartialGasExchangeMinVal Then
                EX5.AllClose()
                logs.Debug("Pressure is above 1600 suggest pumpout for more 15 sec", 1)
                Dim result As MsgBoxResult = MsgBox("The current chamber pressure " & LaserPressure.ToString & " is above the set minimal pressure of " & SetedPartialGasExchangeMinVal.ToString & vbNewLine & " Would you like to pump out for another 15 seconds? ", MsgBoxStyle.YesNo)
                If result = MsgBoxResult.Yes Then
                    logs.Debug("timout added by user", 1)
                    EX5.Pumpout()
                    For i As Integer = 0 To 15
                        RaiseEvent GasExchangeStatus(3, "Pumping Out Gas for more " + (15 - i).ToString + " seconds")
                        Threading.Thread.Sleep(1000)
                    Next
                    EX5.AllClose()
                End If

            End If
            ' A failed pressure sample ends the procedure here, after any extra pumping, with
            ' valves closed and the −1 event raised.
            If pumpoutfailed Then

                EX5.AllClose()
                MsgBox("Pump out failure, please contact IXTEREN-Pelrazo.")
                logs.Debug("Stop Pump Out")
                logs.Debug("Pump Out Stoped")
                logs.Debug("Abort Gas Exchange: Pump out failure")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False

                gasthreepartialexchangetrd.Abort()

            End If

            logs.Debug("Stop Pump Out")
            RaiseEvent GasExchangeStatus(3, "Pumping Out Gas end")
            EX5.AllClose()
            logs.Debug("Pump Out Stoped", 1)

            ' One-second pause with the valves closed between pump-out and the start of the premix
            ' fill.
            Threading.Thread.Sleep(1000)

            RaiseEvent GasExchangeStatus(3, "Start Filling Premix")
            logs.Debug("Start Filling Premix")
            ' The first fill runs open to 90 percent of the refill pressure; with 4120 the target
            ' is 4120 − 4120 / 100 × 10 = 4120 − 412 = 3708 Torr. Each second the pressure must be
            ' above the previous reading. If it is not, the valves close and the user chooses OK
            ' to reopen and continue or Cancel to abort.
            EX5.PremixFill()
            logs.Debug("Filling Premix... to 90% = " & SetedLaserDefaultPress - SetedLaserDefaultPress / 100 * 10, 1)
            Dim prefillfailed As Boolean = False
            Dim PrefillOldPress As Single = LaserPressure()
            Try
                While Not prefillfailed And LaserPressure() < SetedLaserDefaultPress - SetedLaserDefaultPress / 100 * 10
                    Threading.Thread.Sleep(1000)
                    logs.Debug("Old Pressure " & PrefillOldPress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr", 1)
                    If LaserPressure() <= PrefillOldPress Then
                        EX5.AllClose()
                        logs.Debug("Pressure is NOT increasing properly")
                        prefillfailed = True
                        Dim result As MsgBoxResult = MsgBox("Pressure is not increasing properly. This may either indicate:" & vbNewLine & " - that the pressure set at the regulator is too low (below 4.5 bars) or " & vbNewLine & "- that there is a problem with the refill sequence." & vbNewLine & "Please first check the pressure setting at the resgulator and increase it to 4.5 bars if applicable." & vbNewLine & " Press on 'OK' to try again refilling the laser or 'Cancel' to abort refill", MsgBoxStyle.OkCancel)
                        If result = MsgBoxResult.Ok Then
                            logs.Debug("Resumed By User")
                            prefillfailed = False
                            EX5.PremixFill()
                            RaiseEvent GasExchangeStatus(3, "Filling Premix Resumed By User")
                        Else
                            EX5.AllClose()
                            RaiseEvent GasExchangeStatus(-1, "")
                            gasexchanging = False

                            gasthreepartialexchangetrd.Abort()
                        End If
                    Else
                        PrefillOldPress = LaserPressure()
                        logs.Debug("Pressure is increasing correctly", 1)
                        RaiseEvent GasExchangeStatus(3, "Pressure is increasing correctly, please wait...")
                    End If
                End While
            Catch ex As Exception
                ' Any exception in the prefill loop closes the valves, and the method then moves
                ' on to the timed top-up.
                EX5.AllClose()
            End Try


            If pumpoutfailed Then
                MsgBox("Gas filling failure.")
                logs.Debug("Stop Gas Filling")
                logs.Debug("Gas Filling Stoped")
                logs.Debug("Abort Gas Exchange: Gas filling failure")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False

                gasthreepartialexchangetrd.Abort()
            End If
            ' The valves close and the pressure settles for 4 s, so the first reading in the
            ' top-up loop is taken at rest.
            EX5.AllClose()
            Threading.Thread.Sleep(4000)
            Dim timeint As Integer = 1000
            '  timeint= ms 
            Dim oldpress As Single


            ' Top-up loop: the fill is opened for timeint ms (starting at 1000), closed, left to
            ' settle for 4 s, and the fill rate is measured. The next burst is the remaining
            ' pressure divided by that rate. For example, a rise from 3700 to 3750 in 1000 ms
            ' gives 0.05 Torr/ms, and with 370 Torr remaining the next burst is 7400 ms. Any
            ' exception, including one from converting the computed time to Integer, closes the
            ' valves and ends the top-up.
            Try

                While LaserPressure() < SetedLaserDefaultPress

                    RaiseEvent GasExchangeStatus(3, "Presision Premix fill timing " + (timeint / 1000).ToString + " Seconds, please wait")

                    logs.Debug("Next Fill Time " & (timeint).ToString)
                    oldpress = LaserPressure()

                    If timeint > 0 Then
                        EX5.PremixFill()
                        Threading.Thread.Sleep(timeint)
                    End If

                    EX5.AllClose()
                    Threading.Thread.Sleep(4000)
                    Dim difference As Double = LaserPressure() - oldpress
                    Dim remining As Double = SetedLaserDefaultPress - LaserPressure()
                    Dim x As Double = difference / timeint
                    ' Assigning the Double result to the Integer rounds it half to even. Once the
                    ' pressure reaches the target, the loop condition ends the loop before the
                    ' next burst.
                    timeint = remining / x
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
        MsgBox("Gas Exchange Done")
        gasexchanging = False
        RaiseEvent GasExchangeStatus(3, "Gas Three Partial Exchange end")
        logs.Debug("Gas Three Partial Exchange Done" & LaserPressure.ToString + " Torr")
        Threading.Thread.Sleep(1000)
        RaiseEvent GasExchangeStatus(-1, "")
    End Sub

    ''' <summary>
    ''' The valves are closed both before and after the abort, so they end up closed whatever the
    ''' worker did last. The flag is cleared only when the thread was still alive, while the −1
    ''' event is always raised.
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

#Region "Single partial gas exchange"
    Dim gassinglepartialexchangetrd As Threading.Thread

    ''' <summary>
    ''' Same start guard as the three-cycle procedure, checking only the single-exchange thread,
    ''' with gasexchanging set before the thread starts.
    ''' </summary>
    Public Sub SinglePartialGasExchange()
        If Not IsRunningReady() Then

            If gassinglepartialexchangetrd Is Nothing OrElse Not gassinglepartialexchangetrd.IsAlive Then
                gassinglepartialexchangetrd = New Threading.Thread(AddressOf Me.gassinglepartialexchange)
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
    ''' One cycle of the partial-exchange sequence, reporting under code 1: it reads the limits,
    ''' pumps down under the 2 s watchdog, offers up to two 16 s extensions, fills premix to 90
    ''' percent and then tops up with timed bursts.
    ''' </summary>
    Private Sub gassinglepartialexchange()
        RaiseEvent GasExchangeStatus(1, "Single Partial Gas Exchange started")
        logs.Debug("Gas Single Partial Exchange Start " + LaserPressure.ToString + " Torr")
        Dim SetedLaserDefaultPress As Integer = 4120 ' Setted by the regitery value EnhLaserDefaultPress or if void by default value of 4120

        Dim SetedPartialGasExchangeMinVal As Integer = 1600
        '''''''Declaration des functions'''''
        If Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress") = "" Then
            Registry.REG_WriteKey("LaserSource", "EnhLaserDefaultPress", (SetedLaserDefaultPress).ToString)
        Else
            Dim SecurityActived As Boolean = True
            If Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity") IsNot Nothing And Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity") = "service" Then
                SecurityActived = False
            End If
            'Security actived
            If Val(Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress")) > 4220 And SecurityActived Then 'if it is laser 5 4640
                ' Shows the limit message, reports −1, clears the flag and aborts this worker
                ' thread before any valve is opened.
                MsgBox("Refill failure: current chamber pressure exceeds the set maximum pressure value of 4220 Torrs." & vbNewLine & "Please contact IxterenPelrazo Lasers")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False

                gassinglepartialexchangetrd.Abort()
            Else
                SetedLaserDefaultPress = Val(Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress"))

            End If
        End If

        If Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal") = "" Then
            Registry.REG_WriteKey("LaserSource", "PartialGasExchangeMinVal", (SetedPartialGasExchangeMinVal).ToString)
        Else
            If Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal")) > SetedLaserDefaultPress Then 'if it is laser 5 4640
                MsgBox("Minimum pressure must be lower than refill pressure ")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False

                gassinglepartialexchangetrd.Abort()
            Else
                SetedPartialGasExchangeMinVal = Val(Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal"))

            End If
        End If


        Dim Pumpoutoldpress As Single = LaserPressure()
        Dim PumpoutTimeout As Integer = 90
        Dim pumpoutfailed As Boolean = False
        logs.Debug("Starting Pump Out", 1)
        EX5.Pumpout()
        RaiseEvent GasExchangeStatus(1, "Pumping Out Gas")
        logs.Debug("Pump Out Started")

        ' Runs up to 90 one-second steps, stopping when the pressure reaches the minimum, when a
        ' sample taken every 2 s is not lower than the last good one, or when the count reaches 0.
        While Not pumpoutfailed And LaserPressure() > SetedPartialGasExchangeMinVal And 0 < PumpoutTimeout

            Threading.Thread.Sleep(1000)
            If PumpoutTimeout Mod 2 = 0 Then
                logs.Debug("Old Pressure " & Pumpoutoldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                If LaserPressure() >= Pumpoutoldpress Then
                    pumpoutfailed = True
                    logs.Debug("Pressure is NOT decreasing correctly")
                    RaiseEvent GasExchangeStatus(1, "Pressure is NOT decreasing correctly, End in " + PumpoutTimeout.ToString + " Seconds")

                Else
                    logs.Debug("Pressure is decreasing correctly", 1)
                    Pumpoutoldpress = LaserPressure()
                    RaiseEvent GasExchangeStatus(1, "Pressure is decreasing correctly, End in " + PumpoutTimeout.ToString + " Seconds")
                End If
            End If
            PumpoutTimeout = PumpoutTimeout - 1
            logs.Debug("Timout " & PumpoutTimeout.ToString & " Seconds", 1)

        End While

        ' In this copy the status message is raised after each one-second sleep, so the countdown
        ' shown still goes from 15 to 0, but each message arrives a second later than in the
        ' three-cycle version.
        If 0 <= PumpoutTimeout And LaserPressure() > SetedPartialGasExchangeMinVal Then
            EX5.AllClose()
            logs.Debug("Pressure is above " + SetedPartialGasExchangeMinVal.ToString + " suggest pumpout for more 15 sec")
            Dim result As MsgBoxResult = MsgBox("The current chamber pressure " & LaserPressure.ToString & " is above the set minimal pressure of " & SetedPartialGasExchangeMinVal.ToString & vbNewLine & " Would you like to pump out for 15 more seconds? ", MsgBoxStyle.YesNo)
            If result = MsgBoxResult.Yes Then
                logs.Debug("timout added by user", 1)
                EX5.Pumpout()
                For i As Integer = 0 To 15
                    Threading.Thread.Sleep(1000)
                    RaiseEvent GasExchangeStatus(1, "Pumping Out Gas for more " + (15 - i).ToString + " seconds")
                Next
                EX5.AllClose()
            Else
                PumpoutTimeout = -1
            End If

        End If
        If 0 <= PumpoutTimeout And LaserPressure() > SetedPartialGasExchangeMinVal Then
            EX5.AllClose()
            logs.Debug("Pressure is above 1600 suggest pumpout for more 15 sec")
            Dim result As MsgBoxResult = MsgBox("The current chamber pressure " & LaserPressure.ToString & " is above the set minimal pressure of " & SetedPartialGasExchangeMinVal.ToString & vbNewLine & " Would you like to pump out for another 15 seconds? ", MsgBoxStyle.YesNo)
            If result = MsgBoxResult.Yes Then
                logs.Debug("timout added by user", 1)
                EX5.Pumpout()
                For i As Integer = 0 To 15
                    RaiseEvent GasExchangeStatus(1, "Pumping Out Gas for more " + (15 - i).ToString + " seconds")
                    Threading.Thread.Sleep(1000)
                Next
                EX5.AllClose()
            End If

        End If
        If pumpoutfailed Then

            EX5.AllClose()
            MsgBox("Pump out failure, please contact IXTEREN-Pelrazo.")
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

        Threading.Thread.Sleep(1000)

        RaiseEvent GasExchangeStatus(1, "Start Filling Premix")
        logs.Debug("Start Filling Premix")
        EX5.PremixFill()
        ' With a refill pressure of 4000, the open fill stops at 4000 − 400 = 3600 Torr, and the
        ' timed bursts cover the rest.
        logs.Debug("Filling Premix... to 90% = " & SetedLaserDefaultPress - SetedLaserDefaultPress / 100 * 10, 1)
        Dim prefillfailed As Boolean = False
        Dim PrefillOldPress As Single = LaserPressure()
        Try
            While Not prefillfailed And LaserPressure() < SetedLaserDefaultPress - SetedLaserDefaultPress / 100 * 10
                Threading.Thread.Sleep(1000)
                logs.Debug("Old Pressure " & PrefillOldPress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr", 1)
                If LaserPressure() <= PrefillOldPress Then
                    EX5.AllClose()
                    logs.Debug("Pressure is NOT increasing properly")
                    prefillfailed = True
                    Dim result As MsgBoxResult = MsgBox("Pressure is not increasing properly. This may either indicate:" & vbNewLine & " - that the pressure set at the regulator is too low (below 4.5 bars) or " & vbNewLine & "- that there is a problem with the refill sequence." & vbNewLine & "Please first check the pressure setting at the resgulator and increase it to 4.5 bars if applicable." & vbNewLine & " Press on 'OK' to try again refilling the laser or 'Cancel' to abort refill", MsgBoxStyle.OkCancel)
                    If result = MsgBoxResult.Ok Then
                        logs.Debug("Resumed By User")
                        prefillfailed = False
                        EX5.PremixFill()
                        RaiseEvent GasExchangeStatus(1, "Filling Premix Resumed By User")
                    Else
                        EX5.AllClose()
                        RaiseEvent GasExchangeStatus(-1, "")
                        gasexchanging = False

                        gassinglepartialexchangetrd.Abort()
                    End If
                Else
                    PrefillOldPress = LaserPressure()
                    logs.Debug("Pressure is increasing correctly", 1)
                    RaiseEvent GasExchangeStatus(1, "Pressure is increasing correctly, please wait...")
                End If
            End While
        Catch ex As Exception
            EX5.AllClose()
        End Try


        If pumpoutfailed Then
            MsgBox("Gas filling failure.")
            logs.Debug("Stop Gas Filling")
            logs.Debug("Gas Filling Stoped")
            logs.Debug("Abort Gas Exchange: Gas filling failure")
            RaiseEvent GasExchangeStatus(-1, "")
            gasexchanging = False

            gassinglepartialexchangetrd.Abort()
        End If
        EX5.AllClose()
        ' 4 s settle time before the first reference reading; each burst in the loop below is also
        ' followed by a 4 s settle before its rise is measured.
        Threading.Thread.Sleep(4000)
        Dim timeint As Integer = 1000
        '  timeint= ms 
        Dim oldpress As Single


        Try

            While LaserPressure() < SetedLaserDefaultPress

                RaiseEvent GasExchangeStatus(1, "Presision Premix fill timing " + (timeint / 1000).ToString + " Seconds, please wait")

                logs.Debug("Next Fill Time " & (timeint).ToString, 1)
                oldpress = LaserPressure()

                If timeint > 0 Then
                    EX5.PremixFill()
                    Threading.Thread.Sleep(timeint)

                End If

                EX5.AllClose()
                Threading.Thread.Sleep(4000)
                Dim difference As Double = LaserPressure() - oldpress
                Dim remining As Double = SetedLaserDefaultPress - LaserPressure()
                Dim x As Double = difference / timeint
                timeint = remining / x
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
        logs.Debug("Gas Single Partial Exchange Done" & LaserPressure.ToString + " Torr")
        Threading.Thread.Sleep(1000)
        RaiseEvent GasExchangeStatus(-1, "")
    End Sub
    ''' <summary>
    ''' Closes the valves, aborts the single-exchange thread if it is alive, and always reports −1.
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

#Region "Total gas Exchange"
    Dim gasautorefilltrd As Threading.Thread
    ''' <summary>
    ''' Total exchange, code 0: pumps down to a much lower default minimum of 40 Torr, keeps pumping
    ''' for up to 15 s after reaching it, and then refills in the same two stages as the partial
    ''' exchanges. It offers no extra pump-out time; a failed sample aborts it directly.
    ''' </summary>
    Private Sub gasautorefillfn()
        RaiseEvent GasExchangeStatus(0, "Total Gas Exchange started")
        logs.Debug("Gas Full Exchange start " + LaserPressure.ToString + " Torr")


        Dim SetedLaserDefaultPress As Integer = 4120 ' Setted by the regitery value EnhLaserDefaultPress or if void by default value of 4120

        ' Written to TotalGasExchangeMinVal when that key is empty, and subject to the same rule
        ' as the partial minimum: it may not exceed the refill pressure.
        Dim SetedTotalGasExchangeMinVal As Integer = 40
        '''''''Declaration des functions''''''''''''
        If Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress") = "" Then
            Registry.REG_WriteKey("LaserSource", "EnhLaserDefaultPress", (SetedLaserDefaultPress).ToString)
        Else
            Dim SecurityActived As Boolean = True
            If Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity") IsNot Nothing And Registry.REG_GetValue("LaserSource", "DisableMaxPressSecurity") = "service" Then
                SecurityActived = False
            End If
            If Val(Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress")) > 4220 And SecurityActived Then 'if it is laser 5 4640
                MsgBox("Refill failure: current chamber pressure exceeds the set maximum pressure value of 4220 Torrs." & vbNewLine & "Please contact IxterenPelrazo Lasers")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False

                gasautorefilltrd.Abort()
            Else
                SetedLaserDefaultPress = Val(Registry.REG_GetValue("LaserSource", "EnhLaserDefaultPress"))

            End If
        End If
        If Registry.REG_GetValue("LaserSource", "TotalGasExchangeMinVal") = "" Then
            Registry.REG_WriteKey("LaserSource", "TotalGasExchangeMinVal", (SetedTotalGasExchangeMinVal).ToString)
        Else
            If Val(Registry.REG_GetValue("LaserSource", "TotalGasExchangeMinVal")) > SetedLaserDefaultPress Then 'if it is laser 5 4640
                MsgBox("Minimum pressure must be lower than refill pressure ")
                RaiseEvent GasExchangeStatus(-1, "")
                gasexchanging = False

                gasautorefilltrd.Abort()
            Else
                SetedTotalGasExchangeMinVal = Val(Registry.REG_GetValue("LaserSource", "TotalGasExchangeMinVal"))

            End If
        End If

        Dim Pumpoutoldpress As Single = LaserPressure()
        Dim PumpoutTimeout As Integer = 90
        Dim pumpoutfailed As Boolean = False

        logs.Debug("Starting Pump Out", 1)
        EX5.Pumpout()
        RaiseEvent GasExchangeStatus(0, "Pumping Out Gas")
        logs.Debug("Pump Out Started")

        While Not pumpoutfailed And LaserPressure() > SetedTotalGasExchangeMinVal And 0 < PumpoutTimeout
            Threading.Thread.Sleep(1000)
            If PumpoutTimeout Mod 2 = 0 Then

                logs.Debug("Old Pressure " & Pumpoutoldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                If LaserPressure() >= Pumpoutoldpress Then
                    pumpoutfailed = True
                    logs.Debug("Pressure is NOT decreasing correctly")
                    RaiseEvent GasExchangeStatus(0, "Pressure is NOT decreasing correctly, End in " + PumpoutTimeout.ToString + " Seconds")
                Else
                    logs.Debug("Pressure is decreasing correctly", 1)
                    Pumpoutoldpress = LaserPressure()
                    RaiseEvent GasExchangeStatus(0, "Pressure is decreasing correctly, End in " + PumpoutTimeout.ToString + " Seconds")
                End If
            End If
            PumpoutTimeout = PumpoutTimeout - 1
            logs.Debug("Timout " & PumpoutTimeout.ToString & " Seconds", 0)
        End While

        ' After the minimum is reached, the extra pumping is capped at 15 s. For example, with 60
        ' steps left it pumps 15 s more, with 10 left only 10 s more, and when the loop ended on
        ' timeout (0 left) there is no extra time.
        If 15 < PumpoutTimeout And pumpoutfailed = False Then
            logs.Debug("Pressure is below " & SetedTotalGasExchangeMinVal & ", Timout reduced to 15 Seconds", 0)
            PumpoutTimeout = 15
        End If

        If pumpoutfailed = False Then
            While 0 < PumpoutTimeout
                Threading.Thread.Sleep(1000)

                PumpoutTimeout = PumpoutTimeout - 1
                logs.Debug("Finish in " & PumpoutTimeout.ToString + " Seconds", 0)
                RaiseEvent GasExchangeStatus(0, "Finalize Pumping Out Gas, please wait " + PumpoutTimeout.ToString + " seconds")

            End While
        Else

            EX5.AllClose()
            MsgBox("Pump out failure, please contact IXTEREN-Pelrazo.")
            logs.Debug("Stop Pump Out")
            logs.Debug("Pump Out Stoped")
            logs.Debug("Abort Gas Exchange: Pump out failure")
            RaiseEvent GasExchangeStatus(-1, "")
            gasexchanging = False

            gasautorefilltrd.Abort()

        End If

        logs.Debug("Stop Pump Out")
        RaiseEvent GasExchangeStatus(0, "Pumping Out Gas end")
        EX5.AllClose()
        logs.Debug("Pump Out Stoped", 1)

        Threading.Thread.Sleep(1000)
        RaiseEvent GasExchangeStatus(0, "Start Filling Premix")
        logs.Debug("Start Filling Premix")
        EX5.PremixFill()
        logs.Debug("Filling Premix... to 90% = " & SetedLaserDefaultPress - SetedLaserDefaultPress / 100 * 10, 1)
        Dim prefillfailed As Boolean = False
        Dim PrefillOldPress As Single = LaserPressure()
        Try
            While Not prefillfailed And LaserPressure() < SetedLaserDefaultPress - SetedLaserDefaultPress / 100 * 10
                Threading.Thread.Sleep(1000)
                logs.Debug("Old Pressure " & PrefillOldPress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr", 0)
                If LaserPressure() <= PrefillOldPress Then
                    EX5.AllClose()

                    logs.Debug("Pressure is NOT increasing correctly")
                    prefillfailed = True

                    ' Shorter prompt than in the partial exchanges, but the same OK and Cancel
                    ' handling: OK reopens the premix fill and Cancel aborts.
                    Dim result As MsgBoxResult = MsgBox("Pressure is NOT increasing correctly Continue?", MsgBoxStyle.OkCancel)
                    If result = MsgBoxResult.Ok Then
                        logs.Debug("Resumed By User")
                        prefillfailed = False
                        EX5.PremixFill()
                        RaiseEvent GasExchangeStatus(0, "Filling Premix Resumed By User")
                    Else
                        EX5.AllClose()
                        RaiseEvent GasExchangeStatus(-1, "")
                        gasexchanging = False

                        gasautorefilltrd.Abort()
                    End If
                Else
                    PrefillOldPress = LaserPressure()
                    logs.Debug("Pressure is increasing correctly", 1)
                End If
            End While
        Catch ex As Exception
            EX5.AllClose()
        End Try


        If pumpoutfailed Then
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
        Threading.Thread.Sleep(4000)
        Dim timeint As Integer = 1000
        '  timeint= ms 
        Dim oldpress As Single


        Try

            ' Same burst timing as the partial exchanges; the remaining pressure divided by the
            ' rate from the last burst sets the next burst in milliseconds.
            While LaserPressure() < SetedLaserDefaultPress

                RaiseEvent GasExchangeStatus(0, "Presision Premix fill timing " + (timeint / 1000).ToString + " Seconds, please wait")

                logs.Debug("Next Fill Time " & (timeint).ToString)
                oldpress = LaserPressure()

                If timeint > 0 Then
                    EX5.PremixFill()
                    Threading.Thread.Sleep(timeint)
                End If

                EX5.AllClose()
                Threading.Thread.Sleep(4000)
                Dim difference As Double = LaserPressure() - oldpress
                Dim remining As Double = SetedLaserDefaultPress - LaserPressure()
                Dim x As Double = difference / timeint
                timeint = remining / x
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
        logs.Debug("Gas Full Exchange Done " & LaserPressure.ToString + " Torr")
        Threading.Thread.Sleep(1000)
        RaiseEvent GasExchangeStatus(-1, "")

    End Sub

    ''' <summary>
    ''' Closes the valves around aborting the total-exchange thread and always raises −1, whether or
    ''' not the thread was alive.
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

#Region "Gas exchange running state checker"
    ''' <summary>
    ''' Shared by every gas operation. It is set before each worker starts, and cleared when a
    ''' worker finishes or aborts itself, or when a stop or abort method ends it.
    ''' </summary>
    Dim gasexchanging As Boolean = False
    ''' <summary>
    ''' Reports the shared flag; it does not look at the threads themselves.
    ''' </summary>
    Public Function gazexchangerunning() As Boolean
        Return gasexchanging
    End Function

    'actions

    Public Sub TotalGasExchange()
        ' Same guard as the other gas starters: nothing starts while the laser is marked running,
        ' and only the total-exchange thread is checked for an earlier run.
        If Not IsRunningReady() Then

            If gasautorefilltrd Is Nothing OrElse Not gasautorefilltrd.IsAlive Then
                gasautorefilltrd = New Threading.Thread(AddressOf Me.gasautorefillfn)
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

#Region "PumpOutGasto"
    ''' <summary>
    ''' Thread references for the fill-to and pump-out-to operations, which are started by
    ''' StartFillGas and StartPumpOutGas and stopped by the abort methods.
    ''' </summary>
    Dim fillgastotrd As Threading.Thread
    Dim pumpoutgastotrd As Threading.Thread
    ''' <summary>
    ''' Pumps down to the given pressure without any user prompt. It stops on the target, on a
    ''' non-falling sample, or after 90 s. Whatever the outcome, it closes the valves, clears the
    ''' flag and raises −1 with the end message, so a failure is reported only through the earlier
    ''' status messages.
    ''' </summary>
    Private Sub pumpoutgasto(ByVal press As Integer)
        Dim timeout As Integer = 360
        Dim pumpoutfailed As Boolean = False
        Dim oldpress As Single = LaserPressure()
        gasexchanging = True
        EX5.Pumpout()
        RaiseEvent GasExchangeStatus(4, "Pumping Out Gas")
        logs.Debug("Pump Out Started")
        ' 360 steps of 250 ms give a 90 s limit, and timeout / 4 converts the remaining steps to
        ' seconds.
        While Not pumpoutfailed And LaserPressure() > press And 0 < timeout
            System.Threading.Thread.Sleep(250)
            ' Samples are compared on even counts, which with 250 ms steps means every 500 ms. For
            ' example, the check at 360 reports 90 s left, and the one at 358 reports 89.5 s.
            If timeout Mod 2 = 0 Then
                logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                If LaserPressure() >= oldpress Then
                    pumpoutfailed = True
                    logs.Debug("Pressure is NOT decreasing correctly")
                    RaiseEvent GasExchangeStatus(4, "Pressure is NOT decreasing correctly, End in " + (timeout / 4).ToString + " Seconds")
                Else
                    logs.Debug("Pressure is decreasing correctly", 1)
                    oldpress = LaserPressure()
                    RaiseEvent GasExchangeStatus(4, "Pressure is decreasing correctly, End in " + (timeout / 4).ToString + " Seconds")
                End If
                logs.Debug("Timout " & (timeout / 4).ToString & " Seconds", 1)
            End If
            timeout = timeout - 1
        End While

        EX5.AllClose()
        logs.Debug("Stop Pump Out")
        gasexchanging = False
        RaiseEvent GasExchangeStatus(-1, "Pumping Out Gas end")
    End Sub
    ''' <summary>
    ''' The flag and the abort event are only updated when the worker is still alive; the valves are
    ''' closed either way.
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
    ''' PressureTorrs is passed as the thread's start argument and converted back to Integer when
    ''' pumpoutgasto runs. The flag is set here as well as in the worker, so it is True before the
    ''' thread starts.
    ''' </summary>
    Public Sub StartPumpOutGas(ByVal PressureTorrs As Integer)
        If Not IsRunningReady() Then

            If pumpoutgastotrd Is Nothing OrElse Not pumpoutgastotrd.IsAlive Then
                pumpoutgastotrd = New Threading.Thread(AddressOf pumpoutgasto)
                pumpoutgastotrd.IsBackground = True
                gasexchanging = True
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

#End Region

#Region "FillGasto"

    ''' <summary>
    ''' Fills premix up to the given pressure, code 5. Targets above 4480 open nothing, but still
    ''' clear the flag and raise −1 exactly as a finished fill does. It uses a shorter 500 ms
    ''' prefill check and a top-up whose bursts are cut off as soon as the pressure passes the
    ''' target.
    ''' </summary>
    Private Sub fillgasto(ByVal press As Integer)

        gasexchanging = True
        Dim FillTime As Integer = 500
        Dim oldpress As Single = LaserPressure()

        RaiseEvent GasExchangeStatus(5, "Premix fill to " + press.ToString + " Torr")

        If press <= 4480 Then
            logs.Debug("Filling Premix... to 90% = " & press - press / 100 * 10, 1)
            Dim prefillfailed As Boolean = False
            oldpress = LaserPressure()
            Try
                EX5.PremixFill()
                ' The open fill runs to 90 percent of the target, for example 3600 for 4000, and
                ' the pressure is checked every 500 ms against the previous reading.
                While Not prefillfailed And LaserPressure() < press - press / 100 * 10
                    Threading.Thread.Sleep(500)


                    logs.Debug("Old Pressure " & oldpress.ToString & " Torr, New Pressure " & LaserPressure.ToString & " Torr")
                    If LaserPressure() <= oldpress Then
                        EX5.AllClose()
                        logs.Debug("Pressure is NOT increasing correctly")
                        prefillfailed = True
                        Dim result As MsgBoxResult = MsgBox("Pressure is NOT increasing correctly please make sure thas the regulator is set on 5 Bars" & vbLf & "Continue?", MsgBoxStyle.OkCancel)
                        If result = MsgBoxResult.Ok Then
                            logs.Debug("Resumed By User")
                            prefillfailed = False
                            EX5.PremixFill()
                            RaiseEvent GasExchangeStatus(5, "Filling Premix Resumed By User")
                        Else
                            EX5.AllClose()
                            RaiseEvent GasExchangeStatus(-1, "")
                            gasexchanging = False

                            fillgastotrd.Abort()
                        End If
                    Else
                        oldpress = LaserPressure()
                        logs.Debug("Pressure is increasing correctly", 1)
                    End If
                End While
            Catch ex As Exception
                EX5.AllClose()
            End Try
            ' Each burst polls the pressure about every 10 ms and closes the valves as soon as it
            ' exceeds the target. fillstep = FillTime / 10, and the loop 0 To fillstep runs
            ' fillstep + 1 polls, so the first 500 ms burst makes 51 of them.
            Try
                While LaserPressure() < press

                    RaiseEvent GasExchangeStatus(5, "Presision Premix fill timing " + (FillTime / 1000).ToString + " Seconds, please wait")
                    Dim fillstep As Integer = FillTime / 10

                    logs.Debug("Next Fill Time " & (FillTime).ToString)
                    oldpress = LaserPressure
                    If FillTime > 0 Then
                        EX5.PremixFill()
                        For i = 0 To fillstep

                            If LaserPressure() > press Then
                                EX5.AllClose()
                                Exit For
                            End If
                            Threading.Thread.Sleep(10)
                        Next
                    End If
                    EX5.AllClose()

                    Threading.Thread.Sleep(4000)
                    Dim difference As Double = LaserPressure() - oldpress
                    Dim remining As Double = press - LaserPressure()
                    ' Same rate rule as the partial exchanges. For example, a rise of 20 Torr in
                    ' 500 ms with 100 Torr remaining gives 0.04 Torr/ms and a 2500 ms next burst.
                    ' Math.Abs turns a negative result, which comes from a reading that fell
                    ' during the settle, into a positive burst length.
                    Dim x As Double = difference / FillTime
                    FillTime = remining / x
                    FillTime = Math.Abs(FillTime)
                    oldpress = LaserPressure()

                End While
                EX5.AllClose()
            Catch ex As Exception
                EX5.AllClose()
            End Try

            logs.Debug("Gas fill Done" + LaserPressure.ToString + " Torr")
            Threading.Thread.Sleep(1000)

        End If
        gasexchanging = False
        RaiseEvent GasExchangeStatus(-1, "")
    End Sub

    ''' <summary>
    ''' Aborts the fill thread only while it is alive, and then raises −1; the valves are closed
    ''' before and after.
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

    ''' <summary>
    ''' Same guard and start pattern as StartPumpOutGas, with the target pressure passed as the
    ''' thread argument.
    ''' </summary>
    Public Sub StartFillGas(ByVal PressureTorrs As Integer)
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

#End Region

#Region "Actuals"

    Dim _measuredenergy As Single = 0.0
    ''' <summary>
    ''' Reads the energy measurement from the device on each call; the field only holds the last
    ''' returned value.
    ''' </summary>
    Public Function MeasuredEnergy() As Single
        _measuredenergy = EX5.EnergyMes
        Return _measuredenergy
    End Function

    Dim _poweron As Boolean = False
    ''' <summary>
    ''' Returns the device's power-on state as read at call time.
    ''' </summary>
    Public Function LaserPowerStatus() As Boolean
        _poweron = EX5.PowerOn
        Return _poweron
    End Function

    Dim _fansenabled As Boolean = False
    ''' <summary>
    ''' Reflects the last state FanStatusUpdate completed without an exception, not a reading from
    ''' the device.
    ''' </summary>
    Public Function IsFansEnabled() As Boolean
        Return _fansenabled
    End Function

    Dim _pressure As Double = 0
    ''' <summary>
    ''' The first three PressMes calls are discarded and the fourth one is returned, so each call
    ''' makes four device reads. The gas loops call this function several times per step, so every
    ''' log line and comparison triggers fresh reads.
    ''' </summary>
    Public Function LaserPressure() As Double
        For i As Integer = 0 To 2
            EX5.PressMes()
        Next
        _pressure = EX5.PressMes
        Return _pressure
    End Function

    Dim _temperature As Double = 0
    ''' <summary>
    ''' Same four-read pattern as LaserPressure, applied to TempMes; ClassReLoad calls it three
    ''' times for its log and database entries.
    ''' </summary>
    Public Function LaserTemperature() As Double
        For i As Integer = 0 To 2
            EX5.TempMes()
        Next
        _temperature = EX5.TempMes
        Return _temperature
    End Function

    Dim _thyvoltage As Double = 0
    ''' <summary>
    ''' Four ThyratronMes reads, with the last one kept.
    ''' </summary>
    Public Function LaserThyVoltage() As Double
        For i As Integer = 0 To 2
            EX5.ThyratronMes()
        Next
        _thyvoltage = EX5.ThyratronMes
        Return _thyvoltage
    End Function

    Dim _laser12vtest As Double = 0
    ''' <summary>
    ''' Four VoltTest12 reads, with the last one kept.
    ''' </summary>
    Public Function Laser12VTest() As Double
        For i As Integer = 0 To 2
            EX5.VoltTest12()
        Next
        _laser12vtest = EX5.VoltTest12
        Return _laser12vtest
    End Function

    ''' <summary>
    ''' Sets the repetition rate directly, 250 by default; StartLaserRun replaces it with the rate
    ''' derived from the registry each time a run starts.
    ''' </summary>
    Public Sub SetFreq(Optional ByVal hz As Integer = 250)
        EX5.RepRate = hz
    End Sub

    ''' <summary>
    ''' The laser type flag is written before the gas flag. ReInitLaser passes 2 and 63, which are
    ''' the same as these defaults.
    ''' </summary>
    Public Sub SetGasLaserType(Optional ByVal Gas As Short = 2, Optional ByVal Laser As Short = 63)
        EX5.LaserTypeFlag = Laser
        EX5.GasFlag = Gas 'Gas type F2

    End Sub

    Dim _blowerrpm As Integer = 0
    ''' <summary>
    ''' Returns MotorRpmMes directly, caching it in _blowerrpm.
    ''' </summary>
    Public Function BlowerRepRate() As Integer
        _blowerrpm = EX5.MotorRpmMes()
        Return _blowerrpm
    End Function

    ''' <summary>
    ''' Changes only when ThyStandbySet reports success, so after a failed call it still holds the
    ''' previous state, and so does the ThyStandby registry key.
    ''' </summary>
    Dim ThyStandby As Boolean = False

    Public Function LaserIsThyStandBy() As Boolean
        Return ThyStandby
    End Function

    ''' <summary>
    ''' Requests standby with argument 1. The flag and the registry key change only if the device
    ''' returns True; a failed request is not logged.
    ''' </summary>
    Public Sub SetThyInStandby()
        If EX5.ThyStandbySet(1) Then
            Registry.REG_WriteKey("LaserSource", "ThyStandby", "1")
            ThyStandby = True
            logs.Debug("Thy. Enter Standby mode")
        End If
    End Sub

    ''' <summary>
    ''' Leaves standby with argument 0, and updates the flag and the key only when the device
    ''' reports success.
    ''' </summary>
    Public Sub SetThyOutStandby()
        If EX5.ThyStandbySet(0) Then
            Registry.REG_WriteKey("LaserSource", "ThyStandby", "0")
            ThyStandby = False
            logs.Debug("Thy. Leave Standby mode")
        End If
    End Sub

#End Region

End Class
