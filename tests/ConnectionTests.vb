Imports Xunit

''' <summary>
''' The expected values are those that the receiver's Defaults and MakeRecords give: serial 4711, 25
''' records and the default channel bytes.
''' </summary>
Public Class ConnectionTests
    <Fact>
    Public Sub StartOpensTheMainWindowNotConnected()
        Rig.Test(Sub(r)
                     Assert.Equal("miniSURsoft", r.Form.Text)
                     Assert.Equal("Not Connected", r.Status)
                 End Sub, program:=True)
    End Sub

    <Fact>
    Public Sub ConnectFillsTheFormAndSetsTheClock()
        Rig.Test(Sub(r)
                     r.Connect(setClock:=True)
                     Assert.Equal("4711", r.Text("SURidText"))
                     Assert.Equal("25", r.Text("SURrecordsText"))
                     ' F0 is byte 01, 69 by default, and F4 is byte 0D, 69 + 3 × 4 = 81; these
                     ' channel labels put a space before the number, unlike LastChLabel.
                     Assert.Equal(" 69", r.Text("F0Label"))
                     Assert.Equal(" 81", r.Text("F4Label"))
                     ' G2 is byte 08 (2 + 3 × 2) and T3 is byte 0C (3 + 3 × 3), which Defaults
                     ' sets to 8 and 10.
                     Assert.Equal(" 8", r.Text("G2Label"))
                     Assert.Equal(" 10", r.Text("T3Label"))
                     Assert.Equal("4", r.Text("LastChLabel"))
                     ' The pulse-interval bytes count in sixteens: byte 1B holds 20, shown as 320,
                     ' and byte 1C holds 100, shown as 1600.
                     Assert.Equal("320", r.Text("PIMINLabel"))
                     Assert.Equal("1600", r.Text("PIMAXLabel"))
                     ' The time shown is checked against UTC, within the five seconds that
                     ' AssertNear allows.
                     AssertNear(Date.UtcNow, r.Text("SURtimeText"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub ConnectCancelledChangesNothingAndABadPortIsAnError()
        Rig.Test(Sub(r)
                     r.AnswerMessage("Cancel")
                     r.Click("ConSyncButton")
                     Assert.Equal("Not Connected", r.Status)
                     ' The placeholder is still shown, so a cancelled connect read nothing from
                     ' the receiver.
                     Assert.Equal("----", r.Text("F0Label"))

                     ' The connect dialog is given a path under the test folder, so the open fails
                     ' and the status turns to Error.
                     r.AnswerConnect(portName:=r.Folder & "/none")
                     r.AnswerMessage()
                     r.Click("ConSyncButton")
                     Assert.Equal("Error", r.Status)
                     Assert.Equal(2, r.Messages.Count)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ResyncCancelKeepsNoRefreshesAndSetsTheClockYesConnectsAgain()
        Rig.Test(Sub(r)
                     r.Connect(setClock:=True)
                     ' w0150 stores 0x50 (80) at byte 01, which F0Label shows, and t000000010120
                     ' sets the receiver clock to 00:00:00 01/01/20, so both a refresh and a clock
                     ' set can be seen.
                     r.Ask("w0150")
                     r.Ask("t000000010120")

                     r.AnswerMessage("Cancel")
                     r.Click("ConSyncButton")
                     Assert.Equal(" 69", r.Text("F0Label"))

                     r.AnswerMessage("No")
                     r.Click("ConSyncButton")
                     ' No refreshes the form, now 80, and puts the receiver clock back on UTC, as
                     ' both the label and field 2 of the receiver's x reply (its clock) confirm.
                     Assert.Equal(" 80", r.Text("F0Label"))
                     AssertNear(Date.UtcNow, r.Text("SURtimeText"))
                     AssertNear(Date.UtcNow, r.Ask("x")(0).Split(","c)(2))

                     r.AnswerMessage("Yes")
                     r.AnswerConnect()
                     r.Click("ConSyncButton")
                     Assert.Equal("Connected", r.Status)
                     ' Each of the three clicks asks the same question, whatever the answer.
                     Assert.Equal({"New Connection?", "New Connection?", "New Connection?"}, r.Messages)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ConnectMenuConnectsThenRefreshes()
        Rig.Test(Sub(r)
                     r.AnswerConnect()
                     r.Menu("ConnectToolStripMenuItem")
                     Assert.Equal("Connected", r.Status)
                     r.Ask("w0150")
                     ' A second Connect while connected refreshes the form, so the byte written
                     ' behind its back shows as 80.
                     r.Menu("ConnectToolStripMenuItem")
                     Assert.Equal(" 80", r.Text("F0Label"))
                 End Sub)
    End Sub

    <Fact>
    Public Sub SetTimeMenusSetTheReceiverClock()
        Rig.Test(Sub(r)
                     r.Connect()
                     r.AnswerMessage()
                     r.Menu("SetSURTimeToolStripMenuItem")
                     ' Set SUR time uses local time and the Zulu item uses UTC; each is checked on
                     ' the form and in the receiver's own x reply.
                     AssertNear(Date.Now, r.Text("SURtimeText"))
                     AssertNear(Date.Now, r.Ask("x")(0).Split(","c)(2))

                     r.AnswerMessage()
                     r.Menu("ZuluToolStripMenuItem")
                     AssertNear(Date.UtcNow, r.Text("SURtimeText"))
                     AssertNear(Date.UtcNow, r.Ask("x")(0).Split(","c)(2))
                     Assert.All(r.Messages, Sub(m) Assert.StartsWith("Time set to ", m))
                 End Sub)
    End Sub

    ' A time as the receiver shows it lies within a few seconds of expected.
    Friend Shared Sub AssertNear(expected As Date, shown As String)
        ' The pattern is the receiver's clock format; Nothing means the current culture, and a
        ' string in any other form makes ParseExact throw, failing the test.
        Dim time = Date.ParseExact(shown, "HH:mm:ss MM/dd/yy", Nothing)
        ' For example 12:00:04 against 12:00:00 passes, while 12:00:06 fails.
        Assert.InRange((time - expected).TotalSeconds, -5, 5)
    End Sub
End Class
