''' <summary>
''' Builds SQL insert and update statements for laser readings and events and runs each one through
''' WriteDB. Each insert row carries the pulse count and machine number read from the registry, one
''' timestamp, a version string and a fixed source label. Only caller-supplied values are escaped by
''' SqlText; the registry, time and version values are concatenated as they are. When Exec returns
''' False, most insert methods pass the same text, ending in a semicolon, to bdofile.writeSQL.
''' TotalPulseCount and TestDBConnection only run Exec.
''' </summary>
Public Class QueryBuilder
    ''' <summary>
    ''' Every statement goes through this instance's Exec, and its Boolean result decides whether
    ''' the text is passed to bdofile.
    ''' </summary>
    Public Property WriteDB As New DataBase
    Private Property bdofile As New OFile
#Region "Common Values for the functions"
    Private Function TimeNow() As String
        ' The invariant culture and the fixed 24-hour pattern keep the separators and digits the
        ' same whatever the machine's regional settings are.
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
    Private Function RegTotalPulseCount() As String
        ' GetValue returns Nothing when the key or the value is missing. Concatenated into a
        ' statement, Nothing becomes an empty string, so the column receives ''.
        Return My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\Hardware", "TotalPulseCount", Nothing)
    End Function
    Private Function MachineID() As String
        Return My.Computer.Registry.GetValue("HKEY_CURRENT_USER\GEMScriptor\Administration", "MachineNumber", Nothing)
    End Function
	Private Function Version() As String
        Return "1.0.0.0(" & My.Application.Info.Version.ToString & ")"
    End Function
    Private Function SqlText(value As String) As String
        If value Is Nothing Then Return value
        ' Backslashes are doubled and single quotes are doubled so the value stays inside its
        ' quoted literal. For example, O'Brien\x becomes O''Brien\\x. A Nothing value is returned
        ' unchanged and concatenates as empty.
        Return value.Replace("\", "\\").Replace("'", "''")
    End Function
#End Region
#Region "The Laser Insert Queries"
    Sub TwelveVoltsSupply(value As String)
        Dim strSqlQuery As String
        ' Each reading insert follows this shape: the Action column names the reading, NewValue
        ' holds the escaped caller text, and User holds the fixed source label.
        strSqlQuery = "insert into measured12vsupply (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('Measured12vSupply','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        ' Exec returning False is the only trigger for writing the statement to bdofile. A
        ' successful insert leaves no trace in the file.
        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub
	
    Sub CavityPressure(value As String)
        Dim strSqlQuery As String
        strSqlQuery = "insert into measuredcavitypressure (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('MeasuredCavityPressure','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub

    Sub LaserTemperature(value As String)
        Dim strSqlQuery As String
        strSqlQuery = "insert into measuredlasertemperature (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('MeasuredLaserTemperature','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub

    Sub ThyratronVoltage(value As String)
        Dim strSqlQuery As String
        strSqlQuery = "insert into measuredthyratronvoltage (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('MeasuredThyratronVoltage','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub

#End Region

#Region "The Laser Update Queries"

    Sub TotalPulseCount(value As String)
        Dim strSqlQuery As String
        ' The statement has no WHERE clause, so every row of uidmachine gets the value. The Exec
        ' result is ignored, so a failed update is not written to bdofile.
        strSqlQuery = "UPDATE uidmachine SET TotalPulseCount ='" & SqlText(value) & "'"
        WriteDB.Exec(strSqlQuery)
    End Sub

#End Region

#Region "Laser Events - this is where everything ends"

    Sub LaserGuiEvents(value As String)
        Dim strSqlQuery As String
        ' Apostrophes are removed here before SqlText runs, so they disappear rather than being
        ' doubled. For example, "Operator's reset" is stored as "Operators reset". Backslashes are
        ' still doubled.
        value = value.Replace("'", "")
        strSqlQuery = "insert into laserguievents (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('LaserGuiEvents','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub

    Sub PartialGasReplacement(value As String)
        Dim strSqlQuery As String
        strSqlQuery = "insert into partialgasreplacement (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('PartialGasReplacement','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub

#End Region

#Region "Misc Actions"

    Sub HighVoltage(value As String)
        Dim strSqlQuery As String
        strSqlQuery = "insert into measuredhighvoltage (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('MeasuredHighVoltage','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub

#End Region

#Region "Measured Energy Queries"

    Sub AutoMeasuredEnergy(value As String,detailvalues As String, PgrCount As String, Voltage As String, User As String)
        Dim strSqlQuery As String
        ' One timestamp is captured and reused, so the summary row and the detail row get
        ' identical LogDateTime values.
        Dim vTimeNow as String = TimeNow(),strSqlQueryDetail as String
        ' The User column combines the fixed label with the caller's user. For example, a user of
        ' "op1" gives "Octopus(LaserGUI)/op1".
        strSqlQuery = "insert into measuredenergy (Action, NewValue, ShotsCounts, PgrCount, HighVoltage, LogDateTime, MachineId, SWVersion, User) values ('MeasuredEnergy','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & SqlText(PgrCount) & "','" & SqlText(Voltage) & "','" & vTimeNow & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)/" & SqlText(User) & "')"
        strSqlQueryDetail = "insert into measuredenergyautodetail (NewValue, LogDateTime) values ('" & SqlText(detailvalues) & "','" & vTimeNow & "')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If
        ' The detail insert runs even when the summary insert failed. Each statement is written to
        ' bdofile independently on its own failure.
        If NOT WriteDB.Exec(strSqlQueryDetail) then
            bdofile.writeSQL(strSqlQueryDetail & ";")
        End If
    End Sub
	
    Sub MeasuredEnergy(value As String, PgrCount As String, Voltage As String, User As String)
        Dim strSqlQuery As String
        strSqlQuery = "insert into measuredenergy (Action, NewValue, ShotsCounts, PgrCount, HighVoltage, LogDateTime, MachineId, SWVersion, User) values ('MeasuredEnergy','" & SqlText(value) & "','" & RegTotalPulseCount() & "','" & SqlText(PgrCount) & "','" & SqlText(Voltage) & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)/" & SqlText(User) & "')"

        If NOT WriteDB.Exec(strSqlQuery) then
            bdofile.writeSQL(strSqlQuery & ";")
        End If

    End Sub

#End Region

#Region "DB Test Connection and import Data"

    Public Function TestDBConnection() As Boolean
        Dim vDBRecovery As String
        ' The probe inserts a real event row. A True result therefore means this row was stored.
        ' On failure nothing is written to bdofile, and the caller only sees False.
        vDBRecovery = "insert into laserguievents (Action, NewValue, ShotsCounts, LogDateTime, MachineId, SWVersion, User) values ('LaserGuiEvents','Testing Connection Success, importing DB Recovery File','" & RegTotalPulseCount() & "','" & TimeNow() & "','" & MachineID() & "','" & Version() & "','Octopus(LaserGUI)')"

        Return WriteDB.Exec(vDBRecovery)
    End Function


#End Region

End Class
