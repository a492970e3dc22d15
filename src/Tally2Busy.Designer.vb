<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Tally2Busy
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Tally2Busy))
        Me.cmdTransfer = New System.Windows.Forms.Button()
        Me.PB1 = New System.Windows.Forms.ProgressBar()
        Me.PB2 = New System.Windows.Forms.ProgressBar()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.lblSqlPass = New System.Windows.Forms.Label()
        Me.lblSqlUser = New System.Windows.Forms.Label()
        Me.txtSqlPass = New System.Windows.Forms.TextBox()
        Me.txtSqlUser = New System.Windows.Forms.TextBox()
        Me.lblDataPath = New System.Windows.Forms.Label()
        Me.txtDataPath = New System.Windows.Forms.TextBox()
        Me.cmdBrowseDBPath = New System.Windows.Forms.Button()
        Me.rdoSql = New System.Windows.Forms.RadioButton()
        Me.rdoAccess = New System.Windows.Forms.RadioButton()
        Me.lblNoComp = New System.Windows.Forms.Label()
        Me.cmdConfig = New System.Windows.Forms.Button()
        Me.cmdMapAccGrp = New System.Windows.Forms.Button()
        Me.txtTallyServer = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbFinYear = New System.Windows.Forms.ComboBox()
        Me.cmbComp = New System.Windows.Forms.ComboBox()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.lblFY = New System.Windows.Forms.Label()
        Me.lstCompany = New System.Windows.Forms.ListBox()
        Me.lblProgram = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkVouchers = New System.Windows.Forms.CheckBox()
        Me.chkMasters = New System.Windows.Forms.CheckBox()
        Me.label5 = New System.Windows.Forms.Label()
        Me.label4 = New System.Windows.Forms.Label()
        Me.dtpToDate = New System.Windows.Forms.DateTimePicker()
        Me.dtpFromDate = New System.Windows.Forms.DateTimePicker()
        Me.txtBusyPath = New System.Windows.Forms.TextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.cmdRefreshTally = New System.Windows.Forms.Button()
        Me.lblTallyComp = New System.Windows.Forms.Label()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblNotify = New System.Windows.Forms.Label()
        Me.cmdPreSaveCheck = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdTransfer
        '
        Me.cmdTransfer.Font = New System.Drawing.Font("Cambria", 10.125!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdTransfer.Location = New System.Drawing.Point(1050, 758)
        Me.cmdTransfer.Name = "cmdTransfer"
        Me.cmdTransfer.Size = New System.Drawing.Size(184, 55)
        Me.cmdTransfer.TabIndex = 23
        Me.cmdTransfer.Text = "Transfer"
        Me.cmdTransfer.UseVisualStyleBackColor = True
        '
        'PB1
        '
        Me.PB1.Location = New System.Drawing.Point(127, 757)
        Me.PB1.Name = "PB1"
        Me.PB1.Size = New System.Drawing.Size(875, 23)
        Me.PB1.TabIndex = 30
        '
        'PB2
        '
        Me.PB2.Location = New System.Drawing.Point(127, 790)
        Me.PB2.Name = "PB2"
        Me.PB2.Size = New System.Drawing.Size(875, 23)
        Me.PB2.TabIndex = 31
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(32, 755)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(95, 25)
        Me.Label6.TabIndex = 32
        Me.Label6.Text = "Current :"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(32, 788)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(92, 25)
        Me.Label7.TabIndex = 33
        Me.Label7.Text = "Overall :"
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.Panel3)
        Me.Panel1.Controls.Add(Me.rdoSql)
        Me.Panel1.Controls.Add(Me.rdoAccess)
        Me.Panel1.Controls.Add(Me.lblNoComp)
        Me.Panel1.Controls.Add(Me.cmdConfig)
        Me.Panel1.Controls.Add(Me.cmdMapAccGrp)
        Me.Panel1.Controls.Add(Me.txtTallyServer)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cmbFinYear)
        Me.Panel1.Controls.Add(Me.cmbComp)
        Me.Panel1.Controls.Add(Me.txtPort)
        Me.Panel1.Controls.Add(Me.lblPort)
        Me.Panel1.Controls.Add(Me.lblFY)
        Me.Panel1.Controls.Add(Me.lstCompany)
        Me.Panel1.Controls.Add(Me.lblProgram)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.chkVouchers)
        Me.Panel1.Controls.Add(Me.chkMasters)
        Me.Panel1.Controls.Add(Me.label5)
        Me.Panel1.Controls.Add(Me.label4)
        Me.Panel1.Controls.Add(Me.dtpToDate)
        Me.Panel1.Controls.Add(Me.dtpFromDate)
        Me.Panel1.Controls.Add(Me.txtBusyPath)
        Me.Panel1.Location = New System.Drawing.Point(31, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1212, 588)
        Me.Panel1.TabIndex = 34
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.lblSqlPass)
        Me.Panel3.Controls.Add(Me.lblSqlUser)
        Me.Panel3.Controls.Add(Me.txtSqlPass)
        Me.Panel3.Controls.Add(Me.txtSqlUser)
        Me.Panel3.Controls.Add(Me.lblDataPath)
        Me.Panel3.Controls.Add(Me.txtDataPath)
        Me.Panel3.Controls.Add(Me.cmdBrowseDBPath)
        Me.Panel3.Location = New System.Drawing.Point(26, 126)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(1159, 171)
        Me.Panel3.TabIndex = 31
        '
        'lblSqlPass
        '
        Me.lblSqlPass.AutoSize = True
        Me.lblSqlPass.Location = New System.Drawing.Point(10, 129)
        Me.lblSqlPass.Name = "lblSqlPass"
        Me.lblSqlPass.Size = New System.Drawing.Size(118, 25)
        Me.lblSqlPass.TabIndex = 61
        Me.lblSqlPass.Text = "Password :"
        '
        'lblSqlUser
        '
        Me.lblSqlUser.AutoSize = True
        Me.lblSqlUser.Location = New System.Drawing.Point(10, 78)
        Me.lblSqlUser.Name = "lblSqlUser"
        Me.lblSqlUser.Size = New System.Drawing.Size(122, 25)
        Me.lblSqlUser.TabIndex = 60
        Me.lblSqlUser.Text = "Username :"
        '
        'txtSqlPass
        '
        Me.txtSqlPass.Location = New System.Drawing.Point(286, 126)
        Me.txtSqlPass.Name = "txtSqlPass"
        Me.txtSqlPass.Size = New System.Drawing.Size(813, 31)
        Me.txtSqlPass.TabIndex = 33
        '
        'txtSqlUser
        '
        Me.txtSqlUser.Location = New System.Drawing.Point(286, 72)
        Me.txtSqlUser.Name = "txtSqlUser"
        Me.txtSqlUser.Size = New System.Drawing.Size(811, 31)
        Me.txtSqlUser.TabIndex = 32
        '
        'lblDataPath
        '
        Me.lblDataPath.AutoSize = True
        Me.lblDataPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDataPath.Location = New System.Drawing.Point(9, 19)
        Me.lblDataPath.Name = "lblDataPath"
        Me.lblDataPath.Size = New System.Drawing.Size(267, 25)
        Me.lblDataPath.TabIndex = 45
        Me.lblDataPath.Text = "Specify Busy Data Folder :"
        '
        'txtDataPath
        '
        Me.txtDataPath.Location = New System.Drawing.Point(286, 16)
        Me.txtDataPath.Name = "txtDataPath"
        Me.txtDataPath.Size = New System.Drawing.Size(811, 31)
        Me.txtDataPath.TabIndex = 31
        '
        'cmdBrowseDBPath
        '
        Me.cmdBrowseDBPath.BackgroundImage = CType(resources.GetObject("cmdBrowseDBPath.BackgroundImage"), System.Drawing.Image)
        Me.cmdBrowseDBPath.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdBrowseDBPath.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdBrowseDBPath.Font = New System.Drawing.Font("Cambria", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdBrowseDBPath.Location = New System.Drawing.Point(1102, 12)
        Me.cmdBrowseDBPath.Name = "cmdBrowseDBPath"
        Me.cmdBrowseDBPath.Size = New System.Drawing.Size(52, 43)
        Me.cmdBrowseDBPath.TabIndex = 56
        Me.cmdBrowseDBPath.Text = "..."
        Me.cmdBrowseDBPath.UseVisualStyleBackColor = True
        '
        'rdoSql
        '
        Me.rdoSql.AutoSize = True
        Me.rdoSql.Location = New System.Drawing.Point(629, 26)
        Me.rdoSql.Name = "rdoSql"
        Me.rdoSql.Size = New System.Drawing.Size(85, 29)
        Me.rdoSql.TabIndex = 59
        Me.rdoSql.TabStop = True
        Me.rdoSql.Text = "SQL"
        Me.rdoSql.UseVisualStyleBackColor = True
        '
        'rdoAccess
        '
        Me.rdoAccess.AccessibleName = ""
        Me.rdoAccess.AutoSize = True
        Me.rdoAccess.Location = New System.Drawing.Point(311, 26)
        Me.rdoAccess.Name = "rdoAccess"
        Me.rdoAccess.Size = New System.Drawing.Size(151, 29)
        Me.rdoAccess.TabIndex = 58
        Me.rdoAccess.TabStop = True
        Me.rdoAccess.Text = "MS Access"
        Me.rdoAccess.UseVisualStyleBackColor = True
        '
        'lblNoComp
        '
        Me.lblNoComp.AutoSize = True
        Me.lblNoComp.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNoComp.ForeColor = System.Drawing.Color.Red
        Me.lblNoComp.Location = New System.Drawing.Point(33, 350)
        Me.lblNoComp.Name = "lblNoComp"
        Me.lblNoComp.Size = New System.Drawing.Size(217, 25)
        Me.lblNoComp.TabIndex = 57
        Me.lblNoComp.Text = "(No Company Found)"
        '
        'cmdConfig
        '
        Me.cmdConfig.Font = New System.Drawing.Font("Cambria", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdConfig.Location = New System.Drawing.Point(991, 519)
        Me.cmdConfig.Name = "cmdConfig"
        Me.cmdConfig.Size = New System.Drawing.Size(177, 44)
        Me.cmdConfig.TabIndex = 37
        Me.cmdConfig.Text = "Configurations"
        Me.cmdConfig.UseVisualStyleBackColor = True
        Me.cmdConfig.Visible = False
        '
        'cmdMapAccGrp
        '
        Me.cmdMapAccGrp.Font = New System.Drawing.Font("Cambria", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMapAccGrp.Location = New System.Drawing.Point(774, 519)
        Me.cmdMapAccGrp.Name = "cmdMapAccGrp"
        Me.cmdMapAccGrp.Size = New System.Drawing.Size(211, 44)
        Me.cmdMapAccGrp.TabIndex = 55
        Me.cmdMapAccGrp.Text = "Map Acc. Group"
        Me.cmdMapAccGrp.UseVisualStyleBackColor = True
        Me.cmdMapAccGrp.Visible = False
        '
        'txtTallyServer
        '
        Me.txtTallyServer.Location = New System.Drawing.Point(310, 471)
        Me.txtTallyServer.Name = "txtTallyServer"
        Me.txtTallyServer.Size = New System.Drawing.Size(522, 31)
        Me.txtTallyServer.TabIndex = 54
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(36, 474)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(139, 25)
        Me.Label1.TabIndex = 53
        Me.Label1.Text = "Tally Server :"
        '
        'cmbFinYear
        '
        Me.cmbFinYear.FormattingEnabled = True
        Me.cmbFinYear.Location = New System.Drawing.Point(311, 390)
        Me.cmbFinYear.Name = "cmbFinYear"
        Me.cmbFinYear.Size = New System.Drawing.Size(128, 33)
        Me.cmbFinYear.TabIndex = 52
        '
        'cmbComp
        '
        Me.cmbComp.FormattingEnabled = True
        Me.cmbComp.Location = New System.Drawing.Point(310, 321)
        Me.cmbComp.Name = "cmbComp"
        Me.cmbComp.Size = New System.Drawing.Size(812, 33)
        Me.cmbComp.TabIndex = 34
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(995, 471)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(125, 31)
        Me.txtPort.TabIndex = 50
        '
        'lblPort
        '
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(855, 474)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(115, 25)
        Me.lblPort.TabIndex = 49
        Me.lblPort.Text = "Tally Port :"
        '
        'lblFY
        '
        Me.lblFY.AutoSize = True
        Me.lblFY.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFY.Location = New System.Drawing.Point(36, 393)
        Me.lblFY.Name = "lblFY"
        Me.lblFY.Size = New System.Drawing.Size(201, 25)
        Me.lblFY.TabIndex = 48
        Me.lblFY.Text = "Fin. Year to Import :"
        '
        'lstCompany
        '
        Me.lstCompany.FormattingEnabled = True
        Me.lstCompany.ItemHeight = 25
        Me.lstCompany.Location = New System.Drawing.Point(1014, 325)
        Me.lstCompany.Name = "lstCompany"
        Me.lstCompany.ScrollAlwaysVisible = True
        Me.lstCompany.Size = New System.Drawing.Size(155, 29)
        Me.lstCompany.TabIndex = 35
        Me.lstCompany.Visible = False
        '
        'lblProgram
        '
        Me.lblProgram.AutoSize = True
        Me.lblProgram.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgram.Location = New System.Drawing.Point(36, 77)
        Me.lblProgram.Name = "lblProgram"
        Me.lblProgram.Size = New System.Drawing.Size(268, 25)
        Me.lblProgram.TabIndex = 44
        Me.lblProgram.Text = "Specify Busywin Program :"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(36, 325)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(181, 25)
        Me.Label3.TabIndex = 46
        Me.Label3.Text = "Select Company :"
        '
        'chkVouchers
        '
        Me.chkVouchers.AutoSize = True
        Me.chkVouchers.Font = New System.Drawing.Font("Tahoma", 10.125!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkVouchers.Location = New System.Drawing.Point(542, 522)
        Me.chkVouchers.Name = "chkVouchers"
        Me.chkVouchers.Size = New System.Drawing.Size(172, 37)
        Me.chkVouchers.TabIndex = 43
        Me.chkVouchers.Text = "Vouchers"
        Me.chkVouchers.UseVisualStyleBackColor = True
        '
        'chkMasters
        '
        Me.chkMasters.AutoSize = True
        Me.chkMasters.Font = New System.Drawing.Font("Tahoma", 10.125!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkMasters.Location = New System.Drawing.Point(311, 522)
        Me.chkMasters.Name = "chkMasters"
        Me.chkMasters.Size = New System.Drawing.Size(154, 37)
        Me.chkMasters.TabIndex = 42
        Me.chkMasters.Text = "Masters"
        Me.chkMasters.UseVisualStyleBackColor = True
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label5.Location = New System.Drawing.Point(805, 393)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(100, 25)
        Me.label5.TabIndex = 41
        Me.label5.Text = "To Date :"
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.875!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.label4.Location = New System.Drawing.Point(460, 393)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(124, 25)
        Me.label4.TabIndex = 40
        Me.label4.Text = "From Date :"
        '
        'dtpToDate
        '
        Me.dtpToDate.CustomFormat = "dd-MMM-yyyy"
        Me.dtpToDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpToDate.Location = New System.Drawing.Point(911, 388)
        Me.dtpToDate.Name = "dtpToDate"
        Me.dtpToDate.Size = New System.Drawing.Size(203, 31)
        Me.dtpToDate.TabIndex = 39
        '
        'dtpFromDate
        '
        Me.dtpFromDate.CustomFormat = "dd-MMM-yyyy"
        Me.dtpFromDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpFromDate.Location = New System.Drawing.Point(590, 388)
        Me.dtpFromDate.Name = "dtpFromDate"
        Me.dtpFromDate.Size = New System.Drawing.Size(209, 31)
        Me.dtpFromDate.TabIndex = 38
        '
        'txtBusyPath
        '
        Me.txtBusyPath.Location = New System.Drawing.Point(312, 77)
        Me.txtBusyPath.Name = "txtBusyPath"
        Me.txtBusyPath.Size = New System.Drawing.Size(811, 31)
        Me.txtBusyPath.TabIndex = 30
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.cmdRefreshTally)
        Me.Panel2.Controls.Add(Me.lblTallyComp)
        Me.Panel2.Controls.Add(Me.lblInfo)
        Me.Panel2.Location = New System.Drawing.Point(31, 629)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(1209, 86)
        Me.Panel2.TabIndex = 35
        '
        'cmdRefreshTally
        '
        Me.cmdRefreshTally.Font = New System.Drawing.Font("Cambria", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdRefreshTally.Location = New System.Drawing.Point(1014, 15)
        Me.cmdRefreshTally.Name = "cmdRefreshTally"
        Me.cmdRefreshTally.Size = New System.Drawing.Size(125, 49)
        Me.cmdRefreshTally.TabIndex = 24
        Me.cmdRefreshTally.Text = "Refresh"
        Me.cmdRefreshTally.UseVisualStyleBackColor = True
        '
        'lblTallyComp
        '
        Me.lblTallyComp.AutoSize = True
        Me.lblTallyComp.Location = New System.Drawing.Point(315, 28)
        Me.lblTallyComp.Name = "lblTallyComp"
        Me.lblTallyComp.Size = New System.Drawing.Size(217, 25)
        Me.lblTallyComp.TabIndex = 1
        Me.lblTallyComp.Text = "Tally Company Name"
        '
        'lblInfo
        '
        Me.lblInfo.AutoSize = True
        Me.lblInfo.Location = New System.Drawing.Point(33, 28)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(244, 25)
        Me.lblInfo.TabIndex = 0
        Me.lblInfo.Text = "Current Tally Company :"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        Me.lblStatus.Location = New System.Drawing.Point(385, 729)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(73, 25)
        Me.lblStatus.TabIndex = 36
        Me.lblStatus.Text = "Status"
        '
        'lblNotify
        '
        Me.lblNotify.AutoSize = True
        Me.lblNotify.Font = New System.Drawing.Font("Tahoma", 7.875!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNotify.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblNotify.Location = New System.Drawing.Point(216, 838)
        Me.lblNotify.Name = "lblNotify"
        Me.lblNotify.Size = New System.Drawing.Size(661, 25)
        Me.lblNotify.TabIndex = 38
        Me.lblNotify.Text = "*Kindly make sure to use latest release of Tally before import."
        '
        'cmdPreSaveCheck
        '
        Me.cmdPreSaveCheck.Font = New System.Drawing.Font("Cambria", 10.125!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPreSaveCheck.Location = New System.Drawing.Point(1050, 721)
        Me.cmdPreSaveCheck.Name = "cmdPreSaveCheck"
        Me.cmdPreSaveCheck.Size = New System.Drawing.Size(184, 47)
        Me.cmdPreSaveCheck.TabIndex = 39
        Me.cmdPreSaveCheck.Text = "Check Errors"
        Me.cmdPreSaveCheck.UseVisualStyleBackColor = True
        '
        'Tally2Busy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1267, 884)
        Me.Controls.Add(Me.cmdPreSaveCheck)
        Me.Controls.Add(Me.lblNotify)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.PB2)
        Me.Controls.Add(Me.PB1)
        Me.Controls.Add(Me.cmdTransfer)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Tally2Busy"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "f"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents cmdTransfer As Button
    Friend WithEvents PB1 As ProgressBar
    Friend WithEvents PB2 As ProgressBar
    Private WithEvents Label6 As Label
    Private WithEvents Label7 As Label
    Friend WithEvents Panel1 As Panel
    Private WithEvents cmbFinYear As ComboBox
    Private WithEvents cmbComp As ComboBox
    Private WithEvents txtPort As TextBox
    Private WithEvents lblPort As Label
    Private WithEvents lblFY As Label
    Private WithEvents lstCompany As ListBox
    Private WithEvents lblProgram As Label
    Private WithEvents lblDataPath As Label
    Private WithEvents chkVouchers As CheckBox
    Private WithEvents chkMasters As CheckBox
    Private WithEvents label5 As Label
    Private WithEvents label4 As Label
    Private WithEvents dtpToDate As DateTimePicker
    Private WithEvents dtpFromDate As DateTimePicker
    Private WithEvents txtDataPath As TextBox
    Private WithEvents txtBusyPath As TextBox
    Private WithEvents Panel2 As Panel
    Private WithEvents lblTallyComp As Label
    Private WithEvents lblInfo As Label
    Private WithEvents txtTallyServer As TextBox
    Private WithEvents Label1 As Label
    Private WithEvents lblStatus As Label
    Private WithEvents cmdRefreshTally As Button
    Private WithEvents cmdConfig As Button
    Private WithEvents cmdMapAccGrp As Button
    Private WithEvents cmdBrowseDBPath As Button
    Private WithEvents lblNotify As Label
    Private WithEvents cmdPreSaveCheck As Button
    Private WithEvents lblNoComp As Label
    Friend WithEvents rdoSql As RadioButton
    Friend WithEvents rdoAccess As RadioButton
    Friend WithEvents Panel3 As Panel
    Friend WithEvents lblSqlPass As Label
    Friend WithEvents lblSqlUser As Label
    Friend WithEvents txtSqlPass As TextBox
    Friend WithEvents txtSqlUser As TextBox
    Private WithEvents Label3 As Label
End Class
