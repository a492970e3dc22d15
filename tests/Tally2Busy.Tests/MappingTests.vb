''' <summary>
''' Job 5, the A/C group mapping screen.
''' </summary>
Public Class MappingTests
    <Fact>
    Public Sub MapUnmapAutoMapThenOkSavesTheMapAndReopeningRestoresIt()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        Dim strMapFile As String = Path.Combine(strData, "COMP0001", "Tally2BusyAccGrpMap.txt")
        Dim lstSteps As New List(Of String)
        Using tally As New TallyStandIn(9123)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          Dim frm As Form = OpenMain(dlg)
                          ChooseCompany(frm, strBusy, 9123)
                          dlg.Handle("frmAccGrpMap", Function(f)
                                                         If ItemsOf(f, "lstTallyGrp").Length = 0 Then Return False
                                                         lstSteps.Add(ItemsOf(f, "lstBusyGrp").Contains("Sundry Debtors") & "|" & ItemsOf(f, "lstTallyGrp").Contains("Local Debtors"))
                                                         Ctl(f, "lstTallyGrp").SelectedItem = "Local Debtors"
                                                         Ctl(f, "lstBusyGrp").SelectedItem = "Sundry Debtors"
                                                         Ctl(f, "cmdMap").PerformClick()
                                                         ' Retain Busy group is on, so the Busy group stays listed.
                                                         lstSteps.Add(Ctl(f, "lvCombination").Items.Count & "|" & ItemsOf(f, "lstTallyGrp").Contains("Local Debtors") & "|" & ItemsOf(f, "lstBusyGrp").Contains("Sundry Debtors"))
                                                         Ctl(f, "lvCombination").Items(0).Selected = True
                                                         Ctl(f, "cmdUnMap").PerformClick()
                                                         lstSteps.Add(Ctl(f, "lvCombination").Items.Count & "|" & ItemsOf(f, "lstTallyGrp").Contains("Local Debtors"))
                                                         Ctl(f, "cmdAutoMap").PerformClick()
                                                         Ctl(f, "cmdOk").PerformClick()
                                                         Return True
                                                     End Function)
                          Raise(frm, "cmdMapAccGrp_Click")
                          Assert.True(WaitFor(Function() File.Exists(strMapFile)))
                          Dim strSaved As String = File.ReadAllText(strMapFile)

                          dlg.Handle("frmAccGrpMap", Function(f)
                                                         If ItemsOf(f, "lstTallyGrp").Length = 0 Then Return False
                                                         lstSteps.Add(CStr(Ctl(f, "lvCombination").Items.Count))
                                                         Ctl(f, "cmdQuit").PerformClick()
                                                         Return True
                                                     End Function)
                          Raise(frm, "cmdMapAccGrp_Click")
                          Assert.Equal(strSaved, File.ReadAllText(strMapFile))
                      End Using
                  End Sub)
        End Using
        Dim strLines As String() = File.ReadAllLines(strMapFile)
        Assert.Equal({"True|True", "1|False|True", "0|True", CStr(strLines.Length)}, lstSteps.ToArray())
        Assert.Superset(New HashSet(Of String)({"Capital Account|Capital Account", "Duties & Taxes|Duties & Taxes", "Sales Accounts|Sale", "Purchase Accounts|Purchase", "Indirect Expenses|Expenses (Indirect/Admn.)", "Cash-in-Hand|Cash-in-hand"}), New HashSet(Of String)(strLines))
        Assert.DoesNotContain(strLines, Function(l) l.StartsWith("Local Debtors|"))
    End Sub
End Class
