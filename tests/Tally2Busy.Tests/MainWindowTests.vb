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
                          dlg.Answer("Do you stop process?", "Yes")
                          Dim frm As Form = OpenMain(dlg)
                          ChooseCompany(frm, strBusy, 9123)
                          Ctl(frm, "dtpToDate").Value = New Date(2024, 4, 3)
                          ' Escape is pressed while the duplicate voucher question is up.
                          dlg.Handle("frmMsg", Function(f)
                                                   frm.BeginInvoke(Sub() frm.GetType().GetMethod("Tally2Busy_KeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {frm, New KeyEventArgs(Keys.Escape)}))
                                                   Return Dialogs.Click(f, "Skip")
                                               End Function)
                          Ctl(frm, "cmdTransfer").PerformClick()
                          Assert.True(WaitFor(Function() Ctl(frm, "cmdTransfer").Enabled))
                          Assert.Contains("Confirmation: Do you stop process?", dlg.Seen)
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
End Class
