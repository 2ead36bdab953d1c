' A Windows Forms front end for an engine starter on a serial port. It opens the port with a
' handshake, then polls the device on Timer1 and parses the framed replies. The replies update
' labels, setting controls, a live chart and an optional CSV log, and XmodemSend uploads firmware
' in 128-byte blocks. SerialPort1 is shared by every method, and the receive buffer persists
' inside ParseRxData between calls. Button28's caption records whether the port is open.
' OpenSerialPort must get a parsed reply before SetUIEnables(True) starts Timer1, and
' CloseSerialPort stops it again.
Imports System.Windows.Forms.DataVisualization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Sets defaults before any port is opened: threads created later take the invariant culture
    ''' unless they set their own, fixed starting selections are made for the setting combo boxes,
    ''' and ComboBox3 is filled with the port names present now; Button1_Click refreshes that list.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Globalization.CultureInfo.DefaultThreadCurrentCulture = Globalization.CultureInfo.InvariantCulture
        Globalization.CultureInfo.DefaultThreadCurrentUICulture = Globalization.CultureInfo.InvariantCulture

        ComboBox1.SelectedIndex = 0
        ComboBox2.SelectedIndex = 0
        ComboBox12.SelectedIndex = 5
        ComboBox13.SelectedIndex = 6
        ComboBox16.SelectedIndex = 3
        ComboBox3.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames())
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As EventArgs) Handles MyBase.FormClosed
        ' An empty message clears the status bar; the closing request goes out only if the port is
        ' still open.
        CloseSerialPort("")
    End Sub

    ''' <summary>
    ''' ParamArray lets callers such as Timer1_Tick list packet bytes inline. Any write exception
    ''' closes the port through InvalidSerialPort and returns False, so a caller can skip the rest
    ''' of a multi-write sequence.
    ''' </summary>
    Private Function WriteBytes(ParamArray TxData() As Byte) As Boolean
        Try
            SerialPort1.Write(TxData, 0, TxData.Length)
        Catch ex As Exception
            InvalidSerialPort()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the form to its disconnected state. SetUIEnables(False) also stops Timer1, so no
    ''' polling runs against a closed port, and Button28 goes back to "Open", which Button28_Click
    ''' reads to choose between opening and closing.
    ''' </summary>
    Private Sub CloseSerialPort(message As String)
        SetUIEnables(False)
        GroupBox8.Enabled = False
        Button28.Text = "Open"
        Button1.Enabled = True
        ComboBox3.Enabled = True
        If SerialPort1.IsOpen Then
            ' Sent while the port is still open, in the same framing as the requests in
            ' Timer1_Tick but with no data bytes. A line that has failed is closed all the same.
            Dim TxBuf As Byte() = {ConfigCmd.StartByte, ConfigCmd.Get_Status_Registers, 0, ConfigCmd.StartByte, ConfigCmd.Get_Measurements, 0}
            Try
                SerialPort1.Write(TxBuf, 0, TxBuf.Length)
            Catch ex As Exception
            End Try
            SerialPort1.Close()
        End If
        ToolStripStatusLabel1.Text = message
    End Sub

    Private Sub Button28_Click(sender As Object, e As EventArgs) Handles Button28.Click
        ' The caption is the connection state; OpenSerialPort changes it to "Close" only after the
        ' device answers the handshake.
        If Button28.Text.StartsWith("Open") Then
            OpenSerialPort()
        Else
            CloseSerialPort("Disconnected.")
        End If
    End Sub

    ''' <summary>
    ''' ApplicationFlag switches the controls that need the running device firmware, together with
    ''' Timer1 and so the polling in Timer1_Tick. Both warning labels are reset first so a red
    ''' highlight set by ParseRxData does not survive a disconnect.
    ''' </summary>
    Private Sub SetUIEnables(ApplicationFlag As Boolean)
        WarningColour(False, Label18)
        WarningColour(False, Label36)
        Button3.Enabled = ApplicationFlag
        Button4.Enabled = ApplicationFlag
        Button5.Enabled = ApplicationFlag
        Button8.Enabled = ApplicationFlag
        Button10.Enabled = ApplicationFlag
        Button9.Enabled = ApplicationFlag
        Button11.Enabled = ApplicationFlag
        Button13.Enabled = ApplicationFlag
        GroupBox3.Enabled = ApplicationFlag
        Panel1.Enabled = ApplicationFlag
        Panel2.Enabled = ApplicationFlag
        GroupBox2.Enabled = ApplicationFlag
        Button12.Enabled = ApplicationFlag
        Timer1.Enabled = ApplicationFlag
    End Sub

    ''' <summary>
    ''' Handshake in order: send Reset, wait for an Xmodem.C byte, answer with a single EOT, then
    ''' request the status registers and wait for a parsed reply. Any exception on the way,
    ''' including a failed Open, goes to InvalidSerialPort.
    ''' </summary>
    Private Sub OpenSerialPort()
        Try
            SerialPort1.PortName = ComboBox3.SelectedItem.ToString
            SerialPort1.Open()
            ' Reset packet: start byte, command, zero data length.
            Dim TxBuf As Byte() = {ConfigCmd.StartByte, ConfigCmd.Reset, 0}
            SerialPort1.Write(TxBuf, 0, TxBuf.Length)

            Dim time As Date = Now
            ' Bytes other than Xmodem.C are consumed and dropped while waiting, for 1.5 s at most.
            Do While ((SerialPort1.BytesToRead <= 0) OrElse (SerialPort1.ReadByte <> Xmodem.C))
                If (Now.Subtract(time) > TimeSpan.FromMilliseconds(1500)) Then
                    MessageBox.Show("Could not establish connection with Engine Starter." & vbCrLf & vbCrLf & "Make sure that an Engine Starter is connected to " & SerialPort1.PortName & ", and that it is turned on.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    CloseSerialPort("Not connected.")
                    Exit Sub
                End If
            Loop

            ' Only the first byte of TxBuf is sent here; the array is reused for the next request.
            TxBuf(0) = Xmodem.EOT
            SerialPort1.Write(TxBuf, 0, 1)
            ComboBox3.Enabled = False
            Button1.Enabled = False

            Button28.Text = "Close"
            GroupBox8.Enabled = True
            ToolStripStatusLabel1.Text = "Connected on " & SerialPort1.PortName & "."

            ' The reply to this request is what the loop below waits for; ParseRxData returns True
            ' once any complete reply packet has been consumed.
            TxBuf(0) = ConfigCmd.StartByte
            TxBuf(1) = ConfigCmd.Get_Status_Registers
            TxBuf(2) = 0
            SerialPort1.Write(TxBuf, 0, 3)

            time = Now
            ' If nothing is parsed within 500 ms the sub exits with the port open and Button28
            ' showing "Close", but SetUIEnables(True) is not called: Timer1 stays off and the
            ' controls it handles stay disabled, while GroupBox8 is already enabled.
            Do While Not ParseRxData()
                If (Now.Subtract(time) > TimeSpan.FromMilliseconds(500)) Then
                    MessageBox.Show("Application code not running." & vbCrLf & vbCrLf & "Please update the firmware.", "Firmware Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If
            Loop

            ' Reached only after a reply was parsed; this enables the application controls and
            ' starts Timer1 polling.
            SetUIEnables(True)
        Catch ex As Exception
            InvalidSerialPort()
        End Try
    End Sub

    Private Sub InvalidSerialPort()
        ' Closing first means the port and UI are already reset while the message box is shown.
        CloseSerialPort("Serial communications error.")
        MessageBox.Show(SerialPort1.PortName & " has become invalid for some reason." & vbCrLf & vbCrLf & "Check your connections, rescan for available ports, and try to open the serial port again.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' Button28 can open a port only while a port name is selected, which keeps
    ''' ComboBox3.SelectedItem.ToString in OpenSerialPort from running on Nothing.
    ''' </summary>
    Private Sub ComboBox3_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox3.SelectedIndexChanged
        If (ComboBox3.SelectedItem Is Nothing) Then
            Button28.Enabled = False
        Else
            Button28.Enabled = True
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' If a port was selected, clearing the selection raises SelectedIndexChanged, which
        ' disables Button28 until a port from the new list is picked.
        ComboBox3.SelectedItem = Nothing
        ComboBox3.Items.Clear()
        ComboBox3.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames())
    End Sub

    ''' <summary>
    ''' Assigning a value outside Minimum to Maximum to NumericUpDown.Value throws, so device values
    ''' are clamped first; for example 300 with a Maximum of 255 sets 255.
    ''' </summary>
    Private Sub RangeCheckNumericUpDown(Value As Decimal, nud As NumericUpDown)
        If (Value > nud.Maximum) Then
            nud.Value = nud.Maximum
        ElseIf (Value < nud.Minimum) Then
            nud.Value = nud.Minimum
        Else
            nud.Value = Value
        End If
    End Sub

    ''' <summary>
    ''' Same clamping for a combo box index: with 4 items, 9 becomes 3 and -1 becomes 0.
    ''' </summary>
    Private Sub RangeCheckComboBox(Value As Integer, cb As ComboBox)
        If (Value > (cb.Items.Count - 1)) Then
            cb.SelectedIndex = cb.Items.Count - 1
        ElseIf (Value < 0) Then
            cb.SelectedIndex = 0
        Else
            cb.SelectedIndex = Value
        End If
    End Sub

    ''' <summary>
    ''' Callers pass masked status bits, which convert to True when any masked bit is set; True
    ''' paints the label white on red, and False restores the normal colours.
    ''' </summary>
    Private Sub WarningColour(OutOfRange As Boolean, labelControl As Control)
        If OutOfRange Then
            labelControl.ForeColor = Color.White
            labelControl.BackColor = Color.Red
        Else
            labelControl.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
            labelControl.BackColor = Color.FromKnownColor(KnownColor.Transparent)
        End If
    End Sub

    ''' <summary>
    ''' Drains the port into a buffer kept between calls, then walks it for packets framed as start
    ''' byte, command byte, data length and that many data bytes. Replies have bit 7 set in the
    ''' command byte, and the low seven bits pick the handler. Bytes of an incomplete packet stay
    ''' buffered for the next call. Returns True if at least one reply packet was consumed, which
    ''' OpenSerialPort and Timer1_Tick use to detect a responding device.
    ''' </summary>
    Private Function ParseRxData() As Boolean
        ' Static locals keep their values across calls: rxbuf holds unparsed bytes, logsequence
        ' counts rows of the current CSV log, samplenumber counts chart points since the chart
        ' last restarted, and ChartOn records whether points are being added.
        Static rxbuf As Byte() = {}
        Static logsequence As Double = 0
        Static samplenumber As Double = 0
        Static ChartOn As Boolean = False

        Try
            Dim numrx As Integer = SerialPort1.BytesToRead

            ' With no new bytes the function returns before parsing, so bytes left in rxbuf are
            ' not examined again until more data arrives.
            If numrx = 0 Then Return False

            Dim offset As Integer = rxbuf.Length
            ' The buffer grows by the bytes reported available and is then trimmed to the count
            ' Read actually returned, which can be fewer.
            ReDim Preserve rxbuf(offset + numrx - 1)
            numrx = SerialPort1.Read(rxbuf, offset, numrx)
            ReDim Preserve rxbuf(offset + numrx - 1)
        Catch ex As Exception
            ' On a read failure the port is closed, buffered bytes are dropped, an active log file
            ' is closed and the chart state is cleared, so the next connection starts fresh.
            InvalidSerialPort()
            ReDim rxbuf(-1)
            If Button12.Text.StartsWith("Stop") Then
                csvfile.Close()
                Button12.Text = "Start logging"
            End If
            ChartOn = False
            Return False
        End Try

        ' idx walks rxbuf, and rxbufrem counts the bytes from idx to the end. RPM through FETTemp
        ' hold the latest measurement packet for the chart and log block below.
        Dim idx As Integer = 0
        Dim rxbufrem As Integer = rxbuf.Length
        Dim PacketsParsed As Boolean = False
        Dim ChartEnabled As Boolean = False

        Dim RPM As Integer = 0
        Dim Duty As Double = 0
        Dim Current As Integer = 0
        Dim Voltage As Double = 0
        Dim FETTemp As Integer = 0
        Do
            ' Other bytes are skipped one at a time, which resynchronises after noise.
            If rxbuf(idx) = ConfigCmd.StartByte Then
                ' Need a byte with bit#7 set for the packet number, then an optional data length indicator
                If (rxbufrem < 3) Then Exit Do
                ' A packet is 3 + datalen bytes; if fewer remain the loop stops, and the bytes
                ' from idx on are kept for the next call.
                Dim datalen As Integer = rxbuf(idx + 2)
                If (rxbufrem < 3 + datalen) Then Exit Do

                Dim RxCommand As Integer = rxbuf(idx + 1)
                ' A command without bit 7 is not a reply; only the start byte is skipped, so the
                ' search resumes at the next byte.
                If (RxCommand And &H80) = 0 Then
                    idx = idx + 1
                Else
                    ' Data starts at idx + 3, so each case checks datalen before reading. A reply
                    ' with an unlisted command still counts as parsed and is skipped by its
                    ' length.
                    Select Case RxCommand And &H7F
                        Case ConfigCmd.Get_Status_Registers
                            ' Receive supply and I/O judgement
                            If datalen >= 4 Then
                                ' A copy is taken because the label loop below shifts these bytes.
                                Dim sioj As Byte() = {rxbuf(idx + 3), rxbuf(idx + 4), rxbuf(idx + 5), rxbuf(idx + 6)}

                                ' Manual drive controls
                                GroupBox6.Enabled = sioj(0) And 16
                                ' Bit 4 of the first byte enables the two group boxes and bit 3
                                ' the four buttons; a nonzero masked value converts to True.
                                GroupBox7.Enabled = sioj(0) And 16
                                Button6.Enabled = sioj(0) And 8
                                Button14.Enabled = sioj(0) And 8
                                Button15.Enabled = sioj(0) And 8
                                Button16.Enabled = sioj(0) And 8

                                ' Status label warnings
                                WarningColour(sioj(1) And 24, Label18)
                                ' Bits 3 and 4 of the second byte flag Label18, which shows
                                ' voltage; bit 7 flags Label36, which shows FET temperature.
                                WarningColour(sioj(1) And 128, Label36)

                                ' Status bytes
                                Dim c As Integer = 0
                                ' Each group box in Panel1 shows one status byte in hex, and its
                                ' labels take that byte's bits from the least significant up, in
                                ' gb.Controls order; for example 0x05 enables the first and third
                                ' labels.
                                For Each gb As GroupBox In Panel1.Controls.OfType(Of GroupBox)
                                    gb.Text = "Byte value: " & sioj(c).ToString("X2")
                                    For Each lbl As Label In gb.Controls
                                        lbl.Enabled = sioj(c) And 1
                                        sioj(c) >>= 1
                                    Next
                                    c += 1
                                Next
                            End If
                        Case ConfigCmd.Get_Measurements
                            ' Status update
                            If datalen >= 7 Then
                                ' Little-endian words: bytes E8 03 give 1000 RPM, and duty bytes
                                ' F4 01 give 500 / 10 = 50.0 %. Voltage is in quarter volts, so 50
                                ' gives 12.5 V.
                                RPM = rxbuf(idx + 3) + (CInt(rxbuf(idx + 4)) << 8)
                                Duty = (rxbuf(idx + 5) + (CInt(rxbuf(idx + 6)) << 8)) / 10
                                Current = rxbuf(idx + 7)
                                Voltage = rxbuf(idx + 8) / 4
                                FETTemp = rxbuf(idx + 9)
                                ' Sign extension of the temperature byte: 246 has bit 7 set, so it
                                ' becomes 246 - 256 = -10 °C; values up to 127 are unchanged.
                                FETTemp = FETTemp - ((FETTemp And 128) << 1)

                                Label15.Text = RPM.ToString("0") & " RPM"
                                Label16.Text = Duty.ToString("0.0") & " %"
                                Label17.Text = Current.ToString("0") & " Amps"
                                Label18.Text = Voltage.ToString("0.0") & " V"
                                Label36.Text = FETTemp.ToString("0") & " °C"
                                ' Marks this packet for the chart and log block below, which runs
                                ' once per measurement packet.
                                ChartEnabled = True
                            End If
                        Case ConfigCmd.Get_Firmware_Version
                            ' Firmware version
                            If datalen >= 2 Then
                                ' The second data byte is the major part and the first the minor,
                                ' padded to two digits: bytes 05 02 show 2.05.
                                ToolStripStatusLabel1.Text = "Firmware version: " & rxbuf(idx + 4).ToString & "." & rxbuf(idx + 3).ToString("00")
                            Else
                                ToolStripStatusLabel1.Text = "Error reading firmware version."
                            End If
                        Case ConfigCmd.Get_Serial_Number, ConfigCmd.Set_Serial_Number
                            ' Serial number
                            If datalen >= 2 Then
                                ' Low byte first: bytes 39 30 give 0x3039 = 12345; shorter numbers
                                ' are padded to five digits.
                                Dim SN As Integer = rxbuf(idx + 4) * 256 + rxbuf(idx + 3)
                                ToolStripStatusLabel1.Text = "Serial number: " & SN.ToString("00000")
                            Else
                                ToolStripStatusLabel1.Text = "Error reading serial number."
                            End If
                        Case ConfigCmd.Get_Statistics, ConfigCmd.Clear_Statistics
                            ' Statistics
                            If datalen >= 14 Then
                                ' Fourteen data bytes hold five little-endian words and two single
                                ' bytes. A time byte of 3 gives 3 * 100 / 3 = 100 ms, and a word
                                ' of 300 gives 300 / 30 = 10.0 seconds.
                                Dim SPC As Integer = rxbuf(idx + 4) * 256 + rxbuf(idx + 3)
                                Dim FC As Integer = rxbuf(idx + 6) * 256 + rxbuf(idx + 5)
                                Dim LFCode As Byte = rxbuf(idx + 7)
                                Dim LFTime As Double = rxbuf(idx + 8) * 100 / 3
                                Dim LFPTP As Double = (rxbuf(idx + 10) * 256 + rxbuf(idx + 9)) / 30
                                Dim LTRTRC As Integer = rxbuf(idx + 12) * 256 + rxbuf(idx + 11)
                                Dim LTRTRT As Double = (rxbuf(idx + 14) * 256 + rxbuf(idx + 13)) * 100 / 3
                                Dim LTRSRC As Integer = rxbuf(idx + 16) * 256 + rxbuf(idx + 15)

                                Label44.Text = SPC.ToString
                                Label64.Text = FC.ToString
                                Label65.Text = LFTime.ToString("0") & " ms"
                                ' Codes outside 1 to 11 blank the label.
                                Select Case LFCode
                                    Case 1
                                        Label66.Text = "Start successful"
                                    Case 2
                                        Label66.Text = "Timed out"
                                    Case 3
                                        Label66.Text = "Aborted due to low battery voltage"
                                    Case 4
                                        Label66.Text = "Aborted due to high battery voltage"
                                    Case 5
                                        Label66.Text = "Aborted due to excessive Hall sensor errors"
                                    Case 6
                                        Label66.Text = "Failed due to locked rotor"
                                    Case 7
                                        Label66.Text = "Aborted due to high FET temperature"
                                    Case 8
                                        Label66.Text = "Terminated by stop command"
                                    Case 9
                                        Label66.Text = "Terminated by reset command"
                                    Case 10
                                        Label66.Text = "Terminated by Arm input deactivation"
                                    Case 11
                                        Label66.Text = "Terminated by Start button release"
                                    Case Else
                                        Label66.Text = ""
                                End Select
                                Label70.Text = LFPTP.ToString("0.0") & " seconds"
                                Label72.Text = LTRTRC.ToString
                                Label82.Text = LTRSRC.ToString
                                ' The ratio and the average are computed only when their divisors
                                ' are nonzero; for example 45 of 50 shows "45 (90.0 %)", and a
                                ' total of 900 ms over 45 shows 20 ms.
                                If LTRTRC > 0 Then
                                    Label82.Text &= " (" & ((100 * LTRSRC) / LTRTRC).ToString("0.0") & " %)"
                                    If LTRSRC > 0 Then
                                        Label84.Text = (LTRTRT / LTRSRC).ToString("0") & " ms"
                                    Else
                                        Label84.Text = ""
                                    End If
                                Else
                                    Label84.Text = ""
                                End If
                                ToolStripStatusLabel1.Text = "Statistics read."
                            Else
                                ToolStripStatusLabel1.Text = "Error reading statistics."
                            End If
                        Case ConfigCmd.Get_Starting_Parameters
                            ' Engine starting settings
                            If datalen >= 8 Then
                                ' CDec keeps the fraction when dividing by 30, so 45 becomes 1.5.
                                ' Every value goes through a range check, so an out-of-range byte
                                ' selects the nearest allowed setting instead of throwing.
                                RangeCheckNumericUpDown(CDec(rxbuf(idx + 3)) / 30, NumericUpDown10)
                                RangeCheckNumericUpDown(rxbuf(idx + 4) * 100, NumericUpDown11)
                                RangeCheckComboBox(rxbuf(idx + 5), ComboBox12)
                                ' The raw byte maps to an index as (raw - 2) \ 2: raw 8 gives 3,
                                ' and raw 0 gives -1, which RangeCheckComboBox turns into 0.
                                RangeCheckComboBox((rxbuf(idx + 6) - 2) \ 2, ComboBox13)
                                RangeCheckNumericUpDown(rxbuf(idx + 7), NumericUpDown14)
                                RangeCheckNumericUpDown(rxbuf(idx + 8), NumericUpDown15)
                                Dim flags As Byte = rxbuf(idx + 9)
                                ' The high four bits of the flags byte drive the check boxes.
                                CheckBox30.Checked = flags And 128
                                CheckBox31.Checked = flags And 64
                                CheckBox32.Checked = flags And 32
                                CheckBox33.Checked = flags And 16
                                RangeCheckComboBox(rxbuf(idx + 10), ComboBox16)
                                ToolStripStatusLabel1.Text = "Engine starting settings read."
                            Else
                                ToolStripStatusLabel1.Text = "Error reading engine starting settings."
                            End If
                        Case ConfigCmd.Get_Communications_Parameters
                            ' Communications settings
                            If datalen >= 7 Then
                                ' Only the low three bits are used as the index.
                                ComboBox2.SelectedIndex = rxbuf(idx + 3) And 7
                                ' The low six bits are matched against 0, 1, 3 and 7 for indices 0
                                ' to 3; any other value leaves ComboBox1 unchanged.
                                Select Case (rxbuf(idx + 4) And 63)
                                    Case 0
                                        ComboBox1.SelectedIndex = 0
                                    Case 1
                                        ComboBox1.SelectedIndex = 1
                                    Case 3
                                        ComboBox1.SelectedIndex = 2
                                    Case 7
                                        ComboBox1.SelectedIndex = 3
                                End Select
                                ' The data byte at idx + 5 is not read.
                                RangeCheckNumericUpDown(rxbuf(idx + 6), NumericUpDown4)
                                RangeCheckNumericUpDown(rxbuf(idx + 7), NumericUpDown3)
                                RangeCheckNumericUpDown(rxbuf(idx + 8), NumericUpDown2)
                                RangeCheckNumericUpDown(rxbuf(idx + 9), NumericUpDown1)
                                ToolStripStatusLabel1.Text = "Communications settings read."
                            Else
                                ToolStripStatusLabel1.Text = "Error reading CAN settings."
                            End If
                        Case ConfigCmd.Set_Starting_Parameters
                            ' Write engine starter settings ACK
                            If datalen >= 8 Then
                                ' Set replies report success only by their length; no values are
                                ' read back.
                                ToolStripStatusLabel1.Text = "Engine starting settings written."
                            Else
                                ToolStripStatusLabel1.Text = "Engine starting settings NOT written."
                            End If
                        Case ConfigCmd.Set_Communications_Parameters
                            ' Write general settings ACK
                            If datalen >= 7 Then
                                ToolStripStatusLabel1.Text = "Communications settings written."
                            Else
                                ToolStripStatusLabel1.Text = "Communications settings NOT written."
                            End If
                    End Select

                    ' Record that we parsed a packet and advance the buffer
                    PacketsParsed = True
                    ' Skips the whole packet, header included.
                    idx = idx + 3 + datalen
                End If
            Else
                idx = idx + 1
            End If

            ' Runs per measurement packet, so a burst of several yields one log row and one chart
            ' point each.
            If ChartEnabled Then
                ' A caption starting with "Stop" means logging is on. The first column is
                ' logsequence / 30, so rows step by about 0.033, and a new log starts at 0.000
                ' because the counter is zeroed while logging is off.
                If Button12.Text.StartsWith("Stop") Then
                    Try
                        csvfile.WriteLine((logsequence / 30).ToString("0.000") & "," & RPM.ToString("0") & "," & Duty.ToString("0.0") & "," & Current.ToString("0") & "," & Voltage.ToString("0.0") & "," & FETTemp.ToString("0"))
                    Catch ex As Exception
                        ' Resetting the caption ends logging for later packets.
                        Button12.Text = "Start logging"
                        ToolStripStatusLabel1.Text = "Logging stopped unexpectedly"
                    End Try
                    logsequence = logsequence + 1
                Else
                    logsequence = 0
                End If
                ' With RadioButton5 checked the chart restarts at once; otherwise it starts only
                ' when a packet shows nonzero duty.
                If ChartOn = False Then
                    If RadioButton5.Checked Then
                        ' Start chart
                        For Each series As Charting.Series In Chart1.Series
                            series.Points.Clear()
                        Next
                        samplenumber = 0
                        ChartOn = True
                    ElseIf Duty > 0 Then
                        ' Motor has spun at some point. Note that not starting here if the motor has not spun at any point,
                        ' to prevent the chart constantly resetting if the range option is set to start/stop.
                        If Chart1.Series("Speed [RPM]").Points.Count > 0 Then
                            ' With CheckBox1 checked and the X axis starting at 0, old traces are
                            ' kept: each series gets an empty point at X = 0, so the new run is
                            ' drawn from 0 without joining the previous line. Otherwise the old
                            ' points are cleared.
                            If (CheckBox1.Checked) And (Chart1.ChartAreas(0).AxisX.Minimum = 0) Then
                                For Each series As Charting.Series In Chart1.Series
                                    series.Points.AddXY(0, series.Points.Last.YValues(0))
                                    series.Points.Last.IsEmpty = True
                                Next
                            Else
                                For Each series As Charting.Series In Chart1.Series
                                    series.Points.Clear()
                                Next
                            End If
                        End If
                        samplenumber = 0
                        ChartOn = True
                    End If
                End If
                If ChartOn Then
                    ' X is samplenumber / 30, so point 30 is plotted at 1.0.
                    Chart1.Series("Speed [RPM]").Points.AddXY(samplenumber / 30, RPM)
                    Chart1.Series("PWM duty cycle [%]").Points.AddXY(samplenumber / 30, Duty)
                    Chart1.Series("Current [A]").Points.AddXY(samplenumber / 30, Current)
                    Chart1.Series("Battery voltage [V]").Points.AddXY(samplenumber / 30, Voltage)
                    Chart1.Series("FET temperature [C]").Points.AddXY(samplenumber / 30, FETTemp)
                    ' Each series is kept to 301 points: the 302nd removes the oldest from every
                    ' series, and the axes are rescaled to the remaining range.
                    If Chart1.Series("Speed [RPM]").Points.Count > 301 Then
                        For Each series As Charting.Series In Chart1.Series
                            series.Points.RemoveAt(0)
                        Next
                        Chart1.ChartAreas(0).RecalculateAxesScale()
                    End If
                End If
                ' With RadioButton4 checked, zero RPM and zero duty end the run, and the next
                ' nonzero duty starts a new one.
                If (RadioButton4.Checked And RPM = 0 And Duty = 0) Then
                    ChartOn = False
                End If
                ' Cleared so later non-measurement packets in the same pass don't repeat the
                ' point.
                ChartEnabled = False
                samplenumber = samplenumber + 1
            End If

            ' Any more packets to parse?
            rxbufrem = rxbuf.Length - idx
        Loop While rxbufrem > 0

        ' Discard all buffer data up to the current index
        If idx > 0 Then
            ' Moves the unparsed tail to the front; with nothing left, ReDim to -1 leaves an empty
            ' buffer.
            For s As Integer = 0 To rxbufrem - 1
                rxbuf(s) = rxbuf(s + idx)
            Next
            ReDim Preserve rxbuf(rxbufrem - 1)
        End If

        Return PacketsParsed
    End Function

    ''' <summary>
    ''' Each tick parses what has arrived, and only when no reply packet was parsed are new requests
    ''' sent. The status request is sent only if the measurement write succeeded, and each request
    ''' carries a data length of 1 and one data byte.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        If Not ParseRxData() Then
            ' No fresh data for a while. Try requesting an update in case an unanticipated packet burst caused another update to be dropped.
            If SerialPort1.IsOpen Then
                If WriteBytes(ConfigCmd.StartByte, ConfigCmd.Get_Measurements, 1, 1) Then WriteBytes(ConfigCmd.StartByte, ConfigCmd.Get_Status_Registers, 1, 10)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uploads Data to a device in Xmodem receive mode: waits up to 1.5 s for the C byte, sends
    ''' 128-byte blocks from &amp;H400 until Address passes LastAddress, then sends EOT. Whole
    ''' blocks are sent, so Data must reach the end of the block holding LastAddress; for example
    ''' LastAddress &amp;H4FF sends exactly two blocks. Returns False after a message on any timeout
    ''' or retry limit.
    ''' </summary>
    Private Function XmodemSend(Data() As Byte, LastAddress As Integer) As Boolean
        Dim time As Date = Now
        Do
            If (Now.Subtract(time) > TimeSpan.FromMilliseconds(1500)) Then
                MessageBox.Show("Could not establish connection with Engine Starter." & vbCrLf & vbCrLf & "Make sure that an Engine Starter is connected to " & SerialPort1.PortName & ", and that it is turned on.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Loop While (SerialPort1.BytesToRead <= 0 OrElse SerialPort1.ReadByte() <> Xmodem.C)

        ' Address &H400 is the first byte sent; bytes below it are not uploaded.
        Dim Address As Integer = &H400, Tries, Crc As Integer
        Dim Block(0 To 132) As Byte
        Block(0) = Xmodem.SOH
        Block(1) = 0
        Do
            ' One step per block: the first block at &H400 gives (1024 >> 7) + 1 = 9.
            ToolStripProgressBar1.Value = (Address >> 7) + 1

            ' Assemble packet preamble
            Crc = 0
            ' Data fills Block(3) to Block(130), after SOH, the block number and its complement.
            For C As Integer = 3 To 2 + &H80
                Block(C) = Data(Address)
                Address += 1
                ' CRC-16 with polynomial 0x1021 and start value 0, the CRC form of Xmodem; the
                ' mask keeps Crc to 16 bits.
                Crc = Crc Xor (CInt(Block(C)) << 8)
                For D As Byte = 0 To 7
                    If Crc And &H8000 Then
                        Crc = (Crc << 1) Xor &H1021
                        Crc = Crc And &HFFFF
                    Else
                        Crc <<= 1
                    End If
                Next
            Next
            ' Block numbers start at 1 and wrap from 255 to 0 explicitly, since adding 1 to a Byte
            ' holding 255 raises an overflow.
            If Block(1) = 255 Then
                Block(1) = 0
            Else
                Block(1) += 1
            End If
            ' The receiver checks the number against its complement: block 1 sends 254.
            Block(2) = Not Block(1)

            ' Finish up and xmit packet
            Block(&H83) = CByte(Crc >> 8 And &HFF)
            ' The CRC goes high byte first into the last two of the 133 bytes.
            Block(&H84) = CByte(Crc And &HFF)
            ' Each block is sent up to 10 times; a reply other than ACK causes a resend, but no
            ' reply within 100 ms aborts the upload.
            Tries = 0
            Do
                Tries = Tries + 1
                If Tries > 10 Then
                    MessageBox.Show("Xmodem block retransmission limit exceeded." & vbCrLf & vbCrLf & "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                ' Stale input is dropped, so the byte read next is the reply to this send.
                SerialPort1.DiscardInBuffer()
                SerialPort1.Write(Block, 0, 133)
                time = Now
                Do
                    If (Now.Subtract(time) > TimeSpan.FromMilliseconds(100)) Then
                        MessageBox.Show("Xmodem block acknowledge not received." & vbCrLf & vbCrLf & "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                Loop While SerialPort1.BytesToRead <= 0
            Loop While SerialPort1.ReadByte <> Xmodem.ACK
        Loop While Address <= LastAddress

        ' Block(0) is reused for the single EOT byte, which is tried at most twice.
        Block(0) = Xmodem.EOT
        Tries = 0
        Do
            Tries = Tries + 1
            If Tries > 2 Then
                MessageBox.Show("Xmodem EOT retransmission limit exceeded." & vbCrLf & vbCrLf & "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            SerialPort1.DiscardInBuffer()
            SerialPort1.Write(Block, 0, 1)
            time = Now
            Do
                If (Now.Subtract(time) > TimeSpan.FromMilliseconds(100)) Then
                    MessageBox.Show("Xmodem EOT acknowledge not received." & vbCrLf & vbCrLf & "Firmware update aborted.", "Communications Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Loop While SerialPort1.BytesToRead <= 0
        Loop While SerialPort1.ReadByte <> Xmodem.ACK

        Return True
    End Function

End Class
