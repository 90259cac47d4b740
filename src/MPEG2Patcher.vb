' Parses MPEG-2 transport and program stream headers and rewrites the video sequence header in a
' file. MPEG2Patcher opens the file and identifies a transport stream (first byte 0x47) or a
' program stream (00 00 01 BA). It then walks transport packets, or pack, system and PES headers,
' to the start of each video PES payload. Where that payload begins with a sequence header, it
' returns it as a SequenceHeader or overwrites the eight bytes after its start code with the
' SequenceHeader given to SetSequenceHeader. Set MPEGFile first, and for patching also
' SetSequenceHeader and the callbacks; each public method opens and closes the file itself.
Imports System.Collections.Specialized

''' <summary>
''' Decodes the 4-byte header of one transport packet held in a caller's buffer and records where
''' that packet's payload starts in the same buffer.
''' </summary>
Public Class TransportPacket

#Region " TS Packet member data "

  ' Payload start position (if payload exists)
  Public PayloadPosition As Long

  ' TS Packet header
  Private Header As BitVector32

  ' TS Packet header sections
  Private sync_byte As BitVector32.Section
  Private transport_error_indicator As BitVector32.Section
  Private payload_unit_start_indicator As BitVector32.Section
  Private transport_priority As BitVector32.Section
  Private pid_indicator As BitVector32.Section
  Private transport_scrambling_control As BitVector32.Section
  Private adaptation_field_control As BitVector32.Section
  Private continuity_counter As BitVector32.Section

#End Region

#Region " Ctor "

  ' TS Packet Constructor
  Public Sub New(ByVal buf() As Byte, Optional ByVal pos As Long = 0)

    ' If the buffer at pos does not represent a complete TS Packet throw exception
    If buf(pos) <> &H47 Then Throw New System.Exception("Transport packet sync byte not found")

    ' Read in the 4-byte TS packey header
    Dim hdr(3) As Byte

    ' Reads buf(pos) through buf(pos + 3); Array.Copy throws when the buffer has fewer than four
    ' bytes from pos.
    Array.Copy(buf, pos, hdr, 0, 4)

    ' Need to set our bit vector to the value of the byte array
    ' which are big endian (MSB), thus need to flip order before
    ' passing in to the Int32 constructor
    Array.Reverse(hdr)
    ' After the reversal, on a little-endian machine the first header byte lands in bits 24-31 of
    ' the Int32, so the sections built in ParseHeader count upward from the last header bit.
    Header = New BitVector32(BitConverter.ToInt32(hdr, 0))

    ParseHeader()

    ' Set the payload position if present
    Select Case AdaptationFieldControl
      ' Codes 0 and 2 set PayloadPosition to -1, and HasPayload reports False for the same codes.
      Case 0, 2 ' No payload in this packet
        PayloadPosition = -1
      Case 1 ' Payload with no adaptation header
        PayloadPosition = pos + 4
      Case 3 ' Payload starts 1 + adaptation_field_length
        Dim afl As Byte = buf(pos + 4)
        ' Skips the length byte plus the adaptation field: for pos 0 and a length byte of 7, the
        ' payload starts at index 12. The result is an index into buf, not an offset from pos.
        PayloadPosition = pos + 5 + CInt(afl)
    End Select

  End Sub

  ''' <summary>
  ''' Builds the sections from the least significant bit upward, each chained after the previous
  ''' one: continuity counter 4 bits, adaptation field control 2, scrambling control 2, PID 13, then
  ''' three 1-bit flags and the 8-bit sync byte, filling all 32 bits. Moving a section shifts every
  ''' field after it.
  ''' </summary>
  Private Sub ParseHeader()

    continuity_counter = BitVector32.CreateSection(15)
    adaptation_field_control = BitVector32.CreateSection(3, continuity_counter)
    transport_scrambling_control = BitVector32.CreateSection(3, adaptation_field_control)
    pid_indicator = BitVector32.CreateSection(8191, transport_scrambling_control)
    transport_priority = BitVector32.CreateSection(1, pid_indicator)
    payload_unit_start_indicator = BitVector32.CreateSection(1, transport_priority)
    transport_error_indicator = BitVector32.CreateSection(1, payload_unit_start_indicator)
    sync_byte = BitVector32.CreateSection(255, transport_error_indicator)

  End Sub

#End Region

#Region " Public methods "

  ' Returns True if this packet's payload field is present
  Public Function HasPayload() As Boolean
    ' True for code 1 (payload only) or 3 (adaptation field, then payload), the cases where the
    ' constructor sets a non-negative PayloadPosition.
    Return (AdaptationFieldControl = 1 Or AdaptationFieldControl = 3)
  End Function

  ' Returns True if this packet has an adaptation field
  Private Function HasAdaptationField() As Boolean
    Return (AdaptationFieldControl = 2 Or AdaptationFieldControl = 3)
  End Function

  ' Returns True if this packet is a Null Packet
  Private Function NullPacket() As Boolean
    Return (PID = 8191)
  End Function

#End Region

