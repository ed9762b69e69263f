Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer_Measurement = New System.Windows.Forms.Timer(Me.components)
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.VPTime = New ViewportLayout_TimeDomain()
        Me.VPFreq = New ViewportLayout_FrequencyDomain()
        Me.MenuStrip_MainTop = New System.Windows.Forms.MenuStrip()
        Me.MenuStrip2 = New System.Windows.Forms.MenuStrip()
        Me.TSM_2G = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_4G = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_8G = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_16G = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_X = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Y = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Z = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Start = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Open = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Save = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Settings = New System.Windows.Forms.ToolStripMenuItem()
        Me.TSM_Close = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.MenuStrip_MainTop.SuspendLayout()
        Me.MenuStrip2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Timer_Measurement
        '
        Me.Timer_Measurement.Interval = 20
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Panel1.Controls.Add(Me.SplitContainer2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.MenuStrip2)
        Me.SplitContainer1.Panel2.Controls.Add(Me.MenuStrip_MainTop)
        Me.SplitContainer1.Size = New System.Drawing.Size(1264, 681)
        Me.SplitContainer1.SplitterDistance = 1100
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.SplitContainer2.Panel1.Controls.Add(Me.VPTime)
        Me.SplitContainer2.Panel2.Controls.Add(Me.VPFreq)
        Me.SplitContainer2.Size = New System.Drawing.Size(1100, 681)
        Me.SplitContainer2.SplitterDistance = 450
        '
        'VPTime
        '
        Me.VPTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VPTime.Name = "VPTime"
        '
        'VPFreq
        '
        Me.VPFreq.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VPFreq.Name = "VPFreq"
        '
        'MenuStrip_MainTop
        '
        Me.MenuStrip_MainTop.BackColor = System.Drawing.Color.White
        Me.MenuStrip_MainTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.MenuStrip_MainTop.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_2G, Me.TSM_4G, Me.TSM_8G, Me.TSM_16G, Me.TSM_X, Me.TSM_Y, Me.TSM_Z, Me.TSM_Start})
        Me.MenuStrip_MainTop.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.MenuStrip_MainTop.Name = "MenuStrip_MainTop"
        '
        'MenuStrip2
        '
        Me.MenuStrip2.BackColor = System.Drawing.Color.White
        Me.MenuStrip2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.MenuStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSM_Open, Me.TSM_Save, Me.TSM_Settings, Me.TSM_Close})
        Me.MenuStrip2.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.VerticalStackWithOverflow
        Me.MenuStrip2.Name = "MenuStrip2"
        '
        'TSM_2G
        '
        Me.TSM_2G.BackColor = System.Drawing.Color.White
        Me.TSM_2G.Name = "TSM_2G"
        Me.TSM_2G.Text = "2G"
        Me.TSM_2G.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_4G
        '
        Me.TSM_4G.BackColor = System.Drawing.Color.White
        Me.TSM_4G.Name = "TSM_4G"
        Me.TSM_4G.Text = "4G"
        Me.TSM_4G.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_8G
        '
        Me.TSM_8G.BackColor = System.Drawing.Color.White
        Me.TSM_8G.Name = "TSM_8G"
        Me.TSM_8G.Text = "8G"
        Me.TSM_8G.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_16G
        '
        Me.TSM_16G.BackColor = System.Drawing.Color.White
        Me.TSM_16G.Name = "TSM_16G"
        Me.TSM_16G.Text = "16G"
        Me.TSM_16G.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_X
        '
        Me.TSM_X.BackColor = System.Drawing.Color.White
        Me.TSM_X.Name = "TSM_X"
        Me.TSM_X.Text = "X"
        Me.TSM_X.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_Y
        '
        Me.TSM_Y.BackColor = System.Drawing.Color.White
        Me.TSM_Y.Name = "TSM_Y"
        Me.TSM_Y.Text = "Y"
        Me.TSM_Y.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_Z
        '
        Me.TSM_Z.BackColor = System.Drawing.Color.White
        Me.TSM_Z.Name = "TSM_Z"
        Me.TSM_Z.Text = "Z"
        Me.TSM_Z.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_Start
        '
        Me.TSM_Start.BackColor = System.Drawing.Color.White
        Me.TSM_Start.Name = "TSM_Start"
        Me.TSM_Start.Text = "Start"
        Me.TSM_Start.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_Open
        '
        Me.TSM_Open.BackColor = System.Drawing.Color.White
        Me.TSM_Open.Name = "TSM_Open"
        Me.TSM_Open.Text = "Open"
        Me.TSM_Open.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_Save
        '
        Me.TSM_Save.BackColor = System.Drawing.Color.White
        Me.TSM_Save.Name = "TSM_Save"
        Me.TSM_Save.Text = "Save"
        Me.TSM_Save.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_Settings
        '
        Me.TSM_Settings.BackColor = System.Drawing.Color.White
        Me.TSM_Settings.Name = "TSM_Settings"
        Me.TSM_Settings.Text = "Settings"
        Me.TSM_Settings.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'TSM_Close
        '
        Me.TSM_Close.BackColor = System.Drawing.Color.White
        Me.TSM_Close.Name = "TSM_Close"
        Me.TSM_Close.Text = "Close"
        Me.TSM_Close.TextImageRelation = System.Windows.Forms.TextImageRelation.Overlay
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1264, 681)
        Me.Controls.Add(Me.SplitContainer1)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(1280, 720)
        Me.Name = "Form1"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.MenuStrip_MainTop.ResumeLayout(False)
        Me.MenuStrip_MainTop.PerformLayout()
        Me.MenuStrip2.ResumeLayout(False)
        Me.MenuStrip2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub


    Friend WithEvents Timer_Measurement As Timer
    Friend WithEvents VPTime As ViewportLayout_TimeDomain
    Friend WithEvents VPFreq As ViewportLayout_FrequencyDomain
    Friend WithEvents SplitContainer1 As SplitContainer
    Friend WithEvents MenuStrip2 As MenuStrip
    Friend WithEvents MenuStrip_MainTop As MenuStrip
    Friend WithEvents TSM_2G As ToolStripMenuItem
    Friend WithEvents TSM_4G As ToolStripMenuItem
    Friend WithEvents TSM_8G As ToolStripMenuItem
    Friend WithEvents TSM_16G As ToolStripMenuItem
    Friend WithEvents TSM_X As ToolStripMenuItem
    Friend WithEvents TSM_Y As ToolStripMenuItem
    Friend WithEvents TSM_Z As ToolStripMenuItem
    Friend WithEvents TSM_Start As ToolStripMenuItem
    Friend WithEvents TSM_Open As ToolStripMenuItem
    Friend WithEvents TSM_Save As ToolStripMenuItem
    Friend WithEvents TSM_Settings As ToolStripMenuItem
    Friend WithEvents TSM_Close As ToolStripMenuItem
    Friend WithEvents SplitContainer2 As SplitContainer
    Friend WithEvents Splitter1 As Splitter
End Class
