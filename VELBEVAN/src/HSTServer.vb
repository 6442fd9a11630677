' Runs a TCP server that accepts panel clients, caps how many may stay connected, and passes their
' commands and host events along. A listener thread accepts each socket and hands it through
' NewClientQueue, under LockObj, to a new thread per connection. That thread wraps the socket in a
' ClientConnection, adds it to ClientTable and then blocks in its reader until the link ends.
' Received lines are queued on RcvCommandQ and signalled by RcvCommandTrigger, while host events
' go through EventQueue to EventThread, which broadcasts them. ClientTable is shared by all these
' threads and is scanned and changed under its SyncRoot.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Threading

Partial Friend Class HSTServer
    Inherits Object

    ''' <summary>
    ''' Set to fire every 5 seconds in New; each tick drops clients that never authenticated.
    ''' </summary>
    Private WithEvents AuthTimer As New System.Timers.Timer
    ''' <summary>
    ''' A synchronized wrapper, so HSEventReal can enqueue from the host's threads while EventThread
    ''' dequeues; EventTrigger wakes that thread.
    ''' </summary>
    Protected EventQueue As Queue = Queue.Synchronized(New Queue)
    Protected EventThread As Thread
    Protected EventTrigger As New AutoResetEvent(False)
    ''' <summary>
    ''' ClientTable may hold this many entries unless ConnectionListener sets UnlimitedConnections.
    ''' </summary>
    Public Const MAX_CONNECTIONS As Integer = 5
    Protected UnlimitedConnections As Boolean = False

    Protected iPhoneEnabled As Boolean = False
    Protected AndroidEnabled As Boolean = False

    ''' <summary>
    ''' Held by the listener from accept until it has queued the socket, and by StartConnection
    ''' while it dequeues and registers it, so each new thread takes the socket meant for it.
    ''' </summary>
    Protected LockObj As Object = New Object

    Public ClientTable As Hashtable = New Hashtable

    Protected Listener As TcpListener

    Protected ListenerThread As Thread

    Protected NewClientQueue As Queue = Queue.Synchronized(New Queue)
    Protected HandleRcvCommandQThread As Thread
    Protected RcvCommandQ As Queue = Queue.Synchronized(New Queue)

    Protected RcvCommandTrigger As New AutoResetEvent(False)
    ''' <summary>
    ''' Manual-reset: cleared before a connection thread starts and set once that thread has
    ''' registered its client or failed, so the listener accepts the next socket only after that.
    ''' </summary>
    Protected ListenerTrigger As New ManualResetEvent(False)

    ''' <summary>
    ''' Used when the PortNumber setting cannot be read or comes back as zero.
    ''' </summary>
    Protected Const PORT_NUM As Integer = 10200

    Protected SpeakFormat As Integer = 18

    Dim fnum As Integer

    Private client_tag As Integer = 1

    Dim image_cache As SortedList = New SortedList

    ''' <summary>
    ''' The last DEVICECHANGE record sent, so HandleEvent can skip a repeat of the same change.
    ''' </summary>
    Dim LastDeviceChangeData As String = ""

    Private Sub AuthTimer_Elapsed( _
        ByVal sender As Object, _
        ByVal e As System.Timers.ElapsedEventArgs) _
    Handles AuthTimer.Elapsed
        CheckClientsAuthorized()
    End Sub

    ''' <summary>
    ''' Drops any entry that is neither authenticated nor marked ReadyToRemove and whose ConnectTime
    ''' is more than 60 seconds old. For example, a client connected at 12:00:00 shows a difference
    ''' of 60 at 12:01:00 and is kept, then shows 65 on the tick 5 seconds later and is removed.
    ''' Errors are swallowed so the timer keeps running.
    ''' </summary>
    Public Sub CheckClientsAuthorized()
        Try
            SyncLock (ClientTable.SyncRoot)
                Dim DE As DictionaryEntry
                Dim CC As ClientConnection
                Dim DueClients As New ArrayList
                For Each DE In ClientTable
                    CC = DE.Value
                    If Not (CC Is Nothing) Then
                        If Not CC.IsAuthenticated And Not (CC.ReadyToRemove) Then
                            If DateDiff(DateInterval.Second, CC.ConnectTime, Now) > 60 Then
                                CC.Disconnect()
                                DueClients.Add(CC.ConnectionKey)
                            End If
                        End If
                    End If
                Next DE
                ' Keys are collected first and removed after the scan, because changing a
                ' Hashtable while enumerating it throws.
                For Each DueKey As Object In DueClients
                    ClientTable.Remove(DueKey)
                Next
            End SyncLock 'ClientTable
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts the listener, command and event threads and the timers; only EventThread is marked as
    ''' a background thread.
    ''' </summary>
    Friend Sub New()
        ' The INI value is passed "18" as its default, and Option Strict Off lets the string
        ' convert to Integer here.
        SpeakFormat = hs.GetINISetting("Settings", "SpeakFormat", "18", "velbeVan.INI")
        Thread.CurrentThread.CurrentCulture = HSCulture

        ListenerThread = New Thread(New ThreadStart(AddressOf ConnectionListener))
        ListenerThread.Name = "Connection Listener Thread"
        ListenerThread.CurrentCulture = HSCulture
        ListenerThread.Start()

        HandleRcvCommandQThread = New Thread(New ThreadStart(AddressOf HandleRcvCommandQ))
        HandleRcvCommandQThread.Name = "Received Command Processing Thread"
        HandleRcvCommandQThread.CurrentCulture = HSCulture
        HandleRcvCommandQThread.Start()

        EventThread = New Thread(New ThreadStart(AddressOf HandleEventQueue))
        EventThread.Name = "Host Event Processing Thread"
        EventThread.CurrentCulture = HSCulture
        EventThread.IsBackground = True
        EventThread.Start()

        AuthTimer.Interval = 5000
        AuthTimer.Start()

        ThermostatUpdateTimer.Interval = 15000
        ThermostatUpdateTimer.Start()
        TimeTimer.Interval = 1000
        TimeTimer.Start()
    End Sub

    ''' <summary>
    ''' Polls every 10 ms, pumping messages, while hs.AppStarting is true, so no socket is opened
    ''' before that flag clears.
    ''' </summary>
    Protected Sub ConnectionListener()
        Dim GotPlugin As Collection
        Try
            Do
                Thread.Sleep(10)
                Application.DoEvents()
            Loop While hs.AppStarting

            Dim tPluginTest
            tPluginTest = hs.Plugin("BravoBex Log Monitor")
            If Not (tPluginTest Is Nothing) Then
                WriteDebug("Warning", "You have the BravoBex Log Monitor plugin enabled, HSTouch is not compatible with that plugin and your system will be unstable")
            End If
            ' The unlimited-connections plug-in lifts the MAX_CONNECTIONS cap for the life of the
            ' server.
            tPluginTest = hs.Plugin("HSTouch Server Unlimited")
            If Not (tPluginTest Is Nothing) Then
                UnlimitedConnections = True
                WriteDebug("HSTouch Server", "Server is enabled for unlimited connections.")
            Else
                WriteDebug("HSTouch Server", "Server is limited to 5 connections. Unlimited connections plug-in is not installed.")
            End If

            tPluginTest = Nothing
            tPluginTest = hs.Plugin("HSTouch iPhone")
            ' isHomeTroller enables this client type even when its plug-in is absent.
            If Not (tPluginTest Is Nothing) Or isHomeTroller Then
                iPhoneEnabled = True
                WriteDebug("HSTouch Server", "Server is enabled for iPhone/iPod HSTouch connections.")
            End If

            tPluginTest = Nothing
            tPluginTest = hs.Plugin("HSTouch Android")
            If Not (tPluginTest Is Nothing) Or isHomeTroller Then
                AndroidEnabled = True
                WriteDebug("HSTouch Server", "Server is enabled for Android HSTouch connections.")
            End If

            ' For every plug-in whose Capabilities include the CA_MUSIC bit, the listener waits
            ' until its music library reports it has finished loading before the port is opened. A
            ' plug-in whose Capabilities cannot be read is treated as 0 and skipped.
            GotPlugin = Nothing
            Try
                GotPlugin = hs.GetPluginsEx
            Catch ex As Exception
                GotPlugin = Nothing
            End Try
            If Not (GotPlugin Is Nothing) Then
                If (GotPlugin.Count > 0) Then
                    For Each item As Object In GotPlugin
                        Dim Caps As Integer
                        If Not (item Is Nothing) Then
                            Try
                                Caps = item.Capabilities
                            Catch ex As Exception
                                Caps = 0
                            End Try

                            If (Caps And CA_MUSIC) = CA_MUSIC Then

                                Dim Music As Object
                                Try
                                    Music = item.GetMusicAPI(1)
                                    If (Music.LibLoading) Then
                                        WriteDebug("", "Waiting for music plugin " & item.name & " to finish loading music library.")
                                        Do
                                            Thread.Sleep(10)
                                            Application.DoEvents()
                                        Loop While Music.LibLoading
                                    Else
                                        WriteDebug("", "Music plugin " & item.name & " music library loaded.")
                                    End If
                                Catch ex As Exception
                                    WriteDebug("HSTouch Server", "Warning, detecting music plugin library is loaded, assuming it is: " + ex.Message)
                                End Try

                            End If
                        End If
                    Next
                End If
            End If

            Dim port As Integer
            Try
                port = hs.GetINISetting("Settings", "PortNumber", PORT_NUM.ToString, "velbeVan.INI")
            Catch ex As Exception
            End Try
            ' An Integer compared with Nothing tests for 0, so a failed read or a 0 setting both
            ' fall back to PORT_NUM.
            If port = Nothing Then port = PORT_NUM
            Listener = New TcpListener(IPAddress.Any, port)
            Listener.Start()
            WriteDebug("HSTouch Server", "Server started on port " & port)
            ' Each pass accepts one socket under LockObj, prunes ClientTable, admits or refuses
            ' the socket, then waits on ListenerTrigger. Stopping Listener in Shutdown makes
            ' AcceptTcpClient throw, which ends this loop through the outer Catch.
            While gShutDown = False
                SyncLock (LockObj)
                    Dim newClient As TcpClient = Listener.AcceptTcpClient()

                    Dim newClientConnection As ClientConnection