#Region " Public properties "

  Public ReadOnly Property SyncByte() As Byte
    Get
      ' The constructor has already required 0x47 in the first header byte, which these top eight
      ' bits hold.
      Return CByte(Header(sync_byte))
    End Get
  End Property

  Public ReadOnly Property TransportErrorIndicator() As Boolean
    Get
      Return Header(transport_error_indicator)
    End Get
  End Property

  Public ReadOnly Property PayloadUnitStartIndicator() As Boolean
    Get
      Return Header(payload_unit_start_indicator)
    End Get
  End Property

  Public ReadOnly Property TransportPriority() As Boolean
    Get
      Return Header(transport_priority)
    End Get
  End Property

  Public ReadOnly Property PID() As Short
    Get
      ' The section is 13 bits wide (0 to 8191), so the value fits in a Short without going
      ' negative.
      Return CShort(Header(pid_indicator))
    End Get
  End Property

  Public ReadOnly Property TransportScramblingControl() As Byte
    Get
      Return CByte(Header(transport_scrambling_control))
    End Get
  End Property

  Public ReadOnly Property AdaptationFieldControl() As Byte
    Get
      Return CByte(Header(adaptation_field_control))
    End Get
  End Property

  Public ReadOnly Property ContinuityCounter() As Byte
    Get
      Return CByte(Header(continuity_counter))
    End Get
  End Property

#End Region

#Region " ToString override "

  Public Overrides Function ToString() As String
    ' PID is shown in hexadecimal and the other fields in decimal or as True/False.
    Return "SyncByte: " & SyncByte & _
      " - TransportErrorIndicator: " & TransportErrorIndicator & _
      " - PayloadUnitStartIndicator: " & PayloadUnitStartIndicator & _
      " - TransportPriority: " & TransportPriority & _
      " - PID: " & Hex(PID) & _
      " - TransportScramblingControl: " & TransportScramblingControl & _
      " - AdaptationFieldControl: " & AdaptationFieldControl & _
      " - ContinuityCounter: " & ContinuityCounter & _
      " - Payload: " & HasPayload()
  End Function

#End Region

End Class

''' <summary>
''' Holds the eight bytes that follow a sequence header start code (00 00 01 B3) as two bit vectors.
''' It exposes size, aspect ratio, frame rate, VBV buffer size and bit rate for reading and
''' range-checked editing, and GetValue turns them back into bytes in file order.
''' </summary>
Public Class SequenceHeader

#Region " Seq member data "

  ''' <summary>
  ''' Header1 holds the four bytes after the start code and Header2 the next four; both are stored
  ''' reversed so that bit positions match the sections built in ParseHeader.
  ''' </summary>
  Private Header1, Header2 As BitVector32

  ' Sequence header sections
  Private frame_rate As BitVector32.Section
  Private aspect_ratio As BitVector32.Section
  Private vertical_size As BitVector32.Section
  Private horizontal_size As BitVector32.Section
  Private load_non_intra_quantiser_matrix As BitVector32.Section
  Private load_intra_quantiser_matrix As BitVector32.Section
  Private constrained_parameters_flag As BitVector32.Section
  Private vbv_buffer_size As BitVector32.Section
  Private place_holder As BitVector32.Section
  Private bit_rate1 As BitVector32.Section
  Private bit_rate2 As BitVector32.Section

#End Region

#Region " Alt display helper "
  ''' <summary>
  ''' Display labels indexed by the aspect ratio and frame rate codes; index 0 is the forbidden
  ''' code, and the setters accept only codes that index these arrays.
  ''' </summary>
  Private ARValue() As String = {"forbidden", "1:1", "4:3", "16:9", "2.21:1"}
  Private FRValue() As String = {"forbidden", "23.97", "24", "25", "29.97", _
                                 "30", "50", "59.94", "60"}
#End Region

#Region " Shared helper "

  ''' <summary>
  ''' Tests the fourth byte first, then the 00 00 01 prefix; buf must reach at least pos + 3.
  ''' </summary>
  Public Shared Function IsSequenceHeader(ByVal buf() As Byte, Optional ByVal pos As Long = 0) As Boolean
    If buf(pos + 3) <> &HB3 Then Return False
    If buf(pos) <> &H0 Then Return False
    If buf(pos + 1) <> &H0 Then Return False
    If buf(pos + 2) <> &H1 Then Return False

    Return True
  End Function

#End Region

#Region " Ctor "

  Public Sub New(ByVal buf() As Byte, Optional ByVal pos As Long = 0)
    ' If the buffer at pos does not hold a sequence header throw exception

    If IsSequenceHeader(buf, pos) Then
      ' The same 4-byte array is filled from buf(pos + 4) through buf(pos + 7) and then from
      ' buf(pos + 8) through buf(pos + 11), so the buffer needs twelve bytes from pos.
      Dim shdr(3) As Byte

      Array.Copy(buf, pos + 4, shdr, 0, shdr.Length)
      Array.Reverse(shdr)
      Me.Header1 = New BitVector32(BitConverter.ToInt32(shdr, 0))

      Array.Copy(buf, pos + 8, shdr, 0, shdr.Length)
      Array.Reverse(shdr)
      Me.Header2 = New BitVector32(BitConverter.ToInt32(shdr, 0))

      ParseHeader()
    Else
      Throw New System.Exception("Invalid sequence header start code: " & Hex(buf(pos)) & " " & Hex(buf(pos + 1)) & " " & Hex(buf(pos + 2)) & " " & Hex(buf(pos + 3)))
    End If
  End Sub

#End Region

