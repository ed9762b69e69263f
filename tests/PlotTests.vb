Imports System.Drawing
Imports midaRo

''' <summary>
''' Range and channel buttons, both plots by mouse, the spectrum modes and the window keys, on a
''' measurement opened from a file.
''' </summary>
Public Class PlotTests

    ''' <summary>
    ''' Each test reopens a 4 s measurement: 4000 samples at 1 ms carrying 25 Hz. The full FFT is
    ''' chosen before opening so that the spectrum below is computed in that mode.
    ''' </summary>
    Public Sub New()
        Ui.Start()
        Dim path As String = IO.Path.GetFullPath("plot.plfvib")
        WriteMeasurement(path, 25, 4000)
        Run(Sub()
                Form.dalvirix_iFFT = Form1.eFFT.Full
                Form.dalvirix_OpenFile(path)
            End Sub)
    End Sub

    ''' <summary>
    ''' A mouse event on a plot, handled as Form1 handles the plot's event.
    ''' </summary>
    Private Shared Sub Mouse(handler As String, button As MouseButtons, x As Integer, y As Integer)
        ' A single click with no wheel delta. The handler receives Nothing as sender, so the
        ' handler under test must not depend on it.
        Dim e As New MouseEventArgs(button, 1, x, y, 0)
        Run(Sub() Handle(handler, Nothing, e))
    End Sub

    ''' <summary>
    ''' Down at the start, four moves at quarter steps, up at the end; the steps use integer
    ''' division. For example, 300 to 500 moves through 350, 400, 450 and 500.
    ''' </summary>
    Private Shared Sub Drag(plot As String, button As MouseButtons, x1 As Integer, y1 As Integer, x2 As Integer, y2 As Integer)
        Mouse(plot & "_MouseDown", button, x1, y1)
        For i As Integer = 1 To 4
            Mouse(plot & "_MouseMove", button, x1 + (x2 - x1) * i \ 4, y1 + (y2 - y1) * i \ 4)
        Next
        Mouse(plot & "_MouseUp", button, x2, y2)
    End Sub

    ''' <summary>
    ''' Renders the plot and looks for an exact ARGB match in every second column. Rows are limited
    ''' to the band inside the time plot's ScaleX_Height at top and bottom, whichever plot is
    ''' passed.
    ''' </summary>
    Private Shared Function HasColour(plot As Control, colour As Color) As Boolean
        Using image As New Bitmap(plot.Width, plot.Height)
            Run(Sub() plot.DrawToBitmap(image, New Rectangle(Point.Empty, plot.Size)))
            ' Between the legend row and the time axis.
            For x As Integer = 0 To image.Width - 1 Step 2
                For y As Integer = Form.VPTime.ScaleX_Height To image.Height - Form.VPTime.ScaleX_Height
                    If image.GetPixel(x, y).ToArgb() = colour.ToArgb() Then Return True
                Next
            Next
        End Using
        Return False
    End Function

    <Fact>
    Public Sub RangeButtonsSetTheYAxisAndStaySingleChecked()
        ' The order 2, 16, 8 makes the range go both up and down between clicks.
        For Each button As ToolStripMenuItem In {Form.TSM_2G, Form.TSM_16G, Form.TSM_8G}
            Run(Sub() button.PerformClick())
            ' "16G" gives 16, and the Y axis must then run from -16 to 16.
            Dim range As Integer = CInt(button.Text.TrimEnd("G"c))
            Assert.Equal({-range, range}, {CInt(Form.VPTime.Scale_YMin), CInt(Form.VPTime.Scale_YMax)})
            ' Exactly one range item may be checked: the one just clicked.
            Assert.Equal({button.Text}, Run(Function() {Form.TSM_2G, Form.TSM_4G, Form.TSM_8G, Form.TSM_16G}.Where(Function(b) b.Checked).Select(Function(b) b.Text).ToArray()))
        Next
    End Sub

    <Fact>
    Public Sub ChannelButtonsShowAndHideTraces()
        ' The colour that disappears and returns as TSM_Y toggles, taken here as the Y trace's
        ' colour.
        Dim blue As Color = Color.FromArgb(0, 60, 160)
        Assert.True(HasColour(Form.VPTime, blue))
        Run(Sub() Form.TSM_Y.PerformClick())
        ' Both the channel flag and the menu check mark must be cleared.
        Assert.False(Form.dalvirix_bUseChannelY OrElse Form.TSM_Y.Checked)
        Assert.False(HasColour(Form.VPTime, blue))
        Run(Sub() Form.TSM_Y.PerformClick())
        Assert.True(HasColour(Form.VPTime, blue))
    End Sub

    <Fact>
    Public Sub TheTimePlotsCrossesAreHoveredDraggedAndReset()
        Dim x As Integer = Form.VPTime.dalvirix_Cross1_X
        Dim y As Integer = Form.VPTime.dalvirix_Cross1_Y
        ' A point 3 px right of cross 1 still counts as hovering it, and only it.
        Mouse("VPTime_MouseMove", MouseButtons.None, x + 3, y)
        Assert.True(Form.VPTime.dalvirix_bMouseOverCross1 AndAlso Not Form.VPTime.dalvirix_bMouseOverCross2)
        Mouse("VPTime_MouseDown", MouseButtons.Left, x + 3, y)
        ' The cross keeps its 3 px grab offset, so moving the mouse to x - 297 puts the cross at x
        ' - 300.
        Mouse("VPTime_MouseMove", MouseButtons.Left, x - 297, y)
        Assert.Equal(x - 300, Form.VPTime.dalvirix_Cross1_X)
        Dim plotWidth As Integer = Form.VPTime.Width - 2 * Form.VPTime.ScaleY_Width
        ' The 300 px move converts to time over the plot width between the two Y scales. Starting
        ' from 4.0 s, a 1000 px plot gives 4.0 - 1.2 = 2.8 s, checked to two decimals.
        Assert.Equal(4.0 - 300 / plotWidth * 4.0, Form.VPTime.dalvirix_dCross1_Time, 2)
        Mouse("VPTime_MouseUp", MouseButtons.Left, x - 297, y)
        ' A double-click at the cross puts it back at its starting pixel.
        Mouse("VPTime_MouseDoubleClick", MouseButtons.Left, x - 300, y)
        Assert.Equal(x, Form.VPTime.dalvirix_Cross1_X)
    End Sub

    <Fact>
    Public Sub TheTimePlotZoomsByRightDragAndPansByLeftDrag()
        Dim y As Integer = Form.VPTime.Height \ 2
        ' A right drag from 300 to 500 px zooms the time axis only. The Y axis keeps its -4 to 4
        ' range.
        Drag("VPTime", MouseButtons.Right, 300, y, 500, y)
        Dim span As Double = Form.VPTime.Scale_XMax - Form.VPTime.Scale_XMin
        Assert.InRange(span, 0.5, 3.5)
        Assert.Equal({-4.0, 4.0}, {Form.VPTime.Scale_YMin, Form.VPTime.Scale_YMax})
        Dim start As Double = Form.VPTime.Scale_XMin
        ' Dragging left moves the view to later times with the span unchanged.
        Drag("VPTime", MouseButtons.Left, 500, y, 400, y)
        Assert.True(Form.VPTime.Scale_XMin > start)
        Assert.Equal(span, Form.VPTime.Scale_XMax - Form.VPTime.Scale_XMin, 6)
        ' Panning stops at the end of the measurement and keeps the span.
        Drag("VPTime", MouseButtons.Left, 900, y, 100, y)
        Drag("VPTime", MouseButtons.Left, 900, y, 100, y)
        Assert.Equal(Form.VPTime.Maximum_XValue, Form.VPTime.Scale_XMax, 6)
        Assert.Equal(span, Form.VPTime.Scale_XMax - Form.VPTime.Scale_XMin, 6)
    End Sub

    <Fact>
    Public Sub DoubleClicksZoomToTheCrossesResetAnAxisAndHideTheCrosses()
        ' The crosses are put back before cross 1 is dragged to the plot's middle.
        Run(Sub() Form.dalvirix_SetCrossesBack())
        Mouse("VPTime_MouseMove", MouseButtons.None, Form.VPTime.dalvirix_Cross1_X, Form.VPTime.dalvirix_Cross1_Y)
        Mouse("VPTime_MouseDown", MouseButtons.Left, Form.VPTime.dalvirix_Cross1_X, Form.VPTime.dalvirix_Cross1_Y)
        Mouse("VPTime_MouseMove", MouseButtons.Left, Form.VPTime.Width \ 2, Form.VPTime.dalvirix_Cross1_Y)
        Mouse("VPTime_MouseUp", MouseButtons.Left, Form.VPTime.Width \ 2, Form.VPTime.dalvirix_Cross1_Y)
        Dim t1 As Double = Form.VPTime.dalvirix_dCross1_Time
        Dim a1 As Double = Form.VPTime.dalvirix_dCross1_Acc
        ' A double-click inside the plot zooms to the box the crosses span: time from cross 1 to
        ' cross 2, and acceleration from cross 2 up to cross 1.
        Mouse("VPTime_MouseDoubleClick", MouseButtons.Left, Form.VPTime.Width * 3 \ 4, Form.VPTime.Height \ 2)
        Assert.Equal({t1, Form.VPTime.dalvirix_dCross2_Time, Form.VPTime.dalvirix_dCross2_Acc, a1}, {Form.VPTime.Scale_XMin, Form.VPTime.Scale_XMax, Form.VPTime.Scale_YMin, Form.VPTime.Scale_YMax})
        ' A double-click near the bottom edge resets the time axis to the whole record, 0 to 3.999
        ' s, the last sample of 4000 at 1 ms.
        Mouse("VPTime_MouseDoubleClick", MouseButtons.Left, Form.VPTime.Width \ 3, Form.VPTime.Height - 5)
        Assert.Equal({0.0, 3.999}, {Form.VPTime.Scale_XMin, Form.VPTime.Scale_XMax})
        ' A double-click in the top-right corner toggles the crosses, so two in a row hide them
        ' and show them again.
        Mouse("VPTime_MouseDoubleClick", MouseButtons.Left, Form.VPTime.Width - 10, 5)
        Assert.False(Form.VPTime.dalvirix_bCrossIsVisible)
        Mouse("VPTime_MouseDoubleClick", MouseButtons.Left, Form.VPTime.Width - 10, 5)
        Assert.True(Form.VPTime.dalvirix_bCrossIsVisible)
    End Sub

    <Fact>
    Public Sub TheSpectrumsCrossReadsTheFrequencyAndItsAxisResets()
        Dim x As Integer = Form.VPFreq.dalvirix_Cross1_X
        Dim y As Integer = Form.VPFreq.dalvirix_Cross1_Y
        ' A drag that leaves the plot ends there; hovering the cross afterwards still finds it.
        Mouse("VPFreq_MouseDown", MouseButtons.Left, x - 200, y)
        Mouse("VPFreq_MouseMove", MouseButtons.Left, x - 300, y)
        Run(Sub() Handle("VPFreq_MouseLeave", Nothing, EventArgs.Empty))
        Mouse("VPFreq_MouseMove", MouseButtons.None, x, y)
        Assert.True(Form.VPFreq.dalvirix_bMouseOverCross1)
        ' The cross dragged onto the peak reads its frequency.
        Run(Sub() Form.dalvirix_SetCrossesBack())
        ' The pixel of 25 Hz on a 0 to 500 Hz axis. With a 1000 px plot and 50 px scales, this is
        ' 50 + CInt(0.05 × 900) = 95.
        Dim peak As Integer = Form.VPFreq.ScaleY_Width + CInt(25 / 500 * (Form.VPFreq.Width - 2 * Form.VPFreq.ScaleY_Width))
        Mouse("VPFreq_MouseDown", MouseButtons.Left, x, y)
        Mouse("VPFreq_MouseMove", MouseButtons.Left, peak, y)
        Mouse("VPFreq_MouseUp", MouseButtons.Left, peak, y)
        ' Compared after rounding to a whole hertz.
        Assert.Equal(25, Form.VPFreq.dalvirix_dCross1_Freq, 0)
        ' A right drag narrows the spectrum below its full 500 Hz span.
        Drag("VPFreq", MouseButtons.Right, 300, y, 500, y)
        Assert.True(Form.VPFreq.Scale_XMax - Form.VPFreq.Scale_XMin < 500)
        ' Amplitudes that end before the zoomed view begins draw nothing.
        Dim frequencies As List(Of Single) = Enumerable.Range(0, 500).Select(Function(f) CSng(f)).ToList()
        Dim amplitudes As List(Of Single) = Enumerable.Repeat(0.5F, 100).ToList()
        Run(Sub()
                Form.VPFreq.Scale_XMin = 300
                Form.dalvirix_Create_VBO_FFT(frequencies, amplitudes, amplitudes, amplitudes)
            End Sub)
        Assert.Empty(Form.VBO_FFT_AccX)
        ' A double-click near the bottom resets the frequency axis to 0 to 500 Hz.
        Mouse("VPFreq_MouseDoubleClick", MouseButtons.Left, Form.VPFreq.Width \ 3, Form.VPFreq.Height - 5)
        Assert.Equal({0.0, 500.0}, {Form.VPFreq.Scale_XMin, Form.VPFreq.Scale_XMax})
    End Sub

    <Fact>
    Public Sub SimpleAndFullSpectraPeakAtTheSignalAndFullFallsBackBeyondItsThreshold()
        Dim path As String = IO.Path.GetFullPath("long.plfvib")
        ' 40 s of a 37 Hz signal. Both spectrum modes must find the peak to one decimal.
        WriteMeasurement(path, 37, 40000)
        Run(Sub() Form.dalvirix_OpenFile(path))
        Assert.Equal(37, PeakFrequency(), 1)
        Run(Sub()
                Form.dalvirix_iFFT = Form1.eFFT.Simple
                Form.dalvirix_Do_FFT()
            End Sub)
        Assert.Equal(37, PeakFrequency(), 1)
        Dim lines As List(Of Single) = Field(Of List(Of Single))("dalvirix_FFT_Frequencies_Full")
        ' The simplified spectrum's line spacing is the 1000 Hz sample rate over 16384 samples,
        ' about 0.061 Hz.
        Assert.Equal(1000.0 / 16384, lines(1) - lines(0), 3)
        Form.dalvirix_iFFT = Form1.eFFT.Full
        ' Lowering the threshold makes the full FFT give way to the simplified one with a message.
        ' The same 16384-sample spacing then follows.
        SetField("dalvirix_dThresholdCompleteFFT", 10.0)
        Try
            Assert.Contains("simplifed FFT will be used", Answer(Sub() Form.dalvirix_Do_FFT(), DialogResult.OK))
            Assert.Equal(1000.0 / 16384, lines(1) - lines(0), 3)
            Assert.Equal(37, PeakFrequency(), 1)
            ' A record too short for the simplified FFT's segments keeps the full one.
            SetField("dalvirix_dThresholdCompleteFFT", 0.05)
            WriteMeasurement(path, 100, 200)
            Run(Sub() Form.dalvirix_OpenFile(path))
            Assert.InRange(PeakFrequency(), 98, 102)
        Finally
            ' The threshold is reset even if an assertion fails, because later tests rely on it.
            SetField("dalvirix_dThresholdCompleteFFT", 216000.0)
        End Try
    End Sub

    <Fact>
    Public Sub F8SetsTheWindowSizeAndFullscreenCoversTheScreenAndLeavesIt()
        Dim bounds As Rectangle = Run(Function() Form.Bounds)
        Try
            ' F8 must set fixed bounds of 1600 × 900 at 160, 20.
            Run(Sub() Handle("Form1_KeyDown", Form, New KeyEventArgs(Keys.F8)))
            Assert.Equal(New Rectangle(160, 20, 1600, 900), Run(Function() Form.Bounds))
            ' F10 belongs to the version that is not the user's.
            Run(Sub() Handle("VPTime_KeyDown", Form.VPTime, New KeyEventArgs(Keys.F10)))
            Assert.Equal(New Size(1600, 900), Run(Function() Form.Size))
            Run(Sub()
                    ' Fullscreen makes the window borderless and covers the primary screen.
                    ' Leaving fullscreen restores a sizable border.
                    Form.dalvirix_bFullscreen = True
                    Form.dalvirix_SetFullscreenMode()
                End Sub)
            Assert.Equal(Screen.PrimaryScreen.Bounds, Run(Function() Form.Bounds))
            Assert.Equal(FormBorderStyle.None, Run(Function() Form.FormBorderStyle))
            Run(Sub()
                    Form.dalvirix_bFullscreen = False
                    Form.dalvirix_SetFullscreenMode()
                End Sub)
            Assert.Equal(FormBorderStyle.Sizable, Run(Function() Form.FormBorderStyle))
        Finally
            ' The other tests copy the window from the screen.
            Run(Sub() Form.Bounds = bounds)
        End Try
    End Sub

End Class
