' BravoBex stand-in: a plain stand-in for the home-automation host, which is not rebuilt here. It
' loads both plug-ins and the stand-in thermostat and music plug-ins, serves the calls they make on
' `hs` and `callback` over the small data files of its root folder, and takes the user's host-side
' actions as typed commands on its standard input. Its licence check always refuses: a plug-in
' whose AccessLevel is 2 is never handed out by Plugin or GetPluginsEx.
Imports System.IO

Module Program
    Sub Main(ByVal args() As String)
        Dim hs As New Host(Path.GetFullPath(If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "root"))))
        hs.Start()
        hs.CommandLoop()
    End Sub
End Module

Public Class Callback
    Private ReadOnly hs As Host

    Public Sub New(ByVal hs As Host)
        Me.hs = hs
    End Sub

    Public Function GetHSIface() As Object
        Return hs
    End Function

    Public Function ReplaceVariables(ByVal text As String) As String
        Return text.Replace("$date", Now.ToShortDateString).Replace("$time", Now.ToShortTimeString)
    End Function
End Class

Public Class Device
    Public Ref As Integer
    Public hc As String
    Public dc As String
    Public Name As String
    Public Location As String
    Public Location2 As String
    Public dev_type_string As String
    Public [Interface] As String
    Public can_dim As Boolean
    Public misc As Integer
    Friend Value As Integer
    Friend DeviceString As String = ""
    Friend Controls As New List(Of CAPIControl)
End Class

Public Class CAPIStatus
    Public Status As String
    Public ImageFile As String
End Class

''' <summary>
''' One of a device's values, as a button: ControlData is "ref:value".
''' </summary>
Public Class CAPIControl
    Public Label As String
    Public ControlType As Integer = 1
    Public ControlValue As Integer
    Public ControlData As String
    Friend ImageFile As String
End Class

Public Class HostEvent
    Public Name As String
    Public group As String
    Public evref As Integer
    Public misc As Integer
    Public misc2 As Integer
    Public last_trigger_time As Date
    Friend Actions As New List(Of String)
End Class

''' <summary>
''' What GetDeviceEnumerator and GetEventEnumerator hand out.
''' </summary>
Public Class Enumerator
    Private ReadOnly Items As IList
    Private Index As Integer

    Public Sub New(ByVal items As IList)
        Me.Items = items
    End Sub

    Public ReadOnly Property Finished As Boolean
        Get
            Return Index >= Items.Count
        End Get
    End Property

    Public Function GetNext() As Object
        Index += 1
        Return Items(Index - 1)
    End Function
End Class

