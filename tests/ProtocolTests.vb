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
        ' These calls go straight through cAxisController; each sends its own code followed by the
        ' argument byte.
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
        ' The checksum is 10 = 0+0+1+2+3+4, so GetAppVer succeeds and copies the first six bytes.
        Dim p As New Peer("127.0.0.8", {0, 0, 1, 2, 3, 4, 10})
        Dim c As New cAxisController
        Dim r(5) As Byte
        Try
            Assert.True(c.OpenTCP("127.0.0.8"))
            Assert.True(c.GetAppVer(r))
            Assert.Equal(New Byte() {0, 0, 1, 2, 3, 4}, r)
            p.Reply = {0, 0, 9, 9, 9, 9, 0}
            Assert.False(c.GetAppVer(r))
            p.Reply = {5, 7, 12}
            ' The reply 5,7 has a valid checksum (5+7 = 12) and is returned as the result pair.
            Assert.True(c.GetAppVer(r))
            Assert.Equal(New Byte() {5, 7}, r.Take(2))
            p.Reply = {0, 0, 0}
            c.iReTryMax = 2
            Assert.True(c.GetAppVer(r))
            Assert.Equal(New Byte() {3, 2}, r.Take(2))
            ' The six frames are counted across all calls so far.
            Assert.Equal(6, p.Count("01-02"))
            p.Reply = Nothing
            Assert.False(c.GetAppVer(r))
        Finally
            c.CloseTCP()
            p.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub IniRetryFallsBackToOneAndShortRepliesAreAnswered32()
        Dim p As New Peer("127.0.0.1", {0, 0, 0})
        Try
            ' With Retry not a number, it falls back to 1, so code 53 is sent twice before the
            ' answer 3,2.
            Famc("[Device0]" & vbLf & "IP=127.0.0.1" & vbLf & "[Sys]" & vbLf & "TimeOut=x" & vbLf & "Retry=x" & vbLf)
            Assert.Equal(New Byte() {3, 2}, Sys(0, 53))
            Assert.Equal(2, p.Count("01-35"))
        Finally
            p.Stop()
        End Try
    End Sub
End Class
