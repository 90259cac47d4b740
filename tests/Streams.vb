''' <summary>
''' Builds the small transport and program streams that the tests read and patch.
''' </summary>
Friend Module Streams

    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "HDPatch.Tests-" & Guid.NewGuid().ToString("N"))).FullName

    Public Function WriteFile(ByVal name As String, ByVal data() As Byte) As String
        Dim filePath As String = Path.Combine(Folder, name)
        File.WriteAllBytes(filePath, data)
        Return filePath
    End Function

    Public Function Join(ByVal ParamArray parts()() As Byte) As Byte()
        Dim ms As New MemoryStream
        For Each part As Byte() In parts
            ms.Write(part, 0, part.Length)
        Next
        Return ms.ToArray()
    End Function

    Public Function Fill(ByVal length As Integer, ByVal value As Byte) As Byte()
        Return Enumerable.Repeat(value, length).ToArray()
    End Function

    Private Function Word(ByVal w As Long) As Byte()
        Return New Byte() {CByte((w >> 24) And 255), CByte((w >> 16) And 255), CByte((w >> 8) And 255), CByte(w And 255)}
    End Function

    ''' <summary>A sequence header: start code, then the 8 value bytes (marker bit set, VBV 112).</summary>
    Public Function Seq(ByVal h As Integer, ByVal v As Integer, ByVal ar As Integer, ByVal fr As Integer, ByVal rate As Integer) As Byte()
        Return Join(New Byte() {0, 0, 1, &HB3}, Word((CLng(h) << 20) Or (v << 8) Or (ar << 4) Or fr), Word((CLng(rate \ 400) << 14) Or &H2000 Or (112 << 3)))
    End Function

    ''' <summary>A PES packet; video and audio ids get the optional header with a 5-byte PTS.</summary>
    Public Function Pes(ByVal id As Byte, ByVal payload() As Byte) As Byte()
        If id <> &HBE Then payload = Join(New Byte() {&H80, &H80, 5, &H21, 0, 1, 0, 1}, payload)
        Return Join(New Byte() {0, 0, 1, id, CByte(payload.Length >> 8), CByte(payload.Length And 255)}, payload)
    End Function

    ''' <summary>A 188-byte transport packet, padded with 0xFF; an adaptation field when af is given.</summary>
    Public Function Packet(ByVal pid As Integer, ByVal start As Boolean, ByVal payload() As Byte, Optional ByVal af() As Byte = Nothing) As Byte()
        Dim head() As Byte = {&H47, CByte(If(start, &H40, 0) Or (pid >> 8)), CByte(pid And 255), CByte(If(af Is Nothing, &H10, &H30))}
        If af IsNot Nothing Then head = Join(head, New Byte() {CByte(af.Length)}, af)
        Dim p() As Byte = Join(head, payload)
        Return Join(p, Fill(188 - p.Length, &HFF))
    End Function

    Public Function PackHeader(ByVal stuffing As Integer) As Byte()
        Return Join(New Byte() {0, 0, 1, &HBA, &H44, 0, 4, 0, 4, 1, 1, &H89, &HC3, CByte(&HF8 Or stuffing)}, Fill(stuffing, &HFF))
    End Function

    Public ReadOnly SystemHeaderBytes() As Byte = {0, 0, 1, &HBB, 0, 6, &H80, 0, 1, 4, &HE1, &HFF}

    ''' <summary>A PAT packet, then for each header a video PES packet (the second with an
    ''' adaptation field) and a continuation packet.</summary>
    Public Function TransportStream(ByVal headers As Integer) As Byte()
        Dim ts As Byte() = Packet(0, True, New Byte() {0, &HB0, &HD})
        For i As Integer = 0 To headers - 1
            ts = Join(ts, Packet(&H100, True, Pes(&HE0, Join(Seq(1920, 1088, 3, 4, 8000000 + i * 400), New Byte() {0, 0, 1, &HB8})), If(i = 1, New Byte() {&H50, 0, 0, 0, 0, 0, 0}, Nothing)), Packet(&H100, False, Fill(100, &H11)))
        Next
        Return ts
    End Function

    ''' <summary>For each header a pack (the first with a system header, the second with stuffing),
    ''' an audio PES, the video PES and a padding PES.</summary>
    Public Function ProgramStream(ByVal headers As Integer) As Byte()
        Dim ps(-1) As Byte
        For i As Integer = 0 To headers - 1
            ps = Join(ps, PackHeader(If(i = 1, 2, 0)), If(i = 0, SystemHeaderBytes, New Byte() {}), Pes(&HC0, Fill(40, &H22)), Pes(&HE0, Join(Seq(1440, 1080, 2, 3, 12000000 + i * 400), Fill(60, &H33))), Pes(&HBE, Fill(20, &HFF)))
        Next
        Return ps
    End Function

    ''' <summary>The stream as a patch of its first (or every) sequence header must leave it.</summary>
    Public Function Patched(ByVal data() As Byte, ByVal value() As Byte, ByVal count As Integer) As Byte()
        Dim result() As Byte = CType(data.Clone(), Byte())
        For i As Integer = 0 To data.Length - 12
            If count > 0 AndAlso SequenceHeader.IsSequenceHeader(data, i) Then
                Array.Copy(value, 0, result, i + 4, 8)
                count -= 1
            End If
        Next
        Return result
    End Function

    ''' <summary>A patcher on the file, with its callbacks set as the form sets them.</summary>
    Public Function OpenPatcher(ByVal filePath As String, ByVal calls As List(Of String)) As MPEG2Patcher
        Dim patcher As New MPEG2Patcher
        patcher.CallBackMethodUpdate = New UpdateCallBack(Sub(pct) calls.Add("update"))
        patcher.CallBackMethodComplete = New CompleteCallBack(Sub() calls.Add("complete"))
        patcher.CallBackMethodError = New ErrorCallBack(Sub(msg) calls.Add("error: " & msg))
        patcher.MPEGFile = filePath
        Return patcher
    End Function

End Module
