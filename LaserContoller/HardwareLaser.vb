' Wraps two laser drivers behind one singleton facade. The registry LaserType value read at
' construction picks the STD or ENH driver, and each command or query goes to that driver by
' comparing LASERREF. Events from both drivers are caught through WithEvents fields and re-raised
' as this class's own events, which also update LaserRun, the flag that gates gas exchanges. Each
' query stores the driver's reading in a field and returns it, while warm-up time, warm-up state
' and blower status are read from registry values instead of the driver. Callers get the instance
' from GetInstance; PowerOn re-initialises and starts warm-up only when power is reported.
Imports Octopus
Public Class HardwareLaser

#Region "Singleton stuff"
    ''' <summary>
    ''' Sole instance, created lazily by GetInstance under the Sync lock; the private constructor
    ''' keeps any other instance from being made.
    ''' </summary>
    Private Shared Singleton As HardwareLaser

    Private Registry As New WindowsRegEdit
    Private logs As Logger = Logger.GetInstance
    ''' <summary>
    ''' Set True only by ReInitLaser when LASERREF is STD or ENH, and set False only by
    ''' UnloadClassLaser; IsInit reports it.
    ''' </summary>
    Private Initialized As Boolean = False
    ''' <summary>
    ''' Replaced in the constructor by the registry LaserType value. Only "STD" and "ENH" route
    ''' anywhere; any other value makes every command do nothing and every query return its stored
    ''' field.
    ''' </summary>
    Private LASERREF As String = "NOT GONFIGURATED"

    'Event declarations
    Public Event LaserStarted()
    Public Event LaserStoped()
    Public Event WarmupStarted()
    Public Event WarmupEnd()

    ''' <summary>
    ''' Both drivers are fetched during field initialisation, before the constructor reads
    ''' LaserType, so the handlers for both are wired whatever type is configured, and an event from
    ''' either driver is forwarded.
    ''' </summary>
    Private WithEvents STDi As GamSTDLaser = GamSTDLaser.GetInstance
    Private WithEvents ENHi As GamENHLaser = GamENHLaser.GetInstance

    ''' <summary>
    ''' Set only by EnableSimulationMode and never cleared; in this class its one effect is forcing
    ''' IsPowred to return True.
    ''' </summary>
    Private SIMULATIONMODE As Boolean = False
    ''' <summary>
    ''' Follows the driver LaserStarted/LaserStoped events rather than StartLaser/StopLaser calls;
    ''' the three gas exchange methods refuse to start while it is True.
    ''' </summary>
    Private LaserRun As Boolean = False

    ''' <summary>
    ''' These fields hold the last reading each query returned, and are what a query returns when
    ''' LASERREF matches neither driver, for example PressureVal stays 0.0 until a known driver
    ''' answers.
    ''' </summary>
    Private PowerVal As Boolean = False
    Private PressureVal As Double = 0.0
    Private TemperatureVal As Double = 0.0
    Private ThyrVal As Double = 0.0
    Private TwelveVTestVal As Double = 0.0
    Private BlowerReprateVal As Integer = 0
    Private MeasuredEnergyVal As Single = 0.0

    Private LaserRunningReady As Boolean = False
    Public Event BlowerUGSStatus(ByVal st As Short)
    ''' <summary>
    ''' Starts at 3 and is overwritten from the registry on each BlowerStatus call.
    ''' </summary>
    Private BlowerStatusVal As Short = 3
    Private FanEnabled As Boolean = False
    Public Event GasExchangeStatus(ByVal ExchangeType As Integer, ByVal message As String)
    Private GasExchange As Boolean = False
    Public Event BlowerAsInternalStatus(ByVal Status As Integer)

