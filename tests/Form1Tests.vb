Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' Drives the real Form1, its controls and its timers; stubs/Shutdown must be first on PATH.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' A fresh temp file is created empty for each test, so Logged() returns "" until the stub
    ''' records the arguments of a command the form runs.
    ''' </summary>
    Private ReadOnly log As String = Path.GetTempFileName()
    ''' <summary>
    ''' xUnit builds a new instance of this class for every test, so each test gets its own form and
    ''' log file and no timer state carries over.
    ''' </summary>
    Private ReadOnly form As New Form1()

    Public Sub New()
        ' This is set before the form starts anything, so the stub processes it launches inherit
        ' the variable and write to this test's log.
        Environment.SetEnvironmentVariable("SHUTDOWN_LOG", log)
        form.Show()
    End Sub

    ''' <summary>
    ''' The form is disposed first so its timers stop before the log file is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        File.Delete(log)
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        ' This searches nested containers too, and taking element 0 throws if no control has that
        ' name, which fails the test early on a renamed control.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Function Status() As String
        Return Find(Of Label)("lbl_status").Text
    End Function

    Private Function Logged() As String
        Return File.ReadAllText(log).Trim()
    End Function

    ' Pumps the form's messages until the condition holds or the seconds run out.
    Private Function WaitFor(condition As Func(Of Boolean), seconds As Double) As Boolean
        Dim deadline = Date.Now.AddSeconds(seconds)
        ' Application.DoEvents lets the form's Windows Forms timers tick on this thread; without
        ' it no countdown would advance while the test waits.
        Do Until condition() OrElse Date.Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        ' The condition is checked once more, so a condition that turns true just at the deadline
        ' still counts as met.
        Return condition()
    End Function

    Private Sub Accept(action As String, time As Integer)
        Find(Of ComboBox)("txt_action").Text = action
        Find(Of NumericUpDown)("nm_time").Value = time
        Find(Of Button)("bt_accept").PerformClick()
    End Sub

    ' Runs the step, then closes the message box it shows and returns that box's message (Mono's
    ' message box keeps it in the field msgbox_text).
    Private Function MsgBoxText(stepThatShowsIt As Action) As String
        Dim text As String = Nothing
        ' This is a Windows Forms timer, so its Tick runs on the UI thread inside the modal
        ' message box's own loop while stepThatShowsIt is blocked.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick,
            Sub()
                ' Any open form other than the test form is taken to be the message box; until one
                ' appears the tick does nothing and fires again.
                Dim box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot form)
                If box Is Nothing Then Return
                closer.Stop()
                text = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                box.Close()
            End Sub
        closer.Start()
        stepThatShowsIt()
        ' If no box appeared within 3 seconds, text stays Nothing and the caller's Assert.Equal
        ' fails.
        WaitFor(Function() text IsNot Nothing, 3)
        closer.Dispose()
        Return text
    End Function

    <Fact>
    Public Sub StartsAndShutsDownWithForce()
        Assert.Equal("Press Accept to commence...", Status())
        Find(Of CheckBox)("chk_force").Checked = True
        Accept("Shutdown", 0)
        ' With a countdown of 0 the command runs on the first tick, and force adds /f before the
        ' action switch.
        Assert.True(WaitFor(Function() Logged() <> "", 2))
        Assert.Equal("/f /s", Logged())
        Assert.True(WaitFor(Function() form.IsDisposed, 1))
    End Sub

    <Fact>
    Public Sub RestartsAfterCountdownWithForceAndQuotelessComment()
        Find(Of CheckBox)("chk_force").Checked = True
        Find(Of CheckBox)("chk_comment").Checked = True
        Find(Of TextBox)("txt_comment").Text = "back ""in five"""
        Accept("Restart", 2)
        ' A 2-second countdown shows 1 after the first tick, and the log is still empty at that
        ' point.
        Assert.True(WaitFor(Function() Status() = "PC will Restart in 1 secs...", 1.5))
        Assert.Equal("", Logged())
        Assert.True(WaitFor(Function() Logged() <> "", 2))
        ' The embedded quotes are stripped: back "in five" becomes /c "back in five".
        Assert.Equal("/f /r /c ""back in five""", Logged())
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub RestartWithRestoreAppsLeavesTheFormOpen()
        Accept("Restart (Restore Apps)", 1)
        Assert.True(WaitFor(Function() Logged() <> "", 2))
        ' Restart (Restore Apps) maps to /g and, unlike Shutdown and Restart, leaves the form open
        ' with its status reset.
        Assert.Equal("/g", Logged())
        Assert.False(form.IsDisposed)
        Assert.Equal("Press Accept to commence...", Status())
    End Sub

    <Fact>
    Public Sub LogsOffAtAnExactTimeOnceItPassesAndStaysOpen()
        Dim target = Date.Now.AddSeconds(3)
        Find(Of RadioButton)("rb_exact").Checked = True
        Find(Of DateTimePicker)("dt_date").Value = target
        Find(Of DateTimePicker)("dt_time").Value = target
        Accept("Log Off", 0)
        Assert.True(WaitFor(Function() Status().StartsWith("Executing at "), 1.5))
        Assert.Equal("Executing at " & target.ToString("d") & " " & target.ToLongTimeString(), Status())
        Assert.True(WaitFor(Function() Logged() <> "", 5))
        ' Milliseconds are dropped from the target, e.g. 12:00:03.750 becomes 12:00:03.000, so the
        ' check is only that the command ran no earlier than the target's whole second.
        Assert.True(Date.Now > target.AddMilliseconds(-target.Millisecond))
        Assert.Equal("/l", Logged())
        Assert.False(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub PastExactTimeRunsAtFirstTickAndNextAcceptCountsDown()
        Dim past = Date.Now.AddMinutes(-1)
        Find(Of RadioButton)("rb_exact").Checked = True
        Find(Of DateTimePicker)("dt_date").Value = past
        Find(Of DateTimePicker)("dt_time").Value = past
        Accept("Hibernate", 0)
        ' Because the exact time is already past, the first tick runs /h at once.
        Assert.True(WaitFor(Function() Logged() = "/h", 1.5))
        Assert.False(form.IsDisposed)
        Find(Of RadioButton)("rad_secs").Checked = True
        Accept("Hibernate", 2)
        Assert.True(WaitFor(Function() Status() = "PC will Hibernate in 1 secs...", 1.5))
    End Sub

    <Fact>
    Public Sub MinutesCountDownInSeconds()
        Find(Of RadioButton)("rad_mins").Checked = True
        Accept("Shutdown", 1)
        ' One minute is counted as 60 seconds, so the first tick shows 59.
        Assert.True(WaitFor(Function() Status() = "PC will Shutdown in 59 secs...", 1.5))
    End Sub

    <Fact>
    Public Sub SkipWarningsSwitchAndNoEmptyComment()
        Find(Of CheckBox)("chk_ignore").Checked = True
        Find(Of CheckBox)("chk_comment").Checked = True
        Accept("Shutdown", 0)
        Assert.True(WaitFor(Function() Logged() <> "", 2))
        ' Ignoring warnings gives /p alone, and an empty comment adds no /c.
        Assert.Equal("/p", Logged())
    End Sub

    <Fact>
    Public Sub AbortStopsTheCountdown()
        Accept("Shutdown", 2)
        Assert.True(WaitFor(Function() Status() = "PC will Shutdown in 1 secs...", 1.5))
        Find(Of Button)("btn_abort").PerformClick()
        Assert.Equal("Press Accept to commence...", Status())
        Assert.True(WaitFor(Function() Logged() = "/a", 1))
        ' After /a nothing further is logged for 2 seconds, so the countdown is really stopped.
        Assert.False(WaitFor(Function() Logged() <> "/a", 2))
        Assert.False(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub ExitClosesTheForm()
        Find(Of Button)("Button2").PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub SponsorLineChangesEveryThreeSeconds()
        Dim sponsor = Find(Of Label)("lbl_sponsor")
        Assert.True(WaitFor(Function() sponsor.Text = "-> Electronic Cigarettes <-", 3.5))
        ' The text holds for 2.5 seconds and then changes within another second, which matches a
        ' three-second cadence.
        Assert.False(WaitFor(Function() sponsor.Text <> "-> Electronic Cigarettes <-", 2.5))
        Assert.True(WaitFor(Function() sponsor.Text = "-> Digital Photo Frames <-", 1))
    End Sub

    <Fact>
    Public Sub EmptyActionIsRefusedAndArmsNothing()
        Find(Of ComboBox)("txt_action").Text = ""
        Assert.Equal("Please select a valid action!", MsgBoxText(Sub() Find(Of Button)("bt_accept").PerformClick()))
        Assert.Equal("Press Accept to commence...", Status())
        Assert.False(WaitFor(Function() form.IsDisposed, 1.5))
    End Sub

    <Fact>
    Public Sub CommandThatCannotRunShowsErrorAndResets()
        Dim path = Environment.GetEnvironmentVariable("PATH")
        ' With PATH pointing nowhere the stub cannot be found; the Finally restores PATH even if
        ' the assertion fails.
        Environment.SetEnvironmentVariable("PATH", "/nonexistent")
        Try
            Assert.Equal("Error with executing action!", MsgBoxText(Sub() Accept("Hibernate", 0)))
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
        Assert.Equal("Press Accept to commence...", Status())
        ' A second Accept after the error runs normally, which shows the failure left no
        ' half-armed state.
        Accept("Hibernate", 0)
        Assert.True(WaitFor(Function() Logged() = "/h", 2))
    End Sub
End Class
