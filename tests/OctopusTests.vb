Imports System.IO
Imports System.IO.Compression

Public Class OctopusTests
    Private Const Recovery As String = "C:\temp_mysql\recovery.sql"

    Public Sub New()
        ' Each test gets a fresh instance, so this resets the registry login to the working
        ' password that other tests deliberately break with "wrong".
        UseTestDatabase()
    End Sub

    <Fact>
    Public Sub QueryBuilderRecordsValuesUnchanged()
        ' The apostrophe and backslash check that values reach the tables unescaped and unaltered,
        ' and the GUID keeps each run's rows distinct.
        Dim value = "O'Neil\x " & Guid.NewGuid().ToString()
        Dim builder As New QueryBuilder
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under th-TH the Buddhist calendar makes the year 543 higher, so the YEAR check below
        ' fails if LogDateTime is built from a culture-formatted date.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("th-TH")
        builder.CavityPressure(value)
        builder.AutoMeasuredEnergy(value, "detail " & value, "3", "21.5", "op")
        ' Restores the culture so later tests run under the usual culture.
        Threading.Thread.CurrentThread.CurrentCulture = culture

        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM measuredcavitypressure WHERE NewValue = @p0 AND ShotsCounts = '' AND YEAR(LogDateTime) = @p1", value, DateTime.Now.Year))
        ' The join on LogDateTime checks that the detail row carries the same timestamp as its
        ' energy row.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM measuredenergy e JOIN measuredenergyautodetail d ON d.LogDateTime = e.LogDateTime WHERE e.NewValue = @p0 AND e.PgrCount = '3' AND d.NewValue = @p1", value, "detail " & value))
    End Sub

    <Fact>
    Public Sub FailedWriteIsRecoveredFromItsFile()
        ' Starting without the recovery file means anything in it afterwards comes from this write
        ' alone.
        File.Delete(Recovery)
        Dim value = Guid.NewGuid().ToString()
        ' A wrong password makes the insert fail, so the statement should land in the recovery
        ' file and not in the table.
        UseTestDatabase("wrong")
        Call New QueryBuilder().ThyratronVoltage(value)
        Assert.Contains(value, File.ReadAllText(Recovery))
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM measuredthyratronvoltage WHERE NewValue = @p0", value))

        UseTestDatabase()
        ' Answer is started first because Recovery waits on its message box, and Answer presses OK
        ' on it from another task.
        Dim done = Answer("OK")
        ' Counting backups beforehand lets the test demand exactly one new backup from this
        ' recovery.
        Dim backups = Directory.GetFiles(".", "C:\temp_mysql\backup\Recovery *").Length
        Call New OProcess().Recovery("recovery.sql")
        Assert.Equal("Recovery Done", done.Result)
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM measuredthyratronvoltage WHERE NewValue = @p0", value))
        Assert.False(File.Exists(Recovery))
        Assert.Equal(backups + 1, Directory.GetFiles(".", "C:\temp_mysql\backup\Recovery *").Length)
    End Sub

    <Fact>
    Public Sub TotalPulseCountAndConnectionTest()
        Dim count = New Random().Next(1, 1000000).ToString()
        Call New QueryBuilder().TotalPulseCount(count)
        Assert.Equal(count, Scalar("SELECT TotalPulseCount FROM uidmachine"))

        Assert.True(New QueryBuilder().TestDBConnection())
        UseTestDatabase("wrong")
        Assert.False(New QueryBuilder().TestDBConnection())
    End Sub

    <Fact>
    Public Sub ImportAppliesANewerScriptOnceAndAsksBeforeRepeating()
        Dim value = Guid.NewGuid().ToString()
        Dim script = "-- 1.0.0.5" & vbLf & "USE gsoctopus;" & vbLf & "SELECT REPEAT('x', 200000);" & vbLf & "INSERT INTO laserguievents (Action, NewValue) VALUES ('Update', '" & value & "');" & vbLf
        My.Computer.Registry.SetValue(Settings, "updatev", "1.0.0.0")
        Dim process As New OProcess
        File.WriteAllText("C:\temp_mysql\update.sql", script)
        Dim done = Answer("OK")
        ' The 60-second Wait makes a stalled import fail the test instead of hanging it.
        Assert.True(Task.Run(Sub() process.importDB("update.sql", True)).Wait(60000))
        Assert.Equal("Update Done", done.Result)
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM laserguievents WHERE NewValue = @p0", value))
        Assert.Equal("1.0.0.5", My.Computer.Registry.GetValue(Settings, "updatev", ""))
        Assert.False(File.Exists("C:\temp_mysql\update.sql"))
        Assert.NotEmpty(Directory.GetFiles(".", "C:\temp_mysql\backup\Update *"))

        File.WriteAllText("C:\temp_mysql\update.sql", script)
        Dim asked = Answer("No")
        process.importDB("update.sql", True)
        Assert.Contains("Force update?", asked.Result)
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM laserguievents WHERE NewValue = @p0", value))
        Assert.True(File.Exists("C:\temp_mysql\update.sql"))

        Dim missing = Answer("OK")
        process.importDB("missing.sql", True)
        ' A missing file is expected to be reported in a message box naming the exception.
        Assert.Contains("FileNotFoundException", missing.Result)
    End Sub

    <Fact>
    Public Sub ExportWritesTheRowsToAGzip()
        Dim value = Guid.NewGuid().ToString()
        Call New QueryBuilder().HighVoltage(value)
        ' The machine number becomes the prefix of the export file name checked below.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\GEMScriptor\Administration", "MachineNumber", "M42")
        Directory.CreateDirectory("export")
        Dim done = Answer("OK")
        Call New OProcess().ExportDB("export", True)
        Assert.StartsWith("Database successfully exported to export\M42_measurement_export_", done.Result)

        ' The path is cut from the message, for example export\M42_measurement_export_…, and is
        ' relative to the working directory.
        Dim exported = done.Result.Substring("Database successfully exported to ".Length)
        Using reader As New StreamReader(New GZipStream(File.OpenRead(exported), CompressionMode.Decompress))
            Assert.Contains(value, reader.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub LoggerAppendsToItsFile()
        Dim message = "logged " & Guid.NewGuid().ToString()
        Logger.GetInstance().Debug(message, 1)
        ' The second argument to Debug appears in brackets before the message.
        Assert.Contains("[1] " & message, File.ReadAllText(Logger.LogFile))
    End Sub
End Class
