''' <summary>
''' Answers the modal windows that a job opens, as a user would: the test queues an answer for each
''' window it expects (<see cref="Answer"/>); a message box that no answer waits for is closed with
''' its first button (a warning of ShowWarrning with its OK). The text of every message box is kept
''' in <see cref="Messages"/>. While an answer runs the timer does not tick: a window that the answer
''' itself opens (a button that opens a dialog) is answered only when the answer clicks it through
''' BeginInvoke.
''' </summary>
Friend Module Dialogs

    ''' <summary>The text of each message box shown since <see cref="Reset"/>, title first.</summary>
    Friend ReadOnly Messages As New List(Of String)
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private ReadOnly Seen As New HashSet(Of Form)
    Private WithEvents Watch As Timer

    Friend Sub Reset()
        Messages.Clear()
        Answers.Clear()
        Watch?.Dispose()
        Watch = New Timer With {.Interval = 50}
        Watch.Start()
        Threading.SynchronizationContext.SetSynchronizationContext(New LoopContext())
        ' A popup an earlier test left open closes, as a user's click elsewhere closes it: while one is open, F1 opens none.
        If NucleusApplication.IsPopupVisible() Then PopupHost().Close()
    End Sub

    ''' <summary>
    ''' What Application.Run gives the program's UI thread: a background worker's progress and end come back in
    ''' this thread's message loop, not on a pool thread beside it (where they would start and stop its timers).
    ''' </summary>
    Private NotInheritable Class LoopContext
        Inherits Threading.SynchronizationContext

        Private ReadOnly _loop As New Control()

        Public Sub New()
            _loop.CreateControl()
        End Sub

        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            _loop.BeginInvoke(d, state)
        End Sub

        Public Overrides Sub Send(d As Threading.SendOrPostCallback, state As Object)
            _loop.Invoke(d, state)
        End Sub
    End Class

    ''' <summary>Queues the answer to the next modal window.</summary>
    Friend Sub Answer(action As Action(Of Form))
        Answers.Enqueue(action)
    End Sub

    ''' <summary>Queues a button click for the next message box: DialogResult.Yes, No, OK, Cancel …</summary>
    Friend Sub Answer(result As DialogResult)
        Answer(Sub(f) f.DialogResult = result)
    End Sub

    ''' <summary>Queues the answers to the next input boxes: each value typed into the box, and OK.</summary>
    Friend Sub TypeIn(ParamArray values() As String)
        For Each v In values
            Dim value = v
            Answer(Sub(f)
                       f.Controls.Find("Value", True).Single().Text = value
                       f.DialogResult = DialogResult.OK
                   End Sub)
        Next
    End Sub

    ''' <summary>A message box, or the program's warning window (ShowWarrning), which is answered like one with its OK.</summary>
    Friend Function IsMessageBox(f As Form) As Boolean
        Return f.GetType().Name = "MessageBoxForm" OrElse f.GetType().Name = "CommandDialog"
    End Function

    ''' <summary>The text of a message box.</summary>
    Friend Function TextOf(f As Form) As String
        Dim t = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If t Is Nothing Then Return f.Text & ": " & Labels(f)
        Return f.Text & ": " & CStr(t.GetValue(f))
    End Function

    Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse Seen.Contains(f) Then Continue For
            Seen.Add(f)
            ' A window shown again (a finder kept hidden for the next search) is answered again.
            AddHandler f.VisibleChanged, Sub() Seen.Remove(f)
            If IsMessageBox(f) Then Messages.Add(TextOf(f))
            If Answers.Count > 0 Then
                Answers.Dequeue()(f)
            ElseIf f.GetType().Name = "CommandDialog" Then
                f.AcceptButton.PerformClick()
            ElseIf IsMessageBox(f) Then
                f.Controls.OfType(Of Button)().OrderBy(Function(b) b.Left).First().PerformClick()
            End If
        Next
    End Sub

    ''' <summary>Runs the UI's messages until the condition holds (<paramref name="seconds"/> at most).</summary>
    Friend Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        While Not condition() AndAlso Date.Now < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' Runs the steps one after the other in the window's message loop once the answer that calls
    ''' this has returned, so that the windows they open are answered in turn.
    ''' </summary>
    Friend Sub Later(f As Form, ParamArray steps As Action())
        If steps.Length = 0 Then Return
        f.BeginInvoke(Sub()
                          Try
                              steps(0)()
                          Finally
                              Later(f, steps.Skip(1).ToArray())
                          End Try
                      End Sub)
    End Sub

    ''' <summary>Answers an open (or save) file dialog with the file: types its path and clicks Open (or Save).</summary>
    Friend Sub PickFile(d As Form, file As String, Optional button As String = "Open")
        All(d).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        PressCaption(d, button)
    End Sub

    ''' <summary>Answers Mono's folder dialog: its dialog gets the folder the tree would select, and OK is pressed.</summary>
    Friend Sub PickFolder(d As Form, folder As String)
        CType(d.GetType().GetField("owner", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(d), FolderBrowserDialog).SelectedPath = folder
        PressCaption(d, "OK")
    End Sub

End Module
