' Joins Form1 to the engine starter stand-in as the program does: a socat pseudo-terminal pair whose
' one end is listed as a serial port, the stand-in (EngineStarter.Device) serving the other end on a
' thread of its own, and Form1 shown and driven through its controls on the test's message loop.
' Message boxes are answered, and their texts kept, by a WinForms timer that runs inside their
' modal loops; a file dialog is answered the same way, through its own file name box and button.
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading
Imports EngineStarter

Public NotInheritable Class Rig
    Implements IDisposable

    Public ReadOnly PortName As String
    Public ReadOnly Form As New WindowsApplication1.Form1
    Public Device As Device
    ''' <summary>Each message box shown so far: its caption, a line break, its text.</summary>
    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Private fileDialog As FileDialog, fileName As String

    Private ReadOnly deviceEnd As String
    Private socat As Process, devicePort As SerialPort, deviceThread As Thread
    Private ReadOnly answering As New System.Windows.Forms.Timer With {.Interval = 50}
    Private Shared number As Integer = 40

    ''' <summary>Makes the port pair, starts a stand-in on it unless told not to, and shows Form1.</summary>
    Public Sub New(Optional withDevice As Boolean = True, Optional plugged As Boolean = True)
        number += 1
        PortName = "/dev/ttyUSB" & number
        deviceEnd = Path.Combine(Path.GetTempPath(), "engine-starter-" & number)
        If plugged Then Plug()
        If withDevice Then StartDevice(New Device)
        AddHandler answering.Tick, AddressOf AnswerDialogs
        answering.Start()
        Form.Show()
        Pump(Function() Form.Visible)
    End Sub

    Public Sub Plug()
        Unlink()
        socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & PortName & " pty,raw,echo=0,link=" & deviceEnd) With
                              {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Pump(Function() File.Exists(PortName) AndAlso File.Exists(deviceEnd))
        devicePort = New SerialPort(deviceEnd)
        devicePort.Open()
    End Sub

    ''' <summary>Ends the pair as a pulled cable would, while both ends are still open.</summary>
    Public Sub Unplug()
        socat.Kill()
        socat.WaitForExit()
    End Sub

    Private Sub StartDevice(device As Device)
        Me.Device = device
        deviceThread = New Thread(Sub() device.Run(devicePort)) With {.IsBackground = True}
        deviceThread.Start()
    End Sub

    ''' <summary>Stops the stand-in and leaves its end of the line to the test.</summary>
    Public Function TakeLine() As SerialPort
        Device.Shutdown()
        deviceThread.Join()
        devicePort.DiscardInBuffer()
        Return devicePort
    End Function

    ''' <summary>Picks the stand-in's port and clicks Open.</summary>
    Public Sub Connect()
        Form.ComboBox3.SelectedItem = PortName
        Form.Button28.PerformClick()
        Pump(Function() Form.Button3.Enabled)
    End Sub

    ''' <summary>Runs the message loop until the condition holds; fails after the timeout.</summary>
    Public Sub Pump(condition As Func(Of Boolean), Optional seconds As Double = 5)
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Do Until condition()
            If clock.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("condition not met; messages: " & String.Join(" | ", Messages))
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Runs the message loop for a while.</summary>
    Public Sub Wait(seconds As Double)
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Pump(Function() clock.Elapsed.TotalSeconds >= seconds, seconds + 1)
    End Sub

    Public Sub AnswerFile(dialog As FileDialog, name As String)
        fileDialog = dialog
        fileName = name
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        For Each open As Form In Application.OpenForms.Cast(Of Form).ToList
            If open.GetType.Name = "MessageBoxForm" AndAlso open.Visible Then
                Messages.Add(open.Text & vbLf & CStr(open.GetType.GetField("msgbox_text", flags).GetValue(open)))
                open.DialogResult = Answer
            End If
        Next
        If fileDialog IsNot Nothing Then
            Dim dialogForm = CType(GetType(FileDialog).GetField("form", flags).GetValue(fileDialog), Form)
            If dialogForm IsNot Nothing AndAlso dialogForm.Visible Then
                CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(fileDialog), ComboBox).Text = fileName
                CType(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(fileDialog), Button).PerformClick()
                fileDialog = Nothing
            End If
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Form.IsDisposed Then Form.Close()
        answering.Dispose()
        Device?.Shutdown()
        deviceThread?.Join()
        devicePort?.Close()
        If socat IsNot Nothing AndAlso Not socat.HasExited Then socat.Kill()
        socat?.WaitForExit()
        Unlink()
    End Sub

    ''' <summary>Removes the pair's links, which a killed socat leaves behind.</summary>
    Private Sub Unlink()
        File.Delete(PortName)
        File.Delete(deviceEnd)
    End Sub
End Class
