''' <summary>
''' Exercises MemChannel, a message queue kept in named shared memory, by opening two instances on
''' the same name, one putting and one getting. The tests cover the state a second instance takes on
''' when it joins, oldest-first delivery, records that wrap the ring, a full ring, timed waits,
''' waking a blocked reader and a damaged header. Each test closes every instance it opened in
''' Finally, and each uses its own channel name so no test sees another's messages.
''' </summary>
Public Class MemChannelTests

    <Fact>
    Public Sub SecondInstanceGetsTheStoredSizeAndTheNextId()
        Dim first As New MemChannel("test-join", 4096)
        ' The size 1000 is ignored: the joiner takes the 4096 stored by the first instance and the
        ' next id, 2.
        Dim second As New MemChannel("test-join", 1000)
        Try
            Assert.Equal(1, first.id)
            Assert.Equal(2, second.id)
            Assert.Equal(4096, second.bufSize)
            Assert.Equal(0, second.numMsg)
        Finally
            first.close()
            second.close()
        End Try
    End Sub

    <Fact>
    Public Sub MessagesComeBackWholeAndOldestFirst()
        Dim sender As New MemChannel("test-order")
        Dim receiver As New MemChannel("test-order")
        Try
            sender.putMsg("message number 1")
            sender.putMsg("héllo wörld ✓")
            ' An empty string is a real record and comes back as "", not skipped.
            sender.putMsg("")
            Assert.Equal(3, receiver.numMsg)
            Assert.Equal("message number 1", receiver.getMsg())
            Assert.Equal("héllo wörld ✓", receiver.getMsg())
            Assert.Equal("", receiver.getMsg())
            Assert.Equal(0, receiver.numMsg)
        Finally
            sender.close()
            receiver.close()
        End Try
    End Sub

    <Theory>
    <InlineData(128)>
    <InlineData(130)>
    Public Sub ARecordThatWrapsIsReadBackWholeByAJoiner(ByVal size As Integer)
        ' Putting the size in the name gives each theory case its own ring.
        Dim sender As New MemChannel("test-wrap" + size.ToString, size)
        Dim receiver As New MemChannel("test-wrap" + size.ToString, size)
        Try
            sender.putMsg(New String("a"c, 20))
            sender.putMsg(New String("b"c, 20))
            Assert.Equal(New String("a"c, 20), receiver.getMsg())
            ' Put only after the first record is consumed, so it can reuse the freed space; the
            ' test's name says this is the record that wraps.
            sender.putMsg("0123456789")
            Assert.Equal(New String("b"c, 20), receiver.getMsg())
            Assert.Equal("0123456789", receiver.getMsg())
        Finally
            sender.close()
            receiver.close()
        End Try
    End Sub

    <Fact>
    Public Sub AFullRingThrowsOutOfMemory()
        Dim channel As New MemChannel("test-full", 128)
        Try
            channel.putMsg(New String("a"c, 40))
            ' At 128 bytes one 40-character record leaves no room for a 10-character one, so
            ' putMsg throws at once, and the failed put leaves the count at 1.
            Assert.Throws(Of OutOfMemoryException)(Sub() channel.putMsg(New String("b"c, 10)))
            Assert.Equal(1, channel.numMsg)
        Finally
            channel.close()
        End Try
    End Sub

    <Fact>
    Public Sub PutMsgWaitSendsOnceARingFreesAndGivesUpAfterItsTimeout()
        Dim sender As New MemChannel("test-wait", 128)
        Dim receiver As New MemChannel("test-wait", 128)
        Try
            sender.putMsg(New String("a"c, 40))
            ' The reader takes the first record after 100 ms, so the 5000 ms wait below ends early
            ' once space frees.
            Dim reader As New Threading.Thread(Sub()
                                                   Threading.Thread.Sleep(100)
                                                   receiver.getMsg()
                                               End Sub)
            reader.Start()
            sender.putmsgwait("after the wait", 5000)
            reader.Join()
            Assert.Equal("after the wait", receiver.getMsg())

            sender.putMsg(New String("a"c, 40))
            Dim watch = Stopwatch.StartNew()
            ' No reader runs now, so the ring stays full and putmsgwait throws only after its 50
            ' ms timeout, which the stopwatch checks.
            Assert.Throws(Of OutOfMemoryException)(Sub() sender.putmsgwait("no room", 50))
            Assert.True(watch.ElapsedMilliseconds >= 50)
        Finally
            sender.close()
            receiver.close()
        End Try
    End Sub

    <Fact>
    Public Sub ABlockedReaderIsWokenByAPutFromAnotherInstance()
        Dim sender As New MemChannel("test-wake")
        Dim receiver As New MemChannel("test-wake")
        Try
            Dim received As String = Nothing
            Dim reader As New Threading.Thread(Sub() received = receiver.getMsg())
            reader.Start()
            ' A false Join after 300 ms shows that getMsg on an empty ring blocks instead of
            ' returning.
            Assert.False(reader.Join(300))
            sender.putMsg("wake up")
            ' The put on another instance must wake the reader within 1500 ms.
            Assert.True(reader.Join(1500))
            Assert.Equal("wake up", received)
        Finally
            sender.close()
            receiver.close()
        End Try
    End Sub

    <Fact>
    Public Sub ACorruptedHeaderMakesGetMsgThrow()
        Dim channel As New MemChannel("test-corrupt", 4096)
        ' The map's name is "FMCHA" joined to the channel name, so it sees the channel's bytes.
        Dim map As New MemMap("FMCHAtest-corrupt", 4096)
        Try
            channel.putMsg("abc")
            ' Overwrites the 32-bit value at offset 24 with 3, which getMsg rejects with a "MemMap
            ' is corrupted" message.
            map.writeInt32(24, 3)
            Dim e = Assert.Throws(Of Exception)(Sub() channel.getMsg())
            Assert.StartsWith("MemMap is corrupted", e.Message)
        Finally
            channel.close()
            map.close()
        End Try
    End Sub
End Class
