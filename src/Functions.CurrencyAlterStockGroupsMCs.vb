' Rewrites a company's currency masters in Tally, then imports Tally stock groups and godowns as
' item groups and material centres. Currency normalization fetches every currency block, gives
' unusable symbols a sanitized "_" token, forces prefix placement with a space, and posts each
' block back as an Alter import. It records each token against its mailing name in
' g_CurrencyTokenMap and keeps the details in g_NormalizedCurrencies. ResolveTokenCurrency reads
' that map, so normalization must run first. Forex amount strings are parsed into name, amount,
' rate and base amount, and every import loop stops early when g_StopFlag is set.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Web
Imports System.Drawing.Printing


Partial Module Functions

    ''' <summary>
    ''' Wraps one CURRENCY block in an Import Data envelope for the All Masters report, posts it
    ''' with PostToTally and judges success from the counts in Tally's reply.
    ''' </summary>
    Private Function SendCurrencyAlter(ByVal p_Server As String, ByVal p_Company As String, _
                                       ByVal p_Block As String, ByRef p_ErrStr As String) As Boolean
        Dim v_Block             As String = p_Block
        Dim v_StaticVars        As String = ""
        Dim v_Response          As String = ""
        Dim v_Body              As String = ""
        Dim v_ErrorMatch        As Match
        Dim v_ExceptionMatch    As Match
        Dim v_ErrorCount        As Integer = 0
        Dim v_ExceptionCount    As Integer = 0
        Dim v_LineErrMatch      As Match

        ' A block without an ACTION attribute gets ACTION="Alter" inserted; the replace needs a
        ' space after "<CURRENCY", so "<CURRENCY>" is left unchanged.
        If Not System.Text.RegularExpressions.Regex.IsMatch(v_Block, "^<CURRENCY[^>]*ACTION=") Then
            v_Block = System.Text.RegularExpressions.Regex.Replace( _
                v_Block, "^<CURRENCY ", "<CURRENCY ACTION=""Alter"" ")
        End If

        ' The company name is XML-escaped before it goes into SVCURRENTCOMPANY; a blank company
        ' sends an empty STATICVARIABLES element.
        If Trim$(p_Company) <> "" Then
            v_StaticVars = "<SVCURRENTCOMPANY>" & System.Security.SecurityElement.Escape(p_Company) & "</SVCURRENTCOMPANY>"
        End If
        v_Body = "<ENVELOPE>" & _
                 "<HEADER><TALLYREQUEST>Import Data</TALLYREQUEST></HEADER>" & _
                 "<BODY><IMPORTDATA><REQUESTDESC>" & _
                 "<REPORTNAME>All Masters</REPORTNAME>" & _
                 "<STATICVARIABLES>" & v_StaticVars & "</STATICVARIABLES>" & _
                 "</REQUESTDESC><REQUESTDATA>" & _
                 "<TALLYMESSAGE xmlns:UDF=""TallyUDF"">" & v_Block & "</TALLYMESSAGE>" & _
                 "</REQUESTDATA></IMPORTDATA></BODY></ENVELOPE>"

        v_Response = PostToTally(p_Server, v_Body, p_ErrStr)

        ' An empty reply counts as failure without any parsing, leaving p_ErrStr as PostToTally
        ' set it.
        If v_Response = "" Then
            SendCurrencyAlter = False
            Exit Function
        End If

        ' A missing ERRORS or EXCEPTIONS tag leaves its count at zero, so a reply lacking both
        ' tags counts as success.
        v_ErrorMatch = System.Text.RegularExpressions.Regex.Match(v_Response, _
                       "<ERRORS>(\d+)</ERRORS>")
        If v_ErrorMatch.Success Then v_ErrorCount = CInt(v_ErrorMatch.Groups(1).Value)
        v_ExceptionMatch = System.Text.RegularExpressions.Regex.Match(v_Response, _
                           "<EXCEPTIONS>(\d+)</EXCEPTIONS>")
        If v_ExceptionMatch.Success Then v_ExceptionCount = CInt(v_ExceptionMatch.Groups(1).Value)
        v_LineErrMatch = System.Text.RegularExpressions.Regex.Match(v_Response, _
                         "<LINEERROR>([^<]*)</LINEERROR>")
        ' The first LINEERROR text replaces whatever p_ErrStr held, whether or not the counts are
        ' zero.
        If v_LineErrMatch.Success Then p_ErrStr = v_LineErrMatch.Groups(1).Value

        SendCurrencyAlter = (v_ErrorCount = 0 AndAlso v_ExceptionCount = 0)
    End Function

    ''' <summary>
    ''' Decides from the mailing name alone: "INR Rupee" or "Indian Rupees" give True, as do exactly
    ''' "RS" or "RS."; p_Name plays no part.
    ''' </summary>
    Private Function IsBaseTallyCurrency(ByVal p_MailingName As String, ByVal p_Name As String) As Boolean
        Dim v_Key As String
        v_Key = UCase$(Trim$(p_MailingName))
        If v_Key.Contains("INR") OrElse v_Key.Contains("RUPEE") OrElse v_Key = "RS" OrElse v_Key = "RS." Then
            IsBaseTallyCurrency = True
            Exit Function
        End If
        IsBaseTallyCurrency = False
    End Function

    ''' <summary>
    ''' Maps a currency's formal name, plus an optional alternate name, to a display symbol, or
    ''' returns "" when nothing matches.
    ''' </summary>
    Public Function GetSymbolForFormalName(ByVal p_FormalName As String, _
                                           Optional ByVal p_AltName As String = "") As String
        Dim v_Key As String
        ' Both names are upper-cased and joined by a space, e.g. "us" and "dollar" become "US
        ' DOLLAR", so tokens can match across either part.
        v_Key = (UCase$(Trim$(p_FormalName)) & " " & UCase$(Trim$(p_AltName))).Trim()
        If v_Key = "" Then GetSymbolForFormalName = "" : Exit Function

        ' Checks run in this order and the first hit wins; "AUSTRALIAN DOLLAR" therefore gives
        ' "A$" before the generic DOLLAR test can give "$".
        If CurrKeyHas(v_Key, "INR", "RUPEE", "RS") Then GetSymbolForFormalName = "₹" : Exit Function
        If CurrKeyHas(v_Key, "AUD", "AUSTRALIAN") Then GetSymbolForFormalName = "A$" : Exit Function
        If CurrKeyHas(v_Key, "SGD", "SINGAPORE") Then GetSymbolForFormalName = "S$" : Exit Function
        ' Multi-word tokens such as "US DOLLAR" work because CurrKeyHas matches space-padded
        ' phrases, not single words.
        If CurrKeyHas(v_Key, "USD", "US DOLLAR", "DOLLAR", "U$") Then GetSymbolForFormalName = "$" : Exit Function
        If CurrKeyHas(v_Key, "EUR", "EURO") Then GetSymbolForFormalName = "€" : Exit Function
        If CurrKeyHas(v_Key, "GBP", "POUND", "STERLING") Then GetSymbolForFormalName = "£" : Exit Function
        If CurrKeyHas(v_Key, "JPY", "YEN") Then GetSymbolForFormalName = "¥" : Exit Function
        If CurrKeyHas(v_Key, "SAR", "RIYAL") Then GetSymbolForFormalName = "SAR" : Exit Function
        If CurrKeyHas(v_Key, "AED", "DIRHAM") Then GetSymbolForFormalName = "AED" : Exit Function
        GetSymbolForFormalName = ""
    End Function

    ''' <summary>
    ''' Builds a replacement symbol from the mailing name, e.g. "U.S. $" gives "US" and then "_US".
    ''' </summary>
    Private Function SanitizeCurToken(ByVal p_MailingName As String) As String
        Dim v_Clean As String
        v_Clean = System.Text.RegularExpressions.Regex.Replace( _
                  UCase$(Trim$(p_MailingName)), "[^A-Z0-9]", "")
        ' A name with no ASCII letters or digits still yields the token "_X".
        If v_Clean = "" Then v_Clean = "X"
        SanitizeCurToken = "_" & v_Clean
    End Function

    ''' <summary>
    ''' True when any token appears in p_Keys as a whole space-separated word or phrase; the
    ''' comparison is case-sensitive, so callers upper-case the keys first.
    ''' </summary>
    Private Function CurrKeyHas(ByVal p_Keys As String, ByVal ParamArray p_Tokens() As String) As Boolean
        Dim v_Padded As String
        ' Padding both ends lets first and last words match, while "RS." does not match the token
        ' "RS" because " RS. " lacks " RS ".
        v_Padded = " " & p_Keys & " "
        For Each v_Tok In p_Tokens
            If v_Padded.Contains(" " & v_Tok & " ") Then CurrKeyHas = True : Exit Function
        Next
        CurrKeyHas = False
    End Function

    ''' <summary>
    ''' Returns False if any Alter post fails; blocks for currencies that cannot be identified are
    ''' skipped and listed in a message box instead.
    ''' </summary>
    Public Function NormalizeTallyCurrencies(ByVal p_Server As String, ByVal p_Company As String, ByRef p_ErrStr As String) As Boolean
        Dim v_Blocks        As List(Of String)
        Dim v_Block         As String
        Dim v_Mailing       As String
        Dim v_Orig          As String
        Dim v_Name          As String
        Dim v_IsBase        As Boolean
        Dim v_NeedsRename   As Boolean
        Dim v_MailingEmpty  As Boolean
        Dim v_Info          As TallyCurrencyInfo
        Dim v_Newblock      As String
        Dim v_AlterError    As String
        Dim v_Success       As Boolean = True
        Dim v_BlockedList   As New List(Of String)   ' currencies whose Name and MailingName both arrive as "?" from the Tally gateway

        ' Both shared collections are emptied first, so entries from an earlier company or run
        ' never mix with this one.
        g_CurrencyTokenMap.Clear()
        g_NormalizedCurrencies.Clear()

        v_Blocks = FetchCurrencyBlocks(p_Server, p_Company, p_ErrStr)

        For Each v_Block In v_Blocks
            If g_StopFlag Then Exit For

            v_Mailing = CurTagVal(v_Block, "MAILINGNAME")
            v_Orig = CurTagVal(v_Block, "ORIGINALNAME")
            v_Name = CurAttrName(v_Block)

            v_IsBase = IsBaseTallyCurrency(v_Mailing, v_Name)
            ' A symbol or name that is blank or contains "?" has not survived the gateway, so the
            ' currency must be re-identified through its mailing name.
            v_NeedsRename = (Trim$(v_Orig) = "" OrElse _
                             InStr(v_Orig, "?", CompareMethod.Text) > 0 OrElse _
                             InStr(v_Name, "?", CompareMethod.Text) > 0)
            v_MailingEmpty = (Trim$(v_Mailing) = "" OrElse InStr(v_Mailing, "?", CompareMethod.Text) > 0)

            ' The base currency is left untouched when its symbol is unusable, so no token is
            ' created for it.
            If v_IsBase AndAlso v_NeedsRename Then Continue For
            ' With no usable symbol and no usable mailing name there is nothing to rename to, so
            ' only its GUID is reported to the user.
            If v_NeedsRename AndAlso v_MailingEmpty Then
                v_BlockedList.Add("(GUID " & CurTagVal(v_Block, "GUID") & ")")
                Continue For
            End If

            v_Info = New TallyCurrencyInfo() With { _
                        .Guid = CurTagVal(v_Block, "GUID"), _
                        .Name = v_Name, _
                        .MailingName = v_Mailing, _
                        .OrigSymbol = v_Orig, _
                        .OrigIsSuffix = CurTagVal(v_Block, "ISSUFFIX"), _
                        .OrigHasSpace = CurTagVal(v_Block, "HASSPACE") _
                     }

            v_Newblock = v_Block
            ' The identity is taken from the mailing name when renaming and otherwise kept as the
            ' current name; every sent block is also forced to prefix placement with a space.
            v_Newblock = CurSetIdentity(v_Newblock, If(v_NeedsRename, v_Mailing, v_Name))
            v_Newblock = CurSetTag(v_Newblock, "ISSUFFIX", "No")
            v_Newblock = CurSetTag(v_Newblock, "HASSPACE", "Yes")

            If Not v_IsBase Then
                If v_NeedsRename Then
                    v_Info.Token = SanitizeCurToken(v_Mailing)
                    ' The token is always "_" plus letters and digits, so it equals the mailing
                    ' name only when that name already looks like one, e.g. "_ABC" becomes "_ABCX"
                    ' to stay distinct.
                    If String.Equals(v_Info.Token, UCase$(Trim$(v_Mailing)), StringComparison.OrdinalIgnoreCase) Then _
                        v_Info.Token &= "X"
                    v_Newblock = CurSetTag(v_Newblock, "ORIGINALNAME", v_Info.Token)
                Else
                    v_Info.Token = Trim$(v_Orig)
                End If
            End If

            v_AlterError = ""
            If SendCurrencyAlter(p_Server, p_Company, v_Newblock, v_AlterError) Then
                ' Only currencies whose Alter succeeded enter the map; a blank Token, as left for
                ' the base currency, adds no map entry.
                If Trim$(v_Info.Token) <> "" Then _
                    g_CurrencyTokenMap(UCase$(v_Info.Token)) = Trim$(v_Mailing)
                g_NormalizedCurrencies.Add(v_Info)
            Else
                v_Success = False
                ' Messages accumulate one per line after anything FetchCurrencyBlocks already put
                ' in p_ErrStr.
                p_ErrStr &= "Currency '" & v_Mailing & "' normalize failed: " & _
                            v_AlterError & Environment.NewLine
            End If
        Next

        If v_BlockedList.Count > 0 Then
            MsgBox("Both the Symbol and the Formal Name of the following currency(ies) " & _
                   "are special characters that Tally cannot send over its gateway (they arrive as '?'), " & _
                   "so the utility cannot identify them." & Environment.NewLine & Environment.NewLine & _
                   String.Join(Environment.NewLine, v_BlockedList.ToArray()) & _
                   Environment.NewLine & Environment.NewLine & _
                   "Kindly open Tally and set each currency's Formal Name to plain English text " & _
                   "(for example EUR), then run the import again.", _
                   MsgBoxStyle.Exclamation, "Currency formal name needs manual change")
        End If

        Return v_Success
    End Function

    ''' <summary>
    ''' Finds which mapped token occurs in an amount string and returns that token's mailing name,
    ''' or "" when none occurs or the map is empty.
    ''' </summary>
    Public Function ResolveTokenCurrency(ByVal p_Amount As String, ByRef p_Token As String) As String
        Dim v_Upper As String
        If g_CurrencyTokenMap Is Nothing OrElse g_CurrencyTokenMap.Count = 0 Then _
            Return ""
        If String.IsNullOrEmpty(p_Amount) Then Return ""
        v_Upper = UCase$(p_Amount)
        ' Longer keys are tried first, so with both "_USD" and "_US" mapped, "-_usd100" matches
        ' "_USD", sets p_Token to "_usd" and returns its mailing name.
        For Each v_Key In g_CurrencyTokenMap.Keys.OrderByDescending(Function(k) k.Length)
            Dim v_Idx As Integer = v_Upper.IndexOf(v_Key)
            If v_Idx >= 0 Then
                ' Token is the exact substring from the amount-string
                p_Token = p_Amount.Substring(v_Idx, v_Key.Length)
                Return g_CurrencyTokenMap(v_Key)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Returns True only when a name lies between "/" and "="; the output arguments are zeroed
    ''' first, so a False result leaves them blank.
    ''' </summary>
    Public Function ParseForexAmount(ByVal p_Amount As String, _
                                     ByRef p_ForexName As String, _
                                     ByRef p_ForexAmount As Double, _
                                     ByRef p_Rate As Double, _
                                     ByRef p_BaseAmount As Double) As Boolean
        ' Format reference - typical positive case: "-AED4524@23.46/INR=-105963.2"
        p_ForexName = ""
        p_ForexAmount = 0
        p_Rate = 0
        p_BaseAmount = 0

        If String.IsNullOrEmpty(p_Amount) Then Return False

        Dim v_Str As String = p_Amount.Trim()
        Dim v_SlashIdx As Integer = v_Str.IndexOf("/"c)
        Dim v_EqIdx As Integer = v_Str.IndexOf("="c)
        ' Both "/" and "=" must be present with "/" first; otherwise the string is rejected.
        If v_SlashIdx < 0 OrElse v_EqIdx < 0 OrElse v_EqIdx < v_SlashIdx Then Return False

        p_ForexName = v_Str.Substring(v_SlashIdx + 1, v_EqIdx - v_SlashIdx - 1).Trim()

        ' Split forex-amount and rate by the "@" if present
        Dim v_AtIdx As Integer = v_Str.IndexOf("@"c)
        ' Without "@", the forex amount and rate both stay 0; in the example the segments are
        ' "-AED4524" and "23.46", giving -4524 and 23.46, and the base segment gives -105963.2.
        Dim v_ForexSeg As String = If(v_AtIdx >= 0, v_Str.Substring(0, v_AtIdx), "")
        Dim v_RateSeg As String = If(v_AtIdx >= 0, _
                                     v_Str.Substring(v_AtIdx + 1, v_SlashIdx - v_AtIdx - 1), "")
        Dim v_BaseSeg As String = v_Str.Substring(v_EqIdx + 1)

        p_ForexAmount = FirstSignedNumber(v_ForexSeg)
        p_Rate = FirstSignedNumber(v_RateSeg)
        p_BaseAmount = FirstSignedNumber(v_BaseSeg)

        Return p_ForexName <> ""
    End Function

    ''' <summary>
    ''' Returns the first number in a segment, signed by whether the segment itself starts with "-",
    ''' or 0 when there is no digit.
    ''' </summary>
    Private Function FirstSignedNumber(ByVal p_Seg As String) As Double
        Dim v_NeedsNegative As Boolean
        Dim v_Match As Match
        Dim v_Mag As Double

        If String.IsNullOrEmpty(p_Seg) Then Return 0
        ' The sign comes from the segment's leading character, not from the digits, so "-AED4524"
        ' is negative even though letters sit between "-" and 4524.
        v_NeedsNegative = p_Seg.TrimStart().StartsWith("-")
        ' Thousands commas are kept in the match and stripped before conversion, so "AED 4,524.50"
        ' converts from "4524.50".
        v_Match = Regex.Match(p_Seg, "[\d,]+(\.\d+)?")
        If Not v_Match.Success Then Return 0
        v_Mag = text2Dbl(v_Match.Value.Replace(",", ""))
        Return If(v_NeedsNegative, -v_Mag, v_Mag)
    End Function

    ''' <summary>
    ''' Turns each STOCKGROUP node into an ItemGroup document and saves it; when saves fail,
    ''' p_ErrStr ends up holding only the last failure's message.
    ''' </summary>
    Public Sub ImportItemGroupMasterTallyToBusy(ByVal p_TallyXML As String, _
                                           ByRef p_ErrStr As String, _
                                           ByRef p_PB1 As ProgressBar)
        Dim v_ErrorMsg      As String = ""
        Dim v_Nodes         As System.Collections.Generic.IEnumerable(Of XElement)
        Dim v_Count         As Long
        Dim v_Idx           As Long = 0
        Dim v_BusyXml      As String = ""
        Dim v_XmlDoc As XDocument

        ' Parse Tally XML
        v_XmlDoc = XDocument.Parse(p_TallyXML)

        ' Select all STOCKGROUP nodes
        v_Nodes = v_XmlDoc.Descendants("STOCKGROUP")
        v_Count = v_Nodes.LongCount()
        For Each stockGroup In v_Nodes
            If g_StopFlag Then Exit For
            v_Idx = v_Idx + 1
            ' Progress is the share of nodes done, e.g. node 3 of 12 sets 25.
            p_PB1.Value = CInt(v_Idx / v_Count * 100)
            Dim pName As String = stockGroup.Attribute("NAME")?.Value
            ' Every STOCKGROUP must carry a PARENT element, since its Value is read directly; an
            ' empty parent marks a primary group.
            Dim pParent As String = stockGroup.Element("PARENT").Value

            ' Create a new XDocument for the Busy XML-format
            Dim busyDoc = New XDocument(New XElement("ItemGroup", _
                                                       New XElement("Name", pName)))


            If pParent <> "" Then
                busyDoc.Element("ItemGroup").Add(New XElement("PrimaryGroup", False))
                busyDoc.Element("ItemGroup").Add(New XElement("ParentGroupName", pParent))
            Else
                busyDoc.Element("ItemGroup").Add(New XElement("PrimaryGroup", True))
            End If

            v_BusyXml = busyDoc.ToString
            ' LINQ to XML writes the Boolean as "false" or "true" inside PrimaryGroup.
            If FI.SaveMasterFromXML(IGRP_MAST, v_BusyXml, v_ErrorMsg) = False Then
                p_ErrStr = v_ErrorMsg
            End If
        Next
    End Sub


    ''' <summary>
    ''' Turns each GODOWN node into a MaterialCenter record and saves it, collecting failures in
    ''' p_ErrStr and writing each one through LogError under p_BusyPath.
    ''' </summary>
    Public Sub ImportMaterialCentreTallyToBusy(ByVal p_TallyXML As String, ByVal p_BusyPath As String, ByRef p_ErrStr As String)
        Dim v_ErrorMsg      As String = ""
        Dim v_Nodes         As System.Collections.Generic.IEnumerable(Of XElement)
        Dim v_Count         As Long
        Dim v_Idx           As Long = 0
        Dim busyDoc As String

        p_TallyXML = RemoveJunkChars(p_TallyXML, 1)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 2)
        p_TallyXML = RemoveJunkChars(p_TallyXML, 3)

        Dim v_XmlDoc As XDocument = XDocument.Parse(p_TallyXML)
        v_Nodes = v_XmlDoc.Descendants("GODOWN")
        v_Count = v_Nodes.LongCount()
        v_Idx = 0

        ' Multi-godown support is switched on once, before the loop, and only when more than one
        ' godown will be imported.
        If v_Count > 1 Then EnableMultiGodown(v_ErrorMsg)    'one time enable multi Godown, if more than one Godown to import


        For Each MaterialCenter In v_Nodes
            If g_StopFlag Then Exit For
            v_Idx = v_Idx + 1

            ' Lets pending window messages run between saves during a long import.
            Application.DoEvents()
            Dim pName As String = MaterialCenter.Attribute("NAME")?.Value
            Dim pParent As String = MaterialCenter.Element("PARENT").Value

            ' Create the Busy-format [MaterialCentre] XML
            busyDoc = "<MaterialCenter>"
            busyDoc &= "<Name>" & pName & "</Name>"
            busyDoc &= "<PrintName>" & pName & "</PrintName>"
            ' Unlike the item-group import, this XML is built as text, so PrimaryGroup holds "
            ' False " or " True " with spaces.
            If pParent <> "" Then
                busyDoc &= ("<PrimaryGroup> False </PrimaryGroup>")
                busyDoc &= ("<ParentGroup>" & pParent & "</ParentGroup>")
            Else
                busyDoc &= ("<PrimaryGroup> True </PrimaryGroup>")
            End If
            busyDoc &= "</MaterialCenter>"

            ' Only the ampersand is escaped, and only after assembly; the tags contain none, so
            ' just the names and the parent are affected.
            busyDoc = ReplaceStr(busyDoc, "&", "&amp;")

            ' Clearing the message first keeps text from EnableMultiGodown or an earlier save out
            ' of this save's error.
            v_ErrorMsg = ""    'LateBinding
            If FI.SaveMasterFromXML(MC_MAST, busyDoc, v_ErrorMsg) = False Then
                v_ErrorMsg = "MC Name : " & pName & " - " & v_ErrorMsg
                ' Failures are appended with no separator between them.
                p_ErrStr &= v_ErrorMsg
                LogError(p_BusyPath, v_ErrorMsg)
            End If
        Next
    End Sub

End Module
