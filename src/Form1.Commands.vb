' Runs the form's command buttons: it loads and checks an Intel HEX firmware image, flashes it
' over SerialPort1, and sends configuration, test and query commands. Every command is a byte
' frame of ConfigCmd.StartByte, a command code, a payload length and then that many payload bytes,
' passed to WriteBytes or written directly. A firmware update parses the file into a 64 KB image,
' checks its embedded description, sends a reset frame and then hands the image to XmodemSend. CSV
' logging is switched on and off by Button12, which opens and closes the shared csvfile writer.
' Option Compare Text makes plain = string comparisons case-insensitive.
Option Compare Text

Imports System.IO
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writer for the CSV log. Button12_Click opens it and writes the header, and closes it when
    ''' logging stops. It is Nothing until logging first starts.
    ''' </summary>
    Dim csvfile As StreamWriter

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents CheckBox31 As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBox13 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox12 As System.Windows.Forms.ComboBox
    Friend WithEvents NumericUpDown15 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDown14 As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBox30 As System.Windows.Forms.CheckBox
    Friend WithEvents NumericUpDown11 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDown10 As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents ComboBox16 As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBox32 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox33 As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDown4 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDown3 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDown2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Button16 As System.Windows.Forms.Button
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            ' The image covers the whole 16-bit address space, so every address from a record's
            ' 4-digit field fits. Bytes that no record writes stay zero.
            Dim firmware(&H10000 - 1) As Byte, address As Integer = 0, fw As String
            Dim match As Integer, stop_match As Integer
            Dim s As String

            Try
                Dim alllines() As String = System.IO.File.ReadAllLines(OpenFileDialog1.FileName)
                Dim recordSum As Integer, ss As Integer, bytecount As Byte
                For Each s In alllines
                    recordSum = 0
                    ' Sums every hex byte pair after the leading colon, checksum included. A valid
                    ' record totals 0 modulo 256, for example 0x10 + ... + checksum = 0x300.
                    For ss = 2 To s.Length Step 2
                        recordSum += CInt("&H" & Mid(s, ss, 2))
                    Next
                    If (recordSum And &HFF) <> 0 Then
                        MessageBox.Show("Hex file corrupt.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End If
                    ' Characters 8-9 hold the record type: 01 ends parsing, 00 carries data, and
                    ' any other type is skipped.
                    If Mid(s, 8, 2) = "01" Then
                        Exit For
                    ElseIf Mid(s, 8, 2) = "00" Then
                        bytecount = CByte("&H" & Mid(s, 2, 2))
                        address = CInt("&H" & Mid(s, 4, 4))
                        For ss = 1 To bytecount
                            ' Data bytes start at character 10, so ss = 1 reads Mid(s, 10, 2) and
                            ' ss = 2 reads Mid(s, 12, 2).
                            firmware(address) = CByte("&H" & Mid(s, 2 * ss + 8, 2))
                            address += 1
                        Next
                    End If
                Next
                ' After the loop, address is that of the last byte of the final data record.
                address -= 1
            Catch exi As InvalidCastException
                MessageBox.Show("Invalid file format.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Return
            End Try
            ' Decoding the image as text lets InStr find the ASCII description block embedded in
            ' the firmware.
            fw = System.Text.Encoding.UTF8.GetString(firmware)
            ' CompareMethod.Binary overrides the file's Option Compare Text, so the marker must
            ' match case exactly.
            match = InStr(fw, "Telvedor Engineering", CompareMethod.Binary)
            stop_match = InStr(match + 1, fw, vbNullChar, CompareMethod.Binary)
            If match = 0 OrElse stop_match = 0 Then
                MessageBox.Show("Wrong hex file for this device.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            ' The position is 1-based, and the marker is 20 characters long. Adding 22 skips the
            ' marker and two more characters, so a marker at position 100 gives a description
            ' starting at 122 and running up to the next null character.
            match += 22
            s = Mid(fw, match, stop_match - match)
            ' The description must begin with the expected device name, or the image is rejected
            ' before anything is sent.
            If Not s.StartsWith("UAV Engine Starter") Then
                MessageBox.Show("This file contains the following description:" & vbCrLf & vbCrLf & s & vbCrLf & "Wrong hex file for this device.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If
            If MessageBox.Show("This file contains the following description:" & vbCrLf & vbCrLf & s & vbCrLf & "Update firmware using this file?", "Firmware Update", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                ToolStripStatusLabel1.Visible = False
                ToolStripProgressBar1.Value = 0
                ' One step per 128-byte block up to the last data byte. For example, address
                ' 0x3FFF gives (0x3FFF >> 7) + 1 = 128 steps.
                ToolStripProgressBar1.Maximum = (address >> 7) + 1
                ToolStripProgressBar1.Visible = True
                ' Controls are disabled so that no other command frame can reach the port during
                ' the transfer.
                SetUIEnables(False)
                Try
                    ' A reset frame with an empty payload goes out first, and only then does the
                    ' XMODEM transfer of the image begin.
                    Dim buff As Byte() = {ConfigCmd.StartByte, ConfigCmd.Reset, &H0}
                    SerialPort1.Write(buff, 0, buff.Length)
                    If XmodemSend(firmware, address) Then
                        SetUIEnables(True)
                        ToolStripStatusLabel1.Text = "Firmware updated."
                    Else
                        ToolStripStatusLabel1.Text = "Firmware update unsuccessful - please try again."
                    End If
                Catch ex As Exception
                    ' Any exception from the port or the transfer is treated as an unusable serial
                    ' port.
                    InvalidSerialPort()
                End Try
                ToolStripProgressBar1.Visible = False
                ToolStripStatusLabel1.Visible = True
            End If
        End If
    End Sub


    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        ' The start and Hall test buttons are disabled as soon as cranking is requested.
        Button6.Enabled = False
        Button14.Enabled = False
        Button15.Enabled = False
        Button16.Enabled = False
        If WriteBytes({ConfigCmd.StartByte, ConfigCmd.Start_Cranking, &H0}) Then
            ToolStripStatusLabel1.Text = "Starting the engine."
        End If
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        If WriteBytes({ConfigCmd.StartByte, ConfigCmd.Stop_Cranking, &H0}) Then
            ToolStripStatusLabel1.Text = "Engine starter de-activated."
        End If
    End Sub
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Get_Firmware_Version, &H0})
    End Sub
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Get_Serial_Number, &H0})
    End Sub

    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        ' The button's own text holds the logging state: "Start..." means idle, and anything else
        ' means a log is open.
        If Button12.Text.StartsWith("Start") Then
            If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
                Try
                    ' False truncates any existing file, so each logging session starts a fresh
                    ' CSV.
                    csvfile = My.Computer.FileSystem.OpenTextFileWriter(SaveFileDialog1.FileName, False)
                    csvfile.WriteLine("Time [S],Speed [RPM],PWM duty cycle [%],Current [A],Battery voltage [V],FET temperature [C]")
                Catch ex As Exception
                    MessageBox.Show(ex.Message)
                    Return
                End Try
                Button12.Text = "Stop logging"
                ToolStripStatusLabel1.Text = "Logging engine starter data to " & SaveFileDialog1.FileName
            End If
        Else
            csvfile.Close()
            Button12.Text = "Start logging"
            ToolStripStatusLabel1.Text = "Logging stopped"
        End If
    End Sub

    Private Sub RadioButton4_CheckedChanged(sender As Object, e As EventArgs) Handles RadioButton4.CheckedChanged
        ' CheckBox1 is only usable while RadioButton4 is selected.
        CheckBox1.Enabled = RadioButton4.Checked
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Get_Starting_Parameters, &H0})
    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        ' Each limit checkbox sets one bit in the high nibble: CheckBox30 is 0x80, 31 is 0x40, 32
        ' is 0x20 and 33 is 0x10. The low nibble stays 0.
        Dim LimFlags As Byte = 0

        If CheckBox30.Checked Then LimFlags = LimFlags Or &H80
        If CheckBox31.Checked Then LimFlags = LimFlags Or &H40
        If CheckBox32.Checked Then LimFlags = LimFlags Or &H20
        If CheckBox33.Checked Then LimFlags = LimFlags Or &H10
        ' The payload length is 8, matching the eight bytes that follow. NumericUpDown10 is
        ' multiplied by 30 (2 gives 60) and NumericUpDown11 divided by 100 (3000 gives 30).
        ' Convert.ToByte rounds and throws OverflowException outside 0-255. ComboBox13 index 0, 1,
        ' 2 sends 2, 4, 6. A SelectedIndex of -1 makes CByte throw.
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Set_Starting_Parameters, 8,
                     Convert.ToByte(NumericUpDown10.Value * 30D),
                     Convert.ToByte(NumericUpDown11.Value / 100D),
                     CByte(ComboBox12.SelectedIndex), CByte(ComboBox13.SelectedIndex * 2 + 2),
                     CByte(NumericUpDown14.Value), CByte(NumericUpDown15.Value),
                     LimFlags, CByte(ComboBox16.SelectedIndex)})
    End Sub

    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Get_Communications_Parameters, &H0})
    End Sub

    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        ' The payload length is 7. The ComboBox1 index n becomes a mask of n low bits, so index 3
        ' sends 0x07 and index 0 sends 0x00. It is followed by a fixed 0xFF and the four numeric
        ' values.
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Set_Communications_Parameters, 7, CByte(ComboBox2.SelectedIndex), CByte((1 << ComboBox1.SelectedIndex) - 1), &HFF,
                     Convert.ToByte(NumericUpDown4.Value), Convert.ToByte(NumericUpDown3.Value),
                     Convert.ToByte(NumericUpDown2.Value), Convert.ToByte(NumericUpDown1.Value)})
    End Sub

    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Get_Statistics, &H0})
    End Sub

    Private Sub Button13_Click(sender As Object, e As EventArgs) Handles Button13.Click
        WriteBytes({ConfigCmd.StartByte, ConfigCmd.Clear_Statistics, &H0})
    End Sub
    Private Sub Button14_Click(sender As Object, e As EventArgs) Handles Button14.Click
        ' Align frames carry a 2-byte payload: a fixed 0x19 and a Hall channel index, 0 for A, 1
        ' for B and 2 for C.
        If WriteBytes({ConfigCmd.StartByte, ConfigCmd.Align, &H2, &H19, &H0}) Then
            ToolStripStatusLabel1.Text = "Check that Hall A LED is on.  Click stop to end test."
        End If
    End Sub

    Private Sub Button15_Click(sender As Object, e As EventArgs) Handles Button15.Click
        If WriteBytes({ConfigCmd.StartByte, ConfigCmd.Align, &H2, &H19, &H1}) Then
            ToolStripStatusLabel1.Text = "Check that Hall B LED is on.  Click stop to end test."
        End If
    End Sub

    Private Sub Button16_Click(sender As Object, e As EventArgs) Handles Button16.Click
        If WriteBytes({ConfigCmd.StartByte, ConfigCmd.Align, &H2, &H19, &H2}) Then
            ToolStripStatusLabel1.Text = "Check that Hall C LED is on.  Click stop to end test."
        End If
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only managed components are released when disposing is True. The base class always
            ' runs through Finally.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
