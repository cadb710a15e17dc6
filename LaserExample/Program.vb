Imports LaserContoller

''' <summary>
''' The GUI's part in short: power the laser on, skip the warm-up, fire, print the readings, stop
''' and power off.
''' </summary>
Module Program
    Sub Main()
        Dim laser = HardwareLaser.GetInstance()
        laser.PowerOn()
        laser.SkipWarmup()
        WaitFor(Function() laser.IsWarmedUp())
        laser.StartLaser()
        WaitFor(Function() laser.IsLaserRunningReady())
        Console.WriteLine("Pressure: " & laser.LaserPressure() & " Torr")
        Console.WriteLine("Temperature: " & laser.LaserTemperature() & " °C")
        Console.WriteLine("Thyratron: " & laser.LaserThyVoltage() & " V")
        Console.WriteLine("12 V supply: " & laser.Laser12VTest() & " V")
        Console.WriteLine("Energy: " & laser.MeasuredEnergy() & " mJ")
        Console.WriteLine("Fans: " & laser.FanStatus())
        laser.StopLaser()
        WaitFor(Function() Not laser.IsLaserRunningReady())
        laser.PowerOff()
        Console.WriteLine("Laser stopped and powered off.")
        ' Mono saves a changed registry key 3 s after the change and again as the process ends, and
        ' the two saves can collide. Waiting out that delay after the last settings writes of the
        ' stop lets the process end cleanly.
        Threading.Thread.Sleep(4000)
    End Sub

    Private Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim limit = DateTime.Now.AddSeconds(30)
        While Not condition()
            If DateTime.Now > limit Then Throw New TimeoutException()
            Threading.Thread.Sleep(100)
        End While
    End Sub
End Module
