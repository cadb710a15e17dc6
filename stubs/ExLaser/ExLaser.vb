' Stand-in for the laser card maker's library (ExLaserDLL for the standard card, ExLaserLT_DLL for
' the enhanced card), a device driver that can't be had here. It holds only the members that
' GamSTDLaser and GamENHLaser call, and behaves like one card: the card's state sits in shared
' fields with plausible starting values, which a test or the example may set.
Imports System.Threading

Namespace ExLaserDLL
    Public Class ExLaser
        Public Shared Power As Boolean = True
        Public Shared Pressure As Double = 3950 ' Torr
        Public Shared Temperature As Double = 25 ' °C
        Public Shared ThyratronVoltage As Double = 6.3
        Public Shared Supply12V As Double = 12.1
        Public Shared Energy As Single = 5.2 ' mJ
        Public Shared PumpRate As Double = 1000 ' Torr per second while Pumpout is open
        Public Shared FillRate As Double = 150 ' Torr per second while PremixFill is open
        Public Shared FillBurst As Double = 5 ' Torr: the gas in the line, let in as PremixFill opens
        Public Shared SupplyPressure As Double = 4500 ' Torr: the gas supply's limit for a fill
        Public Shared WarmupStep As Integer = 10 ' ms for each second of ThyTime

        ' -1 while Pumpout is open, 1 while PremixFill is open, 0 when all is closed.
        Private Shared Valve As Integer = 0
        Private Shared Since As DateTime = DateTime.Now
        Private Shared ReadOnly Sync As New Object

        Public Event Warmingup(ByVal WarmingTime As Single, ByRef Cancel As Boolean)
        Public Event LaserMessenger(ByVal message As String)

        Public Property LowCPU As Boolean
        Public Property ThyTime As Single
        Public Property VoltSet As Single
        Public Property RepRate As Integer
        Public Property MaxNum As Integer
        Public Property FanMode As Short
        Public Property LaserTypeFlag As Short
        Public Property GasFlag As Short

        Private Warming As Boolean
        Private ReadOnly Stopped As New ManualResetEvent(False)
        Private MotorRunning As Boolean
        Private MotorSpeed As Integer

        Public Function StandardCard() As Boolean
            Return True
        End Function

        Public ReadOnly Property PowerOn As Boolean
            Get
                Return Power
            End Get
        End Property

        Public ReadOnly Property EnergyMes As Single
            Get
                Return Energy
            End Get
        End Property

        Public Sub LaserRestart(ByVal restart As Boolean)
        End Sub

        ''' <summary>
        ''' True counts ThyTime down to 0, one second a step, raising Warmingup at each step, and
        ''' returns at 0 (ThySkip sets it there); False ends a count that is running.
        ''' </summary>
        Public Sub ExlaserStatus(ByVal active As Boolean)
            Warming = active
            Dim cancel As Boolean = False
            While Warming
                RaiseEvent Warmingup(ThyTime, cancel)
                If ThyTime <= 0 Or cancel Then Exit While
                Thread.Sleep(WarmupStep)
                ThyTime = Math.Max(0, ThyTime - 1)
            End While
        End Sub

        Public Sub ThySkip()
            ThyTime = 0
        End Sub

        Public Function ThyStandbySet(ByVal standby As Integer) As Boolean
            Return True
        End Function

        ''' <summary>Fires until LaserStop, reporting the start and the stop.</summary>
        Public Sub LaserRun(ByVal mode As Integer)
            Stopped.Reset()
            RaiseEvent LaserMessenger("Laser Running")
            Stopped.WaitOne()
            RaiseEvent LaserMessenger("Laser Stopped")
        End Sub

        Public Sub LaserStop()
            Stopped.Set()
        End Sub

        Public Sub MotorOn()
            MotorRunning = True
        End Sub

        Public Sub MotorOff()
            MotorRunning = False
        End Sub

        Public Sub MotorSlow()
            MotorSpeed = 600
        End Sub

        Public Sub MotorMedium()
            MotorSpeed = 1200
        End Sub

        Public Sub MotorFast()
            MotorSpeed = 1800
        End Sub

        ''' <summary>Runs the blower at a speed in step with the repetition rate.</summary>
        Public Sub MotorVStart(ByVal rate As Integer)
            MotorSpeed = rate * 10
        End Sub

        Public Function MotorRpmMes() As Integer
            Return If(MotorRunning, MotorSpeed, 0)
        End Function

        ''' <summary>The cooling fan shows nothing that a caller reads back.</summary>
        Public Sub Fan(ByVal runOn As Boolean)
        End Sub

        Public Sub Pumpout()
            SetValve(-1)
        End Sub

        Public Sub PremixFill()
            SetValve(1)
        End Sub

        Public Sub AllClose()
            SetValve(0)
        End Sub

        ''' <summary>The gauge reads whole Torr.</summary>
        Public Function PressMes() As Double
            Return Math.Round(SetValve(Valve))
        End Function

        ''' <summary>
        ''' Brings the pressure up to now, then sets the valves: it falls while Pumpout is open, down
        ''' to 0, and rises while PremixFill is open, up to the supply's limit.
        ''' </summary>
        Private Shared Function SetValve(ByVal state As Integer) As Double
            SyncLock Sync
                Dim seconds = (DateTime.Now - Since).TotalSeconds
                Since = DateTime.Now
                If Valve < 0 Then Pressure = Math.Max(0, Pressure - PumpRate * seconds)
                If Valve > 0 Then Fill(FillRate * seconds)
                If state > 0 And Valve <= 0 Then Fill(FillBurst)
                Valve = state
                Return Pressure
            End SyncLock
        End Function

        Private Shared Sub Fill(ByVal torr As Double)
            Pressure = Math.Max(Pressure, Math.Min(SupplyPressure, Pressure + torr))
        End Sub

        Public Function TempMes() As Double
            Return Temperature
        End Function

        Public Function ThyratronMes() As Double
            Return ThyratronVoltage
        End Function

        Public Function VoltTest12() As Double
            Return Supply12V
        End Function
    End Class
End Namespace

Namespace ExLaserLT_DLL
    ''' <summary>The enhanced card answers the same calls.</summary>
    Public Class ExLaser
        Inherits ExLaserDLL.ExLaser
    End Class
End Namespace
