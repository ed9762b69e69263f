' Records vibration samples from a serial acceleration sensor and reads and writes measurement
' files for a form with a time view and a frequency view. A timer tick moves waiting serial bytes
' into a byte buffer, finds framed samples and decodes each one through
' Get_VibrationData_From_Index into a time and calibrated accelerations. It then filters the
' sample and appends it to the parallel time and channel lists, and throttles redraws of the live
' preview. Stopping runs a last tick, closes the port and temp file, and hands the lists to
' dalvirix_ProcessMeasurement, which also runs after dalvirix_OpenFile. dalvirix_SaveSection
' writes a header (string, three channel flags, resolution, six start-time integers) followed by
' records that dalvirix_OpenFile reads back. The time list and each channel list in use must stay
' the same length.
Imports System.IO
Imports System.Threading
Imports System.IO.Ports
Imports System.Management
Imports System.Drawing.Printing
Imports System.Text
Imports Extreme.Mathematics
Imports Extreme.DataAnalysis

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Ends a live measurement and turns the collected lists into the final views. Callers in the
    ''' reading path clear dalvirix_bMeasurementIsRunning first, so the manual tick below returns at
    ''' once. Other callers still have the flag True, so that tick drains the bytes still waiting on
    ''' the port.
    ''' </summary>
    Sub dalvirix_StopMeasurement(ByVal bNoResponsefromSensor As Boolean)
        Timer_Measurement.Stop()
        ' Called directly with Nothing arguments because the timer is stopped; the handler does
        ' not use sender or e.
        Timer_Measurement_Tick(Nothing, Nothing)

        ' Cleared only after the final tick, since the tick exits at once when this flag is False.
        dalvirix_bMeasurementIsRunning = False
        TSM_Start.Enabled = False

        If dalvirix_Sensor = eSensor.renlania_PL161000 Then
            Try
                ' The port receives "0", then after a 100 ms pause the input still buffered is
                ' discarded and the port is closed. Any exception in this sequence is ignored, so
                ' the shutdown below runs either way.
                dalvirix_SerialPort.Write("0")
                Thread.Sleep(100)
                dalvirix_SerialPort.DiscardInBuffer()
                dalvirix_SerialPort.Close()
            Catch ex As Exception
            End Try
            ' After a timeout the sensor selection is reset to None, so no sensor stays selected.
            If bNoResponsefromSensor = True Then
                dalvirix_Sensor = eSensor.None
            End If
        End If

        ' Calling SetThreadExecutionState with ES_CONTINUOUS alone clears any earlier
        ' system-required or display-required flags, so Windows may sleep again.
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)

        ' The temp file is saved before its writer is closed. dalvirix_ProcessMeasurement then
        ' receives True, so the recorded times are replaced by evenly spaced ones.
        dalvirix_SaveTempFile()

        If dalvirix_TempWriter IsNot Nothing Then dalvirix_TempWriter.Close()

        dalvirix_sTitleMessage = ""
        Text = midaRo & " - Signal processing ..."
        dalvirix_ProcessMeasurement(True)

        ' Auto save runs only when the target folder exists; a missing folder skips it without a
        ' message.
        If dalvirix_bAutoSave = True Then
            If Directory.Exists(dalvirix_sAutoSaveDir) Then
                dalvirix_AutoSave()
            End If
        End If

        TSM_Start.Image = My.Resources.Icon_Start_128x128

        ' The range, channel and file items are re-enabled only here, after processing and auto
        ' save are done.
        TSM_2G.Enabled = True
        TSM_4G.Enabled = True
        TSM_8G.Enabled = True
        TSM_16G.Enabled = True

        TSM_X.Enabled = True
        TSM_Y.Enabled = True
        TSM_Z.Enabled = True

        TSM_Start.Enabled = True
        TSM_Open.Enabled = True
        TSM_Save.Enabled = True
        TSM_Settings.Enabled = True
        TSM_Close.Enabled = True

        Text = midaRo
        dalvirix_sTitleMessage = ""

        'make Sreenshot and save
        If dalvirix_bAutoSave = True Then
            ' The screenshot path is the saved file name with ".plfvib" swapped for ".png". An
            ' empty file name yields an empty path and no screenshot.
            Dim sFilenameofScreenshot As String = Replace(dalvirix_sFilename, ".plfvib", ".png")
            If sFilenameofScreenshot <> "" Then
                dalvirix_MakeScreenshot()
                dalvirix_SaveScreenshot(sFilenameofScreenshot)
            End If
        End If

        ' The warning is shown only after all processing and saving have finished.
        If dalvirix_bMeasurementSuccessful = False Then
            Dim sMsg As String = ""
            sMsg = "An error occured during the measurement. The results may not be correct."
            MsgBox(sMsg, vbExclamation, midaRo)
        End If

    End Sub

    ''' <summary>
    ''' After a measurement (bEvenTimes True) or a file read: the X scale to the data, the crosses
    ''' back, then downsampling, FFT, vertex buffers and a repaint.
    ''' </summary>
    Sub dalvirix_ProcessMeasurement(ByVal bEvenTimes As Boolean)
        ' With no time samples nothing is changed, not even the scales.
        If dalvirix_Data_Time_Full.Count > 0 Then
            VPTime.Scale_XMin = dalvirix_Data_Time_Full.Item(0)
            VPTime.Scale_XMax = dalvirix_Data_Time_Full.Item(dalvirix_Data_Time_Full.Count - 1)
            VPTime.Minimum_XValue = VPTime.Scale_XMin
            VPTime.Maximum_XValue = VPTime.Scale_XMax

            dalvirix_SetCrossesBack()

            If bEvenTimes Then
                ' Each time becomes its index times the recorded span divided by the count, so the
                ' list starts at 0 with a constant step. The first and last recorded times only
                ' set the step.
                Dim dDeltaT = (dalvirix_Data_Time_Full.Item(dalvirix_Data_Time_Full.Count - 1) - dalvirix_Data_Time_Full.Item(0)) / dalvirix_Data_Time_Full.Count
                Dim c As Integer
                For c = 0 To dalvirix_Data_Time_Full.Count - 1
                    dalvirix_Data_Time_Full.Item(c) = c * dDeltaT
                Next
            End If

            ' dalvirix_bDrawFFT stays False while downsampling, FFT and both vertex buffers are
            ' rebuilt, and becomes True only after all four steps. The two invalidates then
            ' repaint both views.
            dalvirix_bDrawFFT = False
            dalvirix_DownSample_Time()
            dalvirix_Do_FFT()
            dalvirix_CreateVBO_Time()
            dalvirix_CreateVBO_Freq(False)
            dalvirix_bDrawFFT = True
            VPTime.Invalidate()
            VPFreq.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Reads what dalvirix_SaveFile, dalvirix_SaveSection and the temporary file write. The header
    ''' string is skipped by its length, so its encoding does not matter. A temporary file may end
    ''' inside a record, so only whole records are read. A file too short for its header changes
    ''' nothing.
    ''' </summary>
    Public Sub dalvirix_OpenFile(ByVal sFilename As String)
        Dim bX, bY, bZ As Boolean
        Dim iResolution As Integer
        Dim dStartTime As DateTime

        Using reader As New BinaryReader(File.OpenRead(sFilename), Encoding.Unicode)
            Try
                reader.ReadString()
                bX = reader.ReadBoolean()
                bY = reader.ReadBoolean()
                bZ = reader.ReadBoolean()
                iResolution = reader.ReadInt32()
                ' Six Int32 values in the order year, month, day, hour, minute, second, matching
                ' what dalvirix_SaveSection writes.
                dStartTime = New DateTime(reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32(), reader.ReadInt32())
            Catch ex As EndOfStreamException
                MsgBox("The file is too short to hold a measurement!", vbExclamation, midaRo)
                Exit Sub
            End Try

            Reset_All()
            dalvirix_bUseChannelX = bX
            dalvirix_bUseChannelY = bY
            dalvirix_bUseChannelZ = bZ
            dalvirix_iResolution = iResolution
            dalvirix_MeasurementStartTime = dStartTime

            ' A record is the Double time and one Single for each channel present.
            Dim iRecordLength As Integer = 8 + If(bX, 4, 0) + If(bY, 4, 0) + If(bZ, 4, 0)
            ' Example: with X and Z present, a record is 8 + 4 + 4 = 16 bytes. With 40 bytes left
            ' after the header, two records are read and the last 8 bytes are ignored.
            Do While reader.BaseStream.Position + iRecordLength <= reader.BaseStream.Length
                dalvirix_Data_Time_Full.Add(reader.ReadDouble())
                ' A channel list grows only when its flag is set, so absent channels stay empty
                ' and present ones match the time list in length.
                If bX Then dalvirix_Data_AccX_Full.Add(reader.ReadSingle())
                If bY Then dalvirix_Data_AccY_Full.Add(reader.ReadSingle())
                If bZ Then dalvirix_Data_AccZ_Full.Add(reader.ReadSingle())
            Loop
        End Using

        ' The Y range is symmetric around zero at the stored resolution; with resolution 8 the
        ' view runs from -8 to 8.
        VPTime.Maximum_YValue = dalvirix_iResolution
        VPTime.Minimum_YValue = -(VPTime.Maximum_YValue)
        VPTime.Scale_YMin = VPTime.Minimum_YValue
        VPTime.Scale_YMax = VPTime.Maximum_YValue
        vib_SetMenuCheckState()

        ' False keeps the stored times exactly as read, unlike the path after a live measurement.
        dalvirix_ProcessMeasurement(False)

        ' The file counts as saved, and its name goes into the title and becomes the default name
        ' for a later Save As.
        dalvirix_sFilename = sFilename
        dalvirix_bFileIsSaved = True
        dalvirix_sTitleMessage = ""
        Text = midaRo & " - " & dalvirix_sFilename
    End Sub

    ''' <summary>
    ''' Decodes the frame starting at index i of dalvirix_lBinaryData into a time and three
    ''' accelerations. The caller has already checked the frame markers and that the whole frame
    ''' lies inside the buffer.
    ''' </summary>
    Function Get_VibrationData_From_Index(ByVal i As Integer) As eVibrationData
        Dim vd As eVibrationData

        ' Bytes i+4 to i+7 form a big-endian 32-bit count of microseconds; each factor is a power
        ' of 256 divided by 1,000,000. Bytes 0, 0, 1, 0 give 256 µs, or 0.000256 s. The counter
        ' wraps after 2^32 µs, which is the 4294.967296 s the reader adds on a wrap.
        vd.Time = dalvirix_lBinaryData(i + 7) / 1000000 + 0.000256 * dalvirix_lBinaryData(i + 6) + 0.065536 * dalvirix_lBinaryData(i + 5) + 16.777216 * dalvirix_lBinaryData(i + 4)

        ' Each axis is two big-endian bytes minus 32768, so raw values run from -32768 to 32767.
        ' Bytes 192, 0 give 49152 - 32768 = 16384.
        vd.Unscaled_AccelerationX = dalvirix_lBinaryData(i + 9) + (256 * dalvirix_lBinaryData(i + 8)) - 32768
        vd.Unscaled_AccelerationY = dalvirix_lBinaryData(i + 11) + (256 * dalvirix_lBinaryData(i + 10)) - 32768
        vd.Unscaled_AccelerationZ = dalvirix_lBinaryData(i + 13) + (256 * dalvirix_lBinaryData(i + 12)) - 32768

        ' The raw value is scaled to the checked range: 16384 becomes 1.0 with 2G and 2.0 with 4G.
        ' The checks are independent, so if several items are checked the last one wins, and if
        ' none is checked the scaled values stay 0.
        If TSM_2G.Checked = True Then
            vd.Scaled_AccelerationX = vd.Unscaled_AccelerationX / 32768 * 2
            vd.Scaled_AccelerationY = vd.Unscaled_AccelerationY / 32768 * 2
            vd.Scaled_AccelerationZ = vd.Unscaled_AccelerationZ / 32768 * 2
        End If
        If TSM_4G.Checked = True Then
            vd.Scaled_AccelerationX = vd.Unscaled_AccelerationX / 32768 * 4
            vd.Scaled_AccelerationY = vd.Unscaled_AccelerationY / 32768 * 4
            vd.Scaled_AccelerationZ = vd.Unscaled_AccelerationZ / 32768 * 4
        End If
        If TSM_8G.Checked = True Then
            vd.Scaled_AccelerationX = vd.Unscaled_AccelerationX / 32768 * 8
            vd.Scaled_AccelerationY = vd.Unscaled_AccelerationY / 32768 * 8
            vd.Scaled_AccelerationZ = vd.Unscaled_AccelerationZ / 32768 * 8
        End If
        If TSM_16G.Checked = True Then
            vd.Scaled_AccelerationX = vd.Unscaled_AccelerationX / 32768 * 16
            vd.Scaled_AccelerationY = vd.Unscaled_AccelerationY / 32768 * 16
            vd.Scaled_AccelerationZ = vd.Unscaled_AccelerationZ / 32768 * 16
        End If

        'Nullpunkt-Verschiebung
        If dalvirix_bCalibrationIsRunning = False Then
            Dim new_AX As Double = vd.Scaled_AccelerationX * dalvirix_dCalibration_ACC11 + vd.Scaled_AccelerationY * dalvirix_dCalibration_ACC12 + vd.Scaled_AccelerationZ * dalvirix_dCalibration_ACC13 + dalvirix_dCalibration_ACC10
            Dim new_AY As Double = vd.Scaled_AccelerationX * dalvirix_dCalibration_ACC21 + vd.Scaled_AccelerationY * dalvirix_dCalibration_ACC22 + vd.Scaled_AccelerationZ * dalvirix_dCalibration_ACC23 + dalvirix_dCalibration_ACC20
            Dim new_AZ As Double = vd.Scaled_AccelerationX * dalvirix_dCalibration_ACC31 + vd.Scaled_AccelerationY * dalvirix_dCalibration_ACC32 + vd.Scaled_AccelerationZ * dalvirix_dCalibration_ACC33 + dalvirix_dCalibration_ACC30

            vd.Scaled_AccelerationX = new_AX
            vd.Scaled_AccelerationY = new_AY
            vd.Scaled_AccelerationZ = new_AZ
        End If


        Return vd
    End Function

    ''' <summary>
    ''' Each tick reads the sensor and then, no more often than the refresh rate allows, moves the
    ''' preview window and redraws. Only one sensor type is handled; for any other value of
    ''' dalvirix_Sensor the tick does nothing.
    ''' </summary>
    Private Sub Timer_Measurement_Tick(sender As System.Object, e As System.EventArgs) Handles Timer_Measurement.Tick
        If dalvirix_bMeasurementIsRunning = False Then
            Exit Sub
        End If

        Select Case dalvirix_Sensor
            Case eSensor.renlania_PL161000
                dalvirix_GetAccelerationData_renlania_PL16100()
                ' The read can end the measurement on a timeout or on reaching the maximum time,
                ' and then nothing is redrawn.
                If dalvirix_bMeasurementIsRunning = False Then
                    Exit Sub
                End If

                ' Refresh rates 10, 5 and 2 need 100, 200 and 500 ms since the last redraw. Any
                ' other rate redraws on every tick.
                Dim MSeconds = (Date.Now - dalvirix_LastRefreshDate).TotalMilliseconds
                If dalvirix_iRefreshRate = 10 And MSeconds < 100 Then
                    Exit Sub
                End If
                If dalvirix_iRefreshRate = 5 And MSeconds < 200 Then
                    Exit Sub
                End If
                If dalvirix_iRefreshRate = 2 And MSeconds < 500 Then
                    Exit Sub
                End If

                dalvirix_LastRefreshDate = Date.Now

                ' The preview starts only after more than 50 samples. Its window is
                ' dalvirix_sngPreviewTime wide and ends just before the last sample.
                If dalvirix_Data_Time_Full.Count > 50 Then
                    Dim sngXMin As Single
                    Dim sngXMax As Single

                    ' With a last time of 12.37 s, Floor gives 123, so XMax = 122 ×
                    ' dalvirix_dOCMaxFilteringTime. The window is then clamped to 0 through the
                    ' last time.
                    sngXMax = dalvirix_dOCMaxFilteringTime * (Math.Floor(dalvirix_Data_Time_Full.Last * 10) - 1)

                    sngXMin = sngXMax - dalvirix_sngPreviewTime
                    If sngXMin < 0 Then sngXMin = 0
                    If sngXMax < 0 Then sngXMax = 0
                    If sngXMin > dalvirix_Data_Time_Full.Last Then sngXMin = dalvirix_Data_Time_Full.Last
                    If sngXMax > dalvirix_Data_Time_Full.Last Then sngXMax = dalvirix_Data_Time_Full.Last

                    VPTime.Scale_XMin = sngXMin
                    VPTime.Scale_XMax = sngXMax


                    'Line-Graphics neu zeichnen
                    If Me.Visible = True Then
                        dalvirix_CreateVBO_Time()
                        dalvirix_Preview_FFT()
                        VPTime.Invalidate()
                        VPFreq.Invalidate()
                    End If


                    Dim iTimeInSeconds As Integer = 0
                    ' The last time is converted to an Integer. The title is rewritten only when
                    ' more than 1024 samples exist and that whole-second value exceeds the last
                    ' one shown.
                    If dalvirix_Data_Time_Full.Count > 0 Then iTimeInSeconds = dalvirix_Data_Time_Full.Last
                    If dalvirix_Data_Time_Full.Count > 1024 Then
                        If iTimeInSeconds > dalvirix_iLastSecond Then
                            dalvirix_iLastSecond = iTimeInSeconds
                            dalvirix_sTitleMessage = ""
                            Dim sMsg As String = ""
                            ' Below this threshold the title shows elapsed and maximum seconds,
                            ' such as "12 / 60 s"; a larger maximum shows only the elapsed
                            ' seconds.
                            If dalvirix_iMaxTime < 1073741823.5 Then
                                sMsg = iTimeInSeconds & " / " & dalvirix_iMaxTime & " s - "
                            Else
                                sMsg = iTimeInSeconds & " s - "
                            End If
                            Text = sMsg & " Measuring ..."
                        End If
                    End If

                End If
        End Select

    End Sub

    ''' <summary>
    ''' Moves all waiting serial bytes into dalvirix_lBinaryData and scans the buffer for complete
    ''' frames. Each frame becomes one appended sample, with counter-wrap handling, optional
    ''' orientation compensation, low-pass filtering and gap filling. Afterwards the buffer is cut
    ''' so that it starts at the last valid frame.
    ''' </summary>
    Sub dalvirix_GetAccelerationData_renlania_PL16100()
        Dim i As Integer
        Dim iByteCount As Integer
        Dim bytes As Byte()
        Dim vd As eVibrationData

        iByteCount = dalvirix_SerialPort.BytesToRead

        ' A tick counts as without data when no byte arrived since the last tick.
        If iByteCount = 0 Then
            ' After dalvirix_iMaxNumberOfTicksWithoutData empty ticks in a row, the measurement
            ' stops with the no-response flag. Any tick with data resets the count.
            dalvirix_iNumberOfTicksWithoutData += 1
            If dalvirix_iNumberOfTicksWithoutData >= dalvirix_iMaxNumberOfTicksWithoutData Then
                'The sensor does not respond
                dalvirix_bMeasurementIsRunning = False
                ' The flag is cleared before this call, so the tick run inside
                ' dalvirix_StopMeasurement returns at once instead of reading the port again.
                dalvirix_StopMeasurement(True)
                MsgBox("The sensor does not respond. The measurement will be stopped!", vbExclamation, midaRo)
                Exit Sub
            End If
        Else
            dalvirix_iLastBinaryDataCount = dalvirix_lBinaryData.Count
            dalvirix_iNumberOfTicksWithoutData = 0
        End If

        If iByteCount > 0 Then

            ReDim bytes(iByteCount - 1)
            dalvirix_SerialPort.Read(bytes, 0, iByteCount)

            For i = 0 To iByteCount - 1
                dalvirix_lBinaryData.Add(bytes(i))
            Next

            ' With fewer bytes than one frame, the method returns and keeps the buffered bytes for
            ' the next tick.
            If dalvirix_lBinaryData.Count < dalvirix_iBytesPerVibrationData Then Exit Sub

            ' The temp file is saved on every tick that has at least one frame's worth of bytes,
            ' before the new frames are parsed.
            dalvirix_SaveTempFile()

            ' The scan starts one frame after dalvirix_iLastValidMeasurement, skipping the already
            ' decoded frame kept at the buffer start. It continues only while a whole frame still
            ' fits after i.
            i = dalvirix_iLastValidMeasurement + dalvirix_iBytesPerVibrationData
            Dim deltaOCFilteringFactor As Double = 1 - dalvirix_dOCFilteringFactor
            Do Until i > dalvirix_lBinaryData.Count - dalvirix_iBytesPerVibrationData - 1
                ' A frame is valid when the bytes 255, 254, 253, 252 open it and the same four
                ' bytes in reverse order sit at offsets 14 to 17. On a mismatch the scan moves one
                ' byte forward, so it finds the next frame after lost or extra bytes.
                If dalvirix_lBinaryData(i + 0) = 255 _
                                And dalvirix_lBinaryData(i + 1) = 254 _
                                And dalvirix_lBinaryData(i + 2) = 253 _
                                And dalvirix_lBinaryData(i + 3) = 252 _
                                And dalvirix_lBinaryData(i + 14) = 252 _
                                And dalvirix_lBinaryData(i + 15) = 253 _
                                And dalvirix_lBinaryData(i + 16) = 254 _
                                And dalvirix_lBinaryData(i + 17) = 255 Then
                    'OK
                    dalvirix_iLastValidMeasurement = i

                    vd = Get_VibrationData_From_Index(i)

                    ' After at least 1024 frames since the last wrap, a decoded time behind the
                    ' last stored time means the 32-bit microsecond counter has wrapped. In that
                    ' case 2^32 µs is added to all later times. The 1024-frame count prevents a
                    ' second wrap from being taken within a short run of frames.
                    If dalvirix_DelayTimeCount >= 1024 Then
                        If vd.Time + dalvirix_dAdditionalTime < dalvirix_Data_Time_Full.Item(dalvirix_Data_Time_Full.Count - 1) Then
                            dalvirix_dAdditionalTime += 4294.967296
                            dalvirix_DelayTimeCount = 0
                        End If
                    End If
                    dalvirix_DelayTimeCount += 1

                    ' The first sample past dalvirix_iMaxTime ends the measurement.
                    If vd.Time + dalvirix_dAdditionalTime - dalvirix_dOCFilteringStartTime < dalvirix_iMaxTime Then
                        ' Times are stored relative to dalvirix_dOCFilteringStartTime, which moves
                        ' only when the compensation warm-up ends.
                        dalvirix_Data_Time_Full.Add(vd.Time + dalvirix_dAdditionalTime - dalvirix_dOCFilteringStartTime)

                        ' Compensation subtracts an exponential moving average from each axis.
                        ' With factor 0.01, an average of 0 and a sample of 1.0, the average
                        ' becomes 0.01 and the stored value 0.99.
                        If dalvirix_bOrientationCompensation = True Then
                            If dalvirix_bOCFilteringTimeReached = False Then
                                ' During the warm-up, the averages settle until the absolute time
                                ' reaches dalvirix_dOCMaxFilteringTime; dalvirix_dOCFilteringTime
                                ' tracks how far the warm-up has got.
                                If vd.Time + dalvirix_dAdditionalTime < dalvirix_dOCMaxFilteringTime Then
                                    dalvirix_dOCFilteringTime = dalvirix_Data_Time_Full.Last

                                    dalvirix_dOCrollingX = (vd.Scaled_AccelerationX * dalvirix_dOCFilteringFactor) + (dalvirix_dOCrollingX * deltaOCFilteringFactor)
                                    dalvirix_dOCrollingY = (vd.Scaled_AccelerationY * dalvirix_dOCFilteringFactor) + (dalvirix_dOCrollingY * deltaOCFilteringFactor)
                                    dalvirix_dOCrollingZ = (vd.Scaled_AccelerationZ * dalvirix_dOCFilteringFactor) + (dalvirix_dOCrollingZ * deltaOCFilteringFactor)

                                    vd.Scaled_AccelerationX = vd.Scaled_AccelerationX - dalvirix_dOCrollingX
                                    vd.Scaled_AccelerationY = vd.Scaled_AccelerationY - dalvirix_dOCrollingY
                                    vd.Scaled_AccelerationZ = vd.Scaled_AccelerationZ - dalvirix_dOCrollingZ
                                Else
                                    ' Once the absolute time reaches dalvirix_dOCMaxFilteringTime,
                                    ' the samples recorded while the averages settled are
                                    ' discarded. The recording restarts at time 0. The time added
                                    ' above used the old start time, so it is cleared and added
                                    ' again.
                                    dalvirix_bOCFilteringTimeReached = True
                                    dalvirix_dOCFilteringStartTime = vd.Time + dalvirix_dAdditionalTime
                                    dalvirix_Data_Time_Full.Clear()
                                    dalvirix_Data_AccX_Full.Clear()
                                    dalvirix_Data_AccY_Full.Clear()
                                    dalvirix_Data_AccZ_Full.Clear()
                                    dalvirix_Data_Time_Full.Add(vd.Time + dalvirix_dAdditionalTime - dalvirix_dOCFilteringStartTime)

                                    vd.Scaled_AccelerationX = vd.Scaled_AccelerationX - dalvirix_dOCrollingX
                                    vd.Scaled_AccelerationY = vd.Scaled_AccelerationY - dalvirix_dOCrollingY
                                    vd.Scaled_AccelerationZ = vd.Scaled_AccelerationZ - dalvirix_dOCrollingZ
                                End If
                            Else
                                ' After the warm-up, the averages keep updating on every sample,
                                ' so slow drifts keep being subtracted.
                                dalvirix_dOCrollingX = (vd.Scaled_AccelerationX * dalvirix_dOCFilteringFactor) + (dalvirix_dOCrollingX * deltaOCFilteringFactor)
                                dalvirix_dOCrollingY = (vd.Scaled_AccelerationY * dalvirix_dOCFilteringFactor) + (dalvirix_dOCrollingY * deltaOCFilteringFactor)
                                dalvirix_dOCrollingZ = (vd.Scaled_AccelerationZ * dalvirix_dOCFilteringFactor) + (dalvirix_dOCrollingZ * deltaOCFilteringFactor)

                                vd.Scaled_AccelerationX = vd.Scaled_AccelerationX - dalvirix_dOCrollingX
                                vd.Scaled_AccelerationY = vd.Scaled_AccelerationY - dalvirix_dOCrollingY
                                vd.Scaled_AccelerationZ = vd.Scaled_AccelerationZ - dalvirix_dOCrollingZ
                            End If
                        End If

                        ' The low-pass mixes the new value with the last stored one: with alpha
                        ' 0.5, a stored 0.2 and a new 0.6 give 0.4. It is skipped for the first
                        ' sample and during the warm-up.
                        If ((dalvirix_bOrientationCompensation = False) Or (dalvirix_bOCFilteringTimeReached = True)) And dalvirix_Data_Time_Full.Count > 1 Then
                            'Low-Pass anwenden
                            If dalvirix_bUseChannelX Then vd.Scaled_AccelerationX = dalvirix_dLowPass_alpha * vd.Scaled_AccelerationX + (1 - dalvirix_dLowPass_alpha) * dalvirix_Data_AccX_Full.Last
                            If dalvirix_bUseChannelY Then vd.Scaled_AccelerationY = dalvirix_dLowPass_alpha * vd.Scaled_AccelerationY + (1 - dalvirix_dLowPass_alpha) * dalvirix_Data_AccY_Full.Last
                            If dalvirix_bUseChannelZ Then vd.Scaled_AccelerationZ = dalvirix_dLowPass_alpha * vd.Scaled_AccelerationZ + (1 - dalvirix_dLowPass_alpha) * dalvirix_Data_AccZ_Full.Last
                        End If

                        ' A gap of more than 1.5 sample periods counts as one missing sample. At
                        ' 1000 Hz, a last time of 0.010 and a new time of 0.012 differ by 0.002 >
                        ' 0.0015. So the time just added becomes 0.011, the channels get the
                        ' midpoint of their last and new values, and 0.012 is appended again. Only
                        ' one sample is filled per gap, however long the gap is.
                        If dalvirix_Data_Time_Full.Count > 1 Then
                            Dim dLastTime As Double = dalvirix_Data_Time_Full(dalvirix_Data_Time_Full.Count - 2)
                            If vd.Time + dalvirix_dAdditionalTime - dalvirix_dOCFilteringStartTime - dLastTime > 1 / dalvirix_dSampleRate * 1.5 Then
                                'There is a data set missing
                                'Interpolate missing data set
                                dalvirix_Data_Time_Full.Item(dalvirix_Data_Time_Full.Count - 1) = (dLastTime + (vd.Time + dalvirix_dAdditionalTime - dalvirix_dOCFilteringStartTime)) / 2
                                If dalvirix_bUseChannelX Then dalvirix_Data_AccX_Full.Add((dalvirix_Data_AccX_Full.Last + vd.Scaled_AccelerationX) / 2)
                                If dalvirix_bUseChannelY Then dalvirix_Data_AccY_Full.Add((dalvirix_Data_AccY_Full.Last + vd.Scaled_AccelerationY) / 2)
                                If dalvirix_bUseChannelZ Then dalvirix_Data_AccZ_Full.Add((dalvirix_Data_AccZ_Full.Last + vd.Scaled_AccelerationZ) / 2)
                                dalvirix_Data_Time_Full.Add(vd.Time + dalvirix_dAdditionalTime - dalvirix_dOCFilteringStartTime)
                            End If
                        End If

                        ' The channel lists must stay in step with dalvirix_Data_Time_Full.
                        ' SaveSection drops any channel whose count differs.
                        If dalvirix_bUseChannelX Then dalvirix_Data_AccX_Full.Add(vd.Scaled_AccelerationX)
                        If dalvirix_bUseChannelY Then dalvirix_Data_AccY_Full.Add(vd.Scaled_AccelerationY)
                        If dalvirix_bUseChannelZ Then dalvirix_Data_AccZ_Full.Add(vd.Scaled_AccelerationZ)
                    Else
                        ' A sample at or past the maximum time ends the measurement; the remaining
                        ' bytes of this tick are left unparsed.
                        dalvirix_bMeasurementIsRunning = False
                        dalvirix_StopMeasurement(False)
                        Exit Do
                    End If
                    i += dalvirix_iBytesPerVibrationData
                Else
                    ' Moving on by a single byte searches for the next frame start.
                    i += 1
                End If
            Loop

            'Datenpuffer aufräumen
            ' The last valid frame stays at index 0, so the next scan starts right after it.
            If dalvirix_lBinaryData.Count > dalvirix_iBytesPerVibrationData Then
                i = dalvirix_iLastValidMeasurement
                Dim l As New List(Of Byte)
                Do Until i > dalvirix_lBinaryData.Count - 1
                    l.Add(dalvirix_lBinaryData(i))

                    i += 1
                Loop
                dalvirix_iLastValidMeasurement = 0
                dalvirix_lBinaryData = l
            End If


        End If

    End Sub

    ''' <summary>
    ''' Asks for a target file and format, then calls the matching writer. A screenshot may be taken
    ''' before the dialog opens; a PNG is written only for the full-file and screenshot choices.
    ''' Nothing happens when no channel is selected or fewer than two samples exist.
    ''' </summary>
    Sub dalvirix_SaveAs(ByVal bMakeScreenshot As Boolean)
        Dim sMsg As String = ""
        If dalvirix_bUseChannelX = False And dalvirix_bUseChannelY = False And dalvirix_bUseChannelZ = False Then
            sMsg = "Please specify at least one channel!"
            MsgBox(sMsg, vbExclamation, midaRo)
            Exit Sub
        End If

        If dalvirix_Data_Time_Full.Count < 2 Then Exit Sub


        If bMakeScreenshot = True Then
            dalvirix_MakeScreenshot()
        End If


        Dim sfdspeichern As New SaveFileDialog

        ' The default name is the start time joined with underscores, with four digits for the
        ' year and two zero-padded digits for each other part.
        Dim sDefaultFilename As String = dalvirix_MeasurementStartTime.Year.ToString("0000") & "_" & dalvirix_MeasurementStartTime.Month.ToString("00") & "_" & dalvirix_MeasurementStartTime.Day.ToString("00") & "_" & dalvirix_MeasurementStartTime.Hour.ToString("00") & "_" & dalvirix_MeasurementStartTime.Minute.ToString("00") & "_" & dalvirix_MeasurementStartTime.Second.ToString("00")
        If dalvirix_sFilename <> "" Then
            ' If a file name already exists, it replaces that default, keeping only the part after
            ' the last backslash.
            sDefaultFilename = Strings.Right(dalvirix_sFilename, dalvirix_sFilename.Length - InStrRev(dalvirix_sFilename, "\"))
        End If
        sfdspeichern.FileName = sDefaultFilename

        sfdspeichern.Filter = "renlania/VIBE (*.plfvib)|*.plfvib" _
            & "|Current section as renlania/VIBE (*.plfvib)|*.plfvib" _
            & "|CSV-File (*.csv)|*.csv" _
            & "|Screenshot (*.png)|*.png"
        sfdspeichern.FilterIndex = 1

        ' The form is disabled and the wait cursor shown only after the dialog closes. Both are
        ' reset even when the dialog is cancelled.
        Dim dr As DialogResult = sfdspeichern.ShowDialog
        Me.Enabled = False
        Application.UseWaitCursor = True

        Dim sFilenameofScreenshot As String = ""
        If dr = DialogResult.OK And sfdspeichern.FileName <> "" Then

            ' FilterIndex is 1-based and follows the order of the Filter string: full file,
            ' current section, CSV, screenshot.
            Select Case sfdspeichern.FilterIndex
                Case 1
                    dalvirix_SaveFile(sfdspeichern.FileName)
                    ' Only the full-file choice also writes a PNG next to the file, named by
                    ' replacing ".plfvib" with ".png".
                    sFilenameofScreenshot = Replace(sfdspeichern.FileName, ".plfvib", ".png")
                Case 2
                    dalvirix_SaveSection(sfdspeichern.FileName)
                Case 3
                    dalvirix_SaveCSV(sfdspeichern.FileName)
                Case 4
                    sFilenameofScreenshot = sfdspeichern.FileName
            End Select

        End If

        Me.Enabled = True
        Application.UseWaitCursor = False

        ' The PNG is written after the form has been enabled again.
        If sFilenameofScreenshot <> "" Then
            dalvirix_SaveScreenshot(sFilenameofScreenshot)
        End If

    End Sub

    ''' <summary>
    ''' Writes the samples visible in the time view in the format dalvirix_OpenFile reads. Times are
    ''' shifted so the section starts at 0, and the header start time is moved forward by the same
    ''' amount.
    ''' </summary>
    Sub dalvirix_SaveSection(ByVal sFilename As String)
        Dim dXMin As Double = VPTime.Scale_XMin
        Dim dXMax As Double = VPTime.Scale_XMax

        ' The view limits are turned into list indices and clamped to the list range, so a view
        ' reaching past the data saves up to the data's end.
        Dim i1 As Integer = Me.Get_Index_of_Time(dalvirix_Data_Time_Full, dXMin)
        Dim i2 As Integer = Me.Get_Index_of_Time(dalvirix_Data_Time_Full, dXMax)
        If i1 < 0 Then i1 = 0
        If i1 > dalvirix_Data_Time_Full.Count - 1 Then i1 = dalvirix_Data_Time_Full.Count - 1
        If i2 < 0 Then i2 = 0
        If i2 > dalvirix_Data_Time_Full.Count - 1 Then i2 = dalvirix_Data_Time_Full.Count - 1


        Dim sMsg As String = ""
        Dim iPercent As Integer = 0

        If sFilename = "" Then
            sMsg = "Please specify a valid file name!"
            MsgBox(sMsg, vbExclamation, midaRo)
            Exit Sub
        End If

        If dalvirix_bUseChannelX = False And dalvirix_bUseChannelY = False And dalvirix_bUseChannelZ = False Then
            sMsg = "Please specify at least one channel!"
            MsgBox(sMsg, vbExclamation, midaRo)
            Exit Sub
        End If

        ' A section needs to be at least dalvirix_dOCMaxFilteringTime long and span at least 50
        ' samples.
        If (dXMax - dXMin < dalvirix_dOCMaxFilteringTime) Or (i2 - i1 < 50) Then
            sMsg = "The selected section is too small. Please select a larger time section."
            MsgBox(sMsg, vbExclamation, midaRo)
            Exit Sub
        End If

        If dalvirix_Data_Time_Full.Count < 2 Then Exit Sub

        Dim bUseChannelX As Boolean
        ' A channel is written only when it is selected and exactly as long as the time list.
        ' Otherwise its header flag is False and no records carry a value for it, so header and
        ' records stay consistent.
        If dalvirix_Data_AccX_Full.Count = dalvirix_Data_Time_Full.Count And dalvirix_bUseChannelX = True Then
            bUseChannelX = True
        Else
            bUseChannelX = False
        End If

        Dim bUseChannelY As Boolean
        If dalvirix_Data_AccY_Full.Count = dalvirix_Data_Time_Full.Count And dalvirix_bUseChannelY = True Then
            bUseChannelY = True
        Else
            bUseChannelY = False
        End If

        Dim bUseChannelZ As Boolean
        If dalvirix_Data_AccZ_Full.Count = dalvirix_Data_Time_Full.Count And dalvirix_bUseChannelZ = True Then
            bUseChannelZ = True
        Else
            bUseChannelZ = False
        End If

        ' Example: a section starting 30.4 s into the measurement moves the header start by 30.4
        ' s, but the header stores only whole seconds.
        Dim dDateTimeStart = dalvirix_MeasurementStartTime.AddSeconds(dXMin)


        Using writer As New BinaryWriter(File.Open(sFilename, FileMode.Create), System.Text.Encoding.Unicode)
            writer.Write("renlania GmbH plfvib V2015")
            writer.Write(bUseChannelX)
            writer.Write(bUseChannelY)
            writer.Write(bUseChannelZ)
            writer.Write(dalvirix_iResolution)
            writer.Write(dDateTimeStart.Year)
            writer.Write(dDateTimeStart.Month)
            writer.Write(dDateTimeStart.Day)
            writer.Write(dDateTimeStart.Hour)
            writer.Write(dDateTimeStart.Minute)
            writer.Write(dDateTimeStart.Second)
            ' Both ends are counted: indices 100 to 199 give 100 records.
            Dim iCountMax = i2 - i1 + 1
            For i = i1 To i2
                writer.Write(dalvirix_Data_Time_Full.Item(i) - dXMin)
                If bUseChannelX = True Then writer.Write(dalvirix_Data_AccX_Full(i))
                If bUseChannelY = True Then writer.Write(dalvirix_Data_AccY_Full(i))
                If bUseChannelZ = True Then writer.Write(dalvirix_Data_AccZ_Full(i))

                'Prozentanzeige aktualisieren
                If i Mod dalvirix_iNumberOfValuesBeforeRefreshGUI = 0 Then
                    If iPercent <> CInt((i - i1) / iCountMax * 100) Then
                        iPercent = CInt((i - i1) / iCountMax * 100)
                        dalvirix_sTitleMessage = CInt((i - i1) / iCountMax * 100) & "% - Saving ..."
                        RefreshTitle(dalvirix_sTitleMessage)
                    End If
                End If
            Next

            ' From here on, dalvirix_sFilename names the section file, so later default names start
            ' from it.
            dalvirix_sFilename = sFilename

        End Using

        ' Once writing ends, the progress text is cleared and both views are repainted.
        dalvirix_sTitleMessage = ""

        VPTime.Invalidate()
        VPFreq.Invalidate()

    End Sub

    ''' <summary>
    ''' Moving the mouse into a view gives it focus, so key presses such as F10 reach its KeyDown
    ''' handler. This is skipped while recording.
    ''' </summary>
    Private Sub VPTime_MouseEnter(sender As Object, e As EventArgs) Handles VPTime.MouseEnter
        If dalvirix_bMeasurementIsRunning Then Exit Sub
        VPTime.Focus()
    End Sub

    Private Sub VPFreq_MouseEnter(sender As Object, e As EventArgs) Handles VPFreq.MouseEnter
        If dalvirix_bMeasurementIsRunning Then Exit Sub
        VPFreq.Focus()
    End Sub

    ''' <summary>
    ''' F8 puts the window into the normal state at 1600 x 900, with its top-left corner at (160,
    ''' 20).
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.F8 Then
            Me.Width = 1600
            Me.Height = 900
            Me.WindowState = FormWindowState.Normal
            Me.Left = 160
            Me.Top = 20
        End If
    End Sub

    ''' <summary>
    ''' Writes the mean of each channel list into AX, AY and AZ. If any list is empty, the arguments
    ''' keep their incoming values. The loop runs over the X count and reads Y and Z at the same
    ''' index, so the three lists are expected to be equally long.
    ''' </summary>
    Sub Get_Average_Accelerations(ByRef AX As Double, ByRef AY As Double, ByRef AZ As Double)
        If dalvirix_Data_AccX_Full.Count <= 0 Then Exit Sub
        If dalvirix_Data_AccY_Full.Count <= 0 Then Exit Sub
        If dalvirix_Data_AccZ_Full.Count <= 0 Then Exit Sub

        AX = 0
        AY = 0
        AZ = 0

        Dim i As Integer
        For i = 0 To dalvirix_Data_AccX_Full.Count - 1
            AX += dalvirix_Data_AccX_Full.Item(i)
            AY += dalvirix_Data_AccY_Full.Item(i)
            AZ += dalvirix_Data_AccZ_Full.Item(i)
        Next

        AX = AX / dalvirix_Data_AccX_Full.Count
        AY = AY / dalvirix_Data_AccY_Full.Count
        AZ = AZ / dalvirix_Data_AccZ_Full.Count
    End Sub

    Private Sub VPTime_KeyDown(sender As Object, e As KeyEventArgs) Handles VPTime.KeyDown
        ' F10 only works when dalvirix_bUserVersion is False.
        If dalvirix_bUserVersion = False Then
            If e.KeyCode = Keys.F10 Then
                Me.WindowState = FormWindowState.Normal
                Me.Width = 1280
                Me.Height = 720
                Me.Location = New Point(320, 180)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a 1-pixel black line down the middle of the splitter, at SplitterDistance plus half of
    ''' SplitterWidth using integer division. The pen is created on each paint and disposed right
    ''' after.
    ''' </summary>
    Private Sub SplitContainer1_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles SplitContainer1.Paint
        Dim g As Graphics = e.Graphics
        Dim p As New Pen(Color.Black, 1)

        g.DrawLine(p, New Point(SplitContainer1.SplitterDistance + SplitterWidth \ 2, 0), New Point(SplitContainer1.SplitterDistance + SplitterWidth \ 2, SplitContainer1.Height + SplitterWidth \ 2))
        p.Dispose()

    End Sub

End Class