#Region " Ret Value "

  ''' <summary>
  ''' Undoes the constructor's reversal so each Int32 comes back in file byte order. The eight
  ''' returned bytes replace exactly the bytes the constructor read after the start code.
  ''' </summary>
  Public Function GetValue() As Byte()
    Dim b1() As Byte = BitConverter.GetBytes(Me.Header1.Data)
    Array.Reverse(b1)
    Dim b2() As Byte = BitConverter.GetBytes(Me.Header2.Data)
    Array.Reverse(b2)

    Dim b(7) As Byte
    Array.Copy(b1, 0, b, 0, 4)
    Array.Copy(b2, 0, b, 4, 4)

    Return b

  End Function

#End Region

#Region " Header Parsing "

  Private Sub ParseHeader()
    ' Header1 sections, lowest bits first: frame rate 4 bits, aspect ratio 4, vertical size 12 and
    ' horizontal size 12, so horizontal size comes from the first twelve bits after the start
    ' code.
    frame_rate = BitVector32.CreateSection(15)
    aspect_ratio = BitVector32.CreateSection(15, frame_rate)
    vertical_size = BitVector32.CreateSection(4095, aspect_ratio)
    horizontal_size = BitVector32.CreateSection(4095, vertical_size)
    ' Header2 restarts at bit 0: two 1-bit flags, the constrained parameters flag, 10-bit VBV
    ' size, a 1-bit place holder, then the bit rate split into two 9-bit sections, with bit_rate2
    ' holding the upper nine bits.
    load_non_intra_quantiser_matrix = BitVector32.CreateSection(1)
    load_intra_quantiser_matrix = BitVector32.CreateSection(1, load_non_intra_quantiser_matrix)
    constrained_parameters_flag = BitVector32.CreateSection(1, load_intra_quantiser_matrix)
    vbv_buffer_size = BitVector32.CreateSection(1023, constrained_parameters_flag)
    place_holder = BitVector32.CreateSection(1, vbv_buffer_size)
    bit_rate1 = BitVector32.CreateSection(511, place_holder)
    bit_rate2 = BitVector32.CreateSection(511, bit_rate1)
  End Sub

#End Region

#Region " Properties "

  ' Sequence header properties

  Public Property HorizontalSize() As Integer
    Get
      Return Me.Header1(Me.horizontal_size)
    End Get
    Set(ByVal Value As Integer)
      ' The bound of 4096 matches the 12-bit section, and 0 is rejected too.
      If Value > 0 And Value < 4096 Then
        Me.Header1(Me.horizontal_size) = Value
      Else
        Throw New System.Exception("Invalid HSize value: " & CStr(Value))
      End If
    End Set
  End Property

  Public Property VerticalSize() As Integer
    Get
      Return Me.Header1(Me.vertical_size)
    End Get
    Set(ByVal Value As Integer)
      If Value > 0 And Value < 4096 Then
        Me.Header1(Me.vertical_size) = Value
      Else
        Throw New System.Exception("Invalid VSize value: " & CStr(Value))
      End If
    End Set
  End Property

  Public Property AspectRatio() As Integer
    Get
      Return Me.Header1(Me.aspect_ratio)
    End Get
    Set(ByVal Value As Integer)
      ' Accepts codes 1 to 4, the entries of ARValue after the forbidden one.
      If Value > 0 And Value <= 4 Then
        Me.Header1(Me.aspect_ratio) = Value
      Else
        Throw New System.Exception("Invalid AspectRatio value: " & CStr(Value))
      End If
    End Set
  End Property

  Public Property FrameRate() As Integer
    Get
      Return Me.Header1(Me.frame_rate)
    End Get
    Set(ByVal Value As Integer)
      ' Accepts codes 1 to 8, the entries of FRValue after the forbidden one.
      If Value > 0 And Value <= 8 Then
        Me.Header1(Me.frame_rate) = Value
      Else
        Throw New System.Exception("Invalid FrameRate value: " & CStr(Value))
      End If
    End Set
  End Property

  Public Property VBVBufferSize() As Integer
    Get
      Return Me.Header2(Me.vbv_buffer_size)
    End Get
    Set(ByVal Value As Integer)
      If Value > 0 And Value < 1024 Then
        Me.Header2(Me.vbv_buffer_size) = Value
      Else
        Throw New System.Exception("Invalid VBVBufferSize value: " & CStr(Value))
      End If
    End Set
  End Property

  Public Property BitRate() As Integer
    Get
      ' Joins the two sections into the 18-bit count and scales it by 400 bps: bit_rate2 73 and
      ' bit_rate1 124 give 73 * 512 + 124 = 37500, returned as 15,000,000.
      Return ((Me.Header2(Me.bit_rate2) << 9) Or Me.Header2(Me.bit_rate1)) * 400
    End Get
    Set(ByVal Value As Integer)
      'Max value of the BitRate values (BitRate1+BitRate2) is:
      '11 1111 1111 1111 1111 => 262143 => 104,857,200 bps (104.8 Mbps)
      If Value > 0 And Value / 400 < 262144 Then
        ' Value / 400 is a Double, so CInt rounds to the nearest 400 bps unit rather than
        ' truncating, up to the 18-bit maximum of 262143.
        Dim br As Integer = Math.Min(CInt(Value / 400), 262143)
        ' Splits the count: for 15,000,000 bps br is 37500, br >> 9 gives 73 for the upper section
        ' and the lower section receives 124.
        Me.Header2(Me.bit_rate2) = br >> 9
        Me.Header2(Me.bit_rate1) = br << 23 >> 23
      Else
        Throw New System.Exception("Invalid BitRate value: " & CStr(Value))
      End If
    End Set
  End Property

