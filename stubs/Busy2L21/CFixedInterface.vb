' Stand-in for Busy (a host program that can't be had here): the automation objects the program
' makes with CreateObject, with the members it calls, working on the store in BusyStore.vb.
Imports System.Globalization
Imports System.Runtime.InteropServices

<ProgId("Busy2L21.CFixedInterface")>
Public Class CFixedInterface

    ''' <summary>
    ''' One entry a company folder under the data path: {code, name, folder}.
    ''' </summary>
    Public Function GetCompList(p_DataPath As String) As Collection
        Dim col As New Collection
        m_DataPath = p_DataPath
        If Directory.Exists(p_DataPath) Then
            For Each strFolder In Directory.GetDirectories(p_DataPath).OrderBy(Function(f) f)
                If File.Exists(Path.Combine(strFolder, "Company.xml")) Then
                    Dim xComp As XElement = CompanyXml(strFolder)
                    col.Add(New String() {xComp.Element("Code").Value, xComp.Element("CompanyName").Value, Path.GetFileName(strFolder)})
                End If
            Next
        End If
        Return col
    End Function

    Public Function GetCurrentUserName() As String
        Return ""
    End Function

    Public Sub CloseDB()
        m_CompFolder = ""
        m_Year = 0
        m_Data = Nothing
    End Sub

    ''' <summary>
    ''' Opens a company folder of the data path, and with a year that fin year; False for a folder
    ''' or a year that is not there.
    ''' </summary>
    Public Function OpenDB(p_BusyPath As String, p_DataPath As String, p_Folder As String, Optional p_Year As Integer = 0) As Boolean
        Dim strFolder As String = Path.Combine(p_DataPath, Trim(p_Folder))
        If Trim(p_Folder) = "" OrElse Not File.Exists(Path.Combine(strFolder, "Company.xml")) Then Return False
        If p_Year <> 0 AndAlso Not FinYears(strFolder).Contains(CStr(p_Year)) Then Return False
        OpenCompany(strFolder, p_Year)
        Return True
    End Function

    ''' <summary>
    ''' Opens the SQL company "Comp&lt;code&gt;" for a year when the server holds both its
    ''' databases. Its Busy data is kept under the install folder, SQLDATA\&lt;server&gt;\&lt;database&gt;.
    ''' </summary>
    Public Function OpenCSDBForYear(p_BusyPath As String, p_Server As String, p_User As String, p_Password As String, p_CompDB As String, p_Year As Integer) As Boolean
        Try
            Dim strDB As String = "Busy" & p_CompDB & "_db"
            Dim lstDBs As List(Of String) = SqlDatabases(p_Server, p_User, p_Password, strDB & "%")
            If Not lstDBs.Contains(strDB, StringComparer.OrdinalIgnoreCase) OrElse Not lstDBs.Contains(strDB & "1" & p_Year, StringComparer.OrdinalIgnoreCase) Then Return False
            Dim strFolder As String = Path.Combine(p_BusyPath, "SQLDATA", p_Server.Replace(":", "_").Replace(",", "_"), strDB)
            If Not File.Exists(Path.Combine(strFolder, "Company.xml")) Then
                Directory.CreateDirectory(strFolder)
                Dim xYears As New XElement("FinYears", lstDBs.Where(Function(d) d.Length > strDB.Length + 1).Select(Function(d) New XElement("FinYear", Right(d, 4))))
                Dim xComp As New XElement("Company",
                    New XElement("CompanyName", SqlCompanyName(p_Server, p_User, p_Password, strDB)),
                    New XElement("Code", Mid(p_CompDB, 5)), New XElement("GUID", Guid.NewGuid().ToString()),
                    New XElement("Country", "India"), New XElement("CurFY", "01-04-" & p_Year),
                    New XElement("VatGst", New XElement("SalesTaxType", "GST")), xYears,
                    New XElement("AccountGroups", BusyStandardGroups().Select(Function(g) New XElement("Group", g))))
                xComp.Save(Path.Combine(strFolder, "Company.xml"))
            End If
            OpenCompany(strFolder, p_Year)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function BusyStandardGroups() As String()
        Return {"Capital Account", "Current Assets", "Current Liabilities", "Fixed Assets", "Investments", "Loans (Liability)", "Sundry Debtors", "Sundry Creditors",
                "Bank Accounts", "Cash-in-hand", "Duties & Taxes", "Sale", "Purchase", "Income (Direct/Opr.)", "Income (Indirect)", "Expenses (Direct/Mfg.)", "Expenses (Indirect/Admn.)", "Suspense Account"}
    End Function

    Public Function GetCompConfigXML() As String
        CheckOpen()
        Return CompanyXml(m_CompFolder).ToString()
    End Function

    Public Function SaveMasterFromXML(p_Type As Integer, p_XML As String, ByRef p_Err As String) As Boolean
        Return SaveMaster(p_Type, p_XML, p_Err)
    End Function

    Public Function SaveVchFromXML(p_VchType As Integer, p_XML As String, ByRef p_Err As String) As Boolean
        Return SaveVoucher(p_VchType, p_XML, p_Err)
    End Function

    Public Function MasterName2Code(p_Name As String, p_Type As Integer) As Long
        Dim xMast As XElement = FindMaster(p_Name, p_Type)
        Return If(xMast Is Nothing, 0, CLng(xMast.@Code))
    End Function

    Public Function MasterNameExist(p_Name As String, p_Type As Integer) As Boolean
        Return FindMaster(p_Name, p_Type) IsNot Nothing
    End Function

    Public Function GetMastersCol(p_Type As Integer) As Collection
        Dim col As New Collection
        Dim lst As IEnumerable(Of String)
        If p_Type = 1 Then
            lst = AccountGroups()
        Else
            lst = m_Data.Root.Element("Masters").Elements("Master").Where(Function(m) CInt(m.@Type) = p_Type).Select(Function(m) m.@Name)
        End If
        For Each strName In lst
            col.Add(strName)
        Next
        Return col
    End Function

    Public Sub ExecuteQuery(p_Query As String)
        ExecuteConfigUpdate(p_Query)
    End Sub

    Public Function Convert2Date(p_Day As Integer, p_Month As Integer, p_Year As Integer, p_Type As Integer) As Date
        Return New Date(p_Year, p_Month, p_Day)
    End Function

    Public Function DIVIDENUM(p_Num As Double, p_Den As Double) As Double
        Return If(p_Den = 0, 0, p_Num / p_Den)
    End Function

    Public Function Text2Dbl(p_Text As String) As Double
        Dim dbl As Double
        Double.TryParse(Trim(p_Text), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, dbl)
        Return dbl
    End Function
End Class

<ProgId("Busy2L21.CFixedInterface1")>
Public Class CFixedInterface1

    Public Function GetCompCode() As String
        Return If(m_CompFolder = "", "", CompanyXml(m_CompFolder).Element("Code").Value)
    End Function

    ''' <summary>
    ''' Fin years of a company folder under the data path that GetCompList last read.
    ''' </summary>
    Public Function GetAllFinYearsOfSpecificCompCode(p_Folder As String) As Collection
        Dim col As New Collection
        For Each strYear In FinYears(Path.Combine(m_DataPath, p_Folder))
            col.Add(strYear)
        Next
        Return col
    End Function

    Public Function GetCompGUID() As String
        CheckOpen()
        Return CompanyXml(m_CompFolder).Element("GUID").Value
    End Function

    Public Function CountryName2Code(p_Name As String) As Integer
        Return Array.IndexOf({"india", "nepal", "bangladesh", "bhutan", "sri lanka", "uae"}, LCase(Trim(p_Name))) + 1
    End Function

    ''' <summary>
    ''' The GST code of an Indian state, 0 for any other name or country.
    ''' </summary>
    Public Function StateName2PDCode(p_Name As String, p_Country As Integer) As Integer
        If p_Country <> 1 Then Return 0
        Dim states() As String = {"jammu and kashmir", "himachal pradesh", "punjab", "chandigarh", "uttarakhand", "haryana", "delhi", "rajasthan", "uttar pradesh",
            "bihar", "sikkim", "arunachal pradesh", "nagaland", "manipur", "mizoram", "tripura", "meghalaya", "assam", "west bengal", "jharkhand", "odisha",
            "chhattisgarh", "madhya pradesh", "gujarat", "", "dadra and nagar haveli and daman and diu", "maharashtra", "", "karnataka", "goa", "lakshadweep",
            "kerala", "tamil nadu", "puducherry", "andaman and nicobar islands", "telangana", "andhra pradesh", "ladakh"}
        Return Array.IndexOf(states, LCase(Trim(p_Name))) + 1
    End Function

    Public Function SaveVchSeriesForMultiSeriesCreation(p_SeriesName As String, p_VchType As Integer) As Integer
        CheckOpen()
        Dim xSeries As XElement = m_Data.Root.Element("VchSeries")
        Dim xRow As XElement = xSeries.Elements("Series").FirstOrDefault(Function(s) s.@Name = p_SeriesName AndAlso s.@VchType = CStr(p_VchType))
        If xRow Is Nothing Then
            xRow = New XElement("Series", New XAttribute("Id", xSeries.Elements("Series").Count + 1), New XAttribute("Name", p_SeriesName), New XAttribute("VchType", p_VchType))
            xSeries.Add(xRow)
            SaveData()
        End If
        Return CInt(xRow.@Id)
    End Function

    Public Function CopySeriesConfig(p_VchType As Integer, p_SeriesName As String, p_ToSeriesCode As String, p_Extra As String) As Boolean
        CheckOpen()
        m_Data.Root.Element("VchSeries").Add(New XElement("CopyConfig", New XAttribute("VchType", p_VchType), New XAttribute("From", p_SeriesName), New XAttribute("To", p_ToSeriesCode)))
        SaveData()
        Return True
    End Function
End Class

<ProgId("Busy2L21.CCompany")>
Public Class CCompany
    Public multicurrency As Boolean
    Public DoubleEntry As Boolean
    Public BatchByBatch As Boolean
    Public CreditLimits As Boolean
    Public MaintainAccMultipleAlias As Boolean
    Public MultiplePriceList As Boolean
    Public MultipleItemAlias As Boolean
    Public AlternateUnit As Boolean

    ''' <summary>
    ''' Reads the open company's options from its CONFIG rows.
    ''' </summary>
    Public Sub Load(ByRef p_Err As String)
        Try
            CheckOpen()
            multicurrency = ConfigFlag(5, "B4")
            DoubleEntry = ConfigFlag(5, "B26")
            MultipleItemAlias = ConfigFlag(5, "B137")
            MaintainAccMultipleAlias = ConfigFlag(132, "B11")
            BatchByBatch = ConfigFlag(5, "B60")
            CreditLimits = ConfigFlag(5, "B61")
            MultiplePriceList = ConfigFlag(5, "B62")
            AlternateUnit = ConfigFlag(5, "B63")
            p_Err = ""
        Catch ex As Exception
            p_Err = ex.Message
        End Try
    End Sub
End Class
