Imports System.Runtime.InteropServices


''' <summary>
''' Keeps a ring of text records in a shared memory map that several processes read and write.
''' The ring starts after a 24-byte header at END_BLOCK. Each record is an Int32 byte count,
''' which includes its own 4 bytes, followed by the message as UTF-16 characters, and a record
''' may wrap from the end of the buffer back to END_BLOCK.
''' </summary>
Public Class MemChannel

    Private Const DEF_SIZE As Integer = 32 * 1024
    ''' <summary>
    ''' Header offsets: message count, buffer size, joined-process counter, offset of the oldest
    ''' unread record, the lock word used by MemMap.interLock, and the offset where the next
    ''' record is written.
    ''' </summary>
    Private Const NUM_MSG As Integer = 0
    Private Const MAP_SIZE As Integer = 4
    Private Const P_COUNT As Integer = 8
    Private Const ADDR_FIRST As Integer = 12
    Private Const OFF_PIDLOCK As Integer = 16
    Private Const ADDR_FREE As Integer = 20
    Private Const END_BLOCK As Integer = 24

    ''' <summary>
    ''' Spare bytes p_putMsg demands beyond each new record, so a write never consumes the free
    ''' space exactly.
    ''' </summary>
    Private Const PAD_END_SIZE As Integer = 8
    Public ReadOnly chaName As String
    Public ReadOnly chaSize As Integer

    Private chaMap As MemMap
    ''' <summary>
    ''' Per-instance copies of the header's count, first and free fields. Lock(True) loads them
    ''' and Unlock(True) stores them back, so they only mean anything while the lock is held.
    ''' </summary>
    Private tempNumMsg As Integer
    Private tempAddrFirst As Integer
    Private tempAddrFree As Integer
    Private eventHandle As Integer
    Private chid As Integer

    Private Declare Function CreateEvent Lib "kernel32" Alias "CreateEventA" (ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As Integer
    Private Declare Function SetEvent Lib "kernel32" (ByVal hEvent As Integer) As Integer

    Private Declare Function CreateMutex Lib "kernel32" Alias "CreateMutexA" (ByVal lpMutexAttributes As IntPtr, ByVal bInitialOwner As Integer, ByVal lpName As String) As Integer
    Private Declare Function ReleaseMutex Lib "kernel32" (ByVal hMutex As Integer) As Integer

    Private Declare Function GetLastError Lib "kernel32" () As Integer
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    Private Const SLEEPWAIT As Integer = 10

    Public Sub New(ByVal name As String, ByVal size As Integer)
        chaSize = size + size Mod 4

        chaName = name
        ' The named event is auto-reset and starts unsignalled. p_putMsg signals it and
        ' waitForMsg waits on it.
        eventHandle = CreateEvent(System.IntPtr.Zero, False, False, "Global/FMCHAEVENT" + name)
        If eventHandle = 0 Then
            Throw New Exception("CrateEvent fail:" + GetLastError.ToString)
        End If

        chaMap = New MemMap("FMCHA" + name, chaSize)
        ' Only the lock is taken here, not the header snapshot, because a new map's header has
        ' not been laid out yet.
        Lock(False)
        ' The first process lays out an empty ring with first and free both at END_BLOCK.
        ' Later joiners adopt the stored size and take the next value of the shared counter,
        ' so successive instances get ids 1, 2, 3 and so on.
        If chaMap.IsNew Then
            chaMap.writeInt32(NUM_MSG, 0)
            chaMap.writeInt32(ADDR_FIRST, END_BLOCK)
            chaMap.writeInt32(ADDR_FREE, END_BLOCK)
            chaMap.writeInt32(MAP_SIZE, chaSize)
            chaMap.writeInt32(P_COUNT, 1)
            chid = 1
        Else
            chaSize = chaMap.readInt32(MAP_SIZE)
            chid = chaMap.readInt32(P_COUNT) + 1
            chaMap.writeInt32(P_COUNT, chid)
        End If
        Unlock(False)
    End Sub


    Public Sub New(ByVal name As String)
        Me.New(name, DEF_SIZE)
    End Sub


    ''' <summary>
    ''' The lock is taken only to snapshot the count, so the value can be stale as soon as it is
    ''' returned.
    ''' </summary>
    Public ReadOnly Property numMsg() As Integer
        Get
            Lock(True)
            Unlock(False)
            Return tempNumMsg
        End Get
    End Property

    Public ReadOnly Property bufSize() As Integer
        Get
            Return chaSize
        End Get
    End Property

    Public ReadOnly Property id() As Integer
        Get
            Return chid
        End Get
    End Property

    ''' <summary>
    ''' After this the map reference is Nothing, so any further call on this instance throws
    ''' NullReferenceException.
    ''' </summary>
    Public Sub close()
        chaMap.close()
        CloseHandle(eventHandle)
        chaMap = Nothing
    End Sub

    ''' <summary>
    ''' Acquires the cross-process lock word. With pRead it also loads the count, first and free
    ''' offsets into the temp fields, which every caller that inspects the ring needs.
    ''' </summary>
    Private Sub Lock(ByVal pRead As Boolean)
        chaMap.interLock(OFF_PIDLOCK)
        If Not pRead Then Return
        tempNumMsg = chaMap.readInt32(NUM_MSG)
        tempAddrFirst = chaMap.readInt32(ADDR_FIRST)
        tempAddrFree = chaMap.readInt32(ADDR_FREE)
    End Sub

    ''' <summary>
    ''' Writes the temp fields back before releasing, so another process never sees a
    ''' half-updated header. Pass False on paths that changed nothing.
    ''' </summary>
    Private Sub Unlock(ByVal write As Boolean)
        If write Then
            chaMap.writeInt32(NUM_MSG, tempNumMsg)
            chaMap.writeInt32(ADDR_FIRST, tempAddrFirst)
            chaMap.writeInt32(ADDR_FREE, tempAddrFree)
        End If
        chaMap.interUnlock(OFF_PIDLOCK)
    End Sub

    ''' <summary>
    ''' Retries only the buffer-full case, every 10 ms. Corruption exceptions pass straight
    ''' through. Only sleep time is counted: with timeout 25, sleeps at 10, 20 and 30 ms run
    ''' before the OutOfMemoryException is rethrown.
    ''' </summary>
    Public Sub putmsgwait(ByVal msg As String, ByVal timeout As Integer)
        Dim slept As Integer = 0
        While True
            Try
                p_putMsg(msg)
                Return
            Catch ex As System.OutOfMemoryException
                System.Threading.Thread.Sleep(SLEEPWAIT)
                slept += SLEEPWAIT
                If slept > timeout Then Throw ex
            End Try
        End While
    End Sub

    Public Sub putMsg(ByVal msg As String)
        p_putMsg(msg)
    End Sub
    ''' <summary>
    ''' SizeField is the record length in bytes. For "abc" it is 3 * 2 + 4 = 10.
    ''' </summary>
    Private Sub p_putMsg(ByVal msg As String)
        Dim SizeField As Integer = msg.Length * 2 + 4
        Dim freeEnd, freeStart, freeTotal As Integer
        Lock(True)
        ' Both offsets must lie inside the data area before they are used as write positions.
        If tempAddrFree < END_BLOCK Or tempAddrFree > chaSize Or tempAddrFirst < END_BLOCK Or tempAddrFirst > chaSize Then
            Unlock(False)
            Throw New Exception("MemMap is corrupted: first=" + tempAddrFirst.ToString + " free=" + tempAddrFree.ToString)
        End If
        ' Free lies behind first, so the ring has wrapped, and the only space is the gap up to
        ' the oldest record.
        If tempAddrFree < tempAddrFirst Then
            freeEnd = tempAddrFirst - tempAddrFree
            freeStart = 0
        Else
            ' Free is at or after first, so space is the tail up to chaSize plus the head from
            ' END_BLOCK up to first.
            freeEnd = chaSize - tempAddrFree
            freeStart = tempAddrFirst - END_BLOCK
            ' A tail shorter than 8 bytes is abandoned and writing restarts at END_BLOCK.
            ' getMsg skips such tails the same way, so no record ever starts there.
            If freeEnd < 8 Then
                freeEnd = freeStart
                tempAddrFree = END_BLOCK
                freeStart = 0
            End If
        End If
        freeTotal = freeEnd + freeStart
        ' The whole record plus PAD_END_SIZE must fit in tail and head together, otherwise the
        ' caller gets OutOfMemoryException, which putmsgwait treats as retryable.
        If SizeField + PAD_END_SIZE > freeTotal Then
            Unlock(False)
            Throw New OutOfMemoryException("Channel:" + chaName + " Buffer Full")
        End If
        Dim rest As String
        ' The record fits contiguously in the current segment.
        If SizeField <= freeEnd Then
            chaMap.writeInt32(tempAddrFree, SizeField)
            chaMap.writeString(tempAddrFree + 4, msg)
            tempAddrFree += SizeField
        Else
            ' The header must stay whole in the tail, so 4 bytes are reserved for it and the
            ' characters are split. With chaSize 32768, free 32750 and 10 characters
            ' (SizeField 24): freeEnd becomes 14, 7 characters go at 32754, 3 go at 24, and
            ' free becomes 30.
            freeEnd -= 4
            rest = msg.Substring(CInt(freeEnd / 2))
            chaMap.writeInt32(tempAddrFree, SizeField)
            chaMap.writeString(tempAddrFree + 4, msg.Substring(0, CInt(freeEnd / 2)))
            chaMap.writeString(END_BLOCK, rest)
            tempAddrFree = END_BLOCK + rest.Length * 2
        End If
        tempNumMsg += 1
        Unlock(True)
        ' The event is signalled only on the empty-to-one transition. Readers also recheck
        ' every 2 seconds, so a missed signal only delays them.
        If tempNumMsg = 1 Then
            SetEvent(eventHandle)
        End If
    End Sub

    ''' <summary>
    ''' Returns with the lock still held and the temp fields loaded. The caller must release it
    ''' with Unlock on every path.
    ''' </summary>
    Private Sub waitForMsg()
        While True
            Lock(True)
            If tempNumMsg > 0 Then Return
            Unlock(False)
            WaitForSingleObject(eventHandle, 2000)
        End While
    End Sub

    ''' <summary>
    ''' Blocks until a record exists, removes the oldest one and returns its text, joining the
    ''' two halves of a wrapped record.
    ''' </summary>
    Public Function getMsg() As String
        Dim sizemsg As Integer
        Dim firstPart As String
        waitForMsg()
        ' The header Int32 must fit before chaSize.
        If tempAddrFirst < END_BLOCK Or tempAddrFirst > chaSize - 4 Then
            Unlock(False)
            Throw New Exception("MemMap is corrupted: first=" + tempAddrFirst.ToString)
        End If
        sizemsg = chaMap.readInt32(tempAddrFirst)
        ' The size must cover at least its own header, be a whole number of UTF-16 characters,
        ' and be no larger than the data area.
        If sizemsg < 4 Or sizemsg Mod 2 <> 0 Or sizemsg - 4 > chaSize - END_BLOCK Then
            Unlock(False)
            Throw New Exception("MemMap is corrupted: first=" + tempAddrFirst.ToString + " size=" + sizemsg.ToString)
        End If
        tempAddrFirst += 4
        sizemsg -= 4
        Dim freeEnd As Integer = chaSize - tempAddrFirst
        ' This mirrors the split in p_putMsg. For the record written at 32750 with size 24:
        ' payload 20, freeEnd 14, 7 characters are read, then 3 are read at 24, and first ends
        ' at 30.
        If sizemsg > freeEnd Then
            firstPart = chaMap.readString(tempAddrFirst, CInt(freeEnd / 2))
            tempAddrFirst = END_BLOCK
            sizemsg -= freeEnd
        End If
        Dim lastPart As String
        lastPart = chaMap.readString(tempAddrFirst, CInt(sizemsg / 2))
        tempAddrFirst += sizemsg
        tempNumMsg -= 1
        ' An emptied ring restarts both offsets at END_BLOCK, so later writes begin from a
        ' contiguous buffer.
        If tempNumMsg = 0 Then
            tempAddrFirst = END_BLOCK
            tempAddrFree = END_BLOCK
        Else
            ' Skips a tail too short to hold a record, matching the rule in p_putMsg.
            If chaSize - tempAddrFirst < 8 Then tempAddrFirst = END_BLOCK
        End If
        Unlock(True)
        If firstPart Is Nothing Then Return lastPart
        Return firstPart + lastPart
    End Function

    Private Sub testChain()
        Dim n1 As Integer = tempNumMsg
        Dim c1 As Integer = tempAddrFirst
        Dim f1 As Integer = tempAddrFree
        Dim s1 As Integer
        While (n1 > 0)
            If chaSize - c1 < 8 Then
                c1 = END_BLOCK
            End If
            s1 = chaMap.readInt32(c1)
            If s1 < 0 Or s1 > chaSize Then
                dumpChain()
                Throw New Exception("1-MemMap is corrupted in msg:" + (tempNumMsg - n1).ToString + " size=" + s1.ToString)
            End If
            c1 += s1
            If c1 > chaSize Then c1 -= chaSize - END_BLOCK
            n1 -= 1
        End While
        If f1 <> c1 Then
            dumpChain()
            Throw New Exception("2-MemMap is corrupted in msg:" + (tempNumMsg - n1).ToString + " size=" + s1.ToString)
        End If
    End Sub

    Private Sub dumpChain()
        Dim n1 As Integer = tempNumMsg
        Dim c1 As Integer = tempAddrFirst
        Dim f1 As Integer = tempAddrFree
        Dim s1 As Integer
        Dim e1 As Integer
        Dim n2, c2 As Integer
        Console.Out.WriteLine("-----------------------------------")
        While (n1 > 0)

            If chaSize - c1 < 8 Then
                c1 = END_BLOCK
            End If
            s1 = chaMap.readInt32(c1)
            Console.Out.Write("msg(" + (tempNumMsg - n1).ToString + ")" + c1.ToString + ":" + s1.ToString + "-")
            If s1 < 0 Or s1 > chaSize Then
                Return
            End If
            e1 = c1 + s1
            If e1 > chaSize Then
                n2 = CInt((chaSize - (c1 + 4)) / 2)
                c2 = CInt((e1 - chaSize - 4) / 2)
                If n2 > 0 Then
                    Console.Out.Write(chaMap.readString(c1 + 4, n2))
                End If
                Console.Out.WriteLine(chaMap.readString(END_BLOCK, c2))
                c1 = (e1 - chaMap.mapSize) + END_BLOCK
            Else
                Console.Out.WriteLine(chaMap.readString(c1 + 4, CInt((s1 - 4) / 2)))
                c1 = e1
            End If
            n1 -= 1
        End While
        If f1 <> c1 Then
            Console.Out.WriteLine("Free <> First")
        End If
    End Sub
End Class
