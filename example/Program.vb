''' <summary>
''' Passes messages between two processes through a MemChannel: one process sends, the other
''' receives.
''' </summary>
Module Program

    ''' <summary>
    ''' Returns 0 after a send or receive run and 2 when the arguments fit neither form, such as
    ''' "receive ch x", whose count fails to parse.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim count As Integer
        If args.Length >= 3 AndAlso args(0) = "send" Then
            Dim channel As New gmailworker.MemChannel(args(1))
            For Each msg As String In args.Skip(2)
                ' Each message may wait up to 5000 ms for room in the ring.
                channel.putmsgwait(msg, 5000)
            Next
            channel.close()
            Return 0
        ElseIf args.Length = 3 AndAlso args(0) = "receive" AndAlso Integer.TryParse(args(2), count) Then
            Dim channel As New gmailworker.MemChannel(args(1))
            Console.WriteLine("id " + channel.id.ToString)
            ' A count of zero or less skips the loop.
            For i As Integer = 1 To count
                Console.WriteLine(channel.getMsg())
            Next
            channel.close()
            Return 0
        End If
        Console.Error.WriteLine("usage: gmailworker.Example send <channel> <message>... | receive <channel> <count>")
        Return 2
    End Function
End Module