#End Region

    Public Sub EnableSimulationMode()
        SIMULATIONMODE = True
    End Sub

    Public Sub SimulateThing(ByVal cmd As String)

        If SIMULATIONMODE = True Then

        End If
    End Sub

    ''' <summary>
    ''' The STD and ENH handlers raise identical events, so subscribers cannot tell which driver
    ''' reported; LaserRun is updated before raising, so handlers already see the new state.
    ''' </summary>
    Protected Sub stdEmitLaserStarted() Handles STDi.LaserStarted
        LaserRun = True
        RaiseEvent LaserStarted()
    End Sub

    Protected Sub enhEmitLaserStarted() Handles ENHi.LaserStarted
        LaserRun = True
        RaiseEvent LaserStarted()
    End Sub

    Protected Sub stdEmitLaserStoped() Handles STDi.LaserStoped
        LaserRun = False
        RaiseEvent LaserStoped()
    End Sub

    Protected Sub enhEmitLaserStoped() Handles ENHi.LaserStoped
        LaserRun = False
        RaiseEvent LaserStoped()
    End Sub

    Protected Sub stdEmitWarmupStarted() Handles STDi.WarmupStarted
        RaiseEvent WarmupStarted()
    End Sub

    Protected Sub enhEmitWarmupStarted() Handles ENHi.WarmupStarted
        RaiseEvent WarmupStarted()
    End Sub

    Protected Sub stdEmitWarmupEnd() Handles STDi.WarmupEnd
        RaiseEvent WarmupEnd()
    End Sub

    Protected Sub enhEmitWarmupEnd() Handles ENHi.WarmupEnd
        RaiseEvent WarmupEnd()
    End Sub

    ''' <summary>
    ''' Shared lock used by both GetInstance and SkipWarmup, so a SkipWarmup call cannot overlap the
    ''' first construction.
    ''' </summary>
    Private Shared Sync As New Object
    Public Shared Function GetInstance() As HardwareLaser
        'lazy construct
        SyncLock (Sync)
            If Singleton Is Nothing Then
                Singleton = New HardwareLaser
            End If
            Return Singleton
        End SyncLock
    End Function


    Private Sub New()

        ' Nothing else assigns LASERREF, so a later change to the registry value does not redirect
        ' calls made through this instance.
        LASERREF = Registry.REG_GetValue("LaserSource", "LaserType", "STD", True)
        ReInstanceLaser()

    End Sub

    ''' <summary>
    ''' The separate GetInstance call comes before ClassReLoad on the selected driver; an unknown
    ''' type reloads neither.
    ''' </summary>
    Private Sub ReInstanceLaser()
        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance()
            GamSTDLaser.GetInstance.ClassReLoad()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance()
            GamENHLaser.GetInstance.ClassReLoad()
        Else

        End If
    End Sub

    ''' <summary>
    ''' Initialized is cleared even when the type is unknown and no driver call is made.
    ''' </summary>
    Public Sub UnloadClassLaser()
        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.ClassExit()

        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.ClassExit()
        Else

        End If
        Initialized = False
    End Sub

    Public Function IsInit() As Boolean
        Return Initialized
    End Function

    ''' <summary>
    ''' Makes the same driver call as UnloadClassLaser but leaves Initialized as it was, so IsInit
    ''' can still report True afterwards.
    ''' </summary>
    Public Sub PowerOff()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.ClassExit()

        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.ClassExit()

        Else

        End If
    End Sub

    ''' <summary>
    ''' Initialized becomes True once the driver call returns; an unknown type leaves it unchanged.
    ''' </summary>
    Public Sub ReInitLaser()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.ReInitLaser()
            Initialized = True
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.ReInitLaser()
            Initialized = True
        Else

        End If
    End Sub

    ''' <summary>
    ''' The power check comes first, so an unpowered laser is neither re-initialised nor warmed up;
    ''' in simulation mode IsPowred is always True, so both steps always run.
    ''' </summary>
    Public Sub PowerOn()
        If IsPowred() Then
            ReInitLaser()
            StartWarmup()
        End If
    End Sub

    Public Sub StartWarmup()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.StartWarmUp()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.StartWarmUp()

        Else

        End If
    End Sub

    ''' <summary>
    ''' The only driver command here that takes the Sync lock.
    ''' </summary>
    Public Sub SkipWarmup()
        SyncLock (Sync)
            If LASERREF = "STD" Then
                GamSTDLaser.GetInstance.SkipWarmUp()

            ElseIf LASERREF = "ENH" Then
                GamENHLaser.GetInstance.SkipWarmUp()

            Else

            End If
        End SyncLock
    End Sub

    Public Function WarmingTimeLeft() As Integer
        ' CInt throws InvalidCastException if the stored text is not numeric.
        Return CInt(Registry.REG_GetValue("LaserSource", "EX5LaserRemainingWarmupTime", "0", False))
    End Function

    Public Function IsWarmedUp() As Boolean

        Dim retB = False
        ' Only the stored text "TRUE" yields True; any other text, including "FALSE", yields
        ' False.
        If Registry.REG_GetValue("LaserSource", "EX5LaserWarmedUp", "FALSE", True) = "TRUE" Then
            retB = True
        Else
            retB = False
        End If
        Return retB
    End Function

    Public Sub StartLaser()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.LaserStart()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.LaserStart()
        Else

        End If
    End Sub

    Public Sub StopLaser()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.LaserStop()

        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.LaserStop()
        Else

        End If
    End Sub

    ''' <summary>
    ''' The driver is still queried in simulation mode; its answer is then overridden with True.
    ''' </summary>
    Public Function IsPowred() As Boolean

        If LASERREF = "STD" Then
            PowerVal = GamSTDLaser.GetInstance.LaserPowerStatus()
        ElseIf LASERREF = "ENH" Then
            PowerVal = GamENHLaser.GetInstance.LaserPowerStatus()
        Else

        End If
        If SIMULATIONMODE Then
            PowerVal = True
        End If
        Return PowerVal
    End Function

    Public Function LaserPressure() As Double

        If LASERREF = "STD" Then
            PressureVal = GamSTDLaser.GetInstance.LaserPressure()
        ElseIf LASERREF = "ENH" Then
            PressureVal = GamENHLaser.GetInstance.LaserPressure()
        Else

        End If
        Return PressureVal
    End Function

    Public Function LaserTemperature() As Double

        If LASERREF = "STD" Then
            TemperatureVal = GamSTDLaser.GetInstance.LaserTemperature()
        ElseIf LASERREF = "ENH" Then
            TemperatureVal = GamENHLaser.GetInstance.LaserTemperature()
        Else

        End If
        Return TemperatureVal
    End Function

    Public Function LaserThyVoltage() As Double

        If LASERREF = "STD" Then
            ThyrVal = GamSTDLaser.GetInstance.LaserThyVoltage()
        ElseIf LASERREF = "ENH" Then
            ThyrVal = GamENHLaser.GetInstance.LaserThyVoltage()
        Else

        End If
        Return ThyrVal
    End Function

    Public Function Laser12VTest() As Double

        If LASERREF = "STD" Then
            TwelveVTestVal = GamSTDLaser.GetInstance.Laser12VTest()
        ElseIf LASERREF = "ENH" Then
            TwelveVTestVal = GamENHLaser.GetInstance.Laser12VTest()
        Else

        End If
        Return TwelveVTestVal
    End Function

    Public Sub HighVoltageSetPoint(ByVal setPoint As Single)

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.HighVoltageSetPoint(setPoint)
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.HighVoltageSetPoint(setPoint)
        Else

        End If
    End Sub

    ''' <summary>
    ''' For STD the driver is not queried and the fixed value -100 is returned; only ENH supplies a
    ''' reading.
    ''' </summary>
    Public Function BlowerRepRate() As Integer

        If LASERREF = "STD" Then
            BlowerReprateVal = -100
        ElseIf LASERREF = "ENH" Then
            BlowerReprateVal = GamENHLaser.GetInstance.BlowerRepRate()
        Else

        End If
        Return BlowerReprateVal
    End Function

    Public Function MeasuredEnergy() As Single

        If LASERREF = "STD" Then
            MeasuredEnergyVal = GamSTDLaser.GetInstance.MeasuredEnergy()
        ElseIf LASERREF = "ENH" Then
            MeasuredEnergyVal = GamENHLaser.GetInstance.MeasuredEnergy()
        Else

        End If
        Return MeasuredEnergyVal
    End Function

    Public Function IsLaserRunningReady() As Boolean

        If LASERREF = "STD" Then
            LaserRunningReady = GamSTDLaser.GetInstance.IsRunningReady()
        ElseIf LASERREF = "ENH" Then
            LaserRunningReady = GamENHLaser.GetInstance.IsRunningReady()
        Else

        End If
        Return LaserRunningReady
    End Function

    ''' <summary>
    ''' Converts with CShort, which throws on non-numeric or out-of-range text, and raises
    ''' BlowerUGSStatus synchronously on every call before returning, so polling this method also
    ''' drives that event's subscribers.
    ''' </summary>
    Public Function BlowerStatus() As Short

        BlowerStatusVal = CShort(Registry.REG_GetValue("LaserSource", "EX5BlowerStatus", "3", False))
        RaiseEvent BlowerUGSStatus(BlowerStatusVal)
        Return BlowerStatusVal
    End Function

    Public Sub EnableBlower()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.EnableBlower()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.EnableBlower()
        Else

        End If
    End Sub

    Public Sub DisableBlower()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.DisableBlower()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.DisableBlower()
        Else

        End If
    End Sub

    Public Function FanStatus() As Boolean

        If LASERREF = "STD" Then
            FanEnabled = GamSTDLaser.GetInstance.IsFansEnabled()
        ElseIf LASERREF = "ENH" Then
            FanEnabled = GamENHLaser.GetInstance.IsFansEnabled()
        Else

        End If
        Return FanEnabled
    End Function

    ''' <summary>
    ''' Refused with a message box while LaserRun is True; because LaserRun changes only on driver
    ''' events, the check reflects the last start or stop event received.
    ''' </summary>
    Public Sub SinglePartialGasExchange()
        If LaserRun = False Then
            If LASERREF = "STD" Then
                GamSTDLaser.GetInstance.SinglePartialGasExchange()
            ElseIf LASERREF = "ENH" Then
                GamENHLaser.GetInstance.SinglePartialGasExchange()
            Else

            End If
        Else
            MsgBox("Please stop laser before starting a gas exchange procedure")
        End If
    End Sub
    ''' <summary>
    ''' Same LaserRun gate as SinglePartialGasExchange, calling the driver's
    ''' ThreePartialGasExchanges.
    ''' </summary>
    Public Sub ThreePartialGasExchange()
        If LaserRun = False Then
            If LASERREF = "STD" Then
                GamSTDLaser.GetInstance.ThreePartialGasExchanges()
            ElseIf LASERREF = "ENH" Then
                GamENHLaser.GetInstance.ThreePartialGasExchanges()
            Else

            End If

        Else
            MsgBox("Please stop laser before starting a gas exchange procedure")
        End If

    End Sub
    ''' <summary>
    ''' Same LaserRun gate as the partial exchanges.
    ''' </summary>
    Public Sub TotalGasExchange()
        If LaserRun = False Then
            If LASERREF = "STD" Then
                GamSTDLaser.GetInstance.TotalGasExchange()
            ElseIf LASERREF = "ENH" Then
                GamENHLaser.GetInstance.TotalGasExchange()
            Else

            End If

        Else
            MsgBox("Please stop laser before starting a gas exchange procedure")
        End If
    End Sub

    ''' <summary>
    ''' ExchangeType and message are passed on unchanged from either driver.
    ''' </summary>
    Protected Sub STDGasExchangeSlot(ByVal ExchangeType As Integer, ByVal message As String) Handles STDi.GasExchangeStatus
        RaiseEvent GasExchangeStatus(ExchangeType, message)
    End Sub

    Protected Sub ENHGasExchangeSlot(ByVal ExchangeType As Integer, ByVal message As String) Handles ENHi.GasExchangeStatus
        RaiseEvent GasExchangeStatus(ExchangeType, message)
    End Sub

    ''' <summary>
    ''' Asks the selected driver directly each call; the GasExchangeStatus events do not update
    ''' GasExchange.
    ''' </summary>
    Public Function GasExchangeRunning() As Boolean

        If LASERREF = "STD" Then
            GasExchange = GamSTDLaser.GetInstance.gazexchangerunning()
        ElseIf LASERREF = "ENH" Then
            GasExchange = GamENHLaser.GetInstance.gazexchangerunning()
        Else

        End If
        Return GasExchange
    End Function


    ''' <summary>
    ''' The abort methods skip the LaserRun check and map onto the driver's stop routines: single to
    ''' stopsingleprefill, three to stopthreeprefill, total to stopautorefill.
    ''' </summary>
    Public Sub AbortSinglePartialGasExchange()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.stopsingleprefill()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.stopsingleprefill()
        Else

        End If
    End Sub

    Public Sub AbortThreePartialGasExchange()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.stopthreeprefill()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.stopthreeprefill()

        Else

        End If
    End Sub
    Public Sub AbortTotalGasExchange()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.stopautorefill()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.stopautorefill()

        Else

        End If
    End Sub

    ''' <summary>
    ''' PressureValue is declared ByRef and handed straight to the driver's StartPumpOutGas; this
    ''' method neither reads nor changes it.
    ''' </summary>
    Public Sub PumpOutTo(ByRef PressureValue As Integer)

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.StartPumpOutGas(PressureValue)
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.StartPumpOutGas(PressureValue)

        Else

        End If
    End Sub

    ''' <summary>
    ''' Aborts through the driver's AbortPumpOutGas, with no check that a pump-out was started.
    ''' </summary>
    Public Sub AbortPumpOutTo()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.AbortPumpOutGas()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.AbortPumpOutGas()

        Else

        End If
    End Sub

    ''' <summary>
    ''' As with PumpOutTo, PressureValue is ByRef and only passed on, here to StartFillGas.
    ''' </summary>
    Public Sub FillGasTo(ByRef PressureValue As Integer)

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.StartFillGas(PressureValue)
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.StartFillGas(PressureValue)
        Else

        End If
    End Sub

    Public Sub AbortFillGasTo()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.AbortFillGas()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.AbortFillGas()
        Else

        End If
    End Sub

    ''' <summary>
    ''' Both drivers' BlowerStatusAsInternal events are re-raised as BlowerAsInternalStatus with the
    ''' status value unchanged.
    ''' </summary>
    Protected Sub ENHBlowerAsInternalStatusSlot(ByVal Status As Integer) Handles ENHi.BlowerStatusAsInternal
        RaiseEvent BlowerAsInternalStatus(Status)
    End Sub
    Protected Sub STDBlowerAsInternalStatusSlot(ByVal Status As Integer) Handles STDi.BlowerStatusAsInternal
        RaiseEvent BlowerAsInternalStatus(Status)
    End Sub


    ''' <summary>
    ''' Calls EnableBlowerAsInternal on the selected driver, a separate driver call from
    ''' EnableBlower; StopBlowerAsInternal is its counterpart.
    ''' </summary>
    Public Sub StartBlowerAsInternal()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.EnableBlowerAsInternal()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.EnableBlowerAsInternal()
        Else

        End If
    End Sub

    Public Sub StopBlowerAsInternal()

        If LASERREF = "STD" Then
            GamSTDLaser.GetInstance.DisableBlowerAsInternal()
        ElseIf LASERREF = "ENH" Then
            GamENHLaser.GetInstance.DisableBlowerAsInternal()
        Else

        End If
    End Sub

End Class
