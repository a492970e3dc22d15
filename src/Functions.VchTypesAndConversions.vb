' Converts voucher-type names to integer voucher codes and back, and turns the text of child nodes
' into typed values. GetNodeValue sends each field type to the Text2*, GetDateFromStr or
' GetDateTimeFromStr helpers, and uses GetDefaultValue when the conversion raises an error. Other
' functions read voucher type names through an ODBC data source, ask late-bound COM objects for
' company lists and financial years, read a data path file, select a combo item and detect another
' running instance. Option Compare Text makes the =, < and Select Case string comparisons in this
' file case-insensitive, and the name matching here relies on that.
Option Compare Text

Partial Module Functions

    ''' <summary>
    ''' Matching is done on the trimmed name and ignores case, so the upper-case entries such as
    ''' "SALES" are already covered by "Sales", and " sales order " gives SALE_ORDER. Every name
    ''' VchType2BusyFullName can return appears in this list, so turning a code into a name and back
    ''' gives the same constant for the codes that function handles.
    ''' </summary>
    Public Function FullName2VchType(p_Name As String) As Integer
        Select Case Trim(p_Name)
            Case "Op. Bal."
                FullName2VchType = OP_BAL
            Case "Sales", "SALES", "Supply Outward", "SUPPLY OUTWARD", "GST Sales", "Sales Gst"
                FullName2VchType = SALE
            Case "Purchase", "PURCHASE", "Supply Inward", "SUPPLY INWARD"
                FullName2VchType = PURCHASE
            Case "Payment", "PAYMENT"
                FullName2VchType = PAYMENT
            Case "Receipt", "RECEIPT"
                FullName2VchType = RECEIPT
            Case "Journal", "JOURNAL"
                FullName2VchType = JOURNAL
            Case "Contra", "CONTRA"
                FullName2VchType = CONTRA
            Case "Dr.Note", "Dr. Note (w/o Items)", "Debit Note"
                FullName2VchType = DR_NOTE
            Case "Cr. Note", "Cr. Note (w/o Items)", "Credit Note"
                FullName2VchType = CR_NOTE
            Case "Sales Return (Cr. Note)", "'Sup. Out' Return (Cr. Note)"
                FullName2VchType = SALE_RETURN
            Case "Purchase Return (Dr. Note)", "'Sup. In' Return (Dr. Note)"
                FullName2VchType = PURCHASE_RETURN
            Case "Stock Transfer"
                FullName2VchType = STOCK_TRANSFER
            Case "Production"
                FullName2VchType = PRODUCTION
            Case "Unassemble"
                FullName2VchType = UNASSEMBLE
            Case "Stock Journal"
                FullName2VchType = STOCK_JOURNAL
            Case "Material Issue", "Mat. Issued to Party", "Material Out", "Delivery Note"
                FullName2VchType = MATERIAL_ISSUE
            Case "Material Receipt", "Mat. Rcvd. from Party", "Mat. Rcvd. from Part", "Material In", "Receipt Note"
                FullName2VchType = MATERIAL_RECEIPT
            Case "Sales Order"
                FullName2VchType = SALE_ORDER
            Case "Purchase Order"
                FullName2VchType = PURCHASE_ORDER
            Case "Forms Received"
                FullName2VchType = FORMS_RECEIVED
            Case "Forms Issued"
                FullName2VchType = FORMS_ISSUED
            Case "Adjust Excise Amounts"
                FullName2VchType = ADJUST_EXCISE_AMOUNTS
            Case "VAT Journal"
                FullName2VchType = VAT_JOURNAL
            Case "Physical Stock"
                FullName2VchType = PHYSICAL_STOCK
            Case Else
                FullName2VchType = 0 '----- if parameter is invalid then return zero value
        End Select

    End Function

    ''' <summary>
    ''' Reads the first field of each VoucherTypes row through a late-bound ADO connection on a
    ''' fixed ODBC DSN and returns the names in row order in a 1-based Collection. Nothing here
    ''' handles errors, so a failed open or query raises to the caller.
    ''' </summary>
    Public Function GetVchList() As Collection
        Dim l_Conn As Object
        Dim l_Rs As Object
        Dim l_VchList As Collection

        l_Conn = CreateObject("ADODB.CONNECTION")
        l_Rs = CreateObject("ADODB.Recordset")
        l_VchList = New Collection

        l_Conn.open("DSN=TallyODBC64_9000")
        l_Rs.open("SELECT $Name FROM VoucherTypes", l_Conn)

        ' The loop stops once the cursor passes the last row, so an empty table gives an empty
        ' Collection.
        Do While Not l_Rs.EOF
            Dim l_VchName As String = l_Rs.Fields(0).Value
            l_VchList.Add(l_VchName)
            l_Rs.MoveNext()
        Loop

        l_Rs.Close()
        l_Conn.Close()

        Return l_VchList
    End Function

    ''' <summary>
    ''' Reverses FullName2VchType. Sale, purchase and their return types get the Supply wording when
    ''' g_CompConfig.CallSalePurcAsSupply is set, so the result depends on that global setting at
    ''' the time of the call. Codes not listed, PHYSICAL_STOCK among them, return a single space,
    ''' which FullName2VchType trims to an empty string and maps to 0.
    ''' </summary>
    Public Function VchType2BusyFullName(p_VchType As Integer) As String

        Select Case p_VchType
            Case OP_BAL
                VchType2BusyFullName = "Op. Bal."
            Case SALE
                If g_CompConfig.CallSalePurcAsSupply Then
                    VchType2BusyFullName = "Supply Outward"
                Else
                    VchType2BusyFullName = "Sales"
                End If
            Case PURCHASE
                If g_CompConfig.CallSalePurcAsSupply Then
                    VchType2BusyFullName = "Supply Inward"
                Else
                    VchType2BusyFullName = "Purchase"
                End If
            Case SALE_RETURN
                If g_CompConfig.CallSalePurcAsSupply Then
                    VchType2BusyFullName = "'Sup. Out' Return (Cr. Note)"
                Else
                    VchType2BusyFullName = "Sales Return (Cr. Note)"
                End If
            Case PURCHASE_RETURN
                If g_CompConfig.CallSalePurcAsSupply Then
                    VchType2BusyFullName = "'Sup. In' Return (Dr. Note)"
                Else
                    VchType2BusyFullName = "Purchase Return (Dr. Note)"
                End If
            Case PAYMENT
                VchType2BusyFullName = "Payment"
            Case RECEIPT
                VchType2BusyFullName = "Receipt"
            Case JOURNAL
                VchType2BusyFullName = "Journal"
            Case CONTRA
                VchType2BusyFullName = "Contra"
            Case DR_NOTE
                VchType2BusyFullName = "Dr. Note (w/o Items)"
            Case CR_NOTE
                VchType2BusyFullName = "Cr. Note (w/o Items)"
            Case STOCK_TRANSFER
                VchType2BusyFullName = "Stock Transfer"
            Case PRODUCTION
                VchType2BusyFullName = "Production"
            Case UNASSEMBLE
                VchType2BusyFullName = "Unassemble"
            Case STOCK_JOURNAL
                VchType2BusyFullName = "Stock Journal"
            Case MATERIAL_ISSUE
                VchType2BusyFullName = "Mat. Issued to Party"
            Case MATERIAL_RECEIPT
                VchType2BusyFullName = "Mat. Rcvd. from Party"
            Case SALE_ORDER
                VchType2BusyFullName = "Sales Order"
            Case PURCHASE_ORDER
                VchType2BusyFullName = "Purchase Order"
            Case FORMS_RECEIVED
                VchType2BusyFullName = "Forms Received"
            Case FORMS_ISSUED
                VchType2BusyFullName = "Forms Issued"
            Case ADJUST_EXCISE_AMOUNTS
                VchType2BusyFullName = "Adjust Excise Amounts"
            Case VAT_JOURNAL
                VchType2BusyFullName = "VAT Journal"
            Case Else
                VchType2BusyFullName = " "
        End Select


    End Function

    ''' <summary>
    ''' Reads the child named p_NodeStr from a late-bound node and converts it according to
    ''' p_NodeDataType. If the child is missing, ?. yields Nothing instead of throwing. An error
    ''' during conversion jumps to ErrHandler, and the result becomes GetDefaultValue for that type.
    ''' Examples are a non-numeric date part in GetDateFromStr or an impossible date in
    ''' GetDateTimeFromStr. A type with no Case here, such as ft_Currency, leaves the result
    ''' Nothing.
    ''' </summary>
    Public Function GetNodeValue(p_Node As Object, p_NodeStr As String, p_NodeDataType As Integer)

        Dim l_Str As String

        On Error GoTo ErrHandler

        l_Str = CStr(p_Node.element(p_NodeStr)?.value)

        Select Case p_NodeDataType
            Case ft_Text
                GetNodeValue = l_Str
                ' Text fields therefore never come back as Nothing; a missing child gives an empty
                ' string.
                If IsNothing(GetNodeValue) Then GetNodeValue = ""
            Case ft_AutoInc
                ' Text2Int and Text2Long absorb their own conversion errors and return 0, so
                ' numeric fields never reach ErrHandler: "abc" gives 0, not the Empty default.
                GetNodeValue = Text2Int(l_Str)
            Case ft_Integer
                GetNodeValue = Text2Long(l_Str)
            Case ft_Float
                GetNodeValue = FI.Text2Dbl(l_Str)
            Case ft_Boolean
                GetNodeValue = Text2Bool(l_Str)
            Case ft_Date
                GetNodeValue = GetDateFromStr(l_Str)
            Case ft_DateTime
                GetNodeValue = GetDateTimeFromStr(l_Str)
            Case ft_Time
                GetNodeValue = Text2Time(l_Str)
        End Select

        Exit Function

ErrHandler:
        GetNodeValue = GetDefaultValue(p_NodeDataType)

    End Function

    ''' <summary>
    ''' Under On Error Resume Next a failing CLng skips the assignment, and the Err check then
    ''' forces 0. "42" gives 42, while "x" or a value beyond the Long range gives 0.
    ''' </summary>
    Public Function Text2Long(p_Text As String) As Long

        On Error Resume Next

        Text2Long = CLng(p_Text)
        If Err.Number > 0 Then Text2Long = 0

    End Function

    Public Function Text2Int(p_Text As String) As Integer

        On Error Resume Next

        ' CInt also fails outside the Integer range, so "40000" returns 0 instead of raising an
        ' overflow.
        Text2Int = CInt(p_Text)
        If Err.Number > 0 Then Text2Int = 0

    End Function

    ''' <summary>
    ''' Accepts Y, True or T after trimming and ignoring case. Anything else, including "Yes", "1"
    ''' or an empty string, gives False.
    ''' </summary>
    Public Function Text2Bool(p_Text As String) As Boolean

        If CompareStr(p_Text, "Y") = 0 Or CompareStr(p_Text, "True") = 0 Or CompareStr(p_Text, "T") = 0 Then
            Text2Bool = True
        Else
            Text2Bool = False
        End If

    End Function

    ''' <summary>
    ''' Returns 0, -1 or 1 after trimming both strings. By default both are upper-cased first, so "
    ''' abc" and "ABC" compare equal. The ordering test uses the file's text comparison, not ordinal
    ''' character codes.
    ''' </summary>
    Public Function CompareStr(p_Str1 As String, p_Str2 As String, Optional p_CaseSensitive As Boolean = False) As Integer

        Dim l_Str1 As String
        Dim l_Str2 As String

        If p_CaseSensitive = False Then
            l_Str1 = UCase(Trim(p_Str1))
            l_Str2 = UCase(Trim(p_Str2))
        Else
            l_Str1 = Trim(p_Str1)
            l_Str2 = Trim(p_Str2)
        End If

        If l_Str1 = l_Str2 Then
            CompareStr = 0
        ElseIf l_Str1 < l_Str2 Then
            CompareStr = -1
        Else
            CompareStr = 1
        End If

    End Function

    Public Function Text2Time(sStr As String) As String
        Dim iLen As Integer

        On Error GoTo Text2Time_Err

        iLen = Len(sStr)

        Exit Function

