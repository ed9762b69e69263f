Imports System.Drawing
Imports System.Threading
Imports midaRo

''' <summary>
''' The settings dialog, opened as the Settings button opens it.
''' </summary>
Public Class SettingsTests

    Public Sub New()
        Ui.Start()
    End Sub

    ''' <summary>
    ''' The Settings click is posted with BeginInvoke rather than Run, because it shows the dialog
    ''' modally and would not return until the dialog closes; the loop then polls Visible every 50
    ''' ms until the dialog is up.
    ''' </summary>
    Public Shared Function OpenSettings() As FormSettings
        Dim settings As FormSettings = Run(Function() midaRo.My.MyProject.Forms.FormSettings)
        Form.BeginInvoke(New Action(Sub() Form.TSM_Settings.PerformClick()))
        Do Until Run(Function() settings.Visible)
            Thread.Sleep(50)
        Loop
        Return settings
    End Function

    Public Shared Sub CloseSettings(settings As FormSettings, button As Button)
        Run(Sub() button.PerformClick())
        ' Mono hides the dialog before its modal loop ends; a click in that gap opens nothing.
        Do While Run(Function() settings.Visible OrElse settings.Modal)
            Thread.Sleep(50)
        Loop
    End Sub

    <Fact>
    Public Sub EveryOptionReachesTheProgramAndOkKeepsThemForTheNextStart()
        ' The current compensation is kept so the test can flip it and restore it afterwards.
        Dim compensation As Boolean = Form.dalvirix_bOrientationCompensation
        Dim settings As FormSettings = OpenSettings()
        Try
            Run(Sub()
                    ' These choices are read back below as a maximum time of 30, a frequency range
                    ' of 200, a refresh rate of 2, a 50 Hz low pass with alpha 0.4, and FFT Off.
                    settings.ComboBox_MeasureLength.SelectedIndex = 1
                    settings.ComboBox_FrequencyRange.SelectedIndex = 1
                    settings.ComboBox_LowPassFilter.SelectedIndex = 3
                    settings.ComboBox_RefreshRate.SelectedIndex = 2
                    settings.CheckBox_AutoSave.Checked = True
                    settings.CheckBox_CompensateOrientation.Checked = Not compensation
                    settings.ComboBox_FFT.SelectedIndex = 0
                    settings.Location = New Point(123, 45)
                End Sub)
            ' Choosing FFT Off collapses the second panel at once, before OK is pressed.
            Assert.True(Run(Function() Form.SplitContainer2.Panel2Collapsed))
            CloseSettings(settings, settings.CB_OK)
            ' The dialog reopens where it was closed.
            settings = OpenSettings()
            Assert.Equal(New Point(123, 45), Run(Function() settings.Location))
            ' Index 2 shows the panel again, and index 0 is restored so that Off is what OK saves.
            Run(Sub() settings.ComboBox_FFT.SelectedIndex = 2)
            Assert.False(Run(Function() Form.SplitContainer2.Panel2Collapsed))
            Run(Sub() settings.ComboBox_FFT.SelectedIndex = 0)
            CloseSettings(settings, settings.CB_OK)
            ' OK saved them: they are read again as the next start reads them.
            Run(Sub() Form.Read_MySettings())
            Assert.Equal({30, 200, 2}, {Form.dalvirix_iMaxTime, Form.dalvirix_iFrequencyRange, Form.dalvirix_iRefreshRate})
            Assert.Equal(Form1.dalvirix_eLowPass.f_50Hz, Form.dalvirix_iLowPassFilter)
            Assert.Equal(Form1.eFFT.Off, Form.dalvirix_iFFT)
            Assert.True(Form.dalvirix_bAutoSave AndAlso Form.dalvirix_bOrientationCompensation <> compensation)
            Assert.Equal(0.4, Form.dalvirix_dLowPass_alpha)
        Finally
            ' Finally restores the defaults on the shared window, lays the viewports out again and
            ' writes the settings, so later tests and the next run start from the same state.
            Run(Sub()
                    Form.dalvirix_iFFT = Form1.eFFT.Full
                    Form.dalvirix_iFrequencyRange = 500
                    Form.dalvirix_iLimitMeasurementDuration = Form1.dalvirix_eMeasurementDuration.None
                    Form.dalvirix_iMaxTime = Integer.MaxValue
                    Form.dalvirix_iLowPassFilter = Form1.dalvirix_eLowPass.None
                    Form.dalvirix_dLowPass_alpha = 1.0
                    Form.dalvirix_iRefreshRate = 10
                    Form.dalvirix_bAutoSave = False
                    Form.dalvirix_bOrientationCompensation = compensation
                    Form.dalvirix_AdjustViewportSizes()
                    Form.Write_MySettings()
                End Sub)
        End Try
    End Sub

End Class
