Imports System.Threading
Imports System.Net.Sockets
Imports System.Collections
Imports System.Collections.Generic

Partial Friend Class HSTServer

    ''' <summary>
    ''' Consumer loop for received commands. It waits for RcvCommandTrigger, then empties
    ''' RcvCommandQ one command at a time and routes each one by its cmd_type. gShutDown is checked
    ''' only after a wait returns and the queue has been drained, so shutdown is not noticed while
    ''' the wait is still blocking.
    ''' </summary>
    Protected Sub HandleRcvCommandQ()
        Try
            While Not gShutDown
                Dim c As Command_Data
                ' One signal can cover several queued commands, because the inner loop keeps
                ' dequeuing until Count reaches zero.
                RcvCommandTrigger.WaitOne()
                While RcvCommandQ.Count > 0
                    ' Each command has its own Try, so one bad command is logged and the drain
                    ' moves on to the next one instead of ending the loop.
                    Try

                        ' The queue holds untyped items. An item that is not a Command_Data throws
                        ' here and is caught by the per-command handler.
                        c = CType(RcvCommandQ.Dequeue(), Command_Data)
                        ' A command whose id matches the sender's Last_OK_Trans_ID is answered
                        ' with success again and is not run a second time. This keeps a resent
                        ' command from being executed twice.
                        If c.sender.Last_OK_Trans_ID = c.id Then
                            ReplySuccess(c)
                            WriteDebug("", "Client command retry")
                            ' Continue While applies to the innermost While, which is the drain
                            ' loop, so processing goes straight on to the next queued command.
                            Continue While
                        End If

                        ' The type is matched after Trim and ToUpper, so " connect" is treated as
                        ' CONNECT. A type matching none of the cases is dropped with no reply.
                        Select Case c.cmd_type.Trim.ToUpper
                            Case "CONNECT"
                                If c.parms Is Nothing Then
                                    c.parms = "" 'system.tcp shutdown sometimes causes null parms
                                End If
                                WriteDebug("", "CONNECT from client: " & c.parms.Trim)
                                Dim sParts() As String
                                ' A blank name is logged and skipped with no "ok" reply, so the
                                ' client is never acknowledged.
                                If c.parms.Trim = "" Then
                                    'we are going to change this to be required... no more backward compatibility
                                    WriteDebug("HSTouch Server Warning", "Client connect request without a client name.")
                                    Continue While
                                ElseIf c.parms.Trim.Contains(":") Then
                                    ' Contains(":") guarantees at least two parts, so sParts(1)
                                    ' always exists. For example, "A:B:1:2.0:3" sets Name to
                                    ' "A:B", Client_Type to 1, Client_Version to "2.0" and
                                    ' Client_Platform to 3.
                                    sParts = Split(c.parms.Trim, ":")
                                    ' HS Touch clients are setting up the client type here and are sending looong name structure
                                    ' use only two first parts for FW1
                                    c.sender.Name = sParts(0).Trim & ":" & sParts(1).Trim
                                    WriteDebug("HSTouch Server", "Client " & sParts(0).Trim & " (" & c.sender.RemoteIPAddress.ToString & "/" & c.sender.RemotePort.ToString & ") named " & sParts(1).Trim & " has CONNECTED.")
                                    ' UBound greater than 3 means at least five parts. With four
                                    ' parts, such as "A:B:1:2.0", only the name is set.
                                    If UBound(sParts) > 3 Then
                                        ' A non-numeric type or platform makes CInt throw. By then
                                        ' the name is already set, but the "ok" reply is skipped
                                        ' because the per-command handler catches the exception.
                                        c.sender.Client_Type = CInt(sParts(2).Trim)
                                        c.sender.Client_Version = sParts(3).Trim
                                        c.sender.Client_Platform = CInt(sParts(4).Trim)
                                    End If
                                Else
                                    c.sender.Name = c.parms.Trim
                                    WriteDebug("HSTouch Server", "Client " & c.parms.Trim() & " (" & c.sender.RemoteIPAddress.ToString & "/" & c.sender.RemotePort.ToString & ") has CONNECTED.")
                                End If


                                ' The acknowledgement is the command id followed by "|ok", ending
                                ' with Chr(2). Every successful connect also empties image_cache.
                                c.sender.SendData(c.id & "|ok" & Chr(2))
                                image_cache.Clear()


                            Case "COMMAND", "COMMAND_NOACK"
                                ' The first tab-separated field is the command name. GETIMAGE
                                ' requests are left out of the debug log; all other commands are
                                ' logged with the sender's name.
                                If Not Split(c.cmd, vbTab)(0).Trim.ToUpper = "GETIMAGE" Then
                                    WriteDebug("", "Client command: (" & c.sender.Name & ") " & c.cmd)
                                End If
                                c.sRet = ""
                                ' parts(0) is the command name and the later parts are its
                                ' arguments. Handlers read c.parts by index.
                                c.parts = Split(c.cmd, vbTab)
                                Select Case c.parts(0).ToLower.Trim
                                    ' The commands in this outer Select run whether or not the
                                    ' client is authenticated. This is what lets an
                                    ' unauthenticated client call authenticate or authenticateenc
                                    ' in the first place.
                                    Case "getinisetting"
                                        OtherCommand_GetINISetting(c)
                                    Case "autoconfig"
                                        OtherCommand_AutoConfig(c)
                                    Case "loadconfig"
                                        OtherCommand_LoadConfig(c)
                                    Case "sendfile"
                                        OtherCommand_SendFile(c)
                                    Case "message"
                                        ' Moved out from !IsAuthenticated to support login screen messages in future
                                        OtherCommand_SendMessage(c)
                                    Case "restartclient"
                                        OtherCommand_RestartClient(c)
                                    Case "clients"
                                        OtherCommand_Clients(c)
                                    Case "authenticate"
                                        OtherCommand_Authenticate(c)
                                    Case "authenticateenc"
                                        OtherCommand_AuthenticateENC(c)
                                    Case "debugcomm"
                                        OtherCommand_DebugComm(c)
                                    Case "debughost"
                                        OtherCommand_DebugHost(c)
                                    Case "null"
                                        OtherCommand_Null(c)
                                    Case "versions"
                                        OtherCommand_Versions(c)
                                    Case Else
                                        ' Any command not listed above needs IsAuthenticated.
                                        ' Otherwise the client gets "Unauthorized" and nothing is
                                        ' run.
                                        If c.sender.IsAuthenticated Then
                                            ' Before rewriting the remaining commands, let's have these first get caught from each sub (when everything goes to its own module)
                                            Select Case c.parts(0).ToLower.Trim()
                                                Case "rssdata" : OtherCommand_RSSData(c)
                                                Case "gethswebsite" : OtherCommand_GetHSWebSite(c)
                                                Case "thermostatcommand" : ThermCommand_ThermostatCommand(c)
                                                Case "getthermostatinfo" : ThermCommand_GetThermostatInfo(c)
                                                Case "getallthermostats" : ThermCommand_GetAllThermostats(c)
                                                Case "getalldevices" : DeviceCommand_GetAllDevices(c)
                                                Case "getdeviceinfo" : DeviceCommand_GetDeviceInfo(c)
                                                Case "getdevicevalue" : DeviceCommand_GetDeviceValue(c)
                                                Case "getdevicecapistatus" : DeviceCommand_GetDeviceCAPIStatus(c)
                                                Case "getdevicecapistatusall" : DeviceCommand_GetDeviceCAPIStatusAll(c)
                                                Case "getdevicecontrol" : DeviceCommand_GetDeviceControl(c)
                                                Case "getdevicecontrolall" : DeviceCommand_GetDeviceControlAll(c)
                                                Case "getimage" : OtherCommand_GetImage(c)
                                                Case "getfile" : OtherCommand_GetFile(c)
                                                Case "getallevents" : EventCommand_GetAllEvents(c)
                                                Case "geteventinfo" : EventCommand_GetEventInfo(c)
                                                Case "setdevicevalue" : DeviceCommand_SetDeviceValue(c)
                                                Case "capihandlestatus" : DeviceCommand_CAPIHandleStatus(c)
                                                Case "capihandlebutton" : DeviceCommand_CAPIHandleButton(c)
                                                Case "capihandleircommand" : DeviceCommand_CAPIHandleIRCommand(c)
                                                Case "runscript" : OtherCommand_RunScript(c)
                                                Case "getallscripts"
                                                    ' The scripts list goes back inline as the payload
                                                    ' after the id and "|", ending with Chr(2).
                                                    c.sender.SendData(c.id & "|" & GetScripts() & Chr(2))
                                                Case "triggerevent" : EventCommand_TriggerEvent(c)
                                                Case "execx10"
                                                    Try
                                                        ' This expects at least five tab-separated parts,
                                                        ' with parts 3 and 4 numeric. A missing part or
                                                        ' non-numeric text throws and is only logged. No
                                                        ' reply is sent in either case.
                                                        hs.ExecX10(c.parts(1), c.parts(2), CInt(c.parts(3)), CInt(c.parts(4)), False)
                                                    Catch ex As Exception
                                                        WriteDebug("HSTouch Server Warning", "Could not execute remote command ExecX10: " & ex.Message)
                                                    End Try
                                                Case "devicestatus"
                                                    Try
                                                        ' A failed status lookup, or a missing parts(1), is
                                                        ' logged only, so the client receives no reply.
                                                        c.sender.SendData(c.id & "|" & hs.DeviceStatus(c.parts(1)) & Chr(2))
                                                    Catch ex As Exception
                                                        WriteDebug("HSTouch Server Warning", "Could not execute remote command DeviceStatus: " & ex.Message)
                                                    End Try
                                                Case "musiccount" : MusicCommand_MusicCount(c)
                                                Case "musiczonecount" : MusicCommand_MusicZoneCount(c)
                                                Case "playerstatus" : MusicCommand_PlayerStatus(c)
                                                Case "playercommand" : MusicCommand_PlayerCommand(c)
                                                Case "playerplay" : MusicCommand_PlayerPlay(c)
                                                Case "playerplaylist" : MusicCommand_PlayerPlayList(c)
                                                Case "playergetlist"
                                                    Try
                                                        MusicCommand_PlayerGetList(c)
                                                    Catch ex As Exception
                                                        ' Of the music commands, only playergetlist is
                                                        ' wrapped here. Its failure sends "|Error" so the
                                                        ' client still gets an answer for that id.
                                                        c.sender.SendData(c.id & "|Error" & Chr(2))
                                                    End Try
