' Stand-in for the PL-16-1000 acceleration sensor, a device this machine lacks. It speaks the
' device's serial protocol on a pty that it links as COMn in the working folder:
' "?" is answered in one write with the ID and the calibration (offsets and gains, or the 12
' values of a matrix); a range digit, 1 to 4 for 2, 4, 8 or 16 g, starts 1000 frames of 18 bytes
' a second in real time; "0" stops them. Each axis carries a sine whose frequency (Hz) and
' amplitude (g) come from the command line, one pair for all axes or one pair for each:
'   mono Sensor.exe COM3 50 1 [fY aY fZ aZ] [--calibration "oX oY oZ gX gY gZ"]
Imports System.Runtime.InteropServices
Imports System.Threading

Module Sensor
    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100

    <DllImport("libc", SetLastError:=True)>
    Private Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc")>
    Private Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")>
    Private Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")>
    Private Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc")>
    Private Function tcgetattr(fd As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc")>
    Private Sub cfmakeraw(termios As Byte())
    End Sub
    <DllImport("libc")>
    Private Function tcsetattr(fd As Integer, action As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function read(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)>
    Private Function write(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")>
    Private Function symlink(target As String, link As String) As Integer
    End Function
    <DllImport("libc")>
    Private Function unlink(path As String) As Integer
    End Function

    Private master As Integer
    Private ReadOnly frequencies(2), amplitudes(2) As Double
    Private calibration As String = "0 0 0 1 1 1"
    Private ReadOnly gate As New Object
    Private streaming As Boolean
    Private fullScale As Double
    Private streamStart As TimeSpan
    Private framesSent As Long
    Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()

    Function Main(args As String()) As Integer
        Dim pairs As New List(Of Double)
        For i As Integer = 1 To args.Length - 1
            If args(i) = "--calibration" Then
                calibration = args(i + 1)
                Exit For
            End If
            pairs.Add(Double.Parse(args(i), Globalization.CultureInfo.InvariantCulture))
        Next
        For axis As Integer = 0 To 2
            Dim pair As Integer = Math.Min(axis, pairs.Count \ 2 - 1)
            frequencies(axis) = pairs(2 * pair)
            amplitudes(axis) = pairs(2 * pair + 1)
        Next

        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Console.Error.WriteLine("No pty: error " & Marshal.GetLastWin32Error())
            Return 1
        End If
        Dim termios(255) As Byte
        tcgetattr(master, termios)
        cfmakeraw(termios)
        tcsetattr(master, 0, termios)
        ' The link appears only once the sensor listens.
        Dim listener As New Thread(AddressOf Listen) With {.IsBackground = True}
        listener.Start()
        unlink(args(0))
        symlink(Marshal.PtrToStringAnsi(ptsname(master)), args(0))
        Do
            Stream()
            Thread.Sleep(2)
        Loop
    End Function

    ''' <summary>
    ''' Takes the host's commands. While no program has the port open, a read fails at once.
    ''' </summary>
    Private Sub Listen()
        Dim buffer(255) As Byte
        Do
            Dim count As Integer = read(master, buffer, New IntPtr(buffer.Length)).ToInt32()
            If count <= 0 Then
                SyncLock gate
                    streaming = False
                End SyncLock
                Thread.Sleep(5)
            End If
            For i As Integer = 0 To count - 1
                Select Case ChrW(buffer(i))
                    Case "?"c
                        Send(Text.Encoding.ASCII.GetBytes("PL16100_0001 " & calibration))
                    Case "0"c
                        SyncLock gate
                            streaming = False
                        End SyncLock
                    Case "1"c, "2"c, "3"c, "4"c
                        SyncLock gate
                            fullScale = 2 ^ (buffer(i) - AscW("0"c))
                            streamStart = clock.Elapsed
                            framesSent = 0
                            streaming = True
                        End SyncLock
                End Select
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Sends the frames that are due since the stream started, one a millisecond.
    ''' </summary>
    Private Sub Stream()
        Dim frames As New List(Of Byte)
        SyncLock gate
            If Not streaming Then Return
            Dim due As Long = CLng(Math.Floor((clock.Elapsed - streamStart).TotalMilliseconds))
            Do While framesSent < due
                frames.AddRange(Frame(framesSent))
                framesSent += 1
            Loop
        End SyncLock
        If frames.Count > 0 Then Send(frames.ToArray())
    End Sub

    ''' <summary>
    ''' FF FE FD FC, the microsecond counter (32 bits), X, Y and Z (16 bits, offset by 32768, full
    ''' scale at the range), FC FD FE FF; all big-endian.
    ''' </summary>
    Private Function Frame(index As Long) As Byte()
        Dim bytes As New List(Of Byte) From {&HFF, &HFE, &HFD, &HFC}
        Dim microseconds As UInteger = CUInt((index * 1000) Mod 4294967296L)
        bytes.AddRange({CByte(microseconds >> 24), CByte((microseconds >> 16) And &HFF), CByte((microseconds >> 8) And &HFF), CByte(microseconds And &HFF)})
        For axis As Integer = 0 To 2
            Dim g As Double = amplitudes(axis) * Math.Sin(2 * Math.PI * frequencies(axis) * index / 1000)
            Dim raw As Integer = CInt(Math.Max(0, Math.Min(65535, 32768 + g / fullScale * 32768)))
            bytes.AddRange({CByte(raw >> 8), CByte(raw And &HFF)})
        Next
        bytes.AddRange({&HFC, &HFD, &HFE, &HFF})
        Return bytes.ToArray()
    End Function

    Private Sub Send(bytes As Byte())
        write(master, bytes, New IntPtr(bytes.Length))
    End Sub
End Module
