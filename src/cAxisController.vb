''' <summary>
''' Builds text commands for a networked motion controller and passes them to the inherited
''' SendCommand, whose Boolean result each method returns unchanged. Every command is a
''' hyphen-separated list of two-digit lowercase hex bytes: a category byte from CMD_Type, a
''' sub-command byte from CMD_Sys or CMD_Motion, and then the parameters in a fixed order that
''' differs from command to command. Multi-byte integers are split with BitConverter.GetBytes, so
''' they are sent in the host's byte order, which is least significant byte first on little-endian
''' machines. Each call passes the caller's ByRef buffer and a per-command number to SendCommand.
''' None of the methods reads or writes the fields declared in this class.
''' </summary>
Public Class cAxisController
    Inherits cTCP

    Private Addr As Integer
    Private IP As String
    Public bACK As Boolean
    ''' <summary>
    ''' Holds four status records, indices 0 through 3, because a VB array bound is the upper index
    ''' and not the count.
    ''' </summary>
    Public sAxisSts(3) As _AxisSts
    ''' <summary>
    ''' Holds two bytes, indices 0 and 1.
    ''' </summary>
    Public Resp(1) As Byte
    'Class này xử lý giao tiếp với thiết bị qua mạng
    Public Enum CMD_Type
        eSys = 1
        eMotion = 2
    End Enum

    ''' <summary>
    ''' Each value becomes the second field of a system command, written as two hex digits. For
    ''' example, eSendFileStart (200) is sent as "c8" and eTCPEnd (251) as "fb".
    ''' </summary>
    Public Enum CMD_Sys
        eSetIP = 1
        eGetAppVer = 2

        eSetSdOut = 52
        eGetWR23 = 53
        eSetDisConnServo = 54
        eWR23WriteToFlash = 55

        eShowMsg = 100
        eWriteLog = 101
        eSetMac = 150
        eSetHWVer = 151
        eGetAllVer = 152

        eSendFileStart = 200
        eSendFileData = 201
        eSendFileEnd = 202
        eAppEnd = 250
        eTCPEnd = 251
    End Enum

    ''' <summary>
    ''' Each value is the second field of a motion command. Some numbers repeat values in CMD_Sys,
    ''' for example 200 here and eSendFileStart there. The category byte before it keeps them apart:
    ''' "02-c8" is a motion command and "01-c8" is a system command.
    ''' </summary>
    Public Enum CMD_Motion
        eSetServo = 1
        eAxisStop = 2
        eSetSoftLimit = 3
        eSetPosition = 4
        eAlarmRest = 5
        eDeviationCounterClear = 6
        eMoveTC = 50
        eMoveSC = 51
        eMove2Line = 52
        eSearchHome = 53
        eVelocityMode = 54
        eGetSpeedValue = 55
        eWriteWR2 = 100
        eWriteWR3 = 101
        eTriggerConfig = 102
        eTriggerClear = 103
        eTriggerConfigMultiple = 104
        eGetAxisSts = 200
        eClear2Line = 201
    End Enum

    ''' <summary>
    ''' Status record for one axis. CMDPos and Encoder are signed 32-bit values, ErrCode is 16-bit
    ''' and the rest are flags. No method in this class fills it.
    ''' </summary>
    Public Structure _AxisSts
        Dim CMDPos As Int32
        Dim Encoder As Int32
        Dim bDriver As Boolean
        Dim bError As Boolean
        Dim ErrCode As Short
        Dim bServo As Boolean
        Dim bServoAlarm As Boolean
        Dim bInp As Boolean
        Dim bServoReady As Boolean
        Dim bOrg As Boolean
        Dim bHLMT1 As Boolean
        Dim bHLMT0 As Boolean
        Dim bEZ As Boolean
        Dim bEMG As Boolean
    End Structure

