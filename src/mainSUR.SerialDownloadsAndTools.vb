' Talks to a SUR device over the serial port of the mainSUR form and turns its replies into form
' fields, labels and text files. SURcommand is the one low-level sender: it drops stale input,
' sends an escape and then the command one character at a time. ReadReply, WriteEE, ReadEE and
' WriteTime build on it, and ResetAndRefresh uses them to reload the status line and the 256-byte
' EEPROM image. The menu handlers for reprogramming, record downloads, erase and factory reset run
' only while the shared SURstatus is "Connected", and they set it to "Error" on failure. When
' SURstatus is "Debug", the timer echoes incoming bytes instead.
Imports System.IO.Ports
Imports System.Threading
Imports System.IO

Partial Public Class mainSUR
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Sends an escape, then the command to the SUR one character at a time (p = program, t = set time)
    ''' </summary>
    Private Sub SURcommand(ByVal command As String)

        Dim I As Short
        ' The pause and the discard throw away bytes left from earlier traffic, so that the reply
        ' read after the escape belongs to this exchange.
        Thread.Sleep(100)
        serialPort.DiscardInBuffer()
        Try
            ' The one-byte answer to the escape goes into the shared inbyte field. If that read
            ' fails or times out, the error is ignored and the command is still sent.
            serialPort.Write(Chr(27))
            inbyte = serialPort.ReadByte
        Catch
        End Try
        Try
            ' Each character is written on its own, with 50 ms between characters, so sending
            ' takes about 50 ms per character. For example, "w00A4" takes about 250 ms.
            For I = 1 To Len(command)
                serialPort.Write(command, (I - 1), 1)
                Thread.Sleep(50)
            Next I
        Catch
            ' The command did not go out; SURstatus tells the caller.
            SURstatus = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Sends the set time command to the SUR and shows the time string it returns
    ''' </summary>
    Private Sub WriteTime(ByVal Hour As String, ByVal Minute As String, ByVal Second As String, ByVal Month As String, ByVal Day As String, ByVal Year As String)

        ' The fields are joined without separators, so each argument must already have the width
        ' the SUR expects. For example, Hour "09" and Minute "05" give "t0905" followed by the
        ' rest.
        Dim Timecommand As String = "t" & Hour & Minute & Second & Month & Day & Year
        SURcommand(Timecommand)
        ' Polls up to 10 times at 10 ms (about 100 ms) until more than five bytes are waiting,
        ' then waits 20 ms more so the rest of the reply can arrive.
        For i = 1 To 10
            Thread.Sleep(10)
            If serialPort.BytesToRead > 5 Then
                Exit For
            End If
        Next i
        Thread.Sleep(20)
        ' rcount is taken once and is also the bound of the copy loop below, so bytes that arrive
        ' after this point stay in the port buffer. readbuffer must hold at least rcount entries.
        rcount = serialPort.BytesToRead
        If serialPort.BytesToRead > 5 Then
            serialPort.Read(readbuffer, 0, rcount)
        Else
            MsgBox("Read Error")
            Exit Sub
        End If
        instring = ""
        ' CR and LF are dropped wherever they appear. For example, eight characters followed by CR
        ' and LF leave eight characters in instring.
        For i = 1 To rcount
            If readbuffer(i - 1) <> vbLf And readbuffer(i - 1) <> vbCr Then
                instring = instring + readbuffer(i - 1)
            End If
        Next
        ' A reply is accepted as a time only if it has more than three characters left after CR
        ' and LF are removed.
        If Len(instring) > 3 Then
            SURstatus = "Connected"
            SURtimeText.Text = instring
        Else
            MsgBox("Time set error")
            SURstatus = "Error"
        End If
    End Sub

    ''' <summary>
    ''' Reads the next reply line that is not empty, without CR/LF; none in time sets SURstatus to
    ''' "Error" and gives ""
    ''' </summary>
    Private Function ReadReply() As String
        Dim reply As String = ""
        Try
            ' ReadLine removes the port's NewLine and Replace removes the CR, so blank lines
            ' between replies are skipped. The loop ends only on a non-empty line or when ReadLine
            ' throws, for example on a timeout.
            Do While reply = ""
                reply = Replace(serialPort.ReadLine, vbCr, "")
            Loop
        Catch
            ' reply is still "" here, because the loop repeats only while reply is empty and a
            ' failed ReadLine never assigns it.
            SURstatus = "Error"
        End Try
        Return reply
    End Function

    ''' <summary>
    ''' Writes one EEPROM byte; address and data are two hex characters each
    ''' </summary>
    Private Sub WriteEE(ByVal address As String, ByVal data As String)
        ' For example, WriteEE("00", "A4") sends "w00A4". The acknowledgement is read and thrown
        ' away; if none arrives, ReadReply sets SURstatus to "Error".
        SURcommand("w" & address & data)
        ReadReply()
    End Sub

    ''' <summary>
    ''' Reads one EEPROM byte; the reply is "AA=DD", the byte as two hex characters at 4
    ''' </summary>
    Private Function ReadEE(ByVal address As String) As String
        ' For example, ReadEE("1F") sends "r1F". If no reply arrives in time, the result is "" and
        ' SURstatus is "Error".
        SURcommand("r" & address)
        Return ReadReply()
    End Function

    ''' <summary>
    ''' Resets the SUR, shows its status line and reads its EEPROM image into the form
    ''' </summary>
    Private Sub ResetAndRefresh()
        Dim status(), row As String
        Dim i, j As Integer

        Try
            ' Any failure in the steps below, such as a short status line, a bad hex row or a
            ' missing label, jumps to the Catch. EEimage and the labels may then be only partly
            ' updated.
            SURcommand("x")
            ' The status line is "id,records,time"; a missing or short reply ends in the Catch.
            status = Split(ReadReply(), ",")
            ' SURid is later used in the default file names of both download handlers.
            SURid = status(0)
            SURidText.Text = SURid
            SURrecordsText.Text = status(1)
            SURtimeText.Text = status(2)
            ' The image comes as 16 rows "AAAA DD DD ...", byte j of a row at column 6 + 3j.
            SURcommand("w?")
            For i = 0 To 15
                row = ReadReply()
                For j = 0 To 15
                    ' Mid is 1-based, so byte 0 of a row is at columns 6-7 (after the four address
                    ' digits and a space) and byte 15 is at columns 51-52. The 16 x 16 loop fills
                    ' EEimage entries 0 to 255. Convert.ToInt16 with base 16 throws on text that
                    ' is not hex.
                    EEimage(i * 16 + j) = Convert.ToInt16(Mid(row, 6 + j * 3, 2), 16)
                Next j
            Next i
            SURversion = EEimage(0)
            ' The five channel settings are stored as triples starting at byte 1: channel i uses
            ' bytes 1+3i, 2+3i and 3+3i. For example, channel 4 uses bytes 13, 14 and 15.
            For i = 0 To 4
                Freq(i) = EEimage(1 + 3 * i)
                Gain(i) = EEimage(2 + 3 * i)
                lTime(i) = EEimage(3 + 3 * i)
                ' The labels are looked up by name, F0Label to T4Label. A name that does not exist
                ' returns Nothing, the Text assignment then throws, and control goes to the Catch.
                ' Str puts a leading space before positive numbers.
                Panel1.Controls("F" & i & "Label").Text = Str(Freq(i))
                Panel1.Controls("G" & i & "Label").Text = Str(Gain(i))
                Panel1.Controls("T" & i & "Label").Text = Str(lTime(i))
            Next i
            SURchannels = EEimage(EE_CHANNELS)
            SURflags = EEimage(EE_FLAGS)
            SURpimin = EEimage(EE_PIMIN)
            SURpimax = EEimage(EE_PIMAX)
            ' Only bit 0 of the flags byte decides whether gtLabel is shown.
            gtLabel.Visible = (SURflags And 1) = 1
            LastChLabel.Text = SURchannels
            ' PIMIN and PIMAX are stored divided by 16, so a stored 5 is shown as 80.
            PIMINLabel.Text = SURpimin * 16
            PIMAXLabel.Text = SURpimax * 16
            ' SURstatus becomes "Connected" only when every step above has succeeded.
            SURstatus = "Connected"
        Catch
            SURstatus = "Error"
        End Try
    End Sub

    ''' <summary>
    ''' Timer handler - used to display incoming serial data on the output line console when in debug mode
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Outside "Debug" the tick does not touch the port, so it does not take bytes meant for
        ' the command handlers.
        If SURstatus = "Debug" Then
            rcount = serialPort.BytesToRead
            If rcount <> 0 Then
                ' Reads exactly the count seen at the start of the tick. Bytes that arrive
                ' meanwhile wait for the next tick.
                For i = 0 To (rcount - 1)
                    SURoutputText.Text = SURoutputText.Text & Chr(serialPort.ReadChar)
                    ' Once the console passes 300 characters it is cut to the last 290. For
                    ' example, 301 characters become 290, so the text stays short while new data
                    ' keeps coming.
                    If (Len(SURoutputText.Text) > 300) Then
                        SURoutputText.Text = Strings.Right(SURoutputText.Text, 290)
                    End If
                Next i
            End If
            Me.Refresh()
        End If
    End Sub

    Private Sub mainSUR_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' An error from closing the port is ignored, so closing the form is never blocked.
        Try
            serialPort.Close()
        Catch ex As Exception
        End Try

        ' Application.Exit raises FormClosing again; the reason tells that call apart.
        If e.CloseReason <> CloseReason.ApplicationExitCall Then Application.Exit()
    End Sub

    ''' <summary>
    ''' StudyPath is the starting folder of the firmware and download file dialogs. It changes only
    ''' when the user confirms with OK.
    ''' </summary>
    Private Sub MenuItemSetFolder_Click(sender As Object, e As EventArgs) Handles MenuItemSetFolder.Click
        Dim FolderBrowserDialog1 As New FolderBrowserDialog

        FolderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.MyComputer
        FolderBrowserDialog1.SelectedPath = StudyPath
        If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            StudyPath = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub ReProgramSURToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReProgramSURToolStripMenuItem.Click


        Dim txt As String
        Dim P As Integer
        Dim ln As Integer
        Dim FName As String
        ' This local inbyte hides the shared field, so the flow-control bytes read here leave the
        ' byte stored by SURcommand unchanged.
        Dim inbyte As Byte
        Dim Pcount As Integer

        If SURstatus = "Connected" Then
            ' Only the exact text "YES" lets programming go ahead; any other answer, including
            ' "yes", stops it.
            txt = InputBox("Are you Sure? If so, type YES", "About to Re-Program SUR")
            If txt <> "YES" Then
                MsgBox("Re-Program Failed:  You must type 'YES' in capital letters", vbOKOnly)
                Exit Sub
            End If
            ToolStripProgressBarDownload.Value = 0
            'get name
            Dim OpenFileDialog2 As New OpenFileDialog
            Try
                OpenFileDialog2.Filter = "SUR Firmware Files (*.hex)|*.hex"
                OpenFileDialog2.DefaultExt = ".hex"
                OpenFileDialog2.InitialDirectory = StudyPath
                Dim Result As DialogResult = OpenFileDialog2.ShowDialog
                If Result <> DialogResult.OK Then
                    Exit Sub
                End If
                FName = OpenFileDialog2.FileName
                If FName = "" Then
                    Exit Sub
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message)
                Exit Sub
            End Try
            ' ln counts every line of the file, comment lines included, and is used only in the
            ' progress message.
            ln = File.ReadAllLines(FName).Length
            Try
                ' EEPROM byte 00, which ResetAndRefresh later reads as SURversion, is set to A4
                ' before the program command is sent.
                WriteEE("00", "A4")
                SURcommand("p")
                SURoutputText.Text = "Programming (" & ln & ")... please wait"
                SURoutputText.Refresh()
                ' The message box blocks until the user clicks, which gives the SUR time to switch
                ' into programming mode before any line is sent.
                MsgBox("Wait for SUR-LED solid on before proceding")
                Pcount = 0
                serialPort.DiscardInBuffer()
                serialPort.ReadTimeout = 200
                ' File number 1 is closed on every exit path: the XON timeout, the normal end and
                ' the Catch.
                FileOpen(1, FName, OpenMode.Input)      'open pgm file
                Do While Not EOF(1)
                    txt = LineInput(1)
                    ' Lines that start with ";" are neither sent nor counted.
                    If Strings.Left(txt, 1) = ";" Then
                        'skip - looks like a comment
                    Else
                        serialPort.WriteLine(txt)       'write line to port 
                        inbyte = 0
                        ' After each line the code waits 20 ms, then polls for about 10 ms more
                        ' for one flow-control byte. If no byte comes, inbyte stays 0 and the next
                        ' line is sent.
                        Thread.Sleep(20)        'wait for SUR to write things to EE
                        For P = 1 To 10
                            Thread.Sleep(1)         'wait for SUR to write things to EE
                            If serialPort.BytesToRead <> 0 Then
                                inbyte = serialPort.ReadByte
                                Exit For
                            End If
                        Next P
                        P = 0
                        If inbyte = XOFF Then     'if XOFF seen
                            ' After XOFF, waits up to 200 x 10 ms, about 2 s, for XON; other bytes
                            ' read meanwhile are dropped.
                            For P = 1 To 200
                                Thread.Sleep(10)
                                If serialPort.BytesToRead <> 0 Then
                                    inbyte = serialPort.ReadByte
                                    If inbyte = XON Then
                                        Exit For
                                    End If
                                End If
                            Next P
                            ' P is 201 only when the loop ran to the end without Exit For, that
                            ' is, when no XON arrived within about 2 s. This case stops
                            ' programming.
                            If P > 200 Then
                                FileClose(1)
                                ToolStripStatusSUR.Text = "Program Error"
                                Me.Refresh()
                                MsgBox("Program Error")
                                Exit Sub
                            End If
                        End If
                        ' The bar counts sent lines. When it reaches 100 it is set back to 0, so
                        ' it cycles through 0 to 99.
                        ToolStripProgressBarDownload.Value = ToolStripProgressBarDownload.Value + 1
                        Pcount = Pcount + 1
                        If ToolStripProgressBarDownload.Value > 99 Then
                            ToolStripProgressBarDownload.Value = 0
                        End If
                        ToolStripStatusSUR.Text = "downloaded " & Str(Pcount)
                    End If
                    Me.Refresh()
                Loop

                FileClose(1)                  'close file
                ToolStripStatusSUR.Text = "Program Complete"
                serialPort.Handshake = Handshake.None
                ToolStripProgressBarDownload.Value = 0
                MsgBox("Program Complete, wait for LED flash before proceding")
                SURstatus = "Connected"
                ' After programming, ResetAndRefresh reloads the settings from the SUR. It sets
                ' SURstatus to "Error" if the SUR does not answer.
                ResetAndRefresh()
            Catch ex As Exception
                FileClose(1)
                MessageBox.Show(ex.Message)
                SURstatus = "Error"
                Me.Refresh()
            End Try
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        Me.Refresh()

    End Sub

    Private Sub SRdownloadStripMenuItem_Click(sender As Object, e As EventArgs) Handles SRdownloadStripMenuItem.Click

        Dim tem As String = ""
        Dim COMfile As Integer = 1
        Dim Sout As StreamWriter
        Dim count As Integer
        Dim receiver As String
        Dim nline As Integer
        Dim carray() As String
        Dim receiveac As Boolean = False
        Dim FilePath As String
        Dim csvFile As Boolean = False
        Dim doneflag As Boolean
        ' Column header of the output file. Each data row written below starts with the receiver
        ' name taken from the first data line.
        Dim hdr As String = "Receiver,Rec#,Time,Date,Freq,Type,ID,Telemetry,Gain(4b)"
        Dim doneact As Boolean = False
        If SURstatus = "Connected" Then
            If MsgBox("Download SR records?", vbYesNoCancel) = vbYes Then
                doneact = True
            End If
            If doneact = False Then Exit Sub

            firsttworecords = 0
            'get name
            Dim SaveFileDialog2 As New SaveFileDialog
            Dim Result As DialogResult
            SaveFileDialog2.Filter = "Text Files (*.csv, *.txt)|*.csv;*.txt"
            SaveFileDialog2.DefaultExt = ".csv"
            SaveFileDialog2.FileName = "SUR_SR_" & SURid & ".csv"
            SaveFileDialog2.InitialDirectory = StudyPath
            Result = SaveFileDialog2.ShowDialog
            If Result <> DialogResult.OK Then
                Exit Sub
            End If
            FilePath = SaveFileDialog2.FileName
            If FilePath = "" Then
                Exit Sub
            End If
            ' EndsWith is case-sensitive, so only names ending in "csv" or "CSV" set csvFile.
            If FilePath.EndsWith("csv") Then
                csvFile = True
            End If
            If FilePath.EndsWith("CSV") Then
                csvFile = True
            End If

            Try
                Sout = New StreamWriter(FilePath)           'write all output to file
            Catch
                MsgBox("Error creating temporary file")
                Exit Sub
            End Try
            ToolStripStatusSUR.Text = "downloading..."
            Me.Refresh()
            count = 0
            nline = 0
            If SURversion > 96 Then
                COMfile = 2                     'version 9.7 code - change to old file download
            End If
            Me.Cursor = Cursors.WaitCursor
            Try
                ToolStripProgressBarDownload.Value = 0
                tem = ""
                receiveac = False
                serialPort.DiscardInBuffer()
                rcount = 0
                Sout.WriteLine(hdr)

                SURcommand("D")
                Do


                    tem = ""
                    ' Each line is given at most 1 s. A timeout sets rcount to -1, which is the
                    ' signal the loop checks to stop.
                    serialPort.ReadTimeout = 1000
                    Try
                        tem = serialPort.ReadLine
                        ' A line that contains "*" is answered with "c" before it is processed. A
                        ' "q" anywhere in a line ends the loop once that line has been handled.
                        If InStr(tem, "*") > 0 Then
                            receiveac = True
                        End If
                        If InStr(tem, "q") > 0 Then
                            doneflag = True
                        End If
                    Catch ex As Exception
                        rcount = -1
                        receiveac = False
                    End Try
                    If rcount > -1 Then     ' if rcount = -1 timeout - done with loop
                        If receiveac = True Then
                            serialPort.Write("c")
                            receiveac = False
                        End If

                        tem = Replace(tem, vbLf, "")
                        tem = Replace(tem, vbCr, "")
                        If Len(tem) > 1 Then
                            ' The first line longer than one character that has no ">>" supplies
                            ' the receiver name: its first comma field, so "A,B,C" gives "A". Such
                            ' lines before it are skipped.
                            If nline = 0 Then
                                If InStr(tem, ">>") = 0 Then
                                    carray = Split(tem, ",")
                                    receiver = carray(0)
                                    nline = nline + 1
                                End If
                            Else
                                ' After the first line, lines that start with "*" are
                                ' acknowledgement markers and are not written. Every other line is
                                ' written as receiver,line.
                                If Mid(tem, 1, 1) <> "*" Then
                                    'format display data into a CSV file
                                    tem = receiver & "," & tem
                                    Sout.WriteLine(tem)
                                    nline = nline + 1
                                End If
                            End If
                        End If

                        ' Progress counts the "*" lines. Int(count / 2) = count / 2 holds only for
                        ' even counts, so the status text changes on counts 2, 4, 6 and so on.
                        If InStr(tem, "*") > 0 Then
                            ToolStripProgressBarDownload.Value = ToolStripProgressBarDownload.Value + 1
                            count = count + 1
                            If ToolStripProgressBarDownload.Value > 99 Then
                                ToolStripProgressBarDownload.Value = 0
                            End If
                            If Int(count / 2) = count / 2 Then          'update status on even records
                                ToolStripStatusSUR.Text = "downloaded " & Str(nline)
                                Me.Refresh()
                            End If
                        End If

                        If doneflag = True Then Exit Do
                    Else
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                SURstatus = "Error"
                Me.Cursor = Cursors.Default
            End Try
            ' The file is closed after both a normal end and an error, so whatever was received
            ' before a failure stays in it.
            Sout.Close()                  'close file
            Me.Cursor = Cursors.Default

            If SURstatus <> "Error" Then SURoutputText.Text = "Done"
            ToolStripProgressBarDownload.Value = 0
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        ToolStripStatusSUR.Text = SURstatus

    End Sub

    Private Sub DownloadStripMenuItem_Click(sender As Object, e As EventArgs) Handles DownloadStripMenuItem.Click

        Dim tem As String
        Dim FilePath As String
        Dim Sout As StreamWriter
        Dim nline As Integer = 0
        If SURstatus = "Connected" Then
            If MsgBox("Download data records?", vbYesNoCancel) <> vbYes Then Exit Sub

            'get name
            Dim SaveFileDialog2 As New SaveFileDialog
            SaveFileDialog2.Filter = "Text Files (*.txt)|*.txt"
            SaveFileDialog2.DefaultExt = ".txt"
            SaveFileDialog2.FileName = "SUR_" & SURid & ".txt"
            SaveFileDialog2.InitialDirectory = StudyPath
            If SaveFileDialog2.ShowDialog <> DialogResult.OK Then Exit Sub
            FilePath = SaveFileDialog2.FileName
            If FilePath = "" Then Exit Sub

            Try
                Sout = New StreamWriter(FilePath)           'write all output to file
            Catch
                MsgBox("Error creating temporary file")
                Exit Sub
            End Try
            ToolStripStatusSUR.Text = "downloading..."
            Me.Refresh()
            Me.Cursor = Cursors.WaitCursor
            ToolStripProgressBarDownload.Value = 0
            ' Lines received after "d" are written to the file as they are, without the CR.
            SURcommand("d")
            ' Each line gets 1 s; the line "q" or a timeout ends the download.
            serialPort.ReadTimeout = 1000
            Try
                Do
                    tem = Replace(serialPort.ReadLine, vbCr, "")
                    If tem = "q" Then Exit Do
                    If tem <> "" Then
                        Sout.WriteLine(tem)
                        nline = nline + 1
                        ' The bar and the status line move every ten records, as for SR Download.
                        If nline Mod 10 = 0 Then
                            ' Mod 100 keeps the bar between 0 and 99. For example, 99 + 1 gives 0.
                            ToolStripProgressBarDownload.Value = (ToolStripProgressBarDownload.Value + 1) Mod 100
                            ToolStripStatusSUR.Text = "downloaded " & Str(nline)
                            Me.Refresh()
                        End If
                    End If
                Loop
            Catch ex As TimeoutException
            Catch ex As Exception
                ' A TimeoutException is caught separately above and counts as the end of the data.
                ' Only other exceptions reach this line and mark the SUR as in error.
                SURstatus = "Error"
            End Try
            ' The file is closed whether the loop ended on "q", on a timeout or on an error, so
            ' the lines already written are kept.
            Sout.Close()                  'close file
            Me.Cursor = Cursors.Default

            If SURstatus <> "Error" Then SURoutputText.Text = "Done"
            ToolStripProgressBarDownload.Value = 0
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        ToolStripStatusSUR.Text = SURstatus

    End Sub

    Private Sub SUReraseStripMenuItem_Click(sender As Object, e As EventArgs) Handles SUReraseStripMenuItem.Click
        ' Erase, like the factory reset below, is confirmed, sent and followed by a reset through
        ' ConfirmAndReset.
        ConfirmAndReset("Erase all records in miniSUR memory?", "e")
    End Sub

    Private Sub RestoreFactoryDefaultsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RestoreFactoryDefaultsToolStripMenuItem.Click
        ConfirmAndReset("Restore miniSUR factory defaults?", "f")
    End Sub

    ''' <summary>
    ''' After the user confirms, sends the command to the SUR, then resets it and refreshes the form
    ''' </summary>
    Private Sub ConfirmAndReset(ByVal question As String, ByVal command As String)
        If SURstatus = "Connected" Then
            If MsgBox(question, vbYesNo) = vbYes Then
                Me.Cursor = Cursors.WaitCursor
                SURcommand(command)
                ' ResetAndRefresh reads the status line and the EEPROM again, so the form shows
                ' the state after the command.
                ResetAndRefresh()
                Me.Cursor = Cursors.Default
            End If
        Else
            MsgBox("'Connect' miniSUR before proceding")
        End If
        ' The status strip shows SURstatus as it ended, including when the user answered No and
        ' nothing was sent.
        ToolStripStatusSUR.Text = SURstatus
        Me.Refresh()
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        ' ProductName and ProductVersion come from the application's assembly information.
        MsgBox(Application.ProductName & " version " & Application.ProductVersion, vbOKOnly, "About")
    End Sub

    Private Sub LaunchHelpToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles LaunchHelpToolStripMenuItem.Click
        MsgBox("Connect/Sync connects to the miniSUR on the port you choose and reads its settings." & vbCrLf &
               "Click a value of the channel map, PIMIN, PIMAX or the last channel to change it." & vbCrLf &
               "Debug On shows what the miniSUR hears as it comes; Debug Off stops it." & vbCrLf &
               "File dialogs open in the project folder: File > Set Project Folder.", vbOKOnly, "Help")
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        ' mainSUR_FormClosing closes the port and ends the program.
        Me.Close()
    End Sub

End Class
