Imports System.Windows.Forms
Imports Xunit

Public Class EepromTests
    <Fact>
    Public Sub ReadShowsTheByteAtAddress()
        Rig.Test(Sub(r)
                     r.Connect()
                     ' Byte 1B holds 20 after Defaults, so Read has to bring back 20.
                     Number(r, "AddressNumericUpDown").Value = &H1B
                     r.Click("ReadButton")
                     Assert.Equal(20D, Number(r, "DataNumericUpDown").Value)
                 End Sub)
    End Sub

    <Fact>
    Public Sub WriteStoresDataAtAddress()
        Rig.Test(Sub(r)
                     r.Connect()
                     Number(r, "AddressNumericUpDown").Value = &H20
                     Number(r, "DataNumericUpDown").Value = &HA5
                     r.Click("WriteButton")
                     ' The receiver echoes the two address digits and gives the byte as two
                     ' upper-case hex digits.
                     Assert.Equal({"20=A5"}, r.Ask("r20"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ChannelDialogsOpenOnTheValueAndWriteIt()
        ' F2 is byte 07 (1 + 3 × 2), 75 by default, and 90 is 5A; G3 is byte 0B (8 to 12 = 0C) and
        ' T4 is byte 0F (10 to 30 = 1E). The receiver echoes the address as sent, so the reply
        ' reads 0b=0C.
        ChangeEach({("F2Label", 90, 75, " 90", "r07", "07=5A"), ("G3Label", 12, 8, " 12", "r0b", "0b=0C"), ("T4Label", 30, 10, " 30", "r0f", "0f=1E")})
    End Sub

    <Fact>
    Public Sub LastChannelAndPulseIntervalsAreWrittenPulseIntervalsInSixteens()
        ' Pulse intervals are stored in sixteens: 200 becomes 12 (0C) and then shows as 192, and
        ' 2000 becomes 125 (7D) and shows as 2000. The dialogs open on 320 and 1600, the defaults
        ' 20 and 100 times 16.
        ChangeEach({("LastChLabel", 2, 4, "2", "r18", "18=02"), ("PIMINLabel", 200, 320, "192", "r1B", "1B=0C"), ("PIMAXLabel", 2000, 1600, "2000", "r1C", "1C=7D")})
    End Sub

    ' Clicks each label and enters value in its dialog; the dialog opened on was, the label then
    ' shows shows, and the receiver answers read with holds.
    Private Shared Sub ChangeEach(changes As (label As String, value As Decimal, was As Decimal, shows As String, read As String, holds As String)())
        Rig.Test(Sub(r)
                     r.Connect()
                     For Each change In changes
                         r.AnswerNumber(change.value)
                         r.Click(change.label)
                         Assert.Equal(change.was, r.Shown.Last())
                         Assert.Equal(change.shows, r.Text(change.label))
                         Assert.Equal({change.holds}, r.Ask(change.read))
                     Next
                 End Sub)
    End Sub

    <Fact>
    Public Sub EveryJobBeforeConnectingAsksToConnectFirst()
        Rig.Test(Sub(r)
                     Dim jobs = {"ReadButton", "WriteButton", "F0Label", "G0Label", "T0Label", "LastChLabel", "PIMINLabel", "PIMAXLabel",
                                 "DebugOnButton", "DebugOffButton"}
                     Dim menus = {"SaveToolStripMenuItem", "OpenToolStripMenuItem", "SetSURTimeToolStripMenuItem", "ZuluToolStripMenuItem",
                                  "SRdownloadStripMenuItem", "DownloadStripMenuItem", "SUReraseStripMenuItem",
                                  "RestoreFactoryDefaultsToolStripMenuItem", "ReProgramSURToolStripMenuItem"}
                     For Each name In jobs
                         r.AnswerMessage()
                         r.Click(name)
                     Next
                     For Each name In menus
                         r.AnswerMessage()
                         r.Menu(name)
                     Next
                     ' Each of the ten buttons and nine menus shows exactly one message, 19 in
                     ' all, all with the same text, and none of them connects.
                     Assert.Equal(jobs.Length + menus.Length, r.Messages.Count)
                     Assert.All(r.Messages, Sub(m) Assert.Equal("'Connect' miniSUR before proceding", m))
                     Assert.Equal("Not Connected", r.Status)
                 End Sub)
    End Sub

    Friend Shared Function Number(r As Rig, name As String) As NumericUpDown
        ' CType throws InvalidCastException if the named control is not a NumericUpDown.
        Return CType(r.Control(name), NumericUpDown)
    End Function
End Class
