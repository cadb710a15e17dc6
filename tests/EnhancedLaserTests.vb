Imports System.Threading
Imports ExLaserDLL

''' <summary>
''' The enhanced card through GamENHLaser's own calls, since HardwareLaser keeps the standard card
''' for the whole run.
''' </summary>
Public Class EnhancedLaserTests
    ''' <summary>
    ''' Walks the enhanced card through one cycle: ReInitLaser leaves the thyratron out of standby,
    ''' and a finished warm-up puts it into standby with no time left. Firing takes it out of
    ''' standby again, and after the stop the test waits for standby to return.
    ''' </summary>
    <Fact>
    Public Sub EnhancedCardWarmsFiresAndMeasures()
        UseTestDatabase()
        ExLaser.Power = True
        ExLaser.WarmupStep = 10
        ExLaser.Energy = 4.75
        Dim laser = GamENHLaser.GetInstance()
        Dim ended As New ManualResetEventSlim, started As New ManualResetEventSlim, stopped As New ManualResetEventSlim
        AddHandler laser.WarmupEnd, Sub() ended.Set()
        AddHandler laser.LaserStarted, Sub() started.Set()
        AddHandler laser.LaserStoped, Sub() stopped.Set()
        laser.ClassReLoad()
        Assert.True(laser.LaserPowerStatus())
        laser.ReInitLaser()
        Assert.False(laser.LaserIsThyStandBy())
        laser.StartWarmUp()
        Assert.True(ended.Wait(60000))
        Assert.True(laser.LaserIsThyStandBy())
        Assert.Equal(0, laser.WarmingTimeLeft())

        Dim registry As New WindowsRegEdit
        ' PulseDistance is left empty for the start and set back to 0.8 once firing has started.
        registry.REG_WriteKey("Marking", "PulseDistance", "")
        laser.LaserStart()
        Assert.True(started.Wait(30000))
        registry.REG_WriteKey("Marking", "PulseDistance", "0.8")
        Assert.True(laser.IsRunningReady())
        Assert.False(laser.LaserIsThyStandBy())
        Assert.Equal(4.75F, laser.MeasuredEnergy())
        laser.EnableBlower()
        Assert.Equal(2000, laser.BlowerRepRate())
        laser.DisableBlower()
        Assert.Equal(0, laser.BlowerRepRate())

        laser.LaserStop()
        Assert.True(stopped.Wait(30000))
        WaitFor(Function() laser.LaserIsThyStandBy())
        Assert.False(laser.IsRunningReady())
        laser.ClassExit()
    End Sub

    <Fact>
    Public Sub EnhancedExchangeRefillsToItsDefault()
        ' The exchange starts at 4120 Torr with the refill default removed, and afterwards the
        ' default reads back as 4120. The 40 Torr range above it allows for filling past the
        ' target at 150 Torr per second, plus the 5 Torr burst as the fill valve opens.
        UseTestDatabase()
        ExLaser.Pressure = 4120
        ExLaser.PumpRate = 1000
        ExLaser.FillRate = 150
        ForgetSettings("EnhLaserDefaultPress", "PartialGasExchangeMinVal")
        Dim laser = GamENHLaser.GetInstance()
        Dim ended As New ManualResetEventSlim
        AddHandler laser.GasExchangeStatus, Sub(type, message) If type = -1 Then ended.Set()
        laser.ClassReLoad()
        ' The answer is made ready before both calls. The second call comes while the first
        ' exchange runs and gets the busy message instead of starting another exchange.
        Dim busy = Answer("OK", 10)
        laser.SinglePartialGasExchange()
        laser.SinglePartialGasExchange()
        Assert.Equal("Single Partial Gas Exchange is renning, pease wait for finish", busy.Result)
        Dim done = Answer("OK", 300)
        Assert.Equal("Gas Exchange Done", done.Result)
        Assert.True(ended.Wait(30000))
        Assert.InRange(laser.LaserPressure(), 4120, 4160)
        Assert.Equal("4120", New WindowsRegEdit().REG_GetValue("LaserSource", "EnhLaserDefaultPress"))
    End Sub
End Class