#End Region

#Region " ToString overrides "

  ''' <summary>
  ''' Prints the raw numeric codes and the VBV size, while ToString turns the aspect ratio and frame
  ''' rate codes into labels and leaves out VBV.
  ''' </summary>
  Public Function ToStringRaw() As String
    Return CStr(Me.HorizontalSize) + "x" + CStr(Me.VerticalSize) + _
        ", A/R:" + CStr(Me.AspectRatio) + ", F/R:" + CStr(Me.FrameRate) + _
        ", VBV:" + CStr(Me.VBVBufferSize) + ", " + CStr(Me.BitRate) + "bps"
  End Function

  Public Overrides Function ToString() As String
    Return CStr(Me.HorizontalSize) + "x" + CStr(Me.VerticalSize) + _
          ", " + ARValue(Me.AspectRatio) + ", " + FRValue(Me.FrameRate) + _
          "fps, " + CStr(Me.BitRate) + "bps"
  End Function

#End Region

End Class

''' <summary>
''' Reads the start code, stream id and length field of a PES packet and works out how many bytes
''' come before its payload and how long the whole packet is.
''' </summary>
Public Class PESHeader

#Region " PES Header member data "

  Private PESStreamID As Byte
  Private PESPacketLength As Integer = 0
  Private PESHeaderLength As Integer = 0

#End Region

