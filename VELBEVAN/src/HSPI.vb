Imports System.Text
Imports System.Web
Imports System.IO
Imports System.Threading
Imports System.Collections.Generic

<Serializable()> _
Public Class HSPI
    Inherits MarshalByRefObject
    Private AlreadyDisplayedError As Boolean

    Const CA_X10 As Short = 1
    Const CA_IR As Short = 2
    Const CA_IO As Short = 4
    Const CA_THERM As Short = 16
    Const CA_MUSIC As Short = 32

    Dim RAW_PAGE As Boolean
    Dim lPairs As Integer
    Dim tPair() As Pair

    Public link As String
    Public linktext As String
    Public page_title As String

    Public Function Capabilities() As Integer
        ' Only the I/O capability bit is reported.
        Return CA_IO
    End Function

    Public ReadOnly Property Name() As String
        Get
            Name = "HSTouch Server"
        End Get
    End Property

    Public Sub RegisterCallback(ByRef frm As Object)

        callback = frm
        hs = frm.GetHSIface
        ' When no interface is returned, callback stays set but HSCulture and InterfaceVersion are
        ' left unchanged.
        If hs Is Nothing Then
            MsgBox("Unable to access HS interface", MsgBoxStyle.Critical)
            Exit Sub
        End If
        HSCulture = New System.Globalization.CultureInfo(CInt(hs.LCID))
        InterfaceVersion = hs.InterfaceVersion
    End Sub

    Public Function InterfaceStatus() As Short
        Return ERR_NONE
    End Function

    Public Function AccessLevel() As Short
        Return 2
    End Function

    Public ReadOnly Property SupportsHS2() As Boolean
        Get
            Return True
        End Get
    End Property

    Private Function IsHomeTrollerFunc() As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Dim keyValue As String = "SYSTEM\CurrentControlSet\Control\WindowsEmbedded\RunTimeID"
        Dim deviceModel As String = ""
        ' A missing key leaves regKey Nothing. The resulting failure is caught, and the empty
        ' model gives False.
        Try
            regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyValue, False)
            deviceModel = regKey.GetValue("DeviceModel")
            regKey.Close()
        Catch e As Exception

        End Try
        ' Only these four DeviceModel values count as a match.
        If deviceModel = "{10000000-0000-0000-0000-000000000002}" Or deviceModel = "{10000000-0000-0000-0000-000000000003}" Or deviceModel = "{10000000-0000-0000-0000-000000000004}" Or deviceModel = "{10000000-0000-0000-0000-000000000005}" Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short, ByVal voice_command As String, ByVal host As String)
        Dim own_device As Boolean
        own_device = False

        ' A device that belongs to another interface is ignored.
        If Not dv Is Nothing Then
            If dv.interface.trim = "HSTouch Server" Then
                own_device = True
                WriteDebug("", "SetIOEx called for " & dv.location & " " & dv.location2 & " " & dv.name)
            Else
                Exit Sub
            End If
        End If

        ' Without a device, the call is handled only when housecode matches gBaseCode, ignoring
        ' case and blanks around housecode.
        If Not own_device Then
            '   we should handle this command only if it matches our house code
            If gBaseCode.ToUpper <> housecode.Trim.ToUpper Then Exit Sub
        End If

        ' The call is only logged; no command is carried out here.
        WriteDebug("", "SetIOEx for " & _
                housecode & devicecode & _
                ", Cmd=" & command.ToString & _
                ", Brt=" & brightness.ToString & _
                ", D1/D2=" & data1.ToString & "/" & data2.ToString & _
                ", Vcmd=" & voice_command & _
                ", Host=" & host)

    End Sub

    Public Sub HSEvent(ByVal parms() As Object)

        ' Exceptions stop here, so a failure in event handling is not passed back to the caller.
        Try
            HST_Server.HSEventReal(parms)
        Catch ex As Exception

        End Try

    End Sub

    Public Property Debug() As Boolean
        Get
            Debug = gDebug
        End Get
        Set(ByVal value As Boolean)
            gDebug = value
            Try
                ' Setting Debug also reloads DebugLevel from the INI file, and setting DebugLevel
                ' reloads Debug. The other value therefore reverts to what is stored. Val returns
                ' 0 for non-numeric text.
                iDebug = Val(Trim(hs.GetINISetting("Settings", "DebugLevel", "0", "velbeVan.INI")))
            Catch ex As Exception

            End Try

        End Set
    End Property

    Public Property DebugLevel() As Integer
        Get
            DebugLevel = iDebug
        End Get
        Set(ByVal value As Integer)
            ' Only 0 and 1 are accepted; other values are dropped without notice.
            If value < 0 Or value > 1 Then Exit Property

            iDebug = value
            Try
                ' The INI text is converted to Boolean. Text other than True or False throws and
                ' is ignored here.
                gDebug = Trim(hs.GetINISetting("Settings", "Debug", "False", "velbeVan.INI"))
            Catch ex As Exception

            End Try
        End Set
    End Property


    Public Function InitIO(ByRef port As Integer) As String
        ' This is called by HomeSeer when the plugin is loaded
        Dim state As String

        ' A second call after a successful start returns success without initialising again;
        ' ShutdownIO clears the flag.
        If gIOEnabled = True Then
            ' already enabled
            Return ""
        End If

        isHomeTroller = IsHomeTrollerFunc()

        AlreadyDisplayedError = False

        GetEXEPath()

        ' This is the same Boolean conversion as in DebugLevel, but without a Try, so a malformed
        ' Debug value throws out of InitIO.
        gDebug = Trim(hs.GetINISetting("Settings", "Debug", "False", "velbeVan.INI"))
        iDebug = Val(Trim(hs.GetINISetting("Settings", "DebugLevel", "0", "velbeVan.INI")))

        state = InitHW(port)
        ' InitHW signals success with an empty string. Any other text is returned to the caller,
        ' and the config link and callbacks are not registered; a later call tries again.
        If state = "" Then
            ' initialization okay
            InitCommon()

            gIOEnabled = True
        End If

        Return state

    End Function

    Private Sub InitCommon()
        link = "HSTouch_config"
        linktext = "HSTouch"
        page_title = "HSTouch Configuration"

        ' A failed config link registration is ignored without logging.
        Try
            Call hs.RegisterConfigLink(Me, "HSTouch Server")
        Catch ex As Exception

        End Try

        ' We want to be called back for various events
        Try
            ' Each registration has its own Try, so one failure does not stop the rest.
            Call hs.RegisterEventCB(EV_TYPE_STATUS_CHANGE, Me)
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Failed registration of STATUS CHANGE callback: " & ex.Message)
        End Try
        Try
            Call hs.RegisterEventCB(EV_TYPE_STRING_CHANGE, Me)
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Failed registration of STRING CHANGE callback: " & ex.Message)
        End Try
        Try
            Call hs.RegisterEventCB(EV_TYPE_CONFIG_CHANGE, Me)
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Failed registration of CONFIG CHANGE callback: " & ex.Message)
        End Try
        Try
            Call hs.RegisterEventCB(EV_TYPE_CALLER_ID, Me)
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Failed registration of CALLER-ID callback: " & ex.Message)
        End Try
        Try
            Call hs.RegisterEventCB(EV_TYPE_VALUE_CHANGE, Me)
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Failed registration of VALUE CHANGE callback: " & ex.Message)
        End Try

        Try
            Call hs.RegisterGenericEventCB("*", Me)
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Failed registration of GENERIC EVENT callback: " & ex.Message)
        End Try

    End Sub


    Public Sub ShutdownIO()
        ' This is called by HomeSeer when the plugin is unloaded, and should be your last entry point in this plugin.

        gShutDown = True

        ' gShutDown is already set when the server shuts down. Any failure is ignored so the
        ' enabled flag is still cleared.
        Try
            If Not HST_Server Is Nothing Then HST_Server.Shutdown()
        Catch ex As Exception

        End Try

        ' Clearing the flag lets a later InitIO run again.
        gIOEnabled = False

    End Sub

    Public ReadOnly Property SupportsConfigDevice2() As Boolean
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SupportsConditionUI() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function ConditionUI(ByRef cond_num As Short) As String
        ' cond_num is the number of the condition for which UI is requested
        ' By returning a blank string HomeSeer will handle it.

        Return ""

    End Function

    Public Function ConditionUIFormat(ByRef cond_str As String) As String
        ' The HomeSeer program will call this with condition strings it does not recognize

        Return "Invalid/Unknown condition string passed to ConditionUIFormat."
    End Function

    Public Function ConditionCheck(ByRef cond_str As String) As Boolean

        ' We need to parse cond_str and determine the conditional state of the driver.
        ' Return TRUE if we are met, or FALSE if not.

        Dim cmd As String

        If (cond_str Is Nothing) Then Return False

        If (InStr(cond_str, Chr(2)) = 0) Then
            ' This is not one of our condition strings, it was probably a group trigger
            Return False
        End If

        ' Field 1 is the command. Only the exact values below yield True; any other command
        ' returns False.
        Dim parseVals() As String = Split(cond_str, Chr(2))

        cmd = parseVals(1)

        Select Case cmd
            Case "Acme Zone Condition"
                If parseVals(2) = "Kitchen" And parseVals(3) = "Open" Then
                    Return True
                Else
                    Return False
                End If
            Case "Acme Panel Status"
                If parseVals(2) = "Is Armed" Then
                    Return True
                Else
                    Return False
                End If
        End Select

        Return False

    End Function

    Public ReadOnly Property SupportsTriggerUI() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function TriggerUI(ByRef trig_str As String) As String
        ' This is only required if you support triggers
        Return ""
    End Function

    Public Function TriggerUIFormat(ByRef trig As String) As String
        ' This is only required if you support triggers
        Return ""
    End Function

    Public Function ValidateTriggerUI(ByRef trigstr As String) As String
        Return ""
    End Function

    Private Sub DeviceTrigger(ByRef zone As String, ByRef action As String)
    End Sub

    Public ReadOnly Property SupportsActionUI() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Function ActionUI(ByRef action_str As String) As String
        Dim trigger_rev As String = "0"
        Dim pa() As String
        Dim acount As Short
        Dim sb As New StringBuilder

        ' Without a Chr(2) separator, acount stays -1 and only the action chooser is built.
        If action_str.Contains(Chr(2)) Then
            pa = Split(action_str, Chr(2))
            acount = UBound(pa)
        Else
            pa = Nothing
            acount = -1
        End If

        sb.Append("HSTouch Actions")
        sb.Append(vbTab & 1 & vbTab & trigger_rev & "\N=True\O=True" & vbTab)

        sb.Append("Action:")                                                                    ' Tells which action to take
        sb.Append(vbTab & "Select an Action...")
        sb.Append(vbTab & "Send Message to Client(s)")
        sb.Append(vbTab & "Display a Screen by itself")
        sb.Append(vbTab & "Display a Screen on Top of Another Screen")
        sb.Append(vbTab & "Set URL property of an Element")
        sb.Append(vbTab & "Simulate a Press of an Element")
        sb.Append(vbTab & "Simulate a Release of an Element")

        ' Field 2 of the split string is the chosen action. The per-action entries below are keyed
        ' on its exact text, which must match the Select Case labels in ActionUIFormat,
        ' ValidateActionUI and TriggerAction.
        If (acount > 0) Then
            ' If we have more than one Action field present in our action line, then give the user the option of choosing precisely what client he wants to control.
            sb.Append(vbCr)
            sb.Append(vbTab)
            sb.Append(vbTab & 1 & vbTab & trigger_rev & "\N=True" & vbTab)
            sb.Append("Choose Client:")                            ' Tells which client for specific client actions.
            Dim clist As SortedList = HST_Server.ClientList(True)

            If clist.Count > 0 Then
                ' "Unknown" is when we haven't heard from the client yet.
                Dim deviceDescrip As String = ""
                sb.Append(vbTab & "All Clients")
                For x As Integer = 0 To (clist.Count - 1)
                    Try
                        ' If reading the entry fails, the placeholder has no colon and so takes
                        ' the raw fallback below.
                        deviceDescrip = clist.GetByIndex(x)
                    Catch ex As Exception
                        deviceDescrip = "Unkown"

                    End Try

                    Dim parseVals As String() = Nothing

                    ' Blank or missing entries add no choice.
                    If ((deviceDescrip IsNot Nothing) AndAlso (deviceDescrip.Trim <> "")) Then
                        parseVals = Split(deviceDescrip, ":")

                        If (parseVals IsNot Nothing) Then
                            Try
                                ' List entries "X:Y" are shown as "Y on X", and TriggerAction
                                ' rebuilds the destination from this text. Changing the " on "
                                ' wording breaks the split there. An entry with no colon makes
                                ' index 1 fail, so the raw entry is appended instead.
                                sb.Append(vbTab & parseVals(1) & " on " & parseVals(0))
                            Catch exx As Exception
                                sb.Append(vbTab & deviceDescrip)
                            End Try
                        End If
                    End If

                Next
                sb.Append(vbCr)
            Else
                sb.Append(vbTab & "(No Clients Connected)")
                sb.Append(vbCr)
            End If

            Select Case pa(2)
                Case "Send Message to Client(s)"
                    ' An entry that the user will be forced to modify.
                    sb.Append(vbTab)
                    sb.Append(vbTab & 2 & vbTab & trigger_rev & "\W=7" & vbTab)
                    sb.Append("Duration in the format 0:00 (minutes:seconds) (0 to display until it is cleared by the user)")
                    ' Read as d.h:mm:ss, this is 0 days, 0 hours, 0 minutes and 20 seconds.
                    sb.Append(vbTab & "0.0:00:20")                                      ' A reasonable default duration.
                    sb.Append(vbCr)

                    sb.Append(vbTab)
                    sb.Append(vbTab & 2 & vbTab & trigger_rev & "\M=3\E=3\W=70" & vbTab)
                    sb.Append("Message (HTML OK, HomeSeer Replacement Variables OK:")
                    sb.Append(vbTab)                                                    ' The field where the user will put the contents of their message.
                Case "Display a Screen by itself", "Display a Screen on Top of Another Screen"
                    ' An entry that the user will be forced to modify.
                    sb.Append(vbTab)
                    sb.Append(vbTab & 2 & vbTab & trigger_rev & "\W=30" & vbTab)
                    sb.Append("Screen Name:")                                           ' The field where the user will put the screen to display.
                    sb.Append(vbTab)

                Case "Set URL property of an Element"
                    ' An entry that the user will be forced to modify.
                    sb.Append(vbTab)
                    sb.Append(vbTab & 2 & vbTab & trigger_rev & "\W=30" & vbTab)
                    sb.Append("Element Name (Screen:Name):")                           ' The field where the user will put the screen that contains the element to be controlled.
                    sb.Append(vbTab)
                    sb.Append(vbCr)

                    sb.Append(vbTab)
                    sb.Append(vbTab & 2 & vbTab & trigger_rev & "\W=30" & vbTab)
                    sb.Append("New URL:")                                               ' URL Text
                    sb.Append(vbTab)
                Case "Simulate a Press of an Element", "Simulate a Release of an Element"
                    ' An entry that the user will be forced to modify.
                    sb.Append(vbTab)
                    sb.Append(vbTab & 2 & vbTab & trigger_rev & "\W=30" & vbTab)
                    sb.Append("Element Name (Screen:Name):")                           ' The field where the user will put the screen that contains the element to be controlled.
                    sb.Append(vbTab)
            End Select


        End If

        Return sb.ToString

    End Function

    Public Function ActionUIFormat(ByRef action As String) As String

        Dim sb As New StringBuilder

        If (action Is Nothing) Then Return "Bad action string passed to ActionUIFormat."

        If (InStr(action, Chr(2)) = 0) Then
            ' This is not our action (probably one of the unused delays)
            Return ""
        End If

        ' Cycle through the action to find the pieces

        Dim parseVals() As String = Split(action, Chr(2))

        ' Fewer than four fields means no client has been chosen yet. Fields past index 3 may
        ' still be absent; reads inside the Try blocks below then stop quietly.
        If UBound(parseVals) < 3 Then      ' Make sure, if they haven't chosen anything, we send them back to get the data filled in...
            Return "Incomplete - Please fill in all of the requested information."
        End If

        Select Case parseVals(2)
            Case "Simulate a Release of an Element"
                sb.Append("<b>Simulate a Release of an Element: </b>")
                Try
                    sb.Append("<br>Client: " & parseVals(3))
                    sb.Append("<br>Element: " & parseVals(4))
                Catch ex As Exception

                End Try

            Case "Simulate a Press of an Element"
                sb.Append("<b>Simulate a Press of an Element: </b>")
                Try
                    sb.Append("<br>Client: " & parseVals(3))
                    sb.Append("<br>Element: " & parseVals(4))
                Catch ex As Exception

                End Try

            Case "Display a Screen by itself"
                sb.Append("<b>Display a screen by itself </b>")
                Try
                    sb.Append("<br>Client: " & parseVals(3))
                    sb.Append("<br>Screen: " & parseVals(4))
                Catch ex As Exception

                End Try
            Case "Display a Screen on Top of Another Screen"
                sb.Append("<b>Display a screen on top of another screen: </b>")
                Try
                    sb.Append("<br>Client: " & parseVals(3))
                    sb.Append("<br>Screen: " & parseVals(4))
                Catch ex As Exception

                End Try
            Case "Set URL property of an Element"
                sb.Append("<b>Set the text property of an element: </b>")
                Try
                    sb.Append("<br>Client: " & parseVals(3))
                    sb.Append("<br>Element: " & parseVals(4))
                    sb.Append("<br>URL: " & parseVals(5))
                Catch ex As Exception

                End Try
            Case "Send Message to Client(s)"
                sb.Append("<b>Client: </b>")
                Try
                    sb.Append(parseVals(3))
                Catch ex As Exception

                End Try

                Dim dura As TimeSpan = Nothing

                Try
                    ' Zero parts are left out and the rest are joined with ", ". For example,
                    ' "1.02:00:30" reads "1 days, 2 hrs, 30 secs", while "0.0:00:00" reads "until
                    ' it is cleared by the user".
                    If TimeSpan.TryParse(parseVals(4), dura) = False Then
                        ' Bad format for duration
                        sb.Append(" <b>for (invalid duration) </b> " & parseVals(4) & "<br>")
                    Else
                        Dim d_str As String = ""
                        If (dura.Days > 0) Then d_str = d_str & dura.Days.ToString & " days"
                        If (dura.Hours > 0) Then
                            If (d_str.Trim = "") Then
                                d_str = d_str & dura.Hours.ToString & " hrs"
                            Else
                                d_str = d_str & ", " & dura.Hours.ToString & " hrs"
                            End If
                        End If
                        If (dura.Minutes > 0) Then
                            If (d_str.Trim = "") Then
                                d_str = d_str & dura.Minutes.ToString & " mins"
                            Else
                                d_str = d_str & ", " & dura.Minutes.ToString & " mins"
                            End If
                        End If
                        If (dura.Seconds > 0) Then
                            If (d_str.Trim = "") Then
                                d_str = d_str & dura.Seconds.ToString & " secs"
                            Else
                                d_str = d_str & ", " & dura.Seconds.ToString & " secs"
                            End If
                        End If

                        If (d_str.Trim = "") Then
                            sb.Append(" <b>until it is cleared by the user.</b><br>")
                        Else
                            sb.Append(" <b>for</b> " & d_str & "<br>")
                        End If
                    End If
                Catch ex As Exception
                    ' No duration field yet
                    sb.Append(" <b>for (invalid duration) </b><br>")
                End Try
                Try
                    sb.Append("<b>Message: </b>" & parseVals(5))
                Catch ex As Exception

                End Try

        End Select

        Return sb.ToString

    End Function

    ''' <summary>
    ''' An empty result accepts the action; any other text is shown as the reason it was rejected.
    ''' </summary>
    Public Function ValidateActionUI(ByRef actionstr As String) As String
        ' Any exception, including a missing field index, leaves the result empty and so accepts
        ' the action.
        Try
            If (actionstr Is Nothing) Then Return ""
            If actionstr.Trim = "" Then Return ""
            If (InStr(actionstr, Chr(2)) = 0) Then Return ""    ' This is not one of our action strings

            Dim parseVals() As String = Split(actionstr, Chr(2))

            ' An incomplete string is accepted here. ActionUIFormat reports it as incomplete and
            ' TriggerAction ignores it.
            If UBound(parseVals) < 3 Then     ' Make sure, if they haven't chosen something, they get sent back.
                Return ""
            End If

            Select Case parseVals(2)
                Case "Send Message to Client(s)"
                    ' Let's check the duration
                    Dim dura As TimeSpan = Nothing

                    ' TriggerAction parses the same duration text again, so the two checks must
                    ' accept the same forms.
                    If TimeSpan.TryParse(parseVals(4), dura) = False Then
                        ' Bad format for duration
                        Return "The duration does not appear to be in D.H:MM:SS format."
                    End If
                    If parseVals(5).Trim = "" Then
                        Return "There was no message provided."
                    End If

                    ' Grab the message
                    Dim msg As String = parseVals(5)
                    ' And format it
                    Try
                        msg = callback.ReplaceVariables(msg)
                    Catch ex As Exception
                        msg = parseVals(5)
                    End Try

            End Select

        Catch ex As Exception

        End Try
        Return ""
    End Function


    ''' <summary>
    ''' After splitting on Chr(2), index 2 is the action name and index 3 the client choice. Index 4
    ''' is the element, screen or duration, and index 5 the URL or message.
    ''' </summary>
    Public Sub TriggerAction(ByRef actionstr As String)

        Dim all_clients As Boolean = False

        If (actionstr Is Nothing) Then Exit Sub
        If (actionstr.Trim = "") Then Exit Sub

        If (InStr(actionstr, Chr(2)) = 0) Then Exit Sub    ' This is not one of our action strings

        Dim parseVals() As String = Split(actionstr, Chr(2))

        ' Fewer than four fields means no client was chosen, so nothing is sent.
        If UBound(parseVals) < 3 Then Exit Sub     ' Make sure, if they haven't chosen anything, they get sent back.

        Select Case parseVals(2)
            Case "Simulate a Release of an Element"
                Dim dest As String = ""

                ' The client field holds the text shown in the chooser, "Y on X" for a list entry
                ' "X:Y". Turning it round at " on " gives "X:Y", the panel's Name that ClientAction
                ' compares with. "All clients" in any letter case leaves dest empty.
                If parseVals(3).ToLower <> "all clients" Then
                    dest = parseVals(3)
                    ' We know that it is in the form of "(device name) on (Client Name)".  I need to put it into "(Client Name):(Device Name)"
                    If dest.ToLower.Contains(" on ") Then
                        dest = System.Text.RegularExpressions.Regex.Replace(dest, "^(.*?) on (.*)$", "$2:$1").Trim
                    Else
                        WriteDebug("HSTouch Server Error", "A broadcast designated to a specific client has an apparently invalid client name: " & parseVals(3))
                        Exit Sub
                    End If
                End If

                HST_Server.ClientAction(HSTServer.Actions.Control_DeActivate, dest, parseVals(4), "")
            Case "Simulate a Press of an Element"
                Dim dest As String = ""

                If parseVals(3).ToLower <> "all clients" Then
                    dest = parseVals(3)
                    ' We know that it is in the form of "(device name) on (Client Name)".  I need to put it into "(Client Name):(Device Name)"
                    If dest.ToLower.Contains(" on ") Then
                        dest = System.Text.RegularExpressions.Regex.Replace(dest, "^(.*?) on (.*)$", "$2:$1").Trim
                    Else
                        WriteDebug("HSTouch Server Error", "A broadcast designated to a specific client has an apparently invalid client name: " & parseVals(3))
                        Exit Sub
                    End If
                End If

                HST_Server.ClientAction(HSTServer.Actions.Control_Activate, dest, parseVals(4), "")
            Case "Set URL property of an Element"
                Dim dest As String = ""

                If parseVals(3).ToLower <> "all clients" Then
                    dest = parseVals(3)
                    ' We know that it is in the form of "(device name) on (Client Name)".  I need to put it into "(Client Name):(Device Name)"
                    If dest.ToLower.Contains(" on ") Then
                        dest = System.Text.RegularExpressions.Regex.Replace(dest, "^(.*?) on (.*)$", "$2:$1").Trim
                    Else
                        WriteDebug("HSTouch Server Error", "A broadcast designated to a specific client has an apparently invalid client name: " & parseVals(3))
                        Exit Sub
                    End If
                End If

                HST_Server.ClientAction(HSTServer.Actions.Control_Set_URL_Norm, dest, parseVals(4), parseVals(5))
            Case "Display a Screen by itself"
                Dim dest As String = ""

                If parseVals(3).ToLower <> "all clients" Then       ' Note that "all clients" has no meaning in this context.  Individual client's screens are unique to each client.
                    dest = parseVals(3)
                    ' We know that it is in the form of "(device name) on (Client Name)".  I need to put it into "(Client Name):(Device Name)"
                    If dest.ToLower.Contains(" on ") Then
                        dest = Replace(dest, " on ", ":", , , CompareMethod.Binary).Trim
                        ' However, I need to reverse that order, as (Device Name):(Client Name)
                        Try
                            ' Swapping turns "Y:X" back into "X:Y", the order the client list
                            ' itself uses. If there is no colon, pa(1) fails and the Try leaves
                            ' dest as it was.
                            Dim pa() As String = dest.Split(":"c)
                            dest = pa(1) & ":" & pa(0)
                        Catch ex As Exception

                        End Try
                    Else
                        WriteDebug("HSTouch Server Error", "A broadcast designated to a specific client has an apparently invalid client name: " & parseVals(3))
                        Exit Sub
                    End If
                End If

                HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Only, dest, parseVals(4), "")
            Case "Display a Screen on Top of Another Screen"
                Dim dest As String = ""

                If parseVals(3).ToLower <> "all clients" Then       ' Note that "all clients" has no meaning in this context.  Individual client's screens are unique to each client.
                    dest = parseVals(3)
                    ' We know that it is in the form of "(device name) on (Client Name)".  I need to put it into "(Client Name):(Device Name)"
                    If dest.ToLower.Contains(" on ") Then
                        dest = System.Text.RegularExpressions.Regex.Replace(dest, "^(.*?) on (.*)$", "$2:$1").Trim
                    Else
                        WriteDebug("HSTouch Server Error", "A broadcast designated to a specific client has an apparently invalid client name: " & parseVals(3))
                        Exit Sub
                    End If
                End If

                HST_Server.ClientAction(HSTServer.Actions.Screen_Show_Also, dest, parseVals(4), "")
            Case "Send Message to Client(s)"
                ' all_clients selects an empty client argument, which is what Broadcast receives when
                ' all clients are chosen.
                If parseVals(3) = "All Clients" Then        ' Trick to get the client to broadcast to all.
                    all_clients = True
                Else
                    all_clients = False

                    If parseVals(3).ToLower.Contains(" on ") Then
                        parseVals(3) = Replace(parseVals(3), " on ", ":", , , CompareMethod.Binary).Trim
                        ' However, I need to reverse that order, as (Device Name):(Client Name)
                        Dim pa() As String = Split(parseVals(3), ":")
                        parseVals(3) = pa(1) & ":" & pa(0)
                    Else
                        WriteDebug("HSTouch Server Error", "A broadcast designated to a specific client has an apparently invalid client name: " & parseVals(3))
                        Exit Sub
                    End If
                End If

                Dim dura As TimeSpan = Nothing

                ' Both checks run before sending, so a bad duration or an empty message is logged
                ' rather than broadcast.
                If TimeSpan.TryParse(parseVals(4), dura) = False Then
                    ' Bad format for duration
                    WriteDebug("HSTouch Server Error", "Invalid duration specified, must be in d.hh:mm:ss format: " & parseVals(4))
                    Exit Sub
                End If
                If parseVals(5).Trim = "" Then
                    ' Bad format for message
                    WriteDebug("HSTouch Server Error", "No message provided to be broadcast.")
                    Exit Sub
                End If

                Try
                    ' Grab the message
                    Dim msg As String = parseVals(5)
                    ' And format it
                    Try
                        ' If variable replacement fails, the message is sent as typed.
                        msg = callback.ReplaceVariables(msg)
                    Catch ex As Exception

                    End Try

                    If all_clients = True Then
                        ' The duration is passed on as the original text, not as the parsed
                        ' TimeSpan.
                        HST_Server.Broadcast(msg, parseVals(4), "")
                    Else
                        HST_Server.Broadcast(msg, parseVals(4), parseVals(3))
                    End If
                Catch ex As Exception
                    WriteDebug("HSTouch Server Error", "Sending broadcast message: " & ex.Message)
                End Try

        End Select


    End Sub

    Public ReadOnly Property SupportsExtendedButtons() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub ButtonPress(ByRef button_name As String)
        'the simple button press

        Select Case button_name

            Case "Arm"

            Case "Disarm"

        End Select

    End Sub

    Public Sub ButtonPressEx(ByRef button_name As String, ByRef dv As Object)
        'the extended button press
    End Sub


    Public Function GenPage(Optional ByRef lnk As String = "") As String
        Dim stb As New StringBuilder

        ' Any failing step is skipped and the page is still returned.
        On Error Resume Next

        stb.Append("<hr noshade>")
        stb.Append("<br><b>HSTouch Server Configuration</b><br><br>")

        stb.Append(HTML_StartForm())

        stb.Append(FormCheckBox("Detailed Logging", "detailed_logging", "1", gDebug))
        stb.Append("<br>")

        ' iDebug is 0 or 1, so a nonzero value shows the box ticked.
        stb.Append(FormCheckBox("Log to file ""Logs\HSTouch_Server.log""", "log_to_file", "1", CType(iDebug, Boolean)))
        stb.Append("<br>")

        stb.Append("<br>")

        ' An unset key shows an empty box.
        Dim api_key As String = hs.GetINISetting("Settings", "weatherapikey", "", "velbeVan.INI")
        stb.Append(FormTextBox("Weather API Key (Default projects use www.worldweatheronline.com):", "apikey", api_key, 30))
        stb.Append("<br>")
        stb.Append("<br>")

        stb.Append(FormButton("Submit", "Save"))
        stb.Append(AddHidden("ref_page", "HSTouch_config"))
        stb.Append("</form>" & vbCrLf)

        Return stb.ToString
    End Function

    Public Function PagePut(ByRef data As String) As String

        Dim i As Short

        ' lPairs and tPair are read below as filled by this call.
        HTMLPublic.GetFormData(data, lPairs, tPair)

        ' Unticked boxes are not posted, so both flags are cleared first and only a posted "1"
        ' sets them again.
        gDebug = False
        iDebug = 0

        For i = 0 To lPairs - 1
            Select Case tPair(i).Name
                ' The key is saved only when its field is posted; unknown field names are ignored.
                Case "apikey"
                    hs.saveinisetting("Settings", "weatherapikey", tPair(i).Value, "velbeVan.ini")
                Case "detailed_logging"
                    Select Case tPair(i).Value
                        Case "1"
                            gDebug = True
                    End Select
                Case "log_to_file"
                    Select Case tPair(i).Value
                        Case "1"
                            iDebug = 1
                    End Select
            End Select
        Next

        ' Both logging settings are written on every save, even when unchanged.
        hs.saveinisetting("Settings", "Debug", gDebug.ToString, "velbeVan.ini")
        hs.saveinisetting("Settings", "DebugLevel", iDebug.ToString, "velbeVan.ini")

        Return ""

    End Function

    Public Sub BroadcastMessage(ByVal msg As String, ByVal duration As String, ByVal client As String)
        HST_Server.Broadcast(msg, duration, client)
    End Sub

    Public Sub ClientAction(ByVal action_type As Integer, ByVal destination As String, ByVal parm1 As String, ByVal parm2 As String)
        ' CType to an enum does not check the range, so any integer is passed on.
        HST_Server.ClientAction(CType(action_type, HSTServer.Actions), destination, parm1, parm2)
    End Sub

    Public Sub ThermostatChanged()
        Try
            ' Turning the timer off first makes each call start the interval again; any failure is
            ' ignored.
            ThermostatUpdateTimer.Enabled = False
            ThermostatUpdateTimer.Interval = 1          ' Give it just enough time to let off the current thread of control.
            ThermostatUpdateTimer.Enabled = True
        Catch ex As Exception

        End Try
    End Sub

    Public Sub RestartClient(ByVal destination As String)
        HST_Server.RestartClientFromAPI(destination)
    End Sub

    Public Function ClientList() As SortedList
        Return HST_Server.ClientList(True)
    End Function

    Public Sub Speak(ByVal txt As String, ByVal destination As String)
        HST_Server.Speak(txt, destination)
    End Sub

End Class
