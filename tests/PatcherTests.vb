<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests reuse file names in the shared Folder and set the static Logger.LogFile, so parallel runs
''' are disabled for the assembly.
''' </summary>
Public Class PatcherTests

    <Fact>
    Public Sub OpenReadsTheFirstSequenceHeader()
        ' Only the first header is read: the second one in this stream carries 8000400 bps, so the
        ' expected 8000000 shows which one was parsed.
        Dim ts As SequenceHeader = OpenPatcher(WriteFile("open.ts", TransportStream(2)), New List(Of String)).GetFirstSequenceHeader()
        Assert.Equal("1920x1088, 16:9, 29.97fps, 8000000bps", ts.ToString())

        Dim ps As SequenceHeader = OpenPatcher(WriteFile("open.mpg", ProgramStream(2)), New List(Of String)).GetFirstSequenceHeader()
        ' Aspect ratio and frame rate come back as raw codes, 2 and 3, not as the text ToString
        ' prints.
        Assert.Equal({1440, 1080, 2, 3, 12000000}, {ps.HorizontalSize, ps.VerticalSize, ps.AspectRatio, ps.FrameRate, ps.BitRate})
    End Sub

    <Fact>
    Public Sub OpenRejectsAnUnknownStreamAndAStreamWithoutHeader()
        ' Bytes of 0x12 match neither a transport sync byte nor a pack start.
        Dim junk As MPEG2Patcher = OpenPatcher(WriteFile("junk.ts", Fill(400, &H12)), New List(Of String))
        Assert.StartsWith("Stream header not recognized", Assert.ThrowsAny(Of Exception)(Function() junk.GetFirstSequenceHeader()).Message)

        ' A valid PAT and a video PES whose payload is all zeros, so the stream type is recognized
        ' but no sequence header start code exists.
        Dim empty As MPEG2Patcher = OpenPatcher(WriteFile("empty.ts", Join(Packet(0, True, New Byte() {0}), Packet(&H100, True, Pes(&HE0, Fill(20, 0))))), New List(Of String))
        Assert.Contains("Sequence header not found", Assert.ThrowsAny(Of Exception)(Function() empty.GetFirstSequenceHeader()).Message)
        ' The first failure closed the file, so a second try reads the header again.
        Assert.StartsWith("Stream header not recognized", Assert.ThrowsAny(Of Exception)(Function() junk.GetFirstSequenceHeader()).Message)
    End Sub

    <Fact>
    Public Sub PatchFirstRewritesOnlyTheFirstHeader()
        For Each stream As Byte() In {TransportStream(2), ProgramStream(2)}
            Dim calls As New List(Of String)
            Dim patcher As MPEG2Patcher = OpenPatcher(WriteFile("first.bin", stream), calls)
            Dim edited As SequenceHeader = patcher.GetFirstSequenceHeader()
            edited.HorizontalSize = 1280
            edited.VerticalSize = 720
            edited.FrameRate = 7

            patcher.SetSequenceHeader(edited)
            patcher.PatchFirstSequenceHeader()

            ' Patched with a count of 1 copies the new 8 value bytes over the first header only,
            ' so the second header must keep its original bytes.
            Assert.Equal(Patched(stream, edited.GetValue(), 1), File.ReadAllBytes(patcher.MPEGFile))
            ' Patching the first header alone raises no update, complete or error callback.
            Assert.Empty(calls)
        Next
    End Sub

    <Fact>
    Public Sub PatchAllRewritesEveryHeaderAndReportsEach()
        For Each stream As Byte() In {TransportStream(3), ProgramStream(3)}
            Dim calls As New List(Of String)
            Dim patcher As MPEG2Patcher = OpenPatcher(WriteFile("all.bin", stream), calls)
            Dim edited As SequenceHeader = patcher.GetFirstSequenceHeader()
            edited.VerticalSize = 1080
            edited.BitRate = 20000000

            patcher.SetSequenceHeader(edited)
            patcher.PatchAllSequenceHeaders()

            Assert.Equal(Patched(stream, edited.GetValue(), 3), File.ReadAllBytes(patcher.MPEGFile))
            ' One update for each of the three headers, then a single complete.
            Assert.Equal({"update", "update", "update", "complete"}, calls)
        Next
    End Sub

    <Fact>
    Public Sub PatchAllReportsABrokenStreamThroughTheErrorCallback()
        ' The log file is set before patching so that the error text can be checked in it.
        Logger.LogFile = Path.Combine(Folder, "app.log")
        Dim stream() As Byte = TransportStream(3)
        ' Offset 564 is the sync byte of the fourth packet, the one carrying the second header, so
        ' the first header is patched before the scan fails.
        stream(3 * 188) = 0
        Dim calls As New List(Of String)
        Dim patcher As MPEG2Patcher = OpenPatcher(WriteFile("broken.ts", stream), calls)
        patcher.SetSequenceHeader(patcher.GetFirstSequenceHeader())

        patcher.PatchAllSequenceHeaders()

        ' The error ends the run: no second update and no complete follow.
        Assert.Equal({"update", "error: Transport packet sync byte not found"}, calls)
        Assert.Contains("Transport packet sync byte not found", File.ReadAllText(Logger.LogFile))
    End Sub

End Class
