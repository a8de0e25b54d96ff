''' <summary>
''' Console entry point for a controller bridge that refuses to start twice and loads device
''' addresses from the ini file into shared memory. It publishes the application version and a ready
''' mark, then opens the device links. It then polls shared memory about once a millisecond until
''' SysEnd is set. A close-connection command re-addresses a device over TCP, and a controller that
''' reports a new address has that address saved to the ini before all links restart. StopConn,
''' SetGroup and StartConn are always called in that order around any change.
''' </summary>
Module SubMain


    Sub Main()
        '檢查重複執行
        Dim process1 As Process = Process.GetCurrentProcess()
        Dim processes() As Process = Process.GetProcessesByName(process1.ProcessName)
        ' The name lookup also returns this process, so a count above one means another copy is
        ' already running.
        If processes.Length > 1 Then
            Exit Sub
        End If
        '計時器
        gt1 = Now.Ticks
        Dim i4 As Int32
        Dim ver(3) As Byte
        Dim vers(3) As String
        SysEnd = False
        '系統變數初始化
        Ini.FileName = path_ini
        SMem._CreateMem()
        '建立所有module
        For i As Integer = 0 To NumDevice - 1
            oCtrlSys(i) = New cCtrlSys
        Next

        For i As Integer = 0 To NumDevice - 1
            DevIP(i, 0) = Ini.GetINIValue("Device" & i, "IP")
            DevIP(i, 1) = Ini.GetINIValue("Device" & i, "Mask")
            DevIP(i, 2) = Ini.GetINIValue("Device" & i, "GateWay")
            Console.Write("Device{0} IP:{1}   Mask:{2}   GateWay:{3}" & vbCrLf, i, DevIP(i, 0), DevIP(i, 1), DevIP(i, 2))
        Next

        vers = My.Application.Info.Version.ToString.Split(".")
        For i4 = 0 To 3
            ver(i4) = vers(i4)
        Next
        For i4 = 0 To 3
            '寫入版本號於共享記憶體
            SMem._Write(ver, (i4 * oCtrlSys(i4).offset_Ctrl) + cCtrlSys.SysDataInd.APPVer, 4)
        Next

        For I As Integer = 0 To NumDevice - 1
            ' A device with no IP writes nothing; mask and gateway are written only when present,
            ' at ARM_IP +4 and +8 after the address.
            If Not DevIP(I, 0) = "" Then
                vers = DevIP(I, 0).Split(".")
                For i4 = 0 To 3
                    ver(i4) = vers(i4)
                Next
                '寫入Ｉp至共享記憶體
                SMem._Write(ver, (I * oCtrlSys(I).offset_Ctrl) + cCtrlSys.SysDataInd.ARM_IP, 4)
                If Not DevIP(I, 1) = "" Then
                    vers = DevIP(I, 1).Split(".")
                    For i4 = 0 To 3
                        ver(i4) = vers(i4)
                    Next
                    '寫入mask
                    SMem._Write(ver, (I * oCtrlSys(I).offset_Ctrl) + cCtrlSys.SysDataInd.ARM_IP + 4, 4)
                End If
                If Not DevIP(I, 2) = "" Then
                    vers = DevIP(I, 2).Split(".")
                    For i4 = 0 To 3
                        ver(i4) = vers(i4)
                    Next
                    '寫入GateWay
                    SMem._Write(ver, (I * oCtrlSys(I).offset_Ctrl) + cCtrlSys.SysDataInd.ARM_IP + 8, 4)
                End If
            End If
        Next
        Try
            ' If the ini value is missing or cannot convert, the catch falls back to 100, just as
            ' Retry falls back to 1.
            TimeOut = Ini.GetINIValue("Sys", "TimeOut")
        Catch ex As Exception
            TimeOut = 100
        End Try
        Try
            RetryCnt = Ini.GetINIValue("Sys", "Retry")
        Catch ex As Exception
            RetryCnt = 1
        End Try
        For i As Integer = 0 To NumDevice - 1
            oCtrlSys(i).ChangeTimeOut = True
        Next
        SetGroup()
        StartConn()

        '通知網路外連sys ok
        For i4 = 0 To 3
            ver(i4) = 255
        Next
        SMem._Write(ver, cCtrlSys.SysDataInd.CMD, 4)
        Console.Write("Ini time:{0}" & vbCrLf, (Now.Ticks - gt1) / TimeSpan.TicksPerMillisecond)
        Dim rdb2(3) As Byte
        ' One controller object is reused for every address-change command.
        Dim oTCP_IP As New cAxisController
        ' SysEnd is never set inside this loop, so it ends only when other code sets it.
        Do Until SysEnd
            Threading.Thread.Sleep(1)
            ' The command area sits after the per-device blocks, at NumDevice * offset_Ctrl. Two
            ' 255 bytes at +392 mean a command is waiting.
            SMem._Read(rdb2, NumDevice * oCtrlSys(0).offset_Ctrl + cCtrlSys.SysDataInd.Resp, 2)
            If rdb2(0) = 255 And rdb2(1) = 255 Then
                SMem._Read(rdb2, NumDevice * oCtrlSys(0).offset_Ctrl + cCtrlSys.SysDataInd.CMD, 4)
                If rdb2(0) = 1 And rdb2(1) = 5 Then
                    '收到關閉connection命令
                    StopConn()
                    Threading.Thread.Sleep(1500)

                    Dim rdi(3) As Byte
                    Dim rdb(11) As Byte
                    Dim ip2 As String
                    Dim rdc(1) As Byte
                    ' The target device address is read from offset 416 of the command area. The
                    ' 12 bytes at ARM_IP hold the new IP, mask and gateway in the same +0/+4/+8
                    ' layout used above.
                    SMem._Read(rdi, NumDevice * oCtrlSys(0).offset_Ctrl + 416, 4)
                    SMem._Read(rdb, NumDevice * oCtrlSys(0).offset_Ctrl + cCtrlSys.SysDataInd.ARM_IP, 12)
                    ip2 = rdi(0) & "." & rdi(1) & "." & rdi(2) & "." & rdi(3)
                    If oTCP_IP.OpenTCP(ip2) Then
                        oTCP_IP.SetIP(rdb, rdc)
                        oTCP_IP.CloseTCP()
                        ' Response 0,0 reports success and 3,1 a failed TCP open. Either value
                        ' replaces the 255,255 wait mark, so the command is not taken again.
                        rdb2(0) = 0
                        rdb2(1) = 0
                    Else
                        'error
                        rdb2(0) = 3
                        rdb2(1) = 1
                    End If
                    SMem._Write(rdb2, NumDevice * oCtrlSys(0).offset_Ctrl + cCtrlSys.SysDataInd.Resp, 2)
                    rdb2(0) = 0
                    rdb2(1) = 0
                    rdb2(2) = 0
                    rdb2(3) = 0
                    ' Clearing CMD as well leaves the command area empty before the links restart.
                    SMem._Write(rdb2, NumDevice * oCtrlSys(0).offset_Ctrl + cCtrlSys.SysDataInd.CMD, 4)
                    SetGroup()
                    StartConn()
                End If
            End If
            ' A controller that took a new address (sys command 3) ends its read thread: all links
            ' stop, the new address is kept in the ini, and the links run again with it.
            For k As Integer = 0 To NumDevice - 1
                If oCtrlSys(k).ChangeIP = True Then
                    StopConn()
                    oCtrlSys(k).ChangeIP = False
                    ' The ini section comes from ChangeInd, which can differ from the loop index
                    ' k.
                    Dim d As Integer = oCtrlSys(k).ChangeInd
                    Ini.WriteINIValue("Device" & d, "IP", DevIP(d, 0))
                    Ini.WriteINIValue("Device" & d, "Mask", DevIP(d, 1))
                    Ini.WriteINIValue("Device" & d, "GateWay", DevIP(d, 2))
                    SetGroup()
                    StartConn()
                End If
            Next
        Loop
    End Sub

End Module
