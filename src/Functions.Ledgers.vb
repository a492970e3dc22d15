' Imports ledger masters from an XML export into the target accounting system, one account at a
' time, through ImportLedgersTallyToBusy. Each LEDGER element is read for its name, aliases,
' address, tax numbers, opening balance, credit terms and bill allocations. These are assembled
' into an Account XML string that FI.SaveMasterFromXML saves. Along the way the routine fills the
' shared collections m_taxOfGSTLedgers, m_ledgerItemNameCol and m_ledgerGSTCol for later steps,
' and it may create tax category masters or items derived from the ledger. Option Compare Text
' makes the InStr and "=" tests in this file case-insensitive.
Option Compare Text

Imports System.Data.OleDb
Imports System.Globalization
Imports System.Xml.Linq
Imports System.Linq
Imports System.Collections.Generic

Partial Module Functions


    ''' <summary>
    ''' The ByRef arguments carry state between calls. p_TallyXML is replaced after parsing,
    ''' p_ErrStr accumulates failures, the two warning flags are set to True once their message has
    ''' been shown, and ledgersCol gains every saved name so that duplicate detection also spans
    ''' earlier calls.
    ''' </summary>
    Public Sub ImportLedgersTallyToBusy(ByRef p_TallyXML As String, p_BusyPath As String, p_AccGrpMap As Collection, ByRef p_ErrStr As String, p_UseMultiCurrency As Boolean, isBusyCreditLimitOn As Boolean, ByRef CreditLimitWarningGiven As Boolean, ByRef ledgersCol As Collection, ByRef enablemultiLedgerAlias As Boolean)
        Dim retBlnStr As String = ""
        ' Junk characters are stripped first because XDocument.Parse throws on malformed input,
        ' and one bad character would stop the whole batch.
        p_TallyXML = RemoveJunkCharsInChunks(p_TallyXML)
        Dim xDoc As XDocument = XDocument.Parse(p_TallyXML)
        ' Once parsed, the caller's variable no longer holds the raw XML; it is left as a single
        ' space.
        p_TallyXML = " "
        Dim xLedgers = xDoc.Descendants("LEDGER")
        Dim strXML As String = ""
        Dim xLed As XElement, AccName As String
        Dim I As Integer, accStr As String, Alias1 As String, CreditLimitStr As String
        Dim BillWise As Boolean, OpeningBal As String
        Dim oAddr As Object, CntAddr As Integer
        Dim Address1 As String, Address2 As String, Address3 As String, Address4 As String, pincode As String, country As String, state As String
        Dim aCurStr As String, tokenCurStr As String, OpBalCurName As String
        Dim ForexCurName As String, AltCurAmt As Double, ForexRate As Double, BaseCurAmt As Double

        Dim cnt As Long = 0
        Dim TotalCnt As Long = xLedgers.LongCount
        Dim AliasTag As Boolean = Comp.MaintainAccMultipleAlias

        Dim bStatus As Boolean
        Dim ledgerGstVal As String

        For Each xLed In xLedgers
            ' A stop request ends the import at once, so ledgers already saved stay saved and the
            ' rest are skipped.
            If g_StopFlag = True Then Exit Sub
            cnt += 1
            ' DoEvents lets the UI repaint during a long run and lets a stop request set
            ' g_StopFlag between ledgers.
            Application.DoEvents()
            Dim ledNodes As Integer = xLed.Nodes.Count
            ' LEDGER elements with at most one child node carry no master data and are skipped
            ' entirely.
            If ledNodes <= 1 Then Continue For
            accStr = xLed.Attribute("NAME")?.Value

            AccName = Trim(accStr)
            ' AccName keeps the full trimmed name for notes and error messages, while accStr is
            ' cut to ACC_NAME_LEN because it becomes the saved name.
            accStr = Left(accStr, ACC_NAME_LEN)
            Alias1 = ""
            Dim MultiAlias() As String = {}
            ' The first NAME is the ledger name itself. With exactly two NAME entries, the second
            ' is the only alias.
            If xLed.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").ToList.Count = 2 Then
                Alias1 = xLed.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").Last.Value
                Alias1 = Left(Alias1, ACC_NAME_LEN)
            End If

            ' With three or more NAME entries, the second still goes to the single Alias tag and
            ' the third onward become MultiAlias.
            If xLed.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").ToList.Count > 2 Then

                ''VASFEAT - [10-Dec-19]:: In case Tally is having
                ''Multi Ledger Alias the we send the first Alias
                ''to the Busy in the Existing tag only rest of the
                ''aliases will be added one below the other
                If enablemultiLedgerAlias = False Then
                    MsgBox("Kindly Enable Multiple Account Alias feature in Accounts Configuration in Busy", vbInformation, "Feature Alert")
                    ' The flag is set after the first message so later ledgers, and later calls
                    ' through the ByRef argument, don't repeat it.
                    enablemultiLedgerAlias = True
                End If
                Dim lst = xLed.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").ToList
                Alias1 = lst(1).Value
                Alias1 = Left(Alias1, ACC_NAME_LEN)
                MultiAlias = lst.Skip(2).Select(Function(n) n.Value).ToArray

                ''End of change - [10-Dec-19]
            End If

            Dim cntOfDupli As Integer
            ' The count is taken before this name is added, so the first occurrence gets 0 and
            ' stays unchanged.
            cntOfDupli = GetDuplicateCountInCollection(ledgersCol, accStr)
            ledgersCol.Add(accStr)
            If cntOfDupli > 0 Then
                ' Trailing characters are swapped for asterisks so the length is kept. With a
                ' count of 2, "CASH" becomes "CA**". ledgersCol still receives the unmarked name,
                ' so the next duplicate is counted against the original.
                accStr = Left(accStr, Len(accStr) - cntOfDupli) & StrDup(cntOfDupli, "*")
                LogDupplicateLedgers(AccName, accStr, ACC_MAST)
            End If
            Dim accEmail As String = xLed.Element("EMAIL")?.Value

            ' These elements are read without null checks, so a LEDGER missing any of them throws
            ' and ends the import.
            Dim salesTaxNo As String = xLed.Element("SALESTAXNUMBER").Value
            Dim vatTinNo As String = xLed.Element("VATTINNUMBER").Value
            Dim panNo As String = xLed.Element("INCOMETAXNUMBER").Value
            Dim ParentGrpName As String = xLed.Element("PARENT").Value
            Dim Account_CrDays As String = xLed.Element("BILLCREDITPERIOD").Value
            Dim Account_MaxCrLmtVal As String = ""

            Dim HasCrLmtEnabled As Boolean = False

            If xLed.Element("CREDITLIMIT").Value <> "" Then
                If isBusyCreditLimitOn = False And CreditLimitWarningGiven = False Then
                    MsgBox("Kindly Enable Credit Limit feature in Accounts Configuration in Busy", vbInformation, "Feature Alert")
                    CreditLimitWarningGiven = True
                End If
                HasCrLmtEnabled = True
                CreditLimitStr = xLed.Element("CREDITLIMIT").Value
                ' The stored limit is always non-negative. A source value of -50000 gives 50000.
                Account_MaxCrLmtVal = Math.Abs(text2Dbl(CreditLimitStr))
            End If
            Dim Account_GSTNo As String = ""

            ' Each registration detail list is scanned, and the last non-empty GSTIN found is
            ' kept.
            If Not IsNothing(xLed.Element("LEDGSTREGDETAILS.LIST")) Then
                Dim gstRegDetails = xLed.Descendants("LEDGSTREGDETAILS.LIST")
                Dim gstins = (From gst In gstRegDetails
                              Where Not gst.Element("GSTIN") Is Nothing AndAlso
                                Not String.IsNullOrEmpty(gst.Element("GSTIN").Value)
                              Select gst.Element("GSTIN").Value)

                If gstins.Any Then Account_GSTNo = gstins.Last
                If String.IsNullOrEmpty(Account_GSTNo) Then Account_GSTNo = ""
                ' When no PAN is given, it is taken from a 15-character GSTIN as characters 3
                ' through 12, following the GSTIN layout of a two-digit state code followed by the
                ' PAN.
                If Account_GSTNo.Length = 15 And panNo.Length = 0 Then
                    panNo = Account_GSTNo.Substring(2, 10)
                End If
            End If

            ' The null-conditional leaves oAddr as Nothing when there is no mailing block, and the
            ' address fields then stay empty.
            oAddr = xLed.Element("LEDMAILINGDETAILS.LIST")?.Descendants("ADDRESS")
            CntAddr = 1

            Address1 = ""
            Address2 = ""
            Address3 = ""
            Address4 = ""
            pincode = ""
            country = ""
            state = ""

            If Not IsNothing(oAddr) Then

                ' Only the first four ADDRESS lines are used. Further lines are counted but
                ' dropped.
                For Each tmpAddr In oAddr
                    If CntAddr = 1 Then
                        Address1 = tmpAddr.Value
                    ElseIf CntAddr = 2 Then
                        Address2 = tmpAddr.Value
                    ElseIf CntAddr = 3 Then
                        Address3 = tmpAddr.Value
                    ElseIf CntAddr = 4 Then
                        Address4 = tmpAddr.Value
                    End If
                    CntAddr += 1
                Next
                pincode = xLed.Element("LEDMAILINGDETAILS.LIST").Element("PINCODE")?.Value
                country = xLed.Element("LEDMAILINGDETAILS.LIST").Element("COUNTRY")?.Value
                state = xLed.Element("LEDMAILINGDETAILS.LIST").Element("STATE")?.Value
            End If

            OpeningBal = xLed.Element("OPENINGBALANCE").Value
            OpBalCurName = ""
            If p_UseMultiCurrency Then
                ForexCurName = ""
                ' The currency block is built only when the opening balance parses as a
                ' foreign-currency amount; otherwise the balance is sent as written.
                If ParseForexAmount(OpeningBal, ForexCurName, AltCurAmt, ForexRate, BaseCurAmt) Then
                    tokenCurStr = ""
                    aCurStr = ResolveTokenCurrency(OpeningBal, tokenCurStr)
                    If aCurStr = "" Then
                        ' The currency name comes from the amount text first, then from
                        ' CURRENCYNAME, and finally from the name ParseForexAmount found.
                        aCurStr = Trim(If(xLed.Element("CURRENCYNAME")?.Value, ForexCurName))
                    End If
                    OpBalCurName = "<AltCurReq>True</AltCurReq>" _
                                    + "<MultiCurAccOpBal>" _
                                    + "<MultiCurOpBal>" _
                                    + "<SrNo>1</SrNo>" _
                                    + "<Name>" & aCurStr & "</Name>" _
                                    + "<AltCurOpBal>" & AltCurAmt.ToString & "</AltCurOpBal>" _
                                    + "<BaseCurOpBal>" & BaseCurAmt.ToString & "</BaseCurOpBal>" _
                                    + "</MultiCurOpBal>" _
                                    + "</MultiCurAccOpBal>"
                    ' OPBal must carry the base-currency value. The foreign amount goes only in
                    ' AltCurOpBal.
                    OpeningBal = BaseCurAmt.ToString '' base currency amount
                End If
            End If
            BillWise = False
            ' Under Option Compare Text this also matches "yes" or "YES".
            If xLed.Element("ISBILLWISEON").Value = "Yes" Then BillWise = True

            ParentGrpName = GetChangedName(p_AccGrpMap, ParentGrpName, False)

            ' After mapping, any group whose name contains GST is filed under Duties & Taxes, and
            ' the tax-type branch below depends on that.
            If UCase(ParentGrpName).Contains("GST") Then
                ParentGrpName = "Duties & Taxes"
            End If
            If state IsNot Nothing Then
                state = GetFullStateName(state)
            End If

            strXML = "<Account>"
            strXML = strXML & "<Name>" & accStr & "</Name>"
            strXML = strXML & "<PrintName>" & accStr & "</PrintName>"
            ' Alias1 is empty when the source gives no alias, so an empty Alias tag is still sent.
            strXML = strXML & "<Alias>" & Alias1 & "</Alias>"
            '** ''For Creating Multiple Alias in Masters in Busy we send the Aliases in the MultipleAlias tags
            '** ''In case of Multi Alias Tally sends the Aliases in LANGUAGENAME.LIST in the Name.List tag
            '** ''So if the Name list has 2 Name Tags the that means there are no additional alias
            '** ''Other wise we send the Aliases from third tag of the Name List to Busy
            If MultiAlias.Length >= 1 Then
                    strXML += "<MultipleAccAlias>"
                    For i = 0 To MultiAlias.Length - 1
                        strXML += "<MultipleAlias>"
                        strXML = strXML + "<AliasName>" & MultiAlias(i) & "</AliasName>"
                        strXML += "</MultipleAlias>"
                    Next
                strXML += "</MultipleAccAlias>"
            End If

            strXML = strXML & "<ParentGroup>" & ParentGrpName & "</ParentGroup>"
            strXML = strXML & "<OPBal>" & OpeningBal & "</OPBal>"

            ' XElement escapes special characters in these values, unlike the concatenated tags
            ' around it. A Nothing value such as a missing email yields an empty element.
            Dim addrDoc As XDocument = New XDocument(
                    New XElement("Address",
                            New XElement("Address1", Address1),
                            New XElement("Address2", Address2),
                            New XElement("Address3", Address3),
                            New XElement("Address4", Address4),
                            New XElement("PINCode", pincode),
                            New XElement("Email", accEmail),
                            New XElement("TINNo", vatTinNo),
                            New XElement("GSTNo", Account_GSTNo),
                            New XElement("ITPAN", panNo),
                            New XElement("CountryName", country),
                            New XElement("StateName", state)
                        )
                    )

            strXML = strXML + (addrDoc.ToString)
            If p_UseMultiCurrency = True Then
                ' In multi-currency mode every account gets AltCurReq, with the opening-balance
                ' block only when one was parsed.
                If OpBalCurName <> "" Then strXML = strXML & OpBalCurName Else strXML = strXML & "<AltCurReq>True</AltCurReq>"
            End If

            ' The Boolean is concatenated as "True" or "False".
            strXML = strXML & "<BillByBillBalancing>" & BillWise & "</BillByBillBalancing>"
            ' "30 Days" becomes "30 " here, and the same credit period is used for both sales and
            ' purchases.
            strXML = strXML & "<CreditDaysForSale>" & Account_CrDays.Replace("Days", "") & "</CreditDaysForSale>"
            strXML = strXML & "<CreditDaysForPurc>" & Account_CrDays.Replace("Days", "") & "</CreditDaysForPurc>"
            If HasCrLmtEnabled = True Then
                strXML = strXML + "<DefineCreditLimit>True</DefineCreditLimit>"
                strXML = strXML + "<MaxCrdtLmt>" & Account_MaxCrLmtVal & "</MaxCrdtLmt>"
            End If
            If BillWise = True Then
                Dim xBillAllLst As IEnumerable(Of XElement)
                Dim xBillAll As XElement
                Dim BillDate As String
                Dim DueDate As String
                Dim BillOpeBal As String
                xBillAllLst = xLed.Descendants("BILLALLOCATIONS.LIST")
                CntAddr = 1
                ' Value on the allocation sequence reads only the first allocation's text, so an
                ' empty first allocation skips the whole bill-by-bill section.
                If Trim(xBillAllLst.Value) = "" Then
                Else
                    strXML = strXML & "<BillByBillDetail>"
                    For Each xBillAll In xBillAllLst
                        BillDate = xBillAll.Element("BILLDATE").Value
                        ' BILLDATE is sliced as four year digits, then two month digits, then two
                        ' day digits, and reordered to match the current culture so
                        ' Convert.ToDateTime can parse it. For "20190401", a M/d/yyyy culture gets
                        ' "04-01-2019" and others get "01-04-2019".
                        If System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern = "M/d/yyyy" Then
                            BillDate = Mid(BillDate, 5, 2) & "-" & Right(BillDate, 2) & "-" & Left(BillDate, 4)
                        Else
                            BillDate = Right(BillDate, 2) & "-" & Mid(BillDate, 5, 2) & "-" & Left(BillDate, 4)
                        End If

                        DueDate = xBillAll.Element("BILLCREDITPERIOD").Attribute("P")?.Value
                        ' With no credit period, the due date is the bill date string in the
                        ' culture order built above.
                        If Trim(DueDate) = "" Then
                            DueDate = BillDate
                        Else
                            ' InStr ignores case here, so "Days" matches. Val reads the leading
                            ' number, so "30 Days" gives 30 and the due date is 30 days after the
                            ' bill date, written as dd-MM-yyyy.
                            If InStr(DueDate, "day") > 0 Then
                                DueDate = Replace(DueDate, "Days", "")
                                Dim intDays As Integer = CInt(Val(DueDate))
                                Dim dt1 As Date = DateAdd(DateInterval.Day, intDays, Convert.ToDateTime(BillDate))
                                DueDate = dt1.ToString("dd-MM-yyyy")

                            ElseIf InStr(DueDate, "month") > 0 Then
                                ' Month periods work the same way, so "2 Months" on a 01-04-2019
                                ' bill gives 01-06-2019.
                                DueDate = Replace(DueDate, "Months", "")
                                Dim intMonths As Integer = CInt(Val(DueDate))
                                Dim dt1 As Date = DateAdd(DateInterval.Month, intMonths, Convert.ToDateTime(BillDate))
                                DueDate = dt1.ToString("dd-MM-yyyy")
                            Else
                                ' Any other text is taken as an explicit due date and must parse
                                ' under the current culture, or the import stops with an
                                ' exception.
                                Dim dt1 As Date = Convert.ToDateTime(DueDate)
                                DueDate = dt1.ToString("dd-MM-yyyy")
                            End If
                        End If
                        BillOpeBal = xBillAll.Element("OPENINGBALANCE").Value
                        Dim strTallyCurName As String = ""
                        ' The currency name is looked up one way first, and extractCurrency is
                        ' tried only when that returns nothing.
                        Dim strCurName As String = GetCurrencyName(BillOpeBal, strTallyCurName)
                        If strCurName = "" Then
                            strCurName = extractCurrency(BillOpeBal, strTallyCurName)
                        End If

                        ' When the amount carries a currency marker, only its last space-separated
                        ' token is kept, with a leading minus restored. For example "-X 1500.00"
                        ' becomes "-1500.00", and a single-token amount is left as it is.
                        If InStr(BillOpeBal, "?") > 0 Or InStr(BillOpeBal, "�") > 0 Or InStr(BillOpeBal, "$") > 0 Or strCurName <> "" Then
                            Dim strParts() As String = Split(BillOpeBal, " ")
                            If strParts.Length > 1 Then
                                If Left(Trim(BillOpeBal), 1) = "-" Then
                                    BillOpeBal = "-" & strParts.Last
                                Else
                                    BillOpeBal = strParts.Last
                                End If
                            End If
                        End If

                        Dim dt2 As Date = Convert.ToDateTime(BillDate)
                        ' The bill date is reparsed and normalised to dd-MM-yyyy only after
                        ' DueDate has been derived from the culture-ordered form.
                        BillDate = dt2.ToString("dd-MM-yyyy")

                        strXML = strXML & "<BillReference>"
                        strXML = strXML & "<Method>" & "1" & "</Method>"      ''For Busy it is always 1
                        ' CntAddr is reset to 1 before the loop and numbers the bill references
                        ' from 1.
                        strXML = strXML & "<SrNo>" & CntAddr & "</SrNo>"
                        strXML = strXML & "<RefNo>" & xBillAll.Element("NAME").Value & "</RefNo>"
                        strXML = strXML & "<Date>" & BillDate & "</Date>"
                        strXML = strXML & "<DueDate>" & DueDate & "</DueDate>"
                        strXML = strXML & "<Value1>" & BillOpeBal & "</Value1>"
                        strXML = strXML & "<MainTranPrice>" & BillOpeBal & "</MainTranPrice>"
                        strXML = strXML & "<VchType>" & "1" & "</VchType>"  ''For Busy 1 for opening
                        strXML = strXML & "<MfgDate>" & BillDate & "</MfgDate>"
                        strXML = strXML & "</BillReference>"
                        CntAddr = CntAddr + 1
                    Next
                    strXML = strXML + "</BillByBillDetail>"
                End If
            End If
            ' The notes keep the full untrimmed source name, which may differ from the truncated
            ' or asterisk-marked saved name.
            strXML = strXML & "<MasterNotes>" & AccName & "</MasterNotes>"

            '' for taxes the tax type & related data send to busy
            If ParentGrpName = "Duties & Taxes" Or UCase(ParentGrpName).Contains("GST") Then
                Dim strRateOfTax As String = xLed.Element("RATEOFTAXCALCULATION").Value
                Dim strTaxColVal As String = ""
                '' if GST Ledger name doesn't exists in the collection of taxOfGSTLedgers collection then only 
                '' we need to create the new entry in the taxOfGSTLedgers collection with GST Ledger name
                '' eeven if same Ledger name exists with different rate of tax then also no need to maintain 
                '' the separate entry with that rate.
                If CheckItemInColIfExists(m_taxOfGSTLedgers, UCase(Trim(accStr)), False, strTaxColVal) = False Then
                    m_taxOfGSTLedgers.Add(strRateOfTax, UCase(Trim(accStr)))
                End If
                ParentGrpName = "Duties & Taxes"
                ' The checks run in order CGST, SGST, IGST and ignore case, so a name containing
                ' more than one of these gets the first match.
                If InStr(accStr, "CGST") > 0 Then
                    strXML += "<TaxType>" & "CGST" & "</TaxType>"
                ElseIf InStr(accStr, "SGST") > 0 Then
                    strXML += "<TaxType>" & "SGST" & "</TaxType>"
                ElseIf InStr(accStr, "IGST") > 0 Then
                    strXML += "<TaxType>" & "IGST" & "</TaxType>"
                End If
            End If

            ' Only non-tax accounts get a GST category, taken from the earliest specified GST
            ' detail.
            If ParentGrpName <> "Duties & Taxes" Then
                Dim gstDet = GetEarliestSpecifiedGstDetail(xLed)
                Dim TaxCategoryTaxability As String = ""
                Dim gstRateTax As String = ""
                Dim cgstRateTax As String = ""
                If gstDet IsNot Nothing Then
                    TaxCategoryTaxability = Trim(If(gstDet.Element("TAXABILITY")?.Value, ""))
                    Dim stateWiseDet = gstDet.Element("STATEWISEDETAILS.LIST")?.Descendants("RATEDETAILS.LIST")
                    If stateWiseDet IsNot Nothing Then
                        gstRateTax = Trim(If(stateWiseDet.FirstOrDefault(Function(r) r.Element("GSTRATEDUTYHEAD")?.Value = "IGST")?.Element("GSTRATE")?.Value, ""))
                        cgstRateTax = Trim(If(stateWiseDet.FirstOrDefault(Function(r) r.Element("GSTRATEDUTYHEAD")?.Value = "CGST")?.Element("GSTRATE")?.Value, ""))
                    End If
                    ' When only an IGST rate is given, the CGST rate is half of it, so 18 gives 9.
                    If cgstRateTax = "" And gstRateTax <> "" Then
                        cgstRateTax = text2Dbl(gstRateTax) / 2
                    End If
                End If

                Dim GstTxCatName As String = ""
                Dim GstTxCatType As String = ""
                Select Case UCase(Trim(TaxCategoryTaxability))
                    Case "TAXABLE"
                        GstTxCatType = "1"
                        If gstRateTax <> "" Then
                            ' The category name is built from the IGST rate, so 18 gives "GST
                            ' 18%". A taxable ledger with no IGST rate gets the type but no
                            ' category name.
                            GstTxCatName = "GST " & gstRateTax & "%"

                        End If
                    Case "NON-GST"
                        GstTxCatType = "2"
                    Case Else
                        GstTxCatType = ""
                End Select

                Dim TaxCatTmpCode As Long = 0

                If GstTxCatType = "1" AndAlso GstTxCatName <> "" Then
                    TaxCatTmpCode = FI.MasterName2Code(GstTxCatName, TAX_CATEGORY_MAST)
                    ' A missing category is created with the IGST rate and then looked up again,
                    ' so its code is sent only if creation succeeded.
                    If TaxCatTmpCode <= 0 Then
                        CreateTaxCategoryMast(GstTxCatName, text2Dbl(gstRateTax), p_BusyPath, p_ErrStr)
                        TaxCatTmpCode = FI.MasterName2Code(GstTxCatName, TAX_CATEGORY_MAST)
                    End If
                End If

                ' The three tax tags are sent independently, each only when it has a value.
                If TaxCatTmpCode > 0 Then strXML += "<tmpTaxCategoryCode>" & TaxCatTmpCode & "</tmpTaxCategoryCode>"

                If GstTxCatName <> "" Then strXML += "<TaxCategoryName>" & GstTxCatName & "</TaxCategoryName>"

                If GstTxCatType <> "" Then strXML += "<GSTType>" & GstTxCatType & "</GSTType>"

                Dim Acc_Hsn As String = GetLedgerHsnCode(xLed)
                If Acc_Hsn <> "" Then
                    strXML += "<HSNCode>" & Acc_Hsn & "</HSNCode>"
                End If


            End If

            strXML = strXML & "</Account>"

            ' XElement escaped any & in the address block as &amp;. This turns it, and any &amp;
            ' elsewhere, back into a bare & before RemoveJunkChars and the save.
            strXML = Replace(strXML, "&amp;", "&")

            ' Junk characters are stripped after the &amp; step, so any bare & put back there is
            ' subject to the same cleaning.
            strXML = RemoveJunkChars(strXML, JunkCharType.AccountName)

            ' A failed save does not stop the loop. The item step below still runs, and the
            ' failure is recorded afterwards.
            bStatus = FI.SaveMasterFromXML(ACC_MAST, strXML, retBlnStr)

            ' The item step uses the unmapped source parent, unlike the group sent in the Account
            ' XML.
            Dim RootGroup As String = ResolveRootStandardGroup(xLed.Element("PARENT").Value)
            Dim OrigParentGrpName As String = xLed.Element("PARENT").Value
            ' An item is derived only when the source parent resolves to a standard root group and
            ' a GST detail list is present, and never for round-off ledgers. Reading
            ' GSTDETAILS.LIST.Value here throws if the element is absent.
            If RootGroup <> "" AndAlso xLed.Element("GSTDETAILS.LIST").Value <> "" AndAlso xLed.Element("GSTDETAILS.LIST").Element("STATEWISEDETAILS.LIST").Descendants("RATEDETAILS.LIST") IsNot Nothing AndAlso Not (Trim(UCase(accStr)).Contains("ROUND OFF") Or Trim(UCase(accStr)).Contains("ROUNDING OFF")) Then
                Dim rateDetails = xLed.Element("GSTDETAILS.LIST").Element("STATEWISEDETAILS.LIST").Descendants("RATEDETAILS.LIST")
                ' Only ledgers with an IGST rate row go on to create an item.
                If rateDetails.Where(Function(rate) rate.Element("GSTRATEDUTYHEAD")?.Value = "IGST").FirstOrDefault() IsNot Nothing Then
                    Dim gstDet = GetEarliestSpecifiedGstDetail(xLed)
                    Dim gstRateTax As String = ""
                    Dim cgstRateTax As String = ""
                    Dim TaxCategoryTaxability As String = ""
                    If gstDet IsNot Nothing Then
                        TaxCategoryTaxability = Trim(If(gstDet.Element("TAXABILITY")?.Value, ""))
                        Dim stateWiseDet = gstDet.Element("STATEWISEDETAILS.LIST")?.Descendants("RATEDETAILS.LIST")
                        If stateWiseDet IsNot Nothing Then
                            gstRateTax = Trim(If(stateWiseDet.FirstOrDefault(Function(r) r.Element("GSTRATEDUTYHEAD")?.Value = "IGST")?.Element("GSTRATE")?.Value, ""))
                            cgstRateTax = Trim(If(stateWiseDet.FirstOrDefault(Function(r) r.Element("GSTRATEDUTYHEAD")?.Value = "CGST")?.Element("GSTRATE")?.Value, ""))
                        End If
                    End If
                    If cgstRateTax = "" And gstRateTax <> "" Then
                        cgstRateTax = text2Dbl(gstRateTax) / 2
                    End If

                    Dim Acc_Hsn As String = GetLedgerHsnCode(xLed)
                    Dim itemColVal As String = ""
                    ' Each ledger name is recorded only once in m_ledgerItemNameCol, but
                    ' saveItemsFromLedger is still called on every pass.
                    If CheckItemInColIfExists(m_ledgerItemNameCol, accStr, False, itemColVal) = False Then m_ledgerItemNameCol.Add(accStr, accStr)

                    saveItemsFromLedger(accStr, OrigParentGrpName, Acc_Hsn, gstRateTax, cgstRateTax, TaxCategoryTaxability, p_ErrStr, p_BusyPath)
                End If
            End If

            If bStatus = False Then
                ' Each failure is prefixed with the full source name, appended to p_ErrStr and
                ' written to the log.
                retBlnStr = "Ledger Name : " & AccName & " - " & retBlnStr
                p_ErrStr = p_ErrStr & retBlnStr
                LogError(p_BusyPath, retBlnStr)
            Else
                ' On success the GSTIN, which may be empty, is recorded under the saved name, and
                ' an existing entry for that name is kept.
                If CheckItemInColIfExists(m_ledgerGSTCol, accStr, False, ledgerGstVal) = False Then m_ledgerGSTCol.Add(Account_GSTNo, accStr)
            End If
        Next


    End Sub

End Module
