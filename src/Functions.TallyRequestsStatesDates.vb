' Collects helpers that send XML requests to the server at p_TallyServer over HTTP and normalise
' what comes back. GetFullStateName folds state names to one spelling, and parseDate rewrites
' dates in many layouts as dd-MM-yyyy. GetVchTypeListFromTally builds a voucher-type export
' request and sends it through GetTallyResponseAsync. It then cleans the reply with
' RemoveJunkChars, parses it with LINQ to XML and hands the resulting Collection to
' MapTally2BusyVchType. Both HTTP helpers check the shared g_StopFlag first, so once it is set,
' later calls return their failure value without sending anything.
Option Compare Text

Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Tally2Busy.clsCloud
Imports Tally2Busy.clsCompanyDetails
Imports Tally2Busy.clsConfig
Imports Tally2Busy.clsLicInfo
Imports Tally2Busy.clsVchInfo

Partial Module Functions
    ''' <summary>
    ''' Maps free text to one canonical state name by substring tests on the trimmed, lower-cased
    ''' input, so " Tamil Nadu " becomes "Tamilnadu". stateName must not be Nothing, since Trim is
    ''' called on it.
    ''' </summary>
    Function GetFullStateName(stateName As String) As String
        Dim lState As String = LCase(stateName.Trim)

        ' Blank or whitespace-only input becomes "Other State" rather than being passed through.
        If lState.Equals("") Then
            Return "Other State"
        End If

        ' Select Case True idiom: each Case is a Boolean and the first one equal to True is taken,
        ' so the order of the Cases decides overlapping matches.
        Dim ContainString As Boolean = True   '' required for Select Case

        Select Case ContainString
            Case lState.Contains("jammu") : Return "Jammu and Kashmir"
            Case lState.Contains("andhra") : Return "Andhra Pradesh"
            Case lState.Contains("arunachal") : Return "Arunachal Pradesh"
            Case lState.Contains("assam") : Return "Assam"
            Case lState.Contains("bihar") : Return "Bihar"
            Case lState.Contains("chhattisgarh") : Return "Chhattisgarh"
            Case lState.Contains("goa") : Return "Goa"
            Case lState.Contains("gujarat") : Return "Gujarat"
            Case lState.Contains("haryana") : Return "Haryana"
            Case lState.Contains("himachal") : Return "Himachal Pradesh"
            Case lState.Contains("jharkhand") : Return "Jharkhand"
            Case lState.Contains("karnataka") : Return "Karnataka"
            Case lState.Contains("kerala") : Return "Kerala"
            Case lState.Contains("madhya") : Return "Madhya Pradesh"
            Case lState.Contains("maharashtra") : Return "Maharashtra"
            Case lState.Contains("manipur") : Return "Manipur"
            Case lState.Contains("meghalaya") : Return "Meghalaya"
            Case lState.Contains("mizoram") : Return "Mizoram"
            Case lState.Contains("nagaland") : Return "Nagaland"
            Case lState.Contains("odisha") : Return "Odisha"
            Case lState.Contains("punjab") : Return "Punjab"
            Case lState.Contains("rajasthan") : Return "Rajasthan"
            Case lState.Contains("sikkim") : Return "Sikkim"
            Case lState.Contains("tamil") : Return "Tamilnadu"
            Case lState.Contains("telangana") : Return "Telangana"
            Case lState.Contains("tripura") : Return "Tripura"
            Case lState.Contains("uttarakhand") : Return "Uttarakhand"
            ' Must stay after the "uttarakhand" Case, because "uttarakhand" also contains "uttar"
            ' and would otherwise return "Uttar Pradesh".
            Case lState.Contains("uttar") : Return "Uttar Pradesh"
            ' Matches any text containing "west", not only names of Bengal.
            Case lState.Contains("west") : Return "West Bengal"

            Case lState.Contains("andaman") : Return "Andaman and Nicobar Islands"
            Case lState.Contains("chandigarh") : Return "Chandigarh"
            Case lState.Contains("dadra") : Return "Dadra and Nagar Haveli and Daman and Diu"
            Case lState.Contains("delhi") : Return "Delhi"
            Case lState.Contains("lakshadweep") : Return "Lakshadweep"
            Case lState.Contains("puducherry") : Return "Puducherry"
            Case lState.Contains("ladakh") : Return "Ladakh"

            ' Unmatched names are returned unchanged, with their original casing and surrounding
            ' spaces, since stateName rather than lState is returned.
            Case Else
                Return stateName
        End Select

    End Function

    ''' <summary>
    ''' Rewrites a date string as dd-MM-yyyy by trying explicit formats, then a culture-based parse,
    ''' then getDateFromString, and returns "" for blank input or any exception. The blank check
    ''' sits outside the Try, so p_date must not be Nothing.
    ''' </summary>
    Private Function parseDate(p_date As String) As String
        If p_date.Trim().Equals("") Then Return ""

        ' DateTimeStyles.None below rejects leading or trailing whitespace, so trimming here lets
        ' " 5-3-2024 " match "d-M-yyyy".
        p_date = p_date.Trim()
        Try

            ' TryParseExact stops at the first format that fits, so order matters: "03/04/2024"
            ' matches "dd/MM/yyyy" before "MM/dd/yyyy" and becomes 03-04-2024 (day first).
            ' "15032024" fails "yyyyMMdd" (month 20) and then matches "ddMMyyyy", giving
            ' 15-03-2024, while "20240315" is taken by "yyyyMMdd".
            Dim formats() As String = {
                                            "dd-MM-yyyy", "d-M-yyyy", "dd-M-yyyy", "d-MM-yyyy", ' Common format
                                            "dd/MM/yyyy", "d/M/yyyy", "dd/M/yyyy", "d/MM/yyyy", ' Common format
                                            "yyyy-MM-dd", "yyyy/MM/dd", ' ASP format
                                            "dd-MM-yy", "d-M-yy", "dd-M-yy", "d-MM-yy", ' Common format 2-digit year
                                            "dd/MM/yy", "d/M/yy", "dd/M/yy", "d/MM/yy", ' Common format 2-digit year
                                            "dd-MMM-yyyy", "d-MMM-yyyy", "dd-MMM-yy", "d-MMM-yy", ' ASP format
                                            "MMM dd, yyyy", "MMMM dd, yyyy", "MMM d, yyyy", ' US format
                                            "MM/dd/yyyy", "M/d/yyyy", "M/dd/yyyy", "MM/d/yyyy", ' US format
                                            "dd MMM yyyy", "d MMM yyyy", ' ASP format
                                            "yyyyMMdd", "ddMMyyyy", "dMyyyy" ' Compact format
                                        }

            ' Try to parse the date using the specified formats
            Dim [date] As DateTime
            For Each fmt As String In formats
                ' Invariant culture fixes month names for MMM and MMMM to English and gives
                ' two-digit years the invariant calendar's century window, whatever the machine's
                ' regional settings.
                If DateTime.TryParseExact(p_date, fmt, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, [date]) Then
                    ' Return the date in "dd-MM-yyyy" format
                    Return [date].ToString("dd-MM-yyyy")
                End If
            Next

            ' If parsing fails, try the default DateTime.TryParse method
            If DateTime.TryParse(p_date, [date]) Then
                ' Reached only when no listed format matched. TryParse uses the current culture,
                ' so the same text can yield different dates on machines with different regional
                ' settings.
                Return [date].ToString("dd-MM-yyyy")

            End If

            ' Last resort after both parses above fail; its result is returned as is.
            Return getDateFromString(p_date)

        Catch ex As Exception
            ' Errors go only to the console; the caller gets "", the same as for blank input.
            Console.WriteLine(ex.Message)
            Return ""
        End Try


    End Function


    ''' <summary>
    ''' Plain holder of currency fields as public Strings, with no logic or validation; fields not
    ''' set stay Nothing.
    ''' </summary>
    Public Class TallyCurrencyInfo
        Public Guid As String
        Public Name As String
        Public MailingName As String
        Public OrigSymbol As String
        Public OrigIsSuffix As String
        Public OrigHasSpace As String
        Public Token As String

    End Class

    Public Async Function GetTallyResponseToFileAsync(p_TallyServer As String _
                                                    , p_Payload As String, p_ErrStr As String, p_filePath As String) As Task(Of Boolean)

        ' Checked before the delete below, so a stop request leaves any existing output file
        ' untouched.
        If g_StopFlag Then Return False

        Dim lURL As String = "http://" + p_TallyServer

        ' Delete the output file if it exists
        DeleteIfFileExists(p_filePath)

        ' A new HttpClient is created per call and disposed at End Using. The earlier delete means
        ' a non-success status or an exception before the copy leaves no stale file behind.
        Using client As New HttpClient()
            ' Disable caching by adding the "cache-control: no-cache" header
            client.DefaultRequestHeaders.Add("cache-control", "no-cache")

            ' Create the HttpContent object for the POST request
            Dim content As HttpContent = New StringContent(p_Payload, Encoding.UTF8, "application/xml")

            ' Use a timeout for the request (adjust as needed)
            client.Timeout = TimeSpan.FromMinutes(90) ' 90 minutes timeout
            ' A request exceeding the 90-minute timeout throws from PostAsync and, like network
            ' errors, ends in the Catch with False.
            Try
                ' Send the POST request
                Dim response As HttpResponseMessage = Await client.PostAsync(lURL, content)

                ' Check if the response is successful
                If response.IsSuccessStatusCode Then
                    Using responseStream As Stream = Await response.Content.ReadAsStreamAsync()
                        ' FileMode.Create truncates or creates the file, and FileShare.None blocks
                        ' other opens of it until the copy finishes.
                        Using outFile As New FileStream(p_filePath, FileMode.Create, FileAccess.Write, FileShare.None)
                            Await responseStream.CopyToAsync(outFile)
                        End Using
                    End Using
                    p_ErrStr = ""
                    Return True
                Else
                    ' Return the error message
                    p_ErrStr = $"Error: {response.StatusCode} - {response.ReasonPhrase}"
                    Return False
                End If
            Catch ex As Exception
                p_ErrStr = $"Exception: {ex.Message}"
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Sends the same kind of request as GetTallyResponseToFileAsync, but with a 40-minute timeout,
    ''' and returns the body as text after RefineTags. "" stands for the stop flag, a non-success
    ''' status or an exception, which is how GetVchTypeListFromTally detects failure.
    ''' </summary>
    Public Async Function GetTallyResponseAsync(p_TallyServer As String, p_Payload As String, p_ErrStr As String) As Task(Of String)

        If g_StopFlag Then Return ""

        Dim lURL As String = "http://" + p_TallyServer

        Using client As New HttpClient()
            '' Disable caching by adding the "cache-control: no-cache" header
            client.DefaultRequestHeaders.Add("cache-control", "no-cache")

            '' Create the HttpContent object for the POST request
            Dim content As HttpContent = New StringContent(p_Payload, Encoding.UTF8, "application/xml")

            '' Use a timeout for the request (adjust as needed)
            client.Timeout = TimeSpan.FromSeconds(2400) '' 2400 sec/40 minutes

            Try
                '' Send the POST request
                Dim response As HttpResponseMessage = Await client.PostAsync(lURL, content)

                '' Check if the response is successful
                If response.IsSuccessStatusCode Then
                    ' StreamReader decodes the bytes, UTF-8 by default with byte-order-mark
                    ' detection. ReadAsync fills up to 8192 characters per pass, so bytesRead
                    ' holds a character count.
                    Using responseStream As Stream = Await response.Content.ReadAsStreamAsync()
                        Using reader As New StreamReader(responseStream)
                            '' Use a buffer size of 8KB (or adjust as needed)
                            Dim buffer(8192 - 1) As Char
                            Dim responseBuilder As New StringBuilder()
                            Dim bytesRead As Integer

                            ' ReadAsync returns 0 only at end of stream, which ends the loop after
                            ' the last chunk has been appended.
                            Do
                                '' Read the data into the buffer asynchronously
                                bytesRead = Await reader.ReadAsync(buffer, 0, buffer.Length)

                                '' If bytes were read, append to the response content
                                If bytesRead > 0 Then
                                    responseBuilder.Append(buffer, 0, bytesRead)
                                End If

                                '' Loop until no data is left
                            Loop While bytesRead > 0

                            '' Return the collected response content as a string
                            p_ErrStr = ""
                            ' RefineTags runs once, on the fully assembled text, never on partial
                            ' chunks.
                            Return RefineTags(responseBuilder.ToString())
                        End Using
                    End Using
                Else
                    '' Return the error message
                    p_ErrStr = $"Error: {response.StatusCode} - {response.ReasonPhrase}"
                    Return ""
                End If
            Catch ex As Exception
                '' Handle any exceptions (network errors, etc.)
                p_ErrStr = $"Exception: {ex.Message}"
                Return ""
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Requests every voucher type with all its fields and turns each VOUCHERTYPE element with
    ''' children into a udtVchType. Passes the collection through MapTally2BusyVchType before
    ''' returning it.
    ''' </summary>
    Public Async Function GetVchTypeListFromTally(p_TallyServer As String) As Task(Of Collection)

        Dim lErrStr As String = ""
        Dim lVchTypeColl As New Collection

        ' Asks the server to export a collection named "All Masters" whose TYPE is VoucherType,
        ' with FETCH *.* for every field. The vbCrLf and spaces fall between elements and carry no
        ' data.
        Dim Payload = "<ENVELOPE>" _
                        & "<HEADER>" _
                            & "<VERSION>1</VERSION>" _
                            & "<TALLYREQUEST>Export</TALLYREQUEST>" _
                            & "<TYPE>Collection</TYPE>" _
                            & "<ID>All Masters</ID>" _
                        & "</HEADER>" & vbCrLf & "            " _
                        & "<BODY>" _
                            & "<DESC>" _
                                & "<STATICVARIABLES>" _
                                    & "<SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT>" _
                                & "</STATICVARIABLES>" & vbCrLf & "            " _
                                & "<TDL>" _
                                    & "<TDLMESSAGE>" _
                                        & "<COLLECTION NAME=""All Masters"" ISMODIFY=""No"">" _
                                            & "<TYPE>VoucherType</TYPE>" _
                                            & "<FETCH>*.*</FETCH>" _
                                        & "</COLLECTION>" _
                                    & "</TDLMESSAGE>" _
                                & "</TDL>" _
                            & "</DESC>" _
                        & "</BODY>" _
                    & "</ENVELOPE>"

        Dim lResponseData As String = Await GetTallyResponseAsync(p_TallyServer, Payload, lErrStr)

        ' An empty reply skips parsing and leaves the collection empty; it still goes to the
        ' mapper below.
        If lResponseData <> "" Then


            ' The three cleanup modes run in this order before parsing. XDocument.Parse throws on
            ' malformed XML and there is no Try here, so such a reply propagates to the caller.
            lResponseData = RemoveJunkChars(lResponseData, 1)
            lResponseData = RemoveJunkChars(lResponseData, 2)
            lResponseData = RemoveJunkChars(lResponseData, 3)

            Dim xDoc = System.Xml.Linq.XDocument.Parse(lResponseData)
            ' Matches element names case-sensitively and at any depth, so only elements spelled
            ' exactly VOUCHERTYPE are picked up.
            Dim lResult = xDoc.Descendants("VOUCHERTYPE")
            Dim lResultCount = lResult.LongCount

            Dim lRecCount As Long = 0

            ' iterate through each child element
            For Each field In lResult
                lRecCount = lRecCount + 1
                ' Pumps the WinForms message queue once per record so the UI keeps redrawing
                ' during long lists.
                Application.DoEvents()

                ' Elements with no child elements produce no record.
                If field.Elements.Count > 0 Then

                    Dim lVchType As udtVchType
                    ' A missing NAME or RESERVEDNAME attribute gives Nothing through ?. instead of
                    ' throwing.
                    lVchType.TallyVchType = field.Attribute("NAME")?.Value

                    lVchType.ReservedName = field.Attribute("RESERVEDNAME")?.Value

                    ' Each VOUCHERTYPE with children must have a PARENT child; otherwise Element
                    ' returns Nothing and .Value throws.
                    lVchType.ParentName = field.Element("PARENT").Value
                    ' RootVchType and BusyVchType start as "" and 0 here; MapTally2BusyVchType
                    ' receives the collection afterwards.
                    lVchType.RootVchType = ""
                    lVchType.BusyVchType = 0
                    lVchTypeColl.Add(lVchType)

                End If

            Next

        End If

        ' Called even when no reply arrived, in which case it gets an empty collection.
        Call Functions.MapTally2BusyVchType(lVchTypeColl)

        Return lVchTypeColl
    End Function


End Module