#Region " Shared Helpers "

  ''' <summary>
  ''' Accepts stream ids 0xBD to 0xEF after the 00 00 01 prefix. Codes such as a pack header (0xBA)
  ''' fail, which is what ends the PES loops in MPEG2Patcher.
  ''' </summary>
  Public Shared Function IsPESPacket(ByVal buf() As Byte, Optional ByVal pos As Long = 0) As Boolean
    If buf(pos) <> &H0 Then Return False
    If buf(pos + 1) <> &H0 Then Return False
    If buf(pos + 2) <> &H1 Then Return False
    If buf(pos + 3) < &HBD Or buf(pos + 3) > &HEF Then Return False

    Return True
  End Function

  ''' <summary>
  ''' Accepts only stream ids 0xE0 to 0xEF, the same range that IsVideoStream tests.
  ''' </summary>
  Public Shared Function IsPESVideoPacket(ByVal buf() As Byte, Optional ByVal pos As Long = 0) As Boolean
    If buf(pos) <> &H0 Then Return False
    If buf(pos + 1) <> &H0 Then Return False
    If buf(pos + 2) <> &H1 Then Return False
    If buf(pos + 3) < &HE0 Or buf(pos + 3) > &HEF Then Return False

    Return True
  End Function

  Public Shared Function IsPESAudioPacket(ByVal buf() As Byte, Optional ByVal pos As Long = 0) As Boolean
    If buf(pos) <> &H0 Then Return False
    If buf(pos + 1) <> &H0 Then Return False
    If buf(pos + 2) <> &H1 Then Return False
    If buf(pos + 3) < &HC0 Or buf(pos + 3) > &HDF Then Return False

    Return True
  End Function

#End Region

#Region " Ctor "

  Public Sub New(ByVal buf() As Byte, Optional ByVal pos As Long = 0)
    Dim pshdr(5) As Byte

    If IsPESPacket(buf, pos) Then
      ' After the six bytes 00 00 01 id hi lo are reversed, index 2 holds the stream id. Indexes 0
      ' and 1 hold the length's low byte then high byte, which ToUInt16 reads as the big-endian
      ' length on a little-endian machine.
      Array.Copy(buf, pos, pshdr, 0, pshdr.Length)
      Array.Reverse(pshdr)

      Me.PESStreamID = pshdr(2)
      ' Adds the six bytes of start code, stream id and length field, so a length field of 2000
      ' gives 2006, the distance from this PES start to the structure after it.
      Me.PESPacketLength = BitConverter.ToUInt16(pshdr, 0) + 6

      ' IsAudioStream and IsVideoStream read PESStreamID, so it must be assigned first, as on the
      ' line above.
      If Me.IsAudioStream Or Me.IsVideoStream Or Me.PESStreamID = &HBD Then
        ' Three fixed bytes follow the 6-byte prefix, then the count held at byte 8, so a count of
        ' 5 gives a HeaderLength of 14. Other stream ids count only the 6-byte prefix.
        Me.PESHeaderLength = 9 + buf(pos + 8)
      Else
        Me.PESHeaderLength = 6
      End If
    Else
      Throw New System.Exception("Invalid PES start code: " & Hex(buf(pos)) & " " & Hex(buf(pos + 1)) & " " & Hex(buf(pos + 2)) & " " & Hex(buf(pos + 3)))
    End If
  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property IsVideoStream() As Boolean
    Get
      Return (Me.PESStreamID >= &HE0 And Me.PESStreamID <= &HEF)
    End Get
  End Property

  Public ReadOnly Property IsAudioStream() As Boolean
    Get
      Return (Me.PESStreamID >= &HC0 And Me.PESStreamID <= &HDF)
    End Get
  End Property

  Public ReadOnly Property StreamID() As Integer
    Get
      Return Me.PESStreamID
    End Get
  End Property

  Public ReadOnly Property HeaderLength() As Integer
    Get
      Return Me.PESHeaderLength
    End Get
  End Property

  Public ReadOnly Property PacketLength() As Integer
    Get
      Return Me.PESPacketLength
    End Get
  End Property

#End Region

End Class

''' <summary>
''' Checks for a pack header and derives its total length from the stuffing count in its last fixed
''' byte.
''' </summary>
Public Class PackHeader

#Region " Pack Header member data "

  Private StuffingLength As Integer = 0
  Private SystemHeaderLength As Integer = 0

#End Region

#Region " Shared Helpers "

  Public Shared Function IsPackHeader(ByVal buf() As Byte, Optional ByVal pos As Long = 0) As Boolean
    If buf(pos + 3) <> &HBA Then Return False
    If buf(pos) <> &H0 Then Return False
    If buf(pos + 1) <> &H0 Then Return False
    If buf(pos + 2) <> &H1 Then Return False

    Return True
  End Function

#End Region

#Region " Ctor "

  Public Sub New(ByVal buf() As Byte, Optional ByVal pos As Long = 0)

    If IsPackHeader(buf, pos) Then
      ' The mask of 7 keeps the low three bits of byte 13, giving 0 to 7 stuffing bytes; a
      ' stuffing value of 2 makes HeaderLength 16.
      Dim pshdr As New BitVector32(CInt(buf(pos + 13)))
      Dim stuffing_length As BitVector32.Section = BitVector32.CreateSection(7)
      Me.StuffingLength = pshdr.Item(stuffing_length)
    Else
      Throw New System.Exception("Invalid pack start code: " & Hex(buf(pos)) & " " & Hex(buf(pos + 1)) & " " & Hex(buf(pos + 2)) & " " & Hex(buf(pos + 3)))
    End If

  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property HeaderLength() As Integer
    Get
      ' Fourteen fixed bytes plus stuffing; MPEG2Patcher looks for a system header or the first
      ' PES at this distance from the pack start.
      Return 14 + Me.StuffingLength
    End Get
  End Property

#End Region

End Class

''' <summary>
''' Reads the length field of a system header so the caller can skip it. The constructor does not
''' check the start code, so callers test IsSystemHeader first.
''' </summary>
Public Class SystemHeader

#Region " System Header member data "

  Private SystemHeaderLength As Integer = 0

#End Region

#Region " Shared Helpers "

  Public Shared Function IsSystemHeader(ByVal buf() As Byte, Optional ByVal pos As Long = 0) As Boolean
    If buf(pos + 3) <> &HBB Then Return False
    If buf(pos) <> &H0 Then Return False
    If buf(pos + 1) <> &H0 Then Return False
    If buf(pos + 2) <> &H1 Then Return False

    Return True
  End Function

#End Region

#Region " Ctor "

  Public Sub New(ByVal buf() As Byte, Optional ByVal pos As Long = 0)

    Dim shdr(1) As Byte
    ' Bytes pos + 4 and pos + 5 hold the big-endian length and are swapped for BitConverter.
    Array.Copy(buf, pos + 4, shdr, 0, shdr.Length)
    Array.Reverse(shdr)
    Me.SystemHeaderLength = BitConverter.ToUInt16(shdr, 0)

  End Sub

#End Region

#Region " Properties "

  Public ReadOnly Property HeaderLength() As Integer
    Get
      ' Adds the 4-byte start code and the 2-byte length field: a length field of 12 gives 18.
      Return 6 + Me.SystemHeaderLength
    End Get
  End Property

#End Region

End Class

''' <summary>
''' Holds at most one open file through br, and through bw too when writing. It runs one read pass
''' or patch pass over that file and reports progress to the caller through the three callback
''' fields.
''' </summary>
Public Class MPEG2Patcher

