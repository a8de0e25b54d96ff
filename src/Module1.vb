Option Strict On
Option Explicit On 
Imports System
Imports Microsoft.VisualBasic
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Math
Imports System.Threading
Imports System.IO.Ports
Module Module1
    ''' <summary>
    ''' The device count sizes the shared memory and all the per-device arrays below. Those arrays
    ''' are dimensioned once when the module initializes, so changing this value later does not
    ''' resize them.
    ''' </summary>
    Public NumDevice As Integer = 8
    Public Err As String
    ''' <summary>
    ''' With 8 devices the mapping size is (1312 × 9) + 2048 = 13856 bytes.
    ''' </summary>
    Public SMem As New Class_ShareMemory("SMPMemMap", CType((1312 * (NumDevice + 1)) + 2048, UInteger))
    Public SysEnd As Boolean
    Public Ini As New Class_Ini
    ''' <summary>
    ''' The array holds NumDevice references that start as Nothing. SetGroup, StartConn and StopConn
    ''' expect every element to be filled before they run.
    ''' </summary>
    Public oCtrlSys(NumDevice - 1) As cCtrlSys
    Public path_ini As String = My.Application.Info.DirectoryPath & "\FAMC01_Config.ini"
    Public TimeOut As UInt16
    ''' <summary>
    ''' For each device, column 0 holds the IP used for grouping; columns 1 and 2 are passed through
    ''' unchanged to ConfigCtrlIP.
    ''' </summary>
    Public DevIP(NumDevice - 1, 2) As String
    Public GDevInd(3) As Byte
    Public DevChangeIPData(NumDevice - 1, 11) As Byte
    Public RetryCnt As UInt16
    Public Function GetGroupInd(ByVal _IP As String, ByRef IPGroup() As String) As Integer
        Dim DevIP(3) As String
        Dim GrpIP(3) As String
        Dim i, j As Integer
        DevIP = _IP.Split(CChar("."))
        For i = 0 To NumDevice - 1
            If IPGroup(i) = "" Then
                IPGroup(i) = _IP
                Return i
            Else
                GrpIP = IPGroup(i).Split(CChar("."))
                ' _IP and each stored entry must contain at least three dots, or the indexing here
                ' throws.
                If GrpIP(0) = DevIP(0) And GrpIP(1) = DevIP(1) And GrpIP(2) = DevIP(2) Then
                    Return i
                End If
            End If
        Next

        For j = 0 To NumDevice - 1
            If IPGroup(j) = "" Then
                IPGroup(j) = _IP
                Return j
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Copies the first four elements, so both arrays need at least four.
    ''' </summary>
    Public Sub ChangeIP(ByRef sIP() As String, ByRef dIP() As String)
        Dim i As Integer
        For i = 0 To 3
            dIP(i) = sIP(i)
        Next
    End Sub
    Public Sub SetGroup()
        Dim DevCnt As Integer = 0
        Dim MaxGrpInd As Integer = 0
        Dim GrpInd As Integer = 0
        Dim sIPGroup(NumDevice - 1) As String
        Dim bISEnable(NumDevice - 1) As Boolean
        Dim i, n As Integer
        For i = 0 To NumDevice - 1
            sIPGroup(i) = ""
            ' Every controller's configuration is cleared before devices are reassigned, so a
            ' rerun starts from empty groups.
            oCtrlSys(i).ClearConfig()
        Next
        For i = 0 To NumDevice - 1
            If DevIP(i, 0) <> "" Then
                GrpInd = GetGroupInd(DevIP(i, 0), sIPGroup)
                oCtrlSys(GrpInd).ConfigCtrlIP(i, DevIP(i, 0), DevIP(i, 1), DevIP(i, 2))
                MaxGrpInd = Math.Max(MaxGrpInd, GrpInd)
                DevCnt = DevCnt + 1
                bISEnable(i) = True
            End If
        Next
        ' Each device with no IP is marked "Wait" in column 3 of the controller just past the
        ' highest group used. For example, if devices 0–5 fall into groups 0 and 1 and devices 6–7
        ' are empty, then oCtrlSys(2).sCtrlIP(6, 3) and (7, 3) become "Wait".
        If DevCnt <> NumDevice Then
            For n = 0 To NumDevice - 1
                If bISEnable(n) = False Then
                    oCtrlSys(MaxGrpInd + 1).sCtrlIP(n, 3) = "Wait"
                End If
            Next

        End If

    End Sub
    Public Sub StartConn()
        Dim i As Integer
        For i = 0 To NumDevice - 1
            oCtrlSys(i).StartConn()
        Next
    End Sub
    ''' <summary>
    ''' Asks every read thread to stop and waits until each has ended.
    ''' </summary>
    Public Sub StopConn()
        Dim i As Integer
        Dim mOpenFinish As Boolean
        For i = 0 To NumDevice - 1
            oCtrlSys(i).StopConn()
        Next
        ' This polls without a timeout: whenever any controller still reports CloseFinish False,
        ' it sleeps 1 ms and rescans from the first controller, returning only once all of them
        ' report True.
        Do
            mOpenFinish = True
            For j As Integer = 0 To NumDevice - 1
                If oCtrlSys(j).CloseFinish = False Then
                    mOpenFinish = False
                    Threading.Thread.Sleep(1)
                    Exit For
                End If
            Next
            If mOpenFinish = True Then Exit Do
        Loop
    End Sub
    Public gt1 As Long
End Module
