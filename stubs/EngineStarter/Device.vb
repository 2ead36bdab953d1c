' Stand-in for the engine starter device, which is not here. It answers on a serial line what
' Form1 sends, in the framing Form1 writes and parses: requests are 254, command, length, data;
' replies are 254, command Or 128, length, data. It runs 30 samples a second and keeps no physics:
' a start run ramps speed, duty and current up and ends as successful after RunTicks samples, or
' by stop (failure code 8) or reset (code 9); a Hall test drives a fixed duty until stop.
' Status register bits: byte 0 bit 4 (manual drive allowed) is always set, bit 3 (start and Hall
' tests allowed) while no run or test is going; byte 1 bit 3 is set below LowVoltage, bit 4 above
' HighVoltage, bit 7 above HighTemperature.
' Statistics (14 bytes, counts little-endian): start commands, failed runs, the last run's result
' code, its length in 1/30 s (one byte, capped), its length in 1/30 s again (16 bits), all runs,
' the total length of the successful runs in 1/30 s, successful runs.
' After reset (3) it is in its boot loader: it sends "C" and takes XMODEM-CRC blocks, answering
' ACK to a good or repeated block and NAK to a bad one; EOT is answered with ACK and returns to the
' application, after writing the received image (from address &H400 on) to ImageFile.
Imports System.IO
Imports System.Threading

