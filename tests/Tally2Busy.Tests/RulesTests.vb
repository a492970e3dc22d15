Imports System.Reflection
Imports Tally2Busy.Functions

''' <summary>
''' The rules the transfer rests on, through the program's own functions and the Busy stand-in.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' Opens a new copy of the sample Busy company, with the accounts given saved in it.
    ''' </summary>
    Private Shared Function OpenBusy(ByRef p_DataPath As String, ParamArray p_Accounts As String()) As String
        ' strData is passed on to NewBusy and is then used as the company's data folder. Callers
        ' read it afterwards through their own ByRef variable.
        Dim strBusy As String = NewBusy(p_DataPath)
        Dim strErr As String = ""
        ' As a transfer starts: a window closed by an earlier test leaves the stop flag raised.
        g_StopFlag = False
        ' The error text is the assertion message, so a failed open shows Busy's reason.
        Assert.True(InitializeBusyObjects(strBusy, p_DataPath, "COMP0001", 2024, strErr), strErr)
        For Each strAcc In p_Accounts
            ' Each account is saved with only its name. The name is placed into the XML as given,
            ' so callers pass "&" already escaped as "&amp;".
            FI.SaveMasterFromXML(ACC_MAST, "<Account><Name>" & strAcc & "</Name></Account>", "")
        Next
        ' Busy objects are left open for the caller, which must call DisposeBusyObjects when it is
        ' done.
        Return strBusy
    End Function

    <Fact>
    Public Sub CompanyConfigReadsEachFieldAsItsType()
        Dim strData As String = ""
        OpenBusy(strData)
        ' GetCompConfig reads the config of the company opened above, and each field is checked at
        ' its own type.
        Dim udtConfig As udtCompConfig = GetCompConfig()
        Assert.Equal("Sample Traders", udtConfig.CompName)
        Assert.Equal(1, udtConfig.Country)
        Assert.Equal(27, udtConfig.State)
        Assert.Equal(1, udtConfig.DateType)
        Assert.Equal(New Date(2024, 4, 1), udtConfig.CurFY)
        Assert.False(udtConfig.MillionsFormat)
        Assert.Equal("-", udtConfig.DateSeperator)
        Assert.Equal(TYPE_GST, udtConfig.SalesTaxType)
        ' Releasing the Busy objects lets the next test open a fresh copy.
        DisposeBusyObjects()
    End Sub

    <Fact>
    Public Sub PaymentAndReceiptAreSingleEntryOnlyWithOneAmountOnTheirSide()
        ' The check is non-public and Shared, and is found by reflection on the type that declares
        ' udtVchType. Its second argument is the voucher type as text, hence CStr.
        Dim mth As MethodInfo = GetType(udtVchType).DeclaringType.GetMethod("CheckForDoubleEntryInTallyVch", BindingFlags.NonPublic Or BindingFlags.Static)
        ' Nothing is passed as the target because the method is Shared.
        Dim check = Function(p_Amts As String(), p_Type As Integer) CBool(mth.Invoke(Nothing, {p_Amts, CStr(p_Type)}))
        ' For PAYMENT, {-100,-50,150} and a lone 100 give True, while {-100,-100,200} gives False.
        ' The same {-100,-50,150} gives False for JOURNAL, so the voucher type matters as well as
        ' the amounts.
        Assert.False(check({"-100", "-100", "200"}, PAYMENT))
        Assert.True(check({"-100", "-50", "150"}, PAYMENT))
        Assert.True(check({"100"}, PAYMENT))
        Assert.False(check({"100", "-100"}, RECEIPT))
        Assert.True(check({"100", "50", "-150"}, RECEIPT))
        Assert.False(check({"-100", "-50", "150"}, JOURNAL))
    End Sub

    ''' <summary>
    ''' The Tally, reserved and parent names are all the same text, so a voucher named like that
    ''' type matches it whichever of the three is compared.
    ''' </summary>
    Private Shared Function VchType(p_Tally As String, p_Busy As Integer) As udtVchType
        Return New udtVchType With {.TallyVchType = p_Tally, .ReservedName = p_Tally, .ParentName = p_Tally, .BusyVchType = p_Busy}
    End Function

    ''' <summary>
    ''' Each entry is "ledger|amount" split at the pipe, so "Cash|50.00" becomes LEDGERNAME Cash and
    ''' AMOUNT 50.00. Names go in unescaped, and with no entries the voucher has no ledger lines, as
    ''' PS-1 does.
    ''' </summary>
    Private Shared Function Voucher(p_Type As String, p_No As String, ParamArray p_Entries As String()) As String
        Return "<TALLYMESSAGE><VOUCHER><DATE>20240405</DATE><VOUCHERTYPENAME>" & p_Type & "</VOUCHERTYPENAME><VOUCHERNUMBER>" & p_No & "</VOUCHERNUMBER>" &
            String.Concat(p_Entries.Select(Function(e) "<ALLLEDGERENTRIES.LIST><LEDGERNAME>" & e.Split("|"c)(0) & "</LEDGERNAME><AMOUNT>" & e.Split("|"c)(1) & "</AMOUNT></ALLLEDGERENTRIES.LIST>")) &
            "</VOUCHER></TALLYMESSAGE>"
    End Function

    <Fact>
    Public Sub VoucherImportRules()
        Dim strData As String = ""
        Dim strBusy As String = ""
        Dim strErrors As String = ""
        Dim blnSalePurRet As Boolean = False
        Dim colSeries As New Collection
        Dim strSeen As New List(Of String)
        ' DeleteLogs runs before the import, whose refusals the last check reads back from
        ' ErrorLog.
        DeleteLogs()
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      ' The ledger with "&" is saved escaped, because OpenBusy places names into
                      ' XML as given.
                      strBusy = OpenBusy(strData, "Cash", "ABC Traders", "Sales", "Repairs &amp; Maintenance")
                      ' Only these four Tally types are mapped to Busy types.
                      Dim colTypes As New Collection From {VchType("Journal", JOURNAL), VchType("Physical Stock", PHYSICAL_STOCK), VchType("Sales", SALE), VchType("Sales Return", SALE_RETURN)}
                      ' Expected outcomes: both J-9 are added, PS-1 is logged as not imported, S-9
                      ' and S-10 are refused for lacking items, SR-1 is added, and J-10 is refused
                      ' for its unknown ledger. The saved numbers are therefore J-9, J-9, SR-1.
                      Dim strXML As String = "<ENVELOPE><BODY>" &
                          Voucher("Journal", "J-9", "Repairs &amp; Maintenance|-50.00", "Cash|50.00") &
                          Voucher("Physical Stock", "PS-1") &
                          Voucher("Journal", "J-9", "Repairs &amp; Maintenance|-60.00", "Cash|60.00") &
                          Voucher("Sales", "S-9", "ABC Traders|-100.00", "Sales|100.00") &
                          Voucher("Sales", "S-10", "ABC Traders|-200.00", "Sales|200.00") &
                          Voucher("Sales Return", "SR-1", "Sales|-100.00", "ABC Traders|100.00") &
                          Voucher("Journal", "J-10", "Unknown Ledger|-10.00", "Cash|10.00") &
                          "</BODY></ENVELOPE>"
                      ' The answer to all duplicates was given before: J-9 is added again unasked.
                      ImportVouchersTallyToBusy(strXML, strBusy, colTypes, New Collection, New Collection, strErrors, New ProgressBar, New Collection, True, "Add", New Collection, blnSalePurRet, False, colSeries, False, False)
                      ' The seen messages are copied while the Dialogs object is still alive, so
                      ' they can be checked after RunUI.
                      strSeen.AddRange(dlg.Seen)
                      DisposeBusyObjects()
                  End Using
              End Sub)
        Dim xBusy As XElement = Busy(strData)
        ' Each Voucher's first child element holds its VchNo.
        Dim strNos As String() = xBusy.Element("Vouchers").Elements("Voucher").Select(Function(v) v.Elements().First().Element("VchNo").Value).ToArray()
        Assert.Equal({"J-9", "J-9", "SR-1"}, strNos)
        ' The account name with "&" comes out as the ledger was saved.
        Assert.Equal("Repairs & Maintenance", xBusy.Element("Vouchers").Descendants("AccountName").First().Value)
        ' Logged errors follow the pattern "Vch Type : …, Vch No : …, Date : dd-MM-yyyy - reason".
        Assert.Contains("Vch Type : Physical Stock, Vch No : PS-1, Date : 05-04-2024 - voucher type not imported", strErrors)
        ' Accounting-invoice sales need the items made at the ledger import: one warning, each logged.
        Assert.Single(strSeen, Function(s) s.StartsWith("Feature Alert: Vouchers made in accounting invoice mode"))
        Assert.Contains("Vch No : S-9, Date : 05-04-2024 - accounting invoice ledger has no item", strErrors)
        Assert.Contains("Vch No : S-10, Date : 05-04-2024 - accounting invoice ledger has no item", strErrors)
        ' A sales return switches sale/purchase returns on in Busy, once.
        Assert.True(blnSalePurRet)
        ' The switch is stored in the company's config: the RecType 5 row must hold -1 in both
        ' B102 and B103.
        Assert.Equal({"-1", "-1"}, {"B102", "B103"}.Select(Function(b) xBusy.Element("Config").Elements("Row").First(Function(r) r.@RecType = "5").Element(b).Value).ToArray())
        ' Busy's refusal is logged with the voucher's type and number.
        Assert.Contains("Vch Type : Journal, Vch No : J-10, Date : 05-04-2024 - Account 'Unknown Ledger' not found.", File.ReadAllText(ErrorLog))
    End Sub

    <Fact>
    Public Sub AnItemInvoiceKeepsItsDiscountBatchesAndBillDueDate()
        Dim strData As String = ""
        Dim strErrors As String = ""
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      Dim strBusy As String = OpenBusy(strData, "ABC Traders", "Sales")
                      ' The item is saved so the inventory entry in the voucher can find it.
                      FI.SaveMasterFromXML(6, "<Item><Name>Widget</Name></Item>", "")
                      ' A 10% discount over two batches of 5; one batch named with "&" and a bare
                      ' quantity, the other made on a dd-MM-yyyy date; the bill due a day later.
                      Dim xVch As XElement =
                          <VOUCHER><DATE>20240405</DATE><VOUCHERTYPENAME>Sales</VOUCHERTYPENAME><VOUCHERNUMBER>S-11</VOUCHERNUMBER><PARTYLEDGERNAME>ABC Traders</PARTYLEDGERNAME>
                              <LEDGERENTRIES.LIST><LEDGERNAME>ABC Traders</LEDGERNAME><ISPARTYLEDGER>Yes</ISPARTYLEDGER><AMOUNT>-900.00</AMOUNT>
                                  <BILLALLOCATIONS.LIST><NAME>S-11</NAME><BILLTYPE>New Ref</BILLTYPE><BILLCREDITPERIOD P="1 Day">1 Day</BILLCREDITPERIOD><AMOUNT>-900.00</AMOUNT></BILLALLOCATIONS.LIST>
                              </LEDGERENTRIES.LIST>
                              <ALLINVENTORYENTRIES.LIST><STOCKITEMNAME>Widget</STOCKITEMNAME><RATE>100.00/Nos</RATE><DISCOUNT>10</DISCOUNT><AMOUNT>900.00</AMOUNT><BILLEDQTY> 10 Nos</BILLEDQTY>
                                  <BATCHALLOCATIONS.LIST><GODOWNNAME>Main Location</GODOWNNAME><BATCHNAME>B-01</BATCHNAME><MFDON>05-03-2024</MFDON><EXPIRYPERIOD>6 Months</EXPIRYPERIOD><AMOUNT>450.00</AMOUNT><BILLEDQTY> 5 Nos</BILLEDQTY></BATCHALLOCATIONS.LIST>
                                  <BATCHALLOCATIONS.LIST><GODOWNNAME>Main Location</GODOWNNAME><BATCHNAME>A&amp;B</BATCHNAME><MFDON></MFDON><EXPIRYPERIOD>6 Months</EXPIRYPERIOD><AMOUNT>450.00</AMOUNT><BILLEDQTY>5</BILLEDQTY></BATCHALLOCATIONS.LIST>
                                  <ACCOUNTINGALLOCATIONS.LIST><LEDGERNAME>Sales</LEDGERNAME><AMOUNT>900.00</AMOUNT></ACCOUNTINGALLOCATIONS.LIST>
                              </ALLINVENTORYENTRIES.LIST>
                          </VOUCHER>
                      ' The voucher is wrapped in TALLYMESSAGE, BODY and ENVELOPE, as Voucher()
                      ' and the envelope above do. The amounts agree: 10 Nos at 100 less 10% gives
                      ' 900, the party's -900.
                      ImportVouchersTallyToBusy("<ENVELOPE><BODY><TALLYMESSAGE>" & xVch.ToString() & "</TALLYMESSAGE></BODY></ENVELOPE>", strBusy, New Collection From {VchType("Sales", SALE)}, New Collection, New Collection, strErrors, New ProgressBar, New Collection, True, "Add", New Collection, False, False, New Collection, False, False)
                      DisposeBusyObjects()
                  End Using
              End Sub)
        ' SingleOrDefault with ?. yields Nothing when no voucher was saved, so the next line fails
        ' showing strErrors instead of a null reference.
        Dim xSale As XElement = Busy(strData).Element("Vouchers").Elements("Voucher").SingleOrDefault()?.Elements().First()
        Assert.True(xSale IsNot Nothing, strErrors)
        ' The discount is taken once on the item's 10 Nos, not again for each batch.
        Assert.Equal("900", xSale.Descendants("ItemDetail").Single().Element("Amt").Value)
        ' The "&amp;" batch name comes out as "A&B". The bare quantity "5" is read the same as " 5
        ' Nos".
        Assert.Equal({"B-01|5", "A&B|5"}, xSale.Element("BatchEntries").Elements("BatchDetails").Select(Function(b) b.Element("BatchNo").Value & "|" & b.Element("Qty").Value).ToArray())
        ' Six months from the day it was made; none when it has no date of making.
        Assert.Equal({"05-09-2024", ""}, xSale.Descendants("ItemDetail").Descendants("BatchDetails").Select(Function(b) b.Element("ExpiryDate").Value).ToArray())
        ' A BILLCREDITPERIOD of 1 Day added to the voucher date gives a due date one day later.
        Assert.Equal("06-04-2024", xSale.Element("BillByBillDetails").Descendants("DueDate").Single().Value)
    End Sub

    <Fact>
    Public Sub ForeignAmountTextNamesItsOwnCurrency()
        Dim strName As String = ""
        ' The text before the amount decides the result: "S$" and "A$" are kept whole rather than
        ' read as "$", and a full currency name gives its code.
        Assert.Equal("S$", extractCurrency("S$ 100.00 @ 62.00/S$ = 6200.00", strName))
        Assert.Equal("A$", extractCurrency("A$ 100.00", strName))
        Assert.Equal("$", extractCurrency("$ 100.00", strName))
        Assert.Equal("SAR", extractCurrency("Saudi Riyal 100.00", strName))
    End Sub

    <Fact>
    Public Sub ExportFilesGiveEachRecordWhenOneLineEndsOneAndStartsTheNext()
        Dim strData As String = ""
        Dim strErrors As String = ""
        ' One temp file is rewritten for the units, the vouchers and the items in turn.
        Dim strFile As String = Path.GetTempFileName()
        Dim blnCanImport As Boolean = True
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      Dim strBusy As String = OpenBusy(strData, "Cash", "ABC Traders")
                      ' "</UNIT><UNIT" puts the second unit's start on the line that ends the
                      ' first.
                      File.WriteAllText(strFile, "<ENVELOPE><BODY>" & vbLf & "<UNIT NAME=""Pcs"">" & vbLf & "<ISSIMPLEUNIT>Yes</ISSIMPLEUNIT>" & vbLf & "</UNIT><UNIT NAME=""Dozen"">" & vbLf & "<ISSIMPLEUNIT>Yes</ISSIMPLEUNIT>" & vbLf & "</UNIT>" & vbLf & "</BODY></ENVELOPE>")
                      ImportMastersFromFile(strFile, strBusy, strErrors, New ProgressBar, New Label, "Unit")
                      ' The TALLYMESSAGE wrappers are removed so the vouchers sit directly in
                      ' BODY.
                      Dim strVchs As String = (Voucher("Journal", "J-1", "Cash|-10.00", "ABC Traders|10.00") & Voucher("Journal", "J-2", "Cash|-20.00", "ABC Traders|20.00")).Replace("<TALLYMESSAGE>", "").Replace("</TALLYMESSAGE>", "")
                      ' Every tag is first put on its own line, then the seam between the vouchers
                      ' is rejoined, so J-2 starts on the line that ends J-1.
                      File.WriteAllText(strFile, "<ENVELOPE><BODY>" & vbLf & strVchs.Replace("><", ">" & vbLf & "<").Replace("</VOUCHER>" & vbLf & "<VOUCHER>", "</VOUCHER><VOUCHER>") & vbLf & "</BODY></ENVELOPE>")
                      ImportVouchersFromFile(strFile, strBusy, New Collection From {VchType("Journal", JOURNAL)}, New Collection, New Collection, strErrors, New ProgressBar, New Label, New Collection, True, "Add", New Collection, False, False, New Collection, False, False)
                      ' Item checks: 41 items of one name, each starting on the line that ends the
                      ' one before, are counted and let through; a 42nd is refused, and so are ledgers
                      ' that can't be read.
                      Dim strBolt As String = "<STOCKITEM NAME=""Bolt"">" & vbLf & "<PARENT>Hardware</PARENT>" & vbLf & "</STOCKITEM>"
                      ' The copies are joined with nothing between them, so each "</STOCKITEM>"
                      ' shares its line with the next "<STOCKITEM".
                      File.WriteAllText(strFile, String.Concat(Enumerable.Repeat(strBolt, 41)))
                      ' The count comes back as Long, while blnCanImport is set through its ByRef
                      ' argument.
                      Assert.Equal(41L, getTotalMasterCount(strFile, "Item", New ProgressBar, New Label, "", True, blnCanImport))
                      Assert.True(blnCanImport)
                      File.AppendAllText(strFile, strBolt)
                      ' Only the flag matters for the 42nd copy, and it is checked after RunUI.
                      getTotalMasterCount(strFile, "Item", New ProgressBar, New Label, "", True, blnCanImport)
                      DisposeBusyObjects()
                  End Using
              End Sub)
        Assert.False(blnCanImport)
        ' An envelope cut short right after its start cannot be read as ledgers.
        Assert.False(CanImportTallyLedgers("<ENVELOPE>", "", New Collection))
        Dim xBusy As XElement = Busy(strData)
        ' Both units must arrive, in the file's order.
        Assert.Equal({"Pcs", "Dozen"}, xBusy.Element("Masters").Elements("Master").Where(Function(m) m.@Type = "8").Select(Function(m) m.@Name).ToArray())
        ' Both vouchers must arrive with the voucher date read from the export.
        Assert.Equal({"J-1|05-04-2024", "J-2|05-04-2024"}, xBusy.Element("Vouchers").Elements("Voucher").Select(Function(v) v.Descendants("VchNo").First().Value & "|" & v.Descendants("Date").First().Value).ToArray())
    End Sub
End Class
