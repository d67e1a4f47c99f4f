' One recorded song through galriDor, as the rest of the recorder does it: the registration check,
' the station's genre and name, then the song tagged into a new file.
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 7 Then
            Console.WriteLine("usage: Example SONG(.m4a|.mp3) TAGGED_COPY PLAYER(AOL|YAHOO|CBS) STATION_ID ARTIST ALBUM TITLE [COVER(.jpg|.png)]")
            Return
        End If
        Dim player = args(2), stationId = args(3)
        Dim cover As String = If(args.Length > 7, args(7), Nothing)

        blnTrial_version = Not pufIsRegistered()
        Console.WriteLine("Product key: " & CreateProductKey())
        Console.WriteLine(If(blnTrial_version, "This copy is a trial", "This copy is registered"))

        Dim genre As String = Nothing
        If LoadPlayerInfo() Then genre = GetGenre(player, stationId)
        LoadPlayerInfo_OLD(player)
        Dim station = GetStationName(player, stationId)

        Dim result As String
        If IO.Path.GetExtension(args(0)).ToLower() = ".mp3" Then
            result = UpdateMP3Tags(args(0), args(1), args(4), args(5), args(6), genre, station, cover)
        Else
            result = UpdateTags(args(0), args(1), args(4), args(5), args(6), genre, station, cover)
        End If
        Console.WriteLine("Genre: " & genre)
        Console.WriteLine("Station: " & station)
        Console.WriteLine(result)
    End Sub
End Module