Public Class Host
    Private ReadOnly AppPath As String
    Public AppStarting As Boolean = True
    Private ReadOnly Loaded As New List(Of Object)
    Private ReadOnly Pages As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly EventCallbacks As New List(Of KeyValuePair(Of Integer, Object))
    Private ReadOnly Devices As New List(Of Device)
    Private ReadOnly Events As New List(Of HostEvent)
    Private ReadOnly Users As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly IniLock As New Object
    Private Const EV_TYPE_STATUS_CHANGE As Integer = 4, EV_TYPE_STRING_CHANGE As Integer = 64, EV_TYPE_VALUE_CHANGE As Integer = 1024, EV_TYPE_GENERIC As Integer = 32768

    Public Sub New(ByVal root As String)
        AppPath = root.TrimEnd("/"c)
        Environment.CurrentDirectory = AppPath
        Directory.CreateDirectory(Path.Combine(AppPath, "Logs"))
        For Each f() As String In DataFile("devices.txt")
            Dim dv As New Device With {.Ref = f(0), .hc = Left(f(1), 1), .dc = Mid(f(1), 2), .Name = f(2), .Location = f(3), .Location2 = f(4), .dev_type_string = f(5), .Interface = f(6), .can_dim = CBool(f(7)), .misc = f(8), .Value = f(9)}
            For Each s As String In Split(f(10), ";")
                Dim c() As String = Split(s, "=")
                If UBound(c) = 2 Then dv.Controls.Add(New CAPIControl With {.ControlValue = c(0), .Label = c(1), .ImageFile = c(2), .ControlData = dv.Ref & ":" & c(0)})
            Next
            Devices.Add(dv)
        Next
        For Each f() As String In DataFile("events.txt")
            Dim ev As New HostEvent With {.evref = f(0), .Name = f(1), .group = f(2), .misc = f(3), .misc2 = f(4)}
            If f(5) <> "" Then ev.Actions.Add(f(5).Replace("|", ChrW(2)))
            Events.Add(ev)
        Next
        For Each f() As String In DataFile("users.txt")
            Users(f(0)) = f
        Next
    End Sub

    ''' <summary>
    ''' The tab-separated rows of a data file in the root folder; lines starting with # are comments.
    ''' </summary>
    Private Function DataFile(ByVal name As String) As IEnumerable(Of String())
        Return From l In File.ReadAllLines(Path.Combine(AppPath, name)) Where l.Trim <> "" AndAlso Not l.StartsWith("#") Select (l & StrDup(11, vbTab)).Split(vbTab)
    End Function

    Friend Sub Start()
        Dim cb As New Callback(Me)
        For Each pi As Object In New Object() {New VELBEVAN.HSPI, New VELBEVAN_ANDROID.HSPI, New ThermostatPlugin, New MusicPlugin}
            Loaded.Add(pi)
            pi.RegisterCallback(cb)
            Dim state As String = pi.InitIO(0)
            Console.WriteLine("InitIO " & pi.Name & ": " & If(state = "", "OK", state))
        Next
        AppStarting = False
        Console.WriteLine("BravoBex stand-in ready in " & AppPath)
    End Sub

    ' ---- host settings, INI files and the log -------------------------------------------------

    Public ReadOnly Property InterfaceVersion As Short
        Get
            Return GetINISetting("Settings", "InterfaceVersion", "3", "settings.ini")
        End Get
    End Property

    Public ReadOnly Property LCID As Integer
        Get
            Return GetINISetting("Settings", "LCID", "1033", "settings.ini")
        End Get
    End Property

    Public ReadOnly Property LANIP As String
        Get
            Return GetINISetting("Settings", "LANIP", "", "settings.ini")
        End Get
    End Property

    Public ReadOnly Property WANIP As String
        Get
            Return GetINISetting("Settings", "WANIP", "", "settings.ini")
        End Get
    End Property

    Public ReadOnly Property WebServerPort As Integer
        Get
            Return GetINISetting("Settings", "WebServerPort", "80", "settings.ini")
        End Get
    End Property

    Public Function GetAppPath() As String
        Return AppPath
    End Function

    Public Sub WriteLog(ByVal type As String, ByVal message As String)
        Console.WriteLine(Format(Now, "HH:mm:ss") & " " & type & ": " & message)
    End Sub

    ''' <summary>
    ''' An INI file of the Config folder; its name is matched in any letter case.
    ''' </summary>
    Private Function IniPath(ByVal file As String) As String
        Dim dir As String = Path.Combine(AppPath, "Config")
        Dim found As String = Directory.GetFiles(dir).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), file, StringComparison.OrdinalIgnoreCase))
        Return If(found, Path.Combine(dir, file))
    End Function

    Private Function IsKey(ByVal line As String, ByVal key As String) As Boolean
        Return line.Contains("=") AndAlso String.Equals(line.Split("="c)(0).Trim, key, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal def As String, ByVal file As String) As String
        SyncLock IniLock
            Dim p As String = IniPath(file), inSection As Boolean = False
            If Not IO.File.Exists(p) Then Return def
            For Each line As String In IO.File.ReadAllLines(p)
                If line.Trim.StartsWith("[") Then
                    inSection = String.Equals(line.Trim, "[" & section & "]", StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso IsKey(line, key) Then
                    Return line.Substring(line.IndexOf("="c) + 1).Trim
                End If
            Next
            Return def
        End SyncLock
    End Function

    Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal value As String, ByVal file As String)
        SyncLock IniLock
            Dim p As String = IniPath(file)
            Dim lines As New List(Of String)(If(IO.File.Exists(p), IO.File.ReadAllLines(p), New String() {}))
            Dim i As Integer = lines.FindIndex(Function(l) String.Equals(l.Trim, "[" & section & "]", StringComparison.OrdinalIgnoreCase))
            If i < 0 Then
                lines.Add("[" & section & "]")
                i = lines.Count - 1
            End If
            i += 1
            Do While i < lines.Count AndAlso Not lines(i).Trim.StartsWith("[") AndAlso Not IsKey(lines(i), key)
                i += 1
            Loop
            If i < lines.Count AndAlso IsKey(lines(i), key) Then lines.RemoveAt(i)
            lines.Insert(i, key & "=" & value)
            IO.File.WriteAllLines(p, lines)
        End SyncLock
    End Sub

    ' ---- plug-ins, pages and event callbacks --------------------------------------------------

    ''' <summary>
    ''' The licence check, which always refuses: a plug-in that asks for a licence (AccessLevel 2)
    ''' is never handed to another plug-in.
    ''' </summary>
    Private Function Licensed(ByVal pi As Object) As Boolean
        Return pi.AccessLevel <> 2
    End Function

    Public Function Plugin(ByVal name As String) As Object
        Return Loaded.FirstOrDefault(Function(pi) String.Equals(pi.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso Licensed(pi))
    End Function

    Public Function GetPluginsEx() As Collection
        Dim col As New Collection
        For Each pi As Object In Loaded.Where(AddressOf Licensed)
            col.Add(pi)
        Next
        Return col
    End Function

    Public Sub RegisterConfigLink(ByVal pi As Object, ByVal name As String)
        Pages(pi.link) = pi
    End Sub

    Public Sub RegisterEventCB(ByVal evtype As Integer, ByVal pi As Object)
        EventCallbacks.Add(New KeyValuePair(Of Integer, Object)(evtype, pi))
    End Sub

    Public Sub RegisterGenericEventCB(ByVal name As String, ByVal pi As Object)
        RegisterEventCB(EV_TYPE_GENERIC, pi)
    End Sub

    ''' <summary>
    ''' Hands an event to every plug-in registered for its type, parms(0).
    ''' </summary>
    Public Sub RaiseHSEvent(ByVal parms() As Object)
        For Each cb As KeyValuePair(Of Integer, Object) In EventCallbacks.Where(Function(c) c.Key = parms(0))
            cb.Value.HSEvent(parms)
        Next
    End Sub

    ' ---- devices ------------------------------------------------------------------------------

    Public Function GetDeviceEnumerator() As Object
        Return New Enumerator(Devices)
    End Function

    Public Function GetDeviceByRef(ByVal ref As Integer) As Object
        Return Devices.FirstOrDefault(Function(d) d.Ref = ref)
    End Function

    Private Function DeviceByCode(ByVal code As String) As Device
        Return Devices.FirstOrDefault(Function(d) String.Equals(d.hc & d.dc, code, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function DeviceValue(ByVal code As String) As Integer
        Dim dv As Device = DeviceByCode(code)
        Return If(dv Is Nothing, 0, dv.Value)
    End Function

    ''' <summary>
    ''' 2 (on) at the device's highest value, 3 (off) at 0, 4 (dimmed) between, 17 for no device.
    ''' </summary>
    Public Function DeviceStatus(ByVal code As String) As Integer
        Dim dv As Device = DeviceByCode(code)
        If dv Is Nothing Then Return 17
        If dv.Value = 0 Then Return 3
        Return If(dv.Controls.Count > 0 AndAlso dv.Value >= dv.Controls.Max(Function(c) c.ControlValue), 2, 4)
    End Function

    Public Sub ExecX10(ByVal code As String, ByVal command As String, ByVal dimlevel As Integer, ByVal data2 As Integer, ByVal wait As Boolean)
        Dim dv As Device = DeviceByCode(code)
        If dv Is Nothing Then Exit Sub
        Select Case command.ToLower
            Case "value set", "dim" : SetValue(dv, dimlevel)
            Case "on" : SetValue(dv, dv.Controls.Max(Function(c) c.ControlValue))
            Case "off" : SetValue(dv, 0)
        End Select
    End Sub

    Friend Sub SetValue(ByVal dv As Device, ByVal value As Integer)
        If dv.Value = value Then Exit Sub
        Dim old As Integer = dv.Value
        dv.Value = value
        RaiseHSEvent(New Object() {EV_TYPE_STATUS_CHANGE, dv.Ref})
        RaiseHSEvent(New Object() {EV_TYPE_VALUE_CHANGE, dv.Ref, value, old})
    End Sub

    Friend Sub SetString(ByVal dv As Device, ByVal text As String)
        dv.DeviceString = text
        RaiseHSEvent(New Object() {EV_TYPE_STRING_CHANGE, dv.Ref, text})
    End Sub

    ''' <summary>
    ''' The status follows the value: the device string when one is set, else the label and image of
    ''' the control with that value, else "Dim n%".
    ''' </summary>
    Public Function CAPIGetStatus(ByVal ref As Integer) As Object
        Dim dv As Device = GetDeviceByRef(ref)
        If dv Is Nothing Then Return Nothing
        Dim c As CAPIControl = dv.Controls.FirstOrDefault(Function(x) x.ControlValue = dv.Value)
        Dim st As New CAPIStatus With {.Status = "Dim " & dv.Value & "%", .ImageFile = "/images/dim.gif"}
        If c IsNot Nothing Then st = New CAPIStatus With {.Status = c.Label, .ImageFile = c.ImageFile}
        If dv.DeviceString <> "" Then st.Status = dv.DeviceString
        Return st
    End Function

    Public Function CAPIGetControl(ByVal ref As Integer) As Collection
        Dim dv As Device = GetDeviceByRef(ref)
        If dv Is Nothing Then Return Nothing
        Dim col As New Collection
        For Each c As CAPIControl In dv.Controls
            col.Add(c)
        Next
        Return col
    End Function

    ''' <summary>
    ''' Sets the device to the value of its control whose label is command. Success is "".
    ''' </summary>
    Public Function CAPIHandleStatus(ByVal ref As Integer, ByVal command As String, ByVal flag As Integer) As String
        Dim dv As Device = GetDeviceByRef(ref)
        If dv Is Nothing Then Return "No device " & ref
        Dim c As CAPIControl = dv.Controls.FirstOrDefault(Function(x) String.Equals(x.Label, command, StringComparison.OrdinalIgnoreCase))
        If c Is Nothing Then Return "Device " & ref & " has no control " & command
        SetValue(dv, c.ControlValue)
        Return ""
    End Function

    Public Function CAPIHandleButton(ByVal name As String, ByVal data As String) As String
        Dim d() As String = Split(data, ":")
        Dim dv As Device = GetDeviceByRef(Val(d(0)))
        Dim c As CAPIControl = If(dv Is Nothing, Nothing, dv.Controls.FirstOrDefault(Function(x) x.ControlData = data AndAlso x.Label = name))
        If c Is Nothing Then Return "No button " & name & " with data " & data
        SetValue(dv, c.ControlValue)
        Return ""
    End Function

    Public Function CAPIHandleIRCommand(ByVal ref As Integer, ByVal index As Integer) As String
        Dim dv As Device = GetDeviceByRef(ref)
        If dv Is Nothing Then Return "No device " & ref
        If index < 0 Or index >= dv.Controls.Count Then Return "Device " & ref & " has no command " & index
        SetValue(dv, dv.Controls(index).ControlValue)
        Return ""
    End Function

    ' ---- events, users and scripts ------------------------------------------------------------

    Public Function GetEventEnumerator() As Object
        Return New Enumerator(Events)
    End Function

    Public Function GetEventByRef(ByVal ref As Integer) As Object
        Return Events.FirstOrDefault(Function(e) e.evref = ref)
    End Function

    ''' <summary>
    ''' Runs the event: stamps its trigger time and hands each action string to the plug-in its
    ''' first field names. 1 when the event exists, else 0.
    ''' </summary>
    Public Function TriggerEvent(ByVal name As String) As Integer
        Dim ev As HostEvent = Events.FirstOrDefault(Function(e) String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase))
        If ev Is Nothing Then Return 0
        ev.last_trigger_time = Now
        For Each action As String In ev.Actions
            ActionPlugin(action).TriggerAction(action)
        Next
        Return 1
    End Function

    Public Function WebValidateUser(ByVal user As String, ByVal pass As String) As Boolean
        Return Users.ContainsKey(user) AndAlso Users(user)(1) = pass
    End Function

    ''' <summary>
    ''' The user's rights as the sum of the UserRight bits; -1 for an unknown user.
    ''' </summary>
    Public Function GetUserRights(ByVal user As String) As Integer
        Return If(Users.ContainsKey(user), CInt(Users(user)(2)), -1)
    End Function

    ''' <summary>
    ''' Runs function func of scripts/script with parms: a .js script under node. The answer is what
    ''' the function returns.
    ''' </summary>
    Public Function RunEx(ByVal script As String, ByVal func As String, ByVal parms As Object) As Object
        Dim file As String = Path.Combine(AppPath, "scripts", script)
        If Not script.ToLower.EndsWith(".js") Then Throw New NotSupportedException("Only .js scripts run here: " & script)
        Dim args As String = """" & file & """ """ & func & """"
        If TypeOf parms Is Array Then
            For Each a As Object In parms
                args &= " """ & a & """"
            Next
        ElseIf parms IsNot Nothing AndAlso parms.ToString <> "" Then
            args &= " """ & parms & """"
        End If
        Dim code As String = "const vm=require('vm'),c={};vm.runInNewContext(require('fs').readFileSync(process.argv[1],'utf8'),c);const r=c[process.argv[2]](...process.argv.slice(3));console.log(r===undefined?'':r)"
        Dim p As Process = Process.Start(New ProcessStartInfo("node", "-e """ & code & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim answer As String = p.StandardOutput.ReadToEnd.Trim
        Dim errors As String = p.StandardError.ReadToEnd
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception("Script " & script & " failed: " & errors)
        Return answer
    End Function

    ' ---- the user's typed commands ------------------------------------------------------------

    Private Function Server() As Object
        Return Loaded(0)
    End Function

    Private Function ActionPlugin(ByVal action As String) As Object
        Return Loaded.First(Function(pi) pi.Name = Split(action, ChrW(2))(0))
    End Function

    ''' <summary>
    ''' One command a line; the result is printed and then "[done command]". Fields are separated
    ''' by "|" (in an action string they stand for Chr(2)).
    ''' </summary>
    Friend Sub CommandLoop()
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then line = "quit"
            Dim cmd As String = Split(line, " ")(0).ToLower
            Dim arg As String = Mid(line, Len(cmd) + 2)
            Dim a() As String = Split(arg, "|")
            Dim action As String = arg.Replace("|", ChrW(2))
            Try
                Select Case cmd
                    Case "page" : Console.WriteLine(Pages(arg).GenPage(arg))
                    Case "post" : Console.WriteLine(Pages(Split(arg, " ")(0)).PagePut(Mid(arg, InStr(arg, " ") + 1)))
                    Case "actionui" : Console.WriteLine(ActionPlugin(action).ActionUI(action))
                    Case "validateaction" : Console.WriteLine(ActionPlugin(action).ValidateActionUI(action))
                    Case "formataction" : Console.WriteLine(ActionPlugin(action).ActionUIFormat(action))
                    Case "setaction"
                        ' setaction <event ref> <action string>: the event's action, unless ValidateActionUI refuses it.
                        action = Mid(action, InStr(action, " ") + 1)
                        Dim refusal As String = ActionPlugin(action).ValidateActionUI(action)
                        If refusal = "" Then CType(GetEventByRef(Val(arg)), HostEvent).Actions = New List(Of String) From {action}
                        Console.WriteLine(If(refusal = "", "stored", "refused: " & refusal))
                    Case "runevent" : Console.WriteLine(TriggerEvent(GetEventByRef(Val(arg)).Name))
                    Case "setvalue" : SetValue(GetDeviceByRef(Val(a(0))), a(1))
                    Case "setstring" : SetString(GetDeviceByRef(Val(a(0))), a(1))
                    Case "hsevent" : RaiseHSEvent(Array.ConvertAll(a, Function(x) CObj(x)))
                    Case "speak" : Server.Speak(a(0), If(UBound(a) > 0, a(1), ""))
                    Case "broadcast" : Server.BroadcastMessage(a(0), a(1), a(2))
                    Case "clientaction" : Server.ClientAction(a(0), a(1), a(2), a(3))
                    Case "restartclient" : Server.RestartClient(arg)
                    Case "clientlist"
                        For Each c As Object In Server.ClientList().Values
                            Console.WriteLine(c)
                        Next
                    Case "thermostatchanged" : Server.ThermostatChanged()
                    Case "quit"
                        For Each pi As Object In Loaded
                            pi.ShutdownIO()
                        Next
                        Console.WriteLine("[done quit]")
                        Environment.Exit(0)
                    Case Else : Console.WriteLine("Unknown command: " & cmd)
                End Select
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            End Try
            Console.WriteLine("[done " & cmd & "]")
        Loop
    End Sub
End Class