#Region "SYS"
    Public Function SetIP(ByVal _Data() As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        ' The CInt cast followed by ToString("x2") prints each enum value as two lowercase hex
        ' digits, so this header is "01-01". Each of the twelve loop iterations then appends
        ' "-hh", which gives a 41-character string. _Data must have at least 12 elements, or
        ' indexing throws IndexOutOfRangeException. Any extra elements are ignored.
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSetIP).ToString("x2")
        For i = 0 To 11
            stringCMD = stringCMD + "-" + _Data(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends only the header "01-02". It passes 6 as SendCommand's third argument, where most
    ''' commands here pass 2.
    ''' </summary>
    Public Function GetAppVer(ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eGetAppVer).ToString("x2")
        Return SendCommand(stringCMD, reData, 6)
    End Function

    ''' <summary>
    ''' Sends header "01-34", because 52 is hex 34, followed by exactly 14 bytes taken from SdOut(0)
    ''' through SdOut(13). A shorter array throws IndexOutOfRangeException before anything is sent.
    ''' </summary>
    Public Function SetSdOut(ByVal SdOut() As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSetSdOut).ToString("x2")
        For i = 0 To 13
            stringCMD = stringCMD + "-" + SdOut(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends header "01-35" and passes 18 as SendCommand's third argument.
    ''' </summary>
    Public Function GetWR23(ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eGetWR23).ToString("x2")
        Return SendCommand(stringCMD, reData, 18)
    End Function

    ''' <summary>
    ''' Sends header "01-36" followed by the single byte Sts.
    ''' </summary>
    Public Function SetDisConnServo(ByVal Sts As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSetDisConnServo).ToString("x2")
        stringCMD = stringCMD + "-" + Sts.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends only the header "01-37" and takes no parameters.
    ''' </summary>
    Public Function WR23WriteToFlash(ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eWR23WriteToFlash).ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' The method has the same name as the enum member, but the qualified reference
    ''' CMD_Sys.eShowMsg keeps the two apart. The command sent is "01-64" followed by Sts.
    ''' </summary>
    Public Function eShowMsg(ByVal Sts As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eShowMsg).ToString("x2")
        stringCMD = stringCMD + "-" + Sts.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends "01-65" followed by the single byte Sts.
    ''' </summary>
    Public Function WriteLog(ByVal Sts As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eWriteLog).ToString("x2")
        stringCMD = stringCMD + "-" + Sts.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends "01-96" followed by Mac(0) through Mac(5). The array needs at least six elements.
    ''' </summary>
    Public Function SetMac(ByVal Mac() As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSetMac).ToString("x2")
        For i = 0 To 5
            stringCMD = stringCMD + "-" + Mac(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends "01-97" followed by the first 16 bytes of HWVer. The array needs at least 16 elements.
    ''' </summary>
    Public Function SetHWVer(ByVal HWVer() As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSetHWVer).ToString("x2")
        For i = 0 To 15
            stringCMD = stringCMD + "-" + HWVer(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends only the header "01-98". It passes 36 as the third argument, the second largest value
    ''' used in this class.
    ''' </summary>
    Public Function GetAllVer(ByRef AllVer() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eGetAllVer).ToString("x2")
        Return SendCommand(stringCMD, AllVer, 36)
    End Function

    ''' <summary>
    ''' Opens a file transfer with header "01-c8", the FileType byte and FileLen as four bytes. For
    ''' example, FileLen = 1000 (hex 3E8) is sent as "e8-03-00-00" on a little-endian host.
    ''' </summary>
    Public Function SendFileStart(ByVal FileType As Byte, ByVal FileLen As UInt32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSendFileStart).ToString("x2")
        stringCMD = stringCMD + "-" + FileType.ToString("x2")
        fb = BitConverter.GetBytes(FileLen)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends one chunk of a file in this layout: header "01-c9", FileType, the 4-byte ind, a 2-byte
    ''' chunk length, and then every byte of fData. No method in this class enforces an order among
    ''' the start, data and end calls; each call is independent.
    ''' </summary>
    Public Function SendFileData(ByVal FileType As Byte, ByVal ind As UInt32, ByVal fData() As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        Dim _fLen As UInt16
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSendFileData).ToString("x2")
        stringCMD = stringCMD + "-" + FileType.ToString("x2")
        fb = BitConverter.GetBytes(ind)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        ' CUShort is a checked conversion, so a chunk longer than 65535 bytes throws
        ' OverflowException here, before anything is sent. A Nothing array throws
        ' NullReferenceException when Length is read.
        _fLen = CUShort(fData.Length)
        ' For example, a 3-byte chunk adds "03-00". An empty array adds "00-00", and the loop
        ' below then appends no data.
        fb = BitConverter.GetBytes(_fLen)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        For i = 0 To fData.Length - 1
            stringCMD = stringCMD + "-" + fData(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Closes a transfer with header "01-ca" followed by the FileType byte.
    ''' </summary>
    Public Function SendFileEnd(ByVal FileType As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eSendFileEnd).ToString("x2")
        stringCMD = stringCMD + "-" + FileType.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' The command string consists only of the two header bytes, "01-fa".
    ''' </summary>
    Public Function eAppEnd(ByVal Axis As Byte, ByVal Sts As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eAppEnd).ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function


    ''' <summary>
    ''' The caller supplies no buffer. The local 4-element array goes to SendCommand and is
    ''' discarded afterward, so only the Boolean result reaches the caller.
    ''' </summary>
    Public Function eTCPEnd() As Boolean
        Dim stringCMD As String
        Dim reData(3) As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eSys).ToString("x2") + "-" + CInt(cAxisController.CMD_Sys.eTCPEnd).ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

#End Region

#Region "MOTION"
    ''' <summary>
    ''' Sends "02-01", then Axis, then Sts, in the same order as the parameters.
    ''' </summary>
    Public Function SetServo(ByVal Axis As Byte, ByVal Sts As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eSetServo).ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        stringCMD = stringCMD + "-" + Sts.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' The bytes go out in a different order from the parameters: CMDType comes first and Axis
    ''' second. For example, Axis = 3 and CMDType = 1 give "02-02-01-03".
    ''' </summary>
    Public Function AxisStop(ByVal Axis As Byte, ByVal CMDType As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eAxisStop).ToString("x2")
        stringCMD = stringCMD + "-" + CMDType.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends header "02-03" and Axis, then PData and MData as four bytes each. Signed values use
    ''' two's complement, so PData = -1 is sent as "ff-ff-ff-ff".
    ''' </summary>
    Public Function SetSoftLimit(ByVal Axis As Byte, ByVal PData As Int32, ByVal MData As Int32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eSetSoftLimit).ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        fb = BitConverter.GetBytes(PData)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(MData)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends header "02-04", then CMDType, then Axis, then Pos as four bytes. CMDType comes before
    ''' Axis, as in AxisStop.
    ''' </summary>
    Public Function SetPosition(ByVal Axis As Byte, ByVal CMDType As Byte, ByVal Pos As Int32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eSetPosition).ToString("x2")
        stringCMD = stringCMD + "-" + CMDType.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        fb = BitConverter.GetBytes(Pos)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends "02-05" followed by the single Axis byte.
    ''' </summary>
    Public Function AlarmRest(ByVal Axis As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eAlarmRest).ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends "02-06" followed by the single Axis byte.
    ''' </summary>
    Public Function DeviationCounterClear(ByVal Axis As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eDeviationCounterClear).ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' The parameters are CMDType, then Axis, then five 4-byte values, so 20 bytes follow the
    ''' header. Axis is a Short, and Short.ToString("x2") pads to at least two digits without
    ''' truncating. Values 0 to 255 therefore give one byte, 256 gives "100", and -1 gives "ffff".
    ''' Those longer fields change how the string is laid out. TP is signed: TP = -100 is sent as
    ''' "9c-ff-ff-ff".
    ''' </summary>
    Public Function MoveTC(ByVal Axis As Short, ByVal CMDType As Byte, ByVal TP As Int32, ByVal SV As UInt32, ByVal DV As UInt32, ByVal AC As UInt32, ByVal DC As UInt32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eMoveTC).ToString("x2") + "-" + CMDType.ToString("x2") + "-" + Axis.ToString("x2")
        fb = BitConverter.GetBytes(TP)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(SV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(AC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Uses the same layout as MoveTC, header "02-33" instead of "02-32", with JK and DJ appended.
    ''' That makes 28 bytes after CMDType and Axis. The same Short-formatting rule applies to Axis.
    ''' </summary>
    Public Function MoveSC(ByVal Axis As Short, ByVal CMDType As Byte, ByVal TP As Int32, ByVal SV As UInt32, ByVal DV As UInt32, ByVal AC As UInt32, ByVal DC As UInt32, ByVal JK As UInt32, ByVal DJ As UInt32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eMoveSC).ToString("x2") + "-" + CMDType.ToString("x2") + "-" + Axis.ToString("x2")
        fb = BitConverter.GetBytes(TP)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(SV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(AC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(JK)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DJ)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends header "02-34", then CurveType, MoveType, AxisM and AxisS, then eight 4-byte values:
    ''' the two signed targets TPM and TPS followed by six unsigned values. That is 32 bytes after
    ''' the four single-byte fields. AxisM and AxisS are Shorts, so values above 255 produce fields
    ''' longer than two digits.
    ''' </summary>
    Public Function Move2Line(ByVal AxisM As Short, ByVal AxisS As Short, ByVal CurveType As Byte, ByVal MoveType As Byte, ByVal TPM As Int32, ByVal TPS As Int32, ByVal SV As UInt32, ByVal DV As UInt32, ByVal AC As UInt32, ByVal DC As UInt32, ByVal JK As UInt32, ByVal DJ As UInt32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eMove2Line).ToString("x2")
        stringCMD = stringCMD + "-" + CurveType.ToString("x2")
        stringCMD = stringCMD + "-" + MoveType.ToString("x2")
        stringCMD = stringCMD + "-" + AxisM.ToString("x2")
        stringCMD = stringCMD + "-" + AxisS.ToString("x2")
        fb = BitConverter.GetBytes(TPM)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TPS)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(SV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(AC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(JK)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DJ)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Axis comes before CMDType here, the reverse of MoveTC. After them come four 2-byte words and
    ''' six 4-byte values. That is 8 + 24 = 32 bytes after the two leading fields.
    ''' </summary>
    Public Function SearchHome(ByVal Axis As Short, ByVal CMDType As Byte, ByVal HomeConfig1 As UInt16, ByVal HomeConfig2 As UInt16, ByVal HomeWR2 As UInt16, ByVal HomeFilter As UInt16, ByVal TP As Int32, ByVal SV As UInt32, ByVal DV As UInt32, ByVal AC As UInt32, ByVal DC As UInt32, ByVal LDV As UInt32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eSearchHome).ToString("x2") + "-" + Axis.ToString("x2") + "-" + CMDType.ToString("x2")

        ' Each UInt16 uses only its two bytes. For example, 0x0102 is sent as "02-01" on a
        ' little-endian host.
        fb = BitConverter.GetBytes(HomeConfig1)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(HomeConfig2)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(HomeWR2)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(HomeFilter)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TP)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(SV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(AC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(LDV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends header "02-36", then CurveType, Dir and Axis, then six 4-byte unsigned values. There
    ''' is no signed target position in this command.
    ''' </summary>
    Public Function VelocityMode(ByVal Axis As Short, ByVal CurveType As Byte, ByVal Dir As Byte, ByVal SV As UInt32, ByVal DV As UInt32, ByVal AC As UInt32, ByVal DC As UInt32, ByVal JK As UInt32, ByVal DJ As UInt32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eVelocityMode).ToString("x2")
        stringCMD = stringCMD + "-" + CurveType.ToString("x2")
        stringCMD = stringCMD + "-" + Dir.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")

        fb = BitConverter.GetBytes(SV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DV)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(AC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DC)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(JK)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(DJ)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends "02-37", then Mode, then Axis, and passes 6 as the third argument, the same value as
    ''' GetAppVer.
    ''' </summary>
    Public Function GetSpeedValue(ByVal Mode As Byte, ByVal Axis As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eGetSpeedValue).ToString("x2")
        stringCMD = stringCMD + "-" + Mode.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        Return SendCommand(stringCMD, reData, 6)
    End Function

    ''' <summary>
    ''' The field order is CMDType, then _Data, then Axis, so Axis comes last even though it is the
    ''' first parameter. For example, Axis = 2, CMDType = 1 and _Data = 0x10 give "02-64-01-10-02".
    ''' </summary>
    Public Function WriteWR2(ByVal Axis As Short, ByVal CMDType As Byte, ByVal _Data As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eWriteWR2).ToString("x2")
        stringCMD = stringCMD + "-" + CMDType.ToString("x2")
        stringCMD = stringCMD + "-" + _Data.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Uses the same layout as WriteWR2 with sub-command "65" instead of "64".
    ''' </summary>
    Public Function WriteWR3(ByVal Axis As Short, ByVal CMDType As Byte, ByVal _Data As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eWriteWR3).ToString("x2")
        stringCMD = stringCMD + "-" + CMDType.ToString("x2")
        stringCMD = stringCMD + "-" + _Data.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Sends header "02-66", CMDType, Axis, the signed 4-byte TriggerPos, and then TriggerMRm and
    ''' TriggerPIO2 as two bytes each. That is eight parameter bytes after Axis.
    ''' </summary>
    Public Function SetTriggerConfig(ByVal Axis As Byte, ByVal CMDType As Byte, ByVal TriggerPos As Int32, ByVal TriggerMRm As UInt16, ByVal TriggerPIO2 As UInt16, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eTriggerConfig).ToString("x2")
        stringCMD = stringCMD + "-" + CMDType.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        fb = BitConverter.GetBytes(TriggerPos)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TriggerMRm)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TriggerPIO2)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function

    ''' <summary>
    ''' Extends the SetTriggerConfig layout with TriggerStep and TriggerNum as signed 4-byte values,
    ''' so 16 bytes follow Axis. The sub-command is "68", while SetTriggerConfig uses "66".
    ''' </summary>
    Public Function SetTriggerConfigMultiple(ByVal Axis As Byte, ByVal CMDType As Byte, ByVal TriggerPos As Int32, ByVal TriggerMRm As UInt16, ByVal TriggerPIO2 As UInt16, ByVal TriggerStep As Int32, ByVal TriggerNum As Int32, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        Dim i As Integer
        Dim fb() As Byte
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eTriggerConfigMultiple).ToString("x2")
        stringCMD = stringCMD + "-" + CMDType.ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        fb = BitConverter.GetBytes(TriggerPos)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TriggerMRm)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TriggerPIO2)
        For i = 0 To 1
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TriggerStep)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        fb = BitConverter.GetBytes(TriggerNum)
        For i = 0 To 3
            stringCMD = stringCMD + "-" + fb(i).ToString("x2")
        Next
        Return SendCommand(stringCMD, reData, 2)
    End Function


    Public Function ResetTrigger(ByVal Axis As Byte, ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eTriggerClear).ToString("x2")
        ' Writes a fixed "00" where other motion commands carry CMDType. The resulting string is
        ' "02-67-00-" followed by the Axis byte.
        stringCMD = stringCMD + "-" + (0).ToString("x2")
        stringCMD = stringCMD + "-" + Axis.ToString("x2")
        Dim rs As Boolean
        rs = SendCommand(stringCMD, reData, 2)
        ' Reads reData(0) and reData(1) after the send. The array must therefore have at least two
        ' elements at this point, otherwise the call throws IndexOutOfRangeException, or
        ' NullReferenceException when reData is Nothing. This happens even when the send reported
        ' failure.
        Console.WriteLine(stringCMD & " " & reData(0) & " " & reData(1))
        Return rs
    End Function

    ''' <summary>
    ''' Sends only "02-c8" and passes 114 as the third argument, the largest value used in this
    ''' class.
    ''' </summary>
    Public Function GetMotionSts(ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eGetAxisSts).ToString("x2")
        Return SendCommand(stringCMD, reData, 114)
    End Function

    ''' <summary>
    ''' Sends only "02-c9" and takes no parameters.
    ''' </summary>
    Public Function Clear2Line(ByRef reData() As Byte) As Boolean
        Dim stringCMD As String
        stringCMD = CInt(cAxisController.CMD_Type.eMotion).ToString("x2") + "-" + CInt(cAxisController.CMD_Motion.eClear2Line).ToString("x2")
        Return SendCommand(stringCMD, reData, 2)
    End Function
#End Region

End Class
