''' <summary>
''' Schedules a Windows shutdown-type action by building a `Shutdown` command line from the form's
''' choices and running it after a countdown or at an exact time. Accept writes the command into
''' `cline`, sets `statustext`, and sets either a tick count in `timer` or a target file time in
''' `exactend`, then starts Timer2. Each Timer2 tick updates the status label; once `timer` reaches
''' zero, the tick runs the command and resets this shared state. Abort clears the same state and
''' runs `Shutdown /a`, while Timer1 rotates the sponsor label.
''' </summary>
Public Class Form1
    Dim cline As String = ""
    Dim statustext As String = ""
    Dim timer As Double = 0
    Public exactend As Long
    Public exactendstring As String
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' `Static` keeps `AD` between ticks, so each tick shows the next of five texts, and the
        ' sixth tick wraps back to the first.
        Static AD As Double = 1
        Select Case AD
            Case 1
                lbl_sponsor.Text = "-> Electronic Cigarettes <-"
            Case 2
                lbl_sponsor.Text = "-> Digital Photo Frames <-"
            Case 3
                lbl_sponsor.Text = "-> Buy Online Using Paypal <-"
            Case 4
                lbl_sponsor.Text = "Click Here..."
            Case 5
                lbl_sponsor.Text = "Sponsored by ZEPHYRMART"
        End Select
        AD += 1
        If AD > 5 Then AD = 1
    End Sub

    Private Sub bt_accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bt_accept.Click
        ' Cleared first so an exact time from an earlier run cannot switch this run into
        ' exact-time mode.
        exactend = 0
        ' The command starts as the bare `Shutdown` program, and each option below appends its
        ' switch, e.g. `Shutdown /f /r /c "note"`.
        cline = "Shutdown"
        If txt_action.Text = "" Or txt_action.SelectedIndex < 0 Then
            MsgBox("Please select a valid action!", MsgBoxStyle.Critical)
            Exit Sub
        End If
        If chk_force.Checked Then
            cline = cline & " /f"

        End If
        Dim length As Double 'Length of time
        Dim multiplier As Integer 'Multiplier
        If rad_secs.Checked = True Then
            multiplier = 1
        ElseIf rad_mins.Checked = True Then
            multiplier = 60
        ElseIf rad_hours.Checked = True Then
            multiplier = 3600
        ElseIf rad_days.Checked = True Then
            multiplier = 86400
        ElseIf rb_exact.Checked = True Then
            'exact time
            Dim sdate, stime As String
            ' Both parts use the current culture's short date and long time forms, and `CType`
            ' parses them back with that same culture.
            sdate = String.Format("{0:d}", dt_date.Value)
            stime = String.Format("{0:T}", dt_time.Value.ToLongTimeString)
            Dim datetime As Date = CType(sdate & " " & stime, Date)
            exactendstring = sdate & " " & stime
            ' This is stored as a file time so `Timer2_Tick` can compare it with
            ' `Date.Now.ToFileTime` as plain numbers.
            exactend = datetime.ToFileTime

        End If

        ' In exact mode `multiplier` stays 0, so `length` becomes 0 and is ignored in favour of
        ' the 22 set below; otherwise, for example, 2 minutes gives 2 × 60 = 120 ticks.
        length = Convert.ToDouble(nm_time.Value)
        If length > 0 Then 'more than zero chosen, apply proper mult
            length = length * multiplier
        End If
        Select Case txt_action.Text
            Case "Shutdown"
                If chk_ignore.Checked = True Then
                    cline = cline & " /p"
                Else
                    cline = cline & " /s"
                End If

                statustext = "PC will Shutdown in "


            Case "Restart"
                cline = cline & " /r"
                statustext = "PC will Restart in "

            Case "Log Off"
                cline = cline & " /l"
                statustext = "PC will Log Off in "

            Case "Hibernate"
                cline = cline & " /h"
                statustext = "PC will Hibernate in "

            Case "Restart (Restore Apps)"
                cline = cline & " /g"
                statustext = "PC will Restart (Restore Apps) in "
        End Select

        If chk_comment.Checked = True And txt_comment.Text <> "" Then
            ' Quotes are stripped from the user's text so it cannot end the quoted `/c` argument
            ' early.
            cline = cline & " /c " & """" & txt_comment.Text.Replace("""", "") & """"
        End If
        lbl_status.Text = "Executing Action...."
        If exactend > 0 Then
            timer = 22 '22 second delay
        Else
            timer = length
        End If
        Timer2.Enabled = True
        Timer2.Start()



    End Sub

    Private Sub lbl_sponsor_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbl_sponsor.Click
        System.Diagnostics.Process.Start("http://shop.zephyrmart.example")
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()

    End Sub

    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick

        ' In exact mode `timer` is held at 22 on every tick until the current time passes the
        ' target, then set to 0 so the block below fires.
        If exactend <> 0 Then
            Dim newexact As Long = Date.Now.ToFileTime
            If newexact > exactend Then
                timer = 0
            Else
                timer = 22
            End If

            lbl_status.Text = "Executing at " & exactendstring
        Else

            ' The decrement happens before the zero check, so a length of 3 fires on the third
            ' tick and a length of 0 fires on the first.
            timer -= 1
            lbl_status.Text = statustext + timer.ToString + " secs..."

        End If

        If timer <= 0 Then
            Try


                ' A failure to launch is caught and reported, and the reset below runs either way.
                Shell(cline, AppWinStyle.MinimizedFocus)
                ' The form stays open after Hibernate, Log Off or Restart (Restore Apps) and closes
                ' after the other actions.
                If Not statustext.Contains("Hibernate") And Not statustext.Contains("Log Off") And Not statustext.Contains("Apps") Then
                    Me.Close()

                End If

            Catch ex As Exception
                MsgBox("Error with executing action!", MsgBoxStyle.Critical)
            End Try
            cline = ""
            Timer2.Stop()
            Timer2.Enabled = False
            lbl_status.Text = "Press Accept to commence..."
            statustext = ""
            timer = 0
        End If
    End Sub

    Private Sub btn_abort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_abort.Click
        cline = ""
        Timer2.Stop()
        Timer2.Enabled = False
        lbl_status.Text = "Press Accept to commence..."
        statustext = ""
        timer = 0
        ' Cancels a shutdown already handed to Windows, not just the pending countdown.
        Shell("Shutdown /a", AppWinStyle.MinimizedFocus)

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        dt_time.CustomFormat = "HH:mm:ss"
        dt_time.Format = DateTimePickerFormat.Custom
        dt_date.CustomFormat = "dd/MM/yyyy"
        dt_date.Format = DateTimePickerFormat.Custom

    End Sub

End Class
