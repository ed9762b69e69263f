Imports System.Threading
Imports midaRo

''' <summary>
''' Measuring through the sensor stand-in on a pty linked as COM7 in the working folder.
''' </summary>
Public Class SensorTests
    Implements IDisposable

    ''' <summary>
    ''' StartSensor deletes a file of this name in the working folder and waits until Sensor.exe
    ''' creates it again as its pty link.
    ''' </summary>
    Private Const Port As String = "COM7"
    ''' <summary>
    ''' Set by each test that starts Sensor.exe; Dispose, which xUnit calls after each test, kills
    ''' the process and removes the link.
    ''' </summary>
    Private sensor As Process

    ''' <summary>
    ''' Runs before every test. Each channel item is clicked only while its channel is off, so all
    ''' three channels start on. The file is marked saved so the start button does not first ask to
    ''' save. The detected sensor is reset to None so no test inherits another test's sensor.
    ''' </summary>
    Public Sub New()
        Ui.Start()
        Run(Sub()
                Form.dalvirix_sComPort = Port
                Form.dalvirix_bAutoSave = False
                If Not Form.dalvirix_bUseChannelX Then Form.TSM_X.PerformClick()
                If Not Form.dalvirix_bUseChannelY Then Form.TSM_Y.PerformClick()
                If Not Form.dalvirix_bUseChannelZ Then Form.TSM_Z.PerformClick()
            End Sub)
        SetField("dalvirix_bFileIsSaved", True)
        SetField("dalvirix_Sensor", Form1.eSensor.None)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If sensor IsNot Nothing Then StopSensor(sensor, Port)
    End Sub

    ''' <summary>
    ''' The start button toggles, so the first call starts and the second stops; checking the
    ''' running flag between them fails at once if starting did not succeed.
    ''' </summary>
    Private Sub Measure(milliseconds As Integer)
        Run(Sub() Form.dalvirix_Button_Start())
        Assert.True(Form.dalvirix_bMeasurementIsRunning)
        Thread.Sleep(milliseconds)
        Run(Sub() Form.dalvirix_Button_Start())
    End Sub

    <Fact>
    Public Sub MeasuringRecordsTheSensorsSineAndItsSpectrum()
        sensor = StartSensor(Port, "30 1")
        Measure(2500)
        Dim count As Integer = Field(Of List(Of Double))("dalvirix_Data_Time_Full").Count
        ' At the 1000 samples per second used in the recurrence below, 2.5 s gives about 2500
        ' samples; the range allows for start and stop timing.
        Assert.InRange(count, 2000, 3500)
        Assert.Equal(30, PeakFrequency(), 0)
        Dim x As List(Of Single) = Field(Of List(Of Single))("dalvirix_Data_AccX_Full")
        Assert.Equal(1.0F, x.Max(), 2)
        ' Every sample is one the sensor sent: none is lost or made up between its neighbours.
        Dim recurrence As Double = 2 * Math.Cos(2 * Math.PI * 30 / 1000)
        Assert.All(Enumerable.Range(1, count - 2), Sub(i) Assert.InRange(x(i - 1) + x(i + 1) - recurrence * x(i), -0.005, 0.005))
        ' The temporary file holds the header and every record: the time and three Singles.
        Assert.Equal(58 + count * 20, New FileInfo(Field(Of String)("dalvirix_sTempFile")).Length)
        ' Cancel at the save prompt keeps the measurement and starts none.
        Assert.Contains("save the current measurement", Answer(Sub() Form.dalvirix_Button_Start(), DialogResult.Cancel))
        ' After Cancel nothing runs and the sample count is unchanged, so the data was neither
        ' cleared nor extended.
        Assert.False(Form.dalvirix_bMeasurementIsRunning)
        Assert.Equal(count, Field(Of List(Of Double))("dalvirix_Data_Time_Full").Count)
    End Sub

    <Fact>
    Public Sub TheRangeAndChannelButtonsSetWhatIsSentAndRecorded()
        sensor = StartSensor(Port, "30 1.5")
        Run(Sub()
                Form.TSM_2G.PerformClick()
                Form.TSM_Z.PerformClick()
            End Sub)
        Measure(1500)
        Assert.Equal(1.5F, Field(Of List(Of Single))("dalvirix_Data_AccX_Full").Max(), 2)
        Assert.NotEmpty(Field(Of List(Of Single))("dalvirix_Data_AccY_Full"))
        Assert.Empty(Field(Of List(Of Single))("dalvirix_Data_AccZ_Full"))
        Assert.Equal({-2.0, 2.0}, {Form.VPTime.Minimum_YValue, Form.VPTime.Maximum_YValue})
    End Sub

    <Fact>
    Public Sub TheDurationLimitStopsTheMeasurement()
        sensor = StartSensor(Port, "30 1")
        ' The limit is written straight from the test thread, and Finally restores
        ' Integer.MaxValue because the shared window would otherwise stop later measurements after
        ' one second.
        Form.dalvirix_iMaxTime = 1
        Try
            Run(Sub() Form.dalvirix_Button_Start())
            ' Waiting 2.5 s lets the one-second limit stop the measurement on its own, so the last
            ' time lies between 0.9 and 1.0.
            Thread.Sleep(2500)
            Assert.False(Form.dalvirix_bMeasurementIsRunning)
            Assert.InRange(Field(Of List(Of Double))("dalvirix_Data_Time_Full").Last(), 0.9, 1.0)
        Finally
            Form.dalvirix_iMaxTime = Integer.MaxValue
        End Try
    End Sub

    <Fact>
    Public Sub AutosaveSavesTheMeasurementAndItsScreenshotInADatedFolder()
        sensor = StartSensor(Port, "30 1")
        Form.dalvirix_bAutoSave = True
        Measure(1500)
        Dim folder As String = Field(Of String)("dalvirix_sAutoSaveDir")
        Assert.EndsWith(Date.Now.ToString("yyyy_MM_dd") & "\", folder)
        Dim saved As String = Field(Of String)("dalvirix_sFilename")
        Assert.StartsWith(folder, saved)
        Assert.True(File.Exists(saved) AndAlso File.Exists(saved.Replace(".plfvib", ".png")))
    End Sub

    <Fact>
    Public Sub SettingsRefreshListsThePortAndCheckFindsTheSensor()
        sensor = StartSensor(Port, "30 1")
        Dim settings As FormSettings = SettingsTests.OpenSettings()
        ' Refresh lists COM7 because its link exists in the working folder; Check raises a box
        ' that Answer confirms, and the selected port reaches the main window.
        Run(Sub() settings.CB_Refresh.PerformClick())
        Assert.Contains(Port, Run(Function() settings.ComboBox_COMPorts.Items.Cast(Of String).ToArray()))
        Run(Sub() settings.ComboBox_COMPorts.SelectedItem = Port)
        Assert.Contains("Successfully connected", Answer(Sub() settings.CB_Check.PerformClick(), DialogResult.OK))
        Assert.Equal(Port, Form.dalvirix_sComPort)
        SettingsTests.CloseSettings(settings, settings.CB_OK)
    End Sub

    <Fact>
    Public Sub ASilentSensorStopsTheMeasurement()
        sensor = StartSensor(Port, "30 1")
        Run(Sub() Form.dalvirix_Button_Start())
        Thread.Sleep(500)
        ' kill -STOP suspends Sensor.exe so it stops sending while the port stays open; the empty
        ' action only lets Answer wait for the box the running measurement raises itself.
        Process.Start("kill", "-STOP " & sensor.Id).WaitForExit()
        Assert.Contains("does not respond", Answer(Sub()
                                                   End Sub, DialogResult.OK))
        Assert.False(Form.dalvirix_bMeasurementIsRunning)
        Assert.Equal(Form1.eSensor.None, Field(Of Form1.eSensor)("dalvirix_Sensor"))
    End Sub

    <Fact>
    Public Sub TheProbeFailsOnAWrongOrSilentPort()
        ' No link named COM9 exists, so starting fails with a message; the probe on COM7 then
        ' returns False because the suspended process never answers.
        Run(Sub() Form.dalvirix_sComPort = "COM9")
        Assert.Contains("failed", Answer(Sub() Form.dalvirix_Button_Start(), DialogResult.OK))
        Assert.False(Form.dalvirix_bMeasurementIsRunning)
        sensor = StartSensor(Port, "30 1")
        Process.Start("kill", "-STOP " & sensor.Id).WaitForExit()
        Run(Sub() Form.dalvirix_sComPort = Port)
        Assert.False(Run(Function() Form.dalvirix_GetConnection_renlania_PL161000()))
    End Sub

    <Theory>
    <InlineData("0.02 -0.01 0.6 1.25 0.8 1.6", New Double() {1.25, 0, 0, 0.016, 0, 0.8, 0, -0.0125, 0, 0, 1, 0})>
    <InlineData("1 0.1 0 0.01 0 0.9 0 0 0.2 0 1.1 -0.03", New Double() {1, 0.1, 0, 0.01, 0, 0.9, 0, 0, 0.2, 0, 1.1, -0.03})>
    Public Sub LookingForTheSensorAppliesItsCalibration(calibration As String, expected As Double())
        sensor = StartSensor(Port, "30 1 --calibration """ & calibration & """")
        ' The last sensor type is set so the search tries that type and reads the calibration
        ' Sensor.exe was given.
        SetField("dalvirix_LastSensor_Type", Form1.eSensor.renlania_PL161000)
        Run(Sub() Form.dalvirix_LookForSensor())
        Assert.Equal(Form1.eSensor.renlania_PL161000, Field(Of Form1.eSensor)("dalvirix_Sensor"))
        Dim names As String() = {"11", "12", "13", "10", "21", "22", "23", "20", "31", "32", "33", "30"}
        Assert.Equal(expected, names.Select(Function(n) Field(Of Double)("dalvirix_dCalibration_ACC" & n)).ToArray())
    End Sub

    <Fact>
    Public Sub AFrameIsDecodedToTimeAndScaledAcceleration()
        Run(Sub() Form.TSM_4G.PerformClick())
        ' The calibration flag is set only for this decode and cleared in Finally, since later
        ' tests share the window and its fields.
        SetField("dalvirix_bCalibrationIsRunning", True)
        Try
            Dim buffer As List(Of Byte) = Field(Of List(Of Byte))("dalvirix_lBinaryData")
            buffer.Clear()
            buffer.AddRange(New Byte() {&HFF, &HFE, &HFD, &HFC, 0, &HF, &H42, &H40, &HC0, 0, &H40, 0, &H80, 0, &HFC, &HFD, &HFE, &HFF})
            Dim data As Form1.eVibrationData = Run(Function() Form.Get_VibrationData_From_Index(0))
            Assert.Equal(1.0, data.Time, 9)
            Assert.Equal({2.0, -2.0, 0.0}, {data.Scaled_AccelerationX, data.Scaled_AccelerationY, data.Scaled_AccelerationZ})
        Finally
            SetField("dalvirix_bCalibrationIsRunning", False)
        End Try
    End Sub

End Class
