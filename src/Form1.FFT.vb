' Turns recorded three-axis acceleration samples into normalized magnitude spectra, then picks
' which resolution of those spectra the frequency preview draws. dalvirix_Do_FFT dispatches to one
' of two methods. dalvirix_Complete_FFT runs a single zero-extended transform over the whole
' record. dalvirix_Quick_FFT cuts the record into fixed-length segments and averages their bin
' magnitudes. Each method can hand the job to the other depending on record length and duration.
' Both clear and refill the shared dalvirix_FFT_Frequencies_Full and dalvirix_FFT_Acc*_Full lists,
' divide the magnitudes by the largest one found across all axes, and reset VPFreq's scale to
' 0..dalvirix_iFrequencyRange by 0..1. They then call dalvirix_DownSample_Freq and finally
' dalvirix_CreateVBO_Freq, which reads that scale to choose the list set it passes to
' dalvirix_Create_VBO_FFT.
Imports System.IO
Imports System.IO.Ports
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports Microsoft.Win32
Imports System.Math
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports Extreme
Imports Extreme.Mathematics
Imports Extreme.Mathematics.SignalProcessing
Imports Extreme.Mathematics.LinearAlgebra
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Vibration Preview"
    ''' <summary>
    ''' Chooses a spectrum resolution from the number of full-resolution frequency bins that fall
    ''' within the visible X range per pixel of VPFreq, then passes the matching set of four lists
    ''' to dalvirix_Create_VBO_FFT. Passing True forces the full-resolution lists at any zoom.
    ''' </summary>
    Public Sub dalvirix_CreateVBO_Freq(ByVal bDontUseDownsampling As Boolean)
        Dim iDS_Factor As Integer = 1
        Dim dLengthOfVisiblePartOfMeasurement As Double

        Dim iDS_IndexFrom, iDS_IndexTo As Integer

        ' Both bounds are positions in dalvirix_FFT_Frequencies_Full, so the ratio below counts
        ' full-resolution bins whichever list set is drawn in the end.
        iDS_IndexFrom = Get_Index_of_Freq(dalvirix_FFT_Frequencies_Full, VPFreq.Scale_XMin)
        iDS_IndexTo = Get_Index_of_Freq(dalvirix_FFT_Frequencies_Full, VPFreq.Scale_XMax)

        'Check validity of indices
        If iDS_IndexFrom >= iDS_IndexTo Then
            ' An empty or inverted visible range ends the call without building anything.
            Return
        End If
        ' A bound at or beyond the last entry of the full frequency list also ends the call
        ' without building anything.
        If iDS_IndexFrom >= dalvirix_FFT_Frequencies_Full.Count - 1 Then
            Return
        End If
        If iDS_IndexTo >= dalvirix_FFT_Frequencies_Full.Count - 1 Then
            Return
        End If

        ' Length of part of measurement, that is visible:
        dLengthOfVisiblePartOfMeasurement = (iDS_IndexTo - iDS_IndexFrom) / VPFreq.Width

        'Set level of downsampling
        If dLengthOfVisiblePartOfMeasurement < 4.0 Then iDS_Factor = 1
        ' The buckets are powers of two, and each one takes the factor at its lower edge. There is
        ' no factor 2, so anything from 4 up to just under 8 bins per pixel uses the 1/4 lists.
        ' Example: 3000 visible bins on a 600-pixel-wide VPFreq give 5.0, so iDS_Factor becomes 4.
        ' All values of 4096 and above share the 1/4096 lists.
        If dLengthOfVisiblePartOfMeasurement >= 4.0 And dLengthOfVisiblePartOfMeasurement < 8.0 Then iDS_Factor = 4
        If dLengthOfVisiblePartOfMeasurement >= 8.0 And dLengthOfVisiblePartOfMeasurement < 16.0 Then iDS_Factor = 8
        If dLengthOfVisiblePartOfMeasurement >= 16.0 And dLengthOfVisiblePartOfMeasurement < 32.0 Then iDS_Factor = 16
        If dLengthOfVisiblePartOfMeasurement >= 32.0 And dLengthOfVisiblePartOfMeasurement < 64.0 Then iDS_Factor = 32
        If dLengthOfVisiblePartOfMeasurement >= 64.0 And dLengthOfVisiblePartOfMeasurement < 128.0 Then iDS_Factor = 64
        ' This bucket takes its factor from ter_iMaximumIconSize, and the Case
        ' ter_iMaximumIconSize branch below is the one that selects the _1_128 lists.
        If dLengthOfVisiblePartOfMeasurement >= 128.0 And dLengthOfVisiblePartOfMeasurement < 256.0 Then iDS_Factor = ter_iMaximumIconSize
        If dLengthOfVisiblePartOfMeasurement >= 256.0 And dLengthOfVisiblePartOfMeasurement < 512.0 Then iDS_Factor = 256
        If dLengthOfVisiblePartOfMeasurement >= 512.0 And dLengthOfVisiblePartOfMeasurement < 1024.0 Then iDS_Factor = 512
        If dLengthOfVisiblePartOfMeasurement >= 1024.0 And dLengthOfVisiblePartOfMeasurement < 2048.0 Then iDS_Factor = 1024
        If dLengthOfVisiblePartOfMeasurement >= 2048.0 And dLengthOfVisiblePartOfMeasurement < 4096.0 Then iDS_Factor = 2048
        If dLengthOfVisiblePartOfMeasurement >= 4096.0 Then iDS_Factor = 4096

        ' The override is applied after the bucketing, so it wins at any zoom level.
        If bDontUseDownsampling = True Then
            iDS_Factor = 1
        End If

        'Select case
        Select Case iDS_Factor
            ' Select Case runs only the first matching branch, and Case Else falls back to the
            ' full-resolution lists for any factor not listed.
            Case 0, 1
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_Full, dalvirix_FFT_AccX_Full, dalvirix_FFT_AccY_Full, dalvirix_FFT_AccZ_Full)
            Case 4
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_4, dalvirix_FFT_AccX_1_4, dalvirix_FFT_AccY_1_4, dalvirix_FFT_AccZ_1_4)
            Case 8
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_8, dalvirix_FFT_AccX_1_8, dalvirix_FFT_AccY_1_8, dalvirix_FFT_AccZ_1_8)
            Case 16
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_16, dalvirix_FFT_AccX_1_16, dalvirix_FFT_AccY_1_16, dalvirix_FFT_AccZ_1_16)
            Case 32
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_32, dalvirix_FFT_AccX_1_32, dalvirix_FFT_AccY_1_32, dalvirix_FFT_AccZ_1_32)
            Case 64
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_64, dalvirix_FFT_AccX_1_64, dalvirix_FFT_AccY_1_64, dalvirix_FFT_AccZ_1_64)
            Case ter_iMaximumIconSize
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_128, dalvirix_FFT_AccX_1_128, dalvirix_FFT_AccY_1_128, dalvirix_FFT_AccZ_1_128)
            Case 256
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_256, dalvirix_FFT_AccX_1_256, dalvirix_FFT_AccY_1_256, dalvirix_FFT_AccZ_1_256)
            Case 512
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_512, dalvirix_FFT_AccX_1_512, dalvirix_FFT_AccY_1_512, dalvirix_FFT_AccZ_1_512)
            Case 1024
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_1024, dalvirix_FFT_AccX_1_1024, dalvirix_FFT_AccY_1_1024, dalvirix_FFT_AccZ_1_1024)
            Case 2048
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_2048, dalvirix_FFT_AccX_1_2048, dalvirix_FFT_AccY_1_2048, dalvirix_FFT_AccZ_1_2048)
            Case 4096
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_1_4096, dalvirix_FFT_AccX_1_4096, dalvirix_FFT_AccY_1_4096, dalvirix_FFT_AccZ_1_4096)
            Case Else
                dalvirix_Create_VBO_FFT(dalvirix_FFT_Frequencies_Full, dalvirix_FFT_AccX_Full, dalvirix_FFT_AccY_Full, dalvirix_FFT_AccZ_Full)
        End Select

    End Sub

#End Region

#Region "FFT"

    ''' <summary>
    ''' Any other dalvirix_iFFT value does nothing.
    ''' </summary>
    Public Sub dalvirix_Do_FFT()

        ' Neither branch is final. dalvirix_Complete_FFT passes long records on to
        ' dalvirix_Quick_FFT, and dalvirix_Quick_FFT passes records that fit within one segment to
        ' dalvirix_Complete_FFT.
        Select Case dalvirix_iFFT
            Case eFFT.Full
                dalvirix_Complete_FFT()
            Case eFFT.Simple
                dalvirix_Quick_FFT()
        End Select
    End Sub

    ''' <summary>
    ''' This procedure carries out the FFT on segments of a fixed number of points and averages the spectra
    ''' </summary>
    Public Sub dalvirix_Quick_FFT()
        ' Each axis is mean-removed and cut into consecutive segments of
        ' dalvirix_iQuickFFT_NumberOfLines samples. Every segment is transformed with one shared
        ' Fft object, and the bin magnitudes of all segments are averaged before the shared
        ' normalization.
        Dim dDataInterval_Milliseconds As Double
        Dim iSampleRate As Double ' Hertz
        Dim dFFT_Spacing As Double  ' spacing between individual entries
        Dim dMax, dAverageX, dAverageY, dAverageZ As Double
        Dim dMagnitude As Double
        Dim Fft As Fft
        Dim dataX As DenseVector
        Dim dataY As DenseVector
        Dim dataZ As DenseVector
        Dim complexVectorX As ComplexVector
        Dim complexVectorY As ComplexVector
        Dim complexVectorZ As ComplexVector
        Dim iNumberOfFrequencyDivisions, iUpperLimit As Integer
        Dim iIterations As Integer
        Dim iIndexMiniumFrequency As Integer

        ' This is set to 0 first, so it is also 0 when the method returns early below.
        dalvirix_iPreviewFFT_NumberOfLines = 0

        'Check number of data points
        If dalvirix_Data_Time_Full.Count < 2 Then Return

        'Calculate sample rate
        dDataInterval_Milliseconds = dalvirix_Data_Time_Full(dalvirix_Data_Time_Full.Count - 1) - dalvirix_Data_Time_Full(0)
        ' The rate is the sample count divided by the span between the first and last time stamps.
        ' Example: 1000 samples stamped 0 to 999 give 1000 / 999 ≈ 1.001 samples per unit of the
        ' stamps.
        iSampleRate = 1.0 / (dDataInterval_Milliseconds / dalvirix_Data_Time_Full.Count)

        'Initialize some variables
        dFFT_Spacing = 0.0
        dMax = Double.MinValue

        'Calculate optimal number of lines for FFT
        iNumberOfFrequencyDivisions = Pow(2, CInt(Log(dalvirix_Data_Time_Full.Count, 2)) + 1)
        ' If the whole record fits within one segment of dalvirix_iQuickFFT_NumberOfLines points,
        ' the complete transform is used instead.
        If iNumberOfFrequencyDivisions <= dalvirix_iQuickFFT_NumberOfLines Then
            ' iNumberOfFrequencyDivisions is 2 raised to (the rounded base-2 log of the count,
            ' plus one), so it always exceeds the sample count. For example, 3000 samples give
            ' log2 ≈ 11.55, rounded to 12, hence 8192; 1000 samples give 9.97 → 10 → 2048.
            ' dalvirix_Complete_FFT only hands a record back here when this same value exceeds the
            ' segment length, so the two methods never pass one record back and forth.
            dalvirix_Complete_FFT()
            Return
        End If

        ' Calculate new line-spacing Delta_f
        dFFT_Spacing = iSampleRate / dalvirix_iQuickFFT_NumberOfLines

        'Calculate index of minimum frequency
        iIndexMiniumFrequency = dalvirix_dMiniumFrequencyForFFT / dFFT_Spacing

        'Check validity of index
        If iIndexMiniumFrequency < 0 Then iIndexMiniumFrequency = 0
        ' dFFT_Spacing divides the rate over one segment, so bin i of every segment maps to
        ' frequency i * dFFT_Spacing. The minimum index is dalvirix_dMiniumFrequencyForFFT in
        ' those steps, rounded when converted to Integer. It is then limited to 0 .. Count \ 2 - 1
        ' of the raw samples; 3000 samples, for example, cap it at 1499.
        If iIndexMiniumFrequency > dalvirix_Data_Time_Full.Count \ 2 - 1 Then
            iIndexMiniumFrequency = dalvirix_Data_Time_Full.Count \ 2 - 1
        End If

        ' The top bin is VPFreq.Maximum_XValue expressed in bin steps. Bins iIndexMiniumFrequency
        ' through iUpperLimit, inclusive, are read by index from each segment's transform, and
        ' that result has dalvirix_iQuickFFT_NumberOfLines entries.
        iUpperLimit = VPFreq.Maximum_XValue / dFFT_Spacing

        'Clear the full resolution data:
        dalvirix_FFT_Frequencies_Full.Clear()
        dalvirix_FFT_AccX_Full.Clear()
        dalvirix_FFT_AccY_Full.Clear()
        dalvirix_FFT_AccZ_Full.Clear()

        'Set capacites of FFT_lists
        dalvirix_FFT_Frequencies_Full.Capacity = iUpperLimit
        ' Capacity only pre-sizes storage, since each list receives iUpperLimit -
        ' iIndexMiniumFrequency + 1 entries. It is set right after Clear because List(Of T)
        ' rejects a capacity below its current Count.
        dalvirix_FFT_AccX_Full.Capacity = iUpperLimit
        dalvirix_FFT_AccY_Full.Capacity = iUpperLimit
        dalvirix_FFT_AccZ_Full.Capacity = iUpperLimit

        ' These are Double accumulators with one slot per frequency-axis entry, so slot k belongs
        ' to bin iIndexMiniumFrequency + k.
        Dim X_Values, Y_Values, Z_Values As New List(Of Double)

        ' Display progress in pecentage:
        dalvirix_sTitleMessage = "0% - FFT ..."
        RefreshTitle(dalvirix_sTitleMessage)

        'Create frequency axis and initialize the spectra
        For iCUV = iIndexMiniumFrequency To iUpperLimit
            ' The frequency axis and the three accumulators are appended in step, so all four
            ' share one length.
            dalvirix_FFT_Frequencies_Full.Add(CType(iCUV * dFFT_Spacing, System.Single))

            X_Values.Add(0.0)
            Y_Values.Add(0.0)
            Z_Values.Add(0.0)

        Next

        'Create FFT object and calculate mean values (mean shift)
        Fft = Extreme.Mathematics.CoreImplementations.Fft.Create1DRealFft(dalvirix_iQuickFFT_NumberOfLines)

        ' The transform was sized to one segment, and a single instance serves every axis and
        ' segment. The mean of the whole record is subtracted from each segment, so there is no
        ' constant offset in bin 0. An axis with 0 or 1 samples keeps a mean of 0.
        dAverageX = 0.0
        If dalvirix_Data_AccX_Full.Count > 1 Then
            For i = 0 To dalvirix_Data_AccX_Full.Count - 1
                dAverageX = dAverageX + dalvirix_Data_AccX_Full(i)
            Next
            dAverageX = dAverageX / dalvirix_Data_AccX_Full.Count
        End If

        dAverageY = 0.0
        If dalvirix_Data_AccY_Full.Count > 1 Then
            For i = 0 To dalvirix_Data_AccY_Full.Count - 1
                dAverageY = dAverageY + dalvirix_Data_AccY_Full(i)
            Next
            dAverageY = dAverageY / dalvirix_Data_AccY_Full.Count
        End If

        dAverageZ = 0.0
        If dalvirix_Data_AccZ_Full.Count > 1 Then
            For i = 0 To dalvirix_Data_AccZ_Full.Count - 1
                dAverageZ = dAverageZ + dalvirix_Data_AccZ_Full(i)
            Next
            dAverageZ = dAverageZ / dalvirix_Data_AccZ_Full.Count
        End If

        'Calculate number of iterations
        iIterations = Floor(iNumberOfFrequencyDivisions / (2 * dalvirix_iQuickFFT_NumberOfLines)) + 1

        'Calculate fft for the iterations
        For iCUV_2 = 0 To iIterations - 1
            ' Display progress in pecentage:
            dalvirix_sTitleMessage = CType(80 * (iCUV_2 / iIterations), System.Int32) & "% - FFT ..."
            ' Progress covers 0 to 80 % over the segments; with 5 segments the title shows 0, 16,
            ' 32, 48 and 64 %.
            RefreshTitle(dalvirix_sTitleMessage)

            ' The segment count is Floor(iNumberOfFrequencyDivisions / (2 * segment length)) + 1.
            ' Example: 3000 samples give 8192 divisions, and with a segment length of 1024 that is
            ' Floor(4) + 1 = 5 segments, covering positions 0 through 5119.
            If dalvirix_Data_AccX_Full.Count > 1 Then
                ' Get Data from original array for the current segment
                dataX = Vector.Create(dalvirix_iQuickFFT_NumberOfLines)
                ' Segment k covers sample positions k * L through (k + 1) * L - 1, where L is
                ' dalvirix_iQuickFFT_NumberOfLines, and fills vector slots 0 .. L - 1. Positions
                ' past the end of the record get -dAverageX, the value a raw zero takes after mean
                ' removal.
                For i = iCUV_2 * dalvirix_iQuickFFT_NumberOfLines + 0 To (iCUV_2 + 1) * dalvirix_iQuickFFT_NumberOfLines - 1
                    If i <= dalvirix_Data_AccX_Full.Count - 1 Then
                        dataX(i - iCUV_2 * dalvirix_iQuickFFT_NumberOfLines) = dalvirix_Data_AccX_Full(i) - dAverageX
                    Else
                        dataX(i - iCUV_2 * dalvirix_iQuickFFT_NumberOfLines) = -dAverageX
                    End If
                Next

                complexVectorX = ComplexVector.Create(dataX.Length)
                Fft.ForwardTransform(dataX, complexVectorX, RealFftFormat.NoSymmetry) 'The full Fft should be calculated

                ' Calculate complete Fourier Spectrum
                For i = iIndexMiniumFrequency To iUpperLimit
                    dMagnitude = complexVectorX(i).Magnitude
                    ' Each segment adds its magnitude divided by the segment count, so after the
                    ' last segment the slot holds the mean magnitude. Example: magnitudes 2, 4 and
                    ' 6 over 3 segments add up to 0.667 + 1.333 + 2 = 4.
                    X_Values.Item(i - iIndexMiniumFrequency) = X_Values(i - iIndexMiniumFrequency) + dMagnitude / iIterations
                Next
            End If

            ' Same segmenting, padding and averaging as for X, applied to the Y samples with the
            ' same Fft object.
            If dalvirix_Data_AccY_Full.Count > 1 Then
                ' Get Data from original array for the current segment
                dataY = Vector.Create(dalvirix_iQuickFFT_NumberOfLines)
                For i = iCUV_2 * dalvirix_iQuickFFT_NumberOfLines + 0 To (iCUV_2 + 1) * dalvirix_iQuickFFT_NumberOfLines - 1
                    If i <= dalvirix_Data_AccY_Full.Count - 1 Then
                        dataY(i - iCUV_2 * dalvirix_iQuickFFT_NumberOfLines) = dalvirix_Data_AccY_Full(i) - dAverageY
                    Else
                        dataY(i - iCUV_2 * dalvirix_iQuickFFT_NumberOfLines) = -dAverageY
                    End If
                Next

                complexVectorY = ComplexVector.Create(dataY.Length)
                Fft.ForwardTransform(dataY, complexVectorY, RealFftFormat.NoSymmetry) 'The full Fft should be calculated

                ' Calculate complete Fourier Spectrum
                For i = iIndexMiniumFrequency To iUpperLimit
                    dMagnitude = complexVectorY(i).Magnitude
                    Y_Values.Item(i - iIndexMiniumFrequency) = Y_Values(i - iIndexMiniumFrequency) + dMagnitude / iIterations
                Next
            End If

            ' Same segmenting, padding and averaging as for X, applied to the Z samples.
            If dalvirix_Data_AccZ_Full.Count > 1 Then
                ' Get Data from original array for the current segment
                dataZ = Vector.Create(dalvirix_iQuickFFT_NumberOfLines)
                For i = iCUV_2 * dalvirix_iQuickFFT_NumberOfLines + 0 To (iCUV_2 + 1) * dalvirix_iQuickFFT_NumberOfLines - 1
                    If i <= dalvirix_Data_AccZ_Full.Count - 1 Then
                        dataZ(i - iCUV_2 * dalvirix_iQuickFFT_NumberOfLines) = dalvirix_Data_AccZ_Full(i) - dAverageZ
                    Else
                        dataZ(i - iCUV_2 * dalvirix_iQuickFFT_NumberOfLines) = -dAverageZ
                    End If
                Next

                complexVectorZ = ComplexVector.Create(dataZ.Length)
                Fft.ForwardTransform(dataZ, complexVectorZ, RealFftFormat.NoSymmetry) 'The full Fft should be calculated

                ' Calculate complete Fourier Spectrum
                For i = iIndexMiniumFrequency To iUpperLimit
                    dMagnitude = complexVectorZ(i).Magnitude
                    Z_Values.Item(i - iIndexMiniumFrequency) = Z_Values(i - iIndexMiniumFrequency) + dMagnitude / iIterations
                Next
            End If
        Next

        ' Display progress in pecentage:
        dalvirix_sTitleMessage = "80% - FFT ..."
        RefreshTitle(dalvirix_sTitleMessage)

        'Now: find maximum value over all 3 directions
        dMax = Double.MinValue

        ' One maximum is shared by all three axes, so after the division the largest value on any
        ' axis is 1 and the other axes keep their size relative to it.
        If X_Values.Count > 1 Then
            'Find largest value
            For i = 0 To X_Values.Count - 1
                If dMax < X_Values(i) Then dMax = X_Values(i)
            Next
        End If

        If Y_Values.Count > 1 Then
            'Find largest value
            For i = 0 To Y_Values.Count - 1
                If dMax < Y_Values(i) Then dMax = Y_Values(i)
            Next
        End If

        If Z_Values.Count > 1 Then
            'Find largest value
            For i = 0 To Z_Values.Count - 1
                If dMax < Z_Values(i) Then dMax = Z_Values(i)
            Next
        End If

        ' Display progress in pecentage:
        dalvirix_sTitleMessage = "90% - FFT ..."
        RefreshTitle(dalvirix_sTitleMessage)


        If X_Values.Count > 1 Then
            For i = 0 To X_Values.Count - 1
                ' Dividing by the shared maximum gives values from 0 to 1, which matches the 0..1
                ' Y scale set below. If every accumulated magnitude is 0, dMax is 0 and these
                ' quotients are NaN.
                dalvirix_FFT_AccX_Full.Add(CType(X_Values(i) / dMax, System.Single))
            Next
        End If

        If Y_Values.Count > 1 Then
            For i = 0 To Y_Values.Count - 1
                dalvirix_FFT_AccY_Full.Add(CType(Y_Values(i) / dMax, System.Single))
            Next
        End If

        If Z_Values.Count > 1 Then
            For i = 0 To Z_Values.Count - 1
                dalvirix_FFT_AccZ_Full.Add(CType(Z_Values(i) / dMax, System.Single))
            Next
        End If

        ' The X scale is reset before dalvirix_CreateVBO_Freq runs, because that method takes its
        ' bin range and downsampling factor from Scale_XMin and Scale_XMax.
        VPFreq.Scale_XMin = 0
        VPFreq.Scale_XMax = dalvirix_iFrequencyRange
        VPFreq.Scale_YMin = 0
        VPFreq.Scale_YMax = 1

        ' Processes pending window messages so the form stays responsive between the long steps.
        System.Windows.Forms.Application.DoEvents()

        'Carry out the downsampling
        dalvirix_DownSample_Freq()

        ' Downsampling runs before the VBO is built, since dalvirix_CreateVBO_Freq may choose any
        ' of the _1_4 … _1_4096 list sets; passing False lets it choose by zoom.
        System.Windows.Forms.Application.DoEvents()

        ' Display progress in pecentage:
        dalvirix_sTitleMessage = "100% - FFT ..."
        RefreshTitle(dalvirix_sTitleMessage)

        'Create the VBO
        dalvirix_CreateVBO_Freq(False)

        'Get rid of FFT
        Fft.Dispose()
        GC.WaitForPendingFinalizers()
        GC.Collect()

        ' Only this path blanks the title. The early return for fewer than 2 samples never set
        ' one.
        dalvirix_sTitleMessage = ""
        RefreshTitle(dalvirix_sTitleMessage)

    End Sub

    ''' <summary>
    ''' This procedure deals with the complete FFT method
    ''' </summary>
    Public Sub dalvirix_Complete_FFT()

        'Reinitialize the number of points FFT
        dalvirix_iPreviewFFT_NumberOfLines = 0

        'Check number of data points
        If dalvirix_Data_Time_Full.Count < 50 Then Return

        ' Runs one transform of length iNumberOfFrequencyDivisions per axis over the mean-removed
        ' record. Bin magnitudes from the minimum-frequency index up to iUpperLimit are appended
        ' straight to the full lists and normalized in place once all axes are done. Records of
        ' under 50 samples end the call after the line-count reset and leave the spectrum lists as
        ' they were.
        Dim dFFT_Spacing As Double  ' spacing between individual entries
        Dim dDataInterval_Milliseconds As Double
        Dim iSampleRate As Double ' Hertz
        Dim iNumberOfFrequencyDivisions, iUpperLimit As Integer
        Dim iIndexMiniumFrequency As Integer
        Dim dMax As Single
        Dim fftAccX As Fft
        Dim dataX, dataY, dataZ As DenseVector
        Dim complexVectorX, complexVectorY, complexVectorZ As ComplexVector
        Dim dAverageX, dAverageY, dAverageZ As Double
        Dim Temp As Single
        Dim sMessage As String

        'Check for maximum available time (causes too much memory demand)
        If dalvirix_Data_Time_Full.Last > dalvirix_dThresholdCompleteFFT AndAlso Pow(2, CInt(Log(dalvirix_Data_Time_Full.Count, 2)) + 1) > dalvirix_iQuickFFT_NumberOfLines Then
            ' The last time stamp is compared with dalvirix_dThresholdCompleteFFT. Longer records
            ' switch to the segmented transform, unless they fit within one of its segments.
            sMessage = "The full FFT can only be used for measurement durations of less than one hour." & vbCrLf & vbCrLf &
                "The simplifed FFT will be used."
            ' The fallback is announced in a modal dialog captioned midaRo. This method then
            ' returns, leaving all work on the lists to dalvirix_Quick_FFT.
            MsgBox(sMessage, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, midaRo)
            dalvirix_Quick_FFT()
            Return
        End If

        'Calculate the sample rate
        dDataInterval_Milliseconds = dalvirix_Data_Time_Full(dalvirix_Data_Time_Full.Count - 1) - dalvirix_Data_Time_Full(0)
        ' This uses the same count-over-span rate as dalvirix_Quick_FFT.
        iSampleRate = 1.0 / (dDataInterval_Milliseconds / dalvirix_Data_Time_Full.Count)

        'Initialize some variables
        dFFT_Spacing = 0.0
        ' dMax is a Single here, and it collects the largest magnitude over all three axes as they
        ' are appended.
        dMax = Single.MinValue

        'Calculate optimal number of lines for FFT
        iNumberOfFrequencyDivisions = Pow(2, CInt(Log(dalvirix_Data_Time_Full.Count, 2)) + 1)

        ' Calculate new line-spacing Delta_f
        dFFT_Spacing = iSampleRate / iNumberOfFrequencyDivisions

        'Calculate index of minimum frequency
        iIndexMiniumFrequency = dalvirix_dMiniumFrequencyForFFT / dFFT_Spacing

        'Check validity of index
        If iIndexMiniumFrequency < 0 Then iIndexMiniumFrequency = 0
        ' The spacing here divides the rate over the whole padded length, which gives finer bins
        ' than the segmented method. Example: 3000 samples give 8192 divisions, so the spacing is
        ' rate / 8192, and the minimum index is capped at 3000 \ 2 - 1 = 1499.
        If iIndexMiniumFrequency > dalvirix_Data_Time_Full.Count \ 2 - 1 Then
            iIndexMiniumFrequency = dalvirix_Data_Time_Full.Count \ 2 - 1
        End If

        ' The upper bin is VPFreq.Maximum_XValue in these finer steps, so it grows with record
        ' length. Each axis block below clamps it to the transform's length.
        iUpperLimit = VPFreq.Maximum_XValue / dFFT_Spacing

        'Clear the full resolution data:
        dalvirix_FFT_Frequencies_Full.Clear()
        dalvirix_FFT_AccX_Full.Clear()
        dalvirix_FFT_AccY_Full.Clear()
        dalvirix_FFT_AccZ_Full.Clear()

        'Set capacites of FFT_lists
        dalvirix_FFT_Frequencies_Full.Capacity = dalvirix_Data_Time_Full.Count
        ' These capacities are overwritten further down: the frequency list gets
        ' iNumberOfFrequencyDivisions, and each axis list gets half of that plus one just before
        ' it is filled.
        dalvirix_FFT_AccX_Full.Capacity = dalvirix_Data_Time_Full.Count
        dalvirix_FFT_AccY_Full.Capacity = dalvirix_Data_Time_Full.Count
        dalvirix_FFT_AccZ_Full.Capacity = dalvirix_Data_Time_Full.Count

        'Reset the mean values
        dAverageX = 0.0
        ' Each mean starts at 0 and is accumulated only inside its own axis block, so a skipped
        ' axis keeps 0.
        dAverageY = 0.0
        dAverageZ = 0.0

        'Set capacity of vibration list
        dalvirix_FFT_Frequencies_Full.Capacity = iNumberOfFrequencyDivisions

        'Create frequency axis
        For i = iIndexMiniumFrequency To iUpperLimit
            ' The frequency axis uses the unclamped iIndexMiniumFrequency..iUpperLimit range, with
            ' one entry per bin.
            dalvirix_FFT_Frequencies_Full.Add(CType(i * dFFT_Spacing, System.Single))
        Next

        'Calculate Fourier Transform:
        ' FFT objects, data for the FFT are stored in vectors.
        fftAccX = Extreme.Mathematics.CoreImplementations.Fft.Create1DRealFft(iNumberOfFrequencyDivisions)

        '-----    AccX     --------------------------'
        If dalvirix_Data_AccX_Full.Count > 1 Then
            ' The single transform object sized to iNumberOfFrequencyDivisions, fftAccX, is reused
            ' for the Y and Z blocks as well.
            dalvirix_sTitleMessage = "FFT (1/4) ..."
            RefreshTitle(dalvirix_sTitleMessage)

            'Set capacity of vibration list
            dalvirix_FFT_AccX_Full.Capacity = iNumberOfFrequencyDivisions \ 2 + 1

            ' The vector spans the whole padded length. Only its first
            ' dalvirix_Data_AccX_Full.Count slots are written from samples, and the rest stay as
            ' created.
            dataX = Vector.Create(iNumberOfFrequencyDivisions)

            'Calculate mean value for X-Data (acceleration)
            For i = 0 To dalvirix_Data_AccX_Full.Count - 1
                dAverageX += dalvirix_Data_AccX_Full(i)
            Next
            ' The mean is divided by this axis's own sample count, not by the time list's count.
            dAverageX = dAverageX / dalvirix_Data_AccX_Full.Count
            For i = 0 To dalvirix_Data_AccX_Full.Count - 1
                dataX(i) = dalvirix_Data_AccX_Full(i) - dAverageX
            Next

            complexVectorX = ComplexVector.Create(dataX.Length)
            fftAccX.ForwardTransform(dataX, complexVectorX, RealFftFormat.NoSymmetry) 'The full Fft should be calculated
            ' Processes pending window messages after each long transform so the form stays
            ' responsive.
            Application.DoEvents()

            'Check validity of indices
            Dim p_min, p_max As Integer
            ' The bounds are copied, so clamping them here leaves the shared index range unchanged
            ' for the other axes.
            p_min = iIndexMiniumFrequency
            p_max = iUpperLimit

            ' Any clamp clears dalvirix_bMeasurementSuccessful; this method never sets it back to
            ' True.
            If p_min < 0 Then
                p_min = 0
                dalvirix_bMeasurementSuccessful = False
            End If
            If p_max < 0 Then
                p_max = 0
                dalvirix_bMeasurementSuccessful = False
            End If

            ' The transform result has iNumberOfFrequencyDivisions entries, so a bound past its
            ' end is pulled back to the last index. Example: with 8192 entries, an iUpperLimit of
            ' 9000 becomes 8191.
            If p_min > complexVectorX.Length - 1 Then
                p_min = complexVectorX.Length - 1
                dalvirix_bMeasurementSuccessful = False
            End If

            If p_max > complexVectorX.Length - 1 Then
                p_max = complexVectorX.Length - 1
                dalvirix_bMeasurementSuccessful = False
            End If

            ' Calculate complete Fourier Spectrum
            For i = p_min To p_max
                ' Magnitudes are stored raw for now. The running dMax carries over into the Y and
                ' Z blocks, so all three axes are later divided by one value.
                Temp = complexVectorX(i).Magnitude
                dalvirix_FFT_AccX_Full.Add(Temp)

                'Find maximum value
                If Temp > dMax Then dMax = Temp
            Next

            ' References are dropped before the forced collection, so this axis's large vectors
            ' can be reclaimed before the next axis allocates its own.
            dataX = Nothing : complexVectorX = Nothing
        End If

        GC.WaitForPendingFinalizers() : GC.Collect()

        '-----    AccY     --------------------------'
        If dalvirix_Data_AccY_Full.Count > 1 Then
            ' Same steps as the X block on the Y samples, reusing fftAccX; dMax starts from the
            ' value the X block reached.
            dalvirix_sTitleMessage = "FFT (2/4) ..."
            RefreshTitle(dalvirix_sTitleMessage)

            'Set capacity of vibration list
            dalvirix_FFT_AccY_Full.Capacity = iNumberOfFrequencyDivisions \ 2 + 1

            dataY = Vector.Create(iNumberOfFrequencyDivisions)

            'Calculate mean value for Y-Data (acceleration)
            For i = 0 To dalvirix_Data_AccY_Full.Count - 1
                dAverageY += dalvirix_Data_AccY_Full(i)
            Next
            dAverageY = dAverageY / dalvirix_Data_AccY_Full.Count
            For i = 0 To dalvirix_Data_AccY_Full.Count - 1
                dataY(i) = dalvirix_Data_AccY_Full(i) - dAverageY
            Next

            complexVectorY = ComplexVector.Create(dataY.Length)
            fftAccX.ForwardTransform(dataY, complexVectorY, RealFftFormat.NoSymmetry) 'The full Fft should be calculated
            Application.DoEvents()

            'Check validity of indices
            Dim p_min, p_max As Integer
            p_min = iIndexMiniumFrequency
            p_max = iUpperLimit

            If p_min < 0 Then
                p_min = 0
                dalvirix_bMeasurementSuccessful = False
            End If
            If p_max < 0 Then
                p_max = 0
                dalvirix_bMeasurementSuccessful = False
            End If

            If p_min > complexVectorY.Length - 1 Then
                p_min = complexVectorY.Length - 1
                dalvirix_bMeasurementSuccessful = False
            End If

            If p_max > complexVectorY.Length - 1 Then
                p_max = complexVectorY.Length - 1
                dalvirix_bMeasurementSuccessful = False
            End If

            ' Calculate complete Fourier Spectrum
            For i = p_min To p_max
                Temp = complexVectorY(i).Magnitude
                dalvirix_FFT_AccY_Full.Add(Temp)

                'Find maximum value
                If Temp > dMax Then dMax = Temp
            Next

            dataY = Nothing : complexVectorY = Nothing
        End If

        GC.WaitForPendingFinalizers() : GC.Collect()


        '-----    AccZ     --------------------------'
        If dalvirix_Data_AccZ_Full.Count > 1 Then
            ' Same steps as the X block on the Z samples; dMax already holds the largest X and Y
            ' magnitude.
            dalvirix_sTitleMessage = "FFT (3/4) ..."
            RefreshTitle(dalvirix_sTitleMessage)

            'Set capacity of vibration list
            dalvirix_FFT_AccZ_Full.Capacity = iNumberOfFrequencyDivisions \ 2 + 1

            dataZ = Vector.Create(iNumberOfFrequencyDivisions)

            'Calculate mean value for Z-Data (acceleration)
            For i = 0 To dalvirix_Data_AccZ_Full.Count - 1
                dAverageZ += dalvirix_Data_AccZ_Full(i)
            Next
            dAverageZ = dAverageZ / dalvirix_Data_AccZ_Full.Count
            For i = 0 To dalvirix_Data_AccZ_Full.Count - 1
                dataZ(i) = dalvirix_Data_AccZ_Full(i) - dAverageZ
            Next

            complexVectorZ = ComplexVector.Create(dataZ.Length)
            fftAccX.ForwardTransform(dataZ, complexVectorZ, RealFftFormat.NoSymmetry) 'The full Fft should be calculated
            Application.DoEvents()

            'Check validity of indices
            Dim p_min, p_max As Integer
            p_min = iIndexMiniumFrequency
            p_max = iUpperLimit

            If p_min < 0 Then
                p_min = 0
                dalvirix_bMeasurementSuccessful = False
            End If
            If p_max < 0 Then
                p_max = 0
                dalvirix_bMeasurementSuccessful = False
            End If

            If p_min > complexVectorZ.Length - 1 Then
                p_min = complexVectorZ.Length - 1
                dalvirix_bMeasurementSuccessful = False
            End If

            If p_max > complexVectorZ.Length - 1 Then
                p_max = complexVectorZ.Length - 1
                dalvirix_bMeasurementSuccessful = False
            End If

            ' Calculate complete Fourier Spectrum
            For i = p_min To p_max
                Temp = complexVectorZ(i).Magnitude
                dalvirix_FFT_AccZ_Full.Add(Temp)

                'Find maximum value
                If Temp > dMax Then dMax = Temp
            Next

            dataZ = Nothing : complexVectorZ = Nothing
        End If

        GC.WaitForPendingFinalizers() : GC.Collect()

        ' Normalization waits until all three axes are done, because dMax is only final at that
        ' point. The division happens in place on the full lists.
        dalvirix_sTitleMessage = "FFT (4/4) ..."
        RefreshTitle(dalvirix_sTitleMessage)
        'Normalize spectrum:
        If dalvirix_FFT_AccX_Full.Count > 1 Then
            For i = 0 To dalvirix_FFT_AccX_Full.Count - 1
                ' If every magnitude was 0, dMax is 0 and the entries become NaN.
                dalvirix_FFT_AccX_Full(i) = (dalvirix_FFT_AccX_Full(i) / dMax)
            Next
        End If

        Application.DoEvents()
        If dalvirix_FFT_AccY_Full.Count > 1 Then
            For i = 0 To dalvirix_FFT_AccY_Full.Count - 1
                dalvirix_FFT_AccY_Full(i) = (dalvirix_FFT_AccY_Full(i) / dMax)
            Next
        End If

        Application.DoEvents()
        If dalvirix_FFT_AccZ_Full.Count > 1 Then
            For i = 0 To dalvirix_FFT_AccZ_Full.Count - 1
                dalvirix_FFT_AccZ_Full(i) = (dalvirix_FFT_AccZ_Full(i) / dMax)
            Next
        End If

        ' Same scale reset as in dalvirix_Quick_FFT, needed before dalvirix_CreateVBO_Freq reads
        ' Scale_XMin and Scale_XMax.
        VPFreq.Scale_XMin = 0
        VPFreq.Scale_XMax = dalvirix_iFrequencyRange
        VPFreq.Scale_YMin = 0
        VPFreq.Scale_YMax = 1

        Application.DoEvents()

        'Carry out the downsampling
        dalvirix_DownSample_Freq()

        System.Windows.Forms.Application.DoEvents()

        'Create the VBO
        dalvirix_CreateVBO_Freq(False)

        'Reset the form caption
        Me.Text = midaRo

        ' Here the caption is set directly to midaRo, and the title message is only blanked,
        ' without a RefreshTitle call.
        dalvirix_sTitleMessage = ""
        Application.DoEvents()

        'Get rid of FFT
        fftAccX.Dispose()
        GC.WaitForPendingFinalizers() : GC.Collect()

    End Sub

#End Region

End Class
