' The stand-in driver holds one bus for the whole process: these tests stay in one class, so
' xunit runs them one at a time, each on a bus that New resets.
Public Class Module1Tests
    ''' <summary>
    ''' Shared output arguments that each driver call overwrites; s starts empty so enter has a
    ''' string to fill.
    ''' </summary>
    Private st As Short, l As Short, s As String = ""

    ''' <summary>
    ''' Runs before each test: it resets the bus with the board at address 21 and clears both
    ''' terminators, so each test sees only the terminators it sets.
    ''' </summary>
    Public Sub New()
        initialize(21, 0)
        setoutputEOS(0, 0)
        setinputEOS(0)
    End Sub

    <Fact>
    Public Sub BoardSetUpIsReadBack()
        setport(0, &H2B8)
        settimeout(3000)
        setoutputEOS(1, 10)
        setinputEOS(11)
        Enable488SD(1, 10)
        ' Each setting made above must read back unchanged through GPIBFeature, and the listener
        ' entry reports the board address given to initialize.
        Assert.Equal(&H2B8, GPIBFeature(IEEEIOBASE))
        Assert.Equal(3000, GPIBFeature(IEEETIMEOUT))
        Assert.Equal(10, GPIBFeature(IEEEOUTPUTEOS2))
        Assert.Equal(11, GPIBFeature(IEEEINPUTEOS))
        Assert.Equal(1, GPIBFeature(IEEE488SD))
        Assert.Equal(21, GPIBFeature(IEEEListener))
    End Sub

    <Fact>
    Public Sub BoardAndInstrumentsAreFound()
        Assert.Equal(1, GpibBoardPresent())
        Assert.Equal(1, ListenerPresent(12))
        Assert.Equal(0, ListenerPresent(21))
    End Sub

    <Fact>
    Public Sub SendWritesMessageAndTerminator()
        setoutputEOS(1, 10)
        send(12, "VOLT 1", st)
        Assert.Equal(0S, st)
        send(5, "*RST", st)
        enter(s, 80, l, 12, st)
        ' The LF comes from the output terminator set above, and each address returns only its own
        ' message.
        Assert.Equal("VOLT 1" & vbLf, s)
        enter(s, 80, l, 5, st)
        Assert.Equal("*RST" & vbLf, s)
    End Sub

    <Fact>
    Public Sub EnterReadsRepliesInOrder()
        ' The output terminator cleared in New adds nothing here, so the input terminator alone
        ' splits the two replies, and l counts 3 characters without the LF.
        send(12, "1.5" & vbLf & "2.5" & vbLf, st)
        setinputEOS(11)
        enter(s, 80, l, 12, st)
        Assert.Equal("1.5", s)
        Assert.Equal(3S, l)
        enter(s, 80, l, 12, st)
        Assert.Equal("2.5", s)
        Assert.Equal(0S, st)
    End Sub

    <Fact>
    Public Sub TransmitAddressesTheTalkerForReceive()
        send(12, "hello", st)
        transmit("?_L", st) ' UNL, UNT, talk address 12
        receive(s, 80, l, st)
        Assert.Equal("hello", s)
        send(12, "x", st)
        transmit(Chr(&H14), st) ' DCL
        receive(s, 80, l, st)
        ' After the clear the earlier byte is gone, so receive fails with a nonzero status.
        Assert.NotEqual(0S, st)
    End Sub

    <Fact>
    Public Sub PollsShowWhoHoldsBytes()
        Dim poll As Short
        send(3, "x", st)
        spoll(3, poll, st)
        Assert.Equal(16S, poll)
        ppoll(poll)
        Assert.Equal(8S, poll)
        Assert.Equal(1, srq())
        ' Reading the queued byte empties it, and after that both the poll byte and srq drop to
        ' zero.
        enter(s, 80, l, 3, st)
        spoll(3, poll, st)
        Assert.Equal(0S, poll)
        Assert.Equal(0, srq())
    End Sub

    Private Function RoundTrip(words() As Short, count As Integer) As Short()
        ' The five words fit within rarray's limit of 10, and l must equal the count that was
        ' sent.
        Dim back(4) As Short
        transmit("?,", st) ' UNL, listen address 12
        tarray(words, count, 1, st)
        Assert.Equal(0S, st)
        transmit("_L", st) ' UNT, talk address 12
        rarray(back, 10, l, st)
        Assert.Equal(CShort(count), l)
        Return back
    End Function

    <Fact>
    Public Sub ArraysMoveWords()
        Assert.Equal(New Short() {0, 1, -2, 3, 0}, RoundTrip(New Short() {0, 1, -2, 3, 4}, 6))
    End Sub

    <Fact>
    Public Sub OddByteCountsKeepTheLastByte()
        ' A count of 5 keeps only the low byte of &H506, which reads back as &H6.
        Assert.Equal(New Short() {0, &H102, &H304, &H6, 0}, RoundTrip(New Short() {0, &H102, &H304, &H506}, 5))
    End Sub

    <Fact>
    Public Sub EnterEndsAtTerminatorOrMaxlen()
        send(12, "AB" & vbCr & "CD;EFG", st)
        setinputEOS(11)
        enter(s, 80, l, 12, st)
        Assert.Equal("AB", s)
        setinputEOS(768 + Asc(";"))
        enter(s, 80, l, 12, st)
        Assert.Equal("CD", s)
        ' A maximum length of 2 stops the read after "EF" even though no terminator follows.
        enter(s, 2, l, 12, st)
        Assert.Equal("EF", s)
    End Sub

    <Fact>
    Public Sub FailuresGiveStatus()
        enter(s, 80, l, 12, st)
        Assert.Equal("", s)
        Assert.NotEqual(0S, st)
        send(31, "x", st)
        Assert.NotEqual(0S, st)
    End Sub
End Class
