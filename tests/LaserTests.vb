Imports System.Threading
Imports ExLaserDLL

''' <summary>
''' The standard card through HardwareLaser, loaded once per run as a new install gets it, and the
''' card stand-in's shared state set by each test.
''' </summary>
Public Class LaserTests
    Implements IDisposable

    Private Shared ReadOnly Registry As New WindowsRegEdit
    Private Shared Instance As HardwareLaser
    Private Shared LoadedAt As DateTime
    Private ReadOnly Statuses As New List(Of (Integer, String))

    ''' <summary>
    ''' Loads HardwareLaser at most once per run, on first use, and the lock keeps two first uses
    ''' from both loading it. Before the load, LaserType is removed so the load takes the
    ''' new-install path, and the readings get known values that LoadRecordsTheReadings then looks
    ''' for in the log and the database.
    ''' </summary>
    Private Shared ReadOnly Property Laser As HardwareLaser
        Get
            SyncLock Registry
                If Instance Is Nothing Then
                    ForgetSettings("LaserType")
                    ExLaser.Supply12V = 11.87
                    ExLaser.Temperature = 23.4
                    ExLaser.ThyratronVoltage = 6.25
                    ' This is set a second back so rows written during the load still meet
                    ' LogDateTime >= LoadedAt, even if their stored time drops the fraction of a
                    ' second.
                    LoadedAt = DateTime.Now.AddSeconds(-1)
                    Instance = HardwareLaser.GetInstance()
                End If
                Return Instance
            End SyncLock
        End Get
    End Property

    Public Sub New()
        UseTestDatabase()
        ExLaser.Power = True
        ExLaser.Pressure = 3950
        ExLaser.PumpRate = 1000
        ExLaser.FillRate = 150
        ExLaser.WarmupStep = 10
        ForgetSettings("StdLaserDefaultPress", "PartialGasExchangeMinVal", "TotalGasExchangeMinVal")
        AddHandler Laser.GasExchangeStatus, AddressOf OnStatus
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler Laser.GasExchangeStatus, AddressOf OnStatus
    End Sub

    ''' <summary>
    ''' Status events can arrive from the exchange's thread while the test reads the list, so adds
    ''' and lookups both lock it.
    ''' </summary>
    Private Sub OnStatus(ByVal type As Integer, ByVal message As String)
        SyncLock Statuses
            Statuses.Add((type, message))
        End SyncLock
    End Sub

    Private Function Has(ByVal type As Integer, ByVal message As String) As Boolean
        SyncLock Statuses
            Return Statuses.Contains((type, message))
        End SyncLock
    End Function

    <Fact>
    Public Sub LoadRecordsTheReadings()
        Dim unused = Laser
        Assert.Equal("STD", Registry.REG_GetValue("LaserSource", "LaserType"))
        Dim log = LogText()
        Assert.Contains("12 Volts supply: 11.87 Volts", log)
        ' 3950 Torr is 5266 mbar at 1.33322 mbar per Torr. 23.4 °C is 74.12 °F, which is logged as
        ' 74.
        Assert.Contains("Pressure:3950 Torrs (5266 mbars)", log)
        Assert.Contains("Laser temperature:23.4 °C (74°F)", log)
        Assert.Contains("Thyratron voltage:6.25 Volts", log)
        For Each row In {("measured12vsupply", "11.87"), ("measuredcavitypressure", "3950"), ("measuredlasertemperature", "23.4"), ("measuredthyratronvoltage", "6.25")}
            Assert.True(CLng(Scalar("SELECT COUNT(*) FROM " & row.Item1 & " WHERE NewValue = @p0 AND LogDateTime >= @p1", row.Item2, LoadedAt)) > 0, row.Item1)
        Next
    End Sub

    ''' <summary>
    ''' Without power, PowerOn leaves the laser uninitialised; with power, it initialises and starts
    ''' the warm-up. After a second unload, simulation mode makes IsPowred true even with the card's
    ''' power off, and PowerOn then goes ahead.
    ''' </summary>
    <Fact>
    Public Sub PowerOnNeedsPowerUnlessSimulated()
        Dim started As New ManualResetEventSlim
        AddHandler Laser.WarmupStarted, Sub() started.Set()
        Laser.UnloadClassLaser()
        Assert.False(Laser.IsInit())
        ExLaser.Power = False
        Assert.False(Laser.IsPowred())
        Laser.PowerOn()
        Assert.False(Laser.IsInit())

        ExLaser.Power = True
        Assert.True(Laser.IsPowred())
        Laser.PowerOn()
        Assert.True(Laser.IsInit())
        Assert.True(started.Wait(30000))
        Laser.SkipWarmup()
        WaitFor(Function() Laser.IsWarmedUp())

        Laser.PowerOff()
        Assert.False(Laser.IsWarmedUp())
        Laser.UnloadClassLaser()
        ExLaser.Power = False
        Laser.EnableSimulationMode()
        Assert.True(Laser.IsPowred())
        started.Reset()
        Laser.PowerOn()
        Assert.True(Laser.IsInit())
        Assert.True(started.Wait(30000))
        Laser.SkipWarmup()
        WaitFor(Function() Laser.IsWarmedUp())
    End Sub

    <Fact>
    Public Sub WarmupRunsToItsEndOrIsSkipped()
        Dim ended As New ManualResetEventSlim
        AddHandler Laser.WarmupEnd, Sub() ended.Set()
        Laser.StartWarmup()
        Assert.True(ended.Wait(60000))
        Assert.True(Laser.IsWarmedUp())
        Assert.Equal(0, Laser.WarmingTimeLeft())

        ' At 1000 ms for each counted second, the warm-up is still running when checked, so the
        ' skip is what brings WarmupEnd within 5 s. The fan reads off during the warm-up and on
        ' after it.
        ExLaser.WarmupStep = 1000
        ended.Reset()
        Laser.StartWarmup()
        WaitFor(Function() Laser.WarmingTimeLeft() > 0)
        Assert.False(Laser.IsWarmedUp())
        Assert.False(Laser.FanStatus())
        Laser.SkipWarmup()
        Assert.True(ended.Wait(5000))
        Assert.True(Laser.IsWarmedUp())
        Assert.Equal(0, Laser.WarmingTimeLeft())
        Assert.True(Laser.FanStatus())
    End Sub

    <Fact>
    Public Sub FiringStartsAndStopsAndRefusesGasExchanges()
        Dim started As New ManualResetEventSlim, stopped As New ManualResetEventSlim
        AddHandler Laser.LaserStarted, Sub() started.Set()
        AddHandler Laser.LaserStoped, Sub() stopped.Set()
        Laser.HighVoltageSetPoint(21.5)
        Registry.REG_WriteKey("Marking", "MarkingSpeed", "0.2")
        ' With MarkingSpeed 0.2 and an empty PulseDistance, the log shows a repetition rate of
        ' 250. Both settings are set back afterwards.
        Registry.REG_WriteKey("Marking", "PulseDistance", "")
        Laser.StartLaser()
        Assert.True(started.Wait(30000))
        Assert.True(Laser.IsLaserRunningReady())
        Assert.Contains("High Voltage 21.5", LogText())
        Assert.Contains("Reprate setted 250", LogText())
        Registry.REG_WriteKey("Marking", "MarkingSpeed", "0.16")
        Registry.REG_WriteKey("Marking", "PulseDistance", "0.8")

        ' A gas exchange asked for while firing is refused with a message and raises no status.
        Dim refused = Answer("OK")
        Laser.SinglePartialGasExchange()
        Assert.Equal("Please stop laser before starting a gas exchange procedure", refused.Result)
        Assert.Empty(Statuses)

        Laser.StopLaser()
        Assert.True(stopped.Wait(30000))
        Assert.False(Laser.IsLaserRunningReady())
    End Sub

    <Fact>
    Public Sub ReadingsComeFromTheCard()
        ExLaser.Pressure = 3870
        ExLaser.Temperature = 31.5
        ExLaser.ThyratronVoltage = 5.9
        ExLaser.Supply12V = 11.6
        Assert.Equal(3870, Laser.LaserPressure())
        Assert.Equal(31.5, Laser.LaserTemperature())
        Assert.Equal(5.9, Laser.LaserThyVoltage())
        Assert.Equal(11.6, Laser.Laser12VTest())
        Assert.Equal(-100, Laser.BlowerRepRate())
        ExLaser.Energy = 3.3
        Assert.Equal(3.3F, Laser.MeasuredEnergy())
    End Sub

    ''' <summary>
    ''' BlowerUGSStatus reports 2 on enable and 0 on disable. The internal start and stop together
    ''' report 1, 2, 3, 2, 0 in that order.
    ''' </summary>
    <Fact>
    Public Sub BlowerRampsUpAndDown()
        Dim registryStatus As New List(Of Short), internal As New List(Of Integer)
        AddHandler Laser.BlowerUGSStatus, Sub(status) registryStatus.Add(status)
        AddHandler Laser.BlowerAsInternalStatus, Sub(status) internal.Add(status)
        Laser.EnableBlower()
        Assert.Equal(2S, Laser.BlowerStatus())
        Laser.DisableBlower()
        Assert.Equal(0S, Laser.BlowerStatus())
        Assert.Equal({2S, 0S}, registryStatus)

        Laser.StartBlowerAsInternal()
        Laser.StopBlowerAsInternal()
        Assert.Equal({1, 2, 3, 2, 0}, internal)
    End Sub

    Private Sub RunsToItsEnd(ByVal start As Action, ByVal type As Integer, ByVal done As String, ByVal ending As String)
        Dim box = Answer("OK", 300)
        start()
        Assert.True(Laser.GasExchangeRunning())
        Assert.Equal(done, box.Result)
        WaitFor(Function() Has(-1, ""))
        Assert.False(Laser.GasExchangeRunning())
        Assert.True(Has(type, ending))
        Assert.InRange(Laser.LaserPressure(), 3950, 3990)
    End Sub

    <Fact>
    Public Sub SinglePartialGasExchangeRefillsToTheDefaults()
        RunsToItsEnd(AddressOf Laser.SinglePartialGasExchange, 1, "Gas Exchange Done", "Gas Single Partial Exchange end")
        ' With the settings removed in the constructor, the exchange stores its defaults: a 3950
        ' Torr refill and a 1600 Torr minimum.
        Assert.Equal("3950", Registry.REG_GetValue("LaserSource", "StdLaserDefaultPress"))
        Assert.Equal("1600", Registry.REG_GetValue("LaserSource", "PartialGasExchangeMinVal"))
    End Sub

    <Fact>
    Public Sub ThreePartialGasExchangeRefillsThreeTimes()
        RunsToItsEnd(AddressOf Laser.ThreePartialGasExchange, 3, "Gas Exchange Done", "Gas Three Partial Exchange end")
        Assert.Equal(3, Statuses.Where(Function(s) s.Equals((3, "Pumping Out Gas"))).Count())
    End Sub

    <Fact>
    Public Sub TotalGasExchangeRefills()
        RunsToItsEnd(AddressOf Laser.TotalGasExchange, 0, "Gas Full Exchange Done", "Gas Total Exchange end")
    End Sub

    <Fact>
    Public Sub EachAbortStopsItsExchange()
        ' A pump rate of 100 Torr per second keeps each exchange pumping out long enough to be
        ' asked for again and then aborted partway.
        ExLaser.PumpRate = 100
        For Each exchange In {(1, CType(AddressOf Laser.SinglePartialGasExchange, Action), CType(AddressOf Laser.AbortSinglePartialGasExchange, Action)),
                              (3, AddressOf Laser.ThreePartialGasExchange, AddressOf Laser.AbortThreePartialGasExchange),
                              (0, AddressOf Laser.TotalGasExchange, AddressOf Laser.AbortTotalGasExchange)}
            Statuses.Clear()
            exchange.Item2()
            WaitFor(Function() Has(exchange.Item1, "Pumping Out Gas"))
            Dim busy = Answer("OK", 10)
            exchange.Item2()
            Assert.EndsWith("Gas Exchange is renning, pease wait for finish", busy.Result)
            Thread.Sleep(300)
            exchange.Item3()
            ' The abort ends with the (-1, "") status and closes the valves, so the pressure stays
            ' below 3950 and holds for the next 1.5 s.
            Assert.Equal((-1, ""), Statuses.Last())
            Assert.False(Laser.GasExchangeRunning())
            Dim pressure = Laser.LaserPressure()
            Assert.True(pressure < 3950)
            Thread.Sleep(1500)
            Assert.Equal(pressure, Laser.LaserPressure())
        Next
    End Sub

    <Fact>
    Public Sub BadSettingsOrAStuckPumpEndTheExchange()
        ' A refill default of 4100 ends the exchange with a refill failure, and a 4000 minimum
        ' above the 3950 refill is rejected.
        Registry.REG_WriteKey("LaserSource", "StdLaserDefaultPress", "4100")
        Dim box = Answer("OK")
        Laser.SinglePartialGasExchange()
        Assert.StartsWith("Refill failure", box.Result)
        Registry.REG_WriteKey("LaserSource", "StdLaserDefaultPress", "3950")
        Registry.REG_WriteKey("LaserSource", "PartialGasExchangeMinVal", "4000")
        box = Answer("OK")
        Laser.ThreePartialGasExchange()
        Assert.Equal("Minimum pressure must be lower than refill pressure", box.Result)
        WaitFor(Function() Not Laser.GasExchangeRunning())

        ' With a pump rate of 0 the pressure never falls, so the total exchange ends in a pump out
        ' failure at 3950 Torr. Each of the three ended exchanges reports (-1, "").
        ExLaser.PumpRate = 0
        box = Answer("OK")
        Laser.TotalGasExchange()
        Assert.StartsWith("Pump out failure", box.Result)
        WaitFor(Function() Not Laser.GasExchangeRunning())
        Assert.Equal(3950, Laser.LaserPressure())
        Assert.Equal(3, Statuses.Where(Function(s) s.Equals((-1, ""))).Count())
    End Sub

    <Fact>
    Public Sub PumpOutToAndFillGasToReachTheirTargetsOrAbort()
        ' Pumping from 3950 at 1000 Torr per second may pass the 2000 target by up to 250 Torr.
        ' The fill then lands at most 20 Torr over 3000.
        Laser.PumpOutTo(2000)
        WaitFor(Function() Has(-1, "Pumping Out Gas end"))
        Assert.InRange(Laser.LaserPressure(), 1750, 2000)
        Laser.FillGasTo(3000)
        WaitFor(Function() Has(-1, ""))
        Assert.InRange(Laser.LaserPressure(), 3000, 3020)

        ' At 100 Torr per second, the pump-out to 100 is still running when it is asked for again
        ' and then aborted, and the abort reports "Pumping Out Gas Abort".
        ExLaser.PumpRate = 100
        Laser.PumpOutTo(100)
        WaitFor(Function() Has(4, "Pumping Out Gas"))
        Dim busy = Answer("OK", 10)
        Laser.PumpOutTo(100)
        Assert.Equal("Pump Out Gas Exchange is renning, pease wait for finish", busy.Result)
        Laser.AbortPumpOutTo()
        Assert.True(Has(-1, "Pumping Out Gas Abort"))
        Assert.False(Laser.GasExchangeRunning())
        Statuses.Clear()
        ' The fill at 100 Torr per second starts near 3000 Torr and runs about 0.6 s before its
        ' abort, so the pressure stays between 2900 and 3100. It then holds for a second with the
        ' valves closed.
        ExLaser.FillRate = 100
        Laser.FillGasTo(4000)
        WaitFor(Function() Has(5, "Premix fill to 4000 Torr"))
        busy = Answer("OK", 10)
        Laser.FillGasTo(4000)
        Assert.Equal("Fill Gas is renning, pease wait for finish", busy.Result)
        Thread.Sleep(600)
        Laser.AbortFillGasTo()
        Assert.Equal((-1, ""), Statuses.Last())
        Assert.False(Laser.GasExchangeRunning())
        Dim pressure = Laser.LaserPressure()
        Assert.True(pressure > 2900 And pressure < 3100)
        Thread.Sleep(1000)
        Assert.Equal(pressure, Laser.LaserPressure())
    End Sub

    ''' <summary>
    ''' REG_GetValue returns the stored value, or the default when the value is missing. With True
    ''' as the fourth argument it also writes the default, which the registry then shows.
    ''' </summary>
    <Fact>
    Public Sub SettingsReadDefaultOrStored()
        Registry.REG_WriteKey("Tests", "Stored", "42")
        Assert.Equal("42", Registry.REG_GetValue("Tests", "Stored", "7"))
        ' The value is deleted first, with no error if it is already gone, so the test starts with
        ' it missing.
        My.Computer.Registry.CurrentUser.OpenSubKey("GEMScriptor\Tests", True).DeleteValue("Missing", False)
        Assert.Equal("7", Registry.REG_GetValue("Tests", "Missing", "7"))
        Assert.Null(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\Tests", "Missing", Nothing))
        Assert.Equal("7", Registry.REG_GetValue("Tests", "Missing", "7", True))
        Assert.Equal("7", My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\Tests", "Missing", Nothing))
    End Sub
End Class
