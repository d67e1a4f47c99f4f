''' <summary>
''' Checks three helpers: stripping characters from a name, reading dashed year-month-day text as
''' dates, and reading a stream's lines backwards.
''' </summary>
Public Class GlobalsTests
    <Fact>
    Public Sub RemoveBadChars_DropsWhatAFileNameCannotHoldAndDotsAndUnderscores()
        Assert.Equal("abcdefghijkl", RemoveBadChars("a<b>c:d/e\f|g?h*i""j.k_l"))
    End Sub

    <Fact>
    Public Sub ConvertToDate_ReadsBothFormatsAndEmptyText()
        Assert.Equal(New Date(2024, 3, 5), ConvertToDate("2024-03-05"))
        Assert.Equal(New Date(2024, 3, 5), ConvertToDate("2024-3-05"))
        Assert.Equal(New Date(1900, 1, 1), ConvertToDate(""))
        ' A one-digit month is accepted but a one-digit day throws, and empty text yields 1
        ' January 1900.
        Assert.Throws(Of FormatException)(Function() ConvertToDate("2024-03-5"))
    End Sub

    <Fact>
    Public Sub GetNextLineReversed_ReadsLinesFromTheEnd()
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "first" & vbLf & "second" & vbLf & "third")
        Using stream As New FileStream(file, FileMode.Open)
            Assert.Equal("third", GetNextLineReversed(stream, stream.Length))
            ' Each later call starts one before where the last call left the stream, stepping back
            ' a line; a start of 0 gives "eof".
            Assert.Equal("second", GetNextLineReversed(stream, stream.Position - 1))
            Assert.Equal("first", GetNextLineReversed(stream, stream.Position - 1))
            Assert.Equal("eof", GetNextLineReversed(stream, 0))
        End Using
    End Sub
End Class
