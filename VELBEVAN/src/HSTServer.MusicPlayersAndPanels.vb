' Answers remote commands from touch clients. Music handlers locate a player holder through
' GetMusicAPI, either directly or via GetMusicPlayer, and then call members on the late-bound
' Music.API object. The other handlers read a setting from an INI file, or walk ClientTable to
' relay a request to a named client, message one or all clients, or list the connected ones.
' Replies go back to the sender as the request id, a "|", a payload and a closing Chr(2), and most
' failures reply with ERROR or error. The client handlers skip table entries that are
' ReadyToRemove or no longer Connected.
Option Strict Off
Option Explicit On

Imports Scheduler
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Web

Partial Class HSTServer

    'MusicAPI====================================================================================================

    Protected Sub MusicCommand_PlayerStatus(ByVal Command_Args As Command_Data)
        ' Builds a 19-field, pipe-delimited status record. The fields are state, volume, position,
        ' title, album, artist, art path, mute, shuffle, repeat, then the CT* details of the
        ' current track, ending with comment and lyrics. Each member is read inside its own Try,
        ' so a member that throws only puts a placeholder in its own slot, and the positions of
        ' the later fields never shift for the client.
        Dim sTmp As String
        Dim Music As clsMusicAPIHold = Nothing
        Try
            ' Fills dataArray from parms so that GetMusicAPI can pick out the plug-in and player
            ' fields. If splitting fails, GetMusicAPI receives Nothing instead.
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        Call GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, Music)
        ' The holder is checked only after the lookup. A missing holder, or one without an API
        ' object, ends the request with a bare ERROR reply and no status fields.
        If Music Is Nothing OrElse Music.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If
        Command_Args.sRet = ""
        Try
            ' Enum-valued properties go out as their integer value, and "-1" stands for a value
            ' that could not be read.
            Command_Args.sRet = Command_Args.sRet & CInt(Music.API.PlayerState).ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & CInt(Music.API.Volume).ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & CInt(Music.API.PlayerPosition).ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        sTmp = ""
        Try
            sTmp = Music.API.CurrentTrack
        Catch ex As Exception
            sTmp = ""
        End Try
        If sTmp Is Nothing Then sTmp = ""
        ' When the track name is empty or whitespace, the stream title is used instead, so a
        ' playing stream still shows a title.
        If sTmp.Trim = "" Then
            Try
                sTmp = Music.API.CurrentStreamTitle
            Catch ex As Exception
                sTmp = ""
            End Try
            If sTmp Is Nothing Then sTmp = ""
        End If

        Command_Args.sRet = Command_Args.sRet & sTmp
        Command_Args.sRet = Command_Args.sRet & "|"
        sTmp = ""
        Try
            sTmp = Music.API.CurrentAlbum
        Catch ex As Exception
            sTmp = ""
        End Try
        If sTmp Is Nothing Then sTmp = ""

        Command_Args.sRet = Command_Args.sRet & sTmp
        Command_Args.sRet = Command_Args.sRet & "|"
        sTmp = ""
        Try
            sTmp = Music.API.CurrentArtist
        Catch ex As Exception
            sTmp = ""
        End Try
        If sTmp Is Nothing Then sTmp = ""
        Command_Args.sRet = Command_Args.sRet & sTmp
        Command_Args.sRet = Command_Args.sRet & "|"
        sTmp = ""
        Try
            sTmp = Music.API.CurrentAlbumArtPath
        Catch ex As Exception
            sTmp = ""
        End Try
        If sTmp Is Nothing Then sTmp = ""
        Command_Args.sRet = Command_Args.sRet & sTmp
        Command_Args.sRet = Command_Args.sRet & "|"
        sTmp = ""
        Try
            ' Boolean.ToString gives "True" or "False". "False" is also the fallback when the
            ' property throws or returns nothing.
            sTmp = Music.API.PlayerMute.ToString
        Catch ex As Exception
            sTmp = "False"
        End Try
        If sTmp Is Nothing Then sTmp = "False"
        Command_Args.sRet = Command_Args.sRet & sTmp
        Command_Args.sRet = Command_Args.sRet & "|"

        Try
            Command_Args.sRet = Command_Args.sRet & CInt(Music.API.Shuffle).ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & CInt(Music.API.Repeat).ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"

        ' The player is an Object, so the CT* members are late-bound (Option Strict Off) and
        ' looked up at run time. If the player object lacks one, the call throws and that field
        ' falls back to "-1" or "".
        '========================================================================
        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTDuration.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTYear.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTRating.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTPLayedDate.ToString
        Catch ex As Exception
            ' Unlike the numeric fields, the fallback here is DateTime.MinValue. It is formatted
            ' with the current culture, so clients must parse it as a date, not as -1.
            Command_Args.sRet = Command_Args.sRet & DateTime.MinValue.ToString
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTPlayedCount.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"

        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTSampleRate.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTBitRate.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try

        Command_Args.sRet = Command_Args.sRet & "|"
        sTmp = ""
        Try
            sTmp = Music.API.CTComment.ToString
        Catch ex As Exception
            sTmp = ""
        End Try
        If sTmp Is Nothing Then sTmp = ""
        ' Comment and lyrics text can hold "|". Replacing it with "/" keeps the field count fixed;
        ' for example, "Live|Remaster" is sent as "Live/Remaster".
        If sTmp.Trim <> "" Then sTmp = Replace(sTmp, "|", "/")
        Command_Args.sRet = Command_Args.sRet & sTmp & "|"
        sTmp = ""
        Try
            sTmp = Music.API.CTLyrics.ToString
        Catch ex As Exception
            sTmp = ""
        End Try
        If sTmp Is Nothing Then sTmp = ""
        If sTmp.Trim <> "" Then sTmp = Replace(sTmp, "|", "/")
        Command_Args.sRet = Command_Args.sRet & sTmp
        ' Lyrics are the last field, so no "|" follows them before the Chr(2) terminator.
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
    End Sub


    ''' <summary>
    ''' The player that parms "plug|player|…" names, found as PlayerStatus finds it. False when
    ''' there is none, after the ERROR reply has gone out.
    ''' </summary>
    Private Function GetMusicPlayer(ByRef Command_Args As Command_Data, ByRef Music As clsMusicAPIHold) As Boolean
        ' Unlike the inline lookup in PlayerStatus, this Split is not guarded, so an exception
        ' here reaches the calling handler. The split array is kept in Command_Args.dataArray, so
        ' the caller reads fields 2 and up from it.
        Command_Args.dataArray = Split(Command_Args.parms, "|")
        Call GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, Music)
        If Music Is Nothing OrElse Music.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' parms "plug|player|command": the player carries out a player_control_values number.
    ''' </summary>
    Protected Sub MusicCommand_PlayerCommand(ByVal Command_Args As Command_Data)
        Dim Music As clsMusicAPIHold = Nothing
        If Not GetMusicPlayer(Command_Args, Music) Then Exit Sub
        Try
            ' The command field goes through GetStringNumber and is cast to player_control_values.
            ' A missing field or a rejected value throws, which is logged and answered with ERROR.
            Music.API.PlayerControl(CType(GetStringNumber(Command_Args.dataArray(2)), player_control_values))
        Catch ex As Exception
            WriteDebug("HSTouch Server Warning", "Could not execute remote command PlayerCommand: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End Try
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' parms "plug|player|selection|artist|album|track|genre|playlist|url": the player plays what
    ''' the player_selections value picks out of the fields after it.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlay(ByVal Command_Args As Command_Data)
        Dim Music As clsMusicAPIHold = Nothing
        If Not GetMusicPlayer(Command_Args, Music) Then Exit Sub
        Dim f() As String = Command_Args.dataArray
        ' ReDim Preserve allocates a new array of nine elements and copies what is present, so
        ' short requests get Nothing in their missing trailing fields instead of an index error.
        ' For example, "plug|player|1|Artist" leaves f(4) through f(8) as Nothing.
        ' Command_Args.dataArray itself keeps its original length.
        ReDim Preserve f(8)
        Try
            Music.API.PlaySelection(CType(GetStringNumber(f(2)), player_selections), f(3), f(4), f(5), f(6), f(7), f(8))
        Catch ex As Exception
            WriteDebug("HSTouch Server Warning", "Could not execute remote command PlayerPlay: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End Try
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' parms "plug|player|index": plays that entry of the current playlist, the number its pages
    ''' carry last.
    ''' </summary>
    Protected Sub MusicCommand_PlayerPlayList(ByVal Command_Args As Command_Data)
        Dim Music As clsMusicAPIHold = Nothing
        If Not GetMusicPlayer(Command_Args, Music) Then Exit Sub
        Try
            Dim index As Integer = GetStringNumber(Command_Args.dataArray(2))
            ' The holder's cached copy of the current playlist and its current index are refreshed
            ' before playback starts. If any step throws, the remaining steps are skipped and the
            ' sender gets ERROR.
            Music.Set_CurrentPlaylist = ToTrackList(Music.API.GetCurrentPlaylist)
            Music.Set_Index_CurrentPlaylist = index
            Music.API.PlayPlaylistIndex(index)
        Catch ex As Exception
            WriteDebug("HSTouch Server Warning", "Could not execute remote command PlayerPlayList: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End Try
        ReplySuccess(Command_Args)
    End Sub

    ''' <summary>
    ''' parms "plug|player|list|direction|index". List "current" gives a page of the current
    ''' playlist from index on (back from it when direction is negative; the current entry when no
    ''' index is given); artists, albums, tracks, genres and playlists give that list of the player's
    ''' library, sorted. Entries are joined by Chr(3).
    ''' </summary>
    Protected Sub MusicCommand_PlayerGetList(ByVal Command_Args As Command_Data)
        Dim Music As clsMusicAPIHold = Nothing
        Dim List() As String = Nothing
        If Not GetMusicPlayer(Command_Args, Music) Then Exit Sub
        Dim f() As String = Command_Args.dataArray
        ' Padding to five elements lets the list name, direction and index be read even when the
        ' client sends fewer fields.
        ReDim Preserve f(4)
        Try
            ' The list name is compared in lower case, so "Artists" and "ARTISTS" both match. A
            ' missing name falls through to Case Else, which raises an error that ends in the
            ' ERROR reply.
            Select Case LCase(f(2))
                Case "current"
                    Music.Set_CurrentPlaylist = ToTrackList(Music.API.GetCurrentPlaylist)
                    ' The direction goes through Val, so non-numeric text counts as 0. Only a
                    ' negative value pages backwards from the index.
                    List = Music.Get_CurrentPlaylist(Val(f(3)), GetStringNumber(f(4)))
                Case "artists"
                    ' Each library list is fetched fresh, sorted, stored in the holder and then
                    ' read back through the holder's getter. The reply therefore reflects whatever
                    ' the holder does with the stored array.
                    Music.Set_Artists = SortArray(Music.API.GetArtists())
                    List = Music.Get_Artists()
                Case "albums"
                    Music.Set_Albums = SortArray(Music.API.GetAlbums())
                    List = Music.Get_Albums()
                Case "tracks"
                    Music.Set_Tracks = SortArray(Music.API.GetTracks())
                    List = Music.Get_Tracks()
                Case "genres"
                    Music.Set_Genre = SortArray(Music.API.GetGenres())
                    List = Music.Get_Genre()
                Case "playlists"
                    Music.Set_Playlists = SortArray(Music.API.GetPlaylists())
                    List = Music.Get_Playlists()
                Case Else
                    Throw New ArgumentException("Unknown list " & f(2))
            End Select
        Catch ex As Exception
            WriteDebug("HSTouch Server Warning", "Could not execute remote command PlayerGetList: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End Try
        ' A list that comes back as Nothing is sent as an empty payload, "id|" followed by Chr(2),
        ' rather than as ERROR.
        If List Is Nothing Then List = New String() {}
        ' Entries are separated by Chr(3) so that they cannot be confused with the "|" that
        ' separates the id from the payload.
        Command_Args.sender.SendData(Command_Args.id & "|" & Join(List, Chr(3)) & Chr(2))
    End Sub

    Protected Sub MusicCommand_PlayerShortStatus(ByVal Command_Args As Command_Data)
        ' Returns only two fields, the current track's duration and its comment, using the same
        ' fallbacks and "|" replacement as PlayerStatus.
        Dim sTmp As String
        Dim Music As clsMusicAPIHold = Nothing
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try
        Call GetMusicAPI(Command_Args.dataArray, Command_Args.sender, Command_Args.id, Music)
        If Music Is Nothing OrElse Music.API Is Nothing Then
            Command_Args.sender.SendData(Command_Args.id & "|ERROR" & Chr(2))
            Exit Sub
        End If
        Command_Args.sRet = ""
        '========================================================================
        sTmp = ""
        Try
            Command_Args.sRet = Command_Args.sRet & Music.API.CTDuration.ToString
        Catch ex As Exception
            Command_Args.sRet = Command_Args.sRet & "-1"
        End Try
        Command_Args.sRet = Command_Args.sRet & "|"
        sTmp = ""
        Try
            sTmp = Music.API.CTComment.ToString
        Catch ex As Exception
            sTmp = ""
        End Try
        If sTmp Is Nothing Then sTmp = ""
        If sTmp.Trim <> "" Then sTmp = Replace(sTmp, "|", "/")
        Command_Args.sRet = Command_Args.sRet & sTmp
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
    End Sub

    'Clients====================================================================================================

    Protected Sub OtherCommand_GetINISetting(ByVal Command_Args As Command_Data)
        Dim sFile As String
        Dim sRet As String
        Try
            ' The caller has already split the request into dataArray. Field 3 is the section,
            ' field 4 the key and field 5 the file name. A request with fewer than six fields
            ' throws, which is logged, and no reply is sent.
            Call WriteDebug("", "Got GetINISetting request data from " & Command_Args.sender.Name & " : " & Join(Command_Args.dataArray, "|"))
            ' An empty file field selects settings.ini.
            If Command_Args.dataArray(5) = "" Then
                sFile = "settings.ini"
            Else
                sFile = Command_Args.dataArray(5)
            End If
            ' A rejected file name gets an empty value, the same reply a missing key produces
            ' through the "" default below. The client cannot tell the two apart.
            If Not IsIniNameInsideConfig(sFile) Then
                Call WriteDebug("HSTouch Server", "ERROR: Invalid INI file name in OtherCommand_GetINISetting: " & sFile)
                Command_Args.sender.SendData(Command_Args.id & "|" & Chr(2))
                Exit Sub
            End If
            sRet = CStr(hs.GetINISetting(Command_Args.dataArray(3), Command_Args.dataArray(4), "", sFile))
            Command_Args.sender.SendData(Command_Args.id & "|" & sRet & Chr(2))
        Catch ex As Exception
            Call WriteDebug("HSTouch Server", "ERROR: Exception in OtherCommand_GetINISetting: " & ex.Message)
        End Try
    End Sub

    Private Function IsIniNameInsideConfig(ByVal sFile As String) As Boolean
        If System.IO.Path.IsPathRooted(sFile) Then Return False
        ' The base is the current directory, fully resolved, with exactly one trailing separator.
        ' The separator keeps a sibling folder whose name only begins with the base name, such as
        ' "ConfigOld" next to "Config", from passing the prefix test.
        Dim sBase As String = System.IO.Path.GetFullPath(Environment.CurrentDirectory).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        ' Combining with the base and resolving collapses any ".." segments. For example,
        ' "sub\a.ini" stays under the base, while "..\a.ini" resolves to the parent folder and
        ' fails the StartsWith test.
        Dim sFull As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(sBase, sFile))
        Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
    End Function


    Protected Sub OtherCommand_LoadConfig(ByVal Command_Args As Command_Data)
        Dim sCli As String
        Dim ClientObj As ClientConnection
        Dim desc As DictionaryEntry
        Dim fnd As Boolean
        Try
            ' Relays the request to the first live client whose Name equals field 3.
            For Each desc In Me.ClientTable
                ClientObj = desc.Value
                If Not ClientObj Is Nothing Then
                    If Not ClientObj.ReadyToRemove And ClientObj.Connected And ClientObj.Name = Command_Args.dataArray(3) Then
                        fnd = True
                        ' Blanking fields 0 and 1 makes the joined text start with "||", and
                        ' Substring(2) removes those two characters. For example,
                        ' {"7","LoadConfig","x","Pad1"} becomes "||x|Pad1" and is forwarded as
                        ' "x|Pad1".
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        sCli = Join(Command_Args.dataArray, "|")
                        ClientObj.SendData(sCli.Substring(2) & Chr(2))
                        ' The result of SendData is not checked here, so "ok" only means that a
                        ' matching client was found. The reply repeats the id after the word "ok".
                        Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                        Exit For
                    End If
                End If
            Next
            ' No live client with that name produces "error" followed by the id. An exception in
            ' this handler is only logged, and no reply is sent.
            If Not fnd Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            End If
        Catch ex As Exception
            Call WriteDebug("HSTouch Server", "ERROR: Exception in OtherCommand_LoadConfig:" & ex.Message)
        End Try
    End Sub

    Protected Sub OtherCommand_RestartClient(ByVal Command_Args As Command_Data)
        Dim sCli As String
        Dim ClientObj As ClientConnection
        Dim desc As DictionaryEntry
        Dim fnd As Boolean
        Try
            For Each desc In Me.ClientTable
                ClientObj = desc.Value
                If Not ClientObj Is Nothing Then
                    ' Matches a client on field 3 as LoadConfig does. Here, though, the reply
                    ' depends on whether SendData reported success, and an exception also sends
                    ' "error".
                    If Not ClientObj.ReadyToRemove And ClientObj.Connected And ClientObj.Name = Command_Args.dataArray(3) Then
                        fnd = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        sCli = Join(Command_Args.dataArray, "|")
                        Call WriteDebug("", "Restarting client " & ClientObj.Name)
                        If ClientObj.SendData(sCli.Substring(2) & Chr(2)) = False Then
                            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
                        Else
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                        End If
                        Exit For
                    End If
                End If
            Next
            If Not fnd Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            End If
        Catch ex As Exception
            Call WriteDebug("HSTouch Server", "ERROR: Exception in OtherCommand_RestartClient " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
        End Try
    End Sub

    Protected Sub OtherCommand_SendMessage(ByVal Command_Args As Command_Data)
        Dim sCli As String
        Dim ClientObj As ClientConnection
        Dim desc As DictionaryEntry
        Dim fnd As Boolean
        Dim failed As Boolean
        Try
            For Each desc In Me.ClientTable
                ClientObj = desc.Value
                If Not ClientObj Is Nothing Then
                    ' Field 5 names the target client, or is the literal "BROADCAST" to reach
                    ' every live client.
                    If Not ClientObj.ReadyToRemove And ClientObj.Connected And (ClientObj.Name = Command_Args.dataArray(5) Or Command_Args.dataArray(5) = "BROADCAST") Then
                        fnd = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        ' The outgoing text is rebuilt from fields 3 and 4 under a "BROADCAST"
                        ' header, whether it goes to one client or to all. The blanked fields 0
                        ' and 1 play no part in it.
                        sCli = "BROADCAST|" & Command_Args.dataArray(3) & "|" & Command_Args.dataArray(4) & "|"
                        If ClientObj.SendData(sCli & Chr(2)) = False Then failed = True
                        ' A named target stops the loop at the first match. A broadcast keeps
                        ' going, and failed stays set once any send fails.
                        If Command_Args.dataArray(5) <> "BROADCAST" Then Exit For
                    End If
                End If
            Next
            ' A broadcast to three clients where one send fails replies "error", even though two
            ' clients received the message.
            If Not fnd Or failed Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            Else
                Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
            End If
        Catch ex As Exception
            Call WriteDebug("HSTouch Server", "ERROR: Exception in OtherCommand_SendMessage " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
        End Try
    End Sub

    Protected Sub OtherCommand_SendFile(ByVal Command_Args As Command_Data)
        Dim sCli As String
        Dim ClientObj As ClientConnection
        Dim desc As DictionaryEntry
        Dim fnd As Boolean
        Try
            For Each desc In Me.ClientTable
                ClientObj = desc.Value
                If Not ClientObj Is Nothing Then
                    ' Same relay as RestartClient, but the target client name is read from field 4
                    ' instead of field 3.
                    If Not ClientObj.ReadyToRemove And ClientObj.Connected And ClientObj.Name = Command_Args.dataArray(4) Then
                        fnd = True
                        Command_Args.dataArray(0) = ""
                        Command_Args.dataArray(1) = ""
                        sCli = Join(Command_Args.dataArray, "|")
                        If ClientObj.SendData(sCli.Substring(2) & Chr(2)) = False Then
                            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
                        Else
                            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
                        End If
                        Exit For
                    End If
                End If
            Next
            If Not fnd Then
                Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
            End If
        Catch ex As Exception
            Call WriteDebug("HSTouch Server", "ERROR: Exception in OtherCommand_SendFile " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|error" & Command_Args.id & Chr(2))
        End Try
    End Sub


    Protected Sub OtherCommand_Clients(ByVal Command_Args As Command_Data)
        Dim ClientObj As ClientConnection
        Dim sAns As String
        Dim desc As DictionaryEntry
        Try
            sAns = ""
            For Each desc In Me.ClientTable
                ClientObj = desc.Value
                If Not ClientObj Is Nothing Then
                    If Not ClientObj.ReadyToRemove And ClientObj.Connected Then
                        Call WriteDebug("", ClientObj.Name & ":" & ClientObj.RemoteIPAddress.ToString & " is connected, adding to the list")
                        If sAns = "" Then
                            ' Each live client becomes five Chr(3)-separated fields: name, remote
                            ' IP, numeric client type, version and numeric platform. Clients are
                            ' separated by vbCr, and the first record has no leading separator.
                            sAns = ClientObj.Name & Chr(3) & ClientObj.RemoteIPAddress.ToString & Chr(3) & CInt(ClientObj.Client_Type) & Chr(3) & ClientObj.Client_Version & Chr(3) & CInt(ClientObj.Client_Platform)
                        Else
                            sAns = sAns & vbCr & ClientObj.Name & Chr(3) & ClientObj.RemoteIPAddress.ToString & Chr(3) & CInt(ClientObj.Client_Type) & Chr(3) & ClientObj.Client_Version & Chr(3) & CInt(ClientObj.Client_Platform)
                        End If
                    Else
                        ' Clients that are ReadyToRemove or no longer Connected are logged here
                        ' but left out of the reply.
                        Call WriteDebug("", ClientObj.Name & ":" & ClientObj.RemoteIPAddress.ToString & " is NOT connected, not adding to the list")
                    End If
                End If
            Next
            ' With no live clients, the reply is just "id|" and Chr(2). An exception while
            ' building the list is only logged, and no reply is sent.
            Command_Args.sender.SendData(Command_Args.id & "|" & sAns & Chr(2))
        Catch ex As Exception
            Call WriteDebug("HSTouch Server ERROR", "Exception in Clients line " & Erl.ToString & " : " & ex.Message)
        End Try
    End Sub


End Class ' HSTServer
