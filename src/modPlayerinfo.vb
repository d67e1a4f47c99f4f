Module modPlayerInfo

    ''' <summary>
    ''' One row of the station list returned by the server.
    ''' </summary>
    Structure Station_Structure
        Dim player As String
        Dim genre As String
        Dim station_id As String
        Dim station_desc As String
    End Structure

    Structure PlayerGenre
        Dim player As String
        Dim genre As String
        Dim stations() As String
        Dim station_desc() As String
    End Structure
    ''' <summary>
    ''' Checked with Contains on this whole string, so any genre name that appears inside an entry
    ''' is skipped too: "Radio" matches "AOL Radio".
    ''' </summary>
    Dim genre_exclude As String = "AOL Radio Top 10,What's New,AOL Radio,CBS Radio,Yahoo! Exclusives,Yahoo! Music"
    Public players_loaded As Boolean
    Public num_genres_loaded As Int32 = 0
    Public player_genres() As PlayerGenre
    Public stations() As Station_Structure

    ''' <summary>
    ''' Returns False only when the request raises a WebException, after a message box is shown.
    ''' Errors while parsing the XML reach the caller.
    ''' </summary>
    Function LoadPlayerInfo() As Boolean
        Dim arr() As Byte
        Dim cl As New System.Net.WebClient

        Dim response() As Byte


        'set
        cl.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

        Try
            arr = Text.Encoding.ASCII.GetBytes("")

            'get
            response = cl.UploadData("http://www.radiostations.example/scripts/get_stations.php", "POST", arr)

        Catch ex As Net.WebException
            Dim msg As String = "There was an error connecting to the galridor server, please contact support@radiostations.example" & vbCrLf & "Error Message:" & ex.Message
            MsgBox(msg, MsgBoxStyle.Critical)
            Console.WriteLine(ex.Message)
            Return False
        End Try

        ' ASCII decoding turns every byte above 127 into "?".
        Dim xmlstations As String = System.Text.Encoding.ASCII.GetString(response)

        ' Escapes every ampersand so the parser accepts them. Text that was already escaped, such
        ' as "&amp;", comes back literally as "&amp;".
        xmlstations = xmlstations.Replace("&", "&amp;")
        'parse the xml file
        Dim xmlDoc = System.Xml.Linq.XDocument.Parse(xmlstations)
        ' Every station element needs player, genre, station_id and station_desc children. If one
        ' is missing, .Value throws when ToArray runs the query.
        Dim stationsdata = From xe In xmlDoc.Descendants("station") _
        Select New Station_Structure() With {.player = xe.Element("player").Value, _
                                             .genre = xe.Element("genre").Value, _
                                             .station_id = xe.Element("station_id").Value, _
                                             .station_desc = xe.Element("station_desc").Value}
        ' Replaces the whole array that GetGenre searches.
        stations = stationsdata.ToArray


        Return True
    End Function

    ''' <summary>
    ''' Reads the player page line by line into Dat, which grows to hold them all. A genre is
    ''' recognised from a "subgenreIds" line with "case" two lines above it. Returns False when
    ''' the page can't be loaded or read.
    ''' </summary>
    Function LoadPlayerInfo_OLD(ByVal sPlayerID As String) As Boolean
        'in : sPlayerID <- AOL | YAHOO | CBS or maybe AUDIO GALAXY?
        'out: True when loaded, with the info loaded into the arrays
        Dim Dat(2000) As String
        Dim i As UInt32
        Dim URI As String

        Select Case UCase(sPlayerID)
            Case "AOL"
                URI = "http://player.play.it/player/aolPlayerv1.html"
            Case "YAHOO"
                URI = "http://player.play.it/player/yahooplayerv1.html"
            Case "CBS"
                URI = "http://player.play.it/player/playitplayer.html"
            Case Else
                Return False
        End Select


        Try
            Dim req As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(URI)
            Dim resp As System.Net.HttpWebResponse = req.GetResponse()
            Dim oResponse As System.IO.StreamReader = New System.IO.StreamReader(resp.GetResponseStream)
            While oResponse.EndOfStream = False
                If i > UBound(Dat) Then ReDim Preserve Dat(2 * i)
                Dat(i) = oResponse.ReadLine
                i += 1
            End While
            resp.Close()
            Dim j, k As Int32
            Dim sGenre, sStationIDs, sStationList As String

            For j = 0 To i - 1

                'this is where we get our stations ID lists.
                If Dat(j).Contains("subgenreIds") AndAlso Dat(j - 2).Contains("case") Then
                    'the genre name
                    k = InStr(Dat(j - 2), "'", CompareMethod.Binary)
                    i = InStrRev(Dat(j - 2), "'", , CompareMethod.Binary)
                    sGenre = Mid(Dat(j - 2), k + 1, i - k - 1)
                    sGenre = sGenre.Replace("&apos;", "'")
                    sGenre = sGenre.Replace("&amp;", "&")

                    If genre_exclude.Contains(sGenre) Then
                        Continue For
                    End If

                    'the StationID Lists
                    k = InStr(Dat(j), "(", CompareMethod.Binary)
                    i = InStrRev(Dat(j), ")", , CompareMethod.Binary)
                    sStationIDs = Mid(Dat(j), k + 1, i - k - 1)
                    sStationIDs = sStationIDs.Replace("'", "")

                    'this is the actual list of station names, we should just pull these NOW!
                    If Dat(j - 1).Contains("subgenres") Then
                        k = InStr(Dat(j - 1), "(", CompareMethod.Binary)
                        i = InStrRev(Dat(j - 1), ")", , CompareMethod.Binary)
                        sStationList = Mid(Dat(j - 1), k + 1, i - k - 1)
                        sStationList = sStationList.Replace("&amp;", "&")
                        sStationList = sStationList.Replace("'", "")
                        sStationList = sStationList.Replace("&apos;", "'")
                    Else
                        'no names on the page: an empty one for each station
                        sStationList = New String(","c, sStationIDs.Split(",").Length - 1)
                    End If

                    'here we should add an entry for the genre
                    ' and notes for the name if we need it...
                    ReDim Preserve player_genres(num_genres_loaded)
                    player_genres(num_genres_loaded).player = sPlayerID
                    player_genres(num_genres_loaded).genre = sGenre
                    player_genres(num_genres_loaded).stations = sStationIDs.Split(",")
                    player_genres(num_genres_loaded).station_desc = sStationList.Split(",")
                    num_genres_loaded += 1

                End If

            Next
        Catch
            Return False
        End Try

        Dat = Nothing

        Return True

    End Function

    ''' <summary>
    ''' Exact match on both player and station ID. The first match wins, and Nothing is returned
    ''' when there is none. Throws if stations has never been loaded.
    ''' </summary>
    Public Function GetGenre(ByVal sPlayer As String, ByVal sStationID As String) As String
        'in sPlayer, the player name, sStationID is the ID sent to the player.
        'out: the genre name or Nothing
        Dim i As Int32

        GetGenre = Nothing

        'cycle through the player genres to search for our genre/stationid
        For i = 0 To stations.GetUpperBound(0)
            If stations(i).player = sPlayer And stations(i).station_id = sStationID Then
                GetGenre = stations(i).genre
                Exit For
            End If
        Next
    End Function

    Public Function GetGenre_OLD(ByVal sPlayer As String, ByVal sStationID As String) As String
        'in sPlayer, the player name, sStationID is the ID sent to the player.
        'out: the genre name or Nothing
        Dim b As Boolean
        Dim sID As String
        Dim i As Int32

        GetGenre_OLD = Nothing

        'cycle through the player genres to search for our genre/stationid
        For i = 0 To num_genres_loaded - 1
            If player_genres(i).player = sPlayer Then
                For Each sID In player_genres(i).stations
                    If sID = sStationID Then
                        b = True
                        GetGenre_OLD = player_genres(i).genre
                        Exit For
                    End If
                Next
                If b = True Then Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Matches by substring, so "eclectic" finds "eclectic23kmono". The first match wins.
    ''' </summary>
    Public Function GetStationName(ByVal sPlayer As String, ByVal sStationID As String) As String
        'in: sPlayer - player name, sStationID stream codec id (i.e. eclectic23kmono for aol)
        '    output file name
        'out: station name or Nothing if cant find it
        Dim sID As String
        Dim b As Boolean
        Dim i, ii As Int32

        GetStationName = Nothing

        'cycle through the player genres to search for our genre/stationid
        For i = 0 To num_genres_loaded - 1
            If player_genres(i).player = sPlayer Then
                ii = 0
                For Each sID In player_genres(i).stations
                    If sID.Contains(sStationID) Then
                        b = True
                        ' ii counts the position in stations, so station_desc must list the names
                        ' in the same order.
                        GetStationName = player_genres(i).station_desc(ii)
                        Exit For
                    End If
                    ii += 1
                Next
                If b = True Then Exit For
            End If
        Next
    End Function
End Module
