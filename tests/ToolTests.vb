Imports System.IO.Ports
Imports System.Reflection
Imports Xunit

Public Class ToolTests
    <Fact>
    Public Sub DebugOnShowsTheReceiversDebugLines()
        Rig.Test(Sub(r)
                     r.Connect()
                     r.Click("DebugOnButton")
                     ' Debug lines arrive only while the form runs, so the test pumps messages for
                     ' 1.2 s before reading the output text.
                     r.Wait(1200)
                     Assert.Equal("Debug", r.Status)
                     Assert.Contains("CH0 F69 G8 L", r.Text("SURoutputText"))
                     Assert.Contains("CH1 F72 G8 L", r.Text("SURoutputText"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub DebugOffStopsTheStreamAndGivesMemoryAccessBack()
        Rig.Test(Sub(r)
                     r.Connect()
                     r.Click("DebugOnButton")
                     r.Wait(600)
                     r.Click("DebugOffButton")
                     Assert.Equal("Connected", r.Status)
                     Dim shown = r.Text("SURoutputText")
                     ' The text is captured just after Debug Off. Any line that still arrived
                     ' during these 600 ms would make the two texts differ.
                     r.Wait(600)
                     Assert.Equal(shown, r.Text("SURoutputText"))
                     ' Address &H1C is 28. In the factory image checked below, byte 0x1C is 64
                     ' hex, which is 100.
                     EepromTests.Number(r, "AddressNumericUpDown").Value = &H1C
                     r.Click("ReadButton")
                     Assert.Equal(100D, EepromTests.Number(r, "DataNumericUpDown").Value)
                 End Sub)
    End Sub

    <Fact>
    Public Sub EraseOnlyAfterConfirmationLeavesNoRecords()
        Rig.Test(Sub(r)
                     r.Connect()
                     r.AnswerMessage("No")
                     r.Menu("SUReraseStripMenuItem")
                     Assert.Equal("25", r.Text("SURrecordsText"))
                     r.AnswerMessage("Yes")
                     r.Menu("SUReraseStripMenuItem")
                     Assert.Equal("0", r.Text("SURrecordsText"))
                     Assert.Equal({"q"}, r.Ask("d"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub FactoryDefaultsRestoreTheDefaultImageAndShowIt()
        Rig.Test(Sub(r)
                     r.Ask("w0150")
                     r.Ask("w1B30")
                     r.Ask("w2042")
                     r.Connect()
                     Assert.Equal(" 80", r.Text("F0Label"))
                     r.AnswerMessage("Yes")
                     r.Menu("RestoreFactoryDefaultsToolStripMenuItem")
                     Assert.Equal({" 69", "320", "1600", "4"}, {r.Text("F0Label"), r.Text("PIMINLabel"), r.Text("PIMAXLabel"), r.Text("LastChLabel")})
                     Dim image = r.Ask("w?")
                     Assert.Equal("0000 61 45 08 0A 48 08 0A 4B 08 0A 4E 08 0A 51 08 0A", image(0))
                     Assert.Equal("0010 00 00 00 00 00 00 00 00 04 00 00 14 64 00 00 00", image(1))
                     ' Every row after the first two must end in sixteen zero bytes.
                     Assert.All(image.Skip(2), Sub(row) Assert.EndsWith(String.Join(" ", Enumerable.Repeat("00", 16)), row))
                 End Sub)
    End Sub

    <Fact>
    Public Sub AboutAndHelpSayWhatTheProgramIs()
        Rig.Test(Sub(r)
                     r.AnswerMessage()
                     r.Menu("AboutToolStripMenuItem")
                     r.AnswerMessage()
                     r.Menu("LaunchHelpToolStripMenuItem")
                     ' Messages holds the boxes' texts in the order they were answered, About
                     ' first.
                     Assert.StartsWith("miniSURsoft version 1.0.0", r.Messages(0))
                     Assert.Contains("Connect/Sync", r.Messages(1))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ExitClosesThePortAndEndsTheProgram()
        Rig.Test(Sub(r)
                     r.Connect()
                     ' With program:=True the form comes from the program's own start. Its port is
                     ' reached through reflection, as a non-public property.
                     Dim port = CType(r.Form.GetType().GetProperty("serialPort", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(r.Form), SerialPort)
                     Assert.True(port.IsOpen)
                     r.Menu("ExitToolStripMenuItem")
                     Assert.True(r.Form.IsDisposed)
                     Assert.False(port.IsOpen)
                 End Sub, program:=True)
    End Sub
End Class
