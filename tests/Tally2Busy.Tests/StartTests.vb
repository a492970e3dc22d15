''' <summary>
''' Job 1, start: the notice first, then the main window with the Tally company's name.
''' </summary>
Public Class StartTests
    ''' <summary>
    ''' The Dialogs timer answers each modal dialog as soon as it appears, so both rules are added
    ''' before the form is shown.
    ''' </summary>
    <Fact>
    Public Sub NoticeShowsFirstThenTallyCompanyIsShown()
        Using tally As New TallyStandIn(9000)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          dlg.Answer("frmNotice", "OK")
                          dlg.Answer("Do you want to close?", "Yes")
                          Dim frm As New Global.Tally2Busy.Tally2Busy()
                          frm.Show()
                          Assert.True(WaitFor(Function() Ctl(frm, "lblTallyComp").Text <> ""))
                          Assert.Equal("Sample Traders", Ctl(frm, "lblTallyComp").Text)
                          ' Seen keeps the order in which dialogs were handled, so index 0 shows
                          ' that the notice came before any other dialog.
                          Assert.StartsWith("Notice: ", dlg.Seen(0))
                          frm.Close()
                      End Using
                  End Sub)
        End Using
    End Sub
End Class
