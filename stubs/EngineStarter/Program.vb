' Console start of the engine starter stand-in (Device.vb): serves one serial line until it is
' stopped. Usage: EngineStarter.exe PORT [--serial N] [--firmware N] [--voltage V]
' [--temperature C] [--image FILE]
Module Program
    Function Main(args As String()) As Integer
        If args.Length = 0 OrElse args.Length Mod 2 = 0 Then
            Console.Error.WriteLine("usage: EngineStarter.exe PORT [--serial N] [--firmware N] [--voltage V] [--temperature C] [--image FILE]")
            Return 2
        End If
        Dim device As New Device
        For i As Integer = 1 To args.Length - 1 Step 2
            Select Case args(i)
                Case "--serial" : device.SerialNumber = CInt(args(i + 1))
                Case "--firmware" : device.FirmwareVersion = CInt(args(i + 1))
                Case "--voltage" : device.BatteryVoltage = Double.Parse(args(i + 1), Globalization.CultureInfo.InvariantCulture)
                Case "--temperature" : device.FetTemperature = CInt(args(i + 1))
                Case "--image" : device.ImageFile = args(i + 1)
                Case Else
                    Console.Error.WriteLine("unknown option " & args(i))
                    Return 2
            End Select
        Next
        Using port As New SerialPort(args(0))
            port.Open()
            Console.WriteLine("Engine starter stand-in on " & args(0))
            device.Run(port)
        End Using
        Return 0
    End Function
End Module