Text2Time_Err:
        Err.Number = 0
        Text2Time = ""

    End Function

    ''' <summary>
    ''' Expects exactly three dash-separated parts in day-month-year order: "05-03-2023" passes day
    ''' 5, month 3 and year 2023 to FI.Convert2Date. Any other number of parts returns the Date
    ''' default, 1 January of year 1. A non-numeric part raises a cast error, which GetNodeValue
    ''' catches.
    ''' </summary>
    Public Function GetDateFromStr(p_Datestr As String) As Date

        Dim l_List
        Dim l_Day As Integer
        Dim l_Month As Integer
        Dim l_Year As Integer

        l_List = Split(p_Datestr, "-")
        If UBound(l_List) - LBound(l_List) + 1 = 3 Then
            l_Day = l_List(LBound(l_List))
            l_Month = l_List(LBound(l_List) + 1)
            l_Year = l_List(LBound(l_List) + 2)
            GetDateFromStr = FI.Convert2Date(l_Day, l_Month, l_Year, 1)
        End If

    End Function

    Public Function GetDateTimeFromStr(p_DateTimeStr As String) As Date

        Dim l_List
        Dim l_DateList, l_TimeList
        Dim l_Day As Integer
        Dim l_Month As Integer
        Dim l_Year As Integer
        Dim l_Hr As Integer
        Dim l_Min As Integer
        Dim l_Sec As Integer

        ' Split with no delimiter breaks on spaces, so the text must be a date and a time
        ' separated by one space. Two spaces produce three parts, and the result stays the Date
        ' default.
        l_List = Split(p_DateTimeStr)
        If UBound(l_List) - LBound(l_List) + 1 = 2 Then
            l_DateList = Split(l_List(0), "-")
            l_TimeList = Split(l_List(1), ":")
            If UBound(l_DateList) - LBound(l_DateList) + 1 = 3 And UBound(l_TimeList) - LBound(l_TimeList) + 1 = 3 Then
                l_Day = l_DateList(LBound(l_DateList))
                l_Month = l_DateList(LBound(l_DateList) + 1)
                l_Year = l_DateList(LBound(l_DateList) + 2)
                l_Hr = l_TimeList(LBound(l_TimeList))
                l_Min = l_TimeList(LBound(l_TimeList) + 1)
                l_Sec = l_TimeList(LBound(l_TimeList) + 2)
                ' The parts are taken as day, month and year whatever the current culture's date
                ' order: "05-03-2023 14:07:09" is 5 March 2023.
                GetDateTimeFromStr = New Date(l_Year, l_Month, l_Day, l_Hr, l_Min, l_Sec)
            End If
        End If

    End Function

    ''' <summary>
    ''' Gives GetNodeValue its fallback when a conversion fails. Text becomes an empty string.
    ''' Numeric, date and boolean types all get the VariantType.Empty enum value, which is 0 boxed
    ''' as that enum rather than a typed zero or date. Types not listed return Nothing.
    ''' </summary>
    Private Function GetDefaultValue(p_FldType As Integer) As Object

        Select Case p_FldType
            Case ft_Text
                GetDefaultValue = ""
            Case ft_AutoInc, ft_Integer
                GetDefaultValue = VariantType.Empty
            Case ft_Currency, ft_Float
                GetDefaultValue = VariantType.Empty
            Case ft_Date, ft_DateTime
                GetDefaultValue = VariantType.Empty
            Case ft_Boolean
                GetDefaultValue = VariantType.Empty
        End Select

    End Function

    ''' <summary>
    ''' Maps a voucher code to a node name written without spaces. Codes without an entry, including
    ''' OP_BAL, VAT_JOURNAL and the forms and excise types, give an empty string.
    ''' </summary>
    Private Function getVchHeadNode(p_VchType As Integer) As String

        Select Case p_VchType
            Case SALE
                getVchHeadNode = "Sale"
            Case PURCHASE
                getVchHeadNode = "Purchase"
            Case SALE_RETURN
                getVchHeadNode = "SaleReturn"
            Case PURCHASE_RETURN
                getVchHeadNode = "PurchaseReturn"
            Case STOCK_JOURNAL
                getVchHeadNode = "StockJournal"
            Case STOCK_TRANSFER
                getVchHeadNode = "StockTransfer"
            Case SALE_ORDER
                getVchHeadNode = "SaleOrder"
            Case PURCHASE_ORDER
                getVchHeadNode = "PurchaseOrder"
            Case PRODUCTION
                getVchHeadNode = "Production"
            Case UNASSEMBLE
                getVchHeadNode = "Unassemble"
            Case MATERIAL_ISSUE
                getVchHeadNode = "MaterialIssue"
            Case MATERIAL_RECEIPT
                getVchHeadNode = "MaterialReceipt"
            Case PAYMENT
                getVchHeadNode = "Payment"
            Case RECEIPT
                getVchHeadNode = "Receipt"
            Case JOURNAL
                getVchHeadNode = "Journal"
            Case CONTRA
                getVchHeadNode = "Contra"
            Case DR_NOTE
                getVchHeadNode = "DrNote"
            Case CR_NOTE
                getVchHeadNode = "CrNote"
            Case PHYSICAL_STOCK
                getVchHeadNode = "PhysicalStock"
            Case Else
                getVchHeadNode = ""
        End Select

    End Function

    ''' <summary>
    ''' Creates two COM objects by ProgID and asks the first for the companies under p_Path. If that
    ''' list is empty, no current user name is reported and a company code is, CloseDB is called and
    ''' the list is requested once more. Any exception, including a CreateObject failure for an
    ''' unregistered component, is shown in a message box, and the function then returns Nothing.
    ''' </summary>
    Public Function GetBusyCompList(p_Path As String)

        Dim l_BusyObj As Object
        Dim l_CompList As Object
        Dim l_UserName As String
        Dim l_CompCode As String

        Try
            l_BusyObj = CreateObject("Busy2L21.CFixedInterface")
            Dim l_BusyCmpObj As Object = CreateObject("Busy2L21.CFixedInterface1")

            l_UserName = l_BusyObj.GetCurrentUserName
            l_CompCode = l_BusyCmpObj.GetCompCode

            l_CompList = l_BusyObj.GetCompList(p_Path)
            If l_CompList.Count = 0 And l_UserName = "" And l_CompCode <> "" Then
                l_BusyObj.CloseDB
                l_CompList = l_BusyObj.GetCompList(p_Path)
            End If

            l_BusyObj = Nothing
            Return l_CompList
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns the financial-year list the COM object reports for p_CompCode. On an exception the
    ''' message is shown and Nothing is returned, so callers must check for Nothing.
    ''' </summary>
    Public Function GetAllBusyFinYears(p_CompCode As String)

        Dim l_BusyObj As Object
        Dim l_YearList As Object

        Try
            l_BusyObj = CreateObject("Busy2L21.CFixedInterface1")

            l_YearList = l_BusyObj.GetAllFinYearsOfSpecificCompCode(p_CompCode)

            Return l_YearList
        Catch ex As Exception
            MessageBox.Show("Error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Selects the first item whose text equals p_Str after trimming and ignoring case, which
    ''' raises the combo's SelectedIndexChanged event. With no match, the current selection stays as
    ''' it was.
    ''' </summary>
    Public Sub FindComboIndex(ByRef p_Combo As ComboBox, p_Str As String)

        Dim l_ctr As Long

        For l_ctr = 0 To (p_Combo.Items.Count - 1)
            If CompareStr(p_Combo.Items(l_ctr).ToString(), p_Str) = 0 Then
                p_Combo.SelectedIndex = l_ctr
                Exit For
            End If
        Next l_ctr

    End Sub

    ''' <summary>
    ''' Reads all of SYSTEM\DP.txt under p_BusyPath and trims it, so a trailing newline in the file
    ''' is dropped. A missing file gives an empty string. For "C:\App" the file read is
    ''' "C:\App\SYSTEM\DP.txt".
    ''' </summary>
    Public Function GetBusyDataPath(p_BusyPath As String) As String
        Dim l_DataPathFile As String

        l_DataPathFile = System.IO.Path.Combine(p_BusyPath, "SYSTEM", "DP.txt")

        Dim l_BusyDataPath As String = ""

        If System.IO.File.Exists(l_DataPathFile) Then
            l_BusyDataPath = System.IO.File.ReadAllText(l_DataPathFile)
        End If

        Return l_BusyDataPath.Trim()
    End Function

    ''' <summary>
    ''' Returns True when any process other than the current one has the given name, which defaults
    ''' to the current process's own name, so a second launched instance finds the first. The name
    ''' test ignores case under Option Compare Text, and the Id check stops the current process from
    ''' matching itself.
    ''' </summary>
    Public Function IsApplicationRunning(Optional p_processName As String = "") As Boolean

        Dim l_RunningApps As Process() = Process.GetProcesses()

        If p_processName = "" Then
            p_processName = Process.GetCurrentProcess().ProcessName
        End If

        For Each p As Process In l_RunningApps
            If p.ProcessName = p_processName Then
                If Not p.Id = Process.GetCurrentProcess().Id Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

End Module
