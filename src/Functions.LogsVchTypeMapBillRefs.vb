' Appends duplicate-name and error lines to text logs beside the executable, maps source voucher
' types to target voucher-type codes through a collection of type records, creates bill-sundry
' masters from XML built out of a name, and turns source voucher XML into bill-reference XML and
' inventory-list tag names. GetTallyVchType2BusyVchType returns whatever BusyVchType an entry
' holds, so entries the mapping left unresolved give 0. Option Compare Text makes every = and <>
' string test in this module case-insensitive, including checks such as "New Ref", "(-)" and "IN".
Option Compare Text

Imports System.Deployment.Application
Imports System.Data.Odbc
Imports System.Drawing.Printing
Imports System.IO
Imports System.Reflection
Imports System.Net.Dns
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Net.Mail

Partial Module Functions

    ''' <summary>
    ''' Appends one full-name and changed-name pair per call to a log chosen by p_MasterType in the
    ''' executable's folder, so repeated runs add lines rather than overwrite.
    ''' </summary>
    Public Sub LogDupplicateLedgers(ByVal p_FullName As String, ByVal p_ChangedName As String, ByVal p_MasterType As Integer)
        Dim l_name As String

        l_name = Path.GetDirectoryName(Application.ExecutablePath)
        ' Only account and item masters are given a log file name.
        If p_MasterType = ACC_MAST Then
            ' IIf adds a separator only when the directory does not already end in a backslash, so
            ' the file name never gets a doubled one.
            l_name &= IIf(Right(Trim(l_name), 1) <> "\", "\", "") & "Tally2BusyDupLedlog.txt"
        ElseIf p_MasterType = ITEM_MAST Then
            l_name &= IIf(Right(Trim(l_name), 1) <> "\", "\", "") & "Tally2BusyDupItemlog.txt"
        End If
        Try
            Using writer As New StreamWriter(l_name, True)
                ' One CRLF-ended line per duplicate, as GetDupLedgersListFromLog splits them: the
                ' full name and the changed name joined by "|",
                ' appended to the file.
                writer.Write(p_FullName & "|" & p_ChangedName & vbCrLf)
            End Using
        Catch ex As Exception
            ' Failures go only to the console and are not rethrown, so a failed write does not
            ' stop the caller.
            If p_MasterType = ACC_MAST Then
                Console.WriteLine("Error logging Dupplicate Ledger: " & ex.Message)
            ElseIf p_MasterType = ITEM_MAST Then
                Console.WriteLine("Error logging Dupplicate Item: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to a fixed error log beside the executable; write failures are
    ''' reported on the console and not rethrown.
    ''' </summary>
    Public Sub LogError(ByVal p_BusyPath As String, ByVal ErrMsg As String)
        Dim logFileName As String

        ' Get the current executable's path
        logFileName = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
        logFileName += IIf(Right(Trim(logFileName), 1) <> "\", "\", "") & "Tally2BusyErrorlog.txt"

        Try
            ' Open the file for appending
            Using writer As New StreamWriter(logFileName, True)

                ' Write the error message to the file with a timestamp
                writer.WriteLine($"{DateTime.Now}: {ErrMsg}")
            End Using
        Catch ex As Exception
            ' Handle any errors that might occur while logging
            Console.WriteLine($"Error logging error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Fills BusyVchType in place on entries that still hold 0, in two passes: first from each
    ''' entry's reserved name, then from the root of its parent chain.
    ''' </summary>
    Private Sub MapTally2BusyVchType(ByRef p_Col As Collection)
        Dim ctr As Integer
        Dim l_udtVchType As udtVchType

        'first map all custom voucher types (which are alterd name of a system voucher type)
        For ctr = p_Col.Count To 1 Step -1
            ' Counting down keeps positions below ctr stable when an entry is removed and re-added
            ' at the end, so each original entry is visited once.
            l_udtVchType = p_Col.Item(ctr)
            If l_udtVchType.BusyVchType = 0 And l_udtVchType.ReservedName <> "" Then
                l_udtVchType.BusyVchType = FullName2VchType(l_udtVchType.ReservedName)
                ' The entry is removed even when its reserved name maps to 0; only a nonzero
                ' result is added back, so such entries leave the collection.
                p_Col.Remove(ctr)
                If l_udtVchType.BusyVchType <> 0 Then
                    p_Col.Add(l_udtVchType)
                End If
            End If
        Next

        'then map child voucher types which are not alerted (i.e child of a custom voucher type)
        For ctr = p_Col.Count To 1 Step -1
            ' Item returns Object, so these property reads are late-bound; an entry whose parent
            ' chain yields 0 stays unchanged at its position.
            If p_Col.Item(ctr).BusyVchType = 0 Then
                l_udtVchType = p_Col.Item(ctr)
                l_udtVchType.BusyVchType = GetRootVchType(p_Col, p_Col.Item(ctr).ParentName)
                If l_udtVchType.BusyVchType <> 0 Then
                    p_Col.Remove(ctr)
                    p_Col.Add(l_udtVchType)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks up the parent chain: it looks for entries whose TallyVchType equals p_ParentName,
    ''' recurses on that entry's parent when it names another one, and returns the BusyVchType of a
    ''' self-parented root. For a chain A to B to C where C is its own parent, the call on B
    ''' recurses to C and returns C's code. With no match the result stays 0.
    ''' </summary>
    Private Function GetRootVchType(ByRef p_Col As Collection, ByVal p_ParentName As String) As Integer
        Dim ctr As Integer
        GetRootVchType = 0
        For ctr = p_Col.Count To 1 Step -1
            If p_Col.Item(ctr).TallyVchType = p_ParentName Then
                If p_Col.Item(ctr).TallyVchType <> p_Col.Item(ctr).ParentName Then
                    ' No Exit For follows the recursive call, so a further match at a lower index
                    ' can replace this result.
                    GetRootVchType = GetRootVchType(p_Col, p_Col.Item(ctr).ParentName)
                Else
                    GetRootVchType = p_Col.Item(ctr).BusyVchType
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the BusyVchType of the first entry, in collection order, whose TallyVchType matches
    ''' by CompareStr, or 0 when none matches.
    ''' </summary>
    Private Function GetTallyVchType2BusyVchType(ByVal p_VchTypeCol As Collection, ByVal p_TallyVchType As String) As Integer
        Dim lastctr As Integer
        Dim ctr As Integer
        GetTallyVchType2BusyVchType = 0
        lastctr = p_VchTypeCol.Count
        For ctr = 1 To lastctr
            If CompareStr(p_VchTypeCol.Item(ctr).TallyVchType, p_TallyVchType, False) = 0 Then
                GetTallyVchType2BusyVchType = p_VchTypeCol.Item(ctr).BusyVchType
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds a bill-sundry master XML from the name alone, saves it through FI and returns the new
    ''' master's code, or 0 when the save fails.
    ''' </summary>
    Private Function CreateBS(ByVal p_BSName As String) As Long
        Dim l_XML As String = "<BillSundry>"
        Dim l_Type As Integer
        Dim l_Nature As String
        Dim l_PointOfCalc As Integer

        ' Type is 0 for names containing "discount" in any case or ending in "(-)", else 1; "Trade
        ' Discount" gives 0 and "Freight" gives 1.
        If InStr(Trim(p_BSName), "discount", CompareMethod.Text) > 0 Or Right(Trim(p_BSName), 3) = "(-)" Then
            l_Type = 0
        Else
            l_Type = 1
        End If
        ' Nature takes the first match in this order, so a name holding both "CGST" and "SGST"
        ' becomes CGST; the four tax natures use point of calculation 6, Discount and Others use
        ' 2. "Output IGST" gives IGST and 6, "Packing" gives Others and 2.
        If InStr(p_BSName, "CGST", CompareMethod.Text) > 0 Then
            l_Nature = "CGST"
            l_PointOfCalc = 6
        ElseIf InStr(p_BSName, "SGST", CompareMethod.Text) > 0 Then
            l_Nature = "SGST"
            l_PointOfCalc = 6
        ElseIf InStr(p_BSName, "IGST", CompareMethod.Text) > 0 Then
            l_Nature = "IGST"
            l_PointOfCalc = 6
        ElseIf InStr(p_BSName, "VAT", CompareMethod.Text) > 0 Then
            l_Nature = "VAT"
            l_PointOfCalc = 6
        ElseIf InStr(p_BSName, "Discount", CompareMethod.Text) > 0 Then
            l_Nature = "Discount"
            l_PointOfCalc = 2
        Else
            l_Nature = "Others"
            l_PointOfCalc = 2
        End If
        ' The name also fills PrintName and both the sales and purchase account names below.
        l_XML = l_XML & "<Name>" & p_BSName & "</Name>"
        l_XML = l_XML & "<PrintName>" & p_BSName & "</PrintName>"
        l_XML &= "<SubTotalDesc>Total</SubTotalDesc>"
        l_XML &= "<IncludeListAmt>True</IncludeListAmt>"
        l_XML &= "<IncludeDiscAmt1>True</IncludeDiscAmt1>"
        l_XML &= "<IncludeDiscAmt2>True</IncludeDiscAmt2>"
        l_XML &= "<IncludeDiscAmt3>True</IncludeDiscAmt3>"
        l_XML &= "<IncludeDiscAmt4>True</IncludeDiscAmt4>"
        l_XML &= "<IncludeDiscAmt5>True</IncludeDiscAmt5>"
        l_XML &= "<IncludeMarkUpAmt1>True</IncludeMarkUpAmt1>"
        l_XML &= "<IncludeMarkUpAmt2>True</IncludeMarkUpAmt2>"
        l_XML &= "<IncludeMarkUpAmt3>True</IncludeMarkUpAmt3>"
        l_XML &= "<IncludeMarkUpAmt4>True</IncludeMarkUpAmt4>"
        l_XML &= "<IncludeMarkUpAmt5>True</IncludeMarkUpAmt5>"
        l_XML &= "<IncludeTaxAmt>True</IncludeTaxAmt>"
        l_XML &= "<IncludeSTAmt>True</IncludeSTAmt>"
        l_XML &= "<IncludeAddCessAmt>True</IncludeAddCessAmt>"
        l_XML = l_XML & "<BSNature>" & l_Nature & "</BSNature>"
        l_XML &= "<AffectAccountingInSale>True</AffectAccountingInSale>"
        l_XML &= "<AffectAccountingInPurc>True</AffectAccountingInPurc>"
        l_XML &= "<AdjustSaleInPartyAmt>True</AdjustSaleInPartyAmt>"
        l_XML &= "<AdjustPurcInPartyAmt>True</AdjustPurcInPartyAmt>"
        l_XML = l_XML & "<SalesAccName>" & p_BSName & "</SalesAccName>"
        l_XML = l_XML & "<PurcAccName>" & p_BSName & "</PurcAccName>"
        l_XML = l_XML & "<Type>" & l_Type & "</Type>"
        l_XML &= "<AmountBasis>1</AmountBasis>"
        l_XML = l_XML & "<PointOfCalculation>" & l_PointOfCalc & "</PointOfCalculation>"
        l_XML &= "<PercentOfAmount>100</PercentOfAmount>"
        l_XML &= "<NoOfPBS>1</NoOfPBS>"
        l_XML &= "<RoundOffNearestVal>1</RoundOffNearestVal>"
        l_XML &= "</BillSundry>"
        ' This must run once, after all text is appended. Running it twice would turn each
        ' "&amp;" into "&amp;amp;".
        l_XML = ReplaceStr(l_XML, "&", "&amp;")
        Dim l_ErrMsg As String = ""
        ' The same master type, BS_MAST, is used to save and to look up the code. On failure the error
        ' goes to the console and 0 is returned.
        If Not FI.SaveMasterFromXML(BS_MAST, l_XML, l_ErrMsg) Then
            Console.WriteLine(p_BSName & ":" & l_ErrMsg)
            CreateBS = 0
        Else
            CreateBS = FI.MasterName2Code(p_BSName, BS_MAST)
        End If
    End Function

    ''' <summary>
    ''' Turns each non-empty BILLALLOCATIONS.LIST under p_Element, except On Account ones, into a
    ''' BillRefs element and wraps them in one BillDetail for p_MasterName and p_Amt; with nothing
    ''' collected it returns an empty string. p_Element is typed Object, so Descendants and Element
    ''' are resolved late.
    ''' </summary>
    Private Function GetBillRefXML(ByVal p_Element As Object, ByVal p_MasterName As String, ByVal p_Amt As Double, ByVal p_VchDate As String, ByVal p_CurrencyName As String, ByVal p_TallyCurrencyName As String) As String
        Dim ctr As Integer
        Dim BillCreditPeriodTemp As String
        Dim BillCreditPeriod As String
        Dim dtBilldate As Date
        Dim d_Month As Short
        Dim Method As Integer
        '                         <BILLALLOCATIONS.LIST>
        '                            <NAME></NAME>
        '                                    <BILLTYPE>On Account</BILLTYPE> 'Agst Ref, New Ref, On Account, Advance
        '                                    <TDSDEDUCTEEISSP>No</TDSDEDUCTEEISSP>
        '                                    <BILLCREDITPERIOD P="">0 Days</BILLCREDITPERIOD>
        '                                    <AMOUNT>-5000.00</AMOUNT>
        '                                    <BILLFINYEAR></BILLFINYEAR>
        '                                    <SECONDARYMODIFIED>No</SECONDARYMODIFIED>
        '                                    <BANKERSDATE></BANKERSDATE>
        '                            </BILLALLOCATIONS.LIST>
        'Method of Bill Entry '1-New Referance; 2-Agst Referance, 3-Advance
        'Reference number - name of bill, 9 char. max
        'Date when bill raised
        'Date when bill is due for payment
        'Amount for New Bill posting 
        'Amt is passed in allocated mode Differentiate in sale and purchase entry, should be passed in database format
        'Date#BSName#Method#BillRefNo#2-NewRef
        'Date#BSName#Method#BillRefNo#3-Allocated
        GetBillRefXML = ""
        ctr = 0
        For Each l_Node In p_Element.Descendants("BILLALLOCATIONS.LIST")
            If l_Node.value <> "" Then
                'ignore on account
                If CompareStr(l_Node.Element("BILLTYPE").Value, "On Account", False) <> 0 Then
                    ' SrNo counts only the references emitted, starting at 1, so skipped nodes
                    ' leave no gaps.
                    ctr = ctr + 1
                    ' New Ref and Advance both become method 1; every other bill type, such as
                    ' Agst Ref, becomes 2.
                    If Trim(l_Node.Element("BILLTYPE").Value) = "New Ref" Or Trim(l_Node.Element("BILLTYPE").Value) = "Advance" Then
                        Method = 1
                    Else
                        Method = 2
                    End If
                    ' The null-conditional read yields Nothing when P is absent, and Trim of
                    ' Nothing is empty, so that case falls to the voucher-date branch below.
                    BillCreditPeriod = l_Node.Element("BILLCREDITPERIOD").Attribute("P")?.Value
                    ' p_VchDate is read by position: characters 1 to 2 as day, 4 to 5 as month and
                    ' the last four as year, with the month rebuilt as its name before parsing, so
                    ' the separator characters are ignored.
                    d_Month = CInt(Mid(p_VchDate, 4, 2))
                    dtBilldate = Convert.ToDateTime(Left(p_VchDate, 2) & "-" & MonthName(d_Month) & "-" & Right(p_VchDate, 4))
                    If (Trim(BillCreditPeriod) <> "") Then
                        ' Val reads only the leading number, so "30 Days" gives a due date 30 days
                        ' after the bill date, "2 Weeks" gives 14 days and "3 Months" adds three
                        ' calendar months; each result is written as dd-MM-yyyy.
                        If InStr(BillCreditPeriod, "day", CompareMethod.Text) > 0 Then
                            BillCreditPeriodTemp = Replace(BillCreditPeriod, "Days", "")
                            Dim d_Duration As Integer = CInt(Val(BillCreditPeriodTemp))
                            BillCreditPeriod = (DateAdd(DateInterval.Day, d_Duration, dtBilldate)).ToString("dd-MM-yyyy")
                        ElseIf InStr(BillCreditPeriod, "week", CompareMethod.Text) > 0 Then
                            BillCreditPeriodTemp = Replace(BillCreditPeriod, "Weeks", "")
                            Dim d_Duration As Integer = CInt(Val(BillCreditPeriodTemp)) * 7
                            BillCreditPeriod = (DateAdd(DateInterval.Day, d_Duration, dtBilldate)).ToString("dd-MM-yyyy")
                        ElseIf InStr(BillCreditPeriod, "month", CompareMethod.Text) > 0 Then
                            BillCreditPeriod = Replace(BillCreditPeriod, "Months", "")
                            Dim d_Duration As Integer = CInt(Val(BillCreditPeriod))
                            BillCreditPeriod = (DateAdd(DateInterval.Month, d_Duration, dtBilldate)).ToString("dd-MM-yyyy")
                        Else
                            ' Any other period text is parsed as a date itself and reformatted to
                            ' dd-MM-yyyy.
                            BillCreditPeriod = Convert.ToDateTime(BillCreditPeriod).ToString("dd-MM-yyyy")
                        End If
                    Else
                        ' Without a period the due date is the voucher date string exactly as
                        ' passed, not reformatted.
                        BillCreditPeriod = p_VchDate
                    End If
                    GetBillRefXML = GetBillRefXML & "<BillRefs>"
                    GetBillRefXML = GetBillRefXML & "<Method>" & Method & "</Method>"
                    GetBillRefXML = GetBillRefXML & "<SrNo>" & ctr & "</SrNo>"
                    GetBillRefXML = GetBillRefXML & "<RefNo>" & Trim(l_Node.Element("NAME").Value) & "</RefNo>"
                    GetBillRefXML = GetBillRefXML & "<Date>" & p_VchDate & "</Date>"
                    GetBillRefXML = GetBillRefXML & "<DueDate>" & BillCreditPeriod & "</DueDate>"
                    ' With a currency named, the amount text is split on spaces after forcing one
                    ' space after p_TallyCurrencyName. For an amount text such as "-USD100 @ 83 =
                    ' 8300" with "USD", the pieces are "-USD", "100", "@", "83", "=", "8300", so
                    ' Value2 becomes "-100" and Value1 "-8300", the sign taken from the first
                    ' piece.
                    If p_CurrencyName <> "" Then
                        Dim AmtArray() As String = Split(Replace(Replace(Trim(l_Node.Element("AMOUNT").Value), p_TallyCurrencyName, p_TallyCurrencyName & " "), p_TallyCurrencyName & "  ", p_TallyCurrencyName & " "))
                        Dim l_amt As String = ""
                        Dim l_amtFC As String = ""
                        If AmtArray.Length > 1 Then
                            If CompareStr(Left(AmtArray(0), 1), "-", False) = 0 Then
                                l_amtFC &= "-" & AmtArray(1)
                                l_amt &= "-" & AmtArray.Last
                            Else
                                l_amtFC &= AmtArray(1)
                                l_amt &= AmtArray.Last
                            End If
                            GetBillRefXML = GetBillRefXML & "<Value1>" & Trim(l_amt) & "</Value1>"
                            GetBillRefXML = GetBillRefXML & "<Value2>" & Trim(l_amtFC) & "</Value2>"
                        Else
                            ' A single piece means no separate foreign value, so the whole amount
                            ' text goes to Value1.
                            GetBillRefXML = GetBillRefXML & "<Value1>" & Trim(l_Node.Element("AMOUNT").Value) & "</Value1>"
                        End If
                    Else
                        GetBillRefXML = GetBillRefXML & "<Value1>" & Trim(l_Node.Element("AMOUNT").Value) & "</Value1>"
                    End If
                    GetBillRefXML = GetBillRefXML & "</BillRefs>"
                End If
            End If
        Next
        If GetBillRefXML <> "" Then
            ' p_Amt is placed ahead of the references as the master's own Value1 inside the
            ' wrapper.
            GetBillRefXML = "<BillDetail><MasterName1>" & p_MasterName & "</MasterName1><Value1>" & p_Amt & "</Value1>" & GetBillRefXML & "</BillDetail>"
        End If
    End Function

    ''' <summary>
    ''' Returns the first of four inventory list tags whose first occurrence under p_Element has
    ''' non-blank text, or an empty string when none does.
    ''' </summary>
    Private Function GetInventoryTagNameFromXML(ByVal p_Element As XElement) As String
        'inventory entrie list and stat accunting allocation list is used in stat accounting allocations voucher
        'inventory entrie list is used in inventory voucher
        'inventory entire list is used in inventory voucher, 
        GetInventoryTagNameFromXML = ""
        Dim l_Nodes As IEnumerable(Of XElement) = p_Element.Descendants("ALLINVENTORYENTRIES.LIST")
        If l_Nodes.Count > 0 Then
            ' Value on a sequence of elements reads only the first matching element, so later
            ' non-empty lists with the same tag are not considered.
            If Trim(l_Nodes.Value) <> "" Then
                GetInventoryTagNameFromXML = "ALLINVENTORYENTRIES.LIST"
            Else
                GetInventoryTagNameFromXML = ""
            End If
        End If

        ' Each later tag is tried only while nothing has been chosen, which gives the priority
        ' ALLINVENTORYENTRIES, INVENTORYALLOCATIONS, INVENTORYENTRIESIN, then INVENTORYENTRIESOUT.
        If Trim(GetInventoryTagNameFromXML) = "" Then
            l_Nodes = p_Element.Descendants("INVENTORYALLOCATIONS.LIST")
            If l_Nodes.Count > 0 Then
                If Trim(l_Nodes.Value) <> "" Then
                    GetInventoryTagNameFromXML = "INVENTORYALLOCATIONS.LIST"
                Else
                    GetInventoryTagNameFromXML = ""
                End If
            End If
        End If
        If Trim(GetInventoryTagNameFromXML) = "" Then
            l_Nodes = p_Element.Descendants("INVENTORYENTRIESIN.LIST")
            If l_Nodes.Count > 0 Then
                If Trim(l_Nodes.Value) <> "" Then
                    GetInventoryTagNameFromXML = "INVENTORYENTRIESIN.LIST"
                Else
                    GetInventoryTagNameFromXML = ""
                End If
            End If
        End If
        If Trim(GetInventoryTagNameFromXML) = "" Then
            l_Nodes = p_Element.Descendants("INVENTORYENTRIESOUT.LIST")
            If l_Nodes.Count > 0 Then
                If Trim(l_Nodes.Value) <> "" Then
                    GetInventoryTagNameFromXML = "INVENTORYENTRIESOUT.LIST"
                Else
                    GetInventoryTagNameFromXML = ""
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Picks the stock-journal tag for one side: "IN", in any case, checks only the inward list and
    ''' any other value checks the outward list; the tag is returned when its first occurrence has
    ''' non-blank text, else an empty string.
    ''' </summary>
    Private Function GetStockJrnlInventoryTagNameFromXML(ByVal p_element As XElement, ByVal p_InventoryType As String) As String
        'p_InventoryType =IN or OUT
        'we only ckeck INVENTORYENTRIESIN.LIST INVENTORYENTRIESOUT.LIST
        GetStockJrnlInventoryTagNameFromXML = ""
        If p_InventoryType = "IN" Then
            ' No Count check is needed here, because Value on an empty sequence gives Nothing and
            ' Trim turns that into an empty string.
            If Trim(p_element.Descendants("INVENTORYENTRIESIN.LIST").Value) <> "" Then
                GetStockJrnlInventoryTagNameFromXML = "INVENTORYENTRIESIN.LIST"
            Else
                GetStockJrnlInventoryTagNameFromXML = ""
            End If
        Else
            Dim l_Nodes As IEnumerable(Of XElement) = p_element.Descendants("INVENTORYENTRIESOUT.LIST")
            If l_Nodes.Count > 0 Then
                If Trim(l_Nodes.Value) <> "" Then
                    GetStockJrnlInventoryTagNameFromXML = "INVENTORYENTRIESOUT.LIST"
                Else
                    GetStockJrnlInventoryTagNameFromXML = ""
                End If
            End If
        End If
    End Function

End Module
