Option Explicit On

Imports System
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.Threading

''' <summary>
''' Holds one TCP connection to a device on port 8888. Commands are sent as dash-separated hex byte
''' strings followed by a one-byte additive checksum, and replies are checked with the same
''' checksum.
''' </summary>
Public Class cTCP
    Dim iPort As Integer = 8888
    Dim Serverhost As IPEndPoint
    Dim Server As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
    Dim rStream As NetworkStream
    Dim bResp As Boolean
    Dim iRespLen As Integer
    Public TimeOut As Integer = 50
    Public iReTryMax As Integer = 3
    ''' <summary>
    ''' Holds the payload of the last reply that passed the checksum, with the checksum byte
    ''' removed.
    ''' </summary>
    Public RespData() As Byte
    Dim sSendError As String
    Public bSend As Boolean
    Public bRep As Boolean
    Public sconn As Boolean = False
    Public mip As String
    Dim tmpRData(1) As Byte
    Dim byReadData(1) As Byte
    Public Function OpenTCP(ByVal IP As String) As Boolean
        mip = IP
        Try
            ' Any previous socket is closed first; exceptions are ignored so that a first call or
            ' an already closed socket does not stop the reconnect.
            Server.Close()
            Server = Nothing
        Catch ex As Exception
        End Try
        Try
            Serverhost = New IPEndPoint(IPAddress.Parse(IP), iPort)
            Server = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

            ' The ping runs before connecting so that hosts which do not answer fail at once.
            If My.Computer.Network.Ping(IP) = False Then
                Return False
            End If
            Dim result As IAsyncResult = Server.BeginConnect(Serverhost, Nothing, Nothing)
            ' The connect is given only 20 ms. If it has not completed in that time, the function
            ' returns False and sconn stays False.
            sconn = result.AsyncWaitHandle.WaitOne(20, True)
            If sconn = False Then
                Return False
            End If
            ' SendCommand reads through this stream while using Server.Available to decide how
            ' much to read.
            rStream = New NetworkStream(Server)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Sub CloseTCP()
        Try
            Server.Close()
            Server = Nothing
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' For example, "01-03-0A" becomes the bytes 01 03 0A plus checksum 0E, so four bytes are sent.
    ''' Resp must hold at least two bytes and at least RespLen bytes.
    ''' </summary>
    Public Function SendCommand(ByVal CMD As String, _
   ByRef Resp() As Byte, ByVal RespLen As Integer) As Boolean
        Dim sfound As String() = CMD.Split("-")
        Dim msend(sfound.Length) As Byte
        Dim i As Integer
        Dim ReTryCnt As Integer = 0

        For i = 0 To (sfound.Length - 1)
            msend(i) = Val("&h" + sfound(i))
        Next
        msend(msend.Length - 1) = GetCheckSum(msend, msend.Length - 1)
        ' The expected frame length includes the trailing checksum byte.
        iRespLen = RespLen + 1
        bResp = False
        Try
            ClearBuffer()
            Dim rLen As Integer = 0
            Server.Send(msend, 0, msend.Length, 0)
            Dim start_time As Long = Now.Ticks
            Do While 1
                Try

                    rLen = Server.Available
                    If rLen >= 3 Then
                        ReDim tmpRData(rLen - 1)
                        rStream.Read(tmpRData, 0, rLen)
                        ' A reply of at least three bytes whose first byte is non-zero is taken as
                        ' a short reply. Its first two bytes are returned as-is, without a
                        ' checksum check.
                        If tmpRData(0) <> &H0 Then
                            For i = 0 To 1
                                Resp(i) = tmpRData(i)
                            Next
                            Return True
                        Else
                            ReDim byReadData(1)
                            Dim bIsWaitCnt As Boolean = False
                            ' When the first byte is zero, a full frame of iRespLen bytes is
                            ' expected. If fewer bytes have arrived, the code waits until 10 ms
                            ' after the last send for the rest.
                            If (rLen < iRespLen) Then
                                If tmpRData(0) = &H0 Then
                                    While Server.Available < iRespLen - rLen
                                        If (Now.Ticks - start_time) / TimeSpan.TicksPerMillisecond > 10 Then
                                            bIsWaitCnt = True
                                            Exit While
                                        End If
                                    End While
                                Else
                                    bIsWaitCnt = True
                                End If

                                ' On that timeout, pending input is discarded and the command is
                                ' resent. With iReTryMax = 3, the fourth timeout ends the call,
                                ' after four sends in total, returning True with the fixed bytes 3
                                ' and 2 in Resp.
                                If bIsWaitCnt = True Then

                                    ReTryCnt = ReTryCnt + 1
                                    If ReTryCnt >= iReTryMax + 1 Then
                                        If tmpRData(0) <> &H0 Then
                                            For i = 0 To 1
                                                Resp(i) = tmpRData(i)
                                            Next
                                        Else
                                            Resp(0) = 3
                                            Resp(1) = 2
                                        End If
                                        Return True
                                    End If
                                    ClearBuffer()
                                    Server.Send(msend, 0, msend.Length, 0)
                                    start_time = Now.Ticks
                                    Continue Do
                                End If

                                ' The rest of the frame is read after the bytes already held in
                                ' tmpRData, which are then copied to the front of the buffer.
                                rLen = Server.Available
                                ReDim byReadData(rLen - 1 + tmpRData.Length)
                                rStream.Read(byReadData, tmpRData.Length, rLen)
                                Array.Copy(tmpRData, byReadData, tmpRData.Length)
                            Else

                                ReDim byReadData(tmpRData.Length - 1)
                                Array.Copy(tmpRData, byReadData, tmpRData.Length)
                            End If

                            ' The last byte must equal the sum of all preceding bytes modulo 256.
                            ' On a mismatch, bResp stays False and the call returns False.
                            If byReadData(byReadData.Length - 1) = GetCheckSum(byReadData, byReadData.Length - 1) Then
                                ReDim RespData(byReadData.Length - 2)
                                Array.Copy(byReadData, RespData, byReadData.Length - 1)
                                bResp = True
                            End If
                            Exit Do
                        End If
                    Else
                        ' If three bytes have not arrived within 5000 ms of the last send, the
                        ' call returns False; any socket exception inside the loop also ends it
                        ' with False.
                        If (Now.Ticks - start_time) / TimeSpan.TicksPerMillisecond > 5000 Then
                            bResp = False
                            Exit Do
                        End If
                    End If
                Catch ex As Exception
                    Exit Do
                End Try
            Loop
            If bResp = True Then
                iRespLen = iRespLen - 1
                ' Copies RespLen payload bytes into Resp. If the verified frame is shorter than
                ' that, Array.Copy throws, and the outer handler returns False.
                Array.Copy(RespData, Resp, iRespLen)
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Sums the first iLen bytes modulo 256; for example, F0 + 20 = 110 wraps to 10.
    ''' </summary>
    Private Function GetCheckSum(ByVal bData() As Byte, ByVal iLen As Integer) As Byte
        Dim iSum As Byte = 0
        Dim iSum_16 As Integer = 0
        Dim idx As Integer
        For idx = 0 To iLen - 1
            iSum_16 = iSum
            iSum_16 = iSum_16 + bData(idx)
            If iSum_16 >= &H100 Then iSum_16 = iSum_16 - &H100
            iSum = iSum_16
        Next
        Return iSum
    End Function
    ''' <summary>
    ''' Discards whatever bytes are unread at this moment, so a late reply to an earlier send is not
    ''' taken as the answer to the next one.
    ''' </summary>
    Private Sub ClearBuffer()
        Dim rLen As Integer

        If (Server.Available = 0) Then
            Exit Sub
        End If
        rLen = Server.Available
        Dim data(rLen - 1) As Byte
        rStream.Read(data, 0, rLen)
    End Sub
End Class
