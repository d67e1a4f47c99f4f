''' <summary>
''' Builds a tiny two-track MP4 byte by byte, runs UpdateTags on it and walks the output's atoms to
''' check the tag items and the moved chunk offsets. It then checks UpdateTags' failure results, a
''' ScanAtoms run and the ID3 tag UpdateMP3Tags puts before an MP3. Box writes atoms, and Find,
''' Size, Item and Text read them back, all with big-endian sizes.
''' </summary>
Public Class MetaAtomTests
    Private ReadOnly Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Shared Function Int(ByVal value As Integer) As Byte()
        Return ConvertIntToArray(value)
    End Function

    ''' <summary>
    ''' The size counts the 8-byte header: Box("mdat", "AAAABBBB") is 16 bytes long, with 16 in its
    ''' first four bytes.
    ''' </summary>
    Private Shared Function Box(ByVal name As String, ParamArray parts()() As Byte) As Byte()
        Dim body = parts.SelectMany(Function(p) p).ToArray()
        Return Int(body.Length + 8).Concat(Encoding.ASCII.GetBytes(name)).Concat(body).ToArray()
    End Function

    ' An AAC song as today's encoders lay it out: moov before mdat, and sgpd and sbgp after stco;
    ' it has two tracks, each with a chunk.
    Private Function BuildSong(ByRef chunks As Integer()) As String
        Dim mvhd = Box("mvhd", New Byte(99) {})
        ' Each stbl carries sgpd and sbgp after stco, so the tagger meets atoms past the chunk
        ' table whose offsets it has to change.
        Dim sgpd = Box("sgpd", {1, 0, 0, 0}, Encoding.ASCII.GetBytes("roll"), Int(2), Int(1), {&HFF, &HFF})
        Dim sbgp = Box("sbgp", Int(0), Encoding.ASCII.GetBytes("roll"), Int(1), Int(2), Int(1))
        Dim trak As Func(Of Integer, Byte()) = Function(offset) Box("trak", Box("mdia", Box("minf", _
            Box("stbl", Box("stco", Int(0), Int(1), Int(offset)), sgpd, sbgp))))
        ' The second track's chunk sits 4 bytes after the first, so the two offsets point at
        ' "AAAA" and "BBBB" in mdat.
        Dim moov As Func(Of Integer, Byte()) = Function(offset) Box("moov", mvhd, trak(offset), trak(offset + 4))
        Dim ftyp = Box("ftyp", Encoding.ASCII.GetBytes("M4A "), Int(0))
        ' moov's length doesn't depend on the offsets inside it, so moov(0) gives its size; adding
        ' mdat's 8-byte header gives the file offset of "AAAA".
        Dim first = ftyp.Length + moov(0).Length + 8
        chunks = {first, first + 4}
        Dim file = Path.Combine(Dir, "song.m4a")
        IO.File.WriteAllBytes(file, ftyp.Concat(moov(first)).Concat(Box("mdat", Encoding.ASCII.GetBytes("AAAABBBB"))).ToArray())
        Return file
    End Function

    ' Position of the atom at path (names joined by "/") inside data, or -1.
    Private Shared Function Find(ByVal data As Byte(), ByVal atomPath As String, Optional ByVal start As Integer = 0, Optional ByVal [end] As Integer = -1) As Integer
        If [end] < 0 Then [end] = data.Length
        Dim names = atomPath.Split("/"c)
        Dim p = start
        Do While p < [end]
            ' Names are compared through code page 1252, where the © of names like ©ART is a
            ' single byte.
            If Encoding.GetEncoding(1252).GetString(data, p + 4, 4) = names(0) Then
                If names.Length = 1 Then Return p
                Dim inner = p + If(names(0) = "meta", 12, 8)
                ' Only the first atom with a matching name is searched, and only inside its own
                ' bounds, so a later sibling of the same name is never reached.
                Return Find(data, String.Join("/", names.Skip(1)), inner, p + Size(data, p))
            End If
            p += Size(data, p)
        Loop
        Return -1
    End Function

    Private Shared Function Size(ByVal data As Byte(), ByVal p As Integer) As Integer
        Return CInt(data(p)) << 24 Or CInt(data(p + 1)) << 16 Or CInt(data(p + 2)) << 8 Or data(p + 3)
    End Function

    ' The flag and payload of the data atom under ilst/name.
    Private Shared Function Item(ByVal data As Byte(), ByVal name As String) As Tuple(Of Integer, Byte())
        Dim p = Find(data, "moov/udta/meta/ilst/" & name & "/data")
        Assert.True(p > 0, name & " missing")
        ' A data atom has an 8-byte header, a 4-byte type flag and 4 more bytes, so its payload
        ' runs from 16 to the atom's end.
        Return Tuple.Create(Size(data, p + 8), data.Skip(p + 16).Take(Size(data, p) - 16).ToArray())
    End Function

    Private Shared Function Text(ByVal data As Byte(), ByVal name As String) As String
        Return Encoding.UTF8.GetString(Item(data, name).Item2)
    End Function

    <Fact>
    Public Sub UpdateTags_WritesTagsIntoNewFileAndMovesChunkOffsets()
        Dim chunks As Integer() = Nothing
        Dim song = BuildSong(chunks)
        Dim cover = Path.Combine(Dir, "cover.jpg")
        IO.File.WriteAllBytes(cover, {&HFF, &HD8, &HFF, &HE0})
        Dim tagged = Path.Combine(Dir, "tagged.m4a")

        Assert.Equal("Song saved", UpdateTags(song, tagged, "Beyoncé", "Album", "Déjà Vu", "rock", "Radio One", cover))

        Dim before = IO.File.ReadAllBytes(song), after = IO.File.ReadAllBytes(tagged)
        Dim udta = Find(after, "moov/udta"), moov = Find(after, "moov")
        ' udta must be moov's last child, since both end at the same byte.
        Assert.Equal(moov + Size(after, moov), udta + Size(after, udta))
        ' The file grows by exactly udta's size, so nothing but the new udta was added.
        Assert.Equal(before.Length + Size(after, udta), after.Length)
        Assert.Equal("Beyoncé", Text(after, "©ART"))
        Assert.Equal("Déjà Vu", Text(after, "©nam"))
        Assert.Equal("Album", Text(after, "©alb"))
        Assert.Equal("Radio One", Text(after, "©cmt"))
        ' Lower-case "rock" still becomes a two-byte number in gnre with flag 0 rather than text.
        Assert.Equal(Tuple.Create(0, New Byte() {0, 18}), Item(after, "gnre"))
        ' The cover's flag follows its extension: 13 for this .jpg, 14 for the .png in the next
        ' test.
        Assert.Equal(Tuple.Create(13, IO.File.ReadAllBytes(cover)), Item(after, "covr"))
        Dim trak = Find(after, "trak", moov + 8, udta)
        For n = 0 To 1
            ' stco's single entry sits 16 bytes in; it must have moved by udta's size and still
            ' point at the same four mdat bytes.
            Dim moved = Size(after, Find(after, "mdia/minf/stbl/stco", trak + 8, trak + Size(after, trak)) + 16)
            Assert.Equal(chunks(n) + Size(after, udta), moved)
            Assert.Equal(before.Skip(chunks(n)).Take(4), after.Skip(moved).Take(4))
            trak += Size(after, trak)
        Next
    End Sub

    <Fact>
    Public Sub UpdateTags_WithoutArtist_WritesTheOtherFieldsAndAnUnknownGenreAsText()
        Dim chunks As Integer() = Nothing
        Dim cover = Path.Combine(Dir, "cover.png")
        IO.File.WriteAllBytes(cover, {&H89, &H50, &H4E, &H47})
        Dim tagged = Path.Combine(Dir, "tagged.m4a")

        Assert.Equal("Song saved", UpdateTags(BuildSong(chunks), tagged, "", "Album", "Title", "Radio Talk", "Radio One", cover))

        Dim after = IO.File.ReadAllBytes(tagged)
        Assert.Equal(-1, Find(after, "moov/udta/meta/ilst/©ART"))
        ' A genre without a number gives no gnre atom; the name goes as text into ©gen.
        Assert.Equal(-1, Find(after, "moov/udta/meta/ilst/gnre"))
        Assert.Equal("Title", Text(after, "©nam"))
        Assert.Equal("Radio Talk", Text(after, "©gen"))
        Assert.Equal(14, Item(after, "covr").Item1)
    End Sub

    <Fact>
    Public Sub UpdateTags_ReturnsWhyASongIsNotSaved()
        Dim tagged = Path.Combine(Dir, "tagged.m4a")
        Assert.Equal("Song not saved", UpdateTags(Nothing, tagged, "A", "B", "C", "Rock", "S"))

        Dim truncated = Path.Combine(Dir, "short.m4a")
        ' A lone header whose size says 4, less than its own 8 bytes, fails without creating the
        ' output.
        IO.File.WriteAllBytes(truncated, Int(4).Concat(Encoding.ASCII.GetBytes("ftyp")).ToArray())
        Assert.Equal("Song not saved", UpdateTags(truncated, tagged, "A", "B", "C", "Rock", "S"))
        Assert.False(IO.File.Exists(tagged))

        Dim chunks As Integer() = Nothing
        IO.File.WriteAllText(tagged, "taken")
        Dim result = UpdateTags(BuildSong(chunks), tagged, "A", "B", "C", "Rock", "S")
        Assert.Contains(tagged, result)
        Assert.Equal("taken", IO.File.ReadAllText(tagged))
    End Sub

    <Fact>
    Public Sub ScanAtoms_ReadsTheSongBeforeClosingIt()
        Dim chunks As Integer() = Nothing
        ScanAtoms(BuildSong(chunks))
    End Sub

    <Fact>
    Public Sub UpdateMP3Tags_WritesID3v23FramesAndCoverBeforeTheOriginalBytes()
        Dim song = Path.Combine(Dir, "song.mp3")
        IO.File.WriteAllBytes(song, {&HFF, &HFB, &H90, &H64, 1, 2, 3})
        Dim cover = Path.Combine(Dir, "cover.jpg")
        Dim image = Enumerable.Range(0, 300).Select(Function(b) CByte(b Mod 256)).ToArray()
        IO.File.WriteAllBytes(cover, image)
        Dim tagged = Path.Combine(Dir, "tagged.mp3")

        Assert.Equal("Song saved as MP3", UpdateMP3Tags(song, tagged, "Beyoncé", "Album", "Déjà Vu", "Pop", "Radio One", cover))

        Dim data = IO.File.ReadAllBytes(tagged)
        Assert.Equal(New Byte() {AscW("I"c), AscW("D"c), AscW("3"c), 3, 0, 0}, data.Take(6))
        ' ID3 sizes carry 7 bits per byte; the 300-byte image pushes the tag past 127, so a plain
        ' 32-bit size would fail the checks below.
        Dim tagSize = CInt(data(6)) << 21 Or CInt(data(7)) << 14 Or CInt(data(8)) << 7 Or data(9)
        Assert.True(data.Skip(6).Take(4).All(Function(b) b < &H80))
        Assert.Equal(IO.File.ReadAllBytes(song), data.Skip(10 + tagSize))

        Dim frames As New Dictionary(Of String, Byte())
        Dim p = 10
        Do While p < 10 + tagSize
            ' Each frame has a 10-byte header: its four-letter ID, a plain 32-bit size and two
            ' flag bytes.
            Dim body = data.Skip(p + 10).Take(Size(data, p + 4)).ToArray()
            frames(Encoding.ASCII.GetString(data, p, 4)) = body
            p += 10 + body.Length
        Loop
        Assert.Equal(10 + tagSize, p)
        Dim latin1 = Encoding.GetEncoding("iso-8859-1")
        ' Text frames start with encoding byte 0 and hold Latin-1 text with no terminator.
        Assert.Equal(New Byte() {0}.Concat(latin1.GetBytes("Beyoncé")), frames("TPE1"))
        Assert.Equal(New Byte() {0}.Concat(latin1.GetBytes("Déjà Vu")), frames("TIT2"))
        Assert.Equal(New Byte() {0}.Concat(latin1.GetBytes("Album")), frames("TALB"))
        Assert.Equal(New Byte() {0}.Concat(latin1.GetBytes("Pop")), frames("TCON"))
        ' APIC holds encoding 0, the MIME type ended by 0, picture type 3, an empty description
        ' ended by 0, then the image bytes unchanged.
        Assert.Equal(New Byte() {0}.Concat(Encoding.ASCII.GetBytes("image/jpg")).Concat({0, 3, 0}).Concat(image), frames("APIC"))
    End Sub
End Class
