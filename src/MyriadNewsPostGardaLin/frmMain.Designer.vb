Namespace MyriadNewsPostGardaLin
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.grpMain = New System.Windows.Forms.GroupBox()
        Me.cboCategory = New System.Windows.Forms.ComboBox()
        Me.lblCategory = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdSend = New System.Windows.Forms.Button()
        Me.fraInformation = New System.Windows.Forms.GroupBox()
        Me.lblEndTime = New System.Windows.Forms.Label()
        Me.cboEndMin = New System.Windows.Forms.ComboBox()
        Me.cboEndHour = New System.Windows.Forms.ComboBox()
        Me.lblEndColon = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.cboStartMin = New System.Windows.Forms.ComboBox()
        Me.cboStartHour = New System.Windows.Forms.ComboBox()
        Me.chkEndDate = New System.Windows.Forms.CheckBox()
        Me.chkStartDate = New System.Windows.Forms.CheckBox()
        Me.dtEndDate = New System.Windows.Forms.DateTimePicker()
        Me.dtStartDate = New System.Windows.Forms.DateTimePicker()
        Me.lblUploadAudio = New System.Windows.Forms.Label()
        Me.pbUploadAudio = New System.Windows.Forms.ProgressBar()
        Me.lblUploadImage = New System.Windows.Forms.Label()
        Me.pbUploadImage = New System.Windows.Forms.ProgressBar()
        Me.txtInfo = New System.Windows.Forms.TextBox()
        Me.lblStartColon = New System.Windows.Forms.Label()
        Me.pnlBanner = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.grpMain.SuspendLayout()
        Me.fraInformation.SuspendLayout()
        Me.pnlBanner.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpMain
        '
        Me.grpMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpMain.Controls.Add(Me.cboCategory)
        Me.grpMain.Controls.Add(Me.lblCategory)
        Me.grpMain.Location = New System.Drawing.Point(10, 70)
        Me.grpMain.Name = "grpMain"
        Me.grpMain.Size = New System.Drawing.Size(385, 54)
        Me.grpMain.TabIndex = 0
        Me.grpMain.TabStop = False
        Me.grpMain.Text = "Details"
        '
        'cboCategory
        '
        Me.cboCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCategory.FormattingEnabled = True
        Me.cboCategory.Location = New System.Drawing.Point(110, 19)
        Me.cboCategory.Name = "cboCategory"
        Me.cboCategory.Size = New System.Drawing.Size(216, 21)
        Me.cboCategory.TabIndex = 2
        '
        'lblCategory
        '
        Me.lblCategory.AutoSize = True
        Me.lblCategory.Location = New System.Drawing.Point(33, 23)
        Me.lblCategory.Name = "lblCategory"
        Me.lblCategory.Size = New System.Drawing.Size(56, 13)
        Me.lblCategory.TabIndex = 1
        Me.lblCategory.Text = "Category:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(320, 487)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 11
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdSend
        '
        Me.cmdSend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSend.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdSend.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSend.Location = New System.Drawing.Point(239, 487)
        Me.cmdSend.Name = "cmdSend"
        Me.cmdSend.Size = New System.Drawing.Size(75, 23)
        Me.cmdSend.TabIndex = 10
        Me.cmdSend.Text = "Send"
        Me.cmdSend.UseVisualStyleBackColor = True
        '
        'fraInformation
        '
        Me.fraInformation.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraInformation.Controls.Add(Me.lblEndTime)
        Me.fraInformation.Controls.Add(Me.cboEndMin)
        Me.fraInformation.Controls.Add(Me.cboEndHour)
        Me.fraInformation.Controls.Add(Me.lblEndColon)
        Me.fraInformation.Controls.Add(Me.lblStartTime)
        Me.fraInformation.Controls.Add(Me.cboStartMin)
        Me.fraInformation.Controls.Add(Me.cboStartHour)
        Me.fraInformation.Controls.Add(Me.chkEndDate)
        Me.fraInformation.Controls.Add(Me.chkStartDate)
        Me.fraInformation.Controls.Add(Me.dtEndDate)
        Me.fraInformation.Controls.Add(Me.dtStartDate)
        Me.fraInformation.Controls.Add(Me.lblUploadAudio)
        Me.fraInformation.Controls.Add(Me.pbUploadAudio)
        Me.fraInformation.Controls.Add(Me.lblUploadImage)
        Me.fraInformation.Controls.Add(Me.pbUploadImage)
        Me.fraInformation.Controls.Add(Me.txtInfo)
        Me.fraInformation.Controls.Add(Me.lblStartColon)
        Me.fraInformation.Location = New System.Drawing.Point(11, 129)
        Me.fraInformation.Name = "fraInformation"
        Me.fraInformation.Size = New System.Drawing.Size(385, 346)
        Me.fraInformation.TabIndex = 14
        Me.fraInformation.TabStop = False
        Me.fraInformation.Text = "Information"
        '
        'lblEndTime
        '
        Me.lblEndTime.AutoSize = True
        Me.lblEndTime.Location = New System.Drawing.Point(199, 75)
        Me.lblEndTime.Name = "lblEndTime"
        Me.lblEndTime.Size = New System.Drawing.Size(41, 13)
        Me.lblEndTime.TabIndex = 28
        Me.lblEndTime.Text = "HH:MM"
        '
        'cboEndMin
        '
        Me.cboEndMin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEndMin.FormattingEnabled = True
        Me.cboEndMin.Location = New System.Drawing.Point(319, 72)
        Me.cboEndMin.Name = "cboEndMin"
        Me.cboEndMin.Size = New System.Drawing.Size(53, 21)
        Me.cboEndMin.TabIndex = 26
        '
        'cboEndHour
        '
        Me.cboEndHour.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboEndHour.FormattingEnabled = True
        Me.cboEndHour.Location = New System.Drawing.Point(252, 72)
        Me.cboEndHour.Name = "cboEndHour"
        Me.cboEndHour.Size = New System.Drawing.Size(53, 21)
        Me.cboEndHour.TabIndex = 27
        '
        'lblEndColon
        '
        Me.lblEndColon.AutoSize = True
        Me.lblEndColon.Location = New System.Drawing.Point(307, 75)
        Me.lblEndColon.Name = "lblEndColon"
        Me.lblEndColon.Size = New System.Drawing.Size(11, 13)
        Me.lblEndColon.TabIndex = 29
        Me.lblEndColon.Text = ":"
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(13, 75)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(41, 13)
        Me.lblStartTime.TabIndex = 24
        Me.lblStartTime.Text = "HH:MM"
        '
        'cboStartMin
        '
        Me.cboStartMin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStartMin.FormattingEnabled = True
        Me.cboStartMin.Location = New System.Drawing.Point(133, 72)
        Me.cboStartMin.Name = "cboStartMin"
        Me.cboStartMin.Size = New System.Drawing.Size(53, 21)
        Me.cboStartMin.TabIndex = 23
        '
        'cboStartHour
        '
        Me.cboStartHour.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboStartHour.FormattingEnabled = True
        Me.cboStartHour.Location = New System.Drawing.Point(66, 72)
        Me.cboStartHour.Name = "cboStartHour"
        Me.cboStartHour.Size = New System.Drawing.Size(53, 21)
        Me.cboStartHour.TabIndex = 23
        '
        'chkEndDate
        '
        Me.chkEndDate.AutoSize = True
        Me.chkEndDate.Location = New System.Drawing.Point(202, 25)
        Me.chkEndDate.Name = "chkEndDate"
        Me.chkEndDate.Size = New System.Drawing.Size(74, 17)
        Me.chkEndDate.TabIndex = 22
        Me.chkEndDate.Text = "End Date:"
        Me.chkEndDate.UseVisualStyleBackColor = True
        '
        'chkStartDate
        '
        Me.chkStartDate.AutoSize = True
        Me.chkStartDate.Location = New System.Drawing.Point(16, 26)
        Me.chkStartDate.Name = "chkStartDate"
        Me.chkStartDate.Size = New System.Drawing.Size(80, 17)
        Me.chkStartDate.TabIndex = 22
        Me.chkStartDate.Text = "Start Date:"
        Me.chkStartDate.UseVisualStyleBackColor = True
        '
        'dtEndDate
        '
        Me.dtEndDate.Location = New System.Drawing.Point(202, 47)
        Me.dtEndDate.Name = "dtEndDate"
        Me.dtEndDate.Size = New System.Drawing.Size(170, 21)
        Me.dtEndDate.TabIndex = 21
        '
        'dtStartDate
        '
        Me.dtStartDate.Location = New System.Drawing.Point(16, 47)
        Me.dtStartDate.Name = "dtStartDate"
        Me.dtStartDate.Size = New System.Drawing.Size(170, 21)
        Me.dtStartDate.TabIndex = 20
        '
        'lblUploadAudio
        '
        Me.lblUploadAudio.AutoSize = True
        Me.lblUploadAudio.Location = New System.Drawing.Point(13, 303)
        Me.lblUploadAudio.Name = "lblUploadAudio"
        Me.lblUploadAudio.Size = New System.Drawing.Size(95, 13)
        Me.lblUploadAudio.TabIndex = 18
        Me.lblUploadAudio.Text = "Uploading audio..."
        Me.lblUploadAudio.Visible = False
        '
        'pbUploadAudio
        '
        Me.pbUploadAudio.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbUploadAudio.Location = New System.Drawing.Point(16, 319)
        Me.pbUploadAudio.Name = "pbUploadAudio"
        Me.pbUploadAudio.Size = New System.Drawing.Size(356, 12)
        Me.pbUploadAudio.TabIndex = 17
        Me.pbUploadAudio.Visible = False
        '
        'lblUploadImage
        '
        Me.lblUploadImage.AutoSize = True
        Me.lblUploadImage.Location = New System.Drawing.Point(13, 268)
        Me.lblUploadImage.Name = "lblUploadImage"
        Me.lblUploadImage.Size = New System.Drawing.Size(97, 13)
        Me.lblUploadImage.TabIndex = 16
        Me.lblUploadImage.Text = "Uploading image..."
        Me.lblUploadImage.Visible = False
        '
        'pbUploadImage
        '
        Me.pbUploadImage.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pbUploadImage.Location = New System.Drawing.Point(16, 284)
        Me.pbUploadImage.Name = "pbUploadImage"
        Me.pbUploadImage.Size = New System.Drawing.Size(356, 12)
        Me.pbUploadImage.TabIndex = 15
        Me.pbUploadImage.Visible = False
        '
        'txtInfo
        '
        Me.txtInfo.BackColor = System.Drawing.SystemColors.Control
        Me.txtInfo.Location = New System.Drawing.Point(16, 99)
        Me.txtInfo.Multiline = True
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ReadOnly = True
        Me.txtInfo.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtInfo.Size = New System.Drawing.Size(356, 160)
        Me.txtInfo.TabIndex = 14
        '
        'lblStartColon
        '
        Me.lblStartColon.AutoSize = True
        Me.lblStartColon.Location = New System.Drawing.Point(121, 75)
        Me.lblStartColon.Name = "lblStartColon"
        Me.lblStartColon.Size = New System.Drawing.Size(11, 13)
        Me.lblStartColon.TabIndex = 25
        Me.lblStartColon.Text = ":"
        '
        'pnlBanner
        '
        Me.pnlBanner.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBanner.BackColor = System.Drawing.Color.White
        Me.pnlBanner.Controls.Add(Me.Label5)
        Me.pnlBanner.Controls.Add(Me.PictureBox2)
        Me.pnlBanner.Controls.Add(Me.picLogo)
        Me.pnlBanner.Location = New System.Drawing.Point(0, 0)
        Me.pnlBanner.Name = "pnlBanner"
        Me.pnlBanner.Size = New System.Drawing.Size(407, 60)
        Me.pnlBanner.TabIndex = 15
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(81, 22)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(117, 23)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "Post to Aiir"
        '
        'PictureBox2
        '
        Me.PictureBox2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(6, 5)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(50, 50)
        Me.PictureBox2.TabIndex = 19
        Me.PictureBox2.TabStop = False
        '
        'picLogo
        '
        Me.picLogo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picLogo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.picLogo.Image = CType(resources.GetObject("picLogo.Image"), System.Drawing.Image)
        Me.picLogo.Location = New System.Drawing.Point(353, 6)
        Me.picLogo.Margin = New System.Windows.Forms.Padding(0)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(48, 48)
        Me.picLogo.TabIndex = 0
        Me.picLogo.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(407, 522)
        Me.Controls.Add(Me.pnlBanner)
        Me.Controls.Add(Me.fraInformation)
        Me.Controls.Add(Me.cmdSend)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.grpMain)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Myriad News Aiir Publisher"
        Me.grpMain.ResumeLayout(False)
        Me.grpMain.PerformLayout()
        Me.fraInformation.ResumeLayout(False)
        Me.fraInformation.PerformLayout()
        Me.pnlBanner.ResumeLayout(False)
        Me.pnlBanner.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents grpMain As System.Windows.Forms.GroupBox
    Friend WithEvents cboCategory As System.Windows.Forms.ComboBox
    Friend WithEvents lblCategory As System.Windows.Forms.Label
    Friend WithEvents cmdSend As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents fraInformation As System.Windows.Forms.GroupBox
    Friend WithEvents txtInfo As System.Windows.Forms.TextBox
    Friend WithEvents pnlBanner As System.Windows.Forms.Panel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents lblUploadImage As System.Windows.Forms.Label
    Friend WithEvents pbUploadImage As System.Windows.Forms.ProgressBar
    Friend WithEvents lblUploadAudio As System.Windows.Forms.Label
    Friend WithEvents pbUploadAudio As System.Windows.Forms.ProgressBar
    Friend WithEvents chkEndDate As System.Windows.Forms.CheckBox
    Friend WithEvents chkStartDate As System.Windows.Forms.CheckBox
    Friend WithEvents dtEndDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblStartTime As Label
    Friend WithEvents cboStartMin As ComboBox
    Friend WithEvents cboStartHour As ComboBox
    Friend WithEvents lblStartColon As Label
    Friend WithEvents lblEndTime As Label
    Friend WithEvents cboEndMin As ComboBox
    Friend WithEvents cboEndHour As ComboBox
    Friend WithEvents lblEndColon As Label
End Class
End Namespace
