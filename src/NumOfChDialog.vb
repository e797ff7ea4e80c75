''' <summary>
''' A dialog form whose OK and Cancel buttons set the matching DialogResult and then close it, so
''' code that shows the form can tell which button the user chose.
''' </summary>
Public Class NumOfChDialog

    ' OK button event handler
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        Close()

    End Sub

    ' Cancel button event handler
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private Sub NumChNumericUpDown_ValueChanged(sender As Object, e As EventArgs) Handles NumChNumericUpDown.ValueChanged

    End Sub
End Class
