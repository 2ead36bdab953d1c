Imports EngineStarter

Public Class JobTests
    <Fact>
    Public Sub StartUpSelectsTheDefaultSettingsAndListsThePorts()
        Using rig As New Rig
            Assert.Equal(0, rig.Form.ComboBox1.SelectedIndex)
            Assert.Equal(0, rig.Form.ComboBox2.SelectedIndex)
            Assert.Equal(5, rig.Form.ComboBox12.SelectedIndex)
            Assert.Equal(6, rig.Form.ComboBox13.SelectedIndex)
            Assert.Equal(3, rig.Form.ComboBox16.SelectedIndex)
            Assert.Contains(rig.PortName, rig.Form.ComboBox3.Items.Cast(Of String))
            Assert.False(rig.Form.Button28.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OpenAndCloseTheConnection()
        Using rig As New Rig
            rig.Connect()
            Assert.Equal("Connected on " & rig.PortName & ".", rig.Form.ToolStripStatusLabel1.Text)
            Assert.Equal("Close", rig.Form.Button28.Text)
            Assert.True(rig.Form.SerialPort1.IsOpen)
            rig.Form.Button28.PerformClick()
            Assert.Equal("Disconnected.", rig.Form.ToolStripStatusLabel1.Text)
            Assert.False(rig.Form.SerialPort1.IsOpen)
            Assert.False(rig.Form.Button3.Enabled)
        End Using
    End Sub
End Class
