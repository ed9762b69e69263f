Imports System.Reflection
Imports System.Threading

''' <summary>
''' The program's main window, started once as the program starts it (its default instance), on a
''' thread that runs its message loop. Tests act on it through Run, on that thread.
''' </summary>
Public Module Ui
    Public Form As midaRo.Form1

    Public Sub Start()
        If Form IsNot Nothing Then Return
        Dim shown As New ManualResetEvent(False)
        Dim uiThread As New Thread(Sub()
                                       Form = midaRo.My.MyProject.Forms.Form1
                                       AddHandler Form.Shown, Sub() shown.Set()
                                       Application.Run(Form)
                                   End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        shown.WaitOne()
    End Sub

    Public Sub Run(action As Action)
        Form.Invoke(action)
    End Sub

    Public Function Run(Of T)(action As Func(Of T)) As T
        Return CType(Form.Invoke(action), T)
    End Function

    ''' <summary>
    ''' Reads one of Form1's own fields.
    ''' </summary>
    Public Function Field(Of T)(name As String) As T
        Return CType(GetType(midaRo.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(Form), T)
    End Function

    ''' <summary>
    ''' Starts an action that shows a message box, answers the box and returns its text.
    ''' </summary>
    Public Function Answer(action As Action, result As DialogResult) As String
        Form.BeginInvoke(action)
        Dim box As Windows.Forms.Form = Nothing
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do While box Is Nothing AndAlso Date.Now < deadline
            Thread.Sleep(50)
            box = Run(Function() Application.OpenForms.Cast(Of Windows.Forms.Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm"))
        Loop
        Assert.NotNull(box)
        Dim text As String = Run(Function() CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
        Run(Sub() box.DialogResult = result)
        Return text
    End Function

    ''' <summary>
    ''' Writes a measurement as the program's files hold it: a sine of the given frequency on each
    ''' channel present, sampled at 1000 Hz.
    ''' </summary>
    Public Sub WriteMeasurement(path As String, frequency As Double, samples As Integer, Optional headerEncoding As Text.Encoding = Nothing, Optional channelZ As Boolean = True)
        Using writer As New BinaryWriter(File.Create(path), If(headerEncoding, Text.Encoding.Unicode))
            writer.Write("renlania GmbH plfvib V2015")
            writer.Write(True)
            writer.Write(True)
            writer.Write(channelZ)
            writer.Write(4)
            For Each part As Integer In {2026, 12, 15, 10, 30, 0}
                writer.Write(part)
            Next
            For i As Integer = 0 To samples - 1
                Dim t As Double = i / 1000
                writer.Write(t)
                writer.Write(CSng(Math.Sin(2 * Math.PI * frequency * t)))
                writer.Write(CSng(0.5 * Math.Sin(2 * Math.PI * frequency * t)))
                If channelZ Then writer.Write(0.0F)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The frequency at which the spectrum of channel X peaks.
    ''' </summary>
    Public Function PeakFrequency() As Double
        Dim amplitudes As List(Of Single) = Field(Of List(Of Single))("dalvirix_FFT_AccX_Full")
        Return Field(Of List(Of Single))("dalvirix_FFT_Frequencies_Full")(amplitudes.IndexOf(amplitudes.Max()))
    End Function
End Module
