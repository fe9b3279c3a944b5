' Example: writes a message to the instrument at a bus address and prints its reply.
' Usage: mono Example.exe ADDRESS MESSAGE
Module Program
    Function Main(args() As String) As Integer
        Dim addr As Short = CShort(args(0)), st As Short, poll As Short, l As Short, reply As String = ""
        initialize(21, 0)     ' the board's own bus address
        settimeout(1000)
        setoutputEOS(1, 10)   ' EOI + LF after each message written
        setinputEOS(11)       ' reads end on EOI, LF or CR
        If GpibBoardPresent() = 0 OrElse ListenerPresent(addr) = 0 Then
            Console.WriteLine("No instrument listens at address " & addr)
            Return 1
        End If
        send(addr, args(1), st)
        spoll(addr, poll, st)
        Console.WriteLine("Status byte: " & poll)
        enter(reply, 255, l, addr, st)
        Console.WriteLine("Reply: " & reply & " (status " & st & ")")
        Return st
    End Function
End Module
