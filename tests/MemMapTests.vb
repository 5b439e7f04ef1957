''' <summary>
''' Checks MemMap, a named shared-memory view. Two views on one name share their bytes, and only the
''' one that created them reports IsNew. Typed writes come back through the matching reads. Closing
''' can be repeated and frees the name. The interprocess lock at an offset blocks while held and is
''' taken over when its recorded owner no longer runs.
''' </summary>
Public Class MemMapTests

    <Fact>
    Public Sub SecondMapOnTheNameSharesTheBytes()
        Dim first As New MemMap("test-share", 4096)
        Dim second As New MemMap("test-share", 4096)
        Try
            Assert.True(first.IsNew)
            Assert.False(second.IsNew)
            ' The offsets keep the values apart: the Int32 uses bytes 0–3, the Int64 8–15, the
            ' Int16 16–17 and the byte 18.
            first.writeInt32(0, 123456789)
            first.writeInt64(8, 1234567890123L)
            first.writeInt16(16, CShort(-12345))
            first.writeByte(18, 200)
            Assert.Equal(123456789, second.readInt32(0))
            Assert.Equal(1234567890123L, second.readInt64(8))
            Assert.Equal(CShort(-12345), second.readInt16(16))
            Assert.Equal(CByte(200), second.readByte(18))
        Finally
            first.close()
            second.close()
        End Try
    End Sub

    <Fact>
    Public Sub InterLockWaitsForALivingOwnerAndBreaksADeadOne()
        Dim owner As New MemMap("test-lock", 4096)
        Dim waiter As New MemMap("test-lock", 4096)
        Try
            ' Set on the waiter only; the owner keeps its default lock type.
            waiter.LockType = MemMap.LockTypeEnum.SLEEP_LOCK
            owner.interLock(0)
            Dim taker As New Threading.Thread(Sub() waiter.interLock(0))
            taker.Start()
            Assert.False(taker.Join(300))
            owner.interUnlock(0)
            Assert.True(taker.Join(5000))
            ' Both views run in one process, so once the waiter holds the lock the word at offset
            ' 0 holds this process's id.
            Assert.Equal(Process.GetCurrentProcess.Id, owner.readInt32(0))

            ' No running process has Integer.MaxValue as its id, so interLock treats the lock as
            ' abandoned and takes it instead of waiting.
            owner.writeInt32(0, Integer.MaxValue)
            owner.interLock(0)
            Assert.Equal(Process.GetCurrentProcess.Id, owner.readInt32(0))
        Finally
            owner.close()
            waiter.close()
        End Try
    End Sub

    <Fact>
    Public Sub CloseTwiceIsHarmless()
        Dim map As New MemMap("test-close", 4096)
        map.close()
        map.close()
        ' The second close did nothing harmful, and once both closes have run a new map on the
        ' name reports IsNew, so closing freed the name.
        Dim again As New MemMap("test-close", 4096)
        Assert.True(again.IsNew)
        again.close()
    End Sub

    <Fact>
    Public Sub StringsComeBackAsWritten()
        Dim map As New MemMap("test-strings", 4096)
        Try
            map.writeString(0, "héllo wörld ✓")
            ' The length passed, 13, is the string's character count.
            Assert.Equal("héllo wörld ✓", map.readString(0, 13))
            ' readStringAuto takes only the offset, so the stored bytes alone must mark where the
            ' string ends.
            map.writeStringAuto(100, "héllo")
            Assert.Equal("héllo", map.readStringAuto(100))
        Finally
            map.close()
        End Try
    End Sub

    <Fact>
    Public Sub IntArraysComeBackAsWritten()
        Dim map As New MemMap("test-arrays", 4096)
        Try
            map.writeIntArray(0, {1, 2, 3})
            ' readIntArray takes the element count, 3, and returns the values in the order
            ' written.
            Assert.Equal({1, 2, 3}, map.readIntArray(0, 3))
        Finally
            map.close()
        End Try
    End Sub
End Class
