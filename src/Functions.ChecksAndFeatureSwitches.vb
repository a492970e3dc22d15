' Supports moving Tally XML data into Busy: it checks stock item names for duplicates, maps Tally
' group names to Busy names, switches company options by running UPDATE statements on CONFIG
' through FI.ExecuteQuery, reads currency tokens, creates tax categories through
' FI.SaveMasterFromXML, and reshapes stock and batch data for each material centre. Some of the
' config functions reload Comp after the update so that its cached options show the new CONFIG
' values. Option Compare Text makes `=`, Select Case and the Left/Right-style string functions
' compare case-insensitively. String.Equals and String.Replace still compare case-sensitively.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports XMLGeneratorForTallyVB

Partial Module Functions


    ''' <summary>
    ''' Returns True unless one name occurs more than 40 times or the XML can't be read. Names are
    ''' cut to 40 characters before comparison, so items that differ only after the 40th character
    ''' count as duplicates.
    ''' </summary>
    Public Function CanImportItemsTallyToBusy(ByVal p_TallyXML As String, ByRef p_ErrStr As String, ByRef itemscol As Collection) As Boolean

        Dim ItemName As String
        Dim ParentName As String

        Dim currItemEle As IEnumerable(Of XElement)

        Dim xmlDoc As XDocument

        ' Starts as True. Only the duplicate limit or a caught exception sets it to False, so a
        ' stop request ends the loop with True.
        CanImportItemsTallyToBusy = True

        Try
            xmlDoc = XDocument.Parse(p_TallyXML)

            currItemEle = xmlDoc.Descendants("STOCKITEM")


            For Each currItem In currItemEle
                If g_StopFlag Then Exit For
                ' A missing NAME attribute gives Nothing, which Trim turns into "".
                ItemName = currItem.Attribute("NAME")?.Value
                ItemName = Trim(ItemName)

                ' If there is no PARENT element, this throws, and the Catch below reports the
                ' exception message.
                ParentName = currItem.Element("PARENT").Value

                ItemName = Left(ItemName, ITEM_NAME_LEN)
                ' The count is taken before the Add, so DupCnt is the number of earlier copies.
                ' Those copies include names the caller left in itemscol from earlier calls.
                Dim DupCnt As Integer = GetDuplicateCountInCollection(itemscol, ItemName)
                itemscol.Add(ItemName)
                If DupCnt > 0 Then
                    ' With 41 earlier copies, DupCnt is 41, so the 42nd occurrence of a name stops
                    ' the loop and sets the error text.
                    If DupCnt > 40 Then
                        CanImportItemsTallyToBusy = False
                        p_ErrStr = "Duplicate Items more than 40 times not allowed" & ": " & ItemName
                        Exit For
                    End If
                    ItemName = Left(ItemName, Math.Max(Len(ItemName) - DupCnt, 0)) & StrDup(DupCnt, "*")
                End If

            Next
        Catch ex As Exception
            CanImportItemsTallyToBusy = False
            p_ErrStr = "Error: " & ex.Message
        End Try

    End Function

    Public Function ConvertTallyGrpName2ToBusyGrpName(tallyGroupName As String) As String
        Dim BusyGrpName As String

        ' Names not listed are returned as given, with their original casing. For example, "sales
        ' accounts" matches the second case and gives "Sale".
        Select Case tallyGroupName.ToUpper
            Case "BANK OD A/C"
                BusyGrpName = "Bank O/D Account"
            Case "SALES ACCOUNTS"
                BusyGrpName = "Sale"
            Case "PURCHASE ACCOUNTS"
                BusyGrpName = "Purchase"
            Case "DIRECT INCOMES"
                BusyGrpName = "Income (Direct/Opr.)"
            Case "DIRECT EXPENSES"
                BusyGrpName = "Expenses (Direct/Mfg.)"
            Case "INDIRECT INCOMES"
                BusyGrpName = "Income (Indirect)"
            Case "INDIRECT EXPENSES"
                BusyGrpName = "Expenses (Indirect/Admn.)"
            Case "SUSPENSE A/C"
                BusyGrpName = "Suspense Account"
            Case Else
                BusyGrpName = tallyGroupName
        End Select

        Return BusyGrpName

    End Function

    Public Function SetVchSeriesConfig(p_SeriesCode As Long) As Boolean

        Dim strQuery As String

        ' Marks the voucher-series CONFIG row whose L1 equals the series code. The query is built
        ' by joining the numeric values into the text.
        strQuery = "Update CONFIG set B4=1 WHERE RECTYPE = " & CONFIG_VCH_OF & " AND L1 = " & p_SeriesCode

        Try
            FI.ExecuteQuery(strQuery)
            SetVchSeriesConfig = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            SetVchSeriesConfig = False
        End Try

    End Function

    ''' <summary>
    ''' The public overload takes no parameters and runs the same update as the private overload
    ''' below, but it does not reload Comp afterwards.
    ''' </summary>
    Public Function EnableMultiGodown() As Boolean
        Dim strQuery As String

        strQuery = "Update CONFIG set B78=0 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"

        Try
            FI.ExecuteQuery(strQuery)
            EnableMultiGodown = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            EnableMultiGodown = False
        End Try

    End Function

    Public Function EnableMultiCurrency(ByRef p_Errstr As String) As Boolean
        Dim strQuery As String

        ' -1 is the numeric value of True in VB. After the update, Comp is reloaded so it sees the
        ' new value, and g_BusyConfigDirty records that the configuration changed.
        strQuery = "Update CONFIG set B4=-1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"

        Try
            FI.ExecuteQuery(strQuery)
            Comp.load(p_Errstr)
            g_BusyConfigDirty = True
            EnableMultiCurrency = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            EnableMultiCurrency = False
        End Try

    End Function

    Public Function EnableMCAtItemLevel(p_Errstr As String) As Boolean
        Dim strQuery As String

        ' Sets B3 on the CONFIG_COMP_OPTIONS1 row and then reloads Comp. Unlike
        ' EnableMultiCurrency, it does not set g_BusyConfigDirty.
        strQuery = "Update CONFIG set B3=-1 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS1 & " AND TYPE = 0"

        Try
            FI.ExecuteQuery(strQuery)
            Comp.Load(p_Errstr)
            EnableMCAtItemLevel = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            EnableMCAtItemLevel = False
        End Try

    End Function

    Private Function GetCurrencyName(p_Str As String, ByRef p_TallyCurrencyName As String) As String

        Dim Name As String
        Dim tCurrName As String

        ' A token recognised by ResolveTokenCurrency wins, and the prefix parsing below is
        ' skipped.
        tCurrName = ResolveTokenCurrency(p_Str, p_TallyCurrencyName)
        If tCurrName <> "" Then
            GetCurrencyName = tCurrName
            Exit Function
        End If
        Name = ""
        ' Uses up to three leading characters, with dots removed. If the last one is a digit, it
        ' retries with two characters and then one. For example, "$10" gives "$10", then "$1",
        ' then "$", which maps to "$".
        Name = Left(p_Str, 3).toupper

        Name = Replace(Trim(Name), ".", "")
        If IsNumeric(right(Trim(Name), 1)) Then Name = left(p_Str, 2).Toupper
        If IsNumeric(right(Trim(Name), 1)) Then Name = left(p_Str, 1).Toupper
        Name = Trim(Name)
        ' Drops a leading minus sign from the token. For example, "-$5" shrinks to "-$" and then
        ' becomes "$".
        If Left(p_Str, 1) = "-" Then Name = Right(Name, Len(Name) - 1)

        ' The caller receives the extracted token even when it maps to no known currency and the
        ' function returns "".
        p_TallyCurrencyName = Name

        Select Case Name  'Convert all currency symbols and corres names to uppercase before this switch.
            Case "$", "U$", "US", "USD" : GetCurrencyName = "$"
                Exit Function
            Case "S$", "SGD" : GetCurrencyName = "S$"
                Exit Function
            Case "€", "EU", "EUR" : GetCurrencyName = "€"
                Exit Function
            Case "£", "GB", "GBA", "GBP" : GetCurrencyName = "£"
                Exit Function
            Case "A$", "AU", "AUD" : GetCurrencyName = "A$"
                Exit Function
            Case "¥", "JP", "JPY", "YE", "YEN" : GetCurrencyName = "¥"
                Exit Function
            Case "₹", "INR", "RUPEE", "RS" : GetCurrencyName = "₹"
                Exit Function
            Case "SAR", "SAUDI RIYAL" : GetCurrencyName = "SAR"
                Exit Function

            Case Else : GetCurrencyName = ""
                Exit Function

        End Select

    End Function


    Private Function EnableMultiGodown(p_Errstr As String) As Boolean
        Dim strQuery As String

        ' Same update as the public overload, but this one reloads Comp afterwards so its cached
        ' options match CONFIG.
        strQuery = "Update CONFIG set B78=0 WHERE RECTYPE = " & CONFIG_COMP_OPTIONS & " AND TYPE = 0"

        Try
            FI.ExecuteQuery(strQuery)
            Comp.load(p_Errstr)
            EnableMultiGodown = True
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            EnableMultiGodown = False
        End Try

    End Function

    Private Sub CreateTaxCategoryMast(p_TaxCatName As String, p_TaxRate As Double, p_BusyPath As String, ByRef p_ErrStr As String)

        Dim warningString As String = ""

        ' Builds one branch entry with one date-wise entry, giving the same rate to both the local
        ' and the price-wise tax. The name is XML-escaped, while the Double rate is written with
        ' default string conversion.
        Dim CategoryXml As String = "<TaxCategory>"
        CategoryXml &= "<Name>" & System.Security.SecurityElement.Escape(p_TaxCatName) & "</Name>"

        CategoryXml &= "<BranchEntries>"

        CategoryXml &= "<BranchTaxDetail>"
        CategoryXml &= "<DateWiseInfo>"

        CategoryXml &= "<DateWiseTaxInfo>"

        CategoryXml &= "<TaxRateLocal>" & p_TaxRate & "</TaxRateLocal>"

        CategoryXml &= "<PercentOfAmount>100</PercentOfAmount>"

        CategoryXml &= "<PriceWiseTaxInfoTaxRateLocal>" & p_TaxRate & "</PriceWiseTaxInfoTaxRateLocal>"

        CategoryXml &= "</DateWiseTaxInfo>"

        CategoryXml &= "</DateWiseInfo>"
        CategoryXml &= "</BranchTaxDetail>"

        CategoryXml &= "</BranchEntries>"

        CategoryXml &= "</TaxCategory>"

        warningString = ""
        Dim ReturnValue As Boolean

        ReturnValue = FI.SaveMasterFromXML(TAX_CATEGORY_MAST, CategoryXml, warningString)
        ' On failure, the category name is put before the warning, and the text is both added to
        ' p_ErrStr and logged. A successful save adds nothing.
        If Not ReturnValue Then
            warningString = "Tax Category Name : " & p_TaxCatName & " - " & warningString
            p_ErrStr &= warningString
            LogError(p_BusyPath, warningString)
        End If

    End Sub

    Public Function RemoveDuplicatesAndSumStocksAndPrices(ByRef MaterialCentre() As String, ByRef StockMCWIse() As String, ByRef AltStockMCWIse() As String,
        ByRef StockPriceMCWise() As String, MainUnit As String, altUnitReq As Boolean) As Boolean
        Dim Stkdict As New Dictionary(Of String, Double)
        Dim AltStkdict As New Dictionary(Of String, Double)
        Dim pricedict As New Dictionary(Of String, Double)


        ' Each input array is read at the same index i, so the stock and price arrays must be at
        ' least as long as MaterialCentre.
        For i As Integer = 0 To MaterialCentre.Length - 1
            Dim key As String = MaterialCentre(i)

            Dim dblStock, dblAltStock, dblPrice As Double

            If altUnitReq = True Then
                dblStock = text2Dbl(ExtractStock(StockMCWIse(i), "main"))
                dblAltStock = text2Dbl(ExtractStock(StockMCWIse(i), "alt"))
            Else
                ' Strips the unit name before parsing. For example, with MainUnit "Nos", "12 Nos"
                ' parses to 12.
                dblStock = text2Dbl(StockMCWIse(i).Replace(MainUnit, ""))
                dblAltStock = 0
            End If

            If StockPriceMCWise(i).Equals("") Then
                dblPrice = 0
            Else
                ' A price such as "45.50/Nos" becomes 45.5.
                dblPrice = text2Dbl(StockPriceMCWise(i).Replace("/" + MainUnit, ""))
            End If

            ' Repeated centres are summed, prices included. For example, centres A, B, A with
            ' stocks 5, 2, 3 and prices 10, 0, 12 give A with stock 8 and price 22, and B with
            ' stock 2 and price 0.
            If Stkdict.ContainsKey(key) Then
                Stkdict(key) = text2Dbl(Stkdict(key)) + text2Dbl(dblStock)
                AltStkdict(key) = text2Dbl(AltStkdict(key)) + text2Dbl(dblAltStock)
                pricedict(key) = text2Dbl(pricedict(key)) + text2Dbl(dblPrice)
            Else
                Stkdict(key) = dblStock
                AltStkdict(key) = dblAltStock
                pricedict(key) = dblPrice
            End If
        Next

        ' The ByRef arrays are replaced. Within one Dictionary, Keys and Values enumerate in
        ' matching order, and all three dictionaries received the same keys in the same sequence,
        ' so each output index refers to one centre.
        MaterialCentre = Stkdict.Keys.ToArray()
        StockMCWIse = Stkdict.Values.Select(Function(x) x.ToString).ToArray
        StockPriceMCWise = pricedict.Values.Select(Function(x) x.ToString).ToArray
        AltStockMCWIse = AltStkdict.Values.Select(Function(x) x.ToString).ToArray

        Return True

    End Function

    ''' <summary>
    ''' For example, "Months" with "3" gives 90, because a month counts as 30 days. An
    ''' unknown period returns the value unchanged. A non-numeric value throws in CInt.
    ''' </summary>
    Public Function GetNoOfDays(p_TimePeriod As String, p_TimePeriodVal As String) As String

        p_TimePeriod = p_TimePeriod.ToUpper
        Select Case p_TimePeriod
            ' For example, "2" weeks gives 14. The Integer result becomes the String return value
            ' through the implicit conversion that Option Strict Off allows.
            Case "WEEKS" : GetNoOfDays = CInt(p_TimePeriodVal) * 7
            Case "MONTHS" : GetNoOfDays = CInt(p_TimePeriodVal) * 30
            Case "YEARS" : GetNoOfDays = CInt(p_TimePeriodVal) * 365
            Case Else : GetNoOfDays = p_TimePeriodVal
        End Select

    End Function

    Private Function GetItemXMLForPhyStk(p_Item As XElement, ByRef P_Qty As String, ByRef p_AltQty As String, ByRef p_MainUnitName As String, ByRef p_IsInputSubDet As Boolean) As String

        Dim i As Integer
        Dim BatchName() As String
        Dim ItemXmlPhyStkN As String = ""
        Dim ItemBatchmfdOn() As String
        Dim ItemBatchExpPeriod() As String
        Dim ItemBatchActualQty() As String

        If Not p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("BATCHNAME") Is Nothing Then
            ' Gathers the values of every BATCHNAME under any BATCHALLOCATIONS.LIST, in document
            ' order. The arrays below are paired with it by position only.
            BatchName = p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("BATCHNAME").Select(Function(x) x.Value).ToArray()
        End If

        If Not p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("MFDON") Is Nothing Then
            ItemBatchmfdOn = p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("MFDON").Select(Function(x) x.Value).ToArray()
        End If

        If Not p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("EXPIRYPERIOD") Is Nothing Then
            ItemBatchExpPeriod = p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("EXPIRYPERIOD").Select(Function(x) x.Value).ToArray()
        End If

        If Not p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("ACTUALQTY") Is Nothing Then
            ItemBatchActualQty = p_Item.Descendants("BATCHALLOCATIONS.LIST").Descendants("ACTUALQTY").Select(Function(x) x.Value).ToArray()
        End If

        ' Writes one sub-entry per batch name, with a 1-based SrNo, and sets p_IsInputSubDet once
        ' any batch exists.
        For i = 0 To BatchName.Length - 1

            p_IsInputSubDet = True

            ItemXmlPhyStkN &= "<PhysicalStockSubEntries>"

            ItemXmlPhyStkN &= "<SrNo>" & i + 1 & "</SrNo>"
            ItemXmlPhyStkN &= "<BatchName>" & System.Security.SecurityElement.Escape(Trim(BatchName(i))) & "</BatchName>"

            ' The length checks stop a batch that lacks a matching MFDON, EXPIRYPERIOD or
            ' ACTUALQTY entry at the same position from indexing past the end of that array.
            If i < ItemBatchExpPeriod.Length Then
                ' If the expiry period is not a date but a manufacturing date exists,
                ' GetCorrectExpiryDate works out the expiry from the two values. A value that does
                ' parse as a date is used directly. Otherwise no ExpiryDate element is written.
                If getDateFromString(ItemBatchExpPeriod(i)).Equals("") And i < ItemBatchmfdOn.Length Then
                    Dim takeResult As String = GetCorrectExpiryDate(ItemBatchmfdOn(i), ItemBatchExpPeriod(i))
                    ItemXmlPhyStkN &= "<ExpiryDate>" & takeResult & "</ExpiryDate>"
                Else
                    If Not getDateFromString(ItemBatchExpPeriod(i)).Equals("") Then
                        ItemXmlPhyStkN += "<ExpiryDate>" & getDateFromString(ItemBatchExpPeriod(i)) & "</ExpiryDate>"
                    End If

                End If
            End If
            If i < ItemBatchmfdOn.Length AndAlso Not ItemBatchmfdOn(i) = "" Then
                Dim takeMfddate As String = getDateFromString(ItemBatchmfdOn(i))
                ' If getDateFromString cannot read the manufacturing date, parseDate is tried on
                ' the raw text.
                If takeMfddate.Equals("") And Not ItemBatchmfdOn(i) = "" Then
                    takeMfddate = parseDate(ItemBatchmfdOn(i))
                End If
                ItemXmlPhyStkN &= "<MfgDate>" & takeMfddate & "</MfgDate>"
            End If

            If i < ItemBatchActualQty.Length Then
                ' ExtractStock splits one ACTUALQTY text into its main-unit and alternate-unit
                ' parts.
                ItemXmlPhyStkN &= "<Qty>" & ExtractStock(Trim(ItemBatchActualQty(i)), "main") & "</Qty>"
                ItemXmlPhyStkN &= "<AltQty>" & ExtractStock(Trim(ItemBatchActualQty(i)), "alt") & "</AltQty>"
            End If
            ItemXmlPhyStkN &= "</PhysicalStockSubEntries>"
        Next
        Return ItemXmlPhyStkN
    End Function

    Private Function CheckForDiffElementInArr(p_MaterialCentre() As String) As Boolean
        Dim i As Integer
        ' Index 0 is read first, so the array needs at least one element. A single-element array
        ' returns False.
        Dim MatCentre As String = p_MaterialCentre(0)
        For i = 0 To p_MaterialCentre.Length - 1
            ' Equals compares ordinally and case-sensitively, unlike `=` under Option Compare
            ' Text, so centres that differ only in case count as different.
            If Not p_MaterialCentre(i).Equals(MatCentre) Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
