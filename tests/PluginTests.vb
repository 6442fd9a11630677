Imports System.IO
Imports Xunit

''' <summary>
''' What panels reach through other plug-ins, files, scripts and feeds, and the host's speech.
''' </summary>
<Collection("Host")>
Public Class PluginTests
    ''' <summary>
    ''' Shared host from the "Host" collection fixture; xUnit runs the tests of one collection one
    ''' after another, so each test sees host state, such as settings.ini, as the tests before it
    ''' left it.
    ''' </summary>
    Private ReadOnly Host As SharedHost

    ''' <summary>
    ''' xUnit passes in the one SharedHost instance of the collection; every test reaches the
    ''' server's port and root folder through it.
    ''' </summary>
    Public Sub New(ByVal host As SharedHost)
        Me.Host = host
    End Sub

    <Fact>
    Public Sub ThermostatsAreListedReadSetAndWatched()
        Using p As Panel = New Panel(Host.Port, "Den:Therm:2:1.0:1").Login()
            ' ETX separates the fields of a thermostat and EOT ends its first group, so the name,
            ' two location names and both IDs come before the run of flag fields.
            Assert.Equal("Stand-in Thermostat" & ETX & "Hall" & ETX & "Downstairs" & ETX & "1" & ETX & "1" & EOT & "1" & ETX & "True" & ETX & "True" & ETX & "True" & ETX & "False" & ETX & "False" & ETX & "True" & ETX & "0", p.Cmd("getallthermostats"))
            Dim info() As String = Split(p.Cmd("getthermostatinfo|Stand-in Thermostat|1|1"), ETX)
            Assert.Equal({"Stand-in Thermostat", "1", "1", "70"}, info.Take(4))
            Assert.Equal("OK", p.Cmd("thermostatcommand|Stand-in Thermostat|1|1|71|-1|-1|-1|-1"))
            ' WaitFor matches on the start of a message. The change message carries the old value
            ' (70) and then the new one (71), so field 4 after splitting on ETX is the new
            ' setpoint.
            Assert.Equal("71", Split(p.WaitFor("THERMOSTATCHANGE|Stand-in Thermostat" & ETX & "1" & ETX & "1" & ETX & "70" & ETX & "71"), ETX)(4))
            ' Skip(3) drops the name and both IDs. The next two fields read 70 and 71, the same
            ' pair the change message carried.
            Assert.Equal({"70", "71", "76", "3", "0", "0", "1", "1", "True"}, Split(p.Cmd("getthermostatinfo|Stand-in Thermostat|1|1"), ETX).Skip(3))
            ' The numbered prefix names the check that failed: an unknown plug-in name gives (2),
            ' an ID of 0 gives (3), a set that fails gives (7) for the heat setpoint or (9) for
            ' the mode, and too few fields gives (1).
            Assert.Equal("(2-PlugName) ThermostatCommand was not provided with a complete set of parameters.", p.Cmd("thermostatcommand|Nope|1|1|66|-1|-1|-1|-1"))
            Assert.Equal("(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters.", p.Cmd("thermostatcommand|Stand-in Thermostat|0|1|66|-1|-1|-1|-1"))
            Assert.Equal("(7) ThermostatCommand setting the heat setpoint failed.", p.Cmd("thermostatcommand|Stand-in Thermostat|2|1|66|-1|-1|-1|-1"))
            Assert.Equal("(9) ThermostatCommand setting the mode failed.", p.Cmd("thermostatcommand|Stand-in Thermostat|1|1|-1|-1|7|-1|-1"))
            Assert.Equal("(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters.", p.Cmd("thermostatcommand|Stand-in Thermostat|1|1"))
            ' A read for an unknown plug-in name answers NOSTAT instead of an error text.
            Assert.Equal("NOSTAT", p.Cmd("getthermostatinfo|Nope|1|1"))
            ' The room warms up; the script call tells the server at once instead of at the next 15 s round.
            File.WriteAllText(Path.Combine(Host.Root, "Config", "settings.ini"), File.ReadAllText(Path.Combine(Host.Root, "Config", "settings.ini")).Replace("Temperature=70", "Temperature=72"))
            Host.Run("thermostatchanged")
            ' The expected text stops at the ETX after 72, so only the new current reading is
            ' checked and the fields after it may hold anything.
            Assert.NotNull(p.WaitFor("THERMOSTATCHANGE|Stand-in Thermostat" & ETX & "1" & ETX & "1" & ETX & "72" & ETX, 3))
        End Using
    End Sub

    <Fact>
    Public Sub MusicPlayersAreCountedPlayedAndListed()
        Using p As Panel = New Panel(Host.Port, "Den:Music:2:1.0:1").Login()
            ' One player over two zones; each zone is sent as name/first ID/second ID/plug-in
            ' name.
            Assert.Equal("1|2|Living Room/1/1/Stand-in Music|Kitchen/1/2/Stand-in Music", p.Cmd("musiccount"))
            ' This command takes its argument after a tab, not a bar.
            Assert.Equal("2|Living Room//Kitchen", p.Cmd("musiczonecount" & vbTab & "0"))
            ' Only the first 21 characters are compared, so the fields after them may vary. The
            ' first field is 2 here and becomes 1 once play starts, while the 50 stays.
            Assert.Equal("2|50|0|||||False|0|0|", Left(p.Cmd("playerstatus|1|2"), 21))
            ' In playerplay the position of the search text picks what it names: the 4th field an
            ' artist, the 5th an album, the 6th a song, the 8th a playlist. The third field is the
            ' mode that goes with it.
            Assert.Equal("OK", p.Cmd("playerplay|1|2|3|Blue Trio"))
            Assert.StartsWith("1|50|", p.Cmd("playerstatus|1|2"))
            ' The player is polled: the new song is told, and the new playlist kept for paging.
            Assert.NotNull(p.WaitFor("MUSICCHANGE|Stand-in Music|2|1"))
            ' List entries are split by ETX and their fields by ENQ: title, artist, album, length
            ' and place in the list.
            Assert.Equal("Moonrise" & ENQ & "Blue Trio" & ENQ & "Night Songs" & ENQ & "3:10" & ENQ & "0", Split(p.Cmd("playergetlist|1|2|current||0"), ETX)(0))
            ' The next track of the same album is a change the panels hear of.
            Assert.Equal("OK", p.Cmd("playercommand|1|2|7"))
            Assert.NotNull(p.WaitFor("MUSICCHANGE|Stand-in Music|2|1"))
            ' An unchanged player is polled every 1.5 s without telling the panels anything.
            Dim told As Integer = p.Count("MUSICCHANGE|")
            Threading.Thread.Sleep(3500)
            Assert.Equal(told, p.Count("MUSICCHANGE|"))
            ' The status fields run title, album, artist, not the title, artist, album order of
            ' the list entries.
            Assert.Equal({"Late Train", "Night Songs", "Blue Trio"}, Split(p.Cmd("playerstatus|1|2"), "|").Skip(3).Take(3))
            ' Picks place 2 of the kept playlist, which the list below shows as Last Call with its
            ' index field set to 2.
            Assert.Equal("OK", p.Cmd("playerplaylist|1|2|2"))
            Assert.Equal("Last Call", Split(p.Cmd("playerstatus|1|2"), "|")(3))
            Assert.Equal("Last Call" & ENQ & "Blue Trio" & ENQ & "Night Songs" & ENQ & "2:55" & ENQ & "2", Split(p.Cmd("playergetlist|1|2|current|-1"), ETX)(2))
            Assert.Equal("Amber Road" & ETX & "Blue Trio" & ETX & "Cello Club", p.Cmd("playergetlist|1|2|artists"))
            Assert.Equal("Drive" & ETX & "Evening", p.Cmd("playergetlist|1|2|playlists"))
            Assert.Equal("OK", p.Cmd("playerplay|1|2|8|||||Drive"))
            Assert.Equal("Late Train", Split(p.Cmd("playerstatus|1|2"), "|")(3))
            ' The current playlist is read from the player, whole, as it is now.
            Assert.Equal("OK", p.Cmd("playerplay|1|2|1|||Prelude"))
            Assert.Equal("Prelude" & ENQ & "Cello Club" & ENQ & "Quiet Hours" & ENQ & "5:01" & ENQ & "0", p.Cmd("playergetlist|1|2|current||0"))
            Assert.Equal("OK", p.Cmd("playerplay|1|2|2||Open Fields"))
            Assert.Equal("Highway" & ENQ & "Amber Road" & ENQ & "Open Fields" & ENQ & "3:45" & ENQ & "0" & ETX & "Dust" & ENQ & "Amber Road" & ENQ & "Open Fields" & ENQ & "4:20" & ENQ & "1", p.Cmd("playergetlist|1|2|current||0"))
            ' Each case fails on one bad input: a command number of 99, playlist place 7, the list
            ' kind "moods", and an artist no track has.
            Assert.Equal("ERROR", p.Cmd("playercommand|1|2|99"))
            Assert.Equal("ERROR", p.Cmd("playerplaylist|1|2|7"))
            Assert.Equal("ERROR", p.Cmd("playergetlist|1|2|moods"))
            Assert.Equal("ERROR", p.Cmd("playerplay|1|2|3|Nobody"))
            ' A player ID that matches nothing gives -999 before the error word.
            Assert.Equal("-999|ERROR", p.Cmd("playercommand|1|9|1"))
        End Using
    End Sub

    ''' <summary>
    ''' Reads the pixel size of a PNG reply. Substring(4) drops the FILE prefix, and in the PNG IHDR
    ''' chunk the width is the big-endian 32-bit value at byte 16 and the height the one at byte 20.
    ''' </summary>
    Private Shared Function Png(ByVal reply As String) As Drawing.Size
        Dim data() As Byte = Convert.FromBase64String(reply.Substring(4))
        Return New Drawing.Size(data(16) << 24 Or data(17) << 16 Or data(18) << 8 Or data(19), data(20) << 24 Or data(21) << 16 Or data(22) << 8 Or data(23))
    End Function

    <Fact>
    Public Sub ImagesAreSentResizedAndDownloadedOnce()
        Using p As Panel = New Panel(Host.Port, "Den:Images:2:1.0:1").Login(), q As Panel = New Panel(Host.Port, "Den:Other:2:1.0:1", "127.0.0.2").Login(), web As New WebServer
            Dim photo() As Byte = File.ReadAllBytes(Path.Combine(Host.Root, "html", "images", "photo.png"))
            ' With no size given, the file comes back as its own bytes in Base64 behind FILE.
            Assert.Equal("FILE" & Convert.ToBase64String(photo), p.Cmd("getimage|images/photo.png"))
            ' Backslashes and a leading separator in the path are accepted the same as forward
            ' slashes.
            Assert.Equal(New Drawing.Size(16, 12), Png(p.Cmd("getimage|\images\photo.png|16|12")))
            ' A request for 640 by 480 still returns 64 by 48, so a picture is not scaled up past
            ' that size.
            Assert.Equal(New Drawing.Size(64, 48), Png(p.Cmd("getimage|images/photo.png|640|480")))
            Assert.Equal("NOTHING", p.Cmd("getimage|images/none.png"))
            ' A path that climbs out of the html folder is refused like a missing file.
            Assert.Equal("NOTHING", p.Cmd("getimage|../Config/settings.ini"))
            web.Bodies("/cam.png") = photo
            Assert.Equal(New Drawing.Size(32, 24), Png(p.Cmd("getimage|" & web.Url & "cam.png|32|24")))
            ' Another panel asking for the same picture right after gets it from the cache.
            Assert.Equal(New Drawing.Size(32, 24), Png(q.Cmd("getimage|" & web.Url & "cam.png|32|24")))
            ' Two panels asked for the picture, yet the web server saw one request.
            Assert.Equal(1, web.Requests.Count)
            Assert.Equal("NOTHING", p.Cmd("getimage|" & web.Url & "none.png"))
        End Using
    End Sub

    <Fact>
    Public Sub FilesAndScriptsAreServedFromTheHostsFolders()
        Using p As Panel = New Panel(Host.Port, "Den:Files:2:1.0:1").Login()
            ' getfile paths start at the host root, not the html folder.
            Assert.Equal("FILE" & Convert.ToBase64String(File.ReadAllBytes(Path.Combine(Host.Root, "users.txt"))), p.Cmd("getfile|users.txt"))
            Assert.Equal("NOTHING", p.Cmd("getfile|../../etc/passwd"))
            Assert.Equal("NOTHING", p.Cmd("getfile|none.txt"))
            Assert.Equal("greet.js", p.Cmd("getallscripts"))
            Assert.Equal("Hello World", p.Cmd("runscript|greet.js|Greet|World"))
            ' Empty function and argument fields run the script's Main.
            Assert.Equal("Hello from Main", p.Cmd("runscript|greet.js||"))
            ' Leaving out the argument field, even an empty one, is a missing parameter (1).
            Assert.Equal("ERROR (1) RunScript was not provided with a complete set of parameters.", p.Cmd("runscript|greet.js|Greet"))
            ' Names holding ".." or "&" are reported as scripts that do not exist, so nothing
            ' outside the scripts folder runs.
            Assert.Equal("ERROR (4) RunScript was provided with a script file that does not exist: ../users.txt", p.Cmd("runscript|../users.txt|Main|"))
            Assert.Equal("ERROR (4) RunScript was provided with a script file that does not exist: &greet.js", p.Cmd("runscript|&greet.js|Main|"))
            ' A function the script lacks fails in the run call itself, with code (2).
            Assert.Equal("ERROR (2)Error executing script with hs.RunEx - check the BravoBex log for more information.", p.Cmd("runscript|greet.js|Nope|"))
        End Using
    End Sub

    <Fact>
    Public Sub FeedsAreReadWatchedAndGetTheWeatherKey()
        Using p As Panel = New Panel(Host.Port, "Den:Feeds:2:1.0:1").Login(), web As New WebServer
            Dim feed As String = Path.Combine(Host.Root, "feeds", "watch.xml")
            ' The feed is copied so the later edit changes watch.xml and leaves news.xml as it
            ' was.
            File.Copy(Path.Combine(Host.Root, "feeds", "news.xml"), feed)
            Assert.Equal("Boiler serviced" & EOT & "New porch light", p.Cmd("rssdata|file://feeds/watch.xml" & ETX & "item" & ETX & "title"))
            ' A file feed outside the host root yields an empty reply, not NOTHING.
            Assert.Equal("", p.Cmd("rssdata|file://../users.txt" & ETX & "item" & ETX & "title"))
            ' A feed with an entity the DataSet cannot take, and with no channel for the RSS toolkit,
            ' falls through to clsRSSParser's tables.
            web.Bodies("/weather") = System.Text.Encoding.UTF8.GetBytes("<!DOCTYPE rss [<!ENTITY deg 'deg'>]><rss><title>Weather</title><item><title>Sunny</title><temp>20 &deg;</temp></item></rss>")
            ' The key posted to the plug-in's config replaces [WEATHERAPIKEY] in feed addresses.
            Host.Run("post HSTouch_config apikey=KEY42")
            Assert.Equal("Sunny", p.Cmd("rssdata|" & web.Url & "weather?key=[WEATHERAPIKEY]" & ETX & "item:0" & ETX & "title"))
            ' Exactly one request reached the server, and it carried the posted key in place of
            ' the placeholder.
            Assert.Equal("/weather?key=KEY42", web.Requests.Single)
            ' A feed the DataSet refuses (atom:link beside link) is read by the RSS toolkit.
            Dim atom As String = "<rss version=""2.0"" xmlns:atom=""http://www.w3.org/2005/Atom""><channel><title>Blog</title><link>http://blog/</link><atom:link href=""http://blog/atom.xml"" rel=""self""/><item><title>First</title></item><item><title>Second</title></item></channel></rss>"
            web.Bodies("/atom.xml") = System.Text.Encoding.UTF8.GetBytes(atom)
            Assert.Equal("First" & EOT & "Second", p.Cmd("rssdata|" & web.Url & "atom.xml" & ETX & "item" & ETX & "title"))
            ' The watch thread reads the feeds again (RSSUpdateInterval=0: every round of 10 s).
            File.WriteAllText(feed, File.ReadAllText(feed).Replace("Boiler serviced", "Boiler repaired"))
            web.Bodies("/atom.xml") = System.Text.Encoding.UTF8.GetBytes(atom.Replace("Second", "Third"))
            ' A lambda is used for an exact match. The change message repeats the request, ends
            ' with an ETX and carries the new titles; 30 allows for more than one 10 s round.
            Assert.NotNull(p.WaitFor(Function(m) m = "RSSDATACHANGE|file://feeds/watch.xml" & ETX & "item" & ETX & "title" & ETX & "Boiler repaired" & EOT & "New porch light" & ETX, 30))
            Assert.NotNull(p.WaitFor(Function(m) m = "RSSDATACHANGE|" & web.Url & "atom.xml" & ETX & "item" & ETX & "title" & ETX & "First" & EOT & "Third" & ETX, 30))
        End Using
    End Sub

    <Fact>
    Public Sub SpeechAndWaveFilesArePlayedOnPanels()
        Using a As Panel = New Panel(Host.Port, "Den:SpeakA:2:1.0:1").Login(), b As Panel = New Panel(Host.Port, "Den:SpeakB:2:1.0:1").Login()
            Host.Run("speak Hello from the house")
            ' Substring(8) drops the eight characters of PLAYWAV| before decoding the Base64
            ' sound.
            Dim wav() As Byte = Convert.FromBase64String(a.WaitFor("PLAYWAV|", 20).Substring(8))
            Assert.Equal("RIFF", System.Text.Encoding.ASCII.GetString(wav, 0, 4))
            ' More than 8000 bytes shows spoken audio was made, not just a header.
            Assert.True(wav.Length > 8000)
            Assert.NotNull(b.WaitFor("PLAYWAV|"))
            ' The text after the bar names the one panel that should play the file.
            Host.Run("speak FILE:chime.wav|Den:SpeakB")
            Assert.Equal("PLAYWAV|" & Convert.ToBase64String(File.ReadAllBytes(Path.Combine(Host.Root, "wave_files", "chime.wav"))), b.WaitFor("PLAYWAV|"))
            ' A path that climbs out of wave_files is played on no panel.
            Host.Run("speak FILE:../Config/settings.ini")
            Assert.Null(a.WaitFor("PLAYWAV|", 2))
            ' A waits 2 first, so B is only checked for a message that has already arrived.
            Assert.Null(b.WaitFor("PLAYWAV|", 0))
            ' With only an .mp3, a Pocket PC panel, which plays a .wav alone, gets nothing and the others still get it.
            Using ppc As Panel = New Panel(Host.Port, "Den:SpeakPPC:2:1.0:4").Login()
                File.WriteAllBytes(Path.Combine(Host.Root, "wave_files", "tone.mp3"), {1, 2, 3})
                ' The run output must hold no line starting "Error: ", even with a panel that
                ' cannot play the file.
                Assert.DoesNotMatch("(?m)^Error: ", Host.Run("speak FILE:tone.mp3"))
                ' The file's three bytes are sent unchanged, Base64 encoded.
                Assert.Equal("PLAYWAV|AQID", a.WaitFor("PLAYWAV|"))
                Assert.Null(ppc.WaitFor("PLAYWAV|", 1))
            End Using
        End Using
    End Sub
End Class
