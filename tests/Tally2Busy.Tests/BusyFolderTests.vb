''' <summary>
''' Job 2, the Busy data folder in Access mode.
''' </summary>
Public Class BusyFolderTests
    ''' <summary>
    ''' The company is chosen through the Busy path, then every field the load fills is checked. The
    ''' data path gets a trailing backslash. Company names and codes sit in two parallel lists. Both
    ''' fin years are listed, and the later one is the one selected.
    ''' </summary>
    <Fact>
    Public Sub BusyPathGivesCompaniesAndTheLatestFinYear()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      Dim frm As Form = OpenMain(dlg)
                      ChooseCompany(frm, strBusy)
                      Assert.Equal(strData & "\", Ctl(frm, "txtDataPath").Text)
                      Assert.Equal({"Sample Traders"}, ItemsOf(frm, "cmbComp"))
                      Assert.Equal({"COMP0001"}, ItemsOf(frm, "lstCompany"))
                      Assert.Equal({"2023", "2024"}, ItemsOf(frm, "cmbFinYear"))
                      Assert.Equal("2024", Ctl(frm, "cmbFinYear").Text)
                      ' Selecting fin year 2024 sets the range from 1 April 2024 to 31 March 2025,
                      ' so the From date follows the chosen year and the To date ends the
                      ' following March.
                      Assert.Equal(New Date(2024, 4, 1), CDate(Ctl(frm, "dtpFromDate").Value).Date)
                      Assert.Equal(New Date(2025, 3, 31), CDate(Ctl(frm, "dtpToDate").Value).Date)
                      Assert.False(Ctl(frm, "lblNoComp").Visible)
                      frm.Close()
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub FolderWithoutCompaniesShowsNoCompanyFound()
        ' A GUID in the name gives a folder that is new and empty for each run.
        Dim strEmpty As String = Path.Combine(Path.GetTempPath(), "t2b-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strEmpty)
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      Dim frm As Form = OpenMain(dlg)
                      Ctl(frm, "txtDataPath").Text = strEmpty
                      ' Setting Text does not fire Validated in WinForms, so the handler is raised
                      ' by name to make the form read the new folder.
                      Raise(frm, "txtDataPath_Validated")
                      Assert.Equal(0, Ctl(frm, "cmbComp").Items.Count)
                      Assert.True(Ctl(frm, "lblNoComp").Visible)
                      frm.Close()
                  End Using
              End Sub)
    End Sub
End Class
