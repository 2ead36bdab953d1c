' Declares designer-held controls on the form, plus two byte enumerations naming protocol command
' codes and XMODEM control characters.
Imports System.Convert
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label69 As System.Windows.Forms.Label
    Friend WithEvents Label70 As System.Windows.Forms.Label
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents Label85 As System.Windows.Forms.Label
    Friend WithEvents GroupBox12 As GroupBox
    Friend WithEvents Label86 As Label
    Friend WithEvents GroupBox11 As GroupBox
    Friend WithEvents Label87 As Label

    ''' <summary>
    ''' Each code fits in one byte; no member has the value 11, so casting 11 to ConfigCmd gives an
    ''' unnamed value.
    ''' </summary>
    Public Enum ConfigCmd As Byte
        StartByte = &HFE
        Start_Cranking = 0
        Stop_Cranking = 1
        Align = 2
        Reset = 3
        Get_Status_Registers = 4
        Get_Measurements = 5
        Get_Statistics = 6
        Get_Starting_Parameters = 7
        Get_Communications_Parameters = 8
        Get_Serial_Number = 9
        Get_Firmware_Version = 10
        Clear_Statistics = 12
        Set_Starting_Parameters = 13
        Set_Communications_Parameters = 14
        Set_Serial_Number = 15
    End Enum

    ''' <summary>
    ''' These are the XMODEM control bytes: SOH starts a block, EOT ends the transfer, ACK accepts a
    ''' block, and the receiver sends C to ask for CRC-checked blocks.
    ''' </summary>
    Public Enum Xmodem As Byte
        SOH = &H1
        EOT = &H4
        ACK = &H6
        C = &H43
    End Enum

End Class
