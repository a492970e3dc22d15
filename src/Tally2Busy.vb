' Converts accounting data read over HTTP from the server at txtTallyServer:txtPort into a target
' company that is stored either in folders (rdoAccess) or in SQL (rdoSql). Load fills in defaults,
' lists the target companies for the current mode and reads the source's open company. Choosing a
' company fills its financial years, and choosing a year sets the date pickers. cmdTransfer_Click
' validates the form, opens the target objects, imports masters and then vouchers day by day, and
' shows per-step progress in PB1 and whole-run progress in PB2. cmbComp and lstCompany are kept
' index-aligned, with display names in one and company codes in the other. m_InProcess and the
' shared g_StopFlag let Escape or closing the form end a running transfer at its next check, and
' Option Compare Text makes every string = and <> in the file case-insensitive.
Option Compare Text

Imports System.IO

Public Class Tally2Busy

    ''' <summary>
    ''' Set from FI1.GetCompGUID during a transfer. It is joined to the year with an underscore to
    ''' form the key passed to UpdateCtrTrackingData.
    ''' </summary>
    Private m_CompGUID As String
    ''' <summary>
    ''' True from the start of the import stages until a run ends. Tally2Busy_KeyDown offers to stop
    ''' only while it is set, and Tally2Busy_EnabledChanged refocuses the form only then.
    ''' </summary>
    Private m_InProcess As Boolean
    Private m_Country As String
    ''' <summary>
    ''' Number of leading characters used when the source company name is compared with or looked up
    ''' in cmbComp; longer names are cut with Strings.Left first.
    ''' </summary>
    Public Const COMP_NAME_LEN As Integer = 40
    ''' <summary>
    ''' Created in Tally2Busy_Load after the source company query. cmdMapAccGrp_Click and
    ''' cmdTransfer_Click raise its Click through PerformClick, so both depend on Load having
    ''' reached that point.
    ''' </summary>
    Private WithEvents mnuACGroupMap As ToolStripMenuItem
    Private WithEvents mnuDefaultSTPT As ToolStripMenuItem
    Public g_SQLServerInfo As Object
    Public g_UseSQL As Boolean = False
    ''' <summary>
    ''' Re-entry guard for LoadSQLCompanies. cmbComp_SelectedIndexChanged also reads it, so index
    ''' changes caused while the SQL list is being refilled do not load financial years.
    ''' </summary>
    Private _loadingCompanies As Boolean = False
    ''' <summary>
    ''' Together with _lastServer and _lastPass this forms a cache key. A SQL reload is skipped
    ''' while the flag is set and the trimmed server and password equal the last ones used. Editing
    ''' the server (SQL mode) or the password clears the flag, and switching mode clears all three.
    ''' </summary>
    Private _companiesLoaded As Boolean = False
    Private _lastServer As String = ""
    Private _lastPass As String = ""
    Private _formLoading As Boolean = True

    ''' <summary>
    ''' Checks the form in a fixed order and stops at the first failure with a message and, for most
    ''' checks, focus on the control at fault. The order is install folder, then the mode-specific
    ''' data source, then company, year and source company. Returns True only when every check
    ''' passes; the transfer and the pre-save check proceed only on True.
    ''' </summary>
    Private Function ValidateUserInput() As Boolean
        If Not Directory.Exists(txtBusyPath.Text) Then
            MessageBox.Show("Enter  Valid Busy Installation Path.")
            txtBusyPath.Focus()
            Return False
        End If

        If rdoAccess.Checked Then
            If Not Directory.Exists(txtDataPath.Text) Then
                MessageBox.Show("Enter Valid Busy Data Path.")
                txtDataPath.Focus()
                Return False
            End If
            If cmbComp.SelectedIndex > -1 Then
                ' In folder mode the selected company must exist as a folder, named by its
                ' lstCompany entry, under the data path.
                If Not Directory.Exists(txtDataPath.Text & "\" & lstCompany.Items(cmbComp.SelectedIndex)) Then
                    MessageBox.Show("Data path not valid.")
                    txtDataPath.Focus()
                    Return False
                End If
            End If
        Else
            If Trim(txtDataPath.Text) = "" Then
                MessageBox.Show("Enter SQL Server Name.")
                txtDataPath.Focus()
                Return False
            End If
            ' LoadSQLCompanies clears g_serverName whenever a connection attempt fails, so an
            ' empty value here means no working connection is recorded.
            If g_serverName = "" Then
                MessageBox.Show("SQL connection not established. Please fill Server Name, Username and Password.")
                txtDataPath.Focus()
                Return False
            End If
        End If

        If cmbComp.SelectedIndex = -1 Then
            MessageBox.Show("Select valid Company.")
            cmbComp.Focus()
            Return False
        ElseIf cmbFinYear.Text.Length <> 4 Then
            MessageBox.Show("Enter valid Financial Year.")
            cmbFinYear.Focus()
            Return False
        ElseIf Trim(lblTallyComp.Text) = "" Then
            MessageBox.Show("Tally company not detected, make sure company is open in Tally.")
            Return False
        End If

        Return True
    End Function

    ' Set connection mode (Access vs SQL) and update UI controls
    Private Sub SetConnectionMode(useSQL As Boolean)
        ' Both branches clear cmbComp, lstCompany and cmbFinYear, so no company or year from the
        ' other mode stays selectable. SQL mode prefills the server from g_serverName, fixes the
        ' user to SA as read-only, and leaves the list empty until LoadSQLCompanies runs.
        If useSQL Then
            lblDataPath.Text = "Server Name :"
            cmdBrowseDBPath.Visible = False
            txtDataPath.Text = g_serverName
            txtDataPath.ReadOnly = False
            lblSqlUser.Visible = True
            txtSqlUser.Visible = True
            txtSqlUser.Text = "SA"
            txtSqlUser.ReadOnly = True
            lblSqlPass.Visible = True
            txtSqlPass.Visible = True
            txtSqlPass.PasswordChar = "*"c
            txtSqlPass.Text = g_sqluserPassword
            cmbComp.Items.Clear()
            lstCompany.Items.Clear()
            cmbFinYear.Items.Clear()
            Exit Sub
        End If

        ' In folder mode the data path is recomputed from txtBusyPath each time, which replaces
        ' any server name that had been typed.
        lblDataPath.Text = "Specify Busy Data Folder :"
        cmdBrowseDBPath.Visible = True
        txtDataPath.ReadOnly = False
        txtDataPath.Text = GetBusyDataPath(txtBusyPath.Text)
        lblSqlUser.Visible = False
        txtSqlUser.Visible = False
        lblSqlPass.Visible = False
        txtSqlPass.Visible = False
        cmbComp.Items.Clear()
        lstCompany.Items.Clear()
        cmbFinYear.Items.Clear()
    End Sub

    ''' <summary>
    ''' Builds the XML request for a Day Book export, putting the three dates into SVFROMDATE,
    ''' SVTODATE and SVCURRENTDATE as eight-digit year-month-day text. GetTallyCurrentCompName sends
    ''' today for all three. The voucher loop sends the run's whole range, with the day being
    ''' fetched as the current date.
    ''' </summary>
    Private Function GetTallyPayLoad(p_ReqType As TallyRequestType, p_FromDate As Date, p_ToDate As Date, p_CurrDate As Date) As String
        Dim strPayLoad As String
        strPayLoad = "<ENVELOPE>"
        strPayLoad = strPayLoad & "<HEADER>"
        strPayLoad = strPayLoad & "<VERSION> 1 </VERSION> "
        strPayLoad = strPayLoad & "<TALLYREQUEST> Export </TALLYREQUEST>"
        strPayLoad = strPayLoad & "<TYPE> Data </TYPE>"
        strPayLoad = strPayLoad & "<ID> Day Book </ID>"
        strPayLoad = strPayLoad & "</HEADER>"
        strPayLoad = strPayLoad & "<BODY>"
        strPayLoad = strPayLoad & "<DESC>"
        strPayLoad = strPayLoad & "<STATICVARIABLES>"
        strPayLoad = strPayLoad & "<SVEXPORTFORMAT>$$SysName: XML </SVEXPORTFORMAT>"
        strPayLoad = strPayLoad & "<SVFROMDATE >" & p_FromDate.ToString("yyyyMMdd") & "</SVFROMDATE>"
        strPayLoad = strPayLoad & "<SVTODATE >" & p_ToDate.ToString("yyyyMMdd") & "</ SVTODATE >"
        strPayLoad = strPayLoad & "<SVCURRENTDATE >" & p_CurrDate.ToString("yyyyMMdd") & "</SVCURRENTDATE>"
        strPayLoad = strPayLoad & "</STATICVARIABLES >"
        strPayLoad = strPayLoad & "</DESC >"
        strPayLoad = strPayLoad & "</BODY >"
        strPayLoad = strPayLoad & "</ENVELOPE>"
        Return strPayLoad
    End Function

    ''' <summary>
    ''' Refills the folder-mode lists from GetBusyCompList, first adding a trailing backslash to the
    ''' path text if it lacks one. Each entry adds field 1 to cmbComp and field 2 to lstCompany at
    ''' the same index. With an empty path or no companies, the combo text and the years are cleared
    ''' and lblNoComp is shown.
    ''' </summary>
    Private Sub LoadBusyCompListToCombo()
        cmbComp.Items.Clear()
        lstCompany.Items.Clear()

        Dim colCompList As Object
        If Trim(txtDataPath.Text) <> "" Then
            If Not Trim(txtDataPath.Text).EndsWith("\") Then
                txtDataPath.Text = Trim(txtDataPath.Text) & "\"
            End If
            colCompList = GetBusyCompList(txtDataPath.Text)
            For Each objComp As Object In colCompList
                cmbComp.Items.Add(objComp(1))
                lstCompany.Items.Add(objComp(2))
            Next
        End If

        If cmbComp.Items.Count = 0 Then
            cmbComp.Text = ""
            cmbFinYear.Text = ""
            cmbFinYear.Items.Clear()
            lblNoComp.Visible = True
            Exit Sub
        End If
        lblNoComp.Visible = False
    End Sub

    ' Cache the last server and password to avoid repeated enumeration during keystrokes/focus changes
    Private Sub LoadSQLCompanies()
        ' Runs only in SQL mode, with a non-empty server and password, and not while another load
        ' is under way. The cache key and the module-level connection values are stored before
        ' connecting, with the user fixed to SA. The result is a flat collection of alternating
        ' code and name, read in pairs from index 1: with four entries, i takes 1 and 3, giving
        ' (1,2) and (3,4).
        If _loadingCompanies Then Exit Sub
        If Not rdoSql.Checked Then Exit Sub
        If txtDataPath.Text.Trim() = "" OrElse txtSqlPass.Text.Trim() = "" Then Exit Sub

        Dim strServer As String = txtDataPath.Text.Trim()
        Dim strPass As String = txtSqlPass.Text.Trim()
        If _companiesLoaded AndAlso strServer = _lastServer AndAlso strPass = _lastPass Then Exit Sub

        _lastServer = strServer
        _lastPass = strPass
        g_serverName = txtDataPath.Text.Trim()
        g_sqlUserName = "SA"
        g_sqluserPassword = txtSqlPass.Text.Trim()

        Dim strErr As String = ""
        cmbComp.Text = "Connecting..."
        cmbComp.Enabled = False
        Try
            Dim colComp As Collection = GetBusyCompListSQL(g_serverName, g_sqlUserName, g_sqluserPassword, strErr)
            ' An error text from GetBusyCompListSQL becomes an exception, so the Catch block
            ' handles it exactly like a thrown failure. That block clears g_serverName and the
            ' cache key, so the next trigger tries again.
            If strErr <> "" Then Throw New Exception(strErr)
            ' Set only after the query has returned, so the Items.Clear and the additions below do
            ' not make cmbComp_SelectedIndexChanged load years for a half-filled list.
            _loadingCompanies = True
            cmbComp.Items.Clear()
            lstCompany.Items.Clear()
            For i As Integer = 1 To colComp.Count Step 2
                Dim strCompCode As String = colComp(i).ToString()
                Dim strCompName As String = colComp(i + 1).ToString()
                cmbComp.Items.Add(strCompName)
                lstCompany.Items.Add(strCompCode)
            Next
            _companiesLoaded = True
        Catch ex As Exception
            g_serverName = ""
            _lastServer = ""
            _lastPass = ""
            _companiesLoaded = False
            MsgBox("Connection failed: " & ex.Message, MsgBoxStyle.Critical)
        Finally
            ' Runs on success and on failure alike, so the combo is always re-enabled and, if it
            ' holds any entries, its first one is selected.
            cmbComp.Enabled = True
            If cmbComp.Items.Count > 0 Then
                ' This selection happens while _loadingCompanies is still True, so
                ' cmbComp_SelectedIndexChanged returns at once; the fin year list is filled
                ' below, once the load has succeeded.
                cmbComp.SelectedIndex = 0
            End If
            _loadingCompanies = False
            ' Called directly because the selection above was ignored while the guard was set. It
            ' runs only after a successful load.
            If _companiesLoaded Then cmbComp_SelectedIndexChanged(cmbComp, EventArgs.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Fills cmbFinYear for the selected company, from GetAllFinYearsSQL in SQL mode or
    ''' GetAllBusyFinYears otherwise, using the lstCompany entry at the same index. It then passes
    ''' the last year returned to FindComboIndex. The index check against lstCompany covers the two
    ''' lists being out of step. DisposeBusyObjects runs at the end in both modes.
    ''' </summary>
    Private Sub cmbComp_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbComp.SelectedIndexChanged
        If _loadingCompanies Then Exit Sub
        If cmbComp.SelectedIndex < 0 Then Exit Sub

        cmbFinYear.Items.Clear()
        Dim strLastFinYear As String = ""
        If rdoSql.Checked Then
            If cmbComp.SelectedIndex >= lstCompany.Items.Count Then Exit Sub
            Dim strCompCode As String = lstCompany.Items(cmbComp.SelectedIndex).ToString()
            Dim colFinYears As Collection = GetAllFinYearsSQL(g_serverName, g_sqlUserName, g_sqluserPassword, strCompCode)
            For Each objFinYear As Object In colFinYears
                cmbFinYear.Items.Add(objFinYear)
                strLastFinYear = objFinYear.ToString()
            Next
        Else
            If cmbComp.SelectedIndex >= lstCompany.Items.Count Then Exit Sub
            Dim colFinYears As Object = GetAllBusyFinYears(CStr(lstCompany.Items(cmbComp.SelectedIndex)))
            For Each objFinYear As Object In colFinYears
                cmbFinYear.Items.Add(objFinYear)
                strLastFinYear = objFinYear.ToString()
            Next
        End If

        If strLastFinYear <> "" Then
            Call FindComboIndex(cmbFinYear, strLastFinYear)
        End If
        DisposeBusyObjects()
    End Sub

    ''' <summary>
    ''' A four-character year Y sets the range from 1 April of Y through 31 March of Y+1. Any other
    ''' length leaves the pickers unchanged. Convert.ToDateTime parses the built strings under the
    ''' current culture.
    ''' </summary>
    Private Sub cmbFinYear_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFinYear.SelectedIndexChanged
        If cmbFinYear.Text.Length = 4 Then
            dtpFromDate.Value = Convert.ToDateTime("01-Apr-" & cmbFinYear.Text)
            dtpToDate.Value = Convert.ToDateTime("31-Mar-" & CStr(Convert.ToInt32(cmbFinYear.Text) + 1))
        End If
    End Sub

    ''' <summary>
    ''' Opens the context menu built in Tally2Busy_Load just below the button, aligned with its left
    ''' edge.
    ''' </summary>
    Private Sub cmdConfig_Click(sender As Object, e As EventArgs) Handles cmdConfig.Click
        cmdConfig.ContextMenuStrip.Show(cmdConfig, New Point(0, cmdConfig.Height))
    End Sub

    ''' <summary>
    ''' Opens the account group mapping dialog for the selected company and year. Target objects are
    ''' initialized here only when FI is Nothing. The dialog gets the server address and the company
    ''' folder, formed from the data path and the lstCompany entry with exactly one backslash
    ''' between them.
    ''' </summary>
    Private Sub mnuACGroupMap_Click(sender As Object, e As EventArgs) Handles mnuACGroupMap.Click
        Dim strMsg As String = ""
        Dim colMappedData As New Collection
        Dim useSQL As Boolean = rdoSql.Checked

        If cmbComp.SelectedIndex < 0 Then
            MessageBox.Show("Select Company.")
            Exit Sub
        ElseIf cmbFinYear.Text.Length <> 4 Then
            MessageBox.Show("Enter valid Financial Year.")
            Exit Sub
        End If

        Dim frmMap As frmAccGrpMap
        If FI Is Nothing Then
            Dim strCompCode As String = lstCompany.Items(cmbComp.SelectedIndex)
            Dim intFinYear As Int16 = Convert.ToInt16(cmbFinYear.Text)
            If Not InitializeBusyObjects(Trim(txtBusyPath.Text), Trim(txtDataPath.Text), strCompCode, intFinYear, strMsg, useSQL) Then
                MessageBox.Show(strMsg, "Can't proceed!")
                Exit Sub
            End If
        End If

        frmMap = New frmAccGrpMap
        frmMap.TallyServer = Trim(txtTallyServer.Text) & ":" & Trim(txtPort.Text)
        frmMap.BusyCompFolderPath = Trim(txtDataPath.Text) & IIf(Trim(txtDataPath.Text).EndsWith("\"), "", "\") & lstCompany.Items(cmbComp.SelectedIndex)
        frmMap.Width = 935
        frmMap.Height = 465
        frmMap.ShowDialog()
        ' MappedData is read only when the dialog reports Success, and it is kept only in this
        ' local collection.
        If frmMap.Success Then
            colMappedData = frmMap.MappedData
        End If
    End Sub

    Private Sub mnuDefaultSTPT_Click(sender As Object, e As EventArgs) Handles mnuDefaultSTPT.Click
        MessageBox.Show("Set Default STPT clicked")
    End Sub

    ''' <summary>
    ''' Deletes the duplicate-ledger log next to the executable before accounts are imported. The
    ''' separator is added only when missing: a folder that already ends in a backslash, such as a
    ''' drive root, gets none, and any other folder gets one.
    ''' </summary>
    Private Sub DeleteLedgerChangedLog()
        Dim strLogPath As String = Path.GetDirectoryName(Application.ExecutablePath)
        strLogPath = strLogPath + IIf(Strings.Right(Trim(strLogPath), 1) <> "\", "\", "") & "Tally2BusyDupLedlog.txt"
        If File.Exists(strLogPath) Then
            File.Delete(strLogPath)
        End If
    End Sub

    ''' <summary>
    ''' Works like DeleteLedgerChangedLog but for the duplicate-item log, and runs before the item
    ''' stage.
    ''' </summary>
    Private Sub DeleteItemChangedLog()
        Dim strLogPath As String = Path.GetDirectoryName(Application.ExecutablePath)
        strLogPath = strLogPath + IIf(Strings.Right(Trim(strLogPath), 1) <> "\", "\", "") & "Tally2BusyDupItemlog.txt"
        If File.Exists(strLogPath) Then
            File.Delete(strLogPath)
        End If
    End Sub

    ''' <summary>
    ''' In folder mode, leaving the install path field re-derives the data folder from it. In SQL
    ''' mode the data field holds a server name and is left alone.
    ''' </summary>
    Private Sub txtBusyPath_LostFocus(sender As Object, e As EventArgs) Handles txtBusyPath.LostFocus
        If Not rdoSql.Checked Then
            txtDataPath.Text = GetBusyDataPath(txtBusyPath.Text)
        End If
    End Sub

    ''' <summary>
    ''' Scans drive letters C to Z: Chr(64 + i) gives "C" for i = 3 and "Z" for i = 26. Returns the
    ''' first drive root that holds a BusyWin folder, with a trailing backslash, or an empty string
    ''' when no drive has one.
    ''' </summary>
    Private Function DetectBusyPath() As String
        Dim i As Integer
        Dim strPath As String = ""
        For i = 3 To 26
            Dim strDrive As String = Chr(64 + i).ToString()
            If Directory.Exists(strDrive & ":\BusyWin\") Then
                strPath = strDrive & ":\BusyWin\"
                Exit For
            End If
        Next
        Return strPath
    End Function

    ''' <summary>
    ''' Reuses the menu item's handler; the item exists only once Tally2Busy_Load has built the
    ''' menu.
    ''' </summary>
    Private Sub cmdMapAccGrp_Click(sender As Object, e As EventArgs) Handles cmdMapAccGrp.Click
        mnuACGroupMap.PerformClick()
    End Sub

    ''' <summary>
    ''' The dialog starts in the current data folder. Only a confirmed choice replaces the path and
    ''' reloads the folder-mode company list.
    ''' </summary>
    Private Sub cmdBrowseDBPath_Click(sender As Object, e As EventArgs) Handles cmdBrowseDBPath.Click
        Dim dlgFolder As New FolderBrowserDialog
        dlgFolder.SelectedPath = Trim(txtDataPath.Text)
        If dlgFolder.ShowDialog() = DialogResult.OK Then
            txtDataPath.Text = dlgFolder.SelectedPath
            LoadBusyCompListToCombo()
        End If
    End Sub

    ''' <summary>
    ''' Sets defaults first: this machine as server, port 9000, both masters and vouchers ticked,
    ''' and detected install and data folders. Then it loads the folder-mode company list, shows the
    ''' notice and only then awaits the source company name. The context menu and mnuACGroupMap are
    ''' created after that await, so handlers that use them need Load to have finished.
    ''' </summary>
    Private Async Sub Tally2Busy_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.cmdPreSaveCheck.Visible = False
        Me.lblTallyComp.Text = ""
        g_StopFlag = False

        Me.Height = Me.Height + 50
        Me.Text = "Tally2Busy (Release 2.2)"
        Me.lblStatus.Text = ""

        Dim strTallyCompName As String
        Me.txtTallyServer.Text = Environment.MachineName
        Me.txtPort.Text = "9000"
        If Environment.MachineName = "DEVMACHINE" Then
            Me.txtBusyPath.Text = DetectBusyPath()
            Me.txtDataPath.Text = GetBusyDataPath(Me.txtBusyPath.Text)
            Me.cmdTransfer.Focus()
        Else
            Me.txtBusyPath.Text = DetectBusyPath()
            Me.txtDataPath.Text = GetBusyDataPath(Me.txtBusyPath.Text)
        End If

        Me.chkMasters.Checked = True
        Me.chkVouchers.Checked = True

        ' Initialize SQL username in g_serverName before setting connection mode
        g_serverName = GetSQLServerUserName(g_sqlUserName, g_sqluserPassword, Me.txtBusyPath.Text)
        ' Default to Access mode
        Me.rdoAccess.Checked = True
        ' Setting rdoAccess.Checked fires rdoAccess_CheckedChanged if the state changes, and that
        ' handler makes these same two calls. Repeating them gives the same result and also covers
        ' a box that was already checked.
        Call SetConnectionMode(False)
        Call LoadBusyCompListToCombo()

        If Me.cmbComp.Items.Count = 0 Then
            Me.lblNoComp.Visible = True
        Else
            Me.lblNoComp.Visible = False
        End If

        ShowNotice()
        strTallyCompName = Await GetTallyCurrentCompName()
        ' Each & is doubled so the label shows it literally instead of treating it as a mnemonic
        ' marker.
        Me.lblTallyComp.Text = Replace(strTallyCompName, "&", "&&")
        If Trim(strTallyCompName) <> "" Then
            ' Passes the first COMP_NAME_LEN characters of the trimmed source company name to
            ' FindComboIndex with cmbComp.
            Call FindComboIndex(Me.cmbComp, Strings.Left(Trim(strTallyCompName), COMP_NAME_LEN))
        End If

        Dim mnuContextMenu As New ContextMenuStrip
        Me.mnuACGroupMap = New ToolStripMenuItem("A/C Group Mapping")

        mnuContextMenu.Items.Add(mnuACGroupMap)

        ' In debug mode the extra menu entry is added and the configuration button is shown.
        ' Otherwise the mapping button takes its place, placed 20 pixels left of cmdConfig.
        If g_DebugMode = True Then
            Me.mnuDefaultSTPT = New ToolStripMenuItem("Set Default Sale/Purchase Type")
            mnuContextMenu.Items.Add(mnuDefaultSTPT)

            Me.cmdMapAccGrp.Visible = False
            Me.cmdConfig.Visible = True
        Else
            Me.cmdMapAccGrp.Left = Me.cmdConfig.Left - 20
            Me.cmdMapAccGrp.Visible = True
            Me.cmdConfig.Visible = False
        End If

        Me.cmdConfig.ContextMenuStrip = mnuContextMenu

    End Sub

    ''' <summary>
    ''' Runs a full transfer in this order: open the target objects, optional group mapping,
    ''' currency normalization, masters, vouchers day by day, then the tracking status. Each Await
    ''' and DoEvents lets the UI handle input, so Escape can set g_StopFlag between stages. Every
    ''' exit path must re-enable Panel1, Panel2, cmdPreSaveCheck and cmdTransfer, as each branch
    ''' below does.
    ''' </summary>
    Private Async Sub cmdTransfer_Click(sender As Object, e As EventArgs) Handles cmdTransfer.Click

        If ValidateUserInput() = False Then Exit Sub
        g_StopFlag = False
        Dim strErrStr As String = ""
        Dim strBusyDBPath, strDataPath, strCompCode As String
        Dim intFinYear As Int16

        strBusyDBPath = Me.txtBusyPath.Text
        strDataPath = Me.txtDataPath.Text
        strCompCode = Me.lstCompany.Items(Me.cmbComp.SelectedIndex)
        intFinYear = Convert.ToInt16(Me.cmbFinYear.Text) 'financial year to be imported

        Dim strTallyServer As String
        strTallyServer = Trim(Me.txtTallyServer.Text) & ":" & Trim(Me.txtPort.Text)

        Dim strCompGUID As String = ""
        Dim strErrLogPath As String
        ' Three paths are derived: the error log beside the executable, the company folder (data
        ' path plus company code), and the mapping file inside that folder. For example, data path
        ' D:\Data and code C1 give D:\Data\C1\Tally2BusyAccGrpMap.txt.
        strErrLogPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        strErrLogPath = strErrLogPath + IIf(Strings.Right(Trim(strErrLogPath), 1) <> "\", "\", "") & "Tally2BusyErrorlog.txt"

        Dim strBusyDataPath As String
        strBusyDataPath = strDataPath & IIf(Strings.Right(Trim(strDataPath), 1) <> "\", "\", "") & strCompCode

        Dim strAccGrpMapFile As String
        strAccGrpMapFile = strBusyDataPath & IIf(Strings.Right(Trim(strBusyDataPath), 1) <> "\", "\", "") & "Tally2BusyAccGrpMap.txt"

        ' Inputs and both action buttons stay disabled for the whole run and are enabled again on
        ' every exit.
        Me.Panel1.Enabled = False
        Me.Panel2.Enabled = False
        Me.cmdPreSaveCheck.Enabled = False
        Me.cmdTransfer.Enabled = False

        ' At least one of masters or vouchers must be ticked; otherwise nothing is opened and the
        ' form is restored.
        If Me.chkMasters.Checked = True Or Me.chkVouchers.Checked = True Then
            'initialized error log first
            If System.IO.File.Exists(strErrLogPath) = True Then
                ' Because the log is deleted here, a log file found at the end must have been
                ' written during this run, which decides between Completed and Partial Completed.
                System.IO.File.Delete(strErrLogPath)
            End If

            Dim useSQL As Boolean = Me.rdoSql.Checked

            ' For SQL mode, SQL connection is configured in module level variables
            If useSQL Then
                ' Same condition as in ValidateUserInput, checked again here so the form can be
                ' restored before leaving.
                If g_serverName = "" Then
                    MessageBox.Show("SQL connection not established. Fill Server Name, Username and Password first.")
                    Me.Panel1.Enabled = True : Me.Panel2.Enabled = True
                    Me.cmdPreSaveCheck.Enabled = True : Me.cmdTransfer.Enabled = True
                    Exit Sub
                End If
            End If

            ' strErrStr carries the error message here and in every later step, so it is
            ' cleared before steps whose message is checked.
            If Not InitializeBusyObjects(strBusyDBPath, strDataPath, strCompCode, intFinYear, strErrStr, useSQL) Then
                MessageBox.Show(strErrStr, "Can't proceed!")
                Me.cmdPreSaveCheck.Enabled = True : Me.cmdTransfer.Enabled = True
                Me.Panel1.Enabled = True : Me.Panel2.Enabled = True
                Exit Sub
            End If

            ' When IsAccGrpMapDone reports no mapping for the company folder, the user may open
            ' the mapping dialog now. The map used for the import is read later from
            ' Tally2BusyAccGrpMap.txt, if that file exists.
            If IsAccGrpMapDone(strBusyDataPath) = False Then
                If MessageBox.Show("Do you want to map account groups?", "Confirmation", MessageBoxButtons.YesNo) = vbYes Then
                    Me.mnuACGroupMap.PerformClick()
                End If
            End If

            ' The same key is reused for the final Completed or Partial Completed record.
            m_CompGUID = FI1.GetCompGUID
            strCompGUID = m_CompGUID & "_" & intFinYear
            Call UpdateCtrTrackingData("Tally2Busy", "Data Conversion", "InProcess", strErrStr, strCompGUID)
            Me.lblNotify.Visible = False

            '==============Normalize Tally Currencies
            ' In tally both foreign and base currencies can be present with different symbol.
            ' But busy only has symbol field.
            ' So for base currency we will make symbols as blank and update the same in currencies.
            Dim strNormalizeMsg As String = ""
            NormalizeTallyCurrencies(strTallyServer, "", strNormalizeMsg)

            ' Normalization problems do not stop the run; their message is only logged.
            If Trim(strNormalizeMsg) <> "" Then
                LogError(strBusyDBPath, strNormalizeMsg) 'only writes msg in error log
            End If

        Else
            MessageBox.Show("Select options to import.")
            Me.cmdPreSaveCheck.Enabled = True : Me.cmdTransfer.Enabled = True
            Me.Panel1.Enabled = True : Me.Panel2.Enabled = True
            Exit Sub

        End If

        ' From here until the end of the run, Escape can raise a stop request.
        m_InProcess = True
        ' Mono leaves the window without keyboard focus after a dialog (the group mapping, the
        ' questions above), so the form takes it for Escape to reach Tally2Busy_KeyDown.
        Me.Focus()
        Dim strPayLoad As String = "" ' string containing xml request
        Dim strResponse As String
        ' Master order: account groups from an in-memory response, then the ledgers and stock
        ' items fetched into files, currencies, accounts, and finally stock groups, units,
        ' material centres and items.
        If Me.chkMasters.Checked = True Then
            '================================
            'Fetch Master Data from Tally

            Dim colAccGrpMap = New Collection
            ' Without a mapping file, colAccGrpMap stays empty and the group import runs with no
            ' mappings.
            If IO.File.Exists(strAccGrpMapFile) Then
                colAccGrpMap = GetAccGrpMapFromLog(strBusyDataPath)
            End If

            strPayLoad = "<ENVELOPE><HEADER><VERSION>1</VERSION><TALLYREQUEST>Export</TALLYREQUEST><TYPE>Collection</TYPE><ID>All Masters</ID></HEADER>"
            strPayLoad = strPayLoad & "<BODY>"
            strPayLoad = strPayLoad & "<DESC><STATICVARIABLES><SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT></STATICVARIABLES>"
            strPayLoad = strPayLoad & "<TDL><TDLMESSAGE><COLLECTION NAME=""All Masters"" ISMODIFY=""No""><TYPE>Group</TYPE><FETCH>*.*</FETCH></COLLECTION></TDLMESSAGE></TDL>"
            strPayLoad = strPayLoad & "</DESC></BODY></ENVELOPE>"
            Me.lblStatus.Text = "Fetching A/C Group Data from Tally"

            ' HEAVY CALL - Async wrapper
            strResponse = Await GetTallyResponseAsync(strTallyServer, strPayLoad, strErrStr)

            ' An empty response skips the group import and only writes strErrStr to the console;
            ' the run goes on to ledgers.
            If strResponse <> "" Then
                Call ImportAccountGroupsTallyToBusy(strResponse, strBusyDBPath, colAccGrpMap, strErrStr, Me.PB1)
                Me.PB2.Value = 20
            Else
                Console.WriteLine("Error: " & strErrStr)
            End If

            '===========================================
            'Get Ledgers Data
            Me.PB1.Value = 0
            ' strErrStr is cleared so the ledger fetch starts without the group step's message.
            strResponse = ""
            strErrStr = ""

            strPayLoad = "<ENVELOPE><HEADER><VERSION>1</VERSION><TALLYREQUEST>Export</TALLYREQUEST><TYPE>Collection</TYPE><ID>All Masters</ID></HEADER>"
            strPayLoad = strPayLoad & "<BODY>"
            strPayLoad = strPayLoad & "<DESC><STATICVARIABLES><SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT>"
            strPayLoad = strPayLoad & "</STATICVARIABLES>"
            strPayLoad = strPayLoad & "<TDL><TDLMESSAGE><COLLECTION NAME=""All Masters"" ISMODIFY=""No""><TYPE>Ledger</TYPE><FETCH>*.*</FETCH></COLLECTION></TDLMESSAGE></TDL>"
            strPayLoad = strPayLoad & "</DESC></BODY></ENVELOPE>"

            Me.lblStatus.Text = "Fetching A/C Master Data from Tally"
            System.Windows.Forms.Application.DoEvents()

            ' Both fetched files sit in the application base folder and are overwritten on every
            ' run: TallyLedgers.xml for ledgers and TallyMasters.xml for the stock item request.
            Dim strCurrentDir As String = System.AppDomain.CurrentDomain.BaseDirectory
            Dim strFilePath As String = Path.Combine(strCurrentDir, "TallyLedgers.xml")

            ' The returned flag says whether the ledger file was written; the currency and account
            ' work below runs only when it is True.
            Dim blnLedgerFileCreated As Boolean = Await GetTallyResponseToFileAsync(strTallyServer, strPayLoad, strErrStr, strFilePath)

            strPayLoad = "<ENVELOPE>< HEADER >< VERSION > 1 </ VERSION >< TALLYREQUEST > Export </ TALLYREQUEST >"
            strPayLoad = strPayLoad & "< TYPE > Data </ TYPE >< ID > List of Accounts</ ID ></ HEADER >< BODY >< DESC >< STATICVARIABLES >"
            strPayLoad = strPayLoad & "<AccountType>Stock Items</AccountType>"
            strPayLoad = strPayLoad & "< SVEXPORTFORMAT >$$SysName: XML </ SVEXPORTFORMAT > </ STATICVARIABLES ></ DESC > </ BODY ></ ENVELOPE > "

            ' ================ Masters import from file instead of variable so in case the data you are fetching is too large
            strFilePath = Path.Combine(strCurrentDir, "TallyMasters.xml")
            Me.lblStatus.Text = "Fetching Item Masters Data from Tally" : System.Windows.Forms.Application.DoEvents() 'To fetch the updated status at UI : Lables / Progress Bar etc
            Dim blnItemFileCreated As Boolean = Await GetTallyResponseToFileAsync(strTallyServer, strPayLoad, strErrStr, strFilePath)

            ' PB2 tracks the master stage in fixed steps: 20 after groups, 30 after fetching, 40
            ' after accounts, 60 and 80 through units and material centres, and 100 after items.
            Me.PB2.Value = 30
            ' A stop requested during the fetches skips the account import. The item stage checks
            ' the flag again on its own.
            If g_StopFlag = False Then
                Call DeleteLedgerChangedLog()

                If blnLedgerFileCreated Then
                    'if Multicurrency then first import currency masters other all the imports will fail.
                    Dim bMultiCurrencyOption As Boolean = False
                    ' Currencies are counted from TallyMasters.xml, and getTotalMasterCount fills
                    ' colCurrencyNames with their names.
                    Dim strTallyMastersFPath As String = Path.Combine(strCurrentDir, "TallyMasters.xml")
                    Dim colCurrencyNames As New Collection
                    getTotalMasterCount(strTallyMastersFPath, "Currency", Me.PB1, Me.lblStatus, strErrStr, False, False, False, colCurrencyNames)
                    Dim lngCurrencyCount As Long = colCurrencyNames.Count
                    Me.PB1.Value = 0
                    System.Windows.Forms.Application.DoEvents()

                    Dim bMultiCurrency As Boolean = False
                    ' Zero currencies leave multi-currency off. One currency needs it only when
                    ' IsIndianBaseCurrency rejects its name. Two or more always need it.
                    If lngCurrencyCount > 1 Then
                        ' Multiple currencies -> multi-currency required
                        bMultiCurrency = True
                    ElseIf lngCurrencyCount = 1 Then
                        ' Single currency: check if it's Indian base currency
                        bMultiCurrency = Not IsIndianBaseCurrency(colCurrencyNames.Item(1).ToString())
                    End If

                    If bMultiCurrency = True Then
                        ' If the target company lacks the option, EnableMultiCurrency tries to
                        ' turn it on and ReopenBusyObjectsIfConfigChanged reopens the objects.
                        ' Comp.multicurrency is then read again to see whether the change took
                        ' effect. A failure is logged, and currencies are still imported with the
                        ' option off.
                        If Comp.multicurrency Then
                            bMultiCurrencyOption = True
                        Else
                            ' Try to enable Multicurrency option
                            Dim strWarn As String = ""
                            EnableMultiCurrency(strWarn)
                            ReopenBusyObjectsIfConfigChanged(strWarn)

                            bMultiCurrencyOption = Comp.multicurrency

                            If bMultiCurrencyOption = False Then
                                LogError(strBusyDBPath, "Multi-currency could not be enabled in Busy: " & strWarn)
                            End If
                        End If

                        ' bMultiCurrencyOption tells ImportMastersFromFile whether the target has
                        ' the option switched on.
                        ImportMastersFromFile(strTallyMastersFPath, strBusyDBPath, strErrStr, Me.PB1, Me.lblStatus, "Currency", bMultiCurrencyOption)
                        Me.PB1.Value = 0
                        System.Windows.Forms.Application.DoEvents()
                    End If

                    ' Both flags start True and are shared by the two counting passes below.
                    Dim blnCanImportItems, blnCanImportLedgers As Boolean
                    blnCanImportLedgers = True : blnCanImportItems = True

                    ' These passes count records and check that items and ledgers can be imported.
                    ' If either reports failure, the run stops before accounts and items are imported.
                    Call getTotalMasterCount(strFilePath, "Item", Me.PB1, Me.lblStatus, strErrStr, True, blnCanImportItems, blnCanImportLedgers)

                    ' strFilePath is switched back to the ledger file; during the item check above
                    ' it still pointed at TallyMasters.xml.
                    strFilePath = Path.Combine(strCurrentDir, "TallyLedgers.xml")
                    Call getTotalMasterCount(strFilePath, "Account", Me.PB1, Me.lblStatus, strErrStr, True, blnCanImportItems, blnCanImportLedgers)

                    Me.PB1.Value = 0
                    System.Windows.Forms.Application.DoEvents()

                    ' This exit disposes the target objects and restores the form. It writes no
                    ' tracking status and leaves g_StopFlag unchanged.
                    If blnCanImportLedgers = False Or blnCanImportItems = False Then
                        m_InProcess = False : DisposeBusyObjects()
                        Me.PB1.Value = 0 : Me.PB2.Value = 0 : Me.lblStatus.Text = ""
                        Me.cmdPreSaveCheck.Enabled = True : Me.cmdTransfer.Enabled = True
                        Me.Panel1.Enabled = True : Me.Panel2.Enabled = True : Me.lblNotify.Visible = True
                        Exit Sub
                    End If

                    '===================================================
                    'To import account Masters - We need to create hierarchy
                    'So it will add some delay due to serial processing.
                    Call ImportMastersFromFile(strFilePath, strBusyDBPath, strErrStr, Me.PB1, Me.lblStatus, "Account", bMultiCurrencyOption, colAccGrpMap)
                    Me.PB2.Value = 40
                    System.Windows.Forms.Application.DoEvents()
                Else
                    Console.WriteLine("Error: " & strErrStr)
                End If
            End If

            Me.PB1.Value = 0
            System.Windows.Forms.Application.DoEvents()
            strResponse = "" : strErrStr = ""

            ' Set to TallyMasters.xml again for the item stage, whichever branch ran above.
            strFilePath = Path.Combine(strCurrentDir, "TallyMasters.xml")

            Me.PB2.Value = 50
            System.Windows.Forms.Application.DoEvents()
            ' The item stage depends only on blnItemFileCreated, not on whether the ledger file
            ' was written.
            If g_StopFlag = False Then
                Call DeleteItemChangedLog()
                If blnItemFileCreated Then

                    Me.lblStatus.Text = "Processing Item Data"
                    ' Stock groups, units, material centres and items are imported in this order,
                    ' all from TallyMasters.xml.
                    Call ImportItemGroupMasterTallyToBusy(File.ReadAllText(strFilePath), strErrStr, Me.PB1)
                    Call ImportMastersFromFile(strFilePath, strBusyDBPath, strErrStr, Me.PB1, Me.lblStatus, "Unit")
                    Me.PB2.Value = 60
                    System.Windows.Forms.Application.DoEvents()

                    Call ImportMastersFromFile(strFilePath, strBusyDBPath, strErrStr, Me.PB1, Me.lblStatus, "Material Center")
                    Me.PB2.Value = 80
                    System.Windows.Forms.Application.DoEvents()
                    ' Messages from the unit and material centre imports are discarded before the
                    ' item import.
                    strErrStr = ""

                    Call ImportMastersFromFile(strFilePath, strBusyDBPath, strErrStr, Me.PB1, Me.lblStatus, "Item")

                    '=================================================
                    Me.PB2.Value = 100
                    System.Windows.Forms.Application.DoEvents()

                Else
                    Console.WriteLine("Error: " & strErrStr)
                End If
            End If

            strResponse = ""

            ' When only masters are ticked, success is reported here; with vouchers ticked, the
            ' voucher stage reports instead.
            If Me.chkVouchers.Checked = False And g_StopFlag = False Then
                MessageBox.Show("Master Import Done.", "Imported Successfully")
            End If

        End If

        ' Runs without the master stage when only vouchers are ticked; a stop during the masters
        ' skips it.
        If g_StopFlag = False And Me.chkVouchers.Checked Then

            Dim colDupLedgers As Collection
            Dim colDupItems As Collection

            ' The duplicate ledger and item lists are read once and passed to every day's import.
            colDupLedgers = GetDupLedgersListFromLog(ACC_MAST)
            colDupItems = GetDupLedgersListFromLog(ITEM_MAST)

            Dim dtmFromDate As Date, dtmToDate As Date, dtmCurrentDate As Date
            Dim lngNoOfDays As Long, lngIteration As Long
            dtmFromDate = Me.dtpFromDate.Value
            dtmToDate = Me.dtpToDate.Value
            dtmCurrentDate = dtmFromDate

            ' The day count is inclusive: DateDiff gives 364 for a 365-day year, and adding one
            ' gives 365 iterations. After day 73, PB2 is 73 / 365 * 100 = 20.
            lngNoOfDays = DateDiff(DateInterval.Day, dtmFromDate, dtmToDate) + 1
            lngIteration = 0

            'Get all Busy voucher types collection based on Tally vch type names (Reserved and custom types)
            Dim colVchTypes As Collection
            ' Voucher types and the sale/purchase types from CreateSTPT are prepared once, before
            ' the day loop.
            colVchTypes = Await GetVchTypeListFromTally(strTallyServer)

            Call CreateSTPT(strBusyDBPath, strErrStr, Me.PB1, Me.lblStatus)

            'Duplicate-voucher answers and bill sundries, carried from day to day
            Dim colDupVchKeys As New Collection
            Dim blnAppToAllVch As Boolean = False
            Dim strUserChoiceForDupVch As String = ""
            Dim colBS As Collection
            colBS = New Collection
            Dim blnSalePurRetEnabled As Boolean = False

            'Switches turned on and warnings given, carried from day to day
            Dim blnAccVchModeWarningGiven As Boolean = False
            Dim colAccVchSeriesCode As Collection
            colAccVchSeriesCode = New Collection
            Dim blnSalePurchaseOrderWarningGiven As Boolean = False

            ' For a company that is not double-entry, switchOffSingleEntry runs first.
            ' ReopenBusyObjectsIfConfigChanged then reopens the objects if the configuration
            ' changed, and its message is logged, not shown.
            If Not Comp.DoubleEntry Then
                Call switchOffSingleEntry(strErrStr)
            End If

            Dim strMsg As String = ""
            Call ReopenBusyObjectsIfConfigChanged(strMsg)

            If Trim(strMsg) <> "" Then
                LogError(strBusyDBPath, strMsg)
            End If

            ' Sends one request per day from the from-date onward. The loop ends after the
            ' to-date, or when g_StopFlag is set, which is checked before each day.
            Do While Not g_StopFlag
                lngIteration = lngIteration + 1

                Me.lblStatus.Text = "Fetching Vch Data from Tally(" & dtmCurrentDate.ToString("dd-MMM-yyyy") & ")"
                strPayLoad = GetTallyPayLoad(TallyRequestType.Voucher_Request, dtmFromDate, dtmToDate, dtmCurrentDate)

                strErrStr = ""
                Me.lblStatus.Text = "Importing Vch Data(" & dtmCurrentDate.ToString("dd-MMM-yyyy") & ")"
                System.Windows.Forms.Application.DoEvents()
                ' A day with an error or an empty response only writes to the console, and the
                ' loop moves on to the next day.
                Dim strVchResponse As String = Await GetTallyResponseAsync(strTallyServer, strPayLoad, strErrStr)

                If strErrStr = "" And strVchResponse <> "" Then

                    ' Above 100,000,000 characters the response goes through the file route, which
                    ' also receives lblStatus. Otherwise the string goes straight to
                    ' ImportVouchersTallyToBusy with the same carried-over collections and flags.
                    If strVchResponse.Length > 100000000 Then
                        ' Very large responses are written to a file and imported from there to limit memory use.
                        Dim dataPath As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "TallyVouchers.xml")
                        System.IO.File.WriteAllText(dataPath, strVchResponse)
                        strVchResponse = Nothing
                        ImportVouchersFromFile(dataPath, strBusyDBPath, colVchTypes, colDupLedgers, colDupItems, strErrStr, Me.PB1, Me.lblStatus, colDupVchKeys, blnAppToAllVch, strUserChoiceForDupVch, colBS, blnSalePurRetEnabled, blnAccVchModeWarningGiven, colAccVchSeriesCode, blnSalePurchaseOrderWarningGiven, chkMasters.Checked)
                    Else
                        Call ImportVouchersTallyToBusy(strVchResponse, strBusyDBPath, colVchTypes, colDupLedgers, colDupItems, strErrStr, Me.PB1, colDupVchKeys, blnAppToAllVch, strUserChoiceForDupVch, colBS, blnSalePurRetEnabled, blnAccVchModeWarningGiven, colAccVchSeriesCode, blnSalePurchaseOrderWarningGiven, Me.chkMasters.Checked)
                    End If

                Else
                    Console.WriteLine("Error: " & strErrStr)

                End If

                dtmCurrentDate = dtmCurrentDate.AddDays(1)
                ' Assigning the Double to Value rounds it, and the last day gives exactly 100.
                PB2.Value = ((lngIteration / lngNoOfDays) * 100)
                If dtmCurrentDate > dtmToDate Then
                    Exit Do
                End If

            Loop

            ' No completion message appears when the loop ended because of a stop request.
            If g_StopFlag = False Then MessageBox.Show("Voucher Import Done.", "Imported Successfully")

        End If

        ' A stopped run records no final tracking status. A finished run records Partial Completed
        ' when the error log exists, and can then open it in notepad.exe, or Completed otherwise.
        If g_StopFlag = False Then
            If IO.File.Exists(strErrLogPath) = True Then
                Call UpdateCtrTrackingData("Tally2Busy", "Data Conversion", "Partial Completed", strErrStr, strCompGUID)
                If MessageBox.Show("Task Completed with some error. Show Log File?", "Show Error Log", MessageBoxButtons.YesNo) = MsgBoxResult.Yes Then
                    Process.Start("notepad.exe", strErrLogPath)
                End If
            Else
                Call UpdateCtrTrackingData("Tally2Busy", "Data Conversion", "Completed", strErrStr, strCompGUID)

            End If
        End If

        ' Shared cleanup for finished and stopped runs: clears both flags so the next run starts
        ' fresh, disposes the target objects and restores the form.
        m_InProcess = False : g_StopFlag = False : DisposeBusyObjects()
        Me.PB1.Value = 0 : Me.PB2.Value = 0 : Me.lblStatus.Text = ""
        Me.cmdPreSaveCheck.Enabled = True : Me.cmdTransfer.Enabled = True
        Me.Panel1.Enabled = True : Me.Panel2.Enabled = True : Me.lblNotify.Visible = True

    End Sub

    ''' <summary>
    ''' Sends today's Day Book request to the source server and reads the first SVCURRENTCOMPANY
    ''' element of the reply, after passing it through RemoveJunkChars three times. An empty reply
    ''' or any parse error gives an empty string, which ValidateUserInput treats as no source
    ''' company.
    ''' </summary>
    Private Async Function GetTallyCurrentCompName() As Task(Of String)
        Dim strTallyCompName As String = ""
        Dim strTallyServer, strResponse, strPayLoad, strErrStr As String

        strTallyServer = Trim(Me.txtTallyServer.Text) & ":" & Trim(Me.txtPort.Text)
        strPayLoad = GetTallyPayLoad(TallyRequestType.Voucher_Request, Today(), Today(), Today())
        strResponse = ""
        strErrStr = ""


        strResponse = Await GetTallyResponseAsync(strTallyServer, strPayLoad, strErrStr)

        If strResponse <> "" Then
            strResponse = RemoveJunkChars(strResponse, 1)
            strResponse = RemoveJunkChars(strResponse, 2)
            strResponse = RemoveJunkChars(strResponse, 3)

            Try
                strTallyCompName = XDocument.Parse(strResponse).Descendants("SVCURRENTCOMPANY").Value
            Catch ex As Exception
                strTallyCompName = ""
            End Try
        Else
            strTallyCompName = ""
        End If

        Return strTallyCompName
    End Function

    Private Async Sub cmdRefreshTally_Click(sender As Object, e As EventArgs) Handles cmdRefreshTally.Click
        Dim strTallyCompName As String = ""
        strTallyCompName = Await GetTallyCurrentCompName()

        ' The label is refreshed the same way as in Tally2Busy_Load.
        Me.lblTallyComp.Text = Replace(strTallyCompName, "&", "&&")
        If Trim(strTallyCompName) <> "" And CompareStr(Strings.Left(Trim(strTallyCompName), COMP_NAME_LEN), Strings.Left(Trim(Me.cmbComp.Text), COMP_NAME_LEN), False) Then
            'above condition will only select matching tally company in combo when it differs from the current selection
            Call FindComboIndex(Me.cmbComp, Strings.Left(Trim(strTallyCompName), COMP_NAME_LEN))
        End If

    End Sub

    ''' <summary>
    ''' A check-only pass that fetches ledgers and stock items into memory and asks
    ''' CanImportTallyLedgers and CanImportItemsTallyToBusy whether they can be imported, showing
    ''' any message. It does not call InitializeBusyObjects. Returns False if either check failed
    ''' and True otherwise, including when only vouchers are ticked or a stop skipped the checks.
    ''' </summary>
    Private Async Function PreSaveCheck() As Task(Of Boolean)
        g_StopFlag = False
        Dim strErrStr As String = ""
        Dim strBusyDBPath, strDataPath, strCompCode As String
        Dim intFinYear As Int16

        strBusyDBPath = Me.txtBusyPath.Text
        strDataPath = Me.txtDataPath.Text
        strCompCode = Me.lstCompany.Items(Me.cmbComp.SelectedIndex)
        intFinYear = Convert.ToInt16(Me.cmbFinYear.Text) 'financial year to be imported

        Dim strTallyServer As String

        strTallyServer = Trim(Me.txtTallyServer.Text) & ":" & Trim(Me.txtPort.Text)

        Dim colItems = New Collection
        Dim colDupLedgerList = New Collection

        Dim strErrLogPath As String
        strErrLogPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath)
        strErrLogPath = strErrLogPath + IIf(Strings.Right(Trim(strErrLogPath), 1) <> "\", "\", "") & "Tally2BusyErrorlog.txt"

        Dim strBusyDataPath As String
        strBusyDataPath = strDataPath & IIf(Strings.Right(Trim(strDataPath), 1) <> "\", "\", "") & strCompCode

        Dim strAccGrpMapFile As String
        strAccGrpMapFile = strBusyDataPath & IIf(Strings.Right(Trim(strBusyDataPath), 1) <> "\", "\", "") & "Tally2BusyAccGrpMap.txt"

        ' Set by either check; the function returns its inverse.
        Dim blnImportError As Boolean = False
        Me.Panel1.Enabled = False
        Me.Panel2.Enabled = False
        Me.cmdPreSaveCheck.Enabled = False
        Me.cmdTransfer.Enabled = False


        If Me.chkMasters.Checked = True Or Me.chkVouchers.Checked = True Then
            'initialized error log first
            If System.IO.File.Exists(strErrLogPath) = True Then
                System.IO.File.Delete(strErrLogPath)
            End If

            Me.lblNotify.Visible = False
        Else
            MessageBox.Show("Select options to import.")
            Me.cmdPreSaveCheck.Enabled = True : Me.cmdTransfer.Enabled = True
            Me.Panel1.Enabled = True : Me.Panel2.Enabled = True
            Return False
        End If

        m_InProcess = True
        Dim strPayLoad As String = "" ' string containing xml request
        Dim strResponse As String
        If Me.chkMasters.Checked = True Then
            Me.PB1.Value = 0

            strResponse = ""
            strErrStr = ""
            strPayLoad = "<ENVELOPE><HEADER><VERSION>1</VERSION><TALLYREQUEST>Export</TALLYREQUEST><TYPE>Collection</TYPE><ID>All Masters</ID></HEADER>"
            strPayLoad = strPayLoad & "<BODY>"
            strPayLoad = strPayLoad & "<DESC><STATICVARIABLES><SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT>"
            strPayLoad = strPayLoad & "</STATICVARIABLES>"
            strPayLoad = strPayLoad & "<TDL><TDLMESSAGE><COLLECTION NAME=""All Masters"" ISMODIFY=""No""><TYPE>Ledger</TYPE><FETCH>*.*</FETCH></COLLECTION></TDLMESSAGE></TDL>"
            strPayLoad = strPayLoad & "</DESC></BODY></ENVELOPE>"
            Me.lblStatus.Text = "Fetching A/C Master Data from Tally"
            strResponse = Await GetTallyResponseAsync(strTallyServer, strPayLoad, strErrStr)
            Me.PB2.Value = 30
            If g_StopFlag = False Then
                If strResponse <> "" Then
                    If CanImportTallyLedgers(strResponse, strErrStr, colDupLedgerList) = False Then
                        Me.PB2.Value = 40
                        blnImportError = True
                        If Trim(strErrStr) <> "" Then
                            MessageBox.Show(strErrStr)
                        End If
                    End If
                Else
                    Console.WriteLine("Error: " & strErrStr)
                End If
            End If

            Me.PB1.Value = 0
            strResponse = ""
            strPayLoad = "<ENVELOPE>< HEADER >< VERSION > 1 </ VERSION >< TALLYREQUEST > Export </ TALLYREQUEST >"
            strPayLoad = strPayLoad & "< TYPE > Data </ TYPE >< ID > List of Accounts</ ID ></ HEADER >< BODY >< DESC >< STATICVARIABLES >"
            strPayLoad = strPayLoad & "<AccountType>Stock Items</AccountType>"
            strPayLoad = strPayLoad & "< SVEXPORTFORMAT >$$SysName: XML </ SVEXPORTFORMAT > </ STATICVARIABLES ></ DESC > </ BODY ></ ENVELOPE > "
            strErrStr = ""
            Me.lblStatus.Text = "Fetching Item Data from Tally"
            strResponse = Await GetTallyResponseAsync(strTallyServer, strPayLoad, strErrStr)
            Me.PB2.Value = 50
            'Get Stock Items Data

            If g_StopFlag = False Then
                ' The item response is passed through RemoveJunkChars three times before checking,
                ' as GetTallyCurrentCompName does.
                If strResponse <> "" Then
                    Me.lblStatus.Text = "Processing Item Data"
                    strResponse = RemoveJunkChars(strResponse, 1)
                    strResponse = RemoveJunkChars(strResponse, 2)
                    strResponse = RemoveJunkChars(strResponse, 3)
                    strErrStr = ""

                    If CanImportItemsTallyToBusy(strResponse, strErrStr, colItems) = False Then
                        blnImportError = True
                        If Trim(strErrStr) <> "" Then
                            MessageBox.Show(strErrStr)
                        End If
                    End If

                    Me.PB2.Value = 100
                Else
                    Console.WriteLine("Error: " & strErrStr)
                End If
            End If

            strResponse = ""

        End If

        m_InProcess = False
        Me.cmdPreSaveCheck.Enabled = True : Me.cmdTransfer.Enabled = True
        Me.Panel1.Enabled = True : Me.Panel2.Enabled = True
        Return Not blnImportError

    End Function

    ''' <summary>
    ''' Validates the form first and then awaits the check pass; the outcome reaches the user only
    ''' through the messages PreSaveCheck shows.
    ''' </summary>
    Private Async Sub cmdPreSaveCheck_Click(sender As Object, e As EventArgs) Handles cmdPreSaveCheck.Click
        If ValidateUserInput() = False Then Exit Sub
        Await PreSaveCheck()
    End Sub

    ''' <summary>
    ''' Builds an HTML notice of the features not imported and shows it modally at 810 by 350
    ''' through frmNotice.NoticeText. Tally2Busy_Load calls it before querying the source server.
    ''' </summary>
    Private Sub ShowNotice()
        Dim sNotice As String = "<html><body>"

        sNotice = sNotice & "<h1>Following objects are not importing from Tally to BUSY at the current point of time.</h1>"
        sNotice = sNotice & "<b>Voucher type:</b>"
        sNotice = sNotice & "1.  Physical stock voucher"
        sNotice = sNotice & "2. Material Issue/Receipt"
        sNotice = sNotice & "3. Stock Journal/Production - Current we are working on it"

        sNotice = sNotice & "1. Multi currency related vouchers - Currently it is under analysis. As in Tally, in a single voucher client can use multiple currencies for each item and Bill sundry also, but in BUSY "
        sNotice = sNotice & "we can post a voucher with single currency. We have 2 options."
        sNotice = sNotice & "   a) We can discard the vouchers having multi currency and show the same in error log"
        sNotice = sNotice & "   b) We can import the vouchers with multi currency and show the same in the error log. In this scenario some data may be imported with wrong values."

        sNotice = sNotice & "Accounting Features:"
        sNotice = sNotice & "1.     Budget"
        sNotice = sNotice & "2.     Cost Centre"
        sNotice = sNotice & "3.     Second Language"
        sNotice = sNotice & vbNewLine
        sNotice = sNotice & "Inventory Features"
        sNotice = sNotice & "1.     Alternate unit conversion"
        sNotice = sNotice & "2.     Batch details"
        sNotice = sNotice & "3.     Scheme"
        sNotice = sNotice & "4.     Multiple Price List"
        sNotice = sNotice & "5.     BOM"
        sNotice = sNotice & "6.     Critical Level"

        sNotice = sNotice & "</body></html>"
        Dim frmNotice As New frmNotice() With {.NoticeText = sNotice, .Height = 350, .Width = 810}

        frmNotice.ShowDialog()

    End Sub

    ''' <summary>
    ''' Escape is acted on only while m_InProcess is True. Confirming sets g_StopFlag, which the
    ''' transfer checks between stages and before each day.
    ''' </summary>
    Private Sub Tally2Busy_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape And m_InProcess = True Then
            If MessageBox.Show("Do you stop process?", "Confirmation", MessageBoxButtons.YesNo) = vbYes Then
                g_StopFlag = True
                m_InProcess = False
                System.Windows.Forms.Application.DoEvents()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Mono leaves the window without keyboard focus when a dialog closes, and during a transfer no
    ''' control that could take it back is enabled, so Escape would not reach Tally2Busy_KeyDown.
    ''' The form is enabled again as a dialog closes; during a transfer it then takes the focus.
    ''' </summary>
    Private Sub Tally2Busy_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged
        If Me.Enabled And m_InProcess = True Then Me.Focus()
    End Sub

    ''' <summary>
    ''' Sets the stop flag again once the form has closed, so a transfer still awaiting a reply
    ''' stops at its next check.
    ''' </summary>
    Private Sub Tally2Busy_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        g_StopFlag = True
        m_InProcess = False
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Every close asks for confirmation, whether a run is active or not. Yes sets g_StopFlag and
    ''' clears m_InProcess; No cancels the close.
    ''' </summary>
    Private Sub Tally2Busy_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If MessageBox.Show("Do you want to close?", "Confirmation", MessageBoxButtons.YesNo) = vbYes Then
            g_StopFlag = True
            m_InProcess = False
            System.Windows.Forms.Application.DoEvents()
        Else
            e.Cancel = True
        End If


    End Sub


    Private Sub txtDataPath_Validated(sender As Object, e As EventArgs) Handles txtDataPath.Validated
        ' Only load companies for Access mode (SQL handled by refresh button)
        If rdoSql.Checked Then
            ' In SQL mode, leaving the field calls LoadSQLCompanies, which does nothing if the
            ' same server and password are already loaded. Folder mode always reloads the list.
            LoadSQLCompanies()
        Else
            LoadBusyCompListToCombo()
        End If
    End Sub

    ''' <summary>
    ''' Clears the SQL cache so that returning to SQL mode reconnects, then switches the UI and
    ''' loads the folder-mode companies at once.
    ''' </summary>
    Private Sub rdoAccess_CheckedChanged(sender As Object, e As EventArgs) Handles rdoAccess.CheckedChanged
        If rdoAccess.Checked Then
            _companiesLoaded = False
            _lastServer = ""
            _lastPass = ""
            SetConnectionMode(False)
            LoadBusyCompListToCombo()
        End If
    End Sub

    ''' <summary>
    ''' SQL mode starts with empty lists. Companies load on the first trigger: opening the
    ''' drop-down, pressing Enter in the password field, or leaving the server, user or password
    ''' field.
    ''' </summary>
    Private Sub rdoSQL_CheckedChanged(sender As Object, e As EventArgs) Handles rdoSql.CheckedChanged
        If rdoSql.Checked Then
            _companiesLoaded = False
            _lastServer = ""
            _lastPass = ""
            SetConnectionMode(True)
        End If
    End Sub

    Private Sub cmbComp_DropDown(sender As Object, e As EventArgs) Handles cmbComp.DropDown
        If rdoSql.Checked Then LoadSQLCompanies()
    End Sub

    ''' <summary>
    ''' Any edit of the server name invalidates the cache, so the next trigger reconnects even if
    ''' the text ends up the same.
    ''' </summary>
    Private Sub txtDataPath_TextChanged(sender As Object, e As EventArgs) Handles txtDataPath.TextChanged
        If rdoSql.Checked Then
            _companiesLoaded = False
        End If
    End Sub

    ''' <summary>
    ''' Cleared in both modes; LoadSQLCompanies reads it only in SQL mode.
    ''' </summary>
    Private Sub txtSqlPass_TextChanged(sender As Object, e As EventArgs) Handles txtSqlPass.TextChanged
        _companiesLoaded = False
    End Sub

    Private Sub txtSQLPass_KeyDown(sender As Object, e As KeyEventArgs) Handles txtSqlPass.KeyDown
        If e.KeyCode = Keys.Enter AndAlso rdoSql.Checked Then LoadSQLCompanies()
    End Sub

    Private Sub txtSQLUser_Validated(sender As Object, e As EventArgs) Handles txtSqlUser.Validated
        If rdoSql.Checked Then LoadSQLCompanies()
    End Sub

    Private Sub txtSQLPass_Validated(sender As Object, e As EventArgs) Handles txtSqlPass.Validated
        If rdoSql.Checked Then LoadSQLCompanies()
    End Sub

    Private Sub dtpFromDate_ValueChanged(sender As Object, e As EventArgs) Handles dtpFromDate.ValueChanged

    End Sub

    Private Sub txtDataPath_ParentChanged(sender As Object, e As EventArgs) Handles txtDataPath.ParentChanged

    End Sub

    Private Sub Panel2_Paint(sender As Object, e As PaintEventArgs) Handles Panel2.Paint

    End Sub


    Private Sub chkMasters_CheckedChanged(sender As Object, e As EventArgs) Handles chkMasters.CheckedChanged

    End Sub

End Class
