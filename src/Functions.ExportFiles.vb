' Reads an XML export file line by line and cuts out each master or voucher element by matching
' the text of its opening and closing tags. Each element, or each batch of 500 vouchers wrapped in
' a fixed envelope, is handed to an import routine along with p_BusyPath. Progress is shown on the
' caller's ProgressBar and Label, and the message loop is pumped between steps.
' getTotalMasterCount scans the same file first to get the totals used for progress; it can also
' collect currency names and analyse items or ledgers. The remaining functions clean XML text with
' numbered replacement passes and extract names.
Option Compare Text

Imports System.IO
Imports System.Text

Partial Module Functions

    ''' <summary>
    ''' Each voucher's lines build up in sbFileData and are moved to sbHoldData when its closing tag
    ''' is read. Every 500 vouchers, and once more at end of file, the held text is wrapped in the
    ''' envelope and sent to ImportVouchersTallyToBusy. The ByRef flags and collections carry the
    ''' caller's choices, such as duplicate-voucher decisions, across batches and across calls.
    ''' </summary>
    Public Sub ImportVouchersFromFile(p_FilePath As String, p_BusyPath As String, p_VchTypeCol As Collection, p_ChangedAccNamesCol As Collection, p_ChangedItemNamesCol As Collection, ByRef p_ErrStr As String, ByRef p_PB1 As ProgressBar, ByRef p_Status As Label, ByRef p_DupVchKeyCol As Collection, ByRef p_AppToAllVch As Boolean, ByRef p_UserChoiceForDupVch As String, ByRef p_bscol As Collection, ByRef p_salePurRetEnabled As Boolean, ByRef p_accVchModeWarningGiven As Boolean, ByRef accVchSeriesCodeCol As Collection, ByRef p_salePurchaseOrderWarningGiven As boolean, p_mastersChecked As Boolean)
        Try
            Dim sbFileData As New StringBuilder
            Dim sbHoldData As New StringBuilder
            Dim bVchStarted As Boolean = False
            Dim i As Integer = 0
            Dim RowNum As Integer = 0
            Dim TotalVchRows As Long = 0
            Dim bFirstVchOnly As Boolean = False

            p_Status.Text = "Fetching Voucher details"

            Application.DoEvents()
            ' This reads the whole file once before importing, and its count is the denominator
            ' for progress. It leaves the bar at 100, so the bar is reset afterwards.
            TotalVchRows = getTotalMasterCount(p_FilePath, "Voucher", p_PB1, p_Status, p_ErrStr)
            p_PB1.Value = 0

            ' Each batch goes out as a self-contained document, with the voucher elements placed
            ' between these two strings.
            Dim strEnvelopeStart As String = "<ENVELOPE><BODY><EXPORTDATA><REQUESTDATA><TALLYMESSAGE>"
            Dim strEnvelopeEnd As String = "</TALLYMESSAGE></REQUESTDATA></EXPORTDATA></BODY></ENVELOPE>"


            Using sr As New StreamReader(p_FilePath)
                Dim line As String = sr.ReadLine
                Do While Not line Is Nothing
                    ' Contains is a case-sensitive substring test, so tags such as VOUCHERTYPENAME
                    ' also set the flag. Inside a voucher the flag is already set.
                    If line.Contains("<VOUCHER") Then
                        bVchStarted = True
                    End If
                    ' A line that also opens the next voucher gives this one only its text up to
                    ' the closing tag.
                    If bVchStarted Then sbFileData.AppendLine(UpToClosingTag(line, "</VOUCHER>"))

                    ' A line holding both a closing tag and "<VOUCHER" is either two vouchers
                    ' meeting on one line or a whole voucher on one line. The remainder is handled
                    ' after the finished voucher has been moved to the hold buffer.
                    If line.Contains("</VOUCHER>") Then
                        bVchStarted = False
                        If line.Contains("<VOUCHER") Then
                            bFirstVchOnly = True
                        End If
                        ' RowNum counts vouchers across the whole run for the status text. i
                        ' counts only the current batch and goes back to zero after each send.
                        RowNum += 1
                        i += 1

                        sbHoldData.Append(sbFileData.ToString)
                        sbFileData.Clear()

                        If bFirstVchOnly Then
                            bFirstVchOnly = False

                            'Remove the first voucher and keep the subsequent ones
                            line = line.Substring(line.IndexOf(("</VOUCHER>")))
                            ' Example: the line "x</VOUCHER><VOUCHER VCHTYPE=...>" becomes
                            ' "</VOUCHER><VOUCHER VCHTYPE=...>" after Substring. Replace then
                            ' removes every "</VOUCHER>", which leaves "<VOUCHER VCHTYPE=...>" as
                            ' the first line of the next voucher.
                            line = line.Replace("</VOUCHER>", "")
                            sbFileData.AppendLine(line)
                            ' For a voucher written wholly on one line, the remainder is empty, so
                            ' a blank line is added and capture stays off.
                            bVchStarted = line.Contains("<VOUCHER")
                        End If

                        If i >= 500 Then
                            ' Example: 1000 of 4000 vouchers gives (1000 / 4000) * 100 = 25. The
                            ' Double result is converted to the bar's Integer Value.
                            p_PB1.Value = (RowNum / TotalVchRows) * 100
                            p_Status.Text = "Importing Vouchers (" & RowNum & " of " & TotalVchRows & ")"

                            Application.DoEvents()
                            Try
                                ' If a batch fails, its message is appended and the Finally block
                                ' still empties the hold buffer and resets i. The failed batch is
                                ' dropped and scanning continues with the next voucher.
                                ImportVouchersTallyToBusy(strEnvelopeStart + sbHoldData.ToString + strEnvelopeEnd, p_BusyPath, p_VchTypeCol, p_ChangedAccNamesCol, p_ChangedItemNamesCol, p_ErrStr, p_PB1, p_DupVchKeyCol, p_AppToAllVch, p_UserChoiceForDupVch, p_bscol, p_salePurRetEnabled, p_accVchModeWarningGiven, accVchSeriesCodeCol, p_salePurchaseOrderWarningGiven, p_mastersChecked)
                            Catch ex As Exception
                                p_ErrStr += $"Error processing voucher batch ending at {RowNum}: {ex.Message}{Environment.NewLine}"
                            Finally
                                sbHoldData.clear()
                                i = 0
                            End Try
                        End If
                    End If
                    line = sr.ReadLine
                Loop
                ' The remainder is fewer than 500 vouchers, or every voucher if the file holds
                ' fewer than 500. Nothing is sent when the buffer is empty.
                If sbHoldData.Length > 0 Then
                    Try
                        Try
                            p_PB1.Value = (RowNum / TotalVchRows) * 100
                            p_Status.Text = "Importing Vouchers (" & RowNum & " of " & TotalVchRows & ")"

                            Application.DoEvents()
                            ImportVouchersTallyToBusy(strEnvelopeStart + sbHoldData.ToString + strEnvelopeEnd, p_BusyPath, p_VchTypeCol, p_ChangedAccNamesCol, p_ChangedItemNamesCol, p_ErrStr, p_PB1, p_DupVchKeyCol, p_AppToAllVch, p_UserChoiceForDupVch, p_bscol, p_salePurRetEnabled, p_accVchModeWarningGiven, accVchSeriesCodeCol, p_salePurchaseOrderWarningGiven, p_mastersChecked)
                        Catch ex As Exception
                            p_ErrStr += $"Error processing final voucher batch: {ex.Message}{Environment.NewLine}"
                        End Try
                    Finally
                        sbHoldData.Clear()
                    End Try
                End If
            End Using

        Catch ex As Exception
            ' Assigning here replaces any per-batch messages already gathered in p_ErrStr.
            p_ErrStr = $"Error: {ex.Message}"

        End Try

    End Sub

    ''' <summary>
    ''' Unlike vouchers, each master is imported as soon as its closing tag is read, with one call
    ''' per master. typeOfMaster chooses both the tag pair and the routine. Comp settings are read
    ''' once. The warning flags, itemsCol and ledgersCol live for the whole run and go to every
    ''' call, so state those routines keep lasts across all masters in the file.
    ''' </summary>
    Public Sub ImportMastersFromFile(p_FilePath As String, p_BusyPath As String, ByRef p_ErrStr As String, ByRef p_PB1 As ProgressBar, ByRef p_Status As Label, typeOfMaster As String, Optional useMultiCurrency As Boolean = False, Optional accMapGrp As Collection = Nothing)
        Try
            Dim sbFileData As New StringBuilder
            Dim bMastStarted As Boolean = False
            Dim bBatchByBatchImport As Boolean = Comp.BatchByBatch
            Dim bCreditLimit As Boolean = Comp.CreditLimits
            Dim bMultiItemAliasWarningGiven = False
            Dim itemsCol As New Collection
            Dim ledgersCol = New Collection
            Dim bAltUnitWarningGiven As Boolean
            Dim bMultiLedgerAliasWarningGiven As Boolean
            Dim i As Integer = 0
            Dim RowNum As Integer = 0
            Dim TotalMastRows As Integer = 0
            Dim bFirstMastOnly As Boolean = False
            Dim bBatchWarningGiven As Boolean = False
            Dim bCreditLimitWarningGiven As Boolean = False

            p_Status.Text = "Fetching " & typeOfMaster & " details"
            Application.DoEvents()

            TotalMastRows = getTotalMasterCount(p_FilePath, typeOfMaster, p_PB1, p_Status, p_ErrStr)
            p_PB1.Value = 0

            Dim strOpenTag As String = ""
            Dim strCloseTag As String = ""

            Using sr As New StreamReader(p_FilePath)
                Dim line As String = sr.ReadLine
                Do While Not line Is Nothing
                    ' String.Equals is ordinal and case-sensitive even under Option Compare Text,
                    ' so the type must be spelled exactly as shown. With any other value both tags
                    ' stay empty. Contains("") is True, so every line then counts as a master, and
                    ' no import branch runs.
                    If typeOfMaster.Equals("Item") Then
                        strOpenTag = "<STOCKITEM"
                        strCloseTag = "</STOCKITEM>"
                    ElseIf typeOfMaster.Equals("Unit") Then
                        strOpenTag = "<UNIT"
                        strCloseTag = "</UNIT>"

                    ElseIf typeOfMaster.Equals("Material Center") Then
                        strOpenTag = "<GODOWN"
                        strCloseTag = "</GODOWN>"
                    ElseIf typeOfMaster.Equals("Account") Then
                        strOpenTag = "<LEDGER"
                        strCloseTag = "</LEDGER>"
                    ElseIf typeOfMaster.Equals("Currency") Then
                        strOpenTag = "<CURRENCY"
                        strCloseTag = "</CURRENCY>"
                    End If

                    If line.Contains(strOpenTag) Then
                        bMastStarted = True
                    End If
                    ' Only the text up to the closing tag is stored; the rest of a shared line is
                    ' added in the Finally block.
                    If bMastStarted Then sbFileData.AppendLine(UpToClosingTag(line, strCloseTag))

                    If line.Contains(strCloseTag) Then
                        bMastStarted = False
                        If line.Contains(strOpenTag) Then
                            bFirstMastOnly = True
                        End If
                        RowNum += 1
                        Try
                            ' The <> "" test skips an empty buffer, as when a closing tag is met
                            ' with nothing collected.
                            If typeOfMaster.Equals("Item") And sbFileData.ToString <> "" Then
                                p_PB1.Value = (RowNum / TotalMastRows) * 100
                                p_Status.Text = "Importing Item Masters(" & RowNum & " of " & TotalMastRows & ")"

                                Application.DoEvents()
                                ImportItemsTallyToBusy(sbFileData.ToString, p_BusyPath, p_ErrStr, bBatchWarningGiven, bBatchByBatchImport, itemsCol, bMultiItemAliasWarningGiven, bAltUnitWarningGiven)
                            ElseIf typeOfMaster.Equals("Unit") And sbFileData.ToString <> "" Then
                                p_PB1.Value = (RowNum / TotalMastRows) * 100
                                p_Status.Text = "Importing Unit Masters(" & RowNum & " of " & TotalMastRows & ")"

                                Application.DoEvents()
                                ImportUnitMasterTallyToBusy(sbFileData.ToString, p_BusyPath, p_ErrStr)
                            ElseIf typeOfMaster.Equals("Material Center") And sbFileData.ToString <> "" Then
                                p_PB1.Value = (RowNum / TotalMastRows) * 100
                                p_Status.Text = "Importing Material Centers(" & RowNum & " of " & TotalMastRows & ")"

                                Application.DoEvents()
                                ImportMaterialCentreTallyToBusy(sbFileData.ToString, p_BusyPath, p_ErrStr)
                            ElseIf typeOfMaster.Equals("Account") And sbFileData.ToString <> "" Then
                                p_PB1.Value = (RowNum / TotalMastRows) * 100
                                p_Status.Text = "Importing Account Masters(" & RowNum & " of " & TotalMastRows & ")"

                                Application.DoEvents()
                                ImportLedgersTallyToBusy(sbFileData.ToString, p_BusyPath, accMapGrp, p_ErrStr, useMultiCurrency, bCreditLimit, bCreditLimitWarningGiven, ledgersCol, bMultiLedgerAliasWarningGiven)
                            ElseIf typeOfMaster.Equals("Currency") And sbFileData.ToString <> "" Then
                                p_PB1.Value = (RowNum / TotalMastRows) * 100
                                p_Status.Text = "Importing Currency Masters(" & RowNum & " of " & TotalMastRows & ")"
                                Application.DoEvents()

                                ImportCurrencyTallyToBusy(sbFileData.ToString, p_BusyPath, p_ErrStr)
                            End If

                        Catch ex As Exception
                            p_ErrStr += "Error processing " & typeOfMaster & $": {ex.Message}{Environment.NewLine}"
                        Finally
                            ' The buffer is cleared whether the import succeeded or failed. It is
                            ' then seeded with the rest of a shared line so the next master starts
                            ' with its own opening tag. This has to happen after the import,
                            ' because until then the buffer holds the current master.
                            sbFileData.Clear()
                            If bFirstMastOnly Then
                                bFirstMastOnly = False

                                'Remove the first master and keep the subsequent ones
                                line = line.Substring(line.IndexOf((strCloseTag)))
                                line = line.Replace(strCloseTag, "")
                                sbFileData.AppendLine(line)
                                bMastStarted = line.Contains(strOpenTag)
                            End If
                        End Try
                    End If
                    line = sr.ReadLine
                Loop
            End Using
        Catch ex As Exception
            ' As in the voucher import, this replaces rather than appends to the collected
            ' messages.
            p_ErrStr = $"Error: {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Counts elements of the given type as closing tags met while inside an element. With
    ''' analyzeItem it also checks each item or ledger, and with p_CurrencyNames it collects
    ''' currency names. Any exception ends the function without a Return, so the caller gets 0.
    ''' </summary>
    Public Function getTotalMasterCount(p_filePath As String, typeOfMaster As String, ByRef p_PB1 As ProgressBar, ByRef p_Status As Label, p_errstr As String, Optional analyzeItem As Boolean = False, Optional ByRef canImportItems As Boolean = False, Optional ByRef canImportLedgers As Boolean = False, Optional ByRef p_CurrencyNames As Collection = Nothing) As Long
        Try
            If analyzeItem Then
                If typeOfMaster.Equals("Item") Then
                    p_Status.Text = "Analyzing Item Masters"
                    Application.DoEvents()
                ElseIf typeOfMaster.Equals("Account") Then
                    p_Status.Text = "Analyzing Account Masters"
                    Application.DoEvents()
                End If
            End If
            ' These collections are shared by every analysis call in one scan, so each check sees
            ' the masters seen before it.
            Dim existingItemsCol As New Collection
            Dim existingLedgersCol As New Collection

            ' Progress moves only from 50 before the scan to 100 after it; nothing updates it per
            ' line.
            p_PB1.Value = 50
            Application.DoEvents()

            Dim TotalMastRows As Long = 0
            Dim bMastStarted As Boolean = False
            Dim strOpenTag As String = ""
            Dim strCloseTag As String = ""
            Dim bFirstMastOnly As Boolean = False
            Dim sbCurrency As New StringBuilder

            Using sr As New StreamReader(p_filePath)
                Dim line As String = sr.ReadLine
                Dim sbItemData As New System.Text.StringBuilder

                p_PB1.Value = 50

                Do While Not line Is Nothing

                    If typeOfMaster.Equals("Item") Then
                        strOpenTag = "<STOCKITEM"
                        strCloseTag = "</STOCKITEM>"
                    ElseIf typeOfMaster.Equals("Unit") Then
                        strOpenTag = "<UNIT"
                        strCloseTag = "</UNIT>"
                    ElseIf typeOfMaster.Equals("Material Center") Then
                        strOpenTag = "<GODOWN"
                        strCloseTag = "</GODOWN>"
                    ElseIf typeOfMaster.Equals("Account") Then
                        strOpenTag = "<LEDGER"
                        strCloseTag = "</LEDGER>"
                    ElseIf typeOfMaster.Equals("Voucher") Then
                        strOpenTag = "<VOUCHER"
                        strCloseTag = "</VOUCHER>"
                    ElseIf typeOfMaster.Equals("Currency") Then
                        strOpenTag = "<CURRENCY"
                        strCloseTag = "</CURRENCY>"
                    End If

                    If line.Contains(strOpenTag) Then
                        bMastStarted = True
                    End If
                    ' Currency lines are kept only when a names collection is given. Otherwise
                    ' sbCurrency stays empty, the name below is "", and Add is never reached on
                    ' Nothing.
                    If typeOfMaster.Equals("Currency") Then
                        If bMastStarted AndAlso p_CurrencyNames IsNot Nothing Then
                            sbCurrency.AppendLine(line)
                        End If
                    End If
                    If analyzeItem And bMastStarted Then sbItemData.AppendLine(UpToClosingTag(line, strCloseTag))
                    ' Because bMastStarted is required, a closing tag met outside an element is
                    ' not counted.
                    If line.Contains(strCloseTag) And bMastStarted Then
                        bMastStarted = False
                        If line.Contains(strOpenTag) Then
                            bFirstMastOnly = True
                            ' The next element is still open only when the text after the closing
                            ' tag contains the opening tag.
                            bMastStarted = line.Substring(line.IndexOf(strCloseTag)).Contains(strOpenTag)
                        End If

                        TotalMastRows += 1

                        ' For every other type the buffer is empty and the name is "". Keys are
                        ' upper-cased and a duplicate key throws ArgumentException, so "usd"
                        ' followed by "USD" keeps only the first spelling.
                        Dim name As String = GetCurrencyNameFromXml(sbCurrency.ToString()).Trim()
                        If name <> "" Then
                            Try
                                p_CurrencyNames.Add(name, name.Trim().ToUpperInvariant())
                            Catch ex As System.ArgumentException
                                ' Key already exists in the collection; ignore
                            End Try
                        End If

                        sbCurrency.Clear()
                        If analyzeItem Then
                            Try
                                ' Each analysed master overwrites the ByRef flag, so the caller
                                ' sees the result for the last one checked.
                                If typeOfMaster.Equals("Item") And sbItemData.ToString <> "" Then
                                    canImportItems = CanImportItemsTallyToBusy(sbItemData.ToString, p_errstr, existingItemsCol)
                                ElseIf typeOfMaster.Equals("Account") And sbItemData.ToString <> "" Then
                                    canImportLedgers = CanImportTallyLedgers(sbItemData.ToString, p_errstr, existingLedgersCol)
                                End If
                            Catch ex As Exception
                                ' Analysis errors go to the console, not to p_errstr, and counting
                                ' carries on.
                                Console.WriteLine("Error processing " & typeOfMaster & $": {ex.Message}{Environment.NewLine}")
                            Finally
                                sbItemData.Clear()
                                If bFirstMastOnly Then
                                    bFirstMastOnly = False
                                    ' This seeds the buffer with the rest of a shared line,
                                    ' without its closing tag, as the start of the next element.
                                    line = line.Substring(line.IndexOf(strCloseTag)).Replace((strCloseTag), "")
                                    sbItemData.AppendLine(line)
                                End If
                            End Try

                        End If
                    End If
                    line = sr.ReadLine
                Loop
                p_PB1.Value = 100
                Application.DoEvents()
            End Using
            Return TotalMastRows
        Catch ex As Exception
            Console.WriteLine($"Error: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Runs the chosen RemoveJunkChars passes over consecutive 100000-character slices and joins
    ''' the results. Example: a 250000-character string is cut at 0, 100000 and 200000, with lengths
    ''' 100000, 100000 and 50000. An empty string skips the loop and returns "".
    ''' </summary>
    Public Function RemoveJunkCharsInChunks(p_TallyXML As String, ParamArray p_Parts() As Integer) As String
        Dim CHUNK_SIZE As Integer = 100000
        Dim cleanedResult As New StringBuilder()

        ' Default to all parts if none specified
        If p_Parts.Length = 0 Then
            p_Parts = {1, 2, 3}
        End If

        For chunkStart As Integer = 0 To p_TallyXML.Length - 1 Step CHUNK_SIZE
            Dim chunkSize As Integer = Math.Min(CHUNK_SIZE, p_TallyXML.Length - chunkStart)
            Dim chunk As String = p_TallyXML.Substring(chunkStart, chunkSize)

            ' Parts run in the order given, and the order matters: 6 before 4 turns "&amp;" into
            ' "&amp;amp;" and then into "Andamp;".
            For Each part In p_Parts
                chunk = RemoveJunkChars(chunk, part)
            Next

            cleanedResult.Append(chunk)
        Next

        p_TallyXML = cleanedResult.ToString()
        ' This pass runs over the joined string, so a "UDF:" split across two chunks is still
        ' replaced.
        p_TallyXML = ReplaceStr(p_TallyXML, "UDF:", "UDF-")

        Return p_TallyXML
    End Function

    ''' <summary>
    ''' Each part number is a fixed set of literal, case-sensitive replacements made through
    ''' ReplaceStr. Any number outside 1 to 8 returns the input unchanged.
    ''' </summary>
    Public Function RemoveJunkChars(p_TallyXML As String, p_PartNo As Integer) As String
        If p_PartNo = 1 Then
            ' Quote and carriage-return entities are removed outright, while the other codes
            ' become a space so neighbouring words stay apart.
            p_TallyXML = ReplaceStr(p_TallyXML, "&#4;", " ")
            p_TallyXML = ReplaceStr(p_TallyXML, "&quot;", "")
            p_TallyXML = ReplaceStr(p_TallyXML, "&#13;", "")
        ElseIf p_PartNo = 2 Then
            p_TallyXML = ReplaceStr(p_TallyXML, "&#10;", " ")
            p_TallyXML = ReplaceStr(p_TallyXML, "\u0002", " ")
            p_TallyXML = ReplaceStr(p_TallyXML, vbTab, " ")
        ElseIf p_PartNo = 3 Then
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(0002), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H3), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H5), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H1A), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, "UDF:", "UDF-")
        ElseIf p_PartNo = 4 Then
            ' Example: "A &amp; B" becomes "A And B".
            p_TallyXML = ReplaceStr(p_TallyXML, "&amp;", "And")
        ElseIf p_PartNo = 5 Then
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H1), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H4), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H6), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H7), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H8), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&HB), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&HC), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&HE), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&HF), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H10), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H11), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H12), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H13), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, ChrW(&H14), " ")
        ElseIf p_PartNo = 6 Then
            ' Every ampersand is escaped, including ones that already start an entity: "&lt;"
            ' becomes "&amp;lt;".
            p_TallyXML = ReplaceStr(p_TallyXML, "&", "&amp;")
        ElseIf p_PartNo = 7 Then
            ' Every angle bracket in the text it gets is replaced, markup included.
            p_TallyXML = ReplaceStr(p_TallyXML, "<", "(")
            p_TallyXML = ReplaceStr(p_TallyXML, ">", ")")
        ElseIf p_PartNo = 8 Then
            p_TallyXML = Replace(p_TallyXML, Chr(24), " ")
            p_TallyXML = ReplaceStr(p_TallyXML, Chr(18), " ")
        End If

        Return p_TallyXML
    End Function

    ''' <summary>
    ''' String.Replace matches ordinally. If it throws, as it does for a Nothing payload or a
    ''' Nothing or empty search string, the payload comes back unchanged.
    ''' </summary>
    Public Function ReplaceStr(p_Payload As String, p_FindStr As String, p_ReplaceStr As String) As String
        Try
            Return p_Payload.Replace(p_FindStr, p_ReplaceStr)
        Catch ex As Exception
            Return p_Payload
        End Try
    End Function


    ''' <summary>
    ''' Matches only a bare "&lt;TAG&gt;" with no attributes, ignoring case, and takes its first
    ''' occurrence. Example: "&lt;NAME&gt; USD &lt;/NAME&gt;" with "NAME" gives "USD". Returns "" if
    ''' either tag is missing.
    ''' </summary>
    Private Function ExtractTagValue(p_Xml As String, p_Tag As String) As String
        Dim t As String = "<" & p_Tag & ">"
        Dim idx As Integer = p_Xml.IndexOf(t, StringComparison.OrdinalIgnoreCase)
        If idx < 0 Then Return ""
        idx += t.Length

        ' The closing tag is searched for only after the opening one, so an earlier stray closing
        ' tag is ignored.
        Dim idxEnd As Integer = p_Xml.IndexOf("</" & p_Tag & ">", idx, StringComparison.OrdinalIgnoreCase)
        If idxEnd < 0 Then Return ""

        Return p_Xml.Substring(idx, idxEnd - idx).Trim()
    End Function


    ''' <summary>
    ''' Tries ORIGINALNAME, MAILINGNAME and FORMALNAME in that order, then falls back to a NAME
    ''' attribute. Returns "" when none gives a value.
    ''' </summary>
    Public Function GetCurrencyNameFromXml(p_Xml As String) As String
        Dim nameStr As String = ""
        nameStr = ExtractTagValue(p_Xml, "ORIGINALNAME")
        If nameStr = "" Then
            nameStr = ExtractTagValue(p_Xml, "MAILINGNAME")
        End If
        If nameStr = "" Then
            nameStr = ExtractTagValue(p_Xml, "FORMALNAME")
        End If
        If nameStr = "" Then
            ' Example: in <CURRENCY NAME="USD">, i lands on the U after adding the 6 characters of
            ' NAME=", and j is the next quote, giving "USD". This is a substring test, so a
            ' RESERVEDNAME=" that appears first is matched instead. An empty NAME="" makes j equal
            ' i and yields nothing.
            Dim i As Integer = p_Xml.IndexOf("NAME=""", StringComparison.OrdinalIgnoreCase)
            If i >= 0 Then
                i += 6
                Dim j As Integer = p_Xml.IndexOf(""""c, i)
                If j > i Then
                    nameStr = p_Xml.Substring(i, j - i).Trim()
                End If
            End If
        End If
        Return nameStr
    End Function

    ''' <summary>
    ''' The name is trimmed and upper-cased before testing. "Indian Rupees" matches through RUPEE,
    ''' and "rs." matches the exact form "RS.". A blank name returns False.
    ''' </summary>
    Public Function IsIndianBaseCurrency(p_CurrName As String) As Boolean
        Dim strCur As String = Trim(p_CurrName).ToUpper()
        If strCur = "" Then Return False
        If strCur.Contains("₹") Or
           strCur.Contains("INR") Or strCur.Contains("RUPEE") Then
            Return True
        ElseIf strCur = "RS" Or strCur = "RS." Or strCur = "IND. RUPEES" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks the 1-based Collection and counts every entry for which CompareStr with False returns
    ''' 0. An empty collection gives 0.
    ''' </summary>
    Public Function GetDuplicateCountInCollection(p_Col As Collection, p_Item As String) As Integer
        Dim i As Integer = 0
        Dim ColIndex As Long
        For ColIndex = 1 To p_Col.Count
            If CompareStr(p_Col(ColIndex), p_Item, False) = 0 Then i += 1
        Next
        Return i
    End Function

    ''' <summary>
    ''' The line up to and including its first closing tag, or the whole line when it has none.
    ''' </summary>
    Private Function UpToClosingTag(p_Line As String, p_ClosingTag As String) As String
        Dim intAt As Integer = p_Line.IndexOf(p_ClosingTag)
        ' Example: "a</X><X b" with "</X>" gives intAt = 1 and returns "a</X>".
        Return If(intAt < 0, p_Line, p_Line.Substring(0, intAt + p_ClosingTag.Length))
    End Function

End Module
