Imports midaRo

''' <summary>
''' The rules that the plots rest on: axis ticks, the index search, downsampling, and the limits
''' of panning and zooming.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' Start returns at once when the window exists, so the test instance built for each test
    ''' reuses one main window.
    ''' </summary>
    Public Sub New()
        Ui.Start()
    End Sub

    ''' <summary>
    ''' For a span of 3 the steps are 0.5 and 0.05 with one decimal, and for 0.015 they are 0.002
    ''' and 0.0002 with three; spans of 0.005 and 20000 give False, with the steps still at the
    ''' preset -1 and the format empty.
    ''' </summary>
    <Theory>
    <InlineData(3, True, 0.5, 0.05, "0.0")>
    <InlineData(10, True, 1, 0.1, "0")>
    <InlineData(0.015, True, 0.002, 0.0002, "0.000")>
    <InlineData(0.005, False, -1, -1, "")>
    <InlineData(20000, False, -1, -1, "")>
    Public Sub TimeTicksFollowTheSpan(span As Double, found As Boolean, big As Double, small As Double, format As String)
        Dim bigStep, smallStep As Double
        Dim stepFormat As String = ""
        bigStep = -1 : smallStep = -1
        Assert.Equal(found, Module1.Get_Step_Time(span, bigStep, smallStep, stepFormat))
        Assert.Equal({big, small}, {bigStep, smallStep})
        Assert.Equal(format, stepFormat)
    End Sub

    ''' <summary>
    ''' A span of 3 gives acceleration steps 0.5 and 0.125 and spectrum steps 1 and 0.2, while a
    ''' span of 40 gives acceleration steps only, the spectrum steps staying at the preset -1.
    ''' </summary>
    <Theory>
    <InlineData(3, True, 0.5, 0.125, 1, 0.2)>
    <InlineData(1.5, True, 0.2, 0.04, 0.5, 0.1)>
    <InlineData(40, True, 4, 1, -1, -1)>
    <InlineData(0.002, False, -1, -1, -1, -1)>
    Public Sub AccelerationAndSpectrumTicksFollowTheSpan(span As Double, found As Boolean, big As Double, small As Double, spectrumBig As Double, spectrumSmall As Double)
        Dim bigStep, smallStep, spectrumBigStep, spectrumSmallStep As Double
        Dim stepFormat As String = ""
        Dim fontSize As Integer
        bigStep = -1 : smallStep = -1 : spectrumBigStep = -1 : spectrumSmallStep = -1
        Assert.Equal(found, Module1.Get_Step_Acceleration(span, bigStep, smallStep, stepFormat, fontSize))
        Module1.Get_Step_Spectrum(span, spectrumBigStep, spectrumSmallStep, stepFormat, fontSize)
        Assert.Equal({big, small, spectrumBig, spectrumSmall}, {bigStep, smallStep, spectrumBigStep, spectrumSmallStep})
    End Sub

    <Fact>
    Public Sub TheIndexSearchGivesTheIndexBeforeTheFirstTimeNotBelow()
        Dim times As New List(Of Double) From {0, 1, 2, 3, 4}
        ' In 0..4, both 2.5 and 3 give 2, the index before 3, which is the first entry not below
        ' them; 10 exceeds every entry and gives 3, and -5 gives 0, not -1.
        Assert.Equal({2, 2, 3, 0}, {2.5, 3, 10, -5}.Select(Function(t) Form.Get_Index_of_Time(times, t)))
        Assert.Equal(-1, Form.Get_Index_of_Time(New List(Of Double), 1))
        Assert.Equal(2, Form.Get_Index_of_Freq(New List(Of Single) From {0, 1, 2, 3, 4}, 2.5))
    End Sub

    <Fact>
    Public Sub DownsamplingKeepsTheMinimumAndMaximumOfEachGroupOfFour()
        Dim target As New List(Of Single)
        ' Nine values make two full groups, {3, -1, 5, 2} and {0, 7, -2, 1}, giving -1, 5 and -2,
        ' 7 as minimum then maximum; the ninth value, left alone, adds nothing.
        Form.Create_DownsampleData_Step4(New List(Of Single) From {3, -1, 5, 2, 0, 7, -2, 1, 9}, target)
        Assert.Equal({-1.0F, 5.0F, -2.0F, 7.0F}, target)
        Dim path As String = IO.Path.GetFullPath("levels.plfvib")
        WriteMeasurement(path, 25, 4000)
        Run(Sub() Form.dalvirix_OpenFile(path))
        Dim times As List(Of Double) = Field(Of List(Of Double))("dalvirix_Data_Time_1_4")
        ' 4000 samples make 1000 groups of four; leaving out the last leaves 999 groups of two
        ' entries each, so 1998.
        Assert.Equal(1998, times.Count)
        ' Each group adds two times: the first group's are 0 and 0.003, and the second's are 0.004
        ' and 0.007.
        Assert.Equal({0.0, 0.003, 0.004, 0.007}, times.Take(4).Select(Function(t) Math.Round(t, 6)))
        Assert.Equal(Field(Of List(Of Single))("dalvirix_Data_AccX_Full").Take(4).Min(), Field(Of List(Of Single))("dalvirix_Data_AccX_1_4")(0))
        ' Each level is built from the one before; its last group of four is left out.
        Assert.Equal(((times.Count - 1) \ 4) * 2, Field(Of List(Of Double))("dalvirix_Data_Time_1_8").Count)
    End Sub

    <Fact>
    Public Sub PanningStopsAtTheLimitsAndZoomingBelowTheMinimumEndsTheGesture()
        ' The view 5..15 keeps its width of 10, and a drag that would push it past the minimum of
        ' 2 stops there, giving 2..12.
        Dim plot As New ViewportLayout_TimeDomain With {.Width = 1128, .Height = 500, .Minimum_XValue = 2, .Maximum_XValue = 100, .Scale_XMin = 5, .Scale_XMax = 15}
        plot.MT_iLastPrimary_X = 100
        plot.MT_iSecondary_X = 600
        plot.Move_Horizontal(False)
        Assert.Equal({2.0, 12.0}, {plot.Scale_XMin, plot.Scale_XMax})
        plot.MT_iPrimary_ID = 1
        plot.MT_iPrimary_X = 500
        plot.MT_iSecondary_X = 100
        plot.MT_iLastHorizontal = 400
        plot.MT_dLastHorizontalValue = 0.001
        plot.MT_dScalePoint_Horizontal = 5
        ' A zoom that would go below the minimum leaves the range at 2..12 and ends the gesture by
        ' setting the primary ID back to -1.
        plot.Zoom_Horizontal(False)
        Assert.Equal({2.0, 12.0}, {plot.Scale_XMin, plot.Scale_XMax})
        Assert.Equal(-1, plot.MT_iPrimary_ID)
        Dim spectrumPan As New ViewportLayout_FrequencyDomain With {.Width = 1128, .Minimum_XValue = 2, .Maximum_XValue = 100, .Scale_XMin = 5, .Scale_XMax = 15, .MT_iLastPrimary_X = 100, .MT_iSecondary_X = 600}
        spectrumPan.Move_Horizontal(False)
        Assert.Equal({2.0, 12.0}, {spectrumPan.Scale_XMin, spectrumPan.Scale_XMax})
        ' A vertical zoom of the spectrum cut at a limit is widened again from that limit.
        Dim spectrum As New ViewportLayout_FrequencyDomain With {.Height = 540, .ScaleX_Height = 40, .MT_iPrimary_Y = 10, .MT_iSecondary_Y = 125, .MT_iLastVertical = -1, .MT_dLastVerticalValue = 0.2, .MT_dScalePoint_Vertical = 0.1}
        spectrum.Zoom_Vertical(False)
        Assert.Equal({0.0, 0.4}, {spectrum.Scale_YMin, Math.Round(spectrum.Scale_YMax, 9)})
    End Sub

End Class
