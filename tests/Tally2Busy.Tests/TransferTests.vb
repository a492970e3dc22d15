''' <summary>
''' Jobs 6 to 8: a transfer from the Tally stand-in's sample company into the Busy stand-in's.
''' </summary>
Public Class TransferTests
    Private Const PORT As Integer = 9123

    ''' <summary>
    ''' Runs a transfer from the main window, answering its questions, and returns the Busy data.
    ''' </summary>
    Private Function Transfer(p_Masters As Boolean, p_Vouchers As Boolean, p_Dialogs As Dialogs, Optional p_ToDate As Date = Nothing) As XElement
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        DeleteLogs()
        p_Dialogs.Answer("Do you want to map account groups?", "No")
        p_Dialogs.Answer("Import Done.", "OK")
        p_Dialogs.Answer("Show Log File?", "No")
        Dim frm As Form = OpenMain(p_Dialogs)
        ChooseCompany(frm, strBusy, PORT)
        Ctl(frm, "chkMasters").Checked = p_Masters
        Ctl(frm, "chkVouchers").Checked = p_Vouchers
        If p_ToDate <> Nothing Then Ctl(frm, "dtpToDate").Value = p_ToDate
        Ctl(frm, "cmdTransfer").PerformClick()
        Assert.True(WaitFor(Function() Ctl(frm, "cmdTransfer").Enabled, 300), String.Join(" | ", p_Dialogs.Seen))
        frm.Close()
        Return Busy(strData)
    End Function

    Private Shared Function Names(p_Busy As XElement, p_Type As Integer) As String()
        Return p_Busy.Element("Masters").Elements("Master").Where(Function(m) CInt(m.@Type) = p_Type).Select(Function(m) m.@Name).ToArray()
    End Function

    <Fact>
    Public Sub MastersTransferSavesEachMaster()
        Using tally As New TallyStandIn(PORT)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          Dim xBusy As XElement = Transfer(True, False, dlg)
                          Assert.Contains("Imported Successfully: Master Import Done.", dlg.Seen)
                          Assert.Contains("Local Debtors", Names(xBusy, 1))
                          Assert.Superset(New HashSet(Of String)({"Cash", "ABC Traders", "Sales", "CGST", "US Customer"}), New HashSet(Of String)(Names(xBusy, 2)))
                          Assert.Superset(New HashSet(Of String)({"Widget", "Gadget", "Assembly Kit", "Sales", "Purchase"}), New HashSet(Of String)(Names(xBusy, 6)))
                          Assert.Equal({"Nos", "Box", "Kg"}, Names(xBusy, 8))
                          Assert.Equal({"Main Location", "Warehouse"}, Names(xBusy, 11))
                          Assert.Equal({"Finished Goods", "Raw Materials"}, Names(xBusy, 5))
                          Assert.Equal({"Kit BOM"}, Names(xBusy, 15))
                          Assert.Equal({"AED"}, Names(xBusy, 7))
                          Assert.Contains("GST 18%", Names(xBusy, 25))
                      End Using
                  End Sub)
        End Using
    End Sub
End Class
