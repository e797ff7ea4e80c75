' Lets the main form drive a miniSUR over a serial port: connecting and syncing its clock, reading
' or writing single EE bytes, switching debug mode, and editing channel frequencies, gains and the
' PIMIN/PIMAX limits. The shared string SURstatus gates the handlers. Most act only when it equals
' "Connected", and after each ReadEE or WriteEE call they check that it is not "Error" before
' using the result. Every setting edit follows one path: seed a dialog from the cached value,
' write the new value as a two-digit hex byte, read the same address back, and parse characters
' 4-5 of the reply as hex. That read-back value, not the typed one, then goes into the cached
' variable, EEimage and the label. ConnectSync opens the port before ResetAndRefresh and
' SyncSURtime run, and those two are always called in that order.
Imports System.IO.Ports


Partial Public Class mainSUR
    Inherits System.Windows.Forms.Form

    Private Sub SURmanagerMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'form initialisation
        ' The 200 ms timer drives the debug view and is enabled only by switching debug mode on.
        Timer1.Enabled = False
        Timer1.Interval = 200

        ' Other handlers compare SURstatus against exact literals ("Connected", "Error", "Debug"),
        ' so the spelling of every status value matters.
        SURstatus = "Not Connected"
        ToolStripStatusSUR.Text = SURstatus

        'define relative main path
        StudyPath = Application.StartupPath + "\..\SURsoft DPC\"

        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Sends the address as two hex digits and parses the reply's fourth and fifth characters as
    ''' the data byte. A reply with "3F" there shows as 63.
    ''' </summary>
    Private Sub ReadButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ReadButton.Click
        'read EE
        If SURstatus = "Connected" Then
            Dim valueAHex, Sout As String

            'read selected byte
            valueAHex = Hex(AddressNumericUpDown.Value)
            ' Hex gives no leading zero, so only results from 0 to 15 need padding. For example, 5
            ' becomes "05", while 200 is already "C8".
            If Len(valueAHex) = 1 Then valueAHex = "0" + valueAHex
            ' If ReadEE leaves SURstatus at "Error", the data box keeps its old value instead of
            ' parsing the reply.
            Sout = ReadEE(valueAHex)
            'display read out value
            If SURstatus <> "Error" Then DataNumericUpDown.Value = Convert.ToInt16(Mid(Sout, 4, 2), 16)
        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If
    End Sub

    ''' <summary>
    ''' Writes the data box value to the address box address, both as two-digit hex. No read-back is
    ''' done here, unlike the label handlers.
    ''' </summary>
    Private Sub WriteButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles WriteButton.Click
        'write EE
        If SURstatus = "Connected" Then
            Dim valueAHex, valueDHex As String

            'write selected byte
            valueAHex = Hex(AddressNumericUpDown.Value)
            If Len(valueAHex) = 1 Then valueAHex = "0" + valueAHex
            ' The data byte is padded the same way as the address, so 9 is sent as "09".
            valueDHex = Hex(DataNumericUpDown.Value)
            If Len(valueDHex) = 1 Then valueDHex = "0" + valueDHex
            WriteEE(valueAHex, valueDHex)
        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If
    End Sub
    ''' <summary>
    ''' Refuses when the port is closed or the last operation failed. Otherwise it sends "z1" and
    ''' starts Timer1 for the live view.
    ''' </summary>
    Private Sub DebugOnButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DebugOnButton.Click
        'put SUR in debug mode
        If serialPort.IsOpen And SURstatus <> "Error" Then
            ' Once the status is "Debug", every handler that requires "Connected" refuses.
            ' Settings and EE access stay locked until debug is switched off.
            SURstatus = "Debug"
            Try

                If SURstatus <> "Error" Then
                    ' Stale bytes are dropped before the command, so later reads see only what
                    ' follows "z1".
                    serialPort.DiscardInBuffer()
                    SURcommand("z1")
                End If

                If SURstatus <> "Error" Then
                    'redraw buttons
                    ToolStripStatusSUR.Text = SURstatus
                    SURoutputText.BackColor = SystemColors.HighlightText
                    Me.Refresh()
                    ' Input that arrived while the screen was redrawn is discarded, so the view
                    ' starts with an empty buffer and an empty output box.
                    serialPort.DiscardInBuffer()
                    SURoutputText.Text = ""

                    'start spectrum update
                    Timer1.Enabled = True
                End If

            Catch ex As Exception
                ' Because the guard above rejects "Error", debug mode cannot be re-entered until a
                ' reset or reconnect changes the status.
                SURstatus = "Error"
                ToolStripStatusSUR.Text = SURstatus
                Me.Refresh()
            End Try
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If
    End Sub

    ''' <summary>
    ''' Only an open port is required, not a particular status. This lets the handler leave both
    ''' "Debug" and "Error" states through ResetAndRefresh.
    ''' </summary>
    Private Sub DebugOffButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DebugOffButton.Click
        If Not serialPort.IsOpen Then
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
            Exit Sub
        End If
        Try
            'stop spectrum update
            Timer1.Enabled = False
            SURoutputText.BackColor = SystemColors.ControlLight
            Me.Refresh()
        Catch ex As Exception
            'problem exiting debug mode
            SURstatus = "Error"
            ToolStripStatusSUR.Text = SURstatus
        End Try

        ' ResetAndRefresh runs even when stopping the timer failed. The status strip is then
        ' updated with whatever status it leaves.
        Me.Cursor = Cursors.WaitCursor

        'reset
        ResetAndRefresh()

        'display status
        Me.Cursor = Cursors.Default
        ToolStripStatusSUR.Text = SURstatus
        Me.Refresh()
    End Sub


    ''' <summary>
    ''' If already connected, "No" keeps the current port and only resets and resyncs, "Yes" goes
    ''' through the port dialog again, and "Cancel" does nothing. When not connected, it connects
    ''' directly.
    ''' </summary>
    Private Sub ConSyncButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ConSyncButton.Click
        Dim MBoxOutput As Integer = 0

        'Check if already connected
        If SURstatus = "Connected" Then
            MBoxOutput = MsgBox("New Connection?", vbYesNoCancel)
            If MBoxOutput = vbNo Then
                Me.Cursor = Cursors.WaitCursor
                ResetAndRefresh()

                SyncSURtime()
                Me.Cursor = Cursors.Default

            ElseIf MBoxOutput = vbYes Then
                ConnectSync()
            End If
        Else
            ConnectSync()
        End If
        ' The status strip and cursor are refreshed on every branch, including Cancel and a failed
        ' connect.
        ToolStripStatusSUR.Text = SURstatus
        Me.Cursor = Cursors.Default
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Sets the SUR clock from UTC when CB1 on the connect form is checked
    ''' </summary>
    Private Sub SyncSURtime()
        'Set SUR Time
        If connectForm.CB1.Checked Then
            ' Each field is turned into two digits. Str adds a leading space that LTrim removes,
            ' so month 7 gives " 7", then "7", then "07". The year keeps only its last two digits
            ' through Mid from position 3.
            Dim YearStr, MonthStr, DayStr, HourStr, MinutesStr, SecondsStr As String

            PCdatetime = DateTime.UtcNow

            YearStr = LTrim(Str(PCdatetime.Year))
            YearStr = Mid(YearStr, 3)
            MonthStr = LTrim(Str(PCdatetime.Month))
            If Len(MonthStr) = 1 Then MonthStr = "0" + MonthStr
            DayStr = LTrim(PCdatetime.Day)
            If Len(DayStr) = 1 Then DayStr = "0" + DayStr
            HourStr = LTrim(Str(PCdatetime.Hour))
            If Len(HourStr) = 1 Then HourStr = "0" + HourStr
            MinutesStr = LTrim(Str(PCdatetime.Minute))
            If Len(MinutesStr) = 1 Then MinutesStr = "0" + MinutesStr
            SecondsStr = LTrim(Str(PCdatetime.Second))
            If Len(SecondsStr) = 1 Then SecondsStr = "0" + SecondsStr

            Me.Cursor = Cursors.WaitCursor
            ' WriteTime takes the fields in the order hour, minutes, seconds, month, day, year.
            WriteTime(HourStr, MinutesStr, SecondsStr, MonthStr, DayStr, YearStr)
            Me.Cursor = Cursors.Default

        End If
    End Sub

    ''' <summary>
    ''' Asks for the port, opens it, reads the SUR into the form and syncs its clock
    ''' </summary>
    Private Sub ConnectSync()
        ' Cancelling the port dialog leaves the port and SURstatus unchanged.
        If connectForm.ShowDialog() <> DialogResult.OK Then Exit Sub
        Try
            ' SerialPort does not allow PortName to change while open, so any earlier connection
            ' is closed first.
            If serialPort.IsOpen Then serialPort.Close()
            ' The port's defaults are the SUR's line: 9600 baud, 8N1, no handshake.
            serialPort.PortName = connectForm.PortComboBox.Text
            ' ReadTimeout is in milliseconds. A reply slower than ESCdelay raises a timeout in the
            ' reading code.
            serialPort.ReadTimeout = ESCdelay
            serialPort.Open()
        Catch ex As Exception
            MsgBox(ex.Message)
            ' A failed open marks the status "Error" and skips the reset and clock sync.
            SURstatus = "Error"
            Exit Sub
        End Try
        Me.Cursor = Cursors.WaitCursor
        ResetAndRefresh()
        SyncSURtime()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' PIMIN is stored as one byte and shown multiplied by 16. Entering 100 gives 100/16 = 6.25,
    ''' Int truncates that to 6, "06" is written, and the label shows 96. Values therefore move in
    ''' steps of 16.
    ''' </summary>
    Private Sub PIMINLabel_Click(sender As Object, e As EventArgs) Handles PIMINLabel.Click
        Dim PIMINForm As New PIMINDialog
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            PIMINForm.PIMINNumericUpDown.Value = SURpimin * 16
            PIMINForm.ShowDialog()
            If PIMINForm.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(PIMINForm.PIMINNumericUpDown.Value / 16))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor

                WriteEE(Hex(EE_PIMIN), HexStr)
                If SURstatus <> "Error" Then
                    ' The value is read back so the cache and label reflect what the device
                    ' actually stored.
                    Sout = ReadEE(Hex(EE_PIMIN))
                    SURoutputText.Text = Sout

                    If SURstatus <> "Error" Then
                        SURpimin = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        ' EEimage mirrors device EE contents and is indexed by EE address.
                        EEimage(EE_PIMIN) = SURpimin
                        PIMINLabel.Text = SURpimin * 16
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()

        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Uses the same divide-by-16 storage and multiply-by-16 display as PIMIN.
    ''' </summary>
    Private Sub PIMAXLabel_Click(sender As Object, e As EventArgs) Handles PIMAXLabel.Click
        Dim PIMAXForm As New PIMAXDialog
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            PIMAXForm.PIMAXNumericUpDown.Value = SURpimax * 16
            PIMAXForm.ShowDialog()
            If PIMAXForm.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(PIMAXForm.PIMAXNumericUpDown.Value / 16))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor

                WriteEE(Hex(EE_PIMAX), HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE(Hex(EE_PIMAX))
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        SURpimax = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(EE_PIMAX) = SURpimax
                        PIMAXLabel.Text = SURpimax * 16
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()

        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Channel frequencies sit at EE addresses 01, 04, 07, 0a and 0d, three apart, with gains right
    ''' after them. F0 uses address 01, which matches EEimage(1).
    ''' </summary>
    Private Sub F0Label_Click(sender As Object, e As EventArgs) Handles F0Label.Click
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then

            ' ChDialog is one instance shared by all five frequency labels. It must be seeded each
            ' time, or it would show the last channel's value.
            ChDialog.ChNumericUpDown.Value = Freq(0)
            ChDialog.ShowDialog()
            If ChDialog.DialogResult = DialogResult.OK Then
                ' Int drops any fraction. Unlike PIMIN/PIMAX, the value is written unscaled.
                HexStr = Hex(Int(ChDialog.ChNumericUpDown.Value))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor
                WriteEE("01", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("01")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Freq(0) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(1) = Freq(0)
                        F0Label.Text = Str(Freq(0))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()

        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Frequency of channel 1, stored at EE 04 and mirrored in EEimage(4).
    ''' </summary>
    Private Sub F1Label_Click(sender As Object, e As EventArgs) Handles F1Label.Click
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            ChDialog.ChNumericUpDown.Value = Freq(1)
            ChDialog.ShowDialog()
            If ChDialog.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(ChDialog.ChNumericUpDown.Value))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor
                WriteEE("04", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("04")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Freq(1) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(4) = Freq(1)
                        F1Label.Text = Str(Freq(1))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()

        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Frequency of channel 2, stored at EE 07 and mirrored in EEimage(7).
    ''' </summary>
    Private Sub F2Label_Click(sender As Object, e As EventArgs) Handles F2Label.Click
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            ChDialog.ChNumericUpDown.Value = Freq(2)
            ChDialog.ShowDialog()
            If ChDialog.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(ChDialog.ChNumericUpDown.Value))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor

                WriteEE("07", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("07")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Freq(2) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(7) = Freq(2)
                        F2Label.Text = Str(Freq(2))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()

        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Frequency of channel 3, stored at EE 0a (10) and mirrored in EEimage(10).
    ''' </summary>
    Private Sub F3Label_Click(sender As Object, e As EventArgs) Handles F3Label.Click
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            ChDialog.ChNumericUpDown.Value = Freq(3)
            ChDialog.ShowDialog()
            If ChDialog.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(ChDialog.ChNumericUpDown.Value))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor

                ' The lower-case hex address is sent as written, unlike the upper-case output of
                ' Hex elsewhere.
                WriteEE("0a", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("0a")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Freq(3) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(10) = Freq(3)
                        F3Label.Text = Str(Freq(3))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()

        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Frequency of channel 4, stored at EE 0d (13) and mirrored in EEimage(13).
    ''' </summary>
    Private Sub F4Label_Click(sender As Object, e As EventArgs) Handles F4Label.Click
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            ChDialog.ChNumericUpDown.Value = Freq(4)
            ChDialog.ShowDialog()
            If ChDialog.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(ChDialog.ChNumericUpDown.Value))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor

                WriteEE("0d", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("0d")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Freq(4) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(13) = Freq(4)
                        F4Label.Text = Str(Freq(4))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()

        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub
    ''' <summary>
    ''' Channel gains follow each frequency by one address: 02, 05 and 08. GainDialog is shared by
    ''' all three gain labels, so it is seeded from Gain(n) on each click.
    ''' </summary>
    Private Sub G0Label_Click(sender As Object, e As EventArgs) Handles G0Label.Click
        'change gain
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            GainDialog.GainNumericUpDown.Value = Gain(0)
            GainDialog.ShowDialog()
            If GainDialog.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(GainDialog.GainNumericUpDown.Value))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor
                WriteEE("02", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("02")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Gain(0) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(2) = Gain(0)
                        G0Label.Text = Str(Gain(0))
                    End If
                End If

            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Gain of channel 1 at EE 05, mirrored in EEimage(5). Padding after the cursor change makes no
    ''' difference to the byte sent.
    ''' </summary>
    Private Sub G1Label_Click(sender As Object, e As EventArgs) Handles G1Label.Click
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            GainDialog.GainNumericUpDown.Value = Gain(1)
            GainDialog.ShowDialog()
            If GainDialog.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(GainDialog.GainNumericUpDown.Value))
                Me.Cursor = Cursors.WaitCursor

                If Len(HexStr) = 1 Then HexStr = "0" + HexStr
                WriteEE("05", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("05")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Gain(1) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(5) = Gain(1)
                        G1Label.Text = Str(Gain(1))
                    End If
                End If

            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub

    ''' <summary>
    ''' Gain of channel 2 at EE 08, mirrored in EEimage(8).
    ''' </summary>
    Private Sub G2Label_Click(sender As Object, e As EventArgs) Handles G2Label.Click
        Dim HexStr, Sout As String

        If SURstatus = "Connected" Then
            GainDialog.GainNumericUpDown.Value = Gain(2)
            GainDialog.ShowDialog()
            If GainDialog.DialogResult = DialogResult.OK Then
                HexStr = Hex(Int(GainDialog.GainNumericUpDown.Value))
                If Len(HexStr) = 1 Then HexStr = "0" + HexStr

                Me.Cursor = Cursors.WaitCursor

                WriteEE("08", HexStr)
                If SURstatus <> "Error" Then
                    Sout = ReadEE("08")
                    SURoutputText.Text = Sout
                    If SURstatus <> "Error" Then
                        Gain(2) = Convert.ToInt16(Mid(Sout, 4, 2), 16)
                        EEimage(8) = Gain(2)
                        G2Label.Text = Str(Gain(2))
                    End If
                End If
            End If
            Me.Cursor = Cursors.Default
            Me.Refresh()
        Else
            MsgBox("'Connect' miniSUR before proceding", vbOKOnly)
        End If

    End Sub
End Class
