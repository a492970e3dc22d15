''' <summary>
''' Job 5, the A/C group mapping screen.
''' </summary>
Public Class MappingTests
    <Fact>
    Public Sub MapUnmapAutoMapThenOkSavesTheMapAndReopeningRestoresIt()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        ' The map is saved in the company's own folder under the data path. The test waits for
        ' this file to appear after OK, and later compares its text.
        Dim strMapFile As String = Path.Combine(strData, "COMP0001", "Tally2BusyAccGrpMap.txt")
        ' Each screen handler adds to lstSteps in order, and the entries are checked after RunUI
        ' ends. Entries 0 to 2 come from the first opening, 3 from the reopening, 4 from the
        ' unmap-at-end case and 5 from the cut-short case.
        Dim lstSteps As New List(Of String)
        Dim strSaved As String = ""
        Using tally As New TallyStandIn(9123)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          Dim frm As Form = OpenMain(dlg)
                          ChooseCompany(frm, strBusy, 9123)
                          ' With no fin year the screen is refused, as the transfer refuses.
                          Ctl(frm, "cmbFinYear").Text = ""
                          ' Raise calls the click handler by name. Because the fin year is blank,
                          ' the last message seen must be the fin year refusal, and the screen
                          ' must not open.
                          Raise(frm, "cmdMapAccGrp_Click")
                          Assert.Equal(": Enter valid Financial Year.", dlg.Seen.Last())
                          Ctl(frm, "cmbFinYear").Text = "2024"
                          ' The handler returns False until the Tally groups have been listed, and
                          ' returns True once it has worked the screen.
                          dlg.Handle("frmAccGrpMap", Function(f)
                                                         If ItemsOf(f, "lstTallyGrp").Length = 0 Then Return False
                                                         ' The first entry must read "True|True": both groups
                                                         ' are listed before any mapping.
                                                         lstSteps.Add(ItemsOf(f, "lstBusyGrp").Contains("Sundry Debtors") & "|" & ItemsOf(f, "lstTallyGrp").Contains("Local Debtors"))
                                                         Ctl(f, "lstTallyGrp").SelectedItem = "Local Debtors"
                                                         Ctl(f, "lstBusyGrp").SelectedItem = "Sundry Debtors"
                                                         ' After Map the expected entry is "1|False|True":
                                                         ' one pairing exists, the Tally group has left its
                                                         ' list, and the Busy group is still listed.
                                                         Ctl(f, "cmdMap").PerformClick()
                                                         ' Retain Busy group is on, so the Busy group stays listed.
                                                         lstSteps.Add(Ctl(f, "lvCombination").Items.Count & "|" & ItemsOf(f, "lstTallyGrp").Contains("Local Debtors") & "|" & ItemsOf(f, "lstBusyGrp").Contains("Sundry Debtors"))
                                                         Ctl(f, "lvCombination").Items(0).Selected = True
                                                         ' Unmapping the only pairing is expected to give
                                                         ' "0|True": the pairing list is empty and Local
                                                         ' Debtors is back among the Tally groups.
                                                         Ctl(f, "cmdUnMap").PerformClick()
                                                         lstSteps.Add(Ctl(f, "lvCombination").Items.Count & "|" & ItemsOf(f, "lstTallyGrp").Contains("Local Debtors"))
                                                         ' The auto-mapped pairs are saved by OK. The
                                                         ' reopening's pairing count (entry 3) must equal the
                                                         ' number of lines saved.
                                                         Ctl(f, "cmdAutoMap").PerformClick()
                                                         Ctl(f, "cmdOk").PerformClick()
                                                         Return True
                                                     End Function)
                          Raise(frm, "cmdMapAccGrp_Click")
                          ' WaitFor polls because the file is written by the screen's OK click,
                          ' not by this thread.
                          Assert.True(WaitFor(Function() File.Exists(strMapFile)))
                          strSaved = File.ReadAllText(strMapFile)

                          ' The second opening only counts the restored pairings and leaves
                          ' through Quit.
                          dlg.Handle("frmAccGrpMap", Function(f)
                                                         If ItemsOf(f, "lstTallyGrp").Length = 0 Then Return False
                                                         lstSteps.Add(CStr(Ctl(f, "lvCombination").Items.Count))
                                                         Ctl(f, "cmdQuit").PerformClick()
                                                         Return True
                                                     End Function)
                          Raise(frm, "cmdMapAccGrp_Click")
                          ' Quit must leave the saved map unchanged, text for text.
                          Assert.Equal(strSaved, File.ReadAllText(strMapFile))

                          ' With no saved map, the last two Tally groups mapped, then the first of
                          ' them unmapped: its place is past the shortened list's end, and it goes
                          ' back at the end.
                          File.Delete(strMapFile)
                          ' Example: with Tally groups A, B, C, D, strEnd is {D, C}. Mapping both
                          ' leaves A, B. Unmapping D must then put it after B, so the entry reads
                          ' "D|D" and the check on entry 4 holds.
                          dlg.Handle("frmAccGrpMap", Function(f)
                                                         If ItemsOf(f, "lstTallyGrp").Length = 0 Then Return False
                                                         ' BeginInvoke queues the steps on the screen's UI
                                                         ' thread, so they run after this handler has
                                                         ' returned True.
                                                         f.BeginInvoke(Sub()
                                                                           ' Reverse then Take(2) yields the last Tally group
                                                                           ' first, followed by the one before it.
                                                                           Dim strEnd As String() = ItemsOf(f, "lstTallyGrp").Reverse().Take(2).ToArray()
                                                                           For Each strGrp In strEnd
                                                                               Ctl(f, "lstTallyGrp").SelectedItem = strGrp
                                                                               ' Each of the two Tally groups is paired with
                                                                               ' whichever Busy group is listed first.
                                                                               Ctl(f, "lstBusyGrp").SelectedIndex = 0
                                                                               Ctl(f, "cmdMap").PerformClick()
                                                                           Next
                                                                           ' The pairing is found by its Tally group's text,
                                                                           ' since its row index is not known.
                                                                           CType(Ctl(f, "lvCombination"), ListView).Items.Cast(Of ListViewItem)().First(Function(i) i.Text = strEnd(0)).Selected = True
                                                                           Ctl(f, "cmdUnMap").PerformClick()
                                                                           lstSteps.Add(strEnd(0) & "|" & ItemsOf(f, "lstTallyGrp").Last())
                                                                           Ctl(f, "cmdQuit").PerformClick()
                                                                       End Sub)
                                                         Return True
                                                     End Function)
                          Raise(frm, "cmdMapAccGrp_Click")

                          ' Tally's groups cut short: the error is shown and Busy's groups still come.
                          Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                          dlg.Handle("frmAccGrpMap", Function(f)
                                                         If ItemsOf(f, "lstBusyGrp").Length = 0 AndAlso sw.Elapsed.TotalSeconds < 20 Then Return False
                                                         ' The expected entry is "0|True": no Tally groups
                                                         ' come from the cut-short reply, yet Busy's groups
                                                         ' are listed.
                                                         lstSteps.Add(ItemsOf(f, "lstTallyGrp").Length & "|" & (ItemsOf(f, "lstBusyGrp").Length > 0))
                                                         Ctl(f, "cmdQuit").PerformClick()
                                                         Return True
                                                     End Function)
                          Using lsn As Net.HttpListener = CutShortServer(9125)
                              Ctl(frm, "txtPort").Text = "9125"
                              Raise(frm, "cmdMapAccGrp_Click")
                          End Using
                          Assert.Contains(dlg.Seen, Function(s) s.StartsWith(": Error : "))
                      End Using
                  End Sub)
        End Using
        ' Splitting on CRLF with RemoveEmptyEntries keeps a trailing line break from counting as a
        ' pairing.
        Dim strLines As String() = strSaved.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal({"True|True", "1|False|True", "0|True", CStr(strLines.Length)}, lstSteps.Take(4).ToArray())
        ' Entry 4 is "unmapped group|last listed group", and the two halves must match.
        Assert.Equal(lstSteps(4).Split("|"c)(0), lstSteps(4).Split("|"c)(1))
        Assert.Equal("0|True", lstSteps(5))
        ' Superset checks that every saved line is one of these Tally|Busy pairs, so auto map
        ' wrote nothing outside them.
        Assert.Superset(New HashSet(Of String)({"Capital Account|Capital Account", "Duties & Taxes|Duties & Taxes", "Sales Accounts|Sale", "Purchase Accounts|Purchase", "Indirect Expenses|Expenses (Indirect/Admn.)", "Cash-in-Hand|Cash-in-hand"}), New HashSet(Of String)(strLines))
        ' Local Debtors was unmapped before auto map, and no saved line may map it.
        Assert.DoesNotContain(strLines, Function(l) l.StartsWith("Local Debtors|"))
    End Sub

    ''' <summary>
    ''' A server on the port that answers every request with XML cut short.
    ''' </summary>
    Private Shared Function CutShortServer(p_Port As Integer) As Net.HttpListener
        ' The server is handed back running. The caller owns it and stops it, as the Using block
        ' in the test does.
        Dim lsn As New Net.HttpListener()
        ' The "*" host matches requests to this port under any host name.
        lsn.Prefixes.Add("http://*:" & p_Port & "/")
        lsn.Start()
        ' Requests are served on a pool thread, so this function returns at once while the loop
        ' keeps answering.
        Threading.Tasks.Task.Run(Sub()
                                     ' The reply opens elements and never closes them, so any
                                     ' reader of it reaches the end of input inside the XML.
                                     Dim bytReply As Byte() = Text.Encoding.UTF8.GetBytes("<ENVELOPE><BODY><DATA><COLLECTION><GROUP NAME=""Cut"">")
                                     While lsn.IsListening
                                         Try
                                             ' GetContext blocks until a request arrives. A failed
                                             ' call is caught so the loop can recheck IsListening,
                                             ' which ends it once the listener has stopped.
                                             Dim ctx As Net.HttpListenerContext = lsn.GetContext()
                                             ctx.Response.OutputStream.Write(bytReply, 0, bytReply.Length)
                                             ' Closing the response sends the fragment as the
                                             ' whole reply.
                                             ctx.Response.Close()
                                         Catch ex As Net.HttpListenerException
                                         End Try
                                     End While
                                 End Sub)
        Return lsn
    End Function
End Class
