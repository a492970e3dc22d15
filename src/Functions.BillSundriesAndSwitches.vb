' Builds master records (bill sundries and items) as XML strings, saves them through
' FI.SaveMasterFromXML and logs any failure against the given path. It also switches company and
' voucher-series options by running SQL updates on the CONFIG table. Each of those updates is
' followed by Comp.load so the loaded settings match the database. The remaining helpers turn
' imported text into numbers, currency markers and expiry dates, and flag ledger entries that have
' no matching item. Option Compare Text makes the = operator case-insensitive here, while .Equals
' and .Contains stay case-sensitive.
Option Compare Text
Imports System
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Text
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports System.Net.Http

Partial Module Functions
    '*************************************************BILL SUNDRYIES**********************************************
    Private Sub ImportBSMaster(ByRef p_bsName As String, isBSAdditive As Boolean, p_busyPath As String, ByRef p_bscol As Collection)
        ' Creates a bill sundry master once per name. The caller's collection is the record of
        ' what has already been created, and p_bsName is returned with its sign suffix added.
        Dim strXml As String = ""
        Dim strColVal As String
        Dim strErr As String = ""

        ' Only one marker is removed, with "(-)" checked first, and the space before it is kept.
        ' So "Freight (-)" gives the account name "Freight ".
        Dim bsAccName As String = p_bsName
        If bsAccName.Contains("(-)") Then
            bsAccName = bsAccName.Replace("(-)", "")
        ElseIf bsAccName.Contains("(+)") Then
            bsAccName = bsAccName.Replace("(+)", "")
        End If
        ' Example: "Discount" with isBSAdditive False becomes "Discount (-)", while bsAccName
        ' stays "Discount". A name that already carries the right marker is left as it is.
        If Not isBSAdditive Then
            If Not p_bsName.Contains("(-)") Then
                p_bsName = p_bsName & " " & "(-)"
            End If
        Else
            If Not p_bsName.Contains("(+)") Then
                p_bsName = p_bsName & " " & "(+)"
            End If
        End If
        ' The duplicate check uses the name cut to BS_NAME_LEN. The name is added to the
        ' collection before the save, so a failed save is not tried again with the same
        ' collection.
        If Not CheckItemInColIfExists(p_bscol, Left(p_bsName, BS_NAME_LEN), False, strColVal) Then
            p_bsName = Left(p_bsName, BS_NAME_LEN)
            p_bscol.Add(p_bsName, p_bsName)
            strXml = "<BillSundry>"
            strXml = strXml & "<Name>" & Trim(p_bsName) & "</Name>"
            strXml = strXml & "<PrintName>" & Trim(p_bsName) & "</PrintName>"
            strXml = strXml & "<RoundOffNearestVal>1</RoundOffNearestVal>"
            ' The default value is looked up by the trimmed, upper-cased name, and that name
            ' includes the "(+)" or "(-)" suffix.
            If CheckItemInColIfExists(m_taxOfGSTLedgers, UCase(Trim(p_bsName)), False, strColVal) Then
                strXml += "<DefaultValue>" & m_taxOfGSTLedgers(UCase(Trim(p_bsName))) & "</DefaultValue>"
            End If
            strXml = strXml & "<PercentOfAmount>100</PercentOfAmount>"
            strXml = strXml & "<IncludeListAmt>True</IncludeListAmt>"
            strXml = strXml & "<tmpAffectBillAmtInPurc>True</tmpAffectBillAmtInPurc>"
            strXml = strXml & "<tmpAffectBillAmtInSale>True</tmpAffectBillAmtInSale>"
            strXml = strXml & "<NoOfPBS>1</NoOfPBS>"
            strXml = strXml & "<IncludeTaxAmt>True</IncludeTaxAmt>"
            strXml = strXml & "<IncludeSTAmt>True</IncludeSTAmt>"
            strXml = strXml & "<AffectAccountingInSale>True</AffectAccountingInSale>"
            strXml = strXml & "<AffectAccountingInPurc>True</AffectAccountingInPurc>"
            strXml = strXml & "<AdjustSaleInPartyAmt>True</AdjustSaleInPartyAmt>"
            strXml = strXml & "<AdjustPurcInPartyAmt>True</AdjustPurcInPartyAmt>"
            strXml = strXml & "<AffectAccountingInSale>True</AffectAccountingInSale>"
            strXml = strXml & "<AffectAccountingInPurc>True</AffectAccountingInPurc>"
            strXml = strXml & "<SalesAccName>" & bsAccName & "</SalesAccName>"
            strXml = strXml & "<PurcAccName>" & bsAccName & "</PurcAccName>"
            ' Only additive sundries get a Type element; subtractive ones leave it out.
            If isBSAdditive Then
                strXml = strXml & "<Type>1</Type>"
            End If
            strXml = strXml & "</BillSundry>"
            strXml = RemoveJunkChars(strXml, 6)
            Dim res As Boolean = FI.SaveMasterFromXML(BS_MAST, strXml, strErr)
            ' A failed save is only logged; the caller is not told.
            If Not res Then
                LogError(p_busyPath, strErr)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets B102 and B103 to -1 in the type-0 company-options row, then reloads Comp. The ByRef
    ''' flag makes later calls with the same variable do nothing, and those calls still return True.
    ''' </summary>
    Public Function EnableSalePurReturn(ByRef p_salePurRetEnabled As Boolean) As Boolean
        Dim str As String = "Update CONFIG set B102= -1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"
        Dim str1 As String = "Update CONFIG set B103= -1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"

        Dim ErrStr As String = ""
        Try
            ' If an update throws, the flag is not set, so the next call tries both updates again.
            If Not p_salePurRetEnabled Then
                FI.ExecuteQuery(str)
                FI.ExecuteQuery(str1)
                p_salePurRetEnabled = True
                Comp.load(ErrStr)
            End If
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets B2 to -1 on the voucher-series config rows whose L1 equals the series code, then
    ''' reloads Comp. It runs on every call and returns False only if an exception is thrown.
    ''' </summary>
    Private Function EnableItemWiseDescInVchSeries(p_vchseriescode As Long) As Boolean
        Dim str As String = "Update CONFIG set B2=-1 WHERE RECTYPE = " & CONFIG_VCH_OF & " AND L1 = " & p_vchseriescode & ""
        Dim ErrStr1 As String = ""
        Try
            FI.ExecuteQuery(str)
            Comp.load(ErrStr1)
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves an item master named after a ledger. The same ledger name, cut to ACC_NAME_LEN, is
    ''' used as both the sales and the purchase account. Failures are added to p_errStr and logged,
    ''' not thrown.
    ''' </summary>
    Private Sub saveItemsFromLedger(LedgerName As String, itemParentGrp As String, hsnCode As String, igstrateValue As String, cgstrateValue As String, taxability As String, ByRef p_errStr As String, p_busyPath As String)
        Dim s As String = ""
        s = s & "<Item>"
        s = s & "<Name>" & Left(LedgerName, ITEM_NAME_LEN) & "</Name>"
        s = s & "<PrintName>" & Left(LedgerName, ITEM_NAME_LEN) & "</PrintName>"
        s = s & "<ParentGroup>General</ParentGroup>"
        s = s & "<MainUnit>N.A.</MainUnit>"
        s = s & "<AltUnit>N.A.</AltUnit>"
        s = s & "<ConversionFactor>1</ConversionFactor>"
        s = s & "<ConFactorType>1</ConFactorType>"
        s = s & "<PackingUnitName>N.A.</PackingUnitName>"
        s = s & "<SpecifySalesAcc>True</SpecifySalesAcc>"
        s = s & "<SalesAccount>" & Left(LedgerName, ACC_NAME_LEN) & "</SalesAccount>"
        s = s & "<SpecifyPurcAcc>True</SpecifyPurcAcc>"
        s = s & "<PurchaseAccount>" & Left(LedgerName, ACC_NAME_LEN) & "</PurchaseAccount>"
        ' Because of Option Compare Text, this = comparison treats an empty HSN code as absent and
        ' leaves the element out.
        If Not hsnCode = "" Then
            s = s & "<HSNCode>" & hsnCode & "</HSNCode>"
        End If

        ' Taxability is trimmed and upper-cased before it is compared. NIL RATED and EXEMPT give
        ' fixed categories, NON-GST gives no tax elements, and any other value, blank included, is
        ' treated as GST. Example: igst "18" and cgst "9" give "GST 18%", central rate 18 and both
        ' local rates 9.
        If Trim(UCase(taxability)).Equals("NIL RATED") Then
            s = s & "<TaxCategory>" & "Nil Rated" & "</TaxCategory>"
        ElseIf Trim(UCase(taxability)).Equals("EXEMPT") Then
            s = s & "<TaxCategory>" & "Exempt" & "</TaxCategory>"
        ElseIf Not Trim(UCase(taxability)).Equals("NON-GST") Then
            s = s & "<TaxCategory>" & "GST " & igstrateValue & "%" & "</TaxCategory>"
            s = s & "<TaxRateCentral>" & igstrateValue & "</TaxRateCentral>"
            s = s & "<TaxRateLocal>" & cgstrateValue & "</TaxRateLocal>"
            s = s & "<TaxRateLocal1>" & cgstrateValue & "</TaxRateLocal1>"
            s = s & "<PercentOfAmount>100</PercentOfAmount>"
        End If
        s = s & "</Item>"
        s = RemoveJunkChars(s, 6)
        Dim ErrStr As String = ""
        Dim itemres As Boolean = FI.SaveMasterFromXML(ITEM_MAST, s, ErrStr)
        ' The item name is put in front of each error, and errors build up in p_errStr across
        ' calls.
        If Not itemres Then
            ErrStr = "Item Name :  " & LedgerName & " - " & ErrStr
            p_errStr += ErrStr
            LogError(p_busyPath, ErrStr)
        End If
    End Sub
    ''' <summary>
    ''' Converts an amount string to Double, returning 0 for Nothing or "". Strings that contain a
    ''' symbol character are first reduced through ExtractStock with "alt".
    ''' </summary>
    Private Function text2Dbl(p_str As String) As Double
        If (p_str Is Nothing OrElse p_str.Equals("")) Then
            Return 0
        End If
        Dim neg = True
        ' Any "-" anywhere in the text marks the value as negative, so the "-@" test leads to the
        ' same result.
        If (p_str.Contains("-@")) Then
            neg = True
        ElseIf (p_str.Contains("-")) Then
            neg = True
        Else
            neg = False
        End If
        ' Only text that contains a symbol (for example "$", "+" or "₹"; "-", "@" and "," are
        ' punctuation, not symbols) goes through extraction and has the sign put back. Other text
        ' goes straight to CDbl.
        If isSymbolExists(p_str) Then
            p_str = ExtractStock(p_str, "alt")
            If (p_str.Equals("")) Then
                ' The integer 1 is converted to the string "1" here, so an empty extraction
                ' becomes 1, or -1 when the text held a "-".
                p_str = 1
            End If
            If (neg) Then
                p_str = "-" + p_str
            End If
        End If
        ' CDbl throws on text that is not numeric; this function does not catch it.
        Return CDbl(p_str)
    End Function
    ''' <summary>
    ''' Returns True at the first entry that has child elements and whose LEDGERNAME, cut to
    ''' ACC_NAME_LEN, is not in m_ledgerItemNameCol. Entries are skipped when the name equals
    ''' masterName (case-sensitive) or contains GST, ROUNDING OFF or ROUND OFF. An empty sequence
    ''' gives False.
    ''' </summary>
    Private Function checkForInvalidLedgerItem(ledgerItemEntries As IEnumerable(Of XElement), masterName As String) As Boolean
        Dim result As Boolean = False
        For Each stockAllocEntry In ledgerItemEntries
            If stockAllocEntry.Elements.Count > 0 Then
                Dim itemName As String = stockAllocEntry.Element("LEDGERNAME").Value
                itemName = Left(itemName, ACC_NAME_LEN)
                Dim colValue As String = ""
                ' Taken together, the two conditions reduce to "not in the collection and not one
                ' of the exempt names". The inner check repeats the collection lookup.
                If Not ((itemName.Equals(masterName) Or UCase(itemName).Contains("GST") Or UCase(itemName).Contains("ROUNDING OFF") Or UCase(itemName).Contains("ROUND OFF")) And Not CheckItemInColIfExists(m_ledgerItemNameCol, itemName, False, colValue)) Then
                    If Not CheckItemInColIfExists(m_ledgerItemNameCol, itemName, False, colValue) Then
                        result = True
                        Exit For
                    End If
                End If
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' The series code is passed on as a string. Any exception is written to the console and turns
    ''' into False.
    ''' </summary>
    Private Function enableVchNumbering(vchseriesCode As Long, p_vchtype As Integer) As Boolean
        Dim result As Boolean = False
        Try
            Dim vchCode = CStr(vchseriesCode)
            ' Both calls use the Purchase series with type PURCHASE regardless of p_vchtype. Only the
            ' result of the copy is returned.
            Dim multiseriesId As Integer = FI1.SaveVchSeriesForMultiSeriesCreation("Purchase", PURCHASE)
            result = FI1.CopySeriesConfig(PURCHASE, "Purchase", vchCode, "")
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            result = False
        End Try
        Return result
    End Function
    ''' <summary>
    ''' True only for the eleven inventory voucher types listed; every other type gives False.
    ''' </summary>
    Public Function InvVch(p_VchType As Integer) As Boolean
        If p_VchType = SALE Or p_VchType = PURCHASE Or p_VchType = MATERIAL_ISSUE Or p_VchType = MATERIAL_RECEIPT Or p_VchType = PRODUCTION Or p_VchType = SALE_ORDER Or p_VchType = PURCHASE_ORDER Or p_VchType = UNASSEMBLE Or p_VchType = SALE_QUOTATION Or p_VchType = PURCHASE_QUOTATION Or p_VchType = PURCHASE_INDENT Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Maps free text to a currency symbol and sets the matched token in p_tallyCurrencyName.
    ''' Returns "" when nothing matches.
    ''' </summary>
    Public Function extractCurrency(p_str As String, ByRef p_tallyCurrencyName As String) As String
        Dim currency As String = ""
        Dim result As String = ""
        ' Only letters and symbols are kept, and then upper-cased. Example: "Rs. 1,200.00" becomes
        ' "RS", which later matches the rupee test.
        For Each c As Char In p_str
            If (Char.IsSymbol(c) Or Char.IsLetter(c)) Then
                currency = currency + c
            End If
        Next
        currency = currency.ToUpper()
        ' The first matching test wins, so the order of these checks decides the result. A "$"
        ' that is part of "S$" or "A$" is left to those tests below.
        If System.Text.RegularExpressions.Regex.IsMatch(currency, "(^|[^SA])\$") Then
            result = "$"
            p_tallyCurrencyName = "$"
        ElseIf currency.Contains("U$") Then
            result = "$"
            p_tallyCurrencyName = "U$"
        ElseIf currency.Contains("US") Then
            result = "$"
            p_tallyCurrencyName = "US"
        ElseIf currency.Contains("USD") Then
            result = "$"
            p_tallyCurrencyName = "USD"
        ElseIf currency.Contains("S$") Then
            result = "S$"
            p_tallyCurrencyName = "S$"
        ElseIf currency.Contains("SGD") Then
            result = "S$"
            p_tallyCurrencyName = "SGD"
        ElseIf currency.Contains("€") Then
            result = "€"
            p_tallyCurrencyName = "€"
        ElseIf currency.Contains("EU") Then
            result = "€"
            p_tallyCurrencyName = "EU"
        ElseIf currency.Contains("EUR") Then
            result = "€"
            p_tallyCurrencyName = "EUR"
        ElseIf currency.Contains("£") Then
            result = "£"
            p_tallyCurrencyName = "£"
        ElseIf currency.Contains("GB") Then
            result = "£"
            p_tallyCurrencyName = "GB"
        ElseIf currency.Contains("GBA") Then
            result = "£"
            p_tallyCurrencyName = "GBA"
        ElseIf currency.Contains("A$") Then
            result = "A$"
            p_tallyCurrencyName = "A$"
        ElseIf currency.Contains("AU") And Not currency.Contains("SAUDIRIYAL") Then
            result = "A$"
            p_tallyCurrencyName = "AU"
        ElseIf currency.Contains("AUD") And Not currency.Contains("SAUDIRIYAL") Then
            result = "A$"
            p_tallyCurrencyName = "AUD"
        ElseIf currency.Contains("¥") Then
            result = "¥"
            p_tallyCurrencyName = "¥"
        ElseIf currency.Contains("JP") Then
            result = "¥"
            p_tallyCurrencyName = "JP"
        ElseIf currency.Contains("JPY") Then
            result = "¥"
            p_tallyCurrencyName = "JPY"
        ElseIf currency.Contains("YE") Then
            result = "¥"
            p_tallyCurrencyName = "YE"
        ElseIf currency.Contains("YEN") Then
            result = "¥"
            p_tallyCurrencyName = "YEN"
        ElseIf currency.Contains("₹") Then
            result = "₹"
            p_tallyCurrencyName = "₹"
        ElseIf currency.Contains("INR") Then
            result = "₹"
            p_tallyCurrencyName = "INR"
        ElseIf currency.Contains("RUPEE") Then
            result = "₹"
            p_tallyCurrencyName = "RUPEE"
        ElseIf currency.Contains("RS") Then
            result = "₹"
            p_tallyCurrencyName = "RS"
        ElseIf currency.Contains("SAR") Then
            result = "SAR"
            p_tallyCurrencyName = "SAR"
        ElseIf currency.Contains("SAUDIRIYAL") Then
            result = "SAR"
            p_tallyCurrencyName = "SAUDI RIYAL"
        Else
            ' When nothing matches, the ByRef currency name keeps whatever value the caller passed
            ' in.
            result = ""
        End If
        If (Not result = "") Then
            Console.WriteLine("A")
        End If
        Return result
    End Function
    ''' <summary>
    ''' True if the trimmed text holds any Unicode symbol character, such as currency or math signs.
    ''' Digits, letters and punctuation do not count.
    ''' </summary>
    Private Function isSymbolExists(p_str As String) As Boolean
        p_str = p_str.Trim()
        Dim result As Boolean = False
        For Each d As Char In p_str
            If (Char.IsSymbol(d) AndAlso Not d = CChar(".")) Then
                result = True
                Exit For
            End If
        Next
        Return result
    End Function
    ''' <summary>
    ''' Sets B22 to -1 in the type-0 company-options row and reloads Comp. p_Errstr is passed by
    ''' value, so the caller never sees error text from the reload.
    ''' </summary>
    Private Function EnableOrderProcessing(p_Errstr As String) As Boolean
        Dim str As String = "Update CONFIG set B22=-1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"
        Try
            FI.ExecuteQuery(str)
            Comp.load(p_Errstr)
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets B26 to -1 in the type-0 company-options row and reloads Comp. g_BusyConfigDirty is set
    ''' only after both steps succeed.
    ''' </summary>
    Public Function switchOffSingleEntry(p_Errstr As String) As Boolean
        Dim str As String = "Update CONFIG set B26= -1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"
        Try
            FI.ExecuteQuery(str)
            Comp.load(p_Errstr)
            g_BusyConfigDirty = True
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets B137 to -1 in the type-0 company-options row and reloads Comp. Returns False if either
    ''' step throws.
    ''' </summary>
    Private Function enableMultipleItemAlias(p_Errstr As String) As Boolean
        Dim str As String = "Update CONFIG set B137=-1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"
        Try
            FI.ExecuteQuery(str)
            Comp.load(p_Errstr)
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other switches, this one updates B11 in the CONFIG_COMP_OPTIONS3 row, not the
    ''' company-options row.
    ''' </summary>
    Private Function enableMultipleLedgerAlias(p_Errstr As String) As Boolean
        Dim str As String = "Update CONFIG set B11=-1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS3 & " AND TYPE = 0"
        Try
            FI.ExecuteQuery(str)
            Comp.load(p_Errstr)
            Return True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the expiry date as dd-MM-yyyy. A relative expiry such as "6 months" is added to the
    ''' manufacturing date; any other expiry text is passed to parseDate. Every exception gives "".
    ''' </summary>
    Private Function GetCorrectExpiryDate(mfgDateStr As String, expDate As String) As String
        Try
            Dim manufacturingDate As DateTime
            ' A blank or unreadable manufacturing date leaves manufacturingDate at
            ' DateTime.MinValue, and then a relative expiry gives "".
            If Not mfgDateStr.Trim().Equals("") Then
                ' If parseDate cannot read the text, it is tried again as a compact yyyyMMdd
                ' string.
                Dim parsedDate = parseDate(mfgDateStr)
                If parsedDate.Equals("") Then
                    parsedDate = getDateFromString(mfgDateStr)
                End If
                If Not parsedDate.Equals("") Then
                    manufacturingDate = DateTime.ParseExact(parsedDate, "dd-MM-yyyy", CultureInfo.InvariantCulture)
                End If
            End If
            ' The checks run in the order day, month, year, and only the first run of digits is
            ' used. So "6 months" adds six months to the manufacturing date.
            Dim expiryDateStrMonth As String = expDate.ToLower().Trim()
            Dim expiryDate As DateTime = manufacturingDate
            If expiryDateStrMonth.Contains("day") Or expiryDateStrMonth.Contains("days") Then
                ' Relative text with no digits makes Integer.Parse throw, which the Catch turns
                ' into "".
                Dim mDays As Integer = Integer.Parse(System.Text.RegularExpressions.Regex.Match(expiryDateStrMonth, "\d+").Value)
                expiryDate = manufacturingDate.AddDays(mDays)
            ElseIf expiryDateStrMonth.Contains("month") Or expiryDateStrMonth.Contains("months") Then
                Dim mMonths As Integer = Integer.Parse(System.Text.RegularExpressions.Regex.Match(expiryDateStrMonth, "\d+").Value)
                expiryDate = manufacturingDate.AddMonths(mMonths)
            ElseIf expiryDateStrMonth.Contains("year") Or expiryDateStrMonth.Contains("years") Then
                Dim mYears As Integer = Integer.Parse(System.Text.RegularExpressions.Regex.Match(expiryDateStrMonth, "\d+").Value)
                expiryDate = manufacturingDate.AddYears(mYears)
            Else
                ' A fixed expiry date is parsed from the original text and does not depend on
                ' whether a manufacturing date was given.
                Return parseDate(expDate)
            End If
            If manufacturingDate = DateTime.MinValue Then Return ""
            Return expiryDate.ToString("dd-MM-yyyy")
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Accepts only an exact yyyyMMdd string and rewrites it as dd-MM-yyyy. Any other input gives
    ''' "". The return type is Object because none is declared.
    ''' </summary>
    Private Function getDateFromString(p_date As String)
        Try
            Return DateTime.ParseExact(p_date, "yyyyMMdd", CultureInfo.InvariantCulture).ToString("dd-MM-yyyy")
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
