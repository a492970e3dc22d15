''' <summary>
''' Jobs 4 and 9: refreshing the Tally company, stopping a transfer, closing the window.
''' </summary>
Public Class MainWindowTests
    <Fact>
    Public Sub WithoutTallyTransferRefusesAndRefreshFindsTheCompany()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      Dim frm As Form = OpenMain(dlg)
                      ChooseCompany(frm, strBusy)
                      Ctl(frm, "txtPort").Text = "9123"
                      Assert.Equal("", Ctl(frm, "lblTallyComp").Text)
                      Ctl(frm, "cmdTransfer").PerformClick()
                      Assert.Contains("Tally company not detected, make sure company is open in Tally.", dlg.Seen.Last())
                      Ctl(frm, "cmbComp").SelectedIndex = -1
                      Using tally As New TallyStandIn(9123)
                          Raise(frm, "cmdRefreshTally_Click")
                          Assert.True(WaitFor(Function() Ctl(frm, "cmbComp").SelectedIndex = 0))
                      End Using
                      Assert.Equal("Sample Traders", Ctl(frm, "lblTallyComp").Text)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub EscapeStopsATransferAndClosingAsksFirst()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        Using tally As New TallyStandIn(9123)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          dlg.AnswerTransfer()
                          dlg.Answer("Do you stop process?", "No")
                          dlg.Answer("frmMsg", "Skip")
                          Dim frm As Form = OpenMain(dlg)
                          ChooseCompany(frm, strBusy, 9123)
                          ' Escape is pressed once the transfer has started, after the mapping
                          ' question, and again after the duplicate voucher question.
                          Ctl(frm, "cmdTransfer").PerformClick()
                          PressEscape(frm)
                          Assert.True(WaitFor(Function() dlg.Seen.Any(Function(s) s.EndsWith("frmMsg"))))
                          dlg.Answer("Do you stop process?", "Yes")
                          PressEscape(frm)
                          Assert.True(WaitFor(Function() Ctl(frm, "cmdTransfer").Enabled))
                          Assert.Equal(2, dlg.Seen.FindAll(Function(s) s = "Confirmation: Do you stop process?").Count)
                          ' A stopped transfer does not offer its error log.
                          Assert.DoesNotContain(dlg.Seen, Function(s) s.Contains("Show Log File?"))

                          dlg.Answer("Do you want to close?", "No")
                          frm.Close()
                          Assert.True(frm.Visible)
                          dlg.Answer("Do you want to close?", "Yes")
                          frm.Close()
                          Assert.False(frm.Visible)
                      End Using
                  End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' Presses Escape on the X display as a user does, the pointer on the main window: with no
    ''' window manager the key goes to the window under the pointer.
    ''' </summary>
    Private Sub PressEscape(p_Form As Form)
        Dim pt As Drawing.Point = p_Form.PointToScreen(New Drawing.Point(p_Form.ClientSize.Width \ 2, p_Form.ClientSize.Height \ 2))
        Diagnostics.Process.Start("xdotool", "mousemove " & pt.X & " " & pt.Y & " key Escape").WaitForExit()
    End Sub
End Class
