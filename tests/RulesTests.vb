Imports System.IO
Imports Xunit

''' <summary>
''' The rules that need no host: the feed parser's tables, the autoconfig template substitution and
''' the event editor's text for an action string.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' Builds an action string: the two fixed plug-in fields and then the given fields, joined by
    ''' ChrW(2).
    ''' </summary>
    Private Shared Function Action(ParamArray fields() As String) As String
        Return Join({"HSTouch Server", "HSTouch Actions"}.Concat(fields).ToArray, ChrW(2))
    End Function

    <Fact>
    Public Sub RSSParserGroupsItemsByContentAndTurnsAttributesIntoColumns()
        ' Tables are named element:n. Items with the same shape share a table, so both Porch items
        ' land in item:1, and an attribute becomes an element_attribute column.
        Dim ds As Data.DataSet = New VELBEVAN.clsRSSParser().ProcessData("<rss version='2.0'><channel><title>House News</title>" &
            "<item><title>Boiler</title><enclosure url='a.mp3'/></item>" &
            "<item><title>Porch</title></item><item><title>Porch</title></item></channel></rss>")
        Assert.Equal("House News", ds.Tables("channel:0").Rows(0)("title"))
        Assert.Equal("a.mp3", ds.Tables("item:0").Rows(0)("enclosure_url"))
        Assert.Equal(2, ds.Tables("item:1").Rows.Count)
        ' Attributes of the root element go to the #document:0 table.
        Assert.Equal("2.0", ds.Tables("#document:0").Rows(0)("rss_version"))
        ' Unclosed XML yields Nothing rather than a partial DataSet.
        Assert.Null(New VELBEVAN.clsRSSParser().ProcessData("<rss><channel>"))
        ' CDATA text is kept as written, ampersand included.
        Assert.Equal("Sunny & warm", New VELBEVAN.clsRSSParser().ProcessData("<rss><item><title><![CDATA[Sunny & warm]]></title></item></rss>").Tables("item:0").Rows(0)("title"))
    End Sub

    <Fact>
    Public Sub NeonBlueFillsTheTemplatesAndPlacesTheMainPageIcons()
        ' GenConfig reads its templates from the current directory, so it is set here and put back
        ' in Finally even when an assert fails.
        Dim dir As String = Directory.GetCurrentDirectory()
        Try
            Directory.SetCurrentDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "root"))
            Dim two As XDocument = XDocument.Parse(New VELBEVAN.NeonBlueConfigGenerator().GenConfig("de", 640, 480))
            Assert.Equal({"198", "320"}, two.Descendants("Left").Select(Function(e) e.Value))
            Assert.Equal({"162", "162"}, two.Descendants("Top").Select(Function(e) e.Value))
            ' Each template height appears twice: $HEIGHT as 480 and $HEIGHT_LESS_60 as 420.
            Assert.Equal({"480", "480", "420", "420"}, two.Descendants("Height").Select(Function(e) e.Value))
            ' A lone last icon is centred.
            Dim one As XDocument = XDocument.Parse(New VELBEVAN.NeonBlueConfigGenerator().GenConfig("d", 640, 480))
            ' 259 is the midpoint of the pair's 198 and 320: (198 + 320) / 2.
            Assert.Equal("259", one.Descendants("Left").Single.Value)
            ' A width of 641 is out of range and throws.
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() New VELBEVAN.NeonBlueConfigGenerator().GenConfig("d", 641, 480))
            ' An unknown variable name throws.
            Assert.Throws(Of ArgumentException)(Function() New VELBEVAN.NeonBlueConfigGenerator().HandleVar("$DEPTH"))
            ' One template may place several icons, and may hold $HEIGHT beside $HEIGHT_LESS_60.
            Dim own As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
            Directory.CreateDirectory(own)
            File.WriteAllText(Path.Combine(own, "ConfigHead.xml"), "<a><Height>$HEIGHT</Height><Height>$HEIGHT_LESS_60</Height></a>")
            File.WriteAllText(Path.Combine(own, "Main.xml"), "<b><Left>$MAIN_LEFT</Left><Top>$MAIN_TOP</Top><Left>$MAIN_LEFT</Left><Top>$MAIN_TOP</Top></b>")
            Directory.SetCurrentDirectory(own)
            ' An empty icon string still fills each $MAIN_LEFT and $MAIN_TOP in turn, giving the
            ' same two positions as before.
            Dim both As XDocument = XDocument.Parse(New VELBEVAN.NeonBlueConfigGenerator().GenConfig("", 640, 480))
            Assert.Equal({"480", "420"}, both.Descendants("Height").Select(Function(e) e.Value))
            Assert.Equal({"198", "320"}, both.Descendants("Left").Select(Function(e) e.Value))
            Assert.Equal({"162", "162"}, both.Descendants("Top").Select(Function(e) e.Value))
        Finally
            Directory.SetCurrentDirectory(dir)
        End Try
    End Sub

    <Fact>
    Public Sub ActionUIFormatSpellsOutTheMessageDuration()
        Dim pi As New VELBEVAN.HSPI
        ' "1.02:00:30" reads as days.hours:minutes:seconds; the zero minutes are left out of the
        ' text.
        Assert.Contains("<b>for</b> 1 days, 2 hrs, 30 secs", pi.ActionUIFormat(Action("Send Message to Client(s)", "All Clients", "1.02:00:30", "Hi")))
        ' A zero duration means the message stays until the user clears it.
        Assert.Contains("until it is cleared by the user", pi.ActionUIFormat(Action("Send Message to Client(s)", "All Clients", "0.0:00:00", "Hi")))
        Assert.Contains("(invalid duration)", pi.ActionUIFormat(Action("Send Message to Client(s)", "All Clients", "soon", "Hi")))
        Assert.Equal("Incomplete - Please fill in all of the requested information.", pi.ActionUIFormat(Action("Send Message to Client(s)")))
        ' With the client alone, the duration still shows as invalid rather than as incomplete.
        Assert.Equal("<b>Client: </b>All Clients <b>for (invalid duration) </b><br>", pi.ActionUIFormat(Action("Send Message to Client(s)", "All Clients")))
        ' A string that is not an action of this plug-in gives empty text.
        Assert.Equal("", pi.ActionUIFormat("not an action"))
    End Sub
End Class
