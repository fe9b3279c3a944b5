Option Explicit On 

Public Module Module1

    Public Const IEEEListener As Short = 0
    Public Const IEEE488SD As Short = 1
    Public Const IEEEDMA As Short = 2
    Public Const IEEEFIFO As Short = 3
    Public Const IEEEIOBASE As Short = 100
    Public Const IEEETIMEOUT As Short = 200
    Public Const IEEEINPUTEOS As Short = 201
    Public Const IEEEOUTPUTEOS1 As Short = 202
    Public Const IEEEOUTPUTEOS2 As Short = 203
    Public Const IEEEBOARDSELECT As Short = 204
    Public Const IEEEDMACHANNEL As Short = 205

    Declare Sub initialize Lib "IEEE_32M.DLL" Alias "_ieee_initialize@8" (ByVal addr As Integer, ByVal level As Integer)
    Declare Sub boardselect Lib "IEEE_32M.DLL" Alias "_ieee_boardselect@4" (ByVal bd As Integer)
    Declare Sub settimeout Lib "IEEE_32M.DLL" Alias "_ieee_settimeout@4" (ByVal ms As Integer)
    ' IEEE-488.2 hard-coded terminators
    ' c1 is the EOI line, c2 the LF
    ' see also syntax details in Visual Basic Programmers Guide
    ' in the Library Reference - ioctl() command
    ' setoutputEOS(1,10) gives an EOI + LF terminator
    ' setoutputEOS(0,0) gives just EOI
    ' setoutputEOS(0,10) gives just LF
    Declare Sub setoutputEOS Lib "IEEE_32M.DLL" Alias "_ieee_setoutputEOS@8" (ByVal c1 As Integer, ByVal c2 As Integer)
    'VB code calling interface setinputEOS used only to terminate reads
    ' bits 0-3, 4-6 and 7 contain the information as below
    ' detect any char match -
    ' setinputEOS(0)  terminate only on EOI
    ' setinputEOS(11) terminate on EOI, LF or CR
    ' detect 7-bit char match -
    ' setinputEOS(128+11) terminate on EOI, LF or CR
    ' detect full 8-bit char match -
    ' setinputEOS(768+ lower 8-bits of EOS) terminate on EOI or EOS char
    Declare Sub setinputEOS Lib "IEEE_32M.DLL" Alias "_ieee_setinputEOS@4" (ByVal e As Integer)
    Declare Sub IEsend Lib "IEEE_32M.DLL" Alias "_ieee_send@16" (ByVal addr As Integer, ByVal s As String, ByVal slen As Integer, ByRef status As Integer)
    Declare Sub IEenter Lib "IEEE_32M.DLL" Alias "_ieee_enter@20" (ByVal r As String, ByVal maxlen As Integer, ByRef slen As Integer, ByVal addr As Integer, ByRef status As Integer)
    ' VB code calling interface transmit issues commands unaddressed mode
    Declare Sub IEtrans Lib "IEEE_32M.DLL" Alias "_ieee_transmit@12" (ByVal cmd As String, ByVal slen As Integer, ByRef status As Integer)
    ' single-address read
    Declare Sub IEreceive Lib "IEEE_32M.DLL" Alias "_ieee_receive@16" (ByVal s As String, ByVal maxlen As Integer, ByRef slen As Integer, ByRef status As Integer)
    Declare Sub IEspoll Lib "IEEE_32M.DLL" Alias "_ieee_spoll@12" (ByVal addr As Integer, ByRef spoll As Integer, ByRef status As Integer)
    Declare Sub IEppoll Lib "IEEE_32M.DLL" Alias "_ieee_ppoll@4" (ByRef ppoll As Integer)
    ' faster access to integer data
    Declare Sub IEtarray Lib "IEEE_32M.DLL" Alias "_ieee_tarray@16" (ByRef buf As Short, ByVal count As Integer, ByVal eoi As Integer, ByRef status As Integer)
    Declare Sub IErarray Lib "IEEE_32M.DLL" Alias "_ieee_rarray@16" (ByRef buf As Short, ByVal count As Integer, ByRef slen As Integer, ByRef status As Integer)
    ' PC base address
    Declare Sub setport Lib "IEEE_32M.DLL" Alias "_ieee_setport@8" (ByVal board As Integer, ByVal port As Integer)
    ' turn on PC DMA
    Declare Sub dmachannel Lib "IEEE_32M.DLL" Alias "_ieee_dmachannel@4" (ByVal ch As Integer)
    ' allow 488.2
    Declare Sub Enable488EX Lib "IEEE_32M.DLL" Alias "_ieee_enable_488ex@4" (ByVal en As Integer)
    ' for compatibility with earlier interfaces only
    Declare Sub Enable488SD Lib "IEEE_32M.DLL" Alias "_ieee_enable_488sd@8" (ByVal en As Integer, ByVal t As Integer)
    ' perform PC interrupt service
    Declare Function srq Lib "IEEE_32M.DLL" Alias "_ieee_srq@0" () As Integer
    ' find out if a device at given address is present
    Declare Function ListenerPresent Lib "IEEE_32M.DLL" Alias "_ieee_listener_present@4" (ByVal addr As Integer) As Integer
    ' find out if a GPIB board is present
    Declare Function GpibBoardPresent Lib "IEEE_32M.DLL" Alias "_ieee_board_present@0" () As Integer
    ' find out type and number of features supported by the board
    Declare Function GPIBFeature Lib "IEEE_32M.DLL" Alias "_ieee_feature@4" (ByVal f As Integer) As Integer

    Public Sub enter(ByRef s As String, ByRef maxlen As Short, ByRef l As Short, ByRef addr As Short, ByRef status As Short)
        Dim tstatus As Integer, tl As Integer
        ' The driver writes into the string in place, so it is pre-sized to maxlen; Left then
        ' trims it to the length actually received.
        s = Space(maxlen)
        IEenter(s, maxlen, tl, addr, tstatus)
        ' Narrowing the driver's Integer results to Short throws OverflowException if a value
        ' falls outside the Short range.
        l = tl
        s = Left(s, l)
        status = tstatus
    End Sub
    Public Sub receive(ByRef s As String, ByRef maxlen As Short, ByRef l As Short, ByRef status As Short)
        Dim tstatus As Integer, tl As Integer
        s = Space(maxlen)
        IEreceive(s, maxlen, tl, tstatus)
        l = tl
        s = Left(s, l)
        status = tstatus
    End Sub
    Public Sub send(ByRef addr As Short, ByRef s As String, ByRef status As Short)
        Dim tstatus As Integer
        IEsend(addr, s, -1, tstatus)
        status = tstatus
    End Sub
    Public Sub transmit(ByRef cmd As String, ByRef status As Short)
        ' Issue cmd in the unaddressed state
        ' e.g Issuing a factory preset to a 4195A
        ' transmit.(cmd,status)
        Dim tstatus As Integer
        IEtrans(cmd, -1, tstatus)
        status = tstatus
    End Sub
    Public Sub spoll(ByVal addr As Short, ByRef poll As Short, ByRef status As Short)
        Dim tpoll As Integer, tstatus As Integer
        ' perform single serial poll
        IEspoll(addr, tpoll, tstatus)
        poll = tpoll
        status = tstatus
    End Sub
    Public Sub ppoll(ByRef poll As Short)
        Dim tpoll As Integer
        IEppoll(tpoll)
        poll = tpoll
    End Sub
    ''' <summary>
    ''' Sends count bytes taken from buf as 16-bit words; buf is read from index 1, so it must hold
    ''' elements 1 through the rounded-up word count.
    ''' </summary>
    Public Sub tarray(ByRef buf As Object, ByVal count As Integer, ByVal eoi As Short, ByRef status As Short)
        Dim i, l
        ' The staging buffer has indices 0 to 32768, but only index 1 onward is used, so count
        ' must stay within 65536 bytes.
        Dim dbuf(32768) As Short
        ' count is always the number that are going to be sent
        ' if this is a byte count and odd then one extra "dummy byte must be added
        ' so extra will be discarded by the interface
        If (count And 1) = 0 Then
            l = count / 2
        Else
            ' l is untyped, so this result is fractional: a count of 5 gives 3.5, and the loop
            ' below copies words 1 to 3.
            l = (count / 2) + 1
        End If
        For i = 1 To l
            dbuf(i) = buf(i)
        Next i
        Dim tstatus As Integer
        ' Passing element 1 by reference gives the driver the start of the contiguous words.
        IEtarray(dbuf(1), count, eoi, tstatus)
        status = tstatus
    End Sub
    ''' <summary>
    ''' buf must accept indices 1 through the received word count.
    ''' </summary>
    Public Sub rarray(ByRef buf As Object, ByVal count As Integer, ByRef l As Short, ByRef status As Short)
        Dim tstatus As Integer, tl As Integer
        Dim i, n
        Dim dbuf(32768) As Short
        ' count and tl are byte counts, not word counts.
        IErarray(dbuf(1), count, tl, tstatus)
        l = tl
        status = tstatus
        ' number of words to copy, counting any padding byte received
        If (l And 1) = 0 Then
            n = l / 2
        Else
            ' An l of 7 gives 4.5, so words 1 to 4 are copied, and the last one holds the odd
            ' byte.
            n = (l / 2) + 1
        End If
        For i = 1 To n
            buf(i) = dbuf(i)
        Next i
    End Sub

End Module
