' Stand-in for Busy (a host program that can't be had here): the company store behind the three
' automation objects. A company is a folder holding Company.xml (its settings, fin years and
' account groups); what the program saves goes to BusyData.xml in the same folder.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Friend Module BusyStore
    Friend m_DataPath As String = ""      '/data path that GetCompList last read
    Friend m_CompFolder As String = ""    '/folder of the open company, "" when none is open
    Friend m_Year As Integer = 0
    Friend m_Data As XDocument

    Friend Function CompanyXml(p_Folder As String) As XElement
        Return XDocument.Load(Path.Combine(p_Folder, "Company.xml")).Root
    End Function

    Friend Function FinYears(p_Folder As String) As List(Of String)
        Return CompanyXml(p_Folder).Element("FinYears").Elements("FinYear").Select(Function(x) x.Value.Trim()).ToList()
    End Function

    Friend Sub OpenCompany(p_Folder As String, p_Year As Integer)
        m_CompFolder = p_Folder
        m_Year = p_Year
        Dim strFile As String = Path.Combine(p_Folder, "BusyData.xml")
        If File.Exists(strFile) Then
            m_Data = XDocument.Load(strFile)
        Else
            m_Data = New XDocument(New XElement("BusyData", New XElement("Masters"), New XElement("Config"), New XElement("Vouchers"), New XElement("VchSeries")))
        End If
    End Sub

    Friend Sub SaveData()
        m_Data.Save(Path.Combine(m_CompFolder, "BusyData.xml"))
    End Sub

    Friend Sub CheckOpen()
        If m_CompFolder = "" Then Throw New InvalidOperationException("No company is open.")
    End Sub

    Friend Function FindMaster(p_Name As String, p_Type As Integer) As XElement
        CheckOpen()
        Return m_Data.Root.Element("Masters").Elements("Master").FirstOrDefault(Function(m) CInt(m.@Type) = p_Type AndAlso String.Equals(m.@Name, Trim(p_Name), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Account groups: those the company data lists, then those saved since.
    ''' </summary>
    Friend Function AccountGroups() As List(Of String)
        CheckOpen()
        Dim lst As List(Of String) = CompanyXml(m_CompFolder).Element("AccountGroups").Elements("Group").Select(Function(x) x.Value).ToList()
        lst.AddRange(m_Data.Root.Element("Masters").Elements("Master").Where(Function(m) CInt(m.@Type) = 1).Select(Function(m) m.@Name))
        Return lst
    End Function

    Private Function ParseXml(p_XML As String, ByRef p_Err As String) As XElement
        Try
            Return XElement.Parse(p_XML)
        Catch ex As Exception
            p_Err = "Invalid XML: " & ex.Message
            Return Nothing
        End Try
    End Function

    Friend Function SaveMaster(p_Type As Integer, p_XML As String, ByRef p_Err As String) As Boolean
        CheckOpen()
        Dim xMast As XElement = ParseXml(p_XML, p_Err)
        If xMast Is Nothing Then Return False
        Dim strName As String = Trim(If(If(xMast.Element("Name"), xMast.Element("CurName"))?.Value, ""))
        If strName = "" Then
            p_Err = "Name is required."
            Return False
        End If
        If FindMaster(strName, p_Type) IsNot Nothing OrElse (p_Type = 1 AndAlso AccountGroups().Contains(strName, StringComparer.OrdinalIgnoreCase)) Then
            p_Err = "'" & strName & "' already exists."
            Return False
        End If
        Dim xMasters As XElement = m_Data.Root.Element("Masters")
        Dim intCode As Integer = 1 + xMasters.Elements("Master").Select(Function(m) CInt(m.@Code)).DefaultIfEmpty(0).Max()
        xMasters.Add(New XElement("Master", New XAttribute("Type", p_Type), New XAttribute("Code", intCode), New XAttribute("Name", strName), xMast))
        SaveData()
        p_Err = ""
        Return True
    End Function

    ''' <summary>
    ''' A voucher is refused when it names an account, item or bill sundry that is not a master.
    ''' </summary>
    Friend Function SaveVoucher(p_Type As Integer, p_XML As String, ByRef p_Err As String) As Boolean
        CheckOpen()
        Dim xVch As XElement = ParseXml(p_XML, p_Err)
        If xVch Is Nothing Then Return False
        Dim colRefs As New List(Of Tuple(Of String, Integer, String))
        For Each strTag In {"MasterName1", "AccountName", "SalesPurcAccName"}
            colRefs.AddRange(xVch.Descendants(strTag).Select(Function(x) Tuple.Create(x.Value, 2, "Account")))
        Next
        colRefs.AddRange(xVch.Descendants("ItemName").Select(Function(x) Tuple.Create(x.Value, 6, "Item")))
        colRefs.AddRange(xVch.Descendants("BSName").Select(Function(x) Tuple.Create(x.Value, 9, "Bill Sundry")))
        For Each r In colRefs
            If FindMaster(r.Item1, r.Item2) Is Nothing Then
                p_Err = r.Item3 & " '" & r.Item1 & "' not found."
                Return False
            End If
        Next
        m_Data.Root.Element("Vouchers").Add(New XElement("Voucher", New XAttribute("Type", p_Type), New XAttribute("Year", m_Year), xVch))
        SaveData()
        p_Err = ""
        Return True
    End Function

    ''' <summary>
    ''' Runs "Update CONFIG set Bn=v WHERE RECTYPE = r AND col = x": the value is kept in the row
    ''' that RECTYPE and the second condition pick.
    ''' </summary>
    Friend Sub ExecuteConfigUpdate(p_Query As String)
        CheckOpen()
        Dim m As Match = Regex.Match(p_Query, "^\s*Update\s+CONFIG\s+set\s+(B\d+)\s*=\s*(-?\d+)\s+WHERE\s+RECTYPE\s*=\s*(\d+)\s+AND\s+(\w+)\s*=\s*(-?\d+)\s*$", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New ArgumentException("Unsupported statement: " & p_Query)
        Dim xRow As XElement = ConfigRow(CInt(m.Groups(3).Value), m.Groups(4).Value.ToUpper(), m.Groups(5).Value, True)
        xRow.SetElementValue(m.Groups(1).Value.ToUpper(), m.Groups(2).Value)
        SaveData()
    End Sub

    Friend Function ConfigRow(p_RecType As Integer, p_Col As String, p_Val As String, p_Create As Boolean) As XElement
        Dim xConfig As XElement = m_Data.Root.Element("Config")
        Dim xRow As XElement = xConfig.Elements("Row").FirstOrDefault(Function(r) r.@RecType = CStr(p_RecType) AndAlso r.@Col = p_Col AndAlso r.@Val = p_Val)
        If xRow Is Nothing AndAlso p_Create Then
            xRow = New XElement("Row", New XAttribute("RecType", p_RecType), New XAttribute("Col", p_Col), New XAttribute("Val", p_Val))
            xConfig.Add(xRow)
        End If
        Return xRow
    End Function

    ''' <summary>
    ''' True when the company options row (RECTYPE r, TYPE 0) holds -1 in the given column.
    ''' </summary>
    Friend Function ConfigFlag(p_RecType As Integer, p_Bit As String) As Boolean
        Dim xRow As XElement = ConfigRow(p_RecType, "TYPE", "0", False)
        Return xRow IsNot Nothing AndAlso Trim(If(xRow.Element(p_Bit)?.Value, "")) = "-1"
    End Function

    ''' <summary>
    ''' Names of the databases on the SQL server that match a LIKE pattern.
    ''' </summary>
    Friend Function SqlDatabases(p_Server As String, p_User As String, p_Password As String, p_Pattern As String) As List(Of String)
        Dim lst As New List(Of String)
        Using conn As New SqlConnection(String.Format("Server={0};Database=master;User Id={1};Password={2};Connection Timeout=10;", p_Server, p_User, p_Password))
            conn.Open()
            Using cmd As New SqlCommand("SELECT name FROM sys.databases WHERE name LIKE @pattern ORDER BY name", conn)
                cmd.Parameters.AddWithValue("@pattern", p_Pattern)
                Using rdr As SqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        lst.Add(rdr.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return lst
    End Function

    Friend Function SqlCompanyName(p_Server As String, p_User As String, p_Password As String, p_Database As String) As String
        Using conn As New SqlConnection(String.Format("Server={0};Database={1};User Id={2};Password={3};Connection Timeout=10;", p_Server, p_Database, p_User, p_Password))
            conn.Open()
            Using cmd As New SqlCommand("SELECT name FROM Company", conn)
                Return CStr(cmd.ExecuteScalar())
            End Using
        End Using
    End Function
End Module
