<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.panPostgreSQL = New System.Windows.Forms.Panel()
        Me.txtNpgSQLPort = New System.Windows.Forms.TextBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.txtNpgSQLDbName = New System.Windows.Forms.TextBox()
        Me.txtNpgSQLPassword = New System.Windows.Forms.TextBox()
        Me.txtNpgSQLUserName = New System.Windows.Forms.TextBox()
        Me.txtNpgSQLHostName = New System.Windows.Forms.TextBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.cmdPostgreSQLClear = New System.Windows.Forms.Button()
        Me.cmdPostgreSQLOpenDBlist = New System.Windows.Forms.Button()
        Me.cmdPostgreSQLConnect = New System.Windows.Forms.Button()
        Me.lstDbList = New System.Windows.Forms.ListBox()
        Me.objMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.objMnudel1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.objStatus = New System.Windows.Forms.StatusStrip()
        Me.objProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.lblMessageStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.lstLog = New System.Windows.Forms.ListBox()
        Me.objToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdSQL = New System.Windows.Forms.Button()
        Me.cmdLog = New System.Windows.Forms.Button()
        Me.cmdDisConnect = New System.Windows.Forms.Button()
        Me.panRebuild = New System.Windows.Forms.Panel()
        Me.chkExecuteSQL = New System.Windows.Forms.CheckBox()
        Me.lstObject = New System.Windows.Forms.ListBox()
        Me.cmdRebuild = New System.Windows.Forms.Button()
        Me.panPostgreSQL.SuspendLayout()
        Me.objMenu.SuspendLayout()
        Me.objStatus.SuspendLayout()
        Me.panRebuild.SuspendLayout()
        Me.SuspendLayout()
        '
        'panPostgreSQL
        '
        Me.panPostgreSQL.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.panPostgreSQL.Controls.Add(Me.txtNpgSQLPort)
        Me.panPostgreSQL.Controls.Add(Me.Label19)
        Me.panPostgreSQL.Controls.Add(Me.txtNpgSQLDbName)
        Me.panPostgreSQL.Controls.Add(Me.txtNpgSQLPassword)
        Me.panPostgreSQL.Controls.Add(Me.txtNpgSQLUserName)
        Me.panPostgreSQL.Controls.Add(Me.txtNpgSQLHostName)
        Me.panPostgreSQL.Controls.Add(Me.Label20)
        Me.panPostgreSQL.Controls.Add(Me.Label21)
        Me.panPostgreSQL.Controls.Add(Me.Label22)
        Me.panPostgreSQL.Controls.Add(Me.Label23)
        Me.panPostgreSQL.Controls.Add(Me.Label24)
        Me.panPostgreSQL.Controls.Add(Me.cmdPostgreSQLClear)
        Me.panPostgreSQL.Controls.Add(Me.cmdPostgreSQLOpenDBlist)
        Me.panPostgreSQL.Controls.Add(Me.cmdPostgreSQLConnect)
        Me.panPostgreSQL.Location = New System.Drawing.Point(5, 7)
        Me.panPostgreSQL.Name = "panPostgreSQL"
        Me.panPostgreSQL.Size = New System.Drawing.Size(212, 188)
        Me.panPostgreSQL.TabIndex = 47
        '
        'txtNpgSQLPort
        '
        Me.txtNpgSQLPort.Location = New System.Drawing.Point(75, 53)
        Me.txtNpgSQLPort.MaxLength = 6
        Me.txtNpgSQLPort.Name = "txtNpgSQLPort"
        Me.txtNpgSQLPort.Size = New System.Drawing.Size(68, 20)
        Me.txtNpgSQLPort.TabIndex = 401
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.ForeColor = System.Drawing.Color.Green
        Me.Label19.Location = New System.Drawing.Point(41, 57)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(35, 13)
        Me.Label19.TabIndex = 309
        Me.Label19.Text = "Port"
        '
        'txtNpgSQLDbName
        '
        Me.txtNpgSQLDbName.Location = New System.Drawing.Point(75, 125)
        Me.txtNpgSQLDbName.Name = "txtNpgSQLDbName"
        Me.txtNpgSQLDbName.Size = New System.Drawing.Size(127, 20)
        Me.txtNpgSQLDbName.TabIndex = 404
        '
        'txtNpgSQLPassword
        '
        Me.txtNpgSQLPassword.Location = New System.Drawing.Point(75, 101)
        Me.txtNpgSQLPassword.Name = "txtNpgSQLPassword"
        Me.txtNpgSQLPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtNpgSQLPassword.Size = New System.Drawing.Size(127, 20)
        Me.txtNpgSQLPassword.TabIndex = 403
        '
        'txtNpgSQLUserName
        '
        Me.txtNpgSQLUserName.Location = New System.Drawing.Point(75, 77)
        Me.txtNpgSQLUserName.Name = "txtNpgSQLUserName"
        Me.txtNpgSQLUserName.Size = New System.Drawing.Size(127, 20)
        Me.txtNpgSQLUserName.TabIndex = 402
        '
        'txtNpgSQLHostName
        '
        Me.txtNpgSQLHostName.Location = New System.Drawing.Point(75, 29)
        Me.txtNpgSQLHostName.Name = "txtNpgSQLHostName"
        Me.txtNpgSQLHostName.Size = New System.Drawing.Size(127, 20)
        Me.txtNpgSQLHostName.TabIndex = 400
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.ForeColor = System.Drawing.Color.Green
        Me.Label20.Location = New System.Drawing.Point(16, 129)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(56, 13)
        Me.Label20.TabIndex = 308
        Me.Label20.Text = "DB Name"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.ForeColor = System.Drawing.Color.Green
        Me.Label21.Location = New System.Drawing.Point(14, 105)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(63, 13)
        Me.Label21.TabIndex = 307
        Me.Label21.Text = "Password"
        '
        'Label22
        '
        Me.Label22.AutoSize = True
        Me.Label22.ForeColor = System.Drawing.Color.Green
        Me.Label22.Location = New System.Drawing.Point(6, 81)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(70, 13)
        Me.Label22.TabIndex = 306
        Me.Label22.Text = "User name"
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.ForeColor = System.Drawing.Color.Green
        Me.Label23.Location = New System.Drawing.Point(6, 32)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(70, 13)
        Me.Label23.TabIndex = 305
        Me.Label23.Text = "Host name"
        '
        'Label24
        '
        Me.Label24.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Label24.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label24.Location = New System.Drawing.Point(3, 3)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(202, 23)
        Me.Label24.TabIndex = 108
        Me.Label24.Text = "PostgreSQL"
        Me.Label24.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdPostgreSQLClear
        '
        Me.cmdPostgreSQLClear.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.cmdPostgreSQLClear.Location = New System.Drawing.Point(139, 153)
        Me.cmdPostgreSQLClear.Name = "cmdPostgreSQLClear"
        Me.cmdPostgreSQLClear.Size = New System.Drawing.Size(63, 28)
        Me.cmdPostgreSQLClear.TabIndex = 105
        Me.cmdPostgreSQLClear.TabStop = False
        Me.cmdPostgreSQLClear.Text = "クリア"
        Me.cmdPostgreSQLClear.UseVisualStyleBackColor = False
        '
        'cmdPostgreSQLOpenDBlist
        '
        Me.cmdPostgreSQLOpenDBlist.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdPostgreSQLOpenDBlist.Font = New System.Drawing.Font("MS UI Gothic", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.cmdPostgreSQLOpenDBlist.Location = New System.Drawing.Point(5, 155)
        Me.cmdPostgreSQLOpenDBlist.Name = "cmdPostgreSQLOpenDBlist"
        Me.cmdPostgreSQLOpenDBlist.Size = New System.Drawing.Size(29, 23)
        Me.cmdPostgreSQLOpenDBlist.TabIndex = 12
        Me.cmdPostgreSQLOpenDBlist.TabStop = False
        Me.cmdPostgreSQLOpenDBlist.Text = "▼"
        Me.cmdPostgreSQLOpenDBlist.UseVisualStyleBackColor = False
        '
        'cmdPostgreSQLConnect
        '
        Me.cmdPostgreSQLConnect.BackColor = System.Drawing.SystemColors.Control
        Me.cmdPostgreSQLConnect.Location = New System.Drawing.Point(75, 153)
        Me.cmdPostgreSQLConnect.Name = "cmdPostgreSQLConnect"
        Me.cmdPostgreSQLConnect.Size = New System.Drawing.Size(58, 28)
        Me.cmdPostgreSQLConnect.TabIndex = 3
        Me.cmdPostgreSQLConnect.TabStop = False
        Me.cmdPostgreSQLConnect.Text = "接続"
        Me.cmdPostgreSQLConnect.UseVisualStyleBackColor = False
        '
        'lstDbList
        '
        Me.lstDbList.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lstDbList.ContextMenuStrip = Me.objMenu
        Me.lstDbList.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lstDbList.FormattingEnabled = True
        Me.lstDbList.Location = New System.Drawing.Point(5, 279)
        Me.lstDbList.Name = "lstDbList"
        Me.lstDbList.Size = New System.Drawing.Size(497, 121)
        Me.lstDbList.TabIndex = 49
        Me.lstDbList.TabStop = False
        '
        'objMenu
        '
        Me.objMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.objMnudel1})
        Me.objMenu.Name = "objMenu"
        Me.objMenu.Size = New System.Drawing.Size(167, 26)
        '
        'objMnudel1
        '
        Me.objMnudel1.Name = "objMnudel1"
        Me.objMnudel1.Size = New System.Drawing.Size(166, 22)
        Me.objMnudel1.Text = "Delete Select One"
        '
        'objStatus
        '
        Me.objStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.objProgressBar, Me.lblMessageStatus})
        Me.objStatus.Location = New System.Drawing.Point(0, 421)
        Me.objStatus.Name = "objStatus"
        Me.objStatus.Size = New System.Drawing.Size(744, 22)
        Me.objStatus.TabIndex = 50
        Me.objStatus.Text = "StatusStrip1"
        '
        'objProgressBar
        '
        Me.objProgressBar.Name = "objProgressBar"
        Me.objProgressBar.Size = New System.Drawing.Size(100, 16)
        '
        'lblMessageStatus
        '
        Me.lblMessageStatus.BackColor = System.Drawing.Color.Green
        Me.lblMessageStatus.ForeColor = System.Drawing.Color.White
        Me.lblMessageStatus.Name = "lblMessageStatus"
        Me.lblMessageStatus.Size = New System.Drawing.Size(12, 17)
        Me.lblMessageStatus.Text = "-"
        '
        'lblMessage
        '
        Me.lblMessage.BackColor = System.Drawing.Color.Yellow
        Me.lblMessage.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblMessage.Location = New System.Drawing.Point(258, 346)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(321, 30)
        Me.lblMessage.TabIndex = 115
        Me.lblMessage.Text = "-"
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdClose
        '
        Me.cmdClose.BackColor = System.Drawing.Color.Silver
        Me.cmdClose.Location = New System.Drawing.Point(673, 7)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 28)
        Me.cmdClose.TabIndex = 116
        Me.cmdClose.TabStop = False
        Me.cmdClose.Text = "閉じる"
        Me.cmdClose.UseVisualStyleBackColor = False
        '
        'lstLog
        '
        Me.lstLog.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lstLog.FormattingEnabled = True
        Me.lstLog.Location = New System.Drawing.Point(5, 201)
        Me.lstLog.Name = "lstLog"
        Me.lstLog.Size = New System.Drawing.Size(732, 212)
        Me.lstLog.TabIndex = 117
        Me.lstLog.TabStop = False
        '
        'cmdSQL
        '
        Me.cmdSQL.BackColor = System.Drawing.SystemColors.Control
        Me.cmdSQL.Location = New System.Drawing.Point(223, 7)
        Me.cmdSQL.Name = "cmdSQL"
        Me.cmdSQL.Size = New System.Drawing.Size(48, 28)
        Me.cmdSQL.TabIndex = 123
        Me.cmdSQL.TabStop = False
        Me.cmdSQL.Text = "SQL"
        Me.objToolTip.SetToolTip(Me.cmdSQL, "SQL フォルダーを開く")
        Me.cmdSQL.UseVisualStyleBackColor = False
        '
        'cmdLog
        '
        Me.cmdLog.BackColor = System.Drawing.SystemColors.Control
        Me.cmdLog.Location = New System.Drawing.Point(277, 7)
        Me.cmdLog.Name = "cmdLog"
        Me.cmdLog.Size = New System.Drawing.Size(48, 28)
        Me.cmdLog.TabIndex = 124
        Me.cmdLog.TabStop = False
        Me.cmdLog.Text = "Log"
        Me.objToolTip.SetToolTip(Me.cmdLog, "Log フォルダーを開く")
        Me.cmdLog.UseVisualStyleBackColor = False
        '
        'cmdDisConnect
        '
        Me.cmdDisConnect.BackColor = System.Drawing.SystemColors.Control
        Me.cmdDisConnect.Location = New System.Drawing.Point(589, 7)
        Me.cmdDisConnect.Name = "cmdDisConnect"
        Me.cmdDisConnect.Size = New System.Drawing.Size(78, 28)
        Me.cmdDisConnect.TabIndex = 119
        Me.cmdDisConnect.TabStop = False
        Me.cmdDisConnect.Text = "接続解除"
        Me.cmdDisConnect.UseVisualStyleBackColor = False
        '
        'panRebuild
        '
        Me.panRebuild.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panRebuild.Controls.Add(Me.chkExecuteSQL)
        Me.panRebuild.Controls.Add(Me.lstObject)
        Me.panRebuild.Controls.Add(Me.cmdRebuild)
        Me.panRebuild.Location = New System.Drawing.Point(223, 41)
        Me.panRebuild.Name = "panRebuild"
        Me.panRebuild.Size = New System.Drawing.Size(514, 154)
        Me.panRebuild.TabIndex = 120
        '
        'chkExecuteSQL
        '
        Me.chkExecuteSQL.AutoSize = True
        Me.chkExecuteSQL.Location = New System.Drawing.Point(18, 48)
        Me.chkExecuteSQL.Name = "chkExecuteSQL"
        Me.chkExecuteSQL.Size = New System.Drawing.Size(75, 30)
        Me.chkExecuteSQL.TabIndex = 123
        Me.chkExecuteSQL.Text = "Execute" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "SQL"
        Me.chkExecuteSQL.UseVisualStyleBackColor = True
        '
        'lstObject
        '
        Me.lstObject.FormattingEnabled = True
        Me.lstObject.Location = New System.Drawing.Point(102, 11)
        Me.lstObject.Name = "lstObject"
        Me.lstObject.Size = New System.Drawing.Size(406, 134)
        Me.lstObject.TabIndex = 122
        '
        'cmdRebuild
        '
        Me.cmdRebuild.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cmdRebuild.Location = New System.Drawing.Point(18, 9)
        Me.cmdRebuild.Name = "cmdRebuild"
        Me.cmdRebuild.Size = New System.Drawing.Size(78, 28)
        Me.cmdRebuild.TabIndex = 121
        Me.cmdRebuild.TabStop = False
        Me.cmdRebuild.Text = "再構築"
        Me.cmdRebuild.UseVisualStyleBackColor = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(744, 443)
        Me.Controls.Add(Me.cmdLog)
        Me.Controls.Add(Me.cmdSQL)
        Me.Controls.Add(Me.panRebuild)
        Me.Controls.Add(Me.cmdDisConnect)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.objStatus)
        Me.Controls.Add(Me.lstDbList)
        Me.Controls.Add(Me.panPostgreSQL)
        Me.Controls.Add(Me.lstLog)
        Me.Font = New System.Drawing.Font("ＭＳ ゴシック", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "aldafenPostgreSQL Re FDW"
        Me.panPostgreSQL.ResumeLayout(False)
        Me.panPostgreSQL.PerformLayout()
        Me.objMenu.ResumeLayout(False)
        Me.objStatus.ResumeLayout(False)
        Me.objStatus.PerformLayout()
        Me.panRebuild.ResumeLayout(False)
        Me.panRebuild.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents panPostgreSQL As System.Windows.Forms.Panel
    Friend WithEvents txtNpgSQLPort As System.Windows.Forms.TextBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents txtNpgSQLDbName As System.Windows.Forms.TextBox
    Friend WithEvents txtNpgSQLPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtNpgSQLUserName As System.Windows.Forms.TextBox
    Friend WithEvents txtNpgSQLHostName As System.Windows.Forms.TextBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents cmdPostgreSQLClear As System.Windows.Forms.Button
    Friend WithEvents cmdPostgreSQLOpenDBlist As System.Windows.Forms.Button
    Friend WithEvents cmdPostgreSQLConnect As System.Windows.Forms.Button
    Friend WithEvents lstDbList As System.Windows.Forms.ListBox
    Friend WithEvents objStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents objProgressBar As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents lblMessageStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lstLog As System.Windows.Forms.ListBox
    Friend WithEvents objToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents objMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents objMnudel1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmdDisConnect As System.Windows.Forms.Button
    Friend WithEvents panRebuild As System.Windows.Forms.Panel
    Friend WithEvents cmdRebuild As System.Windows.Forms.Button
    Friend WithEvents lstObject As System.Windows.Forms.ListBox
    Friend WithEvents cmdSQL As System.Windows.Forms.Button
    Friend WithEvents cmdLog As System.Windows.Forms.Button
    Friend WithEvents chkExecuteSQL As System.Windows.Forms.CheckBox

End Class
