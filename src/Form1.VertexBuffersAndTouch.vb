' Turns acceleration samples over time and over frequency into flat pixel-coordinate arrays for
' two viewports, and handles touch gestures on the time viewport. Create_VBO_Time and
' dalvirix_Create_VBO_FFT take the samples inside the viewport's current scale, plus a margin on
' each side, and write them into per-axis arrays. Each x pixel goes at an even index and the
' matching y pixel at the next odd index. The time version also ranks the three axes by amplitude
' into the drawing-order fields. The touch handlers keep contact state in the viewport's MT_ and
' cross fields across down, move and up events, and most of them end by rebuilding the buffers and
' invalidating. Every handler returns at once while dalvirix_bMeasurementIsRunning is set.
Imports System.Management

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Fills VBO_Time_Time and VBO_Time_AccX/Y/Z for the VPTime scale. All three axis arrays share
    ''' the x coordinates in their even slots. Each non-empty axis list must hold at least as many
    ''' entries as arrTime, because indices are clamped to arrTime only.
    ''' </summary>
    Public Sub Create_VBO_Time(ByRef arrTime As List(Of Double),
                               ByRef arrAccX As List(Of Single), ByRef arrAccY As List(Of Single), ByRef arrAccZ As List(Of Single))
        ' Resetting to one-element arrays first means that on either early exit below, callers see
        ' a one-element buffer rather than the previous window's data.
        ReDim VBO_Time_Time(0)
        ReDim VBO_Time_AccX(0)
        ReDim VBO_Time_AccY(0)
        ReDim VBO_Time_AccZ(0)


        If arrTime.Count <= 0 Then
            Exit Sub
        End If

        ' iStart and iEnd bracket the samples that Get_Index_of_Time returns for the left and
        ' right scale bounds; the margin below widens this range.
        Dim iStart As Integer = Get_Index_of_Time(arrTime, VPTime.Scale_XMin)
        Dim iEnd As Integer = Get_Index_of_Time(arrTime, VPTime.Scale_XMax)
        'extra points on both sides for better visibility if zoomed in at the border
        Dim iExtraPoints As Integer = CInt((iEnd - iStart) * VPTime.ScaleY_Width / (VPTime.Width - 2 * VPTime.ScaleY_Width)) + 4
        iStart -= iExtraPoints
        iEnd += iExtraPoints
        If iStart < 0 Then iStart = 0
        If iEnd > arrTime.Count - 1 Then iEnd = arrTime.Count - 1
        Dim iNumberOfPoints As Integer = iEnd - iStart + 1
        ' A line needs at least two points. Below that, the arrays keep the single element set
        ' above.
        If iNumberOfPoints < 2 Then Exit Sub

        ' Two slots per sample, one for x and one for y, so the last index is 2n-1.
        ReDim VBO_Time_Time(iNumberOfPoints * 2 - 1)
        ReDim VBO_Time_AccX(iNumberOfPoints * 2 - 1)
        ReDim VBO_Time_AccY(iNumberOfPoints * 2 - 1)
        ReDim VBO_Time_AccZ(iNumberOfPoints * 2 - 1)

        'diagram time horizontal
        Dim dMultiplierForTime_Values As Double = 1.0 / (VPTime.Scale_XMax - VPTime.Scale_XMin) * (VPTime.Width - 2 * VPTime.ScaleY_Width)
        Dim dAddForPicturebox_X As Double = dMultiplierForTime_Values * VPTime.Scale_XMin - VPTime.ScaleY_Width

        Dim i As Integer = 0
        For i = iStart To iEnd
            VBO_Time_Time(2 * (i - iStart) + 0) = arrTime(i) * dMultiplierForTime_Values - dAddForPicturebox_X
        Next

        ' Copies the finished x coordinates into every axis that has data. The odd slots copied
        ' along with them are overwritten by the loops below.
        If arrAccX.Count > 0 Then System.Array.Copy(VBO_Time_Time, 0, VBO_Time_AccX, 0, VBO_Time_Time.Count)
        If arrAccY.Count > 0 Then System.Array.Copy(VBO_Time_Time, 0, VBO_Time_AccY, 0, VBO_Time_Time.Count)
        If arrAccZ.Count > 0 Then System.Array.Copy(VBO_Time_Time, 0, VBO_Time_AccZ, 0, VBO_Time_Time.Count)

        'diagram time vertical
        Dim dMultiplierForAcc_Values As Double = 1.0 / (VPTime.Scale_YMax - VPTime.Scale_YMin) * (VPTime.Height - 2 * VPTime.ScaleX_Height)
        Dim dAddForPicturebox_Y As Double = dMultiplierForAcc_Values * VPTime.Scale_YMin - VPTime.ScaleX_Height
        ' Min starts at the largest double and max at the smallest, so the first sample replaces
        ' both. An axis with no samples keeps these values, and its amplitude below works out to
        ' positive infinity.
        Dim dMinAccX As Double = Double.MaxValue
        Dim dMaxAccX As Double = Double.MinValue
        Dim dAmpAccX As Double = 0.0
        Dim dMinAccY As Double = Double.MaxValue
        Dim dMaxAccY As Double = Double.MinValue
        Dim dAmpAccY As Double = 0.0
        Dim dMinAccZ As Double = Double.MaxValue
        Dim dMaxAccZ As Double = Double.MinValue
        Dim dAmpAccZ As Double = 0.0

        Dim iActual As Integer = 0
        ' One branch for each combination of axes that have data, so an empty list is never
        ' indexed. When all three lists are empty, no branch runs and the odd slots stay zero.
        If arrAccX.Count > 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_Time_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_Time_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_Time_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                If dMinAccX > arrAccX(i) Then dMinAccX = arrAccX(i)
                If dMaxAccX < arrAccX(i) Then dMaxAccX = arrAccX(i)
                If dMinAccY > arrAccY(i) Then dMinAccY = arrAccY(i)
                If dMaxAccY < arrAccY(i) Then dMaxAccY = arrAccY(i)
                If dMinAccZ > arrAccZ(i) Then dMinAccZ = arrAccZ(i)
                If dMaxAccZ < arrAccZ(i) Then dMaxAccZ = arrAccZ(i)
            Next
        End If

        If arrAccX.Count > 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count = 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_Time_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_Time_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                If dMinAccX > arrAccX(i) Then dMinAccX = arrAccX(i)
                If dMaxAccX < arrAccX(i) Then dMaxAccX = arrAccX(i)
                If dMinAccY > arrAccY(i) Then dMinAccY = arrAccY(i)
                If dMaxAccY < arrAccY(i) Then dMaxAccY = arrAccY(i)
            Next
        End If

        If arrAccX.Count > 0 AndAlso arrAccY.Count = 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_Time_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_Time_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                If dMinAccX > arrAccX(i) Then dMinAccX = arrAccX(i)
                If dMaxAccX < arrAccX(i) Then dMaxAccX = arrAccX(i)
                If dMinAccZ > arrAccZ(i) Then dMinAccZ = arrAccZ(i)
                If dMaxAccZ < arrAccZ(i) Then dMaxAccZ = arrAccZ(i)
            Next
        End If

        If arrAccX.Count = 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_Time_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_Time_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                If dMinAccY > arrAccY(i) Then dMinAccY = arrAccY(i)
                If dMaxAccY < arrAccY(i) Then dMaxAccY = arrAccY(i)
                If dMinAccZ > arrAccZ(i) Then dMinAccZ = arrAccZ(i)
                If dMaxAccZ < arrAccZ(i) Then dMaxAccZ = arrAccZ(i)
            Next
        End If

        If arrAccX.Count > 0 AndAlso arrAccY.Count = 0 AndAlso arrAccZ.Count = 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_Time_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                If dMinAccX > arrAccX(i) Then dMinAccX = arrAccX(i)
                If dMaxAccX < arrAccX(i) Then dMaxAccX = arrAccX(i)
            Next
        End If

        If arrAccX.Count = 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count = 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_Time_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                If dMinAccY > arrAccY(i) Then dMinAccY = arrAccY(i)
                If dMaxAccY < arrAccY(i) Then dMaxAccY = arrAccY(i)
            Next
        End If

        If arrAccX.Count = 0 AndAlso arrAccY.Count = 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_Time_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                If dMinAccZ > arrAccZ(i) Then dMinAccZ = arrAccZ(i)
                If dMaxAccZ < arrAccZ(i) Then dMaxAccZ = arrAccZ(i)
            Next
        End If

        ' Each axis gets its own factor and offset, so equal ranges still give distinct amplitudes
        ' for the ranking. For example, ranges of 2.0 on all three axes give 2.00021, 2.00042 and
        ' 2.00063.
        dAmpAccX = 1.0001 * Math.Abs(dMaxAccX - dMinAccX) + 0.00001
        dAmpAccY = 1.0002 * Math.Abs(dMaxAccY - dMinAccY) + 0.00002
        dAmpAccZ = 1.0003 * Math.Abs(dMaxAccZ - dMinAccZ) + 0.00003

        Dim arrDouble As New List(Of Double)
        ' If two amplitudes still coincide after the offsets, the earlier axis is nudged upward
        ' again so the label lookup below can tell them apart.
        If dAmpAccX = dAmpAccY Then dAmpAccX = 1.0001 * dAmpAccX
        If dAmpAccX = dAmpAccZ Then dAmpAccX = 1.0002 * dAmpAccX
        If dAmpAccY = dAmpAccZ Then dAmpAccY = 1.0003 * dAmpAccY
        arrDouble.Add(dAmpAccX)
        arrDouble.Add(dAmpAccY)
        arrDouble.Add(dAmpAccZ)

        ' Sorting ascending and then reversing gives descending order, so index 0 holds the
        ' largest amplitude.
        arrDouble.Sort()
        arrDouble.Reverse()

        ' Starts from X, Y, Z. Each position then takes the label of the axis whose amplitude
        ' equals the sorted value, and on an exact tie the later check wins. Example: X 0.5, Y 3,
        ' Z 1 gives the order Y, Z, X.
        dalvirix_sDrawingOrder1 = "X"
        dalvirix_sDrawingOrder2 = "Y"
        dalvirix_sDrawingOrder3 = "Z"
        If arrDouble(0) = dAmpAccX Then dalvirix_sDrawingOrder1 = "X"
        If arrDouble(0) = dAmpAccY Then dalvirix_sDrawingOrder1 = "Y"
        If arrDouble(0) = dAmpAccZ Then dalvirix_sDrawingOrder1 = "Z"
        If arrDouble(1) = dAmpAccX Then dalvirix_sDrawingOrder2 = "X"
        If arrDouble(1) = dAmpAccY Then dalvirix_sDrawingOrder2 = "Y"
        If arrDouble(1) = dAmpAccZ Then dalvirix_sDrawingOrder2 = "Z"
        If arrDouble(2) = dAmpAccX Then dalvirix_sDrawingOrder3 = "X"
        If arrDouble(2) = dAmpAccY Then dalvirix_sDrawingOrder3 = "Y"
        If arrDouble(2) = dAmpAccZ Then dalvirix_sDrawingOrder3 = "Z"
    End Sub

    ''' <summary>
    ''' Builds VBO_FFT_Freq and VBO_FFT_AccX/Y/Z from VPFreq's scale, using the same even/odd x,y
    ''' layout as the time buffers. Unlike the time version, it needs at least two entries in all
    ''' four lists, clamps the range to the shortest axis list, and does no amplitude ranking.
    ''' </summary>
    Public Sub dalvirix_Create_VBO_FFT(ByRef arrFreq As List(Of Single),
                                      ByRef arrAccX As List(Of Single),
                                      ByRef arrAccY As List(Of Single),
                                      ByRef arrAccZ As List(Of Single))
        ' Becomes False when any acceleration list is shorter than the frequency range being
        ' drawn.
        Dim bSuccess As Boolean = True
        ' These checks come before the reset below, so on these exits the previous buffers stay as
        ' they are.
        If arrFreq.Count < 2 Then Exit Sub
        If arrAccX.Count < 2 Then Exit Sub
        If arrAccY.Count < 2 Then Exit Sub
        If arrAccZ.Count < 2 Then Exit Sub

        ReDim VBO_FFT_Freq(0)
        ReDim VBO_FFT_AccX(0)
        ReDim VBO_FFT_AccY(0)
        ReDim VBO_FFT_AccZ(0)

        If arrFreq.Count < 2 Then Exit Sub


        Dim iStart As Integer = Get_Index_of_Freq(arrFreq, VPFreq.Scale_XMin)
        Dim iEnd As Integer = Get_Index_of_Freq(arrFreq, VPFreq.Scale_XMax)
        'extra points on both sides for better visibility if zoomed in at the border
        Dim iExtraPoints As Integer = CInt((iEnd - iStart) * VPFreq.ScaleY_Width / (VPFreq.Width - 2 * VPFreq.ScaleY_Width)) + 4
        iStart -= iExtraPoints
        iEnd += iExtraPoints
        If iStart < 0 Then iStart = 0
        If iEnd > arrFreq.Count - 1 Then iEnd = arrFreq.Count - 1
        ' Clamps iEnd to each axis list. For example, with 513 frequencies and 500 AccX values,
        ' iEnd becomes at most 499 and dalvirix_bMeasurementSuccessful is cleared. This method
        ' only ever clears that flag and never sets it back to True.
        If iEnd > arrAccX.Count - 1 Then
            iEnd = arrAccX.Count - 1
            bSuccess = False
        End If
        If iEnd > arrAccY.Count - 1 Then
            iEnd = arrAccY.Count - 1
            bSuccess = False
        End If
        If iEnd > arrAccZ.Count - 1 Then
            iEnd = arrAccZ.Count - 1
            bSuccess = False
        End If
        If bSuccess = False Then dalvirix_bMeasurementSuccessful = False
        Dim iNumberOfPoints As Integer = iEnd - iStart + 1
        ' Keeps the count from going negative. A count of zero makes ReDim create empty arrays,
        ' and the loops then do not run.
        If iNumberOfPoints < 0 Then iNumberOfPoints = 0

        ReDim VBO_FFT_Freq(iNumberOfPoints * 2 - 1)
        ReDim VBO_FFT_AccX(iNumberOfPoints * 2 - 1)
        ReDim VBO_FFT_AccY(iNumberOfPoints * 2 - 1)
        ReDim VBO_FFT_AccZ(iNumberOfPoints * 2 - 1)


        'diagram freq horizontal
        Dim dMultiplierForFreq_Values As Double = 1.0 / (VPFreq.Scale_XMax - VPFreq.Scale_XMin) * (VPFreq.Width - 2 * VPFreq.ScaleY_Width)
        Dim dAddForPicturebox_X As Double = dMultiplierForFreq_Values * VPFreq.Scale_XMin - VPFreq.ScaleY_Width

        Dim i As Integer = 0
        For i = iStart To iEnd
            VBO_FFT_Freq(2 * (i - iStart) + 0) = arrFreq(i) * dMultiplierForFreq_Values - dAddForPicturebox_X
        Next

        ' Shares the x pixels with each axis array; the odd y slots are filled next.
        If arrAccX.Count > 0 Then Array.Copy(VBO_FFT_Freq, 0, VBO_FFT_AccX, 0, VBO_FFT_Freq.Count)
        If arrAccY.Count > 0 Then Array.Copy(VBO_FFT_Freq, 0, VBO_FFT_AccY, 0, VBO_FFT_Freq.Count)
        If arrAccZ.Count > 0 Then Array.Copy(VBO_FFT_Freq, 0, VBO_FFT_AccZ, 0, VBO_FFT_Freq.Count)

        'diagram freq vertical
        Dim dMultiplierForAcc_Values As Double = 1.0 / (VPFreq.Scale_YMax - VPFreq.Scale_YMin) * (VPFreq.Height - 2 * VPFreq.ScaleX_Height)
        Dim dAddForPicturebox_Y As Double = dMultiplierForAcc_Values * VPFreq.Scale_YMin - VPFreq.ScaleX_Height

        Dim iActual As Integer = 0
        ' Writes each sample's acceleration pixel into the odd slot after its frequency pixel,
        ' using the vertical mapping above.
        If arrAccX.Count > 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_FFT_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_FFT_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_FFT_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
            Next
        End If

        If arrAccX.Count > 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count = 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_FFT_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_FFT_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
            Next
        End If

        If arrAccX.Count > 0 AndAlso arrAccY.Count = 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_FFT_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_FFT_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
            Next
        End If

        If arrAccX.Count = 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_FFT_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
                VBO_FFT_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
            Next
        End If

        If arrAccX.Count > 0 AndAlso arrAccY.Count = 0 AndAlso arrAccZ.Count = 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_FFT_AccX(iActual) = arrAccX(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
            Next
        End If

        If arrAccX.Count = 0 AndAlso arrAccY.Count > 0 AndAlso arrAccZ.Count = 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_FFT_AccY(iActual) = arrAccY(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
            Next
        End If

        If arrAccX.Count = 0 AndAlso arrAccY.Count = 0 AndAlso arrAccZ.Count > 0 Then
            For i = iStart To iEnd
                iActual = 2 * (i - iStart) + 1
                VBO_FFT_AccZ(iActual) = arrAccZ(i) * dMultiplierForAcc_Values - dAddForPicturebox_Y
            Next
        End If
    End Sub

    ''' <summary>
    ''' Ends the gesture: clears both contacts, the zoom direction and spacing, and any cross
    ''' selection, so the next touch-down starts fresh. It then rebuilds the time buffers and
    ''' repaints.
    ''' </summary>
    Private Sub VPTime_MultiTouchUp(sender As Object, args As devDept.Eyeshot.Multitouch.TouchEventArgs) Handles VPTime.MultiTouchUp
        If dalvirix_bMeasurementIsRunning Then Exit Sub
        VPTime.MT_iPrimary_X = -1
        VPTime.MT_iPrimary_Y = -1
        VPTime.MT_iPrimary_ID = -1
        VPTime.MT_iSecondary_X = -1
        VPTime.MT_iSecondary_Y = -1
        VPTime.MT_iSecondary_ID = -1
        VPTime.MT_bIsHorizontalZoom = False
        VPTime.MT_bIsVerticalZoom = False
        VPTime.MT_iLastHorizontal = -1
        VPTime.MT_iLastVertical = -1
        VPTime.dalvirix_bMouseOverCross1 = False
        VPTime.dalvirix_bMouseOverCross2 = False
        VPTime.dalvirix_iMouseOverCross_X = -1
        VPTime.dalvirix_iMouseOverCross_Y = -1

        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
    End Sub

    ''' <summary>
    ''' Same reset for the frequency viewport. Only cross 1 is cleared here, matching
    ''' dalvirix_SetCrossesBack, which positions only cross 1 on VPFreq.
    ''' </summary>
    Private Sub VPFreq_MultiTouchUp(sender As Object, args As devDept.Eyeshot.Multitouch.TouchEventArgs) Handles VPFreq.MultiTouchUp
        If dalvirix_bMeasurementIsRunning Then Exit Sub
        VPFreq.MT_iPrimary_X = -1
        VPFreq.MT_iPrimary_Y = -1
        VPFreq.MT_iPrimary_ID = -1
        VPFreq.MT_iSecondary_X = -1
        VPFreq.MT_iSecondary_Y = -1
        VPFreq.MT_iSecondary_ID = -1
        VPFreq.MT_bIsHorizontalZoom = False
        VPFreq.MT_bIsVerticalZoom = False
        VPFreq.MT_iLastHorizontal = -1
        VPFreq.MT_iLastVertical = -1
        VPFreq.dalvirix_bMouseOverCross1 = False
        VPFreq.dalvirix_iMouseOverCross_X = -1
        VPFreq.dalvirix_iMouseOverCross_Y = -1

        dalvirix_CreateVBO_Freq(False)
        VPFreq.Invalidate()
    End Sub

    ''' <summary>
    ''' Handles three cases: dragging a selected cross when no finger is tracked, panning with one
    ''' tracked finger, and pinch zoom with two. A cross drag returns early without rebuilding the
    ''' buffers; the other cases rebuild and repaint.
    ''' </summary>
    Private Sub VPTime_MultiTouchMove(sender As Object, e As devDept.Eyeshot.Multitouch.TouchEventArgs) Handles VPTime.MultiTouchMove
        If dalvirix_bMeasurementIsRunning Then Exit Sub

        If VPTime.MT_iPrimary_ID = -1 AndAlso VPTime.MT_iSecondary_ID = -1 AndAlso (VPTime.dalvirix_bMouseOverCross1 Or VPTime.dalvirix_bMouseOverCross2) Then

            ' The movement is measured from the previous touch point, and the current point is
            ' then stored so the next event is relative again. Example: last (200,100), now
            ' (210,95) moves the cross by +10, -5.
            Dim diffX As Integer = e.Location.X - VPTime.dalvirix_iMouseOverCross_X
            Dim diffY As Integer = e.Location.Y - VPTime.dalvirix_iMouseOverCross_Y
            VPTime.dalvirix_iMouseOverCross_X = e.Location.X
            VPTime.dalvirix_iMouseOverCross_Y = e.Location.Y

            If VPTime.dalvirix_bMouseOverCross1 Then
                VPTime.dalvirix_Cross1_X += diffX
                VPTime.dalvirix_Cross1_Y += diffY
            End If
            If VPTime.dalvirix_bMouseOverCross2 Then
                VPTime.dalvirix_Cross2_X += diffX
                VPTime.dalvirix_Cross2_Y += diffY
            End If

            ' Keeps both crosses inside the plot area. For example, with Width 600 and
            ' ScaleY_Width 50, X stays within 50 to 550; Y stays within ScaleX_Height to Height -
            ' ScaleX_Height.
            If VPTime.dalvirix_Cross1_X < VPTime.ScaleY_Width Then VPTime.dalvirix_Cross1_X = VPTime.ScaleY_Width
            If VPTime.dalvirix_Cross1_X > VPTime.Width - VPTime.ScaleY_Width Then VPTime.dalvirix_Cross1_X = VPTime.Width - VPTime.ScaleY_Width
            If VPTime.dalvirix_Cross1_Y < VPTime.ScaleX_Height Then VPTime.dalvirix_Cross1_Y = VPTime.ScaleX_Height
            If VPTime.dalvirix_Cross1_Y > VPTime.Height - VPTime.ScaleX_Height Then VPTime.dalvirix_Cross1_Y = VPTime.Height - VPTime.ScaleX_Height
            If VPTime.dalvirix_Cross2_X < VPTime.ScaleY_Width Then VPTime.dalvirix_Cross2_X = VPTime.ScaleY_Width
            If VPTime.dalvirix_Cross2_X > VPTime.Width - VPTime.ScaleY_Width Then VPTime.dalvirix_Cross2_X = VPTime.Width - VPTime.ScaleY_Width
            If VPTime.dalvirix_Cross2_Y < VPTime.ScaleX_Height Then VPTime.dalvirix_Cross2_Y = VPTime.ScaleX_Height
            If VPTime.dalvirix_Cross2_Y > VPTime.Height - VPTime.ScaleX_Height Then VPTime.dalvirix_Cross2_Y = VPTime.Height - VPTime.ScaleX_Height

            ' Refreshes the values behind the new cross positions. The early exit skips the buffer
            ' rebuild, since the diagram itself has not changed.
            dalvirix_VPTime_Cross_RealValues()

            Exit Sub
        End If

        ' Only events whose ID matches a tracked contact update that contact's position; other
        ' fingers are ignored.
        If e.Id = VPTime.MT_iPrimary_ID Then
            VPTime.MT_iPrimary_X = e.Location.X
            VPTime.MT_iPrimary_Y = e.Location.Y
        End If
        If e.Id = VPTime.MT_iSecondary_ID Then
            VPTime.MT_iSecondary_X = e.Location.X
            VPTime.MT_iSecondary_Y = e.Location.Y
        End If

        'Move single diagram
        If VPTime.MT_iPrimary_ID <> -1 AndAlso VPTime.MT_iSecondary_ID = -1 AndAlso
               VPTime.dalvirix_bMouseOverCross1 = False AndAlso VPTime.dalvirix_bMouseOverCross2 = False Then
            ' One finger pans along the axis with the larger displacement from the start point
            ' recorded at touch-down. Equal displacement counts as horizontal.
            If Math.Abs(VPTime.MT_iPrimary_X - VPTime.MT_iLastPrimary_X) >= Math.Abs(VPTime.MT_iPrimary_Y - VPTime.MT_iLastPrimary_Y) Then
                VPTime.Move_Horizontal(True)
            Else
                VPTime.Move_Vertical(True)
            End If
        End If

        'Zoom single diagram
        If VPTime.MT_iPrimary_ID <> -1 AndAlso VPTime.MT_iSecondary_ID <> -1 AndAlso
               VPTime.dalvirix_bMouseOverCross1 = False AndAlso VPTime.dalvirix_bMouseOverCross2 = False Then
            ' Zooms only along the direction chosen at touch-down. The positive-spacing test
            ' excludes the -1 reset value and a zero starting spacing.
            If VPTime.MT_bIsHorizontalZoom = True AndAlso VPTime.MT_iLastHorizontal > 0 Then
                VPTime.Zoom_Horizontal(True)
            End If
            If VPTime.MT_bIsVerticalZoom = True AndAlso VPTime.MT_iLastVertical > 0 Then
                VPTime.Zoom_Vertical(True)
            End If
        End If

        ' Rebuilds and repaints on every tracked move, including moves where no pan or zoom was
        ' applied.
        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
    End Sub

    ''' <summary>
    ''' Starts a gesture on VPTime. It marks the input as touchscreen before rejecting touches on
    ''' the left scale strip or the bottom scale strip.
    ''' </summary>
    Private Sub VPTime_MultiTouchDown(sender As Object, e As devDept.Eyeshot.Multitouch.TouchEventArgs) Handles VPTime.MultiTouchDown
        If dalvirix_bMeasurementIsRunning Then Exit Sub

        dalvirix_bIsTouchscreen = True

        If e.Location.X < VPTime.ScaleY_Width Then Exit Sub
        If e.Location.Y > VPTime.Height - VPTime.ScaleX_Height Then Exit Sub

        ' Only a first finger, with no gesture in progress, can select a cross. It picks the
        ' nearer cross, with cross 1 winning ties, and selects it only when the touch is within
        ' half the cross diameter. Example: diameter 40, distances 15 and 60 select cross 1.
        If e.IsPrimaryContact AndAlso VPTime.MT_iPrimary_ID = -1 AndAlso VPTime.MT_iSecondary_ID = -1 Then

            ' Stores the touch start so the move handler can compute cross drag deltas.
            VPTime.dalvirix_iMouseOverCross_X = e.Location.X
            VPTime.dalvirix_iMouseOverCross_Y = e.Location.Y

            VPTime.dalvirix_bMouseOverCross1 = False
            VPTime.dalvirix_bMouseOverCross2 = False

            Dim iDistance1 As Double = Math.Sqrt(Math.Pow(e.Location.X - VPTime.dalvirix_Cross1_X, 2) +
                                                 Math.Pow(e.Location.Y - VPTime.dalvirix_Cross1_Y, 2))
            Dim iDistance2 As Double = Math.Sqrt(Math.Pow(e.Location.X - VPTime.dalvirix_Cross2_X, 2) +
                                                 Math.Pow(e.Location.Y - VPTime.dalvirix_Cross2_Y, 2))

            If iDistance1 <= iDistance2 Then
                If iDistance1 <= VPTime.dalvirix_Cross_Diameter / 2 Then
                    VPTime.dalvirix_bMouseOverCross1 = True
                    VPTime.dalvirix_bMouseOverCross2 = False
                End If
            Else
                If iDistance2 <= VPTime.dalvirix_Cross_Diameter / 2 Then
                    VPTime.dalvirix_bMouseOverCross1 = False
                    VPTime.dalvirix_bMouseOverCross2 = True
                End If
            End If
        End If

        ' When no cross was selected, the primary contact becomes the pan finger and its start
        ' point is the reference for choosing the pan direction. A second finger is accepted only
        ' when its ID is exactly one more than the primary's.
        If VPTime.dalvirix_bMouseOverCross1 = False AndAlso VPTime.dalvirix_bMouseOverCross2 = False Then
            If e.IsPrimaryContact Then
                VPTime.MT_iPrimary_X = e.Location.X
                VPTime.MT_iPrimary_Y = e.Location.Y
                VPTime.MT_iPrimary_ID = e.Id

                VPTime.MT_iLastPrimary_X = VPTime.MT_iPrimary_X
                VPTime.MT_iLastPrimary_Y = VPTime.MT_iPrimary_Y
            Else
                If e.Id = VPTime.MT_iPrimary_ID + 1 Then
                    VPTime.MT_iSecondary_X = e.Location.X
                    VPTime.MT_iSecondary_Y = e.Location.Y
                    VPTime.MT_iSecondary_ID = e.Id
                    ' The zoom direction follows whichever finger spacing is larger, and equal
                    ' spacing goes vertical. The handler records the starting spacing, the current
                    ' scale span and the scale midpoint, and sets the other direction's fields to
                    ' -1. Example: fingers at (100,200) and (300,220) give dx 200 > dy 20, so the
                    ' zoom is horizontal with MT_iLastHorizontal = 200.
                    If Math.Abs(VPTime.MT_iPrimary_X - VPTime.MT_iSecondary_X) >
                               Math.Abs(VPTime.MT_iPrimary_Y - VPTime.MT_iSecondary_Y) Then
                        VPTime.MT_bIsHorizontalZoom = True
                        VPTime.MT_bIsVerticalZoom = False
                        VPTime.MT_iLastHorizontal = Math.Abs(VPTime.MT_iPrimary_X - VPTime.MT_iSecondary_X)
                        VPTime.MT_iLastVertical = -1
                        VPTime.MT_dLastHorizontalValue = VPTime.Scale_XMax - VPTime.Scale_XMin
                        VPTime.MT_dLastVerticalValue = -1
                        VPTime.MT_dScalePoint_Horizontal = VPTime.Scale_XMin + (VPTime.Scale_XMax - VPTime.Scale_XMin) / 2
                        VPTime.MT_dScalePoint_Vertical = -1
                    Else
                        VPTime.MT_bIsHorizontalZoom = False
                        VPTime.MT_bIsVerticalZoom = True
                        VPTime.MT_iLastHorizontal = -1
                        VPTime.MT_iLastVertical = Math.Abs(VPTime.MT_iPrimary_Y - VPTime.MT_iSecondary_Y)
                        VPTime.MT_dLastHorizontalValue = -1
                        VPTime.MT_dLastVerticalValue = VPTime.Scale_YMax - VPTime.Scale_YMin
                        VPTime.MT_dScalePoint_Horizontal = -1
                        VPTime.MT_dScalePoint_Vertical = VPTime.Scale_YMin + (VPTime.Scale_YMax - VPTime.Scale_YMin) / 2
                    End If
                End If
            End If
        End If

        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
    End Sub

    ''' <summary>
    ''' Puts the crosses back at their default positions and recomputes their values. Both time
    ''' crosses go to the right edge of the plot area at one third and two thirds of the height, and
    ''' the frequency cross goes to mid height. Example: Width 600, ScaleY_Width 50, Height 300 give
    ''' X = 550 and Y = 100 and 200.
    ''' </summary>
    Public Sub dalvirix_SetCrossesBack()
        VPTime.dalvirix_Cross1_X = VPTime.Width - VPTime.ScaleY_Width
        VPTime.dalvirix_Cross2_X = VPTime.Width - VPTime.ScaleY_Width
        VPTime.dalvirix_Cross1_Y = CInt(1 / 3 * VPTime.Height)
        VPTime.dalvirix_Cross2_Y = CInt(2 / 3 * VPTime.Height)

        VPFreq.dalvirix_Cross1_X = VPFreq.Width - VPFreq.ScaleY_Width
        VPFreq.dalvirix_Cross1_Y = CInt(1 / 2 * VPFreq.Height)
        dalvirix_VPTime_Cross_RealValues()
        dalvirix_VPFreq_Cross_RealValues()
    End Sub
End Class