#Region " Member data "

  ''' <summary>
  ''' CBUpdate receives a whole percent, CBComplete is called at the end of a pass, and CBError
  ''' receives a message. All three must be assigned before PatchAllSequenceHeaders runs.
  ''' </summary>
  Private CBUpdate As UpdateCallBack
  Private CBComplete As CompleteCallBack
  Private CBError As ErrorCallBack

  ''' <summary>
  ''' The replacement written by the patch methods; it must be set through SetSequenceHeader before
  ''' patching a file that contains a sequence header.
  ''' </summary>
  Private NewSequenceHeader As SequenceHeader
  Private StreamType As MPEGStreamType
  Private FullPath As String
  ''' <summary>
  ''' Set by Open; used as the denominator of the progress percentages.
  ''' </summary>
  Private FileLength As Long

  ''' <summary>
  ''' br is Nothing exactly while no file is open, and Open and Close rely on that. In read-write
  ''' mode bw wraps the same FileStream, so reads, writes and seeks move one shared position.
  ''' </summary>
  Private br As System.IO.BinaryReader
  Private bw As System.IO.BinaryWriter

#End Region

#Region " Properties "

  WriteOnly Property CallBackMethodUpdate() As UpdateCallBack
    Set(ByVal Value As UpdateCallBack)
      CBUpdate = Value
    End Set
  End Property

  WriteOnly Property CallBackMethodComplete() As CompleteCallBack
    Set(ByVal Value As CompleteCallBack)
      CBComplete = Value
    End Set
  End Property

  WriteOnly Property CallBackMethodError() As ErrorCallBack
    Set(ByVal Value As ErrorCallBack)
      CBError = Value
    End Set
  End Property

  Public Property MPEGFile() As String
    Get
      Return Me.FullPath
    End Get
    Set(ByVal Value As String)
      ' The file must exist when the property is set; Open later opens this path with
      ' FileMode.Open.
      If IO.File.Exists(Value) Then
        Me.FullPath = Value
      Else
        Throw New System.Exception("File not found: " & Value)
      End If
    End Set
  End Property

#End Region

#Region " Methods "

  ''' <summary>
  ''' A second Open without Close throws. The first four bytes decide StreamType; an unknown header
  ''' closes the file before throwing, so a later call can open it again.
  ''' </summary>
  Private Sub Open(Optional ByVal mode As System.IO.FileAccess = IO.FileAccess.Read)
    ' If the file is already open throw exception
    If br Is Nothing Then
      Dim s As New System.IO.FileStream(Me.FullPath, System.IO.FileMode.Open, mode)
      br = New System.IO.BinaryReader(s)
      If mode = IO.FileAccess.ReadWrite Then bw = New System.IO.BinaryWriter(s)
      Me.FileLength = FileLen(Me.FullPath)

      ' Determine the stream type by reading the file header
      Dim hdr() As Byte = br.ReadBytes(4)

      If hdr(0) = &H47 Then
        Me.StreamType = MPEGStreamType.TransportStream
      ElseIf hdr(0) = &H0 AndAlso hdr(1) = &H0 AndAlso hdr(2) = &H1 AndAlso hdr(3) = &HBA Then
        Me.StreamType = MPEGStreamType.ProgramStream
      Else
        Close()
        Throw New System.Exception("Stream header not recognized: " & Hex(hdr(0)) & " " & Hex(hdr(1)) & " " & Hex(hdr(2)) & " " & Hex(hdr(3)))
      End If

      ' Need to seek back to the start of the file after reading the file header
      br.BaseStream.Seek(0, IO.SeekOrigin.Begin)
    Else
      Throw New System.Exception("File is already open.")
    End If
  End Sub

  ''' <summary>
  ''' Skips a reader or writer that is already Nothing, so every Finally block can call it, even
  ''' after Open has failed.
  ''' </summary>
  Private Sub Close()
    If br IsNot Nothing Then
      br.Close()
      br = Nothing
    End If
    If bw IsNot Nothing Then
      bw.Close()
      bw = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Opens read-only, picks the walk by StreamType and closes the file in Finally, so the file is
  ''' released whether a header is returned or an exception propagates.
  ''' </summary>
  Public Function GetFirstSequenceHeader() As SequenceHeader
    Try
      ' Open the file for reading
      Open()

      ' Patching works equally on PS vs. TS, but GetFirstSeq differs
      If Me.StreamType = MPEGStreamType.TransportStream Then
        Return GetFirstSequenceHeaderTS()
      Else
        Return GetFirstSequenceHeaderPS()
      End If

    Catch ex As Exception
      Throw ex
    Finally
      Close()
    End Try
  End Function

  ''' <summary>
  ''' Reads whole 188-byte packets from the start of the file, and a short final read ends the loop.
  ''' A sequence header is found only when it begins inside the same packet as its PES header,
  ''' because each check looks within one packet.
  ''' </summary>
  Private Function GetFirstSequenceHeaderTS() As SequenceHeader
    Dim tsPacket(MPEG2Patcher.TSPACKET_LENGTH - 1) As Byte
    Dim ptr As Integer = 0
    Dim totBytesRead As Integer = br.Read(tsPacket, 0, tsPacket.Length)
    Dim TS As TransportPacket
    Dim PES As PESHeader

    Do While totBytesRead = MPEG2Patcher.TSPACKET_LENGTH
      TS = New TransportPacket(tsPacket, 0)
      ' Requires a payload, a PID of at least 0x10 and the payload unit start flag, which marks a
      ' packet where a new PES begins. The 0x1FFF bound holds for every 13-bit PID.
      If TS.HasPayload AndAlso TS.PID >= &H10 AndAlso TS.PID <= &H1FFF AndAlso TS.PayloadUnitStartIndicator Then
        ' ptr is 0 at this point, so it becomes the payload index in tsPacket; it is reset after
        ' every packet.
        ptr += TS.PayloadPosition
        If PESHeader.IsPESVideoPacket(tsPacket, ptr) Then
          PES = New PESHeader(tsPacket, ptr)
          ptr += PES.HeaderLength
          If SequenceHeader.IsSequenceHeader(tsPacket, ptr) Then
            ' Current file positon = file position of tsPacket read + 188
            Return New SequenceHeader(tsPacket, ptr)
          End If
        End If
      End If

      totBytesRead = br.Read(tsPacket, 0, tsPacket.Length)
      ptr = 0
    Loop

    ' Reached when the file ends without a match; a packet that lacks the 0x47 sync byte throws
    ' earlier, from TransportPacket.
    Throw New System.Exception("Error!  Sequence header not found!")

  End Function

  ''' <summary>
  ''' Walks the file by seeking. absptr tracks the file offset of the structure being parsed, and
  ''' relptr tracks that structure's index in the 297-byte window; after each PES the window is
  ''' re-read from absptr and relptr goes back to 0.
  ''' </summary>
  Private Function GetFirstSequenceHeaderPS() As SequenceHeader
    Dim psPacket(MPEG2Patcher.PSPACKET_LENGTH - 1) As Byte
    Dim relptr As Long = 0
    Dim absptr As Long = 0
    Dim totBytesRead As Integer = br.Read(psPacket, 0, psPacket.Length)
    Dim PS As PackHeader
    Dim PES As PESHeader

    Do While totBytesRead > 0
      If PackHeader.IsPackHeader(psPacket, 0) Then
        ' Read the Pack Header
        PS = New PackHeader(psPacket, 0)
        ' Increment the relative pointer
        relptr += PS.HeaderLength
        If SystemHeader.IsSystemHeader(psPacket, relptr) Then
          Dim SYS As New SystemHeader(psPacket, relptr)
          ' Increment the absolute pointer based on the Pack/System
          ' header lengths.
          absptr += (relptr + SYS.HeaderLength)
          ' Reset the stream position
          br.BaseStream.Seek(absptr, IO.SeekOrigin.Begin)
          ' Read the next data from the stream
          br.Read(psPacket, 0, psPacket.Length)
          relptr = 0
        Else
          ' Increment the absolute pointer based on the Pack header
          ' length.
          absptr += relptr
        End If

        ' In both branches, relptr in the window and absptr in the file point at the same PES
        ' start. The loop stops at the first start code outside 0xBD to 0xEF, such as the next
        ' pack header, and the outer loop then parses it.
        Do While totBytesRead > 0 AndAlso PESHeader.IsPESPacket(psPacket, relptr)
          PES = New PESHeader(psPacket, relptr)
          If PES.IsVideoStream Then
            ' Increment the relative pointer to point to the present
            ' location at the start of the PES payload
            relptr += PES.HeaderLength
            ' Check if there is a sequence header at this location
            If SequenceHeader.IsSequenceHeader(psPacket, relptr) Then
              Return New SequenceHeader(psPacket, relptr)
            End If
          End If
          ' Moves past the whole PES by its packet length and re-reads the window there, so
          ' packets that are not video are skipped without being parsed.
          absptr += PES.PacketLength
          br.BaseStream.Seek(absptr, IO.SeekOrigin.Begin)
          totBytesRead = br.Read(psPacket, 0, psPacket.Length)
          relptr = 0
        Loop

      Else
        ' A window that starts with neither a PES nor a pack header ends the search.
        Exit Do

      End If
    Loop

    Throw New System.Exception("Error!  Sequence header not found!")

  End Function

  ''' <summary>
  ''' Only stores the reference; the patch methods read it at the moment a header is written.
  ''' </summary>
  Public Sub SetSequenceHeader(ByVal seq As SequenceHeader)
    NewSequenceHeader = seq
  End Sub

  ''' <summary>
  ''' Stops after the first header is written and, unlike PatchAllSequenceHeaders, passes errors on
  ''' to the caller; the file is closed in Finally either way.
  ''' </summary>
  Public Sub PatchFirstSequenceHeader()
    Try
      ' Open the file for reading
      Open(IO.FileAccess.ReadWrite)

      ' Patching works equally on PS vs. TS
      If Me.StreamType = MPEGStreamType.TransportStream Then
        PatchSequenceHeadersTS(True)
      Else
        PatchSequenceHeadersPS(True)
      End If

    Catch ex As Exception
      Throw ex
    Finally
      Close()
    End Try
  End Sub

  ''' <summary>
  ''' Reports failures through CBError and the log instead of throwing, so the caller learns of
  ''' errors only through the callback.
  ''' </summary>
  Public Sub PatchAllSequenceHeaders()
    Try
      ' Open the file for reading/writing
      Open(IO.FileAccess.ReadWrite)

      ' Patching works equally on PS vs. TS
      If Me.StreamType = MPEGStreamType.TransportStream Then
        PatchSequenceHeadersTS()
      Else
        PatchSequenceHeadersPS()
      End If
    Catch ex As Exception
      CBError(ex.Message)
      Logger.Log(ex.ToString)
    Finally
      Close()
    End Try
  End Sub

  ''' <summary>
  ''' totFileBytes is the file offset of the packet held in tsPacket: 0 for the first read, then
  ''' larger by 188 after each later read.
  ''' </summary>
  Private Sub PatchSequenceHeadersTS(Optional ByVal FirstHeaderOnly As Boolean = False)
    Dim tsPacket(MPEG2Patcher.TSPACKET_LENGTH - 1) As Byte
    Dim totBytesRead As Integer = br.Read(tsPacket, 0, tsPacket.Length)
    Dim totFileBytes As Long = 0
    Dim TS As TransportPacket
    Dim PES As PESHeader
    Dim ptr As Integer = 0

    Do While totBytesRead = MPEG2Patcher.TSPACKET_LENGTH
      TS = New TransportPacket(tsPacket, 0)
      If TS.HasPayload AndAlso TS.PID >= &H10 AndAlso TS.PID <= &H1FFF AndAlso TS.PayloadUnitStartIndicator Then
        ptr += TS.PayloadPosition
        If PESHeader.IsPESVideoPacket(tsPacket, ptr) Then
          PES = New PESHeader(tsPacket, ptr)
          ptr += PES.HeaderLength
          If SequenceHeader.IsSequenceHeader(tsPacket, ptr) Then
            ' Write out the new sequence header if the old one is present
            Me.bw.BaseStream.Seek(totFileBytes + ptr + 4, IO.SeekOrigin.Begin)
            Me.bw.Write(NewSequenceHeader.GetValue)
            ' Need to seek back to the original position in the stream
            Me.bw.BaseStream.Seek(totFileBytes + MPEG2Patcher.TSPACKET_LENGTH, IO.SeekOrigin.Begin)
            ' First-header mode leaves here, before any progress or completion callback.
            If FirstHeaderOnly Then Exit Do
            ' Reports the share of the file already passed: a packet at offset 47,000,000 in a
            ' 94,000,000-byte file reports 50.
            CBUpdate(CInt((totFileBytes / FileLength) * 100))
          End If
        End If
      End If

      totBytesRead = br.Read(tsPacket, 0, tsPacket.Length)
      totFileBytes += totBytesRead
      ptr = 0
    Loop

    ' Completion is reported only for the whole-file pass.
    If FirstHeaderOnly = False Then CBComplete()

  End Sub

  ''' <summary>
  ''' Follows the same walk as GetFirstSequenceHeaderPS. Because absptr is the file offset of the
  ''' current PES start, the write below can find the header in the file from absptr alone.
  ''' </summary>
  Private Sub PatchSequenceHeadersPS(Optional ByVal FirstHeaderOnly As Boolean = False)
    Dim psPacket(MPEG2Patcher.PSPACKET_LENGTH - 1) As Byte
    Dim absptr As Long = 0
    Dim relptr As Long = 0
    Dim totBytesRead As Integer = br.Read(psPacket, 0, psPacket.Length)
    Dim PS As PackHeader
    Dim PES As PESHeader

    Do While totBytesRead > 0
      If PackHeader.IsPackHeader(psPacket, 0) Then
        ' Read the Pack Header
        PS = New PackHeader(psPacket, 0)
        ' Increment the relative pointer
        relptr += PS.HeaderLength
        If SystemHeader.IsSystemHeader(psPacket, relptr) Then
          Dim SYS As New SystemHeader(psPacket, relptr)
          ' Increment the absolute pointer based on the Pack/System
          ' header lengths.
          absptr += (relptr + SYS.HeaderLength)
          ' Reset the stream position
          br.BaseStream.Seek(absptr, IO.SeekOrigin.Begin)
          ' Read the next data from the stream
          br.Read(psPacket, 0, psPacket.Length)
          relptr = 0
        Else
          ' Increment the absolute pointer based on the Pack header
          ' length.
          absptr += relptr
        End If

        Do While totBytesRead > 0 AndAlso PESHeader.IsPESPacket(psPacket, relptr)
          PES = New PESHeader(psPacket, relptr)
          If PES.IsVideoStream Then
            ' Increment the relative pointer to point to the present
            ' location at the start of the PES payload
            relptr += PES.HeaderLength
            ' Check if there is a sequence header at this location
            If SequenceHeader.IsSequenceHeader(psPacket, relptr) Then
              ' Write out the new sequence header, replacing in the PES
              ' payload data that has already been read.
              Me.bw.BaseStream.Seek(absptr + PES.HeaderLength + 4, IO.SeekOrigin.Begin)
              ' absptr + PES.HeaderLength is the payload start in the file and + 4 skips the start
              ' code. No seek back is needed, because the loop next seeks to absptr +
              ' PacketLength.
              Me.bw.Write(NewSequenceHeader.GetValue)
              ' First-header mode returns before the progress and completion callbacks.
              If FirstHeaderOnly = True Then Return
              CBUpdate(CInt((absptr / FileLength) * 100))
            End If
          End If
          absptr += PES.PacketLength
          br.BaseStream.Seek(absptr, IO.SeekOrigin.Begin)
          totBytesRead = br.Read(psPacket, 0, psPacket.Length)
          relptr = 0
        Loop

      Else
        Exit Do

      End If
    Loop

    ' Reached whenever the walk ends without returning early.
    CBComplete()

  End Sub

#End Region

#Region " Enums "
  ''' <summary>
  ''' ProgramStream takes the value 2. StreamType stays 0, which matches neither member, until Open
  ''' has read a file header.
  ''' </summary>
  Public Enum MPEGStreamType
    TransportStream = 1
    ProgramStream
  End Enum
#End Region

#Region " Members "
  ''' <summary>
  ''' The fixed transport packet size; every TS read, and the seek past a patched packet, use it.
  ''' </summary>
  Private Const TSPACKET_LENGTH As Integer = 188
  ''' <summary>
  ''' Size of the program stream read window. The PS walk re-reads this many bytes at each system
  ''' header and PES boundary, and the header checks index into this window.
  ''' </summary>
  Private Const PSPACKET_LENGTH As Integer = 297
#End Region

#Region " Properties "
  ''' <summary>
  ''' Reflects the last Open; both properties are False until a method has opened the file.
  ''' </summary>
  Public ReadOnly Property IsTransportStream() As Boolean
    Get
      Return (Me.StreamType = MPEGStreamType.TransportStream)
    End Get
  End Property

  Public ReadOnly Property IsProgramStream() As Boolean
    Get
      Return (Me.StreamType = MPEGStreamType.ProgramStream)
    End Get
  End Property
#End Region

End Class
