' Partial designer half of the main form: it holds the form's disposal logic and its shared state,
' namely the saved window bounds and screenshot, icon size limits, per-axis filter values, FFT
' preview buffers, a binary writer, and Win32 declarations for the screensaver timeout, thread
' execution state and system metrics.
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form dispose even if releasing the designer components
        ' throws.
        Try
            ' Designer components are released only on explicit disposal (disposing True), not on
            ' the finalizer path.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

#Region "Basic Form1 Entries"
    Protected Friend ter_Position_FormSettings As eFormPositionAndSize

    Private dalvirix_BoundsBackup As System.Drawing.Rectangle

    ''' <summary>
    ''' Icon sizes are bounded between these constants, and the Form1 minimum of 16 lies below the
    ''' general minimum of 24.
    ''' </summary>
    Protected Friend Const ter_iMinimumIconSize As Integer = 24
    Protected Friend Const ter_iMinimumIconSize_Form1 As Integer = 16
    Protected Friend Const ter_iMaximumIconSize As Integer = 128

    Private dalvirix_ScreenshotBitmap As System.Drawing.Bitmap

#End Region

#Region "Operations"

    Protected Friend Const dalvirix_dOCMaxFilteringTime As Double = 0.1

    Protected Friend dalvirix_dOCrollingX As Double
    Protected Friend dalvirix_dOCrollingY As Double
    Protected Friend dalvirix_dOCrollingZ As Double

    ''' <summary>
    ''' The coefficients rise with the labelled frequency, from 0.005 at 1 Hz to 0.7 at 100 Hz.
    ''' </summary>
    Protected Friend Const dalvirix_cLowPass_alpha_1Hz As Double = 0.005
    Protected Friend Const dalvirix_cLowPass_alpha_10Hz As Double = 0.05
    Protected Friend Const dalvirix_cLowPass_alpha_50Hz As Double = 0.4
    Protected Friend Const dalvirix_cLowPass_alpha_100Hz As Double = 0.7


#End Region

#Region "ValueFiles"
    Private dalvirix_TempWriter As System.IO.BinaryWriter

#End Region

#Region "Arduino"

    Private dalvirix_PreviewFFT_realFft As Extreme.Mathematics.SignalProcessing.Fft
    Private dalvirix_PreviewFFT_rx As Extreme.Mathematics.LinearAlgebra.DenseVector
    Private dalvirix_PreviewFFT_ry As Extreme.Mathematics.LinearAlgebra.DenseVector
    Private dalvirix_PreviewFFT_rz As Extreme.Mathematics.LinearAlgebra.DenseVector

    '- Memory
    Protected Friend dalvirix_bTempUseX As Boolean
    Protected Friend dalvirix_bTempUseY As Boolean
    Protected Friend dalvirix_bTempUseZ As Boolean




#End Region

#Region "ScreenSaver"
    ''' <summary>
    ''' Action code for SystemParametersInfo that sets the screensaver timeout.
    ''' </summary>
    Const SPI_SETSCREENSAVETIMEOUT As Integer = 15
#Region " DLL Library "
    Private Declare Auto Function SystemParametersInfo Lib "user32" Alias "SystemParametersInfo" (ByVal uAction As Int32, ByVal uParam As Int32, ByVal lpvParam As String, ByVal fuWinIni As Int32) As Int32

    ''' <summary>
    ''' SetLastError True lets Marshal.GetLastWin32Error report the error code after a failed call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetThreadExecutionState(
                esFlags As EXECUTION_STATE
            ) As EXECUTION_STATE
    End Function
#End Region
#End Region

    ''' <summary>
    ''' Shared and public, so it can be called without a form instance.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetSystemMetrics")>
    Public Shared Function GetSystemMetrics(ByVal nIndex As Integer) As Integer
    End Function

End Class
