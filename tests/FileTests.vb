Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The files that the program writes and reads are checked line by line against the receiver's own
''' replies.
''' </summary>
Public Class FileTests
    <Fact>
    Public Sub SaveWritesTheImageBetweenItsMarkers()
        Rig.Test(Sub(r)
                     r.Connect()
                     ' w2042 puts 0x42 at byte 20, so the saved image differs from the defaults in
                     ' row 0020.
                     r.Ask("w2042")
                     Dim image = Save(r, "ee.txt")
                     ' There are 19 lines: the two markers, the sixteen 16-byte rows of the
                     ' 256-byte image in the same form as the receiver's w? dump, and [END].
                     Assert.Equal(19, image.Length)
                     Assert.Equal({"[EEPROM]", "[4711]"}, image.Take(2))
                     Assert.Equal(r.Ask("w?"), image.Skip(2).Take(16))
                     Assert.Equal("[END]", image(18))
                 End Sub)
    End Sub

    <Fact>
    Public Sub CloneWritesBackTheSavedBytesAndRefreshes()
        Rig.Test(Sub(r)
                     r.Connect()
                     ' Three bytes are changed (01, 20, 3F) and saved, and then f restores the
                     ' receiver's defaults, so only the clone can bring them back.
                     r.Ask("w0150")
                     r.Ask("w2042")
                     r.Ask("w3F07")
                     Dim image = Save(r, "ee.txt")
                     r.Ask("f")
                     r.AnswerFile(Path.Combine(r.Folder, "ee.txt"))
                     r.AnswerMessage("Yes")
                     r.Menu("OpenToolStripMenuItem")
                     Assert.Equal("Clone from SUR s/n 4711 ?", r.Messages.Single())
                     ' The cloned image equals the saved rows, and F0 shows 80 from byte 01, so
                     ' the form was refreshed after the writes.
                     Assert.Equal(image.Skip(2).Take(16), r.Ask("w?"))
                     Assert.Equal(" 80", r.Text("F0Label"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub CloneRefusesAFileWithoutTheMarkerOrOfAnotherVersion()
        Rig.Test(Sub(r)
                     r.Connect()
                     Dim image = Save(r, "ee.txt")
                     ' Row 0000 begins with the version byte, 61 from Defaults, so 62 makes
                     ' other.txt an image of another version. plain.txt lacks the [EEPROM] line,
                     ' and short.txt stops after the first two rows.
                     image(2) = image(2).Replace("0000 61", "0000 62")
                     File.WriteAllLines(Path.Combine(r.Folder, "other.txt"), image)
                     File.WriteAllLines(Path.Combine(r.Folder, "plain.txt"), image.Skip(1))
                     File.WriteAllLines(Path.Combine(r.Folder, "short.txt"), image.Take(4))
                     ' The files hold byte 01 as 45 (69), so writing 50 now shows below whether
                     ' any of them was written back.
                     r.Ask("w0150")
                     ' A file that ends too soon is refused, and the next file opens.
                     r.AnswerFile(Path.Combine(r.Folder, "short.txt"))
                     r.AnswerMessage()
                     r.Menu("OpenToolStripMenuItem")
                     r.AnswerFile(Path.Combine(r.Folder, "plain.txt"))
                     r.AnswerMessage()
                     r.Menu("OpenToolStripMenuItem")
                     r.AnswerFile(Path.Combine(r.Folder, "other.txt"))
                     r.AnswerMessage("Yes")
                     r.AnswerMessage()
                     r.Menu("OpenToolStripMenuItem")
                     ' Only other.txt gets as far as the clone question, and it is then refused on
                     ' the version.
                     Assert.Equal({"Input past end of file.", "Invalid EEPROM image file", "Clone from SUR s/n 4711 ?", "Version numbers do not match!"}, r.Messages)
                     ' Byte 01 is still 50, so none of the three files was written to the
                     ' receiver.
                     Assert.Equal({"01=50"}, r.Ask("r01"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SRDownloadPutsTheReceiverInFrontOfEveryRecord()
        Rig.Test(Sub(r)
                     r.Connect()
                     ' The d reply is every record followed by q; with the q dropped, the 25
                     ' records made by default remain.
                     Dim records = r.Ask("d").Where(Function(l) l <> "q")
                     Assert.Equal(25, records.Count)
                     r.AnswerMessage("Yes")
                     r.AnswerFile(Path.Combine(r.Folder, "sr.csv"))
                     r.Menu("SRdownloadStripMenuItem")
                     ' MakeRecords builds each record as k, time, date, frequency, P, ID,
                     ' telemetry and the low four bits of the gain, so the header names nine
                     ' columns with the serial in front.
                     Dim expected = {"Receiver,Rec#,Time,Date,Freq,Type,ID,Telemetry,Gain(4b)"}.Concat(records.Select(Function(l) "4711," & l))
                     Assert.Equal(expected, File.ReadAllLines(Path.Combine(r.Folder, "sr.csv")))
                     Assert.Equal("Connected", r.Status)
                 End Sub)
    End Sub

    <Fact>
    Public Sub DownloadDataWritesEveryRecord()
        Rig.Test(Sub(r)
                     r.Connect()
                     Dim records = r.Ask("d").Where(Function(l) l <> "q")
                     r.AnswerMessage("Yes")
                     r.AnswerFile(Path.Combine(r.Folder, "data.txt"))
                     r.Menu("DownloadStripMenuItem")
                     ' Unlike the SR download, this file holds the records alone, with no header
                     ' and no serial column.
                     Assert.Equal(records, File.ReadAllLines(Path.Combine(r.Folder, "data.txt")))
                     Assert.Equal({"Download data records?"}, r.Messages)
                     Assert.Equal("Connected", r.Status)
                 End Sub, records:=25)
    End Sub

    <Fact>
    Public Sub ReProgramOnlyAfterYesSendsTheHexFileThroughXoffAndRefreshes()
        Rig.Test(Sub(r)
                     r.Connect()
                     ' 16 data lines: the receiver stops the line for a while after the 8th and the
                     ' 16th, so the end record comes through only when the program waits for XON.
                     Dim hex As New List(Of String) From {"; firmware"}
                     For address = 0 To 255 Step 16
                         ' Each line is an Intel HEX data record of 16 FF bytes at address, closed
                         ' by the two's complement of the byte sum. At 0010 the sum 16 + 16 + 16 ×
                         ' 255 = 4112 leaves 16, giving F0; at 0000 it leaves 0, giving 00. Adding
                         ' address whole works because its high byte is 0 on every line.
                         hex.Add(":10" & address.ToString("X4") & "00" & New String("F"c, 32) & ((256 - (16 + address + 16 * 255) Mod 256) Mod 256).ToString("X2"))
                     Next
                     hex.Add(":00000001FF")
                     File.WriteAllLines(Path.Combine(r.Folder, "fw.hex"), hex)

                     ' Lower-case yes is refused, and byte 00 keeps the version 61.
                     r.AnswerInput("yes")
                     r.AnswerMessage()
                     r.Menu("ReProgramSURToolStripMenuItem")
                     Assert.Equal({"00=61"}, r.Ask("r00"))

                     ' The receiver's loading sets only byte 00 back to the version, so the
                     ' refresh still shows byte 01 as 80.
                     r.Ask("w0150")
                     r.AnswerInput("YES")
                     r.AnswerFile(Path.Combine(r.Folder, "fw.hex"))
                     r.AnswerMessage()
                     r.AnswerMessage()
                     r.Menu("ReProgramSURToolStripMenuItem")
                     Assert.Equal({"Re-Program Failed:  You must type 'YES' in capital letters", "Wait for SUR-LED solid on before proceding",
                                   "Program Complete, wait for LED flash before proceding"}, r.Messages)
                     Assert.Equal({"00=61"}, r.Ask("r00"))
                     Assert.Equal(" 80", r.Text("F0Label"))

                     ' The receiver lost while the lines go out: the error is shown, and once it is
                     ' back and connected the file is sent again.
                     Dim unplug As New Thread(Sub()
                                                  Thread.Sleep(200)
                                                  r.Unplug()
                                              End Sub)
                     r.AnswerInput("YES")
                     r.AnswerFile(Path.Combine(r.Folder, "fw.hex"))
                     r.Answer(Sub(f)
                                  unplug.Start()
                                  Rig.Find(Of Button)(f, Function(b) b.Text = "OK").PerformClick()
                              End Sub)
                     r.AnswerMessage()
                     r.Menu("ReProgramSURToolStripMenuItem")
                     ' Join waits for the unplug before the receiver is plugged back in and
                     ' connected again.
                     unplug.Join()
                     r.Plug()
                     r.Connect()
                     r.AnswerInput("YES")
                     r.AnswerFile(Path.Combine(r.Folder, "fw.hex"))
                     r.AnswerMessage()
                     r.AnswerMessage()
                     r.Menu("ReProgramSURToolStripMenuItem")
                     ' There are six messages in all, and the last run ends with the same success
                     ' message as the first.
                     Assert.Equal(6, r.Messages.Count)
                     Assert.Equal("Program Complete, wait for LED flash before proceding", r.Messages.Last())
                 End Sub)
    End Sub

    <Fact>
    Public Sub ProjectFolderIsWhereTheFileDialogsOpen()
        Rig.Test(Sub(r)
                     Dim project = Path.Combine(r.Folder, "project")
                     Directory.CreateDirectory(project)
                     r.AnswerFolder(project)
                     r.Menu("MenuItemSetFolder")
                     r.Connect()
                     ' A bare name is given, so the dialog's starting folder decides where the
                     ' file lands.
                     Save(r, "ee.txt", named:="ee.txt")
                     Assert.True(File.Exists(Path.Combine(project, "ee.txt")))
                 End Sub)
    End Sub

    ' Saves the image through File > Save EE image, giving the dialog named (the full path by
    ' default); gives the lines of the file.
    Private Shared Function Save(r As Rig, name As String, Optional named As String = Nothing) As String()
        ' With named left as Nothing, the dialog gets the full path under r.Folder; otherwise the
        ' file is read back from the project subfolder, so named only fits the layout of
        ' ProjectFolderIsWhereTheFileDialogsOpen.
        Dim file = Path.Combine(r.Folder, name)
        r.AnswerFile(If(named, file))
        r.Menu("SaveToolStripMenuItem")
        ' VB names ignore case, so the local file hides the File class, and the call needs
        ' IO.File.
        Return IO.File.ReadAllLines(If(named Is Nothing, file, Path.Combine(r.Folder, "project", named)))
    End Function
End Class
