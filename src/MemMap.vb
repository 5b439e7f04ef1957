Imports System.Runtime.InteropServices

''' <summary>
''' Wraps a named Windows file mapping shared between processes. It offers raw reads and writes
''' at byte offsets inside the view, plus a spin lock kept in an Int32 word of that view.
''' </summary>
Public Class MemMap

    Private Const ERROR_ALREADY_EXISTS As Integer = 183
    Private Const PAGE_NOACCESS As Integer = 1
    Private Const PAGE_READONLY As Integer = 2
    Private Const PAGE_READWRITE As Integer = 4
    Private Const PAGE_WRITECOPY As Integer = 8
    Private Const PAGE_EXECUTE As Integer = 16
    Private Const PAGE_EXECUTE_READ As Integer = 32
    Private Const PAGE_EXECUTE_READWRITE As Integer = 64
    Private Const PAGE_EXECUTE_WRITECOPY As Integer = 128
    Private Const PAGE_GUARD As Integer = 256
    Private Const PAGE_NOCACHE As Integer = 512
    Private Const PAGE_WRITECOMBINE As Integer = 1024
    Private Const MEM_COMMIT As Integer = 4096
    Private Const MEM_RESERVE As Integer = 8192
    Private Const MEM_DECOMMIT As Integer = 16384
    Private Const MEM_RELEASE As Integer = 32768
    Private Const MEM_FREE As Integer = 65536
    Private Const MEM_PRIVATE As Integer = 131072
    Private Const MEM_MAPPED As Integer = 262144
    Private Const MEM_RESET As Integer = 524288
    Private Const MEM_TOP_DOWN As Integer = 1048576
    Private Const MEM_WRITE_WATCH As Integer = 2097152
    Private Const MEM_PHYSICAL As Integer = 4194304
    Private Const MEM_LARGE_PAGES As Integer = 536870912
    Private Const MEM_4MB_PAGES As Integer = &H80000000
    Private Const SEC_FILE As Integer = 8388608
    Private Const SEC_IMAGE As Integer = 16777216
    Private Const SEC_RESERVE As Integer = 67108864
    Private Const SEC_COMMIT As Integer = 134217728
    Private Const SEC_NOCACHE As Integer = 268435456
    Private Const MEM_IMAGE As Integer = 16777216

    Private Const FILE_MAP_WRITE As Integer = 2
    Private Const SECTION_MAP_WRITE As Integer = 2
    Private Const SECTION_MAP_READ As Integer = 4
    Private Const INFINITE As Integer = &HFFFF

    Public ReadOnly mapName As String
    ''' <summary>
    ''' mapHandle is the mapping handle that close releases. mapAddress is the view's base
    ''' address, used by the string and array helpers, while mapPointer is the base the Marshal
    ''' integer helpers read through.
    ''' </summary>
    Private mapHandle As Integer
    Public ReadOnly mapAddress As Integer
    Private mapPointer As IntPtr
    ''' <summary>
    ''' This value is stored in the lock word by interLock to mark the owner.
    ''' </summary>
    Private PID As Integer
    Public ReadOnly mapSize As Integer
    Public ReadOnly IsNew As Boolean
    ''' <summary>
    ''' Only SLEEP_LOCK changes behaviour: interLock then yields its time slice between
    ''' attempts. Any other value spins without yielding.
    ''' </summary>
    Enum LockTypeEnum As Integer
        SPIN_LOCK = 1
        SLEEP_LOCK = 2
    End Enum
    Public LockType As LockTypeEnum
    Private closed As Boolean

    Private Declare Function CreateFileMapping Lib "kernel32" Alias "CreateFileMappingA" (ByVal hFile As Integer, ByVal lpFileMappingAttributes As IntPtr, ByVal flProtect As Integer, ByVal dwMaximumSizeHigh As Integer, ByVal dwMaximumSizeLow As Integer, ByVal lpName As String) As Integer
    Private Declare Function MapViewOfFile Lib "kernel32" (ByVal hFileMappingObject As Integer, ByVal dwDesiredAccess As Integer, ByVal dwFileOffsetHigh As Integer, ByVal dwFileOffsetLow As Integer, ByVal dwNumberOfBytesToMap As Integer) As Integer
    Private Declare Function unMapViewOfFile Lib "kernel32" Alias "UnmapViewOfFile" (ByVal Address As Integer) As Integer
    Private Declare Function OpenFileMapping Lib "kernel32" Alias "OpenFileMappingA" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal lpName As String) As Integer
    Private Declare Function GetLastError Lib "kernel32" () As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function CreateMutex Lib "kernel32" Alias "CreateMutexA" (ByVal lpMutexAttributes As IntPtr, ByVal bInitialOwner As Integer, ByVal lpName As String) As Integer
    Private Declare Function ReleaseMutex Lib "kernel32" (ByVal hMutex As Integer) As Integer
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer

    Private Declare Function InterlockedExchange Lib "kernel32" (ByVal Target As Integer, ByVal Value As Integer) As Integer

    Private Declare Function InterlockedCompareExchange Lib "kernel32" (ByVal Target As Integer, ByVal Value As Integer, ByVal Comperand As Integer) As Integer

    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    Public Sub New(ByVal name As String, ByVal size As Integer)
        mapName = name
        mapSize = size
        PID = System.Diagnostics.Process.GetCurrentProcess.Id
        mapHandle = CreateFileMapping(-1, System.IntPtr.Zero, PAGE_READWRITE, 0, size, name)
        If mapHandle = 0 Then
            Throw New Exception("CreateFileMapping fail:" + GetLastError.ToString)
        End If
        IsNew = GetLastError() <> ERROR_ALREADY_EXISTS
        mapAddress = MapViewOfFile(mapHandle, FILE_MAP_WRITE, 0, 0, size)
        If mapAddress = 0 Then
            Throw New Exception("MapViewOfFile fail:" + GetLastError.ToString)
        End If
        mapPointer = New IntPtr(mapAddress)
    End Sub

    ''' <summary>
    ''' Safe to call more than once, because the closed flag skips a second unmap and handle
    ''' close.
    ''' </summary>
    Public Sub close()
        If (closed) Then Return
        unMapViewOfFile(mapAddress)
        CloseHandle(mapHandle)
        mapPointer = Nothing
        closed = True
    End Sub



    ''' <summary>
    ''' Spins until the Int32 at offset changes from 0 to this PID atomically. A nonzero value
    ''' is read as the owner's process id.
    ''' </summary>
    Public Sub interLock(ByVal offset As Integer)
        Dim slept As Integer
        Dim old As Integer
        While True
            ' The compare-exchange returns the previous value, and 0 means this call took the
            ' lock.
            old = InterlockedCompareExchange(mapAddress + offset, PID, 0)
            If old = 0 Then Return
            If LockType = LockTypeEnum.SLEEP_LOCK Then
                Sleep(0)
            End If
            slept += 1
            ' After every 1000 failed attempts it checks whether the owner still runs.
            ' GetProcessById throws when no process has that id, and the catch then clears the
            ' word, so a lock left by a dead process is broken on the next loop.
            If slept > 1000 Then
                slept = 0
                Try
                    old = System.Diagnostics.Process.GetProcessById(old).Id
                Catch
                    interUnlock(offset)
                End Try
            End If
        End While
    End Sub

    ''' <summary>
    ''' Release is a plain write of 0 with no owner check, so whoever calls it frees the lock.
    ''' </summary>
    Public Sub interUnlock(ByVal offset As Integer)
        writeInt32(offset, 0)
    End Sub

    Public Property memAddress() As Integer
        Get
            Return mapAddress
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Offsets are byte offsets from the view base, and the integer helpers do no bounds
    ''' checking.
    ''' </summary>
    Public Function readInt32(ByVal offset As Integer) As Integer
        Return Marshal.ReadInt32(mapPointer, offset)
    End Function

    Public Sub writeInt32(ByVal offset As Integer, ByVal value As Integer)
        Marshal.WriteInt32(mapPointer, offset, value)
    End Sub

    Public Function readInt64(ByVal offset As Integer) As Long
        Return Marshal.ReadInt64(mapPointer, offset)
    End Function

    Public Sub writeInt64(ByVal offset As Integer, ByVal value As Long)
        Marshal.WriteInt64(mapPointer, offset, value)
    End Sub

    Public Function readInt16(ByVal offset As Integer) As Int16
        Return Marshal.ReadInt16(mapPointer, offset)
    End Function

    Public Sub writeInt16(ByVal offset As Integer, ByVal value As Int16)
        Marshal.WriteInt16(mapPointer, offset, value)
    End Sub

    Public Function readByte(ByVal offset As Integer) As Byte
        Return Marshal.ReadByte(mapPointer, offset)
    End Function

    Public Sub writeByte(ByVal offset As Integer, ByVal value As Byte)
        Marshal.WriteByte(mapPointer, offset, value)
    End Sub

    ''' <summary>
    ''' Writes a length prefix counted in characters, then the characters as 2-byte UTF-16
    ''' units. readStringAuto reads this layout back.
    ''' </summary>
    Public Sub writeStringAuto(ByVal offset As Integer, ByVal value As String)
        writeInt32(offset, value.Length)
        Marshal.Copy(value.ToCharArray, 0, New System.IntPtr(mapAddress + offset + 4), value.Length)
    End Sub

    ''' <summary>
    ''' Copies only the characters, with no length prefix or terminator, so the reader must know
    ''' the character count. The debug trace is emitted only in builds that define DEBUG.
    ''' </summary>
    Public Sub writeString(ByVal offset As Integer, ByVal value As String)
        System.Diagnostics.Debug.WriteLine("writeString:" + offset.ToString + "(" + value.Length.ToString + ")-" + value)
        Marshal.Copy(value.ToCharArray, 0, New System.IntPtr(mapAddress + offset), value.Length)
    End Sub

    ''' <summary>
    ''' size is a character count, not bytes. It reads UTF-16 on every platform, matching
    ''' writeString.
    ''' </summary>
    Public Function readString(ByVal offset As Integer, ByVal size As Integer) As String
        Return Marshal.PtrToStringUni(New System.IntPtr(mapAddress + offset), size)
    End Function

    ''' <summary>
    ''' Reads the character count stored by writeStringAuto, then the characters that follow it.
    ''' </summary>
    Public Function readStringAuto(ByVal offset As Integer) As String
        Dim size As Integer
        size = readInt32(offset)
        Return Marshal.PtrToStringUni(New System.IntPtr(mapAddress + offset + 4), size)
    End Function

    ''' <summary>
    ''' Copies every element as 4-byte integers starting at offset.
    ''' </summary>
    Public Sub writeIntArray(ByVal offset As Integer, ByVal intArray As Integer())
        Marshal.Copy(intArray, 0, New System.IntPtr(mapAddress + offset), intArray.Length)
    End Sub

    ''' <summary>
    ''' Copies size Int32 values from the view into a new array.
    ''' </summary>
    Public Function readIntArray(ByVal offset As Integer, ByVal size As Integer) As Integer()
        Dim intArray As Integer()
        ReDim intArray(size - 1)
        Marshal.Copy(New System.IntPtr(mapAddress + offset), intArray, 0, size)
        Return intArray
    End Function
End Class
