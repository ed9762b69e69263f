Imports System.Drawing
Imports midaRo

''' <summary>
''' Save As in its four kinds, restore after an unclean close, and closing with unsaved data, on a
''' measurement opened from a file.
''' </summary>
Public Class FileTests

    ''' <summary>
    ''' The measurement every test starts from: 3000 samples of a 40 Hz signal, as the length and
    ''' CSV checks below expect. xUnit builds the class anew for each test, so the file is rewritten
    ''' and reopened before each one.
    ''' </summary>
    Private ReadOnly source As String = Path.GetFullPath("measurement.plfvib")

    Public Sub New()
        Ui.Start()
        WriteMeasurement(source, 40, 3000)
        Run(Sub() Form.dalvirix_OpenFile(source))
    End Sub

    Private Function Times() As Double()
        Return Field(Of List(Of Double))("dalvirix_Data_Time_Full").ToArray()
    End Function

    Private Function SamplesY() As Single()
        Return Field(Of List(Of Single))("dalvirix_Data_AccY_Full").ToArray()
    End Function

    <Fact>
    Public Sub TheWholeMeasurementSavesAndOpensAgain()
        Dim saved As String = Path.GetFullPath("saved.plfvib")
        ' Saving the unchanged whole measurement must reproduce the opened file byte for byte.
        ' Reopening the copy then puts the new path in the window title.
        Run(Sub() Form.dalvirix_SaveFile(saved))
        Assert.Equal(File.ReadAllBytes(source), File.ReadAllBytes(saved))
        Run(Sub() Form.dalvirix_OpenFile(saved))
        Assert.Equal(3000, Times().Length)
        Assert.Equal("renlania/VIBE - " & saved, Run(Function() Form.Text))
    End Sub

    <Fact>
    Public Sub TheCurrentSectionSavesTheVisibleTimesFromItsStart()
        Dim section As String = Path.GetFullPath("section.plfvib")
        Dim y As Single() = SamplesY()
        Run(Sub()
                Form.VPTime.Scale_XMin = 1.0
                Form.VPTime.Scale_XMax = 2.0
                Form.dalvirix_SaveSection(section)
                Form.dalvirix_OpenFile(section)
            End Sub)
        ' From the sample before the section's start to the sample before its end.
        Assert.Equal(y.Skip(999).Take(1001), SamplesY())
        ' Times count from the section's start at 1.0 s. The first kept sample, index 999 at 0.999
        ' s, therefore reads -0.001, and the 1001 samples run to index 1999 at 1.999 s.
        Assert.Equal(-0.001, Times()(0), 9)
        Assert.Equal(New DateTime(2026, 12, 15, 10, 30, 1), Field(Of DateTime)("dalvirix_MeasurementStartTime"))
    End Sub

    <Fact>
    Public Sub CsvHoldsAHeaderAndARowPerSample()
        Dim csv As String = Path.GetFullPath("measurement.csv")
        Run(Sub() Form.dalvirix_SaveCSV(csv))
        Dim lines As String() = File.ReadAllLines(csv)
        Assert.Equal("Time [s];Acceleration X [g];Acceleration Y [g];Acceleration Z [g]", lines(0))
        ' One header line plus one row for each of the 3000 samples.
        Assert.Equal(3001, lines.Length)
        ' Row 2 is the second sample, at 0.001 s. Its X value is compared as a Single and written
        ' with a decimal point even under a culture that uses a comma.
        Assert.Equal({"0.001", CStr(CSng(Math.Sin(2 * Math.PI * 40 * 0.001))).Replace(",", ".")}, lines(2).Split(";"c).Take(2))
    End Sub

    <Fact>
    Public Sub TheScreenshotCopiesBothPlotsIntoAPng()
        Dim png As String = Path.GetFullPath("screenshot.png")
        Run(Sub()
                Form.dalvirix_MakeScreenshot()
                Form.dalvirix_SaveScreenshot(png)
            End Sub)
        ' The expected width runs to the frequency plot's right edge. The expected height runs, on
        ' screen, from the top of the time plot to the bottom of the frequency plot, so the image
        ' must hold both plots stacked.
        Dim expected As Size = Run(Function() New Size(Form.VPFreq.Right, Form.VPFreq.PointToScreen(New Point(0, Form.VPFreq.Height)).Y - Form.VPTime.PointToScreen(Point.Empty).Y))
        Using image As Image = image.FromFile(png)
            Assert.Equal(expected, image.Size)
        End Using
    End Sub

    <Fact>
    Public Sub SavingIsRefusedWithoutAChannelDataOrALargeEnoughSection()
        Dim refused As String = Path.GetFullPath("refused.plfvib")
        Run(Sub()
                Form.VPTime.Scale_XMin = 1.0
                Form.VPTime.Scale_XMax = 1.02
            End Sub)
        ' A window from 1.0 to 1.02 s spans only about 20 samples, and the save refuses it as too
        ' small.
        Assert.Contains("section is too small", Answer(Sub() Form.dalvirix_SaveSection(refused), DialogResult.OK))
        Run(Sub() Form.dalvirix_bUseChannelX = False)
        Run(Sub() Form.dalvirix_bUseChannelY = False)
        Run(Sub() Form.dalvirix_bUseChannelZ = False)
        ' With all three channels switched off, the whole-file save is refused.
        Assert.Contains("at least one channel", Answer(Sub() Form.dalvirix_SaveFile(refused), DialogResult.OK))
        Run(Sub() Form.dalvirix_OpenFile(source))
        ' Reset_All clears the opened data, so the CSV save reaches the no-data refusal.
        Run(Sub() Form.Reset_All())
        Assert.Contains("no data", Answer(Sub() Form.dalvirix_SaveCSV(refused), DialogResult.OK))
        ' None of the three refused saves may leave a file behind.
        Assert.False(File.Exists(refused))
    End Sub

    <Fact>
    Public Sub RestoringAfterAnUncleanCloseReadsTheWholeRecordsOfTheTemporaryFile()
        Dim temporary As String = Field(Of String)("dalvirix_sTempFile")
        ' The temporary file gets 2000 records. Cutting 7 bytes off its end leaves the last record
        ' incomplete, so the restore must keep only the 1999 whole ones.
        WriteMeasurement(temporary, 40, 2000, System.Text.Encoding.UTF7)
        Using stream As FileStream = File.OpenWrite(temporary)
            stream.SetLength(stream.Length - 7)
        End Using
        ' As at a start: nothing measured or opened yet, and the window where it is.
        Run(Sub() Form.Reset_All())
        SetField("dalvirix_BoundsBackup", Run(Function() Form.Bounds))
        ' Marking the last session as not closed cleanly makes the Shown handler offer a restore;
        ' the dialog is answered Yes.
        SetField("dalvirix_bCorrectClosing", False)
        Assert.Contains("restore the last measurement", Answer(Sub() Handle("Form1_Shown", Form, EventArgs.Empty), DialogResult.Yes))
        Assert.Equal(1999, Run(Function() Times().Length))
        ' After restoring, the temporary file stands as the current file name.
        Assert.Equal(temporary, Field(Of String)("dalvirix_sFilename"))
    End Sub

    <Fact>
    Public Sub ClosingWithUnsavedDataAsksThenKeepsOrClosesTheWindow()
        ' With autosave off and the data marked unsaved, closing asks first. Answering Cancel must
        ' keep the window open.
        Run(Sub() Form.dalvirix_bAutoSave = False)
        SetField("dalvirix_bFileIsSaved", False)
        Assert.Contains("save the current measurement", Answer(Sub() Form.Close(), DialogResult.Cancel))
        Assert.True(Run(Function() Form.Visible))
        ' The closing handler is called with the test's own arguments, so the form stays alive.
        ' Answering No must let the close go on without saving.
        Dim closing As New FormClosingEventArgs(CloseReason.UserClosing, False)
        Answer(Sub() Handle("Form1_FormClosing", Form, closing), DialogResult.No)
        Assert.False(Run(Function() closing.Cancel))
        Assert.True(Field(Of Boolean)("dalvirix_bCorrectClosing"))
        ' Reloading the settings shows that the clean-close flag was persisted, not just set in
        ' memory.
        midaRo.My.MySettings.Default.Reload()
        Assert.True(midaRo.My.MySettings.Default.dalvirix_bCorrectClosing)
    End Sub

End Class
