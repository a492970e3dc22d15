' Turns every STOCKITEM element of an exported XML string into an item master, and each of its
' MULTICOMPONENTLIST.LIST entries into a bill-of-material master. Each master is built as an XML
' string and saved through FI.SaveMasterFromXML. For each item the loop works out names and
' aliases, units and opening stock, prices, material lists, alternate-unit conversion,
' per-location and per-batch stock, critical levels and tax rates, then assembles the item XML in
' a fixed tag order. State that lasts beyond one item lives in the ByRef arguments: itemsCol for
' duplicate renaming, three flags that hold back repeat feature prompts, and p_ErrStr, which
' gathers save failures. Option Compare Text makes the VB = comparisons below case-insensitive,
' while .NET methods such as Contains, Replace and Equals stay case-sensitive.
Option Compare Text

Partial Module Functions
    ''' <summary>
    ''' itemsCol and the three warning flags are ByRef, so recorded names and prompts already shown
    ''' stay in the caller's variables after return. p_ErrStr is only appended to and never cleared.
    ''' isBatchByBatchEnabled is only read. p_BusyPath is used for error logging and for creating
    ''' tax categories.
    ''' </summary>
    Public Sub ImportItemsTallyToBusy(p_TallyXML As String, p_BusyPath As String, ByRef p_ErrStr As String, ByRef batchWarningGiven As Boolean, isBatchByBatchEnabled As Boolean, ByRef itemsCol As Collection, ByRef enableMultiItemAlias As Boolean, ByRef p_altUnitWarningGiven As Boolean)
        ' Shared by every BOM save, tax category creation and item save in the loop. It is cleared
        ' only just before the item save, so it can still hold a BOM message when it is passed to
        ' CreateTaxCategoryMast.
        Dim errMessage As String = ""

        ' The raw text goes through RemoveJunkChars modes 1, 2 and 3 in that order before parsing.
        ' If XDocument.Parse still throws, the outer Catch records the message and no item is
        ' saved.
        p_TallyXML = RemoveJunkChars(p_TallyXML, 1)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 2)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 3)

        Try
            ' Descendants finds STOCKITEM at any depth, and the For Each below enumerates it
            ' lazily.
            Dim items = XDocument.Parse(p_TallyXML).Descendants("STOCKITEM")

            Dim itemXML As String = ""
            ' Kept local and set after the first EnableMCAtItemLevel call, so that call happens at
            ' most once per import.
            Dim isMCAtItemLevelEnabled As Boolean = False
            Dim enableMultiPriceList As Boolean = Comp.MultiplePriceList
            ' These company settings are read once. They only decide whether the multiple-alias
            ' and alternate-unit prompts appear, and they do not change the XML written.
            Dim isMultiItemAliasOn As Boolean = Comp.MultipleItemAlias
            Dim allowAltUnit As Boolean = Comp.AlternateUnit
            For Each item In items
                ' The flag is tested before each item, so items already saved stay saved and no
                ' further item is started.
                If g_StopFlag Then Exit For

                Dim itemName As String
                Dim itemAlias As String
                Dim multipleItemAliases As String()
                Dim parentGroup As String
                Dim mainUnit As String
                Dim altUnit As String
                Dim stockInAltUnit As String
                Dim openingBalance As String
                Dim altUnitOPStock As String
                Dim remarksMsg As String
                Dim mrpRate As String
                Dim itemHSN As String
                Dim remarks As String
                Dim isBatchWise As Boolean = False
                Dim isPerishable As Boolean
                Dim hasMfgDate As Boolean
                Dim conFacType As String

                ' Pending window messages are processed once per item, which keeps the UI
                ' responsive during a long import.
                Application.DoEvents()

                ' itemName keeps the full trimmed name for MasterNotes and error text. newName is
                ' cut to ITEM_NAME_LEN for Name and PrintName and is not trimmed.
                Dim newName As String = item.Attribute("NAME")?.Value
                itemName = Trim(newName)
                newName = Left$(newName, ITEM_NAME_LEN)
                itemAlias = ""
                multipleItemAliases = {}

                ' With exactly two NAME entries the first is ignored and the second becomes the
                ' alias, e.g. "Bolt", "BLT" gives alias "BLT". LANGUAGENAME.LIST and NAME.LIST
                ' must exist: Element returns Nothing for a missing one, the chained call throws,
                ' and the outer Catch ends the import.
                If item.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").ToList.Count = 2 Then
                    itemAlias = item.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").Last.Value
                    itemAlias = Left$(itemAlias, ITEM_NAME_LEN)
                End If

                ' With more than two entries the second is the alias and the rest go to
                ' multipleItemAliases, e.g. A, B, C, D gives alias B and extras C and D. The
                ' prompt appears only while neither the ByRef flag nor the company setting is on,
                ' and setting the flag holds it back for every later item.
                If item.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").ToList.Count > 2 Then
                    If (Not enableMultiItemAlias) And (Not isMultiItemAliasOn) Then
                        MsgBox("Kindly Enable Multiple Item Alias feature in Inventory Configuration in Busy", MsgBoxStyle.Information, "Feature Alert")
                        enableMultiItemAlias = True
                    End If
                    'For extra alias of old flow, fetch from stock item
                    Dim tempList = item.Element("LANGUAGENAME.LIST").Element("NAME.LIST").Descendants("NAME").ToList
                    itemAlias = tempList.Item(1).Value
                    itemAlias = Left$(itemAlias, ITEM_NAME_LEN)

                    multipleItemAliases = tempList.Skip(2).Select(Function(n) n.Value).ToArray()
                End If

                'For MailingName List
                If Not item.Element("MAILINGNAME.LIST") Is Nothing Then
                    ' Mailing names are appended after the extra aliases, in document order. Only
                    ' the first MAILINGNAME is tested for text. Under VB comparison a missing one
                    ' equals "", so the block is skipped. Empty later entries are still appended.
                    If Not item.Element("MAILINGNAME.LIST").Element("MAILINGNAME")?.Value = "" Then
                        Dim MailingNames = item.Element("MAILINGNAME.LIST").Descendants("MAILINGNAME").Select(Function(x) x.Value).ToArray()
                        For x = 0 To MailingNames.Length - 1
                            multipleItemAliases = multipleItemAliases.Concat({MailingNames(x)}).ToArray
                        Next
                    End If
                End If

                ' The count is taken before the name is added, so the first occurrence keeps its
                ' name and later ones are renamed. The collection stores the unstarred, truncated
                ' name.
                Dim dupCount As Integer = GetDuplicateCountInCollection(itemsCol, newName)
                itemsCol.Add(newName)

                If dupCount > 0 Then
                    ' The last dupCount characters are replaced by the same number of asterisks,
                    ' which keeps the length within ITEM_NAME_LEN; e.g. a count of 2 turns
                    ' "Washer" into "Wash**". The rename is logged against the full name.
                    newName = Left(newName, Len(newName) - dupCount) & StrDup(dupCount, "*")
                    LogDupplicateLedgers(itemName, newName, ITEM_MAST)
                End If
                ' PARENT, CATEGORY, BASEUNITS, ADDITIONALUNITS and OPENINGBALANCE are required. A
                ' missing one makes .Value throw, which ends the whole import.
                parentGroup = item.Element("PARENT").Value
                Dim category As String = item.Element("CATEGORY").Value
                mainUnit = item.Element("BASEUNITS").Value
                altUnit = item.Element("ADDITIONALUNITS").Value
                openingBalance = item.Element("OPENINGBALANCE").Value
                stockInAltUnit = ""
                altUnitOPStock = ""
                ' UCase is needed because Contains ignores Option Compare Text. For a compound
                ' base unit, the main unit, the alternate unit and stockInAltUnit are extracted
                ' from the unit text. altUnitOPStock is then the numeric opening balance times
                ' stockInAltUnit, e.g. 10 and 12 give 120.
                If UCase(mainUnit).Contains("OF") Then
                    Dim unitText As String = mainUnit
                    mainUnit = ExtractUnitValues(unitText, "main")
                    altUnit = ExtractUnitValues(unitText, "alt")
                    stockInAltUnit = ExtractStock(unitText, "alt")
                    openingBalance = ExtractStockVal(openingBalance, stockInAltUnit)
                    altUnitOPStock = text2Dbl(openingBalance) * stockInAltUnit
                End If
                remarksMsg = ""
                If Not item.Element("DESCRIPTION").Value = "" Then
                    remarksMsg = item.Element("DESCRIPTION").Value
                End If
                ' Default conversion factor type. It changes to 1 or 2 only where the factor is
                ' computed from CONVERSION and DENOMINATOR below.
                conFacType = "2"
                mrpRate = ""
                ' The VB Value extension on a sequence returns the first element's value, or
                ' Nothing when there is none, so this tests whether any MRPRATE exists. The last
                ' one is used. The "/" plus main unit suffix is dropped, e.g. "250/Nos" with unit
                ' "Nos" gives "250"; Replace is case-sensitive.
                If Not item.Descendants("MRPRATE").Value Is Nothing Then
                    mrpRate = item.Descendants("MRPRATE").Last().Value
                    mrpRate = mrpRate.Replace($"/{mainUnit}", "")
                End If
                Dim purchasePrice = ""
                Dim salesPrice = ""
                ' Sale and purchase prices each take the last non-empty RATE from their lists,
                ' with the same "/unit" suffix removed. With no such RATE they stay "".
                Dim salesPriceList = item.Descendants("STANDARDPRICELIST.LIST").
                    Where(Function(e) e.Element("RATE") IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.Element("RATE").Value)).
                    Select(Function(e) e.Element("RATE").Value)
                If salesPriceList.Any() Then
                    salesPrice = salesPriceList.Last
                    salesPrice = salesPrice.Replace($"/{mainUnit}", "")
                End If

                Dim purchasePriceList = item.Descendants("STANDARDCOSTLIST.LIST").
                    Where(Function(e) e.Element("RATE") IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.Element("RATE").Value)).
                    Select(Function(e) e.Element("RATE").Value)

                If purchasePriceList.Any() Then
                    purchasePrice = purchasePriceList.Last
                    purchasePrice = purchasePrice.Replace($"/{mainUnit}", "")
                End If

                ' Godown names are gathered across all batch allocations. If there are several and
                ' they differ, e.g. "A", "B", EnableMCAtItemLevel runs once per import; "A", "A"
                ' leaves it alone.
                Dim MCNamesList = item.Descendants("BATCHALLOCATIONS.LIST").Descendants("GODOWNNAME").Select(Function(x) x.Value).ToArray
                If MCNamesList.Length > 1 And Not isMCAtItemLevelEnabled And Not ArrHasUniformElements(MCNamesList) Then
                    EnableMCAtItemLevel(p_ErrStr)
                    isMCAtItemLevelEnabled = True
                End If

                'For Bill Of Material In Stock Item
                If Not item.Element("MULTICOMPONENTLIST.LIST").Value = "" Then
                    ' The If above needs MULTICOMPONENTLIST.LIST to exist, or .Value throws. Each
                    ' entry is saved as its own BOM master before the item itself. The product is
                    ' the item's truncated and possibly starred name.
                    Dim ItemMulticomponents = item.Descendants("MULTICOMPONENTLIST.LIST")
                    For Each mcomp In ItemMulticomponents
                        Dim rawMaterialXML As String = ""
                        Dim multiComponentListName = mcomp.Element("COMPONENTLISTNAME").Value
                        Dim multiComponentQty = mcomp.Element("COMPONENTBASICQTY").Value

                        ' The main unit text is removed from the basic quantity, e.g. "1 Nos"
                        ' becomes "1".
                        multiComponentQty = Trim(multiComponentQty.Replace(mainUnit, ""))
                        ' These three arrays are read by the same index x below. They line up only
                        ' when every MULTICOMPONENTITEMLIST.LIST entry carries STOCKITEMNAME,
                        ' ACTUALQTY and NATUREOFITEM.
                        Dim ItemNames = mcomp.Descendants("MULTICOMPONENTITEMLIST.LIST").Descendants("STOCKITEMNAME").Select(Function(x) x.Value).ToArray()
                        Dim ItemQuantity = mcomp.Descendants("MULTICOMPONENTITEMLIST.LIST").Descendants("ACTUALQTY").Select(Function(x) x.Value).ToArray()
                        Dim typeOfItem = mcomp.Descendants("MULTICOMPONENTITEMLIST.LIST").Descendants("NATUREOFITEM").Select(Function(x) x.Value).ToArray()

                        ' The BOM is built as plain text. Only the product and component item
                        ' names have "<" escaped.
                        rawMaterialXML = rawMaterialXML & "<BOM>"
                        rawMaterialXML = rawMaterialXML & "<Name>" & multiComponentListName & "</Name>"
                        rawMaterialXML = rawMaterialXML & "<Item>" & ReplaceStr(newName, "<", "&lt;") & "</Item>"

                        ' DefaultMCName2 comes from the godowns of all entries, and DefaultMCName1
                        ' from the godowns of non-component entries. Each is written only when
                        ' ArrHasUniformElements reports a uniform list, and the first element is
                        ' used.
                        Dim mfgMCNamesList = mcomp.Descendants("MULTICOMPONENTITEMLIST.LIST").Descendants("GODOWNNAME").Select(Function(x) x.Value).ToArray
                        Dim wipMCNamesList = mcomp.Descendants("MULTICOMPONENTITEMLIST.LIST").
                            Where(Function(x) Not x.Element("NATUREOFITEM")?.Value = "Component").
                            Select(Function(x) x.Element("GODOWNNAME")?.Value).ToArray

                        If ArrHasUniformElements(wipMCNamesList) Then
                            rawMaterialXML = rawMaterialXML & "<DefaultMCName1>" & wipMCNamesList(0) & "</DefaultMCName1>"
                        End If

                        If ArrHasUniformElements(mfgMCNamesList) Then
                            rawMaterialXML = rawMaterialXML & "<DefaultMCName2>" & mfgMCNamesList(0) & "</DefaultMCName2>"
                        End If

                        ' ExtractStock takes the main-unit quantity from the basic quantity text
                        ' before it is written as Qty.
                        multiComponentQty = ExtractStock(multiComponentQty, "main")
                        rawMaterialXML = rawMaterialXML & "<Unit>" & mainUnit & "</Unit>"
                        rawMaterialXML = rawMaterialXML & "<Qty>" & multiComponentQty & "</Qty>"
                        multiComponentQty = Trim(multiComponentQty.Replace(mainUnit, ""))
                        rawMaterialXML = rawMaterialXML & "<RMDetails>"
                        For x = 0 To ItemNames.Length - 1
                            ' Components become raw-material rows with ItemType 2, and every other
                            ' nature becomes a by-product row with ItemType 3 in the second loop.
                            ' SrNo uses the position in the combined list, so each section can
                            ' have gaps. Component, By-product, Component gives raw-material SrNo
                            ' 1 and 3 and by-product SrNo 2.
                            If Trim(typeOfItem(x)) = "Component" Then
                                rawMaterialXML = rawMaterialXML & "<ItemDetails>"
                                rawMaterialXML = rawMaterialXML & "<Item>" & ReplaceStr(Left(ItemNames(x), ITEM_NAME_LEN), "<", "&lt;") & "</Item>"
                                rawMaterialXML = rawMaterialXML & "<ItemType>2</ItemType>"
                                ItemQuantity(x) = Trim(ItemQuantity(x))
                                ' Quantity and unit are split at the first space, and appending "
                                ' " gives InStr a match even when there is no space. Tracing "5
                                ' Kg": InStr finds 2, Mid from 2 gives " Kg" (unit "Kg"), and
                                ' Mid(1, 2) gives "5 " (quantity "5"). "5" alone yields unit "".
                                Dim unit = Mid(ItemQuantity(x), InStr(ItemQuantity(x) & " ", " "))
                                unit = Trim(unit)
                                ' A unit still holding "=" or lowercase "of" is treated as
                                ' compound, and the main unit is then taken from the full quantity
                                ' text with ExtractUnits. Contains is case-sensitive here.
                                If unit.Contains("=") Or unit.Contains("of") Then
                                    unit = ExtractUnits(ItemQuantity(x), "main")
                                End If
                                ItemQuantity(x) = Trim(Mid(ItemQuantity(x), 1, InStr(ItemQuantity(x) & " ", " ")))
                                rawMaterialXML = rawMaterialXML & "<Qty>" & ItemQuantity(x) & "</Qty>"
                                rawMaterialXML = rawMaterialXML & "<Unit>" & unit & "</Unit>"
                                rawMaterialXML = rawMaterialXML & "<SrNo>" & x + 1 & "</SrNo>"
                                rawMaterialXML = rawMaterialXML & "</ItemDetails>"
                            End If
                        Next
                        rawMaterialXML = rawMaterialXML & "</RMDetails>"

                        rawMaterialXML = rawMaterialXML & "<BPDetails>"
                        For x = 0 To ItemNames.Length - 1
                            If Not Trim(typeOfItem(x)) = "Component" Then
                                rawMaterialXML = rawMaterialXML & "<ItemDetails>"
                                rawMaterialXML = rawMaterialXML & "<Item>" & ReplaceStr(Left(ItemNames(x), ITEM_NAME_LEN), "<", "&lt;") & "</Item>"
                                rawMaterialXML = rawMaterialXML & "<ItemType>3</ItemType>"
                                ItemQuantity(x) = Trim(ItemQuantity(x))
                                ' By-product rows keep whatever follows the first space as the
                                ' unit, with no compound-unit handling.
                                Dim unit = Mid(ItemQuantity(x), InStr(ItemQuantity(x) & " ", " "))
                                unit = Trim(unit)
                                ItemQuantity(x) = Trim(Mid(ItemQuantity(x), 1, InStr(ItemQuantity(x) & " ", " ")))
                                rawMaterialXML = rawMaterialXML & "<Qty>" & ItemQuantity(x) & "</Qty>"
                                rawMaterialXML = rawMaterialXML & "<Unit>" & unit & "</Unit>"
                                rawMaterialXML = rawMaterialXML & "<SrNo>" & x + 1 & "</SrNo>"
                                rawMaterialXML = rawMaterialXML & "</ItemDetails>"
                            End If
                        Next
                        rawMaterialXML = rawMaterialXML & "</BPDetails>"

                        rawMaterialXML = rawMaterialXML & "</BOM>"

                        ' Mode 6 cleaning is applied to the finished BOM text, as it is to the
                        ' item XML before its save.
                        rawMaterialXML = RemoveJunkChars(rawMaterialXML, 6)
                        ' A failed BOM save is prefixed with the list name, appended to p_ErrStr
                        ' and logged. Processing goes on with the next list and then the item.
                        If Not CBool(FI.SaveMasterFromXML(BOM_MAST, rawMaterialXML, errMessage)) Then
                            errMessage = "Bill Of Material : " & multiComponentListName & " - " & errMessage
                            p_ErrStr = p_ErrStr & errMessage
                            LogError(p_BusyPath, errMessage)
                        End If
                    Next
                End If

                'Alt unit calculation
                'current situation is when alt unit present in tally
                If Trim(altUnit) = "Not Applicable" Or Trim(altUnit) = "" Then
                    ' With no alternate unit, only the main unit text is removed from the opening
                    ' balance, e.g. "10 Nos" becomes "10 ", which the later Trim checks still
                    ' treat as non-blank.
                    openingBalance = openingBalance.Replace(mainUnit, "")
                ElseIf Not openingBalance = "" Then
                    ' With an alternate unit and an opening balance, the text is read as main and
                    ' alternate quantities separated by "=".
                    Dim obArr() As String
                    ' For "10 Nos = 120 Pcs", obArr(0) gives "10 " as the main opening stock and
                    ' obArr(1) gives " 120 " as the alternate stock. This replaces any value from
                    ' the compound-unit case.
                    obArr = openingBalance.Split("=")
                    If obArr.Count > 0 And (Not Trim(openingBalance) = "") Then
                        openingBalance = obArr(0).Replace(mainUnit, "")
                    End If
                    If obArr.Count > 1 And (Not Trim(openingBalance) = "") Then
                        altUnitOPStock = obArr(1).Replace(altUnit, "")
                    End If
                    If (stockInAltUnit.Trim.Equals("")) And Not altUnit.Equals("") Then
                        ' This runs only when no factor came from a compound unit. The factor is
                        ' CONVERSION / DENOMINATOR, with a zero denominator treated as 1; it is
                        ' inverted here and inverted back below. With 12 and 1 it goes 12,
                        ' 0.0833…, 12. With 1 and 12 it ends at 0.0833… and conFacType is 2, since
                        ' CONVERSION is smaller. stockInAltUnit is a String, so each step passes
                        ' through text.
                        stockInAltUnit = text2Dbl(item.Element("CONVERSION").Value) / IIf(Not text2Dbl(item.Element("DENOMINATOR").Value) = 0, text2Dbl(item.Element("DENOMINATOR").Value), 1)
                        stockInAltUnit = 1 / text2Dbl(stockInAltUnit)
                        If text2Dbl(item.Element("CONVERSION").Value) < text2Dbl(item.Element("DENOMINATOR").Value) And Not text2Dbl(stockInAltUnit) = 0 Then
                            conFacType = 2
                        Else
                            conFacType = 1
                        End If

                    End If
                    ' In this branch the inversion also applies to a factor taken from a compound
                    ' unit at the top, so a value of 4 is written as 0.25. A zero factor is left
                    ' unchanged.
                    If Not text2Dbl(Trim(stockInAltUnit)) = 0 Then
                        stockInAltUnit = 1 / text2Dbl(Trim(stockInAltUnit))
                    End If

                Else
                    ' Same derivation as above, for an item that has an alternate unit but no
                    ' opening balance.
                    If (stockInAltUnit.Trim.Equals("")) And Not altUnit.Equals("") Then
                        stockInAltUnit = text2Dbl(item.Element("CONVERSION").Value) / IIf(Not text2Dbl(item.Element("DENOMINATOR").Value) = 0, text2Dbl(item.Element("DENOMINATOR").Value), 1)
                        stockInAltUnit = 1 / text2Dbl(stockInAltUnit)
                        If text2Dbl(item.Element("CONVERSION").Value) < text2Dbl(item.Element("DENOMINATOR").Value) And Not text2Dbl(stockInAltUnit) = 0 Then
                            conFacType = 2
                        Else
                            conFacType = 1
                        End If
                    End If
                    If Not text2Dbl(Trim(stockInAltUnit)) = 0 Then
                        stockInAltUnit = 1 / text2Dbl(Trim(stockInAltUnit))
                    End If
                End If
                ' The alternate-unit prompt appears once while the company setting is off. LCase
                ' is needed because Contains ignores Option Compare Text.
                If Not altUnit.Equals("") And Not p_altUnitWarningGiven And Not allowAltUnit And Not LCase(altUnit).Contains("not applicable") Then
                    MsgBox("Kindly Enable Alternate Unit in Inventory Configuration in Busy", MsgBoxStyle.Information, "Feature Alert")
                    p_altUnitWarningGiven = True
                End If
                'End of alt unit calculation

                Dim valueOfOP = item.Element("OPENINGVALUE").Value

                If valueOfOP = "" Then valueOfOP = "0"
                valueOfOP = -1 * Convert.ToDouble(valueOfOP)
                remarks = item.Element("DESCRIPTION").Value
                itemHSN = ""

                ' HSNDETAILS.LIST must exist. The code is read only when the list has text;
                ' otherwise HSNCode is written empty.
                If Not item.Element("HSNDETAILS.LIST").Value = "" Then
                    itemHSN = item.Element("HSNDETAILS.LIST").Element("HSNCODE").Value
                End If

                Dim hasAltUnit As Boolean = False
                ' hasAltUnit is true only when the alternate unit is set, is not "Not Applicable",
                ' and CompareStr reports it differs from the main unit. It controls per-location
                ' alternate-unit stock below.
                If CompareStr(mainUnit, altUnit, False) <> 0 And Not Trim(altUnit) = "" And Not Trim(altUnit) = "Not Applicable" Then
                    hasAltUnit = True
                End If

                ' Descendants returns an empty sequence, never Nothing, so this test always passes
                ' and MCNamesList is rebuilt from the batch allocations.
                If Not item.Descendants("BATCHALLOCATIONS.LIST").Descendants("GODOWNNAME") Is Nothing Then
                    MCNamesList = item.Descendants("BATCHALLOCATIONS.LIST").
                    Descendants("GODOWNNAME").
                    Select(Function(x) x.Value).ToArray
                End If
                ' These stay Nothing when there are no locations. The location loop below then
                ' runs zero times, so they are never indexed.
                Dim MCOPStockList As String()
                Dim MCOPStockValueList As String()
                Dim altUnitStr As String()
                ' Opening balances, opening values and a second copy of the opening balances for
                ' alternate-unit stock are read in document order. They line up with MCNamesList
                ' when each allocation has one of each. All four arrays go to
                ' RemoveDuplicatesAndSumStocksAndPrices with the main unit and hasAltUnit, and the
                ' loop below reads them by the same index j.
                If Not MCNamesList.Length = 0 Then
                    MCOPStockList = item.Descendants("BATCHALLOCATIONS.LIST").
                    Descendants("OPENINGBALANCE").
                    Select(Function(x) x.Value).ToArray

                    MCOPStockValueList = item.Descendants("BATCHALLOCATIONS.LIST").
                    Descendants("OPENINGVALUE").
                    Select(Function(x) x.Value).ToArray
                    altUnitStr = item.Descendants("BATCHALLOCATIONS.LIST").
                    Descendants("OPENINGBALANCE").
                    Select(Function(x) x.Value).ToArray
                    RemoveDuplicatesAndSumStocksAndPrices(MCNamesList, MCOPStockList, altUnitStr, MCOPStockValueList, mainUnit, hasAltUnit)
                End If

                ' ISBATCHWISEON is optional and must read exactly "Yes", since Equals is
                ' case-sensitive. For a batch-wise item, ISPERISHABLEON and HASMFGDATE are
                ' required.
                If Not item.Element("ISBATCHWISEON") Is Nothing Then
                    isBatchWise = item.Element("ISBATCHWISEON").Value.Equals("Yes")
                End If
                If isBatchWise Then
                    ' The batch prompt appears once while isBatchByBatchEnabled is off.
                    If Not batchWarningGiven And Not isBatchByBatchEnabled Then
                        MsgBox("Kindly Enable Batch Wise feature in Inventory Configuration in Busy", MsgBoxStyle.Information, "Feature Alert")
                        batchWarningGiven = True
                    End If
                    isPerishable = item.Element("ISPERISHABLEON").Value.Equals("Yes")
                    hasMfgDate = item.Element("HASMFGDATE").Value.Equals("Yes")
                End If

                'Calculate critical levels
                Dim reorderQty = ""
                Dim minOrdQty = ""
                Dim reorderDays = ""
                Dim minOrdDays = ""
                Dim hasCriticalLevels As Boolean = False
                ' Either quantity element turns critical levels on; the period elements alone do
                ' not. Each period length is converted to days by GetNoOfDays together with its
                ' period element.
                If Not item.Element("REORDERBASE") Is Nothing Then
                    reorderQty = item.Element("REORDERBASE").Value
                    hasCriticalLevels = True
                End If
                If Not item.Element("MINIMUMORDERBASE") Is Nothing Then
                    minOrdQty = item.Element("MINIMUMORDERBASE").Value
                    hasCriticalLevels = True
                End If
                If Not item.Element("REORDERPERIODLENGTH") Is Nothing Then
                    reorderDays = item.Element("REORDERPERIODLENGTH").Value
                    reorderDays = GetNoOfDays(item.Element("REORDERPERIOD").Value, reorderDays)
                End If
                If Not item.Element("MINORDERPERIODLENGTH") Is Nothing Then
                    minOrdDays = item.Element("MINORDERPERIODLENGTH").Value
                    minOrdDays = GetNoOfDays(item.Element("MINORDERPERIOD"), minOrdDays)
                End If
                'End of Critical Level calculation

                'Calculate GST Tax Rate
                Dim taxRateCentral = "0"
                ' GSTDETAILS.LIST must exist. The collection is typed Object, so RateDetail is
                ' late-bound. Among rate details with text, the last one with duty head IGST sets
                ' taxRateCentral, and other duty heads are ignored.
                If Not item.Element("GSTDETAILS.LIST").Value = "" Then
                    Dim rateDetailsCollection As Object = item.Element("GSTDETAILS.LIST").Element("STATEWISEDETAILS.LIST").Descendants("RATEDETAILS.LIST")
                    For Each RateDetail In rateDetailsCollection
                        If Not CompareStr(RateDetail.VALUE, "", False) = 0 Then
                            If RateDetail.Element("GSTRATEDUTYHEAD").Value = "IGST" Then taxRateCentral = RateDetail.Element("GSTRATE").Value
                        End If
                    Next
                End If
                'End of GST Tax Rate calculation

                'Calculate VAT Tax Rate
                Dim taxRateLocal As String = "0"
                ' The null-conditional gives Nothing for a missing element, which equals "" under
                ' VB comparison, so the block is skipped. Otherwise the last non-empty RATEOFVAT
                ' anywhere under the item is used.
                If Not item.Element("VATDETAILS.LIST")?.Value = "" Then
                    Dim vatDetails = item.Descendants("VATDETAILS.LIST").Where(Function(e) e.Element("RATEOFVAT") IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.Element("RATEOFVAT").Value)).Select(Function(e) e.Element("RATEOFVAT").Value)
                    If vatDetails.Any() Then
                        taxRateLocal = vatDetails.Last
                        taxRateLocal = Trim(taxRateLocal)
                    End If
                End If
                'End of VAT Tax Rate calculation

                newName = ReplaceStr(newName, "<", "&lt;")

                ' Only "<" is escaped in the name, the parent group and the full name before they
                ' go into the XML.
                parentGroup = ReplaceStr(parentGroup, "<", "&lt;")

                itemName = ReplaceStr(itemName, "<", "&lt;")

                ' Tags are appended in a fixed order: names and aliases, group, units, opening
                ' stock, batch settings, location stock, critical levels, HSN, remarks, tax,
                ' prices and notes. Alias text gets mode 7 cleaning.
                itemXML = "<Item>"
                itemXML = itemXML & "<Name>" & newName & "</Name>"
                itemXML = itemXML & "<PrintName>" & newName & "</PrintName>"
                itemXML = itemXML & "<Alias>" & RemoveJunkChars(itemAlias, 7) & "</Alias>"

                ' The alias block appears only when there is at least one extra alias or mailing
                ' name.
                If multipleItemAliases.Length >= 1 Then
                    itemXML = itemXML & "<MultipleItemAliases>"

                    For y = 0 To multipleItemAliases.Length - 1
                        itemXML = itemXML & "<MultipleAlias>"
                        itemXML = itemXML & "<Alias>" & RemoveJunkChars(multipleItemAliases(y), 7) & "</Alias>"
                        itemXML = itemXML & "</MultipleAlias>"
                    Next
                    itemXML = itemXML & "</MultipleItemAliases>"
                End If

                If Not parentGroup = "" Then
                    itemXML = itemXML & "<ParentGroup>" & parentGroup & "</ParentGroup>"
                End If
                itemXML = itemXML & "<MainUnit>" & mainUnit & "</MainUnit>"

                ' AltUnitReq is always True. With no alternate unit, the main unit is written as
                ' AltUnit, and no conversion factor or alternate opening stock is sent.
                If Not altUnit = "" And Trim(altUnit) <> "Not Applicable" Then
                    itemXML = itemXML & "<AltUnitReq>True</AltUnitReq>"
                    itemXML = itemXML & "<AltUnit>" & altUnit & "</AltUnit>"
                    If Not Trim(altUnitOPStock) = "" Then itemXML = itemXML & "<OPStockInAltUnit>" & altUnitOPStock & "</OPStockInAltUnit>"
                    itemXML = itemXML & "<ConversionFactor>" & Trim(stockInAltUnit) & "</ConversionFactor>"
                    itemXML = itemXML & "<ConFactorType>" & conFacType & "</ConFactorType>"
                Else
                    altUnit = Trim(mainUnit)
                    itemXML = itemXML & "<AltUnitReq>True</AltUnitReq>"
                    itemXML = itemXML & "<AltUnit>" & altUnit & "</AltUnit>"
                End If

                ' The opening amount is sent only with a non-blank opening balance.
                If Not Trim(openingBalance) = "" Then
                    itemXML = itemXML & "<OPStockInMainUnit>" & openingBalance & "</OPStockInMainUnit>"
                    itemXML = itemXML & "<OPAmount>" & valueOfOP & "</OPAmount>"
                End If

                If isBatchWise Then
                    itemXML = itemXML & "<BatchByBatchDetails>True</BatchByBatchDetails>"
                    ' Perishable only gives 1, manufacturing date only gives 2, and neither gives
                    ' 3. When both are set, the tag is left out.
                    If isPerishable And Not hasMfgDate Then
                        itemXML = itemXML & "<BatchSpecifyDate>1</BatchSpecifyDate>"
                    ElseIf hasMfgDate And Not isPerishable Then
                        itemXML = itemXML & "<BatchSpecifyDate>2</BatchSpecifyDate>"
                    ElseIf Not isPerishable And Not hasMfgDate Then
                        itemXML = itemXML & "<BatchSpecifyDate>3</BatchSpecifyDate>"
                    End If
                End If

                ' The stock block is written even when there are no locations.
                itemXML = itemXML & "<OPStockDetails>"

                For j = 0 To MCNamesList.Length - 1

                    Dim mcName As String
                    itemXML = itemXML & "<OPMCStockDetail>"
                    itemXML = itemXML & "<SrNo>" & j + 1 & "</SrNo>"
                    mcName = MCNamesList(j)
                    ' "Main Location" is written as "Main Store". mcName is reset to the source
                    ' name before the batch filters, so batches still match the godown name in the
                    ' input.
                    If CompareStr(mcName, "Main Location", False) = 0 Then mcName = "Main Store"
                    itemXML = itemXML & "<MCName>" & mcName & "</MCName>"
                    itemXML = itemXML & "<OPStockMainUnit>" & MCOPStockList(j) & "</OPStockMainUnit>"
                    ' Alternate-unit stock per location is added only when hasAltUnit holds, and
                    ' is skipped when j equals the length of altUnitStr.
                    If hasAltUnit And Not j = altUnitStr.Length Then itemXML = itemXML & "<OPStockAltUnit>" & altUnitStr(j) & "</OPStockAltUnit>"
                    ' The amount is written as a positive number, e.g. "-2500" becomes 2500.
                    Dim amount As String = Math.Abs(text2Dbl(MCOPStockValueList(j)))
                    itemXML = itemXML & "<Amount>" & amount & " </Amount>"

                    If isBatchWise Then
                        itemXML = itemXML & "<PendingBatches>"
                        mcName = MCNamesList(j)
                        Dim batchNames As String()
                        Dim batchMFD As String()
                        Dim batchExpiry As String()
                        Dim batchRate As String()
                        Dim batchOP As String()
                        ' Descendants never returns Nothing, so each of these tests passes and
                        ' every batch array is assigned before the loop below reads it.
                        If Not item.Descendants("BATCHALLOCATIONS.LIST").Descendants("BATCHNAME") Is Nothing Then
                            ' Each array is filtered by the same godown and uses
                            ' FirstOrDefault()?.Value. A batch lacking an element therefore gives
                            ' Nothing, and every array stays index-aligned with batchNames.
                            batchNames = item.Descendants("BATCHALLOCATIONS.LIST").
                                Where(Function(batch) batch.Element("GODOWNNAME")?.Value = mcName).
                                Select(Function(x) x.Descendants("BATCHNAME").FirstOrDefault()?.Value).ToArray()
                        End If

                        If Not item.Descendants("BATCHALLOCATIONS.LIST").Descendants("MFDON") Is Nothing Then
                            batchMFD = item.Descendants("BATCHALLOCATIONS.LIST").
                                Where(Function(batch) batch.Element("GODOWNNAME")?.Value = mcName).
                                Select(Function(x) x.Descendants("MFDON").FirstOrDefault()?.Value).ToArray()
                        End If

                        If Not item.Descendants("BATCHALLOCATIONS.LIST").Descendants("EXPIRYPERIOD") Is Nothing Then
                            batchExpiry = item.Descendants("BATCHALLOCATIONS.LIST").
                                Where(Function(batch) batch.Element("GODOWNNAME")?.Value = mcName).
                                Select(Function(x) x.Descendants("EXPIRYPERIOD").FirstOrDefault()?.Value).ToArray()
                        End If

                        If Not item.Descendants("BATCHALLOCATIONS.LIST").Descendants("OPENINGRATE") Is Nothing Then
                            batchRate = item.Descendants("BATCHALLOCATIONS.LIST").
                                Where(Function(batch) batch.Element("GODOWNNAME")?.Value = mcName).
                                Select(Function(x) x.Descendants("OPENINGRATE").FirstOrDefault()?.Value).ToArray()
                        End If

                        If Not item.Descendants("BATCHALLOCATIONS.LIST").Descendants("OPENINGBALANCE") Is Nothing Then
                            batchOP = item.Descendants("BATCHALLOCATIONS.LIST").
                                Where(Function(batch) batch.Element("GODOWNNAME")?.Value = mcName).
                                Select(Function(x) x.Descendants("OPENINGBALANCE").FirstOrDefault()?.Value).ToArray()
                        End If

                        ' Batch serial numbers restart at 1 for each location.
                        For y = 0 To batchNames.Length - 1
                            itemXML = itemXML & "<BatchReference>"
                            itemXML = itemXML & "<SrNo>" & y + 1 & "</SrNo>"
                            itemXML = itemXML & "<BatchNo>" & batchNames(y) & "</BatchNo>"
                            ' When getDateFromString returns "", EXPIRYPERIOD is not a date by
                            ' itself, and GetCorrectExpiryDate combines it with the manufacturing
                            ' date. A parsable expiry is written directly. Otherwise no ExpiryDate
                            ' tag appears.
                            If Not y = batchExpiry.Length Then
                                If getDateFromString(batchExpiry(y)).Equals("") And Not y = batchMFD.Length Then
                                    Dim expiryDate = GetCorrectExpiryDate(batchMFD(y), batchExpiry(y))
                                    itemXML = itemXML & "<ExpiryDate>" & expiryDate & "</ExpiryDate>"
                                ElseIf Not getDateFromString(batchExpiry(y)).Equals("") Then
                                    itemXML += "<ExpiryDate>" & getDateFromString(batchExpiry(y)) & "</ExpiryDate>"
                                End If
                            End If

                            ' A missing MFDON gives Nothing, which equals "" under VB comparison,
                            ' so no MfgDate tag is written for that batch.
                            If Not y = batchMFD.Length And Not batchMFD(y) = "" Then

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                'Bug-18623 : Batches manufacturing date import issue
                                Dim dateVal As String
                                dateVal = getDateFromString(batchMFD(y))

                                ' parseDate is the fallback when getDateFromString yields "". If
                                ' parseDate throws, the message goes to the console and MfgDate is
                                ' written empty.
                                If dateVal.Equals("") And Not batchMFD(y).Equals("") Then
                                    Try
                                        dateVal = parseDate(batchMFD(y))
                                    Catch ex As Exception
                                        Console.WriteLine(ex.Message)
                                    End Try
                                End If

                                itemXML = itemXML & "<MfgDate>" & dateVal & "</MfgDate>"
                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                            End If

                            ' Main and alternate batch quantities are both taken from the batch's
                            ' OPENINGBALANCE text through ExtractStock.
                            If Not y = batchOP.Length Then
                                itemXML = itemXML & "<Qty>" & ExtractStock(batchOP(y), "main") & "</Qty>"
                                itemXML = itemXML & "<QtyAltUnit>" & ExtractStock(batchOP(y), "alt") & "</QtyAltUnit>"
                            End If

                            If Not y = batchRate.Length Then
                                ' The "/unit" suffix is removed from the batch rate, as for the
                                ' item prices.
                                itemXML = itemXML & "<MainUnitPrice>" & batchRate(y).Replace("/" & mainUnit, "") & "</MainUnitPrice>"
                            End If

                            itemXML = itemXML & "</BatchReference>"
                        Next

                        itemXML = itemXML & "</PendingBatches>"
                    End If

                    itemXML = itemXML & "</OPMCStockDetail>"
                Next
                itemXML = itemXML & "</OPStockDetails>"

                ' The quantities have the main unit text removed. The day values come from
                ' GetNoOfDays above and are blank when their period length is absent.
                If hasCriticalLevels Then
                    itemXML = itemXML & "<CriticalLevels>True</CriticalLevels>"
                    itemXML = itemXML & "<MinimumLevel>" & Trim(minOrdQty.Replace(mainUnit, "")) & "</MinimumLevel>"
                    itemXML = itemXML & "<MinimumDays>" & minOrdDays & "</MinimumDays>"
                    itemXML = itemXML & "<ReorderLevel>" & Trim(reorderQty.Replace(mainUnit, "")) & "</ReorderLevel>"
                    itemXML = itemXML & "<ReorderDays>" & reorderDays & "</ReorderDays>"
                End If

                itemXML = itemXML & "<HSNCode>" & itemHSN & "</HSNCode>"
                If Not remarksMsg = "" Then
                    remarksMsg = RemoveJunkChars(remarksMsg, 4)
                    itemXML &= "<Address>"

                    ' Remarks are split at 40 characters after mode 4 cleaning. A 55-character
                    ' text gives 40 characters in Address1 and the remaining 15 in Address2, which
                    ' is not limited further.
                    If remarksMsg.Length > 40 Then
                        itemXML &= "<Address1>" & remarksMsg.Substring(0, 40) & "</Address1>"
                        itemXML &= "<Address2>" & remarksMsg.Substring(40) & "</Address2>"
                    Else
                        itemXML &= "<Address1>" & remarksMsg & "</Address1>"
                    End If

                    itemXML &= "</Address>"
                End If

                ' A central rate is split evenly between the two local rates: "18" gives category
                ' "GST 18%", local rates 9 and 9, and central rate 18.
                If Not Trim(taxRateCentral) = "0" Then
                    'Setting taxRateCentral as taxCategory assuming that item used in GST (service) group - Update on request (03-05-2022)
                    itemXML &= "<TaxCategory>GST " & Trim(taxRateCentral) & "%</TaxCategory>"
                    itemXML &= "<TaxRateLocal>" & Convert.ToDouble(taxRateCentral) / 2 & "</TaxRateLocal>"
                    itemXML &= "<TaxRateLocal1>" & Convert.ToDouble(taxRateCentral) / 2 & "</TaxRateLocal1>"
                    itemXML &= "<TaxRateCentral>" & Convert.ToDouble(taxRateCentral) & "</TaxRateCentral>"
                End If
                ' The category name is the trimmed rate plus "%", e.g. "5" gives "5%", which is
                ' the name checked and created below.
                If Not Trim(taxRateLocal) = "0" Then

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    'Part of the changes for Bug-18667- Item with ZERO % tax rate.
                    'If any dedicated tax category not created in busy; default 
                    'creating that tax category master.
                    If Not FI.MasterNameExist(Trim(taxRateLocal) & "%", TAX_CATEGORY_MAST) Then
                        CreateTaxCategoryMast(Trim(taxRateLocal) & "%", text2Dbl(Trim(taxRateLocal)), p_BusyPath, errMessage)
                    End If
                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

                    itemXML &= "<TaxCategory>" & Trim(taxRateLocal) & "%</TaxCategory>"
                    itemXML &= "<TaxRateLocal>" & Convert.ToDouble(taxRateLocal) & "</TaxRateLocal>"
                End If

                ' Prices and MRP are written even when empty. MasterNotes keeps the full escaped
                ' name, so the source name is kept even when truncation or starring changed Name.
                itemXML &= "<MRP>" & mrpRate & "</MRP>"
                itemXML &= "<PurchasePrice>" & purchasePrice & "</PurchasePrice>"
                itemXML &= "<SalePrice>" & salesPrice & "</SalePrice>"
                itemXML &= "<MasterNotes>" & itemName & "</MasterNotes>"
                itemXML = itemXML & "</Item>" 'Final tag close

                ' errMessage is cleared so a BOM or tax-category message does not carry into this
                ' save's result.
                itemXML = RemoveJunkChars(itemXML, 6)
                errMessage = ""

                ' A failed item save is prefixed with the full name, appended to p_ErrStr and
                ' logged, and the loop moves on to the next item.
                If Not CBool(FI.SaveMasterFromXML(ITEM_MAST, itemXML, errMessage)) Then
                    errMessage = "Item Name :  " & itemName & " - " & errMessage
                    p_ErrStr = p_ErrStr & errMessage
                    LogError(p_BusyPath, errMessage)
                End If
            Next
        Catch ex As Exception
            ' Any exception ends the whole import. It is added to the messages gathered from
            ' earlier items.
            p_ErrStr &= "Error: " & ex.Message
        End Try
    End Sub
End Module
