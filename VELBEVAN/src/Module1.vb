' Shared state and helpers for a plug-in that runs inside a late-bound host object, hs, and serves
' remote clients through the HSTServer instance it creates. InitHW is the entry point: it
' enumerates this interface's devices and then starts HSTServer, which the timers and the RSS code
' need before they can send anything. Get_Music_Plugs finds music players and stores each one as a
' clsMusicAPIHold, keyed "K<plug>_<instance>". A clsMusicTimers per player polls it and pushes
' MUSICCHANGE messages, and GetMusicAPI resolves a client's plug and player numbers to one of
' these entries. GetRSSData fetches and caches feeds in RSSItems under RSSLockObj, and a
' background thread re-polls them and pushes RSSDATACHANGE messages. Messages to clients are
' pipe-separated text that ends with Chr(2).
Imports System.Net.Sockets
Imports SpeechLib
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Xml
Imports System.IO
Imports System.Web
Imports System.Net
Imports Microsoft.Win32

Module Module1
    Public ConnectionKeyNum As Integer = 1
    ''' <summary>
    ''' Late-bound host object. Every member used on it (writelog, DeviceExists, GetINISetting and
    ''' the rest) is resolved at run time, so a misspelled member only fails when that line runs.
    ''' </summary>
    Public hs
    ''' <summary>
    ''' Created by InitHW. The thermostat timer, the time timer, the music change notices and the
    ''' RSS thread all call through it, so they depend on InitHW having succeeded.
    ''' </summary>
    Public HST_Server As HSTServer

    Public Const IFACE_NAME As String = "HSTouch Server"
    ''' <summary>
    ''' InitHW returns an empty string at once, without creating devices or the server, if any of
    ''' the three Enabled flags below is True.
    ''' </summary>
    Public isHomeTroller As Boolean
    Public gX10Enabled As Boolean
    Public gIREnabled As Boolean
    Public gIOEnabled As Boolean

    Public gShutDown As Boolean = False
    ''' <summary>
    ''' Late-bound object that GetDeviceCode asks for a free code with GetNextFreeIOCode when none
    ''' of the known base codes has a free slot.
    ''' </summary>
    Public callback
    ''' <summary>
    ''' A base code is one letter, optionally followed by a number, such as "Q" or "Q5".
    ''' GetDeviceCode splits it into the letter and the starting number.
    ''' </summary>
    Public gBaseCode As String
    ''' <summary>
    ''' Keys and values are the trimmed, upper-cased base codes of devices whose interface equals
    ''' IFACE_NAME. Because the list is sorted, GetByIndex(0) is the lowest code, and GetDeviceCode
    ''' removes entries as it runs through them.
    ''' </summary>
    Public colBaseCodes As New SortedList

    Public InterfaceVersion As Int16

    ' Debugging
    Public gDebug As Boolean = False
    ''' <summary>
    ''' WriteDebug compares this with ShowLogTypes.iNORMAL to choose between the host log and the
    ''' private log file.
    ''' </summary>
    Public iDebug As Int32 = 0

    Public DeviceChangeCheck As New SortedList

    Public HSCulture As System.Globalization.CultureInfo

    ''' <summary>
    ''' Device command and status codes, numbered 0 to 19 as written to a device's Status.
    ''' </summary>
    Public Const ALL_UNITS_OFF As Short = 0
    Public Const ALL_LIGHTS_ON As Short = 1
    Public Const UON As Short = 2
    Public Const UOFF As Short = 3
    Public Const UDIM As Short = 4
    Public Const UBRIGHT As Short = 5
    Public Const ALL_LIGHTS_OFF As Short = 6
    Public Const EXTENDED_CODE As Short = 7
    Public Const HAIL_REQUEST As Short = 8
    Public Const HAIL_ACK As Short = 9
    Public Const PRESET_DIM_1 As Short = 10
    Public Const PRESET_DIM_2 As Short = 11
    Public Const X_DATA_XFER As Short = 12
    Public Const STATUS_ON As Short = 13
    Public Const STATUS_OFF As Short = 14
    Public Const STATUS_REQUEST As Short = 15
    Public Const DIM_TO_OFF As Short = 16
    Public Const NO_X10 As Short = 17
    Public Const X10_ANY As Short = 18
    Public Const VALUE_SET As Short = 19

    ''' <summary>
    ''' I/O type codes for a device's iotype.
    ''' </summary>
    Public Const IOTYPE_INPUT As Short = 0
    Public Const IOTYPE_OUTPUT As Short = 1
    Public Const IOTYPE_ANALOG_INPUT As Short = 2
    Public Const IOTYPE_VARIABLE As Short = 3
    Public Const IOTYPE_CONTROL As Short = 4

    ''' <summary>
    ''' Error result codes.
    ''' </summary>
    Public Const ERR_NONE As Short = 0
    Public Const ERR_SEND As Short = 1
    Public Const ERR_INIT As Short = 2

    ''' <summary>
    ''' User-interface element kinds, numbered from 1.
    ''' </summary>
    Public Const UI_DROP_LIST As Short = 1
    Public Const UI_TEXT_BOX As Short = 2
    Public Const UI_CHECK_BOX As Short = 3
    Public Const UI_BUTTON As Short = 4
    Public Const UI_LABEL As Short = 5

    ''' <summary>
    ''' Control attribute flags.
    ''' </summary>
    Public Const CATTR_NO_EDIT As Short = 1
    Public Const CATTR_ALLOW_TEXT_ENTRY As Short = 2

    ''' <summary>
    ''' Bit flags tested against a plug-in's Capabilities with And. Get_Music_Plugs keeps only
    ''' plug-ins whose value has the 32 bit set.
    ''' </summary>
    Public Const CA_MUSIC As Integer = 32
    Public Const CA_THERM As Integer = 16

    ''' <summary>
    ''' Player control commands, numbered from 1.
    ''' </summary>
    <Serializable()> Public Enum player_control_values
        player_play = 1
        player_stop = 2
        player_pause = 3
        player_unpause = 4
        player_volume_up = 5
        player_volume_down = 6
        player_next = 7
        player_prev = 8
        player_mute = 9
        player_unmute = 10
        player_enable_visuals = 11
        player_hide_video = 12
        player_enable_fullscreen_visuals = 13
        player_disable_fullscreen_visuals = 14
        player_disable_visuals = 15
    End Enum

    <Serializable()> Public Enum repeat_modes
        repeat_off
        repeat_one
        repeat_all
    End Enum

    ''' <summary>
    ''' SomethingChanged turns PlayStatusChanged, SongChanged and PlayList into codes 2, 1 and 3 in
    ''' MUSICCHANGE messages. Library has no branch there, so it sends nothing.
    ''' </summary>
    <Serializable()> Public Enum player_status_change
        SongChanged = 1
        PlayStatusChanged
        PlayList
        Library
    End Enum

    ''' <summary>
    ''' Do_Info_Check compares a player's PlayerState against these values. A state that cannot be
    ''' read is stored as 0, which matches none of them.
    ''' </summary>
    <Serializable()> Public Enum player_state_values
        playing = 1
        stopped
        paused
        forwarding
        rewinding
    End Enum

    ''' <summary>
    ''' Unknown_Nothing is declared last but has the value 0. The other members run from Track = 1
    ''' to URL = 12.
    ''' </summary>
    <Serializable()> Public Enum player_selections
        Track = 1
        Album
        Artist
        Album_Track
        Artist_Track
        Artist_Album
        Artist_Album_Track
        Playlist
        Playlist_Track
        Genre
        All_Tracks
        URL
        Unknown_Nothing = 0
    End Enum

    <Serializable()> Public Structure lib_cache_entry
        Dim artist As String
        Dim album As String
        Dim track_name As String
        Dim genre As String
        Dim index As Integer
        Dim kind As String
        Dim playlist_tracks As Microsoft.VisualBasic.Collection
        Dim URL As String
        Dim length As String
        Dim key As String
        Dim track_number As Integer
        Dim source As Integer
    End Structure

    ''' <summary>
    ''' One cached thermostat and sensor reading. The refresh timer uses only PluginName,
    ''' ThermostatNumber and SensorNumber to ask HST_Server for fresh data.
    ''' </summary>
    Public Structure ThermostatInfo
        Public KeyValue As String
        Public PluginName As String
        Public ThermostatNumber As Integer
        Public SensorNumber As Integer
        Public CurrentTemp As Double
        Public HeatSet As Double
        Public CoolSet As Double
        Public ModeSet As Integer
        Public FanMode As Integer
        Public HoldMode As Integer
        Public CurrentMode As Integer
        Public CurrentFan As Integer
        Public IsOperating As Boolean
    End Structure

    ''' <summary>
    ''' Links a client's network endpoint to the thermostat and sensor it follows.
    ''' </summary>
    Public Structure ThermostatSubscriptionItem
        Public KeyValue As String
        Public ConnectionID As System.Net.IPEndPoint
        Public PluginName As String
        Public ThermostatNumber As Integer
        Public SensorNumber As Integer
    End Structure

    Public ThermostatSubscriptions As New System.Collections.Specialized.HybridDictionary
    ''' <summary>
    ''' Values are boxed ThermostatInfo structures. ThermostatUpdateTimer_Elapsed enumerates all of
    ''' them every cycle.
    ''' </summary>
    Public ThermostatData As New System.Collections.Specialized.HybridDictionary

    ''' <summary>
    ''' Nested shim, so that calls to Application.DoEvents and Application.ProductVersion in this
    ''' project reach the Windows Forms versions.
    ''' </summary>
    Public Class Application
        Public Shared Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        Public Shared Function ProductVersion() As String
            Return System.Windows.Forms.Application.ProductVersion
        End Function
    End Class

    ''' <summary>
    ''' Snapshot of what was last playing: the album, artist, track, genre and playlist, a mode and
    ''' whether it was playing.
    ''' </summary>
    <Serializable()> Public Class LastMusic
        Public Album As String = ""
        Public Artist As String = ""
        Public Track As String = ""
        Public Genre As String = ""
        Public Playlist As String = ""
        Public iMode As Integer
        Public WasPlaying As Boolean = False
    End Class

    ''' <summary>
    ''' One playlist entry. Get_CurrentPlaylist joins these four fields, plus the entry's index,
    ''' with Chr(5).
    ''' </summary>
    <Serializable()> Public Class track_desc
        Public name As String
        Public artist As String
        Public album As String
        Public length As String
    End Class

    Friend Class MyDateObject
        Public MyDate As DateTime
    End Class

    ''' <summary>
    ''' Changes only forward slashes to backslashes; every other character is left as it is.
    ''' </summary>
    Public Function FixPath(ByVal path As String) As String
        Return path.Replace("/", "\")
    End Function


#Region "Music Timer Code"
    Friend WithEvents ThermostatUpdateTimer As New System.Timers.Timer
    ''' <summary>
    ''' Asks HST_Server to refresh every cached thermostat, then re-arms itself to run 15 seconds
    ''' later.
    ''' </summary>
    Private Sub ThermostatUpdateTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ThermostatUpdateTimer.Elapsed
        Dim I As Integer
        Dim tis As DictionaryEntry
        Dim ti As ThermostatInfo
        ' Stopping first keeps a slow refresh pass from overlapping the next tick; the timer is
        ' started again only at the end.
        ThermostatUpdateTimer.Stop()
        Do
            Try
                For Each tis In ThermostatData
                    ti = CType(tis.Value, ThermostatInfo)
                    HST_Server.ThermCommand_RefreshThermostatInfo(ti.PluginName, ti.ThermostatNumber, ti.SensorNumber)
                Next
                I = 0
            Catch ex As Exception
                If I < ThermostatData.Count Then
                    I += 1
                    Continue Do
                End If
            End Try
            Exit Do
        Loop
        ThermostatUpdateTimer.Interval = 15000
        ThermostatUpdateTimer.Start()
    End Sub

    Friend WithEvents TimeTimer As New System.Timers.Timer
    Private last_time As DateTime = Now
    ''' <summary>
    ''' Sends a time notice to clients once each time the clock's minute changes. How often it fires
    ''' depends on the Interval its starter sets.
    ''' </summary>
    Private Sub TimeTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimeTimer.Elapsed
        ' Only the minute field is compared. For example, 10:05 against 10:06 sends, while two
        ' checks in the same minute do not.
        If DateAndTime.DatePart(DateInterval.Minute, last_time) <> DateAndTime.DatePart(DateInterval.Minute, Now) Then
            last_time = Now
            ' The message carries the current time as Now.ToString in the host culture, followed
            ' by the Chr(2) message terminator.
            HST_Server.SendToWindowsWindowsCEClients("TIMECHANGE|" & Now.ToString & Chr(2))
        End If
    End Sub

#End Region

#Region "debug writing code"
    ''' <summary>
    ''' Serializes appends to the log file, because WriteDebug is called from timer threads and from
    ''' the RSS thread.
    ''' </summary>
    Private rwl As New Threading.ReaderWriterLock

    ''' <summary>
    ''' A non-empty mtype goes to the host log under that type, but only when iDebug equals iNORMAL.
    ''' An empty mtype reaches the host log only when gDebug is also on, under a fixed debug type.
    ''' Errors from the host log are swallowed.
    ''' </summary>
    Public Sub WriteDebug(ByVal mtype As String, ByVal txt As String)
        ' used to log info to HSTouch Server log file, but only if debugging is enabled
        Dim sFilename As String = ""
        Dim LogLine As String
        Dim ex As Exception
        If String.IsNullOrEmpty(txt) Then
            txt = ""
        End If
        Try
            If mtype <> "" Then
                If iDebug = ShowLogTypes.iNORMAL Then
                    hs.writelog(mtype, txt)
                End If
            Else
                If gDebug And (iDebug = ShowLogTypes.iNORMAL) Then
                    hs.writelog("HSTouch Server Debug", txt)
                End If
            End If
        Catch
        End Try

        ' File logging happens only when gDebug is on and iDebug is not iNORMAL, so in iNORMAL
        ' mode the text goes to the host log and never to the file.
        If Not gDebug Then Exit Sub
        If gDebug And (iDebug = ShowLogTypes.iNORMAL) Then Exit Sub
        sFilename = ""
        rwl.AcquireWriterLock(System.Threading.Timeout.Infinite)
        Try
            sFilename = gEXEPath & "\Logs\HSTouch_Server.log"
            ' Each line is a timestamp in 12-hour form with fractional seconds, then " ~ ", then
            ' the text and CRLF, appended to Logs\HSTouch_Server.log under gEXEPath.
            LogLine = Format$(Now, "hh:mm:ss:ffff") & " ~ " & txt & vbCrLf
            My.Computer.FileSystem.WriteAllText(sFilename, LogLine, True)
        Catch ex
            ' One failed write turns gDebug off for good and reports the failure once to the host
            ' log, so later calls stop trying the file.
            gDebug = False
            hs.writelog("HSTouch Server Error", "Unable to write to log file " & sFilename & ", disabling file logging. " & ex.Message)
        Finally
            rwl.ReleaseWriterLock()
        End Try

    End Sub
#End Region


    ''' <summary>
    ''' Under On Error Resume Next, a failing step is skipped and the next one still runs.
    ''' </summary>
    Private Sub InitDevices()
        On Error Resume Next
        EnumerateDevices()

        If gBaseCode Is Nothing Then gBaseCode = ""
        If gBaseCode = "" Then
            ' No base code set, so use the first one we find
            If colBaseCodes.Count > 0 Then
                ' With no base code configured, the alphabetically lowest code found on this
                ' interface's devices is used.
                gBaseCode = colBaseCodes.GetByIndex(0)
            End If
        End If
        CreateDevices()
    End Sub

    ''' <summary>
    ''' Walks the host's device enumerator and collects the base codes of devices that belong to
    ''' this interface. Devices returned as Nothing are skipped.
    ''' </summary>
    Public Sub EnumerateDevices()
        '   invoke enumerators to build collections of devices
        Dim PE As Object = hs.GetDeviceEnumerator

        ' Cleared first, so the list holds only codes seen in this pass.
        colBaseCodes.Clear()

        Try
            Do While Not PE.Finished
                Dim dv As Object = PE.GetNext
                If dv Is Nothing Then Continue Do
                If Trim(dv.interface) = IFACE_NAME Then
                    Dim code As String = dv.hc
                    ' Save a list of all the Base Codes for this Interface
                    If Not colBaseCodes.ContainsKey(code.Trim.ToUpper) Then colBaseCodes.Add(code.Trim.ToUpper, code.Trim.ToUpper)
                End If
            Loop
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception in EnumerateDevices: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first free device code, such as "Q7", where free means hs.DeviceExists returned
    ''' -1. It tries the given base code, then each code in colBaseCodes, and finally asks callback
    ''' for a new letter. It returns "" when callback reports -1.
    ''' </summary>
    Public Function GetDeviceCode(ByRef sCheck As String) As String
        Dim i As Int16 = 0
        Dim iStart As Int16 = 0
        Dim sCode As Int32 = -1
        Dim sFirst As String = ""

        Dim iTry As Int16 = -1
        Dim bStartAtOne As Boolean = False
        If Not sCheck Is Nothing Then sFirst = sCheck.Trim
        Do
            If sFirst = "" Then
                If colBaseCodes.Count > 0 Then
                    sFirst = colBaseCodes.GetByIndex(0)
                End If
            End If

            If sFirst Is Nothing Then Exit Do
            If Len(sFirst.Trim) = 0 Then Exit Do
            ' For example, "Q5" gives the letter Q and a start of 5, while "Q" alone starts at 1.
            ' The candidates tried are then Q5 to Q99.
            If Len(sFirst.Trim) > 1 Then
                iStart = Val(Mid(sFirst.Trim, 2))
            Else
                iStart = 1
            End If
            sFirst = Left(sFirst, 1)

            For i = iStart To 99
                iTry = hs.DeviceExists(sFirst.ToUpper & i.ToString)
                If iTry = -1 Then Return sFirst.ToUpper & i.ToString
            Next
            If colBaseCodes.Count = 0 Then Exit Do

            ' After the first failed attempt, the first base code is kept for one more try. After
            ' each later failure it is removed, so the next pass reads the new first entry. The
            ' removal changes colBaseCodes itself.
            If bStartAtOne Then
                Try
                    colBaseCodes.RemoveAt(0)
                Catch ex As Exception
                End Try
            Else
                bStartAtOne = True
            End If

            If colBaseCodes.Count = 0 Then Exit Do
            sFirst = ""
        Loop
        ' Used only when every candidate is taken. The returned number is turned into a letter
        ' with Chr, stored as gBaseCode, and the result is that letter followed by 1.
        sCode = callback.GetNextFreeIOCode
        If sCode = -1 Then
            WriteDebug("HSTouch Server Error", "Sorry, all device codes used.")
            Return ""
        Else
            gBaseCode = Chr(sCode)
        End If
        Return gBaseCode & "1"

    End Function

    Public Sub CreateDevices()
        Dim dvOrig As Int16
        Dim oDev
        Dim s As String = ""
        Dim devdv As Int16

        On Error Resume Next
        Return


        If colBaseCodes.Count > 0 Then Exit Sub

        gBaseCode = GetDeviceCode(gBaseCode)

        If gBaseCode = "" Then Exit Sub
        If Len(gBaseCode) > 1 Then
            dvOrig = Val(Mid(gBaseCode, 2))
            gBaseCode = Left(gBaseCode, 1)
        Else
            dvOrig = 1
        End If

        If InterfaceVersion < 3 Then
            devdv = hs.NewDevice("Acme Panel Status")
            oDev = hs.GetDevice(devdv)
        Else
            Dim devexists As Integer = hs.NewDeviceRef("Acme Panel Status")
            oDev = hs.GetDeviceByRef(devexists)
        End If


        oDev.location = IFACE_NAME
        oDev.hc = gBaseCode
        Dim dv As String = dvOrig.ToString
        oDev.dc = dv
        oDev.interface = IFACE_NAME
        oDev.Status = NO_X10
        oDev.misc = 0
        oDev.dev_type_string = "Panel Status"
        oDev.iotype = IOTYPE_CONTROL
        oDev.buttons = "HSTouch Server" & Chr(2) & "Arm" & Chr(1) & "HSTouch Server" & Chr(2) & "Disarm"

        hs.SetDeviceString(oDev.hc & oDev.dc, "No Connection")
        dvOrig = dvOrig + 1
        gBaseCode = gBaseCode & dvOrig.ToString
    End Sub

    ''' <summary>
    ''' A non-empty return value is an error message for the host; an empty string means success or
    ''' that initialisation was skipped. The host's InterfaceVersion must be at least 2.
    ''' </summary>
    Public Function InitHW(ByRef port As Integer) As String
        If gX10Enabled Or gIREnabled Or gIOEnabled Then Return ""
        Dim iFaceVer As Int16 = hs.InterfaceVersion
        If iFaceVer < 2 Then
            Return ("Newer version of BravoBex required to run HSTouch Server")
        End If

        Call InitDevices()
        Try
            HST_Server = New HSTServer
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception starting Client Server: " & ex.Message)
            Return ("Exception starting Client Server: " & ex.Message)
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Returns -1 for Nothing, for blank text and for non-numeric text, which is the same as the
    ''' result for the text "-1". Val returns a Double, and the implicit Integer conversion rounds
    ''' it, so "3.7" gives 4.
    ''' </summary>
    Friend Function GetStringNumber(ByVal sIn As String) As Integer
        If sIn Is Nothing Then Return -1
        If sIn.Trim = "" Then Return -1
        If Not (IsNumeric(sIn)) Then Return -1
        Dim iOut As Integer = -1
        Try
            iOut = Val(sIn.Trim)
        Catch ex As Exception
            iOut = -1
        End Try
        Return iOut
    End Function

    ''' <summary>
    ''' The same rules as GetStringNumber but with no rounding, so "3.7" gives 3.7 and bad input
    ''' gives -1.
    ''' </summary>
    Friend Function GetStringDouble(ByVal sIn As String) As Double
        If sIn Is Nothing Then Return -1
        If sIn.Trim = "" Then Return -1
        If Not (IsNumeric(sIn)) Then Return -1
        Dim dOut As Double = -1
        Try
            dOut = Val(sIn.Trim)
        Catch ex As Exception
            dOut = -1
        End Try

        Return dOut
    End Function

    ''' <summary>
    ''' Lists the .vb, .vbs, .txt and .js files directly inside gEXEPath\scripts, with subfolders
    ''' not searched, and returns the bare file names. A missing folder or any error gives "".
    ''' </summary>
    Friend Function GetScripts() As String
        ' Fetches a string of script file names to the client
        Dim files As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
        Dim file_data() As String = {"*.vb", "*.vbs", "*.txt", "*.js"}
        Try
            Try
                files = My.Computer.FileSystem.GetFiles(gEXEPath & "\scripts\", FileIO.SearchOption.SearchTopLevelOnly, file_data)
            Catch ex As Exception
            End Try
            Dim data As New System.Collections.Generic.List(Of String)
            If Not files Is Nothing Then
                If files.Count > 0 Then
                    For Each file As String In files
                        If Not file Is Nothing Then
                            If file.Trim <> "" Then
                                Try
                                    file = System.IO.Path.GetFileName(file)
                                    data.Add(file)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Next
                End If
            End If
            If data.Count = 0 Then Return ""
            Dim sPayload() As String = data.ToArray
            ' Names are separated by Chr(3), for example "a.vb" & Chr(3) & "b.js".
            Return Join(sPayload, Chr(3))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ' Music Plug and API code
    Public Structure MusicPlug
        ''' <summary>
        ''' One plug-in whose Capabilities include the music bit. PINum is its position, counting
        ''' from 1, among music plug-ins only, in the order the host lists them.
        ''' </summary>
        Dim Name As String
        Dim PI As Object
        Dim MZone As Object
        Dim PINum As Integer
    End Structure
    ''' <summary>
    ''' Keyed "K" plus PINum, for example "K1", "K2".
    ''' </summary>
    Public MusicPlugs As New SortedList
    Public ThermPlugs As New SortedList
    ''' <summary>
    ''' Keyed "K&lt;PINum&gt;_&lt;instance&gt;" and holding clsMusicAPIHold objects. Because the
    ''' keys sort as strings, "K10_1" comes before "K2_1".
    ''' </summary>
    Public MusicAPIs As New SortedList

    ''' <summary>
    ''' Rebuilds MusicPlugs and MusicAPIs from the host's plug-in list and makes sure each player
    ''' instance has a running poll timer in MusicTimers. Every late-bound read is wrapped, so a
    ''' plug-in that lacks a member gets a default instead of stopping the scan.
    ''' </summary>
    Friend Sub Get_Music_Plugs()
        If MusicPlugs Is Nothing Then MusicPlugs = New SortedList
        If MusicAPIs Is Nothing Then MusicAPIs = New SortedList
        MusicAPIs.Clear()
        MusicPlugs.Clear()
        Dim Caps As Integer
        Dim colPlugs As Microsoft.VisualBasic.Collection
        Dim PICount As Integer
        Dim Instances As Integer
        Dim MAPI As clsMusicAPIHold
        Dim MP As MusicPlug
        Dim MZone As Object
        Dim objPI As Object
        Dim PIName As String
        Dim objAPI As Object
        Dim Inst As Integer
        Dim InstName As String
        Dim sKey As String
        Dim MT As clsMusicTimers
        Dim newMT As clsMusicTimers
        Dim bNotify As Boolean
        Try
            colPlugs = Nothing
            Try
                colPlugs = hs.GetPluginsEx
            Catch ex As Exception
                colPlugs = Nothing
            End Try
            If colPlugs Is Nothing Then Exit Sub
            If colPlugs.Count = 0 Then Exit Sub
            objPI = Nothing
            PICount = 0
            PIName = ""
            MZone = Nothing
            For Each objPI In colPlugs
                If objPI Is Nothing Then Continue For
                Try
                    Caps = objPI.Capabilities
                Catch ex As Exception
                    Caps = 0
                End Try
                ' Only the 32 bit matters; other capability bits may also be set.
                If (Caps And CA_MUSIC) = CA_MUSIC Then
                    PICount += 1
                    MP = New MusicPlug
                    Try
                        PIName = objPI.Name
                    Catch ex As Exception
                        PIName = ""
                    End Try
                    MP.Name = PIName
                    MP.PI = objPI
                    Try
                        MZone = objPI.GetMultiZoneAPI
                    Catch ex As Exception
                        MZone = Nothing
                    End Try
                    MP.MZone = MZone
                    MP.PINum = PICount
                    MusicPlugs.Add("K" & PICount.ToString, MP)
                    objAPI = Nothing
                    Inst = 0
                    InstName = ""
                    Try
                        Instances = objPI.NumInstances
                    Catch ex As Exception
                        Instances = 0
                    End Try
                    If Instances > 0 Then
                        ' Instances are numbered from 1 up to NumInstances, and the same numbers
                        ' are passed to GetMusicAPI and GetInstanceName.
                        For Inst = 1 To Instances
                            MAPI = New clsMusicAPIHold
                            Try
                                objAPI = objPI.GetMusicAPI(Inst)
                            Catch ex As Exception
                                objAPI = Nothing
                            End Try
                            If Not objAPI Is Nothing Then
                                Try
                                    MAPI.API = objAPI
                                Catch ex As Exception
                                    WriteDebug("HSTouch Server Error", "Exception loading music plug-in: " & ex.Message)
                                    Continue For
                                End Try
                                Try
                                    InstName = objPI.GetInstanceName(Inst)
                                Catch ex As Exception
                                    InstName = ""
                                End Try
                                ' For example, the second instance of the first music plug-in is
                                ' "K1_2". The same key is used in MusicAPIs and MusicTimers.
                                sKey = "K" & PICount.ToString & "_" & Inst.ToString
                                MAPI.APINum = Inst
                                MAPI.APIName = InstName
                                MAPI.PINum = PICount
                                MAPI.PIName = PIName
                                MusicAPIs.Add(sKey, MAPI)
                                WriteDebug("", "Adding music API: " & sKey)
                                Try
                                    ' MusicTimers is not cleared here, so a player that has a
                                    ' timer from an earlier call just has it restarted. An entry
                                    ' holding Nothing is replaced with a new timer.
                                    If MusicTimers.ContainsKey(sKey) Then
                                        MT = MusicTimers.Item(sKey)
                                        If MT Is Nothing Then
                                            MT = New clsMusicTimers(MAPI)
                                            Try
                                                MusicTimers.Remove(sKey)
                                            Catch ex As Exception
                                            End Try
                                            Try
                                                MusicTimers.Add(sKey, MT)
                                            Catch ex As Exception
                                            End Try
                                        End If
                                        MT.MTimer.Interval = 1500
                                        MT.MTimer.Enabled = True
                                        MT.MTimer.Start()
                                        Continue For
                                    End If
                                    ' A plug-in whose RaisesGenericCallbacks is True is marked
                                    ' SupportsNotify. Its timer still ticks, but MTimer_Elapsed
                                    ' then skips polling.
                                    bNotify = False
                                    Try
                                        bNotify = objPI.RaisesGenericCallbacks
                                    Catch ex As Exception
                                        bNotify = False
                                    End Try
                                    newMT = New clsMusicTimers(MAPI)
                                    newMT.SupportsNotify = bNotify
                                    Try
                                        MusicTimers.Add(sKey, newMT)
                                    Catch ex As Exception
                                    End Try
                                    newMT.MTimer.Interval = 1500
                                    newMT.MTimer.Enabled = True
                                    newMT.MTimer.Start()
                                Catch ex As Exception
                                End Try
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            WriteDebug("HSTouch Server Warning", "Could not enumerate Music API instances: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Searches every cached player for the instance number and for a name that matches after
    ''' trimming and ignoring case. The plug-in is not considered, so when two plug-ins match, the
    ''' one first in key order is returned. Nothing means no match.
    ''' </summary>
    Friend Function GetMusicAPIFromPlug(ByVal APINum As Integer, ByVal APIName As String) As clsMusicAPIHold
        Dim MAPI As clsMusicAPIHold = Nothing
        Dim I As Integer
        For I = 0 To MusicAPIs.Count - 1
            MAPI = MusicAPIs.GetByIndex(I)
            If Not MAPI Is Nothing Then
                If MAPI.APINum = APINum And MAPI.APIName.Trim.ToLower = APIName.Trim.ToLower Then
                    Return MAPI
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' parts(0) is the plug-in number and parts(1) the instance number, both counted from 1. On
    ''' success MMAPI is set. On failure MMAPI is Nothing, and in most failure cases the client is
    ''' sent "&lt;ID&gt;|-999|ERROR" with the terminator. Fewer than two parts returns without any
    ''' reply.
    ''' </summary>
    Friend Sub GetMusicAPI(ByRef parts() As String, ByRef sender As ClientConnection, ByVal ID As Integer, ByRef MMAPI As clsMusicAPIHold)
        MMAPI = Nothing
        If parts Is Nothing Then Exit Sub
        If parts.Length < 2 Then Exit Sub
        ' Loads the player lists on first use.
        If MusicAPIs.Count = 0 Then Get_Music_Plugs()
        Dim PlayerID As Integer
        Dim PlugID As Integer
        Dim MP As MusicPlug
        Try
            PlugID = GetStringNumber(parts(0))
            If PlugID < 0 Then
                sender.SendData(ID & "|-999|ERROR" & Chr(2))
                WriteDebug("HSTouch Server Warning", "PlayerStatus called with a bad Plug ID: " & PlugID.ToString)
                Exit Sub
            End If
            ' MusicPlug is a structure, so assigning Nothing in the Catch resets all its fields
            ' and leaves MP.PI as Nothing for the test below.
            MP.PI = Nothing
            Try
                MP = MusicPlugs.Item("K" & PlugID.ToString)
            Catch ex As Exception
                MP = Nothing
            End Try
            ' An unknown plug-in number does not fail while any player exists: the first player in
            ' key order is returned instead, and no error is sent.
            If MP.PI Is Nothing Then
                If MusicAPIs.Count > 0 Then
                    MMAPI = MusicAPIs.GetByIndex(0)
                    Exit Sub
                End If
                sender.SendData(ID & "|-999|ERROR" & Chr(2))
                WriteDebug("HSTouch Server Warning", "PlayerStatus called with a Plug ID " & PlugID.ToString & ", which did not match a Plug-In instance.")
                Exit Sub
            End If
            PlayerID = GetStringNumber(parts(1))
            If PlayerID < 1 Then
                sender.SendData(ID & "|-999|ERROR" & Chr(2))
                WriteDebug("HSTouch Server Warning", "PlayerStatus called with a bad Player ID: " & PlayerID.ToString)
                Exit Sub
            End If
            MMAPI = Nothing
            Try
                ' For example, parts {"1","2"} looks up "K1_2".
                MMAPI = MusicAPIs.Item("K" & PlugID.ToString & "_" & PlayerID.ToString)
            Catch ex As Exception
                MMAPI = Nothing
            End Try
            If MMAPI Is Nothing OrElse MMAPI.API Is Nothing Then
                sender.SendData(ID & "|-999|ERROR" & Chr(2))
                WriteDebug("HSTouch Server Warning", "PlayerStatus called with a Player ID " & PlugID.ToString & ", which did not match a MusicAPI instance.")
                Exit Sub
            End If
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception in GetMusicAPI(" & Erl().ToString & "): " & ex.Message)
            MMAPI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the message loop running until secs seconds have passed, as measured by
    ''' DateAndTime.Timer (seconds since midnight).
    ''' </summary>
    Public Sub wait(ByRef secs As Short)
        Dim StartTime As Long = DateAndTime.Timer
        Do
            System.Windows.Forms.Application.DoEvents()
        Loop While DateAndTime.Timer < StartTime + secs
    End Sub

    ''' <summary>
    ''' Keeps a copy of FILE_NAME from the application folder in html\bin. It copies when no copy
    ''' exists there, or when either the file version string or the last-write time differs between
    ''' the two files. Errors are logged, never thrown.
    ''' </summary>
    Friend Sub SetupEnvironment(ByVal FILE_NAME As String)
        Try
            Dim sAppPath As String
            Dim dtLocal As DateTime
            Dim sLocalVer As String
            Dim dtBin As DateTime
            Dim sBinVer As String = ""
            sLocalVer = ""
            dtBin = Nothing
            dtLocal = Nothing
            sAppPath = My.Application.Info.DirectoryPath
            If FILE_NAME Is Nothing Then
                WriteDebug(IFACE_NAME, "Error, SetupEnvironment was called with a null FILE_NAME parameter.")
                Exit Sub
            End If
            If FILE_NAME = "" Then
                WriteDebug(IFACE_NAME, "Error, SetupEnvironment was called with an empty FILE_NAME parameter.")
                Exit Sub
            End If
            If System.IO.File.Exists(sAppPath & "\html\bin\" & FILE_NAME) Then
                Try
                    sBinVer = GetVersionInfo(sAppPath & "\html\bin\" & FILE_NAME)
                    sLocalVer = GetVersionInfo(sAppPath & "\" & FILE_NAME)
                    dtBin = My.Computer.FileSystem.GetFileInfo(sAppPath & "\html\bin\" & FILE_NAME).LastWriteTime
                    dtLocal = My.Computer.FileSystem.GetFileInfo(sAppPath & "\" & FILE_NAME).LastWriteTime
                Catch ex As Exception
                End Try
                ' Either difference is enough. For example, the same version but a newer local
                ' write time still triggers an overwrite.
                If Not (sBinVer = sLocalVer) Or Not (dtBin = dtLocal) Then
                    Try
                        System.IO.File.Copy(sAppPath & "\" & FILE_NAME, sAppPath & "\html\bin\" & FILE_NAME, True)
                    Catch ex As Exception
                        WriteDebug(IFACE_NAME, "Error copying " & FILE_NAME & " to html\bin folder, resource file may not be accessible. " & ex.Message)
                    End Try
                End If
            Else
                Try
                    System.IO.File.Copy(sAppPath & "\" & FILE_NAME, sAppPath & "\html\bin\" & FILE_NAME, True)
                Catch ex As Exception
                    WriteDebug(IFACE_NAME, "Error copying " & FILE_NAME & " to html\bin folder, resource file may not be accessible. " & ex.Message)
                End Try
            End If
        Catch ex As Exception
            WriteDebug(IFACE_NAME, "Error setting up environment: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the embedded resource resname to a file under the application folder. It returns ""
    ''' on success, or an error message describing the step that failed.
    ''' </summary>
    Public Function GetResourceToFile(ByVal resname As String, ByVal filename As String) As String
        Dim buffer() As Byte
        Dim sAppDir As String = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)
        Dim resStream As System.IO.Stream
        Dim fs As System.IO.FileStream
        Dim iRead As Integer
        Dim sFolder As String
        Dim sFile As String = ""
        sFolder = ""
        Dim asm As System.Reflection.Assembly
        Dim bw As System.IO.BinaryWriter
        Try
            ' sAppDir has no trailing separator, so filename should start with one. A filename
            ' ending in a slash is treated as a folder: "\html\" with resname "a.htm" gives
            ' "<app>\html\a.htm", while any other filename is used as the full relative path.
            If filename.Trim.EndsWith("\") Or filename.Trim.EndsWith("/") Then
                sFile = sAppDir & Left(filename.Trim, Len(filename.Trim) - 1) & "\" & resname
            Else
                sFile = sAppDir & filename.Trim
            End If
            sFolder = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(sFile))
            If Not System.IO.Directory.Exists(sFolder) Then System.IO.Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            Return "Error, unable to save " & resname & " configuration page to the " & sFolder & " folder: " & ex.Message
        End Try
        If sFile = "" Or sFolder = "" Then
            Return "Error, cooked path or file are invalid. Path=" & sFolder & ", file=" & sFile
        End If
        ' Any existing file is deleted first, because FileMode.CreateNew fails if the file is
        ' already there.
        If System.IO.File.Exists(sFile) Then
            Try
                System.IO.File.Delete(sFile)
            Catch ex As Exception
                Return "Deleting file " & sFile & ", Error (1) returned is " & ex.Message
            End Try
        End If
        Try
            fs = New System.IO.FileStream(sFile, System.IO.FileMode.CreateNew)
        Catch ex As System.IO.DirectoryNotFoundException
            Return "Cannot create file, the containing folder does not exist: " & sFile
        Catch ex As Exception
            Return "Creating file stream for " & resname & ", Error (2) returned is " & ex.Message
        End Try
        bw = New System.IO.BinaryWriter(fs)
        asm = System.Reflection.Assembly.GetExecutingAssembly
        Try
            resStream = asm.GetManifestResourceStream(resname)
        Catch ex As Exception
            bw.Close()
            Return "Creating resource file stream for " & resname & ", Error (3) returned is " & ex.Message
        End Try
        If resStream Is Nothing Then
            bw.Close()
            Return "Embedded resource " & resname & " was not found in the manifest assembly."
        End If
        ' ReDim takes the upper bound, so the buffer is one byte longer than the resource. Only
        ' iRead bytes are written.
        ReDim buffer(CInt(resStream.Length))
        Try
            iRead = resStream.Read(buffer, 0, CInt(resStream.Length))
        Catch ex As Exception
            bw.Close()
            resStream.Close()
            Return "Reading resource stream from " & resname & ", Error (4) returned is " & ex.Message
        End Try
        resStream.Close()
        Try
            fs.Write(buffer, 0, iRead)
        Catch ex As Exception
            bw.Close()
            Return "Writing file from stream resource " & resname & ", Error (5) returned is " & ex.Message
        End Try
        bw.Close()
        fs.Close()
        Return ""
    End Function

    Public Function GetVersionInfo(ByVal sFile As String) As String
        Dim sVersion As String = "N/A"
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(sFile)
        Try
            sVersion = fvi.FileMajorPart.ToString & "." & fvi.FileMinorPart.ToString & "." & fvi.FileBuildPart.ToString & "." & fvi.FilePrivatePart.ToString
        Catch ex As Exception
            WriteDebug(IFACE_NAME, "Error in GetVersionInfo, " & ex.Message)
        End Try
        Return sVersion
    End Function

    ''' <summary>
    ''' Replaces only the first match at or after StartAt, ignoring case. For example, ("Hello
    ''' World", "world", "There") finds position 7, keeps "Hello ", appends "There", and finds no
    ''' tail because 7+5-1 is not below 11, giving "Hello There".
    ''' </summary>
    Public Function FindReplace(ByVal SearchLine As String, ByVal SearchFor As String, ByVal ReplaceWith As String, Optional ByVal StartAt As Integer = 1) As String
        Dim iPos As Integer
        Dim sOut As String = ""
        iPos = InStr(StartAt, SearchLine.ToUpper, SearchFor.ToUpper)
        sOut = SearchLine
        If iPos <> 0 Then
            sOut = ""
            If iPos > 1 Then
                sOut = Left(SearchLine, iPos - 1)
            End If
            sOut = sOut & ReplaceWith
            If iPos + Len(SearchFor) - 1 < Len(SearchLine) Then
                sOut = sOut & Right(SearchLine, Len(SearchLine) - iPos - Len(SearchFor) + 1)
            End If
        End If
        FindReplace = sOut
    End Function

    ''' <summary>
    ''' Sorts the strings and drops duplicates, because SortedList.Add throws on a repeated key and
    ''' the error is ignored. {"b","a","b"} becomes {"a","b"}. Since ar is ByRef, the caller's
    ''' variable is replaced as well.
    ''' </summary>
    Public Function SortArray(ByRef ar() As String) As String()
        Dim I As Integer
        Dim sl As New SortedList
        If ar Is Nothing Then Return Nothing
        Try
            ' Arrays with zero or one element come back unchanged.
            If UBound(ar) < 1 Then Return ar
            For I = 0 To UBound(ar)
                Try
                    sl.Add(ar(I), ar(I))
                Catch ex As Exception
                End Try
            Next
            ReDim ar(sl.Count - 1)
            For I = 0 To sl.Count - 1
                ar(I) = sl.GetByIndex(I)
            Next
        Catch ex As Exception
        End Try
        Return ar
    End Function

    ''' <summary>
    ''' The player's playlist as the project's own track_desc(). Each entry's name, artist, album
    ''' and length are read late-bound, so a player may hand back a track type of its own.
    ''' </summary>
    Friend Function ToTrackList(ByVal List As Object) As track_desc()
        If List Is Nothing OrElse TypeOf List Is track_desc() Then Return List
        Dim Tracks As New List(Of track_desc)
        ' Each item is read late-bound. An item without one of these members throws to the caller,
        ' and Do_Info_Check then treats the whole list as Nothing.
        For Each Item As Object In List
            Tracks.Add(New track_desc With {.name = Item.name, .artist = Item.artist, .album = Item.album, .length = Item.length})
        Next
        Return Tracks.ToArray
    End Function

    ''' <summary>
    ''' Cache for one player instance. It holds the late-bound API, the player's identity, and the
    ''' lists sent to clients, each with its own cursor index. SomethingChanged turns player changes
    ''' into client messages.
    ''' </summary>
    Public Class clsMusicAPIHold
        Public APIName As String = ""
        Public API As Object = Nothing
        Public PIName As String = ""
        Public PINum As Integer
        Public APINum As Integer

        ''' <summary>
        ''' Number of entries after the anchor that Get_CurrentPlaylist returns in one page when
        ''' stepping forward; stepping back reaches that many entries before it. Set_Jumps ignores
        ''' values below 10.
        ''' </summary>
        Private mvarIndex_Jumps As Integer = 50

        Private mvarList_CurrentPlaylist() As track_desc
        Private mvarIndex_CurrentPlaylist As Integer
        Private mvarList_Playlists() As String
        Private mvarIndex_Playlists As Integer

        Private mvarList_Artists() As String
        Private mvarIndex_Artists As Integer

        Private mvarList_Albums() As String
        Private mvarIndex_Albums As Integer

        Private mvarList_Tracks() As String
        Private mvarIndex_Tracks As Integer

        Private mvarList_Genres() As String
        Private mvarIndex_Genres As Integer

        Private mvarLibraryUpdate As Date = Date.MinValue

        Public WriteOnly Property Set_Jumps() As Integer
            Set(ByVal value As Integer)
                If value < 10 Then Exit Property
                mvarIndex_Jumps = value
            End Set
        End Property

        Public ReadOnly Property Jump() As Integer
            Get
                Return mvarIndex_Jumps
            End Get
        End Property

        ''' <summary>
        ''' Values below 0 or past the last entry are ignored, so the cursor keeps its old value.
        ''' The other Set_Index properties follow the same rule for their own lists.
        ''' </summary>
        Public WriteOnly Property Set_Index_CurrentPlaylist() As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_CurrentPlaylist) Then Exit Property
                mvarIndex_CurrentPlaylist = value
            End Set
        End Property

        Public WriteOnly Property Set_CurrentPlaylist() As track_desc()
            Set(ByVal value As track_desc())
                mvarList_CurrentPlaylist = value
            End Set
        End Property

        ''' <summary>
        ''' Returns one page of the cached playlist around an anchor: the given index capped at the
        ''' last entry, or the stored cursor when index is negative. Example with 100 entries and
        ''' Jump 50: anchor 40 forward returns entries 40 to 90 (51 strings); anchor 30 backward
        ''' returns 0 to 30 (31 strings). An empty list returns Nothing.
        ''' </summary>
        Public Function Get_CurrentPlaylist(ByVal Direction As Integer, Optional ByVal index As Integer = -1) As String()
            Dim I As Integer
            Dim Max As Integer = mvarList_CurrentPlaylist.Length - 1
            If Max < 0 Then Return Nothing
            If index < 0 Then
                index = mvarIndex_CurrentPlaylist
            Else
                If index > Max Then
                    index = Max
                End If
            End If
            Dim L As Integer = 0
            Dim LowV As Integer
            Dim HighV As Integer
            If Direction < 0 Then
                L = index - mvarIndex_Jumps
                If L < 0 Then L = 0
                LowV = L
                HighV = index
            Else
                L = index + mvarIndex_Jumps
                If L > Max Then L = Max
                LowV = index
                HighV = L
            End If
            ' The page holds the distance to the clamped end plus the anchor itself, which always
            ' matches the LowV to HighV range filled below.
            Dim spot_count As Integer = System.Math.Abs(index - L) + 1
            Dim strOut(spot_count - 1) As String
            Dim str_count As Integer = 0
            Dim tmp As track_desc
            For I = LowV To HighV
                Try
                    tmp = mvarList_CurrentPlaylist(I)
                    ' Fields are joined with Chr(5) and end with the entry's index, so a client
                    ' can ask again from that position. An entry that cannot be read becomes "".
                    strOut(str_count) = tmp.name & Chr(5) & _
                    tmp.artist & Chr(5) & _
                    tmp.album & Chr(5) & _
                    tmp.length & Chr(5) & _
                    I.ToString
                Catch ex As Exception
                    strOut(str_count) = ""
                End Try
                str_count += 1
            Next
            Return strOut
        End Function

        Public ReadOnly Property SizeOf_CurrentPlaylist() As Integer
            Get
                Return mvarList_CurrentPlaylist.Length
            End Get
        End Property

        Public WriteOnly Property Set_Index_Playlists() As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Playlists) Then Exit Property
                mvarIndex_Playlists = value
            End Set
        End Property

        Public WriteOnly Property Set_Playlists() As String()
            Set(ByVal value As String())
                mvarList_Playlists = value
            End Set
        End Property

        Public Function Get_Playlists() As String()
            Return mvarList_Playlists
        End Function

        Public ReadOnly Property SizeOf_Playlists() As Integer
            Get
                Return mvarList_Playlists.Length
            End Get
        End Property

        Public WriteOnly Property Set_Index_Artists() As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Artists) Then Exit Property
                mvarIndex_Artists = value
            End Set
        End Property

        Public WriteOnly Property Set_Artists() As String()
            Set(ByVal value As String())
                mvarList_Artists = value
            End Set
        End Property

        Public Function Get_Artists() As String()
            Return mvarList_Artists
        End Function

        Public ReadOnly Property SizeOf_Artists() As Integer
            Get
                Return mvarList_Artists.Length
            End Get
        End Property


        Public WriteOnly Property Set_Index_Albums() As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Albums) Then Exit Property
                mvarIndex_Albums = value
            End Set
        End Property

        Public WriteOnly Property Set_Albums() As String()
            Set(ByVal value As String())
                mvarList_Albums = value
            End Set
        End Property

        Public Function Get_Albums() As String()
            Return mvarList_Albums
        End Function

        Public ReadOnly Property SizeOf_Albums() As Integer
            Get
                Return mvarList_Albums.Length
            End Get
        End Property


        Public WriteOnly Property Set_Index_Tracks() As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Tracks) Then Exit Property
                mvarIndex_Tracks = value
            End Set
        End Property

        Public WriteOnly Property Set_Tracks() As String()
            Set(ByVal value As String())
                mvarList_Tracks = value
            End Set
        End Property

        Public Function Get_Tracks() As String()
            Return mvarList_Tracks
        End Function

        Public ReadOnly Property SizeOf_Tracks() As Integer
            Get
                Return mvarList_Tracks.Length
            End Get
        End Property

        Public WriteOnly Property Set_Index_Genre() As Integer
            Set(ByVal value As Integer)
                If value < 0 Then Exit Property
                If value > UBound(mvarList_Genres) Then Exit Property
                mvarIndex_Genres = value
            End Set
        End Property

        Public WriteOnly Property Set_Genre() As String()
            Set(ByVal value As String())
                mvarList_Genres = value
            End Set
        End Property

        Public Function Get_Genre() As String()
            Return mvarList_Genres
        End Function

        Public ReadOnly Property SizeOf_Genres() As Integer
            Get
                Return mvarList_Genres.Length
            End Get
        End Property

        ''' <summary>
        ''' Sends "MUSICCHANGE|&lt;PIName&gt;|&lt;APINum&gt;|&lt;code&gt;" to every client, with
        ''' code 1 for a song change, 2 for a play-state change and 3 for a playlist change. Send
        ''' errors are ignored.
        ''' </summary>
        Public Sub SomethingChanged(ByVal ChangeType As player_status_change)
            If ChangeType = player_status_change.PlayStatusChanged Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|2" & Chr(2))
                Catch ex As Exception
                End Try
            ElseIf ChangeType = player_status_change.SongChanged Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|1" & Chr(2))
                Catch ex As Exception
                End Try
            ElseIf ChangeType = player_status_change.PlayList Then
                Try
                    HST_Server.SendToClients("MUSICCHANGE|" & PIName & "|" & APINum.ToString & "|3" & Chr(2))
                Catch ex As Exception
                End Try
            End If
        End Sub


    End Class

    ''' <summary>
    ''' Keyed the same way as MusicAPIs. Get_Music_Plugs never clears it, so timers survive a
    ''' rebuild of the player lists.
    ''' </summary>
    Public MusicTimers As New SortedList

    ''' <summary>
    ''' Polls one player every 1.5 seconds and raises change notices through the clsMusicAPIHold it
    ''' was created with. It keeps the last seen state, track, artist and album to compare against.
    ''' </summary>
    Friend Class clsMusicTimers
        Public MusicAPIHold As clsMusicAPIHold
        Public WithEvents MTimer As System.Timers.Timer
        Public SupportsNotify As Boolean
        Private _CurrentState As player_state_values
        Private _CurrentArtist As String
        Private _CurrentAlbum As String
        Private _CurrentTrack As String
        Private track_index_timer As Integer
        Private last_player_position As Integer
        ''' <summary>
        ''' With a missing holder or API the constructor returns early, leaving MTimer and
        ''' MusicAPIHold as Nothing.
        ''' </summary>
        Public Sub New(ByRef WhichMusic As clsMusicAPIHold)
            If WhichMusic Is Nothing Then Exit Sub
            If WhichMusic.API Is Nothing Then Exit Sub
            MTimer = New System.Timers.Timer
            MTimer.Enabled = False
            MTimer.Interval = 1500
            ' With AutoReset off, each tick fires once, and MTimer_Elapsed restarts the timer only
            ' after its check finishes, so checks never overlap.
            MTimer.AutoReset = False
            MusicAPIHold = WhichMusic
        End Sub

        Private Sub PlayChanged_Local(ByVal Change_Type As player_status_change)
            If MusicAPIHold Is Nothing Then Exit Sub
            If MusicAPIHold.API Is Nothing Then Exit Sub
            MusicAPIHold.SomethingChanged(Change_Type)
        End Sub

        ''' <summary>
        ''' Errors from a check are swallowed so the timer is always re-armed.
        ''' </summary>
        Private Sub MTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles MTimer.Elapsed
            MTimer.Stop()
            MTimer.Enabled = False
            Try
                If Not SupportsNotify Then
                    Do_Info_Check()
                End If
            Catch ex As Exception
            End Try
            MTimer.Enabled = True
            MTimer.Start()
        End Sub

        ''' <summary>
        ''' Compares the player's current state, track, playlist size, artist and album with the
        ''' stored values and updates them. A state change always sends its own notice. Of the other
        ''' changes, only the first one found in a check sends a notice, tracked by Changed.
        ''' </summary>
        Public Sub Do_Info_Check()
            If MusicAPIHold Is Nothing Or MusicAPIHold.API Is Nothing Then
                _CurrentArtist = ""
                _CurrentAlbum = ""
                _CurrentTrack = ""
                _CurrentState = player_state_values.stopped
                Exit Sub
            End If
            Dim Changed As Boolean
            Dim new_state As player_state_values = 0
            Try
                ' An unreadable state becomes 0, which differs from any real state and so counts
                ' as a change.
                new_state = CInt(MusicAPIHold.API.PlayerState)
            Catch ex As Exception
                new_state = 0
            End Try


            If new_state <> _CurrentState Then
                _CurrentState = new_state
                Try
                    PlayChanged_Local(player_status_change.PlayStatusChanged)
                Catch ex As Exception
                End Try
            End If

            Dim strTmp As String
            Dim ListHolder() As track_desc

            'Now check for song change
            Dim listIndex As Integer

            strTmp = ""
            Try
                strTmp = MusicAPIHold.API.CurrentTrack
            Catch ex As Exception
                strTmp = ""
            End Try
            If strTmp Is Nothing Then strTmp = ""
            ' When there is no track title, for example while a stream is playing, the stream
            ' title is used instead.
            If strTmp.Trim = "" Then
                Try
                    strTmp = MusicAPIHold.API.CurrentStreamTitle
                Catch ex As Exception
                    strTmp = ""
                End Try
            End If

            Changed = False
            If strTmp <> _CurrentTrack Then
                _CurrentTrack = strTmp
                Try
                    PlayChanged_Local(player_status_change.SongChanged)
                    Changed = True
                Catch ex As Exception
                End Try
            End If

            Try
                ListHolder = ToTrackList(MusicAPIHold.API.GetCurrentPlaylist)
            Catch ex As Exception
                ListHolder = Nothing
            End Try
            Dim newListIndex As Integer


            ' UBound on Nothing throws, so a missing playlist gives -1 here.
            Try
                newListIndex = UBound(ListHolder)
            Catch ex As Exception
                newListIndex = -1
            End Try

            Try
                listIndex = MusicAPIHold.SizeOf_CurrentPlaylist() - 1
            Catch ex As Exception
                listIndex = -1
            End Try

            ' Only the entry counts are compared, so a new list with the same length is not
            ' stored. A list that is Nothing reads as -1 on both sides on the next check, so it
            ' does not notify again.
            If newListIndex <> listIndex Then
                MusicAPIHold.Set_CurrentPlaylist = ListHolder
                If Changed = False Then
                    Try
                        PlayChanged_Local(player_status_change.PlayList)
                        Changed = True
                    Catch ex As Exception
                    End Try
                End If
            End If


            Try
                strTmp = MusicAPIHold.API.CurrentArtist
            Catch ex As Exception
                strTmp = ""
            End Try

            If strTmp <> _CurrentArtist Then
                _CurrentArtist = strTmp
                If Changed = False Then
                    Try
                        PlayChanged_Local(player_status_change.SongChanged)
                        Changed = True
                    Catch ex As Exception
                    End Try
                End If
            End If

            Try
                strTmp = MusicAPIHold.API.CurrentAlbum
            Catch ex As Exception
                strTmp = ""
            End Try
            If strTmp <> _CurrentAlbum Then
                _CurrentAlbum = strTmp
                If Changed = False Then
                    Try
                        PlayChanged_Local(player_status_change.SongChanged)
                        Changed = True
                    Catch ex As Exception
                    End Try
                End If
            End If

        End Sub

    End Class

    Friend WithEvents RSSTimer As System.Timers.Timer
    ''' <summary>
    ''' Drops every cached feed and its watched items, and lets the missing-key warning be shown
    ''' again.
    ''' </summary>
    Public Sub ClearAllRSSWatches()
        SyncLock RSSLockObj
            If Not RSSItems Is Nothing Then RSSItems.Clear()
            APIKeyWarningDisplayed = False
        End SyncLock
    End Sub

    Private Function FixURLPath(ByVal url As String) As String
        If url.StartsWith("file://") Then
            Dim sAppPath As String = hs.GetAppPath & "/"
            Dim sPath As String = sAppPath & url.Replace("file://", "")
            Dim sBase As String = System.IO.Path.GetFullPath(sAppPath)
            If Not System.IO.Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase) Then
                Throw New UnauthorizedAccessException("File path is outside the application folder: " & url)
            End If
            Return sPath
        Else
            Dim weatherapikey As String
            weatherapikey = hs.GetINISetting("Settings", "weatherapikey", "", "velbeVan.INI")
            ' The warning is logged only once, until ClearAllRSSWatches resets the flag.
            If weatherapikey = "" And (url.Contains("a_WEATHERBUG_APP_ID") Or url.Contains("A_WEATHERBUG_APP_ID")) And APIKeyWarningDisplayed = False Then
                WriteDebug(IFACE_NAME, "Weatherbug access requires an API key, please enter your key in the HSTouch plugin settings. Get a free key from weatherbug.com.")
                APIKeyWarningDisplayed = True
            End If
            ' Both spellings are first turned into a single token, which is then replaced with the
            ' key. An empty key therefore just removes the placeholder.
            url = url.Replace("a_WEATHERBUG_APP_ID", "[WEATHERAPIKEY]")
            url = url.Replace("A_WEATHERBUG_APP_ID", "[WEATHERAPIKEY]")
            url = url.Replace("[WEATHERAPIKEY]", weatherapikey)
            Return url
        End If
    End Function

    ''' <summary>
    ''' Feeds keyed by URL. It is read and written only while RSSLockObj is held.
    ''' </summary>
    Private RSSItems As New SortedList
    Private RSSLockObj As New Object
    ''' <summary>
    ''' Shared by the RSS thread and GetRSSData, and assigned only while the lock is held.
    ''' </summary>
    Private rssdoc As RssToolkit.Rss.RssDocument
    Private APIKeyWarningDisplayed As Boolean = False

    ''' <summary>
    ''' One cached feed. use_toolkit and use_rssparser record which parser succeeded when GetRSSData
    ''' first fetched it, so the RSS thread parses refreshes the same way.
    ''' </summary>
    Private Class RSSItem
        Public use_toolkit As Boolean = False
        Public use_rssparser As Boolean = False
        Public url As String = ""
        Public Data As DataSet
        Public LastGet As DateTime
        Public user As String = ""
        Public pass As String = ""
        Public RSSWatchItems As New SortedList
    End Class
    ''' <summary>
    ''' One watched value, keyed "&lt;table&gt; &lt;item&gt;" in RSSWatchItems. Value holds the text
    ''' last sent to clients.
    ''' </summary>
    Private Class RSSWatchItem
        Public Table As String
        Public Item As String
        Public Value As String
    End Class

    Private RSSWatchThread As Threading.Thread = Nothing
    ''' <summary>
    ''' Background loop. Every 10 seconds it refreshes each feed older than the configured interval,
    ''' compares every watched value, and sends clients a notice for each value that changed.
    ''' </summary>
    Private Sub RSSWatchThreadProc()
        Dim I As Integer
        Dim II As Integer
        Dim ri As RSSItem
        Dim interval_minutes As Integer = 9
        Dim rwi As RSSWatchItem
        Dim xmlstr As String = ""
        ' The interval is in minutes and defaults to 30. Text that is not numeric gives 0, which
        ' makes every sweep refresh.
        interval_minutes = Val(Trim(hs.GetINISetting("Settings", "RSSUpdateInterval", "30", "velbeVan.INI")))
        WriteDebug(IFACE_NAME, "RSS watch thread started. Update interval is " & interval_minutes.ToString & " Minute(s).")
        Do While True
            ' The lock is held across downloads, so GetRSSData callers wait until a sweep
            ' finishes.
            SyncLock RSSLockObj
                If RSSItems.Count > 0 Then
                    For I = 0 To RSSItems.Count - 1
                        Try
                            ri = RSSItems.GetByIndex(I)
                        Catch ex As Exception
                            ' An unreadable entry restarts the outer loop at once, skipping the
                            ' 10-second sleep.
                            Continue Do
                        End Try
                        If DateAndTime.DateDiff(DateInterval.Minute, ri.LastGet, Now) >= interval_minutes Then
                            Try
                                ' With no clients connected, the feed is skipped without updating
                                ' LastGet, so it is tried again on the next sweep.
                                If HST_Server.ClientTable.Count = 0 Then Continue For
                                ri.LastGet = Now
                                WriteDebug("", "RSS WATCH: Getting new data from URL: " & ri.url)
                                If ri.url.StartsWith("file://") Then
                                    xmlstr = System.IO.File.ReadAllText(FixURLPath(ri.url))
                                Else
                                    Dim wc As New System.Net.WebClient
                                    wc.Credentials = New System.Net.NetworkCredential(ri.user, ri.pass)
                                    Try
                                        xmlstr = wc.DownloadString(FixURLPath(ri.url))
                                    Catch ex As Exception
                                        WriteDebug("", "RSS URL not responding: " & ri.url)
                                        Continue For
                                    End Try
                                End If
                                Dim xr As New System.Xml.XmlTextReader(New System.IO.StringReader(xmlstr))
                                xr.XmlResolver = Nothing
                                If ri.use_toolkit Then
                                    ri.Data = Nothing
                                    rssdoc = RssToolkit.Rss.RssDocument.Load(xr)
                                    ri.Data = rssdoc.ToDataSet
                                    xr = Nothing
                                ElseIf ri.use_rssparser Then
                                    ri.Data = Nothing
                                    Dim RSSParser As New clsRSSParser
                                    ri.Data = RSSParser.ProcessData(xmlstr)
                                Else
                                    ' The default path reuses the existing DataSet: it is cleared
                                    ' and then read again.
                                    ri.Data.Clear()
                                    ri.Data.ReadXml(xr)
                                End If
                                If ri.RSSWatchItems.Count > 0 Then
                                    For II = 0 To ri.RSSWatchItems.Count - 1
                                        rwi = ri.RSSWatchItems.GetByIndex(II)
                                        Dim sCurrentValue As String = FindRSSItem(ri.Data, rwi.Table, rwi.Item)
                                        If sCurrentValue <> rwi.Value Then
                                            Dim sItemName As String = rwi.Item
                                            ' GetRSSData stores Celsius item names when the global
                                            ' scale is not Fahrenheit. They are mapped back here
                                            ' so clients receive the Fahrenheit names they asked
                                            ' for, such as temp_F for temp_C.
                                            If ri.url.Contains("worldweatheronline.com") Then
                                                'adjust temperature for configured scale
                                                Dim bGlobalTempScaleF As Boolean = hs.GetINISetting("Settings", "GlobalTempScaleF", "True", "settings.ini")
                                                If bGlobalTempScaleF = False Then
                                                    Select Case sItemName ' convert to C if settings calls for it
                                                        Case "temp_C"
                                                            sItemName = "temp_F"
                                                        Case "tempMaxC"
                                                            sItemName = "tempMaxF"
                                                        Case "tempMinC"
                                                            sItemName = "tempMinF"
                                                    End Select
                                                End If
                                            End If
                                            WriteDebug("", "RSS WATCH: Item changed, OLD: " & rwi.Value & " New: " & sCurrentValue)
                                            ' Format is "RSSDATACHANGE|" followed by the url,
                                            ' table, item and value, each followed by Chr(3), then
                                            ' the Chr(2) terminator.
                                            Dim msg As String = "RSSDATACHANGE|"
                                            msg = msg & ri.url & Chr(3)
                                            msg = msg & rwi.Table & Chr(3)
                                            msg = msg & sItemName & Chr(3)
                                            msg = msg & sCurrentValue & Chr(3)
                                            HST_Server.SendToClients(msg & Chr(2))
                                            rwi.Value = sCurrentValue
                                        End If
                                    Next
                                End If
                                xr = Nothing
                                WriteDebug("", "RSS WATCH: Done getting new data...")
                            Catch ex As Exception
                                WriteDebug(IFACE_NAME, "Warning, could not update RSS data for URL: " & ri.url & " More info: " & ex.Message)
                            End Try
                        End If
                    Next
                End If
            End SyncLock
            System.Threading.Thread.Sleep(10000) ' check every 10 seconds
        Loop
    End Sub

    ''' <summary>
    ''' Returns the text of item in table from the feed at url, using the cached copy when there is
    ''' one and fetching and parsing it otherwise. It registers the item as watched so the
    ''' background thread reports later changes. Any failure returns "".
    ''' </summary>
    Public Function GetRSSData(ByVal url As String, ByVal table As String, ByVal item As String, ByVal user As String, ByVal pass As String) As String
        ' Fetch and parse RSS data from the given URL or file
        Dim ds As DataSet
        Dim rssretval As String = ""
        Dim ri As RSSItem = Nothing
        Dim use_toolkit As Boolean = False
        Dim use_rssparser As Boolean = False
        Dim xmlstr As String = ""
        Try
            ' The watch thread is started on the first call and runs as a background thread, so it
            ' does not keep the process alive.
            If RSSWatchThread Is Nothing Then
                RSSWatchThread = New Threading.Thread(AddressOf RSSWatchThreadProc)
                RSSWatchThread.IsBackground = True
                RSSWatchThread.Start()
            End If
            ' For the weather feed, when the global scale is not Fahrenheit, a Fahrenheit item
            ' name is replaced by its Celsius column, for example tempMaxF becomes tempMaxC.
            If url.Contains("worldweatheronline.com") Then
                'adjust temperature for configured scale
                Dim bGlobalTempScaleF As Boolean = hs.GetINISetting("Settings", "GlobalTempScaleF", "True", "settings.ini")
                If bGlobalTempScaleF = False Then
                    Select Case item ' convert to C if settings calls for it
                        Case "temp_F"
                            item = "temp_C"
                        Case "tempMaxF"
                            item = "tempMaxC"
                        Case "tempMinF"
                            item = "tempMinC"
                    End Select
                End If
            End If
            SyncLock RSSLockObj
                rssretval = ""
                ds = Nothing
                ri = Nothing
                use_toolkit = False
                use_rssparser = False
                xmlstr = ""
                ' The cache is checked under the given URL and also under the same URL rewritten
                ' to the newer API path, which is the key stored when the retry below succeeded.
                If RSSItems.Contains(url) Then
                    Try
                        ri = RSSItems.Item(url)
                        ds = ri.Data
                        WriteDebug("", "Found saved RSS DB entry for URL: " & url)
                    Catch ex As Exception
                    End Try
                ElseIf RSSItems.Contains(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")) Then
                    Try
                        ri = RSSItems.Item(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                        ds = ri.Data
                        WriteDebug("", "Found saved RSS DB entry for URL: " & url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1"))
                    Catch ex As Exception
                    End Try
                End If
                If ds Is Nothing Then
                    Try
                        If url.StartsWith("file://") Then
                            xmlstr = System.IO.File.ReadAllText(FixURLPath(url))
                            WriteDebug("", "Adding new RSS DB entry for FILE: " & url)
                        Else
                            Dim wc As New System.Net.WebClient
                            wc.Credentials = New System.Net.NetworkCredential(user, pass)
                            Try
                                xmlstr = wc.DownloadString(FixURLPath(url))

                                ' When the old free feed answers with an error element, the newer
                                ' API path is tried. If that answer has no error, url is rewritten
                                ' so the cache key and the later refreshes use the address that
                                ' worked.
                                If url.ToLower.Contains("free.worldweatheronline.com") AndAlso xmlstr.Contains("<error>") Then
                                    ' retry the old feed address on the newer API path
                                    xmlstr = wc.DownloadString(FixURLPath(url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")))
                                    If Not xmlstr.Contains("<error>") Then url = url.Replace("free.worldweatheronline.com/feed", "api.worldweatheronline.com/free/v1")
                                End If
                                WriteDebug("", "Adding new RSS DB entry for URL: " & url)
                            Catch ex As Exception
                                WriteDebug("", "RSS URL not responding: " & url)
                                Return ""
                            End Try
                        End If
                        Dim xr As New System.Xml.XmlTextReader(New System.IO.StringReader(xmlstr))
                        ' With no resolver, the reader does not fetch external resources such as
                        ' DTDs referenced by the feed.
                        xr.XmlResolver = Nothing
                        ds = New DataSet
                        ' Parsers are tried in order: plain DataSet.ReadXml, then the RSS toolkit,
                        ' then clsRSSParser. If the last one returns Nothing or throws, the call
                        ' returns "".
                        Try
                            ds.ReadXml(xr)
                        Catch exo As Exception
                            Try
                                rssdoc = RssToolkit.Rss.RssDocument.Load(New System.Xml.XmlTextReader(New System.IO.StringReader(xmlstr)))
                                ds = rssdoc.ToDataSet
                                use_toolkit = True
                            Catch ex As Exception
                                Dim RSSParser As New clsRSSParser
                                Try
                                    ds = RSSParser.ProcessData(xmlstr)
                                    If ds Is Nothing Then
                                        Return ""
                                    End If
                                    use_rssparser = True
                                Catch exx As Exception
                                    WriteDebug(IFACE_NAME, "Error getting RSS data(4): " & exx.Message & " URL: " & url)
                                    Return ""
                                End Try
                            End Try
                        End Try
                        ' A new feed is cached with the parser that worked, its credentials, and
                        ' the current time as its last fetch.
                        If ri Is Nothing Then
                            ri = New RSSItem
                            ri.use_toolkit = use_toolkit
                            ri.use_rssparser = use_rssparser
                            ri.Data = ds
                            ri.LastGet = Now
                            ri.url = url
                            ri.user = user
                            ri.pass = pass
                            RSSItems.Add(url, ri)
                        End If
                    Catch ex As Exception
                        WriteDebug(IFACE_NAME, "Error getting RSS data(3): " & ex.Message & " URL: " & url)
                        Return ""
                    End Try
                End If
                If Not ds Is Nothing Then
                    rssretval = FindRSSItem(ds, table, item)
                    If Not ri Is Nothing Then
                        ' Each table and item pair is watched once, and its first value is stored
                        ' as the baseline for change detection.
                        If ri.RSSWatchItems.Contains(table & " " & item) = False Then
                            Dim rwi As New RSSWatchItem
                            rwi.Table = table
                            rwi.Item = item
                            rwi.Value = rssretval
                            ri.RSSWatchItems.Add(table & " " & item, rwi)
                        End If
                    End If
                End If
                WriteDebug("", "Done adding new RSS DB entry")
                Return rssretval
            End SyncLock
        Catch ex As Exception
            WriteDebug(IFACE_NAME, "Error getting RSS data(1): " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Searches tables whose name matches table, ignoring case, for columns whose caption matches
    ''' item, and joins that column's values from every row. The first such table with a match wins;
    ''' "" means no match or an error.
    ''' </summary>
    Private Function FindRSSItem(ByVal ds As DataSet, ByVal table As String, ByVal item As String) As String
        Dim I As Integer
        Dim II As Integer
        Dim rssretval As String = ""
        Dim dc As DataColumnCollection
        Dim Idx As Integer
        Dim dr As DataRowCollection
        Dim dtRows As DataRow
        Dim FoundMatch As Boolean
        Try
            For I = 0 To ds.Tables.Count - 1
                If ds.Tables.Item(I).TableName.ToLower = table.ToLower Then
                    dr = ds.Tables.Item(I).Rows
                    dc = ds.Tables.Item(I).Columns
                    For Idx = 0 To dr.Count - 1
                        dtRows = dr.Item(Idx)
                        For II = 0 To UBound(dtRows.ItemArray)
                            If dc.Item(II).Caption.ToLower = item.ToLower Then
                                FoundMatch = True
                                If rssretval = "" Then
                                    rssretval = dtRows.Item(II).ToString
                                Else
                                    ' For example, three rows with titles a, b and c give "a" &
                                    ' Chr(4) & "b" & Chr(4) & "c".
                                    rssretval = rssretval & Chr(4) & dtRows.Item(II).ToString
                                End If
                            End If
                        Next
                    Next
                    If FoundMatch Then
                        Return rssretval
                    End If
                End If
            Next
            Return ""
        Catch ex As Exception
            WriteDebug(IFACE_NAME, "Error getting RSS data(2): " & ex.Message)
            Return ""
        End Try

    End Function

