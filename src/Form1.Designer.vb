Partial Class Form1
    Inherits System.Windows.Forms.Form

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
    Private WithEvents dalvirix_SerialPort As System.IO.Ports.SerialPort
End Class
