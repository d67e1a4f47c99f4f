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
    Public Sub LoadPlayerInfo_OLD_ThenGetStationNameAndGetGenre_OLDSearchTheLoadedPlayers()
        Assert.False(LoadPlayerInfo_OLD("NAPSTER"))
        Assert.True(LoadPlayerInfo_OLD("AOL"))
        Assert.True(LoadPlayerInfo_OLD("YAHOO"))

        Assert.Equal("Alt Rock & Indie", GetStationName("AOL", "altrock128"))
        Assert.Equal("Today's Country", GetStationName("YAHOO", "todayscountry"))
        Assert.Equal("Eclectic", GetGenre_OLD("AOL", "eclectic23kmono"))
        Assert.Equal("Jazz", GetGenre_OLD("YAHOO", "jazzclassics"))
        ' genres in genre_exclude are skipped
        Assert.Null(GetStationName("AOL", "top10aol"))
        Assert.Null(GetGenre_OLD("YAHOO", "newthisweek"))
        Assert.Null(GetStationName("YAHOO", "classicrock128"))
        Assert.Null(GetGenre_OLD("AOL", "nosuchstation"))
    End Sub
End Class
