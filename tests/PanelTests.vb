Imports Xunit

''' <summary>
''' Panels connecting, logging in and talking to each other through the started program.
''' </summary>
<Collection("Host")>
Public Class PanelTests
    Private ReadOnly Host As SharedHost

    Public Sub New(ByVal host As SharedHost)
        Me.Host = host
    End Sub

    <Fact>
    Public Sub PanelsAreNamedListedAndLeave()
        ' The first panel gives name, type, version and platform; the second only a name.
        Using a As New Panel(Host.Port, "Den:ListA:2:1.3:5"), b As New Panel(Host.Port, "Hall")
            a.Login()
            ' Clients are separated by CR and their fields by ETX.
            Dim clients() As String = Split(a.Cmd("clients"), vbCr)
            Assert.Contains("Den:ListA" & ETX & "127.0.0.1" & ETX & "2" & ETX & "1.3" & ETX & "5", clients)
            ' A panel that gave only a name is listed with type 0, an empty version and platform
            ' 0, even without logging in.
            Assert.Contains("Hall" & ETX & "127.0.0.1" & ETX & "0" & ETX & ETX & "0", clients)
            b.Send("DISCONNECT|2|bye")
            Assert.True(b.WaitClosed(10))
            Assert.NotNull(Host.WaitFor("Client Hall has DISCONNECTED."))
            Assert.DoesNotContain("Hall" & ETX & "127.0.0.1" & ETX & "0" & ETX & ETX & "0", Split(a.Cmd("clients"), vbCr))
        End Using
    End Sub

    <Fact>
    Public Sub LogInNeedsAValidUserWhoIsNoGuest()
        Using p As New Panel(Host.Port, "Den:Login:2:1.0:1"), droid As New Panel(Host.Port, "Car:Droid:2:1.0:7")
            Assert.Equal("Unauthorized", p.Cmd("getalldevices"))
            Assert.Equal("Bad user/pass", p.Cmd("authenticate|user::wrong"))
            Assert.Equal("Bad user/pass", p.Cmd("authenticate|user"))
            Assert.Equal("INVALID LEVEL", p.Cmd("authenticate|guest::guest"))
            Assert.Equal("Unauthorized", p.Cmd("getalldevices"))
            ' The Android add-on is loaded but never licensed by the host.
            Assert.Equal("Android plugin not enabled or expired", droid.Cmd("authenticate|user::pass"))
            ' A log-in answers "ok" plus its own id; this is the sixth Cmd, after ids 11 to 15.
            Assert.Equal("ok" & 16, p.Cmd("authenticate|admin::secret"))
            Assert.NotNull(p.WaitFor("TIMECHANGE|"))
            Assert.StartsWith("1" & ETX & "Porch Light", p.Cmd("getalldevices"))
        End Using
    End Sub

    ''' <summary>
    ''' AES with a 256-bit key, the SHA-256 hash of the shared key text, in the library's default
    ''' CBC mode with PKCS7 padding.
    ''' </summary>
    Private Shared Function Encrypt(ByVal text As String) As String
        Using alg As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            alg.Key = Security.Cryptography.SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes("YOUR_SHARED_KEY"))
            Dim plain() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
            ' A fresh random IV from Aes.Create is put before the ciphertext, so the same text
            ' encrypts differently each time and the IV travels with it.
            Return Convert.ToBase64String(alg.IV.Concat(alg.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray)
        End Using
    End Function

    <Fact>
    Public Sub EncryptedLogInIsDecryptedWithTheSharedKey()
        Using p As New Panel(Host.Port, "Den:Enc:2:1.0:1")
            Assert.Equal("Bad user/pass", p.Cmd("authenticateenc|" & Encrypt("user") & "::" & Encrypt("wrong")))
            ' Base64 that was not made by Encrypt is answered as a bad user/pass, not as an error.
            Assert.Equal("Bad user/pass", p.Cmd("authenticateenc|bm90IGFlcw==::bm90IGFlcw=="))
            Assert.Equal("INVALID LEVEL", p.Cmd("authenticateenc|" & Encrypt("guest") & "::" & Encrypt("guest")))
            ' Ids 11 to 13 went to the failed attempts, so this log-in is answered ok14.
            Assert.Equal("ok" & 14, p.Cmd("authenticateenc|" & Encrypt("user") & "::" & Encrypt("pass")))
            Assert.Equal("0", p.Cmd("getdevicevalue|1").Substring(0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub PanelsPassConfigsFilesMessagesAndRestarts()
        ' Only the sender logs in; the receiver only connects, yet still gets what is relayed to
        ' it.
        Using a As New Panel(Host.Port, "Den:Sender:2:1.0:1"), b As New Panel(Host.Port, "Hall:Receiver:2:1.0:1")
            a.Login()
            ' Replies are "ok" or "error" followed by the command's id, 12 being the first after
            ' the log-in.
            Assert.Equal("ok12", a.Cmd("loadconfig|Hall:Receiver|cfg"))
            Assert.NotNull(b.WaitFor(Function(m) m = "loadconfig|Hall:Receiver|cfg"))
            Assert.Equal("ok13", a.Cmd("sendfile|f.txt|Hall:Receiver|ZGF0YQ=="))
            Assert.NotNull(b.WaitFor(Function(m) m = "sendfile|f.txt|Hall:Receiver|ZGF0YQ=="))
            Assert.Equal("ok14", a.Cmd("message|Dinner|30|Hall:Receiver"))
            Assert.NotNull(b.WaitFor(Function(m) m = "BROADCAST|Dinner|30|"))
            Assert.Equal("ok15", a.Cmd("restartclient|Hall:Receiver"))
            Assert.NotNull(b.WaitFor(Function(m) m = "restartclient|Hall:Receiver"))
            Assert.Equal("error16", a.Cmd("loadconfig|Nobody|cfg"))
            Assert.Equal("error17", a.Cmd("message|Hi|30|Nobody"))
            Assert.Equal("error18", a.Cmd("restartclient|Nobody"))
            Assert.Equal("ok19", a.Cmd("message|Fire drill|0:01:00|BROADCAST"))
            Assert.NotNull(a.WaitFor(Function(m) m = "BROADCAST|Fire drill|0:01:00|"))
            Assert.NotNull(b.WaitFor(Function(m) m = "BROADCAST|Fire drill|0:01:00|"))
        End Using
    End Sub

    <Fact>
    Public Sub NullRetryVersionsDebugAndSettings()
        Using p As New Panel(Host.Port, "Den:Misc:2:1.0:1")
            p.Login()
            Dim value As String = p.Cmd("getdevicevalue|2")
            Assert.Equal("OK", p.Cmd("null"))
            ' A command that repeats the last OK id is only answered OK again, not carried out.
            p.Send("COMMAND|13|setdevicevalue|2|" & (Val(value) + 1))
            ' The first 13|OK was already taken by Cmd, so this waits for a second one.
            Assert.NotNull(p.WaitFor("13|OK"))
            Assert.Equal(value, p.Cmd("getdevicevalue|2"))
            ' Four dot-separated numbers, a pipe, then one token without spaces.
            Assert.Matches("^\d+\.\d+\.\d+\.\d+\|\S+$", p.Cmd("versions"))
            Assert.Equal("http://127.0.0.1:8080" & ACK & "http://127.0.0.1:8080", p.Cmd("gethswebsite"))
            Assert.Equal(Host.Port.ToString, p.Cmd("getinisetting|Settings|PortNumber|velbeVan.INI"))
            Assert.Equal("True", p.Cmd("getinisetting|Settings|GlobalTempScaleF|"))
            ' A file name that climbs out with ../ gives an empty reply and a logged complaint.
            Assert.Equal("", p.Cmd("getinisetting|Settings|PortNumber|../velbeVan.INI"))
            Assert.NotNull(Host.WaitFor("Invalid INI file name in OtherCommand_GetINISetting: ../velbeVan.INI"))
            Dim mark As Integer = Host.Mark
            ' Id 20, since the six Cmds after the null took ids 14 to 19; with host debugging on,
            ' each client command is printed on the host's output.
            Assert.Equal("ok20", p.Cmd("debughost|True"))
            p.Cmd("null")
            Assert.NotNull(Host.WaitFor("Client command: (Den:Misc) null", 5, mark))
            ' Id 22 follows the null at 21; turning the comm debugging off stops those lines.
            Assert.Equal("ok22", p.Cmd("debugcomm|False"))
            mark = Host.Mark
            p.Cmd("null")
            ' One second with nothing new after the mark shows the command is no longer printed.
            Assert.Null(Host.WaitFor("Client command: (Den:Misc) null", 1, mark))
        End Using
    End Sub

    <Fact>
    Public Sub AutoConfigBuildsTheMainPageAndTwoScreens()
        Using p As New Panel(Host.Port, "Den:Auto:2:1.0:1")
            ' The reply to autoconfig is an XML document; "de" and "dm" pick which screens follow
            ' Main.
            Dim config As XDocument = XDocument.Parse(p.Cmd("autoconfig|Neon Blue Small|de|320|240"))
            Dim xsi As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
            ' Screens are root children marked by xsi:type; reading .Value of a missing attribute
            ' throws, so every root child must carry one.
            Dim screens = Function(c As XDocument) c.Root.Elements.Where(Function(e) e.Attribute(xsi + "type").Value = "Screen").Select(Function(e) e.Element("Name").Value)
            Assert.Equal({"Main", "Devices", "Events"}, screens(config))
            Assert.Equal({"Main", "Devices", "Music"}, screens(XDocument.Parse(p.Cmd("autoconfig|Neon Blue Small|dm|640|480"))))
            Assert.Equal({"38", "160"}, config.Descendants("Left").Select(Function(e) e.Value))
            ' Skip(2) passes over the first two Height elements; exactly two more must follow,
            ' both 180.
            Assert.Equal({"180", "180"}, config.Descendants("Height").Skip(2).Select(Function(e) e.Value))
        End Using
    End Sub
End Class
