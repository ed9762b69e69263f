' Handles pointer input on the time plot VPTime: hovering over and dragging two measurement
' crosses, double-click actions, and one-axis zoom or pan gestures. Each cross is held both as a
' pixel position and as a real time/acceleration value. dalvirix_VPTime_Cross_RealValues turns
' pixels into values, and dalvirix_SetCrossesAtRealPositions turns values back into pixels after
' any scale or size change. Gesture state in VPTime's MT_ fields is started in VPTime_MouseDown,
' advanced in VPTime_MouseMove and cleared in dalvirix_VPTime_MouseUp, which both MouseUp and
' MouseLeave reach. Form resizes recompute icon size, splitter positions and cross diameter, then
' rebuild the cross geometry and vertex data through dalvirix_AdjustViewportSizes.
Imports System.Data.SqlTypes
Imports System.Math
Imports System.IO.Ports
Imports System.Linq.Expressions
Imports System.Security.Cryptography
Imports Extreme.Statistics.StatsFunctions
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Windows.Forms
Imports System.Management
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' --- for dalvirix_VPFreq
    ' --- for dalvirix_VPTime

    Private Sub VPTime_MultiTouchDoubleClick(sender As Object, e As MouseEventArgs) Handles VPTime.MultiTouchDoubleClick

        ' --- check if measurement is running
        If dalvirix_bMeasurementIsRunning Then
            ' Otherwise the double-click actions below are tried in a fixed order, and the first
            ' that matches returns: cross-visibility toggle, cross reset, zoom to the crosses'
            ' box, axis reset. A double-click that matches none of them changes nothing.
            Return
        End If

        ' --- For touchscreen: Check if double click is detected on the cross-visibility icon
        If (e.Y <= 1.5 * VPTime.ScaleX_Height) AndAlso
            (e.X >= CInt(dalvirix_cLowPass_alpha_100Hz * VPTime.Width)) Then
            ' The toggle area is the top band, 1.5 × ScaleX_Height pixels high, starting at x =
            ' dalvirix_cLowPass_alpha_100Hz × Width and running to the right edge. It is tested
            ' first, so a double-click there never zooms or resets.
            If VPTime.dalvirix_bCrossIsVisible Then
                VPTime.dalvirix_bCrossIsVisible = False
            Else
                VPTime.dalvirix_bCrossIsVisible = True
            End If
            VPTime.Invalidate()
            ' DoEvents lets the repaint requested by Invalidate run before the handler returns.
            Application.DoEvents()
            Return
        End If

        ' --- Check if double click is around the Cross
        Dim bIsMouseClickCross As Boolean = False
        ' Either cross counts as hit. Unlike the hover test in VPTime_MouseMove, no nearest-cross
        ' choice is needed here, because both crosses are reset together.
        Dim dCross1DistanceFromMouse As Double =
            Math.Sqrt((e.X - VPTime.dalvirix_Cross1_X) ^ 2 + (e.Y - VPTime.dalvirix_Cross1_Y) ^ 2)
        Dim dCross2DistanceFromMouse As Double =
            Math.Sqrt((e.X - VPTime.dalvirix_Cross2_X) ^ 2 + (e.Y - VPTime.dalvirix_Cross2_Y) ^ 2)
        If (dCross1DistanceFromMouse <= VPTime.dalvirix_Cross_Diameter / 2) Or
           (dCross2DistanceFromMouse <= VPTime.dalvirix_Cross_Diameter / 2) Then
            bIsMouseClickCross = True
        End If

        ' --- reset the scaling
        If bIsMouseClickCross Then
            ' Both crosses are parked on the right edge of the plot area, one third and two thirds
            ' down; with Height 600 they land at Y 200 and 400. Only their real values are
            ' recomputed from these pixels, so the current scale is left as it is.
            VPTime.dalvirix_Cross1_X = VPTime.Width - VPTime.ScaleY_Width
            VPTime.dalvirix_Cross2_X = VPTime.Width - VPTime.ScaleY_Width
            VPTime.dalvirix_Cross1_Y = CInt(1 / 3 * VPTime.Height)
            VPTime.dalvirix_Cross2_Y = CInt(2 / 3 * VPTime.Height)
            dalvirix_VPTime_Cross_RealValues()
            VPTime.Invalidate()
            Application.DoEvents()
            Return
        End If

        ' --- Check if double click is inside cross1 and cross2 =>
        ' Zoom into the rectangular between the two crosses.
        If VPTime.dalvirix_bCrossIsVisible Then
            Dim dMinimumTime As Double
            Dim dMaximumTime As Double
            Dim dMinimumAcc As Double
            Dim dMaximumAcc As Double
            Dim iChartMinimumX As Integer
            Dim iChartMaximumX As Integer
            Dim iChartMinimumY As Integer
            Dim iChartMaximumY As Integer

            ' Bounds are sorted by real value and each pixel bound follows its value. Larger time
            ' means larger X, but larger acceleration means smaller pixel Y, so iChartMinimumY is
            ' the lower, numerically larger row. That is why the box test below checks Y between
            ' iChartMaximumY and iChartMinimumY.
            If VPTime.dalvirix_dCross1_Time < VPTime.dalvirix_dCross2_Time Then
                dMinimumTime = VPTime.dalvirix_dCross1_Time
                dMaximumTime = VPTime.dalvirix_dCross2_Time
                iChartMinimumX = VPTime.dalvirix_Cross1_X
                iChartMaximumX = VPTime.dalvirix_Cross2_X
            Else
                dMinimumTime = VPTime.dalvirix_dCross2_Time
                dMaximumTime = VPTime.dalvirix_dCross1_Time
                iChartMinimumX = VPTime.dalvirix_Cross2_X
                iChartMaximumX = VPTime.dalvirix_Cross1_X
            End If
            If VPTime.dalvirix_dCross1_Acc < VPTime.dalvirix_dCross2_Acc Then
                dMinimumAcc = VPTime.dalvirix_dCross1_Acc
                dMaximumAcc = VPTime.dalvirix_dCross2_Acc
                iChartMinimumY = VPTime.dalvirix_Cross1_Y
                iChartMaximumY = VPTime.dalvirix_Cross2_Y
            Else
                dMinimumAcc = VPTime.dalvirix_dCross2_Acc
                dMaximumAcc = VPTime.dalvirix_dCross1_Acc
                iChartMinimumY = VPTime.dalvirix_Cross2_Y
                iChartMaximumY = VPTime.dalvirix_Cross1_Y
            End If
            ' --- check if the MouseMove events are in the rectangular
            If (e.X >= iChartMinimumX) AndAlso (e.X <= iChartMaximumX) AndAlso
               (e.Y >= iChartMaximumY) AndAlso (e.Y <= iChartMinimumY) Then
                ' Reaching here means the double-click fell inside the box spanned by the two
                ' crosses. The crosses' values become the new view after too-narrow spans are
                ' widened and the result is clamped to the data limits.
                Dim dCenter As Double

                ' --- check for minimum difference
                If Math.Abs(dMinimumTime - dMaximumTime) < dalvirix_dMinimumTimeDiff Then
                    ' With dalvirix_dMinimumTimeDiff = 0.01 and crosses at 1.000 and 1.004, the
                    ' centre is 1.002 and the range becomes 0.996995 to 1.007005.
                    dCenter = (dMaximumTime + dMinimumTime) / 2
                    dMinimumTime = dCenter - 1.001 * dalvirix_dMinimumTimeDiff / 2
                    dMaximumTime = dCenter + 1.001 * dalvirix_dMinimumTimeDiff / 2
                End If
                ' The minimum span is enforced differently per axis. Time is widened to 1.001 ×
                ' dalvirix_dMinimumTimeDiff, acceleration to 2.002 × dalvirix_dMinimumAccDiff. The
                ' 1.001 factor leaves the new span just above the threshold. With a minimum of 0.5
                ' and crosses at 0.2 and 0.6, the centre is 0.4 and the range becomes -0.1005 to
                ' 0.9005.
                If Math.Abs(dMinimumAcc - dMaximumAcc) < 2 * dalvirix_dMinimumAccDiff Then
                    dCenter = (dMaximumAcc + dMinimumAcc) / 2
                    dMinimumAcc = dCenter - 1.001 * dalvirix_dMinimumAccDiff
                    dMaximumAcc = dCenter + 1.001 * dalvirix_dMinimumAccDiff
                End If

                ' --- Check for measurement borders
                If dMinimumTime < VPTime.Minimum_XValue Then dMinimumTime = VPTime.Minimum_XValue
                ' Clamping comes after widening, so a widened span next to a data limit is cut off
                ' on that side rather than shifted. The zoomed span can then end up narrower than
                ' the widened one.
                If dMaximumTime > VPTime.Maximum_XValue Then dMaximumTime = VPTime.Maximum_XValue
                If dMinimumAcc < VPTime.Minimum_YValue Then dMinimumAcc = VPTime.Minimum_YValue
                If dMaximumAcc > VPTime.Maximum_YValue Then dMaximumAcc = VPTime.Maximum_YValue

                ' --- do the scale
                VPTime.Scale_XMin = dMinimumTime
                VPTime.Scale_XMax = dMaximumTime
                VPTime.Scale_YMin = dMinimumAcc
                VPTime.Scale_YMax = dMaximumAcc
                ' The crosses keep their real values and are re-placed in pixels for the new
                ' scale, so unless clamped they move to the corners of the new view. The vertex
                ' data is then rebuilt for that scale.
                dalvirix_SetCrossesAtRealPositions()
                dalvirix_CreateVBO_Time()

                VPTime.Invalidate()
                Application.DoEvents()
                Return
            End If
        End If

        ' --- Check if double click is at ScaleX or ScaleY
        Dim bScaleXAndYHaveChanged As Boolean = False
        ' --- Check if double click is around X-array => reset time-borders
        If e.Y >= VPTime.Height - 2.5 * VPTime.ScaleX_Height Then
            ' The bottom band counts as the X axis; with Height 600 and ScaleX_Height 30 that is Y
            ' ≥ 525. Only the time range is reset to the full data range.
            VPTime.Scale_XMin = VPTime.Minimum_XValue
            VPTime.Scale_XMax = VPTime.Maximum_XValue
            bScaleXAndYHaveChanged = True
        End If
        ' --- Check if double click is around Y-array => reset acceleration-borders
        If e.X <= 2 * VPTime.ScaleY_Width Then
            ' The left band, 2 × ScaleY_Width wide, counts as the Y axis, and only the
            ' acceleration range is reset.
            VPTime.Scale_YMin = VPTime.Minimum_YValue
            VPTime.Scale_YMax = VPTime.Maximum_YValue
            bScaleXAndYHaveChanged = True
        End If
        If (e.X <= 2 * VPTime.ScaleY_Width) AndAlso (e.Y >= VPTime.Height - 2.5 * VPTime.ScaleX_Height) Then
            ' In the bottom-left corner both ranges are reset, the same result as the two tests
            ' above applied together.
            VPTime.Scale_XMin = VPTime.Minimum_XValue
            VPTime.Scale_XMax = VPTime.Maximum_XValue
            VPTime.Scale_YMin = VPTime.Minimum_YValue
            VPTime.Scale_YMax = VPTime.Maximum_YValue
            bScaleXAndYHaveChanged = True
        End If
        If bScaleXAndYHaveChanged Then
            ' Crosses are re-placed from their unchanged real values before the vertex data is
            ' rebuilt for the new ranges.
            dalvirix_SetCrossesAtRealPositions()
            dalvirix_CreateVBO_Time()
            VPTime.Invalidate()
            Application.DoEvents()
            Return
        End If
    End Sub

    ''' <summary>
    ''' Builds the cross outline for both plots from VPTime's diameter; dalvirix_AdjustViewportSizes
    ''' gives both plots the same diameter. The lists are cleared first because this runs on every
    ''' resize and would otherwise keep appending. Coordinates are offsets from the cross centre, so
    ''' the same lists serve any cross position.
    ''' </summary>
    Public Sub dalvirix_Create_Cross()

        VPTime.dalvirix_Cross.Clear()
        VPFreq.dalvirix_Cross.Clear()

        'Creating Cross ADDING COORDINATES IN VBO 
        Dim x1 As Double
        Dim x2 As Double
        Dim y1 As Double
        Dim y2 As Double

        ' This builds four concentric circles with radii D/8, D/4, 3D/8 and D/2, where D is
        ' dalvirix_Cross_Diameter. Each circle has 24 segments of 6 floats, so each list holds 576
        ' values. The outer radius D/2 equals the hit radius used by the mouse handlers.
        For j As Integer = 0 To 3
            ' With a diameter of 128 the radii are 16, 32, 48 and 64.
            Dim dalvirix_Radius As Double = 0.5 * (j + 1) * VPTime.dalvirix_Cross_Diameter / 4
            For i As Integer = 0 To 23
                ' Segment i runs from angle i × 15° to (i + 1) × 15°. Neighbouring segments share
                ' endpoints, and segment 23 ends at 360°, which closes the circle.
                x1 = dalvirix_Radius * Cos(i * 2 * Math.PI / 24)
                y1 = dalvirix_Radius * Sin(i * 2 * Math.PI / 24)
                x2 = dalvirix_Radius * Cos((i + 1) * 2 * Math.PI / 24)
                y2 = dalvirix_Radius * Sin((i + 1) * 2 * Math.PI / 24)

                ' Each segment is stored as x1, y1, 0, 0, x2, y2, a stride of six floats; both
                ' lists use the same order.
                VPTime.dalvirix_Cross.Add(CSng(x1))
                VPTime.dalvirix_Cross.Add(CSng(y1))
                VPTime.dalvirix_Cross.Add(0) ' Z (wird nicht genutzt)
                VPTime.dalvirix_Cross.Add(0) ' Z (wird nicht genutzt)
                VPTime.dalvirix_Cross.Add(CSng(x2))
                VPTime.dalvirix_Cross.Add(CSng(y2))

                VPFreq.dalvirix_Cross.Add(CSng(x1))
                VPFreq.dalvirix_Cross.Add(CSng(y1))
                VPFreq.dalvirix_Cross.Add(0) ' Z (wird nicht genutzt)
                VPFreq.dalvirix_Cross.Add(0) ' Z (wird nicht genutzt)
                VPFreq.dalvirix_Cross.Add(CSng(x2))
                VPFreq.dalvirix_Cross.Add(CSng(y2))
            Next
        Next
    End Sub

    Private Sub VPTime_MouseDown(sender As Object, e As MouseEventArgs) Handles VPTime.MouseDown
        ' No gesture or cross drag starts while a measurement is running.
        If dalvirix_bMeasurementIsRunning Then
            Return
        End If
        ' On a touchscreen these mouse handlers do nothing, and only the double-click path through
        ' VPTime_MultiTouchDoubleClick stays in use.
        If dalvirix_bIsTouchscreen Then
            Return
        End If

        ' --- determine if mouse is over a cross and set the location of the two VPTime.Cross variables
        If (VPTime.MT_iPrimary_ID = -1) AndAlso (VPTime.dalvirix_bMouseOverCross1 Or VPTime.dalvirix_bMouseOverCross2) Then
            ' The hover flags come from VPTime_MouseMove. Storing the press point gives the cross
            ' drag its first reference for the per-move delta. MT_iPrimary_ID stays -1, so the
            ' gesture blocks in VPTime_MouseMove skip this drag.
            VPTime.dalvirix_iMouseOverCross_X = e.X
            VPTime.dalvirix_iMouseOverCross_Y = e.Y
        End If

        ' --- Adding First Touch and Location values
        If (VPTime.MT_iPrimary_ID = -1) AndAlso (Not VPTime.dalvirix_bMouseOverCross1) AndAlso (Not VPTime.dalvirix_bMouseOverCross2) Then
            ' The press is not over a cross, so it starts a zoom/pan gesture anchored at the press
            ' point.
            VPTime.MT_iPrimary_X = e.Location.X
            VPTime.MT_iPrimary_Y = e.Location.Y
            VPTime.MT_iLastPrimary_X = VPTime.MT_iPrimary_X
            VPTime.MT_iLastPrimary_Y = VPTime.MT_iPrimary_Y
            ' A non-(-1) MT_iPrimary_ID marks an active gesture. dalvirix_VPTime_MouseUp sets it
            ' back to -1.
            VPTime.MT_iPrimary_ID = 1
            ' The scale points are the centres of the current ranges; an X range of 2 to 6 gives
            ' 4.
            VPTime.MT_dScalePoint_Horizontal = VPTime.Scale_XMin + (VPTime.Scale_XMax - VPTime.Scale_XMin) / 2
            VPTime.MT_dScalePoint_Vertical = VPTime.Scale_YMin + (VPTime.Scale_YMax - VPTime.Scale_YMin) / 2
        End If
    End Sub

    ''' <summary>
    ''' Runs three stages guarded by the MT_ IDs and the mouse button: hover detection with no
    ''' button and no gesture, cross drag with the left button, and the zoom/pan gesture once
    ''' MouseDown has set MT_iPrimary_ID.
    ''' </summary>
    Private Sub VPTime_MouseMove(sender As Object, e As MouseEventArgs) Handles VPTime.MouseMove
        If dalvirix_bMeasurementIsRunning Then
            Return
        End If
        If dalvirix_bIsTouchscreen Then
            Return
        End If

        ' --- detect if mouse is over one of the both cross
        If (VPTime.MT_iPrimary_ID = -1) AndAlso (VPTime.MT_iSecondary_ID = -1) AndAlso (e.Button = MouseButtons.None) Then
            ' Both flags are cleared, then at most one is set: the nearer cross, if it lies within
            ' the hit radius. Equal distances go to cross1. The Return keeps a plain hover from
            ' reaching the gesture code.
            VPTime.dalvirix_bMouseOverCross1 = False
            VPTime.dalvirix_bMouseOverCross2 = False
            Dim dCross1DistanceFromMouse As Double =
            Math.Sqrt((e.X - VPTime.dalvirix_Cross1_X) ^ 2 + (e.Y - VPTime.dalvirix_Cross1_Y) ^ 2)
            Dim dCross2DistanceFromMouse As Double =
            Math.Sqrt((e.X - VPTime.dalvirix_Cross2_X) ^ 2 + (e.Y - VPTime.dalvirix_Cross2_Y) ^ 2)
            If dCross1DistanceFromMouse <= dCross2DistanceFromMouse Then
                If dCross1DistanceFromMouse <= VPTime.dalvirix_Cross_Diameter / 2 Then
                    VPTime.dalvirix_bMouseOverCross1 = True
                    VPTime.dalvirix_bMouseOverCross2 = False
                End If
            Else
                If dCross2DistanceFromMouse <= VPTime.dalvirix_Cross_Diameter / 2 Then
                    VPTime.dalvirix_bMouseOverCross1 = False
                    VPTime.dalvirix_bMouseOverCross2 = True
                End If
            End If
            Return
        End If
        '--- move the cross, if mouse-button is pressed
        If (VPTime.MT_iPrimary_ID = -1) AndAlso (VPTime.MT_iSecondary_ID = -1) AndAlso (e.Button = MouseButtons.Left) AndAlso
           (VPTime.dalvirix_bMouseOverCross1 Or VPTime.dalvirix_bMouseOverCross2) Then
            ' The movement is a delta from the last stored pointer position, and that reference is
            ' updated every move. A cross held by the clamps below therefore stays at the edge
            ' while the pointer moves on.
            Dim iDiffX As Integer = e.X - VPTime.dalvirix_iMouseOverCross_X
            Dim iDiffY As Integer = e.Y - VPTime.dalvirix_iMouseOverCross_Y
            VPTime.dalvirix_iMouseOverCross_X = e.X
            VPTime.dalvirix_iMouseOverCross_Y = e.Y
            If VPTime.dalvirix_bMouseOverCross1 Then
                VPTime.dalvirix_Cross1_X += iDiffX
                VPTime.dalvirix_Cross1_Y += iDiffY
            End If
            If VPTime.dalvirix_bMouseOverCross2 Then
                VPTime.dalvirix_Cross2_X += iDiffX
                VPTime.dalvirix_Cross2_Y += iDiffY
            End If

            ' --- check borders
            If VPTime.dalvirix_Cross1_X < VPTime.ScaleY_Width Then VPTime.dalvirix_Cross1_X = VPTime.ScaleY_Width
            ' With the line above, these clamps keep both cross centres inside the plot area: X
            ' from ScaleY_Width to Width − ScaleY_Width, and Y from ScaleX_Height to Height −
            ' ScaleX_Height. Those are the same margins dalvirix_VPTime_Cross_RealValues divides
            ' by.
            If VPTime.dalvirix_Cross1_X > VPTime.Width - VPTime.ScaleY_Width Then VPTime.dalvirix_Cross1_X = VPTime.Width - VPTime.ScaleY_Width
            If VPTime.dalvirix_Cross1_Y < VPTime.ScaleX_Height Then VPTime.dalvirix_Cross1_Y = VPTime.ScaleX_Height
            If VPTime.dalvirix_Cross1_Y > VPTime.Height - VPTime.ScaleX_Height Then VPTime.dalvirix_Cross1_Y = VPTime.Height - VPTime.ScaleX_Height
            If VPTime.dalvirix_Cross2_X < VPTime.ScaleY_Width Then VPTime.dalvirix_Cross2_X = VPTime.ScaleY_Width
            If VPTime.dalvirix_Cross2_X > VPTime.Width - VPTime.ScaleY_Width Then VPTime.dalvirix_Cross2_X = VPTime.Width - VPTime.ScaleY_Width
            If VPTime.dalvirix_Cross2_Y < VPTime.ScaleX_Height Then VPTime.dalvirix_Cross2_Y = VPTime.ScaleX_Height
            If VPTime.dalvirix_Cross2_Y > VPTime.Height - VPTime.ScaleX_Height Then VPTime.dalvirix_Cross2_Y = VPTime.Height - VPTime.ScaleX_Height

            ' --- transform cross-locations to real values
            dalvirix_VPTime_Cross_RealValues()
        End If

        ' --- Check if Left-button is pressed - and set the location of the two locations VPTime.Cross variables
        If VPTime.MT_iPrimary_ID <> -1 AndAlso VPTime.MT_iSecondary_ID = -1 Then
            ' --- Adding Values at Second Touch and setting 2nd Loc as the present location 
            VPTime.MT_iSecondary_X = e.Location.X
            VPTime.MT_iSecondary_Y = e.Location.Y

            ' --- Determine whether its Horizontal Zoom
            If Abs(VPTime.MT_iPrimary_X - VPTime.MT_iSecondary_X) > Abs(VPTime.MT_iPrimary_Y - VPTime.MT_iSecondary_Y) Then
                ' The gesture locks to horizontal once the drag is wider than it is tall. Pressing
                ' at (100,100) and moving to (130,110) gives 30 > 10, MT_iLastHorizontal = −30,
                ' and MT_dLastHorizontalValue equal to the current X span. The -1 entries mark the
                ' axis that is not used.
                VPTime.MT_iSecondary_X = e.Location.X
                VPTime.MT_iSecondary_Y = e.Location.Y
                VPTime.MT_iSecondary_ID = 2
                VPTime.MT_bIsHorizontalZoom = True
                VPTime.MT_bIsVerticalZoom = False
                VPTime.MT_iLastHorizontal = VPTime.MT_iPrimary_X - VPTime.MT_iSecondary_X
                VPTime.MT_iLastVertical = -1
                VPTime.MT_dLastHorizontalValue = VPTime.Scale_XMax - VPTime.Scale_XMin
                VPTime.MT_dLastVerticalValue = -1.0
                VPTime.MT_dScalePoint_Horizontal = VPTime.Scale_XMin + (VPTime.Scale_XMax - VPTime.Scale_XMin) / 2
                VPTime.MT_dScalePoint_Vertical = -1
            End If

            ' --- Determine whether its Vertical Zoom
            If Abs(VPTime.MT_iPrimary_X - VPTime.MT_iSecondary_X) < Abs(VPTime.MT_iPrimary_Y - VPTime.MT_iSecondary_Y) Then
                ' This mirrors the horizontal case for a taller-than-wide drag. If |dx| = |dy|,
                ' for example after a move with no net offset, neither block runs.
                ' MT_iSecondary_ID then stays -1 and the choice is retried on the next move.
                VPTime.MT_iSecondary_X = e.Location.X
                VPTime.MT_iSecondary_Y = e.Location.Y
                VPTime.MT_iSecondary_ID = 2
                VPTime.MT_bIsHorizontalZoom = False
                VPTime.MT_bIsVerticalZoom = True
                VPTime.MT_iLastHorizontal = -1
                VPTime.MT_iLastVertical = VPTime.MT_iPrimary_Y - VPTime.MT_iSecondary_Y
                VPTime.MT_dLastHorizontalValue = -1.0
                VPTime.MT_dLastVerticalValue = VPTime.Scale_YMax - VPTime.Scale_YMin
                VPTime.MT_dScalePoint_Horizontal = -1
                VPTime.MT_dScalePoint_Vertical = VPTime.Scale_YMin + (VPTime.Scale_YMax - VPTime.Scale_YMin) / 2
            End If
        End If

        '' --- Check if the Move option had been selected and one finger is clicked and hold down
        If VPTime.MT_iPrimary_ID <> -1 AndAlso VPTime.MT_iSecondary_ID <> -1 Then
            ' Once an axis is locked it stays locked until dalvirix_VPTime_MouseUp. On each move
            ' the previous secondary position shifts into MT_iLastPrimary, so the pair holds the
            ' previous and current pointer positions.
            VPTime.MT_iLastPrimary_X = VPTime.MT_iSecondary_X
            VPTime.MT_iLastPrimary_Y = VPTime.MT_iSecondary_Y
            VPTime.MT_iSecondary_X = e.Location.X
            VPTime.MT_iSecondary_Y = e.Location.Y

            ' The right button calls the zoom routine and the left button the move routine, each
            ' only for the locked axis.
            If e.Button = MouseButtons.Right Then
                If VPTime.MT_bIsHorizontalZoom Then
                    VPTime.Zoom_Horizontal(False)
                End If
                If VPTime.MT_bIsVerticalZoom Then
                    VPTime.Zoom_Vertical(False)
                End If
            End If

            If e.Button = MouseButtons.Left Then
                If VPTime.MT_bIsHorizontalZoom Then
                    VPTime.Move_Horizontal(False)
                End If
                If VPTime.MT_bIsVerticalZoom Then
                    VPTime.Move_Vertical(False)
                End If
            End If

            ' The vertex data is rebuilt and a repaint requested on every gesture move.
            dalvirix_CreateVBO_Time()
            VPTime.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Maps each cross's pixel position linearly into the current scale. With Width 1000,
    ''' ScaleY_Width 50 and X from 0 to 9, X 500 gives 450 / 900 × 9 = 4.5. With Height 600,
    ''' ScaleX_Height 30 and Y from −2 to 2, Y 300 gives (600 − 300 − 30) / 540 = 0.5, which is 0.
    ''' VB's "/" divides as Double, so integer pixels are not truncated.
    ''' </summary>
    Public Sub dalvirix_VPTime_Cross_RealValues()
        VPTime.dalvirix_dCross1_Time = VPTime.Scale_XMin +
                                      (VPTime.dalvirix_Cross1_X - VPTime.ScaleY_Width) /
                                      (VPTime.Width - 2 * VPTime.ScaleY_Width) *
                                      (VPTime.Scale_XMax - VPTime.Scale_XMin)
        VPTime.dalvirix_dCross2_Time = VPTime.Scale_XMin +
                                      (VPTime.dalvirix_Cross2_X - VPTime.ScaleY_Width) /
                                      (VPTime.Width - 2 * VPTime.ScaleY_Width) *
                                      (VPTime.Scale_XMax - VPTime.Scale_XMin)
        VPTime.dalvirix_dCross1_Acc = VPTime.Scale_YMin +
                                     (VPTime.Height - VPTime.dalvirix_Cross1_Y - VPTime.ScaleX_Height) /
                                     (VPTime.Height - 2 * VPTime.ScaleX_Height) *
                                      (VPTime.Scale_YMax - VPTime.Scale_YMin)
        VPTime.dalvirix_dCross2_Acc = VPTime.Scale_YMin +
                                     (VPTime.Height - VPTime.dalvirix_Cross2_Y - VPTime.ScaleX_Height) /
                                     (VPTime.Height - 2 * VPTime.ScaleX_Height) *
                                      (VPTime.Scale_YMax - VPTime.Scale_YMin)
    End Sub

    ''' <summary>
    ''' The frequency plot tracks only cross1, using the same mapping with frequency on X.
    ''' </summary>
    Public Sub dalvirix_VPFreq_Cross_RealValues()
        VPFreq.dalvirix_dCross1_Freq = VPFreq.Scale_XMin +
                                      (VPFreq.dalvirix_Cross1_X - VPFreq.ScaleY_Width) /
                                      (VPFreq.Width - 2 * VPFreq.ScaleY_Width) *
                                      (VPFreq.Scale_XMax - VPFreq.Scale_XMin)
        VPFreq.dalvirix_dCross1_Acc = VPFreq.Scale_YMin +
                                     (VPFreq.Height - VPFreq.dalvirix_Cross1_Y - VPFreq.ScaleX_Height) /
                                     (VPFreq.Height - 2 * VPFreq.ScaleX_Height) *
                                     (VPFreq.Scale_YMax - VPFreq.Scale_YMin)
    End Sub

    Private Sub VPTime_MouseUp(sender As Object, e As MouseEventArgs) Handles VPTime.MouseUp
        If dalvirix_bMeasurementIsRunning Then
            Return
        End If
        If dalvirix_bIsTouchscreen Then
            Return
        End If
        ' Release goes through the same reset that MouseLeave uses.
        dalvirix_VPTime_MouseUp()
    End Sub

    ''' <summary>
    ''' Sets every gesture ID and position to -1 and the hover flags to False, so the next MouseDown
    ''' starts from a clean state. Cross pixel positions and real values are left unchanged.
    ''' </summary>
    Public Sub dalvirix_VPTime_MouseUp()
        ' --- Reset all Loc and ID
        VPTime.MT_iPrimary_X = -1
        VPTime.MT_iPrimary_Y = -1
        VPTime.MT_iPrimary_ID = -1

        '' --- Reset all Loc and ID
        VPTime.MT_iSecondary_X = -1
        VPTime.MT_iSecondary_Y = -1
        VPTime.MT_iSecondary_ID = -1

        '' --- Reset Logic Parameters for zoom and moving with Shift
        VPTime.MT_bIsHorizontalZoom = False
        VPTime.MT_bIsVerticalZoom = False
        VPTime.MT_iLastHorizontal = -1
        VPTime.MT_iLastVertical = -1

        '' ---  for the two cross 
        VPTime.dalvirix_bMouseOverCross1 = False
        VPTime.dalvirix_bMouseOverCross2 = False
        VPTime.dalvirix_iMouseOverCross_X = -1
        VPTime.dalvirix_iMouseOverCross_Y = -1

        dalvirix_CreateVBO_Time()
        VPTime.Invalidate()
    End Sub

    ''' <summary>
    ''' Resets the frequency plot's gesture state the same way. Only the cross1 hover flag is
    ''' cleared, matching the single cross that plot converts.
    ''' </summary>
    Public Sub dalvirix_VPFreq_MouseUp()
        ' --- Reset all Loc and ID
        VPFreq.MT_iPrimary_X = -1
        VPFreq.MT_iPrimary_Y = -1
        VPFreq.MT_iPrimary_ID = -1

        '' --- Reset all Loc and ID
        VPFreq.MT_iSecondary_X = -1
        VPFreq.MT_iSecondary_Y = -1
        VPFreq.MT_iSecondary_ID = -1

        '' --- Reset Logic Parameters for zoom and moving with Shift
        VPFreq.MT_bIsHorizontalZoom = False
        VPFreq.MT_bIsVerticalZoom = False
        VPFreq.MT_iLastHorizontal = -1
        VPFreq.MT_iLastVertical = -1

        '' ---  for the two cross 
        VPFreq.dalvirix_bMouseOverCross1 = False
        VPFreq.dalvirix_iMouseOverCross_X = -1
        VPFreq.dalvirix_iMouseOverCross_Y = -1

        dalvirix_CreateVBO_Freq(False)
        VPFreq.Invalidate()
    End Sub

    ''' <summary>
    ''' Leaving the control ends any drag or gesture, so a button released outside does not leave
    ''' one running. Passing Nothing works because VPTime_MouseUp reads neither argument.
    ''' </summary>
    Private Sub VPTime_MouseLeave(sender As Object, e As EventArgs) Handles VPTime.MouseLeave
        If dalvirix_bMeasurementIsRunning Then
            Return
        End If
        If dalvirix_bIsTouchscreen Then
            Return
        End If
        VPTime_MouseUp(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The shared handler reads only e, so Nothing is passed as sender.
    ''' </summary>
    Private Sub VPTime_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles VPTime.MouseDoubleClick
        If dalvirix_bMeasurementIsRunning Then
            Return
        End If
        If dalvirix_bIsTouchscreen Then
            Return
        End If
        VPTime_MultiTouchDoubleClick(Nothing, e)
    End Sub

    ''' <summary>
    ''' Derives the menu icon size from the client height, sets splitter positions, then re-fits the
    ''' plots.
    ''' </summary>
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ' --- 1. Bestimme die Dimensionen des Bildschirms
        Dim dWorkingHeight As Double = Me.ClientSize.Height
        Dim dTotalHeight As Double
        Dim iButtonSize As Integer
        Dim dTotalControlHeight As Double

        ' --- 2. Buttons 
        Dim dButtonNumberHeight As Double = 9.5
        Dim dButtonNumberWidth As Double = 6
        Dim psPadding As Padding = New Padding(0, 2, 0, 2)

        ' --- 3. Formatleisten und Buttonzeilen
        Dim dLineNumber As Double = 8

        ' --- 4. Berechnung der Höhe der linken Ausdruck-Leiste bzw. des VPB-Bereichs
        dTotalControlHeight = (dButtonNumberHeight + dButtonNumberWidth) * dLineNumber + 16

        ' --- 5. Berechnung der Höhe der restlichen Ausdruck-Leisten
        dTotalHeight = (dWorkingHeight - dTotalControlHeight) / (dButtonNumberHeight + dButtonNumberWidth)
        ' With ClientSize.Height 1000, the fixed part is 15.5 × 8 + 16 = 140, and (1000 − 140) /
        ' 15.5 = 55.48, which floors to an icon size of 55.
        iButtonSize = CInt(Math.Floor(dTotalHeight))
        If iButtonSize < 16 Then iButtonSize = 16
        ' The icon size is kept between 16 and ter_iMaximumIconSize.
        If iButtonSize > ter_iMaximumIconSize Then iButtonSize = ter_iMaximumIconSize

        ' --- 6. Padding setzen
        TSM_2G.Padding = psPadding
        TSM_4G.Padding = psPadding
        TSM_8G.Padding = psPadding
        TSM_16G.Padding = psPadding
        TSM_X.Padding = psPadding
        TSM_Y.Padding = psPadding
        TSM_Z.Padding = psPadding
        TSM_Start.Padding = psPadding

        TSM_Open.Padding = psPadding
        TSM_Save.Padding = psPadding
        TSM_Settings.Padding = psPadding
        TSM_Close.Padding = psPadding

        ' --- 7. Icongroesse auf der Oberfläche ändern
        Dim i1 As System.Drawing.Size = New System.Drawing.Size(iButtonSize, iButtonSize)
        MenuStrip_MainTop.ImageScalingSize = i1
        MenuStrip2.ImageScalingSize = i1

        TSM_2G.Image = My.Resources.Resources.Icon_2G_128x128
        TSM_4G.Image = My.Resources.Resources.Icon_4G_128x128
        TSM_8G.Image = My.Resources.Resources.Icon_8G_128x128
        TSM_16G.Image = My.Resources.Resources.Icon_16G_128x128
        TSM_X.Image = My.Resources.Resources.Icon_X_128x128
        TSM_Y.Image = My.Resources.Resources.Icon_Y_128x128
        TSM_Z.Image = My.Resources.Resources.Icon_Z_128x128
        TSM_Start.Image = My.Resources.Resources.Icon_Start_128x128

        TSM_Open.Image = My.Resources.Resources.Icon_Open
        TSM_Save.Image = My.Resources.Resources.Icon_Save
        TSM_Settings.Image = My.Resources.Resources.Icon_Settings
        TSM_Close.Image = My.Resources.Resources.Icon_Close

        ' --- 8. Set SplitterDistance, damit das Kontrollfeld nicht zu schmal wird
        If SplitContainer1.Width > 2.21 * iButtonSize Then ' --- left_300-->2.5 | right_275_-->2
            SplitContainer1.SplitterDistance = CInt(SplitContainer1.Width - 2.21 * iButtonSize)
        End If

        ' The upper plot gets 66% of the height; 900 pixels gives 594.
        SplitContainer2.SplitterDistance = CInt(SplitContainer1.Height * 0.66)

        dalvirix_AdjustViewportSizes()
    End Sub

    Private Sub Form1_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged
        ' Moving the window also re-fits the viewports.
        dalvirix_AdjustViewportSizes()
    End Sub

    ''' <summary>
    ''' Fits both plots to the current layout: scales the cross diameter to the height, shows or
    ''' hides the frequency panel, rebuilds the cross outline, and re-places the crosses from their
    ''' real values before rebuilding the vertex data.
    ''' </summary>
    Public Sub dalvirix_AdjustViewportSizes()

        ' --- causes a breakpoint, when started
        If dalvirix_bIsLoading Then
            ' Nothing is adjusted while dalvirix_bIsLoading is set.
            Return
        End If

        Dim dDiameterReference As Double

        Dim dHeight As Integer = SplitContainer1.Height

        ' A height of 1080 gives 128 and 1620 gives 192; 540 would give 64. The result is clamped
        ' to 64 to 320.
        dDiameterReference = dHeight / 1080 * 128 ' 64  128
        If dDiameterReference < 64 Then
            dDiameterReference = 64
        End If
        If dDiameterReference > 128 * 2.5 Then
            dDiameterReference = 128 * 2.5  ' 320
        End If

        ' The lower panel is collapsed when dalvirix_iFFT is eFFT.Off, and shown for any other
        ' setting.
        If (dalvirix_iFFT = eFFT.Off) Then
            If Not SplitContainer2.Panel2Collapsed Then
                SplitContainer2.Panel2Collapsed = True
            End If
        Else
            If SplitContainer2.Panel2Collapsed Then
                SplitContainer2.Panel2Collapsed = False
            End If
        End If

        ' --- create new cross for VBOs
        VPTime.dalvirix_Cross_Diameter = CInt(dDiameterReference)
        VPFreq.dalvirix_Cross_Diameter = CInt(dDiameterReference)
        ' Diameters must be set before dalvirix_Create_Cross, because it reads VPTime's diameter
        ' for both plots.
        dalvirix_Create_Cross()
        VPTime.AdjustToFontSize()
        VPFreq.AdjustToFontSize()
        ' Runs after AdjustToFontSize so pixel positions use the margins in effect after that
        ' call. Re-deriving them from the real values keeps the crosses on the same data points
        ' after a resize.
        dalvirix_SetCrossesAtRealPositions()
        dalvirix_CreateVBO_Time()
        dalvirix_CreateVBO_Freq(False)
        VPTime.Invalidate()
        VPFreq.Invalidate()
    End Sub

    ''' <summary>
    ''' This is the inverse of dalvirix_VPTime_Cross_RealValues. Scale max must differ from scale
    ''' min. CInt rounds to the nearest pixel. With the numbers above, an acceleration of 0 maps
    ''' back to Y 300.
    ''' </summary>
    Public Sub dalvirix_SetCrossesAtRealPositions()
        ' With the same example numbers as dalvirix_VPTime_Cross_RealValues, a time of 4.5 maps
        ' back to 50 + 900 × 4.5 / 9 = 500.
        VPTime.dalvirix_Cross1_X =
                CInt(VPTime.ScaleY_Width +
                    (VPTime.Width - 2 * VPTime.ScaleY_Width) *
                    (VPTime.dalvirix_dCross1_Time - VPTime.Scale_XMin) / (VPTime.Scale_XMax - VPTime.Scale_XMin))
        VPTime.dalvirix_Cross2_X =
                CInt(VPTime.ScaleY_Width +
                    (VPTime.Width - 2 * VPTime.ScaleY_Width) *
                    (VPTime.dalvirix_dCross2_Time - VPTime.Scale_XMin) / (VPTime.Scale_XMax - VPTime.Scale_XMin))
        ' Only cross1 is placed on the frequency plot.
        VPFreq.dalvirix_Cross1_X =
                CInt(VPFreq.ScaleY_Width +
                    (VPFreq.Width - 2 * VPFreq.ScaleY_Width) *
                    (VPFreq.dalvirix_dCross1_Freq - VPFreq.Scale_XMin) / (VPFreq.Scale_XMax - VPFreq.Scale_XMin))
        ' This works out to Height − ScaleX_Height − (Height − 2 × ScaleX_Height) × fraction.
        ' Scale_YMax lands at ScaleX_Height and Scale_YMin at Height − ScaleX_Height.
        VPTime.dalvirix_Cross1_Y =
                CInt(-1.0 * ((VPTime.Height - 2 * VPTime.ScaleX_Height) *
                            (VPTime.dalvirix_dCross1_Acc - VPTime.Scale_YMin) / (VPTime.Scale_YMax - VPTime.Scale_YMin) -
                            VPTime.Height + VPTime.ScaleX_Height))
        VPTime.dalvirix_Cross2_Y =
                CInt(-1.0 * ((VPTime.Height - 2 * VPTime.ScaleX_Height) *
                            (VPTime.dalvirix_dCross2_Acc - VPTime.Scale_YMin) / (VPTime.Scale_YMax - VPTime.Scale_YMin) -
                            VPTime.Height + VPTime.ScaleX_Height))
        VPFreq.dalvirix_Cross1_Y =
                CInt(-1.0 * ((VPFreq.Height - 2 * VPFreq.ScaleX_Height) *
                            (VPFreq.dalvirix_dCross1_Acc - VPFreq.Scale_YMin) / (VPFreq.Scale_YMax - VPFreq.Scale_YMin) -
                            VPFreq.Height + VPFreq.ScaleX_Height))
    End Sub
End Class
