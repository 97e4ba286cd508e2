<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainFrm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainFrm))
        Me.musicPlayer = New AxWMPLib.AxWindowsMediaPlayer()
        Me.dlgChooseFile = New System.Windows.Forms.OpenFileDialog()
        Me.dlgChooseFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.bwScan = New System.ComponentModel.BackgroundWorker()
        Me.bwCandidates = New System.ComponentModel.BackgroundWorker()
        Me.mScreen = New System.Windows.Forms.WebBrowser()
        CType(Me.musicPlayer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'musicPlayer
        '
        Me.musicPlayer.Enabled = True
        Me.musicPlayer.Location = New System.Drawing.Point(208, 140)
        Me.musicPlayer.Name = "musicPlayer"
        Me.musicPlayer.OcxState = CType(resources.GetObject("musicPlayer.OcxState"), System.Windows.Forms.AxHost.State)
        Me.musicPlayer.Size = New System.Drawing.Size(75, 23)
        Me.musicPlayer.TabIndex = 1
        Me.musicPlayer.Visible = False
        '
        'bwScan
        '
        Me.bwScan.WorkerReportsProgress = True
        '
        'mScreen
        '
        Me.mScreen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mScreen.IsWebBrowserContextMenuEnabled = False
        Me.mScreen.Location = New System.Drawing.Point(0, 0)
        Me.mScreen.MinimumSize = New System.Drawing.Size(20, 20)
        Me.mScreen.Name = "mScreen"
        Me.mScreen.ScriptErrorsSuppressed = True
        Me.mScreen.ScrollBarsEnabled = False
        Me.mScreen.Size = New System.Drawing.Size(284, 261)
        Me.mScreen.TabIndex = 2
        '
        'mainFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.Controls.Add(Me.mScreen)
        Me.Controls.Add(Me.musicPlayer)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "mainFrm"
        Me.Text = "HiSelect 抽奖软件移动国际版 2017"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.musicPlayer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents musicPlayer As AxWMPLib.AxWindowsMediaPlayer
    Friend WithEvents dlgChooseFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents dlgChooseFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents bwScan As System.ComponentModel.BackgroundWorker
    Friend WithEvents bwCandidates As System.ComponentModel.BackgroundWorker
    Friend WithEvents mScreen As System.Windows.Forms.WebBrowser

End Class
