' Provides a settings dialog that reads and writes the measurement, display and serial-port
' options held as shared fields on Form1. Load copies Form1's values into the controls while
' bisLoading is True, so the change handlers, which write straight back to Form1, ignore those
' programmatic selections. Every later user change takes effect at once, and some handlers also
' ask Form1 to recompute the FFT, resize viewports or switch fullscreen. CB_OK additionally
' persists the settings through Form1.Write_MySettings, and closing records the window bounds in
' Form1.ter_Position_FormSettings for the next Load. The COM port list is filled only on demand,
' from a WMI query of Win32_SerialPort.
Imports System.Management

Public Class FormSettings

    ''' <summary>
    ''' Starts True so change events raised before Load finishes do nothing, and Load sets it back
    ''' to True on every load so that setting SelectedIndex and Checked below does not write back
    ''' into Form1.
    ''' </summary>
    Dim bisLoading As Boolean = True

    Private Sub FormSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Filling each combo and then setting SelectedIndex raises SelectedIndexChanged, which the
        ' handlers skip while this flag is set.
        bisLoading = True

        Me.Icon = Form1.Icon
        CheckBox_Fullscreen.Checked = Form1.dalvirix_bFullscreen
        ' Giving the text box the form's background makes the save directory read like a label; it
        ' is changed only through CB_GetDir.
        TB_Dir.BackColor = Me.BackColor
        TB_Dir.Text = Form1.dalvirix_SaveDir

        With Form1
            ' IsValid is set only by FormClosing, so the first opening takes the Else branch and
            ' later openings restore the last bounds.
            If .ter_Position_FormSettings.IsValid Then
                Me.Width = .ter_Position_FormSettings.Width
                Me.Height = .ter_Position_FormSettings.Height
                Me.Location = New Point(.ter_Position_FormSettings.Left, .ter_Position_FormSettings.Top)
                Me.StartPosition = FormStartPosition.Manual
            Else
                Me.Width = MinimumSize.Width
                Me.Height = MinimumSize.Height
                Me.StartPosition = FormStartPosition.CenterParent
                ' Sizes the client area so the OK button, taken as the lower-right control, keeps
                ' ter_WindowMargin on its right and bottom, then locks that outer size as the
                ' minimum.
                Me.ClientSize = New Size(CB_OK.Location.X + CB_OK.Width + Form1.ter_WindowMargin, CB_OK.Location.Y + CB_OK.Height + Form1.ter_WindowMargin)
                Me.MinimumSize = New Size(Me.Width, Me.Height)
            End If
        End With

        With Me.ComboBox_RefreshRate.Items
            .Clear()
            .Add("10 Hz")
            .Add("5 Hz")
            .Add("2 Hz")
        End With
        ' A stored value that is not offered falls back to index 0, but because bisLoading is set
        ' Form1 keeps its own value. For example a stored 7 shows "10 Hz" while 7 stays in effect
        ' until the user picks an entry.
        Select Case Form1.dalvirix_iRefreshRate
            Case 10 : Me.ComboBox_RefreshRate.SelectedIndex = 0
            Case 5 : Me.ComboBox_RefreshRate.SelectedIndex = 1
            Case 2 : Me.ComboBox_RefreshRate.SelectedIndex = 2
            Case Else : Me.ComboBox_RefreshRate.SelectedIndex = 0
        End Select

        With Me.ComboBox_FrequencyRange.Items
            .Clear()
            .Add("100 Hz")
            .Add("200 Hz")
            .Add("500 Hz")
        End With
        Select Case Form1.dalvirix_iFrequencyRange
            Case 100 : Me.ComboBox_FrequencyRange.SelectedIndex = 0
            Case 200 : Me.ComboBox_FrequencyRange.SelectedIndex = 1
            Case 500 : Me.ComboBox_FrequencyRange.SelectedIndex = 2
            ' Unknown frequency ranges display as "500 Hz", matching the fallback in the change
            ' handler.
            Case Else : Me.ComboBox_FrequencyRange.SelectedIndex = 2
        End Select

        With Me.ComboBox_MeasureLength.Items
            .Clear()
            .Add("Off")
            .Add("30 s")
            .Add("1 min")
            .Add("2 min")
            .Add("5 min")
            .Add("10 min")
            .Add("30 min")
            .Add("1 h")
        End With
        Select Case Form1.dalvirix_iLimitMeasurementDuration
            Case Form1.dalvirix_eMeasurementDuration.None : Me.ComboBox_MeasureLength.SelectedIndex = 0
            Case Form1.dalvirix_eMeasurementDuration.t_30s : Me.ComboBox_MeasureLength.SelectedIndex = 1
            Case Form1.dalvirix_eMeasurementDuration.t_1min : Me.ComboBox_MeasureLength.SelectedIndex = 2
            Case Form1.dalvirix_eMeasurementDuration.t_2min : Me.ComboBox_MeasureLength.SelectedIndex = 3
            Case Form1.dalvirix_eMeasurementDuration.t_5min : Me.ComboBox_MeasureLength.SelectedIndex = 4
            Case Form1.dalvirix_eMeasurementDuration.t_10min : Me.ComboBox_MeasureLength.SelectedIndex = 5
            Case Form1.dalvirix_eMeasurementDuration.t_30min : Me.ComboBox_MeasureLength.SelectedIndex = 6
            Case Form1.dalvirix_eMeasurementDuration.t_1h : Me.ComboBox_MeasureLength.SelectedIndex = 7
            Case Else : Me.ComboBox_MeasureLength.SelectedIndex = 0
        End Select

        Me.CheckBox_AutoSave.Checked = Form1.dalvirix_bAutoSave
        ' Only the stored port is listed here; the full list of ports appears only after
        ' CB_Refresh is clicked.
        If Form1.dalvirix_sComPort <> "" Then
            With Me.ComboBox_COMPorts.Items
                .Clear()
                .Add(Form1.dalvirix_sComPort)
            End With
            Me.ComboBox_COMPorts.SelectedIndex = 0
        End If

        With Me.ComboBox_FFT.Items
            .Clear()
            .Add("Off")
            .Add("Simple")
            .Add("Full")
        End With
        Select Case Form1.dalvirix_iFFT
            Case Form1.eFFT.Full : Me.ComboBox_FFT.SelectedIndex = 2
            Case Form1.eFFT.Simple : Me.ComboBox_FFT.SelectedIndex = 1
            Case Else : Me.ComboBox_FFT.SelectedIndex = 0
        End Select

        Me.CheckBox_CompensateOrientation.Checked = Form1.dalvirix_bOrientationCompensation

        With Me.ComboBox_LowPassFilter.Items
            .Clear()
            .Add("Off")
            .Add("1 Hz")
            .Add("10 Hz")
            .Add("50 Hz")
            .Add("100 Hz")
        End With
        ' Besides selecting the entry, this recomputes Form1's filter coefficient from the stored
        ' filter choice, so opening the dialog re-syncs dalvirix_dLowPass_alpha with
        ' dalvirix_iLowPassFilter. Alpha 1.0 is used for no filtering.
        Select Case Form1.dalvirix_iLowPassFilter
            Case Form1.dalvirix_eLowPass.None
                Me.ComboBox_LowPassFilter.SelectedIndex = 0
                Form1.dalvirix_dLowPass_alpha = 1.0
            Case Form1.dalvirix_eLowPass.f_1Hz
                Me.ComboBox_LowPassFilter.SelectedIndex = 1
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_1Hz
            Case Form1.dalvirix_eLowPass.f_10Hz
                Me.ComboBox_LowPassFilter.SelectedIndex = 2
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_10Hz
            Case Form1.dalvirix_eLowPass.f_50Hz
                Me.ComboBox_LowPassFilter.SelectedIndex = 3
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_50Hz
            Case Form1.dalvirix_eLowPass.f_100Hz
                Me.ComboBox_LowPassFilter.SelectedIndex = 4
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_100Hz
        End Select

        bisLoading = False
    End Sub

    Private Sub FormSettings_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' These three handlers carry no Handles clause, so they run only if wired up elsewhere; they
    ''' set the same values as ComboBox_RefreshRate.
    ''' </summary>
    Private Sub RB_Refresh_10Hz_CheckedChanged(sender As Object, e As EventArgs)
        Form1.dalvirix_iRefreshRate = 10
    End Sub

    Private Sub RB_Refresh_5Hz_CheckedChanged(sender As Object, e As EventArgs)
        Form1.dalvirix_iRefreshRate = 5
    End Sub

    Private Sub RB_Refresh_2Hz_CheckedChanged(sender As Object, e As EventArgs)
        Form1.dalvirix_iRefreshRate = 2
    End Sub

    Private Sub ComboBox_MeasureLength_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_MeasureLength.SelectedIndexChanged
        If bisLoading Then Exit Sub

        ' Index order must match the item list built in Load. dalvirix_iMaxTime is in seconds,
        ' e.g. index 3 ("2 min") gives 120. "Off" uses Integer.MaxValue so that no realistic
        ' elapsed time reaches the limit.
        Select Case Me.ComboBox_MeasureLength.SelectedIndex
            Case 0
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.None
                Form1.dalvirix_iMaxTime = Integer.MaxValue
            Case 1
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.t_30s
                Form1.dalvirix_iMaxTime = 30
            Case 2
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.t_1min
                Form1.dalvirix_iMaxTime = 60
            Case 3
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.t_2min
                Form1.dalvirix_iMaxTime = 120
            Case 4
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.t_5min
                Form1.dalvirix_iMaxTime = 300
            Case 5
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.t_10min
                Form1.dalvirix_iMaxTime = 600
            Case 6
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.t_30min
                Form1.dalvirix_iMaxTime = 1800
            Case 7
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.t_1h
                Form1.dalvirix_iMaxTime = 3600
            Case Else
                Form1.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.None
                Form1.dalvirix_iMaxTime = Integer.MaxValue
        End Select
    End Sub

    Private Sub ComboBox_FrequencyRange_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_FrequencyRange.SelectedIndexChanged
        If bisLoading Then Exit Sub

        Select Case Me.ComboBox_FrequencyRange.SelectedIndex
            Case 0 : Form1.dalvirix_iFrequencyRange = 100
            Case 1 : Form1.dalvirix_iFrequencyRange = 200
            Case 2 : Form1.dalvirix_iFrequencyRange = 500
            Case Else : Form1.dalvirix_iFrequencyRange = 500
        End Select
        ' The spectrum is recomputed for the new range before the viewports are resized and VPFreq
        ' is repainted, so the redraw uses the new data.
        Form1.dalvirix_Do_FFT()
        Form1.dalvirix_AdjustViewportSizes()
        Form1.VPFreq.Invalidate()
    End Sub

    Private Sub ComboBox_LowPassFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_LowPassFilter.SelectedIndexChanged
        If bisLoading Then Exit Sub

        ' Alpha is set together with the filter kind here and in Load; changing one without the
        ' other would leave the filter running with the wrong coefficient.
        Select Case Me.ComboBox_LowPassFilter.SelectedIndex
            Case 0
                Form1.dalvirix_iLowPassFilter = Form1.dalvirix_eLowPass.None
                Form1.dalvirix_dLowPass_alpha = 1.0
            Case 1
                Form1.dalvirix_iLowPassFilter = Form1.dalvirix_eLowPass.f_1Hz
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_1Hz
            Case 2
                Form1.dalvirix_iLowPassFilter = Form1.dalvirix_eLowPass.f_10Hz
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_10Hz
            Case 3
                Form1.dalvirix_iLowPassFilter = Form1.dalvirix_eLowPass.f_50Hz
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_50Hz
            Case 4
                Form1.dalvirix_iLowPassFilter = Form1.dalvirix_eLowPass.f_100Hz
                Form1.dalvirix_dLowPass_alpha = Form1.dalvirix_cLowPass_alpha_100Hz
        End Select
    End Sub

    Private Sub ComboBox_FFT_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_FFT.SelectedIndexChanged
        If bisLoading Then Exit Sub

        ' Switching off skips the FFT computation, but the viewport layout is still adjusted in
        ' every case so the frequency view can shrink or grow.
        Select Case Me.ComboBox_FFT.SelectedIndex
            Case 0
                Form1.dalvirix_iFFT = Form1.eFFT.Off
            Case 1
                Form1.dalvirix_iFFT = Form1.eFFT.Simple
                Form1.dalvirix_Do_FFT()
            Case 2
                Form1.dalvirix_iFFT = Form1.eFFT.Full
                Form1.dalvirix_Do_FFT()
        End Select
        Form1.dalvirix_AdjustViewportSizes()
    End Sub

    Private Sub ComboBox_RefreshRate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox_RefreshRate.SelectedIndexChanged
        If bisLoading Then Exit Sub

        Select Case Me.ComboBox_RefreshRate.SelectedIndex
            Case 0 : Form1.dalvirix_iRefreshRate = 10
            Case 1 : Form1.dalvirix_iRefreshRate = 5
            Case 2 : Form1.dalvirix_iRefreshRate = 2
        End Select
    End Sub

    Private Sub CheckBox_AutoSave_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_AutoSave.CheckedChanged
        If bisLoading Then Exit Sub

        Form1.dalvirix_bAutoSave = Me.CheckBox_AutoSave.Checked
    End Sub

    Private Sub CheckBox_CompensateOrientation_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_CompensateOrientation.CheckedChanged
        If bisLoading Then Exit Sub

        Form1.dalvirix_bOrientationCompensation = Me.CheckBox_CompensateOrientation.Checked
    End Sub

    ''' <summary>
    ''' Settings are already applied to Form1 as they change; only this button persists them.
    ''' Closing with Escape or the title bar keeps the changes in memory without calling
    ''' Write_MySettings.
    ''' </summary>
    Private Sub CB_OK_Click(sender As Object, e As EventArgs) Handles CB_OK.Click
        Form1.Write_MySettings()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Fullscreen mode is applied immediately, not when the dialog closes.
    ''' </summary>
    Private Sub CheckBox_Fullscreen_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox_Fullscreen.CheckedChanged
        If bisLoading Then Exit Sub

        Form1.dalvirix_bFullscreen = Me.CheckBox_Fullscreen.Checked
        Form1.dalvirix_SetFullscreenMode()
    End Sub

    Private Sub CB_Refresh_Click(sender As Object, e As EventArgs) Handles CB_Refresh.Click
        ' Disabling the form blocks repeated clicks while the WMI query runs; the DoEvents call in
        ' the loop lets the window keep repainting meanwhile.
        Me.Enabled = False
        Me.ComboBox_COMPorts.Items.Clear()
        Dim objManagementObject As ManagementObject
        Dim objManagementObjectCollection As ManagementObjectCollection
        Dim objManagementObjectSearcher As ManagementObjectSearcher
        Dim sPortSystem As String = ""
        objManagementObjectSearcher = New ManagementObjectSearcher("Select * from Win32_SerialPort")
        objManagementObjectCollection = objManagementObjectSearcher.Get()

        Dim sCOMPort As String
        Dim iIndexMin As Integer
        Dim iIndexMax As Integer
        If Not (objManagementObjectCollection Is Nothing) Then
            For Each objManagementObject In objManagementObjectCollection
                If Not (objManagementObject Is Nothing) Then
                    ' The port number is taken from the device's display name, which is expected
                    ' to contain "(COMn)".
                    sPortSystem = CStr(objManagementObject.Properties("Name").Value)
                    If Not (sPortSystem Is Nothing) AndAlso sPortSystem <> "" Then
                        Application.DoEvents()
                        sCOMPort = UCase(sPortSystem)
                        ' Worked example: "USB Serial Device (COM3)" upper-cased becomes "USB
                        ' SERIAL DEVICE (COM3)". InStr finds "(COM" and Mid keeps "(COM3)". The
                        ' first ")" is at position 6, so Left keeps "(COM3)". Removing "COM", ")"
                        ' and "(" leaves "3", and prefixing gives "COM3". Names without "(COM" are
                        ' skipped.
                        iIndexMin = InStr(sCOMPort, "(COM")
                        If iIndexMin > 0 AndAlso iIndexMin < sCOMPort.Count Then
                            sCOMPort = Mid(sCOMPort, iIndexMin)
                            iIndexMax = InStr(sCOMPort, ")")
                            If iIndexMax > 0 AndAlso iIndexMax <= sCOMPort.Count Then
                                sCOMPort = Microsoft.VisualBasic.Left(sCOMPort, iIndexMax)
                                sCOMPort = Replace(sCOMPort, "COM", "")
                                sCOMPort = Replace(sCOMPort, ")", "")
                                sCOMPort = Replace(sCOMPort, "(", "")
                                sCOMPort = "COM" & sCOMPort
                                Me.ComboBox_COMPorts.Items.Add(sCOMPort)
                            End If
                        End If
                    End If
                End If
            Next
        End If
        ' Selecting the first port makes SelectedItem non-null for CB_Check.
        If Me.ComboBox_COMPorts.Items.Count > 0 Then
            Me.ComboBox_COMPorts.SelectedIndex = 0
        End If
        Me.Enabled = True
    End Sub

    Private Sub CB_Check_Click(sender As Object, e As EventArgs) Handles CB_Check.Click
        ' The port is cleared first, so after a failed check Form1 is left with no port rather
        ' than the previous one.
        Form1.dalvirix_sComPort = ""

        Dim bIsConnected As Boolean
        If Me.ComboBox_COMPorts.Items.Count > 0 Then
            Me.Enabled = False
            With Form1
                ' The selected port is stored in Form1 before the check, because
                ' dalvirix_CheckComPort is passed that field and the success message relies on it
                ' staying set.
                .dalvirix_sComPort = UCase(Me.ComboBox_COMPorts.SelectedItem.ToString)
                bIsConnected = .dalvirix_CheckComPort(.dalvirix_sComPort)
                ' Success needs both a positive port check and at least one entry in
                ' dalvirix_arrComportsAndIDs.
                If Not bIsConnected OrElse .dalvirix_arrComportsAndIDs.Count = 0 Then
                    MsgBox("The connection to the selected COM port failed. Please choose another COM port and try again.", MsgBoxStyle.Critical, Form1.midaRo)
                    .dalvirix_sComPort = ""
                Else
                    MsgBox("Successfully connected to PL-16-1000!", MsgBoxStyle.Information, Form1.midaRo)
                End If
            End With
            Me.Enabled = True
        Else
            MsgBox("Please refresh the COM ports list.", MsgBoxStyle.Information, Form1.midaRo)
        End If

    End Sub

    ''' <summary>
    ''' Saving the bounds and marking them valid lets the next Load reopen the dialog at the same
    ''' place and size with StartPosition Manual.
    ''' </summary>
    Private Sub FormSettings_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        With Form1
            .ter_Position_FormSettings.Left = Me.Location.X
            .ter_Position_FormSettings.Top = Me.Location.Y
            .ter_Position_FormSettings.Width = Me.Width
            .ter_Position_FormSettings.Height = Me.Height
            .ter_Position_FormSettings.IsValid = True
        End With
    End Sub

    Private Sub FormSettings_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Centers the port combo vertically on the Check button, and the checkbox on the directory
        ' box, using integer division. The browse button is made 2 pixels taller than the text box
        ' and starts 1 pixel above it so it frames it.
        Me.ComboBox_COMPorts.Location = New Point(Me.ComboBox_COMPorts.Location.X, Me.CB_Check.Location.Y + (CB_Check.Height - Me.ComboBox_COMPorts.Height) \ 2)
        Me.CB_GetDir.Location = New Point(Me.CB_GetDir.Location.X, Me.TB_Dir.Location.Y - 1)
        Me.CB_GetDir.Height = Me.TB_Dir.Height + 2
        Me.CheckBox_AutoSave.Location = New Point(Me.CheckBox_AutoSave.Location.X, Me.TB_Dir.Location.Y + (TB_Dir.Height - Me.CheckBox_AutoSave.Height) \ 2)
        ' Because \ binds tighter than +, the test allows only half the margin. For example, with
        ' OK at X 300, width 80 and margin 10, a client width below 385 is reset to 390, and the
        ' new outer size becomes the minimum.
        If Me.ClientSize.Width < CB_OK.Location.X + CB_OK.Width + Form1.ter_WindowMargin \ 2 Or Me.ClientSize.Height < CB_OK.Location.Y + CB_OK.Height + Form1.ter_WindowMargin \ 2 Then
            Me.ClientSize = New Size(CB_OK.Location.X + CB_OK.Width + Form1.ter_WindowMargin, CB_OK.Location.Y + CB_OK.Height + Form1.ter_WindowMargin)
            Me.MinimumSize = New Size(Me.Width, Me.Height)
            Me.Width = Me.MinimumSize.Width
            Me.Height = Me.MinimumSize.Height
        End If
    End Sub

    Private Sub CB_GetDir_Click(sender As Object, e As EventArgs) Handles CB_GetDir.Click
        Dim objFolderBrowserDialog As New FolderBrowserDialog

        With objFolderBrowserDialog
            .Description = "Please select a directory"
            .RootFolder = Environment.SpecialFolder.MyComputer
            ' The dialog opens at the current save directory only if that still exists; otherwise
            ' it starts from MyComputer.
            If IO.Directory.Exists(Form1.dalvirix_SaveDir) Then .SelectedPath = Form1.dalvirix_SaveDir
            If .ShowDialog() = DialogResult.OK Then
                ' Only an existing folder replaces the save directory, and the text box is updated
                ' to match Form1.
                If IO.Directory.Exists(.SelectedPath) Then
                    Form1.dalvirix_SaveDir = .SelectedPath
                    Me.TB_Dir.Text = Form1.dalvirix_SaveDir
                End If
            End If
        End With

    End Sub
End Class
