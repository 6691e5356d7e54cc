' Stand-in for the T-series antenna analyser (T100/T101/T200), a USB serial device:
' it "plugs in" as a pseudo-terminal behind a symlink such as /dev/ttyUSB0, registers the
' port name in the registry like the USB driver does, and answers the analyser's protocol.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32
Imports Mono.Unix
Imports Mono.Unix.Native

Module Analyser
    Const RegPath As String = "SYSTEM\CurrentControlSet\Enum\USB\VID_10C4&PID_EA60\0001\Device Parameters"
    Const O_RDWR As Integer = 2
    Const O_NOCTTY As Integer = &H100
    Const TCSANOW As Integer = 0

    <DllImport("libc", SetLastError:=True)> Private Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True, EntryPoint:="open")> Private Function open_(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True, EntryPoint:="close")> Private Function close_(fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True, EntryPoint:="read")> Private Function read_(fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True, EntryPoint:="write")> Private Function write_(fd As Integer, buf As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)> Private Function tcgetattr(fd As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Function tcsetattr(fd As Integer, actions As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Sub cfmakeraw(termios As Byte())
    End Sub

    ' The antenna and the device's settings, from the command line.
    Dim Model As String = "T100"
    Dim F0 As Double = 145000, R As Double = 40, Q As Double = 10
    Dim PortPath As String = "/dev/ttyUSB0"
    ReadOnly Files As New Dictionary(Of Integer, Integer())   ' N -> {startKHz, stopKHz, points}
    Dim BadFile As Integer = -1

    Dim master As Integer = -1, slave As Integer = -1

    ' Command state: the pending command ("m" or "F"), its digits, and the sweep.
    Dim pending As String = ""
    ReadOnly digits As New StringBuilder()
    ReadOnly sweep As New List(Of Integer)
    Dim sweepStart, sweepStop, sweepStep, k As Integer
    Dim haveSweep As Boolean

    Function Main(args As String()) As Integer
        Try
            ParseArgs(args)
        Catch ex As Exception
            Console.Error.WriteLine("Analyser: " & ex.Message)
            Console.Error.WriteLine("usage: Analyser [--model T100|T101|T200] [--resonance KHZ] [--r OHMS] [--q Q] " &
                                    "[--file N:STARTKHZ:STOPKHZ:POINTS]... [--bad-file N] [--port PATH]")
            Return 2
        End Try

        Dim signals = {New UnixSignal(Signum.SIGTERM), New UnixSignal(Signum.SIGINT)}
        Dim slaveName = PlugIn()
        Console.WriteLine($"{Model} plugged in at {PortPath} ({slaveName})")

        Dim reader As New Thread(AddressOf Serve) With {.IsBackground = True}
        reader.Start()
        UnixSignal.WaitAny(signals)
        Unplug()
        Console.WriteLine("unplugged")
        Environment.Exit(0)
        Return 0
    End Function

    Sub ParseArgs(args As String())
        Dim i = 0
        While i < args.Length
            Dim opt = args(i)
            If i + 1 >= args.Length Then Throw New ArgumentException("missing value after " & opt)
            Dim v = args(i + 1)
            Select Case opt
                Case "--model"
                    If v <> "T100" AndAlso v <> "T101" AndAlso v <> "T200" Then Throw New ArgumentException("unknown model " & v)
                    Model = v
                Case "--resonance" : F0 = Double.Parse(v, CultureInfo.InvariantCulture)
                Case "--r" : R = Double.Parse(v, CultureInfo.InvariantCulture)
                Case "--q" : Q = Double.Parse(v, CultureInfo.InvariantCulture)
                Case "--port" : PortPath = v
                Case "--bad-file" : BadFile = Integer.Parse(v, CultureInfo.InvariantCulture)
                Case "--file"
                    Dim p = v.Split(":"c)
                    If p.Length <> 4 Then Throw New ArgumentException("--file wants N:STARTKHZ:STOPKHZ:POINTS")
                    Dim n = Integer.Parse(p(0), CultureInfo.InvariantCulture)
                    If n < 1 OrElse n > 32 Then Throw New ArgumentException("file number must be 1..32")
                    Dim spec = {Integer.Parse(p(1), CultureInfo.InvariantCulture), Integer.Parse(p(2), CultureInfo.InvariantCulture),
                                Integer.Parse(p(3), CultureInfo.InvariantCulture)}
                    If spec(2) < 1 OrElse spec(0) <= 0 OrElse spec(1) < spec(0) Then Throw New ArgumentException("bad --file " & v)
                    Files(n) = spec
                Case Else
                    Throw New ArgumentException("unknown option " & opt)
            End Select
            i += 2
        End While
    End Sub

    ' Create the pseudo-terminal, the symlink and the registry entry; returns the slave's name.
    Function PlugIn() As String
        master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Throw New InvalidOperationException("cannot create a pseudo-terminal, errno " & Marshal.GetLastWin32Error())
        End If
        Dim slaveName = Marshal.PtrToStringAnsi(ptsname(master))
        ' Keep our own descriptor on the slave so the master never sees a hang-up.
        slave = open_(slaveName, O_RDWR Or O_NOCTTY)
        If slave < 0 Then Throw New InvalidOperationException("cannot open " & slaveName)
        Dim tio(63) As Byte
        If tcgetattr(slave, tio) = 0 Then
            cfmakeraw(tio)
            tcsetattr(slave, TCSANOW, tio)
        End If

        Dim link As New UnixSymbolicLinkInfo(PortPath)
        If link.Exists Then
            If Not link.IsSymbolicLink Then Throw New InvalidOperationException(PortPath & " exists and is not a symlink")
            link.Delete()
        End If
        link.CreateSymbolicLinkTo(slaveName)

        Using key = Registry.LocalMachine.CreateSubKey(RegPath)
            key.SetValue("PortName", PortPath)
            key.Flush()
        End Using
        Return slaveName
    End Function

    Sub Unplug()
        Try
            Dim link As New UnixSymbolicLinkInfo(PortPath)
            If link.Exists AndAlso link.IsSymbolicLink Then link.Delete()
        Catch ex As Exception
            Console.Error.WriteLine("Analyser: " & ex.Message)
        End Try
        ' The whole key goes: Mono never rereads a key that a process has once found empty.
        Registry.LocalMachine.DeleteSubKeyTree(RegPath, False)
        close_(master)
        close_(slave)
    End Sub

    ' Read the host's bytes from the master side and answer them.
    Sub Serve()
        Dim buf(255) As Byte
        Do
            Dim n = read_(master, buf, New IntPtr(buf.Length)).ToInt32()
            If n <= 0 Then
                Thread.Sleep(50)   ' e.g. EIO while no one but us holds the slave
                Continue Do
            End If
            For i = 0 To n - 1
                Handle(ChrW(buf(i)))
            Next
        Loop
    End Sub

    Sub Send(text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        Dim done = 0
        While done < bytes.Length
            Dim part = bytes.Skip(done).ToArray()
            Dim n = write_(master, part, New IntPtr(part.Length)).ToInt32()
            If n <= 0 Then Return
            done += n
        End While
    End Sub

    Sub Handle(c As Char)
        If pending <> "" AndAlso Char.IsDigit(c) Then
            digits.Append(c)
            If pending = "m" AndAlso digits.Length = 6 Then
                Dim v = Integer.Parse(digits.ToString(), CultureInfo.InvariantCulture)
                digits.Clear()
                Send(v.ToString(CultureInfo.InvariantCulture) & vbLf)
                sweep.Add(v)
                If sweep.Count = 3 Then
                    sweepStart = sweep(0) : sweepStop = sweep(1) : sweepStep = sweep(2)
                    k = 0 : haveSweep = True : pending = ""
                End If
            ElseIf pending = "F" AndAlso digits.Length = 2 Then
                Dim fileNo = digits.ToString()
                digits.Clear() : pending = ""
                SendFile(fileNo)
            End If
            Return
        End If
        pending = "" : digits.Clear()   ' a non-digit ends any unfinished command
        Select Case c
            Case "V"c : Send(Model & vbLf)
            Case "D"c : sweep.Clear()
            Case "m"c : pending = "m" : sweep.Clear()
            Case "F"c : If Model = "T200" Then pending = "F"
            Case "n"c
                If haveSweep Then
                    Dim f = Math.Min(sweepStart + CLng(k) * sweepStep, CLng(sweepStop))
                    k += 1
                    Send(Reflection(f, ",") & vbLf)
                End If
        End Select
    End Sub

    ' Reflection coefficient of the series-RLC antenna against 50 ohm at f kHz, as "MAG<sep>PHASE".
    Function Reflection(fKHz As Double, sep As String) As String
        Dim x = R * Q * (fKHz / F0 - F0 / fKHz)
        Dim mag = Math.Sqrt(((R - 50) ^ 2 + x ^ 2) / ((R + 50) ^ 2 + x ^ 2))
        Dim phase = (Math.Atan2(x, R - 50) - Math.Atan2(x, R + 50)) * 180 / Math.PI
        If phase > 180 Then phase -= 360
        If phase <= -180 Then phase += 360
        Return mag.ToString("0.000000", CultureInfo.InvariantCulture) & sep & phase.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ' T200 memory file N: its header and the rows of the same antenna over the file's span.
    Sub SendFile(fileNo As String)
        Dim n = Integer.Parse(fileNo, CultureInfo.InvariantCulture)
        If n <> BadFile AndAlso Not Files.ContainsKey(n) Then
            Send("No Data!" & vbLf)
            Return
        End If
        Dim text As New StringBuilder()
        text.Append("F" & fileNo & vbLf & "T200 Data" & vbLf)
        If n = BadFile Then
            text.Append("Data Error!" & vbLf)
        Else
            Dim spec = Files(n)
            Dim points = spec(2)
            Dim stepKHz = If(points > 1, CLng(Math.Round((spec(1) - spec(0)) / (points - 1))), 0L)
            text.Append($"Start,{spec(0) * 1000L}" & vbLf & $"Stop,{spec(1) * 1000L}" & vbLf &
                        $"Step,{stepKHz * 1000L}" & vbLf & $"Points,{points}" & vbLf)
            For i = 1 To points
                Dim f = If(i = points, CLng(spec(1)), spec(0) + (i - 1) * stepKHz)
                text.Append($"{i} {f * 1000L} {Reflection(f, " ")}" & vbLf)
            Next
        End If
        Send(text.ToString())
    End Sub
End Module
