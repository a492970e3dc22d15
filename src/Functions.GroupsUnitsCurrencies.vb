' Imports Tally master data into Busy. Account groups, units and currencies are each read from a
' Tally XML export after three RemoveJunkChars passes, rebuilt as small Busy XML payloads, and
' saved one record at a time through FI.SaveMasterFromXML. Failures are appended to p_ErrStr and
' logged under the Busy path. The import loops check g_StopFlag before every record, so they can
' stop partway through. The group import also fills m_groupParentCol, a map from group name to
' parent that ResolveRootStandardGroup walks later. The fetch helpers post a request to a Tally
' server over HTTP, split the reply into raw CURRENCY text blocks, and read or rewrite tags inside
' those blocks with regexes.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Partial Module Functions

    ''' <summary>
    ''' Saves each qualifying GROUP element as a Busy account group, mapping names through
    ''' p_AccGrpMap and updating p_PB1 with a percentage as it goes.
    ''' </summary>
    Public Sub ImportAccountGroupsTallyToBusy(p_TallyXML As String, p_BusyPath As String, p_AccGrpMap As Collection, ByRef p_ErrStr As String, ByRef p_PB1 As ProgressBar)
        Dim l_RetStr = ""

        ' The cleanup passes must run before parsing, because XDocument.Parse throws on text that
        ' is not well-formed XML and nothing here catches that exception.
        p_TallyXML = RemoveJunkChars(p_TallyXML, 1)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 2)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 3)

        Dim xdoc = XDocument.Parse(p_TallyXML)

        Dim groupXmlTags = xdoc.Descendants("GROUP")

        ' When the count is zero the loop body never runs, so the progress division below never
        ' divides by zero.
        Dim totRecords As Long = groupXmlTags.LongCount()
        Dim recdProcessed As Long = 0

        Dim XmlStr As String = ""
        For Each groupXMLnode In groupXmlTags
            If Functions.g_StopFlag = True Then Return

            recdProcessed += 1

            ' For example, record 3 of 12 gives (3 / 12) * 100 = 25.
            p_PB1.Value = (recdProcessed / totRecords) * 100.0

            ' Value is the joined text of all descendants. A node whose text is exactly "0", or
            ' that has fewer than two child elements, is skipped entirely and gets no parent-map
            ' entry either.
            If groupXMLnode.Value <> "0" And groupXMLnode.Elements.Count > 1 Then
                Dim groupName = groupXMLnode.Attribute("NAME")?.Value
                Dim parentGrpName = groupXMLnode.Element("PARENT")?.Value

                'Add account groups including primary, so that these can be looked up later in AccountList
                Dim l_Tbl As String = ""
                If String.IsNullOrEmpty(groupName) = False Then
                    ' The first occurrence of a name wins, so a duplicate GROUP keeps the parent
                    ' that was recorded first. A missing PARENT is stored as "".
                    If CheckItemInColIfExists(m_groupParentCol, groupName, False, l_Tbl) = False Then
                        m_groupParentCol.Add(If(parentGrpName, ""), groupName)
                    End If
                End If

                Dim l_ChangedFlag As Boolean = False
                ' l_ChangedFlag is read after this call to decide whether the group is skipped.
                Dim changedName = GetChangedName(p_AccGrpMap, groupName, l_ChangedFlag) 'if no Change data then same name is returned

                changedName = Left(changedName, GRP_NAME_LEN)

                ' The parent is mapped and truncated the same way as the group name, so the
                ' ParentGroupName sent matches the name under which the parent itself was saved.
                If Trim(parentGrpName) <> "" Then
                    parentGrpName = GetChangedName(p_AccGrpMap, parentGrpName, False)
                    parentGrpName = Left(parentGrpName, GRP_NAME_LEN)
                End If

                ' The parent-map entry above has already been added under the original name, so
                ' mapped groups can still be resolved later even though they are not saved here.
                If l_ChangedFlag = True Then
                    'Do not add subgroup, to be updated back, when changed
                    Continue For
                End If

                Dim xElem As XDocument

                'Create appropriate payload
                If parentGrpName <> "" And CompareStr(parentGrpName, "PRIMARY", False) <> 0 Then
                    xElem = New XDocument(
                    New XElement("AccountGroup",
                        New XElement("Name", changedName),
                        New XElement("PrimaryGroup", False),
                        New XElement("ParentGroupName", parentGrpName)
                    )
                )
                Else
                    xElem = New XDocument(
                    New XElement("AccountGroup",
                        New XElement("Name", changedName),
                        New XElement("PrimaryGroup", True)
                    )
                )
                End If

                XmlStr = xElem.ToString()

                'Save Group master to Busy
                If CBool(FI.SaveMasterFromXML(AGRP_MAST, XmlStr, l_RetStr)) = False Then
                    l_RetStr = "Account Group Name : " & changedName & " - " & l_RetStr
                    p_ErrStr &= l_RetStr
                    LogError(p_BusyPath, l_RetStr)
                End If
            End If
        Next groupXMLnode
    End Sub

    ''' <summary>
    ''' Saves every UNIT element as a Busy unit, using the NAME attribute as both Name and PrintName
    ''' and ORIGINALNAME as UQC. No record is filtered out here.
    ''' </summary>
    Public Sub ImportUnitMasterTallyToBusy(p_TallyXML As String, p_BusyPath As String, ByRef p_ErrStr As String)
        Dim l_RetStr = ""

        p_TallyXML = RemoveJunkChars(p_TallyXML, 1)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 2)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 3)

        Dim xdoc = XDocument.Parse(p_TallyXML)

        Dim UnitTags = xdoc.Descendants("UNIT")

        Dim totRecords As Long = UnitTags.LongCount()
        Dim recdProcessed As Long = 0

        Dim XmlStr As String = ""
        For Each UnitXMLnode In UnitTags
            If Functions.g_StopFlag = True Then Return

            recdProcessed += 1

            ' Lets pending UI messages run between records, which is how g_StopFlag can change
            ' while this loop is running.
            Application.DoEvents()

            Dim unitName = UnitXMLnode.Attribute("NAME")?.Value

            Dim originalName = UnitXMLnode.Element("ORIGINALNAME")?.Value

            ' A missing attribute or element gives Nothing, which XElement writes as an empty
            ' element such as <UQC />.
            Dim xElem = New XDocument(
                            New XElement("Unit",
                                New XElement("Name", unitName),
                                New XElement("PrintName", unitName),
                                New XElement("UQC", originalName)
                            )
                        )

            XmlStr = xElem.ToString()

            'Save Unit master to Busy
            If CBool(FI.SaveMasterFromXML(UNIT_MAST, XmlStr, l_RetStr)) = False Then
                l_RetStr = "Unit Name : " & unitName & " - " & l_RetStr
                p_ErrStr &= l_RetStr
                LogError(p_BusyPath, l_RetStr)
            End If
        Next UnitXMLnode
    End Sub

    ' Walk the Busy parent chain, returning the root standard group name.
    '   Returns "" if the chain cannot be resolved.
    Private Function ResolveRootStandardGroup(directParent As String) As String
        ' Static builds the array once and reuses it on every call.
        Static s_StandardRoots() As String =
            {"Sales Accounts", "Purchase Accounts", "Direct Expenses", "Indirect Expenses"}
        Dim parent As String = Trim(If(directParent, ""))
        Dim i As Integer
        ' The 50-step cap ends the walk if the map contains a cycle. Example: "Transport Exp" maps
        ' to "Indirect Expenses", so the second pass returns "Indirect Expenses" in the casing of
        ' the array.
        For i = 0 To 49
            If parent = "" Then Return ""
            Dim r As String
            For Each r In s_StandardRoots
                If String.Equals(parent, r, StringComparison.OrdinalIgnoreCase) Then Return r
            Next
            Dim grandParent As String = ""
            ' The walk ends with "" when a name has no map entry. A name stored with parent ""
            ' also ends with "" on the next pass.
            If Not CheckItemInColIfExists(m_groupParentCol, parent, False, grandParent) Then Exit For
            parent = Trim(grandParent)
        Next
        Return ""
    End Function

    ' Pick the earliest GSTDETAILS.LIST entry flagged "Specify details here";
    '   failing that, the earliest entry not "As per Company/Group".
    Private Function GetEarliestSpecifiedGstDetail(element As XElement) As XElement
        Dim gstDetailList As List(Of XElement) = element.Elements("GSTDETAILS.LIST").ToList()
        If gstDetailList Is Nothing OrElse gstDetailList.Count = 0 Then Return Nothing

        ' Prefer entries explicitly flagged as "Specify details here"
        Dim specified = gstDetailList _
            .Where(Function(g) Trim(UCase(If(g.Element("SRCOFGSTDETAILS")?.Value, ""))) = "SPECIFY DETAILS HERE") _
            .OrderBy(Function(g) Val(Trim(If(g.Element("APPLICABLEFROM")?.Value, "0")))) _
            .ToList()
        If specified.Count > 0 Then Return specified.First()

        ' Fallback: prefer any entry not tied to "As per Company/Group"
        Dim nonCompanyGroup = gstDetailList _
            .Where(Function(g) Trim(UCase(If(g.Element("SRCOFGSTDETAILS")?.Value, ""))) <> "AS PER COMPANY/GROUP") _
            .OrderBy(Function(g) Val(Trim(If(g.Element("APPLICABLEFROM")?.Value, "0")))) _
            .ToList()
        ' This fallback also accepts entries whose SRCOFGSTDETAILS is missing or empty.
        If nonCompanyGroup.Count > 0 Then Return nonCompanyGroup.First()

        Return Nothing
    End Function

    ' Return the earliest non-empty HSN code from the HSNDETAILS.LIST entries,
    ' preferring those flagged "Specify details here".
    Private Function GetLedgerHsnCode(element As XElement) As String
        Dim HsnDetailList As List(Of XElement) = element.Elements("HSNDETAILS.LIST").ToList()
        If HsnDetailList Is Nothing OrElse HsnDetailList.Count = 0 Then Return ""

        ' Prefer entries explicitly flagged as "Specify details here"
        Dim specified = HsnDetailList _
            .Where(Function(h) Trim(UCase(If(h.Element("SRCOFHSNDETAILS")?.Value, ""))) = "SPECIFY DETAILS HERE" AndAlso Not String.IsNullOrEmpty(Trim(If(h.Element("HSNCODE")?.Value, "")))) _
            .OrderBy(Function(h) Val(Trim(If(h.Element("APPLICABLEFROM")?.Value, "0")))) _
            .ToList()
        If specified.Count > 0 Then
            ' The filter guarantees HSNCODE exists and is non-blank, so Element(...).Value cannot
            ' fail here.
            Return Trim(specified.First().Element("HSNCODE").Value)
        End If

        ' Fallback: any entry with a non-empty HSNCODE
        Dim nonEmpty = HsnDetailList _
            .Where(Function(h) Not String.IsNullOrEmpty(Trim(If(h.Element("HSNCODE")?.Value, "")))) _
            .OrderBy(Function(h) Val(Trim(If(h.Element("APPLICABLEFROM")?.Value, "0")))) _
            .ToList()
        If nonEmpty.Count > 0 Then Return Trim(nonEmpty.First().Element("HSNCODE").Value)

        Return ""
    End Function

    ''' <summary>
    ''' Maps the first letter case-insensitively: "dollar" gives "$", "Euro" gives "€", "Pound"
    ''' gives "£". Any other name returns its first character unchanged, so "Rupee" gives "R".
    ''' </summary>
    Private Function GetCurrencySymbolFromName(p_currName As String) As String
        p_currName = Trim(p_currName)
        If p_currName = "" Then Return ""

        Dim prefix = UCase(Left(p_currName, 1))
        If prefix = "D" Then Return "$"
        If prefix = "E" Then Return "€"
        If prefix = "P" Then Return "£"

        Return Left(p_currName, 1)
    End Function

    ''' <summary>
    ''' Saves each foreign currency from the CURRENCY elements, skipping the base currency,
    ''' USD/GBP/EUR/EURO, and repeated codes.
    ''' </summary>
    Public Sub ImportCurrencyTallyToBusy(p_TallyXML As String, p_BusyPath As String, ByRef p_ErrStr As String)
        Dim l_RetStr = ""

        p_TallyXML = RemoveJunkChars(p_TallyXML, 1)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 2)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 3)

        Dim l_XDoc = XDocument.Parse(p_TallyXML)
        Dim currencyNodes = l_XDoc.Descendants("CURRENCY")

        Dim seenCurrencies As New Collection
        For Each node In currencyNodes
            If Functions.g_StopFlag = True Then Return

            Application.DoEvents()

            Dim name = node.Attribute("NAME")?.Value
            Dim formalName = node.Element("MAILINGNAME")?.Value
            Dim decimalSymbol = node.Element("DECIMALSYMBOL")?.Value
            ' Replacing Nothing with "" lets the Trim, UCase and concatenation below work on plain
            ' strings.
            If name Is Nothing Then name = ""
            If formalName Is Nothing Then formalName = ""
            If decimalSymbol Is Nothing Then decimalSymbol = ""

            If IsBaseTallyCurrency(formalName, name) Then Continue For

            ' The currency code is the trimmed MAILINGNAME, not the NAME attribute.
            Dim curCode = Trim(formalName)

            Select Case UCase(curCode)
                Case "USD", "GBP", "EUR", "EURO"
                    Continue For
            End Select

            Dim symbol = GetSymbolForFormalName(formalName, name)
            If symbol = "" Then symbol = curCode

            ' Duplicates are matched case-insensitively, so "aed" after "AED" is skipped. The
            ' collection is local, so this check applies only within one call.
            If CheckItemInColIfExists(seenCurrencies, UCase(curCode), False, "") Then Continue For
            seenCurrencies.Add(curCode, UCase(curCode))

            Dim xmlStr As String = "<Currency>"
            xmlStr &= "<CurSymbol>" & symbol & "</CurSymbol>"
            xmlStr &= "<CurName>" & curCode & "</CurName>"
            xmlStr &= "<SubCurName>" & decimalSymbol & "</SubCurName>"
            xmlStr &= "<CurConType>1</CurConType>"
            xmlStr &= "<CurCode>" & curCode & "</CurCode>"
            xmlStr &= "<OriginalID>" & symbol & "</OriginalID>"
            xmlStr &= "</Currency>"
            ' The payload is built by plain concatenation and then passed through cleanup mode 6
            ' before saving.
            xmlStr = RemoveJunkChars(xmlStr, 6)

            If CBool(FI.SaveMasterFromXML(CUR_MAST, xmlStr, l_RetStr)) = False Then
                l_RetStr = "Currency Name : " & curCode & " - " & l_RetStr
                p_ErrStr &= l_RetStr
                LogError(p_BusyPath, l_RetStr)
            End If
        Next node
    End Sub

    Public Function PostToTally(p_Server As String, p_Payload As String, ByRef p_ErrStr As String) As String
        Try
            Dim l_Url As String = "http://" & p_Server
            Dim l_Bytes As Byte() = Encoding.UTF8.GetBytes(p_Payload)

            Dim l_Req As HttpWebRequest = DirectCast(WebRequest.Create(l_Url), HttpWebRequest)
            l_Req.Method = "POST"
            l_Req.ContentType = "application/xml"
            l_Req.ContentLength = l_Bytes.Length
            l_Req.Timeout = 600000 '10 mins
            ' Disabling keep-alive closes the connection after each request.
            l_Req.KeepAlive = False

            Using stream = l_Req.GetRequestStream()
                stream.Write(l_Bytes, 0, l_Bytes.Length)
            End Using

            Using l_Resp As WebResponse = l_Req.GetResponse()
                Using l_Ms As New MemoryStream()
                    l_Resp.GetResponseStream().CopyTo(l_Ms)
                    p_ErrStr = ""
                    Return Encoding.UTF8.GetString(l_Ms.ToArray())
                End Using
            End Using
        Catch ex As Exception
            p_ErrStr = ex.Message
            Return ""
        End Try
    End Function

    ' =========================================================================
    '  CURRENCY FETCH
    ' =========================================================================
    Public Function FetchCurrencyBlocks(p_Server As String, p_Company As String, ByRef p_ErrStr As String) As List(Of String)
        ' Requests every Currency master with all fields (FETCH *.*) as an XML export, optionally
        ' for one company. It returns each CURRENCY element as raw text, or an empty list when the
        ' post fails.
        Dim l_List As New List(Of String)
        Dim l_Company As String = ""
        ' Escape turns a company name like "A & B" into "A &amp; B", so the envelope stays
        ' well-formed.
        If Trim(p_Company) <> "" Then l_Company = "<SVCURRENTCOMPANY>" & System.Security.SecurityElement.Escape(p_Company) & "</SVCURRENTCOMPANY>"
        Dim l_Payload As String = "<ENVELOPE><HEADER><VERSION>1</VERSION><TALLYREQUEST>Export</TALLYREQUEST>" &
            "<TYPE>Collection</TYPE><ID>All Masters</ID></HEADER><BODY><DESC>" &
            "<STATICVARIABLES><SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT>" & l_Company & "</STATICVARIABLES>" &
            "<TDL><TDLMESSAGE><COLLECTION NAME=""All Masters"" ISMODIFY=""No"">" &
            "<TYPE>Currency</TYPE><FETCH>*.*</FETCH></COLLECTION></TDLMESSAGE></TDL></DESC></BODY></ENVELOPE>"
        Dim l_Resp As String = PostToTally(p_Server, l_Payload, p_ErrStr)
        If l_Resp = "" Then Return l_List
        ' Singleline lets "." cross newlines, and the lazy ".*?" stops at the first closing tag,
        ' so each match is one currency. The required space after CURRENCY skips tags that have no
        ' attributes.
        For Each l_M As Match In Regex.Matches(l_Resp, "<CURRENCY .*?</CURRENCY>", RegexOptions.Singleline)
            l_List.Add(l_M.Value)
        Next
        Return l_List
    End Function
    Private Function CurTagVal(p_Block As String, p_Tag As String) As String
        ' Matches only the first occurrence of a tag with no attributes and no child elements, and
        ' returns its text as it stands, without decoding entities.
        Dim l_M = Regex.Match(p_Block, "<" & p_Tag & ">([^<]*)</" & p_Tag & ">")
        If l_M.Success Then Return l_M.Groups(1).Value
        Return ""
    End Function
    Private Function CurAttrName(p_Block As String) As String
        ' Matches only when NAME is the first attribute directly after the opening CURRENCY tag.
        Dim l_M = Regex.Match(p_Block, "<CURRENCY NAME=""([^""]*)""")
        If l_M.Success Then Return l_M.Groups(1).Value
        Return ""
    End Function
    Private Function CurSetTag(p_Block As String, p_Tag As String, p_Value As String) As String
        ' Replaces the text of every existing simple p_Tag element. Otherwise it expands a
        ' self-closing <p_Tag/>, and failing that appends a new element before </CURRENCY>.
        If Regex.IsMatch(p_Block, "<" & p_Tag & ">[^<]*</" & p_Tag & ">") Then
            Return Regex.Replace(p_Block, "<" & p_Tag & ">[^<]*</" & p_Tag & ">", "<" & p_Tag & ">" & p_Value & "</" & p_Tag & ">")
        End If
        If p_Block.Contains("<" & p_Tag & "/>") Then Return p_Block.Replace("<" & p_Tag & "/>", "<" & p_Tag & ">" & p_Value & "</" & p_Tag & ">")
        Return p_Block.Replace("</CURRENCY>", "<" & p_Tag & ">" & p_Value & "</" & p_Tag & "></CURRENCY>")
    End Function
    Private Function CurSetIdentity(p_Block As String, p_Name As String) As String
        ' The ^ anchor means the NAME is rewritten only when the block starts with the CURRENCY
        ' tag; otherwise the block comes back unchanged.
        Return Regex.Replace(p_Block, "^<CURRENCY NAME=""[^""]*""", "<CURRENCY NAME=""" & p_Name & """")
    End Function

End Module
