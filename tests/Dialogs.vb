Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Answers the dialogs that the code under test opens, as a user would: it types the queued text into
''' the dialog's text box, then clicks the queued button (by its caption). With nothing queued it clicks
''' OK, or the dialog's first button. "{Enter}" and "{Esc}" are pressed in the text box instead, and a link is clicked by its control's
''' name. Each dialog is noted in Seen as "title|text", with "|icon" for a message box (Default, Information, Warning, Error, Question)
''' and "|*" for a masked text box.
''' </summary>
Public NotInheritable Class Dialogs
    ''' <summary>
    ''' Each entry is {button caption or key or link name, text or Nothing}; one is taken per new
    ''' dialog, in the order the dialogs appear.
    ''' </summary>
    Private Shared ReadOnly moAnswers As New Queue(Of String())
    ''' <summary>
    ''' Forms already answered; without this a dialog still open at the next poll would be answered
    ''' again and take another queued entry.
    ''' </summary>
    Private Shared ReadOnly moHandled As New HashSet(Of Form)
    ''' <summary>
    ''' Written by the watcher thread under the moAnswers lock; Reset clears it under the same lock.
    ''' </summary>
    Public Shared ReadOnly Seen As New List(Of String)
    Private Shared moThread As Thread

    ''' <summary>
    ''' The answer must be queued before the dialog opens, as the watcher dequeues the moment it
    ''' sees a new form; a form seen with the queue empty gets the default answer.
    ''' </summary>
    Public Shared Sub Answer(lsButton As String, Optional lsText As String = Nothing)
        SyncLock moAnswers
            moAnswers.Enqueue({lsButton, lsText})
        End SyncLock
        Start()
    End Sub

    Public Shared Sub Reset()
        SyncLock moAnswers
            moAnswers.Clear()
            Seen.Clear()
        End SyncLock
        Start()
    End Sub

    ''' <summary>
    ''' One background watcher serves the whole test run; being a background thread, it does not
    ''' keep the process alive.
    ''' </summary>
    Private Shared Sub Start()
        If moThread IsNot Nothing Then Return
        moThread = New Thread(AddressOf Watch) With {.IsBackground = True}
        moThread.Start()
    End Sub

    ''' <summary>
    ''' Polls every 100 ms; copying OpenForms can throw while the UI thread changes the collection,
    ''' and that round is then simply skipped.
    ''' </summary>
    Private Shared Sub Watch()
        Do
            Thread.Sleep(100)
            Dim laForms As Form()
            Try
                laForms = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch
                Continue Do
            End Try
            For Each loForm In laForms
                ' Only shown forms with a handle are taken, as BeginInvoke below needs the handle
                ' and a hidden form is not yet a dialog in front of the user.
                If moHandled.Contains(loForm) OrElse Not loForm.Visible OrElse Not loForm.IsHandleCreated Then Continue For
                moHandled.Add(loForm)
                Dim laAnswer As String() = {Nothing, Nothing}
                SyncLock moAnswers
                    If moAnswers.Count > 0 Then laAnswer = moAnswers.Dequeue()
                    Seen.Add(loForm.Text & "|" & TextOf(loForm))
                End SyncLock
                ' Respond runs on the form's own UI thread, where its controls may be touched; the
                ' watcher thread only queues the call.
                loForm.BeginInvoke(New Action(Sub() Respond(loForm, laAnswer(0), laAnswer(1))))
            Next
        Loop
    End Sub

    ''' <summary>
    ''' A form with the private fields msgbox_text and alert_type is read as a message box, giving
    ''' "text|icon"; any other form gives its labels' text, joined by line feeds.
    ''' </summary>
    Private Shared Function TextOf(loForm As Form) As String
        Dim loField = loForm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim loAlert = loForm.GetType().GetField("alert_type", BindingFlags.NonPublic Or BindingFlags.Instance)
        If loField IsNot Nothing Then Return CStr(loField.GetValue(loForm)) & "|" & loAlert.GetValue(loForm).ToString()
        ' Labels come in the depth-first order of Controls; "|*" is added when any text box masks
        ' its input with a PasswordChar.
        Return String.Join(vbLf, Controls(loForm).OfType(Of Label)().Select(Function(c) c.Text)) & If(Controls(loForm).OfType(Of TextBox)().Any(Function(t) t.PasswordChar <> Chr(0)), "|*", "")
    End Function

    ''' <summary>
    ''' Depth-first: each control comes before its own children, then its next sibling.
    ''' </summary>
    Private Shared Function Controls(loParent As Control) As IEnumerable(Of Control)
        Return loParent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ''' <summary>
    ''' The text goes into the first text box, then a LinkLabel of that name, otherwise
    ''' {Enter}/{Esc}, otherwise a button is tried; a text answer thus needs a text box on the form.
    ''' </summary>
    Private Shared Sub Respond(loForm As Form, lsButton As String, lsText As String)
        If lsText IsNot Nothing Then Controls(loForm).OfType(Of TextBox)().First().Text = lsText
        Dim loLink = Controls(loForm).OfType(Of LinkLabel)().FirstOrDefault(Function(l) l.Name = lsButton)
        If loLink IsNot Nothing Then
            ' Calls the protected OnLinkClicked with the first link, so the LinkClicked handlers
            ' run as they would for a mouse click.
            GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(loLink, {New LinkLabelLinkClickedEventArgs(loLink.Links(0))})
            Return
        ElseIf lsButton = "{Enter}" Or lsButton = "{Esc}" Then
            ' Calls OnKeyDown on the first text box, raising its KeyDown handlers with Escape or
            ' Return.
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Controls(loForm).OfType(Of TextBox)().First(), {New KeyEventArgs(If(lsButton = "{Esc}", Keys.Escape, Keys.Return))})
            Return
        End If
        Dim laButtons = Controls(loForm).OfType(Of Button)().ToList()
        ' A message box keeps its buttons in the private array buttons, which can hold empty
        ' slots, so those are dropped.
        Dim loField = loForm.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance)
        If loField IsNot Nothing Then laButtons = CType(loField.GetValue(loForm), Button()).Where(Function(b) b IsNot Nothing).ToList()
        ' Captions match without their "&" mnemonic and in any case, so "Yes" finds "&Yes"; with
        ' no answer queued "OK" is looked for.
        Dim loButton = laButtons.FirstOrDefault(Function(b) b.Text.Replace("&", "").Equals(If(lsButton, "OK"), StringComparison.OrdinalIgnoreCase))
        ' Only an empty answer falls back to the first button; a named button that is absent
        ' closes the form instead.
        If loButton Is Nothing AndAlso lsButton Is Nothing Then loButton = laButtons.FirstOrDefault()
        If loButton Is Nothing Then
            loForm.Close()
        Else
            loButton.PerformClick()
        End If
    End Sub
End Class

''' <summary>Runs a program of the project as a user runs it, under Mono; a trace of MsgBox shows its messages, and Enter answers each.</summary>
Public NotInheritable Class Program
    ''' <summary>
    ''' Four levels above the test's binary folder, which is the folder that holds 001_EvsaNiaAgent
    ''' and stubs.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))

    Public Shared Function Run(lsExe As String, lsArguments As String, Optional loEnvironment As Dictionary(Of String, String) = Nothing) As String
        ' Mono's trace of Interaction.MsgBox writes each call with its arguments to the output, so
        ' a test reads the program's messages from the returned text.
        Dim loStart As New ProcessStartInfo("mono", "--trace=M:Microsoft.VisualBasic.Interaction:MsgBox """ & lsExe & """ " & lsArguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' MONO_IOMAP=all lets Mono map Windows-style paths, such as backslashes and differing
        ' letter case, to the files on disk.
        loStart.EnvironmentVariables("MONO_IOMAP") = "all"
        If loEnvironment IsNot Nothing Then
            For Each loPair In loEnvironment
                loStart.EnvironmentVariables(loPair.Key) = loPair.Value
            Next
        End If
        Using loProcess = Process.Start(loStart)
            ' Both streams are read while the program runs, so a full pipe cannot stall it before
            ' it exits.
            Dim loError = loProcess.StandardError.ReadToEndAsync()
            Dim loOutput = loProcess.StandardOutput.ReadToEndAsync()
            ' Every 500 ms until exit, xdotool finds the visible windows titled with the program's
            ' name and presses Return, answering each message box; this needs xdotool and a
            ' display.
            Do Until loProcess.WaitForExit(500)
                Process.Start(New ProcessStartInfo("xdotool", "search --onlyvisible --name " & Path.GetFileNameWithoutExtension(lsExe) & " windowfocus key Return") With {.UseShellExecute = False, .RedirectStandardError = True}).WaitForExit()
            Loop
            ' Standard output comes first, then standard error.
            Return loOutput.Result & loError.Result
        End Using
    End Function
End Class
