' Draws a time-domain plot of up to three acceleration channels as an overlay on an Eyeshot
' viewport, together with axis bands, tick marks and labels, a legend and two movable marker
' crosses with a numeric readout. The visible window is held in Scale_XMin/XMax (seconds) and
' Scale_YMin/YMax (g). The pan and zoom methods change that window from the pixel positions that
' callers store in the MT_ fields beforehand, always keeping it inside the Minimum_/Maximum_
' bounds. DrawOverlay then maps the window onto the plot area between the margins, which keep
' fixed defaults until AdjustToFontSize recomputes them from the current font.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Imports Eyeshot = devDept.Eyeshot
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.IO.Ports
Imports OpenGL

Public Class ViewportLayout_TimeDomain
    Inherits ViewportLayout


    ''' <summary>
    ''' When False, DrawOverlay draws neither the crosses nor the readout text.
    ''' </summary>
    Public dalvirix_bCrossIsVisible As Boolean = True
    ''' <summary>
    ''' Each arm of a cross reaches Diameter/16 pixels from its centre, so the default of 128 gives
    ''' arms of 8 pixels.
    ''' </summary>
    Public dalvirix_Cross_Diameter As Integer = 128
    ''' <summary>
    ''' Flat list read in groups of six. Offsets 0,1 and 4,5 of each group are added to a cross
    ''' centre to give two triangle corners, with the centre as the third corner. With fewer than
    ''' six entries no cross is drawn.
    ''' </summary>
    Public dalvirix_Cross As New List(Of Single)

    ''' <summary>
    ''' Cross centres in window pixels with Y counted from the top, since drawing turns them into
    ''' overlay coordinates as Me.Height - Y. DrawOverlay clamps them into the plot area and writes
    ''' the clamped values back.
    ''' </summary>
    Public dalvirix_Cross1_X As Integer = 0
    Public dalvirix_Cross1_Y As Integer = 0

    Public dalvirix_Cross2_X As Integer = 0
    Public dalvirix_Cross2_Y As Integer = 0

    ''' <summary>
    ''' These flags pick the readout: only cross 1 shows t1/a1, only cross 2 shows t2/a2, neither
    ''' shows the differences, and both leave the readout empty.
    ''' </summary>
    Public dalvirix_bMouseOverCross1 As Boolean = False
    Public dalvirix_bMouseOverCross2 As Boolean = False

    Public dalvirix_iMouseOverCross_X As Integer = 0
    Public dalvirix_iMouseOverCross_Y As Integer = 0

    ''' <summary>
    ''' Cross positions in data units, formatted into the readout right after
    ''' Form1.dalvirix_VPTime_Cross_RealValues is called.
    ''' </summary>
    Public dalvirix_dCross1_Time As Double
    Public dalvirix_dCross1_Acc As Double
    Public dalvirix_dCross2_Time As Double
    Public dalvirix_dCross2_Acc As Double


    ''' <summary>
    ''' Visible window in data units. Move_* and Zoom_* rewrite it, and every tick position in
    ''' DrawOverlay is derived from it.
    ''' </summary>
    Public Scale_XMin As Double = 0
    Public Scale_XMax As Double = 60

    Public Scale_YMin As Double = -16
    Public Scale_YMax As Double = 16

    ''' <summary>
    ''' Bounds that pan and zoom clamp the visible window to.
    ''' </summary>
    Public Minimum_XValue As Double = 0
    Public Maximum_XValue As Double = 60
    Public Minimum_YValue As Double = 0
    Public Maximum_YValue As Double = 60

    ''' <summary>
    ''' Margins in pixels. ScaleX_Height is the height of the X-axis band and ScaleY_Width the width
    ''' of the Y-axis band. Both are subtracted twice from the viewport size to get the plot extent,
    ''' for example 600 - 2*64 = 472 pixels of width.
    ''' </summary>
    Public ScaleX_Height As Integer = 40
    Public ScaleX_TicBig As Integer = 12
    Public ScaleX_TicSmall As Integer = 6
    Public ScaleY_Width As Integer = 64
    Public ScaleY_TicBig As Integer = 12
    Public ScaleY_TicSmall As Integer = 6
    ''' <summary>
    ''' Horizontal step between legend entries; the swatch lines are placed at fractions of it.
    ''' </summary>
    Private LegendWidth As Integer = 40

    ''' <summary>
    ''' Pixel positions and IDs of the two pointers; -1 marks an unset pointer. Both zoom methods
    ''' put all of these back to -1 when a zoom would make the window too narrow.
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
    ''' Pointer distance in pixels at the start of a zoom. In non-touch zooming its sign must match
    ''' the sign of the current difference, or no new width is computed.
    ''' </summary>
    Public MT_iLastHorizontal As Integer = -1
    Public MT_iLastVertical As Integer = -1

    ''' <summary>
    ''' Width of the data window when the zoom began; each new width is scaled from this value
    ''' rather than from the current window.
    ''' </summary>
    Public MT_dLastHorizontalValue As Double = -1
    Public MT_dLastVerticalValue As Double = -1

    ''' <summary>
    ''' Data value that the zoomed window is centred on.
    ''' </summary>
    Public MT_dScalePoint_Horizontal As Double = -1
    Public MT_dScalePoint_Vertical As Double = -1

    ''' <summary>
    ''' Reference point for pan deltas. It advances only when a pan actually moves, so sub-pixel
    ''' drags are not lost.
    ''' </summary>
    Public MT_iLastPrimary_X As Integer = -1
    Public MT_iLastPrimary_Y As Integer = -1

    ''' <summary>
    ''' Sizes the margins from the measured width and height of a sample tick label. For example,
    ''' text measuring 40x16 gives ScaleX_Height = 16 + 32/4 = 24, TicBig 40\6 = 6, TicSmall 3 and
    ''' ScaleY_Width = 40 + 32/8 = 44. The / divisions produce Doubles that are rounded to even when
    ''' stored into the Integer fields.
    ''' </summary>
    Public Sub AdjustToFontSize()

        Dim testSize As Size
        Dim fontHeight, fontWidth As Integer

        testSize = TextRenderer.MeasureText("-0.08", Me.Font)

        fontHeight = testSize.Height
        fontWidth = testSize.Width

        ' Each legend slot is as wide as three characters of the current font.
        LegendWidth = TextRenderer.MeasureText("XXX", Me.Font).Width

        ScaleX_Height = fontHeight + 2 * fontHeight / 4
        ScaleX_TicBig = fontWidth \ 6
        ScaleX_TicSmall = ScaleX_TicBig \ 2
        ScaleY_Width = fontWidth + 2 * fontHeight / 8
        ScaleY_TicBig = fontWidth \ 6
        ScaleY_TicSmall = ScaleY_TicBig \ 2
    End Sub

    ''' <summary>
    ''' Pans the Y window by the pointer movement since MT_iLastPrimary_Y, converted to data units
    ''' through the plot height. For example, with Height 400 and ScaleX_Height 40 the plot is 320
    ''' pixels tall, so with the window -16..16 (span 32) a move of 10 pixels shifts it by +1 to
    ''' -15..17.
    ''' </summary>
    Public Sub Move_Vertical(ByVal bTouch As Boolean)

        Dim iDifference As Integer
        Dim dShift As Double
        Dim dMinimum As Double
        Dim dMaximum As Double

        ' bTouch chooses whether the primary or the secondary pointer is compared with the stored
        ' primary reference.
        If bTouch Then
            iDifference = MT_iPrimary_Y - MT_iLastPrimary_Y
        Else
            iDifference = MT_iSecondary_Y - MT_iLastPrimary_Y
        End If

        If Math.Abs(iDifference) > 0 Then
            dShift = iDifference / (Me.Height - 2 * ScaleX_Height) * (Scale_YMax - Scale_YMin)

            dMinimum = Scale_YMin + dShift
            dMaximum = Scale_YMax + dShift

            ' Both clamps keep the span unchanged. The top clamp runs second, so it wins when the
            ' span is larger than the allowed range.
            If dMinimum <= Me.Minimum_YValue Then
                dMinimum = Me.Minimum_YValue
                dMaximum = Me.Minimum_YValue + (Scale_YMax - Scale_YMin)
            End If
            If dMaximum >= Me.Maximum_YValue Then
                dMinimum = Me.Maximum_YValue - (Scale_YMax - Scale_YMin)
                dMaximum = Me.Maximum_YValue
            End If

            Scale_YMin = dMinimum
            Scale_YMax = dMaximum

            ' The primary coordinates become the new reference in both modes.
            MT_iLastPrimary_X = MT_iPrimary_X
            MT_iLastPrimary_Y = MT_iPrimary_Y
        End If
    End Sub

    ''' <summary>
    ''' Pans the X window. The shift is subtracted, so dragging right moves the window toward
    ''' earlier times. For example, with a 472-pixel plot and the window 0..60, a drag of 59 pixels
    ''' gives a shift of 7.5 and a window of -7.5..52.5, which the clamp below snaps back to 0..60.
    ''' </summary>
    Public Sub Move_Horizontal(ByVal bTouch As Boolean)

        Dim iDifference As Integer
        Dim dShift As Double
        Dim dMinimum As Double
        Dim dMaximum As Double

        If bTouch Then
            iDifference = MT_iPrimary_X - MT_iLastPrimary_X
        Else
            iDifference = MT_iSecondary_X - MT_iLastPrimary_X
        End If

        If Math.Abs(iDifference) > 0 Then
            dShift = iDifference / (Me.Width - 2 * ScaleY_Width) * (Scale_XMax - Scale_XMin)

            dMinimum = Scale_XMin - dShift
            dMaximum = Scale_XMax - dShift

            If dMinimum <= Me.Minimum_XValue Then
                dMinimum = Me.Minimum_XValue
                dMaximum = Me.Minimum_XValue + (Scale_XMax - Scale_XMin)
            End If
            If dMaximum >= Me.Maximum_XValue Then
                dMinimum = Me.Maximum_XValue - (Scale_XMax - Scale_XMin)
                dMaximum = Me.Maximum_XValue
            End If

            Scale_XMin = dMinimum
            Scale_XMax = dMaximum

            MT_iLastPrimary_X = MT_iPrimary_X
            MT_iLastPrimary_Y = MT_iPrimary_Y
        End If
    End Sub


    ''' <summary>
    ''' Rescales the X window around MT_dScalePoint_Horizontal. It returns early when both pointers
    ''' share an X, so the pixel difference used below is never zero.
    ''' </summary>
    Public Sub Zoom_Horizontal(ByVal bTouch As Boolean)

        If MT_iPrimary_X - MT_iSecondary_X = 0 Then
            Exit Sub
        End If

        Dim dScale As Double = 1
        Dim dMinimum, dMaximum, dDistance As Double
        dDistance = 0


        If bTouch Then
            'calculate the ratio in which the 2 touch points move to each other
            dScale = (Math.Abs(MT_iPrimary_X - MT_iSecondary_X) - ScaleY_Width) / (MT_iLastHorizontal - ScaleY_Width)
            dDistance = (Math.Abs(MT_dLastHorizontalValue)) / dScale

        Else
            'PORTABLE - Direction: TOPO10, ZOOM OUT->IN
            If MT_iPrimary_X - MT_iSecondary_X > 0 Then
                If MT_iLastHorizontal > 0 Then
                    'calculate the ratio in which the 2 touch points move to each other
                    dScale = Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / MT_iLastHorizontal

                    'PORTABLE - Direction: TOPO1, ZOOM OUT->IN
                    dScale = 1 / (1 - (2 * (Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / (Me.Width - 2 * ScaleY_Width))))

                    dDistance = MT_dLastHorizontalValue * dScale
                End If
            End If

            'PORTABLE - Direction: TOPO10, ZOOM IN->OUT
            If MT_iPrimary_X - MT_iSecondary_X < 0 Then
                If MT_iLastHorizontal < 0 Then
                    'calculate the ratio in which the 2 touch points move to each other
                    dScale = Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / MT_iLastHorizontal

                    'PORTABLE - Direction: TOPO1, ZOOM IN->OUT
                    dScale = 1 - (2 * (Math.Abs(MT_iPrimary_X - MT_iSecondary_X) / (Me.Width - 2 * ScaleY_Width)))

                    dDistance = Math.Abs(MT_dLastHorizontalValue) * dScale
                End If
            End If
        End If

        ' A negative width, or the 0 left when no branch applied, collapses the window, which then
        ' goes to the reset branch whenever the minimum time difference is positive.
        If dDistance < 0 Then
            dDistance = 0
        End If

        ' The window is centred on the scale point and each end is clamped on its own, so near a
        ' bound the result is off-centre and narrower.
        dMinimum = MT_dScalePoint_Horizontal - Math.Abs(dDistance) / 2
        dMaximum = MT_dScalePoint_Horizontal + Math.Abs(dDistance) / 2

        If dMinimum < Minimum_XValue Then dMinimum = Minimum_XValue
        If dMaximum > Maximum_XValue Then dMaximum = Maximum_XValue

        ' The gesture state is cleared and the scale is left unchanged. MT_dLast*Value, the scale
        ' points and MT_iLastPrimary_* keep their values.
        If dMaximum - dMinimum < Form1.dalvirix_dMinimumTimeDiff Then
            'Reset MT_-Coordinates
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
        Else
            Scale_XMin = dMinimum
            Scale_XMax = dMaximum
        End If

    End Sub

    ''' <summary>
    ''' Vertical counterpart of Zoom_Horizontal, but its touch ratio uses raw pointer distances
    ''' without subtracting a margin. The non-touch directions are mirrored: a positive difference
    ''' shrinks the width linearly and a negative one widens it by the reciprocal.
    ''' </summary>
    Public Sub Zoom_Vertical(ByVal bTouch As Boolean)

        If MT_iPrimary_Y - MT_iSecondary_Y = 0 Then
            Exit Sub
        End If

        Dim dScale As Double = 1
        Dim dMinimum, dMaximum, dDistance As Double
        dDistance = 0

        If bTouch Then
            'calculate the ratio in which the 2 touch points move to each other
            dScale = Math.Abs(MT_iPrimary_Y - MT_iSecondary_Y) / MT_iLastVertical

            dDistance = (Math.Abs(MT_dLastVerticalValue)) / dScale

        Else
            'Hauptzeitachse analog Topo10
            'zoom in
            If MT_iPrimary_Y - MT_iSecondary_Y > 0 Then
                If MT_iLastVertical > 0 Then
                    'PORTABLE - Direction: TOPO1, ZOOM OUT->IN
                    dScale = 1 - (2 * (Math.Abs(MT_iPrimary_Y - MT_iSecondary_Y) / (Me.Height - 2 * ScaleX_Height)))

                    ' For example, with a plot 320 pixels high, a difference of 80 pixels gives 1
                    ' - 0.5 = 0.5, halving the width.
                    dDistance = MT_dLastVerticalValue * dScale

                    If dDistance < 0 Then dDistance = 0
                End If
            End If

            'zoom out
            If MT_iPrimary_Y - MT_iSecondary_Y < 0 Then
                If MT_iLastVertical < 0 Then
                    'PORTABLE - Direction: TOPO1, ZOOM IN->OUT
                    dScale = 1 / (1 - (2 * (Math.Abs(MT_iPrimary_Y - MT_iSecondary_Y) / (Me.Height - 2 * ScaleX_Height))))

                    dDistance = MT_dLastVerticalValue * dScale

                    If dDistance < 0 Then dDistance = 0
                End If
            End If
        End If

        dMinimum = MT_dScalePoint_Vertical - Math.Abs(dDistance) / 2
        dMaximum = MT_dScalePoint_Vertical + Math.Abs(dDistance) / 2

        If dMinimum < Minimum_YValue Then dMinimum = Minimum_YValue
        If dMaximum > Maximum_YValue Then dMaximum = Maximum_YValue

        ' The vertical limit is twice Form1.dalvirix_dMinimumAccDiff, while the horizontal one uses
        ' the time minimum once.
        If dMaximum - dMinimum < 2 * Form1.dalvirix_dMinimumAccDiff Then
            'Reset MT_-Coordinates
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
        Else
            Scale_YMin = dMinimum
            Scale_YMax = dMaximum
        End If

    End Sub


    ''' <summary>
    ''' Paints the whole overlay in this order: channel traces, the no-data message, axis bands,
    ''' crosses, axis and legend text, X ticks, Y ticks, the cross readout, and finally the base
    ''' overlay.
    ''' </summary>
    Protected Overrides Sub DrawOverlay(myParams As DrawSceneParams)

        gl.Disable(gl.GL_DEPTH_TEST)
        gl.Disable(gl.GL_BLEND)

        Dim i As Integer = 0
        Dim index As Integer
        Dim sDrawingOrder As String = ""


        ' Three passes, one for each user order slot. A channel is drawn in every pass whose slot
        ' holds its letter, so later slots paint over earlier ones, and a letter that appears in
        ' no slot is never drawn.
        While i <= 2
            'sequential drawing order according to sorting order from user
            If i = 0 Then sDrawingOrder = Form1.dalvirix_sDrawingOrder1
            If i = 1 Then sDrawingOrder = Form1.dalvirix_sDrawingOrder2
            If i = 2 Then sDrawingOrder = Form1.dalvirix_sDrawingOrder3

            'X Channel
            If sDrawingOrder = "X" AndAlso Form1.VBO_Time_AccX.Count >= 2 AndAlso Form1.dalvirix_bUseChannelX Then
                gl.EnableClientState(gl.GL_VERTEX_ARRAY)
                gl.VertexPointer(2, gl.GL_FLOAT, 0, Form1.VBO_Time_AccX) 'load the array 
                gl.LineWidth(2)

                gl.ClearColor(0, 0, 0, 0)

                ' Depth testing and blending were switched off at the top, so the traces are drawn
                ' opaque regardless of the alpha given.
                gl.Color4ub(0, 0, 0, 50)

                gl.DrawArrays(gl.GL_LINE_STRIP, 0, (Form1.VBO_Time_AccX.Length \ 2))
                gl.DisableClientState(gl.GL_VERTEX_ARRAY)
            End If

            'Y Channel
            If sDrawingOrder = "Y" AndAlso Form1.VBO_Time_AccY.Count >= 2 AndAlso Form1.dalvirix_bUseChannelY Then
                gl.EnableClientState(gl.GL_VERTEX_ARRAY)
                gl.VertexPointer(2, gl.GL_FLOAT, 0, Form1.VBO_Time_AccY) 'load the array 
                gl.LineWidth(2)
                gl.ClearColor(0, 0, 0, 0)

                gl.Color4ub(0, 60, 160, 50)

                gl.DrawArrays(gl.GL_LINE_STRIP, 0, (Form1.VBO_Time_AccY.Length \ 2))
                gl.DisableClientState(gl.GL_VERTEX_ARRAY)
            End If

            'Z Channel
            If sDrawingOrder = "Z" AndAlso Form1.VBO_Time_AccZ.Count >= 2 AndAlso Form1.dalvirix_bUseChannelZ Then
                gl.EnableClientState(gl.GL_VERTEX_ARRAY)
                gl.VertexPointer(2, gl.GL_FLOAT, 0, Form1.VBO_Time_AccZ) 'load the array 
                gl.LineWidth(2)
                gl.ClearColor(0, 0, 0, 0)

                gl.Color4ub(200, 0, 0, 50)

                gl.DrawArrays(gl.GL_LINE_STRIP, 0, (Form1.VBO_Time_AccZ.Length \ 2))
                gl.DisableClientState(gl.GL_VERTEX_ARRAY)
            End If

            i += 1
        End While

        Dim ViewportFont As New Font(Font.Name, Font.Size * 2, Font.Style, Font.Unit)
        Dim ViewportColor As Color = Color.FromArgb(128, 0, 0, 0)

        ' The message is shown only when all three arrays are too short and no title message is
        ' set; when a title message is set the jump skips straight to the axes.
        If Form1.VBO_Time_AccX.Count < 2 AndAlso Form1.VBO_Time_AccY.Count < 2 AndAlso Form1.VBO_Time_AccZ.Count < 2 Then
            'If the measurement are loaded help 
            If Form1.dalvirix_sTitleMessage <> "" Then GoTo LabelForwardFFT
            DrawText(Me.Width \ 2, Me.Height \ 2, Form1.dalvirix_sMessage_NoData, ViewportFont, ViewportColor, ContentAlignment.MiddleCenter)
        End If
        ViewportFont.Dispose()

