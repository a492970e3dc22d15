<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmNotice
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.txtNotice = New System.Windows.Forms.TextBox()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtNotice
        '
        Me.txtNotice.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtNotice.Multiline = True
        Me.txtNotice.ReadOnly = True
        Me.txtNotice.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtNotice.Name = "txtNotice"
        '
        'cmdOk
        '
        Me.cmdOk.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.cmdOk.Height = 30
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Text = "OK"
        '
        'frmNotice
        '
        Me.txtNotice.TabStop = False
        Me.AcceptButton = Me.cmdOk
        Me.CancelButton = Me.cmdOk
        Me.ClientSize = New System.Drawing.Size(800, 320)
        Me.Controls.Add(Me.txtNotice)
        Me.Controls.Add(Me.cmdOk)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Name = "frmNotice"
        Me.Text = "Notice"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents txtNotice As System.Windows.Forms.TextBox
    Friend WithEvents cmdOk As System.Windows.Forms.Button
End Class
