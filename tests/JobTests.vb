Imports System.Text.RegularExpressions
Imports EngineStarter

''' <summary>One test a job, each through Form1's own controls against the engine starter stand-in.</summary>
Public Class JobTests
    <Fact>
    Public Sub StartUpSelectsTheDefaultSettingsAndListsThePorts()
        Using rig As New Rig
            ' The form's start-up selections are checked before any click. Button28 (Open) stays
            ' disabled because no port has been picked yet, even though the rig's port is already
            ' in the list.
            Assert.Equal({0, 0, 5, 6, 3}, {rig.Form.ComboBox1.SelectedIndex, rig.Form.ComboBox2.SelectedIndex,
                         rig.Form.ComboBox12.SelectedIndex, rig.Form.ComboBox13.SelectedIndex, rig.Form.ComboBox16.SelectedIndex})
            Assert.Contains(rig.PortName, rig.Form.ComboBox3.Items.Cast(Of String))
            Assert.False(rig.Form.Button28.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub RescanFindsANewPortAndClearsThePick()
        ' With plugged False the socat pair does not exist while Form1 loads, so the first port
        ' list cannot hold PortName. With withDevice False nothing would answer on the far end.
        Using rig As New Rig(withDevice:=False, plugged:=False)
            Assert.DoesNotContain(rig.PortName, rig.Form.ComboBox3.Items.Cast(Of String))
            ' Plug creates the link only now, so the port can appear only after Button1 rescans.
            rig.Plug()
            rig.Form.Button1.PerformClick()
            Assert.Contains(rig.PortName, rig.Form.ComboBox3.Items.Cast(Of String))
            rig.Form.ComboBox3.SelectedItem = rig.PortName
            Assert.True(rig.Form.Button28.Enabled)
            ' A second rescan clears the pick even though the port still exists, and with nothing
            ' picked Open is disabled again.
            rig.Form.Button1.PerformClick()
            Assert.Null(rig.Form.ComboBox3.SelectedItem)
            Assert.False(rig.Form.Button28.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OpenAndCloseTheConnection()
        Using rig As New Rig
            ' Connect returns only once Button3 is enabled, so the form is already in its
            ' connected state here.
            rig.Connect()
            Assert.Equal("Connected on " & rig.PortName & ".", rig.Form.ToolStripStatusLabel1.Text)
            Assert.Equal("Close", rig.Form.Button28.Text)
            Assert.False(rig.Form.ComboBox3.Enabled)
            rig.Form.Button28.PerformClick()
            Assert.Equal("Disconnected.", rig.Form.ToolStripStatusLabel1.Text)
            Assert.Equal("Open", rig.Form.Button28.Text)
            Assert.False(rig.Form.SerialPort1.IsOpen)
            ' Button3 (the firmware version query) is enabled only while connected.
            Assert.False(rig.Form.Button3.Enabled)
        End Using
        ' Without a device thread nothing answers on the far end, so opening fails with a single
        ' message box and the port stays closed.
        Using rig As New Rig(withDevice:=False)
            rig.Form.ComboBox3.SelectedItem = rig.PortName
            rig.Form.Button28.PerformClick()
            Assert.StartsWith("Communications Error" & vbLf & "Could not establish connection", rig.Messages.Single)
            Assert.Equal("Not connected.", rig.Form.ToolStripStatusLabel1.Text)
            Assert.False(rig.Form.SerialPort1.IsOpen)
        End Using
        Using rig As New Rig
            rig.Connect()
            ' Killing socat while both ends are open breaks the form's port. The error arrives
            ' later, so the test pumps until the message box has been answered.
            rig.Unplug()
            rig.Pump(Function() rig.Messages.Count > 0)
            Assert.StartsWith("Communications Error" & vbLf & rig.PortName & " has become invalid", rig.Messages.Single)
            Assert.Equal("Serial communications error.", rig.Form.ToolStripStatusLabel1.Text)
            Assert.False(rig.Form.SerialPort1.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub LiveMeasurementsAndStatusBits()
        Using rig As New Rig
            ' Values set before Connect are carried by the very first measurements.
            rig.Device.BatteryVoltage = 17
            rig.Device.FetTemperature = 100
            rig.Connect()
            ' The group boxes show their status byte in hex. 90 is bits 7 and 4, so GroupBox10's
            ' controls at indexes 4 and 7 are enabled. 18 is bits 3 and 4, so GroupBox9's controls
            ' at indexes 3 and 4 are enabled.
            rig.Pump(Function() rig.Form.Label18.Text = "17.0 V" AndAlso rig.Form.GroupBox10.Text = "Byte value: 90")
            Assert.Equal({"0 RPM", "0.0 %", "0 Amps", "100 °C"}, {rig.Form.Label15.Text, rig.Form.Label16.Text, rig.Form.Label17.Text, rig.Form.Label36.Text})
            Assert.Equal(Color.Red, rig.Form.Label18.BackColor)
            Assert.Equal(Color.Red, rig.Form.Label36.BackColor)
            Assert.Equal("Byte value: 18", rig.Form.GroupBox9.Text)
            Assert.Equal({False, False, False, True, True, False, False, False}, rig.Form.GroupBox9.Controls.Cast(Of Control).Select(Function(c) c.Enabled))
            Assert.Equal({False, False, False, False, True, False, False, True}, rig.Form.GroupBox10.Controls.Cast(Of Control).Select(Function(c) c.Enabled))
            ' The start controls are usable while the engine is still.
            Assert.True(rig.Form.GroupBox6.Enabled AndAlso rig.Form.GroupBox7.Enabled AndAlso rig.Form.Button6.Enabled)
            ' Dropping to 12.5 V and -10 °C clears both red backgrounds and turns the status byte
            ' from 90 to 00.
            rig.Device.BatteryVoltage = 12.5
            rig.Device.FetTemperature = -10
            rig.Pump(Function() rig.Form.Label36.Text = "-10 °C" AndAlso rig.Form.GroupBox10.Text = "Byte value: 00")
            Assert.NotEqual(Color.Red, rig.Form.Label18.BackColor)
            Assert.NotEqual(Color.Red, rig.Form.Label36.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub ChartRangeModes()
        Using rig As New Rig
            rig.Connect()
            Dim speed = rig.Form.Chart1.Series("Speed [RPM]").Points
            ' Continuous: a point a measurement in every series, the newest 301 kept.
            rig.Pump(Function() speed.Count >= 301, 15)
            ' After a further 0.3 s the count is still 301, so the window drops old points rather
            ' than growing.
            rig.Wait(0.3)
            Assert.All(rig.Form.Chart1.Series, Sub(s) Assert.Equal(301, s.Points.Count))
            ' 301 points spaced 1/30 s apart span 300 intervals, exactly 10 s. The comparison is
            ' to six decimal places.
            Assert.Equal(1 / 30, speed(300).XValue - speed(299).XValue, 6)
            ' Start / stop: nothing is added while the engine is still; an overlaid run starts at 0
            ' after a gap.
            rig.Form.RadioButton4.Checked = True
            ' CheckBox1 (overlay) becomes usable once RadioButton4 selects start/stop mode.
            Assert.True(rig.Form.CheckBox1.Enabled)
            rig.Form.CheckBox1.Checked = True
            rig.Wait(0.3)
            ' Keeping the last point object and comparing by reference after 0.3 s shows that no
            ' point was added while the engine is still.
            Dim last As Object = speed.Last
            rig.Wait(0.3)
            Assert.Same(last, speed.Last)
            rig.Form.Button6.PerformClick()
            ' The run inserts an empty point as a gap and restarts X at 0. Waiting until X passes
            ' 0.2 makes sure points of the new run follow the gap.
            rig.Pump(Function() speed.Any(Function(p) p.IsEmpty) AndAlso speed.Last.XValue > 0.2)
            Dim gap As Integer = speed.ToList.FindIndex(Function(p) p.IsEmpty)
            ' Both the gap point and the first point of the new run sit at X = 0, so the runs
            ' overlay from the same origin.
            Assert.Equal(0, speed(gap).XValue)
            Assert.Equal(0, speed(gap + 1).XValue)
            ' After stopping, the test waits until Button6 is enabled again and lets 0.2 s pass
            ' before checking that adding has stopped.
            rig.Form.Button7.PerformClick()
            rig.Pump(Function() rig.Form.Button6.Enabled)
            rig.Wait(0.2)
            last = speed.Last
            rig.Wait(0.3)
            Assert.Same(last, speed.Last)
            ' Without overlay a new run clears the chart.
            rig.Form.CheckBox1.Checked = False
            rig.Form.Button6.PerformClick()
            ' Fewer than 100 points starting at X = 0 show that the old run's points are gone, not
            ' overlaid.
            rig.Pump(Function() speed.Count > 0 AndAlso speed.Count < 100 AndAlso speed(0).XValue = 0)
            Assert.DoesNotContain(speed, Function(p) p.IsEmpty)
        End Using
    End Sub

    <Fact>
    Public Sub LoggingToCsv()
        ' A fresh GUID name keeps runs from reading each other's file.
        Dim csv As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".csv")
        Using rig As New Rig
            rig.Connect()
            ' The save dialog is modal, so its answer is set before the click and the rig's timer
            ' fills it in.
            rig.AnswerFile(rig.Form.SaveFileDialog1, csv)
            rig.Form.Button12.PerformClick()
            Assert.Equal("Stop logging", rig.Form.Button12.Text)
            rig.Wait(0.5)
            rig.Form.Button12.PerformClick()
            Assert.Equal("Logging stopped", rig.Form.ToolStripStatusLabel1.Text)
        End Using
        ' The file is read only after the rig has been disposed.
        Dim lines As String() = File.ReadAllLines(csv)
        File.Delete(csv)
        Assert.Equal("Time [S],Speed [RPM],PWM duty cycle [%],Current [A],Battery voltage [V],FET temperature [C]", lines(0))
        ' The first row is time 0.000 with the device's idle readings, and every later row repeats
        ' those readings.
        Assert.Equal("0.000,0,0.0,0,12.5,25", lines(1))
        ' 0.033 is 1/30 s to three places, the same spacing the chart shows.
        Assert.StartsWith("0.033,", lines(2))
        ' Half a second at 30 rows per second gives about 15 rows, comfortably more than 10.
        Assert.True(lines.Length > 10)
        Assert.All(lines.Skip(1), Sub(line) Assert.EndsWith(",0,0.0,0,12.5,25", line))
    End Sub

    <Fact>
    Public Sub FirmwareVersionAndSerialNumber()
        Using rig As New Rig
            ' &H20A splits into high byte 2 and low byte &H0A = 10, which the form shows as
            ' "2.10".
            rig.Device.FirmwareVersion = &H20A
            rig.Device.SerialNumber = 4321
            rig.Connect()
            rig.Form.Button3.PerformClick()
            rig.Pump(Function() rig.Form.ToolStripStatusLabel1.Text = "Firmware version: 2.10")
            rig.Form.Button4.PerformClick()
            ' 4321 is padded to five digits.
            rig.Pump(Function() rig.Form.ToolStripStatusLabel1.Text = "Serial number: 04321")
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareUpdate()
        ' GetTempFileName creates an empty file for the device to write the received image into.
        Dim image As String = Path.GetTempFileName()
        Using rig As New Rig
            rig.Device.ImageFile = image
            rig.Connect()
            ' With Answer set to Yes, every message box the form shows returns Yes.
            rig.Answer = DialogResult.Yes
            Dim firmware As Byte() = Nothing
            rig.AnswerFile(rig.Form.OpenFileDialog1, HexFile(True, True, firmware))
            rig.Form.Button2.PerformClick()
            Assert.Equal("Firmware updated.", rig.Form.ToolStripStatusLabel1.Text)
            ' The device stored exactly the 256 bytes that HexFile generated.
            Assert.Equal(firmware, File.ReadAllBytes(image))
            ' A spoiled checksum makes the form reject the file before sending anything.
            rig.AnswerFile(rig.Form.OpenFileDialog1, HexFile(False, True, firmware))
            rig.Form.Button2.PerformClick()
            Assert.Equal("File Error" & vbLf & "Hex file corrupt.", rig.Messages.Last)
            ' A valid file whose description is "Another device" is refused as meant for a
            ' different device.
            rig.AnswerFile(rig.Form.OpenFileDialog1, HexFile(True, False, firmware))
            rig.Form.Button2.PerformClick()
            Assert.EndsWith("Wrong hex file for this device.", rig.Messages.Last)
            ' The device runs its application again after the update.
            rig.Pump(Function() rig.Form.Label15.Text = "0 RPM" AndAlso rig.Device.Streaming)
        End Using
        File.Delete(image)
    End Sub

    ''' <summary>
    ''' Writes an Intel HEX file of 256 bytes at &amp;H400 holding the marker and a description, the
    ''' device's own or another's; valid = False spoils a checksum. The marker and the description's
    ''' start are read from Form1.Commands.vb, where Button2_Click looks for them.
    ''' </summary>
    Friend Shared Function HexFile(valid As Boolean, forThisDevice As Boolean, ByRef firmware As Byte()) As String
        ' The path climbs four folders from the test output directory to the program's source.
        Dim source As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/Form1.Commands.vb"))
        ' The marker is the string literal Button2_Click passes to InStr on fw.
        Dim marker As String = Regex.Match(source, "InStr\(fw, ""([^""]+)""").Groups(1).Value
        Dim description As String = If(forThisDevice, Regex.Match(source, "s\.StartsWith\(""([^""]+)""").Groups(1).Value, "Another device")
        ' Filler byte i is i*7 mod 256; for example, byte 40 is 280 And 255 = 24. The signature
        ' then overwrites the start.
        firmware = New Byte(255) {}
        For i As Integer = 0 To 255
            firmware(i) = CByte((i * 7) And 255)
        Next
        ' The signature ends in a NUL, so the description is terminated inside the image.
        Dim signature As Byte() = System.Text.Encoding.ASCII.GetBytes(marker & ": " & description & " 1.0" & vbNullChar)
        Array.Copy(signature, firmware, signature.Length)
        Dim lines As New List(Of String)
        For address As Integer = 0 To 255 Step 16
            ' Each data record holds a count of 16, the address high byte (always 4, since &H400 +
            ' address stays below &H500), the low byte, and type 0. For example, address 32 gives
            ' 04 20.
            Dim record As Byte() = New Byte() {16, CByte((&H400 + address) >> 8), CByte(address And 255), 0}.Concat(firmware.Skip(address).Take(16)).ToArray
            ' The checksum makes all record bytes plus itself sum to 0 mod 256. And 255 turns 256
            ' into 0 when the sum is already a multiple of 256.
            Dim checksum As Integer = (256 - record.Sum(Function(b) CInt(b))) And 255
            ' Only the ninth record (address 128) is off by one, so the rest of the file stays
            ' well formed.
            If Not valid AndAlso address = 128 Then checksum = (checksum + 1) And 255
            lines.Add(":" & String.Concat(record.Select(Function(b) b.ToString("X2"))) & checksum.ToString("X2"))
        Next
        ' This is the Intel HEX end-of-file record.
        lines.Add(":00000001FF")
        ' The name is fixed, so each call overwrites the previous file, and RuleTests reuses it.
        Dim name As String = Path.Combine(Path.GetTempPath(), "engine-starter-test.hex")
        File.WriteAllLines(name, lines)
        Return name
    End Function

    <Fact>
    Public Sub StartAndStopTheEngineAndHallTests()
        Using rig As New Rig
            rig.Connect()
            ' Button6 becomes enabled only once the connected form allows a start.
            rig.Pump(Function() rig.Form.Button6.Enabled)
            rig.Form.Button6.PerformClick()
            Assert.Equal("Starting the engine.", rig.Form.ToolStripStatusLabel1.Text)
            rig.Pump(Function() rig.Form.Label15.Text <> "0 RPM")
            ' The Hall test button is disabled while the engine runs.
            Assert.False(rig.Form.Button14.Enabled)
            rig.Form.Button7.PerformClick()
            Assert.Equal("Engine starter de-activated.", rig.Form.ToolStripStatusLabel1.Text)
            rig.Pump(Function() rig.Form.Label15.Text = "0 RPM" AndAlso rig.Form.Button6.Enabled)
            ' Each Hall test button is paired with its letter; A, B and C map to sensor 0, 1 and
            ' 2.
            For Each test In {(rig.Form.Button14, "A"), (rig.Form.Button15, "B"), (rig.Form.Button16, "C")}
                test.Item1.PerformClick()
                Assert.Equal("Check that Hall " & test.Item2 & " LED is on.  Click stop to end test.", rig.Form.ToolStripStatusLabel1.Text)
                ' A Hall test runs at a fixed 5.0 % duty cycle, which shows the test has reached
                ' the device.
                rig.Pump(Function() rig.Form.Label16.Text = "5.0 %")
                Assert.Equal(Asc(test.Item2) - Asc("A"), rig.Device.HallSensor)
                rig.Form.Button7.PerformClick()
                rig.Pump(Function() rig.Form.Label16.Text = "0.0 %" AndAlso rig.Form.Button6.Enabled)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub EngineStartingSettingsWriteAndRead()
        Using rig As New Rig
            rig.Connect()
            Dim f = rig.Form
            ' The values written are checked byte by byte after the click.
            f.NumericUpDown10.Value = 2.5D : f.NumericUpDown11.Value = 5000 : f.ComboBox12.SelectedIndex = 2 : f.ComboBox13.SelectedIndex = 4
            f.NumericUpDown14.Value = 7 : f.NumericUpDown15.Value = 200 : f.CheckBox30.Checked = True : f.CheckBox33.Checked = True
            f.ComboBox16.SelectedIndex = 1
            f.Button8.PerformClick()
            rig.Pump(Function() f.ToolStripStatusLabel1.Text = "Engine starting settings written.")
            ' 2.5 becomes 75 (×30) and 5000 becomes 50 (÷100). Index 2 gives 2 and index 4 gives
            ' 10. 7 and 200 go as they are. CheckBox30 and CheckBox33 together give &H90, and
            ' index 1 gives 1.
            Assert.Equal(New Byte() {75, 50, 2, 10, 7, 200, &H90, 1}, rig.Device.StartingSettings)
            ' Overwriting the device's bytes directly makes the read show what the device holds,
            ' not what the form kept.
            Array.Copy(New Byte() {90, 255, 4, 8, 9, 10, &H60, 2}, rig.Device.StartingSettings, 8)
            f.Button5.PerformClick()
            rig.Pump(Function() f.ToolStripStatusLabel1.Text = "Engine starting settings read.")
            ' 90 ÷ 30 = 3 and 255 × 100 = 25500. Byte 8 selects index 3. &H60 checks only
            ' CheckBox31 and CheckBox32.
            Assert.Equal(New Object() {3D, 25500D, 4, 3, 9D, 10D, False, True, True, False, 2},
                         {f.NumericUpDown10.Value, f.NumericUpDown11.Value, f.ComboBox12.SelectedIndex, f.ComboBox13.SelectedIndex,
                          f.NumericUpDown14.Value, f.NumericUpDown15.Value, f.CheckBox30.Checked, f.CheckBox31.Checked,
                          f.CheckBox32.Checked, f.CheckBox33.Checked, f.ComboBox16.SelectedIndex})
        End Using
    End Sub

    <Fact>
    Public Sub CommunicationsSettingsWriteAndRead()
        Using rig As New Rig
            rig.Connect()
            Dim f = rig.Form
            f.ComboBox2.SelectedIndex = 5 : f.ComboBox1.SelectedIndex = 2
            f.NumericUpDown4.Value = 1 : f.NumericUpDown3.Value = 2 : f.NumericUpDown2.Value = 3 : f.NumericUpDown1.Value = 4
            f.Button9.PerformClick()
            rig.Pump(Function() f.ToolStripStatusLabel1.Text = "Communications settings written.")
            ' Index 5 goes as 5 and index 2 as 3. The third byte is 255. NumericUpDown4 to
            ' NumericUpDown1 follow in that order.
            Assert.Equal(New Byte() {5, 3, 255, 1, 2, 3, 4}, rig.Device.CommunicationsSettings)
            ' On read, byte 6 selects index 6 and byte 7 selects index 3. The third byte is left
            ' at 255.
            Array.Copy(New Byte() {6, 7, 255, 9, 8, 7, 6}, rig.Device.CommunicationsSettings, 7)
            f.Button10.PerformClick()
            rig.Pump(Function() f.ToolStripStatusLabel1.Text = "Communications settings read.")
            Assert.Equal(New Object() {6, 3, 9D, 8D, 7D, 6D}, {f.ComboBox2.SelectedIndex, f.ComboBox1.SelectedIndex, f.NumericUpDown4.Value,
                                                            f.NumericUpDown3.Value, f.NumericUpDown2.Value, f.NumericUpDown1.Value})
        End Using
    End Sub

    <Fact>
    Public Sub StatisticsReadAfterRunsAndCleared()
        Using rig As New Rig
            rig.Connect()
            Dim f = rig.Form
            rig.Pump(Function() f.Button6.Enabled)
            f.Button6.PerformClick()
            ' The first run is left to finish by itself, so the timeout is 6 s.
            rig.Pump(Function() rig.Device.SuccessfulRuns = 1, 6)
            rig.Pump(Function() f.Button6.Enabled)
            f.Button6.PerformClick()
            ' The second run is stopped once speed shows, making it the run terminated by stop.
            rig.Pump(Function() f.Label15.Text <> "0 RPM")
            f.Button7.PerformClick()
            rig.Pump(Function() f.Button6.Enabled)
            f.Button11.PerformClick()
            rig.Pump(Function() f.ToolStripStatusLabel1.Text = "Statistics read.")
            ' Two runs with one success give "1 (50.0 %)", and the last run's ending reads as the
            ' stop command.
            Assert.Equal({"2", "1", "Terminated by stop command", "2", "1 (50.0 %)", "3000 ms"},
                         {f.Label44.Text, f.Label64.Text, f.Label66.Text, f.Label72.Text, f.Label82.Text, f.Label84.Text})
            ' Button13 clears the statistics. Label72 is waited on, and the other labels are then
            ' checked as zeroed or blank.
            f.Button13.PerformClick()
            rig.Pump(Function() f.Label72.Text = "0")
            Assert.Equal({"0", "0", "", "0", ""}, {f.Label44.Text, f.Label64.Text, f.Label66.Text, f.Label82.Text, f.Label84.Text})
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsTheUpdatesAndClosesThePort()
        Using rig As New Rig
            rig.Connect()
            rig.Pump(Function() rig.Device.Streaming)
            ' Closing the form shuts its port at once. The device notices the end of streaming
            ' only later, hence the pump.
            rig.Form.Close()
            Assert.False(rig.Form.SerialPort1.IsOpen)
            rig.Pump(Function() Not rig.Device.Streaming)
        End Using
    End Sub
End Class