' Removing an entry breaks the For Each enumerator, so after each removal the scan restarts from
' this label. An entry whose address and port match the new socket is marked ReadyToRemove and
' dropped, and so is any entry already marked. For example, with {1: marked, 2: live} key 1 is
' removed, the scan restarts, and key 2 is kept.
Check_Connection_Start:
                    SyncLock (ClientTable.SyncRoot)
                        For Each de As DictionaryEntry In ClientTable
                            newClientConnection = de.Value
                            Dim NewClientIPAddress As IPAddress = DirectCast(newClient.Client.RemoteEndPoint, IPEndPoint).Address
                            Dim NewClientPort As Integer = DirectCast(newClient.Client.RemoteEndPoint, IPEndPoint).Port
                            hs.writelog("HSTouch Server", "IP address connecting: " & NewClientIPAddress.ToString() & " port:" & NewClientPort.ToString())
                            If newClientConnection.RemoteIPAddress.ToString() = NewClientIPAddress.ToString And newClientConnection.RemotePort = NewClientPort Then
                                newClientConnection.ReadyToRemove = True
                            End If
                            If newClientConnection.ReadyToRemove Then
                                Try
                                    WriteDebug("", "Removing dead connection: " & newClientConnection.ConnectionKey.ToString)
                                    ClientTable.Remove(newClientConnection.ConnectionKey)
                                    GoTo Check_Connection_Start
                                Catch ex As Exception
                                    Exit For
                                End Try
                            End If
                        Next
                    End SyncLock

                    ' The count is taken after pruning: with 4 entries the socket is admitted,
                    ' with 5 it is refused unless UnlimitedConnections is set.
                    If ClientTable.Count < MAX_CONNECTIONS Or UnlimitedConnections Then
                        NewClientQueue.Enqueue(newClient)
                        Dim newClientThread As New Thread(New ThreadStart(AddressOf StartConnection))
                        newClientThread.CurrentCulture = HSCulture
                        ' Cleared before the thread starts, so the WaitOne below blocks until
                        ' StartConnection has taken the socket.
                        ListenerTrigger.Reset()
                        newClientThread.Start()
                    Else
                        WriteDebug("HSTouch Server", "Max connections of " & MAX_CONNECTIONS.ToString & " reached, client connection refused.")
                        newClient.Close()
                        ' A refused socket needs no thread, so the listener releases itself and
                        ' the WaitOne returns at once.
                        ListenerTrigger.Set()
                    End If
                End SyncLock

                ListenerTrigger.WaitOne()

            End While

        Catch ex As Exception
            If Not gShutDown Then WriteDebug("HSTouch Server Error", "Exception in client listener: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on its own thread for each admitted socket. It takes the socket once the listener has
    ''' released LockObj, registers it, and then releases the listener. It then blocks in the
    ''' connection's reader for the whole session and tears the connection down afterwards.
    ''' </summary>
    Protected Sub StartConnection()

        Dim uConn As ClientConnection = Nothing

        Try
            SyncLock (LockObj)
                uConn = New ClientConnection(NewClientQueue.Dequeue)
                Thread.CurrentThread.Name = "Reader callback thread for " & uConn.RemoteIPAddress.ToString & "/" & uConn.RemotePort.ToString
                WriteDebug("HSTouch Server", "Opening connection from:" & uConn.RemoteIPAddress.ToString & "/" & uConn.RemotePort.ToString)

                SyncLock (ClientTable.SyncRoot)
                    Try
                        ' The key is read and incremented under the table lock. If Add fails, for
                        ' example on a duplicate key, the entry is retried once with the next
                        ' number; the entry that holds the key stays.
                        uConn.ConnectionKey = ConnectionKeyNum
                        ConnectionKeyNum += 1
                        WriteDebug("", "Adding client " & uConn.RemoteIPAddress.ToString & " to client table with key " & ConnectionKeyNum.ToString)
                        ClientTable.Add(uConn.ConnectionKey, uConn)
                    Catch ex As Exception
                        WriteDebug("", "Error adding client to client table: " & ex.Message)
                        Try
                            uConn.ConnectionKey = ConnectionKeyNum
                            ConnectionKeyNum += 1
                            ClientTable.Add(uConn.ConnectionKey, uConn)
                        Catch exAddAgain As Exception
                            WriteDebug("HSTouch Server Error", "Client at " & uConn.RemoteIPAddress.ToString & "/" & uConn.RemotePort.ToString & " could not be added: " & exAddAgain.Message)
                        End Try
                    End Try
                End SyncLock

                ' The handler is attached before ListenerTrigger is set, so lines from this client
                ' reach RcvCommandQ once the listener moves on.
                AddHandler uConn.LineReceived, AddressOf OnLineReceived
                ListenerTrigger.Set()
            End SyncLock

            ' Returns only when the connection's reader stops. Each close step that follows has
            ' its own empty Catch, so a failure in one still lets the later steps run.
            uConn.BlockReaderCallbackThread()
            Try
                Try
                    Stream.Synchronized(uConn.MyTCPClient.GetStream).Close()
                Catch
                End Try
                Try
                    If uConn.MyTCPClient.Connected Then
                        uConn.MyTCPClient.Client.Close()
                    End If
                Catch
                End Try

                uConn.MyTCPClient = Nothing

                uConn.StreamReaderReadNext.Set()

                ' This only marks the entry ReadyToRemove. CheckClientsAuthorized skips marked
                ' entries, so the entry leaves ClientTable during the listener's scan at the next
                ' accept.
                OnLineDisconnected(uConn)

            Catch ex As Exception
                WriteDebug("", "Error While disconnecting: " & ex.Message)
            End Try
        Catch ex As Exception
            WriteDebug("HSTouch Server", "Connection error: " & ex.Message)
            ' Releases the listener on failure; otherwise its WaitOne would never return.
            ListenerTrigger.Set()
        End Try
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets every step run even when an earlier one fails. Clients are sent
    ''' CLOSE, ended by Chr(2), before they are disconnected. The final Set wakes any thread waiting
    ''' on RcvCommandTrigger.
    ''' </summary>
    Friend Sub Shutdown()

        On Error Resume Next
        ThermostatUpdateTimer.Enabled = False

        SendToClients("CLOSE|" & Microsoft.VisualBasic.Chr(2))

        DisconnectAllClients()
        Listener.Stop()
        Listener = Nothing
        RcvCommandTrigger.Set()
    End Sub

    Protected Sub OnLineDisconnected(ByRef UserConn As ClientConnection)
        Try

            Thread.CurrentThread.CurrentCulture = HSCulture

            RemoveHandler UserConn.LineReceived, AddressOf OnLineReceived

            If Not gShutDown Then
                ' A name such as "Kitchen : Wall" is stored as "Kitchen:Wall"; only the first two
                ' parts are kept, so "a:b:c" becomes "a:b".
                If UserConn.Name.Trim.Contains(":") Then
                    Dim nameparts() As String = Split(UserConn.Name.Trim, ":")
                    UserConn.Name = nameparts(0).Trim & ":" & nameparts(1).Trim
                    WriteDebug("HSTouch Server", "Client " & nameparts(0).Trim & " named " & nameparts(1).Trim & " has DISCONNECTED.")
                Else
                    WriteDebug("HSTouch Server", "Client " & UserConn.Name.Trim & " has DISCONNECTED.")
                End If
            End If

            ' Set even during shutdown, when no disconnect message is logged.
            UserConn.ReadyToRemove = True

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Records the id as the client's last OK transaction and replies with the id, "|OK" and
    ''' Chr(2); for example, id 17 sends "17|OK" followed by STX.
    ''' </summary>
    Protected Sub ReplySuccess(ByVal Command_Args As Command_Data)
        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
        Command_Args.sender.SendData(Command_Args.id & "|OK" & Chr(2))
    End Sub

    ''' <summary>
    ''' Called on the connection's reader thread; it only queues the command, so reading is not held
    ''' up by processing.
    ''' </summary>
    Protected Sub OnLineReceived(ByRef sender As ClientConnection, ByVal Command_Args As Command_Data)
        RcvCommandQ.Enqueue(Command_Args)
        RcvCommandTrigger.Set()
    End Sub

    ''' <summary>
    ''' One received message and the fields its handler fills in. It is a Structure, so every
    ''' message that ProcessReceivedMessage raises from one variable is queued as its own copy.
    ''' </summary>
    Friend Structure Command_Data
        Public sender As ClientConnection
        Public data As String
        Public RawData As Byte()
        Public cmd_type As String
        Public cmd As String
        Public id As String
        Public parms As String
        Public ldata As String
        Public dataArray() As String
        Public parts() As String
        Public sRet As String
        Public dv As Object
        Public ev As Object
    End Structure

    ''' <summary>
    ''' What CLIENTACTION tells a panel to do; the name itself is sent.
    ''' </summary>
    Friend Enum Actions
        Control_Activate = 1
        Control_DeActivate = 2
        Control_Set_URL_Norm = 3
        Screen_Show_Only = 4
        Screen_Show_Also = 5
    End Enum

    ''' <summary>
    ''' Host events are queued here and told to the panels on EventThread, so the host is not held up.
    ''' parms(0) is the event type; for a device event parms(1) is the device's ref.
    ''' </summary>
    Friend Sub HSEventReal(ByVal parms() As Object)
        EventQueue.Enqueue(parms)
        EventTrigger.Set()
    End Sub

    ''' <summary>
    ''' EventTrigger auto-resets and one Set may cover several enqueues, so the inner loop drains
    ''' the queue until it is empty. Each event's exception is caught on its own, so one bad event
    ''' does not stop the thread. The loop sees gShutDown only after a wakeup.
    ''' </summary>
    Protected Sub HandleEventQueue()
        While Not gShutDown
            EventTrigger.WaitOne()
            While EventQueue.Count > 0
                Try
                    HandleEvent(EventQueue.Dequeue())
                Catch ex As Exception
                    WriteDebug("HSTouch Server Error", "Exception in HandleEventQueue: " & ex.Message)
                End Try
            End While
        End While
    End Sub

    Protected Sub HandleEvent(ByVal parms() As Object)
        Dim sData As String = ""
        ' Any event type not listed here is ignored.
        Select Case CInt(parms(0))
            Case EV_TYPE_STATUS_CHANGE, EV_TYPE_VALUE_CHANGE, EV_TYPE_STRING_CHANGE
                ' The device's record as getdevicecapistatusall sends it: ref ETX status ETX image.
                Dim Status As Object = hs.CAPIGetStatus(CInt(parms(1)))
                ' The status text is HTML-decoded before sending.
                sData = parms(1).ToString & vbETX & System.Web.HttpUtility.HtmlDecode(Status.Status) & vbETX & Status.ImageFile
                ' One change can raise several event types; the panels hear of it once.
                If sData = LastDeviceChangeData Then Exit Sub
                LastDeviceChangeData = sData
                SendToClients("DEVICECHANGE|" & sData & vbSTX)
            Case EV_TYPE_CONFIG_CHANGE, EV_TYPE_CALLER_ID
                ' Joins parms(1) onward with ETX; for example, {type, "a", "b"} gives "a" ETX "b",
                ' which is sent after "CALLERID|" or "CONFIGCHANGE|" and ended with STX.
                For i As Integer = 1 To UBound(parms)
                    If i > 1 Then sData &= vbETX
                    sData &= parms(i)
                Next
                SendToClients(IIf(CInt(parms(0)) = EV_TYPE_CALLER_ID, "CALLERID|", "CONFIGCHANGE|") & sData & vbSTX)
            Case EV_TYPE_GENERIC
                ' Raised by a music plug-in: parms(1) its name, parms(2) and parms(3) the player's
                ' instance number and name, parms(4) what changed.
                If MusicAPIs.Count = 0 Then Get_Music_Plugs()
                Dim MAPI As clsMusicAPIHold = GetMusicAPIFromPlug(CInt(parms(2)), parms(3))
                If Not MAPI Is Nothing Then MAPI.SomethingChanged(CInt(parms(4)))
        End Select
    End Sub


End Class
