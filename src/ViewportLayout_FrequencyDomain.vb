' Draws a frequency-domain plot on an Eyeshot viewport: up to three spectrum line strips from
' shared vertex arrays, translucent scale bands, tick marks and labels, a channel legend, and a
' crosshair with a frequency readout. The visible window is the Scale_XMin..Scale_XMax and
' Scale_YMin..Scale_YMax pair. DrawOverlay maps that window onto the pixel area between the scale
' bands. The pan and zoom methods rewrite the window from pointer positions stored in the MT_
' fields, so callers must fill those fields (last positions, start distances, start spans, scale
' points) before calling them. Panning keeps the span and clamps at the Minimum/Maximum limits,
' while zooming recentres on a stored scale point and abandons the gesture when the span becomes
' too small.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Geometry
Imports devDept.Eyeshot.Translators
Imports devDept.Graphics
Imports devDept.Graphics.Rendering
Imports OpenGL

''' <summary>
''' Represents a viewport layout.
''' </summary>
Public Class ViewportLayout_FrequencyDomain

    Inherits ViewportLayout

    ''' <summary>
    ''' Gates both the crosshair graphic and the frequency readout in DrawOverlay, and both also
    ''' require that no measurement is running.
    ''' </summary>
    Public dalvirix_bCrossIsVisible As Boolean = True
    ''' <summary>
    ''' Only used divided by 16, as the arm length of the small crosshair.
    ''' </summary>
    Public dalvirix_Cross_Diameter As Int32 = 128
    ''' <summary>
    ''' Flat list read six values per triangle around the crosshair; the translucent shape is drawn
    ''' only when it holds at least six entries.
    ''' </summary>
    Public dalvirix_Cross As New List(Of Single)
    'Kreuz 1
    Public dalvirix_Cross1_X As Int32 = 0
    ''' <summary>
    ''' Pointer-style coordinate with its origin at the top. DrawOverlay flips it with Me.Height - Y
    ''' and clamps both crosshair coordinates into the plot area on every draw, writing the clamped
    ''' values back.
    ''' </summary>
    Public dalvirix_Cross1_Y As Int32 = 0
    Public dalvirix_bMouseOverCross1 As Boolean = False
    Public dalvirix_iMouseOverCross_X As Int32 = 0
    Public dalvirix_iMouseOverCross_Y As Int32 = 0

    ''' <summary>
    ''' Shown in the readout with three decimals, drawn right after
    ''' Form1.dalvirix_VPFreq_Cross_RealValues is called.
    ''' </summary>
    Public dalvirix_dCross1_Freq As Double
    Public dalvirix_dCross1_Acc As Double

    ''' <summary>
    ''' Visible data window. Panning shifts it without changing its width, and zooming replaces it
    ''' around MT_dScalePoint_Horizontal/Vertical.
    ''' </summary>
    Public Scale_XMin As Double = 0
    Public Scale_XMax As Double = 100
    Public Scale_YMin As Double = 0
    Public Scale_YMax As Double = 1

    ''' <summary>
    ''' Hard limits that pan and zoom clamp the visible window to.
    ''' </summary>
    Public Minimum_XValue As Double = 0
    Public Maximum_XValue As Double = 100
    Public Minimum_YValue As Double = 0
    Public Maximum_YValue As Double = 1

    ''' <summary>
    ''' Pixel sizes of the scale bands and ticks, overwritten by AdjustToFontSize. The plot area is
    ''' Me.Width - 2 * ScaleY_Width wide and Me.Height - 2 * ScaleX_Height high, and every
    ''' value-to-pixel mapping here uses those two extents.
    ''' </summary>
    Public ScaleX_Height As Integer = 40
    Public ScaleX_TicBig As Integer = 12
    Public ScaleX_TicSmall As Integer = 6
    Public ScaleY_Width As Integer = 64
    Public ScaleY_TicBig As Integer = 12
    Public ScaleY_TicSmall As Integer = 6
    ''' <summary>
    ''' Horizontal spacing between legend entries, measured from the font in AdjustToFontSize.
    ''' </summary>
    Private LegendWidth As Integer = 40

    ''' <summary>
    ''' Current primary pointer position in pixels; -1 marks an unset value, and the zoom methods
    ''' reset these fields to -1 when they abandon a gesture.
    ''' </summary>
    Public MT_iPrimary_X As Integer = -1
    Public MT_iPrimary_Y As Integer = -1
    Public MT_iPrimary_ID As Integer = -1

    Public MT_iSecondary_X As Integer = -1
    Public MT_iSecondary_Y As Integer = -1
    Public MT_iSecondary_ID As Integer = -1

    Public MT_bIsHorizontalZoom As Boolean = False
    Public MT_bIsVerticalZoom As Boolean = False

    ''' <summary>
    ''' Pixel distance between the pointers when the gesture started. Touch zoom divides by it, and
    ''' in mouse zoom its sign must match the sign of the current offset, or the zoom collapses to
    ''' zero span.
    ''' </summary>
    Public MT_iLastHorizontal As Integer = -1
    Public MT_iLastVertical As Integer = -1

    ''' <summary>
    ''' Span in data units at gesture start, paired with the scale point that the zoomed window is
    ''' centred on.
    ''' </summary>
    Public MT_dLastHorizontalValue As Double = -1
    Public MT_dLastVerticalValue As Double = -1
    Public MT_dScalePoint_Horizontal As Double = -1
    Public MT_dScalePoint_Vertical As Double = -1

    ''' <summary>
    ''' Reference position for pan deltas. It is advanced only after a pan that actually moved, so
    ''' each call measures movement since the last applied step.
    ''' </summary>
    Public MT_iLastPrimary_X As Integer = -1
    Public MT_iLastPrimary_Y As Integer = -1

    ''' <summary>
    ''' Half-transparent black used for the centred status messages.
    ''' </summary>
    Private Col20 As Color = Color.FromArgb(128, 0, 0, 0)

    ''' <summary>
    ''' Derives band and tick sizes from the rendered size of a sample label "-0.08", so the bands
    ''' fit labels in the current font. Call it after the font changes and before drawing, since
    ''' DrawOverlay and the pan/zoom maths read these fields.
    ''' </summary>
    Public Sub AdjustToFontSize()

        Dim Dim1, Dim2 As Integer
        Dim Size1 As Size

        Size1 = System.Windows.Forms.TextRenderer.MeasureText("-0.08", Me.Font)
        Dim1 = Size1.Height
        Dim2 = Size1.Width

        LegendWidth = System.Windows.Forms.TextRenderer.MeasureText("XXX", Me.Font).Width

        ' Floating results are rounded when stored into Integer fields. For example, text 13 px
        ' high and 30 px wide gives ScaleX_Height 13 + 6.5 = 19.5, stored as 20. It also gives
        ' ScaleX_TicBig 30 \ 6 = 5, ScaleX_TicSmall 2, and ScaleY_Width 30 + 3.25, stored as 33.
        ScaleX_Height = Dim1 + 2 * Dim1 / 4
        ScaleX_TicBig = Dim2 \ 6
        ScaleX_TicSmall = ScaleX_TicBig \ 2
        ScaleY_Width = Dim2 + 2 * Dim1 / 8
        ScaleY_TicBig = Dim2 \ 6
        ScaleY_TicSmall = ScaleY_TicBig \ 2

    End Sub

    ''' <summary>
    ''' Pans the Y window by the vertical pointer movement since MT_iLastPrimary_Y. With bTouch it
    ''' uses the primary point; otherwise it uses the secondary point. The shift is added, so the
    ''' window moves in the same direction as the pixel delta.
    ''' </summary>
    Public Sub Move_Vertical(bTouch As Boolean)
        Dim Scale_YMin_New, Scale_YMax_New, dDifference, dReferenceDelta As Double
        Dim iDifference As Integer

        If bTouch = True Then
            iDifference = MT_iPrimary_Y - MT_iLastPrimary_Y
        Else
            iDifference = MT_iSecondary_Y - MT_iLastPrimary_Y
        End If

        ' A zero pixel delta changes nothing, and the reference position stays where it was.
        If Math.Abs(iDifference) > 0 Then

            dReferenceDelta = Scale_YMax - Scale_YMin
            ' Converts pixels to data units by the plot-area height. Example: a span of 1 with a
            ' plot 400 px high and a 40 px move gives a shift of 0.1.
            dDifference = iDifference / (Me.Height - 2 * ScaleX_Height) * dReferenceDelta

            Scale_YMin_New = Scale_YMin + dDifference
            Scale_YMax_New = Scale_YMax + dDifference

            ' Clamps to the limits while keeping the old span. If the span is wider than the
            ' limits, both tests fire and the maximum edge wins.
            If Scale_YMin_New <= Minimum_YValue Then
                Scale_YMin_New = Minimum_YValue
                Scale_YMax_New = Minimum_YValue + dReferenceDelta
            End If
            If Scale_YMax_New >= Maximum_YValue Then
                Scale_YMin_New = Maximum_YValue - dReferenceDelta
                Scale_YMax_New = Maximum_YValue
            End If

            Scale_YMin = Scale_YMin_New
            Scale_YMax = Scale_YMax_New

            MT_iLastPrimary_X = MT_iPrimary_X
            MT_iLastPrimary_Y = MT_iPrimary_Y
        End If

    End Sub

    ''' <summary>
    ''' Pans the X window by the horizontal pointer movement, choosing primary or secondary as in
    ''' Move_Vertical. The shift is subtracted, so the data follows the pointer. Example: span 100,
    ''' plot 600 px wide, a +60 px move gives 10, and 20..120 becomes 10..110.
    ''' </summary>
    Public Sub Move_Horizontal(bTouch As Boolean)
        Dim Scale_XMin_New, Scale_XMax_New, dDifference, dReferenceDelta As Double
        Dim iDifference As Integer

        If bTouch = True Then
            iDifference = MT_iPrimary_X - MT_iLastPrimary_X
        Else
            iDifference = MT_iSecondary_X - MT_iLastPrimary_X
        End If

        If Math.Abs(iDifference) > 0 Then
            dReferenceDelta = Scale_XMax - Scale_XMin
            dDifference = iDifference / (Me.Width - 2 * ScaleY_Width) * dReferenceDelta

            Scale_XMin_New = Scale_XMin - dDifference
            Scale_XMax_New = Scale_XMax - dDifference

            If Scale_XMin_New <= Minimum_XValue Then
                Scale_XMin_New = Minimum_XValue
                ' Scale_XMax and Scale_XMin still hold the old values at this point, so the
                ' unchanged span width is added to the limit.
                Scale_XMax_New = Minimum_XValue + (Scale_XMax - Scale_XMin)
            End If
            ' Tested after the minimum clamp, so a span wider than the limits ends up pinned to
            ' Maximum_XValue.
            If Scale_XMax_New >= Maximum_XValue Then
                Scale_XMin_New = Maximum_XValue - (Scale_XMax - Scale_XMin)
                Scale_XMax_New = Maximum_XValue
            End If

            Scale_XMin = Scale_XMin_New
            Scale_XMax = Scale_XMax_New

            MT_iLastPrimary_X = MT_iPrimary_X
            MT_iLastPrimary_Y = MT_iPrimary_Y
        End If
    End Sub

    ''' <summary>
    ''' Zooms X around MT_dScalePoint_Horizontal. With touch, the new span is the start span divided
    ''' by the ratio of the current to the starting pointer distance, each reduced by ScaleY_Width.
    ''' Example: start distance 264, now 464, ScaleY_Width 64 gives a factor of 400 / 200 = 2, so a
    ''' span of 100 becomes 50. With the mouse, the offset d between pointers scales the span
    ''' against the plot width w.
    ''' </summary>
    Public Sub Zoom_Horizontal(bTouch As Boolean)
        Dim Scale_XMin_New, Scale_XMax_New As Double
        Dim dFactor, dNew_ScalePoint_Distance, dNew_ScalePoint_Distance_Half As Double

        ' Without horizontal separation there is no zoom input, and the window is left unchanged.
        If (MT_iPrimary_X - MT_iSecondary_X) = 0 Then Exit Sub

        dFactor = 1
        dNew_ScalePoint_Distance = 0

        If bTouch = True Then

            dFactor = (Math.Abs(MT_iPrimary_X - MT_iSecondary_X) - ScaleY_Width) / (MT_iLastHorizontal - ScaleY_Width)
            dNew_ScalePoint_Distance = Math.Abs(MT_dLastHorizontalValue) / dFactor

        Else

            If MT_iPrimary_X - MT_iSecondary_X > 0 Then
                If MT_iLastHorizontal > 0 Then
                    dFactor = Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / MT_iLastHorizontal
                    ' Positive offset enlarges the span by 1 / (1 - 2d/w). Example: w 600 and d
                    ' 150 give 1 / 0.5 = 2, so the span doubles.
                    dFactor = 1 / (1 - 2 * Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / (Me.Width - 2 * ScaleY_Width))
                    dNew_ScalePoint_Distance = MT_dLastHorizontalValue * dFactor
                End If
            End If

            If MT_iPrimary_X - MT_iSecondary_X < 0 Then
                If MT_iLastHorizontal < 0 Then
                    dFactor = Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / MT_iLastHorizontal
                    ' Negative offset shrinks the span by 1 - 2d/w, so the same 150 px out of 600
                    ' halves it.
                    dFactor = (1 - 2 * Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / (Me.Width - 2 * ScaleY_Width))
                    dNew_ScalePoint_Distance = Math.Abs(MT_dLastHorizontalValue) * dFactor
                End If
            End If

        End If

        ' A negative factor gives a negative distance, and the distance is clamped to zero here.
        ' This happens when d exceeds half the plot width, or in touch mode when the pointer
        ' distance falls below ScaleY_Width. The zero span then meets the minimum-span check
        ' below.
        If dNew_ScalePoint_Distance < 0 Then dNew_ScalePoint_Distance = 0

        dNew_ScalePoint_Distance_Half = dNew_ScalePoint_Distance / 2

        ' The window is centred on the scale point. Clamping at a limit cuts the span instead of
        ' shifting the window.
        Scale_XMin_New = MT_dScalePoint_Horizontal - Math.Abs(dNew_ScalePoint_Distance_Half)
        Scale_XMax_New = MT_dScalePoint_Horizontal + Math.Abs(dNew_ScalePoint_Distance_Half)

        If Scale_XMin_New < Minimum_XValue Then
            Scale_XMin_New = Minimum_XValue
        End If
        If Scale_XMax_New > Maximum_XValue Then
            Scale_XMax_New = Maximum_XValue
        End If

        ' A span below Form1.dalvirix_dMinimumTimeDiff abandons the gesture. All pointer,
        ' zoom-flag and start-distance fields are reset, and the previous window is kept.
        ' MT_iLastPrimary_X/Y are not reset.
        If Scale_XMax_New - Scale_XMin_New < Form1.dalvirix_dMinimumTimeDiff Then
            MT_iPrimary_X = -1
            MT_iPrimary_Y = -1
            MT_iPrimary_ID = -1
            MT_iSecondary_X = -1
            MT_iSecondary_Y = -1
            MT_iSecondary_ID = -1
            MT_bIsHorizontalZoom = False
            MT_bIsVerticalZoom = False
            MT_iLastHorizontal = -1
            MT_iLastVertical = -1
            Exit Sub
        End If

        Scale_XMin = Scale_XMin_New
        Scale_XMax = Scale_XMax_New
    End Sub

    ''' <summary>
    ''' Zooms Y around MT_dScalePoint_Vertical. Touch mode divides the start span by the plain ratio
    ''' of the current to the starting pointer distance, with no band offset. The mouse mapping is
    ''' the reverse of the horizontal one: a positive offset shrinks the span and a negative one
    ''' enlarges it.
    ''' </summary>
    Public Sub Zoom_Vertical(bTouch As Boolean)
        Dim Scale_YMin_New, Scale_YMax_New As Double
        Dim dDeltaF, dFactor, dNew_ScalePoint_Distance, dNew_ScalePoint_Distance_Half As Double

        If (MT_iPrimary_Y - MT_iSecondary_Y) = 0 Then Exit Sub

        dFactor = 1
        dNew_ScalePoint_Distance = 0

        If bTouch = True Then

            dFactor = Math.Abs(MT_iPrimary_Y - MT_iSecondary_Y) / MT_iLastVertical
            dNew_ScalePoint_Distance = Math.Abs(MT_dLastVerticalValue) / dFactor

        Else

            'ändert sich der Wert nicht, true ergebnis verwenden.. wenn kleiner, andere Formel
            If MT_iPrimary_Y - MT_iSecondary_Y > 0 Then
                If MT_iLastVertical > 0 Then
                    ' Example: a plot 400 px high and an offset of 100 give 1 - 0.5 = 0.5, so the
                    ' start span halves.
                    dFactor = 1 - 2 * Math.Abs(MT_iPrimary_Y - MT_iSecondary_Y) / (Me.Height - 2 * ScaleX_Height)
                    dNew_ScalePoint_Distance = MT_dLastVerticalValue * dFactor
                    If dNew_ScalePoint_Distance < 0 Then dNew_ScalePoint_Distance = 0
                End If
            End If

            If MT_iPrimary_Y - MT_iSecondary_Y < 0 Then
                If MT_iLastVertical < 0 Then
                    dFactor = 1 / (1 - 2 * Math.Abs(MT_iPrimary_Y - MT_iSecondary_Y) / (Me.Height - 2 * ScaleX_Height))
                    dNew_ScalePoint_Distance = MT_dLastVerticalValue * dFactor
                    If dNew_ScalePoint_Distance < 0 Then dNew_ScalePoint_Distance = 0
                End If
            End If

        End If

        ' Keeps the requested span so it can be restored after clamping cuts one side.
        dDeltaF = dNew_ScalePoint_Distance
        dNew_ScalePoint_Distance_Half = dNew_ScalePoint_Distance / 2

        Scale_YMin_New = MT_dScalePoint_Vertical - Math.Abs(dNew_ScalePoint_Distance_Half)
        Scale_YMax_New = MT_dScalePoint_Vertical + Math.Abs(dNew_ScalePoint_Distance_Half)

        If Scale_YMin_New < Minimum_YValue Then
            Scale_YMin_New = Minimum_YValue
        End If
        If Scale_YMax_New > Maximum_YValue Then
            Scale_YMax_New = Maximum_YValue
        End If

        ' When a limit cut the window, it is rebuilt from the pinned edge to the full requested
        ' span and capped at the opposite limit. Example: limits 0..1, centre 0.1 and requested
        ' 0.4 give -0.1..0.3, clamped to 0..0.3, then extended to 0..0.4. If the first block pins
        ' the maximum, the second block then runs as well.
        If Math.Abs(Scale_YMax_New - Scale_YMin_New) < Math.Abs(dDeltaF) Then
            If Scale_YMin_New = Minimum_YValue Then
                Scale_YMax_New = Scale_YMin_New + Math.Abs(dDeltaF)
                If Scale_YMax_New > Maximum_YValue Then
                    Scale_YMax_New = Maximum_YValue
                End If
            End If
            If Scale_YMax_New = Maximum_YValue Then
                Scale_YMin_New = Scale_YMax_New - Math.Abs(dDeltaF)
                If Scale_YMin_New < Minimum_YValue Then
                    Scale_YMin_New = Minimum_YValue
                End If
            End If
        End If

        ' The vertical threshold is twice dalvirix_dMinimumAccDiff. Falling below it resets the
        ' gesture just as in the horizontal zoom.
        If Scale_YMax_New - Scale_YMin_New < 2 * Form1.dalvirix_dMinimumAccDiff Then
            MT_iPrimary_X = -1
            MT_iPrimary_Y = -1
            MT_iPrimary_ID = -1
            MT_iSecondary_X = -1
            MT_iSecondary_Y = -1
            MT_iSecondary_ID = -1
            MT_bIsHorizontalZoom = False
            MT_bIsVerticalZoom = False
            MT_iLastHorizontal = -1
            MT_iLastVertical = -1
            Exit Sub
        End If

        Scale_YMin = Scale_YMin_New
        Scale_YMax = Scale_YMax_New
    End Sub

    ''' <summary>
    ''' Paints the plot overlay in a fixed order, with later items covering earlier ones. The order
    ''' is: status messages, spectrum strips, translucent bands, legend, crosshair, unit labels, X
    ''' ticks and labels, Y ticks and labels, frequency readout, and finally the base overlay.
    ''' </summary>
    Protected Overrides Sub DrawOverlay(myParams As DrawSceneParams)
        Dim PrintFont2 As Font
        Dim dStep_Time, dStep_Value As Double
        Dim dStep_Legend_Spectrum, dStep_Ticks_Spectrum As Double
        Dim iScaleMult As Integer
        Dim sFormatDefaultX As String
        Dim iLegend_Repeats_X, iLegend_Start_X, iTicks_Repeats_X, iTicks_Start_X As Integer
        Dim iLegend_Repeats_Y, iLegend_Start_Y, iTicks_Repeats_Y, iTicks_Start_Y As Integer
        Dim i, j As Integer
        Dim dX2, dY2, dReference As Double
        Dim iScalePoint_I As Integer
        Dim bSuccess As Boolean
        Dim sDrawingOrder As String = ""

        ' A font twice the control's size for the centred messages, disposed on both exit paths.
        PrintFont2 = New System.Drawing.Font(Me.Font.Name, Font.Size * 2, Me.Font.Style, Me.Font.Unit)

        ' A non-empty title message replaces the whole overlay, including MyBase.DrawOverlay.
        If Form1.dalvirix_sTitleMessage <> "" = True Then
            DrawText(Me.Width \ 2, Me.Height \ 2, Form1.dalvirix_sTitleMessage, PrintFont2, Col20, ContentAlignment.MiddleCenter)
            PrintFont2.Dispose()
            Exit Sub
        End If

        ' The no-data message appears only when all three channels have fewer than two entries;
        ' drawing continues afterwards.
        If Form1.VBO_FFT_AccX.Count < 2 AndAlso Form1.VBO_FFT_AccY.Count < 2 AndAlso Form1.VBO_FFT_AccZ.Count < 2 Then
            DrawText(Me.Width \ 2, Me.Height \ 2, Form1.dalvirix_sMessage_NoData, PrintFont2, Col20, ContentAlignment.MiddleCenter)
        End If
        PrintFont2.Dispose()


        'Draw FFT
        gl.Disable(gl.GL_DEPTH_TEST)
        gl.Disable(gl.GL_BLEND)
        If Form1.dalvirix_bDrawFFT Then
            ' Each of the three passes draws the channel named by one drawing-order setting. A
            ' later pass paints over an earlier one, a letter given twice is drawn twice, and a
            ' letter not given is not drawn.
            For j = 0 To 2
                If j = 0 Then sDrawingOrder = Form1.dalvirix_sDrawingOrder1
                If j = 1 Then sDrawingOrder = Form1.dalvirix_sDrawingOrder2
                If j = 2 Then sDrawingOrder = Form1.dalvirix_sDrawingOrder3

                If sDrawingOrder = "X" Then
                    'Fft
                    If Form1.VBO_FFT_AccX.Count >= 2 Then
                        If Form1.dalvirix_bUseChannelX Then
                            gl.EnableClientState(gl.GL_VERTEX_ARRAY)
                            ' Two packed floats per vertex (stride 0), so the full vertex count is
                            ' Length \ 2. For example, 2048 floats make 1024 line-strip vertices.
                            gl.VertexPointer(2, gl.GL_FLOAT, 0, Form1.VBO_FFT_AccX)

                            gl.LineWidth(2)
                            gl.ClearColor(0, 0, 0, 0)
                            gl.Color4ub(0, 0, 0, 50)
                            ' A positive preview line count overrides the full length as the
                            ' number of vertices drawn.
                            If Form1.dalvirix_iPreviewFFT_NumberOfLines > 0 Then
                                gl.DrawArrays(gl.GL_LINE_STRIP, 0, Form1.dalvirix_iPreviewFFT_NumberOfLines)
                            Else
                                gl.DrawArrays(gl.GL_LINE_STRIP, 0, Form1.VBO_FFT_AccX.Length \ 2)
                            End If

                            gl.DisableClientState(gl.GL_VERTEX_ARRAY)
                        End If
                    End If
                End If
                If sDrawingOrder = "Y" Then
                    'Y achse in blau
                    If Form1.VBO_FFT_AccY.Count >= 2 Then
                        If Form1.dalvirix_bUseChannelY Then
                            gl.EnableClientState(gl.GL_VERTEX_ARRAY)
                            ' Same drawing as the X channel, in the blue used for the Y legend
                            ' sample.
                            gl.VertexPointer(2, gl.GL_FLOAT, 0, Form1.VBO_FFT_AccY)

                            gl.LineWidth(2)
                            gl.ClearColor(0, 0, 0, 0)
                            gl.Color4ub(0, 60, 160, 0)
                            If Form1.dalvirix_iPreviewFFT_NumberOfLines > 0 Then
                                gl.DrawArrays(gl.GL_LINE_STRIP, 0, Form1.dalvirix_iPreviewFFT_NumberOfLines)
                            Else
                                gl.DrawArrays(gl.GL_LINE_STRIP, 0, Form1.VBO_FFT_AccY.Length \ 2)
                            End If

                            gl.DisableClientState(gl.GL_VERTEX_ARRAY)
                        End If
                    End If
                End If
                If sDrawingOrder = "Z" Then
                    'Z achse in rot
                    If Form1.VBO_FFT_AccZ.Count >= 2 Then
                        If Form1.dalvirix_bUseChannelZ Then

                            gl.EnableClientState(gl.GL_VERTEX_ARRAY)
                            ' Same drawing as the X channel, in the red used for the Z legend
                            ' sample.
                            gl.VertexPointer(2, gl.GL_FLOAT, 0, Form1.VBO_FFT_AccZ)

                            gl.LineWidth(2)
                            gl.ClearColor(0, 0, 0, 0)
                            gl.Color4ub(200, 0, 0, 0)
                            If Form1.dalvirix_iPreviewFFT_NumberOfLines > 0 Then
                                gl.DrawArrays(gl.GL_LINE_STRIP, 0, Form1.dalvirix_iPreviewFFT_NumberOfLines)
                            Else
                                gl.DrawArrays(gl.GL_LINE_STRIP, 0, Form1.VBO_FFT_AccZ.Length \ 2)
                            End If

                            gl.DisableClientState(gl.GL_VERTEX_ARRAY)
                        End If
                    End If
                End If
            Next
        End If

        gl.Disable(gl.GL_DEPTH_TEST)
        ' Blending is enabled so the white bands at alpha 0.4 only lighten what lies beneath them.
        gl.Enable(gl.GL_BLEND)

        gl.Color4d(1, 1, 1, 0.4)
        gl.PolygonMode(gl.GL_FRONT_AND_BACK, gl.GL_FILL)
        gl.Begin(gl.GL_QUADS)
        'Links oben
        gl.Vertex3d(1.0, ScaleX_Height, 0.0)
        gl.Vertex3d(1.0, 1.0, 0.0)
        gl.Vertex3d(Me.Width - 2, 1.0, 0.0)
        gl.Vertex3d(Me.Width - 2, ScaleX_Height, 0.0)
        'Links unten
        gl.Vertex3d(1.0, ScaleX_Height, 0.0)
        gl.Vertex3d(ScaleY_Width, ScaleX_Height, 0.0)
        gl.Vertex3d(ScaleY_Width, Me.Height - 2, 0.0)
        gl.Vertex3d(1.0, Me.Height - 2, 0.0)
        gl.End()

        gl.Disable(gl.GL_BLEND)

        'Legend
        j = ScaleX_Height \ 3
        'X achse in schwarz
        DrawText(ScaleY_Width + LegendWidth, Me.Height - j, "X", Font, Color.Black, ContentAlignment.MiddleLeft)
        'Y achse in blau
        DrawText(ScaleY_Width + 2 * LegendWidth, Me.Height - j, "Y", Font, Color.Black, ContentAlignment.MiddleLeft)
        'Z achse in rot
        DrawText(ScaleY_Width + 3 * LegendWidth, Me.Height - j, "Z", Font, Color.Black, ContentAlignment.MiddleLeft)

        gl.LineWidth(2)
        gl.Disable(gl.GL_DEPTH_TEST)
        gl.Disable(gl.GL_BLEND)
        gl.Begin(gl.GL_LINES)
        'X achse in schwarz
        gl.Color4ub(0, 0, 0, 0)
        ' Each colour sample is half a LegendWidth long and ends 5 px before its letter, in the
        ' same colour as that channel's strip.
        gl.Vertex2d(ScaleY_Width + 0.5 * LegendWidth - 5, Me.Height - j)
        gl.Vertex2d(ScaleY_Width + LegendWidth - 5, Me.Height - j)
        'Y achse in blau
        gl.Color4ub(0, 60, 160, 0)
        gl.Vertex2d(ScaleY_Width + 1.5 * LegendWidth - 5, Me.Height - j)
        gl.Vertex2d(ScaleY_Width + 2 * LegendWidth - 5, Me.Height - j)
        'Z achse in rot
        gl.Color4ub(200, 0, 0, 0)
        gl.Vertex2d(ScaleY_Width + 2.5 * LegendWidth - 5, Me.Height - j)
        gl.Vertex2d(ScaleY_Width + 3 * LegendWidth - 5, Me.Height - j)
        gl.End()

        'Draw Crossline 1
        If Form1.dalvirix_bMeasurementIsRunning = False AndAlso dalvirix_bCrossIsVisible = True AndAlso dalvirix_Cross.Count >= 6 Then
            'Draw Crossline 1
            If dalvirix_Cross1_X < ScaleY_Width Then
                dalvirix_Cross1_X = ScaleY_Width
            End If
            If dalvirix_Cross1_X > Me.Width - ScaleY_Width Then
                dalvirix_Cross1_X = Me.Width - ScaleY_Width
            End If
            If dalvirix_Cross1_Y < ScaleX_Height Then
                dalvirix_Cross1_Y = ScaleX_Height
            End If
            If dalvirix_Cross1_Y > Me.Height - ScaleX_Height Then
                dalvirix_Cross1_Y = Me.Height - ScaleX_Height
            End If

            gl.Disable(gl.GL_DEPTH_TEST)
            gl.Enable(gl.GL_BLEND)
            gl.PolygonMode(gl.GL_FRONT_AND_BACK, gl.GL_FILL)
            gl.Begin(gl.GL_TRIANGLES)
            gl.Color4d(1.0, 0.6, 0.0, 0.05)
            ' dalvirix_Cross holds six numbers per triangle. Offsets 0,1 and 4,5 are the outer
            ' corners and the crosshair point is the third vertex, while offsets 2,3 are not read.
            ' Y offsets are subtracted because the stored Y is in pointer coordinates.
            For i = 0 To dalvirix_Cross.Count \ 6 - 1
                gl.Vertex2d(dalvirix_Cross1_X + dalvirix_Cross(i * 6 + 0), Me.Height - dalvirix_Cross1_Y - dalvirix_Cross(i * 6 + 1))
                gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y)
                gl.Vertex2d(dalvirix_Cross1_X + dalvirix_Cross(i * 6 + 4), Me.Height - dalvirix_Cross1_Y - dalvirix_Cross(i * 6 + 5))
            Next
            gl.End()

            gl.Enable(gl.GL_BLEND)
            gl.Color4d(1.0, 0.6, 0.0, 0.6)
            gl.Begin(gl.GL_LINES)
            ' Each arm is dalvirix_Cross_Diameter / 16 long, which is 8 px with the default 128.
            gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y - dalvirix_Cross_Diameter / 16)
            gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y + dalvirix_Cross_Diameter / 16)
            gl.Vertex2d(dalvirix_Cross1_X - dalvirix_Cross_Diameter / 16, Me.Height - dalvirix_Cross1_Y)
            gl.Vertex2d(dalvirix_Cross1_X + dalvirix_Cross_Diameter / 16, Me.Height - dalvirix_Cross1_Y)
            gl.Color4d(1.0, 0.6, 0.0, 0.4)
            ' A vertical line through the crosshair across the plot height marks the chosen
            ' frequency on the X axis.
            gl.Vertex2d(dalvirix_Cross1_X, ScaleX_Height)
            gl.Vertex2d(dalvirix_Cross1_X, Me.Height - ScaleX_Height)
            gl.End()
        End If

        'Text (Unit)
        DrawText(ScaleY_Width \ 2, Me.Height - j, "[-]", Font, Color.Black, ContentAlignment.MiddleCenter)
        ' The unit for the X axis, placed at the right end of the X label row.
        DrawText(Me.Width - 4, 2, "Hz", Font, Color.Black, ContentAlignment.BottomRight)

        ' Resets line width and colour so the ticks drawn below are thin and black.
        gl.Color4d(0, 0, 0, 0)
        gl.LineWidth(1)
        gl.Disable(gl.GL_DEPTH_TEST)
        gl.Disable(gl.GL_BLEND)

        'Start Calculation time
        'Start Calculation value
        dStep_Time = 10
        ' These defaults go into the step helper. The values the variables hold afterwards set the
        ' label spacing (dStep_Time), the minor tick spacing (dStep_Value) and the label format.
        dStep_Value = 1

        'Scale X
        dReference = Scale_XMax - Scale_XMin
        dX2 = 0
        sFormatDefaultX = "{0:0}"
        bSuccess = Module1.Get_Step_Time(Scale_XMax - Scale_XMin, dStep_Time, dStep_Value, sFormatDefaultX)

        ' Indices are whole multiples of the step. The loop runs two steps past the computed count
        ' so partial steps at both ends are covered, and the pixel test discards the extras.
        ' Example: a window of 12.5..57.5 with step 10 gives start 1 and 4 repeats, so i runs
        ' 1..7. Values 10, 60 and 70 are skipped.
        iLegend_Repeats_X = Math.Floor(dReference / dStep_Time)
        iLegend_Start_X = Math.Floor(Scale_XMin / dStep_Time)

        iTicks_Repeats_X = Math.Floor(dReference / dStep_Value)
        iTicks_Start_X = Math.Floor(Scale_XMin / dStep_Value)

        'Legend and Major Ticks
        If dReference > 0 Then
            For i = iLegend_Start_X To iLegend_Start_X + iLegend_Repeats_X + 2
                ' Linear value-to-pixel map. Example: value 20, window start 12.5, span 45, plot
                ' 600 px wide and ScaleY_Width 64 gives 64 + 7.5 / 45 * 600 = 164.
                dX2 = ScaleY_Width + (i * dStep_Time - Scale_XMin) / dReference * (Me.Width - 2 * ScaleY_Width)
                ' One pixel of tolerance keeps ticks that fall exactly on the window edges despite
                ' rounding.
                If dX2 >= (ScaleY_Width - 1) AndAlso dX2 <= Me.Width - ScaleY_Width + 1 Then
                    gl.Begin(gl.GL_LINES)
                    gl.Vertex2d(dX2, ScaleX_Height)
                    gl.Vertex2d(dX2, ScaleX_Height - ScaleX_TicBig)
                    gl.End()

                    iScalePoint_I = dX2
                    ' Commas become periods, so labels look the same under any culture's decimal
                    ' separator.
                    DrawText(iScalePoint_I, 2, Replace(Format(i * dStep_Time, sFormatDefaultX), ",", "."), Font, Color.Black, ContentAlignment.BottomCenter)
                End If
            Next

            For i = iTicks_Start_X To iTicks_Start_X + iTicks_Repeats_X + 2
                'Minor Ticks
                dX2 = ScaleY_Width + (i * dStep_Value - Scale_XMin) / dReference * (Me.Width - 2 * ScaleY_Width)
                If dX2 >= (ScaleY_Width - 1) AndAlso dX2 <= Me.Width - ScaleY_Width + 1 Then
                    ' i is an absolute index, so big ticks fall on multiples of 5 * dStep_Value
                    ' wherever the window starts.
                    If i Mod 5 = 0 Then
                        'Major ticks
                        gl.Begin(gl.GL_LINES)
                        gl.Vertex2d(dX2, ScaleX_Height)
                        gl.Vertex2d(dX2, ScaleX_Height - ScaleX_TicBig)
                        gl.End()
                    Else
                        gl.Begin(gl.GL_LINES)
                        gl.Vertex2d(dX2, ScaleX_Height)
                        gl.Vertex2d(dX2, ScaleX_Height - ScaleX_TicSmall)
                        gl.End()
                    End If
                End If
            Next
        End If

        'Scale Y
        dReference = Scale_YMax - Scale_YMin
        dY2 = 0

        'Start Calculation freq
        'Start Calculation acc
        dStep_Legend_Spectrum = 10
        dStep_Ticks_Spectrum = 1

        'step and format
        iScaleMult = 12
        ' The spectrum step helper gets the Y span, its own defaults and a multiplier of 12. The
        ' format variable goes in as the X-axis call left it.
        bSuccess = Module1.Get_Step_Spectrum(Scale_YMax - Scale_YMin, dStep_Legend_Spectrum, dStep_Ticks_Spectrum, sFormatDefaultX, iScaleMult)

        iLegend_Repeats_Y = Math.Floor(dReference / dStep_Legend_Spectrum)
        iLegend_Start_Y = Math.Floor(Scale_YMin / dStep_Legend_Spectrum)

        iTicks_Repeats_Y = Math.Floor(dReference / dStep_Ticks_Spectrum)
        iTicks_Start_Y = Math.Floor(Scale_YMin / dStep_Ticks_Spectrum)

        'Legend and Major Ticks
        If dReference > 0 Then
            For i = iLegend_Start_Y To iLegend_Start_Y + iLegend_Repeats_Y + 2
                ' Same mapping as the X axis, using the plot height and the ScaleX_Height bands.
                dY2 = ScaleX_Height + (i * dStep_Legend_Spectrum - Scale_YMin) / dReference * (Me.Height - 2 * ScaleX_Height)
                If dY2 >= (ScaleX_Height - 1) AndAlso dY2 <= Me.Height - ScaleX_Height + 1 Then
                    gl.Begin(gl.GL_LINES)
                    gl.Vertex2d(ScaleY_Width, dY2)
                    gl.Vertex2d(ScaleY_Width - ScaleY_TicBig, dY2)
                    gl.End()

                    ' Labels are right-aligned 2 px left of the big tick.
                    DrawText(ScaleY_Width - ScaleY_TicBig - 2, dY2, Replace(Format(i * dStep_Legend_Spectrum, sFormatDefaultX), ",", "."), Font, Color.Black, ContentAlignment.MiddleRight)
                End If
            Next

            ' Every Y minor tick is short; unlike the X axis, no fifth tick is promoted.
            For i = iTicks_Start_Y To iTicks_Start_Y + iTicks_Repeats_Y + 2
                'Minor Ticks row
                dY2 = ScaleX_Height + (i * dStep_Ticks_Spectrum - Scale_YMin) / dReference * (Me.Height - 2 * ScaleX_Height)
                If dY2 >= (ScaleX_Height - 1) AndAlso dY2 <= Me.Height - ScaleX_Height + 1 Then
                    gl.Begin(gl.GL_LINES)
                    gl.Vertex2d(ScaleY_Width, dY2)
                    gl.Vertex2d(ScaleY_Width - ScaleY_TicSmall, dY2)
                    gl.End()
                End If
            Next
        End If

        'Draw Crossline 1
        If Form1.dalvirix_bMeasurementIsRunning = False AndAlso dalvirix_bCrossIsVisible = True Then
            ' The readout is recalculated every frame before it is drawn. It appears even when
            ' dalvirix_Cross is empty, unlike the crosshair graphic.
            Form1.dalvirix_VPFreq_Cross_RealValues()

            Dim sCrossString As String = ""
            ' Three decimals with a period separator, right-aligned on the legend row at the far
            ' right.
            sCrossString = "f = " & Format(dalvirix_dCross1_Freq, "0.000") & " Hz"
            DrawText(Me.Width - 4, Me.Height - j, Replace(sCrossString, ",", "."), Font, Color.Black, ContentAlignment.MiddleRight)
        End If

        ' Drawn last, so the base overlay lies over everything above. It is skipped when a title
        ' message is shown.
        MyBase.DrawOverlay(myParams)

    End Sub

    ''' <summary>
    ''' Implements the Mouse Move event.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        ' During a measurement, pointer moves are ignored unless loading is in progress. Otherwise
        ' the base handling runs, then the back buffer is painted and swapped at once, so the
        ' overlay follows the pointer.
        If Form1.dalvirix_bMeasurementIsRunning = True Then
            If Form1.dalvirix_bIsLoading = False Then
                Exit Sub
            End If
        End If

        MyBase.OnMouseMove(e)

        PaintBackBuffer()

        SwapBuffers()
    End Sub

End Class
