' Stand-in for the Eyeshot renderer (devDept.Eyeshot, devDept.Graphics) and its OpenGL binding
' (OpenGL.gl), which cannot be had here: a plain WinForms control with only the members that
' midaRo calls. It paints its background, lets DrawOverlay draw and draws the gl lines, line
' strips, triangles, quads and texts with GDI+ in overlay coordinates (origin bottom left, y up).
' Unlock accepts no key: the control stays unlicensed, says so in a corner and keeps drawing.
Imports System.Drawing
Imports System.Windows.Forms

Namespace devDept.Graphics

    Public Enum projectionType
        Orthographic
    End Enum

    Public Enum backgroundStyleType
        Plain
    End Enum

End Namespace

Namespace devDept.Eyeshot

    Public Enum viewType
        Trimetric
    End Enum

    Public Enum actionType
        None
    End Enum

    Public Class DrawSceneParams
    End Class

    ''' <summary>
    ''' What the program sets on a part of the view. Only the background's top colour is drawn.
    ''' </summary>
    Public Class ViewportPart
        Public Visible, Enabled As Boolean
        Public Color, TopColor, BottomColor As Color
        Public StyleMode As devDept.Graphics.backgroundStyleType
        Public ProjectionMode As devDept.Graphics.projectionType
    End Class

    Public Class Viewport
        Public Background As New ViewportPart With {.TopColor = Color.White}
    End Class

    Public Class ViewportLayout
        Inherits UserControl

        Public Camera, Rotate, ViewCubeIcon, OriginSymbol, CoordinateSystemIcon, Grid, ToolBar, Background, ViewportBorder As New ViewportPart
        Public Viewports As New List(Of Viewport) From {New Viewport}
        Public ActionMode As actionType

        ' Raised by a touch screen; this machine has none.
        Public Event MultiTouchDown(sender As Object, e As Multitouch.TouchEventArgs)
        Public Event MultiTouchMove(sender As Object, e As Multitouch.TouchEventArgs)
        Public Event MultiTouchUp(sender As Object, e As Multitouch.TouchEventArgs)
        Public Event MultiTouchDoubleClick(sender As Object, e As MouseEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        End Sub

        Public Sub Unlock(key As String)
            ' No key is accepted here.
        End Sub

        Public Sub SetView(view As viewType)
        End Sub

        Public Sub PaintBackBuffer()
            Invalidate()
        End Sub

        Public Sub SwapBuffers()
            Update()
        End Sub

        Protected Overridable Sub DrawOverlay(myParams As DrawSceneParams)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Viewports(0).Background.TopColor)
            OpenGL.gl.Target = e.Graphics
            OpenGL.gl.TargetHeight = Height
            DrawOverlay(New DrawSceneParams)
            Using smallFont As New Font(Font.FontFamily, 7)
                e.Graphics.DrawString("Unlicensed", smallFont, Brushes.Gray, 2, Height - 14)
            End Using
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>
        ''' Draws the text so that the point (x, y up from the bottom) lies where the alignment says.
        ''' </summary>
        Public Sub DrawText(x As Integer, y As Integer, text As String, textFont As Font, textColor As Color, alignment As ContentAlignment)
            Dim g As Drawing.Graphics = OpenGL.gl.Target
            Dim size As SizeF = g.MeasureString(text, textFont)
            Dim left As Single = x
            Dim top As Single = Height - y
            If (alignment And (ContentAlignment.TopCenter Or ContentAlignment.MiddleCenter Or ContentAlignment.BottomCenter)) <> 0 Then left -= size.Width / 2
            If (alignment And (ContentAlignment.TopRight Or ContentAlignment.MiddleRight Or ContentAlignment.BottomRight)) <> 0 Then left -= size.Width
            If (alignment And (ContentAlignment.MiddleLeft Or ContentAlignment.MiddleCenter Or ContentAlignment.MiddleRight)) <> 0 Then top -= size.Height / 2
            If (alignment And (ContentAlignment.BottomLeft Or ContentAlignment.BottomCenter Or ContentAlignment.BottomRight)) <> 0 Then top -= size.Height
            Using brush As New SolidBrush(textColor)
                g.DrawString(text, textFont, brush, left, top)
            End Using
        End Sub

    End Class

End Namespace

Namespace devDept.Eyeshot.Multitouch

    Public Class TouchEventArgs
        Inherits EventArgs
        Public Location As Point
        Public Id As Integer
        Public IsPrimaryContact As Boolean
    End Class

End Namespace

Namespace OpenGL

    ''' <summary>
    ''' The immediate-mode calls, drawn at once into the control that is being painted. Colours are
    ''' opaque unless GL_BLEND is enabled.
    ''' </summary>
    Public Class gl
        Public Const GL_LINES As Integer = 1
        Public Const GL_LINE_STRIP As Integer = 3
        Public Const GL_TRIANGLES As Integer = 4
        Public Const GL_QUADS As Integer = 7
        Public Const GL_FRONT_AND_BACK As Integer = &H408
        Public Const GL_DEPTH_TEST As Integer = &HB71
        Public Const GL_BLEND As Integer = &HBE2
        Public Const GL_FILL As Integer = &H1B02
        Public Const GL_FLOAT As Integer = &H1406
        Public Const GL_VERTEX_ARRAY As Integer = &H8074

        Friend Shared Target As Graphics
        Friend Shared TargetHeight As Integer
        Private Shared blend As Boolean
        Private Shared color As Color = Color.Black
        Private Shared lineWidthValue As Single = 1
        Private Shared mode As Integer
        Private Shared ReadOnly points As New List(Of PointF)
        Private Shared ReadOnly colors As New List(Of Color)
        Private Shared vertices As Single()

        Public Shared Sub Enable(capability As Integer)
            If capability = GL_BLEND Then blend = True
        End Sub

        Public Shared Sub Disable(capability As Integer)
            If capability = GL_BLEND Then blend = False
        End Sub

        Public Shared Sub EnableClientState(state As Integer)
        End Sub

        Public Shared Sub DisableClientState(state As Integer)
        End Sub

        Public Shared Sub ClearColor(red As Single, green As Single, blue As Single, alpha As Single)
        End Sub

        Public Shared Sub PolygonMode(face As Integer, polygonFill As Integer)
        End Sub

        Public Shared Sub LineWidth(width As Single)
            lineWidthValue = width
        End Sub

        Public Shared Sub Color4ub(red As Byte, green As Byte, blue As Byte, alpha As Byte)
            color = Color.FromArgb(alpha, red, green, blue)
        End Sub

        Public Shared Sub Color4d(red As Double, green As Double, blue As Double, alpha As Double)
            color = Color.FromArgb(CInt(alpha * 255), CInt(red * 255), CInt(green * 255), CInt(blue * 255))
        End Sub

        Public Shared Sub VertexPointer(size As Integer, type As Integer, stride As Integer, data As Single())
            vertices = data
        End Sub

        Public Shared Sub DrawArrays(drawMode As Integer, first As Integer, count As Integer)
            Begin(drawMode)
            For i As Integer = first To Math.Min(first + count, vertices.Length \ 2) - 1
                Vertex2d(vertices(2 * i), vertices(2 * i + 1))
            Next
            [End]()
        End Sub

        Public Shared Sub Begin(drawMode As Integer)
            mode = drawMode
            points.Clear()
            colors.Clear()
        End Sub

        Public Shared Sub Vertex2d(x As Double, y As Double)
            points.Add(New PointF(CSng(x), CSng(TargetHeight - y)))
            colors.Add(If(blend, color, Color.FromArgb(255, color)))
        End Sub

        Public Shared Sub Vertex3d(x As Double, y As Double, z As Double)
            Vertex2d(x, y)
        End Sub

        ''' <summary>
        ''' A line strip takes the colour of its first vertex; each line or polygon the colour of its
        ''' own first vertex.
        ''' </summary>
        Public Shared Sub [End]()
            If mode = GL_LINE_STRIP Then
                If points.Count < 2 Then Return
                Using pen As New Pen(colors(0), lineWidthValue)
                    Target.DrawLines(pen, points.ToArray())
                End Using
                Return
            End If
            Dim corners As Integer = If(mode = GL_QUADS, 4, If(mode = GL_TRIANGLES, 3, 2))
            For i As Integer = 0 To points.Count - corners Step corners
                If corners = 2 Then
                    Using pen As New Pen(colors(i), lineWidthValue)
                        Target.DrawLine(pen, points(i), points(i + 1))
                    End Using
                Else
                    Using brush As New SolidBrush(colors(i))
                        Target.FillPolygon(brush, points.GetRange(i, corners).ToArray())
                    End Using
                End If
            Next
        End Sub
    End Class

End Namespace
