Imports System.IO.Ports

Public Class connectForm

    Private Sub connectForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The list offers the machine's serial ports; a device path can also be typed in.
        PortComboBox.Items.AddRange(SerialPort.GetPortNames())
        If PortComboBox.Text = "" And PortComboBox.Items.Count > 0 Then PortComboBox.SelectedIndex = 0
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
