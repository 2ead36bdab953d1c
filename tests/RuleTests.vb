Imports System.IO.Ports
Imports System.Threading
Imports EngineStarter

''' <summary>The rules the jobs rest on, with the test itself at the device's end of the line.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Bytes 4 and 5 are the speed, little-endian; 1234 is &amp;H4D2, sent as 210 then 4. The other
    ''' bytes read back as 10.0 %, 5 Amps, 12.0 V and 20 °C.
    ''' </summary>
    Private Shared Function Measurement(rpm As Integer) As Byte()
        Return {254, 133, 7, CByte(rpm And 255), CByte(rpm >> 8), 100, 0, 5, 48, 20}
    End Function

    <Fact>
    Public Sub ParserResynchronisesAndJoinsSplitPackets()
        Using rig As New Rig
            rig.Connect()
            ' From here the test writes raw bytes to the form, with no device thread answering.
            Dim line As SerialPort = rig.TakeLine()
            ' A stray byte, a 254 whose next byte is no reply, and a reply too short for its case.
            line.Write({51, 254, 5, 7, 254, 133, 2, 9, 9}, 0, 9)
            ' The good packet is still shown after the garbage, so the parser dropped the short
            ' reply rather than merging it with what followed.
            line.Write(Measurement(1234), 0, 10)
            rig.Pump(Function() rig.Form.Label15.Text = "1234 RPM")
            Assert.Equal({"10.0 %", "5 Amps", "12.0 V", "20 °C"}, {rig.Form.Label16.Text, rig.Form.Label17.Text, rig.Form.Label18.Text, rig.Form.Label36.Text})
            ' A packet split across reads is parsed once its last byte comes.
            line.Write(Measurement(2345), 0, 5)
            ' 0.4 s with half a packet pending leaves the old speed in place.
            rig.Wait(0.4)
            Assert.Equal("1234 RPM", rig.Form.Label15.Text)
            line.Write(Measurement(2345), 5, 5)
            rig.Pump(Function() rig.Form.Label15.Text = "2345 RPM")
        End Using
    End Sub

    ''' <summary>
    ''' Plays the boot loader: answers the reset with "C", NAKs each block nakCount times before its
    ''' ACK, and keeps every copy of every block it receives.
    ''' </summary>
    Private Shared Function BootLoader(line As SerialPort, nakCount As Integer) As (Thread, List(Of Byte()))
        ' Every received copy is kept, including repeats, so the test can count NAKed retries.
        Dim blocks As New List(Of Byte())
        Dim serve = Sub()
                        line.ReadTimeout = 5000
                        ' A sliding 24-bit window over the incoming bytes waits for the sequence
                        ' FE 03 00 before the session starts.
                        Dim last3 As Integer = 0
                        Do Until last3 = &HFE0300
                            last3 = ((last3 << 8) Or line.ReadByte) And &HFFFFFF
                        Loop
                        ' 67 is "C", which asks for CRC mode. 4 is EOT and is acknowledged with 6
                        ' (ACK); 21 is NAK.
                        line.Write({67}, 0, 1)
                        Do
                            Dim first As Integer = line.ReadByte
                            If first = 4 Then
                                line.Write({6}, 0, 1)
                                Return
                            End If
                            ' A block is 133 bytes: header byte, block number, its complement, 128
                            ' data bytes and two CRC bytes.
                            Dim block(132) As Byte
                            block(0) = CByte(first)
                            For i As Integer = 1 To 132
                                block(i) = CByte(line.ReadByte)
                            Next
                            blocks.Add(block)
                            ' Copies are counted per block number, so with nakCount 1 each block
                            ' is NAKed once and then ACKed. The thread stops at ten copies of one
                            ' block.
                            Dim copies As Integer = blocks.Where(Function(b) b(1) = block(1)).Count
                            line.Write({If(copies > nakCount, 6, 21)}, 0, 1)
                            If copies >= 10 Then Return
                        Loop
                    End Sub
        ' A read timeout ends the thread quietly once the sender stops talking.
        Dim server As New Thread(Sub()
                                     Try
                                         serve()
                                     Catch ex As TimeoutException
                                     End Try
                                 End Sub)
        server.Start()
        Return (server, blocks)
    End Function

    <Fact>
    Public Sub XmodemSendsCrcBlocksAndRepeatsThemOnNak()
        Using rig As New Rig
            rig.Connect()
            Dim line As SerialPort = rig.TakeLine()
            rig.Answer = DialogResult.Yes
            Dim firmware As Byte() = Nothing
            Dim hex As String = JobTests.HexFile(True, True, firmware)

            Dim session = BootLoader(line, 1)
            rig.AnswerFile(rig.Form.OpenFileDialog1, hex)
            rig.Form.Button2.PerformClick()
            session.Item1.Join()
            Assert.Equal("Firmware updated.", rig.Form.ToolStripStatusLabel1.Text)
            ' 256 bytes make two 128-byte blocks, each sent twice, giving 1, 1, 2, 2.
            Assert.Equal({1, 1, 2, 2}, session.Item2.Select(Function(b) CInt(b(1))))
            For Each block As Byte() In session.Item2
                Assert.Equal(255 - block(1), block(2))
                ' The CRC covers the 128 data bytes from index 3 and is sent high byte first.
                Dim crc As Integer = Device.Crc16(block, 3, 128)
                Assert.Equal({crc >> 8, crc And 255}, {CInt(block(131)), CInt(block(132))})
            Next
            ' The first copies of block 1 and block 2 together give back the whole image.
            Assert.Equal(firmware, session.Item2(0).Skip(3).Take(128).Concat(session.Item2(2).Skip(3).Take(128)))

            ' With nakCount 99 every copy is NAKed, so the session ends after ten copies.
            session = BootLoader(line, 99)
            rig.AnswerFile(rig.Form.OpenFileDialog1, hex)
            rig.Form.Button2.PerformClick()
            session.Item1.Join()
            Assert.Equal(10, session.Item2.Count)
            Assert.Equal("Communications Error" & vbLf & "Xmodem block retransmission limit exceeded." & vbCrLf & vbCrLf & "Firmware update aborted.", rig.Messages.Last)
            Assert.Equal("Firmware update unsuccessful - please try again.", rig.Form.ToolStripStatusLabel1.Text)
        End Using
    End Sub
End Class
