' Handlers on the main form edit single device EEPROM settings (gains, times and channel count),
' clone a whole EEPROM image from a text file, save the device's image to a text file, connect or
' reset, and set the device clock. Each single-setting handler follows the same path: preset a
' dialog with the cached value, send two hex digits with WriteEE, read the same address back with
' ReadEE, then update the cached array, EEimage and the label from the echoed value. SURstatus is
' the shared state: every action requires "Connected", and after each WriteEE and ReadEE the edit
' handlers check for "Error" before they go on. The save handler writes a header line, a bracketed
' id line and then the device's lines, and the open handler reads back the first six lines in that
' same order.
Imports System.IO
Imports Microsoft.Win32
Imports System.IO.Ports
Partial Public Class mainSUR
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Edits the gain at EEPROM address 0b (11), which is also the EEimage index the result is
    ''' cached under.
    ''' </summary>
    Private Sub G3Label_Click(sender As System.Object, e As System.EventArgs) Handles G3Label.Click
        Dim outval As String
        Dim newGain As String

        ' Every device action is refused unless SURstatus is exactly "Connected"; any other state
        ' only shows the reminder message.
        If SURstatus = "Connected" Then
            ' The dialog starts at the cached value, so pressing OK without a change writes the
            ' same byte again.
            GainDialog.GainNumericUpDown.Value = Gain(3) 'Set existing value
            GainDialog.ShowDialog()
            If GainDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                ' Int drops any fraction and Hex gives uppercase digits, and the next line pads
                ' single digits to two: 7 gives "7" and then "07", and 200 gives "C8".
                newGain = Hex(Int(GainDialog.GainNumericUpDown.Value))
                If Len(newGain) = 1 Then newGain = "0" & newGain
                Me.Cursor = Cursors.WaitCursor
                ' The value is read back at once, so the label and cache show what the device
                ' stored and not what was typed.
                WriteEE("0b", newGain)
                If SURstatus <> "Error" Then
                    outval = ReadEE("0b")
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        ' Characters 4 and 5 of the reply hold the stored byte in hex; "C8" parses
                        ' to 200.
                        Gain(3) = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        ' EEimage is indexed by the same number as the hex address, so 0b maps to
                        ' index 11.
                        EEimage(11) = Gain(3)
                        G3Label.Text = Str(Gain(3))
                    End If
                End If
            End If
            ' The cursor is reset even when the dialog was cancelled or an error stopped the
            ' update.
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the other gain handler, using address 0e (14).
    ''' </summary>
    Private Sub G4Label_Click(sender As System.Object, e As System.EventArgs) Handles G4Label.Click
        Dim outval As String
        Dim newGain As String

        If SURstatus = "Connected" Then
            GainDialog.GainNumericUpDown.Value = Gain(4) 'Set existing value
            GainDialog.ShowDialog()
            If GainDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                newGain = Hex(Int(GainDialog.GainNumericUpDown.Value))
                If Len(newGain) = 1 Then newGain = "0" & newGain
                Me.Cursor = Cursors.WaitCursor
                WriteEE("0e", newGain)
                If SURstatus <> "Error" Then
                    outval = ReadEE("0e")
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        Gain(4) = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        EEimage(14) = Gain(4)
                        G4Label.Text = Str(Gain(4))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    ''' <summary>
    ''' Edits a time value at address 03; the time values sit three addresses apart (03, 06, 09, 0c,
    ''' 0f) and map to EEimage indexes 3, 6, 9, 12 and 15.
    ''' </summary>
    Private Sub T0Label_Click(sender As System.Object, e As System.EventArgs) Handles T0Label.Click
        Dim outval As String
        Dim newlT As String

        If SURstatus = "Connected" Then
            lTimeDialog.LTNumericUpDown.Value = lTime(0) 'Set existing value
            lTimeDialog.ShowDialog()
            If lTimeDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                ' Padding works as in the gain handlers: 12 becomes "C" and then "0C".
                newlT = Hex(Int(lTimeDialog.LTNumericUpDown.Value))
                If Len(newlT) = 1 Then newlT = "0" & newlT
                Me.Cursor = Cursors.WaitCursor
                WriteEE("03", newlT)
                If SURstatus <> "Error" Then
                    outval = ReadEE("03")
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        ' The echoed byte, not the dialog value, becomes lTime(0).
                        lTime(0) = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        EEimage(3) = lTime(0)
                        T0Label.Text = Str(lTime(0))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    ''' <summary>
    ''' Same flow for lTime(1) at address 06 (6).
    ''' </summary>
    Private Sub T1Label_Click(sender As System.Object, e As System.EventArgs) Handles T1Label.Click
        Dim outval As String
        Dim newlT As String

        If SURstatus = "Connected" Then
            lTimeDialog.LTNumericUpDown.Value = lTime(1) 'Set existing value
            lTimeDialog.ShowDialog()
            If lTimeDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                newlT = Hex(Int(lTimeDialog.LTNumericUpDown.Value))
                If Len(newlT) = 1 Then newlT = "0" & newlT
                Me.Cursor = Cursors.WaitCursor
                WriteEE("06", newlT)
                If SURstatus <> "Error" Then
                    outval = ReadEE("06")
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        lTime(1) = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        EEimage(6) = lTime(1)
                        T1Label.Text = Str(lTime(1))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    ''' <summary>
    ''' Same flow for lTime(2) at address 09 (9).
    ''' </summary>
    Private Sub T2Label_Click(sender As System.Object, e As System.EventArgs) Handles T2Label.Click
        Dim outval As String
        Dim newlT As String

        If SURstatus = "Connected" Then
            lTimeDialog.LTNumericUpDown.Value = lTime(2) 'Set existing value
            lTimeDialog.ShowDialog()
            If lTimeDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                newlT = Hex(Int(lTimeDialog.LTNumericUpDown.Value))
                If Len(newlT) = 1 Then newlT = "0" & newlT
                Me.Cursor = Cursors.WaitCursor
                WriteEE("09", newlT)
                If SURstatus <> "Error" Then
                    outval = ReadEE("09")
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        lTime(2) = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        EEimage(9) = lTime(2)
                        T2Label.Text = Str(lTime(2))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    ''' <summary>
    ''' Same flow for lTime(3) at address 0c (12).
    ''' </summary>
    Private Sub T3Label_Click(sender As System.Object, e As System.EventArgs) Handles T3Label.Click
        Dim outval As String
        Dim newlT As String

        If SURstatus = "Connected" Then
            lTimeDialog.LTNumericUpDown.Value = lTime(3) 'Set existing value
            lTimeDialog.ShowDialog()
            If lTimeDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                newlT = Hex(Int(lTimeDialog.LTNumericUpDown.Value))
                If Len(newlT) = 1 Then newlT = "0" & newlT
                Me.Cursor = Cursors.WaitCursor
                WriteEE("0c", newlT)
                If SURstatus <> "Error" Then
                    outval = ReadEE("0c")
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        lTime(3) = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        EEimage(12) = lTime(3)
                        T3Label.Text = Str(lTime(3))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    ''' <summary>
    ''' Same flow for lTime(4) at address 0f (15).
    ''' </summary>
    Private Sub T4Label_Click(sender As System.Object, e As System.EventArgs) Handles T4Label.Click
        Dim outval As String
        Dim newlT As String

        If SURstatus = "Connected" Then
            lTimeDialog.LTNumericUpDown.Value = lTime(4) 'Set existing value
            lTimeDialog.ShowDialog()
            If lTimeDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                newlT = Hex(Int(lTimeDialog.LTNumericUpDown.Value))
                If Len(newlT) = 1 Then newlT = "0" & newlT
                Me.Cursor = Cursors.WaitCursor
                WriteEE("0f", newlT)
                If SURstatus <> "Error" Then
                    outval = ReadEE("0f")
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        lTime(4) = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        EEimage(15) = lTime(4)
                        T4Label.Text = Str(lTime(4))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    Private Sub LastChLabel_Click(sender As System.Object, e As System.EventArgs) Handles LastChLabel.Click
        Dim outval As String
        Dim newCh As String
        ' A new dialog instance is made on every click, unlike the shared gain and time dialogs.
        Dim SetNumOfChDialog As New NumOfChDialog()

        If SURstatus = "Connected" Then
            SetNumOfChDialog.NumChNumericUpDown.Value = SURchannels 'Set existing value
            SetNumOfChDialog.ShowDialog()
            If SetNumOfChDialog.DialogResult = Windows.Forms.DialogResult.OK Then
                ' Values of 16 or more give two hex digits and are clamped to "f" on the next
                ' line, so the device never gets more than 15: 20 gives "14", then "f", then "0f";
                ' 9 gives "09".
                newCh = Hex(Int(SetNumOfChDialog.NumChNumericUpDown.Value))
                If Len(newCh) > 1 Then newCh = "f"
                newCh = "0" & newCh
                Me.Cursor = Cursors.WaitCursor
                ' The address is the hex form of EE_CHANNELS, and the same constant indexes
                ' EEimage.
                WriteEE(Hex(EE_CHANNELS), newCh)
                If SURstatus <> "Error" Then
                    outval = ReadEE(Hex(EE_CHANNELS))
                    SURoutputText.Text = outval
                    If SURstatus <> "Error" Then
                        SURchannels = Convert.ToInt16(Mid(outval, 4, 2), 16)
                        EEimage(EE_CHANNELS) = SURchannels
                        ' The count is assigned straight to the label text, so it shows without
                        ' the leading space that Str adds in the other handlers.
                        LastChLabel.Text = SURchannels
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
    End Sub

    ''' <summary>
    ''' Clones a saved EEPROM image onto the connected device: it checks the header and version,
    ''' then writes every byte except address 00 and reads each one back.
    ''' </summary>
    Private Sub OpenToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles OpenToolStripMenuItem.Click
        Dim j As Integer
        Dim question, outval, inline, filestr As String
        Dim param1 As String
        Dim EErow1 As String
        Dim EErow2 As String
        Dim EErow3 As String
        Dim EErow4 As String
        Dim openEEFileDialog1 As New OpenFileDialog
        Dim result As DialogResult
        Dim filePath As String

        If SURstatus = "Connected" Then
            ToolStripProgressBarDownload.Value = 0
            Try
                ' Only .txt files are listed, which matches the name the save handler suggests.
                openEEFileDialog1.Filter = "EE Image Files (*.txt)|*.txt"
                openEEFileDialog1.DefaultExt = ".txt"
                openEEFileDialog1.DefaultExt = ".lst"
                openEEFileDialog1.InitialDirectory = StudyPath
                result = openEEFileDialog1.ShowDialog()
                If result <> DialogResult.OK Then
                    Exit Sub
                End If
                filePath = openEEFileDialog1.FileName
                If filePath = "" Then Exit Sub
                ' File number 1 is also used by the save handler; the Catch block closes it so a
                ' failed read does not leave it open.
                FileOpen(1, filePath, OpenMode.Input)
                inline = LineInput(1)
                ' The first line must be exactly "[EEPROM]", the header the save handler writes.
                If inline <> "[EEPROM]" Then
                    MsgBox("Invalid EEPROM image file")
                    FileClose(1)
                    Exit Sub
                End If
                ' The second line is the bracketed id; the next four lines are EEPROM rows 0 to 3.
                filestr = LineInput(1)
                EErow1 = LineInput(1)
                EErow2 = LineInput(1)
                EErow3 = LineInput(1)
                EErow4 = LineInput(1)
                FileClose(1)
            Catch Exs As Exception
                FileClose(1)
                MessageBox.Show(Exs.Message)
                Exit Sub
            End Try
            ' Mid drops the first and last characters, so "[1234]" is shown as 1234.
            question = "Clone from SUR s/n " & Mid(filestr, 2, Len(filestr) - 2) & " ?"
            If MsgBox(question, MsgBoxStyle.YesNo, "Clone") = MsgBoxResult.No Then Exit Sub
            SURoutputText.Text = ""
            ' Byte fields start at column 6 and are three characters apart (two hex digits and a
            ' separator), so field j is at 6 + j*3; field 0 of row 0 is compared with the device
            ' version and is never written.
            param1 = Mid(EErow1, 6, 2)
            ' This is a text comparison with the version as two hex digits: 18 matches "12", 9
            ' matches "09".
            If param1 <> Strings.Right("0" & Hex(SURversion), 2) Then 'SUR version check
                MsgBox("Version numbers do not match!")
                Exit Sub
            End If
            ' Row 0 writes addresses 01 to 0F; "0" & Hex(10) gives "0A".
            For j = 1 To 15
                param1 = Mid(EErow1, 6 + j * 3, 2)
                WriteEE("0" & Hex(j), param1)
                outval = ReadEE("0" & Hex(j))
                ' The text box builds a comma-separated record of every echoed reply.
                SURoutputText.Text = SURoutputText.Text & outval & ","
                ToolStripProgressBarDownload.Value += 1
                Me.Refresh()
            Next j
            ' Row 1 writes only addresses 10 to 1C (j from 0 to 12), so 13 of its 16 fields are
            ' used.
            For j = 0 To 12
                param1 = Mid(EErow2, 6 + j * 3, 2)
                WriteEE("1" & Hex(j), param1)
                outval = ReadEE("1" & Hex(j))
                SURoutputText.Text = SURoutputText.Text & outval & ","
                ToolStripProgressBarDownload.Value += 1
                Me.Refresh()
            Next j
            ' Rows 2 and 3 are written in full, 20 to 2F and 30 to 3F, which makes 60 writes in
            ' all with the progress bar stepping once for each.
            For j = 0 To 15
                param1 = Mid(EErow3, 6 + j * 3, 2)
                WriteEE("2" & Hex(j), param1)
                outval = ReadEE("2" & Hex(j))
                SURoutputText.Text = SURoutputText.Text & outval & ","
                ToolStripProgressBarDownload.Value += 1
                Me.Refresh()
            Next j
            For j = 0 To 15
                param1 = Mid(EErow4, 6 + j * 3, 2)
                WriteEE("3" & Hex(j), param1)
                outval = ReadEE("3" & Hex(j))
                SURoutputText.Text = SURoutputText.Text & outval
                ' The comma is left off after the last byte so the record does not end with a
                ' separator.
                If j <> 15 Then SURoutputText.Text = SURoutputText.Text & ","
                ToolStripProgressBarDownload.Value += 1
                Me.Refresh()
            Next j
            ' After cloning, the device is reset and the form refreshed so the screen shows the
            ' new settings.
            ResetAndRefresh()
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        ToolStripStatusSUR.Text = SURstatus
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Saves the device's EEPROM image as "[EEPROM]", "[id]", the device's own lines, then "[END]".
    ''' </summary>
    Private Sub SaveToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles SaveToolStripMenuItem.Click
        Dim i As Int16
        Dim result As DialogResult
        Dim filePath As String
        Dim saveEEFileDialog1 As New SaveFileDialog

        If SURstatus = "Connected" Then
            firsttworecords = 0
            saveEEFileDialog1.Filter = "Text Files (*.txt)|*.txt"
            saveEEFileDialog1.DefaultExt = ".txt"
            saveEEFileDialog1.InitialDirectory = StudyPath
            ' The suggested name includes the device id, for example SUR_EE_1234.txt.
            saveEEFileDialog1.FileName = "SUR_EE_" & SURid & ".txt"
            result = saveEEFileDialog1.ShowDialog()
            If result <> DialogResult.OK Then
                Exit Sub
            End If
            filePath = saveEEFileDialog1.FileName
            If filePath = "" Then Exit Sub
            FileOpen(1, filePath, OpenMode.Output)
            Me.Refresh()
            PrintLine(1, "[EEPROM]")
            PrintLine(1, "[" & SURid & "]")
            Try
                ' "w?" asks the device to send its EEPROM image; the loop then polls every 20 ms,
                ' up to 50 times (about one second), until more than 840 bytes are waiting.
                SURcommand("w?")
                instring = ""
                For i = 1 To 50 'Wait for up to 1 second for next int
                    Threading.Thread.Sleep(20) '20 millisec delay
                    If serialPort.BytesToRead > 840 Then Exit For
                Next
                instring = ""
                ' One more 20 ms pause lets the remaining bytes arrive before the count is taken.
                Threading.Thread.Sleep(20)
                rcount = serialPort.BytesToRead
                ' A short reply is treated as a read error; the file is closed with only the two
                ' header lines in it.
                If serialPort.BytesToRead > 840 Then
                    serialPort.Read(readbuffer, 0, rcount) 'read EEPROM image
                Else
                    MsgBox("Read Error")
                    FileClose(1)
                    Exit Sub
                End If
                instring = ""
                ' Starting at 3 skips the first two received bytes; the other bytes are gathered
                ' into lines, CR and LF are dropped, and a line is written at each LF.
                For i = 3 To rcount 'this reads the file
                    If readbuffer(i - 1) <> vbLf And readbuffer(i - 1) <> vbCr Then instring = instring & readbuffer(i - 1)
                    If readbuffer(i - 1) = vbLf Then
                        PrintLine(1, instring)
                        instring = ""
                    End If
                Next i
                ' Text after the last LF is never written; "[END]" closes the file, but the open
                ' handler stops after six lines and never reads it.
                PrintLine(1, "[END]")
            Catch Ex As Exception
                ' On a serial error the status becomes "Error" and the error is shown; the file is
                ' still closed with whatever was written, and "Done" is not shown.
                SURstatus = "Error"
                MessageBox.Show(Ex.Message)
            End Try
            FileClose(1)
            ' "Done" appears only when no exception set the status to "Error".
            If SURstatus <> "Error" Then SURoutputText.Text = "Done"
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        ToolStripStatusSUR.Text = SURstatus
    End Sub

    ''' <summary>
    ''' The same menu item connects when not connected and resets and refreshes when already
    ''' connected; the status bar then shows the resulting SURstatus.
    ''' </summary>
    Private Sub ConnectToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ConnectToolStripMenuItem.Click
        If SURstatus = "Connected" Then
            ResetAndRefresh()
        Else
            ConnectSync()
        End If

        ToolStripStatusSUR.Text = SURstatus
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Sets the device clock from the PC's local time, sent as two-digit text fields.
    ''' </summary>
    Private Sub SetSURTimeToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles SetSURTimeToolStripMenuItem.Click
        Dim hr1, min1, sec1, month1, day1, yr1 As String
        If SURstatus = "Connected" Then
            PCdatetime = Date.Now
            ' Str adds a leading space to positive numbers, and LTrim removes it: Str(5) gives "
            ' 5", then "5", then "05" after padding.
            yr1 = LTrim(Str(PCdatetime.Year))
            ' Taking from the third character keeps the last two digits: "2024" gives "24".
            yr1 = Mid(yr1, 3) 'Convert 4 to 2 digit year.
            month1 = LTrim(Str(PCdatetime.Month))
            If Len(month1) = 1 Then month1 = "0" & month1
            ' The day goes through implicit conversion without Str, which gives the same digits
            ' with no space to trim.
            day1 = LTrim(PCdatetime.Day)
            If Len(day1) = 1 Then day1 = "0" & day1
            hr1 = LTrim(Str(PCdatetime.Hour))
            If Len(hr1) = 1 Then hr1 = "0" & hr1
            min1 = LTrim(Str(PCdatetime.Minute))
            If Len(min1) = 1 Then min1 = "0" & min1
            sec1 = LTrim(Str(PCdatetime.Second))
            If Len(sec1) = 1 Then sec1 = "0" & sec1

            Me.Cursor = Cursors.WaitCursor
            WriteTime(hr1, min1, sec1, month1, day1, yr1)
            Me.Cursor = Cursors.Default
            ' The message shows the value captured before sending, not a time read back from the
            ' device.
            MsgBox("Time set to " & PCdatetime & ".", MsgBoxStyle.OkOnly, "Set Time")
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Same as the local-time handler, but the fields come from UTC, and WriteTime gets them with
    ''' no zone marker.
    ''' </summary>
    Private Sub ZuluToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ZuluToolStripMenuItem.Click
        Dim hr1, min1, sec1, month1, day1, yr1 As String

        If SURstatus = "Connected" Then
            ' UtcNow is also kept in PCdatetime, so the message shows the UTC time that was sent.
            PCdatetime = Date.UtcNow
            yr1 = LTrim(Str(PCdatetime.Year))
            yr1 = Mid(yr1, 3) 'Convert 4 to 2 digit year.
            month1 = LTrim(Str(PCdatetime.Month))
            If Len(month1) = 1 Then month1 = "0" & month1
            day1 = LTrim(PCdatetime.Day)
            If Len(day1) = 1 Then day1 = "0" & day1
            hr1 = LTrim(Str(PCdatetime.Hour))
            If Len(hr1) = 1 Then hr1 = "0" & hr1
            min1 = LTrim(Str(PCdatetime.Minute))
            If Len(min1) = 1 Then min1 = "0" & min1
            sec1 = LTrim(Str(PCdatetime.Second))
            If Len(sec1) = 1 Then sec1 = "0" & sec1

            Me.Cursor = Cursors.WaitCursor
            WriteTime(hr1, min1, sec1, month1, day1, yr1)
            Me.Cursor = Cursors.Default
            MsgBox("Time set to " & PCdatetime & ".", MsgBoxStyle.OkOnly, "Set Time")
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        Me.Refresh()
    End Sub

End Class
