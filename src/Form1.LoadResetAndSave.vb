' Starts up the form, resets it to an empty measurement and saves a measurement as a binary file,
' a temporary file or a CSV file. Form1_Load calls Reset_All to empty every sample list, reduced
' level, FFT list and cursor value. It then reads settings, sets up the time and frequency
' viewports, and builds the first plot data from those empty lists. Samples sit in parallel lists
' that share one index (time plus X, Y and Z acceleration). Both save methods walk these lists by
' index and write a channel only when it is enabled and its list is as long as the time list.
' dalvirix_SaveTempFile appends only samples not yet written, tracked by dalvirix_iLastTempSaved,
' and dalvirix_DownSample_Freq builds a chain of reduced FFT lists in which each level comes from
' the one before it.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Reset_All runs first so every list and counter is empty before anything else is set up, and
    ''' dalvirix_bIsLoading is cleared only as the very last step, after the viewports, plot data
    ''' and DPI checks are done.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Reset_All()

        ' Settings are read before the save-directory check below, so the default folder under My
        ' Documents is used only when dalvirix_SaveDir is still empty after reading them.
        Read_MySettings()

        'Set Data-Save-Directory to default directory (if not specified):
        If dalvirix_SaveDir = "" Then dalvirix_SaveDir = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\midaRo"

        'Messages reset:
        dalvirix_sMessageShownEvent = ""

        ' The window title starts without a file name, and the progress text is cleared so no old
        ' "Saving" message shows.
        Me.Text = Me.midaRo
        dalvirix_sTitleMessage = ""


        'Fadenkreuz zeichnen: 
        dalvirix_Create_Cross()

        ' The real FFT and its three work vectors are all sized by dalvirix_iFFTPreviewLength, so
        ' that value has to be final before this point and must match the length of the
        ' zero-filled preview lists.
        dalvirix_PreviewFFT_realFft = Extreme.Mathematics.CoreImplementations.Fft.Create1DRealFft(dalvirix_iFFTPreviewLength)
        dalvirix_PreviewFFT_rx = Extreme.Mathematics.Vector.Create(dalvirix_iFFTPreviewLength)
        dalvirix_PreviewFFT_ry = Extreme.Mathematics.Vector.Create(dalvirix_iFFTPreviewLength)
        dalvirix_PreviewFFT_rz = Extreme.Mathematics.Vector.Create(dalvirix_iFFTPreviewLength)


        ' Fills the preview lists to a fixed length of dalvirix_iFFTPreviewLength zeros.
        For i As Integer = 0 To dalvirix_iFFTPreviewLength - 1

            dalvirix_PreviewFFT_Frequencies.Add(0.0F)
            dalvirix_PreviewFFT_AccX.Add(0.0F)
            dalvirix_PreviewFFT_AccY.Add(0.0F)
            dalvirix_PreviewFFT_AccZ.Add(0.0F)

        Next i


        dalvirix_bIsTouchscreen = False


        ' Reset_All left dalvirix_bFileIsSaved False; setting it True here makes the empty
        ' measurement at start-up count as saved.
        dalvirix_bFileIsSaved = True

        'Temp-Datei:
        '-----------------------------------------------------------
        'Prüfen, ob Ordner existiert und Zugriff möglich ist:
        dalvirix_sTempDir = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.UserAppDataPath)
        dalvirix_sTempFile = dalvirix_sTempDir & "\midaRo_TempData.plfvib"
        ' A missing temp folder only adds a message. dalvirix_sTempFile is still set to a path
        ' inside it.
        If Not System.IO.Directory.Exists(dalvirix_sTempDir) Then
            'Zugriff verweigert...
            dalvirix_sMessageShownEvent &= "Access for the temporary directory was denied. Continuous saving is not possible." & vbNewLine
        End If


        'Linkes PL-Diagramm:
        Me.VPTime.Camera.ProjectionMode = devDept.Graphics.projectionType.Orthographic
        ' Orthographic projection, a fixed trimetric view, disabled rotation, hidden icons and
        ' action mode None keep this viewport a fixed plot surface the user cannot turn or pick
        ' in.
        Me.VPTime.SetView(devDept.Eyeshot.viewType.Trimetric)
        Me.VPTime.Rotate.Enabled = False
        Me.VPTime.ViewCubeIcon.Visible = False
        Me.VPTime.OriginSymbol.Visible = False
        Me.VPTime.CoordinateSystemIcon.Visible = False


        ' The font is rebuilt at size 12 with the same name, style and unit; AdjustToFontSize
        ' further down runs after this, so it sees the new size.
        Me.VPTime.Font = New Font(Me.VPTime.Font.Name, 12, Me.VPTime.Font.Style, Me.VPTime.Font.Unit)

        Me.VPTime.Grid.Visible = False
        Me.VPTime.ToolBar.Visible = False

        'make background of viewports white:
        Me.VPTime.Background.StyleMode = devDept.Graphics.backgroundStyleType.Plain
        ' Both gradient colours are white, so the plain background is a single white colour; it is
        ' set on Viewports(0) only.
        Me.VPTime.Viewports(0).Background.TopColor = Color.White
        Me.VPTime.Viewports(0).Background.BottomColor = Color.White


        Me.VPTime.ActionMode = devDept.Eyeshot.actionType.None
        Me.VPTime.ViewportBorder.Visible = False
        Me.VPTime.ViewportBorder.Color = Color.Black

        'Skalierung der Plot-Bereiche:
        Me.VPTime.Scale_XMin = 0
        Me.VPTime.Scale_XMax = 60
        ' The time plot's Y scale follows dalvirix_iResolution on both sides of zero.
        Me.VPTime.Scale_YMin = -dalvirix_iResolution
        Me.VPTime.Scale_YMax = dalvirix_iResolution
        Me.VPTime.Minimum_XValue = 0
        Me.VPTime.Maximum_XValue = 60
        Me.VPTime.Minimum_YValue = -16
        Me.VPTime.Maximum_YValue = 16

        'Skalierungswerte vorbelegen:
        Me.VPTime.Minimum_XValue = 0
        ' These assignments replace the X range set just above, so the time plot starts with X
        ' from 0 to 1, and Scale_XMin and Scale_XMax are copied from the new minimum and maximum.
        Me.VPTime.Maximum_XValue = 1
        Me.VPTime.Scale_XMin = Me.VPTime.Minimum_XValue
        Me.VPTime.Scale_XMax = Me.VPTime.Maximum_XValue

        ' Called only after the font and every scale value of the time viewport have been set.
        Me.VPTime.AdjustToFontSize()

        'Rechtes FFT-Diagramm:
        Me.VPFreq.Camera.ProjectionMode = devDept.Graphics.projectionType.Orthographic
        Me.VPFreq.SetView(devDept.Eyeshot.viewType.Trimetric)
        Me.VPFreq.Rotate.Enabled = False
        Me.VPFreq.ViewCubeIcon.Visible = False
        Me.VPFreq.OriginSymbol.Visible = False
        Me.VPFreq.CoordinateSystemIcon.Visible = False

        Me.VPFreq.Font = New Font(Me.VPFreq.Font.Name, 12, Me.VPFreq.Font.Style, Me.VPFreq.Font.Unit)


        Me.VPFreq.Grid.Visible = False
        Me.VPFreq.ToolBar.Visible = False

        'make background of viewports white:
        Me.VPFreq.Background.StyleMode = devDept.Graphics.backgroundStyleType.Plain
        Me.VPFreq.Viewports(0).Background.TopColor = Color.White
        Me.VPFreq.Viewports(0).Background.BottomColor = Color.White


        Me.VPFreq.ActionMode = devDept.Eyeshot.actionType.None
        Me.VPFreq.ViewportBorder.Visible = False
        Me.VPFreq.ViewportBorder.Color = Color.Black

        'Skalierung der Plot-Bereiche:
        Me.VPFreq.Scale_XMin = 0
        ' The frequency plot's X scale runs from 0 to dalvirix_iFrequencyRange and its Y scale
        ' from 0 to 1.
        Me.VPFreq.Scale_XMax = dalvirix_iFrequencyRange
        Me.VPFreq.Scale_YMin = 0
        Me.VPFreq.Scale_YMax = 1
        Me.VPFreq.Minimum_XValue = 0
        Me.VPFreq.Maximum_XValue = 500
        Me.VPFreq.Minimum_YValue = 0
        Me.VPFreq.Maximum_YValue = 1


        ' As for the time viewport, this comes after the font and scale values are set.
        Me.VPFreq.AdjustToFontSize()


        Me.vib_SetMenuCheckState()

        ' Time downsampling, the FFT and both VBO builds run here on the lists Reset_All has just
        ' emptied, so both plots start from an empty measurement.
        dalvirix_DownSample_Time()

        'Fourier-Transformation durchführen:
        dalvirix_Do_FFT()


        dalvirix_CreateVBO_Time()

        'Vertex-Array für Fourier-Daten erstellen:
        dalvirix_CreateVBO_Freq(False)


        TSM_Start.Enabled = True
        TSM_Save.Enabled = True


        ' The measurement timer stays off when loading ends.
        Me.Timer_Measurement.Enabled = False

        'Prüfen, ob das Dezimaltrennzeichen ein Punkt ist:
        Dim dDecimalTest As Decimal = 1.11D
        ' The separator is found from the current culture: 1.11D.ToString() gives "1.11" or
        ' "1,11", and Mid(…, 2, 1) takes the second character, so "," leaves
        ' dalvirix_bDecimalIsPoint False. dalvirix_SaveCSV relies on this flag.
        dalvirix_bDecimalIsPoint = False
        Dim sTMPDecimal As String = dDecimalTest.ToString()
        sTMPDecimal = Mid(sTMPDecimal, 2, 1)
        If sTMPDecimal = "." Then
            dalvirix_bDecimalIsPoint = True
        End If


        'Skalierungsfaktor ermitteln:
        Using g As Graphics = Me.CreateGraphics()

            ' The margin grows in steps of 12 with DPI and is rounded down to an even number. At
            ' 96 DPI, 96/125 = 0.768 rounds up to 1, giving 12. At 144 DPI, 1.152 rounds up to 2,
            ' giving 24.
            ter_WindowMargin = (CInt(Math.Ceiling(g.DpiX / 125) * 12) \ 2) * 2

            If ter_WindowMargin < 12 Then ter_WindowMargin = 12

            ' When the DPI differs from the stored value, the saved settings-window position is
            ' marked invalid so it is not reused at a different scale.
            If (g.DpiX <> ter_dDPISetting) Then
                ter_dDPISetting = g.DpiX
                ter_Position_FormSettings.IsValid = False
            End If

        End Using
        ' A stored position whose top-left corner lies outside the primary screen's bounds is also
        ' marked invalid.
        If Not My.Computer.Screen.Bounds.Contains(New Point(ter_Position_FormSettings.Left, ter_Position_FormSettings.Top)) Then
            ter_Position_FormSettings.IsValid = False
        End If

        dalvirix_bIsLoading = False

    End Sub


    ''' <summary>
    ''' Returns the form to an empty measurement: counters and file name, every sample and FFT list
    ''' at every reduced level, the cursor values on both viewports, and the preview lists, which
    ''' are refilled with zeros. It leaves dalvirix_bFileIsSaved False, so a caller that wants the
    ''' empty state to count as saved must set it afterwards, as Form1_Load does.
    ''' </summary>
    Public Sub Reset_All()

        dalvirix_iLastValidMeasurement = 0
        dalvirix_iLastBinaryDataCount = 0
        dalvirix_iNumberOfTicksWithoutData = 0

        dalvirix_sFilename = ""
        dalvirix_dAdditionalTime = 0.0
        dalvirix_iLastSecond = 0
        dalvirix_dAdditionalTime = 0.0
        dalvirix_iLastSecond = 0

        dalvirix_DelayTimeCount = 0
        ' -1 means no sample is in the temp file yet, so the next dalvirix_SaveTempFile starts at
        ' index 0.
        dalvirix_iLastTempSaved = -1

        ' Only the flag is set here; this method opens no file.
        dalvirix_bOpenTempFile = True


        dalvirix_bFileIsSaved = False


        'Arrays leeren:
        dalvirix_lBinaryData.Clear()


        ' ReDim (0) leaves each VBO array with a single element, not an empty array.
        ReDim VBO_Time_Time(0)
        ReDim VBO_Time_AccX(0)
        ReDim VBO_Time_AccY(0)
        ReDim VBO_Time_AccZ(0)

        ReDim VBO_FFT_Freq(0)
        ReDim VBO_FFT_AccX(0)
        ReDim VBO_FFT_AccY(0)
        ReDim VBO_FFT_AccZ(0)

        ' The _Full lists hold every sample and the _1_N lists hold the reduced levels; all are
        ' emptied so no level keeps points from the previous measurement.
        dalvirix_Data_Time_Full.Clear()
        dalvirix_Data_AccX_Full.Clear()
        dalvirix_Data_AccY_Full.Clear()
        dalvirix_Data_AccZ_Full.Clear()

        dalvirix_Data_Time_1_4.Clear()
        dalvirix_Data_AccX_1_4.Clear()
        dalvirix_Data_AccY_1_4.Clear()
        dalvirix_Data_AccZ_1_4.Clear()

        dalvirix_Data_Time_1_8.Clear()
        dalvirix_Data_AccX_1_8.Clear()
        dalvirix_Data_AccY_1_8.Clear()
        dalvirix_Data_AccZ_1_8.Clear()

        dalvirix_Data_Time_1_16.Clear()
        dalvirix_Data_AccX_1_16.Clear()
        dalvirix_Data_AccY_1_16.Clear()
        dalvirix_Data_AccZ_1_16.Clear()

        dalvirix_Data_Time_1_32.Clear()
        dalvirix_Data_AccX_1_32.Clear()
        dalvirix_Data_AccY_1_32.Clear()
        dalvirix_Data_AccZ_1_32.Clear()

        dalvirix_Data_Time_1_64.Clear()
        dalvirix_Data_AccX_1_64.Clear()
        dalvirix_Data_AccY_1_64.Clear()
        dalvirix_Data_AccZ_1_64.Clear()

        dalvirix_Data_Time_1_128.Clear()
        dalvirix_Data_AccX_1_128.Clear()
        dalvirix_Data_AccY_1_128.Clear()
        dalvirix_Data_AccZ_1_128.Clear()

        dalvirix_Data_Time_1_256.Clear()
        dalvirix_Data_AccX_1_256.Clear()
        dalvirix_Data_AccY_1_256.Clear()
        dalvirix_Data_AccZ_1_256.Clear()

        dalvirix_Data_Time_1_512.Clear()
        dalvirix_Data_AccX_1_512.Clear()
        dalvirix_Data_AccY_1_512.Clear()
        dalvirix_Data_AccZ_1_512.Clear()

        dalvirix_Data_Time_1_1024.Clear()
        dalvirix_Data_AccX_1_1024.Clear()
        dalvirix_Data_AccY_1_1024.Clear()
        dalvirix_Data_AccZ_1_1024.Clear()

        dalvirix_Data_Time_1_2048.Clear()
        dalvirix_Data_AccX_1_2048.Clear()
        dalvirix_Data_AccY_1_2048.Clear()
        dalvirix_Data_AccZ_1_2048.Clear()

        dalvirix_Data_Time_1_4096.Clear()
        dalvirix_Data_AccX_1_4096.Clear()
        dalvirix_Data_AccY_1_4096.Clear()
        dalvirix_Data_AccZ_1_4096.Clear()

        'Arrays leeren:
        dalvirix_FFT_Frequencies_Full.Clear()

        ' The FFT lists have the same set of levels as the time data and are emptied the same way.
        dalvirix_FFT_AccX_Full.Clear()
        dalvirix_FFT_AccY_Full.Clear()
        dalvirix_FFT_AccZ_Full.Clear()

        dalvirix_FFT_Frequencies_1_4.Clear()

        dalvirix_FFT_AccX_1_4.Clear()
        dalvirix_FFT_AccY_1_4.Clear()
        dalvirix_FFT_AccZ_1_4.Clear()

        dalvirix_FFT_Frequencies_1_8.Clear()

        dalvirix_FFT_AccX_1_8.Clear()
        dalvirix_FFT_AccY_1_8.Clear()
        dalvirix_FFT_AccZ_1_8.Clear()

        dalvirix_FFT_Frequencies_1_16.Clear()

        dalvirix_FFT_AccX_1_16.Clear()
        dalvirix_FFT_AccY_1_16.Clear()
        dalvirix_FFT_AccZ_1_16.Clear()

        dalvirix_FFT_Frequencies_1_32.Clear()

        dalvirix_FFT_AccX_1_32.Clear()
        dalvirix_FFT_AccY_1_32.Clear()
        dalvirix_FFT_AccZ_1_32.Clear()

        dalvirix_FFT_Frequencies_1_64.Clear()

        dalvirix_FFT_AccX_1_64.Clear()
        dalvirix_FFT_AccY_1_64.Clear()
        dalvirix_FFT_AccZ_1_64.Clear()

        dalvirix_FFT_Frequencies_1_128.Clear()

        dalvirix_FFT_AccX_1_128.Clear()
        dalvirix_FFT_AccY_1_128.Clear()
        dalvirix_FFT_AccZ_1_128.Clear()

        dalvirix_FFT_Frequencies_1_256.Clear()

        dalvirix_FFT_AccX_1_256.Clear()
        dalvirix_FFT_AccY_1_256.Clear()
        dalvirix_FFT_AccZ_1_256.Clear()

        dalvirix_FFT_Frequencies_1_512.Clear()

        dalvirix_FFT_AccX_1_512.Clear()
        dalvirix_FFT_AccY_1_512.Clear()
        dalvirix_FFT_AccZ_1_512.Clear()

        dalvirix_FFT_Frequencies_1_1024.Clear()

        dalvirix_FFT_AccX_1_1024.Clear()
        dalvirix_FFT_AccY_1_1024.Clear()
        dalvirix_FFT_AccZ_1_1024.Clear()

        dalvirix_FFT_Frequencies_1_2048.Clear()

        dalvirix_FFT_AccX_1_2048.Clear()
        dalvirix_FFT_AccY_1_2048.Clear()
        dalvirix_FFT_AccZ_1_2048.Clear()

        dalvirix_FFT_Frequencies_1_4096.Clear()

        dalvirix_FFT_AccX_1_4096.Clear()
        dalvirix_FFT_AccY_1_4096.Clear()
        dalvirix_FFT_AccZ_1_4096.Clear()

        ' The time viewport keeps two cursor crosses and the frequency viewport one; their hover
        ' flags and stored positions go back to zero.
        VPTime.dalvirix_bMouseOverCross1 = False
        VPTime.dalvirix_bMouseOverCross2 = False
        VPTime.dalvirix_iMouseOverCross_X = 0
        VPTime.dalvirix_iMouseOverCross_Y = 0
        VPTime.dalvirix_dCross1_Time = 0.0
        VPTime.dalvirix_dCross1_Acc = 0.0
        VPTime.dalvirix_dCross2_Time = 0.0
        VPTime.dalvirix_dCross2_Acc = 0.0

        VPFreq.dalvirix_bMouseOverCross1 = False
        VPFreq.dalvirix_iMouseOverCross_X = 0
        VPFreq.dalvirix_iMouseOverCross_Y = 0
        VPFreq.dalvirix_dCross1_Freq = 0.0
        VPFreq.dalvirix_dCross1_Acc = 0.0

        'Clear Summen-Arrays:
        dalvirix_SumFFT_Frequencies.Clear()
        ' The summed FFT lists are emptied together with their frequency list, so they stay the
        ' same length.
        dalvirix_SumFFT_AccX.Clear()
        dalvirix_SumFFT_AccY.Clear()
        dalvirix_SumFFT_AccZ.Clear()

        dalvirix_PreviewFFT_Frequencies.Clear()
        dalvirix_PreviewFFT_AccX.Clear()
        dalvirix_PreviewFFT_AccY.Clear()
        dalvirix_PreviewFFT_AccZ.Clear()

        ' After clearing, the preview lists are refilled with dalvirix_iFFTPreviewLength zeros, so
        ' they keep the preview FFT length instead of being empty.
        For i As Integer = 0 To dalvirix_iFFTPreviewLength - 1

            dalvirix_PreviewFFT_Frequencies.Add(0.0F)
            dalvirix_PreviewFFT_AccX.Add(0.0F)
            dalvirix_PreviewFFT_AccY.Add(0.0F)
            dalvirix_PreviewFFT_AccZ.Add(0.0F)

        Next i

        ' The rolling values and filtering-time state start from zero and False for the next
        ' measurement.
        dalvirix_dOCrollingX = 0.0
        dalvirix_dOCrollingY = 0.0
        dalvirix_dOCrollingZ = 0.0
        dalvirix_dOCFilteringTime = 0.0
        dalvirix_bOCFilteringTimeReached = False
        dalvirix_dOCFilteringStartTime = 0.0

        ' A full collection runs after the lists are cleared so memory from a large previous
        ' measurement is released at once. WaitForPendingFinalizers blocks until pending
        ' finalizers have run.
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub


    ''' <summary>
    ''' Writes the measurement to a binary file in this order: a fixed header string, three channel
    ''' flags, the resolution, six start-time fields, then one record per sample. A reader must use
    ''' the stored flags to know which values follow each time value. On success the file name goes
    ''' into the title, the temp file is deleted and dalvirix_bFileIsSaved becomes True.
    ''' </summary>
    Public Sub dalvirix_SaveFile(ByVal sFilename As String)

        Dim sMessage As String = ""
        Dim iCountPercent As Integer = 0

        If sFilename = "" Then
            MsgBox("Please specify a valid file name!", MsgBoxStyle.Exclamation, Me.midaRo)
            Exit Sub
        End If

        If Not dalvirix_bUseChannelX AndAlso Not dalvirix_bUseChannelY AndAlso Not dalvirix_bUseChannelZ Then
            sMessage = "Please specify at least one channel!"
            MsgBox(sMessage, MsgBoxStyle.Exclamation, Me.midaRo)
            Exit Sub
        End If

        ' With fewer than two samples the method returns with no message, unlike the CSV export.
        If dalvirix_Data_Time_Full.Count < 2 Then
            Exit Sub
        End If

        Dim bX, bY, bZ As Boolean

        ' A channel is written only if it is enabled and its list is exactly as long as the time
        ' list. For example, with X enabled, 1000 time values and 999 X values, bX is False and X
        ' is left out of both the header and the records.
        If dalvirix_Data_AccX_Full.Count = dalvirix_Data_Time_Full.Count AndAlso dalvirix_bUseChannelX Then
            bX = True
        Else
            bX = False
        End If

        If dalvirix_Data_AccY_Full.Count = dalvirix_Data_Time_Full.Count AndAlso dalvirix_bUseChannelY Then
            bY = True
        Else
            bY = False
        End If

        If dalvirix_Data_AccZ_Full.Count = dalvirix_Data_Time_Full.Count AndAlso dalvirix_bUseChannelZ Then
            bZ = True
        Else
            bZ = False
        End If

        'BinaryWriter anlegen:
        Using dalvirix_Writer As System.IO.BinaryWriter = New System.IO.BinaryWriter(System.IO.File.Open(sFilename, System.IO.FileMode.Create), System.Text.Encoding.Unicode)

            'Versionsnummer hinzufügen:
            dalvirix_Writer.Write("renlania GmbH plfvib V2015")

            ' The writer uses Encoding.Unicode, so the header string before these flags is stored
            ' length-prefixed in UTF-16. FileMode.Create has already replaced any existing file.
            dalvirix_Writer.Write(bX)
            dalvirix_Writer.Write(bY)
            dalvirix_Writer.Write(bZ)

            ' The start time is stored as six separate fields from year down to second, with no
            ' fraction of a second.
            dalvirix_Writer.Write(dalvirix_iResolution)

            dalvirix_Writer.Write(dalvirix_MeasurementStartTime.Year)
            dalvirix_Writer.Write(dalvirix_MeasurementStartTime.Month)
            dalvirix_Writer.Write(dalvirix_MeasurementStartTime.Day)
            dalvirix_Writer.Write(dalvirix_MeasurementStartTime.Hour)
            dalvirix_Writer.Write(dalvirix_MeasurementStartTime.Minute)
            dalvirix_Writer.Write(dalvirix_MeasurementStartTime.Second)

            Dim iMax As Integer = dalvirix_Data_Time_Full.Count

            ' Each record is the time value followed by X, Y and Z in that order, each only when
            ' its flag is set, so records have no separators and their length depends on the
            ' flags.
            For i As Integer = 0 To (dalvirix_Data_Time_Full.Count - 1)

                dalvirix_Writer.Write(dalvirix_Data_Time_Full(i))
                If bX Then dalvirix_Writer.Write(dalvirix_Data_AccX_Full(i))
                If bY Then dalvirix_Writer.Write(dalvirix_Data_AccY_Full(i))
                If bZ Then dalvirix_Writer.Write(dalvirix_Data_AccZ_Full(i))


                ' dalvirix_iNumberOfValuesBeforeRefreshGUI must not be zero, or Mod throws. The
                ' title is refreshed only when the whole percentage changes. With 200000 samples,
                ' i = 2000 gives 1%.
                If i Mod dalvirix_iNumberOfValuesBeforeRefreshGUI = 0 Then

                    If (CInt(((i / iMax) * 100))) <> iCountPercent Then

                        iCountPercent = (CInt(((i / iMax) * 100)))
                        dalvirix_sTitleMessage = CInt(((i / dalvirix_Data_Time_Full.Count) * 100)) & "% - Saving ..."

                        RefreshTitle(dalvirix_sTitleMessage)

                    End If

                End If

            Next i

            ' The file name is stored only after every record has been written; if a write throws,
            ' the Using block disposes the writer and nothing after it runs.
            dalvirix_sFilename = sFilename

        End Using

        'Temp-Datei löschen, nachdem die echte Datei gespeichert wurde:
        If System.IO.File.Exists(dalvirix_sTempFile) Then

            ' Delete errors are swallowed, so the save still counts as done even if the temp file
            ' stays on disk.
            Try

                System.IO.File.Delete(dalvirix_sTempFile)

            Catch ex As Exception

            End Try

        End If

        ' dalvirix_SaveFile is the only method in this file that marks the measurement as saved.
        dalvirix_bFileIsSaved = True

        'Changing title to remove asterisk (*):
        Me.Text = Me.midaRo & " - " & dalvirix_sFilename

        dalvirix_sTitleMessage = ""


    End Sub

    ''' <summary>
    ''' Appends samples not yet written to dalvirix_TempWriter, which must already be open. Columns
    ''' follow dalvirix_bTempUseX/Y/Z rather than the save-time checks, so these flags must not
    ''' change while one temp file is being written. With 10 samples and dalvirix_iLastTempSaved =
    ''' -1, indices 0 to 9 are written and the value becomes 9. The next call with 15 samples writes
    ''' 10 to 14.
    ''' </summary>
    Public Sub dalvirix_SaveTempFile()


        If dalvirix_Data_Time_Full.Count = 0 Then Exit Sub

        ' dalvirix_iLastTempSaved is the index of the last sample already in the temp file. At -1
        ' after Reset_All the first call starts at index 0. With no new samples it returns here.
        If (dalvirix_iLastTempSaved + 1 > dalvirix_Data_Time_Full.Count - 1) Then Exit Sub


        For i As Integer = (dalvirix_iLastTempSaved + 1) To (dalvirix_Data_Time_Full.Count - 1)

            dalvirix_TempWriter.Write(dalvirix_Data_Time_Full(i))
            If dalvirix_bTempUseX Then dalvirix_TempWriter.Write(dalvirix_Data_AccX_Full(i))
            If dalvirix_bTempUseY Then dalvirix_TempWriter.Write(dalvirix_Data_AccY_Full(i))
            If dalvirix_bTempUseZ Then dalvirix_TempWriter.Write(dalvirix_Data_AccZ_Full(i))

            ' The index is updated after each record, so if a write throws partway through, the
            ' next call resumes after the last record that was written.
            dalvirix_iLastTempSaved = i

        Next i

    End Sub

    ''' <summary>
    ''' Exports the enabled channels as a semicolon-separated text file with a header row, one line
    ''' per sample and decimal separators matching the current culture. It checks its input in the
    ''' same way as dalvirix_SaveFile, but also warns when there is no data.
    ''' </summary>
    Public Sub dalvirix_SaveCSV(ByVal sFilename As String)

        Dim bX, bY, bZ As Boolean
        Dim sMessage As String = ""

        If sFilename = "" Then
            sMessage = "Please specify a valid file name!"
            MsgBox(sMessage, MsgBoxStyle.Exclamation, Me.midaRo)
            Exit Sub
        End If

        If Not dalvirix_bUseChannelX AndAlso Not dalvirix_bUseChannelY AndAlso Not dalvirix_bUseChannelZ Then
            sMessage = "Please specify at least one channel!"
            MsgBox(sMessage, MsgBoxStyle.Exclamation, Me.midaRo)
            Exit Sub
        End If

        If dalvirix_Data_Time_Full.Count < 2 Then
            sMessage = "There is no data that could be saved!"
            MsgBox(sMessage, MsgBoxStyle.Exclamation, Me.midaRo)
            Exit Sub
        End If

        Dim sEntry As String = ""
        Dim iCountPercent As Integer = 0
        ' Append is False, so an existing file is overwritten; the file is created before the
        ' channel flags are worked out.
        Using dalvirix_StreamWriter As System.IO.StreamWriter = New System.IO.StreamWriter(sFilename, False, System.Text.Encoding.UTF8)


            If dalvirix_Data_AccX_Full.Count = dalvirix_Data_Time_Full.Count AndAlso dalvirix_bUseChannelX Then
                bX = True
            Else
                bX = False
            End If

            If dalvirix_Data_AccY_Full.Count = dalvirix_Data_Time_Full.Count AndAlso dalvirix_bUseChannelY Then
                bY = True
            Else
                bY = False
            End If

            If dalvirix_Data_AccZ_Full.Count = dalvirix_Data_Time_Full.Count AndAlso dalvirix_bUseChannelZ Then
                bZ = True
            Else
                bZ = False
            End If

            ' Semicolons separate the columns, so commas used as decimal separators never split a
            ' field.
            sEntry = "Time [s]"

            If bX Then sEntry &= ";Acceleration X [g]"
            If bY Then sEntry &= ";Acceleration Y [g]"
            If bZ Then sEntry &= ";Acceleration Z [g]"

            dalvirix_StreamWriter.WriteLine(sEntry)

            Dim iMax As Integer = dalvirix_Data_Time_Full.Count

            For i As Integer = 0 To (dalvirix_Data_Time_Full.Count - 1)

                ' The time value is turned into text implicitly, using the current culture, and
                ' each channel value is added after a semicolon.
                sEntry = dalvirix_Data_Time_Full(i)

                If bX Then sEntry &= (";" & dalvirix_Data_AccX_Full(i))
                If bY Then sEntry &= (";" & dalvirix_Data_AccY_Full(i))
                If bZ Then sEntry &= (";" & dalvirix_Data_AccZ_Full(i))

                'Dezimaltrennzeichen überprüfen:
                If dalvirix_bDecimalIsPoint = False Then
                    ' Both branches force the culture's separator on the whole line. With a comma
                    ' culture a row reads "0,5;0,012"; with a point culture any comma becomes a
                    ' point, as in "0.5;0.012".
                    sEntry = Replace(sEntry, ".", ",")

                Else
                    sEntry = Replace(sEntry, ",", ".")

                End If

                dalvirix_StreamWriter.WriteLine(sEntry)

                ' Progress uses the same rule as the binary save: the title is refreshed only at
                ' multiples of dalvirix_iNumberOfValuesBeforeRefreshGUI and only when the whole
                ' percentage changes.
                If i Mod dalvirix_iNumberOfValuesBeforeRefreshGUI = 0 Then

                    If (CInt(((i / iMax) * 100))) <> iCountPercent Then

                        iCountPercent = (CInt(((i / iMax) * 100)))
                        dalvirix_sTitleMessage = CInt(((i / dalvirix_Data_Time_Full.Count) * 100)) & "% - Saving ..."

                        RefreshTitle(dalvirix_sTitleMessage)

                    End If

                End If

            Next i

            ' CSV export does not set dalvirix_bFileIsSaved or dalvirix_sFilename. Only the binary
            ' save marks the measurement as saved.
            Me.Text = Me.midaRo
            ' The progress text is cleared once every line is written, and the title goes back to
            ' the plain form name.
            dalvirix_sTitleMessage = ""

        End Using

    End Sub

    ''' <summary>
    ''' Builds the reduced FFT levels in a chain: Full feeds 1_4, 1_4 feeds 1_8, and so on up to
    ''' 1_4096. Each step keeps at most half the entries of its source, so the calls must run in
    ''' this order. Each level is rebuilt from the newly made previous level.
    ''' </summary>
    Public Sub dalvirix_DownSample_Freq()

        ' With 1024 or fewer frequency entries the method returns at once and leaves every reduced
        ' list as it was.
        If dalvirix_FFT_Frequencies_Full.Count <= 1024 Then
            Exit Sub
        End If

        Downsample_Step4(dalvirix_FFT_Frequencies_Full, dalvirix_FFT_AccX_Full, dalvirix_FFT_AccY_Full, dalvirix_FFT_AccZ_Full, dalvirix_FFT_Frequencies_1_4, dalvirix_FFT_AccX_1_4, dalvirix_FFT_AccY_1_4, dalvirix_FFT_AccZ_1_4)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_4, dalvirix_FFT_AccX_1_4, dalvirix_FFT_AccY_1_4, dalvirix_FFT_AccZ_1_4, dalvirix_FFT_Frequencies_1_8, dalvirix_FFT_AccX_1_8, dalvirix_FFT_AccY_1_8, dalvirix_FFT_AccZ_1_8)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_8, dalvirix_FFT_AccX_1_8, dalvirix_FFT_AccY_1_8, dalvirix_FFT_AccZ_1_8, dalvirix_FFT_Frequencies_1_16, dalvirix_FFT_AccX_1_16, dalvirix_FFT_AccY_1_16, dalvirix_FFT_AccZ_1_16)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_16, dalvirix_FFT_AccX_1_16, dalvirix_FFT_AccY_1_16, dalvirix_FFT_AccZ_1_16, dalvirix_FFT_Frequencies_1_32, dalvirix_FFT_AccX_1_32, dalvirix_FFT_AccY_1_32, dalvirix_FFT_AccZ_1_32)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_32, dalvirix_FFT_AccX_1_32, dalvirix_FFT_AccY_1_32, dalvirix_FFT_AccZ_1_32, dalvirix_FFT_Frequencies_1_64, dalvirix_FFT_AccX_1_64, dalvirix_FFT_AccY_1_64, dalvirix_FFT_AccZ_1_64)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_64, dalvirix_FFT_AccX_1_64, dalvirix_FFT_AccY_1_64, dalvirix_FFT_AccZ_1_64, dalvirix_FFT_Frequencies_1_128, dalvirix_FFT_AccX_1_128, dalvirix_FFT_AccY_1_128, dalvirix_FFT_AccZ_1_128)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_128, dalvirix_FFT_AccX_1_128, dalvirix_FFT_AccY_1_128, dalvirix_FFT_AccZ_1_128, dalvirix_FFT_Frequencies_1_256, dalvirix_FFT_AccX_1_256, dalvirix_FFT_AccY_1_256, dalvirix_FFT_AccZ_1_256)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_256, dalvirix_FFT_AccX_1_256, dalvirix_FFT_AccY_1_256, dalvirix_FFT_AccZ_1_256, dalvirix_FFT_Frequencies_1_512, dalvirix_FFT_AccX_1_512, dalvirix_FFT_AccY_1_512, dalvirix_FFT_AccZ_1_512)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_512, dalvirix_FFT_AccX_1_512, dalvirix_FFT_AccY_1_512, dalvirix_FFT_AccZ_1_512, dalvirix_FFT_Frequencies_1_1024, dalvirix_FFT_AccX_1_1024, dalvirix_FFT_AccY_1_1024, dalvirix_FFT_AccZ_1_1024)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_1024, dalvirix_FFT_AccX_1_1024, dalvirix_FFT_AccY_1_1024, dalvirix_FFT_AccZ_1_1024, dalvirix_FFT_Frequencies_1_2048, dalvirix_FFT_AccX_1_2048, dalvirix_FFT_AccY_1_2048, dalvirix_FFT_AccZ_1_2048)
        Downsample_Step4(dalvirix_FFT_Frequencies_1_2048, dalvirix_FFT_AccX_1_2048, dalvirix_FFT_AccY_1_2048, dalvirix_FFT_AccZ_1_2048, dalvirix_FFT_Frequencies_1_4096, dalvirix_FFT_AccX_1_4096, dalvirix_FFT_AccY_1_4096, dalvirix_FFT_AccZ_1_4096)

    End Sub

    ''' <summary>
    ''' Fills the four destination lists from the four source lists in groups of 4. For the first
    ''' list, the first and last entry of each group are kept; the other three lists are passed to
    ''' Create_DownsampleData_Step4. The destinations are cleared first, so each call replaces its
    ''' level completely.
    ''' </summary>
    Public Sub Downsample_Step4(ByVal arrtime_source As List(Of Single), ByVal arr1_source As List(Of Single), ByVal arr2_source As List(Of Single), ByVal arr3_source As List(Of Single), ByVal arrtime_dest As List(Of Single), ByVal arr1_dest As List(Of Single), ByVal arr2_dest As List(Of Single), ByVal arr3_dest As List(Of Single))

        Dim alStepThis As Integer = 4

        arrtime_dest.Clear()
        arr1_dest.Clear()
        arr2_dest.Clear()
        arr3_dest.Clear()

        ' Capacity is set to half the source count plus 2, enough for the at most two entries kept
        ' per four; with 10 source entries it is 7.
        arrtime_dest.Capacity = (arrtime_source.Count \ 2) + 2
        arr1_dest.Capacity = arrtime_dest.Capacity
        arr2_dest.Capacity = arrtime_dest.Capacity
        arr3_dest.Capacity = arrtime_dest.Capacity

        ' i runs 0, 4, 8, … while i ≤ Count − 5. With 10 entries the groups start at 0 and 4, so
        ' indices 0, 3, 4 and 7 are kept and entries 8 and 9 are left out.
        For i As Integer = 0 To arrtime_source.Count - alStepThis - 1 Step alStepThis

            arrtime_dest.Add(arrtime_source(i))
            arrtime_dest.Add(arrtime_source(i + (alStepThis - 1)))

        Next i

        ' A value list with fewer than 4 entries is skipped and its destination stays empty after
        ' the Clear above; with fewer than 4 time entries the loop also does not run.
        If arr1_source.Count >= alStepThis Then
            Create_DownsampleData_Step4(arr1_source, arr1_dest)
        End If

        If arr2_source.Count >= alStepThis Then
            Create_DownsampleData_Step4(arr2_source, arr2_dest)
        End If

        If arr3_source.Count >= alStepThis Then
            Create_DownsampleData_Step4(arr3_source, arr3_dest)
        End If

    End Sub

End Class
