Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Drives the real Form1, its controls and its timers; stubs/Shutdown must be first on PATH.
Public Class Form1Tests
    Private ReadOnly log As String = Path.GetTempFileName()
    Private form As New Form1()

    Public Sub New()
        Environment.SetEnvironmentVariable("SHUTDOWN_LOG", log)
        form.Show()
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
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
        Do Until condition() OrElse Date.Now > deadline
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return condition()
    End Function

    Private Sub Accept(action As String, time As Integer)
        Find(Of ComboBox)("txt_action").Text = action
        Find(Of NumericUpDown)("nm_time").Value = time
        Find(Of Button)("bt_accept").PerformClick()
    End Sub

    <Fact>
    Public Sub StartsAndShutsDownWithForce()
        Assert.Equal("Press Accept to commence...", Status())
        Find(Of CheckBox)("chk_force").Checked = True
        Accept("Shutdown", 0)
        Assert.True(WaitFor(Function() Logged() <> "", 2))
        Assert.Equal("/f /s", Logged())
        Assert.True(WaitFor(Function() form.IsDisposed, 1))
    End Sub
End Class
