' Opens an accounting company through COM objects created by ProgID and keeps them in module-wide
' variables, either from a data folder or from SQL Server databases. InitializeBusyObjects records
' its arguments, opens the company and then loads it; ReopenBusyObjectsIfConfigChanged replays
' those recorded arguments after DisposeBusyObjects has closed everything. When an open fails,
' IsCompanyExclusivelyLocked and IsSqlServerReachable choose which message the caller gets. Other
' helpers list SQL company databases and their year databases, read server credentials from a text
' file, and build a udtCompConfig from the company's configuration XML. Option Compare Text makes
' every = and <> on strings in this module case-insensitive.
Option Compare Text
#Region "Imports"
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
#End Region

Partial Module Functions
#Region "Busy Company Global Variables"
    ''' <summary>
    ''' Filled from ProgIDs by InitializeBusyObjects, and set back to Nothing by DisposeBusyObjects
    ''' or by a failed open.
    ''' </summary>
    Public FI As Object
    Public FI1 As Object
    Public Comp As Object
    Public g_DebugMode As Boolean
    Public g_StopFlag As Boolean

#End Region

#Region "Configuration Variables"
    ''' <summary>
    ''' Holds the same udtCompConfig structure that GetCompConfig builds.
    ''' </summary>
    Public g_CompConfig As udtCompConfig

#End Region

#Region "Busy Constants/Global Variables"
    '*****************************************************************************************************
    ' Name        : BUSY Object Initializers - Object Length
    ' Type        : BUSY Constants
    ' Purpose     : used in initializing Company Objects and variables like , Accounts, Items, Stations etc.
    '*****************************************************************************************************
    Public Const EXCLUSIVE_LOCK_MSG As String =
        "Some exclusive operation is being run in this company. " &
        "Please wait until the process is completed."
    ''' <summary>
    ''' Shown only in SQL mode, when the open fails but a test connection to the server's master
    ''' database still succeeds.
    ''' </summary>
    Public Const SQL_COMPANY_BUSY_MSG As String =
    "Unable to open the company. It may be open elsewhere, or an exclusive " &
    "operation (Rewrite Books / Change Financial Year) may be running on it. " &
    "Please close the company in BUSY and try again."
    Public Const ITEM_NAME_LEN As Integer = 40
    Public Const ITEM_CATEGORY_LEN As Integer = 40
    Public Const ACC_NAME_LEN As Integer = 40
    Public Const GRP_NAME_LEN As Integer = 40
    Public Const CC_NAME_LEN As Integer = 40
    Public Const MC_NAME_LEN As Integer = 40
    Public Const UNIT_NAME_LEN As Integer = 10
    Public Const BS_NAME_LEN As Integer = 40
    Public Const VCHSERIES_LEN As Integer = 10

    '*****************************************************************************************************
    ' Name        : BUSY Master Editing Constants
    ' Type        : BUSY constants
    ' Purpose     : Constants used in master screens
    '*****************************************************************************************************
    Public Const AGRP_MAST As Integer = 1
    Public Const ACC_MAST As Integer = 2
    Public Const CCGRP_MAST As Integer = 3
    Public Const CC_MAST As Integer = 4
    Public Const IGRP_MAST As Integer = 5
    Public Const ITEM_MAST As Integer = 6
    Public Const CUR_MAST As Integer = 7
    Public Const UNIT_MAST As Integer = 8
    Public Const BS_MAST As Integer = 9
    Public Const MCGRP_MAST As Integer = 10
    Public Const MC_MAST As Integer = 11
    Public Const ST_MAST As Integer = 13
    Public Const PT_MAST As Integer = 14
    Public Const BOM_MAST As Integer = 15
    Public Const TAX_CATEGORY_MAST As Integer = 25

    '*****************************************************************************************************
    ' Name        : BUSY Transaction Types
    ' Type        : BUSY constants
    ' Purpose     : Constants used in BUSY transaction screens
    '*****************************************************************************************************
    Public Const OP_BAL As Integer = 1
    Public Const PURCHASE As Integer = 2
    Public Const SALE_RETURN As Integer = 3
    Public Const MATERIAL_RECEIPT As Integer = 4
    Public Const STOCK_TRANSFER As Integer = 5
    Public Const PRODUCTION As Integer = 6
    Public Const UNASSEMBLE As Integer = 7
    Public Const STOCK_JOURNAL As Integer = 8
    Public Const SALE As Integer = 9
    Public Const PURCHASE_RETURN As Integer = 10
    Public Const MATERIAL_ISSUE As Integer = 11
    Public Const SALE_ORDER As Integer = 12
    Public Const PURCHASE_ORDER As Integer = 13
    Public Const RECEIPT As Integer = 14
    Public Const CONTRA As Integer = 15
    Public Const JOURNAL As Integer = 16
    Public Const DR_NOTE As Integer = 17
    Public Const CR_NOTE As Integer = 18
    Public Const PAYMENT As Integer = 19
    ''' <summary>
    ''' Shares the value 1 with OP_BAL, so a value of 1 is only told apart by the context where it
    ''' is read.
    ''' </summary>
    Public Const TRAN_TYPE_PDC As Integer = 1

    '*****************************************************************************************************
    ' Name        : Constants
    ' Type        : BUSY constants
    ' Purpose     : Constants used by BUSY while OpenDB
    '*****************************************************************************************************
    Public Const CONFIG_VCH_OF As Integer = 1
    '/ VCH On compconfig option
    Public Const CONFIG_COMP_OPTIONS As Integer = 5
    Public Const CONFIG_COMP_OPTIONS1 As Integer = 63
    Public Const CONFIG_COMP_OPTIONS3 As Integer = 132

    '*****************************************************************************************************
    ' Name        : BUSY Masters - User defined Flags
    ' Type        : BUSY Constants
    ' Purpose     : Adding Forms Received/Issued for Invoice wise Statement of Account
    '*****************************************************************************************************
    Public Const FORMS_RECEIVED As Integer = 21
    Public Const FORMS_ISSUED As Integer = 22
    Public Const ADJUST_EXCISE_AMOUNTS As Integer = 23
    Public Const VAT_JOURNAL As Integer = 24

    Public Const SALE_QUOTATION As Integer = 26
    Public Const PURCHASE_QUOTATION As Integer = 27
    Public Const SALARY_CALCULATION As Integer = 28
    Public Const CALL_RECEIPT As Integer = 29
    Public Const CALL_ALLOCATION As Integer = 30
    Public Const PURCHASE_INDENT As Integer = 31
    Public Const CALL_REPORT As Integer = 32

    Public Const VCHNO_DATE As Integer = 2
    Public Const VCHCODE_ONLY As Integer = 5
    Public Const VCHNO_SERIES As Integer = 3


    Public Const CANCEL_REF As Integer = 51
    Public Const PHYSICAL_STOCK As Integer = 61

    Public Const FORMS_RECEIVED_ATHOURITY As Integer = 71
    Public Const FORMS_CANCELLED_ATHOURITY As Integer = 72


    '/Nepali date calendar
    Public Const ROMAN_DATE As Integer = 1
    Public Const NEPALI_DATE As Integer = 2

    '/Conversions
    Public Const NEPALIIN_ROMANOUT As Integer = 1
    Public Const ROMANIN_ROMANOUT As Integer = 2

    '*****************************************************************************************************
    ' Name        : BUSY UDF Constants
    ' Type        : BUSY constants
    ' Purpose     : while assigning UDF fields from Busy
    '*****************************************************************************************************
    Public Const UDF_TEXT As Integer = 1
    Public Const UDF_INTEGER As Integer = 2
    ''' <summary>
    ''' UDF_INT, UDF_DBL and UDF_BOOL repeat the values of UDF_INTEGER, UDF_DOUBLE and UDF_BOOLEAN,
    ''' so either name of each pair may be passed.
    ''' </summary>
    Public Const UDF_INT As Integer = 2
    Public Const UDF_LONG As Integer = 3
    Public Const UDF_SINGLE As Integer = 4
    Public Const UDF_DOUBLE As Integer = 5
    Public Const UDF_DBL As Integer = 5
    Public Const UDF_DATE As Integer = 6
    Public Const UDF_BOOLEAN As Integer = 7
    Public Const UDF_BOOL As Integer = 7
    Public Const UDF_DATE_TIME As Integer = 8
    Public Const UDF_UNKNOWN As Integer = 9
    Public Const UDF_TIME As Integer = 12

    '/Field types read by GetNodeValue; those GetCompConfig passes are the UDF constants above
    Public Const ft_Text As Integer = UDF_TEXT
    Public Const ft_Integer As Integer = UDF_INTEGER
    Public Const ft_Float As Integer = UDF_DOUBLE
    Public Const ft_Date As Integer = UDF_DATE
    Public Const ft_Boolean As Integer = UDF_BOOLEAN
    Public Const ft_DateTime As Integer = UDF_DATE_TIME
    Public Const ft_Time As Integer = UDF_TIME
    Public Const ft_AutoInc As Integer = 13
    Public Const ft_Currency As Integer = 14

    '/Voucher types CheckForDoubleEntryInTallyVch is given, as the Busy voucher type
    Public Enum Tally_Voucher_Type
        ''' <summary>
        ''' The members take the transaction type values, so Payment is 19 and Receipt is 14, and
        ''' they compare equal to the plain constants.
        ''' </summary>
        Payment = Functions.PAYMENT
        Receipt = Functions.RECEIPT
    End Enum

    '/RemoveJunkChars part for account names put into voucher XML, escaped as the ledger import saves them
    Public Enum JunkCharType
        AccountName = 6
    End Enum

    Public Const NEUTRAL = 0
    Public Const DEBIT = 1      '/Used in database, BS, trial
    Public Const CREDIT = 2     '/Used in database, BS, trial

    Public Const METHOD_NEWREF As Integer = 1      '/Used as set method for creating new reference (BS Bal)
    Public Const METHOD_ADJUSTMENT As Integer = 2  '/Used as set method for adjustment (BS Bal)
    Public Const METHOD_ADDREF As Integer = 3      '/Used as set method for creating new reference of (BS Bal) type
    Public Const TYPE_VAT As Integer = 0
    Public Const TYPE_GST As Integer = 1
    Public Const TYPE_LST As Integer = 2
    Public Const TYPE_MIXMODE As Integer = 3
    Public Const COUNTRY_SRILANKA As Integer = 5

    ''' <summary>
    ''' Keys are compared with OrdinalIgnoreCase, so a token looked up as "usd" finds an entry added
    ''' as "USD".
    ''' </summary>
    Public g_CurrencyTokenMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public g_NormalizedCurrencies As New List(Of TallyCurrencyInfo)

    '/Service Helper Variables
    Public g_serverName As String = ""
    Public g_sqlUserName As String = ""
    Public g_sqluserPassword As String = ""
    Public g_compListColSQL As New Collection
    Private m_ledgerGSTCol As New Collection          '/Collection contains all the ledgers that has GST in name
    Private m_ledgerItemNameCol As New Collection '/Collection contains all the item (salable) that mentioned #Misc
    Private m_taxOfGSTLedgers As New Collection       '/The ledger to be debited for taxes (for mixed mode GST)
    Private m_groupParentCol As New Collection         '/Collection contains ALL the parent groups of Accounts by Account name
    ''' <summary>
    ''' When True, the next ReopenBusyObjectsIfConfigChanged call closes the company and opens it
    ''' again.
    ''' </summary>
    Public g_BusyConfigDirty As Boolean = False
    ''' <summary>
    ''' These fields hold the arguments of the last InitializeBusyObjects call so they can be
    ''' replayed. m_CompCode keeps the code without the "Comp" prefix that SQL mode adds.
    ''' </summary>
    Private m_BusyPath As String = ""
    Private m_DataPath As String = ""
    Private m_CompCode As String = ""
    Private m_FinYear As Short = 0
    Private m_UseSQL As Boolean = False
    Private m_ServerInfo As udtServerInfo
#End Region

    ''' <summary>
    ''' Returns True at once when the flag is clear. Otherwise it clears the flag first, so a failed
    ''' reopen is not retried on the next call. It then closes the objects and returns
    ''' InitializeBusyObjects' result, with that call's message in p_ErrStr.
    ''' </summary>
    Public Function ReopenBusyObjectsIfConfigChanged(ByRef p_ErrStr As String) As Boolean
        If Not g_BusyConfigDirty Then
            Return True
        End If
        g_BusyConfigDirty = False
        DisposeBusyObjects()
        Return InitializeBusyObjects(m_BusyPath, m_DataPath, m_CompCode, m_FinYear, p_ErrStr, m_UseSQL, m_ServerInfo)
    End Function

    ''' <summary>
    ''' Stores the arguments first, then creates FI and opens the company. In SQL mode it prefixes
    ''' the code, so "12" becomes "Comp12", and passes the g_ server credentials with the year. On
    ''' success it creates Comp and FI1 and calls Comp.Load. It returns True even when Load reports
    ''' text through p_ErrStr, so callers need to check that string as well as the result.
    ''' </summary>
    Public Function InitializeBusyObjects(ByVal p_BusyPath As String, ByVal p_DataPath As String, ByVal p_CompCode As String, ByVal p_FinYear As Short, ByRef p_ErrStr As String, Optional ByVal p_UseSQL As Boolean = False, Optional ByVal p_ServerInfo As udtServerInfo = Nothing) As Boolean
        Try
            m_BusyPath = p_BusyPath
            m_DataPath = p_DataPath
            m_CompCode = p_CompCode
            m_FinYear = p_FinYear
            m_UseSQL = p_UseSQL
            m_ServerInfo = p_ServerInfo
            FI = CreateObject("Busy2L21.CFixedInterface")
            Dim bOpened As Boolean = False
            Dim strErr As String
            If p_UseSQL Then
                p_CompCode = "Comp" & p_CompCode
                bOpened = CBool(FI.OpenCSDBForYear(p_BusyPath, g_serverName, g_sqlUserName, g_sqluserPassword, p_CompCode, p_FinYear))
            Else
                ' The company is first opened without a year, and the call that takes p_FinYear
                ' runs only if that first open succeeds.
                bOpened = CBool(FI.OpenDB(p_BusyPath, p_DataPath, p_CompCode))
                If bOpened Then
                    bOpened = CBool(FI.OpenDB(p_BusyPath, p_DataPath, p_CompCode, p_FinYear))
                End If
            End If
            If Not bOpened Then
                ' A held lock file is checked first, so file mode reports the exclusive-operation
                ' message before the generic one. The folder lookup uses the unprefixed
                ' m_CompCode.
                If Not p_UseSQL AndAlso IsCompanyExclusivelyLocked(p_DataPath, m_CompCode) Then
                    p_ErrStr = EXCLUSIVE_LOCK_MSG
                ElseIf p_UseSQL AndAlso IsSqlServerReachable() Then
                    p_ErrStr = SQL_COMPANY_BUSY_MSG
                Else
                    p_ErrStr = "Unable to connect to database."
                End If
                FI = Nothing
                Comp = Nothing
                Return False
            End If
            ' Comp and FI1 are only created once the database is open, so a failed open leaves
            ' Comp as Nothing.
            Comp = CreateObject("Busy2L21.CCompany")
            FI1 = CreateObject("Busy2L21.CFixedInterface1")
            strErr = ""
            Comp.Load(strErr)
            p_ErrStr = strErr
            Return True
        Catch ex As Exception
            If Not p_UseSQL AndAlso IsCompanyExclusivelyLocked(p_DataPath, m_CompCode) Then
                p_ErrStr = EXCLUSIVE_LOCK_MSG
            ElseIf p_UseSQL AndAlso FI IsNot Nothing AndAlso IsSqlServerReachable() Then
                p_ErrStr = SQL_COMPANY_BUSY_MSG
            Else
                p_ErrStr = "BUSY is not correctly installed on this PC."
            End If
            FI = Nothing
            Comp = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Opens and closes a connection to master with a 5-second timeout. Any failure, including an
    ''' empty server name, returns False instead of throwing.
    ''' </summary>
    Public Function IsSqlServerReachable() As Boolean
        Try
            If String.IsNullOrWhiteSpace(g_serverName) Then
                Return False
            End If
            Dim connStr As String = String.Format("Server={0};Database=master;User Id={1};Password={2};Connection Timeout=5;", g_serverName, g_sqlUserName, g_sqluserPassword)
            Using conn As New SqlConnection(connStr)
                conn.Open()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when locks.sys exists in the company folder and opening it for reading,
    ''' while sharing read and write, raises an IOException such as a sharing violation. A missing
    ''' folder or file, an access-denied error or any other exception gives False.
    ''' </summary>
    Public Function IsCompanyExclusivelyLocked(ByVal p_DataPath As String, ByVal p_CompCode As String) As Boolean
        Try
            Dim compFolder As String = GetCompanyFolder(p_DataPath, p_CompCode)
            If compFolder = "" Then
                Return False
            End If
            Dim lockFile As String = Path.Combine(compFolder, "locks.sys")
            If Not File.Exists(lockFile) Then
                Return False
            End If
            Try
                Using File.Open(lockFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                End Using
            Catch ioEx As IOException
                Return True
            Catch accessEx As UnauthorizedAccessException
            End Try
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' For a data path D:\Data and code " 12 ", it first tries D:\Data\12. If that folder does not
    ''' exist, it searches the data path for a folder named COMP12. An empty result means no folder
    ''' was found or an input was blank.
    ''' </summary>
    Private Function GetCompanyFolder(ByVal p_DataPath As String, ByVal p_CompCode As String) As String
        If String.IsNullOrWhiteSpace(p_DataPath) OrElse String.IsNullOrWhiteSpace(p_CompCode) Then
            Return ""
        ElseIf Not Directory.Exists(p_DataPath) Then
            Return ""
        Else
            Dim compFolder As String = Path.Combine(p_DataPath, p_CompCode.Trim())
            If Directory.Exists(compFolder) Then
                Return compFolder
            Else
                Return If(Directory.GetDirectories(p_DataPath, "COMP" & p_CompCode.Trim()).FirstOrDefault(), "")
            End If
        End If
    End Function

    ''' <summary>
    ''' FI.CloseDB runs before the references are released. Any error is shown in a message box
    ''' instead of being passed to the caller.
    ''' </summary>
    Public Sub DisposeBusyObjects()
        Try
            If Not IsNothing(FI) Then
                FI.CloseDB()
            End If
            FI = Nothing
            FI1 = Nothing
            Comp = Nothing
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a flat collection of code and name pairs, and rebuilds g_compListColSQL with one
    ''' code per added name. For a database BusyComp12_db whose Company table holds one non-blank
    ''' name, compList gets "12" and then the name. On error the pairs read so far are kept and
    ''' p_ErrStr is set.
    ''' </summary>
    Public Function GetBusyCompListSQL(ByVal p_Server As String, ByVal p_User As String, ByVal p_Password As String, ByRef p_ErrStr As String) As Collection
        Dim compList As New Collection
        g_compListColSQL = New Collection
        Try
            Dim connStr As String = String.Format("Server={0};Database=master;User Id={1};Password={2};Connection Timeout=10;", p_Server, p_User, p_Password)
            Using conn As New SqlConnection(connStr)
                conn.Open()
                Dim sql As String = "SELECT name FROM sys.databases WHERE name LIKE 'BusyComp%_db' ORDER BY name"
                Using cmd As New SqlCommand(sql, conn)
                    Using rdr As SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            Dim dbName As String = rdr("name").ToString()
                            ' In LIKE, % and _ are wildcards and match more names, so the regex
                            ' keeps only names that are exactly BusyComp, digits, then _db.
                            If Regex.IsMatch(dbName, "^BusyComp\d+_db$", RegexOptions.IgnoreCase) Then
                                Dim m As Match = Regex.Match(dbName, "BusyComp(\d+)_db", RegexOptions.IgnoreCase)
                                Dim compCode As String = If(m.Success, m.Groups(1).Value, "")
                                Dim compConnStr As String = String.Format("Server={0};Database={1};User Id={2};Password={3};Connection Timeout=10;", p_Server, dbName, p_User, p_Password)
                                Using compConn As New SqlConnection(compConnStr)
                                    compConn.Open()
                                    Using compCmd As New SqlCommand("SELECT name FROM Company", compConn)
                                        Using compRdr As SqlDataReader = compCmd.ExecuteReader()
                                            While compRdr.Read()
                                                Dim compName As String = compRdr("name").ToString().Trim()
                                                ' Blank company names are skipped, so a database
                                                ' whose Company rows are all blank adds nothing to
                                                ' either collection.
                                                If compName <> "" Then
                                                    g_compListColSQL.Add(compCode)
                                                    compList.Add(compCode)
                                                    compList.Add(compName)
                                                End If
                                            End While
                                        End Using
                                    End Using
                                End Using
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            p_ErrStr = "SQL Connection Error: " & ex.Message
        End Try
        Return compList
    End Function

    ''' <summary>
    ''' Finds databases named BusyComp plus the code plus "_db1" and anything after, and returns the
    ''' last four characters of each name. A name such as BusyComp7_db10001 yields "0001". Errors
    ''' are written to the console and give an empty or partial collection.
    ''' </summary>
    Public Function GetAllFinYearsSQL(ByVal p_Server As String, ByVal p_User As String, ByVal p_Password As String, ByVal p_CompCode As String) As Collection
        Dim finYears As New Collection
        Try
            Dim connStr As String = String.Format("Server={0};Database=master;User Id={1};Password={2};Connection Timeout=10;", p_Server, p_User, p_Password)
            Using conn As New SqlConnection(connStr)
                conn.Open()
                Dim sql As String = "SELECT name FROM sys.databases WHERE name LIKE @pattern ORDER BY name"
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@pattern", "BusyComp" & p_CompCode & "_db1%")
                    Using rdr As SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            Dim dbName As String = rdr("name").ToString()
                            If dbName.Length >= 4 Then
                                finYears.Add(dbName.Substring(dbName.Length - 4))
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("GetAllFinYearsSQL Error: " & ex.Message)
        End Try
        Return finYears
    End Function

    ''' <summary>
    ''' Reads APPPATH\SYSTEM\Server.Txt as text separated by semicolons. With "a;b;c;d" it returns b
    ''' as the server and sets the user to c and the password to d; the first field is ignored. A
    ''' missing file, fewer than four fields or a read error gives empty strings for all three.
    ''' </summary>
    Public Function GetSQLServerUserName(ByRef p_userName As String, ByRef p_Pwd As String, ByVal p_appPath As String) As String
        Try
            Dim serverFile As String = Path.Combine(p_appPath, "SYSTEM", "Server.Txt")
            If Not File.Exists(serverFile) Then
                p_userName = ""
                p_Pwd = ""
                Return ""
            End If
            Dim parts As String() = File.ReadAllText(serverFile).Trim().Split(";"c)
            If parts.Length >= 4 Then
                p_userName = parts(2)
                p_Pwd = parts(3)
                Return parts(1)
            End If
            p_userName = ""
            p_Pwd = ""
            Return ""
        Catch ex As Exception
            MsgBox("Error reading SQL Server credentials: " & ex.Message, MsgBoxStyle.OkOnly)
            p_userName = ""
            p_Pwd = ""
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' With On Error Resume Next, a failing statement is skipped and its field keeps its default,
    ''' so the function never throws. Every Company element overwrites the same fields, so the last
    ''' one wins. Country must be set before State, because the state code lookup uses the country
    ''' code.
    ''' </summary>
    Public Function GetCompConfig() As udtCompConfig
        On Error Resume Next
        Dim strXML As String = CStr(FI.GetCompConfigXML())
        Dim xDoc As XDocument = XDocument.Parse(strXML)
        Dim companies As IEnumerable(Of XElement) = xDoc.Descendants("Company")
        Dim salesTaxType As String
        For Each xCompany As XElement In companies
            GetCompConfig.CompName = CStr(GetNodeValue(xCompany, "CompanyName", UDF_TEXT))
            GetCompConfig.CountryName = CStr(GetNodeValue(xCompany, "Country", UDF_TEXT))
            GetCompConfig.Country = CInt(FI1.CountryName2Code(GetCompConfig.CountryName))
            GetCompConfig.StateName = CStr(GetNodeValue(xCompany, "State", UDF_TEXT))
            GetCompConfig.State = CInt(FI1.StateName2PDCode(GetCompConfig.StateName, GetCompConfig.Country))
            GetCompConfig.DateType = CInt(GetNodeValue(xCompany, "DateType", UDF_INTEGER))
            GetCompConfig.MillionsFormat = CBool(GetNodeValue(xCompany, "FormatForDisplayingNos", UDF_BOOLEAN))
            GetCompConfig.CurFY = CDate(GetNodeValue(xCompany, "CurFY", UDF_DATE))
            GetCompConfig.TimeFormat = CInt(GetNodeValue(xCompany, "TimeFormat", UDF_INTEGER))
            GetCompConfig.DateSeperator = CStr(GetNodeValue(xCompany, "DateSeparator", UDF_TEXT))
            GetCompConfig.DecimalChar = CStr(GetNodeValue(xCompany, "DecimalChar", UDF_TEXT))
            GetCompConfig.CallSalePurcAsSupply = CBool(GetNodeValue(xCompany, "CallSalePurcAsSupply", UDF_BOOLEAN))
            salesTaxType = CStr(GetNodeValue(xCompany.Element("VatGst"), "SalesTaxType", UDF_TEXT))
            ' Because of Option Compare Text, "gst" also matches here. Any value that is not VAT
            ' or GST, including a missing VatGst node, falls back to TYPE_VAT.
            If salesTaxType = "VAT" Then
                GetCompConfig.SalesTaxType = TYPE_VAT
            ElseIf salesTaxType = "GST" Then
                GetCompConfig.SalesTaxType = TYPE_GST
            Else
                GetCompConfig.SalesTaxType = TYPE_VAT
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the payload exactly as it was passed in.
    ''' </summary>
    Public Function RefineTags(ByVal p_Payload As String) As String
        Return p_Payload
    End Function

    ''' <summary>
    ''' Removes every occurrence of the tag followed by a line break and one space. Text where the
    ''' tag has no line break after it, or a different indent, is left as it is. If the Replace call
    ''' throws, the payload comes back unchanged.
    ''' </summary>
    Public Function RemoveUnusedTags(ByVal p_Payload As String, ByVal p_Tag As String) As String
        Try
            Return p_Payload.Replace(p_Tag & Environment.NewLine & " ", "")
        Catch ex As Exception
            Return p_Payload
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the file is absent or was deleted, and False if the check or the delete
    ''' throws.
    ''' </summary>
    Private Function DeleteIfFileExists(ByVal p_filepath As Object) As Boolean
        Try
            If File.Exists(CStr(p_filepath)) Then
                File.Delete(CStr(p_filepath))
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
