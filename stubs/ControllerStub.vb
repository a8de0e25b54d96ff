''' <summary>
''' Stand-in for a motion-controller board (a device, not rebuilt here), so that FAMC01 can run
''' without one. It listens on port 8888 of the address given on its command line, prints each
''' frame it receives as hex bytes joined by "-", and answers 0,0, the data of the five read
''' commands and a checksum. The data is what the board was last sent, else zero.
''' </summary>
Module ControllerStub
    Dim CMDPos(3) As Int32
    Dim Enc(3) As Int32
    Dim SV(3) As UInt32
    Dim HWVer(15) As Byte
    Dim Mac(5) As Byte

    Sub Main(ByVal args() As String)
        Dim oListener As New TcpListener(IPAddress.Parse(args(0)), 8888)
        oListener.Start()
        Console.WriteLine("listening on " & args(0))
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            Dim tServe As New Threading.Thread(Sub() Serve(oClient))
            tServe.IsBackground = True
            tServe.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient)
        Dim rStream As NetworkStream = oClient.GetStream()
        Dim buf(65535) As Byte
        Dim n As Integer
        Try
            Do
                n = rStream.Read(buf, 0, buf.Length)
                If n = 0 Then Exit Do
                ' A long frame may arrive in parts: read on while the checksum fails and more comes.
                While GetCheckSum(buf, n - 1) <> buf(n - 1)
                    Threading.Thread.Sleep(20)
                    If Not rStream.DataAvailable Then Exit While
                    n += rStream.Read(buf, n, buf.Length - n)
                End While
                Dim frame(n - 1) As Byte
                Array.Copy(buf, frame, n)
                If GetCheckSum(frame, n - 1) <> frame(n - 1) Then
                    Console.WriteLine(BitConverter.ToString(frame).ToLower() & " checksum error")
                    Continue Do
                End If
                Console.WriteLine(BitConverter.ToString(frame).ToLower())
                Dim reply() As Byte = Answer(frame)
                rStream.Write(reply, 0, reply.Length)
            Loop
        Catch ex As Exception
        End Try
        oClient.Close()
    End Sub

    ''' <summary>
    ''' Keeps what a setting command sends and returns 0,0 followed by the data a read command asks
    ''' for, then the checksum.
    ''' </summary>
    Private Function Answer(ByVal frame() As Byte) As Byte()
        Dim data As New List(Of Byte)
        Dim a As Integer
        Select Case frame(0) * 256 + frame(1)
            Case &H102 ' GetAppVer
                data.AddRange(New Byte(3) {})
            Case &H135 ' GetWR23
                data.AddRange(New Byte(15) {})
            Case &H196 ' SetMac
                Array.Copy(frame, 2, Mac, 0, 6)
            Case &H197 ' SetHWVer
                Array.Copy(frame, 2, HWVer, 0, 16)
            Case &H198 ' GetAllVer: three 4-byte versions, then HWVer and Mac
                data.AddRange(New Byte(11) {})
                data.AddRange(HWVer)
                data.AddRange(Mac)
            Case &H204 ' SetPosition: mode 0 sets the command position, 1 the encoder
                For a = 0 To 3
                    If (frame(3) And (1 << a)) = 0 Then Continue For
                    If frame(2) = 0 Then CMDPos(a) = BitConverter.ToInt32(frame, 4) Else Enc(a) = BitConverter.ToInt32(frame, 4)
                Next
            Case &H232, &H233 ' MoveTC, MoveSC: the axes reach the target at the speed sent
                For a = 0 To 3
                    If (frame(3) And (1 << a)) = 0 Then Continue For
                    CMDPos(a) = BitConverter.ToInt32(frame, 4)
                    Enc(a) = CMDPos(a)
                    SV(a) = BitConverter.ToUInt32(frame, 8)
                Next
            Case &H237 ' GetSpeedValue of the axis in the mask
                For a = 0 To 3
                    If (frame(3) And (1 << a)) <> 0 Then Exit For
                Next
                data.AddRange(BitConverter.GetBytes(SV(a Mod 4)))
            Case &H2C8 ' GetMotionSts: 12 bytes an axis, command position and encoder first
                For a = 0 To 3
                    data.AddRange(BitConverter.GetBytes(CMDPos(a)))
                    data.AddRange(BitConverter.GetBytes(Enc(a)))
                    data.AddRange(New Byte(3) {})
                Next
                data.AddRange(New Byte(63) {})
        End Select
        data.InsertRange(0, New Byte() {0, 0})
        data.Add(GetCheckSum(data.ToArray(), data.Count))
        Return data.ToArray()
    End Function

    ''' <summary>
    ''' The low byte of the sum of the first iLen bytes.
    ''' </summary>
    Private Function GetCheckSum(ByVal bData() As Byte, ByVal iLen As Integer) As Byte
        Dim iSum As Integer = 0
        For i As Integer = 0 To iLen - 1
            iSum += bData(i)
        Next
        Return CByte(iSum And &HFF)
    End Function
End Module
