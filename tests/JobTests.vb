''' <summary>
''' The jobs of FAMC01, each run from the program's start against the controller stand-in, as a
''' client drives them through SMPMemMap. 127.0.0.x addresses all reach this machine.
''' </summary>
Public Class JobTests
    Inherits Harness

    ''' <summary>
    ''' Only Device0 is configured; the IP, Mask and GateWay given here come back as address bytes
    ''' at 420 to 431 of device 0's block.
    ''' </summary>
    Const Ini0 As String = "[Device0]" & vbLf & "IP=127.0.0.1" & vbLf & "Mask=255.255.255.0" & vbLf & "GateWay=127.0.0.1" & vbLf

    Private Function Start() As Runner
        Dim s As Runner = Stub("127.0.0.1")
        Famc(Ini0)
        Return s
    End Function

    <Fact>
    Public Sub StartUpLinksConfiguredDevicesAndMarksDeadOnesNG()
        Dim s As Runner = Stub("127.0.0.1")
        Put(640, 170)
        Dim f As Runner = Famc(Ini0 & "[Device1]" & vbLf & "IP=127.0.0.2" & vbLf & "[Sys]" & vbLf & "TimeOut=100" & vbLf & "Retry=1" & vbLf)
        Dim v As Version = Reflection.AssemblyName.GetAssemblyName(Dir & "FAMC01.exe").Version
        ' Each of the four device blocks, Ctrl bytes apart, holds the exe's assembly version at
        ' 384 as Major, Minor, Build and Revision bytes.
        For d As Integer = 0 To 3
            Assert.Equal(New Byte() {v.Major, v.Minor, v.Build, v.Revision}, Me.Get(d * Ctrl + 384, 4))
        Next
        Assert.Equal(New Byte() {127, 0, 0, 1, 255, 255, 255, 0, 127, 0, 0, 1}, Me.Get(420, 12))
        Assert.Equal(New Byte() {127, 0, 0, 2, 0, 0, 0, 0}, Me.Get(Ctrl + 420, 8))
        ' After start-up, the four command bytes of Device0's system slot read 255 rather than the
        ' zeros of an answered command.
        Assert.Equal(New Byte() {255, 255, 255, 255}, Me.Get(388, 4))
        Assert.True(f.Saw("Device1 IP:127.0.0.2"))
        Sent(s, "02-c8")
        Assert.True(WaitUntil(Function() Me.Get(640, 1)(0) = 0, 5))
        ' 396 is preset to 9, so the 1 for the live link and the 0 for the dead one must have been
        ' written by code 51.
        Put(396, 9)
        Put(Ctrl + 396, 9)
        Sys(0, 51)
        Sys(1, 51)
        Assert.Equal(1, Me.Get(396, 1)(0))
        Assert.Equal(0, Me.Get(Ctrl + 396, 1)(0))
    End Sub

    <Fact>
    Public Sub StatusPollsGoRoundTheRingOfSixSlots()
        Stub("127.0.0.1")
        ' The block is marked 238 from 640 to its end (640 + 672 = Ctrl) and 638 is set to 9,9, so
        ' the checks after sampling show what the polls overwrote.
        Fill(640, 672)
        Put(638, 9, 9)
        Famc(Ini0)
        Dim seen As New HashSet(Of String)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim ind As String
        ' The pair at 394 holds the current and previous slot of a ring of six, so slot 5 is
        ' followed by 0 with 5 as previous, giving "0,5".
        While sw.ElapsedMilliseconds < 2000
            ' Two reads apart must agree, so that a read across FAMC01's two-byte write is not taken.
            ind = String.Join(",", Me.Get(394, 2))
            Threading.Thread.SpinWait(2000)
            If ind = String.Join(",", Me.Get(394, 2)) Then seen.Add(ind)
        End While
        ' "0,0" is what the pair reads before the first poll, and it is not part of the ring.
        seen.Remove("0,0")
        Assert.True(seen.SetEquals({"1,0", "2,1", "3,2", "4,3", "5,4", "0,5"}), String.Join(" ", seen))
        Assert.DoesNotContain(CByte(238), Me.Get(640, 672))
        Assert.Equal(New Byte() {0, 0}, Me.Get(638, 2))
    End Sub

    <Fact>
    Public Sub LostLinkIsAnsweredOnEachAxisAndComesBack()
        Dim s As Runner = Start()
        s.Kill()
        Assert.True(WaitUntil(Function() Me.Get(638, 1)(0) = 1, 10), "poll did not fail")
        ' While the link is down, the axis command is answered 3,1.
        Assert.Equal(New Byte() {3, 1}, AxisCmd(0, 2, 1, 1, 2))
        s = Stub("127.0.0.1")
        Assert.True(WaitUntil(Function() Me.Get(638, 1)(0) = 0, 10), "no reconnect")
        Assert.Equal(New Byte() {0, 0}, AxisCmd(0, 2, 1, 1, 2))
        ' Target 2 becomes the axis mask 04, sent after code 1 and before the argument.
        Sent(s, "02-01-04-01")
    End Sub

    <Fact>
    Public Sub FailedCallsAreAnswered31AndMarkTheLinkNG()
        ' The peer accepts the link but never replies, so every call fails.
        Dim silent As New Peer("127.0.0.1", Nothing)
        Try
            ' The axis command for device 0, axis 0 is in place before FAMC01 starts, and Answer
            ' waits for FAMC01 to clear it.
            Put(90, 2, 1, 1, 0)
            Put(94, 255, 255)
            Famc(Ini0)
            Assert.Equal(New Byte() {3, 1}, Answer(90))
            Assert.Equal(New Byte() {3, 1}, Sys(0, 53))
            Put(396, 9)
            Sys(0, 51)
            Assert.Equal(0, Me.Get(396, 1)(0))
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SysQueriesFillTheirFields()
        Dim s As Runner = Start()
        ' Code 4 sends axis 1's field at Axis + 8 as its command position, so the later status
        ' read can find 01020304h.
        PutInt(Axis + 8, &H1020304)
        AxisCmd(0, 1, 4, 0, 1)
        Fill(432, 16)
        Fill(448, 54)
        Fill(516, 34)
        Fill(560, 48)
        Assert.Equal(New Byte() {0, 0}, Sys(0, 51))
        Sent(s, "01-02")
        Assert.Equal(1, Me.Get(396, 1)(0))
        Assert.Equal(New Byte(3) {}, Me.Get(516, 4))
        ' Code 152 fills 34 bytes at 516: three 4-byte versions, 16 hardware-version bytes and 6
        ' MAC bytes, 12 + 16 + 6 = 34.
        Assert.Equal(New Byte() {0, 1}, Sys(0, 152))
        Sent(s, "01-98")
        Assert.Equal(New Byte(33) {}, Me.Get(516, 34))
        Assert.Equal(New Byte() {0, 0}, Sys(0, 53))
        Sent(s, "01-35")
        Assert.Equal(New Byte(15) {}, Me.Get(432, 16))
        Assert.Equal(New Byte() {0, 1}, Sys(0, 50))
        ' Code 50 writes 12 bytes per axis from 448, so axis 1's command position sits at 448 +
        ' 12, low byte first.
        Assert.Equal(New Byte() {4, 3, 2, 1}, Me.Get(448 + 12, 4))
        Assert.DoesNotContain(CByte(238), Me.Get(448, 54))
        Assert.Equal(New Byte(47) {}, Me.Get(560, 48))
    End Sub

    <Fact>
    Public Sub SysSettingsSendTheirFields()
        Dim s As Runner = Start()
        Dim sd() As Byte = Enumerable.Range(1, 14).Select(Function(i) CByte(i)).ToArray()
        Dim hw() As Byte = Enumerable.Range(101, 16).Select(Function(i) CByte(i)).ToArray()
        Dim mac() As Byte = {2, 4, 6, 8, 10, 12}
        Put(398, sd)
        Put(528, hw)
        Put(544, mac)
        Assert.Equal(New Byte() {0, 0}, Sys(0, 52))
        Sent(s, "01-34" & H(sd))
        Sys(0, 150)
        Sent(s, "01-96" & H(mac))
        Sys(0, 151)
        Sent(s, "01-97" & H(hw))
        Fill(528, 22)
        Sys(0, 152)
        Assert.Equal(hw.Concat(mac), Me.Get(528, 22))
        Assert.Equal(New Byte() {0, 0}, Sys(0, 54, 1))
        Sent(s, "01-36-01")
        Sys(0, 55)
        Sent(s, "01-37")
        Sys(0, 251)
        Sent(s, "01-fb")
        ' These codes are checked only for a 0,0 answer.
        For Each code As Byte In {1, 2, 250, 99}
            Assert.Equal(New Byte() {0, 0}, Sys(0, code))
        Next
    End Sub

    <Fact>
    Public Sub UpdatesSendTheFileInChunks()
        Dim s As Runner = Start()
        ' The 3000 seeded random bytes split into chunks of 1024, 1024 and 952.
        Dim file(2999) As Byte
        Dim chunk() As Byte
        Call New Random(1).NextBytes(file)
        ' For update type t, codes 200 + 3t, 201 + 3t and 202 + 3t send frames c8, c9 and ca, with
        ' t as the first data byte.
        For t As Byte = 0 To 1
            PutInt(506, 3000)
            Assert.Equal(New Byte() {0, 0}, Sys(0, 200 + 3 * t))
            Sent(s, "01-c8-0" & t & H(3000))
            For c As Integer = 0 To 2
                chunk = file.Skip(c * 1024).Take(1024).ToArray()
                ' Each chunk takes its index from 502, its length from 506 (sent as two bytes) and
                ' its data from 9 * Ctrl, which is past the command area at 8 * Ctrl.
                PutInt(502, c)
                PutInt(506, chunk.Length)
                Put(9 * Ctrl, chunk)
                Sys(0, 201 + 3 * t)
                Sent(s, "01-c9-0" & t & H(c) & H(CUShort(chunk.Length)) & H(chunk))
            Next
            Sys(0, 202 + 3 * t)
            Sent(s, "01-ca-0" & t)
        Next
    End Sub

    <Fact>
    Public Sub ChangeAddressCommandSendsSetIPAndRestartsLinks()
        Dim s As Runner = Start()
        Put(CmdArea + 416, 127, 0, 0, 7)
        Assert.Equal(New Byte() {3, 1}, Command(CmdArea + 388, 1, 5, 0, 0))
        Put(CmdArea + 416, 127, 0, 0, 1)
        ' The new IP, Mask and GateWay are sent to Device0 in one frame, in that order.
        Put(CmdArea + 420, 127, 0, 0, 9, 255, 255, 255, 0, 127, 0, 0, 1)
        Assert.Equal(New Byte() {0, 0}, Command(CmdArea + 388, 1, 5, 0, 0))
        Sent(s, "01-01-7f-00-00-09-ff-ff-ff-00-7f-00-00-01")
        Assert.Equal(New Byte() {0, 0}, AxisCmd(0, 0, 1, 1, 0))
    End Sub

    <Fact>
    Public Sub CommandAreaSitsAfterTheDeviceBlocks()
        Stub("127.0.0.6")
        Famc("[Device6]" & vbLf & "IP=127.0.0.6" & vbLf)
        ' Device blocks 0 to 7 end at 8 * Ctrl, where the command area starts; waiting for 394 to
        ' change shows that Device6 is being polled.
        Assert.True(WaitUntil(Function() Me.Get(6 * Ctrl + 394, 1)(0) <> 0, 5))
        Put(CmdArea + 416, 127, 0, 0, 6)
        Assert.Equal(New Byte() {0, 0}, Command(CmdArea + 388, 1, 5, 0, 0))
    End Sub

    <Fact>
    Public Sub AddressResultTakesTheNewAddressOrSetsWait()
        Stub("127.0.0.1")
        Dim s As Runner = Stub("127.0.0.3")
        Famc("[Device0]" & vbLf & "IP=127.0.0.1" & vbLf & "[Sys]" & vbLf & "Retry=1" & vbLf)
        Put(420, 127, 0, 0, 3, 255, 255, 0, 0, 127, 0, 0, 254)
        Sys(0, 3, 1)
        Sent(s, "02-c8")
        Dim ini() As String = IO.File.ReadAllLines(Dir & "FAMC01_Config.ini")
        ' IP is replaced in place, and the missing Mask and GateWay are added at the end of
        ' Device0's section, ahead of [Sys].
        Assert.Equal({"[Device0]", "IP=127.0.0.3", "Mask=255.255.0.0", "GateWay=127.0.0.254", "[Sys]", "Retry=1"}, ini)
        ' Argument 0 empties IP, and the link is then marked NG at 396.
        Sys(0, 3, 0)
        Assert.Equal("IP=", IO.File.ReadAllLines(Dir & "FAMC01_Config.ini")(1))
        Put(396, 9)
        Sys(0, 51)
        Assert.Equal(0, Me.Get(396, 1)(0))
    End Sub

    <Fact>
    Public Sub AxisSwitchingSendsTheAxisMask()
        Dim s As Runner = Start()
        Dim masks() As String = {"01", "02", "04", "08", "0f"}
        For a As Integer = 0 To 4
            ' For a = 4 the axis index is 0 but the mask is 0f, so the mask comes from the target
            ' byte: 1 << target for 0 to 3, and all four axes for 4.
            Assert.Equal(New Byte() {0, 0}, AxisCmd(0, a Mod 4, 1, 1, a))
            Sent(s, "02-01-" & masks(a) & "-01")
        Next
        ' Code 2 sends the argument before the mask, unlike code 1.
        AxisCmd(0, 1, 2, 3, 1)
        Sent(s, "02-02-03-02")
        AxisCmd(0, 1, 6, 0, 1)
        Sent(s, "02-05-02")
        AxisCmd(0, 1, 7, 0, 1)
        Sent(s, "02-06-02")
    End Sub

    <Fact>
    Public Sub PositionsAndLimitsComeFromTheAxisFields()
        Dim s As Runner = Start()
        PutInt(Axis + 8, 123456)
        PutInt(Axis + 12, -5)
        PutInt(Axis + 0, -100)
        PutInt(Axis + 4, 100)
        Assert.Equal(New Byte() {0, 0}, AxisCmd(0, 1, 4, 0, 1))
        Sent(s, "02-04-00-02" & H(123456))
        AxisCmd(0, 1, 5, 0, 1)
        Sent(s, "02-04-01-02" & H(-5))
        AxisCmd(0, 1, 3, 0, 1)
        ' Code 3 sends the field at Axis + 4 before the one at Axis + 0.
        Sent(s, "02-03-02" & H(100) & H(-100))
    End Sub

    ''' <summary>
    ''' Axis 1 gets TP, SV, DV, AC, DC, JK, DJ, LDV = 1000 to 8000 and home words 11 to 14; axis 3
    ''' gets TP -77.
    ''' </summary>
    Private Function StartWithMotionFields() As Runner
        Dim s As Runner = Start()
        For k As Integer = 0 To 7
            PutInt(Axis + 16 + 4 * k, 1000 * (k + 1))
        Next
        Put(Axis + 48, 11, 0, 12, 0, 13, 0, 14, 0)
        PutInt(3 * Axis + 16, -77)
        Return s
    End Function

    ''' <summary>
    ''' The four fields after TP are sent in this order by every motion command.
    ''' </summary>
    Private ReadOnly Speeds As String = H(2000) & H(3000) & H(4000) & H(5000)

    <Fact>
    Public Sub MotionCommandsSendTheirFields()
        Dim s As Runner = StartWithMotionFields()
        Assert.Equal(New Byte() {0, 0}, AxisCmd(0, 1, 50, 2, 1))
        Sent(s, "02-32-02-02" & H(1000) & Speeds)
        AxisCmd(0, 1, 51, 2, 1)
        Sent(s, "02-33-02-02" & H(1000) & Speeds & H(6000) & H(7000))
        AxisCmd(0, 1, 53, 2, 1)
        Sent(s, "02-35-02-02-0b-00-0c-00-0d-00-0e-00" & H(1000) & Speeds & H(8000))
        ' Target &H13 names axes 1 and 3, which are sent as masks 02 and 08, each with its own TP;
        ' the speeds and jerk come from axis 1.
        AxisCmd(0, 0, 52, 1, &H13)
        Sent(s, "02-34-01-00-02-08" & H(1000) & H(-77) & Speeds & H(6000) & H(7000))
        ' Argument 21 is sent as its units digit, 01, then its tens digit, 02.
        AxisCmd(0, 1, 54, 21, 1)
        Sent(s, "02-36-01-02-02" & Speeds & H(6000) & H(7000))
    End Sub

    <Fact>
    Public Sub JerkIsSentOnlyWithCurveOne()
        Dim s As Runner = StartWithMotionFields()
        AxisCmd(0, 0, 52, 0, &H13)
        ' With curve 0, zeros are sent for the jerk values even though the fields hold 6000 and
        ' 7000.
        Sent(s, "02-34-00-00-02-08" & H(1000) & H(-77) & Speeds & H(0) & H(0))
        AxisCmd(0, 1, 54, 20, 1)
        Sent(s, "02-36-00-02-02" & Speeds & H(0) & H(0))
    End Sub

    <Fact>
    Public Sub RegisterSettingsSendCodeAndValue()
        Dim s As Runner = Start()
        For code As Byte = 100 To 115
            Assert.Equal(New Byte() {0, 0}, AxisCmd(0, 2, code, code - 90, 2))
            ' Codes 100 to 106 are sent as command 64 and codes 107 to 115 as 65, each followed by
            ' the code and argument bytes.
            Sent(s, "02-" & If(code <= 106, "64", "65") & H({code, CByte(code - 90)}) & "-04")
        Next
    End Sub

    <Fact>
    Public Sub TriggersSendTheirFields()
        Dim s As Runner = Start()
        PutInt(Axis + 56, 10)
        PutInt(Axis + 60, -500)
        Put(Axis + 64, 3, 0, 4, 0)
        PutInt(Axis + 72, 7)
        Assert.Equal(New Byte() {0, 0}, AxisCmd(0, 1, 116, 1, 1))
        ' The frame order differs from memory: Axis + 60, the words at Axis + 64, then Axis + 56
        ' and Axis + 72.
        Sent(s, "02-68-01-02" & H(-500) & "-03-00-04-00" & H(10) & H(7))
        AxisCmd(0, 1, 117, 0, 1)
        Sent(s, "02-67-00-02")
    End Sub

    <Fact>
    Public Sub ReadBacksLandInTheAxisFields()
        Dim s As Runner = Start()
        PutInt(2 * Axis + 16, -3000)
        PutInt(2 * Axis + 20, 2500)
        AxisCmd(0, 2, 50, 0, 2)
        PutInt(2 * Axis + 24, 0)
        Assert.Equal(New Byte() {0, 0}, AxisCmd(0, 2, 55, 0, 2))
        Sent(s, "02-37-00-04")
        Assert.Equal(BitConverter.GetBytes(2500), Me.Get(2 * Axis + 24, 4))
        Fill(2 * Axis + 68, 20)
        AxisCmd(0, 2, 202, 0, 2)
        Assert.Equal(BitConverter.GetBytes(-3000).Concat(BitConverter.GetBytes(-3000)).Concat(New Byte(3) {}), Me.Get(2 * Axis + 76, 12))
        Assert.Equal(New Byte(3) {}, Me.Get(2 * Axis + 68, 4))
        Fill(448, 54)
        Assert.Equal(New Byte() {0, 1}, AxisCmd(0, 2, 200, 0, 2))
        ' In the block at 448, axis 2's command position is at 2 * 12 = 24.
        Assert.Equal(BitConverter.GetBytes(-3000), Me.Get(448 + 24, 4))
        AxisCmd(0, 2, 201, 0, 2)
        Sent(s, "02-c9")
    End Sub
End Class
