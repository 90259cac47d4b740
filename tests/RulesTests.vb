''' <summary>
''' Checks the low-level parsing rules the patcher depends on, using inputs built by the Streams
''' helpers. A sequence header is round-tripped through its setters, its 18-bit bit rate split is
''' checked bit by bit, and out-of-range values must be refused without changing the stored bytes.
''' Transport packets must locate their payload past an optional adaptation field, or report none.
''' PES, pack and system headers must report lengths derived from their own length and stuffing
''' fields, and the logger must append one line for each call.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub SequenceHeaderSplitsTheBitRateAndChecksRanges()
        Dim raw() As Byte = Seq(720, 480, 2, 4, 6000000)
        Dim seqHeader As New SequenceHeader(raw)
        ' GetValue returns the 8 bytes after the 4-byte start code.
        Assert.Equal(raw.Skip(4).ToArray(), seqHeader.GetValue())

        seqHeader.BitRate = 8000000
        Dim value() As Byte = seqHeader.GetValue()
        Assert.Equal(8000000, seqHeader.BitRate)
        ' 20000 units of 400 bps: the upper 9 bits are 39, the lower 9 bits 32.
        Dim w2 As Long = (CLng(value(4)) << 24) Or (CLng(value(5)) << 16) Or (CLng(value(6)) << 8) Or value(7)
        Assert.Equal({39L, 32L}, {w2 >> 23, (w2 >> 14) And 511})

        Assert.Throws(Of Exception)(Sub() seqHeader.HorizontalSize = 4096)
        Assert.Throws(Of Exception)(Sub() seqHeader.VerticalSize = 0)
        Assert.Throws(Of Exception)(Sub() seqHeader.AspectRatio = 5)
        Assert.Throws(Of Exception)(Sub() seqHeader.FrameRate = 9)
        Assert.Throws(Of Exception)(Sub() seqHeader.BitRate = 0)
        ' Each refused setter left the bytes as they were before it.
        Assert.Equal(value, seqHeader.GetValue())

        seqHeader.AspectRatio = 4
        Assert.Equal("720x480, 2.21:1, 29.97fps, 8000000bps", seqHeader.ToString())
    End Sub

    <Fact>
    Public Sub TransportPacketFindsThePayload()
        Assert.Equal(4, New TransportPacket(Packet(&H100, True, New Byte() {})).PayloadPosition)
        Dim withField As New TransportPacket(Join(Fill(10, 0), Packet(&H100, True, New Byte() {}, Fill(7, 0))), 10)
        ' The packet begins at offset 10, and 22 is 10 plus the 4 header bytes, 1 length byte and
        ' 7 field bytes.
        Assert.Equal(22, withField.PayloadPosition)

        Dim fieldOnly() As Byte = Packet(&H100, False, New Byte() {}, Fill(183, 0))
        ' Control 0x20 means an adaptation field with no payload.
        fieldOnly(3) = &H20
        Assert.False(New TransportPacket(fieldOnly).HasPayload())
        Assert.Equal(-1, New TransportPacket(fieldOnly).PayloadPosition)
    End Sub

    <Fact>
    Public Sub PesPackAndSystemHeadersGiveTheirLengths()
        Dim video As New PESHeader(Pes(&HE0, Fill(100, 0)))
        ' 14 is 6 fixed bytes plus 3 flag bytes plus a 5-byte PTS, and 114 adds the 100 payload
        ' bytes; padding has no optional header, so it is 6 and 6 + 20.
        Assert.Equal({14, 114}, {video.HeaderLength, video.PacketLength})
        Dim padding As New PESHeader(Pes(&HBE, Fill(20, &HFF)))
        Assert.Equal({6, 26}, {padding.HeaderLength, padding.PacketLength})

        ' 14 fixed bytes plus 3 stuffing bytes.
        Assert.Equal(17, New PackHeader(PackHeader(3)).HeaderLength)
        Assert.Equal(12, New SystemHeader(SystemHeaderBytes).HeaderLength)
    End Sub

    <Fact>
    Public Sub LoggerAppendsToTheLogFile()
        Logger.LogFile = Path.Combine(Folder, "logger.log")
        Logger.Log("first")
        Logger.Log("second")
        Assert.Equal({"first", "second"}, File.ReadAllLines(Logger.LogFile))
    End Sub

End Class
