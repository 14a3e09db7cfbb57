<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoUpdate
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AutoUpdate))
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.tmrSize = New System.Windows.Forms.Timer(Me.components)
        Me.tmrCheck = New System.Windows.Forms.Timer(Me.components)
        Me.chkLaunch = New System.Windows.Forms.CheckBox()
        Me.cpbMain = New CircularProgressBar.CircularProgress.CircularProgressBar()
        Me.WebBrowser2 = New System.Windows.Forms.WebBrowser()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.tTipHelp = New System.Windows.Forms.ToolTip(Me.components)
        Me.tmrLogo = New System.Windows.Forms.Timer(Me.components)
        Me.btnPlay = New System.Windows.Forms.Button()
        Me.btnLog = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.pBoxMain = New System.Windows.Forms.PictureBox()
        Me.Label5 = New System.Windows.Forms.Label()
        CType(Me.pBoxMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'WebBrowser1
        '
        Me.WebBrowser1.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowser1.Location = New System.Drawing.Point(9999, 9999)
        Me.WebBrowser1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(27, 18)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.Size = New System.Drawing.Size(267, 49)
        Me.WebBrowser1.TabIndex = 3
        Me.WebBrowser1.TabStop = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(13, 253)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.MaximumSize = New System.Drawing.Size(450, 0)
        Me.Label1.MinimumSize = New System.Drawing.Size(450, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(450, 26)
        Me.Label1.TabIndex = 4
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.Transparent
        Me.Button2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button2.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(237, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(36, Byte), Integer))
        Me.Button2.Location = New System.Drawing.Point(448, 2)
        Me.Button2.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(26, 24)
        Me.Button2.TabIndex = 4
        Me.Button2.Text = "X"
        Me.tTipHelp.SetToolTip(Me.Button2, "Exit")
        Me.Button2.UseVisualStyleBackColor = False
        '
        'Button3
        '
        Me.Button3.BackColor = System.Drawing.Color.Transparent
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button3.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button3.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(237, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(36, Byte), Integer))
        Me.Button3.Location = New System.Drawing.Point(419, 2)
        Me.Button3.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(26, 24)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "--"
        Me.tTipHelp.SetToolTip(Me.Button3, "Minimize")
        Me.Button3.UseVisualStyleBackColor = False
        '
        'tmrSize
        '
        Me.tmrSize.Interval = 1
        '
        'tmrCheck
        '
        Me.tmrCheck.Enabled = True
        Me.tmrCheck.Interval = 250
        '
        'chkLaunch
        '
        Me.chkLaunch.AutoSize = True
        Me.chkLaunch.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLaunch.ForeColor = System.Drawing.Color.White
        Me.chkLaunch.Location = New System.Drawing.Point(367, 224)
        Me.chkLaunch.Name = "chkLaunch"
        Me.chkLaunch.Size = New System.Drawing.Size(98, 17)
        Me.chkLaunch.TabIndex = 6
        Me.chkLaunch.Text = "Auto Launch"
        Me.tTipHelp.SetToolTip(Me.chkLaunch, "This will auto launch when the launcher has completed.")
        Me.chkLaunch.UseVisualStyleBackColor = True
        '
        'cpbMain
        '
        Me.cpbMain.BackColor = System.Drawing.Color.Black
        Me.cpbMain.Bar1.ActiveColor = System.Drawing.Color.OrangeRed
        Me.cpbMain.Bar1.BorderColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.cpbMain.Bar1.Enabled = True
        Me.cpbMain.Bar1.FinishColor = System.Drawing.Color.DarkOrange
        Me.cpbMain.Bar1.InactiveColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.cpbMain.Bar1.SmoothAmount = 2
        Me.cpbMain.Bar2.ActiveColor = System.Drawing.Color.OrangeRed
        Me.cpbMain.Bar2.BorderColor = System.Drawing.Color.LightGray
        Me.cpbMain.Bar2.Enabled = True
        Me.cpbMain.Bar2.FinishColor = System.Drawing.Color.DarkOrange
        Me.cpbMain.Bar2.InactiveColor = System.Drawing.Color.FromArgb(CType(CType(230, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.cpbMain.Bar2.SmoothAmount = 2
        Me.cpbMain.Bar3.ActiveColor = System.Drawing.Color.LightSeaGreen
        Me.cpbMain.Bar3.BorderColor = System.Drawing.Color.Black
        Me.cpbMain.Bar3.FinishColor = System.Drawing.Color.LightGreen
        Me.cpbMain.Bar3.InactiveColor = System.Drawing.Color.LightGray
        Me.cpbMain.Bar4.ActiveColor = System.Drawing.Color.LightSeaGreen
        Me.cpbMain.Bar4.BorderColor = System.Drawing.Color.Black
        Me.cpbMain.Bar4.FinishColor = System.Drawing.Color.LightGreen
        Me.cpbMain.Bar4.InactiveColor = System.Drawing.Color.LightGray
        Me.cpbMain.Bar5.ActiveColor = System.Drawing.Color.LightSeaGreen
        Me.cpbMain.Bar5.BorderColor = System.Drawing.Color.Black
        Me.cpbMain.Bar5.FinishColor = System.Drawing.Color.LightGreen
        Me.cpbMain.Bar5.InactiveColor = System.Drawing.Color.LightGray
        Me.cpbMain.BarWidth = 6
        Me.cpbMain.DisplayPercentage = False
        Me.cpbMain.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cpbMain.ForeColor = System.Drawing.Color.White
        Me.cpbMain.Image = Nothing
        Me.cpbMain.Info = "Waiting..."
        Me.cpbMain.Location = New System.Drawing.Point(163, 281)
        Me.cpbMain.MinimumSize = New System.Drawing.Size(54, 54)
        Me.cpbMain.Name = "cpbMain"
        Me.cpbMain.Seperation = 3
        Me.cpbMain.Size = New System.Drawing.Size(150, 150)
        Me.cpbMain.SmoothBars = True
        Me.cpbMain.TabIndex = 75
        Me.cpbMain.TabStop = False
        Me.cpbMain.TextShadowColor = System.Drawing.Color.White
        '
        'WebBrowser2
        '
        Me.WebBrowser2.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowser2.Location = New System.Drawing.Point(181, 58)
        Me.WebBrowser2.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser2.Name = "WebBrowser2"
        Me.WebBrowser2.ScrollBarsEnabled = False
        Me.WebBrowser2.Size = New System.Drawing.Size(290, 126)
        Me.WebBrowser2.TabIndex = 78
        Me.WebBrowser2.Url = New System.Uri("https://novaquest.example/news.php", System.UriKind.Absolute)
        Me.WebBrowser2.Visible = False
        Me.WebBrowser2.WebBrowserShortcutsEnabled = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(177, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(122, 24)
        Me.Label2.TabIndex = 79
        Me.Label2.Text = "Latest News"
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Black
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.FromArgb(CType(CType(237, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(36, Byte), Integer))
        Me.Label4.Location = New System.Drawing.Point(181, 58)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(290, 126)
        Me.Label4.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(38, 225)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(116, 13)
        Me.Label3.TabIndex = 82
        Me.Label3.Text = "<- Click to view log"
        Me.Label3.Visible = False
        '
        'tTipHelp
        '
        Me.tTipHelp.AutomaticDelay = 2000
        Me.tTipHelp.AutoPopDelay = 20000
        Me.tTipHelp.BackColor = System.Drawing.Color.FromArgb(CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer), CType(CType(48, Byte), Integer))
        Me.tTipHelp.ForeColor = System.Drawing.Color.White
        Me.tTipHelp.InitialDelay = 1000
        Me.tTipHelp.IsBalloon = True
        Me.tTipHelp.ReshowDelay = 500
        '
        'tmrLogo
        '
        Me.tmrLogo.Interval = 200
        '
        'btnPlay
        '
        Me.btnPlay.BackColor = System.Drawing.Color.Transparent
        Me.btnPlay.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnPlay.Enabled = False
        Me.btnPlay.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnPlay.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPlay.ForeColor = System.Drawing.Color.FromArgb(CType(CType(237, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(36, Byte), Integer))
        Me.btnPlay.Location = New System.Drawing.Point(179, 203)
        Me.btnPlay.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnPlay.Name = "btnPlay"
        Me.btnPlay.Size = New System.Drawing.Size(170, 36)
        Me.btnPlay.TabIndex = 0
        Me.btnPlay.Text = "Checking Updates..."
        Me.tTipHelp.SetToolTip(Me.btnPlay, "Play the game!")
        Me.btnPlay.UseVisualStyleBackColor = False
        '
        'btnLog
        '
        Me.btnLog.BackColor = System.Drawing.Color.Transparent
        Me.btnLog.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btnLog.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnLog.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLog.ForeColor = System.Drawing.Color.White
        Me.btnLog.Image = My.Resources.Resources.Log1
        Me.btnLog.Location = New System.Drawing.Point(11, 219)
        Me.btnLog.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.btnLog.Name = "btnLog"
        Me.btnLog.Size = New System.Drawing.Size(26, 24)
        Me.btnLog.TabIndex = 7
        Me.tTipHelp.SetToolTip(Me.btnLog, "Click here to view the error log")
        Me.btnLog.UseVisualStyleBackColor = False
        Me.btnLog.Visible = False
        '
        'Button4
        '
        Me.Button4.BackColor = System.Drawing.Color.Transparent
        Me.Button4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button4.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button4.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button4.ForeColor = System.Drawing.Color.White
        Me.Button4.Image = My.Resources.Resources.www
        Me.Button4.Location = New System.Drawing.Point(361, 2)
        Me.Button4.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(26, 24)
        Me.Button4.TabIndex = 1
        Me.tTipHelp.SetToolTip(Me.Button4, "Website")
        Me.Button4.UseVisualStyleBackColor = False
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.Transparent
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Enabled = False
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.Button1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.ForeColor = System.Drawing.Color.White
        Me.Button1.Image = My.Resources.Resources.Cog1
        Me.Button1.Location = New System.Drawing.Point(390, 2)
        Me.Button1.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(26, 24)
        Me.Button1.TabIndex = 2
        Me.tTipHelp.SetToolTip(Me.Button1, "Configuration")
        Me.Button1.UseVisualStyleBackColor = False
        '
        'pBoxMain
        '
        Me.pBoxMain.BackColor = System.Drawing.Color.Transparent
        Me.pBoxMain.Image = My.Resources.Resources.EMLO
        Me.pBoxMain.Location = New System.Drawing.Point(10, 38)
        Me.pBoxMain.Name = "pBoxMain"
        Me.pBoxMain.Size = New System.Drawing.Size(160, 160)
        Me.pBoxMain.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pBoxMain.TabIndex = 72
        Me.pBoxMain.TabStop = False
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.FromArgb(CType(CType(237, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(36, Byte), Integer))
        Me.Label5.Location = New System.Drawing.Point(8, 2)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 13)
        Me.Label5.TabIndex = 83
        Me.Label5.Text = "SERVER DOWN"
        Me.Label5.Visible = False
        '
        'AutoUpdate
        '
        Me.AcceptButton = Me.btnPlay
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.Black
        Me.CancelButton = Me.Button2
        Me.ClientSize = New System.Drawing.Size(477, 248)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.btnLog)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.WebBrowser2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cpbMain)
        Me.Controls.Add(Me.chkLaunch)
        Me.Controls.Add(Me.btnPlay)
        Me.Controls.Add(Me.pBoxMain)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.WebBrowser1)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "AutoUpdate"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Nova Quest - Launcher"
        CType(Me.pBoxMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents WebBrowser1 As WebBrowser
    Friend WithEvents Label1 As Label
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents pBoxMain As PictureBox
    Friend WithEvents tmrSize As Timer
    Friend WithEvents tmrCheck As Timer
    Friend WithEvents chkLaunch As CheckBox
    Friend WithEvents cpbMain As CircularProgressBar.CircularProgress.CircularProgressBar
    Friend WithEvents Button1 As Button
    Friend WithEvents btnLog As Button
    Friend WithEvents WebBrowser2 As WebBrowser
    Friend WithEvents Label2 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Button4 As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents tTipHelp As ToolTip
    Friend WithEvents btnPlay As Button
    Friend WithEvents tmrLogo As Timer
    Friend WithEvents Label5 As Label
End Class
