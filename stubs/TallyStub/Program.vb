' Stand-in for Tally (a host program that can't be had here): answers the program's XML requests
' over HTTP from one company's data file.
' Usage: mono TallyStub.exe <data file> [port]   (port 9000 when not given)
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Module Program
    Private m_Data As XElement

    Sub Main(args As String())
        m_Data = XElement.Load(args(0))
        Dim strPort As String = If(args.Length > 1, args(1), "9000")
        Dim objListener As New HttpListener()
        objListener.Prefixes.Add("http://*:" & strPort & "/")
        objListener.Start()
        Console.WriteLine("Tally stand-in serving " & m_Data.Element("COMPANY").Value & " on port " & strPort)
        Do
            Dim objCtx As HttpListenerContext = objListener.GetContext()
            Dim strReply As String
            Try
                Using sr As New StreamReader(objCtx.Request.InputStream, Encoding.UTF8)
                    strReply = Answer(sr.ReadToEnd())
                End Using
            Catch ex As Exception
                strReply = "<RESPONSE><ERRORS>1</ERRORS><LINEERROR>" & System.Security.SecurityElement.Escape(ex.Message) & "</LINEERROR></RESPONSE>"
            End Try
            Dim bytReply As Byte() = Encoding.UTF8.GetBytes(strReply)
            objCtx.Response.ContentType = "text/xml; charset=utf-8"
            objCtx.Response.ContentLength64 = bytReply.Length
            objCtx.Response.OutputStream.Write(bytReply, 0, bytReply.Length)
            objCtx.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The text of the first tag of that name, spaces inside the tag and around the text ignored;
    ''' requests are read leniently, as Tally reads them.
    ''' </summary>
    Private Function TagValue(p_Request As String, p_Tag As String) As String
        Dim m As Match = Regex.Match(p_Request, "<\s*" & Regex.Escape(p_Tag) & "(\s[^>]*)?>\s*(.*?)\s*<\s*/\s*" & Regex.Escape(p_Tag) & "\s*>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Return If(m.Success, m.Groups(2).Value, "")
    End Function

    Private Function Answer(p_Request As String) As String
        Dim strRequest As String = TagValue(p_Request, "TALLYREQUEST")
        If strRequest.StartsWith("Import", StringComparison.OrdinalIgnoreCase) Then Return AlterMasters(p_Request)

        Dim strType As String = TagValue(p_Request, "TYPE")
        Dim strId As String = TagValue(p_Request, "ID")
        Dim xMasters As XElement = m_Data.Element("MASTERS")
        Dim xBody As New XElement("DATA")
        If strType.Equals("Collection", StringComparison.OrdinalIgnoreCase) Then
            ' The collection's own TYPE comes after the header's.
            Dim strColType As String = TagValue(TagValue(p_Request, "COLLECTION"), "TYPE").ToUpper()
            xBody.Add(New XElement("COLLECTION", xMasters.Elements(strColType)))
        ElseIf strId.Equals("Day Book", StringComparison.OrdinalIgnoreCase) Then
            Dim strDate As String = TagValue(p_Request, "SVCURRENTDATE")
            Return New XElement("ENVELOPE",
                New XElement("HEADER", New XElement("TALLYREQUEST", "Import Data")),
                New XElement("BODY", New XElement("EXPORTDATA",
                    New XElement("REQUESTDESC", New XElement("REPORTNAME", "Vouchers"),
                        New XElement("STATICVARIABLES", New XElement("SVCURRENTCOMPANY", m_Data.Element("COMPANY").Value))),
                    New XElement("REQUESTDATA", m_Data.Element("VOUCHERS").Elements("VOUCHER").Where(Function(v) v.Element("DATE").Value = strDate).Select(Function(v) New XElement("TALLYMESSAGE", v)))))).ToString()
        ElseIf strId.Equals("List of Accounts", StringComparison.OrdinalIgnoreCase) AndAlso TagValue(p_Request, "AccountType").Equals("Stock Items", StringComparison.OrdinalIgnoreCase) Then
            ' Inventory masters in the order they depend on each other.
            For Each strTag In {"CURRENCY", "UNIT", "GODOWN", "STOCKGROUP", "STOCKITEM"}
                xBody.Add(xMasters.Elements(strTag).Select(Function(x) New XElement("TALLYMESSAGE", x)))
            Next
        Else
            Return "<RESPONSE><ERRORS>1</ERRORS><LINEERROR>Unknown request</LINEERROR></RESPONSE>"
        End If
        Return New XElement("ENVELOPE", New XElement("HEADER", New XElement("VERSION", "1"), New XElement("STATUS", "1")), New XElement("BODY", xBody)).ToString()
    End Function

    ''' <summary>
    ''' Alters each CURRENCY of the request in the served data, found by GUID, else by name.
    ''' </summary>
    Private Function AlterMasters(p_Request As String) As String
        Dim intAltered As Integer = 0
        ' Only CURRENCY masters are looked at: any other master in an import request is left out
        ' of the served data and of the ALTERED count, whereas Tally imports ledgers, stock items
        ' and other masters too.
        For Each m As Match In Regex.Matches(p_Request, "<CURRENCY[\s>].*?</CURRENCY>", RegexOptions.Singleline)
            Dim xNew As XElement = XElement.Parse(m.Value)
            Dim strGuid As String = If(xNew.Element("GUID")?.Value, "")
            Dim xOld As XElement = m_Data.Element("MASTERS").Elements("CURRENCY").FirstOrDefault(Function(c) strGuid <> "" AndAlso c.Element("GUID")?.Value = strGuid)
            If xOld Is Nothing Then xOld = m_Data.Element("MASTERS").Elements("CURRENCY").FirstOrDefault(Function(c) c.@NAME = xNew.@NAME)
            ' A currency that is not found ends the whole request with an error and is not
            ' created, whereas Tally can create masters on import; currencies altered earlier in
            ' the same request stay altered.
            If xOld Is Nothing Then
                Return "<RESPONSE><CREATED>0</CREATED><ALTERED>0</ALTERED><ERRORS>1</ERRORS><EXCEPTIONS>0</EXCEPTIONS><LINEERROR>Currency '" & System.Security.SecurityElement.Escape(xNew.@NAME) & "' does not exist</LINEERROR></RESPONSE>"
            End If
            xNew.Attribute("ACTION")?.Remove()
            xOld.ReplaceWith(xNew)
            intAltered += 1
        Next
        Return "<RESPONSE><CREATED>0</CREATED><ALTERED>" & intAltered & "</ALTERED><ERRORS>0</ERRORS><EXCEPTIONS>0</EXCEPTIONS></RESPONSE>"
    End Function
End Module
