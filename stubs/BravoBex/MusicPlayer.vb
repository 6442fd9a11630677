' Music plug-in stand-in: a small music plug-in (capability 32) that the BravoBex stand-in loads.
' Its players play from the library in music.txt of the root folder: the commands really change a
' player's state and the server reads it back. With [Music] RaisesGenericCallbacks=True in
' settings.ini it tells the host of each change by a generic event instead of being polled.

Public Class Track
    Public name As String
    Public artist As String
    Public album As String
    Public genre As String
    Public length As String
    Public playlists() As String
End Class

Public Class MusicPlugin
    Friend hs As Object
    Friend Library As New List(Of Track)
    Private ReadOnly Players As New List(Of MusicPlayer)

    Public ReadOnly Property Name As String = "Stand-in Music"
    Public ReadOnly Property RaisesGenericCallbacks As Boolean
        Get
            Return hs.GetINISetting("Music", "RaisesGenericCallbacks", "False", "settings.ini")
        End Get
    End Property

    Public Function Capabilities() As Integer
        Return 32
    End Function

    Public Function AccessLevel() As Short
        Return 1
    End Function

    Public Sub RegisterCallback(ByRef frm As Object)
        hs = frm.GetHSIface()
    End Sub

    ''' <summary>
    ''' Loads the library (Artist, Album, Track, Genre, Length, Playlists a row) and makes the players.
    ''' </summary>
    Public Function InitIO(ByVal port As Integer) As String
        For Each line As String In IO.File.ReadAllLines("music.txt").Where(Function(l) l <> "" AndAlso Not l.StartsWith("#"))
            Dim f() As String = line.Split(vbTab)
            Library.Add(New Track With {.artist = f(0), .album = f(1), .name = f(2), .genre = f(3), .length = f(4), .playlists = f(5).Split(","c)})
        Next
        Players.Add(New MusicPlayer(Me, 1, "Living Room"))
        Players.Add(New MusicPlayer(Me, 2, "Kitchen"))
        Return ""
    End Function

    Public Sub ShutdownIO()
    End Sub

    Public Function NumInstances() As Integer
        Return Players.Count
    End Function

    Public Function GetMusicAPI(ByVal instance As Integer) As Object
        Return Players(instance - 1)
    End Function

    Public Function GetInstanceName(ByVal instance As Integer) As String
        Return Players(instance - 1).InstanceName
    End Function

    ''' <summary>
    ''' Its zones are its players.
    ''' </summary>
    Public Function GetMultiZoneAPI() As Object
        Return Me
    End Function

    Public Function GetZoneCount() As Integer
        Return Players.Count
    End Function

    Public Function GetZoneNames() As String()
        Return Players.Select(Function(p) p.InstanceName).ToArray
    End Function
End Class

