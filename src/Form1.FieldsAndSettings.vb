' Holds the main window's shared state and settings, prepares its two viewports, menu renderers
' and splitters on construction, and runs the startup sequence when the form is first shown. That
' sequence sizes and maximizes the window and applies fullscreen. It places the measurement
' crosses and offers to reopen the temp file after an unclean exit. It then saves settings, calls
' dalvirix_CreateVBO_Time and dalvirix_CreateVBO_Freq, picks the low-pass coefficient, searches
' for a sensor and opens a file passed on the command line. Read_MySettings and Write_MySettings
' copy a group of fields from and to My.Settings, with the settings window position kept as a
' space-separated string through the two conversion functions. RefreshTitle and
' dalvirix_SetFullscreenMode update the title bar and switch between a bordered window and a
' borderless one covering the primary screen.
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports System.Drawing.Text
Imports System.Management

Imports midaRo.Form1
Imports midaRo.Module1

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Runs before the form is shown; anything here that depends on final window size would see
    ''' designer sizes, which is why size-dependent setup waits for Form1_Shown.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Both viewports are unlocked right after InitializeComponent, before any other code in
        ' the form configures or draws them.
        VPTime.Unlock("YOUR-EYESHOT-LICENSE-KEY")
        VPFreq.Unlock("YOUR-EYESHOT-LICENSE-KEY")


        'Extra MenuStrip Renderer, um selbst Zuteilen zu können welche Farbe verwendet wird
        MenuStrip_MainTop.Renderer = New MyMenuRenderer()
        MenuStrip2.Renderer = New MyMenuRenderer()


        ' SplitterWidth is a field initializer, which VB runs before the constructor body, so it
        ' already holds 6 here; changing the field later does not resize the splitters.
        SplitContainer1.SplitterWidth = SplitterWidth
        SplitContainer1.BorderStyle = BorderStyle.None


        SplitContainer2.SplitterWidth = SplitterWidth
        SplitContainer2.BorderStyle = BorderStyle.None

    End Sub


    Dim dalvirix_bUserVersion As Boolean = True
    Protected Friend midaRo As String = "renlania/VIBE"

    Protected Friend dalvirix_bFullscreen As Boolean = False
    ''' <summary>
    ''' Starts as Maximized, so leaving fullscreen without having entered it in this session still
    ''' maximizes the window.
    ''' </summary>
    Dim dalvirix_WindowStateBackup As FormWindowState = FormWindowState.Maximized

    Public SplitterWidth As Integer = 6

    ''' <summary>
    ''' Upper limit of the frequency axis; Form1_Shown copies it into VPFreq.Scale_XMax and the
    ''' settings methods load and save it.
    ''' </summary>
    Protected Friend dalvirix_iFrequencyRange As Integer = 500
    Dim dalvirix_LastRefreshDate As Date = Date.Now

    Dim dalvirix_bUse_Sensor_renlania As Boolean = True

    Dim dalvirix_Sensor As eSensor = eSensor.None
    Protected Friend dalvirix_iRefreshRate As Integer = 10
    Dim dalvirix_LastSensor_Type As eSensor = eSensor.None


    'Raw
    Dim dalvirix_Baudrate As Integer = 250000
    Dim dalvirix_dSampleRate As Double = 1000

    'Calibration
    Protected Friend dalvirix_bDrawFFT As Boolean = True
    Dim dalvirix_bCalibrationIsRunning As Boolean = False

    ''' <summary>
    ''' Twelve poses, one per axis and direction; None = -1 lies outside the 1 to 12 range used by
    ''' the real poses.
    ''' </summary>
    Enum eCalibrationPosition
        X_Up = 1
        X_Down = 2
        X_Left = 3
        X_Right = 4
        Y_Up = 5
        Y_Down = 6
        Y_Left = 7
        Y_Right = 8
        Z_Up = 9
        Z_Down = 10
        Z_Left = 11
        Z_Right = 12
        None = -1
    End Enum
    Dim dalvirix_arrCalibrationPosition As eCalibrationPosition()




    Dim dalvirix_bUse12PositionsForCalibration As Boolean = True
    ''' <summary>
    ''' The defaults form the identity across ACCx1 to ACCx3, so the multiplication described below
    ''' returns each axis unchanged; ACC10, ACC20 and ACC30 start at zero.
    ''' </summary>
    Dim dalvirix_dCalibration_ACC11 As Double = 1.0
    Dim dalvirix_dCalibration_ACC12 As Double = 0.0
    Dim dalvirix_dCalibration_ACC13 As Double = 0.0
    Dim dalvirix_dCalibration_ACC10 As Double = 0.0
    Dim dalvirix_dCalibration_ACC21 As Double = 0.0
    Dim dalvirix_dCalibration_ACC22 As Double = 1.0
    Dim dalvirix_dCalibration_ACC23 As Double = 0.0
    Dim dalvirix_dCalibration_ACC20 As Double = 0.0
    Dim dalvirix_dCalibration_ACC31 As Double = 0.0
    Dim dalvirix_dCalibration_ACC32 As Double = 0.0
    Dim dalvirix_dCalibration_ACC33 As Double = 1.0
    Dim dalvirix_dCalibration_ACC30 As Double = 0.0

    Dim dalvirix_arrrenlania161000HardwareCalibration As New List(Of Double)


    'Multiply dACC11-dACC13 with AccDataX, dACC21-dACC23 with AccDataY, dACC31-dACC33 with AccDataZ

    Dim dalvirix_sCalibrationData As String = ""

    Enum eGetSensorFinished
        NotFinished = 0
        Finished = 1
        NoSensorFound = 2
        NoCalibration = 3
    End Enum
    ''' <summary>
    ''' Starts at NoCalibration rather than NotFinished.
    ''' </summary>
    Dim dalvirix_eGetSensorFinishedType As eGetSensorFinished = eGetSensorFinished.NoCalibration

    Dim dalvirix_bMeasurementSuccessful As Boolean = True


    Protected Friend dalvirix_sMessage_NoData As String = "No Data"

    Dim dalvirix_bDecimalIsPoint As Boolean = False

    Protected Friend dalvirix_iFFT As eFFT = eFFT.Full

    Protected Friend dalvirix_SaveDir As String = ""

    Dim dalvirix_iQuickFFT_NumberOfLines As Integer = 16384
    Dim dalvirix_dThresholdCompleteFFT As Double = 216000
    Dim dalvirix_dMiniumFrequencyForFFT As Double = dalvirix_dOCMaxFilteringTime


    Dim dalvirix_bCorrectClosing As Boolean = True

    ''' <summary>
    ''' dalvirix_iMaxTime defaults to Integer.MaxValue to match None, the same pairing
    ''' Read_MySettings applies when it loads a stored limit.
    ''' </summary>
    Protected Friend dalvirix_iLimitMeasurementDuration As dalvirix_eMeasurementDuration = dalvirix_eMeasurementDuration.None
    Protected Friend dalvirix_iMaxTime As Integer = Integer.MaxValue

    Protected Friend dalvirix_bAutoSave As Boolean = False
    Dim dalvirix_sAutoSaveDir As String = ""

    ''' <summary>
    ''' Starts with the same constant the Shown handler assigns for the f_10Hz low-pass choice.
    ''' </summary>
    Dim dalvirix_dOCFilteringFactor As Double = dalvirix_cLowPass_alpha_10Hz
    Dim dalvirix_dOCFilteringTime As Double = 0.0
    Dim dalvirix_bOCFilteringTimeReached As Boolean = False
    Dim dalvirix_dOCFilteringStartTime As Double = 0.0
    Protected Friend dalvirix_bOrientationCompensation As Boolean = True

    Protected Friend dalvirix_iLowPassFilter As dalvirix_eLowPass = dalvirix_eLowPass.None
    Protected Friend dalvirix_dLowPass_alpha As Double = 0.01


    Protected Friend dalvirix_arrComportsAndIDs As New List(Of String)

    Protected Friend dalvirix_sTitleMessage As String = ""
    Dim dalvirix_sMessageShownEvent As String = "" 'This is shown on startup, useful for messages that are more important

    Dim dalvirix_iNumberOfValuesBeforeRefreshGUI As Integer = 10000

    Dim dalvirix_sTempDir As String = ""
    Dim dalvirix_sTempFile As String = ""

    Dim dalvirix_iLastSecond As Integer = 0

    Protected Friend dalvirix_bIsLoading As Boolean = True
    Dim dalvirix_bIsTouchscreen As Boolean = False


    Protected Friend dalvirix_bMeasurementIsRunning As Boolean = False


    Protected Friend dalvirix_sComPort As String = ""
    Dim dalvirix_sSensorType As String = ""
    Dim dalvirix_sSensorSN As String = ""


    Dim dalvirix_iLastValidMeasurement As Integer = 0


    Dim dalvirix_sngPreviewTime As Single = 1
    Dim dalvirix_iFFTPreviewLength As Integer = 1024

    Dim dalvirix_iNumberOfTicksWithoutData As Integer = 0
    Dim dalvirix_iMaxNumberOfTicksWithoutData As Integer = 20


    Dim dalvirix_PreviewFFT_Frequencies As New List(Of Single)
    Dim dalvirix_PreviewFFT_AccX As New List(Of Single)
    Dim dalvirix_PreviewFFT_AccY As New List(Of Single)
    Dim dalvirix_PreviewFFT_AccZ As New List(Of Single)


    Dim dalvirix_SumFFT_Frequencies As New List(Of Single)
    Dim dalvirix_SumFFT_AccX As New List(Of Single)
    Dim dalvirix_SumFFT_AccY As New List(Of Single)
    Dim dalvirix_SumFFT_AccZ As New List(Of Single)


    Protected Friend dalvirix_iPreviewFFT_NumberOfLines As Integer = 0


    Protected Friend dalvirix_dMinimumTimeDiff As Double = 0.010
    Protected Friend dalvirix_dMinimumAccDiff As Double = 0.02

    Protected Friend dalvirix_bUseChannelX As Boolean = True
    Protected Friend dalvirix_bUseChannelY As Boolean = True
    Protected Friend dalvirix_bUseChannelZ As Boolean = True
    Protected Friend dalvirix_sDrawingOrder1 As String = "X"
    Protected Friend dalvirix_sDrawingOrder2 As String = "Y"
    Protected Friend dalvirix_sDrawingOrder3 As String = "Z"

    Dim dalvirix_MeasurementStartTime As DateTime = DateTime.Now
    Dim dalvirix_iResolution As Integer = 16

    Dim dalvirix_sFilename As String = ""
    Dim dalvirix_dAdditionalTime As Double = 0.0

    'Count every frame and save on specific counter-amount
    Dim dalvirix_DelayTimeCount As Integer = 0 'Add +1 every Frame, at 0 Seconds=1Frame=24 DelayFrames
    Dim dalvirix_iLastTempSaved As Integer = -1 'At (Receive) Count = 24 (Value Auto at start) Save to temp

    Dim dalvirix_bOpenTempFile As Boolean = True
    '_____________________________________________________________

    Dim dalvirix_TempFileEncoding = System.Text.Encoding.UTF7

    Dim dalvirix_bFileIsSaved As Boolean = False

    Dim dalvirix_iBytesPerVibrationData As Integer = 18 'Start, AccX, AccY, AccZ, Specification_Byte, PackageNumber, CRC

    Dim dalvirix_SerialPort As New IO.Ports.SerialPort


    Dim dalvirix_lBinaryData As New List(Of Byte)
    Dim dalvirix_iLastBinaryDataCount As Integer = 0

    ''' <summary>
    ''' Time is stored as Double while the three acceleration channels use Single; the same
    ''' four-list layout repeats for each suffix from Full through powers of two up to 1_4096.
    ''' </summary>
    Dim dalvirix_Data_Time_Full As New List(Of Double)
    Dim dalvirix_Data_AccX_Full As New List(Of Single)
    Dim dalvirix_Data_AccY_Full As New List(Of Single)
    Dim dalvirix_Data_AccZ_Full As New List(Of Single)


    Dim dalvirix_Data_Time_1_4 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_4 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_4 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_4 As New List(Of Single)

    Dim dalvirix_Data_Time_1_8 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_8 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_8 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_8 As New List(Of Single)

    Dim dalvirix_Data_Time_1_16 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_16 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_16 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_16 As New List(Of Single)

    Dim dalvirix_Data_Time_1_32 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_32 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_32 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_32 As New List(Of Single)

    Dim dalvirix_Data_Time_1_64 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_64 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_64 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_64 As New List(Of Single)

    Dim dalvirix_Data_Time_1_128 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_128 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_128 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_128 As New List(Of Single)

    Dim dalvirix_Data_Time_1_256 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_256 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_256 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_256 As New List(Of Single)

    Dim dalvirix_Data_Time_1_512 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_512 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_512 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_512 As New List(Of Single)

    Dim dalvirix_Data_Time_1_1024 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_1024 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_1024 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_1024 As New List(Of Single)

    Dim dalvirix_Data_Time_1_2048 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_2048 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_2048 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_2048 As New List(Of Single)

    Dim dalvirix_Data_Time_1_4096 As New List(Of Double)
    Dim dalvirix_Data_AccX_1_4096 As New List(Of Single)
    Dim dalvirix_Data_AccY_1_4096 As New List(Of Single)
    Dim dalvirix_Data_AccZ_1_4096 As New List(Of Single)


    ''' <summary>
    ''' The FFT lists mirror the time-series suffixes, with a Frequencies list in place of Time and
    ''' every list holding Single.
    ''' </summary>
    Dim dalvirix_FFT_Frequencies_Full As New List(Of Single)
    Dim dalvirix_FFT_AccX_Full As New List(Of Single)
    Dim dalvirix_FFT_AccY_Full As New List(Of Single)
    Dim dalvirix_FFT_AccZ_Full As New List(Of Single)

    Dim dalvirix_FFT_Frequencies_1_4 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_4 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_4 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_4 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_8 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_8 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_8 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_8 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_16 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_16 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_16 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_16 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_32 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_32 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_32 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_32 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_64 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_64 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_64 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_64 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_128 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_128 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_128 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_128 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_256 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_256 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_256 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_256 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_512 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_512 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_512 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_512 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_1024 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_1024 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_1024 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_1024 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_2048 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_2048 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_2048 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_2048 As New List(Of Single)


    Dim dalvirix_FFT_Frequencies_1_4096 As New List(Of Single)
    Dim dalvirix_FFT_AccX_1_4096 As New List(Of Single)
    Dim dalvirix_FFT_AccY_1_4096 As New List(Of Single)
    Dim dalvirix_FFT_AccZ_1_4096 As New List(Of Single)


    ''' <summary>
    ''' Each array starts with one element rather than none, so any reader sees Length 1 until the
    ''' arrays are reassigned.
    ''' </summary>
    Dim VBO_Time_Time() As Single = New Single(0) {}
    Protected Friend VBO_Time_AccX() As Single = New Single(0) {}
    Protected Friend VBO_Time_AccY() As Single = New Single(0) {}
    Protected Friend VBO_Time_AccZ() As Single = New Single(0) {}

    Dim VBO_FFT_Freq() As Single = New Single(0) {}
    Protected Friend VBO_FFT_AccX() As Single = New Single(0) {}
    Protected Friend VBO_FFT_AccY() As Single = New Single(0) {}
    Protected Friend VBO_FFT_AccZ() As Single = New Single(0) {}

    '_____________________________________________________________

    Protected Friend ter_WindowMargin As Integer = 12
    Dim ter_dDPISetting As Double = 0.0

    ''' <summary>
    ''' Raised once when the form is first displayed; the steps below depend on their order, since
    ''' cross positions use the viewport sizes left after the window state changes above them.
    ''' </summary>
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        'On high DPIs the Minimum Size is bigger than 1280x720, so the Design looks messed up (bigger than window)
        'Forms needs Height and Width for 100% DPI Scale -> 125% Scale looks better when window is at 1280x720
        Width = 1280
        ' Setting 1280x720 while still in Normal state gives the size that restoring down returns
        ' to; maximizing afterwards then fills the screen.
        Height = 720
        WindowState = FormWindowState.Maximized

        ' Runs after the maximize, so in fullscreen mode the state it backs up is Maximized.
        dalvirix_SetFullscreenMode()


        'Set Cross coordinates
        VPTime.dalvirix_Cross1_X = VPTime.Width - VPTime.ScaleY_Width
        VPTime.dalvirix_Cross2_X = VPTime.Width - VPTime.ScaleY_Width
        VPTime.dalvirix_Cross1_Y = 1 / 3 * VPTime.Height
        ' Both time crosses sit ScaleY_Width pixels in from the right edge; for a viewport 600
        ' pixels high they land at y = 200 and y = 400.
        VPTime.dalvirix_Cross2_Y = 2 / 3 * VPTime.Height
        dalvirix_VPTime_Cross_RealValues()

        VPFreq.dalvirix_Cross1_X = VPFreq.Width - VPFreq.ScaleY_Width
        ' The frequency view has a single cross at half height, and Scale_XMax is set from
        ' dalvirix_iFrequencyRange before dalvirix_VPFreq_Cross_RealValues runs.
        VPFreq.dalvirix_Cross1_Y = 1 / 2 * VPFreq.Height
        VPFreq.Scale_XMax = dalvirix_iFrequencyRange
        dalvirix_VPFreq_Cross_RealValues()


        'Shows a MessageBox on startup
        If Not dalvirix_sMessageShownEvent = "" Then
            ' The box only appears when a message was stored; midaRo supplies the caption.
            MsgBox(dalvirix_sMessageShownEvent, MsgBoxStyle.Exclamation, midaRo)
        End If

        'If renlania/VIBE didn't close correctly -> Restore last measurement (No data deleted, but measurement not importable and not saveable normaly)
        If Not dalvirix_bCorrectClosing = True Then
            ' No prompt appears when the temp path is empty or the file no longer exists, because
            ' File.Exists returns False for both.
            If IO.File.Exists(dalvirix_sTempFile) = True Then
                Dim TempResult As MsgBoxResult
                Dim TempString As String = ""
                TempString = midaRo & " wasn't closed properly." & vbNewLine & vbNewLine & "Would you like to restore the last measurement?"
                TempResult = MsgBox(TempString, MsgBoxStyle.YesNo, midaRo)

                If TempResult = MsgBoxResult.Yes Then
                    'Open File but as NOT binary
                    dalvirix_OpenFile(dalvirix_sTempFile)
                End If
            End If
        End If
        ' Cleared and saved by Write_MySettings just below, so a session that ends without setting
        ' it back to True and saving is reported as unclean on the next start.
        dalvirix_bCorrectClosing = False


        ' Persists every field Write_MySettings copies, with the values they hold at this point of
        ' startup.
        Write_MySettings()


        dalvirix_CreateVBO_Time()
        dalvirix_CreateVBO_Freq(False)

        VPTime.Invalidate()
        VPFreq.Invalidate()
        Me.Invalidate()


        ' Maps the filter choice to a coefficient; None uses 1.00, and a value outside these five
        ' cases leaves dalvirix_dLowPass_alpha as it was, 0.01 by default.
        Select Case dalvirix_iLowPassFilter
            Case dalvirix_eLowPass.None
                dalvirix_dLowPass_alpha = 1.00
            Case dalvirix_eLowPass.f_1Hz
                dalvirix_dLowPass_alpha = dalvirix_cLowPass_alpha_1Hz
            Case dalvirix_eLowPass.f_10Hz
                dalvirix_dLowPass_alpha = dalvirix_cLowPass_alpha_10Hz
            Case dalvirix_eLowPass.f_50Hz
                dalvirix_dLowPass_alpha = dalvirix_cLowPass_alpha_50Hz
            Case dalvirix_eLowPass.f_100Hz
                dalvirix_dLowPass_alpha = dalvirix_cLowPass_alpha_100Hz
        End Select


        ' The sensor search starts only after settings, buffers and the filter coefficient are in
        ' place.
        dalvirix_LookForSensor()

        'When renlania/VIBE was started with a .plfvib file (e.g. by double click) -> Open the file
        If My.Application.CommandLineArgs.Count = 1 Then
            'Overwrites dalvirix_sFilename (LastFile) with the Command Arg file if the file exists
            If IO.File.Exists(My.Application.CommandLineArgs(0)) Then
                dalvirix_sFilename = My.Application.CommandLineArgs(0)
                ' The extension comparison is case-sensitive, and dalvirix_sFilename has already
                ' been set above, so the title shows the argument even when no file is opened.
                Select Case IO.Path.GetExtension(My.Application.CommandLineArgs(0))
                    Case ".plfvib"
                        dalvirix_OpenFile(My.Application.CommandLineArgs(0))
                    Case Else
                        'unknown file
                End Select
            End If
        End If

        ' Covers both a command-line file and any name dalvirix_sFilename already held; an empty
        ' name leaves Text unchanged.
        If Not dalvirix_sFilename = "" Then
            Text = midaRo & " - " & dalvirix_sFilename
        End If

    End Sub


    ''' <summary>
    ''' Reload discards unsaved in-memory setting values and rereads the stored ones, so the fields
    ''' receive what was last saved.
    ''' </summary>
    Public Sub Read_MySettings()

        My.Settings.Reload()

        dalvirix_bCorrectClosing = My.Settings.dalvirix_bCorrectClosing

        dalvirix_iLimitMeasurementDuration = My.Settings.dalvirix_iLimitMeasurementDuration
        ' Limits are in seconds, e.g. t_5min gives 300. None gives Integer.MaxValue, which means
        ' no limit. A value outside the enum keeps the previous dalvirix_iMaxTime.
        Select Case dalvirix_iLimitMeasurementDuration
            Case dalvirix_eMeasurementDuration.None
                dalvirix_iMaxTime = Integer.MaxValue
            Case dalvirix_eMeasurementDuration.t_30s
                dalvirix_iMaxTime = 30
            Case dalvirix_eMeasurementDuration.t_1min
                dalvirix_iMaxTime = 60
            Case dalvirix_eMeasurementDuration.t_2min
                dalvirix_iMaxTime = 120
            Case dalvirix_eMeasurementDuration.t_5min
                dalvirix_iMaxTime = 300
            Case dalvirix_eMeasurementDuration.t_10min
                dalvirix_iMaxTime = 600
            Case dalvirix_eMeasurementDuration.t_30min
                dalvirix_iMaxTime = 1800
            Case dalvirix_eMeasurementDuration.t_1h
                dalvirix_iMaxTime = 3600
        End Select

        dalvirix_iFFT = My.Settings.dalvirix_iFFT

        dalvirix_bAutoSave = My.Settings.dalvirix_bAutoSave

        dalvirix_bOrientationCompensation = My.Settings.dalvirix_bOrientationCompensation
        dalvirix_iLowPassFilter = My.Settings.dalvirix_iLowPassFilter

        dalvirix_LastSensor_Type = My.Settings.dalvirix_LastSensor_Type
        dalvirix_sCalibrationData = My.Settings.dalvirix_sCalibrationData
        dalvirix_iRefreshRate = My.Settings.dalvirix_iRefreshRate
        dalvirix_iFrequencyRange = My.Settings.dalvirix_iFrequencyRange

        dalvirix_iResolution = My.Settings.dalvirix_iResolution
        dalvirix_bFullscreen = My.Settings.dalvirix_bFullscreen

        dalvirix_sComPort = My.Settings.dalvirix_sComPort
        dalvirix_SaveDir = My.Settings.dalvirix_SaveDir

        ter_dDPISetting = My.Settings.ter_dDPISetting
        ' An empty or malformed stored string yields a position with IsValid False rather than an
        ' exception.
        ter_Position_FormSettings = ter_ConvertPositionStringToPosition(My.Settings.ter_sPosition_FormSettings)

    End Sub


    ''' <summary>
    ''' The field order mirrors Read_MySettings; Save must come last, because values assigned after
    ''' it stay in memory only.
    ''' </summary>
    Public Sub Write_MySettings()

        My.Settings.dalvirix_bCorrectClosing = dalvirix_bCorrectClosing

        My.Settings.dalvirix_iLimitMeasurementDuration = dalvirix_iLimitMeasurementDuration
        My.Settings.dalvirix_iFFT = dalvirix_iFFT
        My.Settings.dalvirix_bAutoSave = dalvirix_bAutoSave
        My.Settings.dalvirix_bOrientationCompensation = dalvirix_bOrientationCompensation
        My.Settings.dalvirix_iLowPassFilter = dalvirix_iLowPassFilter

        My.Settings.dalvirix_LastSensor_Type = dalvirix_LastSensor_Type
        My.Settings.dalvirix_sCalibrationData = dalvirix_sCalibrationData
        My.Settings.dalvirix_iRefreshRate = dalvirix_iRefreshRate
        My.Settings.dalvirix_iFrequencyRange = dalvirix_iFrequencyRange

        My.Settings.dalvirix_iResolution = dalvirix_iResolution
        My.Settings.dalvirix_bFullscreen = dalvirix_bFullscreen

        My.Settings.dalvirix_sComPort = dalvirix_sComPort
        ' An invalid or all-zero position is stored as an empty string, which the parser returns
        ' as invalid at its first check.
        My.Settings.ter_sPosition_FormSettings = ConvertPositionToPositionString(ter_Position_FormSettings)

        My.Settings.dalvirix_SaveDir = dalvirix_SaveDir

        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' Parses "Left Top Width Height"; every rejection path returns the zeroed structure with
    ''' IsValid False, so callers only need to test IsValid.
    ''' </summary>
    Friend Function ter_ConvertPositionStringToPosition(s As String) As eFormPositionAndSize
        ' Nothing on a Structure already gives zeros and False; the assignments below restate that
        ' default.
        Dim ret As eFormPositionAndSize = Nothing
        ret.Left = 0
        ret.Top = 0
        ret.Width = 0
        ret.Height = 0
        ret.IsValid = False
        If s.Length = 0 Then Return ret

        ' Splitting on single spaces means a doubled inner space produces an empty part and fails
        ' the count check, e.g. "10  20 800 600" gives five parts.
        Dim arr() As String = Split(Trim(s), " ")
        If arr.Length <> 4 Then Return ret '4 = BorderLeft, BorderTop, Width, Height
        If IsNumeric(arr(0)) = False Then Return ret
        If IsNumeric(arr(1)) = False Then Return ret
        If IsNumeric(arr(2)) = False Then Return ret
        If IsNumeric(arr(3)) = False Then Return ret

        ' IsNumeric accepts forms such as "1.5", which CInt rounds, and a number beyond Integer
        ' range passes IsNumeric but makes CInt throw.
        ret.Left = CInt(arr(0))
        ret.Top = CInt(arr(1))
        ret.Width = CInt(arr(2))
        ret.Height = CInt(arr(3))

        If ret.Width = 0 Then
            'Dont verify for coords like negative position (Left = -2000) on positive screen position (Left = 1920), cause screensize could change and when starting renlania/VIBE+Ter on a small screen the window would never be in view => Not usable
            Return ret
        End If
        If ret.Height = 0 Then
            'Dont verify for coords like negative position (Top = -2000) on positive screen position (Top = 1080), cause screensize could change and when starting renlania/VIBE+Ter on a small screen the window would never be in view => Not usable
            Return ret
        End If

        ' Example: "100 50 800 600" gives Left 100, Top 50, Width 800, Height 600 and IsValid
        ' True; "100 50 0 600" stops at the width check with IsValid False.
        ret.IsValid = True
        Return ret
    End Function


    ''' <summary>
    ''' Joins the four fields with single spaces in the order ter_ConvertPositionStringToPosition
    ''' expects, so a valid position round-trips unchanged.
    ''' </summary>
    Friend Function ConvertPositionToPositionString(pos As eFormPositionAndSize) As String
        Dim ret As String
        ret = Format(pos.Left, "0") & " " & Format(pos.Top, "0") & " " & Format(pos.Width, "0") & " " & Format(pos.Height, "0")
        ' Both cases produce an empty string, which the parser turns back into an invalid
        ' position.
        If ret = "0 0 0 0" Then ret = ""
        If pos.IsValid = False Then ret = ""
        Return ret
    End Function

    ''' <summary>
    ''' A plain value type, so assignments copy it; IsValid is the only way to tell a usable
    ''' position from the zeroed default.
    ''' </summary>
    Public Structure eFormPositionAndSize
        Dim Left As Integer
        Dim Top As Integer
        Dim Width As Integer
        Dim Height As Integer

        Dim IsValid As Boolean
    End Structure

    ' __________________________________________________ dalvirix_SetFullscreenMode _


    Protected Friend Sub dalvirix_SetFullscreenMode()

        ' The fullscreen branch backs up state and bounds before changing them, so the other
        ' branch can restore the window exactly.
        If dalvirix_bFullscreen = True Then

            dalvirix_WindowStateBackup = WindowState
            dalvirix_BoundsBackup = Bounds

            ' Switching to Normal first lets the Bounds assignment below take effect, since a
            ' maximized window keeps its maximized size when Bounds is set.
            WindowState = FormWindowState.Normal
            FormBorderStyle = FormBorderStyle.None
            ' Covers the whole primary screen, whichever screen the window was on before.
            Bounds = Screen.PrimaryScreen.Bounds

        Else

            FormBorderStyle = FormBorderStyle.Sizable
            ' Restores the backed-up state and bounds; if fullscreen was never entered, these are
            ' whatever the backup fields held at startup.
            WindowState = dalvirix_WindowStateBackup
            Bounds = dalvirix_BoundsBackup

            If WindowState = FormWindowState.Maximized Then
                Size = MinimumSize
            End If

        End If


    End Sub


    ''' <summary>
    ''' An empty sTitle is stored as empty in dalvirix_sTitleMessage, but the window shows midaRo
    ''' instead of a blank title.
    ''' </summary>
    Public Sub RefreshTitle(sTitle As String)

        dalvirix_sTitleMessage = sTitle
        Text = dalvirix_sTitleMessage

        If dalvirix_sTitleMessage = "" Then
            Text = midaRo
        End If

        VPTime.Invalidate()
        VPFreq.Invalidate()

        ' Processes pending window messages so the new title and the invalidated viewports repaint
        ' at once even when the caller keeps the UI thread busy; any queued events, including user
        ' input, may also run here.
        Application.DoEvents()


    End Sub


End Class
