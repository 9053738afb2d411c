''' <summary>
''' Test-side writer of .act bytes in the layout that ActEngine.LoadFromBytes reads: the container
''' header with one part, the actor stream header, then images, image directory, sounds, sound
''' directory, animations, animation directory, phrases and phrase directory.
''' </summary>
Public Class ActBuilder
  Public Name As String = "Tester"
  Public ImageShow As UShort = 0
  Public TwipsWidth As Short = 2880
  Public TwipsHeight As Short = 2160
  Public ReadOnly Images As New List(Of Byte())
  Public ReadOnly Sounds As New List(Of Byte())
  Public ReadOnly Actions As New List(Of KeyValuePair(Of Integer, Byte()))
  Public ReadOnly Phrases As New List(Of KeyValuePair(Of Integer, Byte()()))
  ''' <summary> Replaces the written image or sound directory when set. </summary>
  Public ImageDir As Byte() = Nothing
  Public SoundDir As Byte() = Nothing

  ''' <summary>
  ''' The character of example/sample.act: a red BMP (0), a green BMP (1), info and core DIBs
  ''' (2, 3), a metafile (4), a layered pose (5), copies of pose 1 up to the idle end pose 9;
  ''' idle (1) and action 10, each with a sound step, hide (31) and show (32); a description, a
  ''' pick-me phrase and a phrase built from tokens.
  ''' </summary>
  Public Shared Function Sample() As ActBuilder
    Dim b As New ActBuilder With {.Name = "Sample"}
    b.Images.AddRange({Bmp(Color.Red), Bmp(Color.Lime), Dib(Color.Blue, False), Dib(Color.Yellow, True),
                       Wmf(Color.Magenta), Layered({0, 0, 0, 1440, 2160}, {2, 1440, 0, 2880, 2160})})
    For i = 6 To 9
      b.Images.Add(b.Images(1))
    Next
    b.Sounds.Add(Wav(8000, 1, 8, 800))
    b.Actions.Add(Act(1, Snd(0), Pose(0, 400), Pose(1, 400)))
    b.Actions.Add(Act(10, Snd(0), Pose(2, 300), Pose(3, 300), Pose(4, 300), Pose(5, 300)))
    b.Actions.Add(Act(31, Pose(4, 100), Pose(5, 100)))
    b.Actions.Add(Act(32, Pose(5, 100), Pose(0, 100)))
    b.Phrases.Add(Phrase(0, Text("A small sample character for the Frontier controls.")))
    b.Phrases.Add(Phrase(1, Text("Just a moment, please..."), Text("Click me for a tip!")))
    b.Phrases.Add(Phrase(2, Cat(Text("Hello, "), PhraseToken(3), EscapeToken("!"c))))
    b.Phrases.Add(Phrase(3, Text("friend")))
    Return b
  End Function

  Public Function Build() As Byte()
    Dim stream As New MemoryStream()
    Dim w As New BinaryWriter(stream)
    Dim offsets(7) As Integer
    w.Write(New Byte(69) {})
    offsets(0) = 70 : WriteAll(w, Images)
    offsets(1) = CInt(stream.Length) : w.Write(If(ImageDir, OffsetDir(Images)))
    offsets(2) = CInt(stream.Length) : WriteAll(w, Sounds)
    offsets(3) = CInt(stream.Length) : w.Write(If(SoundDir, OffsetDir(Sounds)))
    offsets(4) = CInt(stream.Length) : WriteAll(w, Actions.Select(Function(kv) kv.Value))
    offsets(5) = CInt(stream.Length) : w.Write(Directory(Actions.Select(Function(kv) New KeyValuePair(Of Integer, Byte()())(kv.Key, {kv.Value}))))
    offsets(6) = CInt(stream.Length) : WriteAll(w, Phrases.SelectMany(Function(kv) kv.Value))
    offsets(7) = CInt(stream.Length) : w.Write(Directory(Phrases))

    ' Actor stream header: version, unread word, image show, default action, twips, pixels.
    stream.Position = 0
    For Each v As Short In {3S, 0S, CShort(ImageShow), 1S, TwipsWidth, TwipsHeight, 192S, 144S}
      w.Write(v)
    Next
    stream.Position = 38
    For Each o In offsets
      w.Write(o)
    Next
    Dim actor = stream.ToArray()

    Dim nameBytes = Encoding.ASCII.GetBytes(Name & ChrW(0))
    Dim head As New MemoryStream()
    Dim hw As New BinaryWriter(head)
    For Each v As UShort In {&H504CUS, 2US, 1US, 1US, CUShort(nameBytes.Length)}
      hw.Write(v)
    Next
    Dim p0 = 18 + nameBytes.Length
    hw.Write(p0) : hw.Write(p0 + actor.Length) : hw.Write(nameBytes) : hw.Write(actor)
    Return head.ToArray()
  End Function

  Private Shared Sub WriteAll(w As BinaryWriter, blobs As IEnumerable(Of Byte()))
    For Each blob In blobs
      w.Write(blob)
    Next
  End Sub

  ''' <summary> One dword start offset per blob, then the end offset. </summary>
  Private Shared Function OffsetDir(blobs As List(Of Byte())) As Byte()
    Dim words As New List(Of Integer) From {0}
    For Each blob In blobs
      words.Add(words.Last() + blob.Length)
    Next
    Return words.SelectMany(Function(v) BitConverter.GetBytes(v)).ToArray()
  End Function

  ''' <summary> Entry count, reserved word, (id, defs, first pointer) entries, then pointers. </summary>
  Private Shared Function Directory(entries As IEnumerable(Of KeyValuePair(Of Integer, Byte()()))) As Byte()
    Dim infos As New MemoryStream(), ptrs As New MemoryStream()
    Dim iw As New BinaryWriter(infos), pw As New BinaryWriter(ptrs)
    Dim n = 0, ptrIndex = 0, offset = 0
    For Each kv In entries
      iw.Write(CUShort(kv.Key)) : iw.Write(CUShort(kv.Value.Length)) : iw.Write(CUShort(ptrIndex))
      For Each blob In kv.Value
        pw.Write(offset) : pw.Write(CUShort(blob.Length))
        offset += blob.Length : ptrIndex += 1
      Next
      n += 1
    Next
    Return Cat(BitConverter.GetBytes(CUShort(n)), {0, 0}, infos.ToArray(), ptrs.ToArray())
  End Function

  ' ---------------- Parts ----------------

  Public Shared Function Act(id As Integer, ParamArray steps As UShort()()) As KeyValuePair(Of Integer, Byte())
    Dim words As New List(Of Integer) From {0, steps.Length}
    For Each s In steps
      words.AddRange(s.Select(Function(v) CInt(v)))
    Next
    Return New KeyValuePair(Of Integer, Byte())(id, WordBytes(words))
  End Function

  Public Shared Function Pose(id As Integer, holdMs As Integer) As UShort()
    Return {0US, CUShort(id), CUShort(holdMs)}
  End Function

  Public Shared Function Jump(target As Integer, threshold As Integer) As UShort()
    Return {1US, CUShort(target), CUShort(threshold)}
  End Function

  Public Shared Function Snd(id As Integer) As UShort()
    Return {2US, CUShort(id), 0US}
  End Function

  Public Shared Function Phrase(id As Integer, ParamArray defs As Byte()()) As KeyValuePair(Of Integer, Byte()())
    Return New KeyValuePair(Of Integer, Byte()())(id, defs)
  End Function

  Public Shared Function Text(s As String) As Byte()
    Return Encoding.ASCII.GetBytes(s)
  End Function

  Public Shared Function PhraseToken(phraseId As Integer) As Byte()
    Return Cat({1, 5, 0}, BitConverter.GetBytes(CUShort(phraseId)))
  End Function

  Public Shared Function EscapeToken(ch As Char) As Byte()
    Return {9, 4, 0, CByte(AscW(ch))}
  End Function

  Public Shared Function Cat(ParamArray parts As Byte()()) As Byte()
    Return parts.SelectMany(Function(p) p).ToArray()
  End Function

  ' ---------------- Images and sounds ----------------

  ''' <summary> A complete 16x16 24-bit 'BM' file of one colour. </summary>
  Public Shared Function Bmp(c As Color) As Byte()
    Dim dib = Cat(Header(40, 24, 0), Pixels(16 * 3, Function(i) {c.B, c.G, c.R}(i Mod 3)))
    Return Cat({&H42, &H4D}, BitConverter.GetBytes(14 + dib.Length), {0, 0, 0, 0}, BitConverter.GetBytes(54), dib)
  End Function

  ''' <summary>
  ''' A bare 16x16 DIB whose pixels all use palette entry 1: a core header with a full 16-entry
  ''' RGBTRIPLE palette at 4 bpp, or an info header at 8 bpp with clrUsed 2 and RGBQUADs.
  ''' </summary>
  Public Shared Function Dib(c As Color, core As Boolean) As Byte()
    If core Then
      Dim pal(47) As Byte
      pal(3) = c.B : pal(4) = c.G : pal(5) = c.R
      Return Cat(Header(12, 4, 0), pal, Pixels(8, Function(i) &H11))
    End If
    Return Cat(Header(40, 8, 2), {0, 0, 0, 0, c.B, c.G, c.R, 0}, Pixels(16, Function(i) 1))
  End Function

  Private Shared Function Header(size As Integer, bpp As Short, clrUsed As Integer) As Byte()
    If size = 12 Then Return Cat(BitConverter.GetBytes(12), {16, 0, 16, 0, 1, 0}, BitConverter.GetBytes(bpp))
    Return Cat(BitConverter.GetBytes(40), BitConverter.GetBytes(16), BitConverter.GetBytes(16), {1, 0},
               BitConverter.GetBytes(bpp), New Byte(15) {}, BitConverter.GetBytes(clrUsed), New Byte(3) {})
  End Function

  ''' <summary> 16 rows of rowBytes, each padded to a dword. </summary>
  Private Shared Function Pixels(rowBytes As Integer, value As Func(Of Integer, Integer)) As Byte()
    Dim stride = ((rowBytes + 3) \ 4) * 4
    Dim row(stride - 1) As Byte
    For i = 0 To rowBytes - 1
      row(i) = CByte(value(i))
    Next
    Return Enumerable.Repeat(row, 16).SelectMany(Function(r) r).ToArray()
  End Function

  ''' <summary> A placeable metafile that fills its 100x100 frame with one colour. </summary>
  Public Shared Function Wmf(c As Color) As Byte()
    Dim words As New List(Of Integer) From {
      &HCDD7, &H9AC6, 0, 0, 0, 100, 100, 1440, 0, 0, 0,
      1, 9, &H300, 0, 0, 1, 7, 0, 0,
      4, 0, &H103, 8, 5, 0, &H20B, 0, 0, 5, 0, &H20C, 100, 100,
      7, 0, &H2FC, 0, c.R Or (CInt(c.G) << 8), c.B, 0,
      4, 0, &H12D, 0,
      7, 0, &H41B, 101, 101, -1, -1,
      3, 0, 0}
    words(10) = words.Take(10).Aggregate(Function(a, v) a Xor v)
    words(14) = words.Count - 11
    Return WordBytes(words)
  End Function

  ''' <summary> A layered pose: each child is {id, left, top, right, bottom} in stage twips. </summary>
  Public Shared Function Layered(ParamArray children As Integer()()) As Byte()
    Dim words As New List(Of Integer) From {&H14, children.Length}
    For Each c In children
      words.AddRange(c)
    Next
    Return WordBytes(words)
  End Function

  ''' <summary> Each value as a little-endian word; negative values wrap. </summary>
  Private Shared Function WordBytes(values As IEnumerable(Of Integer)) As Byte()
    Return values.SelectMany(Function(v) BitConverter.GetBytes(CUShort(v And &HFFFF))).ToArray()
  End Function

  Public Shared Function Wav(rate As Integer, channels As Short, bits As Short, dataBytes As Integer) As Byte()
    Dim fmt = Cat(Text("fmt "), BitConverter.GetBytes(16), {1, 0}, BitConverter.GetBytes(channels),
                  BitConverter.GetBytes(rate), BitConverter.GetBytes(rate * channels * bits \ 8),
                  BitConverter.GetBytes(CShort(channels * bits \ 8)), BitConverter.GetBytes(bits))
    Dim body = Cat(Text("WAVE"), fmt, Text("data"), BitConverter.GetBytes(dataBytes), New Byte(dataBytes - 1) {})
    Return Cat(Text("RIFF"), BitConverter.GetBytes(body.Length), body)
  End Function
End Class
