<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form は Dispose をオーバーライドしてコンポーネントの一覧をクリーンアップします。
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
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.txtFilePath = New System.Windows.Forms.TextBox()
        Me.cmbCOM = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.rxtLog = New System.Windows.Forms.RichTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPnoNew = New System.Windows.Forms.TextBox()
        Me.txtSumNew = New System.Windows.Forms.TextBox()
        Me.chkAutoDetect = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtSumNow = New System.Windows.Forms.TextBox()
        Me.txtSerialNo = New System.Windows.Forms.TextBox()
        Me.txtModel = New System.Windows.Forms.TextBox()
        Me.txtPnoNow = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.pBar = New System.Windows.Forms.ProgressBar()
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 115200
        Me.SerialPort1.Parity = System.IO.Ports.Parity.Even
        Me.SerialPort1.RtsEnable = True
        '
        'txtFilePath
        '
        Me.txtFilePath.Location = New System.Drawing.Point(134, 17)
        Me.txtFilePath.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtFilePath.Name = "txtFilePath"
        Me.txtFilePath.Size = New System.Drawing.Size(388, 23)
        Me.txtFilePath.TabIndex = 1
        '
        'cmbCOM
        '
        Me.cmbCOM.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCOM.Enabled = False
        Me.cmbCOM.FormattingEnabled = True
        Me.cmbCOM.Location = New System.Drawing.Point(204, 91)
        Me.cmbCOM.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cmbCOM.Name = "cmbCOM"
        Me.cmbCOM.Size = New System.Drawing.Size(91, 24)
        Me.cmbCOM.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(156, 94)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(42, 16)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "COM"
        '
        'btnBrowse
        '
        Me.btnBrowse.Font = New System.Drawing.Font("ＭＳ Ｐゴシック", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnBrowse.Location = New System.Drawing.Point(528, 14)
        Me.btnBrowse.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(32, 26)
        Me.btnBrowse.TabIndex = 3
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Enabled = False
        Me.btnStart.Location = New System.Drawing.Point(159, 290)
        Me.btnStart.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(258, 55)
        Me.btnStart.TabIndex = 12
        Me.btnStart.Text = "Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'rxtLog
        '
        Me.rxtLog.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.rxtLog.Location = New System.Drawing.Point(0, 391)
        Me.rxtLog.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.rxtLog.Name = "rxtLog"
        Me.rxtLog.ReadOnly = True
        Me.rxtLog.Size = New System.Drawing.Size(572, 136)
        Me.rxtLog.TabIndex = 2
        Me.rxtLog.TabStop = False
        Me.rxtLog.Text = ""
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(30, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(98, 16)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Firmware File"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(156, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 16)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Target"
        '
        'txtPnoNew
        '
        Me.txtPnoNew.Location = New System.Drawing.Point(273, 54)
        Me.txtPnoNew.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtPnoNew.Name = "txtPnoNew"
        Me.txtPnoNew.Size = New System.Drawing.Size(74, 23)
        Me.txtPnoNew.TabIndex = 5
        Me.txtPnoNew.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtSumNew
        '
        Me.txtSumNew.Location = New System.Drawing.Point(355, 54)
        Me.txtSumNew.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSumNew.Name = "txtSumNew"
        Me.txtSumNew.Size = New System.Drawing.Size(66, 23)
        Me.txtSumNew.TabIndex = 6
        Me.txtSumNew.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkAutoDetect
        '
        Me.chkAutoDetect.AutoSize = True
        Me.chkAutoDetect.Checked = True
        Me.chkAutoDetect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoDetect.Location = New System.Drawing.Point(323, 93)
        Me.chkAutoDetect.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkAutoDetect.Name = "chkAutoDetect"
        Me.chkAutoDetect.Size = New System.Drawing.Size(110, 20)
        Me.chkAutoDetect.TabIndex = 9
        Me.chkAutoDetect.Text = "Auto Detect"
        Me.chkAutoDetect.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txtSumNow)
        Me.GroupBox1.Controls.Add(Me.txtSerialNo)
        Me.GroupBox1.Controls.Add(Me.txtModel)
        Me.GroupBox1.Controls.Add(Me.txtPnoNow)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Location = New System.Drawing.Point(91, 132)
        Me.GroupBox1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.GroupBox1.Size = New System.Drawing.Size(391, 137)
        Me.GroupBox1.TabIndex = 10
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Instrument Information"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(65, 102)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(92, 16)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "P No. / Sum"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(65, 71)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 16)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Serial No."
        '
        'txtSumNow
        '
        Me.txtSumNow.Location = New System.Drawing.Point(260, 98)
        Me.txtSumNow.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSumNow.Name = "txtSumNow"
        Me.txtSumNow.ReadOnly = True
        Me.txtSumNow.Size = New System.Drawing.Size(66, 23)
        Me.txtSumNow.TabIndex = 6
        Me.txtSumNow.TabStop = False
        Me.txtSumNow.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtSerialNo
        '
        Me.txtSerialNo.Location = New System.Drawing.Point(178, 68)
        Me.txtSerialNo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSerialNo.Name = "txtSerialNo"
        Me.txtSerialNo.ReadOnly = True
        Me.txtSerialNo.Size = New System.Drawing.Size(148, 23)
        Me.txtSerialNo.TabIndex = 3
        Me.txtSerialNo.TabStop = False
        Me.txtSerialNo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtModel
        '
        Me.txtModel.Location = New System.Drawing.Point(178, 37)
        Me.txtModel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtModel.Name = "txtModel"
        Me.txtModel.ReadOnly = True
        Me.txtModel.Size = New System.Drawing.Size(148, 23)
        Me.txtModel.TabIndex = 1
        Me.txtModel.TabStop = False
        '
        'txtPnoNow
        '
        Me.txtPnoNow.Location = New System.Drawing.Point(178, 98)
        Me.txtPnoNow.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtPnoNow.Name = "txtPnoNow"
        Me.txtPnoNow.ReadOnly = True
        Me.txtPnoNow.Size = New System.Drawing.Size(74, 23)
        Me.txtPnoNow.TabIndex = 5
        Me.txtPnoNow.TabStop = False
        Me.txtPnoNow.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(65, 41)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(47, 16)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Model"
        '
        'pBar
        '
        Me.pBar.Location = New System.Drawing.Point(0, 353)
        Me.pBar.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.pBar.Name = "pBar"
        Me.pBar.Size = New System.Drawing.Size(572, 26)
        Me.pBar.TabIndex = 13
        '
        'btnAbort
        '
        Me.btnAbort.Location = New System.Drawing.Point(159, 290)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(258, 55)
        Me.btnAbort.TabIndex = 11
        Me.btnAbort.Text = "Cancel"
        Me.btnAbort.UseVisualStyleBackColor = True
        Me.btnAbort.Visible = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ClientSize = New System.Drawing.Size(572, 527)
        Me.Controls.Add(Me.btnAbort)
        Me.Controls.Add(Me.pBar)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.chkAutoDetect)
        Me.Controls.Add(Me.txtSumNew)
        Me.Controls.Add(Me.txtPnoNew)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnStart)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.rxtLog)
        Me.Controls.Add(Me.btnBrowse)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbCOM)
        Me.Controls.Add(Me.txtFilePath)
        Me.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SDM-3R Firmware Updater"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents txtFilePath As System.Windows.Forms.TextBox
    Friend WithEvents cmbCOM As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents rxtLog As System.Windows.Forms.RichTextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtPnoNew As System.Windows.Forms.TextBox
    Friend WithEvents txtSumNew As System.Windows.Forms.TextBox
    Friend WithEvents chkAutoDetect As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtSumNow As System.Windows.Forms.TextBox
    Friend WithEvents txtSerialNo As System.Windows.Forms.TextBox
    Friend WithEvents txtModel As System.Windows.Forms.TextBox
    Friend WithEvents txtPnoNow As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents btnAbort As System.Windows.Forms.Button

End Class