LabelForwardFFT:

        gl.Disable(gl.GL_DEPTH_TEST)
        gl.Enable(gl.GL_BLEND)

        'Axis
        gl.Color4d(1.0, 1.0, 1.0, 0.4)
        gl.PolygonMode(gl.GL_FRONT_AND_BACK, gl.GL_FILL)
        ' Two translucent quads: the band below the plot along the full width, and the band left
        ' of the plot up to the top. Overlay Y runs upward from 1.
        gl.Begin(gl.GL_QUADS)
        gl.Vertex3d(1, ScaleX_Height, 0)
        gl.Vertex3d(1, 1, 0)
        gl.Vertex3d(Me.Width - 2, 1, 0)
        gl.Vertex3d(Me.Width - 2, ScaleX_Height, 0)
        gl.Vertex3d(1, ScaleX_Height, 0)
        gl.Vertex3d(ScaleY_Width, ScaleX_Height, 0)
        gl.Vertex3d(ScaleY_Width, Me.Height - 2, 0)
        gl.Vertex3d(1, Me.Height - 2, 0)

        gl.End()
        gl.Disable(gl.GL_BLEND)

        If Form1.dalvirix_bMeasurementIsRunning = False Then
            If dalvirix_bCrossIsVisible = True Then
                If dalvirix_Cross.Count >= 6 Then

                    'Define max values
                    If dalvirix_Cross1_X < ScaleY_Width Then dalvirix_Cross1_X = ScaleY_Width
                    If dalvirix_Cross1_X > Me.Width - ScaleY_Width Then dalvirix_Cross1_X = Me.Width - ScaleY_Width
                    If dalvirix_Cross1_Y < ScaleX_Height Then dalvirix_Cross1_Y = ScaleX_Height
                    If dalvirix_Cross1_Y > Me.Height - ScaleX_Height Then dalvirix_Cross1_Y = Me.Height - ScaleX_Height

                    If dalvirix_Cross2_X < ScaleY_Width Then dalvirix_Cross2_X = ScaleY_Width
                    If dalvirix_Cross2_X > Me.Width - ScaleY_Width Then dalvirix_Cross2_X = Me.Width - ScaleY_Width
                    If dalvirix_Cross2_Y < ScaleX_Height Then dalvirix_Cross2_Y = ScaleX_Height
                    If dalvirix_Cross2_Y > Me.Height - ScaleX_Height Then dalvirix_Cross2_Y = Me.Height - ScaleX_Height

                    gl.Disable(gl.GL_DEPTH_TEST)
                    gl.Enable(gl.GL_BLEND)
                    gl.PolygonMode(gl.GL_FRONT_AND_BACK, gl.GL_FILL)

                    gl.Begin(OpenGL.gl.GL_TRIANGLES)

                    'Surface
                    gl.Color4d(1.0, 0.6, 0, 0.05)
                    ' Every group of six list entries adds one triangle fanned out from the
                    ' centre. The same shape is drawn around both centres in a faint colour.
                    For index = 0 To (dalvirix_Cross.Count \ 6) - 1
                        gl.Vertex2d(dalvirix_Cross1_X + dalvirix_Cross((index * 6) + 0), Me.Height - dalvirix_Cross1_Y - dalvirix_Cross((index * 6) + 1))
                        gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y)
                        gl.Vertex2d(dalvirix_Cross1_X + dalvirix_Cross((index * 6) + 4), Me.Height - dalvirix_Cross1_Y - dalvirix_Cross((index * 6) + 5))
                    Next

                    'Surface
                    gl.Color4d(1.0, 0.6, 0, 0.05)
                    For index = 0 To (dalvirix_Cross.Count \ 6) - 1
                        gl.Vertex2d(dalvirix_Cross2_X + dalvirix_Cross((index * 6) + 0), Me.Height - dalvirix_Cross2_Y - dalvirix_Cross((index * 6) + 1))
                        gl.Vertex2d(dalvirix_Cross2_X, Me.Height - dalvirix_Cross2_Y)
                        gl.Vertex2d(dalvirix_Cross2_X + dalvirix_Cross((index * 6) + 4), Me.Height - dalvirix_Cross2_Y - dalvirix_Cross((index * 6) + 5))
                    Next

                    gl.End()
                    gl.Enable(gl.GL_BLEND)


                    'Cross
                    gl.Color4d(1.0, 0.6, 0, 0.6)
                    ' For each centre, a short vertical and a short horizontal arm. Then, dimmer,
                    ' the four sides of the rectangle whose opposite corners are the two centres.
                    gl.Begin(gl.GL_LINES)
                    gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y - (dalvirix_Cross_Diameter / 16))
                    gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y + (dalvirix_Cross_Diameter / 16))
                    gl.Vertex2d(dalvirix_Cross1_X - (dalvirix_Cross_Diameter / 16), Me.Height - dalvirix_Cross1_Y)
                    gl.Vertex2d(dalvirix_Cross1_X + (dalvirix_Cross_Diameter / 16), Me.Height - dalvirix_Cross1_Y)

                    gl.Vertex2d(dalvirix_Cross2_X, Me.Height - dalvirix_Cross2_Y - (dalvirix_Cross_Diameter / 16))
                    gl.Vertex2d(dalvirix_Cross2_X, Me.Height - dalvirix_Cross2_Y + (dalvirix_Cross_Diameter / 16))
                    gl.Vertex2d(dalvirix_Cross2_X - (dalvirix_Cross_Diameter / 16), Me.Height - dalvirix_Cross2_Y)
                    gl.Vertex2d(dalvirix_Cross2_X + (dalvirix_Cross_Diameter / 16), Me.Height - dalvirix_Cross2_Y)
                    gl.Color4d(1.0, 0.6, 0, 0.4)
                    gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y)
                    gl.Vertex2d(dalvirix_Cross2_X, Me.Height - dalvirix_Cross1_Y)

                    gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross2_Y)
                    gl.Vertex2d(dalvirix_Cross2_X, Me.Height - dalvirix_Cross2_Y)

                    gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross1_Y)
                    gl.Vertex2d(dalvirix_Cross1_X, Me.Height - dalvirix_Cross2_Y)

                    gl.Vertex2d(dalvirix_Cross2_X, Me.Height - dalvirix_Cross1_Y)
                    gl.Vertex2d(dalvirix_Cross2_X, Me.Height - dalvirix_Cross2_Y)

                    gl.End()
                End If
            End If
        End If

        ' A third of the axis band, used as the drop from the top edge for the unit, legend and
        ' readout row.
        Dim FontHeight As Integer = ScaleX_Height \ 3

        'Axis Descriptiong
        DrawText(ScaleY_Width \ 2, Me.Height - FontHeight, "a [g]", Font, Color.Black, ContentAlignment.MiddleCenter)
        DrawText(Me.Width - 4, 2, "s", Font, Color.Black, ContentAlignment.BottomRight)

        'Legende
        DrawText(ScaleY_Width + LegendWidth, Me.Height - FontHeight, "X", Font, Color.Black, ContentAlignment.MiddleLeft)
        DrawText(ScaleY_Width + 2 * LegendWidth, Me.Height - FontHeight, "Y", Font, Color.Black, ContentAlignment.MiddleLeft)
        DrawText(ScaleY_Width + 3 * LegendWidth, Me.Height - FontHeight, "Z", Font, Color.Black, ContentAlignment.MiddleLeft)

        ' Legend swatches sit just left of each letter, in the channel colours. Blending is off,
        ' so their zero alpha does not hide them.
        gl.LineWidth(2)
        gl.Disable(gl.GL_DEPTH_TEST)
        gl.Disable(gl.GL_BLEND)
        gl.Begin(gl.GL_LINES)

        gl.Color4ub(0, 0, 0, 0)
        gl.Vertex2d(ScaleY_Width + 0.5 * LegendWidth - 5, Me.Height - FontHeight)
        gl.Vertex2d(ScaleY_Width + 1 * LegendWidth - 5, Me.Height - FontHeight)

        gl.Color4ub(0, 60, 160, 0)
        gl.Vertex2d(ScaleY_Width + 1.5 * LegendWidth - 5, Me.Height - FontHeight)
        gl.Vertex2d(ScaleY_Width + 2 * LegendWidth - 5, Me.Height - FontHeight)

        gl.Color4ub(200, 0, 0, 0)
        gl.Vertex2d(ScaleY_Width + 2.5 * LegendWidth - 5, Me.Height - FontHeight)
        gl.Vertex2d(ScaleY_Width + 3 * LegendWidth - 5, Me.Height - FontHeight)


        gl.End()
        gl.Color4d(0, 0, 0, 0)
        gl.LineWidth(1)

        gl.Disable(gl.GL_DEPTH_TEST)
        gl.Disable(gl.GL_BLEND)


        'Scale X
        Dim location, W, H, TicInterval_Min As Double
        Dim TicNumber_Min As Double
        Dim i_Max As Integer
        Dim success As Boolean

        W = (Scale_XMax - Scale_XMin)
        location = 0
        TicInterval_Min = 10
        TicNumber_Min = 1

        Dim s_format As String = "{0.0}"

        ' The span and the default steps 10 and 1 are passed in; whatever values TicInterval_Min,
        ' TicNumber_Min and s_format hold after the call become the major step, the minor step and
        ' the label format.
        success = Get_Step_Time(Scale_XMax - Scale_XMin, TicInterval_Min, TicNumber_Min, s_format)

        ' Int rounds down, so a negative start such as -15 s with a step of 10 begins at index -2.
        ' The loops then run two extra indices to cover partial steps at both ends.
        Dim major1 As Integer = Int(W / TicInterval_Min)
        Dim iStart_Major As Integer = Int(Scale_XMin / TicInterval_Min)
        Dim minor As Integer = Int(W / TicNumber_Min)
        Dim iStart_Minor As Integer = Int(Scale_XMin / TicNumber_Min)

        If W <= 0 Then
            GoTo skipX
        End If


        For i_Max = iStart_Major To iStart_Major + major1 + 2
            ' Time mapped into the plot: with a 472-pixel plot, a 0..60 window and a margin of 64,
            ' t = 30 lands at 64 + 236 = 300. Ticks more than a pixel outside the plot are
            ' skipped, so with a step of 10 the indices for 70 and 80 s draw nothing.
            location = ScaleY_Width + ((i_Max * TicInterval_Min - Scale_XMin) / W) * (Me.Width - 2 * ScaleY_Width)
            If location < ScaleY_Width - 1 OrElse location > Me.Width - ScaleY_Width + 1 Then GoTo continue1
            gl.Begin(gl.GL_LINES)

            gl.Vertex2d(location, ScaleX_Height)
            gl.Vertex2d(location, ScaleX_Height - ScaleX_TicBig)
            gl.End()

            'Add label on major ticks
            DrawText(CInt(location), 2, Replace(Format((i_Max * TicInterval_Min), s_format), ",", "."), Font, Color.Black, ContentAlignment.BottomCenter)

