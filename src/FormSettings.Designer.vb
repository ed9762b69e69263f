<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ComboBox_MeasureLength = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ComboBox_FrequencyRange = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ComboBox_LowPassFilter = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ComboBox_FFT = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.ComboBox_RefreshRate = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CheckBox_AutoSave = New System.Windows.Forms.CheckBox()
        Me.CheckBox_CompensateOrientation = New System.Windows.Forms.CheckBox()
        Me.CB_OK = New System.Windows.Forms.Button()
        Me.CheckBox_Fullscreen = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.CB_Refresh = New System.Windows.Forms.Button()
        Me.CB_Check = New System.Windows.Forms.Button()
        Me.ComboBox_COMPorts = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.TB_Dir = New System.Windows.Forms.TextBox()
        Me.CB_GetDir = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'ComboBox_MeasureLength
        '
        Me.ComboBox_MeasureLength.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_MeasureLength.FormattingEnabled = True
        Me.ComboBox_MeasureLength.Location = New System.Drawing.Point(226, 155)
        Me.ComboBox_MeasureLength.Name = "ComboBox_MeasureLength"
        Me.ComboBox_MeasureLength.Size = New System.Drawing.Size(123, 24)
        Me.ComboBox_MeasureLength.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 158)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(185, 17)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Limit Measurement Duration"
        '
        'ComboBox_FrequencyRange
        '
        Me.ComboBox_FrequencyRange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_FrequencyRange.FormattingEnabled = True
        Me.ComboBox_FrequencyRange.Location = New System.Drawing.Point(226, 185)
        Me.ComboBox_FrequencyRange.Name = "ComboBox_FrequencyRange"
        Me.ComboBox_FrequencyRange.Size = New System.Drawing.Size(123, 24)
        Me.ComboBox_FrequencyRange.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 188)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(150, 17)
        Me.Label2.TabIndex = 17
        Me.Label2.Text = "FFT Frequency Range"
        '
        'ComboBox_LowPassFilter
        '
        Me.ComboBox_LowPassFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_LowPassFilter.FormattingEnabled = True
        Me.ComboBox_LowPassFilter.Location = New System.Drawing.Point(226, 215)
        Me.ComboBox_LowPassFilter.Name = "ComboBox_LowPassFilter"
        Me.ComboBox_LowPassFilter.Size = New System.Drawing.Size(123, 24)
        Me.ComboBox_LowPassFilter.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 218)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(103, 17)
        Me.Label3.TabIndex = 19
        Me.Label3.Text = "Low Pass Filter"
        '
        'ComboBox_FFT
        '
        Me.ComboBox_FFT.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_FFT.FormattingEnabled = True
        Me.ComboBox_FFT.Location = New System.Drawing.Point(226, 245)
        Me.ComboBox_FFT.Name = "ComboBox_FFT"
        Me.ComboBox_FFT.Size = New System.Drawing.Size(123, 24)
        Me.ComboBox_FFT.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 248)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(186, 17)
        Me.Label4.TabIndex = 21
        Me.Label4.Text = "Fast-Fourier-Transformation"
        '
        'ComboBox_RefreshRate
        '
        Me.ComboBox_RefreshRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_RefreshRate.FormattingEnabled = True
        Me.ComboBox_RefreshRate.Location = New System.Drawing.Point(226, 275)
        Me.ComboBox_RefreshRate.Name = "ComboBox_RefreshRate"
        Me.ComboBox_RefreshRate.Size = New System.Drawing.Size(123, 24)
        Me.ComboBox_RefreshRate.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 278)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(141, 17)
        Me.Label5.TabIndex = 23
        Me.Label5.Text = "Screen Refresh Rate"
        '
        'CheckBox_AutoSave
        '
        Me.CheckBox_AutoSave.AutoSize = True
        Me.CheckBox_AutoSave.Location = New System.Drawing.Point(12, 27)
        Me.CheckBox_AutoSave.Name = "CheckBox_AutoSave"
        Me.CheckBox_AutoSave.Size = New System.Drawing.Size(95, 21)
        Me.CheckBox_AutoSave.TabIndex = 0
        Me.CheckBox_AutoSave.Text = "Auto Save"
        Me.CheckBox_AutoSave.UseVisualStyleBackColor = True
        '
        'CheckBox_CompensateOrientation
        '
        Me.CheckBox_CompensateOrientation.AutoSize = True
        Me.CheckBox_CompensateOrientation.Location = New System.Drawing.Point(384, 158)
        Me.CheckBox_CompensateOrientation.Name = "CheckBox_CompensateOrientation"
        Me.CheckBox_CompensateOrientation.Size = New System.Drawing.Size(183, 21)
        Me.CheckBox_CompensateOrientation.TabIndex = 7
        Me.CheckBox_CompensateOrientation.Text = "Compensate Orientation"
        Me.CheckBox_CompensateOrientation.UseVisualStyleBackColor = True
        '
        'CB_OK
        '
        Me.CB_OK.Location = New System.Drawing.Point(384, 255)
        Me.CB_OK.Name = "CB_OK"
        Me.CB_OK.Size = New System.Drawing.Size(206, 44)
        Me.CB_OK.TabIndex = 10
        Me.CB_OK.Text = "OK"
        Me.CB_OK.UseVisualStyleBackColor = True
        '
        'CheckBox_Fullscreen
        '
        Me.CheckBox_Fullscreen.AutoSize = True
        Me.CheckBox_Fullscreen.Location = New System.Drawing.Point(384, 188)
        Me.CheckBox_Fullscreen.Name = "CheckBox_Fullscreen"
        Me.CheckBox_Fullscreen.Size = New System.Drawing.Size(95, 21)
        Me.CheckBox_Fullscreen.TabIndex = 9
        Me.CheckBox_Fullscreen.Text = "Fullscreen"
        Me.CheckBox_Fullscreen.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.CB_Refresh)
        Me.GroupBox1.Controls.Add(Me.CB_Check)
        Me.GroupBox1.Controls.Add(Me.ComboBox_COMPorts)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(578, 64)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "COM Port"
        '
        'CB_Refresh
        '
        Me.CB_Refresh.Location = New System.Drawing.Point(412, 22)
        Me.CB_Refresh.Name = "CB_Refresh"
        Me.CB_Refresh.Size = New System.Drawing.Size(74, 30)
        Me.CB_Refresh.TabIndex = 1
        Me.CB_Refresh.Text = "Refresh"
        Me.CB_Refresh.UseVisualStyleBackColor = True
        '
        'CB_Check
        '
        Me.CB_Check.Location = New System.Drawing.Point(492, 22)
        Me.CB_Check.Name = "CB_Check"
        Me.CB_Check.Size = New System.Drawing.Size(74, 30)
        Me.CB_Check.TabIndex = 2
        Me.CB_Check.Text = "Check"
        Me.CB_Check.UseVisualStyleBackColor = True
        '
        'ComboBox_COMPorts
        '
        Me.ComboBox_COMPorts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_COMPorts.FormattingEnabled = True
        Me.ComboBox_COMPorts.Location = New System.Drawing.Point(12, 25)
        Me.ComboBox_COMPorts.Name = "ComboBox_COMPorts"
        Me.ComboBox_COMPorts.Size = New System.Drawing.Size(392, 24)
        Me.ComboBox_COMPorts.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.TB_Dir)
        Me.GroupBox2.Controls.Add(Me.CB_GetDir)
        Me.GroupBox2.Controls.Add(Me.CheckBox_AutoSave)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 85)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(578, 62)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Auto Save Directory"
        '
        'TB_Dir
        '
        Me.TB_Dir.Location = New System.Drawing.Point(113, 25)
        Me.TB_Dir.Name = "TB_Dir"
        Me.TB_Dir.ReadOnly = True
        Me.TB_Dir.Size = New System.Drawing.Size(405, 22)
        Me.TB_Dir.TabIndex = 2
        Me.TB_Dir.TabStop = False
        '
        'CB_GetDir
        '
        Me.CB_GetDir.Location = New System.Drawing.Point(524, 24)
        Me.CB_GetDir.Name = "CB_GetDir"
        Me.CB_GetDir.Size = New System.Drawing.Size(42, 24)
        Me.CB_GetDir.TabIndex = 1
        Me.CB_GetDir.Text = "..."
        Me.CB_GetDir.UseVisualStyleBackColor = True
        '
        'FormSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(603, 313)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.CheckBox_Fullscreen)
        Me.Controls.Add(Me.CB_OK)
        Me.Controls.Add(Me.CheckBox_CompensateOrientation)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.ComboBox_RefreshRate)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.ComboBox_FFT)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.ComboBox_LowPassFilter)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ComboBox_FrequencyRange)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ComboBox_MeasureLength)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(621, 360)
        Me.Name = "FormSettings"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ComboBox_MeasureLength As ComboBox
    Friend WithEvents Label1 As Label
    Friend WithEvents ComboBox_FrequencyRange As ComboBox
    Friend WithEvents Label2 As Label
    Friend WithEvents ComboBox_LowPassFilter As ComboBox
    Friend WithEvents Label3 As Label
    Friend WithEvents ComboBox_FFT As ComboBox
    Friend WithEvents Label4 As Label
    Friend WithEvents ComboBox_RefreshRate As ComboBox
    Friend WithEvents Label5 As Label
    Friend WithEvents CheckBox_AutoSave As CheckBox
    Friend WithEvents CheckBox_CompensateOrientation As CheckBox
    Friend WithEvents CB_OK As Button
    Friend WithEvents CheckBox_Fullscreen As CheckBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents CB_Check As Button
    Friend WithEvents ComboBox_COMPorts As ComboBox
    Friend WithEvents CB_Refresh As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents TB_Dir As TextBox
    Friend WithEvents CB_GetDir As Button
End Class
