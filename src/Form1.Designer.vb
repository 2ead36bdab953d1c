Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents ComboBox3 As ComboBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button28 As Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Panel2 As Panel
    Friend WithEvents GroupBox6 As GroupBox
    Friend WithEvents Button7 As Button
    Friend WithEvents GroupBox7 As GroupBox
    Friend WithEvents GroupBox4 As GroupBox
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents Label17 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents Label36 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents GroupBox9 As GroupBox
    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Button5 As Button
    Friend WithEvents Button8 As Button
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Button10 As Button
    Friend WithEvents Button9 As Button
    Friend WithEvents GroupBox5 As GroupBox
    Friend WithEvents Label44 As Label
    Friend WithEvents Label64 As Label
    Friend WithEvents Label65 As Label
    Friend WithEvents Label66 As Label
    Friend WithEvents Label72 As Label
    Friend WithEvents Label82 As Label
    Friend WithEvents Label84 As Label
    Friend WithEvents Button11 As Button
    Friend WithEvents GroupBox13 As GroupBox
    Friend WithEvents Chart1 As Chart
    Friend WithEvents RadioButton5 As RadioButton
    Friend WithEvents StatusStrip1 As StatusStrip

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog1 = New OpenFileDialog()
        Me.SaveFileDialog1 = New SaveFileDialog()
        Me.GroupBox1 = New GroupBox()
        Me.ComboBox3 = New ComboBox()
        Me.Button1 = New Button()
        Me.Button28 = New Button()
        Me.GroupBox8 = New GroupBox()
        Me.Button2 = New Button()
        Me.Button3 = New Button()
        Me.Button4 = New Button()
        Me.Panel2 = New Panel()
        Me.GroupBox6 = New GroupBox()
        Me.Button6 = New Button()
        Me.Button7 = New Button()
        Me.GroupBox7 = New GroupBox()
        Me.Button14 = New Button()
        Me.Button15 = New Button()
        Me.Button16 = New Button()
        Me.GroupBox4 = New GroupBox()
        Me.Label15 = New Label()
        Me.Label16 = New Label()
        Me.Label17 = New Label()
        Me.Label18 = New Label()
        Me.Label36 = New Label()
        Me.Panel1 = New Panel()
        Me.Label86 = New Label()
        Me.GroupBox9 = New GroupBox()
        Me.GroupBox10 = New GroupBox()
        Me.GroupBox11 = New GroupBox()
        Me.GroupBox12 = New GroupBox()
        Me.GroupBox2 = New GroupBox()
        Me.NumericUpDown10 = New NumericUpDown()
        Me.NumericUpDown11 = New NumericUpDown()
        Me.ComboBox12 = New ComboBox()
        Me.ComboBox13 = New ComboBox()
        Me.NumericUpDown14 = New NumericUpDown()
        Me.NumericUpDown15 = New NumericUpDown()
        Me.CheckBox30 = New CheckBox()
        Me.CheckBox31 = New CheckBox()
        Me.CheckBox32 = New CheckBox()
        Me.CheckBox33 = New CheckBox()
        Me.ComboBox16 = New ComboBox()
        Me.Button5 = New Button()
        Me.Button8 = New Button()
        Me.GroupBox3 = New GroupBox()
        Me.ComboBox2 = New ComboBox()
        Me.ComboBox1 = New ComboBox()
        Me.NumericUpDown4 = New NumericUpDown()
        Me.NumericUpDown3 = New NumericUpDown()
        Me.NumericUpDown2 = New NumericUpDown()
        Me.NumericUpDown1 = New NumericUpDown()
        Me.Button10 = New Button()
        Me.Button9 = New Button()
        Me.GroupBox5 = New GroupBox()
        Me.Label44 = New Label()
        Me.Label64 = New Label()
        Me.Label65 = New Label()
        Me.Label66 = New Label()
        Me.Label70 = New Label()
        Me.Label72 = New Label()
        Me.Label82 = New Label()
        Me.Label84 = New Label()
        Me.Button11 = New Button()
        Me.Button13 = New Button()
        Me.GroupBox13 = New GroupBox()
        Me.Chart1 = New Chart()
        Me.RadioButton4 = New RadioButton()
        Me.RadioButton5 = New RadioButton()
        Me.CheckBox1 = New CheckBox()
        Me.Button12 = New Button()
        Me.StatusStrip1 = New StatusStrip()
        Me.ToolStripStatusLabel1 = New ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New ToolStripProgressBar()
        '
        'Timer1: polls the port; SetUIEnables starts it
        '
        Me.Timer1.Interval = 100
        Me.OpenFileDialog1.Filter = "Intel HEX files (*.hex)|*.hex|All files (*.*)|*.*"
        Me.SaveFileDialog1.Filter = "CSV files (*.csv)|*.csv"
        Me.SaveFileDialog1.DefaultExt = "csv"
        '
        'GroupBox1: connection
        '
        Me.GroupBox1.Text = "Connection"
        Me.GroupBox1.SetBounds(12, 12, 300, 84)
        Me.GroupBox1.Controls.AddRange(New Control() {Me.ComboBox3, Me.Button1, Me.Button28})
        Me.ComboBox3.DropDownStyle = ComboBoxStyle.DropDownList
        Me.ComboBox3.SetBounds(10, 22, 180, 21)
        Me.Button1.Text = "Rescan ports"
        Me.Button1.SetBounds(200, 20, 90, 25)
        Me.Button28.Text = "Open"
        Me.Button28.Enabled = False
        Me.Button28.SetBounds(200, 50, 90, 25)
        '
        'GroupBox8: the device's firmware; enabled once the port is open
        '
        Me.GroupBox8.Text = "Device"
        Me.GroupBox8.Enabled = False
        Me.GroupBox8.SetBounds(12, 102, 300, 84)
        Me.GroupBox8.Controls.AddRange(New Control() {Me.Button2, Me.Button3, Me.Button4})
        Me.Button2.Text = "Update firmware..."
        Me.Button2.SetBounds(10, 20, 135, 25)
        Me.Button3.Text = "Read firmware version"
        Me.Button3.Enabled = False
        Me.Button3.SetBounds(155, 20, 135, 25)
        Me.Button4.Text = "Read serial number"
        Me.Button4.Enabled = False
        Me.Button4.SetBounds(155, 50, 135, 25)
        '
        'Panel2: manual drive controls
        '
        Me.Panel2.Enabled = False
        Me.Panel2.SetBounds(12, 192, 300, 126)
        Me.Panel2.Controls.AddRange(New Control() {Me.GroupBox6, Me.GroupBox7})
        Me.GroupBox6.Text = "Engine"
        Me.GroupBox6.Enabled = False
        Me.GroupBox6.SetBounds(0, 0, 300, 58)
        Me.GroupBox6.Controls.AddRange(New Control() {Me.Button6, Me.Button7})
        Me.Button6.Text = "Start engine"
        Me.Button6.Enabled = False
        Me.Button6.SetBounds(10, 22, 135, 25)
        Me.Button7.Text = "Stop"
        Me.Button7.SetBounds(155, 22, 135, 25)
        Me.GroupBox7.Text = "Hall sensor test"
        Me.GroupBox7.Enabled = False
        Me.GroupBox7.SetBounds(0, 64, 300, 58)
        Me.GroupBox7.Controls.AddRange(New Control() {Me.Button14, Me.Button15, Me.Button16})
        Me.Button14.Text = "Hall A test"
        Me.Button14.Enabled = False
        Me.Button14.SetBounds(10, 22, 88, 25)
        Me.Button15.Text = "Hall B test"
        Me.Button15.Enabled = False
        Me.Button15.SetBounds(106, 22, 88, 25)
        Me.Button16.Text = "Hall C test"
        Me.Button16.Enabled = False
        Me.Button16.SetBounds(202, 22, 88, 25)
        '
        'GroupBox4: live measurements
        '
        Me.GroupBox4.Text = "Measurements"
        Me.GroupBox4.SetBounds(12, 324, 300, 146)
        AddRows(Me.GroupBox4, 150, 100, 24, {"Speed:", "PWM duty cycle:", "Current:", "Battery voltage:", "FET temperature:"},
                {Me.Label15, Me.Label16, Me.Label17, Me.Label18, Me.Label36})
        '
        'Panel1: one GroupBox per status-register byte, in byte order, each with one Label per
        'bit, lowest bit first
        '
        Me.Panel1.Enabled = False
        Me.Panel1.SetBounds(666, 12, 320, 300)
        Me.Panel1.Controls.AddRange(New Control() {Me.Label86, Me.GroupBox9, Me.GroupBox10, Me.GroupBox11, Me.GroupBox12})
        Me.Label86.Text = "Status registers (a set bit is shown enabled):"
        Me.Label86.Location = New Point(0, 4)
        Me.Label86.AutoSize = True
        Dim named As String() = {"", "", "", "Start / Hall", "Manual drive", "", "", "",
                                 "", "", "", "Battery V", "Battery V", "", "", "FET temp."}
        Dim statusBoxes As GroupBox() = {Me.GroupBox9, Me.GroupBox10, Me.GroupBox11, Me.GroupBox12}
        For b As Integer = 0 To 3
            statusBoxes(b).Text = "Byte " & b
            statusBoxes(b).SetBounds(0, 24 + 68 * b, 320, 64)
            For bit As Integer = 0 To 7
                Dim bitLabel As New Label()
                bitLabel.Text = If(8 * b + bit < named.Length AndAlso named(8 * b + bit) <> "", named(8 * b + bit), "Bit " & bit)
                bitLabel.SetBounds(8 + 77 * (bit Mod 4), 20 + 20 * (bit \ 4), 75, 18)
                statusBoxes(b).Controls.Add(bitLabel)
            Next
        Next
        '
        'GroupBox2: engine starting settings, in the byte order that Button8 sends
        '
        Me.GroupBox2.Text = "Engine starting settings"
        Me.GroupBox2.Enabled = False
        Me.GroupBox2.SetBounds(324, 12, 330, 304)
        AddRows(Me.GroupBox2, 180, 140, 28, {"Byte 1 (value × 30):", "Byte 2 (value ÷ 100):", "Byte 3:", "Byte 4:", "Byte 5:", "Byte 6:"},
                {Me.NumericUpDown10, Me.NumericUpDown11, Me.ComboBox12, Me.ComboBox13, Me.NumericUpDown14, Me.NumericUpDown15})
        AddRows(Me.GroupBox2, 180, 140, 0, {"Byte 8:"}, {Me.ComboBox16}, 240)
        Me.GroupBox2.Controls.AddRange(New Control() {Me.CheckBox30, Me.CheckBox31, Me.CheckBox32, Me.CheckBox33, Me.Button5, Me.Button8})
        Me.NumericUpDown10.DecimalPlaces = 2
        Me.NumericUpDown10.Increment = 0.1D
        Me.NumericUpDown10.Maximum = 8.5D
        Me.NumericUpDown11.Increment = 100
        Me.NumericUpDown11.Maximum = 25500
        Me.ComboBox12.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5"})
        Me.ComboBox13.Items.AddRange(New Object() {"2", "4", "6", "8", "10", "12", "14"})
        Me.NumericUpDown14.Maximum = 255
        Me.NumericUpDown15.Maximum = 255
        Me.CheckBox30.Text = "Limit flag &&H80"
        Me.CheckBox30.SetBounds(10, 188, 150, 22)
        Me.CheckBox31.Text = "Limit flag &&H40"
        Me.CheckBox31.SetBounds(170, 188, 150, 22)
        Me.CheckBox32.Text = "Limit flag &&H20"
        Me.CheckBox32.SetBounds(10, 210, 150, 22)
        Me.CheckBox33.Text = "Limit flag &&H10"
        Me.CheckBox33.SetBounds(170, 210, 150, 22)
        Me.ComboBox16.Items.AddRange(New Object() {"0", "1", "2", "3"})
        Me.Button5.Text = "Read settings"
        Me.Button5.Enabled = False
        Me.Button5.SetBounds(10, 270, 150, 25)
        Me.Button8.Text = "Write settings"
        Me.Button8.Enabled = False
        Me.Button8.SetBounds(170, 270, 150, 25)
        '
        'GroupBox3: communications (CAN) settings, in the byte order that Button9 sends
        '
        Me.GroupBox3.Text = "Communications (CAN) settings"
        Me.GroupBox3.Enabled = False
        Me.GroupBox3.SetBounds(324, 322, 330, 236)
        AddRows(Me.GroupBox3, 180, 140, 28, {"Byte 1:", "Byte 2 (mask):", "Byte 4:", "Byte 5:", "Byte 6:", "Byte 7:"},
                {Me.ComboBox2, Me.ComboBox1, Me.NumericUpDown4, Me.NumericUpDown3, Me.NumericUpDown2, Me.NumericUpDown1})
        Me.GroupBox3.Controls.AddRange(New Control() {Me.Button10, Me.Button9})
        Me.ComboBox2.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7"})
        Me.ComboBox1.Items.AddRange(New Object() {"0", "1", "3", "7"})
        Me.NumericUpDown4.Maximum = 255
        Me.NumericUpDown3.Maximum = 255
        Me.NumericUpDown2.Maximum = 255
        Me.NumericUpDown1.Maximum = 255
        Me.Button10.Text = "Read settings"
        Me.Button10.Enabled = False
        Me.Button10.SetBounds(10, 196, 150, 25)
        Me.Button9.Text = "Write settings"
        Me.Button9.Enabled = False
        Me.Button9.SetBounds(170, 196, 150, 25)
        '
        'GroupBox5: statistics
        '
        Me.GroupBox5.Text = "Statistics"
        Me.GroupBox5.SetBounds(666, 322, 320, 240)
        AddRows(Me.GroupBox5, 180, 135, 22, {"SPC:", "FC:", "Last failure code:", "Last failure time:", "Last failure PTP:", "Total runs:", "Successful runs:", "Mean time per successful run:"},
                {Me.Label44, Me.Label64, Me.Label66, Me.Label65, Me.Label70, Me.Label72, Me.Label82, Me.Label84})
        Me.GroupBox5.Controls.AddRange(New Control() {Me.Button11, Me.Button13})
        Me.Button11.Text = "Read statistics"
        Me.Button11.Enabled = False
        Me.Button11.SetBounds(10, 204, 145, 25)
        Me.Button13.Text = "Clear statistics"
        Me.Button13.Enabled = False
        Me.Button13.SetBounds(165, 204, 145, 25)
        '
        'GroupBox13: the live chart, its range mode and the CSV log
        '
        Me.GroupBox13.Text = "Chart"
        Me.GroupBox13.SetBounds(12, 568, 974, 300)
        Me.GroupBox13.Controls.AddRange(New Control() {Me.Chart1, Me.RadioButton4, Me.RadioButton5, Me.CheckBox1, Me.Button12})
        Dim ChartArea1 As New ChartArea()
        ChartArea1.AxisX.Minimum = 0
        Me.Chart1.ChartAreas.Add(ChartArea1)
        Me.Chart1.Series.Add(New Series("Speed [RPM]"))
        Me.Chart1.Series.Add(New Series("PWM duty cycle [%]"))
        Me.Chart1.Series.Add(New Series("Current [A]"))
        Me.Chart1.Series.Add(New Series("Battery voltage [V]"))
        Me.Chart1.Series.Add(New Series("FET temperature [C]"))
        Me.Chart1.SetBounds(10, 20, 780, 270)
        Me.RadioButton4.Text = "Start / stop"
        Me.RadioButton4.SetBounds(800, 24, 170, 22)
        Me.RadioButton5.Text = "Continuous (10 s)"
        Me.RadioButton5.Checked = True
        Me.RadioButton5.SetBounds(800, 48, 170, 22)
        Me.CheckBox1.Text = "Overlay runs"
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.SetBounds(816, 72, 150, 22)
        Me.Button12.Text = "Start logging"
        Me.Button12.Enabled = False
        Me.Button12.SetBounds(800, 110, 160, 25)
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1})
        Me.ToolStripStatusLabel1.Text = "Not connected."
        Me.ToolStripProgressBar1.Visible = False
        Me.ToolStripProgressBar1.Size = New Size(300, 16)
        '
        'Form1
        '
        Me.ClientSize = New Size(998, 900)
        Me.Controls.AddRange(New Control() {Me.GroupBox1, Me.GroupBox8, Me.Panel2, Me.GroupBox4, Me.Panel1, Me.GroupBox2, Me.GroupBox3, Me.GroupBox5, Me.GroupBox13, Me.StatusStrip1})
        Me.Text = "Engine Starter"
    End Sub

    ''' <summary>
    ''' Adds one row per control to the container: a caption at the left, the control at column x.
    ''' Drop-down lists take their items as they are.
    ''' </summary>
    Private Shared Sub AddRows(container As Control, x As Integer, width As Integer, rowHeight As Integer,
                               captions As String(), controls As Control(), Optional top As Integer = 22)
        For i As Integer = 0 To controls.Length - 1
            container.Controls.Add(New Label() With {.Text = captions(i), .Location = New Point(10, top + 2 + rowHeight * i), .AutoSize = True})
            controls(i).SetBounds(x, top + rowHeight * i, width, 20)
            If TypeOf controls(i) Is ComboBox Then CType(controls(i), ComboBox).DropDownStyle = ComboBoxStyle.DropDownList
            container.Controls.Add(controls(i))
        Next
    End Sub

End Class
