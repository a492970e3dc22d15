Imports System.Diagnostics

''' <summary>
''' Job 3, SQL mode, against the SQL Server stand-in run on a copy of its sample folder.
''' </summary>
Public Class SqlModeTests
    Implements IDisposable
    Private Const PORT As Integer = 14330
    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so each test runs its
    ''' own server process.
    ''' </summary>
    Private ReadOnly m_Sql As Process

    Public Sub New()
        Dim strData As String = Path.Combine(Path.GetTempPath(), "t2b-" & Guid.NewGuid().ToString("N"))
        For Each strFile In Directory.GetFiles(Path.Combine(RepoRoot, "stubs", "SqlData"), "*", SearchOption.AllDirectories)
            ' The substring keeps the path below the sample folder, leading separator included, so
            ' appending it to strData rebuilds the same tree.
            Dim strTo As String = strData & strFile.Substring(Path.Combine(RepoRoot, "stubs", "SqlData").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(strTo))
            File.Copy(strFile, strTo)
        Next
        ' Each test has a server of its own, so no connection is kept from another one.
        System.Data.SqlClient.SqlConnection.ClearAllPools()
        ' The data path is quoted so a temp path with spaces stays one argument.
        m_Sql = StartStandIn("SqlServerStub.exe", """" & strData & """ " & PORT, PORT)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for exit frees the port before the next test's server starts.
        m_Sql.Kill()
        m_Sql.WaitForExit()
    End Sub

    Private Shared Sub ChooseSql(p_Form As Form, p_Password As String)
        Ctl(p_Form, "rdoSql").Checked = True
        Ctl(p_Form, "txtDataPath").Text = "localhost," & PORT
        Ctl(p_Form, "txtSqlPass").Text = p_Password
        ' Typing into the box does not validate it, so the password handler is raised by name to
        ' start the connection.
        Raise(p_Form, "txtSQLPass_Validated")
    End Sub

    <Fact>
    Public Sub CompaniesAndFinYearsComeFromSqlServer()
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      Dim frm As Form = OpenMain(dlg)
                      ChooseSql(frm, "Busy@123")
                      Assert.Equal({"Sample Traders", "Northwind Stores"}, ItemsOf(frm, "cmbComp"))
                      ' The company codes line up index by index with the names above them.
                      Assert.Equal({"0001", "0002"}, ItemsOf(frm, "lstCompany"))
                      ' The first company, selected by the load, has its fin years at once.
                      Assert.Equal({"2023", "2024"}, ItemsOf(frm, "cmbFinYear"))
                      ' Changing the company reloads its fin years: the second company has only
                      ' 2024.
                      Ctl(frm, "cmbComp").SelectedIndex = 1
                      Assert.Equal({"2024"}, ItemsOf(frm, "cmbFinYear"))
                      Ctl(frm, "cmbComp").SelectedIndex = 0
                      Assert.Equal({"2023", "2024"}, ItemsOf(frm, "cmbFinYear"))
                      ' Returning to the first company also selects its later year again.
                      Assert.Equal("2024", Ctl(frm, "cmbFinYear").Text)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsConnectionFailedAndTransferRefuses()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        RunUI(Sub()
                  Using dlg As New Dialogs()
                      Dim frm As Form = OpenMain(dlg)
                      Ctl(frm, "txtBusyPath").Text = strBusy
                      ChooseSql(frm, "wrong")
                      ' The failure message carries the server's own login error text.
                      Assert.Contains(": Connection failed: SQL Connection Error: Login failed for user 'SA'.", dlg.Seen.Last())
                      Ctl(frm, "cmdTransfer").PerformClick()
                      ' After a failed login the transfer is refused with this message.
                      Assert.Contains(": SQL connection not established.", dlg.Seen.Last())
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub RefusedSqlOpenTellsAReachableServerFromOneThatIsNot()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        Dim strErr As String = ""
        ' The globals are set directly before InitializeBusyObjects is called with the extra True
        ' argument.
        Global.Tally2Busy.Functions.g_serverName = "localhost," & PORT
        Global.Tally2Busy.Functions.g_sqlUserName = "SA"
        Global.Tally2Busy.Functions.g_sqluserPassword = "Busy@123"
        ' With the server reachable, this refused open reports SQL_COMPANY_BUSY_MSG. The
        ' unreachable port 1 below gives a different text, which lets the two cases be told apart.
        Assert.False(Global.Tally2Busy.Functions.InitializeBusyObjects(strBusy, "", "0001", 2022, strErr, True))
        Assert.Equal(Global.Tally2Busy.Functions.SQL_COMPANY_BUSY_MSG, strErr)
        Global.Tally2Busy.Functions.g_serverName = "localhost,1"
        Assert.False(Global.Tally2Busy.Functions.InitializeBusyObjects(strBusy, "", "0001", 2024, strErr, True))
        Assert.Equal("Unable to connect to database.", strErr)
    End Sub

    <Fact>
    Public Sub TransferOpensTheSqlCompanyInBusy()
        Dim strData As String = ""
        Dim strBusy As String = NewBusy(strData)
        Using tally As New TallyStandIn(9123)
            RunUI(Sub()
                      Using dlg As New Dialogs()
                          dlg.AnswerTransfer()
                          Dim frm As Form = OpenMain(dlg)
                          Ctl(frm, "txtBusyPath").Text = strBusy
                          ChooseSql(frm, "Busy@123")
                          Ctl(frm, "txtPort").Text = "9123"
                          Raise(frm, "cmdRefreshTally_Click")
                          Assert.True(WaitFor(Function() Ctl(frm, "lblTallyComp").Text <> ""))
                          ' Vouchers are turned off, so only masters are transferred.
                          Ctl(frm, "chkVouchers").Checked = False
                          Ctl(frm, "cmdTransfer").PerformClick()
                          ' Up to 300 seconds are allowed. On failure, every message seen is
                          ' joined into the assertion text.
                          Assert.True(WaitFor(Function() Ctl(frm, "cmdTransfer").Enabled, 300), String.Join(" | ", dlg.Seen))
                          Assert.Contains("Imported Successfully: Master Import Done.", dlg.Seen)
                      End Using
                  End Sub)
        End Using
        Dim xData As XElement = XElement.Load(Path.Combine(strBusy, "SQLDATA", "localhost_" & PORT, "BusyComp0001_db", "BusyData.xml"))
        Assert.Contains("ABC Traders", xData.Element("Masters").Elements("Master").Select(Function(m) m.@Name))
    End Sub
End Class
