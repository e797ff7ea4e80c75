' Stand-in for the underwater receiver, a device nobody here has. It follows
' ../../../shared/receiver-protocol.md: a 256-byte EEPROM image, a clock and a list of records,
' and every answer is worked out from that state. It talks over its standard input and output,
' which socat joins to one end of a pseudo-terminal (see stubs/start-receiver); the program opens
' the other end. Argument: how many records it makes at start (default 25).
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Keeps a 256-byte image, a clock offset from local time and a list of comma-separated detection
''' records, and answers commands built from bytes read off standard input. A background thread puts
''' each byte read, and the -1 that ends the input, into a blocking queue, which Main drains until
''' that -1. Main adds characters until Complete finds the command whole, then answers it from that
''' state and clears it. ESC answers ACK and leaves debug, programming and group download. While
''' debugging, each 200 ms without input sends one channel line and steps to the next channel. D
''' sends records ten at a time, each further group on c.
''' </summary>
Module Receiver
    Const ESC As Integer = 27, ACK As Byte = 6, XON As Byte = &H11, XOFF As Byte = &H13
    Const Version As Byte = &H61, SerialNumber As String = "4711"

    ReadOnly Incoming As New BlockingCollection(Of Integer)
    ReadOnly Output As Stream = Console.OpenStandardOutput()
    ReadOnly EE(255) As Byte
    ReadOnly Records As New List(Of String)
    Dim ClockOffset As TimeSpan = TimeSpan.Zero

    Function Clock() As Date
        Return Date.Now + ClockOffset
    End Function

    Sub Defaults()
        Array.Clear(EE, 0, 256)
        EE(0) = Version
        For n = 0 To 4
            EE(1 + 3 * n) = CByte(69 + 3 * n)
            EE(2 + 3 * n) = 8
            EE(3 + 3 * n) = 10
        Next
        EE(&H18) = 4
        EE(&H1B) = 20
        EE(&H1C) = 100
    End Sub

    ' One detection a minute up to now, taking the channels in turn.
    Sub MakeRecords(count As Integer)
        For k = 1 To count
            Dim ch = (k - 1) Mod (EE(&H18) + 1)
            Dim at = Clock().AddMinutes(k - count - 1)
            Records.Add(String.Join(",", k, at.ToString("HH:mm:ss"), at.ToString("MM/dd/yy"),
                EE(1 + 3 * ch), "P", 100 + k * 7 Mod 900, k * 13 Mod 100, EE(2 + 3 * ch) And 15))
        Next
    End Sub

    Sub Send(ParamArray bytes() As Byte)
        Output.Write(bytes, 0, bytes.Length)
        Output.Flush()
    End Sub

    Sub SendLines(lines As IEnumerable(Of String), Optional lead As String = "")
        Dim text As New StringBuilder(lead)
        For Each line In lines
            text.Append(line).Append(vbCrLf)
        Next
        Send(Encoding.ASCII.GetBytes(text.ToString()))
    End Sub

    ' A reply starts with CR LF.
    Sub Reply(ParamArray lines() As String)
        SendLines(lines, vbCrLf)
    End Sub

    Function Hex2(value As Integer) As String
        Return value.ToString("X2")
    End Function

    Function Row(address As Integer) As String
        Dim bytes As New List(Of String)
        For j = 0 To 15
            bytes.Add(Hex2(EE(address + j)))
        Next
        Return address.ToString("X4") & " " & String.Join(" ", bytes)
    End Function

    ' A command's length is known from its first characters.
    Function Complete(command As String) As Boolean
        Select Case command(0)
            Case "r"c : Return command.Length = 3
            Case "w"c : Return command.Length = 5 OrElse command = "w?"
            Case "t"c : Return command.Length = 13
            Case "z"c : Return command.Length = 2
            Case Else : Return True
        End Select
    End Function

    Sub Main(args() As String)
        Defaults()
        MakeRecords(If(args.Length > 0, CInt(args(0)), 25))
        Dim reader As New Thread(
            Sub()
                Dim input = Console.OpenStandardInput()
                Dim b As Integer
                Do
                    b = input.ReadByte()
                    Incoming.Add(b)
                Loop Until b < 0
            End Sub)
        reader.IsBackground = True
        reader.Start()

        Dim command = "", hexLine = ""
        Dim debugging = False, programming = False, nextGroup = -1
        Dim debugChannel = 0, debugTick = 0, hexLines = 0
        Dim c As Integer
        Do
            If Not Incoming.TryTake(c, If(debugging, 200, Timeout.Infinite)) Then
                SendLines({"CH" & debugChannel & " F" & EE(1 + 3 * debugChannel) & " G" & EE(2 + 3 * debugChannel) &
                    " L" & (debugTick * 37 + debugChannel * 11) Mod 256})
                debugTick += 1
                debugChannel = If(debugChannel >= Math.Min(CInt(EE(&H18)), 4), 0, debugChannel + 1)
                Continue Do
            End If
            If c < 0 Then Exit Do
            If c = ESC Then
                Send(ACK)
                command = ""
                debugging = False
                programming = False
                nextGroup = -1
            ElseIf programming Then
                If c <> 10 Then
                    If c <> 13 Then hexLine &= ChrW(c)
                    Continue Do
                End If
                hexLines += 1
                If hexLine.ToUpper() = ":00000001FF" Then
                    programming = False
                    EE(0) = Version
                    Send(ACK)
                ElseIf hexLines Mod 8 = 0 Then
                    ' While it writes, what comes in is lost: the host has to wait for XON.
                    Send(XOFF)
                    Thread.Sleep(100)
                    Do While Incoming.TryTake(c)
                    Loop
                    Send(XON)
                Else
                    Send(ACK)
                End If
                hexLine = ""
            ElseIf nextGroup >= 0 And command = "" And c = AscW("c") Then
                nextGroup = SendGroup(nextGroup)
            Else
                command &= ChrW(c)
                If Not Complete(command) Then Continue Do
                Dim address = 0
                Select Case command(0)
                    Case "x"c
                        debugging = False
                        Reply(SerialNumber & "," & Records.Count & "," & Clock().ToString("HH:mm:ss MM/dd/yy"))
                    Case "r"c, "w"c
                        If command = "w?" Then
                            Dim rows As New List(Of String)
                            For a = 0 To 255 Step 16
                                rows.Add(Row(a))
                            Next
                            Reply(rows.ToArray())
                        ElseIf Integer.TryParse(command.Substring(1, 2), Globalization.NumberStyles.HexNumber, Nothing, address) Then
                            Dim data = 0
                            If command(0) = "w"c AndAlso Integer.TryParse(command.Substring(3), Globalization.NumberStyles.HexNumber, Nothing, data) Then EE(address) = CByte(data)
                            Reply(command.Substring(1, 2) & "=" & Hex2(EE(address)))
                        End If
                    Case "t"c
                        Dim t As Date
                        If Date.TryParseExact(command.Substring(1), "HHmmssMMddyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, t) Then
                            ClockOffset = t - Date.Now
                        End If
                        Reply(Clock().ToString("HH:mm:ss MM/dd/yy"))
                    Case "z"c
                        debugging = command = "z1"
                    Case "D"c
                        Reply(SerialNumber & "," & Records.Count)
                        nextGroup = SendGroup(0)
                    Case "d"c
                        Dim all As New List(Of String)(Records)
                        all.Add("q")
                        Reply(all.ToArray())
                    Case "e"c
                        Records.Clear()
                        Reply("ERASED")
                    Case "f"c
                        Defaults()
                        Reply("DEFAULTS")
                    Case "p"c
                        programming = True
                        hexLine = ""
                        hexLines = 0
                End Select
                command = ""
            End If
        Loop
    End Sub

    ' Sends ten records from first on, then "*" to wait for "c"; "q" once none are left.
    ' Gives where the next group starts, or -1 when the download is over.
    Function SendGroup(first As Integer) As Integer
        If first >= Records.Count Then
            SendLines({"q"})
            Return -1
        End If
        Dim count = Math.Min(10, Records.Count - first)
        SendLines(Records.GetRange(first, count))
        SendLines({"*"})
        Return first + count
    End Function
End Module
