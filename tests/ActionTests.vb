Imports Xunit

''' <summary>
''' Event actions built with the host's event editor and run as events, and the script calls of the
''' server plug-in, reaching the chosen panels.
''' </summary>
<Collection("Host")>
Public Class ActionTests
    Private ReadOnly Host As SharedHost
    ''' <summary>
    ''' The plug-in name and action group, each ended by "|"; a test appends the action name and its
    ''' fields, also joined by "|", to make the action string the host's actionui, validateaction,
    ''' formataction and setaction commands take.
    ''' </summary>
    Private Const Server As String = "HSTouch Server|HSTouch Actions|"

    Public Sub New(ByVal host As SharedHost)
        Me.Host = host
    End Sub

    <Theory>
    <InlineData("Send Message to Client(s)", "0:00:30", "Hello", "BROADCAST|Hello|0:00:30")>
    <InlineData("Display a Screen by itself", "Lights", "", "CLIENTACTION|Screen_Show_Only|Lights|")>
    <InlineData("Display a Screen on Top of Another Screen", "Popup", "", "CLIENTACTION|Screen_Show_Also|Popup|")>
    <InlineData("Set URL property of an Element", "Main:Cam", "http://cam/1", "CLIENTACTION|Control_Set_URL_Norm|Main:Cam|http://cam/1")>
    <InlineData("Simulate a Press of an Element", "Main:Button", "", "CLIENTACTION|Control_Activate|Main:Button|")>
    <InlineData("Simulate a Release of an Element", "Main:Button", "", "CLIENTACTION|Control_DeActivate|Main:Button|")>
    Public Sub AnActionReachesTheChosenPanelOnly(ByVal action As String, ByVal field As String, ByVal field2 As String, ByVal expected As String)
        ' The chooser lists a panel registered as "Den:Target:2:1.0:1" as "Target on Den", and the
        ' action string must name it that way; the second panel only shows that the action goes
        ' nowhere else.
        Using target As New Panel(Host.Port, "Den:Target:2:1.0:1"), other As New Panel(Host.Port, "Den:Other:2:1.0:1")
            Dim ui As String = Host.Run("actionui " & Server & action)
            Assert.Contains("Choose Client:" & vbTab & "All Clients", ui)
            Assert.Contains(vbTab & "Target on Den", ui)
            Dim actionstr As String = Server & action & "|Target on Den|" & field & "|" & field2
            ' An empty answer from validateaction means the fields were accepted; a refusal would
            ' come back as text.
            Assert.Equal("", Host.Run("validateaction " & actionstr).Trim)
            Assert.Contains("Target on Den", Host.Run("formataction " & actionstr))
            ' The action is stored under event 1 and then run by "runevent 1", as an event from
            ' the editor would be.
            Assert.Contains("stored", Host.Run("setaction 1 " & actionstr))
            Assert.Contains("1", Host.Run("runevent 1"))
            Assert.NotNull(target.WaitFor(Function(m) m = expected))
            ' Null means no matching message reached the other panel within WaitFor's wait, so the
            ' action was sent only to the chosen client.
            Assert.Null(other.WaitFor(Function(m) m = expected, 1))
        End Using
    End Sub

    <Fact>
    Public Sub AllClientsReachesEveryPanelAndBadMessagesAreRefused()
        Using a As New Panel(Host.Port, "Den:AllA:2:1.0:1"), b As New Panel(Host.Port, "Kitchen")
            Dim ui As String = Host.Run("actionui " & Server & "Display a Screen by itself")
            Assert.Contains(vbTab & "Kitchen", ui)
            ' The second field is left empty (trailing "|") because a press needs only the element
            ' name.
            Host.Run("setaction 1 " & Server & "Simulate a Press of an Element|All Clients|Main:Bell|")
            Host.Run("runevent 1")
            Assert.NotNull(a.WaitFor(Function(m) m = "CLIENTACTION|Control_Activate|Main:Bell|"))
            Assert.NotNull(b.WaitFor(Function(m) m = "CLIENTACTION|Control_Activate|Main:Bell|"))
            Assert.Contains("refused: The duration does not appear to be in D.H:MM:SS format.", Host.Run("setaction 1 " & Server & "Send Message to Client(s)|All Clients|soon|Hi"))
            ' A message of a single space is refused as no message at all.
            Assert.Contains("refused: There was no message provided.", Host.Run("setaction 1 " & Server & "Send Message to Client(s)|All Clients|0:00:10| "))
        End Using
    End Sub

    <Fact>
    Public Sub ScriptCallsReachPanels()
        Using a As New Panel(Host.Port, "Den:ScriptA:2:1.0:1"), b As New Panel(Host.Port, "Den:ScriptB:2:1.0:1")
            Dim list As String = Host.Run("clientlist")
            Assert.Contains("Den:ScriptA", list)
            Assert.Contains("Den:ScriptB", list)
            Host.Run("broadcast Dinner|0:0:10|Den:ScriptA")
            Assert.NotNull(a.WaitFor(Function(m) m = "BROADCAST|Dinner|0:0:10"))
            ' The leading 3 picks the action; the expected message shows it becomes
            ' Control_Set_URL_Norm.
            Host.Run("clientaction 3|Den:ScriptB|Main:Cam|http://cam/2")
            Assert.NotNull(b.WaitFor(Function(m) m = "CLIENTACTION|Control_Set_URL_Norm|Main:Cam|http://cam/2"))
            Host.Run("restartclient Den:ScriptA")
            Assert.NotNull(a.WaitFor(Function(m) m = "RESTARTCLIENT|"))
            ' The client field is empty, yet ScriptB, which it does not name, still gets the
            ' broadcast.
            Host.Run("broadcast Lights out|0|")
            Assert.NotNull(b.WaitFor(Function(m) m = "BROADCAST|Lights out|0"))
            ' The sum is 0 only if ScriptB got neither the Dinner broadcast nor the restart, and
            ' ScriptA got no client action.
            Assert.Equal(0, b.Count("BROADCAST|Dinner") + b.Count("RESTARTCLIENT") + a.Count("CLIENTACTION"))
        End Using
    End Sub
End Class