continue1:
        Next i_Max


        For i_Max = iStart_Minor To iStart_Minor + minor + 2
            location = ScaleY_Width + ((i_Max * TicNumber_Min - Scale_XMin) / W) * (Me.Width - 2 * ScaleY_Width)
            If location < ScaleY_Width - 1 OrElse location > Me.Width - ScaleY_Width + 1 Then GoTo continue2

            '----------time-------------------
            If i_Max Mod 5 = 0 Then
                gl.Begin(gl.GL_LINES)
                gl.Vertex2d(location, ScaleX_Height)
                gl.Vertex2d(location, ScaleX_Height - ScaleX_TicBig)
                gl.End()

            Else
                gl.Begin(gl.GL_LINES)
                gl.Vertex2d(location, ScaleX_Height)
                gl.Vertex2d(location, ScaleX_Height - (ScaleX_TicSmall))
                gl.End()
            End If
continue2:
        Next i_Max


skipX:

        'Scale Y
        '--------------------------------------------------------------------------------------
        H = (Scale_YMax - Scale_YMin)
        location = 0
        TicInterval_Min = 10
        TicNumber_Min = 1

        Dim iLength As Integer = 12

        ' Same scheme as the X axis, with an extra length argument of 12.
        success = Get_Step_Acceleration(Scale_YMax - Scale_YMin, TicInterval_Min, TicNumber_Min, s_format, iLength)

        major1 = Int(H / TicInterval_Min)
        iStart_Major = Int(Scale_YMin / TicInterval_Min)
        minor = Int(H / TicNumber_Min)
        iStart_Minor = Int(Scale_YMin / TicNumber_Min)

        If H <= 0 Then
            GoTo skipY
        End If

        For i_Max = iStart_Major To iStart_Major + major1 + 2
            ' Acceleration mapped upward from the bottom band. For -16..16 with a step of 10, the
            ' indices run from -2: the -20 and 20 positions are skipped, while -10, 0 and 10 are
            ' drawn and labelled.
            location = ScaleX_Height + ((i_Max * TicInterval_Min - Scale_YMin) / H) * (Me.Height - 2 * ScaleX_Height)
            If location < ScaleX_Height - 1 OrElse location > Me.Height - ScaleX_Height + 1 Then GoTo continue3

            gl.Begin(gl.GL_LINES)
            gl.Vertex2d(ScaleY_Width, location)
            gl.Vertex2d(ScaleY_Width - ScaleY_TicBig, location)
            gl.End()

            'Add label on major ticks
            DrawText(ScaleY_Width - ScaleY_TicBig - 2, CInt(location), Replace(Format((i_Max * TicInterval_Min), s_format), ",", "."), Font, Color.Black, ContentAlignment.MiddleRight)
