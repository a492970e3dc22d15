' Option Compare Text makes every = and <> between strings in this file ignore case, while LINQ
' grouping and HashSet keep their default case-sensitive comparison. The code turns parsed voucher
' data into XML fragment strings. GetAccXML builds one AccDetail element per ledger entry, and
' FormItemDataXML builds one ItemDetail element per item along with its batch entries; both number
' rows through a ByRef SrNo counter that the caller carries across calls. The extraction helpers
' split amount text into main- and alternate-currency parts, and stock text such as "10 Nos = 2
' Box" into quantities and unit names. The other functions check voucher amounts and string
' arrays, or ask the user how to handle a duplicate voucher number.
Option Compare Text

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Tally2Busy.ExcelFunctions
Imports Tally2Busy.Zendesk
Imports System.Linq
Imports System.Diagnostics
Imports System.Security.Cryptography
Partial Module Functions

    ''' <summary>
    ''' Returns True when a Payment voucher does not have exactly one distinct negative amount, or a
    ''' Receipt voucher does not have exactly one distinct positive amount; any other type returns
    ''' False. Amounts are grouped by their exact text, so {"-500","-500","800"} gives one group
    ''' (False), but {"-500","-300","800"} or {"-500","-500.00"} gives two groups (True). CDbl
    ''' throws if p_Vchtype or an amount is not numeric.
    ''' </summary>
    Private Function CheckForDoubleEntryInTallyVch(p_Amt As String(), p_Vchtype As String) As Boolean
        Dim AmountGroupedUsingVchType As IEnumerable(Of IGrouping(Of String, String))
        If CDbl(p_Vchtype) = Tally_Voucher_Type.Payment Then
            'payment vch
            AmountGroupedUsingVchType = p_Amt.Where(Function(x) CDbl(x) < 0).GroupBy(Function(x) x)
            ' A voucher with no amount on the checked side also counts as True, just like one with
            ' several different amounts.
            If AmountGroupedUsingVchType.Count > 1 OrElse AmountGroupedUsingVchType.Count = 0 Then
                Return True
            Else
                Return False
            End If

        ElseIf CDbl(p_Vchtype) = Tally_Voucher_Type.Receipt Then
            'reciept vch
            AmountGroupedUsingVchType = p_Amt.Where(Function(x) CDbl(x) > 0).GroupBy(Function(x) x)
            If AmountGroupedUsingVchType.Count > 1 OrElse AmountGroupedUsingVchType.Count = 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads LEDGERNAME and AMOUNT from one ledger element, renames the ledger through
    ''' p_ChangedAccNamesCol, strips junk characters and cuts the name to ACC_NAME_LEN. It then
    ''' splits a forex amount into main and alternate parts, adds the signed main amount to both
    ''' VchAmt and finalAmtDiff, increments SrNo and returns an AccDetail element. CurrencyName is
    ''' ByRef and is looked up only while it is empty, so once one entry sets it, later calls that
    ''' share the variable keep it. With SkipAccEntries the running totals and SrNo still change,
    ''' but "" is returned.
    ''' </summary>
    Private Function GetAccXML(ByVal ledger As XElement, ByRef LedgerName As String, _
                              ByRef BSAmt As String, ByRef CurrencyName As String, _
                             ByRef TallyCurrencyName As String, ByRef AmountType As Integer, _
                              ByVal p_ChangedAccNamesCol As Collection, ByRef VchAmt As Double, ByRef CurrencyConvRate As String, ByRef BSAmtAltCur As String,
                             ByVal VchInDoubleEntryMode As Boolean, ByVal SkipAccEntries As Boolean, _
                             ByVal VchDate As String, ByVal Vchtype As Integer, ByVal VchNo As String, _
                                    ByRef SrNo As Integer, ByRef finalAmtDiff As Double) As String
        Dim strToRet As String = ""

        LedgerName = ledger.Element("LEDGERNAME").Value
        LedgerName = GetChangedName(p_ChangedAccNamesCol, LedgerName)

        LedgerName = RemoveJunkChars(LedgerName, JunkCharType.AccountName)
        LedgerName = Left(LedgerName, ACC_NAME_LEN)
        BSAmt = ledger.Element("AMOUNT").Value
         ' Tries the exchange-rate lookup first and falls back to reading the symbol from the
         ' amount text only when that finds nothing.
         If CurrencyName = "" Then
            CurrencyName = GetCurrencyName(BSAmt, TallyCurrencyName)
        End If
        'fix for incorrect currency symbol fetched from the latest exchange rate dtls
        'assumption: the currency symbol will always be present in all the amt involving a forex 
        'the currency symbol in alt amt part of the string is the currency symbol which shud be used for the alt cur
        'the currency symbol as per the latest exchange rate is incorrect
        If CurrencyName = "" Then
            CurrencyName = extractCurrency(BSAmt, TallyCurrencyName)
        End If

        If CurrencyName <> "" Then
            ' Inserts a space after the currency symbol, then collapses a double space, so
            ' splitting on spaces puts the symbol in its own token whether or not the source had a
            ' space: "$100" becomes "$ 100", and "$ 100" becomes "$  100" and then "$ 100".
            BSAmt = Replace(BSAmt, TallyCurrencyName, TallyCurrencyName & " ")
            BSAmt = Replace(BSAmt, TallyCurrencyName & "  ", TallyCurrencyName & " ")

            Dim BSAmtArr = Split(BSAmt, " ")
            If BSAmtArr.Length > 1 Then
                ' A "-" on the first token marks the whole amount as negative, so the sign is put
                ' back on both the alternate amount (token 1) and the main amount (last token),
                ' since those tokens carry no sign of their own.
                If CompareStr(Left(BSAmtArr(0), 1), "-", False) = 0 Then
                    'add - sign
                    BSAmtAltCur = "-" & BSAmtArr(1)
                    BSAmt = "-" & BSAmtArr.Last
                Else
                   
                    BSAmtAltCur = BSAmtArr(1)
                    BSAmt = BSAmtArr.Last
                End If
                ' The rate token has the form "x/symbol". When token 4 is literally "1/symbol",
                ' the usable rate is read from token 5 instead. "/symbol" is removed, leaving just
                ' the number.
                If CompareStr(BSAmtArr(4), "1/" & TallyCurrencyName, False) = 0 Then
                    CurrencyConvRate = Replace(BSAmtArr(5), "/" & TallyCurrencyName, "")
                Else
                    CurrencyConvRate = Replace(BSAmtArr(4), "/" & TallyCurrencyName, "")
                End If

            End If


        End If

        finalAmtDiff += text2Dbl(BSAmt)

        ' A negative main amount gives AmountType 1 and anything else, including zero, gives 2.
        If text2Dbl(BSAmt) < 0 Then
            AmountType = 1
        Else
            AmountType = 2
        End If

        ' SrNo is incremented before it is written, so a caller starting at 0 gets 1 for the first
        ' entry.
        SrNo += 1
        VchAmt += text2Dbl(BSAmt)

        If SkipAccEntries = False Then
            strToRet += "<AccDetail>"
            strToRet += "<Date>" & VchDate & "</Date>"
            strToRet += "<VchType>" & Vchtype & "</VchType>"
            strToRet += "<VchNo>" & VchNo & "</VchNo>"
            strToRet += "<SrNo>" & SrNo & "</SrNo>"
            strToRet += "<AccountName>" & LedgerName & "</AccountName>"
            strToRet += "<AmtMainCur>" & BSAmt & "</AmtMainCur>"
            If CurrencyName <> "" Then
                strToRet += "<AmtAltCur>" & BSAmtAltCur & "</AmtAltCur>"
                strToRet += "<AltCurConRate>" & CurrencyConvRate & "</AltCurConRate>"
            End If

            strToRet += "<AmountType>" & AmountType & "</AmountType>"
            strToRet += "</AccDetail>"
        End If
        Return strToRet
    End Function

    ''' <summary>
    ''' Tests whether a key exists by calling Collection.Item, which throws for a missing key; the
    ''' Catch turns that into False. The result is set to True before the lookup, so only a
    ''' successful lookup leaves it True. An empty collection returns False without any lookup. In
    ''' the object case the fetched item is held only in a local variable and is not passed back
    ''' through p_RetItem.
    ''' </summary>
    Private Function CheckItemInColIfExists(p_Col As Collection, p_ItemKey As String, p_IsObject As Boolean, ByRef p_RetItem As Object) As Boolean
        'check if item exists in collection
        Try

            If p_Col.Count > 0 Then
                CheckItemInColIfExists = True
                If p_IsObject Then
                    Dim tmpItem As Object = p_Col.Item(p_ItemKey)
                Else
                    p_RetItem = p_Col.Item(p_ItemKey)
                End If
            Else
                CheckItemInColIfExists = False
            End If
        Catch ex As Exception
            CheckItemInColIfExists = False
        End Try
    End Function
    ''' <summary>
    ''' p_VchData must be "type|number"; a string with no "|" makes the index 1 lookup throw. The
    ''' dialog is disposed by Using. Only an OK result returns the form's UserChoice and sets
    ''' p_AppToAllVch; any other result returns "Skip" and leaves p_AppToAllVch as it was.
    ''' </summary>
    Private Function ActionOnDuplicateVch(p_VchData As String, ByRef p_AppToAllVch As Boolean) As String
        Using objMsg As New frmMsg()
        Dim Vchdata = Split(p_VchData, "|")
        Dim VchType As String = Vchdata(0)
        Dim VchNo As String = Vchdata(1)

        Dim VchTypeName As String = VchType2BusyFullName(VchType)

        objMsg.lblCaption = VchTypeName & " voucher with this vch no - " & VchNo & Environment.NewLine & "already exists." & Environment.NewLine & "What would you like to do?"
        objMsg.frmName = "Duplicate Voucher Alert!"
        If objMsg.ShowDialog() = DialogResult.OK Then
            p_AppToAllVch = objMsg.ApplyToAllVch
            Return objMsg.UserChoice
        Else
            Return "Skip"
        End If
        End Using
    End Function


    ''' <summary>
    ''' With "main", this returns the leading run of digits and dots. Otherwise it scans from the
    ''' end, skips trailing characters until it reaches a digit, then collects digits and dots until
    ''' some other character, and reverses the result. For "10 Nos = 2 Box" that gives "10" and "2".
    ''' For single-unit text such as "5 Nos", the alternate scan returns "5", the same as the main
    ''' value. Blank input returns "0", and text that does not start with a digit gives "" for
    ''' "main".
    ''' </summary>
    Public Function ExtractStock(input As String, p_type As String) As String
        'Q.what if '.' is in between text?
        Dim output As String = ""
        Dim IsDigitEncountered As Boolean = False
        input = Trim(input)
        If input.Equals("") Then
            Return "0"
        End If
        If CompareStr(p_type, "main", False) = 0 Then
            For Each c As Char In input
                If (Char.IsDigit(c) = False And Not c = "."c) Then Exit For
                output += c
            Next
        Else
            For i = input.Length - 1 To 0 Step -1
                Dim c As Char
                c = input(i)
                If Char.IsDigit(c) = True Then IsDigitEncountered = True
                If IsDigitEncountered Then
                    If (Char.IsDigit(c) = False And Not c = "."c) Then Exit For
                    output += c
                End If
            Next
            output = StrReverse(output)
        End If

        Return output
    End Function
    ''' <summary>
    ''' Returns the leading run of letters for "main", or the trailing run of letters otherwise; a
    ''' space or digit ends the run. "10 Box" gives "Box" for the alternate side. Blank input
    ''' returns "".
    ''' </summary>
    Public Function ExtractUnitValues(input As String, p_type As String) As String
        Dim output As String = ""
        input = Trim(input)
        If input.Equals("") Then
            Return ""
        End If
        If CompareStr(p_type, "main", False) = 0 Then
            For Each c As Char In input
                If (Char.IsLetter(c) = False) Then Exit For
                output += c
            Next
        Else
            For i = input.Length - 1 To 0 Step -1
                Dim c As Char
                c = input(i)
                If (Char.IsLetter(c) = False) Then Exit For
                output += c
            Next
            output = StrReverse(output)
        End If
        Return output
    End Function
    ''' <summary>
    ''' Splits on single spaces and returns token 0 plus token 2 divided by conversionFactor,
    ''' converted to text. For example, "3 x 8" with factor 4 gives 3 + 8/4 = 5. Input with fewer
    ''' than three tokens throws on the index.
    ''' </summary>
    Public Function ExtractStockVal(input As String, conversionFactor As Double) As String
        'alt unit stock values follow main unit stock values
        Dim output As String = ""
        input = Trim(input)
        If input.Equals("") Then
            Return ""
        End If
        Dim TmpArr = input.Split(" ")
        Return text2Dbl(TmpArr(0)) + (text2Dbl(TmpArr(2)) / conversionFactor)
    End Function

    ''' <summary>
    ''' For "main", this skips leading digits, spaces and dots, collects the first run of other
    ''' characters, and stops at the next digit or space. So "10 Nos = 2 Box" gives "Nos".
    ''' </summary>
    Public Function ExtractUnits(input As String, p_type As String) As String
        Dim UnitStarted As Boolean = False
        Dim isDelimeterEncountered As Boolean = False
        Dim output As String = ""
        input = Trim(input)
        If CompareStr(p_type, "main", False) = 0 Then
            For Each c As Char In input
                If ((Char.IsDigit(c) = False) And (Char.IsWhiteSpace(c) = False) And (c.Equals("."c) = False)) Then
                    UnitStarted = True
                    output += c
                Else
                    If UnitStarted = True And (Char.IsDigit(c) = True Or Char.IsWhiteSpace(c) = True) Then
                        Exit For
                    End If
                End If
            Next
        Else
            ' Scans from the end. Trailing digits, spaces and dots are ignored until a unit
            ' character appears; after that, non-digit, non-space characters are collected until a
            ' digit or space ends the run. The result is reversed, so "10 Nos = 2 Box" gives
            ' "Box".
            For i = input.Length - 1 To 0 Step -1
                Dim c As Char
                c = input(i)
                If ((Char.IsDigit(c) = False) And (Char.IsWhiteSpace(c) = False) And (c.Equals("."c) = False)) Then
                    isDelimeterEncountered = True
                End If
                If isDelimeterEncountered Then
                    If ((Char.IsDigit(c) = False) And (Char.IsWhiteSpace(c) = False)) Then
                        output += c
                        UnitStarted = True
                    Else
                        If UnitStarted = True And (Char.IsDigit(c) = True Or Char.IsWhiteSpace(c) = True) Then
                            Exit For
                        End If
                    End If

                End If
            Next
            output = StrReverse(output)
        End If
        Return output
    End Function

    ''' <summary>
    ''' Because of Option Compare Text, the comparison ignores case, so {"Nos","NOS"} returns True.
    ''' An empty array returns False, and a null array is caught and also returns False.
    ''' </summary>
    Public Function ArrHasUniformElements(p_arr() As String) As Boolean
        'checks if all elements in the array are same
        Try
            If p_arr.Length = 0 Then Return False
            Dim CompareElement As String = p_arr(0)
            For ctr = 0 To p_arr.Length - 1
                If CompareElement <> p_arr(ctr) Then Return False
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' HashSet(Of String) uses case-sensitive comparison, so {"Nos","NOS"} counts as 2, even though
    ''' ArrHasUniformElements treats them as equal. Elements are converted to String as they are
    ''' added.
    ''' </summary>
    Private Function CountDifferentElInArr(inputArray As Array) As Integer
        Dim uniqueElements As New HashSet(Of String)()
        For i As Integer = 0 To inputArray.Length - 1
            uniqueElements.Add(inputArray(i))
        Next
        'Return the count of different elements
        Return uniqueElements.Count
    End Function

    ''' <summary>
    ''' Duplicates are removed case-sensitively. HashSet does not guarantee that the output keeps
    ''' the input order.
    ''' </summary>
    Private Function RemoveDuplicatesFromArr(inputArray() As String) As String()
        'Create a HashSet with the elements from the input array
        Dim uniqueElements As New HashSet(Of String)(inputArray)
        'Convert the HashSet back to an array
        Return uniqueElements.ToArray()
    End Function

    Private Function FormItemDataXML(ByRef SrNo As Integer, VchDate As String, VchType As Integer, VchNo As String,
                                  ItemName As String, MainUnitName As String, MainQty As String,
                                  AltQty As String, ItemHSNCode As String, GSTRate As String, ListPrice As String, Price As String, Amt As String,
                                  CurrencyName As String, PriceAltCur As String, AmtAltCur As String, CurrencyConvRate As String, DiscountPercent As String,
                                  discamt As String, MCName As String, SalesPurcAccName As String, tallycurrencyname As String,
                                  batchno() As String, BatchMfgDate() As String, BatchExpDate() As String, BatchWiseStock() As String, totalBatchAmt() As String, BatchWiseStockPrice() As String, AltUnitName As String, PriceForAltUnit As Boolean, itemdescList() As String, p_isItemWiseDescGiven As Boolean, Optional p_Item As XElement = Nothing,
                               Optional ByRef IsInputSubDet As Boolean = False) As String
        ' ListPrice is cleared so that the fallback after the loop runs unless the no-discount
        ' branch sets it.
        ListPrice = ""
        Dim ItemXML As String
        Dim totalMainUnitQty As Double = 0
        Dim totalAltUnitQty As Double = 0
        Dim totalAmt As Double = 0
        Dim totalAmtAltCur As Double = 0
        'calculate item wise total qty

        For batchctr = 0 To BatchWiseStock.Length - 1
            ' The item's quantity is the sum across its batches. For batches "10 Nos = 2 Box" and
            ' "5 Nos = 1 Box", main is 15 and alt is 3. The MainQty and AltQty passed in are
            ' overwritten by these sums.
            totalMainUnitQty += text2Dbl(ExtractStock(BatchWiseStock(batchctr), "main"))
            totalAltUnitQty += text2Dbl(ExtractStock(BatchWiseStock(batchctr), "alt"))
        Next
        MainQty = totalMainUnitQty
        AltQty = totalAltUnitQty
        If MainQty <> "" Then
            If BatchWiseStock.Length > 0 Then
                ' With no "=", the item has one unit. AltQty is reset to 0 because the alternate
                ' scan in ExtractStock returns the main number for such text.
                If Not BatchWiseStock(0).Contains("=") Then
                    'get main unit name
                    MainUnitName = ExtractUnitValues(BatchWiseStock(0), "main")
                    AltQty = 0
                    AltUnitName = ""
                Else
                    'multi-unit item
                    'get main unit name/alt unit name
                    Dim multiunititemstockvalues = Split(BatchWiseStock(0), "=")
                    ' Each side of "=" is trimmed and the unit name is the text after its first
                    ' space: "10 Nos" gives "Nos" and "2 Box" gives "Box". Only the first batch is
                    ' used to name the units.
                    If multiunititemstockvalues.Length >= 1 Then
                        Dim mainqtyval As String = Trim(multiunititemstockvalues(0))
                        MainUnitName = Mid(mainqtyval, InStr(mainqtyval, " "))
                        MainUnitName = Trim(MainUnitName)
                    End If

                    If multiunititemstockvalues.Length > 1 Then
                        Dim altqtyval As String = Trim(multiunititemstockvalues(1))
                        AltUnitName = Mid(altqtyval, InStr(altqtyval, " "))
                        AltUnitName = Trim(AltUnitName)
                    End If
                End If
            End If
        End If


        For batchctr = 0 To totalBatchAmt.Length - 1
            'extract currency name for first batch of every item
            Dim batchAmt As String = totalBatchAmt(batchctr)
            If CurrencyName = "" Then
                CurrencyName = GetCurrencyName(batchAmt, tallycurrencyname)
                If CurrencyName = "" Then
                    CurrencyName = extractCurrency(batchAmt, tallycurrencyname)
                End If
            End If
            ' The forex split works the same way as in GetAccXML: token 1 is the alternate amount,
            ' the last token is the main amount, and a "-" on the first token is copied onto both.
            If CurrencyName <> "" And batchAmt <> "" Then
                batchAmt = Replace(batchAmt, tallycurrencyname, tallycurrencyname & " ")
                batchAmt = Replace(batchAmt, tallycurrencyname & "  ", tallycurrencyname & " ")

                Dim totalBatchAmtval = Split(batchAmt, " ")
                If CompareStr(Left(totalBatchAmtval(0), 1), "-", False) = 0 Then
                    'add - sign
                    AmtAltCur = "-" & totalBatchAmtval(1)
                    Amt = "-" & totalBatchAmtval.Last
                Else
                    AmtAltCur = totalBatchAmtval(1)
                    Amt = totalBatchAmtval.Last
                End If
            End If
            If Trim(Amt) = "" Then
                Amt = "0"
            End If


            ' A missing price is derived from the amount: Amt 500 with MainQty 10 gives a Price of
            ' 50.
            If Amt <> "0" And (Price = "0" Or Price = "") Then
                Price = Convert.ToDouble(Amt) / Convert.ToDouble(MainQty)
            End If
            ' Without a discount, each batch's amount is added to the running total. For non-forex
            ' items the raw batch text is used, and ListPrice is the unit price.
            If DiscountPercent = "0" Or DiscountPercent = "" Or Price = "0" Or Price = "" Or MainQty = "" Or MainQty = "0" Then
                If CurrencyName = "" Then
                    Amt = batchAmt
                End If
                ListPrice = Price
            Else
                ' With a discount, the gross amount is Price times the item's total quantity (the
                ' alternate quantity when the price is per alternate unit). The net amount and net
                ' price come from that gross. For Price 50, MainQty 10 and 10%: gross 500, discamt
                ' 50, Amt 450, Price 45. With a rate of 80, the alternate amount is 450/80 =
                ' 5.625.
                If PriceForAltUnit Then
                    Amt = Convert.ToDouble(Price) * Convert.ToDouble(AltQty)
                Else
                    Amt = Convert.ToDouble(Price) * Convert.ToDouble(MainQty)
                End If
                discamt = Math.Abs(text2Dbl(Amt) * text2Dbl(DiscountPercent) / 100)
                Amt = text2Dbl(Amt) - text2Dbl(discamt)
                Price = FI.DIVIDENUM(Convert.ToDouble(Amt), Convert.ToDouble(MainQty))

                If CurrencyName <> "" Then
                    AmtAltCur = FI.DIVIDENUM(text2Dbl(Amt), text2Dbl(CurrencyConvRate))
                    PriceAltCur = FI.DIVIDENUM(text2Dbl(Price), text2Dbl(CurrencyConvRate))
                End If
                ' The discounted amount is the whole item's, from its total quantity, so it is
                ' taken once and not again for each batch.
                totalAmt = text2Dbl(Amt) : totalAmtAltCur = text2Dbl(AmtAltCur)
                Exit For
            End If
            If Trim(Amt) = "" Then
                Amt = "0"
            End If
            If Trim(AmtAltCur) = "" Then
                AmtAltCur = "0"
            End If
            totalAmt += text2Dbl(Amt)
            totalAmtAltCur += text2Dbl(AmtAltCur)
        Next
        ' The totals replace the per-batch values. A negative total is made positive, along with
        ' its alternate amount when forex applies, so -450 is written as 450.
        Amt = totalAmt
        AmtAltCur = totalAmtAltCur
        If text2Dbl(Amt) < 0 Then
            Amt = -1 * text2Dbl(Amt)
            If CurrencyName <> "" Then
                AmtAltCur = -1 * text2Dbl(AmtAltCur)
            End If
        End If

        ' When the discount branch leaves ListPrice unset, it becomes the net amount divided by
        ' MainQty. In the example above that is 450/10 = 45.
        If ListPrice = "" Then
            ListPrice = FI.DIVIDENUM(Convert.ToDouble(Amt), Convert.ToDouble(MainQty))
        End If

        ItemXML = ""
        ' Physical-stock vouchers get extra XML built from the item element. IsInputSubDet is
        ' passed through ByRef to that builder.
        If VchType = PHYSICAL_STOCK Then
            ItemXML = GetItemXMLForPhyStk(p_Item, MainQty, AltQty, MainUnitName, IsInputSubDet)

        End If

        SrNo += 1
        Dim strToRet As String = "<ItemDetail>"
        strToRet += "<Date>" & VchDate & "</Date>"
        strToRet += "<VchType>" & VchType & "</VchType>"
        strToRet += "<VchNo>" & VchNo & "</VchNo>"
        strToRet += "<SrNo>" & SrNo & "</SrNo>"
        strToRet += "<ItemName>" & ItemName & "</ItemName>"
        strToRet += "<UnitName>" & MainUnitName & "</UnitName>"
        strToRet += "<Qty>" & MainQty & "</Qty>"
        strToRet += "<QtyMainUnit>" & MainQty & "</QtyMainUnit>"
        strToRet += "<QtyAltUnit>" & AltQty & "</QtyAltUnit>"
        strToRet += "<ItemHSNCode>" & ItemHSNCode & "</ItemHSNCode>"
        ' Up to four description lines are written as Description1 to Description4, each cut to 40
        ' characters; any lines after the fourth are dropped.
        If p_isItemWiseDescGiven Then
            strToRet += "<ItemDescInfo>"
            For i As Integer = 0 To 3
                If i < itemdescList.Length Then
                    If itemdescList(i).Length > 40 Then
                        strToRet += "<Description" & i + 1 & ">" & itemdescList(i).Substring(0, 40) & "</Description" & i + 1 & ">"
                    Else
                        strToRet += "<Description" & i + 1 & ">" & itemdescList(i) & "</Description" & i + 1 & ">"
                    End If
                End If
            Next
            strToRet += "</ItemDescInfo>"
        End If
        If VchType = PHYSICAL_STOCK Then
            strToRet += ItemXML
            strToRet += "<AltUnitName>" & AltUnitName & "</AltUnitName>"
        End If

        ' A rate of "0" leaves out the tax-category tag; any other rate is written as "GST
        ' <rate>%".
        If Trim(GSTRate) <> "0" Then
            strToRet += "<ItemTaxCategory>GST " & Trim(GSTRate) & "%</ItemTaxCategory>"
        End If
        strToRet += "<ListPrice>" & ListPrice & "</ListPrice>"
        strToRet += "<Price>" & Price & "</Price>"
        strToRet += "<Amt>" & Amt & "</Amt>"
        If CurrencyName <> "" Then
            strToRet += "<PriceAltCur>" & PriceAltCur & "</PriceAltCur>"
            strToRet += "<AmtAltCur>" & AmtAltCur & "</AmtAltCur>"
            strToRet += "<CurConRate>" & CurrencyConvRate & "</CurConRate>"
        End If

        strToRet += "<NettAmount>" & Amt & "</NettAmount>"
        ' discamt here is the value computed in the discount branch. When that branch did not run,
        ' it is the value passed in.
        If DiscountPercent <> "0" And DiscountPercent <> "" Then
            strToRet += "<DiscountStructure>Simple Discount, % Of Price</DiscountStructure>"
            strToRet += "<DiscountPercent>" & DiscountPercent & "</DiscountPercent>"

            strToRet += "<Discount>" & discamt & "</Discount>"
        End If
        strToRet += "<MC>" & MCName & "</MC>"
        strToRet += "<BatchEntries>"
        ' One BatchDetails element is written per batch number. The mfg-date, expiry-date and
        ' stock arrays are read at the same index, so they are expected to line up with batchno.
        For batchctr = 0 To batchno.Length - 1
            strToRet += "<BatchDetails>"
            strToRet += "<SrNo>" & batchctr + 1 & "</SrNo>"
            strToRet += "<BatchNo>" & System.Security.SecurityElement.Escape(batchno(batchctr)) & "</BatchNo>"
            If batchctr <> BatchExpDate.Length Then 'expiry date
                ' When the expiry text cannot be read as a date but a mfg date exists, the expiry
                ' is worked out from both with GetCorrectExpiryDate. When it can be read, the
                ' parsed date is used. Otherwise no ExpiryDate tag is written.
                If getDateFromString(BatchExpDate(batchctr)).Equals("") And batchctr <> BatchMfgDate.Length Then
                    'expiry date is not given but mfg date is given
                    'correct expiry date is calculated and busy is able to process the data
                    Dim ExpiryDate As String = GetCorrectExpiryDate(BatchMfgDate(batchctr), BatchExpDate(batchctr))

                    strToRet += "<ExpiryDate>" & ExpiryDate & "</ExpiryDate>"

                ElseIf Not getDateFromString(BatchExpDate(batchctr)).Equals("") Then 'expiry date is given!
                    strToRet += "<ExpiryDate>" & getDateFromString(BatchExpDate(batchctr)) & "</ExpiryDate>"
                End If

            End If
            If batchctr <> BatchMfgDate.Length AndAlso BatchMfgDate(batchctr) <> "" Then
                Dim strMfgDate As String = getDateFromString(BatchMfgDate(batchctr))
                ' If the usual date reader cannot parse the mfg date, parseDate is tried as a
                ' second format before writing it.
                If strMfgDate.Equals("") And BatchMfgDate(batchctr) <> "" Then
                    strMfgDate = parseDate(BatchMfgDate(batchctr))
                End If
                strToRet += "<MfgDate>" & strMfgDate & "</MfgDate>"
            End If

            If batchctr <> BatchWiseStock.Length Then
                ' Batch quantities are taken from the same stock text used for the item totals.
                ' For a single-unit batch the "alt" value repeats the main number.
                strToRet += "<Qty>" & ExtractStock(BatchWiseStock(batchctr), "main") & "</Qty>"
                strToRet += "<QtyAltUnit>" & ExtractStock(BatchWiseStock(batchctr), "alt") & "</QtyAltUnit>"
            End If

            strToRet += "</BatchDetails>"
        Next batchctr
        strToRet += "</BatchEntries>"
        ' The sales or purchase account tag is added only when a name is given.
        If Trim(SalesPurcAccName) <> "" Then
            strToRet += "<SalesPurcAccName>" & SalesPurcAccName & "</SalesPurcAccName>"
        End If

        strToRet += "</ItemDetail>"
        FormItemDataXML = strToRet
    End Function

    ''' <summary>
    ''' Returns True when every element is "", and also for an empty array. VB string comparison
    ''' treats Nothing as "", so Nothing elements count as empty too.
    ''' </summary>
    Private Function CheckForEmptyValInArr(p_inputArr As String()) As Boolean
        For ctr = 0 To p_inputArr.Length - 1
            If p_inputArr(ctr) <> "" Then Return False
        Next
        Return True
    End Function

End Module
