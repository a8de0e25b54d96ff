''' <summary>
''' cAxisController over cTCP used by a caller of its own, against the controller stand-in and
''' against a peer that misbehaves.
''' </summary>
Public Class ProtocolTests
    Inherits Harness

    <Fact>
    Public Sub CallsNoCommandReachesSendTheirOwnCodes()
        Dim s As Runner = Stub("127.0.0.5")
        Dim c As New cAxisController
        Dim r(1) As Byte
        Assert.True(c.OpenTCP("127.0.0.5"))
        Assert.True(c.eShowMsg(5, r))
        Sent(s, "01-64-05")
        Assert.True(c.WriteLog(6, r))
        Sent(s, "01-65-06")
        Assert.True(c.eAppEnd(0, 0, r))
        Sent(s, "01-fa")
        c.CloseTCP()
    End Sub

    <Fact>
    Public Sub ErrorPairsShortRepliesAndSilenceAreHandled()
        Dim l As New TcpListener(IPAddress.Parse("127.0.0.8"), 8888)
        Dim c As New cAxisController
        Dim r(5) As Byte
        Dim frames As Integer = 0
        Dim reply() As Byte = {5, 7, 12}
        l.Start()
        Assert.True(c.OpenTCP("127.0.0.8"))
        Dim peer As Socket = l.AcceptSocket()
        peer.Blocking = True
        Dim t As New Threading.Thread(Sub()
                                          Dim b(1023) As Byte
                                          Try
                                              Do While peer.Receive(b) > 0
                                                  frames += 1
                                                  If reply IsNot Nothing Then peer.Send(reply)
                                              Loop
                                          Catch ex As SocketException
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
        Try
            Assert.True(c.GetAppVer(r))
            Assert.Equal(New Byte() {5, 7}, r.Take(2))
            reply = {0, 0, 0}
            frames = 0
            c.iReTryMax = 2
            Assert.True(c.GetAppVer(r))
            Assert.Equal(New Byte() {3, 2}, r.Take(2))
            Assert.Equal(3, frames)
            reply = Nothing
            Assert.False(c.GetAppVer(r))
        Finally
            peer.Close()
            l.Stop()
        End Try
    End Sub
End Class
