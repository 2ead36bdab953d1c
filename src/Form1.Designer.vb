Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button28 As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents Label64 As System.Windows.Forms.Label
    Friend WithEvents Label65 As System.Windows.Forms.Label
    Friend WithEvents Label66 As System.Windows.Forms.Label
    Friend WithEvents Label72 As System.Windows.Forms.Label
    Friend WithEvents Label82 As System.Windows.Forms.Label
    Friend WithEvents Label84 As System.Windows.Forms.Label
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents GroupBox13 As System.Windows.Forms.GroupBox
    Friend WithEvents Chart1 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents RadioButton5 As System.Windows.Forms.RadioButton
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.ComboBox3 = New System.Windows.Forms.ComboBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button28 = New System.Windows.Forms.Button()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button7 = New System.Windows.Forms.Button()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.Button14 = New System.Windows.Forms.Button()
        Me.Button15 = New System.Windows.Forms.Button()
        Me.Button16 = New System.Windows.Forms.Button()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label36 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label86 = New System.Windows.Forms.Label()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.NumericUpDown10 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDown11 = New System.Windows.Forms.NumericUpDown()
        Me.ComboBox12 = New System.Windows.Forms.ComboBox()
        Me.ComboBox13 = New System.Windows.Forms.ComboBox()
        Me.NumericUpDown14 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDown15 = New System.Windows.Forms.NumericUpDown()
        Me.CheckBox30 = New System.Windows.Forms.CheckBox()
        Me.CheckBox31 = New System.Windows.Forms.CheckBox()
        Me.CheckBox32 = New System.Windows.Forms.CheckBox()
        Me.CheckBox33 = New System.Windows.Forms.CheckBox()
        Me.ComboBox16 = New System.Windows.Forms.ComboBox()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button8 = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.ComboBox2 = New System.Windows.Forms.ComboBox()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.NumericUpDown4 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDown3 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDown2 = New System.Windows.Forms.NumericUpDown()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.Button10 = New System.Windows.Forms.Button()
        Me.Button9 = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.Label26 = New System.Windows.Forms.Label()
        Me.Label27 = New System.Windows.Forms.Label()
        Me.Label28 = New System.Windows.Forms.Label()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.Label64 = New System.Windows.Forms.Label()
        Me.Label65 = New System.Windows.Forms.Label()
        Me.Label66 = New System.Windows.Forms.Label()
        Me.Label70 = New System.Windows.Forms.Label()
        Me.Label72 = New System.Windows.Forms.Label()
        Me.Label82 = New System.Windows.Forms.Label()
        Me.Label84 = New System.Windows.Forms.Label()
        Me.Button11 = New System.Windows.Forms.Button()
        Me.Button13 = New System.Windows.Forms.Button()
        Me.GroupBox13 = New System.Windows.Forms.GroupBox()
        Me.Chart1 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.RadioButton5 = New System.Windows.Forms.RadioButton()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.Button12 = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        '
        'Timer1: polls the port; SetUIEnables starts it
        '
        Me.Timer1.Interval = 100
        '
        'OpenFileDialog1, SaveFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Intel HEX files (*.hex)|*.hex|All files (*.*)|*.*"
        Me.SaveFileDialog1.Filter = "CSV files (*.csv)|*.csv"
        Me.SaveFileDialog1.DefaultExt = "csv"
        '
        'GroupBox1: connection
        '
        Me.GroupBox1.Text = "Connection"
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Size = New System.Drawing.Size(300, 84)
        Me.GroupBox1.Controls.AddRange(New System.Windows.Forms.Control() {Me.ComboBox3, Me.Button1, Me.Button28})
        Me.ComboBox3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox3.Location = New System.Drawing.Point(10, 22)
        Me.ComboBox3.Size = New System.Drawing.Size(180, 21)
        Me.Button1.Text = "Rescan ports"
        Me.Button1.Location = New System.Drawing.Point(200, 20)
        Me.Button1.Size = New System.Drawing.Size(90, 25)
        Me.Button28.Text = "Open"
        Me.Button28.Enabled = False
        Me.Button28.Location = New System.Drawing.Point(200, 50)
        Me.Button28.Size = New System.Drawing.Size(90, 25)
        '
        'GroupBox8: the device's firmware; enabled once the port is open
        '
        Me.GroupBox8.Text = "Device"
        Me.GroupBox8.Enabled = False
        Me.GroupBox8.Location = New System.Drawing.Point(12, 102)
        Me.GroupBox8.Size = New System.Drawing.Size(300, 84)
        Me.GroupBox8.Controls.AddRange(New System.Windows.Forms.Control() {Me.Button2, Me.Button3, Me.Button4})
        Me.Button2.Text = "Update firmware..."
        Me.Button2.Location = New System.Drawing.Point(10, 20)
        Me.Button2.Size = New System.Drawing.Size(135, 25)
        Me.Button3.Text = "Read firmware version"
        Me.Button3.Enabled = False
        Me.Button3.Location = New System.Drawing.Point(155, 20)
        Me.Button3.Size = New System.Drawing.Size(135, 25)
        Me.Button4.Text = "Read serial number"
        Me.Button4.Enabled = False
        Me.Button4.Location = New System.Drawing.Point(155, 50)
        Me.Button4.Size = New System.Drawing.Size(135, 25)
        '
        'Panel2: manual drive controls
        '
        Me.Panel2.Enabled = False
        Me.Panel2.Location = New System.Drawing.Point(12, 192)
        Me.Panel2.Size = New System.Drawing.Size(300, 126)
        Me.Panel2.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox6, Me.GroupBox7})
        Me.GroupBox6.Text = "Engine"
        Me.GroupBox6.Enabled = False
        Me.GroupBox6.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox6.Size = New System.Drawing.Size(300, 58)
        Me.GroupBox6.Controls.AddRange(New System.Windows.Forms.Control() {Me.Button6, Me.Button7})
        Me.Button6.Text = "Start engine"
        Me.Button6.Enabled = False
        Me.Button6.Location = New System.Drawing.Point(10, 22)
        Me.Button6.Size = New System.Drawing.Size(135, 25)
        Me.Button7.Text = "Stop"
        Me.Button7.Location = New System.Drawing.Point(155, 22)
        Me.Button7.Size = New System.Drawing.Size(135, 25)
        Me.GroupBox7.Text = "Hall sensor test"
        Me.GroupBox7.Enabled = False
        Me.GroupBox7.Location = New System.Drawing.Point(0, 64)
        Me.GroupBox7.Size = New System.Drawing.Size(300, 58)
        Me.GroupBox7.Controls.AddRange(New System.Windows.Forms.Control() {Me.Button14, Me.Button15, Me.Button16})
        Me.Button14.Text = "Hall A test"
        Me.Button14.Enabled = False
        Me.Button14.Location = New System.Drawing.Point(10, 22)
        Me.Button14.Size = New System.Drawing.Size(88, 25)
        Me.Button15.Text = "Hall B test"
        Me.Button15.Enabled = False
        Me.Button15.Location = New System.Drawing.Point(106, 22)
        Me.Button15.Size = New System.Drawing.Size(88, 25)
        Me.Button16.Text = "Hall C test"
        Me.Button16.Enabled = False
        Me.Button16.Location = New System.Drawing.Point(202, 22)
        Me.Button16.Size = New System.Drawing.Size(88, 25)
        '
        'GroupBox4: live measurements
        '
        Me.GroupBox4.Text = "Measurements"
        Me.GroupBox4.Location = New System.Drawing.Point(12, 324)
        Me.GroupBox4.Size = New System.Drawing.Size(300, 146)
        Me.GroupBox4.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label1, Me.Label2, Me.Label3, Me.Label4, Me.Label5, Me.Label15, Me.Label16, Me.Label17, Me.Label18, Me.Label36})
        Me.Label1.Text = "Speed:"
        Me.Label1.Location = New System.Drawing.Point(10, 22)
        Me.Label1.AutoSize = True
        Me.Label2.Text = "PWM duty cycle:"
        Me.Label2.Location = New System.Drawing.Point(10, 46)
        Me.Label2.AutoSize = True
        Me.Label3.Text = "Current:"
        Me.Label3.Location = New System.Drawing.Point(10, 70)
        Me.Label3.AutoSize = True
        Me.Label4.Text = "Battery voltage:"
        Me.Label4.Location = New System.Drawing.Point(10, 94)
        Me.Label4.AutoSize = True
        Me.Label5.Text = "FET temperature:"
        Me.Label5.Location = New System.Drawing.Point(10, 118)
        Me.Label5.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(150, 22)
        Me.Label15.Size = New System.Drawing.Size(100, 18)
        Me.Label16.Location = New System.Drawing.Point(150, 46)
        Me.Label16.Size = New System.Drawing.Size(100, 18)
        Me.Label17.Location = New System.Drawing.Point(150, 70)
        Me.Label17.Size = New System.Drawing.Size(100, 18)
        Me.Label18.Location = New System.Drawing.Point(150, 94)
        Me.Label18.Size = New System.Drawing.Size(100, 18)
        Me.Label36.Location = New System.Drawing.Point(150, 118)
        Me.Label36.Size = New System.Drawing.Size(100, 18)
        '
        'Panel1: one GroupBox per status-register byte, in byte order, each with one Label per
        'bit, lowest bit first
        '
        Me.Panel1.Enabled = False
        Me.Panel1.Location = New System.Drawing.Point(666, 12)
        Me.Panel1.Size = New System.Drawing.Size(320, 300)
        Me.Panel1.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label86, Me.GroupBox9, Me.GroupBox10, Me.GroupBox11, Me.GroupBox12})
        Me.Label86.Text = "Status registers (a set bit is shown enabled):"
        Me.Label86.Location = New System.Drawing.Point(0, 4)
        Me.Label86.AutoSize = True
        Dim bitNames As String()() = {
            New String() {"Bit 0", "Bit 1", "Bit 2", "Start / Hall", "Manual drive", "Bit 5", "Bit 6", "Bit 7"},
            New String() {"Bit 0", "Bit 1", "Bit 2", "Battery V", "Battery V", "Bit 5", "Bit 6", "FET temp."},
            New String() {"Bit 0", "Bit 1", "Bit 2", "Bit 3", "Bit 4", "Bit 5", "Bit 6", "Bit 7"},
            New String() {"Bit 0", "Bit 1", "Bit 2", "Bit 3", "Bit 4", "Bit 5", "Bit 6", "Bit 7"}}
        Dim statusBoxes As System.Windows.Forms.GroupBox() = {Me.GroupBox9, Me.GroupBox10, Me.GroupBox11, Me.GroupBox12}
        For b As Integer = 0 To 3
            statusBoxes(b).Text = "Byte " & b.ToString
            statusBoxes(b).Location = New System.Drawing.Point(0, 24 + 68 * b)
            statusBoxes(b).Size = New System.Drawing.Size(320, 64)
            For bit As Integer = 0 To 7
                Dim bitLabel As New System.Windows.Forms.Label()
                bitLabel.Text = bitNames(b)(bit)
                bitLabel.Location = New System.Drawing.Point(8 + 77 * (bit Mod 4), 20 + 20 * (bit \ 4))
                bitLabel.Size = New System.Drawing.Size(75, 18)
                statusBoxes(b).Controls.Add(bitLabel)
            Next
        Next
        '
        'GroupBox2: engine starting settings, in the byte order that Button8 sends
        '
        Me.GroupBox2.Text = "Engine starting settings"
        Me.GroupBox2.Enabled = False
        Me.GroupBox2.Location = New System.Drawing.Point(324, 12)
        Me.GroupBox2.Size = New System.Drawing.Size(330, 304)
        Me.GroupBox2.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label6, Me.Label7, Me.Label8, Me.Label9, Me.Label10, Me.Label11, Me.Label12, Me.NumericUpDown10, Me.NumericUpDown11, Me.ComboBox12, Me.ComboBox13, Me.NumericUpDown14, Me.NumericUpDown15, Me.CheckBox30, Me.CheckBox31, Me.CheckBox32, Me.CheckBox33, Me.ComboBox16, Me.Button5, Me.Button8})
        Me.Label6.Text = "Byte 1 (value × 30):"
        Me.Label6.Location = New System.Drawing.Point(10, 24)
        Me.Label6.AutoSize = True
        Me.Label7.Text = "Byte 2 (value ÷ 100):"
        Me.Label7.Location = New System.Drawing.Point(10, 52)
        Me.Label7.AutoSize = True
        Me.Label8.Text = "Byte 3:"
        Me.Label8.Location = New System.Drawing.Point(10, 80)
        Me.Label8.AutoSize = True
        Me.Label9.Text = "Byte 4:"
        Me.Label9.Location = New System.Drawing.Point(10, 108)
        Me.Label9.AutoSize = True
        Me.Label10.Text = "Byte 5:"
        Me.Label10.Location = New System.Drawing.Point(10, 136)
        Me.Label10.AutoSize = True
        Me.Label11.Text = "Byte 6:"
        Me.Label11.Location = New System.Drawing.Point(10, 164)
        Me.Label11.AutoSize = True
        Me.Label12.Text = "Byte 8:"
        Me.Label12.Location = New System.Drawing.Point(10, 240)
        Me.Label12.AutoSize = True
        Me.NumericUpDown10.DecimalPlaces = 2
        Me.NumericUpDown10.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.NumericUpDown10.Maximum = New Decimal(New Integer() {85, 0, 0, 65536})
        Me.NumericUpDown10.Location = New System.Drawing.Point(180, 22)
        Me.NumericUpDown10.Size = New System.Drawing.Size(140, 20)
        Me.NumericUpDown11.Increment = 100
        Me.NumericUpDown11.Maximum = 25500
        Me.NumericUpDown11.Location = New System.Drawing.Point(180, 50)
        Me.NumericUpDown11.Size = New System.Drawing.Size(140, 20)
        Me.ComboBox12.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox12.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5"})
        Me.ComboBox12.Location = New System.Drawing.Point(180, 78)
        Me.ComboBox12.Size = New System.Drawing.Size(140, 21)
        Me.ComboBox13.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox13.Items.AddRange(New Object() {"2", "4", "6", "8", "10", "12", "14"})
        Me.ComboBox13.Location = New System.Drawing.Point(180, 106)
        Me.ComboBox13.Size = New System.Drawing.Size(140, 21)
        Me.NumericUpDown14.Maximum = 255
        Me.NumericUpDown14.Location = New System.Drawing.Point(180, 134)
        Me.NumericUpDown14.Size = New System.Drawing.Size(140, 20)
        Me.NumericUpDown15.Maximum = 255
        Me.NumericUpDown15.Location = New System.Drawing.Point(180, 162)
        Me.NumericUpDown15.Size = New System.Drawing.Size(140, 20)
        Me.CheckBox30.Text = "Limit flag &&H80"
        Me.CheckBox30.Location = New System.Drawing.Point(10, 188)
        Me.CheckBox30.Size = New System.Drawing.Size(150, 22)
        Me.CheckBox31.Text = "Limit flag &&H40"
        Me.CheckBox31.Location = New System.Drawing.Point(170, 188)
        Me.CheckBox31.Size = New System.Drawing.Size(150, 22)
        Me.CheckBox32.Text = "Limit flag &&H20"
        Me.CheckBox32.Location = New System.Drawing.Point(10, 210)
        Me.CheckBox32.Size = New System.Drawing.Size(150, 22)
        Me.CheckBox33.Text = "Limit flag &&H10"
        Me.CheckBox33.Location = New System.Drawing.Point(170, 210)
        Me.CheckBox33.Size = New System.Drawing.Size(150, 22)
        Me.ComboBox16.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox16.Items.AddRange(New Object() {"0", "1", "2", "3"})
        Me.ComboBox16.Location = New System.Drawing.Point(180, 238)
        Me.ComboBox16.Size = New System.Drawing.Size(140, 21)
        Me.Button5.Text = "Read settings"
        Me.Button5.Enabled = False
        Me.Button5.Location = New System.Drawing.Point(10, 270)
        Me.Button5.Size = New System.Drawing.Size(150, 25)
        Me.Button8.Text = "Write settings"
        Me.Button8.Enabled = False
        Me.Button8.Location = New System.Drawing.Point(170, 270)
        Me.Button8.Size = New System.Drawing.Size(150, 25)
        '
        'GroupBox3: communications (CAN) settings, in the byte order that Button9 sends
        '
        Me.GroupBox3.Text = "Communications (CAN) settings"
        Me.GroupBox3.Enabled = False
        Me.GroupBox3.Location = New System.Drawing.Point(324, 322)
        Me.GroupBox3.Size = New System.Drawing.Size(330, 236)
        Me.GroupBox3.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label13, Me.Label14, Me.Label19, Me.Label20, Me.Label21, Me.Label22, Me.ComboBox2, Me.ComboBox1, Me.NumericUpDown4, Me.NumericUpDown3, Me.NumericUpDown2, Me.NumericUpDown1, Me.Button10, Me.Button9})
        Me.Label13.Text = "Byte 1:"
        Me.Label13.Location = New System.Drawing.Point(10, 24)
        Me.Label13.AutoSize = True
        Me.Label14.Text = "Byte 2 (mask):"
        Me.Label14.Location = New System.Drawing.Point(10, 52)
        Me.Label14.AutoSize = True
        Me.Label19.Text = "Byte 4:"
        Me.Label19.Location = New System.Drawing.Point(10, 80)
        Me.Label19.AutoSize = True
        Me.Label20.Text = "Byte 5:"
        Me.Label20.Location = New System.Drawing.Point(10, 108)
        Me.Label20.AutoSize = True
        Me.Label21.Text = "Byte 6:"
        Me.Label21.Location = New System.Drawing.Point(10, 136)
        Me.Label21.AutoSize = True
        Me.Label22.Text = "Byte 7:"
        Me.Label22.Location = New System.Drawing.Point(10, 164)
        Me.Label22.AutoSize = True
        Me.ComboBox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox2.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7"})
        Me.ComboBox2.Location = New System.Drawing.Point(180, 22)
        Me.ComboBox2.Size = New System.Drawing.Size(140, 21)
        Me.ComboBox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox1.Items.AddRange(New Object() {"0", "1", "3", "7"})
        Me.ComboBox1.Location = New System.Drawing.Point(180, 50)
        Me.ComboBox1.Size = New System.Drawing.Size(140, 21)
        Me.NumericUpDown4.Maximum = 255
        Me.NumericUpDown4.Location = New System.Drawing.Point(180, 78)
        Me.NumericUpDown4.Size = New System.Drawing.Size(140, 20)
        Me.NumericUpDown3.Maximum = 255
        Me.NumericUpDown3.Location = New System.Drawing.Point(180, 106)
        Me.NumericUpDown3.Size = New System.Drawing.Size(140, 20)
        Me.NumericUpDown2.Maximum = 255
        Me.NumericUpDown2.Location = New System.Drawing.Point(180, 134)
        Me.NumericUpDown2.Size = New System.Drawing.Size(140, 20)
        Me.NumericUpDown1.Maximum = 255
        Me.NumericUpDown1.Location = New System.Drawing.Point(180, 162)
        Me.NumericUpDown1.Size = New System.Drawing.Size(140, 20)
        Me.Button10.Text = "Read settings"
        Me.Button10.Enabled = False
        Me.Button10.Location = New System.Drawing.Point(10, 196)
        Me.Button10.Size = New System.Drawing.Size(150, 25)
        Me.Button9.Text = "Write settings"
        Me.Button9.Enabled = False
        Me.Button9.Location = New System.Drawing.Point(170, 196)
        Me.Button9.Size = New System.Drawing.Size(150, 25)
        '
        'GroupBox5: statistics
        '
        Me.GroupBox5.Text = "Statistics"
        Me.GroupBox5.Location = New System.Drawing.Point(666, 322)
        Me.GroupBox5.Size = New System.Drawing.Size(320, 240)
        Me.GroupBox5.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label23, Me.Label24, Me.Label25, Me.Label26, Me.Label27, Me.Label28, Me.Label29, Me.Label30, Me.Label44, Me.Label64, Me.Label65, Me.Label66, Me.Label70, Me.Label72, Me.Label82, Me.Label84, Me.Button11, Me.Button13})
        Dim statisticsCaptions As String() = {"SPC:", "FC:", "Last failure code:", "Last failure time:", "Last failure PTP:", "Total runs:", "Successful runs:", "Mean time per successful run:"}
        Dim statisticsCaptionLabels As System.Windows.Forms.Label() = {Me.Label23, Me.Label24, Me.Label25, Me.Label26, Me.Label27, Me.Label28, Me.Label29, Me.Label30}
        Dim statisticsLabels As System.Windows.Forms.Label() = {Me.Label44, Me.Label64, Me.Label66, Me.Label65, Me.Label70, Me.Label72, Me.Label82, Me.Label84}
        For i As Integer = 0 To 7
            statisticsCaptionLabels(i).Text = statisticsCaptions(i)
            statisticsCaptionLabels(i).Location = New System.Drawing.Point(10, 22 + 22 * i)
            statisticsCaptionLabels(i).AutoSize = True
            statisticsLabels(i).Location = New System.Drawing.Point(180, 22 + 22 * i)
            statisticsLabels(i).Size = New System.Drawing.Size(135, 18)
        Next
        Me.Label66.Size = New System.Drawing.Size(135, 30)
        Me.Button11.Text = "Read statistics"
        Me.Button11.Enabled = False
        Me.Button11.Location = New System.Drawing.Point(10, 204)
        Me.Button11.Size = New System.Drawing.Size(145, 25)
        Me.Button13.Text = "Clear statistics"
        Me.Button13.Enabled = False
        Me.Button13.Location = New System.Drawing.Point(165, 204)
        Me.Button13.Size = New System.Drawing.Size(145, 25)
        '
        'GroupBox13: the live chart, its range mode and the CSV log
        '
        Me.GroupBox13.Text = "Chart"
        Me.GroupBox13.Location = New System.Drawing.Point(12, 568)
        Me.GroupBox13.Size = New System.Drawing.Size(974, 300)
        Me.GroupBox13.Controls.AddRange(New System.Windows.Forms.Control() {Me.Chart1, Me.RadioButton4, Me.RadioButton5, Me.CheckBox1, Me.Button12})
        Dim ChartArea1 As New ChartArea()
        ChartArea1.AxisX.Minimum = 0
        Me.Chart1.ChartAreas.Add(ChartArea1)
        Me.Chart1.Series.Add(New Series("Speed [RPM]"))
        Me.Chart1.Series.Add(New Series("PWM duty cycle [%]"))
        Me.Chart1.Series.Add(New Series("Current [A]"))
        Me.Chart1.Series.Add(New Series("Battery voltage [V]"))
        Me.Chart1.Series.Add(New Series("FET temperature [C]"))
        Me.Chart1.Location = New System.Drawing.Point(10, 20)
        Me.Chart1.Size = New System.Drawing.Size(780, 270)
        Me.RadioButton4.Text = "Start / stop"
        Me.RadioButton4.Location = New System.Drawing.Point(800, 24)
        Me.RadioButton4.Size = New System.Drawing.Size(170, 22)
        Me.RadioButton5.Text = "Continuous (10 s)"
        Me.RadioButton5.Checked = True
        Me.RadioButton5.Location = New System.Drawing.Point(800, 48)
        Me.RadioButton5.Size = New System.Drawing.Size(170, 22)
        Me.CheckBox1.Text = "Overlay runs"
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.Location = New System.Drawing.Point(816, 72)
        Me.CheckBox1.Size = New System.Drawing.Size(150, 22)
        Me.Button12.Text = "Start logging"
        Me.Button12.Enabled = False
        Me.Button12.Location = New System.Drawing.Point(800, 110)
        Me.Button12.Size = New System.Drawing.Size(160, 25)
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1})
        Me.ToolStripStatusLabel1.Text = "Not connected."
        Me.ToolStripProgressBar1.Visible = False
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(300, 16)
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(998, 900)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.GroupBox1, Me.GroupBox8, Me.Panel2, Me.GroupBox4, Me.Panel1, Me.GroupBox2, Me.GroupBox3, Me.GroupBox5, Me.GroupBox13, Me.StatusStrip1})
        Me.Text = "Engine Starter"
    End Sub

End Class
