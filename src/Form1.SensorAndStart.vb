' Connects to a serial sensor, reads its calibration and starts or stops a recording when the
' Start item is clicked. dalvirix_Button_Start calls dalvirix_GetConnection_renlania_PL161000,
' which probes one port through dalvirix_CheckComPort. The probe sends "?", turns the reply into
' twelve calibration fields and adds a "port_type_SN_values" entry to dalvirix_arrComportsAndIDs.
' The connection step then reads the first entry back into the fields and into the list that
' dalvirix_LookForCalibrationData reads by index. dalvirix_StartMeasurement then writes a temp
' file header, reopens the port, sends the setup characters and starts Timer_Measurement. All
' methods share the form's serial port, the calibration fields and dalvirix_Sensor.
Imports System
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.IO.Ports

Imports System.Management

Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics

Imports Microsoft.VisualBasic.FileIO
Imports Extreme.Statistics
Imports Extreme.Mathematics


Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Restores the twelve calibration fields from the list filled by
    ''' dalvirix_GetConnection_renlania_PL161000. Index 0 to 11 follows the order
    ''' 11,12,13,10,21,...,30. The list must hold at least twelve items, or Item throws. Other
    ''' sensor types leave the fields unchanged.
    ''' </summary>
    Public Sub dalvirix_LookForCalibrationData(ByVal SensorType As eSensor, ByVal UID_Serial As String)

        Select Case SensorType

            Case eSensor.renlania_PL161000

                ' Each group of four items is one row: three matrix coefficients, then the ACCx0
                ' term. For a three-value reply, dalvirix_CheckComPort sets that term to offset
                ' divided by gain.
                dalvirix_dCalibration_ACC11 = dalvirix_arrrenlania161000HardwareCalibration.Item(0)
                dalvirix_dCalibration_ACC12 = dalvirix_arrrenlania161000HardwareCalibration.Item(1)
                dalvirix_dCalibration_ACC13 = dalvirix_arrrenlania161000HardwareCalibration.Item(2)
                dalvirix_dCalibration_ACC10 = dalvirix_arrrenlania161000HardwareCalibration.Item(3)

                dalvirix_dCalibration_ACC21 = dalvirix_arrrenlania161000HardwareCalibration.Item(4)
                dalvirix_dCalibration_ACC22 = dalvirix_arrrenlania161000HardwareCalibration.Item(5)
                dalvirix_dCalibration_ACC23 = dalvirix_arrrenlania161000HardwareCalibration.Item(6)
                dalvirix_dCalibration_ACC20 = dalvirix_arrrenlania161000HardwareCalibration.Item(7)

                dalvirix_dCalibration_ACC31 = dalvirix_arrrenlania161000HardwareCalibration.Item(8)
                dalvirix_dCalibration_ACC32 = dalvirix_arrrenlania161000HardwareCalibration.Item(9)
                dalvirix_dCalibration_ACC33 = dalvirix_arrrenlania161000HardwareCalibration.Item(10)
                dalvirix_dCalibration_ACC30 = dalvirix_arrrenlania161000HardwareCalibration.Item(11)

        End Select

    End Sub

    ''' <summary>
    ''' Clears the previous identity and calibration, probes dalvirix_sComPort and uses the first
    ''' entry found. It returns False when nothing answered or the type is not accepted.
    ''' </summary>
    Public Function dalvirix_GetConnection_renlania_PL161000() As Boolean

        ' The identity strings are cleared first, so a failed probe leaves them empty rather than
        ' showing the previous sensor.
        dalvirix_sSensorType = ""
        dalvirix_sSensorSN = ""

        ' Only the lists are cleared here; the calibration fields keep their old values, so a
        ' thirteen-field reply with a non-numeric field keeps the earlier value for that field.
        dalvirix_arrComportsAndIDs.Clear()
        dalvirix_arrrenlania161000HardwareCalibration.Clear()

        Dim bSuccessful As Boolean

        Dim arrTemp() As String


        bSuccessful = False

        ' The Boolean is not used; the list count below decides whether a sensor answered.
        bSuccessful = dalvirix_CheckComPort(dalvirix_sComPort)

        If dalvirix_arrComportsAndIDs.Count() = 0 Then
            Return False
        End If

        ' The entry holds 15 parts: port, type, serial, then the twelve values. For example
        ' "COM3_PL16100_0042_1.02_..." gives arrTemp(0)="COM3", arrTemp(1)="PL16100" and
        ' arrTemp(2)="0042". A port name containing "_" would shift every index after it.
        arrTemp = Split(dalvirix_arrComportsAndIDs.Item(0), "_")

        ' The type is checked again here, but the serial number is passed through without being
        ' examined.
        If dalvirix_CheckSensorType(arrTemp(1), arrTemp(2)) Then

            dalvirix_sComPort = arrTemp(0)
            dalvirix_sSensorType = arrTemp(1)
            dalvirix_sSensorSN = arrTemp(2)

            ' CDbl parses under the current culture, as the CStr that built the entry did, so the
            ' values round-trip; a comma decimal separator does not clash with the "_" split.
            dalvirix_dCalibration_ACC11 = CDbl(arrTemp(3))
            dalvirix_dCalibration_ACC12 = CDbl(arrTemp(4))
            dalvirix_dCalibration_ACC13 = CDbl(arrTemp(5))

            dalvirix_dCalibration_ACC10 = CDbl(arrTemp(6))

            dalvirix_dCalibration_ACC21 = CDbl(arrTemp(7))
            dalvirix_dCalibration_ACC22 = CDbl(arrTemp(8))
            dalvirix_dCalibration_ACC23 = CDbl(arrTemp(9))

            dalvirix_dCalibration_ACC20 = CDbl(arrTemp(10))

            dalvirix_dCalibration_ACC31 = CDbl(arrTemp(11))
            dalvirix_dCalibration_ACC32 = CDbl(arrTemp(12))
            dalvirix_dCalibration_ACC33 = CDbl(arrTemp(13))

            dalvirix_dCalibration_ACC30 = CDbl(arrTemp(14))

            ' The list order must match the indexes used in dalvirix_LookForCalibrationData.
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC11)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC12)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC13)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC10)

            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC21)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC22)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC23)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC20)

            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC31)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC32)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC33)
            dalvirix_arrrenlania161000HardwareCalibration.Add(dalvirix_dCalibration_ACC30)

            Return True

        Else

            ' The port name is cleared too, so a later probe runs with an empty name; its Open
            ' throws inside dalvirix_CheckComPort's Try and adds no entry.
            dalvirix_sComPort = ""
            dalvirix_sSensorType = ""
            dalvirix_sSensorSN = ""

            Return False

        End If

    End Function

    ''' <summary>
    ''' Probes one port and adds an entry to dalvirix_arrComportsAndIDs if a known sensor answers. It
    ''' returns True whenever no exception occurs, even if nothing answered, so callers must check
    ''' the list.
    ''' </summary>
    Public Function dalvirix_CheckComPort(ByVal sComPort As String) As Boolean

        Dim sData As String

        Dim arrTemp() As String
        Dim sCombined As String

        Dim iCounter As Integer

        ' These locals hold the raw offsets (ACC1x) and gains (ACC2x) of a seven-field reply
        ' before they are turned into the matrix form.
        Dim dCalibration_ACC11 As Double
        Dim dCalibration_ACC12 As Double
        Dim dCalibration_ACC13 As Double

        Dim dCalibration_ACC21 As Double
        Dim dCalibration_ACC22 As Double
        Dim dCalibration_ACC23 As Double

        Dim arrTemp2() As String

        Dim sComBotIDList As String

        ' SerialPort does not allow PortName to change while the port is open, so an open port is
        ' closed first. A failing Close is ignored so the probe still runs.
        If dalvirix_SerialPort.IsOpen = True Then

            Try

                dalvirix_SerialPort.Close()

            Catch ex As Exception

            End Try

        End If

        'renlania PL161000
        Try

            dalvirix_SerialPort.BaudRate = dalvirix_Baudrate

            dalvirix_SerialPort.PortName = sComPort
            dalvirix_SerialPort.Open()

            If dalvirix_SerialPort.IsOpen = True Then

                dalvirix_SerialPort.RtsEnable = True
                dalvirix_SerialPort.DtrEnable = True

                ' The 50 ms write timeout and the 50 ms sleep bound the probe. Only bytes already
                ' buffered when the sleep ends form the reply.
                dalvirix_SerialPort.WriteTimeout = 50
                dalvirix_SerialPort.Write("?")

                System.Threading.Thread.Sleep(50)

                If dalvirix_SerialPort.BytesToRead > 0 Then

                    sComBotIDList = ""
                    sData = ""

                    ' The loop bound is evaluated once, so the loop reads exactly the bytes
                    ' buffered when it starts. ChrW turns each byte into one character, so the
                    ' reply is read as single-byte text.
                    For iCounter = 0 To dalvirix_SerialPort.BytesToRead - 1

                        sData = sData + ChrW(dalvirix_SerialPort.ReadByte())

                    Next iCounter

                    ' When the decimal separator is a comma, points are replaced so that IsNumeric
                    ' and CDbl read "1.02" as 1.02 under that culture.
                    If dalvirix_bDecimalIsPoint = False Then
                        sData = Replace(sData, ".", ",")
                    End If

                    ' A space split gives 7 parts (ID, three offsets, three gains) or 13 parts (ID
                    ' plus all twelve stored values). Any other count adds no entry, but the
                    ' method still returns True.
                    arrTemp = Split(sData, " ")

                    If arrTemp.Count = 7 Then

                        sComBotIDList = arrTemp(0)

                        ' Defaults of offset 0 and gain 1 stay in place when a field is not
                        ' numeric.
                        dCalibration_ACC11 = 0.0
                        dCalibration_ACC12 = 0.0
                        dCalibration_ACC13 = 0.0

                        dCalibration_ACC21 = 1.0
                        dCalibration_ACC22 = 1.0
                        dCalibration_ACC23 = 1.0

                        If IsNumeric(arrTemp(1)) = True Then
                            dCalibration_ACC11 = CDbl(arrTemp(1))
                        End If

                        If IsNumeric(arrTemp(2)) = True Then
                            dCalibration_ACC12 = CDbl(arrTemp(2))
                        End If

                        If IsNumeric(arrTemp(3)) = True Then
                            dCalibration_ACC13 = CDbl(arrTemp(3))
                        End If

                        If IsNumeric(arrTemp(4)) = True Then
                            dCalibration_ACC21 = CDbl(arrTemp(4))
                        End If

                        If IsNumeric(arrTemp(5)) = True Then
                            dCalibration_ACC22 = CDbl(arrTemp(5))
                        End If

                        If IsNumeric(arrTemp(6)) = True Then
                            dCalibration_ACC23 = CDbl(arrTemp(6))
                        End If

                        ' Out-of-range values are reset: an offset with magnitude 0.5 or more
                        ' becomes 0, and a gain outside (0.5, 1.5) becomes 1. For example 0.7
                        ' becomes 0.0 and 1.6 becomes 1.0. Gains therefore stay above 0.5, so the
                        ' divisions below never divide by zero.
                        If Math.Abs(dCalibration_ACC11) >= 0.5 Then
                            dCalibration_ACC11 = 0.0
                        End If

                        If Math.Abs(dCalibration_ACC12) >= 0.5 Then
                            dCalibration_ACC12 = 0.0
                        End If

                        If Math.Abs(dCalibration_ACC13) >= 0.5 Then
                            dCalibration_ACC13 = 0.0
                        End If

                        If Math.Abs(dCalibration_ACC21 - 1.0) >= 0.5 Then
                            dCalibration_ACC21 = 1.0
                        End If

                        If Math.Abs(dCalibration_ACC22 - 1.0) >= 0.5 Then
                            dCalibration_ACC22 = 1.0
                        End If

                        If Math.Abs(dCalibration_ACC23 - 1.0) >= 0.5 Then
                            dCalibration_ACC23 = 1.0
                        End If

                        ' Builds a diagonal matrix: row r holds its gain on the diagonal and zeros
                        ' elsewhere, and ACCr0 = offset / gain. For example offset 0.02 and gain
                        ' 1.02 give ACC11 = 1.02 and ACC10 ≈ 0.0196. The form fields are
                        ' overwritten even if the type check below rejects the sensor.
                        dalvirix_dCalibration_ACC11 = dCalibration_ACC21
                        dalvirix_dCalibration_ACC12 = 0.0
                        dalvirix_dCalibration_ACC13 = 0.0
                        dalvirix_dCalibration_ACC10 = dCalibration_ACC11 / dCalibration_ACC21

                        dalvirix_dCalibration_ACC21 = 0.0
                        dalvirix_dCalibration_ACC22 = dCalibration_ACC22
                        dalvirix_dCalibration_ACC23 = 0.0
                        dalvirix_dCalibration_ACC20 = dCalibration_ACC12 / dCalibration_ACC22

                        dalvirix_dCalibration_ACC31 = 0.0
                        dalvirix_dCalibration_ACC32 = 0.0
                        dalvirix_dCalibration_ACC33 = dCalibration_ACC23
                        dalvirix_dCalibration_ACC30 = dCalibration_ACC13 / dCalibration_ACC23

                        ' The ID must split into exactly two parts, type and serial, or no entry
                        ' is added.
                        arrTemp2 = Split(sComBotIDList, "_")

                        If arrTemp2.Count = 2 Then

                            If dalvirix_CheckSensorType(arrTemp2(0), arrTemp2(1)) = True Then

                                ' The parts are joined with "_" in the order port, ID, then the
                                ' twelve values row by row.
                                ' dalvirix_GetConnection_renlania_PL161000 parses the entry by
                                ' these positions.
                                sCombined = dalvirix_sComPort & "_" & sComBotIDList

                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC11)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC12)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC13)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC10)

                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC21)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC22)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC23)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC20)

                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC31)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC32)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC33)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC30)

                                dalvirix_arrComportsAndIDs.Add(sCombined)

                            End If

                        End If

                    End If

                    ' A thirteen-field reply is stored directly with no range check. A non-numeric
                    ' field leaves that form field at its previous value.
                    If arrTemp.Count = 13 Then

                        sComBotIDList = arrTemp(0)

                        If IsNumeric(arrTemp(1)) = True Then
                            dalvirix_dCalibration_ACC11 = CDbl(arrTemp(1))
                        End If

                        If IsNumeric(arrTemp(2)) = True Then
                            dalvirix_dCalibration_ACC12 = CDbl(arrTemp(2))
                        End If

                        If IsNumeric(arrTemp(3)) = True Then
                            dalvirix_dCalibration_ACC13 = CDbl(arrTemp(3))
                        End If

                        If IsNumeric(arrTemp(4)) = True Then
                            dalvirix_dCalibration_ACC10 = CDbl(arrTemp(4))
                        End If

                        If IsNumeric(arrTemp(5)) = True Then
                            dalvirix_dCalibration_ACC21 = CDbl(arrTemp(5))
                        End If

                        If IsNumeric(arrTemp(6)) = True Then
                            dalvirix_dCalibration_ACC22 = CDbl(arrTemp(6))
                        End If

                        If IsNumeric(arrTemp(7)) = True Then
                            dalvirix_dCalibration_ACC23 = CDbl(arrTemp(7))
                        End If

                        If IsNumeric(arrTemp(8)) = True Then
                            dalvirix_dCalibration_ACC20 = CDbl(arrTemp(8))
                        End If

                        If IsNumeric(arrTemp(9)) = True Then
                            dalvirix_dCalibration_ACC31 = CDbl(arrTemp(9))
                        End If

                        If IsNumeric(arrTemp(10)) = True Then
                            dalvirix_dCalibration_ACC32 = CDbl(arrTemp(10))
                        End If

                        If IsNumeric(arrTemp(11)) = True Then
                            dalvirix_dCalibration_ACC33 = CDbl(arrTemp(11))
                        End If

                        If IsNumeric(arrTemp(12)) = True Then
                            dalvirix_dCalibration_ACC30 = CDbl(arrTemp(12))
                        End If

                        arrTemp2 = Split(sComBotIDList, "_")

                        If arrTemp2.Count = 2 Then

                            If dalvirix_CheckSensorType(arrTemp2(0), arrTemp2(1)) = True Then

                                sCombined = dalvirix_sComPort & "_" & sComBotIDList

                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC11)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC12)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC13)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC10)

                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC21)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC22)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC23)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC20)

                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC31)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC32)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC33)
                                sCombined = sCombined & "_" & CStr(dalvirix_dCalibration_ACC30)

                                dalvirix_arrComportsAndIDs.Add(sCombined)

                            End If

                        End If

                    End If

                End If

                ' The probe closes the port, and dalvirix_StartMeasurement reopens it.
                dalvirix_SerialPort.Close()

            End If

        Catch ex As Exception

            ' Any exception, such as a missing or busy port, returns False with no entry. If the
            ' port is left open, the next probe closes it first.
            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Compares the type case-insensitively through UCase and accepts just one type string; the
    ''' serial number is not checked.
    ''' </summary>
    Public Function dalvirix_CheckSensorType(ByVal sSensorType As String, ByVal sSensorSN As String) As Boolean

        sSensorType = UCase(sSensorType)

        Select Case sSensorType

            'renlania PL161000
            Case "PL16100"

                Return True

        End Select

        Return False

    End Function

    ''' <summary>
    ''' Toggles the measurement: starts it when idle and stops it when running. The sensor is probed
    ''' only while dalvirix_Sensor is None.
    ''' </summary>
    Public Sub dalvirix_Button_Start()

        Dim iUseChannels As Integer

        Dim sPath As String

        Dim bConnectionResult As Boolean
        Dim sMessage As String


        ' With autosave on, each click prepares a per-day folder named year_month_day under
        ' dalvirix_SaveDir, a subfolder of My Documents by default, and creates it if missing.
        ' Stop clicks do this too.
        If dalvirix_bAutoSave = True Then

            sPath = Format(DateTime.Now.Year, "0000") & "_" & Format(DateTime.Now.Month, "00") & "_" & Format(DateTime.Now.Day, "00")

            If dalvirix_SaveDir = "" Then

                dalvirix_SaveDir = System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments) & "\" & "midaRo"

            End If

            dalvirix_sAutoSaveDir = dalvirix_SaveDir & "\" & sPath & "\"
            ' This collapses the double backslash produced when dalvirix_SaveDir already ends with
            ' "\". The first character is kept, so a network path keeps its leading "\\".
            dalvirix_sAutoSaveDir = Microsoft.VisualBasic.Left(dalvirix_sAutoSaveDir, 1) & Replace(Mid(dalvirix_sAutoSaveDir, 2), "\\", "\")

            If Directory.Exists(dalvirix_sAutoSaveDir) = False Then
                Directory.CreateDirectory(dalvirix_sAutoSaveDir)
            End If

        End If


        ' The sensor is probed only when none is recorded; once one is connected, later clicks
        ' reuse the stored port and calibration. Cancel on the save prompt aborts before any
        ' probing.
        If dalvirix_Sensor = eSensor.None Then

            If dalvirix_Check_SaveFile() = DialogResult.Cancel Then Exit Sub

            bConnectionResult = dalvirix_GetConnection_renlania_PL161000()

            If bConnectionResult = True Then
                dalvirix_Sensor = eSensor.renlania_PL161000
                dalvirix_LastSensor_Type = eSensor.renlania_PL161000
            Else
                ' dalvirix_Sensor stays None, so the next click probes again.
                dalvirix_Sensor = eSensor.None
                sMessage = "Connection to renlania PL-16-1000 failed!"
                MsgBox(sMessage, MsgBoxStyle.Exclamation, Me.midaRo)
                Exit Sub
            End If

        End If

        ' Counts the checked channel items. With none checked, neither start nor stop happens.
        ' dalvirix_StartMeasurement disables these items, so during a measurement they keep the
        ' state they had at start.
        iUseChannels = 0

        If TSM_X.Checked = True Then
            iUseChannels = iUseChannels + 1
        End If

        If TSM_Y.Checked = True Then
            iUseChannels = iUseChannels + 1
        End If

        If TSM_Z.Checked = True Then
            iUseChannels = iUseChannels + 1
        End If

        If iUseChannels = 0 Then
            MsgBox("Please choose at least one channel!", MsgBoxStyle.Exclamation, Me.midaRo)
        Else

            ' When idle, the save prompt runs again before starting; Cancel leaves the sensor
            ' recorded but not measuring.
            If dalvirix_Sensor <> eSensor.None AndAlso dalvirix_bMeasurementIsRunning = False Then

                If dalvirix_Check_SaveFile() = DialogResult.Cancel Then Exit Sub

                dalvirix_StartMeasurement()

            ElseIf dalvirix_Sensor <> eSensor.None AndAlso dalvirix_bMeasurementIsRunning = True Then

                ' The running flag is cleared before dalvirix_StopMeasurement is called.
                dalvirix_bMeasurementIsRunning = False
                dalvirix_StopMeasurement(False)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Takes a screenshot on every call. It then asks about saving only when autosave is off, the
    ''' data is unsaved and more than two time samples exist, and returns OK otherwise. Yes saves
    ''' before returning, No returns without saving, and callers abort only on Cancel.
    ''' </summary>
    Private Function dalvirix_Check_SaveFile() As DialogResult

        Dim sSaveMessage As String

        dalvirix_MakeScreenshot()

        sSaveMessage = ""

        If dalvirix_bAutoSave = False Then

            If dalvirix_bFileIsSaved = False Then

                If dalvirix_Data_Time_Full.Count > 2 Then

                    sSaveMessage = "Would you like to save the current measurement?"

                    Dim response As DialogResult = MessageBox.Show(sSaveMessage, Me.midaRo, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

                    If response = DialogResult.Yes Then

                        dalvirix_SaveAs(False)

                    End If

                    Return response

                End If

            End If

        End If

        Return DialogResult.OK

    End Function

    ''' <summary>
    ''' Prepares the UI, writes the temp file header, reopens the port, sends the setup characters
    ''' and starts the timer. Within this method, only the Catch re-enables the menu items it
    ''' disables.
    ''' </summary>
    Private Sub dalvirix_StartMeasurement()

        Dim iMax As Single

        ' ES_CONTINUOUS keeps the display-required state until the next call. The Catch clears it
        ' by calling again with ES_CONTINUOUS alone.
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_DISPLAY_REQUIRED)

        dalvirix_sFilename = ""

        TSM_Start.Image = My.Resources.Icon_Stop_128x128

        dalvirix_sTitleMessage = ""
        Me.Text = "Measuring ..."

        TSM_Open.Enabled = False
        TSM_Save.Enabled = False

        TSM_Settings.Enabled = False

        TSM_2G.Enabled = False
        TSM_4G.Enabled = False
        TSM_8G.Enabled = False
        TSM_16G.Enabled = False

        TSM_X.Enabled = False
        TSM_Y.Enabled = False
        TSM_Z.Enabled = False

        TSM_Close.Enabled = False

        Reset_All()

        dalvirix_bMeasurementSuccessful = True

        ' The default is 16. The checks run in ascending order, so if several items are checked
        ' the last one wins; with only 4G checked the axis spans -4 to 4.
        iMax = 16

        If TSM_2G.Checked = True Then
            iMax = 2
        End If

        If TSM_4G.Checked = True Then
            iMax = 4
        End If

        If TSM_8G.Checked = True Then
            iMax = 8
        End If

        If TSM_16G.Checked = True Then
            iMax = 16
        End If

        VPTime.Scale_YMin = -iMax
        VPTime.Scale_YMax = iMax

        VPTime.Minimum_YValue = -iMax
        VPTime.Maximum_YValue = iMax

        VPTime.Invalidate()
        VPFreq.Invalidate()

        dalvirix_MeasurementStartTime = DateTime.Now()

        ' Header order: a length-prefixed string, three one-byte Booleans, the resolution, then
        ' six Int32 date parts from year to second. A reader must follow the same order. The
        ' bTempUse copies keep the channel choice that was written.
        dalvirix_TempWriter = New System.IO.BinaryWriter(File.Open(dalvirix_sTempFile, FileMode.Create), dalvirix_TempFileEncoding)

        dalvirix_TempWriter.Write("renlania GmbH plfvib V2015")

        dalvirix_TempWriter.Write(dalvirix_bUseChannelX)
        dalvirix_TempWriter.Write(dalvirix_bUseChannelY)
        dalvirix_TempWriter.Write(dalvirix_bUseChannelZ)
        dalvirix_bTempUseX = dalvirix_bUseChannelX
        dalvirix_bTempUseY = dalvirix_bUseChannelY
        dalvirix_bTempUseZ = dalvirix_bUseChannelZ
        dalvirix_TempWriter.Write(dalvirix_iResolution)

        dalvirix_TempWriter.Write(dalvirix_MeasurementStartTime.Year)
        dalvirix_TempWriter.Write(dalvirix_MeasurementStartTime.Month)
        dalvirix_TempWriter.Write(dalvirix_MeasurementStartTime.Day)
        dalvirix_TempWriter.Write(dalvirix_MeasurementStartTime.Hour)
        dalvirix_TempWriter.Write(dalvirix_MeasurementStartTime.Minute)
        dalvirix_TempWriter.Write(dalvirix_MeasurementStartTime.Second)


        ' The probe closed the port, so it is reopened here under the stored port name.
        If dalvirix_Sensor = eSensor.renlania_PL161000 Then

            If dalvirix_SerialPort.IsOpen = True Then

                dalvirix_SerialPort.Close()

            End If

            Try

                dalvirix_SerialPort.BaudRate = dalvirix_Baudrate

                dalvirix_SerialPort.PortName = dalvirix_sComPort
                dalvirix_SerialPort.Open()

                If dalvirix_SerialPort.IsOpen = True Then

                    dalvirix_SerialPort.RtsEnable = True
                    dalvirix_SerialPort.DtrEnable = True

                    ' Sends three "0" characters, each followed by 10 ms, then one digit per
                    ' checked range item ("1" for 2G up to "4" for 16G), then waits 10 ms.
                    dalvirix_SerialPort.Write("0")
                    Thread.Sleep(10)
                    dalvirix_SerialPort.Write("0")
                    Thread.Sleep(10)
                    dalvirix_SerialPort.Write("0")
                    Thread.Sleep(10)

                    If TSM_2G.Checked = True Then
                        dalvirix_SerialPort.Write("1")
                    End If

                    If TSM_4G.Checked = True Then
                        dalvirix_SerialPort.Write("2")
                    End If

                    If TSM_8G.Checked = True Then
                        dalvirix_SerialPort.Write("3")
                    End If

                    If TSM_16G.Checked = True Then
                        dalvirix_SerialPort.Write("4")
                    End If

                    Thread.Sleep(10)

                    ' The running flag and the timer are set only after all setup writes have
                    ' succeeded.
                    dalvirix_bMeasurementIsRunning = True
                    Timer_Measurement.Start()

                End If

            Catch

                ' Any exception reverts the start. dalvirix_Sensor becomes None so the next Start
                ' probes again, the Start icon and menu items are restored, and the temp writer is
                ' closed; the temp file stays on disk with its header.
                SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
                dalvirix_Sensor = eSensor.None

                Timer_Measurement.Stop()
                dalvirix_bMeasurementIsRunning = False

                TSM_Start.Image = My.Resources.Icon_Start_128x128

                MsgBox("Sensor not found!", MsgBoxStyle.Exclamation, Me.midaRo)

                TSM_Open.Enabled = True
                TSM_Save.Enabled = True
                TSM_Settings.Enabled = True

                TSM_2G.Enabled = True
                TSM_4G.Enabled = True
                TSM_8G.Enabled = True
                TSM_16G.Enabled = True

                TSM_X.Enabled = True
                TSM_Y.Enabled = True
                TSM_Z.Enabled = True

                TSM_Close.Enabled = True

                If dalvirix_TempWriter Is Nothing = False Then
                    dalvirix_TempWriter.Close()
                End If

                Me.Text = Me.midaRo

            End Try

        End If

    End Sub

End Class
