' Declares the measurement types (FFT mode, language, duration, low-pass, sensor, sample and
' calibration structures, power-request flags) and handles the main form's menu. The resolution
' items read and write dalvirix_iResolution, set a symmetric Y range on VPTime, rebuild its buffer
' and redraw. The X, Y and Z items toggle the dalvirix_bUseChannel flags. Every state change ends
' in vib_SetMenuCheckState, which copies the flags back into the checkmarks. Handlers that change
' state return early while dalvirix_bIsLoading is set, so loading code can set values without
' triggering redraws.
Imports System.Resources
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Graphics
Imports Extreme.Statistics
Imports Extreme.Statistics.TimeSeriesAnalysis
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Enum eFFT
        Full = 0
        Simple = 1
        Off = 2
    End Enum
    Enum dalvirix_eLanguage
        Deutsch = 1
        English = 2
    End Enum
    Enum dalvirix_eMeasurementDuration
        None = 0
        t_30s = 1
        t_1min = 2
        t_2min = 3
        t_5min = 4
        t_10min = 5
        t_30min = 6
        t_1h = 7
        t_Calibration = 8
    End Enum
    Enum dalvirix_eLowPass
        None = 0
        f_1Hz = 1
        f_10Hz = 2
        f_50Hz = 3
        f_100Hz = 4
    End Enum
    ''' <summary>
    ''' These are the Windows SetThreadExecutionState flags, which are combined with Or. The UI
    ''' suffix on ES_CONTINUOUS keeps its top-bit value inside the unsigned range of the enum.
    ''' </summary>
    Enum EXECUTION_STATE As UInteger
        ES_AWAYMODE_REQUIRED = &H40
        ES_CONTINUOUS = &H80000000UI
        ES_DISPLAY_REQUIRED = &H2
        ES_SYSTEM_REQUIRED = &H1
    End Enum
    Enum eSensor
        None = -1
        ''' <summary>
        ''' A default eCalibrationData gets SensorType 0, which is renlania_PL161000, not None; set
        ''' None explicitly when no sensor is known.
        ''' </summary>
        renlania_PL161000 = 0
    End Enum
    ''' <summary>
    ''' Holds one sample at Time: each axis keeps its integer unscaled reading next to its Double
    ''' scaled value.
    ''' </summary>
    Structure eVibrationData
        Dim Time As Double
        Dim Unscaled_AccelerationX As Integer
        Dim Unscaled_AccelerationY As Integer
        Dim Unscaled_AccelerationZ As Integer
        Dim Scaled_AccelerationX As Double
        Dim Scaled_AccelerationY As Double
        Dim Scaled_AccelerationZ As Double
    End Structure
    ''' <summary>
    ''' Holds twelve coefficients in three groups of four (ACC1x, ACC2x, ACC3x), each group with
    ''' suffixes 1, 2, 3 and 0. A default instance has every coefficient at 0 and UID_Serial as
    ''' Nothing.
    ''' </summary>
    Structure eCalibrationData
        Dim SensorType As eSensor
        Dim UID_Serial As String
        Dim ACC11 As Double
        Dim ACC12 As Double
        Dim ACC13 As Double
        Dim ACC10 As Double
        Dim ACC21 As Double
        Dim ACC22 As Double
        Dim ACC23 As Double
        Dim ACC20 As Double
        Dim ACC31 As Double
        Dim ACC32 As Double
        Dim ACC33 As Double
        Dim ACC30 As Double
    End Structure

    Private Sub SplitContainer2_Paint(sender As Object, e As PaintEventArgs) Handles SplitContainer2.Paint
        Dim g As Graphics = e.Graphics
        ' A new pen is made on each paint and disposed at the end, so no pen outlives the handler.
        Dim myPen As New Pen(Color.Black, 1)
        ' The line is placed in the middle of the splitter, whatever region is repainted; a
        ' SplitterWidth of 5 puts it 2 pixels below the splitter's top.
        g.DrawLine(myPen, New Point(0, (SplitContainer2.SplitterDistance) + (Me.SplitterWidth \ 2)), New Point(SplitContainer2.Width, (SplitContainer2.SplitterDistance) + (Me.SplitterWidth \ 2)))
        myPen.Dispose()
    End Sub

    ''' <summary>
    ''' Exactly one resolution item ends up checked. Any value other than 2, 4 or 8 falls to Case
    ''' Else, so 0 or 32 would show 16G as checked.
    ''' </summary>
    Private Sub vib_SetMenuCheckState()

        Select Case dalvirix_iResolution
            Case 2
                TSM_2G.Checked = True
                TSM_4G.Checked = False
                TSM_8G.Checked = False
                TSM_16G.Checked = False
            Case 4
                TSM_2G.Checked = False
                TSM_4G.Checked = True
                TSM_8G.Checked = False
                TSM_16G.Checked = False
            Case 8
                TSM_2G.Checked = False
                TSM_4G.Checked = False
                TSM_8G.Checked = True
                TSM_16G.Checked = False
            Case Else
                TSM_2G.Checked = False
                TSM_4G.Checked = False
                TSM_8G.Checked = False
                TSM_16G.Checked = True
        End Select

        TSM_X.Checked = dalvirix_bUseChannelX
        TSM_Y.Checked = dalvirix_bUseChannelY
        TSM_Z.Checked = dalvirix_bUseChannelZ

    End Sub

    ''' <summary>
    ''' Three guards make a click a no-op: the form is loading, the resolution is already 2, or the
    ''' item is already checked. Otherwise the new range is applied and the time plot is rebuilt.
    ''' </summary>
    Private Sub TSM_2G_Click(sender As Object, e As EventArgs) Handles TSM_2G.Click
        If dalvirix_bIsLoading Then
            Exit Sub
        End If
        If dalvirix_iResolution = 2 Then
            Exit Sub
        End If
        If TSM_2G.Checked = True Then
            Exit Sub
        End If
        dalvirix_iResolution = 2
        VPTime.Maximum_YValue = 2.0
        ' The minimum mirrors the maximum, so the axis runs from -2.0 to 2.0, centred on zero.
        VPTime.Minimum_YValue = -(VPTime.Maximum_YValue)
        ' The visible scale is reset to the full new range, which discards any previous zoom on
        ' the Y axis.
        VPTime.Scale_YMin = VPTime.Minimum_YValue
        VPTime.Scale_YMax = VPTime.Maximum_YValue
        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
        ' Runs last so the previously selected resolution item is unchecked and the clicked one
        ' checked.
        Me.vib_SetMenuCheckState()
    End Sub
    ''' <summary>
    ''' Follows the 2G handler with 4: the range becomes -4.0 to 4.0.
    ''' </summary>
    Private Sub TSM_4G_Click(sender As Object, e As EventArgs) Handles TSM_4G.Click
        If dalvirix_bIsLoading Then
            Exit Sub
        End If
        If dalvirix_iResolution = 4 Then
            Exit Sub
        End If
        If TSM_4G.Checked = True Then
            Exit Sub
        End If
        dalvirix_iResolution = 4
        VPTime.Maximum_YValue = 4.0
        VPTime.Minimum_YValue = -(VPTime.Maximum_YValue)
        VPTime.Scale_YMin = VPTime.Minimum_YValue
        VPTime.Scale_YMax = VPTime.Maximum_YValue
        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
        Me.vib_SetMenuCheckState()
    End Sub
    ''' <summary>
    ''' Follows the 2G handler with 8: the range becomes -8.0 to 8.0.
    ''' </summary>
    Private Sub TSM_8G_Click(sender As Object, e As EventArgs) Handles TSM_8G.Click
        If dalvirix_bIsLoading Then
            Exit Sub
        End If
        If dalvirix_iResolution = 8 Then
            Exit Sub
        End If
        If TSM_8G.Checked = True Then
            Exit Sub
        End If
        dalvirix_iResolution = 8
        VPTime.Maximum_YValue = 8.0
        VPTime.Minimum_YValue = -(VPTime.Maximum_YValue)
        VPTime.Scale_YMin = VPTime.Minimum_YValue
        VPTime.Scale_YMax = VPTime.Maximum_YValue
        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
        Me.vib_SetMenuCheckState()
    End Sub
    ''' <summary>
    ''' Follows the 2G handler with 16: the range becomes -16.0 to 16.0. This is also what
    ''' vib_SetMenuCheckState shows for any unlisted value.
    ''' </summary>
    Private Sub TSM_16G_Click(sender As Object, e As EventArgs) Handles TSM_16G.Click
        If dalvirix_bIsLoading Then
            Exit Sub
        End If
        If dalvirix_iResolution = 16 Then
            Exit Sub
        End If
        If TSM_16G.Checked = True Then
            Exit Sub
        End If
        dalvirix_iResolution = 16
        VPTime.Maximum_YValue = 16.0
        VPTime.Minimum_YValue = -(VPTime.Maximum_YValue)
        VPTime.Scale_YMin = VPTime.Minimum_YValue
        VPTime.Scale_YMax = VPTime.Maximum_YValue
        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
        Me.vib_SetMenuCheckState()
    End Sub

    Private Sub TSM_Start_Click(sender As Object, e As EventArgs) Handles TSM_Start.Click
        dalvirix_Button_Start()
    End Sub
    ''' <summary>
    ''' The flag is flipped before the running check. During a measurement or calibration the
    ''' channel still changes, but the plots are not redrawn and the checkmark keeps its old state
    ''' until vib_SetMenuCheckState runs again.
    ''' </summary>
    Private Sub TSM_X_Click(sender As Object, e As EventArgs) Handles TSM_X.Click
        If dalvirix_bIsLoading Then
            Exit Sub
        End If
        dalvirix_bUseChannelX = Not dalvirix_bUseChannelX
        If dalvirix_bMeasurementIsRunning Or dalvirix_bCalibrationIsRunning Then
            Exit Sub
        End If
        VPTime.Invalidate()
        VPFreq.Invalidate()
        Me.vib_SetMenuCheckState()
    End Sub
    Private Sub TSM_Y_Click(sender As Object, e As EventArgs) Handles TSM_Y.Click
        If dalvirix_bIsLoading Then
            Exit Sub
        End If
        dalvirix_bUseChannelY = Not dalvirix_bUseChannelY
        If dalvirix_bMeasurementIsRunning Or dalvirix_bCalibrationIsRunning Then
            Exit Sub
        End If
        VPTime.Invalidate()
        VPFreq.Invalidate()
        Me.vib_SetMenuCheckState()
    End Sub
    Private Sub TSM_Z_Click(sender As Object, e As EventArgs) Handles TSM_Z.Click
        If dalvirix_bIsLoading Then
            Exit Sub
        End If
        dalvirix_bUseChannelZ = Not dalvirix_bUseChannelZ
        If dalvirix_bMeasurementIsRunning Or dalvirix_bCalibrationIsRunning Then
            Exit Sub
        End If
        VPTime.Invalidate()
        VPFreq.Invalidate()
        Me.vib_SetMenuCheckState()
    End Sub

    Private Sub TSM_Open_Click(sender As Object, e As EventArgs) Handles TSM_Open.Click
        ' When the unsaved-changes check returns Cancel, the open is abandoned before any dialog
        ' appears.
        If dalvirix_Check_SaveFile() = DialogResult.Cancel Then Exit Sub
        Dim myOpenFileDialog As OpenFileDialog
        Dim myOpenFileResult As DialogResult
        Dim sError As String = ""
        myOpenFileDialog = New OpenFileDialog With {
            .FileName = "",
            .Filter = "renlania/VIBE-File (*.plfvib)|*.plfvib",
            .FilterIndex = 1
        }
        myOpenFileResult = myOpenFileDialog.ShowDialog()
        ' Only an OK result with a non-empty name proceeds. A file that vanished between choosing
        ' and opening gets a warning instead of a call to dalvirix_OpenFile.
        If myOpenFileResult = DialogResult.OK And myOpenFileDialog.FileName <> "" Then
            If IO.File.Exists(myOpenFileDialog.FileName) = False Then
                sError = "The file does not exist!"
                ' The value of midaRo is used as the message box title.
                MsgBox(sError, MsgBoxStyle.Exclamation, midaRo)
                Exit Sub
            Else
                dalvirix_OpenFile(myOpenFileDialog.FileName)
            End If
        End If
    End Sub
    Private Sub TSM_Save_Click(sender As Object, e As EventArgs) Handles TSM_Save.Click
        dalvirix_SaveAs(True)
    End Sub

    Private Sub TSM_Settings_Click(sender As Object, e As EventArgs) Handles TSM_Settings.Click
        ' The default FormSettings instance is shown only when it is not already visible.
        ' ShowDialog blocks until it closes, so BringToFront runs only afterwards.
        If My.Forms.FormSettings.Visible = True Then
            Exit Sub
        End If
        My.Forms.FormSettings.ShowDialog(Me)
        My.Forms.FormSettings.BringToFront()
    End Sub
    Private Sub TSM_Close_Click(sender As Object, e As EventArgs) Handles TSM_Close.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both plots grow by one point and keep their font name. The two-argument Font constructor
    ''' gives Regular style, so any bold or italic is dropped. AdjustToFontSize runs before
    ''' Invalidate so the redraw uses the new size.
    ''' </summary>
    Private Sub Button_FontLarger_Click(sender As Object, e As EventArgs)


        VPTime.Font = New Font(VPTime.Font.Name, VPTime.Font.Size + 1)
        VPTime.AdjustToFontSize()
        VPTime.Invalidate()
        VPFreq.Font = New Font(VPFreq.Font.Name, VPFreq.Font.Size + 1)
        VPFreq.AdjustToFontSize()
        VPFreq.Invalidate()

    End Sub
    ''' <summary>
    ''' Both plots shrink by one point. At a size of 1 the new size would be 0, which the Font
    ''' constructor rejects with an ArgumentException.
    ''' </summary>
    Private Sub Button_FontSmaller_Click(sender As Object, e As EventArgs)


        VPTime.Font = New Font(VPTime.Font.Name, VPTime.Font.Size - 1)
        VPTime.AdjustToFontSize()
        VPTime.Invalidate()
        VPFreq.Font = New Font(VPFreq.Font.Name, VPFreq.Font.Size - 1)
        VPFreq.AdjustToFontSize()
        VPFreq.Invalidate()

    End Sub

End Class
