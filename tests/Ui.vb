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
        ' The window's thread ends before the runner does: Mono's shutdown can hang on a thread that paints.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub()
                                                            Form.BeginInvoke(New Action(AddressOf Form.Dispose))
                                                            uiThread.Join(10000)
                                                        End Sub
    End Sub

    Public Sub Run(action As Action)
        Run(Function()
                action()
                Return True
            End Function)
    End Sub

    ''' <summary>
    ''' A box that nobody answers fails the test instead of holding it up.
    ''' </summary>
    Public Function Run(Of T)(action As Func(Of T)) As T
        Dim result As IAsyncResult = Form.BeginInvoke(action)
        If Not result.AsyncWaitHandle.WaitOne(60000) Then Throw New TimeoutException("The window did not answer.")
        Return CType(Form.EndInvoke(result), T)
    End Function

    ''' <summary>
    ''' Reads or sets one of Form1's own fields.
    ''' </summary>
    Public Function Field(Of T)(name As String) As T
        Return CType(GetType(midaRo.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(Form), T)
    End Function

    Public Sub SetField(name As String, value As Object)
        GetType(midaRo.Form1).GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).SetValue(Form, value)
    End Sub

    ''' <summary>
    ''' Calls the handler that Form1 joins to an event, on the calling thread.
    ''' </summary>
    Public Sub Handle(name As String, ParamArray arguments As Object())
        GetType(midaRo.Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form, arguments)
    End Sub

    ''' <summary>
    ''' Runs an action that shows a message box, answers the box and returns its text.
    ''' </summary>
    Public Function Answer(action As Action, result As DialogResult) As String
        Dim pending As IAsyncResult = Form.BeginInvoke(action)
        Dim box As Windows.Forms.Form = Nothing
        Dim deadline As Date = Date.Now.AddSeconds(30)
        Do While box Is Nothing AndAlso Date.Now < deadline
            Thread.Sleep(50)
            box = Run(Function() Application.OpenForms.Cast(Of Windows.Forms.Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm"))
        Loop
        Assert.NotNull(box)
        Dim text As String = Run(Function() CStr(box.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box)))
        Run(Sub() box.DialogResult = result)
        pending.AsyncWaitHandle.WaitOne(60000)
        Return text
    End Function

    ''' <summary>
    ''' Starts the sensor stand-in on a pty linked as the port in the working folder.
    ''' </summary>
    Public Function StartSensor(port As String, arguments As String) As Process
        File.Delete(port)
        Dim sensor As Process = Process.Start(New ProcessStartInfo("mono", "Sensor.exe " & port & " " & arguments) With {.UseShellExecute = False})
        Do Until File.Exists(port)
            Thread.Sleep(50)
        Loop
        Return sensor
    End Function

    Public Sub StopSensor(sensor As Process, port As String)
        sensor.Kill()
        sensor.WaitForExit()
        File.Delete(port)
    End Sub

    ''' <summary>
    ''' Writes a measurement as the program's files hold it: a sine of the given frequency on X (1 g)
    ''' and Y (0.5 g), zero on Z, sampled at 1000 Hz.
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
