<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccGrpMap
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdQuit = New System.Windows.Forms.Button()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.panel2 = New System.Windows.Forms.Panel()
        Me.lblH3 = New System.Windows.Forms.Label()
        Me.lvCombination = New System.Windows.Forms.ListView()
        Me.panel1 = New System.Windows.Forms.Panel()
        Me.lstBusyGrp = New System.Windows.Forms.ListBox()
        Me.lstTallyGrp = New System.Windows.Forms.ListBox()
        Me.lblH2 = New System.Windows.Forms.Label()
        Me.lblH1 = New System.Windows.Forms.Label()
        Me.lblHeading = New System.Windows.Forms.Label()
        Me.cmdAutoMap = New System.Windows.Forms.Button()
        Me.cmdMap = New System.Windows.Forms.Button()
        Me.cmdUnMap = New System.Windows.Forms.Button()
        Me.chkRetainBusyGrp = New System.Windows.Forms.CheckBox()
        Me.panel2.SuspendLayout()
        Me.panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdQuit
        '
        Me.cmdQuit.Location = New System.Drawing.Point(896, 751)
        Me.cmdQuit.Name = "cmdQuit"
        Me.cmdQuit.Size = New System.Drawing.Size(175, 52)
        Me.cmdQuit.TabIndex = 9
        Me.cmdQuit.Text = "Quit"
        Me.cmdQuit.UseVisualStyleBackColor = True
        '
        'cmdOk
        '
        Me.cmdOk.Location = New System.Drawing.Point(699, 751)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(175, 52)
        Me.cmdOk.TabIndex = 8
        Me.cmdOk.Text = "Ok"
        Me.cmdOk.UseVisualStyleBackColor = True
        '
        'panel2
        '
        Me.panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel2.Controls.Add(Me.lblH3)
        Me.panel2.Controls.Add(Me.lvCombination)
        Me.panel2.Location = New System.Drawing.Point(934, 145)
        Me.panel2.Name = "panel2"
        Me.panel2.Size = New System.Drawing.Size(875, 571)
        Me.panel2.TabIndex = 7
        '
        'lblH3
        '
        Me.lblH3.AutoSize = True
        Me.lblH3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblH3.Location = New System.Drawing.Point(321, 42)
        Me.lblH3.Name = "lblH3"
        Me.lblH3.Size = New System.Drawing.Size(211, 27)
        Me.lblH3.TabIndex = 1
        Me.lblH3.Text = "Fields as Connected"
        '
        'lvCombination
        '
        Me.lvCombination.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvCombination.HideSelection = False
        Me.lvCombination.Location = New System.Drawing.Point(14, 92)
        Me.lvCombination.Name = "lvCombination"
        Me.lvCombination.Size = New System.Drawing.Size(841, 458)
        Me.lvCombination.TabIndex = 0
        Me.lvCombination.UseCompatibleStateImageBehavior = False
        '
        'panel1
        '
        Me.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panel1.Controls.Add(Me.chkRetainBusyGrp)
        Me.panel1.Controls.Add(Me.lstBusyGrp)
        Me.panel1.Controls.Add(Me.lstTallyGrp)
        Me.panel1.Controls.Add(Me.lblH2)
        Me.panel1.Controls.Add(Me.lblH1)
        Me.panel1.Location = New System.Drawing.Point(32, 145)
        Me.panel1.Name = "panel1"
        Me.panel1.Size = New System.Drawing.Size(744, 571)
        Me.panel1.TabIndex = 6
        '
        'lstBusyGrp
        '
        Me.lstBusyGrp.FormattingEnabled = True
        Me.lstBusyGrp.ItemHeight = 25
        Me.lstBusyGrp.Location = New System.Drawing.Point(397, 92)
        Me.lstBusyGrp.Name = "lstBusyGrp"
        Me.lstBusyGrp.Size = New System.Drawing.Size(332, 454)
        Me.lstBusyGrp.TabIndex = 3
        '
        'lstTallyGrp
        '
        Me.lstTallyGrp.FormattingEnabled = True
        Me.lstTallyGrp.ItemHeight = 25
        Me.lstTallyGrp.Location = New System.Drawing.Point(16, 92)
        Me.lstTallyGrp.Name = "lstTallyGrp"
        Me.lstTallyGrp.Size = New System.Drawing.Size(360, 454)
        Me.lstTallyGrp.TabIndex = 2
        '
        'lblH2
        '
        Me.lblH2.AutoSize = True
        Me.lblH2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblH2.Location = New System.Drawing.Point(397, 42)
        Me.lblH2.Name = "lblH2"
        Me.lblH2.Size = New System.Drawing.Size(298, 27)
        Me.lblH2.TabIndex = 1
        Me.lblH2.Text = "List of Account Group in Busy"
        '
        'lblH1
        '
        Me.lblH1.AutoSize = True
        Me.lblH1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblH1.Location = New System.Drawing.Point(16, 42)
        Me.lblH1.Name = "lblH1"
        Me.lblH1.Size = New System.Drawing.Size(296, 27)
        Me.lblH1.TabIndex = 0
        Me.lblH1.Text = "List of Account Group in Tally"
        '
        'lblHeading
        '
        Me.lblHeading.AutoSize = True
        Me.lblHeading.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblHeading.Font = New System.Drawing.Font("Cambria", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeading.Location = New System.Drawing.Point(649, 27)
        Me.lblHeading.Name = "lblHeading"
        Me.lblHeading.Size = New System.Drawing.Size(422, 39)
        Me.lblHeading.TabIndex = 5
        Me.lblHeading.Text = "Mapping of Account Groups"
        Me.lblHeading.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmdAutoMap
        '
        Me.cmdAutoMap.Location = New System.Drawing.Point(791, 344)
        Me.cmdAutoMap.Name = "cmdAutoMap"
        Me.cmdAutoMap.Size = New System.Drawing.Size(126, 49)
        Me.cmdAutoMap.TabIndex = 11
        Me.cmdAutoMap.Text = "Auto Map"
        Me.cmdAutoMap.UseVisualStyleBackColor = True
        '
        'cmdMap
        '
        Me.cmdMap.Location = New System.Drawing.Point(791, 399)
        Me.cmdMap.Name = "cmdMap"
        Me.cmdMap.Size = New System.Drawing.Size(125, 52)
        Me.cmdMap.TabIndex = 10
        Me.cmdMap.Text = "=>"
        Me.cmdMap.UseVisualStyleBackColor = True
        '
        'cmdUnMap
        '
        Me.cmdUnMap.Location = New System.Drawing.Point(791, 457)
        Me.cmdUnMap.Name = "cmdUnMap"
        Me.cmdUnMap.Size = New System.Drawing.Size(124, 54)
        Me.cmdUnMap.TabIndex = 12
        Me.cmdUnMap.Text = "<="
        Me.cmdUnMap.UseVisualStyleBackColor = True
        '
        'chkRetainBusyGrp
        '
        Me.chkRetainBusyGrp.AutoSize = True
        Me.chkRetainBusyGrp.Location = New System.Drawing.Point(397, 4)
        Me.chkRetainBusyGrp.Name = "chkRetainBusyGrp"
        Me.chkRetainBusyGrp.Size = New System.Drawing.Size(193, 29)
        Me.chkRetainBusyGrp.TabIndex = 4
        Me.chkRetainBusyGrp.Text = "Retain This List"
        Me.chkRetainBusyGrp.UseVisualStyleBackColor = True
        '
        'frmAccGrpMap
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1821, 835)
        Me.Controls.Add(Me.cmdUnMap)
        Me.Controls.Add(Me.cmdAutoMap)
        Me.Controls.Add(Me.cmdMap)
        Me.Controls.Add(Me.cmdQuit)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.panel2)
        Me.Controls.Add(Me.panel1)
        Me.Controls.Add(Me.lblHeading)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAccGrpMap"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Account Group Mapping"
        Me.panel2.ResumeLayout(False)
        Me.panel2.PerformLayout()
        Me.panel1.ResumeLayout(False)
        Me.panel1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents cmdQuit As System.Windows.Forms.Button
    Private WithEvents cmdOk As System.Windows.Forms.Button
    Private WithEvents panel2 As System.Windows.Forms.Panel
    Private WithEvents lblH3 As System.Windows.Forms.Label
    Private WithEvents lvCombination As System.Windows.Forms.ListView
    Private WithEvents panel1 As System.Windows.Forms.Panel
    Private WithEvents lstBusyGrp As System.Windows.Forms.ListBox
    Private WithEvents lstTallyGrp As System.Windows.Forms.ListBox
    Private WithEvents lblH2 As System.Windows.Forms.Label
    Private WithEvents lblH1 As System.Windows.Forms.Label
    Private WithEvents lblHeading As System.Windows.Forms.Label
    Private WithEvents cmdAutoMap As System.Windows.Forms.Button
    Private WithEvents cmdMap As System.Windows.Forms.Button
    Private WithEvents cmdUnMap As System.Windows.Forms.Button
    Friend WithEvents chkRetainBusyGrp As CheckBox
End Class
