Imports System.IO
Imports Xunit

''' <summary>
''' Starting and stopping the plug-ins in the host, and their config pages.
''' </summary>
Public Class HostTests
    <Fact>
    Public Sub StartsListensAndClosesPanelsOnShutdown()
        ' A host of its own, since this test shuts it down; Started waits for the server's start
        ' line on the chosen port.
        Using host As HostProcess = New HostProcess().Started(), p As Panel = New Panel(host.Port, "Den:Stop:2:1.0:1").Login()
            Assert.NotNull(host.WaitFor("InitIO HSTouch Server: OK"))
            Assert.NotNull(host.WaitFor("InitIO HSTouch Android: OK"))
            host.Run("quit")
            ' Shutdown must send the logged-in panel an empty CLOSE before the process exits.
            Assert.NotNull(p.WaitFor(Function(m) m = "CLOSE|"))
            Assert.True(host.Exited(10))
        End Using
    End Sub

    <Fact>
    Public Sub AnOldHostInterfaceIsRefused()
        ' Rewrites InterfaceVersion in the copy's Config/settings.ini before the start; Started is
        ' not called because the server never comes up.
        Using host As New HostProcess("settings.ini:InterfaceVersion=1")
            Assert.NotNull(host.WaitFor("InitIO HSTouch Server: Newer version of BravoBex required to run HSTouch Server"))
            Assert.NotNull(host.WaitFor("BravoBex stand-in ready"))
            ' The ready line has already appeared, so a one-second wait is enough to show no
            ' server start line follows.
            Assert.Null(host.WaitFor("Server started", 1))
        End Using
    End Sub

    <Fact>
    Public Sub TheConfigPageChoosesWhereTheLogGoes()
        Using host As HostProcess = New HostProcess().Started()
            ' Run gives everything the host printed before its done marker, here the page's HTML.
            Dim page As String = host.Run("page HSTouch_config")
            Assert.Contains("<form method=""post"">", page)
            Assert.Contains("name=""detailed_logging"" value=""1"">", page)
            Assert.Contains("name=""apikey"" value=""""", page)
            ' %2B is the URL-encoded "+", so the key is saved as K+1; both check boxes are sent as
            ' 1.
            host.Run("post HSTouch_config detailed_logging=1&log_to_file=1&apikey=K%2B1&Submit=Save&ref_page=HSTouch_config")
            Dim ini As String = File.ReadAllText(Path.Combine(host.Root, "Config", "velbeVan.INI"))
            Assert.Contains("Debug=True", ini)
            Assert.Contains("DebugLevel=1", ini)
            Assert.Contains("weatherapikey=K+1", ini)
            page = host.Run("page HSTouch_config")
            Assert.Contains("name=""log_to_file"" value=""1"" checked>", page)
            Assert.Contains("name=""apikey"" value=""K+1""", page)
            ' Later waits start from this count so they ignore lines printed before it.
            Dim mark As Integer = host.Mark
            ' Connects without logging in; the constructor waits for the CONNECT answer, so the
            ' server has answered it before the log file is read.
            Using New Panel(host.Port, "Den:ToFile")
                ' The server may still be writing its next line: read beside that writer.
                Using log As New StreamReader(New FileStream(Path.Combine(host.Root, "Logs", "HSTouch_Server.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    Assert.Contains("CONNECT from client: Den:ToFile", log.ReadToEnd)
                End Using
                ' With logging sent to the file, the connect line must not appear in the host's
                ' output.
                Assert.Null(host.WaitFor("Den:ToFile", 1, mark))
            End Using
            ' Check boxes left out of the post read as off, so DebugLevel returns to 0.
            host.Run("post HSTouch_config apikey=K%2B1")
            Assert.Contains("DebugLevel=0", File.ReadAllText(Path.Combine(host.Root, "Config", "velbeVan.INI")))
            Using New Panel(host.Port, "Den:ToHost")
                ' Logging now goes to the host's output, where the connect line appears after the
                ' mark.
                Assert.NotNull(host.WaitFor("Client Den (127.0.0.1/", 5, mark))
            End Using
            ' Waits for the disconnect line so it lands before the next command's output; the
            ' result is not checked.
            host.WaitFor("named ToHost has DISCONNECTED", 5, mark)
            ' The companion plug-in registered its own page.
            Assert.Contains("Nothing to configure for this plug-in.", host.Run("page HSTouchAndroid_config"))
            Assert.Equal("", host.Run("post HSTouchAndroid_config x=1").Trim)
        End Using
    End Sub
End Class

''' <summary>
''' The connection limit and the log-in time-out, on a host of their own.
''' </summary>
<Collection("Idle")>
Public Class ConnectionTests
    <Fact>
    Public Sub ASixthPanelIsRefusedAndAnIdleOneDropped()
        ' The "Idle" collection gives this test its own host, so panels of the shared host do not
        ' count toward the limit.
        Using host As HostProcess = New HostProcess().Started()
            Dim panels As New List(Of Panel)
            Try
                panels.Add(New Panel(host.Port, "Den:LoggedIn:2:1.0:1").Login())
                ' With the logged-in panel these make five connections, the limit.
                For i As Integer = 2 To 5
                    panels.Add(New Panel(host.Port, "Den:P" & i))
                Next
                ' The sixth, unnamed, sends no CONNECT and is closed by the server.
                panels.Add(New Panel(host.Port))
                Assert.True(panels(5).WaitClosed(10))
                Assert.NotNull(host.WaitFor("Max connections of 5 reached, client connection refused."))
                ' Those that have not logged in a minute after connecting are dropped.
                Assert.True(panels(1).WaitClosed(80))
                Assert.True(panels(4).WaitClosed(10))
                Assert.False(panels(0).Closed)
                Assert.Equal("Den:LoggedIn", Split(panels(0).Cmd("clients"), ETX)(0))
            Finally
                ' Panels are not in a Using block, so this disposes them even when an assertion
                ' fails.
                panels.ForEach(Sub(p) p.Dispose())
            End Try
        End Using
    End Sub
