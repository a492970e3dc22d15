Imports System.Reflection
Imports Tally2Busy.Functions

''' <summary>
''' The rules the transfer rests on, through the program's own functions and the Busy stand-in.
''' </summary>
Public Class RulesTests
    Private Shared Function OpenBusy(ByRef p_DataPath As String) As String
        Dim strBusy As String = NewBusy(p_DataPath)
        Dim strErr As String = ""
        ' As a transfer starts: a window closed by an earlier test leaves the stop flag raised.
        g_StopFlag = False
        Assert.True(InitializeBusyObjects(strBusy, p_DataPath, "COMP0001", 2024, strErr), strErr)
        Return strBusy
    End Function

    <Fact>
    Public Sub CompanyConfigReadsEachFieldAsItsType()
        Dim strData As String = ""
        OpenBusy(strData)
        Dim udtConfig As udtCompConfig = GetCompConfig()
        Assert.Equal("Sample Traders", udtConfig.CompName)
        Assert.Equal(1, udtConfig.Country)
        Assert.Equal(27, udtConfig.State)
        Assert.Equal(1, udtConfig.DateType)
        Assert.Equal(New Date(2024, 4, 1), udtConfig.CurFY)
        Assert.False(udtConfig.MillionsFormat)
        Assert.Equal("-", udtConfig.DateSeperator)
        Assert.Equal(TYPE_GST, udtConfig.SalesTaxType)
        DisposeBusyObjects()
    End Sub

    <Fact>
    Public Sub PaymentAndReceiptAreSingleEntryOnlyWithOneAmountOnTheirSide()
        Dim mth As MethodInfo = GetType(udtVchType).DeclaringType.GetMethod("CheckForDoubleEntryInTallyVch", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim check = Function(p_Amts As String(), p_Type As Integer) CBool(mth.Invoke(Nothing, {p_Amts, CStr(p_Type)}))
        Assert.False(check({"-100", "-100", "200"}, PAYMENT))
        Assert.True(check({"-100", "-50", "150"}, PAYMENT))
        Assert.True(check({"100"}, PAYMENT))
        Assert.False(check({"100", "-100"}, RECEIPT))
        Assert.True(check({"100", "50", "-150"}, RECEIPT))
        Assert.False(check({"-100", "-50", "150"}, JOURNAL))
    End Sub

    Private Shared Function VchType(p_Tally As String, p_Busy As Integer) As udtVchType
        Return New udtVchType With {.TallyVchType = p_Tally, .ReservedName = p_Tally, .ParentName = p_Tally, .BusyVchType = p_Busy}
    End Function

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
        DeleteLogs()
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      strBusy = OpenBusy(strData)
                      For Each strAcc In {"Cash", "ABC Traders", "Sales", "Repairs &amp; Maintenance"}
                          FI.SaveMasterFromXML(ACC_MAST, "<Account><Name>" & strAcc & "</Name></Account>", "")
                      Next
                      Dim colTypes As New Collection From {VchType("Journal", JOURNAL), VchType("Physical Stock", PHYSICAL_STOCK), VchType("Sales", SALE), VchType("Sales Return", SALE_RETURN)}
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
                      strSeen.AddRange(dlg.Seen)
                      DisposeBusyObjects()
                  End Using
              End Sub)
        Dim xBusy As XElement = Busy(strData)
        Dim strNos As String() = xBusy.Element("Vouchers").Elements("Voucher").Select(Function(v) v.Elements().First().Element("VchNo").Value).ToArray()
        Assert.Equal({"J-9", "J-9", "SR-1"}, strNos)
        ' The account name with "&" comes out as the ledger was saved.
        Assert.Equal("Repairs & Maintenance", xBusy.Element("Vouchers").Descendants("AccountName").First().Value)
        Assert.Contains("Vch Type : Physical Stock, Vch No : PS-1, Date : 05-04-2024 - voucher type not imported", strErrors)
        ' Accounting-invoice sales need the items made at the ledger import: one warning, each logged.
        Assert.Single(strSeen, Function(s) s.StartsWith("Feature Alert: Vouchers made in accounting invoice mode"))
        Assert.Contains("Vch No : S-9, Date : 05-04-2024 - accounting invoice ledger has no item", strErrors)
        Assert.Contains("Vch No : S-10, Date : 05-04-2024 - accounting invoice ledger has no item", strErrors)
        ' A sales return switches sale/purchase returns on in Busy, once.
        Assert.True(blnSalePurRet)
        Assert.Equal({"-1", "-1"}, {"B102", "B103"}.Select(Function(b) xBusy.Element("Config").Elements("Row").First(Function(r) r.@RecType = "5").Element(b).Value).ToArray())
        ' Busy's refusal is logged with the voucher's type and number.
        Assert.Contains("Vch Type : Journal, Vch No : J-10, Date : 05-04-2024 - Account 'Unknown Ledger' not found.", File.ReadAllText(ErrorLog))
    End Sub
End Class
