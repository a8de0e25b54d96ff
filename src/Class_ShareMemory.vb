Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic

''' <summary>
''' Wraps a named Windows file mapping backed by the paging file. One process creates it with
''' _CreateMem and others attach by the same name with _OpenMem; after that, both move raw bytes in
''' and out with _Write and _Read at byte offsets from the start of the mapped view.
''' </summary>
Public Class Class_ShareMemory
    Const ERROR_ALREADY_EXISTS = 183
    Const FILE_MAP_COPY = &H1
    Const FILE_MAP_WRITE = &H2
    Const FILE_MAP_READ = &H4
    Const FILE_MAP_ALL_ACCESS = FILE_MAP_WRITE + FILE_MAP_READ
    Const PAGE_READONLY = &H2
    Const PAGE_READWRITE = &H4
    Const PAGE_WRITECOPY = &H8
    Const PAGE_EXECUTE = &H10
    Const PAGE_EXECUTE_READ = &H20
    Const PAGE_EXECUTE_READWRITE = &H40
    Const SEC_COMMIT As Integer = &H8000000
    Const SEC_IMAGE As Integer = &H1000000
    Const SEC_NOCACHE As Integer = &H10000000
    Const SEC_RESERVE As Integer = &H4000000
    Const INVALID_HANDLE_VALUE = -1
    ''' <summary>
    ''' The size in bytes is used both as the maximum size of the mapping and as the number of bytes
    ''' mapped into the view, so offsets passed to _Write and _Read are only meaningful below this
    ''' value.
    ''' </summary>
    Dim lngSize As UInteger = 1
    ''' <summary>
    ''' The mapping handle and the view address stay zero until _CreateMem or _OpenMem runs, and
    ''' every read or write is relative to m_pwData.
    ''' </summary>
    Dim m_hSharedMemoryFile As IntPtr = IntPtr.Zero
    Dim m_pwData As IntPtr = IntPtr.Zero
    Dim m_bAlreadyExist As Boolean = False
    Dim m_bInit As Boolean = False
    Dim m_MemSize As Long = 0
    Dim strName As String = ""
    Private Declare Function SendMessage Lib "user32" _
 Alias "SendMessage" (ByVal hWnd As IntPtr, _
 ByVal Msg As Integer, _
 ByVal wParam As Integer, _
 ByVal lParam As IntPtr) As IntPtr
    ''' <summary>
    ''' The ANSI entry point is used so lpName is marshalled as an ANSI string. hFile is an Integer
    ''' so that INVALID_HANDLE_VALUE (-1) can be passed to request paging-file backing instead of a
    ''' disk file.
    ''' </summary>
    Private Declare Function CreateFileMapping Lib "kernel32" _
     Alias "CreateFileMappingA" _
 (ByVal hFile As Integer, _
 ByVal lpAttributes As IntPtr, _
 ByVal flProtect As UInteger, _
 ByVal dwMaxSizeHi As UInteger, _
 ByVal dwMaxSizeLow As UInteger, _
 ByVal lpName As String) As IntPtr

    Private Declare Function OpenFileMapping Lib "kernel32" _
Alias "OpenFileMappingA" _
(ByVal dwDesiredAccess As Integer, _
ByVal bInheritHandle As Boolean, _
ByVal lpName As String) As IntPtr

    Private Declare Function MapViewOfFile Lib "Kernel32" _
(ByVal hFileMapping As IntPtr, _
ByVal dwDesiredAccess As UInteger, _
ByVal dwFileOffsetHigh As UInteger, _
ByVal dwFileOffsetLow As UInteger, _
ByVal dwNumberOfBytesToMap As UInteger) As IntPtr

    Private Declare Function UnmapViewOfFile Lib "Kernel32" _
(ByVal pvBaseAddress As IntPtr) As Boolean

    Private Declare Function CloseHandle Lib "Kernel32" _
(ByVal handle As IntPtr) As Boolean

    ''' <summary>
    ''' The constructor only stores the name and size; nothing is mapped until _CreateMem or
    ''' _OpenMem is called.
    ''' </summary>
    Sub New(ByVal _StrName As String, ByVal _LngSize As UInteger)

        strName = _StrName
        lngSize = _LngSize
    End Sub

    Public Function _CreateMem() As Boolean

        Try
            ' The high size word is 0, so lngSize alone gives the mapping size. If a mapping with
            ' this name already exists, Windows returns a handle to that existing mapping rather
            ' than failing.
            m_hSharedMemoryFile = CreateFileMapping(INVALID_HANDLE_VALUE, IntPtr.Zero _
            , PAGE_READWRITE, 0, _
            lngSize, strName)
            ' Success is judged only by a non-zero view address, so a failed CreateFileMapping
            ' also shows up here as a zero view and a False result.
            m_pwData = MapViewOfFile(m_hSharedMemoryFile, _
                        FILE_MAP_WRITE, 0, 0, lngSize)

            Return (m_pwData <> IntPtr.Zero)
        Catch ex As Exception
            Return (False)
        End Try

    End Function
    Public Function _OpenMem() As Boolean
        Try
            ' OpenFileMapping returns zero when no process has created this name yet;
            ' MapViewOfFile then also returns zero, and the function returns False.
            m_hSharedMemoryFile = OpenFileMapping(FILE_MAP_WRITE, False, strName)
            m_pwData = MapViewOfFile(m_hSharedMemoryFile, FILE_MAP_WRITE, 0, 0, _
                lngSize)
            Return (m_pwData <> IntPtr.Zero)
        Catch ex As Exception
            Return (False)
        End Try
    End Function
    Public Function _Write(ByVal bytData() As Byte, ByVal offset As Integer, _
        ByVal _len As Integer) As Boolean
        Dim Pnt As IntPtr
        Try

            ' The target address is the view base plus offset. The caller must keep offset + _len
            ' within lngSize, because the code does not check it.
            Pnt = New IntPtr(m_pwData.ToInt64 + offset)
            ' This copies _len bytes from the start of bytData. If bytData is shorter than _len,
            ' Marshal.Copy throws, and the exception is turned into a False result.
            Marshal.Copy(bytData, 0, Pnt, _len)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function _Read(ByRef bytData() As Byte, ByVal offset As Integer, _
        ByVal _len As Integer) As Boolean

        Dim Pnt As IntPtr

        Try

            Pnt = New IntPtr(m_pwData.ToInt64 + offset)
            ' bytData must already be allocated with at least _len elements; the bytes are copied
            ' into its start, and the array is not resized.
            Marshal.Copy(Pnt, bytData, 0, _len)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The object is serialized with BinaryFormatter into a byte array that can be passed to
    ''' _Write. Nothing is returned if serialization throws, for example when the type is not
    ''' serializable.
    ''' </summary>
    Public Function ObjectToByteArray(ByVal _Object As Object) As Byte()
        Try
            ' Create a MemoryStream.
            Dim fs As New IO.MemoryStream
            ' Create a BinaryFormatter object to perform the serialization.
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            ' Use the BinaryFormatter object to serialize the data to the stream.
            formatter.Serialize(fs, _Object)

            ' Get the byte array.
            ObjectToByteArray = fs.ToArray
        Catch
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' This reverses ObjectToByteArray on bytes read back with _Read, and returns Nothing if
    ''' deserialization throws.
    ''' </summary>
    Public Function ByteArrayToObject(ByVal _ByteArray() As Byte) As Object
        Try
            ' Create a MemoryStream.
            Dim fs As New IO.MemoryStream(_ByteArray)
            ' Create a BinaryFormatter object to perform the deserialization.
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            fs.Position = 0
            ' Use the BinaryFormatter object to deserialize the data from the stream.
            Return formatter.Deserialize(fs)
        Catch
            Return Nothing
        End Try

    End Function
End Class
