Imports System.IO
Imports System.IO.Ports
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test's rig: a fresh receiver stand-in (stubs/receiver) on a pseudo-terminal of its own, and
''' the program's main form on a UI thread of its own. A timer answers the modal windows as a user
''' would, in the order the test queued the answers; a window with no answer waiting is cancelled
''' and kept in Unanswered.
''' </summary>
Public Class Rig
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "miniSUR-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As String = Path.Combine(Folder, "ttySUR")
    Public Form As miniSURsoft.mainSUR
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Unanswered As New List(Of String)
    ReadOnly answers As New Queue(Of Action(Of Form))
    ReadOnly records As Integer
    Dim socat As Process
    WithEvents Answerer As New System.Windows.Forms.Timer With {.Interval = 100}

    Private Sub New(records As Integer)
        Directory.CreateDirectory(Folder)
        Me.records = records
        Plug()
        Answerer.Start()
    End Sub

    ''' <summary>Plugs a fresh receiver stand-in into Port.</summary>
    Public Sub Plug()
        socat = Process.Start("socat", "PTY,link=" & Port & ",raw,echo=0 EXEC:""mono " & Root & "/stubs/receiver/bin/Debug/net48/receiver.exe " & records & """")
        For i = 1 To 100
            If File.Exists(Port) Then Exit For
            Thread.Sleep(50)
        Next
    End Sub

    ''' <summary>Pulls the receiver's plug: its end of the line goes away.</summary>
    Public Sub Unplug()
        Try
            socat.Kill()
        Catch
        End Try
        socat.WaitForExit()
        File.Delete(Port)
    End Sub

    ''' <summary>
    ''' Runs body against the main form on a new UI thread. With program, the form is the one the
    ''' program's own start (My.Application) creates, and the test waits for the program to end.
    ''' </summary>
    Public Shared Sub Test(body As Action(Of Rig), Optional records As Integer = 25, Optional program As Boolean = False)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(
            Sub()
                Dim r As New Rig(records)
                Try
                    If program Then
                        Dim starter As New System.Windows.Forms.Timer With {.Interval = 100}
                        AddHandler starter.Tick,
                            Sub()
                                r.Form = Application.OpenForms.OfType(Of miniSURsoft.mainSUR).FirstOrDefault()
                                If r.Form Is Nothing OrElse Not r.Form.Visible Then Exit Sub
                                starter.Stop()
                                failure = r.Run(body)
                                If Not r.Form.IsDisposed Then r.Form.Close()
                            End Sub
                        starter.Start()
                        GetType(miniSURsoft.mainSUR).Assembly.EntryPoint.Invoke(Nothing, {New String() {}})
                    Else
                        r.Form = New miniSURsoft.mainSUR()
                        r.Form.Show()
                        ' The test's folder is the project folder, as if chosen with Set Project Folder.
                        r.Form.StudyPath = r.Folder
                        Application.DoEvents()
                        failure = r.Run(body)
                        If Not r.Form.IsDisposed Then r.Form.Close()
                    End If
                Catch ex As Exception
                    failure = ex
                Finally
                    r.Dispose()
                End Try
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Assert.True(ui.Join(60000), "the program did not end")
        If failure IsNot Nothing Then ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    Private Function Run(body As Action(Of Rig)) As Exception
        Try
            body(Me)
            Assert.Empty(Unanswered)
            Assert.Empty(answers)
        Catch ex As Exception
            If Unanswered.Count = 0 Then Return ex
            Return New Exception("windows left unanswered: " & String.Join(" | ", Unanswered), ex)
        End Try
        Return Nothing
    End Function

    Private Sub Dispose()
        Answerer.Dispose()
        ' Forms this thread leaves open, such as the dialogs' default instances, go with it.
        For Each window In Application.OpenForms.Cast(Of Form).ToList()
            window.Dispose()
        Next
        Unplug()
        Directory.Delete(Folder, True)
    End Sub

    ' The window answered last may still show for a tick; it is skipped until the next answer is
    ' queued, which the test does only after its click has returned.
    Private answered As Form
    Private Sub Answerer_Tick(sender As Object, e As EventArgs) Handles Answerer.Tick
        Dim window = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso f IsNot answered)
        If window Is Nothing Then Exit Sub
        answered = window
        If answers.Count = 0 Then
            Unanswered.Add(TextOf(window))
            window.DialogResult = DialogResult.Cancel
            Exit Sub
        End If
        ' The answer runs after this tick, so that a window it opens in turn gets answered too.
        Dim action = answers.Dequeue()
        window.BeginInvoke(Sub()
                               Try
                                   action(window)
                               Catch ex As Exception
                                   Unanswered.Add(TextOf(window) & ": " & ex.Message)
                                   window.DialogResult = DialogResult.Cancel
                               End Try
                           End Sub)
    End Sub

    ' What a message box says; other windows by their title.
    Private Shared Function TextOf(window As Form) As String
        Dim text = window.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(text Is Nothing, window.Text, CStr(text.GetValue(window)))
    End Function

    Public Shared Function Find(Of T As Control)(parent As Control, Optional fits As Func(Of T, Boolean) = Nothing) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso (fits Is Nothing OrElse fits(CType(child, T))) Then Return CType(child, T)
            Dim inner = Find(child, fits)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Shared Sub Press(window As Form, button As String)
        Find(Of Button)(window, Function(b) b.Text = button).PerformClick()
    End Sub

    ' Answers -----------------------------------------------------------------------------------

    Public Sub Answer(action As Action(Of Form))
        answered = Nothing
        answers.Enqueue(action)
    End Sub

    ''' <summary>A message box: keeps what it says in Messages and presses button.</summary>
    Public Sub AnswerMessage(Optional button As String = "OK")
        Answer(Sub(f)
                   Messages.Add(TextOf(f))
                   Press(f, button)
               End Sub)
    End Sub

    ''' <summary>The connect dialog: the stand-in's port, and CB1 as given.</summary>
    Public Sub AnswerConnect(Optional setClock As Boolean = False, Optional portName As String = Nothing)
        Answer(Sub(f)
                   Find(Of ComboBox)(f).Text = If(portName, Port)
                   Find(Of CheckBox)(f).Checked = setClock
                   Press(f, "OK")
               End Sub)
    End Sub

    ''' <summary>A dialog with one number: keeps the number it opened on in Shown, enters value.</summary>
    Public ReadOnly Shown As New List(Of Decimal)
    Public Sub AnswerNumber(value As Decimal)
        Answer(Sub(f)
                   Dim number = Find(Of NumericUpDown)(f)
                   Shown.Add(number.Value)
                   number.Value = value
                   Press(f, "OK")
               End Sub)
    End Sub

    ''' <summary>A file dialog: types the file name and presses Save or Open.</summary>
    Public Sub AnswerFile(name As String)
        Answer(Sub(f)
                   Find(Of ComboBox)(f, Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = name
                   Find(Of Button)(f, Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
               End Sub)
    End Sub

    ''' <summary>The input box: types text and presses OK.</summary>
    Public Sub AnswerInput(text As String)
        Answer(Sub(f)
                   Find(Of TextBox)(f).Text = text
                   Press(f, "OK")
               End Sub)
    End Sub

    ''' <summary>The folder browser: opens the tree down to folder, selects it and presses OK.</summary>
    Public Sub AnswerFolder(target As String)
        Answer(Sub(f)
                   Dim tree = Find(Of TreeView)(f)
                   Dim node = tree.Nodes(0)
                   Do Until CStr(node.Tag) = target
                       node.Expand()
                       node = node.Nodes.Cast(Of TreeNode).Last(Function(n) TypeOf n.Tag Is String AndAlso (target = CStr(n.Tag) OrElse target.StartsWith(CStr(n.Tag).TrimEnd("/"c) & "/")))
                   Loop
                   tree.SelectedNode = node
                   Press(f, "OK")
               End Sub)
    End Sub

    ' The main form, used as a user uses it ----------------------------------------------------

    Public Function Control(name As String) As Control
        Return Form.Controls.Find(name, True).Single()
    End Function

    Public Function Text(name As String) As String
        Return Control(name).Text
    End Function

    Public ReadOnly Property Status As String
        Get
            Return CType(Control("StatusStrip1"), StatusStrip).Items("ToolStripStatusSUR").Text
        End Get
    End Property

    Public Sub Click(name As String)
        Dim found = Control(name)
        If TypeOf found Is Button Then
            CType(found, Button).PerformClick()
        Else
            GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(found, {EventArgs.Empty})
        End If
    End Sub

    Public Sub Menu(name As String)
        Dim items = Form.MainMenuStrip.Items.Cast(Of ToolStripMenuItem).SelectMany(Function(m) m.DropDownItems.OfType(Of ToolStripMenuItem))
        items.Single(Function(i) i.Name = name).PerformClick()
    End Sub

    ''' <summary>Connects through the Connect/Sync button and the connect dialog.</summary>
    Public Sub Connect(Optional setClock As Boolean = False)
        AnswerConnect(setClock)
        Click("ConSyncButton")
        Assert.Equal("Connected", Status)
    End Sub

    ''' <summary>Lets the form run for a while, as it does between a user's clicks.</summary>
    Public Sub Wait(milliseconds As Integer)
        Dim until = Date.Now.AddMilliseconds(milliseconds)
        Do While Date.Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Sends a command to the receiver on a port of the test's own; gives the reply lines.</summary>
    Public Function Ask(command As String) As String()
        Using line As New SerialPort(Port)
            line.ReadTimeout = 1000
            line.Open()
            line.Write(Chr(27))
            line.ReadByte()
            line.Write(command)
            Thread.Sleep(300)
            Return line.ReadExisting().Replace(vbCr, "").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function
End Class