End Class

''' <summary>
''' Pushes that come with time, on a host of their own whose music plug-in raises generic events.
''' </summary>
<Collection("Clock")>
Public Class ClockTests
    <Fact>
    Public Sub TimeChangesReachWindowsPanelsEachMinute()
        ' The two panels differ only in the last field of their names, 1 against 4, which the
        ' assertions below show decides who gets the per-minute push.
        Using host As HostProcess = New HostProcess().Started(), win As Panel = New Panel(host.Port, "Den:Win:2:1.0:1").Login(), ppc As Panel = New Panel(host.Port, "Den:PPC:2:1.0:4").Login()
            ' Each log-in also tells every logged-in panel the time.
            Threading.Thread.Sleep(1000)
            Dim winBefore As Integer = win.Count("TIMECHANGE|"), ppcBefore As Integer = ppc.Count("TIMECHANGE|")
            Dim until As Date = Now.AddSeconds(65)
            Do While win.Count("TIMECHANGE|") = winBefore And Now < until
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal(winBefore + 1, win.Count("TIMECHANGE|"))
            ' The other panel gets no per-minute push in the same time.
            Assert.Equal(ppcBefore, ppc.Count("TIMECHANGE|"))
        End Using
    End Sub

    <Fact>
    Public Sub AMusicPluginThatRaisesGenericEventsIsHeardAtOnce()
        Using host As HostProcess = New HostProcess("settings.ini:RaisesGenericCallbacks=True").Started(), p As Panel = New Panel(host.Port, "Den:Notify:2:1.0:1").Login()
            Assert.StartsWith("1|2|", p.Cmd("musiccount"))
            Assert.Equal("", p.Cmd("playergetlist|1|1|current||0"))
            Assert.Equal("OK", p.Cmd("playerplay|1|1|10||||Rock"))
            ' One-second waits: with generic events the music changes must be pushed at once.
            Assert.NotNull(p.WaitFor("MUSICCHANGE|Stand-in Music|1|3", 1))
            Assert.NotNull(p.WaitFor("MUSICCHANGE|Stand-in Music|1|1", 1))
            Assert.Equal("OK", p.Cmd("playercommand|1|1|3"))
            Assert.NotNull(p.WaitFor("MUSICCHANGE|Stand-in Music|1|2", 1))
            Assert.Equal("OK", p.Cmd("playerplaylist|1|1|1"))
            Assert.Equal("Dust", Split(p.Cmd("playerstatus|1|1"), "|")(3))
            Assert.StartsWith("Highway" & ENQ, p.Cmd("playergetlist|1|1|current||0"))
        End Using
    End Sub
End Class
