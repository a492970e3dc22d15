Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a thread for the program's forms, waiting while it works, a fresh copy
''' of the sample Busy install and data, and the program's log files.
''' </summary>
Public Module TestHost
    Public ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly RepoRoot As String = FindRoot()
    Public ReadOnly ErrorLog As String = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "Tally2BusyErrorlog.txt")

    Private Function FindRoot() As String
        Dim strDir As String = BinDir
        Do Until Directory.Exists(Path.Combine(strDir, "stubs"))
            strDir = Path.GetDirectoryName(strDir)
        Loop
        Return strDir
    End Function

    Private ReadOnly m_Work As New System.Collections.Concurrent.BlockingCollection(Of Action)
    Private m_UIThread As Thread

    ''' <summary>
    ''' Runs the body on the one thread that holds the program's forms, with the Windows Forms
    ''' synchronization context as the program's own thread has (Mono posts every continuation to
    ''' the first such thread), and passes on what it throws. Forms left open are then disposed.
    ''' </summary>
    Public Sub RunUI(p_Body As Action)
        If m_UIThread Is Nothing Then
            m_UIThread = New Thread(Sub()
                                        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                        For Each actWork As Action In m_Work.GetConsumingEnumerable()
                                            actWork()
                                        Next
                                    End Sub) With {.IsBackground = True}
            m_UIThread.SetApartmentState(ApartmentState.STA)
            m_UIThread.Start()
        End If
        Dim exCaught As Exception = Nothing
        Using evtDone As New ManualResetEventSlim()
            m_Work.Add(Sub()
                           Try
                               p_Body()
                           Catch ex As Exception
                               exCaught = ex
                           Finally
                               For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                   frm.Dispose()
                               Next
                               evtDone.Set()
                           End Try
                       End Sub)
            evtDone.Wait()
        End Using
        If exCaught IsNot Nothing Then Throw New Exception(exCaught.Message, exCaught)
    End Sub

    ''' <summary>
    ''' Lets the program's messages run until the condition holds; False after the time given.
    ''' </summary>
    Public Function WaitFor(p_Cond As Func(Of Boolean), Optional p_Seconds As Integer = 60) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Not p_Cond()
            If sw.Elapsed.TotalSeconds > p_Seconds Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        Return True
    End Function

    ''' <summary>
    ''' A new copy of the sample Busy data folder and an install folder whose SYSTEM\DP.txt names
    ''' it. Returns the install folder; the data folder is p_DataPath.
    ''' </summary>
    Public Function NewBusy(ByRef p_DataPath As String) As String
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "t2b-" & Guid.NewGuid().ToString("N"))
        p_DataPath = Path.Combine(strRoot, "BusyData")
        For Each strFile In Directory.GetFiles(Path.Combine(RepoRoot, "stubs", "BusyData"), "*", SearchOption.AllDirectories)
            Dim strTo As String = p_DataPath & strFile.Substring(Path.Combine(RepoRoot, "stubs", "BusyData").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(strTo))
            File.Copy(strFile, strTo)
        Next
        Directory.CreateDirectory(Path.Combine(strRoot, "Busy", "SYSTEM"))
        File.WriteAllText(Path.Combine(strRoot, "Busy", "SYSTEM", "DP.txt"), p_DataPath & vbCrLf)
        Return Path.Combine(strRoot, "Busy")
    End Function

    Public Sub DeleteLogs()
        For Each strLog In {"Tally2BusyErrorlog.txt", "Tally2BusyDupLedlog.txt", "Tally2BusyDupItemlog.txt"}
            File.Delete(Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), strLog))
        Next
    End Sub

    ''' <summary>
    ''' The main window as the program opens it, once its notice is answered.
    ''' </summary>
    Public Function OpenMain(p_Dialogs As Dialogs) As Form
        p_Dialogs.Answer("frmNotice", "OK")
        p_Dialogs.Answer("Do you want to close?", "Yes")
        Dim frm As New Global.Tally2Busy.Tally2Busy()
        frm.Show()
        Assert.True(WaitFor(Function() p_Dialogs.Seen.Count > 0))
        Return frm
    End Function

    ''' <summary>
    ''' Types the Busy install folder and leaves the data folder, as a user does, and picks the
    ''' company; with a Tally port, refreshes the Tally company from there.
    ''' </summary>
    Public Sub ChooseCompany(p_Form As Form, p_BusyPath As String, Optional p_TallyPort As Integer = 0)
        Ctl(p_Form, "txtBusyPath").Text = p_BusyPath
        Raise(p_Form, "txtBusyPath_LostFocus")
        Raise(p_Form, "txtDataPath_Validated")
        Ctl(p_Form, "cmbComp").SelectedIndex = 0
        If p_TallyPort <> 0 Then
            Ctl(p_Form, "txtPort").Text = CStr(p_TallyPort)
            Raise(p_Form, "cmdRefreshTally_Click")
            Assert.True(WaitFor(Function() Ctl(p_Form, "lblTallyComp").Text <> ""), "no Tally company at port " & p_TallyPort)
        End If
    End Sub

    Public Function Busy(p_DataPath As String) As XElement
        Return XElement.Load(Path.Combine(p_DataPath, "COMP0001", "BusyData.xml"))
    End Function

    ''' <summary>
    ''' A control of the form by its name.
    ''' </summary>
    Public Function Ctl(p_Form As Form, p_Name As String) As Object
        Return p_Form.Controls.Find(p_Name, True).First()
    End Function

    Public Function ItemsOf(p_Form As Form, p_Name As String) As String()
        Return CType(Ctl(p_Form, p_Name).Items, IList).Cast(Of Object)().Select(Function(x) x.ToString()).ToArray()
    End Function

    ''' <summary>
    ''' Starts a stand-in from the test folder with mono, as its users run it, and waits for its port.
    ''' </summary>
    Public Function StartStandIn(p_Exe As String, p_Args As String, p_Port As Integer) As Process
        Dim objProc As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(BinDir, p_Exe) & """ " & p_Args) With {.UseShellExecute = False})
        For i As Integer = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", p_Port)
                    Return objProc
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Return objProc
    End Function

    ''' <summary>
    ''' Raises one of the form's event handlers, as the control's event does.
    ''' </summary>
    Public Sub Raise(p_Form As Form, p_Handler As String)
        p_Form.GetType().GetMethod(p_Handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(p_Form, {p_Form, EventArgs.Empty})
    End Sub
End Module

''' <summary>
''' Answers the program's modal dialogs as a user would: a timer finds each one and applies the
''' latest rule whose text it contains (a button to click, or an action that reports True when
''' done); a dialog no rule fits is closed. Seen lists "title: text" of each, in order.
''' </summary>
Public Class Dialogs
    Implements IDisposable
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly m_Rules As New List(Of Tuple(Of String, Func(Of Form, Boolean)))
    Private ReadOnly m_Done As New HashSet(Of Form)
    Private WithEvents m_Timer As New System.Windows.Forms.Timer With {.Interval = 100}
    Private m_Busy As Boolean

    Public Sub New()
        m_Timer.Start()
    End Sub

    ''' <summary>
    ''' A transfer's questions: no group mapping now, OK to "Import Done.", and the log offer.
    ''' </summary>
    Public Sub AnswerTransfer(Optional p_ShowLog As String = "No")
        Answer("Do you want to map account groups?", "No")
        Answer("Import Done.", "OK")
        Answer("Show Log File?", p_ShowLog)
    End Sub

    Public Sub Answer(p_Text As String, p_Button As String)
        m_Rules.Add(Tuple.Create(Of String, Func(Of Form, Boolean))(p_Text, Function(f As Form) Click(f, p_Button)))
    End Sub

    Public Sub Handle(p_Text As String, p_Action As Func(Of Form, Boolean))
        m_Rules.Add(Tuple.Create(p_Text, p_Action))
    End Sub

    Public Shared Function Click(p_Form As Form, p_Button As String) As Boolean
        Dim btn As Button = AllControls(p_Form).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = p_Button)
        If btn Is Nothing Then Return False
        btn.PerformClick()
        Return True
    End Function

    Public Shared Function AllControls(p_Parent As Control) As IEnumerable(Of Control)
        Return p_Parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    Public Shared Function Text(p_Form As Form) As String
        Dim fld As FieldInfo = p_Form.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return p_Form.Text & ": " & If(fld Is Nothing, p_Form.GetType().Name, CStr(fld.GetValue(p_Form)))
    End Function

    Private Sub m_Timer_Tick(sender As Object, e As EventArgs) Handles m_Timer.Tick
        If m_Busy Then Exit Sub
        m_Busy = True
        Try
            For Each frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                If Not frm.Modal OrElse Not frm.Visible OrElse m_Done.Contains(frm) Then Continue For
                Dim strText As String = Text(frm)
                Dim rule = m_Rules.LastOrDefault(Function(r) strText.Contains(r.Item1))
                If rule Is Nothing Then
                    m_Done.Add(frm)
                    Seen.Add(strText)
                    frm.Close()
                ElseIf rule.Item2(frm) Then
                    m_Done.Add(frm)
                    Seen.Add(strText)
                End If
            Next
        Finally
            m_Busy = False
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Timer.Stop()
        m_Timer.Dispose()
    End Sub
End Class

''' <summary>
''' The Tally stand-in, run as its users run it, serving a data file on a port.
''' </summary>
Public Class TallyStandIn
    Implements IDisposable
    Private ReadOnly m_Proc As Process

    Public Sub New(p_Port As Integer, Optional p_DataFile As String = Nothing)
        m_Proc = StartStandIn("TallyStub.exe", """" & If(p_DataFile, Path.Combine(RepoRoot, "stubs", "TallyStub", "SampleCompany.xml")) & """ " & p_Port, p_Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Proc.Kill()
        m_Proc.WaitForExit()
    End Sub
End Class