#Region "Byte and String Conversions"
    ''' <summary>
    ''' UTF-8 bytes of the string, or Nothing for a Nothing or empty string.
    ''' </summary>
    Public Function StringToBytes(ByVal inString As String) As Byte()
        If String.IsNullOrEmpty(inString) Then Return Nothing
        Return System.Text.Encoding.UTF8.GetBytes(inString)
    End Function
#End Region

    ''' <summary>
    ''' Returns field number index, counting from 1, of st split on sep. For example, ("a|b|c", 2,
    ''' "|") gives "b", index 3 gives "c" from the tail branch, and index 4 or 0 gives "".
    ''' </summary>
    Public Function MidString(ByVal st As String, ByVal index As Integer, ByVal sep As String) As String
        Dim iPos As Integer
        Dim iCount As Integer
        Dim sResult As String = ""
        On Error Resume Next
        Dim iStart As Integer = 1
        iCount = 1
        Do
            iPos = InStr(iStart, st, sep)
            If iPos <> 0 Then
                If iCount = index Then
                    MidString = Mid(st, iStart, iPos - iStart)
                    Exit Function
                End If
                iCount = iCount + 1
                iStart = iPos + Len(sep)
            Else
                If iCount = index Then
                    sResult = Mid(st, iStart)
                Else
                    sResult = ""
                End If
                MidString = sResult
                Exit Function
            End If
        Loop
    End Function

    ''' <summary>
    ''' Speaks txt with the Windows speech library into fname in the given audio format, using the
    ''' named voice when one matches. It then runs an encoder from gEXEPath to write an MP3 beside
    ''' it. Errors are logged, not thrown.
    ''' </summary>
    Public Sub SpeakToFileLocal(ByVal txt As String, ByVal fname As String, ByVal format As Integer, Optional ByVal voice As String = "")
        Dim objStream As SpFileStream = Nothing
        Dim objVoice As SpVoice
        Dim token As ISpeechObjectToken
        Dim objFormat As SpAudioFormat
        Dim sCmd As String
        Dim iPID As Integer
        Dim sMP3 As String
        Try
            objVoice = New SpVoice
            objStream = New SpFileStream
            objFormat = New SpAudioFormat
            objFormat.Type = format
            objStream.Format = objFormat
            ' The voice is matched by its description, ignoring case and surrounding spaces. If
            ' none matches, the default voice is kept.
            If voice <> "" AndAlso objVoice.GetVoices.Count > 0 Then
                For Each token In objVoice.GetVoices
                    If LCase(Trim(token.GetDescription)) = LCase(Trim(voice)) Then
                        objVoice.Voice = token
                        Exit For
                    End If
                Next
            End If
            objStream.Open(fname, SpeechStreamFileMode.SSFMCreateForWrite, False)
            objVoice.AllowAudioOutputFormatChangesOnNextSet = True
            objVoice.AudioOutputStream = objStream
            objVoice.Volume = 100
            ' Speaking is asynchronous with the text read as XML markup. WaitUntilDone then blocks
            ' for up to 10 seconds before the stream is closed.
            objVoice.Speak(txt, SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechVoiceSpeakFlags.SVSFIsXML)
            objVoice.WaitUntilDone(10000)
            objStream.Close()
            objStream = Nothing
            objFormat = Nothing
            System.Runtime.InteropServices.Marshal.ReleaseComObject(objVoice)
            objVoice = Nothing
            sMP3 = ""
            sCmd = ""
            ' The MP3 name replaces ".wav" in fname with ".mp3". The encoder runs hidden at 64
            ' kbps, and the call waits up to 60 seconds for it to finish.
            sMP3 = Replace(fname, ".wav", ".mp3")
            sCmd = gEXEPath & "\lame.exe -b 64 """ & fname & """ """ & sMP3 & """"
            Try
                iPID = Shell(sCmd, AppWinStyle.Hide, True, 60000)
            Catch ex As Exception
                WriteDebug(IFACE_NAME, "Error converting tts file to MP3: " & ex.Message)
            End Try
        Catch ex As Exception
            WriteDebug(IFACE_NAME, "Error speaking to file: " & ex.Message)
            Try
                If Not objStream Is Nothing Then objStream.Close()
                objVoice = Nothing
            Catch ex2 As Exception
            End Try
        End Try
    End Sub

End Module
