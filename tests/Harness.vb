''' <summary>
''' Starts FAMC01 and controller stand-ins the way their users do (mono, the ini beside the exe)
''' and drives FAMC01 through SMPMemMap. Each test gets a fresh map and ends what it started.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Const Ctrl As Integer = 1312
    Public Const Axis As Integer = 96
    Public Const CmdArea As Integer = 8 * Ctrl
    Public ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
    Public Map As New Class_ShareMemory("SMPMemMap", 9 * Ctrl + 2048)
    Private Started As New List(Of Runner)

    Sub New()
        IO.File.Delete("/dev/shm/SMPMemMap")
        Map._CreateMem()
    End Sub

    ''' <summary>
    ''' A program under mono whose output lines are kept.
    ''' </summary>
    Public Class Runner
        Public P As New Process
        Public Lines As New List(Of String)

        Sub New(ByVal exe As String, ByVal args As String)
            P.StartInfo = New ProcessStartInfo("mono", """" & exe & """ " & args)
            P.StartInfo.UseShellExecute = False
            P.StartInfo.RedirectStandardOutput = True
            P.StartInfo.EnvironmentVariables("MONO_IOMAP") = "all"
            AddHandler P.OutputDataReceived, Sub(s, e)
                                                 SyncLock Lines
                                                     If e.Data IsNot Nothing Then Lines.Add(e.Data)
                                                 End SyncLock
                                             End Sub
            P.Start()
            P.BeginOutputReadLine()
        End Sub

        Public Function Saw(ByVal line As String) As Boolean
            SyncLock Lines
                Return Lines.Exists(Function(l) l.StartsWith(line))
            End SyncLock
        End Function

        Public Sub Kill()
            If Not P.HasExited Then P.Kill()
            P.WaitForExit()
        End Sub
    End Class

    ''' <summary>
    ''' A misbehaving controller on port 8888 of ip: it answers each read with Reply (nothing while
    ''' Reply is Nothing) and keeps what it received as hex.
    ''' </summary>
    Public Class Peer
        Public Reply() As Byte
        Public Received As String = ""
        Private Listener As TcpListener

        Sub New(ByVal ip As String, ByVal answer() As Byte)
            Reply = answer
            Listener = New TcpListener(IPAddress.Parse(ip), 8888)
            Listener.Start()
            Dim t As New Threading.Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start()
        End Sub

        Private Sub Serve()
            Dim b(4095) As Byte
            Dim n As Integer
            Try
                Dim s As Socket = Listener.AcceptSocket()
                s.Blocking = True
                Do
                    n = s.Receive(b)
                    If n = 0 Then Exit Do
                    Received &= H(b.Take(n).ToArray())
                    If Reply IsNot Nothing Then s.Send(Reply)
                Loop
            Catch ex As SocketException
            End Try
        End Sub

        ''' <summary>
        ''' How often the frame (hex without its checksum) was received.
        ''' </summary>
        Public Function Count(ByVal hex As String) As Integer
            Return Text.RegularExpressions.Regex.Matches(Received, "-" & Frame(hex) & "(?=-|$)").Count
        End Function

        Public Sub [Stop]()
            Listener.Stop()
        End Sub
    End Class

    Public Function Stub(ByVal ip As String) As Runner
        Dim r As New Runner(Dir & "ControllerStub.exe", ip)
        Started.Add(r)
        Assert.True(WaitUntil(Function() r.Saw("listening"), 10))
        Return r
    End Function

    ''' <summary>
    ''' Writes the ini beside the exe and starts FAMC01 until it prints Ini time.
    ''' </summary>
    Public Function Famc(ByVal ini As String) As Runner
        IO.File.WriteAllText(Dir & "FAMC01_Config.ini", ini)
        Dim r As New Runner(Dir & "FAMC01.exe", "")
        Started.Add(r)
        Assert.True(WaitUntil(Function() r.Saw("Ini time"), 20))
        Return r
    End Function

    Public Shared Function WaitUntil(ByVal cond As Func(Of Boolean), ByVal seconds As Double) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do Until cond()
            If sw.Elapsed.TotalSeconds > seconds Then Return False
            Threading.Thread.Sleep(5)
        Loop
        Return True
    End Function

    Public Sub Put(ByVal offset As Integer, ByVal ParamArray b() As Byte)
        Map._Write(b, offset, b.Length)
    End Sub

    Public Sub Fill(ByVal offset As Integer, ByVal len As Integer)
        Put(offset, Enumerable.Repeat(CByte(238), len).ToArray())
    End Sub

    Public Sub PutInt(ByVal offset As Integer, ByVal value As Integer)
        Put(offset, BitConverter.GetBytes(value))
    End Sub

    Public Function [Get](ByVal offset As Integer, ByVal len As Integer) As Byte()
        Dim b(len - 1) As Byte
        Map._Read(b, offset, len)
        Return b
    End Function

    ''' <summary>
    ''' Writes a command (4 bytes at cmd, then 255,255 after it) and returns its answer.
    ''' </summary>
    Public Function Command(ByVal cmd As Integer, ByVal b0 As Byte, ByVal code As Byte, ByVal arg As Byte, ByVal b3 As Byte) As Byte()
        Put(cmd, b0, code, arg, b3)
        Put(cmd + 4, 255, 255)
        Return Answer(cmd)
    End Function

    ''' <summary>
    ''' FAMC01 writes the answer over the flag and then clears the command, so a cleared command
    ''' has its whole answer in place.
    ''' </summary>
    Public Function Answer(ByVal cmd As Integer) As Byte()
        Assert.True(WaitUntil(Function() Me.Get(cmd, 4).All(Function(b) b = 0), 20), "no answer")
        Return Me.Get(cmd + 4, 2)
    End Function

    Public Function Sys(ByVal dev As Integer, ByVal code As Byte, Optional ByVal arg As Byte = 0) As Byte()
        Return Command(dev * Ctrl + 388, 1, code, arg, 0)
    End Function

    Public Function AxisCmd(ByVal dev As Integer, ByVal ax As Integer, ByVal code As Byte, ByVal arg As Byte, ByVal target As Byte) As Byte()
        Return Command(dev * Ctrl + ax * Axis + 90, 2, code, arg, target)
    End Function

    ''' <summary>
    ''' The frame as the stand-in prints it: "-"-joined hex bytes and the additive checksum.
    ''' </summary>
    Public Shared Function Frame(ByVal hex As String) As String
        Dim sum As Integer = 0
        For Each s As String In hex.Split("-"c)
            sum += Convert.ToInt32(s, 16)
        Next
        Return hex & "-" & (sum And &HFF).ToString("x2")
    End Function

    ''' <summary>
    ''' Bytes, or a value's bytes low byte first, as "-"-prefixed hex (4 bytes, or 2 for a UShort).
    ''' </summary>
    Public Shared Function H(ByVal value As Object) As String
        If Not TypeOf value Is Byte() Then value = BitConverter.GetBytes(value)
        Return "-" & BitConverter.ToString(value).ToLower()
    End Function

    Public Sub Sent(ByVal r As Runner, ByVal hex As String)
        Assert.True(WaitUntil(Function() r.Saw(Frame(hex)), 5), "not sent: " & hex)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each r As Runner In Started
            r.Kill()
        Next
    End Sub
End Class