Public Class Device
    Public Const LowVoltage As Double = 10, HighVoltage As Double = 16, HighTemperature As Integer = 90
    Public Const RunTicks As Integer = 90

    Public SerialNumber As Integer = 12345
    Public FirmwareVersion As Integer = &H103
    Public BatteryVoltage As Double = 12.5
    Public FetTemperature As Integer = 25
    Public ImageFile As String
    Public ReadOnly StartingSettings(7) As Byte
    Public ReadOnly CommunicationsSettings(6) As Byte

    Public StartCount, FailedRuns, LastResult, LastRunTicks, Runs, SuccessfulRunTicks, SuccessfulRuns As Integer
    ''' <summary>The sensor of the last Hall test: 0, 1 or 2 for A, B or C.</summary>
    Public HallSensor As Integer = -1
    ''' <summary>The received firmware image of the last update, from address &amp;H400 on.</summary>
    Public Image As New List(Of Byte)

    Private ReadOnly rx As New List(Of Byte)
    Private bootLoader As Boolean, nextBlock As Byte
    ' Thirtieths of a second between two unasked packets of command 4 and 5; 0 sends none.
    Private ReadOnly interval(5), countdown(5) As Integer
    Private running As Boolean, hallTest As Boolean, ticks As Integer
    Private stopping As Boolean

    ''' <summary>Serves the port until it closes or Shutdown is called.</summary>
    Public Sub Run(port As SerialPort)
        Dim clock = Diagnostics.Stopwatch.StartNew()
        Dim nextTick As Double = 0
        Try
            Do Until stopping
                Dim n As Integer = port.BytesToRead
                If n > 0 Then
                    Dim buf(n - 1) As Byte
                    n = port.Read(buf, 0, n)
                    rx.AddRange(buf.Take(n))
                    Dim reply As Byte() = Receive()
                    If reply.Length > 0 Then port.Write(reply, 0, reply.Length)
                End If
                If clock.Elapsed.TotalMilliseconds >= nextTick Then
                    nextTick += 1000 / 30
                    Dim sample As Byte() = Tick()
                    If sample.Length > 0 Then port.Write(sample, 0, sample.Length)
                End If
                Thread.Sleep(2)
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is InvalidOperationException
            ' The line went away.
        End Try
    End Sub

    ''' <summary>Whether it sends status registers or measurements unasked.</summary>
    Public Function Streaming() As Boolean
        Return interval(4) > 0 OrElse interval(5) > 0
    End Function

    Public Sub Shutdown()
        stopping = True
    End Sub

    ''' <summary>Handles every whole request or block received so far; returns the replies.</summary>
    Private Function Receive() As Byte()
        Dim reply As New List(Of Byte)
        Do
            If bootLoader Then
                If rx.Count = 0 Then Exit Do
                If rx(0) = 4 Then
                    rx.RemoveAt(0)
                    reply.Add(6)
                    bootLoader = False
                    If nextBlock <> 1 AndAlso ImageFile IsNot Nothing Then File.WriteAllBytes(ImageFile, Image.ToArray)
                ElseIf rx(0) = 1 Then
                    If rx.Count < 133 Then Exit Do
                    reply.Add(TakeBlock(rx.GetRange(0, 133).ToArray))
                    rx.RemoveRange(0, 133)
                Else
                    rx.RemoveAt(0)
                End If
            Else
                If rx.Count = 0 Then Exit Do
                If rx(0) <> 254 Then
                    rx.RemoveAt(0)
                    Continue Do
                End If
                If rx.Count < 3 OrElse rx.Count < 3 + rx(2) Then Exit Do
                Dim command As Byte = rx(1)
                Dim data As Byte() = rx.GetRange(3, rx(2)).ToArray
                rx.RemoveRange(0, 3 + data.Length)
                reply.AddRange(Execute(command, data))
            End If
        Loop
        Return reply.ToArray
    End Function

    Private Function TakeBlock(block As Byte()) As Byte
        If block(2) <> (255 - block(1)) Then Return 21
        Dim crc As Integer = Crc16(block, 3, 128)
        If block(131) <> (crc >> 8) OrElse block(132) <> (crc And 255) Then Return 21
        If block(1) = nextBlock Then
            Image.AddRange(block.Skip(3).Take(128))
            nextBlock = CByte((nextBlock + 1) And 255)
        ElseIf block(1) <> CByte((nextBlock + 255) And 255) Then
            Return 21
        End If
        Return 6
    End Function

    ''' <summary>XMODEM's CRC-16: polynomial &amp;H1021, start value 0.</summary>
    Public Shared Function Crc16(data As Byte(), offset As Integer, count As Integer) As Integer
        Dim crc As Integer = 0
        For i As Integer = offset To offset + count - 1
            crc = crc Xor (CInt(data(i)) << 8)
            For bit As Integer = 0 To 7
                crc = If((crc And &H8000) <> 0, (crc << 1) Xor &H1021, crc << 1) And &HFFFF
            Next
        Next
        Return crc
    End Function

    Private Function Execute(command As Byte, data As Byte()) As Byte()
        Select Case command
            Case 0
                StartCount += 1
                If Not running AndAlso Not hallTest Then
                    running = True
                    ticks = 0
                End If
            Case 1
                If running Then EndRun(8)
                hallTest = False
            Case 2
                If Not running AndAlso data.Length >= 2 Then
                    hallTest = True
                    HallSensor = data(1)
                End If
            Case 3
                If running Then EndRun(9)
                hallTest = False
                Array.Clear(interval, 0, interval.Length)
                bootLoader = True
                nextBlock = 1
                Image.Clear()
                Return {67}
            Case 4, 5
                interval(command) = If(data.Length > 0, Math.Max(1, CInt(data(0))), 0)
                countdown(command) = interval(command)
                Return Packet(command)
            Case 6
                Return Statistics(6)
            Case 12
                StartCount = 0 : FailedRuns = 0 : LastResult = 0 : LastRunTicks = 0
                Runs = 0 : SuccessfulRunTicks = 0 : SuccessfulRuns = 0
                Return Statistics(12)
            Case 7
                Return Reply(7, StartingSettings)
            Case 13
                Array.Copy(data, StartingSettings, Math.Min(data.Length, 8))
                Return Reply(13, StartingSettings)
            Case 8
                Return Reply(8, CommunicationsSettings)
            Case 14
                Array.Copy(data, CommunicationsSettings, Math.Min(data.Length, 7))
                Return Reply(14, CommunicationsSettings)
            Case 9
                Return Reply(9, Word(SerialNumber))
            Case 10
                Return Reply(10, Word(FirmwareVersion))
        End Select
        Return {}
    End Function

    Private Sub EndRun(result As Integer)
        running = False
        Runs += 1
        LastResult = result
        LastRunTicks = ticks
        If result = 1 Then
            SuccessfulRuns += 1
            SuccessfulRunTicks += ticks
        Else
            FailedRuns += 1
        End If
    End Sub

    ''' <summary>One sample: advances a run and sends the packets that are due.</summary>
    Private Function Tick() As Byte()
        If bootLoader Then Return {}
        If running Then
            ticks += 1
            If ticks >= RunTicks Then EndRun(1)
        End If
        Dim out As New List(Of Byte)
        For Each command As Byte In {5, 4}
            If interval(command) > 0 Then
                countdown(command) -= 1
                If countdown(command) <= 0 Then
                    countdown(command) = interval(command)
                    out.AddRange(Packet(command))
                End If
            End If
        Next
        Return out.ToArray
    End Function

    Private Function Packet(command As Byte) As Byte()
        If command = 4 Then
            Dim status0 As Integer = 16 Or If(running OrElse hallTest, 0, 8)
            Dim status1 As Integer = If(BatteryVoltage < LowVoltage, 8, 0) Or If(BatteryVoltage > HighVoltage, 16, 0) Or
                                     If(FetTemperature > HighTemperature, 128, 0)
            Return Reply(4, {CByte(status0), CByte(status1), 0, 0})
        End If
        Dim speed As Integer = If(running, 60 * ticks, 0)
        Dim duty As Integer = If(running, Math.Min(1000, 20 * ticks), If(hallTest, 50, 0))
        Dim current As Integer = If(running, Math.Min(60, ticks), If(hallTest, 2, 0))
        Return Reply(5, Word(speed).Concat(Word(duty)).Concat({CByte(current), CByte(Math.Round(BatteryVoltage * 4)), CByte(FetTemperature And 255)}).ToArray)
    End Function

    Private Function Statistics(command As Byte) As Byte()
        Return Reply(command, Word(StartCount).Concat(Word(FailedRuns)).Concat({CByte(LastResult), CByte(Math.Min(255, LastRunTicks))}).
                     Concat(Word(LastRunTicks)).Concat(Word(Runs)).Concat(Word(SuccessfulRunTicks)).Concat(Word(SuccessfulRuns)).ToArray)
    End Function

    Private Shared Function Word(value As Integer) As Byte()
        Return {CByte(value And 255), CByte((value >> 8) And 255)}
    End Function

    Private Shared Function Reply(command As Byte, data As Byte()) As Byte()
        Return New Byte() {254, CByte(command Or 128), CByte(data.Length)}.Concat(data).ToArray
    End Function
End Class
