' Drives the frequency view VPFreq: it computes a live spectrum preview from the newest
' acceleration samples and handles mouse and touch input for moving its cross, panning, zooming
' and resetting its scales. It also closes the form, auto-saves, takes screenshots and looks for
' the sensor. The gesture handlers share state kept on VPFreq. MT_iPrimary_ID and MT_iSecondary_ID
' are -1 while no pointer or finger is active, the MT_bIs*Zoom flags hold the orientation chosen
' when the second pointer arrives, and dalvirix_bMouseOverCross1 sends input to the cross instead
' of the scale. Every input handler returns at once while dalvirix_bMeasurementIsRunning is set,
' and after the first touch dalvirix_bIsTouchscreen turns the mouse handlers off. After a scale
' change the handlers call dalvirix_CreateVBO_Freq before Invalidate, so the repaint uses the new
' scale.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports devDept.Eyeshot
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities
Imports System.Management
Imports devDept.Eyeshot.Translators


'midaRo-----------------------------------------------------------------------------------------------
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region "Zeitrichtige Vorschau einer FFT"
    ''' <summary>
    ''' Builds the spectrum from the newest dalvirix_iFFTPreviewLength samples of the three
    ''' acceleration lists. It keeps only the bins from about 1 Hz up to VPFreq.Maximum_XValue,
    ''' scales all three axes to one shared 0..1 range and hands them with their frequencies to
    ''' dalvirix_Create_VBO_FFT. The preallocated dalvirix_PreviewFFT_* buffers and transform are
    ''' reused on every call, so they must hold a full window of input and enough slots for the kept
    ''' bins.
    ''' </summary>
    Public Sub dalvirix_Preview_FFT()
        If VPFreq.Visible = False Then Exit Sub
        ' One sample more than the window is needed, so that the time value at Count-1-N exists;
        ' with N = 1024 at least 1026 time values must be present.
        If dalvirix_Data_Time_Full.Count - 1 <= dalvirix_iFFTPreviewLength Then Exit Sub ' Die Anzahl der Werte muss größer sein als die FFT-Breite

        ' The sample rate is N divided by the time spanned by the last N intervals. For example, N
        ' = 1024 and a span of 1.0 s give 1024 samples per second. A zero span makes the rate
        ' infinite.
        Dim dTimeInterval As Double = 1 / ((dalvirix_Data_Time_Full.Last - dalvirix_Data_Time_Full(dalvirix_Data_Time_Full.Count - 1 - dalvirix_iFFTPreviewLength)) / dalvirix_iFFTPreviewLength) ' Zeitintervall der Messdaten
        Dim iFreqIndexMin As Integer
        Dim iFreqIndexMax As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer

        Dim fftOutputX As Extreme.Mathematics.ComplexVector
        Dim fftOutputY As Extreme.Mathematics.ComplexVector
        Dim fftOutputZ As Extreme.Mathematics.ComplexVector
        Dim fftValue As Single

        Dim previewFFTFrequency As Double = 0.0
        Dim previewFFTFrequencyIndex As Integer ' Startindex

        Dim previewFFTMax As Single = Single.MinValue ' Frequenzmaximum für die X-, Y- und Z-Achse

        ' The bin width is the sample rate over the window length. With 1024 samples per second
        ' and N = 1024 each bin is 1 Hz wide; with N = 4096 it is 0.25 Hz.
        previewFFTFrequency = dTimeInterval / dalvirix_iFFTPreviewLength
        ' Dividing 1 Hz by the bin width gives the index of the 1 Hz bin, so the DC bin and
        ' everything below about 1 Hz is skipped: the start index is 1 for 1 Hz bins and 4 for
        ' 0.25 Hz bins. Both bounds are clamped to N\2-1, the last bin below the Nyquist bin.
        iFreqIndexMin = CInt(1.0 / previewFFTFrequency)
        If iFreqIndexMin < 0 Then iFreqIndexMin = 0
        If iFreqIndexMin > dalvirix_iFFTPreviewLength \ 2 - 1 Then iFreqIndexMin = dalvirix_iFFTPreviewLength \ 2 - 1
        ' The upper bound comes from the axis maximum. For example, Maximum_XValue 400 with 1 Hz
        ' bins gives index 400, which is clamped to 255 when N = 512.
        iFreqIndexMax = CInt(VPFreq.Maximum_XValue / previewFFTFrequency)
        If iFreqIndexMax < 0 Then iFreqIndexMax = 0
        If iFreqIndexMax > dalvirix_iFFTPreviewLength \ 2 - 1 Then iFreqIndexMax = dalvirix_iFFTPreviewLength \ 2 - 1
        ' This is the difference of the two bounds, for example 399 for bins 1 to 400.
        dalvirix_iPreviewFFT_NumberOfLines = iFreqIndexMax - iFreqIndexMin ' Anzahl an Frequenzwerten, die angezeigt werden sollen

        ' Berechne die Frequenzen
        For i = iFreqIndexMin To iFreqIndexMax
            ' Slots start at 0, so slot 0 holds the lowest kept bin, not 0 Hz.
            dalvirix_PreviewFFT_Frequencies(i - iFreqIndexMin) = CSng(i * previewFFTFrequency)
        Next

        ' This is the start of the window of the last N samples. Each axis list is read from this
        ' same position, so the axis lists are expected to line up with dalvirix_Data_Time_Full.
        previewFFTFrequencyIndex = dalvirix_Data_Time_Full.Count - dalvirix_iFFTPreviewLength

        ' An axis with fewer than N samples is skipped and keeps whatever its preview array held
        ' before; the normalisation below uses the same test.
        If dalvirix_Data_AccX_Full.Count >= dalvirix_iFFTPreviewLength Then
            For j = 0 To dalvirix_iFFTPreviewLength - 1
                dalvirix_PreviewFFT_rx(j) = dalvirix_Data_AccX_Full(previewFFTFrequencyIndex + j)
            Next
            fftOutputX = dalvirix_PreviewFFT_realFft.ForwardTransform(dalvirix_PreviewFFT_rx)
            For k = iFreqIndexMin To iFreqIndexMax
                ' The magnitude is the complex modulus, so Re 3 and Im 4 give 5. previewFFTMax
                ' collects the largest magnitude over all three axes.
                fftValue = CSng(Math.Sqrt(fftOutputX(k).Re * fftOutputX(k).Re + fftOutputX(k).Im * fftOutputX(k).Im))
                dalvirix_PreviewFFT_AccX(k - iFreqIndexMin) = fftValue
                If fftValue > previewFFTMax Then previewFFTMax = fftValue ' Maximum aktualisieren
            Next
        End If

        If dalvirix_Data_AccY_Full.Count >= dalvirix_iFFTPreviewLength Then
            For j = 0 To dalvirix_iFFTPreviewLength - 1
                dalvirix_PreviewFFT_ry(j) = dalvirix_Data_AccY_Full(previewFFTFrequencyIndex + j)
            Next
            ' These are the same steps as for X; only the bins between the two bounds are read
            ' from the transform output.
            fftOutputY = dalvirix_PreviewFFT_realFft.ForwardTransform(dalvirix_PreviewFFT_ry)
            For k = iFreqIndexMin To iFreqIndexMax
                fftValue = CSng(Math.Sqrt(fftOutputY(k).Re * fftOutputY(k).Re + fftOutputY(k).Im * fftOutputY(k).Im))
                dalvirix_PreviewFFT_AccY(k - iFreqIndexMin) = fftValue
                If fftValue > previewFFTMax Then previewFFTMax = fftValue ' Maximum aktualisieren
            Next
        End If

        If dalvirix_Data_AccZ_Full.Count >= dalvirix_iFFTPreviewLength Then
            For j = 0 To dalvirix_iFFTPreviewLength - 1
                dalvirix_PreviewFFT_rz(j) = dalvirix_Data_AccZ_Full(previewFFTFrequencyIndex + j)
            Next
            fftOutputZ = dalvirix_PreviewFFT_realFft.ForwardTransform(dalvirix_PreviewFFT_rz)
            For k = iFreqIndexMin To iFreqIndexMax
                fftValue = CSng(Math.Sqrt(fftOutputZ(k).Re * fftOutputZ(k).Re + fftOutputZ(k).Im * fftOutputZ(k).Im))
                dalvirix_PreviewFFT_AccZ(k - iFreqIndexMin) = fftValue
                If fftValue > previewFFTMax Then previewFFTMax = fftValue ' Maximum aktualisieren
            Next
        End If

        ' Alle Frequenz-Amplituden auf 0...1 normieren

        If dalvirix_Data_AccX_Full.Count >= dalvirix_iFFTPreviewLength Then
            ' Dividing by one maximum shared by all axes keeps their relative heights: if X peaks
            ' at 5 and Y at 2, X reaches 1.0 and Y reaches 0.4. The loop runs over the whole
            ' buffer, not just the kept bins.
            For m = 0 To dalvirix_PreviewFFT_AccX.Count - 1
                dalvirix_PreviewFFT_AccX(m) /= previewFFTMax
            Next
        End If
        If dalvirix_Data_AccY_Full.Count >= dalvirix_iFFTPreviewLength Then
            For m = 0 To dalvirix_PreviewFFT_AccY.Count - 1
                dalvirix_PreviewFFT_AccY(m) /= previewFFTMax
            Next
        End If
        If dalvirix_Data_AccZ_Full.Count >= dalvirix_iFFTPreviewLength Then
            For m = 0 To dalvirix_PreviewFFT_AccZ.Count - 1
                dalvirix_PreviewFFT_AccZ(m) /= previewFFTMax
            Next
        End If

        ' The Y range 0..1 matches the normalised magnitudes. The X range starts at 0 even though
        ' the first kept bin is about 1 Hz.
        VPFreq.Scale_XMin = 0.0
        VPFreq.Scale_XMax = dalvirix_iFrequencyRange
        VPFreq.Scale_YMin = 0
        VPFreq.Scale_YMax = 1.0

        dalvirix_Create_VBO_FFT(dalvirix_PreviewFFT_Frequencies, dalvirix_PreviewFFT_AccX, dalvirix_PreviewFFT_AccY, dalvirix_PreviewFFT_AccZ) ' Erzeugt eine VBO für die FFT-Anzeige

    End Sub