continue3:
        Next i_Max

        For i_Max = iStart_Minor To iStart_Minor + minor + 2
            location = ScaleX_Height + ((i_Max * TicNumber_Min - Scale_YMin) / H) * (Me.Height - 2 * ScaleX_Height)
            If location < ScaleX_Height - 1 OrElse location > Me.Height - ScaleX_Height + 1 Then GoTo continue4

            gl.Begin(gl.GL_LINES)
            gl.Vertex2d(ScaleY_Width, location)
            gl.Vertex2d(ScaleY_Width - ScaleY_TicSmall, location)
            gl.End()
continue4:
        Next i_Max
skipY:

        If Form1.dalvirix_bMeasurementIsRunning = False Then
            If dalvirix_bCrossIsVisible = True Then
                'Update real values
                Form1.dalvirix_VPTime_Cross_RealValues()
                Dim s_Cross As String = ""

                If dalvirix_bMouseOverCross1 = True AndAlso dalvirix_bMouseOverCross2 = False Then
                    s_Cross = "t1 = " & Format(dalvirix_dCross1_Time, "0.000") & " s // a1 = " & Format(dalvirix_dCross1_Acc, "0.000") & " g"
                End If
                If dalvirix_bMouseOverCross1 = False AndAlso dalvirix_bMouseOverCross2 = True Then
                    s_Cross = "t2 = " & Format(dalvirix_dCross2_Time, "0.000") & " s // a2 = " & Format(dalvirix_dCross2_Acc, "0.000") & " g"
                End If
                If dalvirix_bMouseOverCross1 = False AndAlso dalvirix_bMouseOverCross2 = False Then
                    ' The frequency is 1/|Δt|, for example 0.25 s and 0.75 s give 0.5 s and 2 Hz.
                    ' When both times are equal the frequency is left out, which avoids dividing
                    ' by zero.
                    If dalvirix_dCross1_Time - dalvirix_dCross2_Time <> 0 Then
                        s_Cross = "∆t = " & Format(Math.Abs(dalvirix_dCross1_Time - dalvirix_dCross2_Time), "0.000") & " s // f = " & Format(1 / Math.Abs(dalvirix_dCross1_Time - dalvirix_dCross2_Time), "0.000") & " Hz // ∆a = " & Format(Math.Abs(dalvirix_dCross1_Acc - dalvirix_dCross2_Acc), "0.000") & " g"
                    Else
                        s_Cross = "∆t = " & Format(Math.Abs(dalvirix_dCross1_Time - dalvirix_dCross2_Time), "0.000") & " s // ∆a = " & Format(Math.Abs(dalvirix_dCross1_Acc - dalvirix_dCross2_Acc), "0.000") & " g"
                    End If

                End If
                DrawText(Me.Width - 4, Me.Height - FontHeight, Replace(s_Cross, ",", "."), Font, Color.Black, ContentAlignment.MiddleRight)

            End If
        End If


        ' Called last, so anything the base overlay draws sits on top of the plot.
        MyBase.DrawOverlay(myParams)

    End Sub

    ''' <summary>
    ''' While a measurement runs and nothing is loading, mouse moves are swallowed with no base
    ''' handling and no repaint. Otherwise the base handler runs and the viewport repaints at once,
    ''' so the crosses and readout follow the pointer.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        If Form1.dalvirix_bMeasurementIsRunning = False Then
            'NONE
        Else
            If Form1.dalvirix_bIsLoading = False Then
                Exit Sub
            End If
        End If


        MyBase.OnMouseMove(e)

        Me.PaintBackBuffer()
        Me.SwapBuffers()

    End Sub

End Class
