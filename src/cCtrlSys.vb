' Bridges a named shared-memory block and a set of motion controllers reached over TCP, with one
' cAxisController per device. StartConn connects every device that has an IP and starts a worker
' thread running ReadData. That thread polls each device's block: when the system slot or one of
' four axis slots shows 255,255 in its response field, the four command bytes go into FCMDData,
' and Decode_Sys or Decode_Axis dispatches them to an F-prefixed handler. Handlers read their
' parameters from the same block and call the controller, and the decoder then writes a two-byte
' reply and zeroes the command. Every handler relies on the index fields ReadData sets for the
' current device and axis, and every tenth pass a device's full status is copied into a six-slot
' ring.
Imports System.Diagnostics
Imports System.Text
Imports System.Threading
Public Class cCtrlSys

    ''' <summary>
    ''' Each device owns a 1312-byte block at device index times offset_Ctrl; one more block plus
    ''' 2048 bytes follow, and UpDateApplication_Data reads file chunks starting right after those
    ''' NumDevice+1 blocks. With NumDevice = 2, for example, the blocks start at 0 and 1312 and
    ''' chunks start at 3936.
    ''' </summary>
    Public cSMem As Class_ShareMemory = New Class_ShareMemory("SMPMemMap", (1312 * (NumDevice + 1)) + 2048)
    ''' <summary>
    ''' Stride of an axis slot inside a device block: slots 0 to 3 take 4 × 96 = 384 bytes, which is
    ''' exactly where SysDataInd.APPVer begins.
    ''' </summary>
    Public offset_Axis As Int16 = 96
    ''' <summary>
    ''' Stride of a device block; it must match the 1312 used to size cSMem, and the polling ring
    ''' (640 + 6 × 112) ends exactly at it.
    ''' </summary>
    Public offset_Ctrl As Int16 = 1312
    Public oAxisCtrl(NumDevice - 1) As cAxisController
    ''' <summary>
    ''' Per device: column 0 IP, 1 mask, 2 gateway, 3 link state ("" not used, "OK", "NG" lost,
    ''' "Wait" after a rejected SetIP), 4 reconnect pass counter kept as a string.
    ''' </summary>
    Public sCtrlIP(NumDevice - 1, 4) As String
    Public stopWatch(NumDevice - 1) As Stopwatch
    Public elapsed(NumDevice - 1) As Long
    ''' <summary>
    ''' Raised by StopConn; ReadData checks it before each pass and before each device.
    ''' </summary>
    Private bConnStop As Boolean
    ''' <summary>
    ''' True once ReadData has left its loop, or set directly by StartConn when no device qualifies,
    ''' so callers can poll it before restarting.
    ''' </summary>
    Public CloseFinish As Boolean
    Public tReadData As System.Threading.Thread

    ''' <summary>
    ''' Group code in command byte 0. A reply of 3 in byte 0, with 1 in byte 1, marks a lost link
    ''' instead.
    ''' </summary>
    Public Enum eCmd As Integer
        Sys = 1
        Axis = 2
    End Enum

    ''' <summary>
    ''' Byte offsets inside one device block for system-level fields, all at or above the 384 bytes
    ''' taken by the four axis slots.
    ''' </summary>
    Public Enum SysDataInd As Integer

        APPVer = 384
        ''' <summary>
        ''' Four command bytes: group, code, parameter, axis.
        ''' </summary>
        CMD = 388
        ''' <summary>
        ''' Two-byte handshake: 255,255 means a command is waiting in CMD; the reply overwrites it.
        ''' </summary>
        Resp = 392
        ''' <summary>
        ''' Two bytes publishing the ring positions used by FPollAxisSts.
        ''' </summary>
        Ind1 = 394
        Sts1 = 396
        StdOut = 398

        ARM_IP = 420
        ''' <summary>
        ''' FGetWR23 fills 16 bytes here (432 to 447), ending right at AxisAllData.
        ''' </summary>
        AxisWR23 = 432
        ''' <summary>
        ''' FGetAxisSts writes 54 bytes here, ending just before FileInd at 502, and 48 more at 560.
        ''' </summary>
        AxisAllData = 448
        ''' <summary>
        ''' File chunk index and length for update commands; FileLen carries the total size for a
        ''' start command and the chunk size for a data command.
        ''' </summary>
        FileInd = 502
        FileLen = 506
        ''' <summary>
        ''' ARM_APPVer through ARM_Mac span 34 bytes (516 to 549), filled at once by FGetAllVer;
        ''' ARM_Magic up to ARM_Mac (528 to 543) are the 16 bytes sent by FSetHWVer.
        ''' </summary>
        ARM_APPVer = 516
        ARM_MidWareVer = 520
        ARM_KernelVer = 524
        ARM_Magic = 528
        ARM_BoardId = 530
        ARM_CtlBoard = 538
        ARM_ItfBoard = 541
        ARM_Mac = 544

        ''' <summary>
        ''' Start of a six-slot ring of 112-byte status snapshots, 640 to 1311; the two bytes at 638
        ''' just before it receive the poll result, 0,0 or 1,1.
        ''' </summary>
        AxisAllData0 = 640
    End Enum

    ''' <summary>
    ''' Offsets inside one 96-byte axis slot; a field's address is device × offset_Ctrl + axis ×
    ''' offset_Axis + offset. FSoftLimit reuses offsets 0 and 4 for the values it passes as MData
    ''' and PData.
    ''' </summary>
    Public Enum AxisDataInd As Integer
        'ShareMem
        '0. 复位
        SM = 0
        '目标位置 4
        SP = 4
        '指令位置 8
        CMDPos = 8
        '编码器回授 12
        Enc = 12
        '停止位置 16
        TP = 16
        '速度 269Kpps ~ 0.037pps) 20
        SV = 20
        '加速停止速度(1 ~ 269 Kpps) 24
        DV = 24
        '加速率(1 ~ 65535)	28
        AC = 28
        '减速率(1 ~ 65535)	32
        DC = 32
        'S加速时间 36
        JK = 36
        'S加速时间 40
        DJ = 40
        'Loop Speed KPPS(1 ~ 67)	44
        LDV = 44

        ''' <summary>
        ''' Four 16-bit homing words at 48, 50, 52 and 54, read by FSearchHome as config 1, config
        ''' 2, WR2 and filter.
        ''' </summary>
        HomeConfig = 48

        TriggerPos = 60
        TriggerMRm = 64
        TriggerPIO2 = 66

        ''' <summary>
        ''' 12 bytes of per-axis status written by FGetSingleAxisSts, which also writes 4 bytes at
        ''' 68.
        ''' </summary>
        Sts = 76
        'Axis CMD
        CMD = 90
        ''' <summary>
        ''' Axis handshake, same as the system one; ReadData writes 3,1 here on every pass while the
        ''' device is NG or Wait.
        ''' </summary>
        Resp = 94

    End Enum

    Public Enum eType As Integer
        eGet = 0
        eSet = 1
    End Enum

    ''' <summary>
    ''' Device whose controller reported a different IP in FSetIP; together with ChangeIP it makes
    ''' the worker leave its loop without replying.
    ''' </summary>
    Public ChangeInd As Int32
    Public ChangeIP As Boolean
    ''' <summary>
    ''' When set, ReadData copies the global TimeOut and RetryCnt into every controller at the start
    ''' of its next pass and clears the flag.
    ''' </summary>
    Public ChangeTimeOut As Boolean
    ''' <summary>
    ''' Codes for command byte 1 in the Axis group. 100 to 106 go to FWR2 and 107 to 115 to FWR3,
    ''' which forward the code itself to the controller.
    ''' </summary>
    Public Enum eAxis As Integer
        Servo = 1
        AxisStop = 2
        SoftLimit = 3
        PositionCMD = 4
        Encoder = 5
        AlarmClear = 6
        DeviationCounterClear = 7

        MoveTC = 50
        MoveSC = 51
        Move2Line = 52
        SearchHome = 53
        VelocityMode = 54
        GetSpeedValue = 55
        SP0 = 100
        SP1 = 101
        SP2 = 102
        INP = 103
        ALM = 104
        HLM = 105
        SLM = 106
        DPMD = 107
        DPL = 108
        DIRL = 109   '0x6D 
        DPINV = 110  '0x6E 
        PIMD = 111  '0x6F 
        PIL = 112  '0x70 
        PIINV = 113  '0x71 
        LMINV = 114   '0x72 
        AVTRI = 115

        TriggerConfig = 116
        TriggerClear = 117

        GetAxisSts = 200
        Clear2Line = 201
        GetSingleAxisSts = 202


    End Enum


    ''' <summary>
    ''' Codes for command byte 1 in the Sys group; each OS update code shares the handler of its
    ''' application counterpart, which tells the two apart by value.
    ''' </summary>
    Public Enum eSys As Integer
        StartSys = 1
        StopSys = 2
        SetIP = 3

        GetAllAxisSts = 50
        GetSysSts = 51
        SetSdOut = 52

        GetWR23 = 53
        DisConnServoOff = 54
        WR23WriteToFlash = 55

        SetMac = 150
        SetHWVer = 151
        GetAllVer = 152


        UpDateApplication_Start = 200
        UpDateApplication_Data = 201
        UpDateApplication_End = 202
        UpDateOS_Start = 203
        UpDateOS_Data = 204
        UpDateOS_End = 205
        CloseSys = 250
        CloseTCP = 251
    End Enum

    ''' <summary>
    ''' Creates one controller and one stopwatch per device and opens the shared-memory map; no
    ''' connection is made until StartConn.
    ''' </summary>
    Public Sub New()
        Dim i As Integer
        For i = 0 To NumDevice - 1
            oAxisCtrl(i) = New cAxisController
            stopWatch(i) = New Stopwatch
        Next
        Me.cSMem._OpenMem()
        Me.ChangeTimeOut = False
        Me.CloseFinish = False

    End Sub

    ''' <summary>
    ''' Forgets IPs and link states so StartConn and ReadData skip every device; mask, gateway and
    ''' reconnect counters are left as they are.
    ''' </summary>
    Public Sub ClearConfig()
        Dim i As Integer
        For i = 0 To NumDevice - 1
            sCtrlIP(i, 0) = ""
            sCtrlIP(i, 3) = ""

        Next
    End Sub
    ''' <summary>
    ''' Records addressing for one device without touching its link state; only column 0 is used to
    ''' connect.
    ''' </summary>
    Public Sub ConfigCtrlIP(ByVal ind As Integer, ByVal _IP As String, ByVal _Mask As String, ByVal _GateWay As String)
        sCtrlIP(ind, 0) = _IP
        sCtrlIP(ind, 1) = _Mask
        sCtrlIP(ind, 2) = _GateWay

    End Sub

    ''' <summary>
    ''' Connects each device that has an IP and records OK or NG, then starts the worker unless no
    ''' device qualifies.
    ''' </summary>
    Public Sub StartConn()
        Dim ErrInfo As String = ""
        Dim i As Integer

        Me.bConnStop = False
        For i = 0 To NumDevice - 1
            If sCtrlIP(i, 0) = "" Then Continue For

            ' A failed connect still leaves the device active as NG, so ReadData keeps retrying
            ' it.
            sCtrlIP(i, 3) = IIf(AxisCtrlConn(i, ErrInfo) = False, "NG", "OK")

        Next

        Dim Flag As Boolean = True
        Dim j As Integer
        For j = 0 To NumDevice - 1
            ' And binds tighter than Or, so a device counts if it has an IP, or a state that is
            ' neither empty nor Wait. Example: IP "" with state "NG" counts, while IP "" with
            ' state "Wait" does not.
            If sCtrlIP(j, 0) <> "" Or sCtrlIP(j, 3) <> "" And sCtrlIP(j, 3) <> "Wait" Then
                Flag = False
                Exit For
            End If
        Next

        ' Nothing to serve: report finished without starting a thread, so a caller polling
        ' CloseFinish is not left waiting.
        If Flag = True Then
            Me.CloseFinish = True
            Exit Sub
        End If

        ' Call only after any earlier worker has set CloseFinish, since two workers would share
        ' the same index and command fields.
        tReadData = New System.Threading.Thread(New ThreadStart(AddressOf ReadData))

        Me.bConnStop = False
        Me.CloseFinish = False
        tReadData.Start()

    End Sub

    ''' <summary>
    ''' Only raises the flag; the worker notices it at its next check and sets CloseFinish when it
    ''' leaves.
    ''' </summary>
    Public Sub StopConn()

        Me.bConnStop = True

    End Sub

    ''' <summary>
    ''' Opens the TCP link to the IP in column 0; Err is not written.
    ''' </summary>
    Public Function AxisCtrlConn(ByVal ind As Integer, ByRef Err As String) As Boolean
        Return oAxisCtrl(ind).OpenTCP(sCtrlIP(ind, 0))
    End Function

    ''' <summary>
    ''' Reports True whatever CloseTCP does.
    ''' </summary>
    Public Function AxisCtrlDisConn(ByVal ind As Integer) As Boolean
        oAxisCtrl(ind).CloseTCP()
        Return True
    End Function


    ''' <summary>
    ''' Masking with 2^BitIndex and dividing by it gives 1 when the bit is set and 0 when clear.
    ''' Example: Data 5, BitIndex 2: 5 And 4 = 4, 4 / 4 = 1, so True; BitIndex 1 gives 5 And 2 = 0,
    ''' so False.
    ''' </summary>
    Public Function ReadBit(ByRef Data As Byte, ByVal BitIndex As Integer) As Boolean
        Return (((Data And (2 ^ BitIndex)) / (2 ^ BitIndex)) = 0) = False
    End Function

    ''' <summary>
    ''' Scratch buffer reused by every shared-memory read of a single value; 2-byte reads refill
    ''' only its first two bytes.
    ''' </summary>
    Private FRData(3) As Byte
    Private FCMDType As Byte
    ''' <summary>
    ''' Current command: byte 0 group, 1 code, 2 parameter, 3 axis or packed axes. ReadData replaces
    ''' it with its own read buffer, and the decoders overwrite it with the reply and then zeros.
    ''' </summary>
    Private FCMDData(3) As Byte
    ''' <summary>
    ''' Device index set by ReadData; selects the controller in oAxisCtrl and the row in the DevIP
    ''' tables.
    ''' </summary>
    Private FCtrlSysInd As Byte
    ''' <summary>
    ''' The same device index, used for shared-memory addressing and sCtrlIP rows.
    ''' </summary>
    Private FACInd As Byte
    ''' <summary>
    ''' Axis slot, 0 to 3, whose CMD field carried the command; most parameter reads and the reply
    ''' use this slot.
    ''' </summary>
    Private FAxisInd As Byte
    ''' <summary>
    ''' Axis number from command byte 3, turned into a bit mask by GetAxisInd for the controller.
    ''' </summary>
    Private FAxis As Byte

    ''' <summary>
    ''' Acknowledges without contacting the controller, so the reply comes from whatever Resp
    ''' already holds.
    ''' </summary>
    Public Function FStartSys() As Boolean
        Return True
    End Function
    Public Function FStopSys() As Boolean

        Return True
    End Function
    ''' <summary>
    ''' Parameter byte 1 means the new address was accepted: read 12 bytes (IP, mask and gateway,
    ''' four bytes each) and compare them with the configured ones.
    ''' </summary>
    Public Function FSetIP() As Boolean
        Dim Data(11) As Byte
        Dim i As Integer
        Dim sIP As String
        Dim sMask As String
        Dim sGateWay As String

        If FCMDData(2) = 1 Then '成功
            cSMem._Read(Data, FACInd * offset_Ctrl + SysDataInd.ARM_IP, 12)
            For i = 0 To 11
                DevChangeIPData(FCtrlSysInd, i) = Data(i)
            Next

            ' Each byte is written in decimal without padding.
            sIP = Data(0) & "." & Data(1) & "." & _
                    Data(2) & "." & Data(3)
            sMask = Data(4) & "." & Data(5) & "." & _
                    Data(6) & "." & Data(7)
            sGateWay = Data(8) & "." & Data(9) & "." & _
                    Data(10) & "." & Data(11)

            ' Any difference stores the new values and sets ChangeIP, which makes Decode_Sys
            ' return without a reply and ReadData leave its loop.
            If sCtrlIP(FACInd, 0) <> sIP Or _
               sCtrlIP(FACInd, 1) <> sMask Or _
               sCtrlIP(FACInd, 2) <> sGateWay Then

                DevIP(FCtrlSysInd, 0) = sIP
                DevIP(FCtrlSysInd, 1) = sMask
                DevIP(FCtrlSysInd, 2) = sGateWay

                ChangeInd = FCtrlSysInd
                ChangeIP = True
            End If
        Else
            ' Otherwise the stored IP is cleared and the device parked as Wait: ReadData then
            ' rejects its axis commands and skips polling, and StartConn no longer counts it.
            Ini.WriteINIValue("Device" & FACInd, "IP", "")
            sCtrlIP(FACInd, 0) = ""
            sCtrlIP(FACInd, 3) = "Wait"
        End If

        Return True
    End Function


    ''' <summary>
    ''' Called by ReadData every tenth pass for a connected device, with FCtrlSysInd and FACInd
    ''' already pointing at CI. Fetches the full status, stores it in the ring and publishes where
    ''' it went.
    ''' </summary>
    Public Function FPollAxisSts(ByVal CI As Byte) As Boolean
        ' Two reply bytes then 112 status bytes; the 115 elements leave one spare.
        Dim ttData(114) As Byte
        Dim Flag As Boolean = False
        Dim SendData(111) As Byte
        Dim OKData() As Byte = {0, 0}
        Dim NGData() As Byte = {1, 1}

        Flag = oAxisCtrl(FCtrlSysInd).GetMotionSts(ttData)

        If Flag = True Then
            oAxisCtrl(FCtrlSysInd).Resp(0) = ttData(0)
            oAxisCtrl(FCtrlSysInd).Resp(1) = ttData(1)

            If ttData(0) = 0 Then

                ' The snapshot goes to ring slot LInd: slot k sits at 640 + k × 112, so slot 5
                ' ends at 1311, the end of the device block.
                Array.Copy(ttData, 2, SendData, 0, 112)
                cSMem._Write(SendData, FACInd * offset_Ctrl + SysDataInd.AxisAllData0 + CIPollingDataLInd(CI) * 112, 112)
                ' Reuses the first two bytes of ttData to publish the pair (Ind, LInd) as it stood
                ' before advancing.
                ttData(0) = CIPollingDataInd(CI)
                ttData(1) = CIPollingDataLInd(CI)
                cSMem._Write(ttData, FACInd * offset_Ctrl + SysDataInd.Ind1, 2)

                ' Both start at 0, and the first call moves only Ind, so Ind stays one ahead of
                ' LInd afterwards. Trace of the pair: (0,0), (1,0), (2,1), … (5,4), (0,5), (1,0),
                ' each wrapping at 6; the first two calls both write slot 0.
                If CIPollingDataInd(CI) = 0 And CIPollingDataLInd(CI) = 0 Then
                    CIPollingDataInd(CI) += 1
                Else
                    CIPollingDataInd(CI) += 1
                    CIPollingDataLInd(CI) += 1

                    If CIPollingDataInd(CI) = 6 Then
                        CIPollingDataInd(CI) = 0
                    End If

                    If CIPollingDataLInd(CI) = 6 Then
                        CIPollingDataLInd(CI) = 0
                    End If
                End If

            End If

            ' Written whenever the fetch itself succeeded, even if the reply byte was nonzero and
            ' no snapshot was stored.
            SMem._Write(OKData, FACInd * offset_Ctrl + 638, 2)

        Else
            ' A failed fetch marks the device NG and closes it, which starts ReadData's reconnect
            ' count.
            sCtrlIP(CI, 3) = "NG"
            AxisCtrlDisConn(CI)

            SMem._Write(NGData, FACInd * offset_Ctrl + 638, 2)

        End If

        FPollAxisSts = Flag
    End Function
    ''' <summary>
    ''' Serves GetAllAxisSts and GetAxisSts by copying the status straight into the fixed
    ''' AxisAllData area rather than the ring.
    ''' </summary>
    Public Function FGetAxisSts() As Boolean
        Dim ttData(114) As Byte
        Dim Flag As Boolean = False
        Dim SendData(111) As Byte

        Flag = oAxisCtrl(FCtrlSysInd).GetMotionSts(ttData)

        If Flag = True Then
            oAxisCtrl(FCtrlSysInd).Resp(0) = ttData(0)
            oAxisCtrl(FCtrlSysInd).Resp(1) = ttData(1)
            ' On success the reply is forced to 0,1 instead of the controller's second byte.
            If ttData(0) = 0 Then
                oAxisCtrl(FCtrlSysInd).Resp(0) = 0
                oAxisCtrl(FCtrlSysInd).Resp(1) = 1

                Array.Copy(ttData, 2, SendData, 0, 112)
                ' Only the first 54 of the 112 status bytes are written, which fit before FileInd
                ' at 502.
                cSMem._Write(SendData, FACInd * offset_Ctrl + SysDataInd.AxisAllData, 54)

                Dim Data2(47) As Byte
                ' Status bytes 64 to 111 (ttData 66 to 113) go 112 bytes past AxisAllData, to 560
                ' to 607.
                Array.Copy(ttData, 112 + 2 - 48, Data2, 0, 48)
                cSMem._Write(Data2, FACInd * offset_Ctrl + SysDataInd.AxisAllData + 112, 48)
            End If
        End If
        FGetAxisSts = (Flag)
    End Function
    ''' <summary>
    ''' Reports link state in Sts1 (1 connected, 0 for NG or Wait), and on a connected device also
    ''' fetches the application version.
    ''' </summary>
    Public Function FGetSysSts() As Boolean
        Dim Data(0) As Byte
        Dim TempData(5) As Byte
        Dim APPVer(3) As Byte

        Data(0) = IIf(sCtrlIP(FCtrlSysInd, 3) = "NG" Or sCtrlIP(FCtrlSysInd, 3) = "Wait", 0, 1)
        cSMem._Write(Data, FACInd * offset_Ctrl + SysDataInd.Sts1, 1)

        If Data(0) = 1 Then

            ' A failed version read returns False, so Decode_Sys marks the device NG.
            If oAxisCtrl(FCtrlSysInd).GetAppVer(TempData) = False Then Return False
            ' Skips the two reply bytes and keeps the four version bytes.
            Array.Copy(TempData, 2, APPVer, 0, 4)

            cSMem._Write(APPVer, FACInd * offset_Ctrl + SysDataInd.ARM_APPVer, 4)

        End If
        Return True
    End Function

    ''' <summary>
    ''' Sends the 14 bytes stored from StdOut (398 to 411).
    ''' </summary>
    Public Function FSetSdOut() As Boolean

        Dim Data(13) As Byte
        cSMem._Read(Data, FACInd * offset_Ctrl + SysDataInd.StdOut, 14)

        FSetSdOut = (oAxisCtrl(FCtrlSysInd).SetSdOut(Data, oAxisCtrl(FCtrlSysInd).Resp))

    End Function

    Public Function FGetWR23() As Boolean
        Dim ttData(18) As Byte
        Dim Flag As Boolean = False
        Dim SendData(15) As Byte

        Flag = oAxisCtrl(FCtrlSysInd).GetWR23(ttData)

        If Flag = True Then
            oAxisCtrl(FCtrlSysInd).Resp(0) = ttData(0)
            oAxisCtrl(FCtrlSysInd).Resp(1) = ttData(1)
            If ttData(0) = 0 Then
                Array.Copy(ttData, 2, SendData, 0, 16)
                cSMem._Write(SendData, FACInd * offset_Ctrl + SysDataInd.AxisWR23, 16)
            End If
        End If
        FGetWR23 = (Flag)

    End Function


    ''' <summary>
    ''' The parameter byte passes straight through as the mode.
    ''' </summary>
    Public Function FDisConnServoOff() As Boolean

        FCMDType = FCMDData(2)
        Return oAxisCtrl(FCtrlSysInd).SetDisConnServo(FCMDType, oAxisCtrl(FCtrlSysInd).Resp)
    End Function

    Public Function FWR23WriteToFlash() As Boolean
        Return oAxisCtrl(FCtrlSysInd).WR23WriteToFlash(oAxisCtrl(FCtrlSysInd).Resp)
    End Function

    ''' <summary>
    ''' Sends the six bytes stored at ARM_Mac.
    ''' </summary>
    Public Function FSetMac() As Boolean
        Dim Data(5) As Byte
        cSMem._Read(Data, FACInd * offset_Ctrl + SysDataInd.ARM_Mac, 6)

        FSetMac = (oAxisCtrl(FCtrlSysInd).SetMac(Data, oAxisCtrl(FCtrlSysInd).Resp))

    End Function

    ''' <summary>
    ''' Sends the 16 bytes from ARM_Magic up to ARM_Mac (528 to 543).
    ''' </summary>
    Public Function FSetHWVer() As Boolean
        Dim Data(15) As Byte
        cSMem._Read(Data, FACInd * offset_Ctrl + SysDataInd.ARM_Magic, 16)

        FSetHWVer = (oAxisCtrl(FCtrlSysInd).SetHWVer(Data, oAxisCtrl(FCtrlSysInd).Resp))

    End Function


    ''' <summary>
    ''' Writes 34 version and board bytes over ARM_APPVer through ARM_Mac (516 to 549), replacing
    ''' what FSetMac and FSetHWVer would read.
    ''' </summary>
    Public Function FGetAllVer() As Boolean
        Dim ttData(36) As Byte
        Dim Flag As Boolean = False
        Dim SendData(34) As Byte

        Flag = oAxisCtrl(FCtrlSysInd).GetAllVer(ttData)

        If Flag = True Then
            oAxisCtrl(FCtrlSysInd).Resp(0) = ttData(0)
            oAxisCtrl(FCtrlSysInd).Resp(1) = ttData(1)
            If ttData(0) = 0 Then
                oAxisCtrl(FCtrlSysInd).Resp(0) = 0
                oAxisCtrl(FCtrlSysInd).Resp(1) = 1

                Array.Copy(ttData, 2, SendData, 0, 34)
                cSMem._Write(SendData, FACInd * offset_Ctrl + SysDataInd.ARM_APPVer, 34)
            End If
        End If

        FGetAllVer = (Flag)
    End Function

    ''' <summary>
    ''' Starts a transfer: type 0 for the application code, 1 for the OS code, with the total length
    ''' taken from FileLen.
    ''' </summary>
    Public Function UpDateApplication_Start() As Object

        FCMDType = CByte(IIf(FCMDData(1) = eSys.UpDateApplication_Start, 0, 1))
        cSMem._Read(FRData, FACInd * offset_Ctrl + SysDataInd.FileLen, 4)
        Dim dwLen As UInt32 = BitConverter.ToUInt32(FRData, 0)

        Return oAxisCtrl(FCtrlSysInd).SendFileStart(FCMDType, dwLen, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Sends one chunk: FileLen holds the chunk length and FileInd its index, and the bytes come
    ''' from the area after the device blocks.
    ''' </summary>
    Public Function UpDateApplication_Data() As Object
        Dim FileData() As Byte

        FCMDType = CByte(IIf(FCMDData(1) = eSys.UpDateApplication_Data, 0, 1))
        cSMem._Read(FRData, FACInd * offset_Ctrl + SysDataInd.FileLen, 4)

        ' A length above Integer.MaxValue raises OverflowException in this conversion.
        Dim FCMDLen As Integer = BitConverter.ToUInt32(FRData, 0)

        ' A length of 0 gives an empty array; the mapping sizes the chunk area at 2048 bytes.
        ReDim FileData(FCMDLen - 1)
        cSMem._Read(FRData, FACInd * offset_Ctrl + SysDataInd.FileInd, 4)
        Dim FCMDInd As UInt32 = BitConverter.ToUInt32(FRData, 0)


        cSMem._Read(FileData, offset_Ctrl * (NumDevice + 1), FCMDLen)


        Return oAxisCtrl(FCtrlSysInd).SendFileData(FCMDType, FCMDInd, FileData, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Ends the transfer with the same application or OS type selection.
    ''' </summary>
    Public Function UpDateApplication_End() As Object

        FCMDType = CByte(IIf(FCMDData(1) = eSys.UpDateApplication_End, 0, 1))
        Return oAxisCtrl(FCtrlSysInd).SendFileEnd(FCMDType, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    Public Function FCloseSys() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Ends the controller's TCP session; the result becomes the command's success flag.
    ''' </summary>
    Public Function FCloseTCP() As Boolean

        Return oAxisCtrl(FCtrlSysInd).eTCPEnd()
    End Function

    ''' <summary>
    ''' Turns an axis number into a controller bit mask: 0→1, 1→2, 2→4, 3→8, 4→&amp;HF for all four;
    ''' any other value gives 0.
    ''' </summary>
    Private Function GetAxisInd(ByVal Axis As Byte) As Byte

        GetAxisInd = 0
        Select Case Axis
            Case 0
                GetAxisInd = 1
            Case 1
                GetAxisInd = 2
            Case 2
                GetAxisInd = 4
            Case 3
                GetAxisInd = 8
            Case 4
                GetAxisInd = &HF
        End Select
        Return (GetAxisInd)
    End Function

    Public Function FServo() As Boolean

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)
        Return oAxisCtrl(FCtrlSysInd).SetServo(GetAxisInd(FAxis), FCMDType, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    Public Function FAxisStop() As Boolean

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)
        Return oAxisCtrl(FCtrlSysInd).AxisStop(GetAxisInd(FAxis), FCMDType, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Limits are read from the FAxisInd slot at offsets 4 and 0, while the target mask comes from
    ''' byte 3.
    ''' </summary>
    Public Function FSoftLimit() As Boolean

        Dim MData As Integer
        Dim PData As Integer

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.SM + 4, 4)
        PData = BitConverter.ToInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.SM + 0, 4)
        MData = BitConverter.ToInt32(FRData, 0)
        Return oAxisCtrl(FCtrlSysInd).SetSoftLimit(GetAxisInd(FAxis), PData, MData, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Same call as FEnc but with selector 0 and the CMDPos field; FEnc passes 1 and the Enc field.
    ''' </summary>
    Public Function FCMD() As Boolean

        Dim i As Integer
        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.CMDPos, 4)
        i = BitConverter.ToInt32(FRData, 0)
        Return oAxisCtrl(FCtrlSysInd).SetPosition(GetAxisInd(FAxis), 0, i, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    Public Function FEnc() As Boolean

        Dim i As Integer
        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.Enc, 4)
        i = BitConverter.ToInt32(FRData, 0)
        Return oAxisCtrl(FCtrlSysInd).SetPosition(GetAxisInd(FAxis), 1, i, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    Public Function FAlarmRest() As Boolean

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)
        Return oAxisCtrl(FCtrlSysInd).AlarmRest(GetAxisInd(FAxis), oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    Public Function FDeviationCounterClear() As Boolean

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)
        Return oAxisCtrl(FCtrlSysInd).DeviationCounterClear(GetAxisInd(FAxis), oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Reads target TP and speeds SV, DV, AC and DC from the command's slot and passes byte 2 as
    ''' the move type.
    ''' </summary>
    Public Function FTC() As Boolean

        Dim Pos As Int32
        Dim SV As UInt32
        Dim DV As UInt32
        Dim AC As UInt32
        Dim DC As UInt32

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TP, 4)
        Pos = BitConverter.ToInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.SV, 4)
        SV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.DV, 4)
        DV = BitConverter.ToUInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.AC, 4)
        AC = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.DC, 4)
        DC = BitConverter.ToUInt32(FRData, 0)

        Return oAxisCtrl(FCtrlSysInd).MoveTC(GetAxisInd(FAxis), FCMDType, Pos, SV, DV, AC, DC, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Same as FTC with JK and DJ added.
    ''' </summary>
    Public Function FSC() As Boolean

        Dim Pos As Int32
        Dim SV As UInt32
        Dim DV As UInt32
        Dim AC As UInt32
        Dim DC As UInt32
        Dim JK As UInt32
        Dim DJ As UInt32

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TP, 4)
        Pos = BitConverter.ToInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.SV, 4)
        SV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.DV, 4)
        DV = BitConverter.ToUInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.AC, 4)
        AC = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.DC, 4)
        DC = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.JK, 4)
        JK = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.DJ, 4)
        DJ = BitConverter.ToUInt32(FRData, 0)

        Return oAxisCtrl(FCtrlSysInd).MoveSC(GetAxisInd(FAxis), FCMDType, Pos, SV, DV, AC, DC, JK, DJ, oAxisCtrl(FCtrlSysInd).Resp)

    End Function


    ''' <summary>
    ''' Two-axis move: byte 3 packs both axes, the high nibble the first and the low nibble the
    ''' second, so 0x12 gives axes 1 and 2. Each target comes from its own axis's TP, but speeds
    ''' come from the first axis only.
    ''' </summary>
    Public Function FMove2Line() As Boolean
        Dim SV As UInt32
        Dim DV As UInt32
        Dim AC As UInt32
        Dim sP1 As Int32
        Dim sP2 As Int32

        Dim DC As UInt32
        Dim JK As UInt32
        Dim DJ As UInt32

        Dim Type As Byte = 0
        Dim SelectData As Byte
        Dim InpAxis1 As Byte
        Dim InpAxis2 As Byte

        ' Parameter 1 also loads JK and DJ; any other value sends them as 0.
        SelectData = FCMDData(2)

        InpAxis1 = CByte(FCMDData(3) \ 16)
        InpAxis2 = CByte(FCMDData(3) Mod 16)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.TP, 4)
        sP1 = BitConverter.ToInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis2 * offset_Axis + AxisDataInd.TP, 4)
        sP2 = BitConverter.ToInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.SV, 4)
        SV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.DV, 4)
        DV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.AC, 4)
        AC = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.DC, 4)
        DC = BitConverter.ToUInt32(FRData, 0)

        If SelectData = 1 Then
            cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.JK, 4)
            JK = BitConverter.ToUInt32(FRData, 0)
            cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.DJ, 4)
            DJ = BitConverter.ToUInt32(FRData, 0)
        End If

        ' Type is always 0 here.
        Return oAxisCtrl(FCtrlSysInd).Move2Line(GetAxisInd(InpAxis1), GetAxisInd(InpAxis2), SelectData, Type, sP1, sP2, SV, DV, AC, DC, JK, DJ, oAxisCtrl(FCtrlSysInd).Resp)

    End Function


    ''' <summary>
    ''' Offset comes from TP, and the four 16-bit homing words follow at HomeConfig +0, +2, +4 and
    ''' +6.
    ''' </summary>
    Public Function FSearchHome() As Boolean

        Dim SV As UInt32
        Dim DV As UInt32
        Dim AC As UInt32
        Dim DC As UInt32
        Dim LDV As UInt32
        Dim Offset As Int32

        Dim HomeConfig1 As UShort
        Dim HomeConfig2 As UShort
        Dim HomeFilter As UShort
        Dim HomeWR2 As UShort

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TP, 4)
        Offset = BitConverter.ToInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.SV, 4)
        SV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.DV, 4)
        DV = BitConverter.ToUInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.LDV, 4)
        LDV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.AC, 4)
        AC = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.DC, 4)
        DC = BitConverter.ToUInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.HomeConfig, 2)
        HomeConfig1 = BitConverter.ToUInt16(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.HomeConfig + 2, 2)
        HomeConfig2 = BitConverter.ToUInt16(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.HomeConfig + 4, 2)
        HomeWR2 = BitConverter.ToUInt16(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.HomeConfig + 6, 2)

        ' Only bytes 0 and 1 of FRData are refreshed by the 2-byte reads, and ToUInt16 uses only
        ' those.
        HomeFilter = BitConverter.ToUInt16(FRData, 0)
        Return oAxisCtrl(FCtrlSysInd).SearchHome(GetAxisInd(FAxis), FCMDType, HomeConfig1, HomeConfig2, HomeWR2, HomeFilter, Offset, SV, DV, AC, DC, LDV, oAxisCtrl(FCtrlSysInd).Resp)

    End Function


    ''' <summary>
    ''' Byte 2 packs two digits: tens give Type and units give SelectData, so 21 gives Type 2 and
    ''' SelectData 1. All parameters come from the slot named by byte 3, not from FAxisInd.
    ''' </summary>
    Public Function FVelocityMode() As Boolean
        Dim SV As UInt32
        Dim DV As UInt32
        Dim AC As UInt32
        Dim DC As UInt32
        Dim JK As UInt32
        Dim DJ As UInt32

        Dim Type As Byte = 0
        Dim SelectData As Byte
        Dim InpAxis1 As Byte


        InpAxis1 = FCMDData(3)
        Type = CByte(FCMDData(2) \ 10)
        SelectData = CByte(FCMDData(2) Mod 10)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.SV, 4)
        SV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.DV, 4)
        DV = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.AC, 4)
        AC = BitConverter.ToUInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.DC, 4)
        DC = BitConverter.ToUInt32(FRData, 0)

        If SelectData = 1 Then
            cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.JK, 4)
            JK = BitConverter.ToUInt32(FRData, 0)
            cSMem._Read(FRData, FACInd * offset_Ctrl + InpAxis1 * offset_Axis + AxisDataInd.DJ, 4)
            DJ = BitConverter.ToUInt32(FRData, 0)
        End If

        Return oAxisCtrl(FCtrlSysInd).VelocityMode(GetAxisInd(InpAxis1), SelectData, Type, SV, DV, AC, DC, JK, DJ, oAxisCtrl(FCtrlSysInd).Resp)

    End Function


    ''' <summary>
    ''' Byte 2 selects the value kind; the four returned bytes are written into DV of the axis from
    ''' byte 3.
    ''' </summary>
    Public Function FGetSpeedValue() As Boolean

        Dim ttData(5) As Byte
        Dim InpAxis As Byte
        Dim SelectType As Byte
        Dim Flag As Boolean = False
        Dim SendData(3) As Byte

        SelectType = FCMDData(2)
        InpAxis = FCMDData(3)

        Flag = oAxisCtrl(FCtrlSysInd).GetSpeedValue(SelectType, GetAxisInd(InpAxis), ttData)

        If Flag = True Then
            oAxisCtrl(FCtrlSysInd).Resp(0) = ttData(0)
            oAxisCtrl(FCtrlSysInd).Resp(1) = ttData(1)
            If ttData(0) = 0 Then
                Array.Copy(ttData, 2, SendData, 0, 4)
                cSMem._Write(SendData, FACInd * offset_Ctrl + InpAxis * offset_Axis + AxisDataInd.DV, 4)
            End If
        End If
        FGetSpeedValue = (Flag)

    End Function


    ''' <summary>
    ''' Passes the command code itself (byte 1) and the parameter byte, so one handler covers SP0 to
    ''' SLM.
    ''' </summary>
    Public Function FWR2() As Boolean

        FAxis = FCMDData(3)

        Return oAxisCtrl(FCtrlSysInd).WriteWR2(GetAxisInd(FAxis), FCMDData(1), FCMDData(2), oAxisCtrl(FCtrlSysInd).Resp)

    End Function
    ''' <summary>
    ''' Same scheme for DPMD to AVTRI.
    ''' </summary>
    Public Function FWR3() As Boolean
        FAxis = FCMDData(3)
        Return oAxisCtrl(FCtrlSysInd).WriteWR3(GetAxisInd(FAxis), FCMDData(1), FCMDData(2), oAxisCtrl(FCtrlSysInd).Resp)

    End Function


    Public Function FTriggerConfig() As Boolean

        Dim TriggerPos As Int32
        Dim TriggerMRm As UInt16
        Dim TriggerPIO2 As UInt16
        Dim TriggerStep As Int32
        Dim TriggerNum As Int32

        FCMDType = FCMDData(2)
        FAxis = FCMDData(3)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TriggerPos, 4)
        TriggerPos = BitConverter.ToInt32(FRData, 0)

        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TriggerMRm, 2)
        TriggerMRm = BitConverter.ToUInt16(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TriggerPIO2, 2)
        TriggerPIO2 = BitConverter.ToUInt16(FRData, 0)

        ' TriggerStep sits 4 bytes before TriggerPos (offset 56) and TriggerNum 12 bytes after it
        ' (offset 72), in the gaps between the named fields.
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TriggerPos - 4, 4)
        TriggerStep = BitConverter.ToInt32(FRData, 0)
        cSMem._Read(FRData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.TriggerPos + 12, 4)
        TriggerNum = BitConverter.ToInt32(FRData, 0)

        Return oAxisCtrl(FCtrlSysInd).SetTriggerConfigMultiple(GetAxisInd(FAxis), FCMDType, TriggerPos, TriggerMRm, TriggerPIO2, TriggerStep, TriggerNum, oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    Public Function FTriggerClear() As Boolean
        FAxis = FCMDData(3)
        Return oAxisCtrl(FCtrlSysInd).ResetTrigger(GetAxisInd(FAxis), oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Clears the two-axis state; no axis mask is sent.
    ''' </summary>
    Public Function FClear2Line() As Boolean

        FAxis = FCMDData(3)

        Return oAxisCtrl(FCtrlSysInd).Clear2Line(oAxisCtrl(FCtrlSysInd).Resp)

    End Function

    ''' <summary>
    ''' Copies one axis's share of the full status: 12 bytes at 2 + 12 × FAxisInd into its Sts
    ''' field, and 4 bytes at 66 + 4 × FAxisInd to Sts − 8 (offset 68). For axis 2 that is ttData 26
    ''' to 37 and 74 to 77.
    ''' </summary>
    Public Function FGetSingleAxisSts() As Boolean
        Dim ttData(114) As Byte
        Dim SendData(11) As Byte
        Dim Flag As Boolean = False


        Flag = oAxisCtrl(FCtrlSysInd).GetMotionSts(ttData)

        If Flag = True Then
            oAxisCtrl(FCtrlSysInd).Resp(0) = ttData(0)
            oAxisCtrl(FCtrlSysInd).Resp(1) = ttData(1)
            If ttData(0) = 0 Then
                Array.Copy(ttData, 12 * FAxisInd + 2, SendData, 0, 12)
                cSMem._Write(SendData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.Sts, 12)

                Dim Data2(3) As Byte
                Array.Copy(ttData, 114 - 48 + FAxisInd * 4, Data2, 0, 4)
                SMem._Write(Data2, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.Sts - 8, 4)

            End If
        End If
        FGetSingleAxisSts = (Flag)
    End Function


    ''' <summary>
    ''' Handles a waiting system command for device CI; ReadData has already set FCMDData,
    ''' FCtrlSysInd and FACInd.
    ''' </summary>
    Private Sub Decode_Sys(ByVal CI As Integer)

        Dim Flag As Boolean = True
        Dim i As Integer

        ' Axis-group commands and unknown codes in the system slot run no handler but still get a
        ' reply and are cleared below.
        If FCMDData(0) = eCmd.Sys Then
            Select Case (FCMDData(1))

                Case eSys.StartSys
                    Flag = (FStartSys())
                Case eSys.StopSys
                    Flag = FStopSys()
                Case eSys.SetIP
                    Flag = FSetIP()

                Case eSys.GetAllAxisSts
                    Flag = FGetAxisSts()
                Case eSys.GetSysSts
                    Flag = FGetSysSts()
                Case eSys.SetSdOut
                    Flag = FSetSdOut()

                Case eSys.GetWR23
                    Flag = FGetWR23()
                Case eSys.DisConnServoOff
                    Flag = FDisConnServoOff()
                Case eSys.WR23WriteToFlash
                    Flag = FWR23WriteToFlash()

                Case eSys.SetMac
                    Flag = FSetMac()
                Case eSys.SetHWVer
                    Flag = FSetHWVer()
                Case eSys.GetAllVer
                    Flag = FGetAllVer()

                Case eSys.UpDateApplication_Start, eSys.UpDateOS_Start
                    Flag = (UpDateApplication_Start())
                Case eSys.UpDateApplication_Data, eSys.UpDateOS_Data
                    Flag = (UpDateApplication_Data())
                Case eSys.UpDateApplication_End, eSys.UpDateOS_End
                    Flag = (UpDateApplication_End())

                Case eSys.CloseSys
                    Flag = (FCloseSys())
                Case eSys.CloseTCP
                    Flag = (FCloseTCP())

            End Select
        ElseIf FCMDData(0) = eCmd.Axis Then

        End If
        ' After a changed IP the command is left unanswered and not cleared; the worker exits
        ' right after.
        If Me.ChangeIP = True Then
            Exit Sub

        Else
            ' A failed handler counts as a lost link: the device becomes NG, TCP is closed and the
            ' reply is 3,1.
            If Flag = False Then
                sCtrlIP(CI, 3) = "NG"
                AxisCtrlDisConn(CI)

                FCMDData(0) = 3
                FCMDData(1) = 1
            Else

                ' Success replies with the controller's Resp bytes as they stand after the
                ' handler.
                FCMDData(0) = oAxisCtrl(FCtrlSysInd).Resp(0)
                FCMDData(1) = oAxisCtrl(FCtrlSysInd).Resp(1)


            End If
        End If
        ' The reply is written first, then the command bytes are zeroed so the slot reads as idle.
        cSMem._Write(FCMDData, FACInd * offset_Ctrl + SysDataInd.Resp, 2)

        For i = 0 To 3
            FCMDData(i) = 0
        Next
        cSMem._Write(FCMDData, FACInd * offset_Ctrl + SysDataInd.CMD, 4)

    End Sub

    ''' <summary>
    ''' Handles a waiting command in axis slot FAxisInd of device CI. Only the Axis group is
    ''' answered; any other group leaves the slot's 255,255 in place, so it is read again on the
    ''' next pass.
    ''' </summary>
    Private Sub Decode_Axis(ByVal CI As Integer)

        Dim Flag As Boolean = True

        If FCMDData(0) = eCmd.Sys Then
            Exit Sub

        ElseIf FCMDData(0) = eCmd.Axis Then
            Select Case (FCMDData(1))
                Case eAxis.Servo
                    Flag = FServo()
                Case eAxis.AxisStop
                    Flag = FAxisStop()
                Case eAxis.SoftLimit
                    Flag = FSoftLimit()
                Case eAxis.PositionCMD
                    Flag = FCMD()
                Case eAxis.Encoder
                    Flag = FEnc()
                Case eAxis.AlarmClear
                    Flag = FAlarmRest()
                Case eAxis.DeviationCounterClear
                    Flag = FDeviationCounterClear()
                Case eAxis.MoveTC
                    Flag = FTC()
                Case eAxis.MoveSC
                    Flag = FSC()
                Case eAxis.Move2Line
                    Flag = FMove2Line()
                Case eAxis.SearchHome
                    Flag = FSearchHome()
                Case eAxis.VelocityMode
                    Flag = FVelocityMode()
                Case eAxis.GetSpeedValue
                    Flag = FGetSpeedValue()

                Case eAxis.SP0, eAxis.SP1, eAxis.SP2, eAxis.INP, eAxis.ALM, eAxis.HLM, eAxis.SLM
                    Console.WriteLine("FWR2")
                    Flag = FWR2()
                Case eAxis.DPMD, eAxis.DPL, eAxis.DIRL, eAxis.DPINV, eAxis.PIMD, eAxis.PIL, eAxis.PIINV, eAxis.LMINV, eAxis.AVTRI
                    Flag = FWR3()
                Case eAxis.TriggerConfig
                    Flag = FTriggerConfig()
                Case eAxis.TriggerClear
                    Flag = FTriggerClear()

                Case eAxis.GetAxisSts
                    Flag = FGetAxisSts()
                Case eAxis.Clear2Line
                    Flag = FClear2Line()
                Case eAxis.GetSingleAxisSts
                    Flag = FGetSingleAxisSts()

            End Select

            If Flag = False Then
                sCtrlIP(CI, 3) = "NG"
                AxisCtrlDisConn(CI)

                FCMDData(0) = 3
                FCMDData(1) = 1
            Else
                FCMDData(0) = oAxisCtrl(FCtrlSysInd).Resp(0)
                FCMDData(1) = oAxisCtrl(FCtrlSysInd).Resp(1)

            End If

            cSMem._Write(FCMDData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.Resp, 2)

            Dim i As Integer
            For i = 0 To 3
                FCMDData(i) = 0
            Next
            cSMem._Write(FCMDData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.CMD, 4)
        End If

    End Sub


    ''' <summary>
    ''' Worker loop: each pass sleeps 1 ms and then serves every device, until StopConn or ChangeIP
    ''' ends it.
    ''' </summary>
    Private Sub ReadData()
        Dim ttData(3) As Byte
        Dim ErrInfo As String = ""
        Dim CheckConn As Boolean

        CheckConn = False
        While Me.bConnStop = False
            System.Threading.Thread.Sleep(1)

            ' Timeout changes are applied here, so controllers are reconfigured only from the
            ' worker thread.
            If ChangeTimeOut = True Then
                Dim j As Integer
                For j = 0 To (NumDevice - 1)


                    oAxisCtrl(j).TimeOut = TimeOut
                    oAxisCtrl(j).iReTryMax = RetryCnt

                Next


                ChangeTimeOut = False

            End If

            If Me.ChangeIP = True Then
                Exit While

            End If

            Dim i As Integer
            For i = 0 To (NumDevice - 1)

                ' Checked per device, so StopConn takes effect between devices within a pass.
                If bConnStop = True Then
                    Exit While

                End If

                ' Devices with no state, never configured or cleared, are skipped entirely.
                If sCtrlIP(i, 3) = "" Then
                    Continue For

                Else

                    If sCtrlIP(i, 3) = "NG" Then '斷線重連

                        ' After 1000 passes in NG a reconnect is tried and the counter restarts;
                        ' commands for the device are still handled in between.
                        sCtrlIP(i, 4) = CInt(sCtrlIP(i, 4)) + 1
                        If CInt(sCtrlIP(i, 4)) >= 1000 Then
                            sCtrlIP(i, 3) = IIf(AxisCtrlConn(i, ErrInfo) = False, "NG", "OK")
                            sCtrlIP(i, 4) = 0
                        End If

                    End If

                    ' Both indexes point at this device for every handler called below.
                    FCtrlSysInd = i
                    FACInd = i
                    cSMem._Read(ttData, FACInd * offset_Ctrl + SysDataInd.Resp, 2)
                    ' The system slot is checked first; 255,255 in Resp means a command is waiting
                    ' in CMD.
                    If ttData(0) = 255 And ttData(1) = 255 Then

                        cSMem._Read(ttData, FACInd * offset_Ctrl + SysDataInd.CMD, 4)
                        ' This assigns the array itself, so FCMDData and ttData are one buffer
                        ' from here on; later reads into ttData change FCMDData, and the zeros a
                        ' decoder writes land in ttData.
                        FCMDData = ttData

                        Decode_Sys(i)

                        If ChangeIP = True Then
                            Exit While
                        End If
                    End If


                    If ChangeIP = True Then
                        Exit While
                    End If

                    For x As Integer = 0 To 3
                        FAxisInd = x

                        ' While the link is down, every axis slot is answered 3,1 and cleared on
                        ' every pass, pending or not, so axis commands fail at once.
                        If (sCtrlIP(i, 3) = "NG" Or sCtrlIP(i, 3) = "Wait") Then
                            FCMDData(0) = 3
                            FCMDData(1) = 1
                            cSMem._Write(FCMDData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.Resp, 2)
                            For y As Integer = 0 To 3
                                FCMDData(y) = 0
                            Next
                            cSMem._Write(FCMDData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.CMD, 4)


                        Else

                            cSMem._Read(ttData, FACInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.Resp, 2)
                            If ttData(0) = 255 And ttData(1) = 255 Then
                                ' FCtrlSysInd addresses the block here; it equals FACInd.
                                cSMem._Read(ttData, FCtrlSysInd * offset_Ctrl + FAxisInd * offset_Axis + AxisDataInd.CMD, 4)
                                FCMDData = ttData
                                Decode_Axis(i)
                            End If
                        End If
                    Next

                    ' No polling for lost or waiting devices.
                    If sCtrlIP(i, 3) = "NG" Or sCtrlIP(i, 3) = "Wait" Then
                        Continue For
                    End If

                    ' Every tenth pass for this device refreshes the status ring.
                    CIPolling(i) += 1
                    If CIPolling(i) >= 10 Then
                        FPollAxisSts(i)
                        CIPolling(i) = 0
                        Continue For

                    End If

                End If
            Next


        End While
        ' Set on every exit path, including ChangeIP.
        Me.CloseFinish = True

    End Sub

    ''' <summary>
    ''' Per-device counters: passes since the last poll, then the ring position published as Ind,
    ''' then the slot written next.
    ''' </summary>
    Private CIPolling(NumDevice - 1) As Integer
    Private CIPollingDataInd(NumDevice - 1) As Integer
    Private CIPollingDataLInd(NumDevice - 1) As Integer

End Class
