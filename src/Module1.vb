''' <summary>
''' Chooses tick spacing and label formats for chart axes from the span of values an axis must
''' cover, and supplies a menu renderer that paints menu items on a white background. Each of the
''' three Get_Step functions walks a fixed ladder of ranges for that span and writes a major step, a
''' minor step and a number format into its ByRef arguments; the acceleration and spectrum versions
''' also write a label font size. Each returns True only when a band matched. On False the ByRef
''' arguments keep whatever the caller passed in, so callers must check the result before using
''' them. The renderer class keeps no state and overrides only two drawing hooks of
''' ToolStripProfessionalRenderer.
''' </summary>
Module Module1

    ''' <summary>
    ''' Bands follow a 1-2-5 pattern, and each band's major step is a tenth of its upper bound, so
    ''' an axis gets about 5 to 10 major ticks with ten minor ticks each. For diff = 3 the 2–5 band
    ''' gives major 0.5, minor 0.05 and format "0.0", which is six major ticks.
    ''' </summary>
    Public Function Get_Step_Time(ByVal diff As Double, ByRef dBigStep As Double, ByRef dSmallStep As Double, ByRef sFormat As String) As Boolean

        If diff < 0.01 Then
            Get_Step_Time = False
            Exit Function
            ' -
        ElseIf diff >= 0.01 And diff <= 0.02 Then
            ' The lower bound 0.01 is inclusive only here; in every later band a boundary value
            ' such as 0.05 belongs to the band below it.
            dBigStep = 0.002
            dSmallStep = dBigStep / 10
            ' The format carries as many decimals as the major step needs, so a tick at 0.002
            ' prints as 0.002 rather than rounding to 0.00.
            sFormat = "0.000"
            ' -
        ElseIf diff > 0.02 And diff <= 0.05 Then
            dBigStep = 0.005
            dSmallStep = dBigStep / 10
            sFormat = "0.000"
            ' -
        ElseIf diff > 0.05 And diff <= 0.1 Then
            dBigStep = 0.01
            dSmallStep = dBigStep / 10
            sFormat = "0.00"
            ' -
        ElseIf diff > 0.1 And diff <= 0.2 Then
            dBigStep = 0.02
            dSmallStep = dBigStep / 10
            sFormat = "0.00"
            ' -
        ElseIf diff > 0.2 And diff <= 0.5 Then
            dBigStep = 0.05
            dSmallStep = dBigStep / 10
            sFormat = "0.00"
            ' -
        ElseIf diff > 0.5 And diff <= 1 Then
            dBigStep = 0.1
            dSmallStep = dBigStep / 10
            sFormat = "0.0"
            ' -
        ElseIf diff > 1 And diff <= 2 Then
            dBigStep = 0.2
            dSmallStep = dBigStep / 10
            sFormat = "0.0"
            ' -
        ElseIf diff > 2 And diff <= 5 Then
            dBigStep = 0.5
            dSmallStep = dBigStep / 10
            sFormat = "0.0"
            ' -
        ElseIf diff > 5 And diff <= 10 Then
            dBigStep = 1
            dSmallStep = dBigStep / 10
            ' From a major step of 1 upward the labels are whole numbers.
            sFormat = "0"
            ' -
        ElseIf diff > 10 And diff <= 20 Then
            dBigStep = 2
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 20 And diff <= 50 Then
            dBigStep = 5
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 50 And diff <= 100 Then
            dBigStep = 10
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 100 And diff <= 200 Then
            dBigStep = 20
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 200 And diff <= 500 Then
            dBigStep = 50
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 500 And diff <= 1000 Then
            dBigStep = 100
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 1000 And diff <= 2000 Then
            dBigStep = 200
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 2000 And diff <= 5000 Then
            dBigStep = 500
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        ElseIf diff > 5000 And diff <= 10000 Then
            dBigStep = 1000
            dSmallStep = dBigStep / 10
            sFormat = "0"
            ' -
        Else

            ' Reached for spans above 10000, and for NaN, since every comparison with NaN is
            ' False.
            Get_Step_Time = False
            Exit Function
            ' -
        End If

        Get_Step_Time = True
    End Function

    ''' <summary>
    ''' The major step is an eighth to a tenth of the band's upper bound. Up to a span of 2 the
    ''' minor step is a fifth of the major; from the 2–4 band on it is a quarter. The font size
    ''' rises from 7 to 12 as the span grows. For diff = 0.03 the 0.02–0.04 band gives major 0.005,
    ''' minor 0.001, format "0.000" and font 8, which is six major ticks.
    ''' </summary>
    Public Function Get_Step_Acceleration(ByVal diff As Double, ByRef dBigStep As Double, ByRef dSmallStep As Double, ByRef sFormat As String, ByRef iScaleFontSize As Integer) As Boolean

        If diff < 0.002 Then
            Get_Step_Acceleration = False
            Exit Function
            ' -   
        ElseIf diff > 0.002 And diff <= 0.004 Then
            dBigStep = 0.0005
            dSmallStep = dBigStep / 5
            sFormat = "0.0000"
            iScaleFontSize = 7
            ' -   
        ElseIf diff > 0.004 And diff <= 0.01 Then
            dBigStep = 0.001
            dSmallStep = dBigStep / 5
            sFormat = "0.000"
            iScaleFontSize = 8
            ' -   
        ElseIf diff > 0.01 And diff <= 0.02 Then
            dBigStep = 0.002
            dSmallStep = dBigStep / 5
            sFormat = "0.000"
            iScaleFontSize = 8
            ' -      
        ElseIf diff > 0.02 And diff <= 0.04 Then
            dBigStep = 0.005
            dSmallStep = dBigStep / 5
            sFormat = "0.000"
            iScaleFontSize = 8
            ' -
        ElseIf diff > 0.04 And diff <= 0.1 Then
            dBigStep = 0.01
            dSmallStep = dBigStep / 5
            sFormat = "0.00"
            iScaleFontSize = 10
            ' -
        ElseIf diff > 0.1 And diff <= 0.2 Then
            dBigStep = 0.02
            dSmallStep = dBigStep / 5
            sFormat = "0.00"
            iScaleFontSize = 10
            ' -
        ElseIf diff > 0.2 And diff <= 0.4 Then
            dBigStep = 0.05
            dSmallStep = dBigStep / 5
            sFormat = "0.00"
            iScaleFontSize = 10
            ' -
        ElseIf diff > 0.4 And diff <= 1 Then
            dBigStep = 0.1
            dSmallStep = dBigStep / 5
            sFormat = "0.0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 1 And diff <= 2 Then
            dBigStep = 0.2
            dSmallStep = dBigStep / 5
            sFormat = "0.0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 2 And diff <= 4 Then
            dBigStep = 0.5
            ' From here on a major step is split into four minor ticks, so 0.5 gives minor ticks
            ' 0.125 apart.
            dSmallStep = dBigStep / 4
            sFormat = "0.0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 4 And diff <= 8 Then
            dBigStep = 1
            dSmallStep = dBigStep / 4
            sFormat = "0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 8 And diff <= 16 Then
            dBigStep = 2
            dSmallStep = dBigStep / 4
            sFormat = "0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 16 And diff <= 32 Then
            dBigStep = 4
            dSmallStep = dBigStep / 4
            sFormat = "0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 32 Then
            ' This band has no upper limit and keeps the step at 4, so a span of 100 yields 25
            ' major ticks instead of False.
            dBigStep = 4
            dSmallStep = dBigStep / 4
            sFormat = "0"
            iScaleFontSize = 12
            ' -  
        Else

            ' Reached only when diff is exactly 0.002 or NaN. The first band starts strictly above
            ' 0.002, and the last band accepts every larger value.
            Get_Step_Acceleration = False
            Exit Function
            ' -
        End If

        Get_Step_Acceleration = True
    End Function

    ''' <summary>
    ''' Uses the same band edges and font sizes as Get_Step_Acceleration, but each major step is one
    ''' 1-2-5 rung larger (0.001 instead of 0.0005, 1 instead of 0.5), so there are half or fewer as
    ''' many ticks. The minor step is always a fifth of the major. For diff = 1.5 the result is
    ''' major 0.5, minor 0.1 and format "0.0".
    ''' </summary>
    Public Function Get_Step_Spectrum(ByVal diff As Double, ByRef dBigStep As Double, ByRef dSmallStep As Double, ByRef sFormat As String, ByRef iScaleFontSize As Integer) As Boolean

        If diff < 0.002 Then
            Get_Step_Spectrum = False
            Exit Function
            ' -   
        ElseIf diff > 0.002 And diff <= 0.004 Then
            dBigStep = 0.001
            dSmallStep = dBigStep / 5
            sFormat = "0.0000"
            iScaleFontSize = 7
            ' -   
        ElseIf diff > 0.004 And diff <= 0.01 Then
            dBigStep = 0.002
            dSmallStep = dBigStep / 5
            sFormat = "0.000"
            iScaleFontSize = 8
            ' -   
        ElseIf diff > 0.01 And diff <= 0.02 Then
            dBigStep = 0.005
            dSmallStep = dBigStep / 5
            sFormat = "0.000"
            iScaleFontSize = 8
            ' -      
        ElseIf diff > 0.02 And diff <= 0.04 Then
            dBigStep = 0.01
            dSmallStep = dBigStep / 5
            sFormat = "0.000"
            iScaleFontSize = 8
            ' -
        ElseIf diff > 0.04 And diff <= 0.1 Then
            dBigStep = 0.02
            dSmallStep = dBigStep / 5
            sFormat = "0.00"
            iScaleFontSize = 10
            ' -
        ElseIf diff > 0.1 And diff <= 0.2 Then
            dBigStep = 0.05
            dSmallStep = dBigStep / 5
            sFormat = "0.00"
            iScaleFontSize = 10
            ' -
        ElseIf diff > 0.2 And diff <= 0.4 Then
            dBigStep = 0.1
            dSmallStep = dBigStep / 5
            sFormat = "0.00"
            iScaleFontSize = 10
            ' -
        ElseIf diff > 0.4 And diff <= 1 Then
            dBigStep = 0.2
            dSmallStep = dBigStep / 5
            sFormat = "0.0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 1 And diff <= 2 Then
            dBigStep = 0.5
            dSmallStep = dBigStep / 5
            sFormat = "0.0"
            iScaleFontSize = 12
            ' -
        ElseIf diff > 2 And diff <= 4 Then
            dBigStep = 1
            dSmallStep = dBigStep / 5
            sFormat = "0.0"
            iScaleFontSize = 12
            ' -
        Else

            ' Reached for spans above 4, for exactly 0.002 and for NaN.
            Get_Step_Spectrum = False
            Exit Function
            ' -
        End If

        Get_Step_Spectrum = True
    End Function

    Friend Class MyMenuRenderer
        Inherits ToolStripProfessionalRenderer

        Protected Overrides Sub OnRenderSeparator(ByVal e As System.Windows.Forms.ToolStripSeparatorRenderEventArgs)
            ' Menu Background of all Items
            Dim actPoint As Point = New Point(0, 0)
            ' The rectangle starts at 0,0 and spans the item's width and height, covering the
            ' whole item in its own coordinates.
            Dim actRect As Rectangle = New Rectangle(actPoint, New Size(e.Item.Width, e.Item.Height))
            Dim actColor As Color = Color.White
            Using actBrush As SolidBrush = New SolidBrush(actColor)
                e.Graphics.FillRectangle(actBrush, actRect)
            End Using
            ' The base call must come after the fill; in the reverse order the white fill would
            ' cover the separator line.
            MyBase.OnRenderSeparator(e)

        End Sub

        ''' <summary>
        ''' The base method is never called, so the professional renderer's own highlight is not
        ''' drawn. The item gets a white base and then a second fill, inset by one pixel, whose
        ''' colour depends on the item's state.
        ''' </summary>
        Protected Overrides Sub OnRenderMenuItemBackground(ByVal e As System.Windows.Forms.ToolStripItemRenderEventArgs)
            ' Single Menu Item
            Dim actPoint As Point = New Point(0, 0)
            Dim actRect As Rectangle = New Rectangle(actPoint, New Size(e.Item.Size.Width, e.Item.Height))
            Dim actColor As Color = Color.White

            ' Menu Background of all Items
            Using actBrush As SolidBrush = New SolidBrush(actColor)
                e.Graphics.FillRectangle(actBrush, actRect)
            End Using

            ' Item is Selected or Checked - use custom Color
            actPoint = New Point(1, 1)
            ' The one-pixel inset leaves a white border around the state colour.
            actRect = New Rectangle(actPoint, New Size(e.Item.Size.Width - 2, e.Item.Height - 2))
            If e.Item.Enabled AndAlso e.Item.Selected Then
                actColor = Color.FromArgb(240, 240, 240)
            End If
            ' Items drawn by this renderer must be ToolStripMenuItem, because DirectCast throws
            ' InvalidCastException for any other item type.
            If DirectCast(e.Item, ToolStripMenuItem).Checked Then
                ' This comes after the selection test, so a checked item shows this colour even
                ' while selected. Alpha 128 blends it half-and-half with the white beneath.
                actColor = Color.FromArgb(128, 255, 153, 0)
            End If

            ' This is checked last, so any item BackColor other than white overrides both the
            ' selected and checked colours and is drawn at alpha 180. When none of the three cases
            ' apply, actColor stays white and the inner fill simply repaints white.
            If e.Item.BackColor <> Color.White Then
                actColor = Color.FromArgb(180, e.Item.BackColor.R, e.Item.BackColor.G, e.Item.BackColor.B)
            End If
            Using itemBrush As SolidBrush = New SolidBrush(actColor)
                e.Graphics.FillRectangle(itemBrush, actRect)
            End Using
        End Sub
    End Class

End Module