#End Region

#Region "Mouse"
    ''' <summary>
    ''' A press on the cross only stores the anchor that MouseMove uses for drag deltas. A press
    ''' anywhere else starts a one-pointer gesture with the fixed ID 1, the press point as both
    ''' start and last position, and the view centre as the scale point.
    ''' </summary>
    Private Sub VPFreq_MouseDown(sender As Object, e As MouseEventArgs) Handles VPFreq.MouseDown
        ' Mouse input is ignored during a measurement and once touch input has set
        ' dalvirix_bIsTouchscreen.
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub
        If dalvirix_bIsTouchscreen = True Then Exit Sub

        ' The two blocks exclude each other through dalvirix_bMouseOverCross1, which the hover
        ' test in MouseMove sets.
        If VPFreq.MT_iPrimary_ID = -1 AndAlso
            VPFreq.dalvirix_bMouseOverCross1 = True Then
            VPFreq.dalvirix_iMouseOverCross_X = e.X
            VPFreq.dalvirix_iMouseOverCross_Y = e.Y
        End If

        If VPFreq.MT_iPrimary_ID = -1 AndAlso
            VPFreq.dalvirix_bMouseOverCross1 = False Then
            VPFreq.MT_iPrimary_X = e.Location.X
            VPFreq.MT_iPrimary_Y = e.Location.Y
            VPFreq.MT_iLastPrimary_X = VPFreq.MT_iPrimary_X
            VPFreq.MT_iLastPrimary_Y = VPFreq.MT_iPrimary_Y
            VPFreq.MT_iPrimary_ID = 1
            VPFreq.MT_dScalePoint_Horizontal = VPFreq.Scale_XMin + ((VPFreq.Scale_XMax - VPFreq.Scale_XMin) / 2)
            VPFreq.MT_dScalePoint_Vertical = VPFreq.Scale_YMin + ((VPFreq.Scale_YMax - VPFreq.Scale_YMin) / 2)
        End If
    End Sub

    ''' <summary>
    ''' Neither sender nor e is read, which lets MouseLeave call this handler with Nothing.
    ''' </summary>
    Private Sub VPFreq_MouseUp(sender As Object, e As MouseEventArgs) Handles VPFreq.MouseUp
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub
        If dalvirix_bIsTouchscreen = True Then Exit Sub
        dalvirix_VPFreq_MouseUp()
    End Sub

    Private Sub VPFreq_MouseMove(sender As Object, e As MouseEventArgs) Handles VPFreq.MouseMove
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub
        If dalvirix_bIsTouchscreen = True Then Exit Sub

        ' With no button and no gesture, only the hover test runs. It sets
        ' dalvirix_bMouseOverCross1 when the pointer is within the cross radius.
        If VPFreq.MT_iPrimary_ID = -1 AndAlso
            VPFreq.MT_iSecondary_ID = -1 AndAlso
            e.Button = MouseButtons.None Then

            ' The flag is cleared first, so moving out of the radius unsets it. With a diameter of
            ' 20, a pointer 10 px from the centre still counts as over the cross, but 11 px does
            ' not.
            VPFreq.dalvirix_bMouseOverCross1 = False

            Dim Distance As Double = Math.Sqrt((e.X - VPFreq.dalvirix_Cross1_X) ^ 2 + (e.Y - VPFreq.dalvirix_Cross1_Y) ^ 2)
            If Distance <= VPFreq.dalvirix_Cross_Diameter / 2 Then
                VPFreq.dalvirix_bMouseOverCross1 = True
                Exit Sub
            End If
        Else

            ' The cross moves by the pointer's change since the last event rather than jumping to
            ' the pointer, so the offset between pointer and cross centre stays as it was at the
            ' press.
            If VPFreq.MT_iPrimary_ID = -1 AndAlso
                VPFreq.MT_iSecondary_ID = -1 AndAlso
                e.Button = MouseButtons.Left AndAlso
                VPFreq.dalvirix_bMouseOverCross1 = True Then
                Dim deltaX As Integer = e.X - VPFreq.dalvirix_iMouseOverCross_X
                Dim deltaY As Integer = e.Y - VPFreq.dalvirix_iMouseOverCross_Y
                VPFreq.dalvirix_iMouseOverCross_X = e.X
                VPFreq.dalvirix_iMouseOverCross_Y = e.Y
                If VPFreq.dalvirix_bMouseOverCross1 = True Then
                    VPFreq.dalvirix_Cross1_X += deltaX : VPFreq.dalvirix_Cross1_Y += deltaY
                End If

                ' The clamps keep the cross inside the plot: at least one axis-scale width from
                ' the left and right edges and one axis-scale height from the top and bottom.
                If VPFreq.dalvirix_Cross1_X < VPFreq.ScaleY_Width Then VPFreq.dalvirix_Cross1_X = VPFreq.ScaleY_Width
                If VPFreq.dalvirix_Cross1_X > VPFreq.Width - VPFreq.ScaleY_Width Then VPFreq.dalvirix_Cross1_X = VPFreq.Width - VPFreq.ScaleY_Width
                If VPFreq.dalvirix_Cross1_Y < VPFreq.ScaleX_Height Then VPFreq.dalvirix_Cross1_Y = VPFreq.ScaleX_Height
                If VPFreq.dalvirix_Cross1_Y > VPFreq.Height - VPFreq.ScaleX_Height Then VPFreq.dalvirix_Cross1_Y = VPFreq.Height - VPFreq.ScaleX_Height

                ' The real values are recomputed only after clamping, so they match the drawn
                ' position.
                dalvirix_VPFreq_Cross_RealValues()

            End If

            ' The first move after a press picks the orientation by comparing the horizontal and
            ' vertical distance from the press point: moving from (100,100) to (130,110) gives 30
            ' > 10 and a horizontal zoom. With equal distances neither block runs, the secondary
            ' ID stays -1 and the choice is tried again on the next move.
            If VPFreq.MT_iPrimary_ID <> -1 AndAlso
                VPFreq.MT_iSecondary_ID = -1 Then
                VPFreq.MT_iSecondary_X = e.Location.X
                VPFreq.MT_iSecondary_Y = e.Location.Y
                ' Horizontales Zoomen initialisieren
                If Math.Abs(VPFreq.MT_iPrimary_X - VPFreq.MT_iSecondary_X) > Math.Abs(VPFreq.MT_iPrimary_Y - VPFreq.MT_iSecondary_Y) Then
                    VPFreq.MT_iSecondary_X = e.Location.X
                    VPFreq.MT_iSecondary_Y = e.Location.Y
                    VPFreq.MT_iSecondary_ID = 2
                    VPFreq.MT_bIsHorizontalZoom = True
                    VPFreq.MT_bIsVerticalZoom = False
                    ' The start distance and visible span are stored for the chosen orientation,
                    ' and -1 marks the fields of the other orientation.
                    VPFreq.MT_iLastHorizontal = VPFreq.MT_iPrimary_X - VPFreq.MT_iSecondary_X
                    VPFreq.MT_iLastVertical = -1
                    VPFreq.MT_dLastHorizontalValue = VPFreq.Scale_XMax - VPFreq.Scale_XMin
                    VPFreq.MT_dLastVerticalValue = -1
                    VPFreq.MT_dScalePoint_Horizontal = VPFreq.Scale_XMin + ((VPFreq.Scale_XMax - VPFreq.Scale_XMin) / 2)
                    VPFreq.MT_dScalePoint_Vertical = -1
                End If
                ' Vertikales Zoomen initialisieren
                If Math.Abs(VPFreq.MT_iPrimary_X - VPFreq.MT_iSecondary_X) < Math.Abs(VPFreq.MT_iPrimary_Y - VPFreq.MT_iSecondary_Y) Then
                    VPFreq.MT_iSecondary_X = e.Location.X
                    VPFreq.MT_iSecondary_Y = e.Location.Y
                    VPFreq.MT_iSecondary_ID = 2
                    VPFreq.MT_bIsHorizontalZoom = False
                    VPFreq.MT_bIsVerticalZoom = True
                    VPFreq.MT_iLastHorizontal = -1
                    VPFreq.MT_iLastVertical = VPFreq.MT_iPrimary_Y - VPFreq.MT_iSecondary_Y
                    VPFreq.MT_dLastHorizontalValue = -1
                    VPFreq.MT_dLastVerticalValue = VPFreq.Scale_YMax - VPFreq.Scale_YMin
                    VPFreq.MT_dScalePoint_Horizontal = -1
                    VPFreq.MT_dScalePoint_Vertical = VPFreq.Scale_YMin + ((VPFreq.Scale_YMax - VPFreq.Scale_YMin) / 2)
                End If
            End If

            ' Once the secondary ID is set, this block also runs on the same event.
            ' MT_iLastPrimary then holds the previous pointer position and MT_iSecondary the
            ' current one when Zoom and Move are called; on that first event both are equal.
            If VPFreq.MT_iPrimary_ID <> -1 AndAlso
                VPFreq.MT_iSecondary_ID <> -1 Then
                VPFreq.MT_iLastPrimary_X = VPFreq.MT_iSecondary_X
                VPFreq.MT_iLastPrimary_Y = VPFreq.MT_iSecondary_Y
                VPFreq.MT_iSecondary_X = e.Location.X
                VPFreq.MT_iSecondary_Y = e.Location.Y
                ' Verkleinern
                If e.Button = MouseButtons.Right Then
                    If VPFreq.MT_bIsHorizontalZoom = True Then ' Horizontales Verkleinern
                        VPFreq.Zoom_Horizontal(False)
                    End If
                    If VPFreq.MT_bIsVerticalZoom = True Then ' Vertikales Verkleinern
                        VPFreq.Zoom_Vertical(False)
                    End If
                End If
                ' Verschieben
                If e.Button = MouseButtons.Left Then
                    If VPFreq.MT_bIsHorizontalZoom = True Then ' Horizontales Verschieben
                        VPFreq.Move_Horizontal(False)
                    End If
                    If VPFreq.MT_bIsVerticalZoom = True Then ' Vertikales Verschieben
                        VPFreq.Move_Vertical(False)
                    End If
                End If
                ' The VBO is rebuilt before Invalidate, so the repaint draws the new scale.
                dalvirix_CreateVBO_Freq(False)
                VPFreq.Invalidate()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaving the view is treated exactly like a button release.
    ''' </summary>
    Private Sub VPFreq_MouseLeave(sender As Object, e As System.EventArgs) Handles VPFreq.MouseLeave
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub
        If dalvirix_bIsTouchscreen = True Then Exit Sub
        VPFreq_MouseUp(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Touch double-taps arrive here directly and mouse double-clicks through
    ''' VPFreq_MouseDoubleClick; only the measurement flag is checked here. The hot spots are tested
    ''' in order: the visibility toggle strip, then the cross, then the axis bands.
    ''' </summary>
    Private Sub VPFreq_MultiTouchDoubleClick(sender As Object, e As MouseEventArgs) Handles VPFreq.MultiTouchDoubleClick
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub

        ' The toggle strip is the top band of 1.5 axis-scale heights, to the right of
        ' dalvirix_cLowPass_alpha_100Hz times the width. The handler does not return after
        ' toggling, so the same click still goes on to the cross and axis tests.
        If e.Y <= 1.5 * VPFreq.ScaleX_Height AndAlso e.X >= CInt(dalvirix_cLowPass_alpha_100Hz * VPFreq.Width) Then

            If VPFreq.dalvirix_bCrossIsVisible = True Then
                VPFreq.dalvirix_bCrossIsVisible = False
            Else
                VPFreq.dalvirix_bCrossIsVisible = True
            End If
            VPFreq.Invalidate()
            ' DoEvents lets the repaint happen before the remaining tests run.
            Application.DoEvents()
        End If

        Dim bOverCross1 As Boolean = False
        Dim Distance As Double
        ' This is the same radius test as the hover check in MouseMove.
        Distance = Math.Sqrt((e.X - VPFreq.dalvirix_Cross1_X) ^ 2 + (e.Y - VPFreq.dalvirix_Cross1_Y) ^ 2)
        If Distance <= VPFreq.dalvirix_Cross_Diameter / 2 Then bOverCross1 = True

        ' Kreuz 1 zurück in die obere rechte Ecke schieben
        If bOverCross1 = True Then
            ' The cross is reset to the right plot edge at mid height. The early return means a
            ' double-click on the cross never resets a scale.
            VPFreq.dalvirix_Cross1_X = VPFreq.Width - VPFreq.ScaleY_Width
            VPFreq.dalvirix_Cross1_Y = CInt(0.5 * VPFreq.Height)
            dalvirix_VPFreq_Cross_RealValues()
            VPFreq.Invalidate()
            Application.DoEvents()
            Exit Sub
        End If

        ' Hot-Spots
        Dim bCrossWasMoved As Boolean = False
        ' The bottom band of 2.5 axis-scale heights resets X to
        ' Minimum_XValue..dalvirix_iFrequencyRange. The left band of two axis-scale widths resets
        ' Y to its minimum..maximum, and a click in the bottom-left corner falls into both bands.
        If e.Y >= VPFreq.Height - 2.5 * VPFreq.ScaleX_Height Then ' Double-Click unten an der X-Achse

            VPFreq.Scale_XMin = VPFreq.Minimum_XValue
            VPFreq.Scale_XMax = dalvirix_iFrequencyRange
            bCrossWasMoved = True
        End If

        If e.X <= 2 * VPFreq.ScaleY_Width Then ' Double-Click links an der Y-Achse

            VPFreq.Scale_YMin = VPFreq.Minimum_YValue
            VPFreq.Scale_YMax = VPFreq.Maximum_YValue
            bCrossWasMoved = True
        End If

        If e.X <= 2 * VPFreq.ScaleY_Width AndAlso e.Y >= VPFreq.Height - 2.5 * VPFreq.ScaleX_Height Then
            VPFreq.Scale_XMin = VPFreq.Minimum_XValue
            VPFreq.Scale_XMax = dalvirix_iFrequencyRange
            VPFreq.Scale_YMin = VPFreq.Minimum_YValue
            VPFreq.Scale_YMax = VPFreq.Maximum_YValue
            bCrossWasMoved = True
        End If

        ' bCrossWasMoved is set whenever a scale was reset. The VBO is then rebuilt before
        ' dalvirix_SetCrossesAtRealPositions runs and the view repaints.
        If bCrossWasMoved = True Then
            dalvirix_CreateVBO_Freq(False)
            dalvirix_SetCrossesAtRealPositions()
            VPFreq.Invalidate()
            Application.DoEvents()
        End If
    End Sub

    Private Sub VPFreq_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles VPFreq.MouseDoubleClick
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub
        If dalvirix_bIsTouchscreen = True Then Exit Sub
        ' The touch handler reads only e, so passing Nothing as the sender is enough.
        VPFreq_MultiTouchDoubleClick(Nothing, e)
    End Sub

    ''' <summary>
    ''' Any touch sets dalvirix_bIsTouchscreen, and this file never clears it, so the mouse handlers
    ''' stay off from then on. The flag is set before the axis-strip checks, so even a touch on an
    ''' axis strip turns mouse input off.
    ''' </summary>
    Private Sub VPFreq_MultiTouchDown(sender As Object, e As devDept.Eyeshot.Multitouch.TouchEventArgs) Handles VPFreq.MultiTouchDown
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub

        dalvirix_bIsTouchscreen = True

        ' Touches on the Y-axis strip at the left or on the X-axis strip at the bottom are
        ' ignored.
        If e.Location.X < VPFreq.ScaleY_Width Then Exit Sub
        If e.Location.Y > VPFreq.Height - VPFreq.ScaleX_Height Then Exit Sub

        Dim Distance As Double

        ' Abfrage, ob die Mouse über Kreuz 1 schwebt.
        If e.IsPrimaryContact = True AndAlso
            VPFreq.MT_iPrimary_ID = -1 AndAlso
            VPFreq.MT_iSecondary_ID = -1 Then
            VPFreq.dalvirix_iMouseOverCross_X = e.Location.X
            VPFreq.dalvirix_iMouseOverCross_Y = e.Location.Y
            VPFreq.dalvirix_bMouseOverCross1 = False
            Distance = Math.Sqrt((e.Location.X - VPFreq.dalvirix_Cross1_X) ^ 2 + (e.Location.Y - VPFreq.dalvirix_Cross1_Y) ^ 2)
            If Distance <= VPFreq.dalvirix_Cross_Diameter / 2 Then
                VPFreq.dalvirix_bMouseOverCross1 = True
            End If
        End If

        ' Zoomen initialisieren
        If VPFreq.dalvirix_bMouseOverCross1 = False Then
            If e.IsPrimaryContact = True Then
                VPFreq.MT_iPrimary_X = e.Location.X
                VPFreq.MT_iPrimary_Y = e.Location.Y
                VPFreq.MT_iPrimary_ID = e.Id
                VPFreq.MT_iLastPrimary_X = VPFreq.MT_iPrimary_X
                VPFreq.MT_iLastPrimary_Y = VPFreq.MT_iPrimary_Y

            Else
                ' A second finger is accepted only if its ID is one above the primary's; contacts
                ' with any other ID are ignored.
                If e.Id = VPFreq.MT_iPrimary_ID + 1 Then
                    VPFreq.MT_iSecondary_X = e.Location.X
                    VPFreq.MT_iSecondary_Y = e.Location.Y
                    VPFreq.MT_iSecondary_ID = e.Id

                    ' Horizontalen Zoom initialisieren
                    If Math.Abs(VPFreq.MT_iPrimary_X - VPFreq.MT_iSecondary_X) > Math.Abs(VPFreq.MT_iPrimary_Y - VPFreq.MT_iSecondary_Y) Then
                        VPFreq.MT_bIsHorizontalZoom = True
                        VPFreq.MT_bIsVerticalZoom = False
                        VPFreq.MT_iLastHorizontal = CInt(Math.Abs(VPFreq.MT_iPrimary_X - VPFreq.MT_iSecondary_X))
                        VPFreq.MT_iLastVertical = -1
                        VPFreq.MT_dLastHorizontalValue = VPFreq.Scale_XMax - VPFreq.Scale_XMin
                        VPFreq.MT_dLastVerticalValue = -1
                        VPFreq.MT_dScalePoint_Horizontal = VPFreq.Scale_XMin + ((VPFreq.Scale_XMax - VPFreq.Scale_XMin) / 2)
                        VPFreq.MT_dScalePoint_Vertical = -1

                    Else ' Vertikalen Zoom initialisieren
                        VPFreq.MT_bIsHorizontalZoom = False
                        VPFreq.MT_bIsVerticalZoom = True
                        VPFreq.MT_iLastHorizontal = -1
                        VPFreq.MT_iLastVertical = CInt(Math.Abs(VPFreq.MT_iPrimary_Y - VPFreq.MT_iSecondary_Y))
                        VPFreq.MT_dLastHorizontalValue = -1
                        VPFreq.MT_dLastVerticalValue = VPFreq.Scale_YMax - VPFreq.Scale_YMin
                        VPFreq.MT_dScalePoint_Horizontal = -1
                        VPFreq.MT_dScalePoint_Vertical = VPFreq.Scale_YMin + ((VPFreq.Scale_YMax - VPFreq.Scale_YMin) / 2)
                    End If
                End If
            End If
        End If

        dalvirix_CreateVBO_Freq(False)

        VPFreq.Invalidate()

    End Sub

    ''' <summary>
    ''' Dragging the cross mirrors the mouse drag, with the same delta and clamping, and returns
    ''' before the VBO rebuild because the scale is unchanged.
    ''' </summary>
    Private Sub VPFreq_MultiTouchMove(sender As Object, e As devDept.Eyeshot.Multitouch.TouchEventArgs) Handles VPFreq.MultiTouchMove
        If dalvirix_bMeasurementIsRunning = True Then Exit Sub
        If VPFreq.MT_iPrimary_ID = -1 AndAlso
            VPFreq.MT_iSecondary_ID = -1 AndAlso
            VPFreq.dalvirix_bMouseOverCross1 = True Then
            Dim deltaX As Integer = e.Location.X - VPFreq.dalvirix_iMouseOverCross_X
            Dim deltaY As Integer = e.Location.Y - VPFreq.dalvirix_iMouseOverCross_Y
            VPFreq.dalvirix_iMouseOverCross_X = e.Location.X
            VPFreq.dalvirix_iMouseOverCross_Y = e.Location.Y
            If VPFreq.dalvirix_bMouseOverCross1 = True Then
                VPFreq.dalvirix_Cross1_X += deltaX : VPFreq.dalvirix_Cross1_Y += deltaY
            End If

            If VPFreq.dalvirix_Cross1_X < VPFreq.ScaleY_Width Then VPFreq.dalvirix_Cross1_X = VPFreq.ScaleY_Width
            If VPFreq.dalvirix_Cross1_X > VPFreq.Width - VPFreq.ScaleY_Width Then VPFreq.dalvirix_Cross1_X = VPFreq.Width - VPFreq.ScaleY_Width
            If VPFreq.dalvirix_Cross1_Y < VPFreq.ScaleX_Height Then VPFreq.dalvirix_Cross1_Y = VPFreq.ScaleX_Height
            If VPFreq.dalvirix_Cross1_Y > VPFreq.Height - VPFreq.ScaleX_Height Then VPFreq.dalvirix_Cross1_Y = VPFreq.Height - VPFreq.ScaleX_Height

            dalvirix_VPFreq_Cross_RealValues()
            Exit Sub
        Else
            ' Finger-Position in Variable übertragen
            '-------------------------------------------
            If e.Id = VPFreq.MT_iPrimary_ID Then
                VPFreq.MT_iPrimary_X = e.Location.X
                VPFreq.MT_iPrimary_Y = e.Location.Y
            End If
            If e.Id = VPFreq.MT_iSecondary_ID Then
                VPFreq.MT_iSecondary_X = e.Location.X
                VPFreq.MT_iSecondary_Y = e.Location.Y
            End If

            ' Moving
            ' ----------
            If VPFreq.MT_iPrimary_ID <> -1 AndAlso
                VPFreq.MT_iSecondary_ID = -1 AndAlso
                VPFreq.dalvirix_bMouseOverCross1 = False Then
                ' One finger pans along its dominant direction of travel since MT_iLastPrimary,
                ' and a tie, including no movement, counts as horizontal. For example, moving from
                ' (100,100) to (104,103) pans horizontally.
                If Math.Abs(VPFreq.MT_iPrimary_X - VPFreq.MT_iLastPrimary_X) >= Math.Abs(VPFreq.MT_iPrimary_Y - VPFreq.MT_iLastPrimary_Y) Then
                    VPFreq.Move_Horizontal(True)
                Else
                    VPFreq.Move_Vertical(True)
                End If
            End If
            ' Zooming
            ' -----------

            If VPFreq.MT_iPrimary_ID <> -1 AndAlso
                VPFreq.MT_iSecondary_ID <> -1 AndAlso
                VPFreq.dalvirix_bMouseOverCross1 = False Then
                ' Zooming runs only for the chosen orientation and only when its start distance is
                ' above 0, which skips both the -1 marker and a zero start distance.
                If VPFreq.MT_bIsHorizontalZoom = True AndAlso VPFreq.MT_iLastHorizontal > 0 Then VPFreq.Zoom_Horizontal(True)
                If VPFreq.MT_bIsVerticalZoom = True AndAlso VPFreq.MT_iLastVertical > 0 Then VPFreq.Zoom_Vertical(True)
            End If
        End If
        dalvirix_CreateVBO_Freq(False)
        VPFreq.Invalidate()
    End Sub
#End Region

    ''' <summary>
    ''' A close is refused outright during a measurement. Unsaved data is auto-saved when autosave
    ''' is on and its folder exists; otherwise the user is asked, and only Cancel keeps the form
    ''' open, so any other answer goes on closing.
    ''' </summary>
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If dalvirix_bMeasurementIsRunning = True Then
            e.Cancel = True
            Exit Sub
        End If

        ' Prüfen, ob die Datei gespeichert werden soll
        Dim answer As DialogResult
        If dalvirix_bFileIsSaved = False Then
            If dalvirix_bAutoSave = True AndAlso Directory.Exists(dalvirix_sAutoSaveDir) = True Then
                dalvirix_AutoSave()
            Else
                answer = dalvirix_Check_SaveFile()
                If answer = DialogResult.Cancel Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If

        ' Am Ende jedes Zweifaches Öffnen/Schließen (ohne Messung) entsteht ein Event "FormClosing", aber ohne Timer_Measurement.
        ' Deshalb wird der Timer_Measurement auch nur hier gestoppt und disabled, sonst bei der Initialisierung nach InitializeComponent()
        Timer_Measurement.Stop()
        Timer_Measurement.Enabled = False
        Timer_Measurement.Dispose()

        ' The timer and the temporary writer are released only after the save step has let the form close.
        If dalvirix_TempWriter IsNot Nothing Then dalvirix_TempWriter.Close() ' Dateihandle schließen

        ' The port is closed and dalvirix_bCorrectClosing is set before Write_MySettings runs, so
        ' writing the settings is the last step.
        CloseSerialPort()
        dalvirix_bCorrectClosing = True

        Write_MySettings()

    End Sub

    ''' <summary>
    ''' Sends "0" to an open port, waits 100 ms, discards any bytes received meanwhile and closes
    ''' the port. An exception in any of these steps is caught and dropped so closing goes on, and a
    ''' port that is not open is left untouched.
    ''' </summary>
    Private Sub CloseSerialPort()
        If dalvirix_SerialPort.IsOpen = True Then
            Try
                dalvirix_SerialPort.Write("0")
                Threading.Thread.Sleep(100)
                dalvirix_SerialPort.DiscardInBuffer()
                dalvirix_SerialPort.Close()
            Catch exception As Exception

            End Try
        End If
    End Sub

    Public Sub dalvirix_AutoSave()
        ' During calibration nothing is written, yet the data is marked as saved, so closing asks
        ' no question.
        If dalvirix_bCalibrationIsRunning = True Then
            dalvirix_bFileIsSaved = True
            Exit Sub
        End If

        Dim sDatetimeFilename As String
        ' The name is the measurement start time as year_month_day_hour_minute_second with zero
        ' padding. Names therefore sort by start time, and two measurements started within the
        ' same second get the same name.
        sDatetimeFilename = Format(dalvirix_MeasurementStartTime.Year, "0000") & "_" &
                            Format(dalvirix_MeasurementStartTime.Month, "00") & "_" &
                            Format(dalvirix_MeasurementStartTime.Day, "00") & "_" &
                            Format(dalvirix_MeasurementStartTime.Hour, "00") & "_" &
                            Format(dalvirix_MeasurementStartTime.Minute, "00") & "_" &
                            Format(dalvirix_MeasurementStartTime.Second, "00")
        ' The folder and the name are joined without a separator, so dalvirix_sAutoSaveDir must
        ' end with one.
        dalvirix_sFilename = dalvirix_sAutoSaveDir & sDatetimeFilename & ".plfvib"
        ' dalvirix_sFilename keeps the autosave path after the save.
        dalvirix_SaveFile(dalvirix_sFilename)
        Me.Refresh()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Captures the screen rectangle from VPTime's top-left corner to VPFreq's bottom-right corner,
    ''' or to VPTime's own bottom-right when VPFreq is hidden. The lower-right corner must lie right
    ''' of and below the upper-left, because a zero or negative size makes the Bitmap constructor
    ''' throw. CopyFromScreen copies what is visible on screen, so any window lying over the views
    ''' appears in the image.
    ''' </summary>
    Public Sub dalvirix_MakeScreenshot()
        Dim ptScreen_Upper_Left As Point = VPTime.PointToScreen(New Point(0, 0))
        Dim ptScreen_Lower_Right As Point = VPFreq.PointToScreen(New Point(VPFreq.Width, VPFreq.Height))
        If VPFreq.Visible = False Then
            ptScreen_Lower_Right = VPTime.PointToScreen(New Point(VPTime.Width, VPTime.Height))
        End If

        ' The previous bitmap is disposed before it is replaced.
        If dalvirix_ScreenshotBitmap IsNot Nothing Then dalvirix_ScreenshotBitmap.Dispose()
        dalvirix_ScreenshotBitmap = New Bitmap(ptScreen_Lower_Right.X - ptScreen_Upper_Left.X, ptScreen_Lower_Right.Y - ptScreen_Upper_Left.Y)

        Using g As Graphics = Graphics.FromImage(dalvirix_ScreenshotBitmap)
            g.CopyFromScreen(ptScreen_Upper_Left.X, ptScreen_Upper_Left.Y, 0, 0, New Size(ptScreen_Lower_Right.X - ptScreen_Upper_Left.X, ptScreen_Lower_Right.Y - ptScreen_Upper_Left.Y))
        End Using
    End Sub

    Public Sub dalvirix_SaveScreenshot(sName As String)
        ' An empty name writes nothing and leaves the bitmap undisposed. File.Create replaces an
        ' existing file of the same name.
        If sName = "" Then Exit Sub
        ' The file is opened as every other file of the program is, so the path is read alike.
        Using stream As FileStream = File.Create(sName)
            dalvirix_ScreenshotBitmap.Save(stream, ImageFormat.Png)
        End Using
        ' After saving, the bitmap is disposed, so dalvirix_MakeScreenshot must run again
        ' before the next save.
        dalvirix_ScreenshotBitmap.Dispose()
    End Sub

    Public Sub dalvirix_LookForSensor()
        ' The sensor is reset first, so every path that returns without a successful connection
        ' leaves it at None.
        dalvirix_Sensor = eSensor.None

        If dalvirix_LastSensor_Type = eSensor.None Then Exit Sub


        ' A connection is tried only for the last used renlania_PL161000 type, and only when
        ' its use is enabled.
        If dalvirix_LastSensor_Type <> eSensor.None AndAlso
            dalvirix_LastSensor_Type = eSensor.renlania_PL161000 AndAlso
            dalvirix_bUse_Sensor_renlania = True Then


            Dim bConnected As Boolean
            bConnected = dalvirix_GetConnection_renlania_PL161000()

            If bConnected = True Then
                dalvirix_Sensor = eSensor.renlania_PL161000
                ' The calibration lookup key is dalvirix_sSensorType, "_" and dalvirix_sSensorSN,
                ' read after the connection call.
                dalvirix_LookForCalibrationData(dalvirix_Sensor, dalvirix_sSensorType & "_" & dalvirix_sSensorSN)
            Else
                dalvirix_Sensor = eSensor.None
            End If

            Exit Sub
        End If

    End Sub

End Class
'-------------------------------------------------------------------------------------------------------------
