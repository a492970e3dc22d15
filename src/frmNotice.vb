Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' The notice shown at start. NoticeText holds HTML; its words are shown as plain text, a line
''' for each block or list entry, since a browser control renders blank on some systems.
''' </summary>
Public Class frmNotice
    Private m_NoticeText As String = ""

    Public Property NoticeText As String
        Get
            Return m_NoticeText
        End Get
        Set(value As String)
            m_NoticeText = value
            Dim strText As String = Regex.Replace(value, "</h1>|</p>|<br\s*/?>|</b>", vbCrLf)
            ' Numbered entries and lettered options each start a line of their own.
            strText = Regex.Replace(strText, "(\d+\.\s|\s{2,}[a-z]\)\s)", vbCrLf & "$1")
            txtNotice.Text = Regex.Replace(strText, "<[^>]*>", "").Trim()
        End Set
    End Property

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        Me.Close()
    End Sub
End Class
