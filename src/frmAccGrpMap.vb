' Lets the user pair Tally account groups with Busy account groups and saves the pairs. On load it
' fetches Tally group names from the Tally server with an XML request, and Busy group names from
' the masters collection. It fills one list box with each, then replays the pairs stored in a text
' log in the Busy company folder by selecting both names and triggering Map. Mapping moves a pair
' into the lvCombination grid along with the list positions it came from, so unmapping can put the
' names back. OK rewrites the log from the grid and exposes the pairs through MappedData and
' Success, and Option Compare Text makes the plain = and <> string tests here case-insensitive.
Option Compare Text

Imports System.IO

Public Class frmAccGrpMap
    ''' <summary>
    ''' Must be set before the form loads, because GetTallyAccGrpList sends its request to this
    ''' server during Load.
    ''' </summary>
    Private m_tallyServer As String
    ''' <summary>
    ''' Replaced with a new collection each time OK is pressed, holding one entry per grid row with
    ''' TallyName and BusyName.
    ''' </summary>
    Private m_MappedCol As Collection
    ''' <summary>
    ''' Must be set before the form loads, since Load replays the mapping log from this folder; OK
    ''' deletes and rewrites that log here.
    ''' </summary>
    Private m_BusyCompFolderPath As String
    ''' <summary>
    ''' Becomes True only when OK finishes; Quit or any other way of closing leaves it False.
    ''' </summary>
    Private m_Success As Boolean

    Public WriteOnly Property TallyServer As String
        Set(value As String)
            m_tallyServer = value
        End Set
    End Property

    Public ReadOnly Property Success As Boolean
        Get
            Return m_Success
        End Get
    End Property

    Public WriteOnly Property BusyCompFolderPath As String
        Set(value As String)
            m_BusyCompFolderPath = value
        End Set
    End Property

    Public Property MappedData As Collection
        Get
            Return m_MappedCol
        End Get
        Set(value As Collection)
            m_MappedCol = value
        End Set
    End Property

    ''' <summary>
    ''' Deleting the log first and then appending every grid row makes the log match the grid
    ''' exactly, so the next Load replays just these pairs. If the delete throws, the handler exits
    ''' before Success is set.
    ''' </summary>
    Private Sub cmdOk_Click(sender As System.Object, e As System.EventArgs) Handles cmdOk.Click

        Dim intI As Integer
        Dim itmX As ListViewItem
        Dim udtChangedNameMap As udtChangedNameMap

        m_MappedCol = New Collection
        ' First delete the log file
        DeleteGrpMapLog(m_BusyCompFolderPath)

        For intI = 0 To lvCombination.Items.Count - 1
            itmX = lvCombination.Items(intI)
            With udtChangedNameMap
                .TallyName = itmX.SubItems(0).Text
                .BusyName = itmX.SubItems(1).Text
                m_MappedCol.Add(udtChangedNameMap)
                ' Now log the mapping in a log file
                LogAccGrpMap(.TallyName, .BusyName, m_BusyCompFolderPath)
            End With
        Next
        m_Success = True

        Me.Close()
    End Sub
    ''' <summary>
    ''' Copies each entry of the AGRP_MAST masters collection into a new 1-based Collection that the
    ''' caller owns.
    ''' </summary>
    Private Function GetBusyAccGrpList() As Collection
        Dim colResult As New Collection
        Dim colMasters = FI.GetMastersCol(AGRP_MAST)

        For Each strMaster As Object In colMasters
            colResult.Add(strMaster)
        Next

        Return colResult
    End Function

    Private Async Function GetTallyAccGrpList() As Task(Of Collection)
        Dim colResult As New Collection
        Dim strRequest As String
        Dim strError As String
        Dim strResponse As String

        ' Asks Tally to export every Group master with all its fields as XML, which is read below
        ' as GROUP elements carrying a NAME attribute.
        strRequest = "<ENVELOPE><HEADER><VERSION>1</VERSION><TALLYREQUEST>Export</TALLYREQUEST><TYPE>Collection</TYPE><ID>All Masters</ID></HEADER>"
        strRequest &= "<BODY>"
        strRequest &= "<DESC><STATICVARIABLES><SVEXPORTFORMAT>$$SysName:XML</SVEXPORTFORMAT></STATICVARIABLES>"
        strRequest &= "<TDL><TDLMESSAGE><COLLECTION NAME=""All Masters"" ISMODIFY=""No""><TYPE>Group</TYPE><FETCH>*.*</FETCH></COLLECTION></TDLMESSAGE></TDL>"
        strRequest &= "</DESC></BODY></ENVELOPE>"
        strError = ""

        strResponse = Await GetTallyResponseAsync(m_tallyServer, strRequest, strError)
        ' An empty response skips parsing, so the form shows an empty Tally list; strError is not
        ' reported here.
        If strResponse <> "" Then
            strResponse = RemoveJunkChars(strResponse, 1)
            strResponse = RemoveJunkChars(strResponse, 2)
            strResponse = RemoveJunkChars(strResponse, 3)

            ' Malformed XML is reported and leaves the Tally list empty.
            Try
            Dim xmlGroups As IEnumerable(Of XElement) = XDocument.Parse(strResponse).Descendants("GROUP")
            For Each xmlGroup As XElement In xmlGroups
                ' A GROUP without NAME yields Nothing, which VB treats as equal to an empty
                ' string, so such groups are skipped along with blank names.
                Dim strName As String = xmlGroup.Attribute("NAME")?.Value
                If strName <> "" Then
                    colResult.Add(strName)
                End If
            Next
            Catch ex As Exception
                MessageBox.Show("Error : " & ex.Message)
            End Try
        End If

        Return colResult
    End Function

    ''' <summary>
    ''' The Await hands control back to the form before the Tally reply arrives, so the form can
    ''' appear with empty lists and no grid columns until the rest of this handler runs.
    ''' </summary>
    Private Async Sub frmAccGrpMap_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Dim colTallyGrps As Collection
        Dim colBusyGrps As Collection
        Dim varValue As Object

        colTallyGrps = Await GetTallyAccGrpList()
        colBusyGrps = GetBusyAccGrpList()

        ' Fill lists
        For Each varValue In colTallyGrps
            lstTallyGrp.Items.Add(varValue.ToString)
        Next

        For Each varValue In colBusyGrps
            lstBusyGrp.Items.Add(varValue.ToString)
        Next

        lvCombination.View = View.Details
        lvCombination.GridLines = True
        lvCombination.FullRowSelect = True

        ' Define column header
        lvCombination.Columns.Add("Tally Group", 210)
        lvCombination.Columns.Add("Busy Group", 210)
        ' The zero-width columns keep the stored positions out of sight; cmdMap writes them to
        ' subitems 3 and 4, and cmdUnMap reads them back from there.
        lvCombination.Columns.Add("Tally Index", 0)
        lvCombination.Columns.Add("Busy Index", 0)


        ' Retain is checked before replaying the log, so one Busy group can take part in several
        ' logged pairs without leaving its list after the first.
        chkRetainBusyGrp.Checked = True
        LoadMappedAccGrp()


    End Sub

    Private Sub cmdMap_Click(sender As System.Object, e As System.EventArgs) Handles cmdMap.Click

        Dim arrItems(4) As String  ' Five columns
        Dim itmX As ListViewItem

        Dim intTallyIdx As Integer
        Dim intBusyIdx As Integer
        Dim strTally As String
        Dim strBusy As String

        Try

            intTallyIdx = lstTallyGrp.SelectedIndex
            intBusyIdx = lstBusyGrp.SelectedIndex
            If intTallyIdx = -1 Then
                MessageBox.Show("Select Tally Group.")
                Exit Sub
            End If
            If intBusyIdx = -1 Then
                MessageBox.Show("Select Busy Group.")
                Exit Sub
            End If

            strTally = lstTallyGrp.SelectedItem.ToString
            strBusy = lstBusyGrp.SelectedItem.ToString
            arrItems.SetValue(strTally, 0)
            arrItems.SetValue(strBusy, 1)
            arrItems.SetValue(intTallyIdx.ToString, 3)
            arrItems.SetValue(intBusyIdx.ToString, 4)
            itmX = New ListViewItem(arrItems)

            lvCombination.Items.Add(itmX)

            ' Only the Tally name always leaves its list, so each Tally group is mapped at most
            ' once, while a Busy group stays available unless Retain is unchecked.
            lstTallyGrp.Items.RemoveAt(intTallyIdx)
            If chkRetainBusyGrp.Checked = False Then
                lstBusyGrp.Items.RemoveAt(intBusyIdx)
            End If
        Catch ex As Exception
            MessageBox.Show("Error : " & ex.Message)
        End Try
    End Sub
    Private Sub cmdUnMap_Click(sender As System.Object, e As System.EventArgs) Handles cmdUnMap.Click
        Dim tallyIdx As Integer
        Dim busyIdx As Integer
        Dim tallyItem As String = ""
        Dim busyItem As String = ""

        Try
            If lvCombination.SelectedItems.Count > 0 Then
                tallyItem = lvCombination.SelectedItems(0).SubItems(0).Text
                busyItem = lvCombination.SelectedItems(0).SubItems(1).Text
                ' Non-numeric index text makes Convert throw, and the Catch below reports it
                ' before either list or the grid is changed.
                tallyIdx = Convert.ToInt32(lvCombination.SelectedItems(0).SubItems(3).Text)
                busyIdx = Convert.ToInt32(lvCombination.SelectedItems(0).SubItems(4).Text)

                lvCombination.Items.Remove(lvCombination.SelectedItems(0))
                ' The name goes back at the position recorded when the pair was made, not next to
                ' its current neighbours, or at the end when the list is now shorter.
                lstTallyGrp.Items.Insert(Math.Min(tallyIdx, lstTallyGrp.Items.Count), tallyItem)
                ' A Busy group still in its list (Retain was checked when it was mapped) is not
                ' reinserted here.
                If Not lstBusyGrp.Items.Contains(busyItem) Then
                    lstBusyGrp.Items.Insert(Math.Min(busyIdx, lstBusyGrp.Items.Count), busyItem)
                End If
            Else
                MessageBox.Show("Please select an item to remove.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Error : " & ex.Message)
        End Try
    End Sub
    Private Sub cmdAutoMap_Click(sender As System.Object, e As System.EventArgs) Handles cmdAutoMap.Click

        Dim i As Integer
        Dim j As Integer
        Dim blnMatch As Boolean
        Dim strTallyGrp As String
        Dim strBusyGrp As String

        Try


            ' The upper bound is fixed when the loop starts, but mapping removes Tally items, so
            ' the check below ends the loop once i passes the shrinking list. For example, with
            ' three items a match at 0 removes that item, i drops to -1, and Next brings it back
            ' to 0, which now holds the former second item.
            For i = 0 To lstTallyGrp.Items.Count - 1
                blnMatch = False
                If i >= lstTallyGrp.Items.Count Then Exit For

                ' Only the trimmed first GRP_NAME_LEN characters of the Tally name are compared.
                strTallyGrp = Strings.Left(Trim(CStr(lstTallyGrp.Items(i))), GRP_NAME_LEN)
                ' First try to match the names without any name-change
                For j = 0 To lstBusyGrp.Items.Count - 1
                    If CompareStr(strTallyGrp, CStr(lstBusyGrp.Items(j)), False) = 0 Then
                        lstTallyGrp.SelectedIndex = i
                        lstBusyGrp.SelectedIndex = j
                        blnMatch = True
                        ' PerformClick runs cmdMap with the selections just set and removes item i
                        ' from the Tally list, which is why i steps back. DoEvents then lets the
                        ' form repaint between mappings.
                        cmdMap.PerformClick()
                        Application.DoEvents()
                        i = i - 1
                        Exit For
                    End If
                Next j

                If blnMatch = False Then
                    strBusyGrp = ConvertTallyGrpName2ToBusyGrpName(strTallyGrp)
                    ' The converted name is searched only when it differs from the original beyond
                    ' letter case, since the unchanged name already failed the first search.
                    If strBusyGrp <> strTallyGrp Then
                        For j = 0 To lstBusyGrp.Items.Count - 1
                            If CompareStr(strBusyGrp, CStr(lstBusyGrp.Items(j)), False) = 0 Then
                                lstTallyGrp.SelectedIndex = i
                                lstBusyGrp.SelectedIndex = j
                                cmdMap.PerformClick()
                                Application.DoEvents()
                                i = i - 1
                                Exit For
                            End If
                        Next j
                    End If
                End If

            Next i
            If lstTallyGrp.Items.Count > 0 Then
                lstTallyGrp.SelectedIndex = 0
            End If
            If lstBusyGrp.Items.Count > 0 Then
                lstBusyGrp.SelectedIndex = 0
            End If
        Catch ex As Exception
            MessageBox.Show("Error : " & ex.Message)
        End Try
    End Sub

    Private Sub cmdQuit_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles cmdQuit.Click

        m_Success = False
        Me.Close()
    End Sub

    Private Sub LogAccGrpMap(ByVal p_TallyName As String, ByVal p_BusyName As String, ByVal p_CompFolderPath As String)
        ' A backslash is added only when the trimmed folder path doesn't already end in one;
        ' DeleteGrpMapLog and LoadMappedAccGrp build the same file name the same way.
        Dim strLogFileName As String = p_CompFolderPath & IIf(Strings.Right(Trim(p_CompFolderPath), 1) <> "\", "\", "") & "Tally2BusyAccGrpMap.txt"

        Try
            ' True opens the file for appending, so each call adds one line, ended with CRLF as
            ' GetAccGrpMapFromLog splits them.
            Using objSw As New StreamWriter(strLogFileName, True)
                objSw.Write(p_TallyName & "|" & p_BusyName & vbCrLf)
            End Using
        Catch ex As Exception
            ' Write failures go only to the console, so OK still sets Success even when a pair was
            ' not logged.
            Console.WriteLine("Error logging Account Group Mapping: " & ex.Message)
        End Try

    End Sub
    Private Sub DeleteGrpMapLog(ByVal p_CompFolderPath As String)
        Dim strLogFileName As String = p_CompFolderPath & IIf(Strings.Right(Trim(p_CompFolderPath), 1) <> "\", "\", "") & "Tally2BusyAccGrpMap.txt"
        If File.Exists(strLogFileName) Then
            File.Delete(strLogFileName)
        End If
    End Sub

    ''' <summary>
    ''' Replays each logged pair by selecting, in each list, the first item for which CompareStr
    ''' returns 0. A pair is mapped only when both names are still present, so a Tally name already
    ''' used earlier in the replay is skipped.
    ''' </summary>
    Private Sub LoadMappedAccGrp()
        Dim colLogMapped As New Collection
        Dim lngI As Long

        If File.Exists(m_BusyCompFolderPath & IIf(Strings.Right(Trim(m_BusyCompFolderPath), 1) <> "\", "\", "") & "Tally2BusyAccGrpMap.txt") Then
            colLogMapped = GetAccGrpMapFromLog(m_BusyCompFolderPath)
        End If
        For lngI = 1 To colLogMapped.Count
            Dim blnTallyGrpMatch As Boolean = False
            Dim blnBusyGrpMatch As Boolean = False

            For x As Long = 0 To lstTallyGrp.Items.Count - 1
                If CompareStr(CStr(lstTallyGrp.Items(CInt(x))), CStr(colLogMapped(lngI).TallyName), False) = 0 Then
                    blnTallyGrpMatch = True
                    lstTallyGrp.SelectedIndex = CInt(x)
                    Exit For
                End If
            Next
            For x As Long = 0 To lstBusyGrp.Items.Count - 1
                If CompareStr(CStr(lstBusyGrp.Items(CInt(x))), CStr(colLogMapped(lngI).BusyName), False) = 0 Then
                    blnBusyGrpMatch = True
                    lstBusyGrp.SelectedIndex = CInt(x)
                    Exit For
                End If
            Next

            ' If only one name was found, that name stays selected but nothing is mapped, so it is
            ' never paired with whatever the other list had selected.
            If blnTallyGrpMatch And blnBusyGrpMatch Then cmdMap.PerformClick()

        Next
    End Sub
End Class
