' Console output and the modules' lists are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PlayerInfoTests
    ' The stand-in server answers for the stations server and the player pages through the proxy.
    Shared Sub New()
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        StationServer.StationServer.Start(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)
    End Sub

    <Fact>
    Public Sub LoadPlayerInfo_ThenGetGenreFindsAStationsGenre()
        Assert.True(LoadPlayerInfo())
        Assert.Equal("Classic Rock", GetGenre("AOL", "classicrock128"))
        Assert.Equal("Country", GetGenre("YAHOO", "todayscountry"))
        Assert.Equal("Alternative", GetGenre("AOL", "altrock128"))
        Assert.Contains(stations, Function(s) s.station_desc = "Alt Rock & Indie")
        Assert.Null(GetGenre("AOL", "todayscountry"))
    End Sub

    <Fact>
    Public Sub LoadPlayerInfo_OLD_OfThreePlayers_ThenGetStationNameAndGetGenre_OLDSearchThem()
        Assert.False(LoadPlayerInfo_OLD("NAPSTER"))
        Assert.True(LoadPlayerInfo_OLD("AOL"))
        Assert.True(LoadPlayerInfo_OLD("YAHOO"))
        ' a missing page is a failed load; a page longer than Dat's first 2001 lines loads whole
        Dim page = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "player", "playitplayer.html")
        Dim shipped = IO.File.ReadAllText(page)
        Try
            IO.File.Delete(page)
            Assert.False(LoadPlayerInfo_OLD("CBS"))
            IO.File.WriteAllText(page, New String(CChar(vbLf), 2001) & shipped)
            Assert.True(LoadPlayerInfo_OLD("CBS"))
        Finally
            IO.File.WriteAllText(page, shipped)
        End Try

        Assert.Equal("Alt Rock & Indie", GetStationName("AOL", "altrock128"))
        Assert.Equal("Today's Country", GetStationName("YAHOO", "todayscountry"))
        Assert.Equal("Eclectic", GetGenre_OLD("AOL", "eclectic23kmono"))
        Assert.Equal("Jazz", GetGenre_OLD("YAHOO", "jazzclassics"))
        Assert.Equal("Talk", GetGenre_OLD("CBS", "sportstalk"))
        ' a genre whose page gives no names has an empty one for each station
        Assert.Equal("", GetStationName("CBS", "newsradio"))
        Assert.Equal("News", GetGenre_OLD("CBS", "traffic"))
        ' genres in genre_exclude are skipped
        Assert.Null(GetStationName("CBS", "cbsnews"))
        Assert.Null(GetGenre_OLD("YAHOO", "newthisweek"))
        Assert.Null(GetStationName("YAHOO", "classicrock128"))
        Assert.Null(GetGenre_OLD("AOL", "nosuchstation"))
    End Sub

    <Fact>
    Public Sub Example_TagsOneRecordedSongWithItsStationsGenre()
        Dim song = Path.GetTempFileName() & ".mp3", tagged = Path.GetTempFileName() & ".mp3"
        IO.File.WriteAllBytes(song, {&HFF, &HFB, &H90, &H64})
        Dim output As New StringWriter
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            Example.Program.Main({song, tagged, "YAHOO", "todayscountry", "Artist", "Album", "Title"})
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Matches("Product key: \w{12}\s+This copy is a trial\s+Genre: Country\s+Station: Today's Country\s+Song saved as MP3", output.ToString())
        Assert.Contains("TCON" & vbNullChar & vbNullChar & vbNullChar & Chr(8), Encoding.ASCII.GetString(IO.File.ReadAllBytes(tagged)))
    End Sub
End Class
