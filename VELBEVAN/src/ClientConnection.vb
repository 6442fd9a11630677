''' <summary>
''' Wraps one accepted TCP client. The constructor starts a dedicated reader thread that issues one
''' asynchronous read at a time and waits on StreamReaderReadNext until StreamReceiver has finished
''' with that read. StreamReceiver decodes each chunk and hands it to ProcessReceivedMessage.
''' ProcessReceivedMessage accumulates text in StrBuffer, cuts it into Chr(2)-terminated messages
''' with "|"-separated fields, and raises LineReceived once per message. SendData writes strings to
''' the socket under its own lock and calls Disconnect on failure. Disconnect logs and signals
''' AbortReaderCallbackThread, which releases a thread waiting in BlockReaderCallbackThread.
''' </summary>
Friend Class ClientConnection
    ''' <summary>
    ''' VB array bounds are inclusive, so readBuffer has 256 elements (0 to 255), while each read
    ''' asks for at most 255 bytes.
    ''' </summary>
    Protected Const READ_BUFFER_SIZE As Integer = 255
    Public MyTCPClient As Net.Sockets.TcpClient = Nothing
    Protected readBuffer(READ_BUFFER_SIZE) As Byte 'creates the read buffer
    Protected readerThread As Threading.Thread 'creates a separate thread to do the reading from the client
    ''' <summary>
    ''' It is reset before each BeginRead and set at the end of StreamReceiver, so the reader thread
    ''' keeps at most one read outstanding.
    ''' </summary>
    Public StreamReaderReadNext As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Disconnect signals this event, and BlockReaderCallbackThread waits on it.
    ''' </summary>
    Protected AbortReaderCallbackThread As New Threading.ManualResetEvent(False)
    ''' <summary>
    ''' Holds received text after the last Chr(2) until the rest of that message arrives.
    ''' </summary>
    Friend StrBuffer As New Text.StringBuilder
    Friend Name As String = ""
    ''' <summary>
    ''' StreamReceiver refreshes this after each chunk that is not a zero-byte read.
    ''' </summary>
    Friend LastTimeStamp As Date = Now
    Friend ConnectTime As Date = Now
    Friend Last_OK_Trans_ID As String = ""
    Friend IsAuthenticated As Boolean = False
    Friend Client_Platform As Client_Platforms = Client_Platforms.Client_Platform_Unknown
    Friend Client_Version As String = ""
    Friend Client_Type As Client_Types = Client_Types.Client_Type_Unknown

    Friend ConnectionKey As Integer
    Friend ReadyToRemove As Boolean = False
    ''' <summary>
    ''' These endpoint properties swallow any failure, such as a Nothing client. They return
    ''' IPAddress.None, port 0, or an endpoint made of both instead, so log lines built from them do
    ''' not throw.
    ''' </summary>
    Friend ReadOnly Property RemoteIPAddress() As System.Net.IPAddress
        Get
            Try
                Return CType(MyTCPClient.Client.RemoteEndPoint, System.Net.IPEndPoint).Address
            Catch ex As Exception
                Return Net.IPAddress.None
            End Try
        End Get
    End Property

    Friend ReadOnly Property RemotePort() As Integer
        Get
            Try
                Return CType(MyTCPClient.Client.RemoteEndPoint, System.Net.IPEndPoint).Port
            Catch ex As Exception
                Return 0
            End Try
        End Get
    End Property

    Friend ReadOnly Property ConnectionID() As System.Net.IPEndPoint
        Get
            Try
                Return CType(MyTCPClient.Client.RemoteEndPoint, System.Net.IPEndPoint)
            Catch ex As Exception
                Return New Net.IPEndPoint(Net.IPAddress.None, 0)
            End Try
        End Get
    End Property

    Friend ReadOnly Property Connected() As Boolean
        Get
            Try
                Return MyTCPClient.Connected
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only logs and signals AbortReaderCallbackThread; it does not close MyTCPClient. Every
    ''' exception is discarded, so callers on error paths never see one.
    ''' </summary>
    Friend Sub Disconnect()
        Try
            WriteDebug("HSTouch Server", "Client " & Name.Trim & " (" & RemoteIPAddress.ToString & "/" & RemotePort.ToString & ") has disconnected.")
            AbortReaderCallbackThread.Set()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The send timeout is 60000 ms (60 s). The reader thread gets HSCulture, the same culture
    ''' ProcessReceivedMessage sets, and it starts before the constructor returns.
    ''' </summary>
    Friend Sub New(ByVal TheClient As Net.Sockets.TcpClient)
        MyTCPClient = TheClient
        MyTCPClient.SendTimeout = 60000
        readerThread = New Threading.Thread(AddressOf StreamReaderRead)
        readerThread.Name = "Stream Reader thread for " & RemoteIPAddress.ToString() & "/" & RemotePort.ToString()
        readerThread.CurrentCulture = HSCulture
        readerThread.Start()
    End Sub

    Protected Sub StreamReaderRead()
        Try
            ' The server adds its LineReceived handler after this thread has started. Reading waits
            ' for it, so a message sent at once after connecting is not raised to no one.
            Do While LineReceivedEvent Is Nothing And Not gShutDown
                Threading.Thread.Sleep(10)
            Loop

            ' Each pass starts one read and blocks until its callback is done. Shutdown and
            ' connection state are checked only between reads.
            While Not gShutDown And MyTCPClient.Connected


                Dim iar As IAsyncResult

                SyncLock (MyTCPClient.GetStream)

                    ' The reset comes before BeginRead, so a callback that completes at once, even
                    ' synchronously, sets the event after the reset and WaitOne below cannot miss
                    ' it.
                    StreamReaderReadNext.Reset()

                    ' Reads at most 255 bytes into readBuffer. StreamReceiver runs when data, end
                    ' of stream or an error arrives.
                    iar = IO.Stream.Synchronized(MyTCPClient.GetStream()).BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf StreamReceiver, Nothing)

                End SyncLock
                ' Released only by the Set at the end of StreamReceiver.
                StreamReaderReadNext.WaitOne()


            End While

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns True once the whole string has been handed to Send. Returns False for a null or
    ''' empty string, since Exit Function leaves the default value, or after a failure. A
    ''' would-block error is retried every 100 ms, with LoopCnt counting the milliseconds slept.
    ''' After 200 retries (20000 ms) it gives up without disconnecting.
    ''' </summary>
    Friend Function SendData(ByVal Data As String) As Boolean
        If String.IsNullOrEmpty(Data) Then Exit Function
        Dim LoopCnt As Integer
        While True
            Try
                If MyTCPClient IsNot Nothing Then
                    If MyTCPClient.Connected Then
                        ' The lock on the client object stops concurrent callers from interleaving
                        ' bytes of different messages. The read side locks the stream object
                        ' instead, so sends and reads do not wait on each other's lock.
                        SyncLock (MyTCPClient)
                            Dim bytedata() As Byte = StringToBytes(Data)
                            MyTCPClient.Client.Send(bytedata)

                        End SyncLock

                    Else
                        WriteDebug("HSTouch Server ERROR",
                            "Unable to send data: " & Data)
                        WriteDebug("HSTouch Server ERROR",
                            "Unable to send data to client.  The client " & RemoteIPAddress.ToString() & "/" & RemotePort.ToString() &
                            " is disconnected.")
                        Disconnect()
                        Return False
                    End If
                End If
                Exit While
            Catch ex As Net.Sockets.SocketException
                If ex.ErrorCode = 10035 Then 'WSAEWOULDBLOCK - Can occur on large amounts of data being sent, just sleep and try again.
                    System.Threading.Thread.Sleep(100)
                    LoopCnt += 100
                    If LoopCnt >= 20000 Then
                        WriteDebug("IFACE_NAME",
                            "Error sending data to client, timeout with WouldBlock error")
                        Return False
                    End If
                    Continue While
                End If
                ' Any other socket error, such as a time-out or a reset, is a failed send.
                WriteDebug("HSTouch Server ERROR", "Socket error in SendData : " & ex.Message)
                Disconnect()
                Return False
            Catch ex As Exception
                WriteDebug("HSTouch Server ERROR",
                    "Exception in SendData line " & Erl.ToString & " : " &
                    ex.Message)
                Disconnect()
                Return False
            End Try

        End While
        Return True
    End Function

    ''' <summary>
    ''' Unknown has the implicit value 0, and the listed values skip 2 and 3.
    ''' </summary>
    Friend Enum Client_Platforms
        Client_Platform_Unknown
        Client_Platform_Windows = 1
        Client_Platform_PPC = 4
        Client_Platform_CE5 = 5
        Client_Platform_iPhone = 6
        Client_Platform_Android = 7
    End Enum

    ''' <summary>
    ''' Unknown has the implicit value 0.
    ''' </summary>
    Friend Enum Client_Types
        Client_Type_Unknown
        Client_Type_HST_Designer = 1
        Client_Type_HST_Client = 2
        Client_Type_MCE_Client = 3
    End Enum

    ''' <summary>
    ''' Runs as the BeginRead callback. An EndRead exception is swallowed inside the lock and leaves
    ''' bytesRead at 0, so it is logged and handled like a closed connection.
    ''' </summary>
    Protected Sub StreamReceiver(ByVal ar As IAsyncResult)
        Dim bytesRead As Integer
        Dim newData As String = ""
        Try
            If MyTCPClient Is Nothing Then Exit Sub
            ' A lost connection is a disconnect: its teardown also releases the reader thread.
            If Not MyTCPClient.Connected Then
                Disconnect()
                Exit Sub
            End If
            Try
                SyncLock (MyTCPClient.GetStream)

                    Try
                        bytesRead = IO.Stream.Synchronized(MyTCPClient.GetStream()).EndRead(ar)
                    Catch ex As Exception
                    End Try

                End SyncLock
            Catch ex As Exception
                Disconnect()
                Exit Sub
            End Try

            ' A zero-byte read means the peer closed its side.
            If bytesRead = 0 Then
                WriteDebug("HSTouch Server Warning", "Client dropped connection " & RemoteIPAddress.ToString() & "/" & RemotePort)
                Try

                    Disconnect()
                Catch ex As Exception

                End Try
                Exit Sub
            ElseIf bytesRead > 0 Then
                ' Decodes with the system default code page. RawData receives the whole 256-byte
                ' buffer, of which only the first bytesRead bytes came from this read.
                newData = System.Text.Encoding.Default.GetString(readBuffer, 0, bytesRead)
                ProcessReceivedMessage(newData, readBuffer)
            End If
            LastTimeStamp = Now
        Catch ex As System.IO.IOException
            WriteDebug("HSTouch Server ERROR", "Client dropped connection unexpectedly " & RemoteIPAddress.ToString() & "/" & RemotePort & " " & ex.Message)
            Disconnect()
        Catch ex As Exception
            If Not gShutDown Then
                WriteDebug("HSTouch Server ERROR", "Error receiving data from client " & RemoteIPAddress.ToString() & "/" & RemotePort & " " & ex.Message)
            End If
        End Try
        ' Lets StreamReaderRead issue the next BeginRead.
        StreamReaderReadNext.Set()

    End Sub

    ''' <summary>
    ''' Example: StrBuffer is empty and data is "A|7|ON|x|y" &amp; Chr(2) &amp; "B|8". Splitting on
    ''' Chr(2) gives "A|7|ON|x|y" and "B|8". "B|8" goes back into StrBuffer. The first record raises
    ''' LineReceived with cmd_type "A", id "7", cmd "ON" and parms "x|y".
    ''' </summary>
    Protected Sub ProcessReceivedMessage(ByVal data As String, ByVal RawData As Byte())

        Dim Command_Data As HSTServer.Command_Data = New HSTServer.Command_Data
        Command_Data.sender = Me
        Command_Data.data = data
        Command_Data.RawData = RawData
        Command_Data.cmd_type = ""
        Command_Data.cmd = "" 'Set Defaults
        Command_Data.id = ""
        Command_Data.parms = ""
        Command_Data.ldata = ""

        Try

            'Used in this new TCP read routine
            'Set the appropriate Culture for this thread from the thread used to load settings from disk
            System.Threading.Thread.CurrentThread.CurrentCulture = HSCulture

            Command_Data.sender.StrBuffer.Append(data)
            ' A chunk with no Chr(2) cannot complete a message, so it is only buffered.
            If InStr(data, Chr(2)) = 0 Then Exit Sub
            Command_Data.ldata = Command_Data.sender.StrBuffer.ToString
            Command_Data.sender.StrBuffer.Length = 0
            Dim dataAry() As String = Command_Data.ldata.Split(Chr(2)) 'break the stream up at the Chr(2) separators
            ' When the text ends with Chr(2), the last split element is empty and is dropped.
            ' Otherwise it is the unfinished message and goes back into the cleared StrBuffer.
            If Not Command_Data.ldata.EndsWith(Chr(2)) Then Command_Data.sender.StrBuffer.Append(dataAry(dataAry.Length - 1)) 'if last data has no Chr(2) then append it to the buffer and do not process
            For i As Integer = 0 To dataAry.Length - 2 ' process the data up to but not including the last data set
                Command_Data.dataArray = dataAry(i).Split(Chr(124)) 'this is the record seperator
                Try
                    ' A missing field throws, and Continue For skips the record without raising
                    ' the event, so records with fewer than three fields are ignored.
                    Command_Data.cmd_type = Command_Data.dataArray(0)
                Catch ex As Exception
                    Continue For
                End Try
                Try
                    Command_Data.id = Command_Data.dataArray(1)
                Catch ex As Exception
                    Continue For
                End Try
                Try
                    Command_Data.cmd = Command_Data.dataArray(2)
                Catch ex As Exception
                    Continue For
                End Try
                Try
                    ' With more than four fields, fields 3 onward are rejoined with "|". With
                    ' exactly four, parms is field 3. With three, dataArray(3) throws and parms
                    ' becomes empty.
                    If UBound(Command_Data.dataArray) > 3 Then
                        Command_Data.parms = ""
                        For loopCnt As Integer = 3 To UBound(Command_Data.dataArray)
                            ' Separators are added only once parms is non-blank, so leading blank
                            ' fields lose theirs: fields "", "a", "b" give "a|b".
                            If Not Command_Data.parms.Trim = "" Then Command_Data.parms &= "|"
                            Command_Data.parms &= Command_Data.dataArray(loopCnt)
                        Next
                    Else
                        Command_Data.parms = Command_Data.dataArray(3)
                    End If
                Catch ex As Exception
                    Command_Data.parms = ""
                End Try
                ' Raised once per complete record, on the read callback's thread.
                RaiseEvent LineReceived(Me, Command_Data)

            Next
        Catch ex As Exception
            WriteDebug("HSTouch Server ERROR", "Exception in OnLineReceived line " & Erl.ToString() & " : " & ex.Message)
        End Try
    End Sub

    Friend Event LineReceived(ByRef sender As ClientConnection, ByVal Command_args As HSTServer.Command_Data)

    ''' <summary>
    ''' Blocks the calling thread until Disconnect runs. Because the event is reset first, a
    ''' Disconnect that happened before this call does not release it.
    ''' </summary>
    Friend Sub BlockReaderCallbackThread()
        Try
            AbortReaderCallbackThread.Reset()
            AbortReaderCallbackThread.WaitOne()

        Catch ex As Exception

        End Try
    End Sub
End Class
