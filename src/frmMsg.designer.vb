<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMsg
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.chkApplyToAll = New System.Windows.Forms.CheckBox()
        Me.cmdSkip = New System.Windows.Forms.Button()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblMessage
        '
        Me.lblMessage.Location = New System.Drawing.Point(12, 12)
        Me.lblMessage.Size = New System.Drawing.Size(380, 60)
        Me.lblMessage.Name = "lblMessage"
        '
        'chkApplyToAll
        '
        Me.chkApplyToAll.Location = New System.Drawing.Point(12, 80)
        Me.chkApplyToAll.Size = New System.Drawing.Size(250, 24)
        Me.chkApplyToAll.Name = "chkApplyToAll"
        Me.chkApplyToAll.Text = "Apply to all duplicate vouchers"
        '
        'cmdSkip
        '
        Me.cmdSkip.Location = New System.Drawing.Point(220, 112)
        Me.cmdSkip.Size = New System.Drawing.Size(80, 28)
        Me.cmdSkip.Name = "cmdSkip"
        Me.cmdSkip.Text = "Skip"
        '
        'cmdAdd
        '
        Me.cmdAdd.Location = New System.Drawing.Point(310, 112)
        Me.cmdAdd.Size = New System.Drawing.Size(80, 28)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Text = "Add"
        '
        'frmMsg
        '
        Me.ClientSize = New System.Drawing.Size(404, 152)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.chkApplyToAll)
        Me.Controls.Add(Me.cmdSkip)
        Me.Controls.Add(Me.cmdAdd)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Name = "frmMsg"
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents chkApplyToAll As System.Windows.Forms.CheckBox
    Friend WithEvents cmdSkip As System.Windows.Forms.Button
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
End Class