120:
                                            End Select
                                        Else
                                            c.sender.SendData(c.id & "|Unauthorized" & Chr(2))
                                            WriteDebug("HSTouch Server ERROR", c.sender.Name & " command refused.  Client is not logged in.")
                                        End If
                                End Select
                            Case "DISCONNECT"
                                WriteDebug("", c.sender.Name & " Client Requested Disconnect.")
                                ' The sender is disconnected and nothing is sent back.
                                c.sender.Disconnect()
                        End Select
                    Catch ex As Exception
                        ' Erl reports the most recent numeric line label reached, not the source
                        ' position, so the logged number comes from labels such as the one above.
                        WriteDebug("HSTouch Server ERROR", "Exception in HandleRcvCommandQ line " & Erl().ToString & " : " & ex.Message)
                    End Try
                End While
            End While
        Catch ex As Exception
            ' Reaching this handler means an exception escaped outside the per-command Try. The
            ' method then returns, so no more queued commands are processed.
            WriteDebug("HSTouch Server ERROR", "Exception in HandleRcvCommandQ line " & Erl().ToString & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Under the ClientTable.SyncRoot lock, disconnects each client that is connected and not
    ''' ReadyToRemove.
    ''' </summary>
    Protected Sub DisconnectAllClients()
        Try
            Dim dc As DictionaryEntry
            Dim c As ClientConnection

            SyncLock (ClientTable.SyncRoot)
                For Each dc In ClientTable
                    If (Not dc.Value Is Nothing) Then
                        c = CType(dc.Value, ClientConnection)
                        If Not c Is Nothing And c.Connected And c.ReadyToRemove = False Then
                            Try
                                ' A failure while disconnecting one client is ignored, so the
                                ' remaining clients are still disconnected.
                                c.Disconnect()
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            WriteDebug("HSTouch Server", "Error in DisconnectAllClients:" & ex.Message)
        End Try
    End Sub

    ' Sends to everything that has windows or windowsCE clients. Used
    ' to notify clients that they should throw pop-up alert, play sound etc
    ' or with new 1.1 even update theirs own web interface
    ' should eventually be something like  a message bus...
    '  ... not now
    Friend Sub SendToWindowsWindowsCEClients(ByVal strMessage As String)
        ' The message is sent unchanged, so the caller must add any Chr(2) terminator. Only
        ' authenticated clients that are not ReadyToRemove and whose Client_Platform is Windows or
        ' CE5 receive it. Send failures are ignored.
        Dim de As DictionaryEntry
        Dim c As ClientConnection
        SyncLock (ClientTable.SyncRoot)
            For Each de In ClientTable
                c = CType(de.Value, ClientConnection)
                Try
                    If Not c Is Nothing AndAlso (c.IsAuthenticated And Not c.ReadyToRemove) Then
                        Try
                            If c.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Windows _
                                Or c.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 Then
                                c.SendData(strMessage)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Catch exSendToClients As Exception
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends the message unchanged, so the caller supplies the framing, to every authenticated
    ''' client that is not ReadyToRemove. Clients whose Client_Type is HST Designer are skipped.
    ''' Send failures are silently ignored.
    ''' </summary>
    Friend Sub SendToClients(ByVal strMessage As String)
        Dim de As DictionaryEntry
        Dim c As ClientConnection
        SyncLock (ClientTable.SyncRoot)
            For Each de In ClientTable
                c = CType(de.Value, ClientConnection)
                Try
                    If Not c Is Nothing AndAlso (Not c.ReadyToRemove And c.IsAuthenticated And Not (c.Client_Type = ClientConnection.Client_Types.Client_Type_HST_Designer)) Then
                        Try
                            c.SendData(strMessage)
                        Catch ex As Exception

                        End Try
                    End If
                Catch exSendToClients As Exception
                End Try
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Sends "CLIENTACTION|" followed by ActionNum.ToString, parm1 and parm2, joined by "|" and
    ''' ending with Chr(2). Unlike SendToClients, it does not check IsAuthenticated; it only skips
    ''' clients that are ReadyToRemove.
    ''' </summary>
    Friend Function ClientAction(ByVal ActionNum As Actions, ByVal strDestination As String, Optional ByVal parm1 As String = "", Optional ByVal parm2 As String = "") As Boolean
        If strDestination Is Nothing Then strDestination = ""
        WriteDebug("HSTouch Server", "ClientAction num:" & ActionNum.ToString & " Dest:" & strDestination & " parm1:" & parm1.ToString & "parm2:" & parm2.ToString)
        Dim de As DictionaryEntry
        Dim c As ClientConnection
        Dim failed As Boolean
        SyncLock (ClientTable.SyncRoot)
            For Each de In ClientTable
                c = CType(de.Value, ClientConnection)
                If Not c Is Nothing AndAlso Not c.ReadyToRemove Then
                    Try
                        ' A blank or Nothing destination means every eligible client. Otherwise
                        ' only clients whose name matches are sent the message.
                        If strDestination.Trim = "" Then
                            c.SendData("CLIENTACTION|" & ActionNum.ToString & "|" & parm1 & "|" & parm2 & Chr(2))
                        Else
                            ' The match ignores case and surrounding spaces. Because CONNECT
                            ' stores names as "first:second", the destination must include both
                            ' parts; for example, " a:b " matches a client named "A:B".
                            If strDestination.ToLower.Trim = c.Name.ToLower.Trim Then
                                c.SendData("CLIENTACTION|" & ActionNum.ToString & "|" & parm1 & "|" & parm2 & Chr(2))
                            End If
                        End If

                    Catch ex As Exception
                        WriteDebug("HSTouch Server Error", "Sending broadcast to " & strDestination & ", exception on " & c.Name & ", :" & ex.Message)
                        ' A send that throws marks the whole call as failed, but the loop carries
                        ' on to the other clients.
                        failed = True
                    End Try
                End If
            Next
        End SyncLock

        ' True only if no send threw. This includes the case where no client matched the
        ' destination at all.
        Return Not failed
    End Function

    ''' <summary>
    ''' Uses the same destination rules as ClientAction and sends "RESTARTCLIENT|" followed by
    ''' Chr(2). It returns False if any send threw.
    ''' </summary>
    Friend Function RestartClientFromAPI(ByVal strDestination As String) As Boolean
        If strDestination Is Nothing Then strDestination = ""
        Dim de As DictionaryEntry
        Dim c As ClientConnection
        Dim failed As Boolean
        SyncLock (ClientTable.SyncRoot)
            For Each de In ClientTable
                c = CType(de.Value, ClientConnection)
                If Not c Is Nothing AndAlso Not c.ReadyToRemove Then
                    Try
                        If strDestination.Trim = "" Then
                            c.SendData("RESTARTCLIENT|" & Chr(2))
                        Else
                            If strDestination.ToLower.Trim = c.Name.ToLower.Trim Then
                                c.SendData("RESTARTCLIENT|" & Chr(2))
                            End If
                        End If
                    Catch ex As Exception
                        WriteDebug("HSTouch Server Error", "Sending RestartClient command to " & strDestination & ", exception on " & c.Name & ", :" & ex.Message)
                        failed = True
                    End Try
                End If
            Next
        End SyncLock

        Return Not failed
    End Function

    Friend Function Broadcast(ByVal strMessage As String, ByVal strDuration As String, ByVal strDestination As String) As Boolean
        If strDestination Is Nothing Then strDestination = ""
        ' A Nothing or empty message, or a Nothing duration, returns False before anything is
        ' sent. A message of only spaces is still sent.
        If strMessage Is Nothing Then Return False
        If strMessage = "" Then Return False
        If strDuration Is Nothing Then Return False
        ' A blank duration becomes "0", so "  " is sent as "0".
        If strDuration.Trim = "" Then strDuration = "0"
        Dim de As DictionaryEntry
        Dim c As ClientConnection
        Dim failed As Boolean
        SyncLock (ClientTable.SyncRoot)
            For Each de In ClientTable
                c = CType(de.Value, ClientConnection)
                If Not c Is Nothing AndAlso Not c.ReadyToRemove Then
                    Try
                        If strDestination.Trim = "" Then
                            ' Each record is "BROADCAST|", the message, "|", the duration and then
                            ' Chr(2). Destination matching is the same as in ClientAction.
                            c.SendData("BROADCAST|" & strMessage & "|" & strDuration & Chr(2))
                        Else
                            If strDestination.ToLower.Trim = c.Name.ToLower.Trim Then
                                c.SendData("BROADCAST|" & strMessage & "|" & strDuration & Chr(2))
                            End If
                        End If
                    Catch ex As Exception
                        WriteDebug("HSTouch Server Error", "Sending broadcast to " & strDestination & ", exception on " & c.Name & ", :" & ex.Message)
                        failed = True
                    End Try
                End If
            Next
        End SyncLock

        ' False if any client's send threw. True otherwise, including when no client matched.
        Return Not failed
    End Function


End Class
