''' <summary>
''' The jobs of FAMC01, each run from the program's start against the controller stand-in, as a
''' client drives them through SMPMemMap. 127.0.0.x addresses all reach this machine.
''' </summary>
Public Class JobTests
    Inherits Harness

    Const Ini0 As String = "[Device0]" & vbLf & "IP=127.0.0.1" & vbLf & "Mask=255.255.255.0" & vbLf & "GateWay=127.0.0.1" & vbLf

    <Fact>
    Public Sub StartUpLinksConfiguredDevicesAndMarksDeadOnesNG()
        Dim s As Runner = Stub("127.0.0.1")
        Put(640, 170)
        Dim f As Runner = Famc(Ini0 & "[Device1]" & vbLf & "IP=127.0.0.2" & vbLf & "[Sys]" & vbLf & "TimeOut=100" & vbLf & "Retry=1" & vbLf)
        Dim v As Version = Reflection.AssemblyName.GetAssemblyName(Dir & "FAMC01.exe").Version
        For d As Integer = 0 To 3
            Assert.Equal(New Byte() {v.Major, v.Minor, v.Build, v.Revision}, Me.Get(d * Ctrl + 384, 4))
        Next
        Assert.Equal(New Byte() {127, 0, 0, 1, 255, 255, 255, 0, 127, 0, 0, 1}, Me.Get(420, 12))
        Assert.Equal(New Byte() {127, 0, 0, 2, 0, 0, 0, 0}, Me.Get(Ctrl + 420, 8))
        Assert.Equal(New Byte() {255, 255, 255, 255}, Me.Get(388, 4))
        Assert.True(f.Saw("Device1 IP:127.0.0.2"))
        Sent(s, "02-c8")
        Assert.True(WaitUntil(Function() Me.Get(640, 1)(0) = 0, 5))
        Assert.Equal(New Byte() {0, 0}, Me.Get(638, 2))
        Put(396, 9)
        Put(Ctrl + 396, 9)
        Sys(0, 51)
        Sys(1, 51)
        Assert.Equal(1, Me.Get(396, 1)(0))
        Assert.Equal(0, Me.Get(Ctrl + 396, 1)(0))
    End Sub
End Class
