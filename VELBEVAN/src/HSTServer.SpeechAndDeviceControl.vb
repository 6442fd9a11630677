' Handles spoken-text playback and device requests for connected clients. Every walk over
' ClientTable happens under a lock on its SyncRoot. Speak turns text, or a named sound, into a
' file under the wave_files folder and prefers an .mp3 next to it when one exists. It then pushes
' that file's bytes, Base64-encoded, to every live client or to one named client. ClientList takes
' a snapshot of the live client names. The DeviceCommand_ handlers take their input from
' Command_Args, call into hs, and answer the sender with the request id followed by either a
' numbered error or a result, each direct reply ending in Chr(2).
Imports System.IO

Partial Friend Class HSTServer

    '**TTS****************************************************************************
    Friend Function Speak(ByVal txt As String, ByVal strDestination As String)
        ' Returns False only when sending to some client threw. A missing file, a path outside
        ' wave_files or an empty file sends nothing and still returns True. A blank strDestination
        ' means every live client; otherwise only clients whose trimmed name matches it, ignoring
        ' case, are served.
        Dim sockClient As ClientConnection
        Dim de As DictionaryEntry
        Dim data As String = ""
        Dim file As String
        Dim bdata() As Byte
        Dim failed As Boolean

        ' Nothing is mapped to blank so the Trim calls further down cannot fail, and blank then
        ' means broadcast.
        If strDestination Is Nothing Then strDestination = ""

        If txt.StartsWith("FILE:") Then
            ' A "FILE:" prefix names an existing sound under wave_files; e.g. "FILE:door.wav"
            ' becomes the wave_files path ending in door.wav.
            file = txt.Replace("FILE:", hs.GetAppPath & "\wave_files\")
        Else
            file = hs.GetAppPath & "\wave_files\speak_temp.wav"
            ' Temp names rotate through a digit prefix; e.g. fnum 3 gives 3speak_temp.wav. The
            ' last ten outputs are kept before a name is reused.
            file = file.Replace("speak", fnum.ToString & "speak")
            fnum += 1
            ' Wraps the counter back to 0 after 9, so the prefix stays a single digit.
            If fnum = 10 Then fnum = 0
            SpeakToFileLocal(txt, file, SpeakFormat, "")
        End If

        file = file.Replace(".wav", ".mp3")

        If Not IO.File.Exists(file) Then file = file.Replace(".mp3", ".wav")

        ' IsInWaveFolder rejects any resolved path outside wave_files, so a "FILE:" name with ".."
        ' segments that leave the folder is never read.
        If IO.File.Exists(file) AndAlso IsInWaveFolder(file) Then
            bdata = My.Computer.FileSystem.ReadAllBytes(file)
            ' CE5 and PPC clients play only a .wav, read once for all of them; with none they get nothing.
            Dim wavdata() As Byte = Nothing
            If IO.File.Exists(file.Replace(".mp3", ".wav")) Then wavdata = My.Computer.FileSystem.ReadAllBytes(file.Replace(".mp3", ".wav"))
            ' An empty file sends nothing to anyone.
            If bdata.Length > 0 Then
                ' The table stays locked for the whole broadcast, so every send happens under the
                ' lock and no client can be added or removed mid-loop.
                SyncLock ClientTable.SyncRoot
                    For Each de In ClientTable
                        sockClient = CType(de.Value, ClientConnection)
                        If Not sockClient Is Nothing Then
                            ' Clients marked ReadyToRemove are skipped.
                            If Not sockClient.ReadyToRemove Then
                                ' CE5 and PPC clients always get the .wav bytes, even when the
                                ' .mp3 was chosen.
                                If sockClient.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_CE5 _
                                    Or sockClient.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_PPC Then
                                    'only use wav for pocket PC
                                    If wavdata Is Nothing Then Continue For
                                    data = "PLAYWAV|" & Convert.ToBase64String(wavdata) & Chr(2)
                                Else
                                    data = "PLAYWAV|" & Convert.ToBase64String(bdata) & Chr(2)
                                End If
                                ' Each client's send is guarded separately, so one failing client
                                ' does not stop delivery to the rest.
                                Try
                                    If strDestination.Trim = "" Then
                                        WriteDebug("", "Sending TTS to client " & sockClient.Name & " Size=" & data.Length.ToString)
                                        sockClient.SendData(data)
                                    Else
                                        ' Both sides are trimmed and lowercased, so " Kitchen"
                                        ' matches "kitchen". Several clients sharing that name all
                                        ' receive the data.
                                        If strDestination.ToLower.Trim = sockClient.Name.ToLower.Trim Then
                                            WriteDebug("", "Sending TTS to client " & sockClient.Name & " Size=" & data.Length.ToString)
                                            sockClient.SendData(data)
                                        End If
                                    End If
                                Catch ex As Exception
                                    WriteDebug("HSTouch Server Error", "Speaking to " & strDestination & ", exception on " & sockClient.Name & ", :" & ex.Message)
                                    ' The other clients are still served; the result is False.
                                    failed = True
                                End Try
                            End If
                        End If
                    Next
                End SyncLock
            End If
        End If
        Return (Not failed)
    End Function

    ''' <summary>
    ''' GetFullPath resolves relative and ".." parts before the prefix test, so a path like
    ''' wave_files\..\x.wav resolves to the parent folder and fails. The base keeps its trailing
    ''' separator, so a sibling folder such as wave_files2 does not pass. Any exception from a
    ''' malformed path yields False.
    ''' </summary>
    Private Function IsInWaveFolder(ByVal path As String) As Boolean
        Try
            Dim baseDir As String = IO.Path.GetFullPath(hs.GetAppPath & "\wave_files\")
            Dim fullPath As String = IO.Path.GetFullPath(path)
            Return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns live clients as a SortedList. Each value is a client name, and each key is that name
    ''' with the client_tag counter appended, so two clients with the same name never collide in
    ''' Add. With ExcludeDesigner set, designer-type clients are left out.
    ''' </summary>
    Friend Function ClientList(ByVal ExcludeDesigner As Boolean) As SortedList
        Dim de As DictionaryEntry
        Dim sockClient As ClientConnection

        Dim sl As New SortedList
        SyncLock ClientTable.SyncRoot
            ' Returning from inside SyncLock still releases the lock.
            If ClientTable.Count = 0 Then Return (sl)
            For Each de In ClientTable
                sockClient = CType(de.Value, ClientConnection)
                If Not sockClient Is Nothing Then
                    If Not sockClient.ReadyToRemove Then
                        If ExcludeDesigner Then
                            If sockClient.Client_Type <> ClientConnection.Client_Types.Client_Type_HST_Designer Then sl.Add(sockClient.Name & client_tag.ToString, sockClient.Name)
                        Else
                            sl.Add(sockClient.Name & client_tag.ToString, sockClient.Name)
                        End If
                        ' client_tag grows for every live client, excluded designers included, and
                        ' is not reset here, so keys stay distinct across calls. Keys sort as
                        ' strings; e.g. "Den10" comes before "Den9".
                        client_tag += 1
                    End If
                End If
            Next
        End SyncLock
        Return (sl)
    End Function

    ''' <summary>
    ''' Expects parms as device|button name|button data. Each failed check logs and replies with the
    ''' id and a numbered message (1) to (5). A failing call replies with (6), and only a clean pass
    ''' reaches ReplySuccess.
    ''' </summary>
    Protected Sub DeviceCommand_CAPIHandleButton(ByVal Command_Args As Command_Data)
        Dim dv_ID As Integer
        Dim ButtonName As String = ""
        Dim ButtonData As String = ""
        Dim ret As String

        Try
            ' If Split throws, dataArray is left Nothing, which is reported as error (2).
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Not Command_Args.dataArray Is Nothing Then
            ' Fewer than three fields gives error (1); extra fields are ignored.
            If UBound(Command_Args.dataArray) < 2 Then
                WriteDebug("HSTouch Server Error", "(1) CAPIHandleButton was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleButton was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        Else
            WriteDebug("HSTouch Server Error", "(2) CAPIHandleButton was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleButton was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        ' Val reads only leading digits: "12abc" gives 12, and "abc" gives 0, which is rejected as
        ' below 1. Here the number is only checked, not passed on.
        dv_ID = CInt(Val(Command_Args.dataArray(0).Trim))
        If dv_ID < 1 Then
            WriteDebug("HSTouch Server Error", "(3) CAPIHandleButton was passed an invalid device reference Command_Args.id.")
            Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleButton was passed an invalid device reference Command_Args.id." & Chr(2))
            Exit Sub
        End If

        ButtonName = Command_Args.dataArray(1)
        If ButtonName Is Nothing Then ButtonName = ""
        If ButtonName.Trim = "" Then
            WriteDebug("HSTouch Server Error", "(4) CAPIHandleButton was passed an invalid button name.")
            Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleButton was passed an invalid button name." & Chr(2))
            Exit Sub
        End If

        ButtonData = Command_Args.dataArray(2)
        If ButtonData Is Nothing Then ButtonData = ""
        If ButtonData.Trim = "" Then
            WriteDebug("HSTouch Server Error", "(5) CAPIHandleButton was passed invalid button data.")
            Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleButton was passed invalid button data." & Chr(2))
            Exit Sub
        End If
        ret = ""

        Try
            WriteDebug("", "CAPIHANDLEBUTTON name: " & ButtonName & " Data: " & ButtonData)
            ' A blank result means success. Any other text, or a caught exception's message,
            ' becomes the failure reason sent back.
            ret = hs.CAPIHandleButton(ButtonName, ButtonData)
        Catch ex As Exception
            ret = ex.Message
        End Try
        If ret Is Nothing Then ret = ""
        If ret.Trim <> "" Then
            WriteDebug("HSTouch Server Error", "(6) CAPIHandleButton failed with reason: " & ret)
            Command_Args.sender.SendData(Command_Args.id & "|(6) CAPIHandleButton failed with reason: " & ret & Chr(2))
            Exit Sub
        End If

        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Expects parms as device|index, at least two fields. Both numbers go to
    ''' hs.CAPIHandleIRCommand, and errors are numbered (1) to (5) as in the button handler.
    ''' </summary>
    Protected Sub DeviceCommand_CAPIHandleIRCommand(ByVal Command_Args As Command_Data)
        Dim dv_ID As Integer
        Dim ret As String
        Dim index As Integer

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Not Command_Args.dataArray Is Nothing Then
            If UBound(Command_Args.dataArray) < 1 Then
                WriteDebug("HSTouch Server Error", "(1) CAPIHandleIRCommand was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleIRCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        Else
            WriteDebug("HSTouch Server Error", "(2) CAPIHandleIRCommand was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleIRCommand was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        dv_ID = CInt(Val(Command_Args.dataArray(0).Trim))
        If dv_ID < 1 Then
            WriteDebug("HSTouch Server Error", "(3) CAPIHandleIRCommand was passed an invalid device reference Command_Args.id.")
            Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleIRCommand was passed an invalid device reference Command_Args.id." & Chr(2))
            Exit Sub
        End If

        Try
            ' Val itself seldom fails, but CInt throws on overflow: "1e20" reads as 1E+20 and
            ' lands in error (4). Text with no digits simply becomes index 0.
            index = CInt(Val(Command_Args.dataArray(1).Trim))
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "(4) CAPIHandleIRCommand was passed an invalid index.")
            Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleIRCommand was passed an invalid index." & Chr(2))
            Exit Sub
        End Try

        ret = ""

        Try
            ' Same result rule as the button handler: blank text is success, anything else is the
            ' reason returned in error (5).
            ret = hs.CAPIHandleIRCommand(dv_ID, index)
        Catch ex As Exception
            ret = ex.Message
        End Try
        If ret Is Nothing Then ret = ""
        If ret.Trim <> "" Then
            WriteDebug("HSTouch Server Error", "(5) CAPIHandleIRCommand failed with reason: " & ret)
            Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleIRCommand failed with reason: " & ret & Chr(2))
            Exit Sub
        End If

        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' Expects device|command|flag. The command is stored back into Command_Args.cmd, so it
    ''' replaces whatever that field held before this handler ran.
    ''' </summary>
    Protected Sub DeviceCommand_CAPIHandleStatus(ByVal Command_Args As Command_Data)

        Dim flag As Integer
        Dim dv_ID As Integer
        Dim ret As String

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        If Not Command_Args.dataArray Is Nothing Then
            If UBound(Command_Args.dataArray) < 2 Then
                WriteDebug("HSTouch Server Error", "(1) CAPIHandleStatus was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|(1) CAPIHandleStatus was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If
        Else
            WriteDebug("HSTouch Server Error", "(2) CAPIHandleStatus was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|(2) CAPIHandleStatus was not provided with a complete set of parameters." & Chr(2))
            Exit Sub
        End If

        dv_ID = CInt(Val(Command_Args.dataArray(0).Trim))
        If dv_ID < 1 Then
            WriteDebug("HSTouch Server Error", "(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id.")
            Command_Args.sender.SendData(Command_Args.id & "|(3) CAPIHandleStatus was passed an invalid device reference Command_Args.id." & Chr(2))
            Exit Sub
        End If

        Command_Args.cmd = Command_Args.dataArray(1)
        If Command_Args.cmd Is Nothing Then Command_Args.cmd = ""
        If Command_Args.cmd.Trim = "" Then
            WriteDebug("HSTouch Server Error", "(4) CAPIHandleStatus was passed an invalid command.")
            Command_Args.sender.SendData(Command_Args.id & "|(4) CAPIHandleStatus was passed an invalid command." & Chr(2))
            Exit Sub
        End If

        Try
            ' A flag that cannot be converted, such as one that overflows CInt, becomes 0 instead
            ' of an error.
            flag = CInt(Val(Command_Args.dataArray(2).Trim))
        Catch ex As Exception
            flag = 0
        End Try

        ret = ""

        Try
            ret = hs.CAPIHandleStatus(dv_ID, Command_Args.cmd, flag)
        Catch ex As Exception
            ret = ex.Message
        End Try
        If ret Is Nothing Then ret = ""
        If ret.Trim <> "" Then
            WriteDebug("HSTouch Server Error", "(5) CAPIHandleStatus failed with reason: " & ret)
            Command_Args.sender.SendData(Command_Args.id & "|(5) CAPIHandleStatus failed with reason: " & ret & Chr(2))
            Exit Sub
        End If

        ' A COMMAND_NOACK request gets no success reply, though any error above is still sent.
        If Command_Args.cmd_type.Trim.ToUpper() = "COMMAND_NOACK" Then
        Else
            ReplySuccess(Command_Args)
        End If


    End Sub

    ''' <summary>
    ''' Walks the device enumerator and replies once, with every device packed into
    ''' Command_Args.sRet: records are joined by Chr(6) and fields by vbETX. If no enumerator comes
    ''' back, or anything throws, the failure is only logged and the sender gets no reply.
    ''' </summary>
    Protected Sub DeviceCommand_GetAllDevices(ByVal Command_Args As Command_Data)

        Dim en As Object
        Dim val As Integer

        Try
            WriteDebug("", "Got data from " & Command_Args.sender.Name & " : " & Command_Args.data)

            en = hs.GetDeviceEnumerator
            If en Is Nothing Then
                WriteDebug("HSTouch Server Error", "Could not get an enumerator from BravoBex for devices.")
                Exit Sub
            End If
            ' These are late-bound calls on Object; Nothing entries from GetNext are skipped.
            Do While Not en.Finished
                Command_Args.dv = en.GetNext
                If Not Command_Args.dv Is Nothing Then
                    ' Exclude the Z-Wave root device
                    If Command_Args.dv.dev_type_string <> "Z-Wave Root Device" Then
                        ' Chr(6) is placed only between records, judged by whether sRet already
                        ' holds non-blank text.
                        If Command_Args.sRet.Trim <> "" Then Command_Args.sRet += Chr(6)
                        ' Each record has twelve fields: a literal "1", name, two locations, ref,
                        ' hc, dc, can_dim, misc, value, type string and interface. Only the last
                        ' has no trailing vbETX; e.g. a record starts "1" & vbETX & "Lamp" &
                        ' vbETX.
                        Command_Args.sRet += "1" & vbETX
                        Command_Args.sRet += Command_Args.dv.Name & vbETX
                        Command_Args.sRet += Command_Args.dv.Location & vbETX
                        Command_Args.sRet += Command_Args.dv.Location2 & vbETX
                        Command_Args.sRet += Command_Args.dv.Ref.ToString & vbETX
                        Command_Args.sRet += Command_Args.dv.hc & vbETX
                        Command_Args.sRet += Command_Args.dv.dc & vbETX
                        Command_Args.sRet += Command_Args.dv.can_dim.ToString & vbETX
                        Command_Args.sRet += Command_Args.dv.misc.ToString & vbETX

                        Try
                            ' The value is looked up by hc and dc joined; e.g. "A" and "5" give
                            ' "A5". A failed lookup sends 0.
                            val = hs.DeviceValue(Command_Args.dv.hc.ToString.Trim & Command_Args.dv.dc.ToString.Trim)
                        Catch ex As Exception
                            val = 0
                        End Try
                        Command_Args.sRet += val.ToString & vbETX
                        Command_Args.sRet += Command_Args.dv.dev_type_string & vbETX
                        Command_Args.sRet += Command_Args.dv.[interface]
                    End If
                End If
            Loop
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception in GetAllDevices: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' parms is a single device number read with Val. A returned status object yields its
    ''' HTML-decoded Status text and its ImageFile joined by vbETX. A failed or Nothing lookup
    ''' replies with the literal "NOTHING".
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceCAPIStatus(ByVal Command_Args As Command_Data)
        Dim Status As Object
        Try
            Status = hs.CAPIGetStatus(CInt(Val(Command_Args.parms.Trim)))
        Catch ex As Exception
            Status = Nothing
        End Try

        If Not Status Is Nothing Then
            Command_Args.sRet = System.Web.HttpUtility.HtmlDecode(Status.Status) & vbETX & Status.ImageFile
        Else
            Command_Args.sRet = "NOTHING"
        End If
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
    End Sub

End Class