Public Class MusicPlayer
    Private ReadOnly Owner As MusicPlugin
    Private ReadOnly Instance As Integer
    Public ReadOnly InstanceName As String
    Private Current As New List(Of Track)
    Private Index As Integer
    Private Stream As String = ""
    Private Started As Date

    Public PlayerState As Integer = 2 ' 1 playing, 2 stopped, 3 paused
    Public Volume As Integer = 50
    Public PlayerMute As Boolean
    Public Shuffle As Integer
    Public Repeat As Integer
    Public LibLoading As Boolean = False

    Friend Sub New(ByVal owner As MusicPlugin, ByVal instance As Integer, ByVal name As String)
        Me.Owner = owner
        Me.Instance = instance
        InstanceName = name
    End Sub

    Private Function Playing() As Track
        Return If(PlayerState <> 2 AndAlso Index < Current.Count, Current(Index), New Track)
    End Function

    Public ReadOnly Property PlayerPosition As Integer
        Get
            Return If(PlayerState = 1, CInt((Now - Started).TotalSeconds), 0)
        End Get
    End Property

    Public ReadOnly Property CurrentTrack As String
        Get
            Return Playing.name
        End Get
    End Property

    Public ReadOnly Property CurrentArtist As String
        Get
            Return Playing.artist
        End Get
    End Property

    Public ReadOnly Property CurrentAlbum As String
        Get
            Return Playing.album
        End Get
    End Property

    Public ReadOnly Property CurrentAlbumArtPath As String
        Get
            Return If(Playing.album = "", "", "/images/albums/" & Playing.album & ".jpg")
        End Get
    End Property

    Public ReadOnly Property CurrentStreamTitle As String
        Get
            Return If(PlayerState = 2, "", Stream)
        End Get
    End Property

    Public Function GetCurrentPlaylist() As Track()
        Return Current.ToArray
    End Function

    ''' <summary>
    ''' Tells the host of a change (1 song, 2 play state, 3 playlist) when the plug-in raises generic events.
    ''' </summary>
    Private Sub Changed(ByVal what As Integer)
        If Owner.RaisesGenericCallbacks Then Owner.hs.RaiseHSEvent(New Object() {32768, Owner.Name, Instance, InstanceName, what})
    End Sub

    Private Sub PlayAt(ByVal i As Integer)
        If i < 0 Or i >= Current.Count Then Throw New ArgumentOutOfRangeException("i", "No entry " & i & " in the playlist")
        Index = i
        PlayerState = 1
        Started = Now
        Changed(1)
    End Sub

    ''' <summary>
    ''' Carries out a player_control_values number.
    ''' </summary>
    Public Sub PlayerControl(ByVal command As Integer)
        Select Case command
            Case 1, 4 : PlayerState = 1 : Changed(2)
            Case 2 : PlayerState = 2 : Changed(2)
            Case 3 : PlayerState = 3 : Changed(2)
            Case 5 : Volume = Math.Min(100, Volume + 10)
            Case 6 : Volume = Math.Max(0, Volume - 10)
            Case 7 : PlayAt(Index + 1)
            Case 8 : PlayAt(Index - 1)
            Case 9, 10 : PlayerMute = (command = 9)
            Case 11 To 15 ' visuals: there is no screen
            Case Else : Throw New ArgumentOutOfRangeException("command", "No player command " & command)
        End Select
    End Sub

    ''' <summary>
    ''' Plays what a player_selections value picks: the library's tracks that match the fields it
    ''' names (a playlist and track start the playlist at that track), or the URL as a stream.
    ''' </summary>
    Public Sub PlaySelection(ByVal selection As Integer, ByVal artist As String, ByVal album As String, ByVal track As String, ByVal genre As String, ByVal playlist As String, ByVal url As String)
        Dim uses As String = Choose(selection, "T", "B", "A", "BT", "AT", "AB", "ABT", "P", "P", "G", "", "U")
        If uses Is Nothing Then Throw New ArgumentOutOfRangeException("selection", "No selection " & selection)
        Stream = ""
        If uses = "U" Then
            Stream = url
            Current = New List(Of Track)
            PlayerState = 1
            Changed(3)
            Exit Sub
        End If
        Dim list As List(Of Track) = Owner.Library.Where(Function(t) (Not uses.Contains("A") OrElse t.artist = artist) AndAlso (Not uses.Contains("B") OrElse t.album = album) AndAlso (Not uses.Contains("T") OrElse t.name = track) AndAlso (Not uses.Contains("G") OrElse t.genre = genre) AndAlso (Not uses.Contains("P") OrElse t.playlists.Contains(playlist))).ToList
        If list.Count = 0 Then Throw New ArgumentException("Nothing in the library matches")
        Current = list
        Changed(3)
        PlayAt(If(selection = 9, Math.Max(0, list.FindIndex(Function(t) t.name = track)), 0))
    End Sub

    Public Sub PlayPlaylistIndex(ByVal index As Integer)
        PlayAt(index)
    End Sub

    Public Function GetArtists() As String()
        Return Owner.Library.Select(Function(t) t.artist).Distinct.ToArray
    End Function

    Public Function GetAlbums() As String()
        Return Owner.Library.Select(Function(t) t.album).Distinct.ToArray
    End Function

    Public Function GetTracks() As String()
        Return Owner.Library.Select(Function(t) t.name).Distinct.ToArray
    End Function

    Public Function GetGenres() As String()
        Return Owner.Library.Select(Function(t) t.genre).Distinct.ToArray
    End Function

    Public Function GetPlaylists() As String()
        Return Owner.Library.SelectMany(Function(t) t.playlists).Where(Function(p) p <> "").Distinct.ToArray
    End Function
End Class
