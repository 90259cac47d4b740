Partial Public Class HDPatch
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents btnGo As System.Windows.Forms.Button
    Friend WithEvents FileDialog As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PBar As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbVSize As System.Windows.Forms.TextBox
    Friend WithEvents tbHSize As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cbAspectRatio As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cbFrameRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tbBitrate As System.Windows.Forms.TextBox
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFileOpen As System.Windows.Forms.MenuItem
    Friend WithEvents lblStreamInfo As System.Windows.Forms.Label
    Friend WithEvents tbStreamPath As System.Windows.Forms.TextBox
    Friend WithEvents btnOpenFile As System.Windows.Forms.Button
    Friend WithEvents mnuPreset As System.Windows.Forms.MenuItem
    Friend WithEvents mnuPreset720p As System.Windows.Forms.MenuItem
    Friend WithEvents mnu720pPre As System.Windows.Forms.MenuItem
    Friend WithEvents mnu720pPost As System.Windows.Forms.MenuItem
    Friend WithEvents cbFirstHeaderOnly As System.Windows.Forms.CheckBox
    Friend WithEvents mnu720pPostMPEG As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFix1088 As System.Windows.Forms.MenuItem
    Friend WithEvents lblSeqHeaderCount As System.Windows.Forms.Label
    Friend WithEvents lblHeaders As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(HDPatch))
        Me.btnGo = New System.Windows.Forms.Button
        Me.FileDialog = New System.Windows.Forms.OpenFileDialog
        Me.PBar = New System.Windows.Forms.ProgressBar
        Me.Label1 = New System.Windows.Forms.Label
        Me.tbVSize = New System.Windows.Forms.TextBox
        Me.tbHSize = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.cbAspectRatio = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.cbFrameRate = New System.Windows.Forms.ComboBox
        Me.Label6 = New System.Windows.Forms.Label
        Me.tbBitrate = New System.Windows.Forms.TextBox
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuFile = New System.Windows.Forms.MenuItem
        Me.mnuFileOpen = New System.Windows.Forms.MenuItem
        Me.mnuPreset = New System.Windows.Forms.MenuItem
        Me.mnuPreset720p = New System.Windows.Forms.MenuItem
        Me.mnu720pPre = New System.Windows.Forms.MenuItem
        Me.mnu720pPost = New System.Windows.Forms.MenuItem
        Me.mnu720pPostMPEG = New System.Windows.Forms.MenuItem
        Me.mnuFix1088 = New System.Windows.Forms.MenuItem
        Me.lblStreamInfo = New System.Windows.Forms.Label
        Me.tbStreamPath = New System.Windows.Forms.TextBox
        Me.btnOpenFile = New System.Windows.Forms.Button
        Me.cbFirstHeaderOnly = New System.Windows.Forms.CheckBox
        Me.lblSeqHeaderCount = New System.Windows.Forms.Label
        Me.lblHeaders = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnGo
        '
        Me.btnGo.Enabled = False
        Me.btnGo.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnGo.Location = New System.Drawing.Point(80, 176)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(152, 23)
        Me.btnGo.TabIndex = 7
        Me.btnGo.Text = "Patch Stream"
        '
        'FileDialog
        '
        Me.FileDialog.Filter = "MPEG-2 Streams|*.mpg;*.mpeg;*.ts;*.vob;*.mpv;*.mpa;*.m2t;*.evo"
        Me.FileDialog.Title = "Open MPEG Stream"
        '
        'PBar
        '
        Me.PBar.Location = New System.Drawing.Point(16, 208)
        Me.PBar.Name = "PBar"
        Me.PBar.Size = New System.Drawing.Size(240, 23)
        Me.PBar.TabIndex = 3
        Me.PBar.Visible = False
        '
        'Label1
        '
        Me.Label1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(24, 23)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "File:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbVSize
        '
        Me.tbVSize.Enabled = False
        Me.tbVSize.Location = New System.Drawing.Point(64, 112)
        Me.tbVSize.Name = "tbVSize"
        Me.tbVSize.Size = New System.Drawing.Size(48, 20)
        Me.tbVSize.TabIndex = 4
        Me.tbVSize.Text = ""
        '
        'tbHSize
        '
        Me.tbHSize.Enabled = False
        Me.tbHSize.Location = New System.Drawing.Point(64, 80)
        Me.tbHSize.Name = "tbHSize"
        Me.tbHSize.Size = New System.Drawing.Size(48, 20)
        Me.tbHSize.TabIndex = 3
        Me.tbHSize.Text = ""
        '
        'Label2
        '
        Me.Label2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label2.Location = New System.Drawing.Point(16, 112)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 23)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "VSize:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label3.Location = New System.Drawing.Point(16, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(40, 23)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "HSize:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label4.Location = New System.Drawing.Point(128, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 23)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "AspectRatio:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbAspectRatio
        '
        Me.cbAspectRatio.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbAspectRatio.Enabled = False
        Me.cbAspectRatio.Items.AddRange(New Object() {"1:1", "4:3", "16:9", "2.21:1"})
        Me.cbAspectRatio.Location = New System.Drawing.Point(208, 80)
        Me.cbAspectRatio.Name = "cbAspectRatio"
        Me.cbAspectRatio.Size = New System.Drawing.Size(104, 21)
        Me.cbAspectRatio.TabIndex = 5
        '
        'Label5
        '
        Me.Label5.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Label5.Location = New System.Drawing.Point(136, 112)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(64, 23)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = "FrameRate:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbFrameRate
        '
        Me.cbFrameRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbFrameRate.Enabled = False
        Me.cbFrameRate.Items.AddRange(New Object() {"23.976", "24", "25", "29.97 (1080i)", "30", "50", "59.94 (720p)", "60"})
        Me.cbFrameRate.Location = New System.Drawing.Point(208, 112)
        Me.cbFrameRate.Name = "cbFrameRate"
        Me.cbFrameRate.Size = New System.Drawing.Size(104, 21)
        Me.cbFrameRate.TabIndex = 6
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(16, 144)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(40, 23)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Bitrate:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbBitrate
        '
        Me.tbBitrate.Enabled = False
        Me.tbBitrate.Location = New System.Drawing.Point(64, 144)
        Me.tbBitrate.Name = "tbBitrate"
        Me.tbBitrate.Size = New System.Drawing.Size(96, 20)
        Me.tbBitrate.TabIndex = 14
        Me.tbBitrate.Text = ""
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFile, Me.mnuPreset})
        '
        'mnuFile
        '
        Me.mnuFile.Index = 0
        Me.mnuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuFileOpen})
        Me.mnuFile.Text = "File"
        '
        'mnuFileOpen
        '
        Me.mnuFileOpen.Index = 0
        Me.mnuFileOpen.Shortcut = System.Windows.Forms.Shortcut.CtrlO
        Me.mnuFileOpen.Text = "Open..."
        '
        'mnuPreset
        '
        Me.mnuPreset.Index = 1
        Me.mnuPreset.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuPreset720p, Me.mnuFix1088})
        Me.mnuPreset.Text = "Preset"
        '
        'mnuPreset720p
        '
        Me.mnuPreset720p.Index = 0
        Me.mnuPreset720p.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnu720pPre, Me.mnu720pPost, Me.mnu720pPostMPEG})
        Me.mnuPreset720p.Text = "720p"
        '
        'mnu720pPre
        '
        Me.mnu720pPre.Enabled = False
        Me.mnu720pPre.Index = 0
        Me.mnu720pPre.Text = "Pre - Patch 720p for MF5/VS10+"
        '
        'mnu720pPost
        '
        Me.mnu720pPost.Enabled = False
        Me.mnu720pPost.Index = 1
        Me.mnu720pPost.Text = "Post - Patch EVO/IFO for burn"
        '
        'mnu720pPostMPEG
        '
        Me.mnu720pPostMPEG.Enabled = False
        Me.mnu720pPostMPEG.Index = 2
        Me.mnu720pPostMPEG.Text = "Post - Revert MPEG source to 720p"
        '
        'mnuFix1088
        '
        Me.mnuFix1088.Enabled = False
        Me.mnuFix1088.Index = 1
        Me.mnuFix1088.Text = "Fix1088"
        '
        'lblStreamInfo
        '
        Me.lblStreamInfo.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.lblStreamInfo.Location = New System.Drawing.Point(48, 48)
        Me.lblStreamInfo.Name = "lblStreamInfo"
        Me.lblStreamInfo.Size = New System.Drawing.Size(216, 16)
        Me.lblStreamInfo.TabIndex = 17
        Me.lblStreamInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbStreamPath
        '
        Me.tbStreamPath.Location = New System.Drawing.Point(48, 16)
        Me.tbStreamPath.Name = "tbStreamPath"
        Me.tbStreamPath.ReadOnly = True
        Me.tbStreamPath.Size = New System.Drawing.Size(224, 20)
        Me.tbStreamPath.TabIndex = 18
        Me.tbStreamPath.Text = ""
        '
        'btnOpenFile
        '
        Me.btnOpenFile.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btnOpenFile.Location = New System.Drawing.Point(280, 16)
        Me.btnOpenFile.Name = "btnOpenFile"
        Me.btnOpenFile.Size = New System.Drawing.Size(24, 23)
        Me.btnOpenFile.TabIndex = 20
        Me.btnOpenFile.Text = "..."
        '
        'cbFirstHeaderOnly
        '
        Me.cbFirstHeaderOnly.Checked = True
        Me.cbFirstHeaderOnly.CheckState = System.Windows.Forms.CheckState.Checked
        Me.cbFirstHeaderOnly.Enabled = False
        Me.cbFirstHeaderOnly.Location = New System.Drawing.Point(192, 144)
        Me.cbFirstHeaderOnly.Name = "cbFirstHeaderOnly"
        Me.cbFirstHeaderOnly.Size = New System.Drawing.Size(112, 24)
        Me.cbFirstHeaderOnly.TabIndex = 21
        Me.cbFirstHeaderOnly.Text = "First Header Only"
        '
        'lblSeqHeaderCount
        '
        Me.lblSeqHeaderCount.Location = New System.Drawing.Point(264, 208)
        Me.lblSeqHeaderCount.Name = "lblSeqHeaderCount"
        Me.lblSeqHeaderCount.Size = New System.Drawing.Size(56, 23)
        Me.lblSeqHeaderCount.TabIndex = 23
        Me.lblSeqHeaderCount.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblSeqHeaderCount.Visible = False
        '
        'lblHeaders
        '
        Me.lblHeaders.Location = New System.Drawing.Point(264, 184)
        Me.lblHeaders.Name = "lblHeaders"
        Me.lblHeaders.Size = New System.Drawing.Size(56, 23)
        Me.lblHeaders.TabIndex = 24
        Me.lblHeaders.Text = "Headers"
        Me.lblHeaders.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblHeaders.Visible = False
        '
        'HDPatch
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(328, 239)
        Me.Controls.Add(Me.lblHeaders)
        Me.Controls.Add(Me.lblSeqHeaderCount)
        Me.Controls.Add(Me.cbFirstHeaderOnly)
        Me.Controls.Add(Me.tbStreamPath)
        Me.Controls.Add(Me.tbBitrate)
        Me.Controls.Add(Me.tbHSize)
        Me.Controls.Add(Me.tbVSize)
        Me.Controls.Add(Me.btnOpenFile)
        Me.Controls.Add(Me.lblStreamInfo)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cbFrameRate)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.cbAspectRatio)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PBar)
        Me.Controls.Add(Me.btnGo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "HDPatch"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "HDPatch v0.3.01"
        Me.ResumeLayout(False)

    End Sub

End Class
