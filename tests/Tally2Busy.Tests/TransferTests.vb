Imports System.Diagnostics

''' <summary>
''' Jobs 6 to 8: a transfer from the Tally stand-in's sample company into the Busy stand-in's.
''' </summary>
Public Class TransferTests
    Private Const PORT As Integer = 9123

    ''' <summary>
    ''' Runs a transfer from the main window, answering its questions, and returns the Busy data.
    ''' </summary>
    Private Function Transfer(p_Masters As Boolean, p_Vouchers As Boolean, p_Dialogs As Dialogs, Optional p_ToDate As Date = Nothing, Optional p_BusyPath As String = Nothing, Optional p_ShowLog As String = "No") As XElement
        Dim strData As String = ""
        ' strData starts empty because NewBusy fills it by reference, and NewBusy runs only when
        ' no install folder is passed in.
        Dim strBusy As String = If(p_BusyPath, NewBusy(strData))
        ' The data folder is read back from DP.txt in both cases, because a passed-in install
        ' folder leaves strData empty. Trim drops the vbCrLf that NewBusy writes after the path.
        strData = File.ReadAllText(Path.Combine(strBusy, "SYSTEM", "DP.txt")).Trim()
        ' Logs are cleared at the start of every transfer, so after two calls the error log holds
        ' only the second run's entries.
        DeleteLogs()
        ' Dialogs applies the latest matching rule. When one Dialogs serves two transfers, the
        ' second call's "Show Log File?" answer therefore replaces the first.
        p_Dialogs.AnswerTransfer(p_ShowLog)
        ' If Seen already holds an earlier run's dialogs, OpenMain's wait for a first dialog is
        ' met at once.
        Dim frm As Form = OpenMain(p_Dialogs)
        ChooseCompany(frm, strBusy, PORT)
        Ctl(frm, "chkMasters").Checked = p_Masters
        Ctl(frm, "chkVouchers").Checked = p_Vouchers
        ' A Date left as Nothing is the default value, so the date picker is set only when the
        ' caller gives a date.
        If p_ToDate <> Nothing Then Ctl(frm, "dtpToDate").Value = p_ToDate
        Ctl(frm, "cmdTransfer").PerformClick()
        ' The transfer counts as finished once cmdTransfer is enabled again, within 300 seconds.
        ' On timeout, the message joins every dialog seen, in order.
        Assert.True(WaitFor(Function() Ctl(frm, "cmdTransfer").Enabled, 300), String.Join(" | ", p_Dialogs.Seen))
        frm.Close()
        ' The Busy data is read from the first company's BusyData.xml under the data folder.
        Return Busy(strData)
    End Function

    Private Shared Function Names(p_Busy As XElement, p_Type As Integer) As String()
        ' Names come back in document order, which the Equal assertions below depend on. The Type
        ' attribute is compared as an integer.
        Return p_Busy.Element("Masters").Elements("Master").Where(Function(m) CInt(m.@Type) = p_Type).Select(Function(m) m.@Name).ToArray()
    End Function

    Private Shared Function Vch(p_Busy As XElement, p_No As String) As XElement
        ' Single throws unless exactly one Voucher holds that VchNo somewhere inside it. The
        ' voucher's first child is returned, and its element name gives the voucher kind, such as
        ' Sale or Contra.
        Return p_Busy.Element("Vouchers").Elements("Voucher").Single(Function(v) v.Descendants("VchNo").First().Value = p_No).Elements().First()
    End Function

    <Fact>
    Public Sub VoucherTransferSavesEachImportableVoucher()
        Using tally As New TallyStandIn(PORT)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          ' The duplicate alert's frmMsg dialog is answered with Skip. The test
                          ' then checks that this alert was seen.
                          dlg.Answer("frmMsg", "Skip")
                          Dim xBusy As XElement = Transfer(True, True, dlg, New Date(2024, 4, 3))
                          Assert.Contains("Imported Successfully: Voucher Import Done.", dlg.Seen)
                          Assert.Contains("Duplicate Voucher Alert!: frmMsg", dlg.Seen)
                          ' Only a VchNo whose grandparent is a Voucher counts, so numbers nested
                          ' deeper are left out. M-1 is missing from this list and is instead
                          ' checked in the error log below.
                          Assert.Equal({"S-1", "P-1", "S-2", "R-1", "PY-1", "J-1", "C-1", "R-2", "J-2"}, xBusy.Element("Vouchers").Descendants("VchNo").Where(Function(x) x.Parent.Parent.Name = "Voucher").Select(Function(x) x.Value).ToArray())

                          Dim xSale As XElement = Vch(xBusy, "S-1")
                          Assert.Equal("Sale", xSale.Name.LocalName)
                          Assert.Equal("ABC Traders", xSale.Element("MasterName1").Value)
                          ' Each tag is compared by its first descendant only, so this checks just
                          ' the first line of the sale.
                          Assert.Equal({"Widget", "10", "1000", "Sales", "B-01"}, {"ItemName", "Qty", "Amt", "SalesPurcAccName", "BatchNo"}.Select(Function(t) xSale.Descendants(t).First().Value).ToArray())
                          Assert.Equal({"CGST (+)|90", "SGST (+)|90"}, xSale.Descendants("BSDetail").Select(Function(b) b.Element("BSName").Value & "|" & b.Element("Amt").Value).ToArray())
                          Assert.Equal({"S-1", "1", "01-05-2024"}, {"RefNo", "Method", "DueDate"}.Select(Function(t) xSale.Element("BillByBillDetails").Descendants(t).First().Value).ToArray())

                          Dim xPurc As XElement = Vch(xBusy, "P-1")
                          Assert.Equal({"Gadget", "24", "2", "1200"}, {"ItemName", "Qty", "QtyAltUnit", "Amt"}.Select(Function(t) xPurc.Descendants(t).First().Value).ToArray())
                          Assert.Equal({"IGST (+)|216"}, xPurc.Descendants("BSDetail").Select(Function(b) b.Element("BSName").Value & "|" & b.Element("Amt").Value).ToArray())

                          ' Accounting-invoice mode: the sales ledger's item, tax ledgers as sundries.
                          Dim xAccInv As XElement = Vch(xBusy, "S-2")
                          Assert.Equal({"Sales|500"}, xAccInv.Descendants("ItemDetail").Select(Function(i) i.Element("ItemName").Value & "|" & i.Element("Amt").Value).ToArray())
                          Assert.Equal({"CGST|45", "SGST|45"}, xAccInv.Descendants("BSDetail").Select(Function(b) b.Element("BSName").Value & "|" & b.Element("Amt").Value).ToArray())

                          ' Both lines of R-1 carry the same 1180.00, one with a negative sign,
                          ' and each has a different AmountType.
                          Assert.Equal({"ABC Traders|1180.00|2", "Cash|-1180.00|1"}, Vch(xBusy, "R-1").Descendants("AccDetail").Select(Function(a) a.Element("AccountName").Value & "|" & a.Element("AmtMainCur").Value & "|" & a.Element("AmountType").Value).ToArray())
                          Assert.Equal("Payment", Vch(xBusy, "PY-1").Name.LocalName)
                          Assert.Equal("Contra", Vch(xBusy, "C-1").Name.LocalName)
                          Dim xForex As XElement = Vch(xBusy, "R-2").Descendants("AccDetail").First()
                          ' The amounts agree with each other: 100.00 in the other currency at a
                          ' rate of 80.00 gives 8000.00 in the main currency.
                          Assert.Equal({"US Customer", "8000.00", "100.00", "80.00"}, {"AccountName", "AmtMainCur", "AmtAltCur", "AltCurConRate"}.Select(Function(t) xForex.Element(t).Value).ToArray())
                          ' A name the ledger import cut and marked as a duplicate is used as saved.
                          Assert.Equal("Northern Region Distribution Partners L*", Vch(xBusy, "J-2").Descendants("AccountName").First().Value)
                          ' The Memorandum voucher is not saved, and it appears as a line in the
                          ' error log.
                          Assert.Contains("Vch Type : Memorandum, Vch No : M-1", File.ReadAllText(ErrorLog))
                      End Using
                  End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub SecondTransferLogsBusysRefusalsAndShowsTheLog()
        Dim strData As String = ""
        ' Both transfers share this one Busy folder, so the second run meets the masters that the
        ' first run saved.
        Dim strBusy As String = NewBusy(strData)
        ' The notepad stand-in is found on PATH, as the README's start puts it there.
        Environment.SetEnvironmentVariable("PATH", BinDir & ":" & Environment.GetEnvironmentVariable("PATH"))
        Using tally As New TallyStandIn(PORT)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          Transfer(True, False, dlg, p_BusyPath:=strBusy)
                          Transfer(True, False, dlg, p_BusyPath:=strBusy, p_ShowLog:="Yes")
                      End Using
                  End Sub)
        End Using
        ' The log is read only after RunUI returns, so it holds the second run's refusals.
        Dim strLog As String = File.ReadAllText(ErrorLog)
        Assert.Contains("Ledger Name : ABC Traders - 'ABC Traders' already exists.", strLog)
        ' The two spaces after the colon are expected exactly as the program writes them.
        Assert.Contains("Item Name :  Widget - 'Widget' already exists.", strLog)
        ' The notepad stand-in was started on the log, the Windows separator dropped on the way.
        Dim objNotepad As Process = Nothing
        Assert.True(WaitFor(Function()
                                objNotepad = Process.GetProcesses().FirstOrDefault(Function(p) File.Exists("/proc/" & p.Id & "/cmdline") AndAlso File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("NotepadStandIn.exe") AndAlso File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains("Tally2BusyErrorlog.txt"))
                                Return objNotepad IsNot Nothing
                            End Function, 20))
        ' The matched process is killed so it does not outlive the test.
        objNotepad.Kill()
    End Sub

    ''' <summary>
    ''' The sample company with a group that names no parent, a bill due a day after it, a batch
    ''' opening with a fraction and a bill of material line with no quantity.
    ''' </summary>
    Private Shared Function SampleWithOddMasters() As String
        Dim xData As XElement = XElement.Load(Path.Combine(RepoRoot, "stubs", "TallyStub", "SampleCompany.xml"))
        Dim xMasters As XElement = xData.Element("MASTERS")
        ' AddFirst places the new group ahead of every other master in the file.
        xMasters.AddFirst(<GROUP NAME="Loose Group"><ISBILLWISEON>No</ISBILLWISEON><ISSUBLEDGER>No</ISSUBLEDGER></GROUP>)
        ' ABC Traders' bill gets a one-day credit period, which later shows up as the DueDate
        ' checked at 416.
        xMasters.Elements("LEDGER").Single(Function(l) l.@NAME = "ABC Traders").Element("BILLALLOCATIONS.LIST").Element("BILLCREDITPERIOD").@P = "1 Day"
        For Each xQty In xMasters.Elements("STOCKITEM").Single(Function(i) i.@NAME = "Widget").Descendants("OPENINGBALANCE")
            ' The leading space and the unit word are expected to be stripped, leaving 10.5 as the
            ' opening stock.
            xQty.Value = " 10.5 Nos"
        Next
        xMasters.Descendants("MULTICOMPONENTITEMLIST.LIST").Single(Function(l) l.Element("STOCKITEMNAME").Value = "Gadget").Element("ACTUALQTY").Value = ""
        ' Each call writes a new uniquely named file, so no two runs share one.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "t2b-" & Guid.NewGuid().ToString("N") & ".xml")
        xData.Save(strFile)
        Return strFile
    End Function

    <Fact>
    Public Sub MastersTransferSavesEachMaster()
        Using tally As New TallyStandIn(PORT, SampleWithOddMasters())
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          Dim xBusy As XElement = Transfer(True, False, dlg)
                          Assert.Contains("Imported Successfully: Master Import Done.", dlg.Seen)
                          Assert.Contains("Local Debtors", Names(xBusy, 1))
                          ' The group with no parent is still saved, under the same Type as Local
                          ' Debtors.
                          Assert.Contains("Loose Group", Names(xBusy, 1))
                          Dim xAbc As XElement = xBusy.Element("Masters").Elements("Master").Single(Function(m) m.@Name = "ABC Traders")
                          Assert.Equal("16-03-2024", xAbc.Descendants("DueDate").Single().Value)
                          ' Widget is named under more than one Type, so Type 6 is also required
                          ' to pick a single master.
                          Dim xWidget As XElement = xBusy.Element("Masters").Elements("Master").Single(Function(m) m.@Name = "Widget" And m.@Type = "6")
                          Assert.Equal("10.5", xWidget.Descendants("OPStockMainUnit").Single().Value)
                          ' Superset lets the saved masters include names not listed here, but
                          ' each listed name must be present.
                          Assert.Superset(New HashSet(Of String)({"Cash", "ABC Traders", "Sales", "CGST", "US Customer"}), New HashSet(Of String)(Names(xBusy, 2)))
                          Assert.Superset(New HashSet(Of String)({"Widget", "Gadget", "Assembly Kit", "Sales", "Purchase"}), New HashSet(Of String)(Names(xBusy, 6)))
                          ' Equal checks both the count and the order of the saved names.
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
