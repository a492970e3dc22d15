' Option Compare Text makes every string = and <> in this file case-insensitive, so "T" and "t"
' compare equal. The code turns batch-allocation XML into flat BatchDetails records and reads
' pipe-separated name-mapping text files into Collections of udtChangedNameMap, which
' GetChangedName then searches. It also reports a counter to a web service, seeds two default sale
' types and two default purchase types, and checks ledger XML for names repeated too often.
' CreateSTPT and CanImportTallyLedgers both poll the shared g_StopFlag so a long loop can be
' stopped part-way.
Option Compare Text

Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml

Partial Module Functions

    ''' <summary>
    ''' Builds one BatchDetails fragment for each non-empty BATCHALLOCATIONS.LIST under p_Element,
    ''' with no root element, and returns "" when there are none. Every fragment repeats the voucher
    ''' date, type, code and p_ItemSrNo. p_Element is late-bound, and each batch must have
    ''' BATCHNAME, MFDON, EXPIRYPERIOD, GODOWNNAME and BILLEDQTY children, because .Value on a
    ''' missing one throws and ends the whole call.
    ''' </summary>
    Private Function GetBatchXML(p_Element As Object, p_VchDate As String, p_VchType As Integer,
                                 p_VchCode As Long, p_ItemName As String, p_ItemSrNo As Integer) As String
        Dim intSrNo As Integer = 0
        Dim strBatchXML As String = ""
        Dim ItemCode As String = ""
        ' Descendants searches every depth below p_Element, so allocation lists nested inside
        ' other children are collected as well.
        Dim ListElem = p_Element.Descendants("BATCHALLOCATIONS.LIST")
        For Each subElem In ListElem
            If subElem.value <> "" Then
                ' Only non-empty entries advance intSrNo, so SrNo runs 1, 2, 3 without gaps over the
                ' batches actually written.
                If CompareStr(subElem.Value, "", False) <> 0 Then
                    intSrNo = intSrNo + 1
                    Dim Bname As String = Trim(subElem.Element("BATCHNAME").Value)
                    Dim mfgdate As String = Trim(subElem.Element("MFDON").Value)
                    Dim ExpDate As String = Trim(subElem.Element("EXPIRYPERIOD").Value)
                    Dim BilledQty As Double = 0
                    Dim BilledQtyAlt As Double = 0
                    Dim GodownName As String = Trim(subElem.Element("GODOWNNAME").Value)
                    Dim GodownCode As Long = 0
                    Dim strQtyOrg As String = subElem.Element("BILLEDQTY").Value
                    Dim strQty As String = ""
                    ' BILLEDQTY holds the main and alternate quantities split by "=", so "10 Nos =
                    ' 2 Box" gives arrPart(0) "10 Nos " and arrPart(1) " 2 Box".
                    Dim arrPart() As String = Split(strQtyOrg, "=")
                    If arrPart.Length > 0 Then
                        strQty = Trim(arrPart(0))
                        If strQty = "" Or strQty = "0" Then
                            BilledQty = 0
                        Else
                            ' The number is the text before the first space, so "12.5 Nos" yields
                            ' "12.5", and a bare "12" yields "12".
                            strQty = Trim(Mid(strQty, 1, InStr(strQty & " ", " ")))
                            BilledQty = Convert.ToDouble(strQty)
                        End If
                    End If

                    ' A quantity with no "=" part leaves BilledQtyAlt at 0, and " 2 Box" trims and
                    ' cuts to "2", giving 2.
                    If arrPart.Length > 1 Then
                        strQty = Trim(arrPart(1))
                        If strQty = "" Or strQty = "0" Then
                            BilledQtyAlt = 0
                        Else
                            strQty = Trim(Mid(strQty, 1, InStr(strQty & " ", " ")))
                            BilledQtyAlt = Convert.ToDouble(strQty)
                        End If
                    End If

                    Dim AmtMain As Double = 0
                    Dim AmtAlt As Double = 0
                    ' Only the three free-text values pass through SecurityElement.Escape, so an
                    ' "&" or "<" in a batch name becomes an entity, while p_VchDate and the
                    ' numbers go in as they are.
                    strBatchXML += "<BatchDetails>"
                    strBatchXML += "<Date>" & p_VchDate & "</Date>"
                    strBatchXML += "<VchType>" & p_VchType & "</VchType>"
                    strBatchXML += "<VchCode>" & p_VchCode & "</VchCode>"
                    strBatchXML += "<ItemCode>" & ItemCode & "</ItemCode>"
                    strBatchXML += "<MCCode>" & GodownCode & "</MCCode>"
                    ' intSrNo starts at 0 on each call, so SrNo numbers batches within one item,
                    ' and p_ItemSrNo carries the caller's item position.
                    strBatchXML += "<SrNo>" & intSrNo & "</SrNo>"
                    strBatchXML += "<BatchNo>" & System.Security.SecurityElement.Escape(Bname) & "</BatchNo>"
                    strBatchXML += "<ExpiryDate>" & System.Security.SecurityElement.Escape(ExpDate) & "</ExpiryDate>"
                    strBatchXML += "<Qty>" & BilledQty & "</Qty>"
                    strBatchXML += "<QtyAltUnit>" & BilledQtyAlt & "</QtyAltUnit>"
                    strBatchXML += "<MainUnitPrice>" & AmtMain & "</MainUnitPrice>"
                    strBatchXML += "<AltUnitPrice>" & AmtAlt & "</AltUnitPrice>"
                    strBatchXML += "<ItemSrNo>" & p_ItemSrNo & "</ItemSrNo>"
                    strBatchXML += "<MfgDate>" & System.Security.SecurityElement.Escape(mfgdate) & "</MfgDate>"
                    strBatchXML += "</BatchDetails>"
                End If
            End If
        Next
        Return strBatchXML
    End Function

    ''' <summary>
    ''' Reads a mapping log kept beside the executable and returns a 1-based Collection of
    ''' udtChangedNameMap, or an empty one when the file is absent.
    ''' </summary>
    Public Function GetDupLedgersListFromLog(p_MasterType As Integer) As Collection
        Dim LogFileName As String
        LogFileName = Path.GetDirectoryName(Application.ExecutablePath)
        ' Any master type other than ACC_MAST or ITEM_MAST leaves only the folder path here, which File.Exists
        ' reports as missing, so the result is an empty collection.
        If p_MasterType = ACC_MAST Then
            ' The backslash is added only when the folder path does not already end in one, as a
            ' drive root like "C:\" does.
            LogFileName += IIf(Right(Trim(LogFileName), 1) <> "\", "\", "") & "Tally2BusyDupLedlog.txt"
        ElseIf p_MasterType = ITEM_MAST Then
            LogFileName += IIf(Right(Trim(LogFileName), 1) <> "\", "\", "") & "Tally2BusyDupItemlog.txt"
        End If
        Dim Col As New Collection
        If File.Exists(LogFileName) Then
            Dim FileData As String = File.ReadAllText(LogFileName)
            ' A trailing CR LF produces a final empty element, and InStr returns 0 for it, so the
            ' check below skips it.
            Dim Lines() As String = Split(FileData, vbCrLf)
            For i = 0 To UBound(Lines)
                ' InStr is 1-based, so "Cash|Cash A/c" gives Index 5, TallyName "Cash" and
                ' BusyName "Cash A/c". Mid keeps any later pipes in BusyName. Lines with no pipe
                ' (0) or a leading pipe (1) are skipped.
                Dim Index As Integer = InStr(Lines(i), "|")
                If Index > 1 Then
                    Dim udt As udtChangedNameMap
                    udt.TallyName = Left(Lines(i), Index - 1)
                    udt.BusyName = Mid(Lines(i), Index + 1)
                    Col.Add(udt)
                End If
            Next
        End If
        GetDupLedgersListFromLog = Col
    End Function

    ''' <summary>
    ''' Uses the same line format as GetDupLedgersListFromLog but reads the group map from the
    ''' company folder. IsAccGrpMapDone checks that same file name.
    ''' </summary>
    Public Function GetAccGrpMapFromLog(p_CompFolderPath As String) As Collection
        Dim LogFileName As String
        LogFileName = p_CompFolderPath & IIf(Right(Trim(p_CompFolderPath), 1) <> "\", "\", "") & "Tally2BusyAccGrpMap.txt"
        Dim Col As New Collection
        If File.Exists(LogFileName) Then
            Dim FileData As String = File.ReadAllText(LogFileName)
            Dim Lines() As String = Split(FileData, vbCrLf)
            For i = 0 To UBound(Lines)
                Dim Index As Integer = InStr(Lines(i), "|")
                If Index > 1 Then
                    Dim udt As udtChangedNameMap
                    udt.TallyName = Left(Lines(i), Index - 1)
                    udt.BusyName = Mid(Lines(i), Index + 1)
                    Col.Add(udt)
                End If
            Next
        End If
        GetAccGrpMapFromLog = Col
    End Function

    ''' <summary>
    ''' Returns the BusyName of the first entry whose TallyName CompareStr reports equal, searching
    ''' p_Col in order. Items are read late-bound, so each must expose TallyName and BusyName. A
    ''' matching entry with a blank BusyName counts as no match: with "Cash|" the result is "Cash"
    ''' and p_MapFound is False.
    ''' </summary>
    Private Function GetChangedName(p_Col As Collection, p_TallyName As String, Optional ByRef p_MapFound As Boolean = False) As String
        Dim ChangedName As String = ""
        For i = 1 To p_Col.Count
            If CompareStr(p_TallyName, p_Col(i).TallyName, False) = 0 Then
                ChangedName = Trim(p_Col(i).BusyName)
                p_MapFound = True
                Exit For
            End If
        Next
        If Trim(ChangedName) = "" Then
            ChangedName = Trim(p_TallyName)
            p_MapFound = False
        End If
        Return ChangedName
    End Function

    ''' <summary>
    ''' Sends one GET request with identifying headers and returns True only when the body equals
    ''' "T", which under Option Compare Text includes "t". .Result blocks the calling thread until
    ''' the reply arrives, and any exception, such as a network failure or a rejected header value,
    ''' returns False.
    ''' </summary>
    Public Function UpdateCtrTrackingData(p_AppName As String, p_ModuleName As String, p_ModuleSubName As String,
                                          p_ErrMsg As String,
                                          Optional p_IdentityKey As String = "") As Boolean
        ' **** Correlate With BWS **** - BEGIN
        Dim serviceUrl As String
        Dim httpClient = New HttpClient()
        Try
            ' g_DebugMode chooses the local development endpoint instead of the remote one.
            If g_DebugMode Then
                serviceUrl = "http://localhost:55211/BWSServices.ashx?"
            Else
                serviceUrl = "http://service.example/BWSServices.ashx?"
            End If
            ' The Integer 501 is converted to the header text "501" by implicit conversion.
            httpClient.DefaultRequestHeaders.Add("SC", 501)
            httpClient.DefaultRequestHeaders.Add("AppName", p_AppName)
            httpClient.DefaultRequestHeaders.Add("ModuleName", p_ModuleName)
            httpClient.DefaultRequestHeaders.Add("ModuleSubName", p_ModuleSubName)
            ' The Identity header is sent only for a key that is not blank after trimming.
            If Trim(p_IdentityKey) <> "" Then
                httpClient.DefaultRequestHeaders.Add("Identity", p_IdentityKey)
            End If
            httpClient.DefaultRequestHeaders.Add("DontUpdateBlankIdentityKeyCtr", "Y")
            Dim response = httpClient.GetAsync(serviceUrl).Result
            Dim responseString = response.Content.ReadAsStringAsync().Result
            If responseString = "T" Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        ' **** Correlate With BWS **** - END
    End Function

    ''' <summary>
    ''' Only the file's existence counts, so an empty mapping file still reports the mapping as
    ''' done.
    ''' </summary>
    Public Function IsAccGrpMapDone(p_CompFolderPath As String) As Boolean
        Dim LogFileName As String
        LogFileName = p_CompFolderPath & IIf(Right(Trim(p_CompFolderPath), 1) <> "\", "\", "") & "Tally2BusyAccGrpMap.txt"
        If File.Exists(LogFileName) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Parses the chosen XML and saves each SaleType element, then each PurchaseType element,
    ''' through FI.SaveMasterFromXML, passing that element's own XML text. A failure appends a
    ''' prefixed message to p_ErrStr with no separator, logs it and moves on to the next type.
    ''' Calling GetCompConfig overwrites the shared g_CompConfig.
    ''' </summary>
    Public Sub CreateSTPT(p_BusyPath As String, ByRef p_ErrStr As String,
                          ByRef p_PB1 As ProgressBar, ByRef p_Status As Label)
        Dim strErrMsg As String = ""
        Dim strXML As String =
            "<BusyData><SaleTypes><SaleType><Code>1221</Code><Name>Local-MultiRate Consolidated</Name><tmpStamp>3</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><VATGSTType>1</VATGSTType><SaleAccount>Sales</SaleAccount><ServiceAccName>Sales</ServiceAccName><InputTaxCredit>True</InputTaxCredit><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>1221</tmpCode><tmpSalePurcAccCode>4</tmpSalePurcAccCode><tmpServiceAccCode>4</tmpServiceAccCode><SingleBSForMultiRate>True</SingleBSForMultiRate><MasterType>13</MasterType></SaleType><SaleType><Code>1232</Code><Name>Central-MultiRate Consolidated</Name><tmpStamp>3</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><VATGSTType>1</VATGSTType><SaleAccount>Sales</SaleAccount><ServiceAccName>Sales</ServiceAccName><Type>1</Type><InputTaxCredit>True</InputTaxCredit><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>1232</tmpCode><tmpSalePurcAccCode>4</tmpSalePurcAccCode><tmpServiceAccCode>4</tmpServiceAccCode><SingleBSForMultiRate>True</SingleBSForMultiRate><MasterType>13</MasterType></SaleType></SaleTypes><PurchaseTypes><PurchaseType><Code>1244</Code><Name>Local-MultiRate Consolidated</Name><tmpStamp>2</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><VATGSTType>1</VATGSTType><PurchaseAccount>Purchase</PurchaseAccount><ServiceAccName>Purchase</ServiceAccName><InputTaxCredit>True</InputTaxCredit><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>1244</tmpCode><tmpSalePurcAccCode>5</tmpSalePurcAccCode><tmpServiceAccCode>5</tmpServiceAccCode><SingleBSForMultiRate>True</SingleBSForMultiRate><MasterType>14</MasterType></PurchaseType><PurchaseType><Code>1254</Code><Name>Central-MultiRate Consolidated</Name><tmpStamp>4</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><VATGSTType>1</VATGSTType><PurchaseAccount>Purchase</PurchaseAccount><ServiceAccName>Purchase</ServiceAccName><Type>1</Type><InputTaxCredit>True</InputTaxCredit><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>1254</tmpCode><tmpSalePurcAccCode>5</tmpSalePurcAccCode><tmpServiceAccCode>5</tmpServiceAccCode><SingleBSForMultiRate>True</SingleBSForMultiRate><MasterType>14</MasterType></PurchaseType></PurchaseTypes></BusyData>"
        g_CompConfig = GetCompConfig()
        ' Sri Lanka replaces the whole default set with the VAT variants, so the two sets are
        ' never saved together.
        If g_CompConfig.Country = COUNTRY_SRILANKA Then
            strXML =
            "<BusyData><SaleTypes><SaleType><Code>1175</Code><Name>VAT/MultiRate (R)</Name><tmpStamp>1</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><SaleAccount>Sales</SaleAccount><ServiceAccName>Sales</ServiceAccName><InputTaxCredit>True</InputTaxCredit><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>1175</tmpCode><tmpSalePurcAccCode>4</tmpSalePurcAccCode><tmpServiceAccCode>4</tmpServiceAccCode><MasterType>13</MasterType></SaleType><SaleType><Code>1175</Code><Name>VAT/MultiRate (T)</Name><tmpStamp>2</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><SaleAccount>Sales</SaleAccount><ServiceAccName>Sales</ServiceAccName><Type>1</Type><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>1175</tmpCode><tmpSalePurcAccCode>4</tmpSalePurcAccCode><tmpServiceAccCode>4</tmpServiceAccCode><MasterType>13</MasterType></SaleType></SaleTypes><PurchaseTypes><PurchaseType><Code>40000</Code><Name>VAT/MultiRate (R)</Name><tmpStamp>2</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><PurchaseAccount>Purchase</PurchaseAccount><ServiceAccName>Purchase</ServiceAccName><InputTaxCredit>True</InputTaxCredit><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>40000</tmpCode><tmpSalePurcAccCode>5</tmpSalePurcAccCode><tmpServiceAccCode>5</tmpServiceAccCode><MasterType>14</MasterType></PurchaseType><PurchaseType><Code>40000</Code><Name>VAT/MultiRate (T)</Name><tmpStamp>4</tmpStamp><Taxable>True</Taxable><tmpTaxAppliedThroughBS>True</tmpTaxAppliedThroughBS><tmpMultiTaxThroughBS>True</tmpMultiTaxThroughBS><tmpTaxType>3</tmpTaxType><PurchaseAccount>Purchase</PurchaseAccount><ServiceAccName>Purchase</ServiceAccName><Type>1</Type><PercentOfAmount>100</PercentOfAmount><VRCNum>&lt;&lt; According to 'Taxation Type' &gt;&gt;</VRCNum><tmpCode>40000</tmpCode><tmpSalePurcAccCode>5</tmpSalePurcAccCode><tmpServiceAccCode>5</tmpServiceAccCode><MasterType>14</MasterType></PurchaseType></PurchaseTypes></BusyData>"
        End If

        ' XDocument decodes the &lt; and &gt; entities while parsing, and subElem.ToString
        ' re-encodes them, so the saved XML keeps them escaped.
        Dim XML As XDocument = XDocument.Parse(strXML)
        Dim ListElem = XML.Descendants("SaleType")
        Dim strTypeXML As String = ""
        Dim strName As String
        For Each subElem In ListElem
            ' If the flag is set during the sale loop, it is still set when the purchase loop
            ' starts, so that loop exits the Sub at once and no purchase types are saved.
            If g_StopFlag = True Then
                Exit For
            End If
            ' DoEvents lets the form repaint and handle input between saves, which is how a stop
            ' request can set g_StopFlag while this loop runs.
            Application.DoEvents()
            strName = subElem.Element("Name")?.Value
            strTypeXML = subElem.ToString()
            ' ST_MAST (13) matches the MasterType element in every SaleType, and PT_MAST (14)
            ' below matches every PurchaseType; keep both in step if the XML changes.
            If FI.SaveMasterFromXML(ST_MAST, strTypeXML, strErrMsg) = False Then
                strErrMsg = "ST Name : " & strName & " - " & strErrMsg
                p_ErrStr += strErrMsg
                LogError(p_BusyPath, strErrMsg)
            End If
        Next

        ListElem = XML.Descendants("PurchaseType")
        For Each subElem In ListElem
            If g_StopFlag = True Then Exit Sub
            Application.DoEvents()
            strName = subElem.Element("Name")?.Value
            strTypeXML = subElem.ToString()
            If FI.SaveMasterFromXML(PT_MAST, strTypeXML, strErrMsg) = False Then
                strErrMsg = "PT Name : " & strName & " - " & strErrMsg
                p_ErrStr += strErrMsg
                LogError(p_BusyPath, strErrMsg)
            End If
        Next
    End Sub

    Public Sub XMLTest()
        Dim XDoc = <?xml version="1.0" encoding="iso8859-1"?>
                   <Unit><Name>ASUS LAPTOP FX506HF-HN024W&lt;I5</Name><UQC>KGS</UQC></Unit>

        Dim TText = XDoc.ToString
        Dim a = 10
    End Sub

    ''' <summary>
    ''' Cleans and parses ledger XML and adds each ledger name to ledgersCol. Because ledgersCol is
    ''' ByRef and only grows, counts carry over across calls that pass the same collection. It
    ''' returns False, with a message in p_ErrStr, for the first name that occurred more than 40
    ''' times before, or for any exception.
    ''' </summary>
    Public Function CanImportTallyLedgers(ByRef p_TallyXML As String, ByRef p_ErrStr As String,
                                          ByRef ledgersCol As Collection) As Boolean
        Try
            Dim CanImport As Boolean = True
            ' The three RemoveJunkChars passes run in order 1, 2, 3, before Parse, so
            ' XDocument.Parse only sees the cleaned text.
            p_TallyXML = RemoveJunkChars(p_TallyXML, 1)
            p_TallyXML = RemoveJunkChars(p_TallyXML, 2)
            p_TallyXML = RemoveJunkChars(p_TallyXML, 3)
            Dim XML As XDocument
            XML = XDocument.Parse(p_TallyXML)
            ' After parsing, the caller's ByRef string is replaced by a single space, so the
            ' caller no longer holds the XML text.
            p_TallyXML = " "
            Dim ListElem = XML.Descendants("LEDGER")

            For Each subElem In ListElem
                If g_StopFlag = True Then
                    Exit For
                End If
                ' Only LEDGER elements with more than one child node are checked, so a ledger
                ' holding just a single child or only text is passed over.
                If subElem.Nodes().Count > 1 Then
                    Dim strFName = subElem.Attribute("NAME")?.Value
                    ' Names are cut to ACC_NAME_LEN before counting, so two names that match only
                    ' in their first ACC_NAME_LEN characters count as duplicates.
                    strFName = Left(strFName, ACC_NAME_LEN)
                    ' The count is taken before Add, so the first occurrence gives 0 and the 42nd
                    ' gives 41, which is the first count above 40.
                    Dim CountDupLedger As Integer = GetDuplicateCountInCollection(ledgersCol, strFName)
                    ' PARENT and BILLCREDITPERIOD must both exist, because a missing one throws on
                    ' .Value and the Catch block then returns False.
                    Dim strParent As String = subElem.Element("PARENT").Value
                    Dim strBillCreditPeriod As String = subElem.Element("BILLCREDITPERIOD").Value
                    ledgersCol.Add(strFName)

                    If CountDupLedger > 0 Then
                        If CountDupLedger > 40 Then
                            CanImport = False
                            p_ErrStr = "Duplicate Ledgers more than 40 times not allowed: " & strFName
                            Exit For
                        End If
                        strFName = Left(strFName, Len(strFName) - CountDupLedger) & StrDup(CountDupLedger, "*")
                    End If
                End If
            Next
            Return CanImport
        Catch ex As Exception
            p_ErrStr = "Error: " & ex.Message
            Return False
        End Try
        Return True
    End Function

End Module
