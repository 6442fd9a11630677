Imports Xunit

''' <summary>
''' The host's devices and events as panels see and control them, and host events pushed to panels.
''' </summary>
<Collection("Host")>
Public Class DeviceTests
    ''' <summary>
    ''' The one host process of the "Host" collection, so device values set here carry over into the
    ''' other tests that share it.
    ''' </summary>
    Private ReadOnly Host As SharedHost

    ''' <summary>
    ''' xUnit supplies the collection fixture here; tests in one collection run one after another,
    ''' so their changes to the host never overlap.
    ''' </summary>
    Public Sub New(ByVal host As SharedHost)
        Me.Host = host
    End Sub

    <Fact>
    Public Sub DevicesAreListedReadAndSet()
        Using p As Panel = New Panel(Host.Port, "Den:Devices:2:1.0:1").Login()
            ' Device records are separated by ACK and their fields by ETX.
            Dim all() As String = Split(p.Cmd("getalldevices"), ACK)
            Assert.Equal(2, all.Length) ' the Z-Wave root device is left out
            Assert.Equal({"1", "Kitchen Dimmer", "Kitchen", "First Floor", "2", "A", "2", "True", "0"}, Split(all(1), ETX).Take(9))
            Assert.Equal("OK", p.Cmd("setdevicevalue|2|40"))
            Assert.Equal("40", p.Cmd("getdevicevalue|2"))
            ' With a limit of 10 the tenth part holds the rest unsplit, so the tenth and eleventh
            ' fields must be the new value and the type, each ended by ETX, with nothing after
            ' them.
            Assert.Equal("40" & ETX & "Dimmer" & ETX, Split(p.Cmd("getdeviceinfo|2"), ETX, 10)(9))
            ' This query names the device by house code and unit joined by a tab; at value 40 it
            ' reports status 4.
            Assert.Equal("4", p.Cmd("devicestatus" & vbTab & "A2"))
            ' Sent raw with id 30, outside the Cmd numbering, so its reply is never awaited; the
            ' next query then sees the Off.
            p.Send("COMMAND|30|execx10" & vbTab & "A2" & vbTab & "Off" & vbTab & "0" & vbTab & "0")
            Assert.Equal("3", p.Cmd("devicestatus" & vbTab & "A2"))
            Assert.Equal("0", p.Cmd("getdevicevalue|2"))
            Assert.Equal("", p.Cmd("getdeviceinfo|99"))
            Assert.Equal("SetDeviceValue was not provided with a complete set of parameters.", p.Cmd("setdevicevalue|2"))
            Assert.Equal("SetDeviceValue was passed an invalid device reference.", p.Cmd("setdevicevalue|99|5"))
        End Using
    End Sub

    <Fact>
    Public Sub DeviceControlsAreListedAndHandled()
        Using p As Panel = New Panel(Host.Port, "Den:Controls:2:1.0:1").Login()
            ' Resets device 1 through the host's console, since another test on the shared host
            ' leaves it at 100.
            Host.Run("setvalue 1|0")
            ' Controls are separated by ACK; each gives its label, a field, its value and the
            ' "ref:value" button data.
            Assert.Equal("Off" & ETX & "1" & ETX & "0" & ETX & "1:0" & ACK & "On" & ETX & "1" & ETX & "100" & ETX & "1:100", p.Cmd("getdevicecontrol|1"))
            Assert.Equal("NOTHING", p.Cmd("getdevicecontrol|99"))
            Assert.StartsWith("1" & ACK & "Off" & ETX, p.Cmd("getdevicecontrolall"))
            Assert.Equal("OK", p.Cmd("capihandlestatus|1|On|0"))
            Assert.Equal("On" & ETX & "/images/on.png", p.Cmd("getdevicecapistatus|1"))
            ' The button is named by a label and the "ref:value" data listed above.
            Assert.Equal("OK", p.Cmd("capihandlebutton|1|Off|1:0"))
            Assert.Equal("Off" & ETX & "/images/off.png", p.Cmd("getdevicecapistatus|1"))
            Assert.Equal("OK", p.Cmd("capihandleircommand|1|1"))
            Host.Run("setvalue 2|30")
            ' A status image that is not under html/ is replaced by the stock one.
            Assert.Equal("1" & ETX & "On" & ETX & "/images/on.png" & EOT & "2" & ETX & "Dim 30%" & ETX & "/images/HomeSeer/custom.gif" & EOT, p.Cmd("getdevicecapistatusall"))
            Assert.Equal("NOTHING", p.Cmd("getdevicecapistatus|99"))
            ' COMMAND_NOACK leaves out only the OK.
            Assert.Null(p.Cmd("capihandlestatus|1|Off|0", "COMMAND_NOACK", 2))
            ' The status change still took effect although no reply came.
            Assert.Equal("Off" & ETX & "/images/off.png", p.Cmd("getdevicecapistatus|1"))
            ' Failures are answered even under COMMAND_NOACK, with a numbered reason in
            ' parentheses.
            Assert.Equal("(5) CAPIHandleStatus failed with reason: Device 1 has no control Dim", p.Cmd("capihandlestatus|1|Dim|0", "COMMAND_NOACK"))
            Assert.Equal("(1) CAPIHandleStatus was not provided with a complete set of parameters.", p.Cmd("capihandlestatus|1|On"))
            Assert.Equal("(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id.", p.Cmd("capihandlestatus|x|On|0"))
            Assert.Equal("(4) CAPIHandleButton was passed an invalid button name.", p.Cmd("capihandlebutton|1| |1:0"))
            Assert.Equal("(5) CAPIHandleButton was passed invalid button data.", p.Cmd("capihandlebutton|1|On| "))
            Assert.Equal("(6) CAPIHandleButton failed with reason: No button On with data 1:0", p.Cmd("capihandlebutton|1|On|1:0"))
            Assert.Equal("(5) CAPIHandleIRCommand failed with reason: Device 1 has no command 5", p.Cmd("capihandleircommand|1|5"))
        End Using
    End Sub

    <Fact>
    Public Sub EventsAreListedAndTriggered()
        Using p As Panel = New Panel(Host.Port, "Den:Events:2:1.0:1").Login()
            ' Left up to the last ETX drops each record's final field, so only the fields before
            ' it are compared.
            Assert.Equal({"1" & ETX & "Good Night" & ETX & "Scenes" & ETX & "1" & ETX & "0" & ETX & "0", "1" & ETX & "Wake Up" & ETX & "Scenes" & ETX & "2" & ETX & "0" & ETX & "0"},
                         Split(p.Cmd("getallevents"), ACK).Select(Function(e) Left(e, InStrRev(e, ETX) - 1)))
            Assert.Equal("NOTHING", p.Cmd("geteventinfo|9"))
            ' Wake Up's stored action greets every panel.
            Assert.Equal("OK", p.Cmd("triggerevent|2"))
            Assert.NotNull(p.WaitFor("BROADCAST|Good morning, it is "))
            ' Field 6 of the event info must parse as a date other than the minimum, so triggering
            ' recorded a time; Date.Parse throws if it does not parse.
            Assert.NotEqual(Date.MinValue, Date.Parse(Split(p.Cmd("geteventinfo|2"), ETX)(6)))
            Assert.Equal("(3) TriggerEvent was passed an invalid event reference.", p.Cmd("triggerevent|x"))
            Assert.Equal("(4) TriggerEvent could not get the event referenced.", p.Cmd("triggerevent|9"))
        End Using
    End Sub

    <Fact>
    Public Sub HostEventsReachLoggedInPanelsOnce()
        ' The second panel connects but never logs in, to check that pushes skip it.
        Using p As Panel = New Panel(Host.Port, "Den:Changes:2:1.0:1").Login(), idle As New Panel(Host.Port, "Den:NotLoggedIn:2:1.0:1")
            Host.Run("setvalue 1|0")
            ' Going through 0 first makes setting 100 a real change, whatever value an earlier
            ' test left.
            Host.Run("setvalue 1|100")
            Assert.NotNull(p.WaitFor(Function(m) m = "DEVICECHANGE|1" & ETX & "On" & ETX & "/images/on.png"))
            ' The same record again, as a status event after the value event, is held back.
            Host.Run("hsevent 4|1")
            Host.Run("setstring 2|Movie mode")
            ' Waiting for this later push first gives any repeat of device 1's record time to
            ' arrive before counting.
            Assert.NotNull(p.WaitFor("DEVICECHANGE|2" & ETX & "Movie mode"))
            ' Count includes messages WaitFor has already taken, so one means no second push for
            ' the same record.
            Assert.Equal(1, p.Count("DEVICECHANGE|1" & ETX & "On"))
            Host.Run("setstring 2|")
            Host.Run("hsevent 256|Ann Lee|555-0100")
            Assert.NotNull(p.WaitFor(Function(m) m = "CALLERID|Ann Lee" & ETX & "555-0100"))
            Host.Run("hsevent 32|2|added")
            Assert.NotNull(p.WaitFor(Function(m) m = "CONFIGCHANGE|2" & ETX & "added"))
            ' Zero only if the idle panel got none of the three kinds of push.
            Assert.Equal(0, idle.Count("DEVICECHANGE") + idle.Count("CALLERID") + idle.Count("CONFIGCHANGE"))
        End Using
    End Sub
End Class
