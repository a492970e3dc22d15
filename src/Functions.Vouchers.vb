Option Compare Text

Partial Module Functions

    ''' <summary>
    ''' Saves the vouchers of one Day Book reply in Busy. A voucher whose type maps to no Busy
    ''' type, or to a type that is not imported (physical stock, material issue/receipt, stock
    ''' journal/production), is logged and left out. The ByRef flags and collections carry from
    ''' one call to the next, so a switch, a warning or a question is not repeated on later days.
    ''' </summary>
    Public Sub ImportVouchersTallyToBusy(p_TallyXML As String, p_BusyPath As String, p_VchTypeCol As Collection, p_ChangedAccNamesCol As Collection, p_ChangedItemNamesCol As Collection, ByRef p_ErrStr As String, ByRef p_PB1 As ProgressBar, ByRef p_DupVchKeyCol As Collection, ByRef p_AppToAllVch As Boolean, ByRef p_UserChoiceForDupVch As String, ByRef p_bscol As Collection, ByRef p_salePurRetEnabled As Boolean, ByRef p_accVchModeWarningGiven As Boolean, ByRef accVchSeriesCodeCol As Collection, ByRef p_salePurchaseOrderWarningGiven As Boolean, p_mastersChecked As Boolean)
        ' The whole Day Book reply is parsed at once and every VOUCHER element at any depth is
        ' taken; LongCount walks the sequence once just to size the progress bar.
        Dim xVchs As IEnumerable(Of XElement) = XDocument.Parse(RemoveJunkCharsInChunks(p_TallyXML)).Descendants("VOUCHER")
        Dim lngTotal As Long = xVchs.LongCount
        Dim lngCnt As Long = 0
        Dim strTmp As Object = Nothing

        For Each xVch As XElement In xVchs
            ' The stop flag is checked only between vouchers, so a voucher already begun is always
            ' built and saved before the loop ends.
            If g_StopFlag Then Exit For
            lngCnt += 1
            ' Progress is the share of vouchers reached; for the 3rd of 8, 3 / 8 * 100 = 37.5,
            ' which CInt rounds to the even 38. lngTotal is never zero here, because the loop runs
            ' only when there is at least one voucher.
            p_PB1.Value = CInt(lngCnt / lngTotal * 100)
            ' Lets the form repaint the progress bar and handle pending window messages before the
            ' next voucher is read.
            Application.DoEvents()

            ' A missing child element gives an empty string here rather than an error, and the
            ' same holds for the number and the date.
            Dim strTallyVchType As String = Trim(If(xVch.Element("VOUCHERTYPENAME")?.Value, ""))
            Dim strVchNo As String = RemoveJunkChars(Trim(If(xVch.Element("VOUCHERNUMBER")?.Value, "")), 6)
            Dim strVchDate As String = getDateFromString(Trim(If(xVch.Element("DATE")?.Value, "")))
            Dim intVchType As Integer = GetTallyVchType2BusyVchType(p_VchTypeCol, strTallyVchType)
            Dim strHeadNode As String = getVchHeadNode(intVchType)
            Dim strVchDesc As String = "Vch Type : " & strTallyVchType & ", Vch No : " & strVchNo & ", Date : " & strVchDate

            ' These types are blanked even when getVchHeadNode gives them a node, so they take the
            ' skip path below together with any type whose head node is empty.
            Select Case intVchType
                Case PHYSICAL_STOCK, MATERIAL_ISSUE, MATERIAL_RECEIPT, STOCK_JOURNAL, PRODUCTION, UNASSEMBLE
                    strHeadNode = ""
            End Select
            ' With Option Compare Text this string test, like the other = tests in this file,
            ' ignores letter case.
            If strHeadNode = "" Then
                p_ErrStr &= strVchDesc & " - voucher type not imported" & vbCrLf
                LogError(p_BusyPath, strVchDesc & " - voucher type not imported")
                Continue For
            End If

            ' The key is "type|number", the form ActionOnDuplicateVch reads.
            Dim strDupKey As String = intVchType & "|" & strVchNo
            ' A type code 2 with number "15" gives the key "2|15". The collection carries over
            ' between calls, so a repeat is caught whether it came earlier in this reply or on an
            ' earlier day. Collection keys ignore case, so "a1" and "A1" are the same number.
            If CheckItemInColIfExists(p_DupVchKeyCol, strDupKey, False, strTmp) Then
                Dim strChoice As String = p_UserChoiceForDupVch
                ' Once p_AppToAllVch is true, the answer stored in p_UserChoiceForDupVch is reused
                ' without asking again; any answer other than "Skip" saves the voucher once more.
                If Not p_AppToAllVch Then
                    strChoice = ActionOnDuplicateVch(strDupKey, p_AppToAllVch)
                    p_UserChoiceForDupVch = strChoice
                End If
                If strChoice = "Skip" Then Continue For
            Else
                p_DupVchKeyCol.Add(strDupKey, strDupKey)
            End If

            Select Case intVchType
                Case SALE_RETURN, PURCHASE_RETURN
                    ' The carried flag is handed on with each return voucher, so the switch-on can
                    ' be tracked across days.
                    EnableSalePurReturn(p_salePurRetEnabled)
                Case SALE_ORDER, PURCHASE_ORDER
                    ' Order processing is switched on at most once per run, because the flag is
                    ' set as soon as the first order is met.
                    If Not p_salePurchaseOrderWarningGiven Then
                        EnableOrderProcessing("")
                        p_salePurchaseOrderWarningGiven = True
                    End If
            End Select

            Dim strParty As String = Trim(If(xVch.Element("PARTYLEDGERNAME")?.Value, ""))
            ' The party is renamed through the changed-names list, cleaned and then cut to
            ' ACC_NAME_LEN. An empty party stays empty, and no MasterName1 is written for it.
            If strParty <> "" Then strParty = Left(RemoveJunkChars(GetChangedName(p_ChangedAccNamesCol, strParty), JunkCharType.AccountName), ACC_NAME_LEN)
            ' Both ledger list tags are read in document order, and list elements with no children
            ' are dropped before any entry is built.
            Dim xLedgers As List(Of XElement) = xVch.Elements().Where(Function(x) x.Name.LocalName = "LEDGERENTRIES.LIST" Or x.Name.LocalName = "ALLLEDGERENTRIES.LIST").Where(Function(x) x.Elements.Count > 0).ToList()
            Dim strInvTag As String = GetInventoryTagNameFromXML(xVch)
            Dim blnInvVch As Boolean = InvVch(intVchType)
            ' A sale or purchase with ledger entries only was made in accounting-invoice mode.
            Dim blnAccInvMode As Boolean = blnInvVch And strInvTag = ""

            ' Accounting-invoice vouchers depend on the items made from ledgers at master import.
            If blnAccInvMode Then
                ' If masters were not checked in this run, every such voucher is refused;
                ' otherwise checkForInvalidLedgerItem decides. The notice box appears only once
                ' per run, but each refused voucher is still logged.
                If Not p_mastersChecked OrElse checkForInvalidLedgerItem(xLedgers, strParty) Then
                    If Not p_accVchModeWarningGiven Then
                        MsgBox("Vouchers made in accounting invoice mode are imported through the items made from sales and purchase ledgers. Kindly import masters along with vouchers.", MsgBoxStyle.Information, "Feature Alert")
                        p_accVchModeWarningGiven = True
                    End If
                    p_ErrStr &= strVchDesc & " - accounting invoice ledger has no item" & vbCrLf
                    LogError(p_BusyPath, strVchDesc & " - accounting invoice ledger has no item")
                    Continue For
                End If
                ' The series of such a voucher type is set up once.
                If Not CheckItemInColIfExists(accVchSeriesCodeCol, CStr(intVchType), False, strTmp) Then
                    SetVchSeriesConfig(intVchType)
                    enableVchNumbering(intVchType, intVchType)
                    accVchSeriesCodeCol.Add(intVchType, CStr(intVchType))
                End If
            End If

            ' These are declared inside the loop, so the XML fragments, serial counters and
            ' currency fields start empty for each voucher.
            Dim strCurrencyName As String = "", strTallyCurrencyName As String = "", strConvRate As String = ""
            Dim strLedgerName As String = "", strBSAmt As String = "", strBSAmtAltCur As String = ""
            Dim intAmountType As Integer, dblVchAmt As Double, dblAmtDiff As Double
            Dim intAccSrNo As Integer = 0, intItemSrNo As Integer = 0, intBSSrNo As Integer = 0
            Dim strAccXML As String = "", strItemXML As String = "", strBSXML As String = "", strBillXML As String = "", strBatchXML As String = ""
            Dim strMC As String = ""

            ' A payment whose debits, or a receipt whose credits, are all one amount is in single
            ' entry form; any other voucher is in double entry form.
            Dim blnDoubleEntry As Boolean = CheckForDoubleEntryInTallyVch(xLedgers.Select(Function(x) CStr(text2Dbl(x.Element("AMOUNT").Value))).ToArray(), CStr(intVchType))

            ' In an inventory voucher, GetAccXML's return value is discarded. Each ledger then
            ' becomes a bill reference, an item line or a bill sundry, and no account entries are
            ' written.
            If blnInvVch Then
                For Each xLed As XElement In xLedgers
                    GetAccXML(xLed, strLedgerName, strBSAmt, strCurrencyName, strTallyCurrencyName, intAmountType, p_ChangedAccNamesCol, dblVchAmt, strConvRate, strBSAmtAltCur, blnDoubleEntry, True, strVchDate, intVchType, strVchNo, intAccSrNo, dblAmtDiff)
                    ' The party row is found either by name, which ignores case here, or by
                    ' ISPARTYLEDGER "Yes". It feeds only the bill-by-bill details and never
                    ' becomes a bill sundry.
                    If strLedgerName = strParty OrElse Trim(If(xLed.Element("ISPARTYLEDGER")?.Value, "")) = "Yes" Then
                        strBillXML &= GetBillRefXML(xLed, strLedgerName, Math.Abs(text2Dbl(strBSAmt)), strVchDate, strCurrencyName, strTallyCurrencyName)
                        Continue For
                    End If
                    ' Tally gives credits as positive amounts. A credit adds to a sale's bill and a
                    ' debit to a purchase's.
                    Dim blnAdditive As Boolean = (text2Dbl(strBSAmt) > 0) = (intVchType = SALE Or intVchType = PURCHASE_RETURN Or intVchType = SALE_ORDER)

                    ' Such a line has quantity "1", and the ledger's raw AMOUNT is used as its
                    ' amount, sign included.
                    If blnAccInvMode AndAlso CheckItemInColIfExists(m_ledgerItemNameCol, strLedgerName, False, strTmp) Then
                        ' The ledger became an item of the same name at the ledger import.
                        strItemXML &= FormItemDataXML(intItemSrNo, strVchDate, intVchType, strVchNo, strLedgerName, "N.A.", "", "", "", "0", "", "", "",
                                                      strCurrencyName, "", "", strConvRate, "", "", "", strLedgerName, strTallyCurrencyName,
                                                      {}, {}, {}, {"1"}, {xLed.Element("AMOUNT").Value}, {}, "", False, {}, False)
                        Continue For
                    End If

                    Dim strBSName As String = strLedgerName
                    If blnAccInvMode Then
                        ' Tax and round-off ledgers of such a voucher are bill sundries of their own name.
                        If Not CheckItemInColIfExists(p_bscol, strBSName, False, strTmp) Then
                            If FI.MasterName2Code(strBSName, BS_MAST) <= 0 Then CreateBS(strBSName)
                            p_bscol.Add(strBSName, strBSName)
                        End If
                    Else
                        ImportBSMaster(strBSName, blnAdditive, p_BusyPath, p_bscol)
                    End If
                    ' The sundry serial grows only for ledgers that reach this point; party and
                    ' item rows do not use a number.
                    intBSSrNo += 1
                    ' Only the size of the amount is written, so -250 becomes 250; whether it adds
                    ' or subtracts comes from the sundry master.
                    strBSXML &= "<BSDetail><SrNo>" & intBSSrNo & "</SrNo><BSName>" & strBSName & "</BSName><Amt>" & Math.Abs(text2Dbl(strBSAmt)) & "</Amt>"
                    ' The alternate-currency amount is added only when GetAccXML left a currency
                    ' name for this ledger.
                    If strCurrencyName <> "" Then strBSXML &= "<AmtAltCur>" & Math.Abs(text2Dbl(strBSAmtAltCur)) & "</AmtAltCur>"
                    strBSXML &= "</BSDetail>"
                Next

                If strInvTag <> "" Then
                    For Each xInv As XElement In xVch.Elements(strInvTag).Where(Function(x) x.Elements.Count > 0)
                        ' The item name is renamed, cleaned and cut to ITEM_NAME_LEN, in the same
                        ' way as the party.
                        Dim strItemName As String = Left(RemoveJunkChars(GetChangedName(p_ChangedItemNamesCol, Trim(xInv.Element("STOCKITEMNAME").Value)), JunkCharType.AccountName), ITEM_NAME_LEN)
                        Dim xBatches As List(Of XElement) = xInv.Elements("BATCHALLOCATIONS.LIST").Where(Function(x) x.Elements.Count > 0).ToList()
                        Dim strBatchNo() As String = {}, strMfg() As String = {}, strExp() As String = {}
                        ' With no batch allocations, the entry gives one quantity and one amount.
                        ' With batches, there is one per batch instead, and the arrays line up by
                        ' index.
                        Dim strStock() As String = {If(xInv.Element("BILLEDQTY")?.Value, "")}
                        Dim strAmt() As String = {If(xInv.Element("AMOUNT")?.Value, "")}
                        If xBatches.Count > 0 Then
                            strStock = xBatches.Select(Function(x) If(x.Element("BILLEDQTY")?.Value, "")).ToArray()
                            strAmt = xBatches.Select(Function(x) If(x.Element("AMOUNT")?.Value, "")).ToArray()
                            ' Batch, manufacturing and expiry arrays are filled only if at least
                            ' one batch has a name; otherwise they stay empty and no batch XML is
                            ' made.
                            If xBatches.Any(Function(x) Trim(If(x.Element("BATCHNAME")?.Value, "")) <> "") Then
                                strBatchNo = xBatches.Select(Function(x) Trim(If(x.Element("BATCHNAME")?.Value, ""))).ToArray()
                                strMfg = xBatches.Select(Function(x) Trim(If(x.Element("MFDON")?.Value, ""))).ToArray()
                                strExp = xBatches.Select(Function(x) Trim(If(x.Element("EXPIRYPERIOD")?.Value, ""))).ToArray()
                            End If
                            ' Only the first batch's godown is used, as MasterName2 for the whole
                            ' voucher, and a later inventory entry with batches overwrites it.
                            strMC = Trim(If(xBatches(0).Element("GODOWNNAME")?.Value, ""))
                            If CompareStr(strMC, "Main Location", False) = 0 Then strMC = "Main Store"
                        End If
                        ' The rate comes as "<price>/<unit>".
                        Dim strPrice As String = Trim(Split(If(xInv.Element("RATE")?.Value, ""), "/")(0))
                        If strPrice <> "" Then strPrice = CStr(Math.Abs(text2Dbl(strPrice)))
                        ' The rate comes from the first IGST duty head anywhere under the entry,
                        ' and is "0" when there is none.
                        Dim strGSTRate As String = If(xInv.Descendants("RATEDETAILS.LIST").FirstOrDefault(Function(r) r.Element("GSTRATEDUTYHEAD")?.Value = "IGST")?.Element("GSTRATE")?.Value, "0")
                        ' Only the first accounting allocation's ledger becomes the item's sales
                        ' or purchase account.
                        Dim strSalesPurcAcc As String = If(xInv.Element("ACCOUNTINGALLOCATIONS.LIST")?.Element("LEDGERNAME")?.Value, "")
                        If strSalesPurcAcc <> "" Then strSalesPurcAcc = Left(RemoveJunkChars(GetChangedName(p_ChangedAccNamesCol, strSalesPurcAcc), JunkCharType.AccountName), ACC_NAME_LEN)
                        Dim strDesc() As String = xInv.Descendants("BASICUSERDESCRIPTION").Select(Function(x) RemoveJunkChars(Trim(x.Value), 6)).Where(Function(x) x <> "").ToArray()
                        ' Item-wise descriptions are switched on once for the series of the type.
                        If strDesc.Length > 0 AndAlso Not CheckItemInColIfExists(accVchSeriesCodeCol, "Desc" & intVchType, False, strTmp) Then
                            EnableItemWiseDescInVchSeries(intVchType)
                            accVchSeriesCodeCol.Add(intVchType, "Desc" & intVchType)
                        End If

                        strItemXML &= FormItemDataXML(intItemSrNo, strVchDate, intVchType, strVchNo, strItemName, "", "", "", Trim(If(xInv.Element("GSTHSNNAME")?.Value, "")), Trim(strGSTRate), "", strPrice, "",
                                                      strCurrencyName, "", "", strConvRate, Trim(If(xInv.Element("DISCOUNT")?.Value, "")), "", strMC, strSalesPurcAcc, strTallyCurrencyName,
                                                      strBatchNo, strMfg, strExp, strStock, strAmt, {}, "", False, strDesc, strDesc.Length > 0, xInv)
                        ' Batch XML is built from the same entry, using intItemSrNo as
                        ' FormItemDataXML left it.
                        If strBatchNo.Length > 0 Then strBatchXML &= GetBatchXML(xInv, strVchDate, intVchType, 0, strItemName, intItemSrNo)
                    Next
                End If
            Else
                For Each xLed As XElement In xLedgers
                    ' For any other voucher, every non-empty ledger becomes an account entry and
                    ' also adds to the bill-by-bill details.
                    strAccXML &= GetAccXML(xLed, strLedgerName, strBSAmt, strCurrencyName, strTallyCurrencyName, intAmountType, p_ChangedAccNamesCol, dblVchAmt, strConvRate, strBSAmtAltCur, blnDoubleEntry, False, strVchDate, intVchType, strVchNo, intAccSrNo, dblAmtDiff)
                    strBillXML &= GetBillRefXML(xLed, strLedgerName, Math.Abs(text2Dbl(strBSAmt)), strVchDate, strCurrencyName, strTallyCurrencyName)
                Next
            End If

            ' Each section is written only when it has content. The currency name and rate are
            ' whatever the last ledger processed left.
            Dim strXML As String = "<" & strHeadNode & ">"
            strXML &= "<VchType>" & intVchType & "</VchType>"
            strXML &= "<Date>" & strVchDate & "</Date>"
            strXML &= "<VchNo>" & strVchNo & "</VchNo>"
            If strParty <> "" Then strXML &= "<MasterName1>" & strParty & "</MasterName1>"
            If strMC <> "" Then strXML &= "<MasterName2>" & strMC & "</MasterName2>"
            If strCurrencyName <> "" Then strXML &= "<TranCurName>" & strCurrencyName & "</TranCurName><TranCurConRate>" & strConvRate & "</TranCurConRate>"
            strXML &= "<Narration1>" & RemoveJunkChars(Trim(If(xVch.Element("NARRATION")?.Value, "")), 6) & "</Narration1>"
            If strItemXML <> "" Then strXML &= "<ItemEntries>" & strItemXML & "</ItemEntries>"
            If strBatchXML <> "" Then strXML &= "<BatchEntries>" & strBatchXML & "</BatchEntries>"
            If strBSXML <> "" Then strXML &= "<BillSundries>" & strBSXML & "</BillSundries>"
            If strAccXML <> "" Then strXML &= "<AccEntries>" & strAccXML & "</AccEntries>"
            If strBillXML <> "" Then strXML &= "<BillByBillDetails>" & strBillXML & "</BillByBillDetails>"
            strXML &= "</" & strHeadNode & ">"

            Dim strErr As String = ""
            ' A failed save is reported and logged, and the loop goes on. The duplicate key stays
            ' recorded, so a later voucher with the same type and number still counts as a
            ' duplicate.
            If Not CBool(FI.SaveVchFromXML(intVchType, strXML, strErr)) Then
                p_ErrStr &= strVchDesc & " - " & strErr & vbCrLf
                LogError(p_BusyPath, strVchDesc & " - " & strErr)
            End If
        Next
    End Sub

End Module
