' Stand-in for Windows Notepad (not on this system): shows the text file it is handed in a
' read-only window. Usage: notepad.exe <file>
Module Program
    Sub Main(args As String())
        Dim strFile As String = FindFile(String.Join(" ", args))
        Dim frm As New Form() With {.Text = Path.GetFileName(strFile) & " - Notepad", .Width = 800, .Height = 500}
        Dim txt As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .WordWrap = False}
        txt.Text = If(File.Exists(strFile), File.ReadAllText(strFile), "Cannot find the file " & strFile)
        frm.Controls.Add(txt)
        Application.Run(frm)
    End Sub

    ''' <summary>
    ''' The file as given, or, when a Windows separator was dropped on the way ("dirfile.txt"), the
    ''' file in the longest existing folder that the name starts with.
    ''' </summary>
    Private Function FindFile(p_Arg As String) As String
        Dim strArg As String = p_Arg.Trim(""""c).Replace("\", "/")
        If File.Exists(strArg) Then Return strArg
        For i As Integer = strArg.Length - 1 To 1 Step -1
            If Directory.Exists(strArg.Substring(0, i)) AndAlso File.Exists(Path.Combine(strArg.Substring(0, i), strArg.Substring(i))) Then
                Return Path.Combine(strArg.Substring(0, i), strArg.Substring(i))
            End If
        Next
        Return strArg
    End Function
End Module
