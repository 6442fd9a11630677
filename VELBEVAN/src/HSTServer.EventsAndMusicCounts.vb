' Handlers that answer client commands about the host's events and music plug-ins; each one builds
' a reply and sends it back on Command_Args.sender, framed as the request id, a pipe, the payload
' and a closing ChrW(2). Event replies put each event's fields in a fixed order separated by
' ChrW(3), and GetAllEvents separates whole events with ChrW(6). Command_Args doubles as scratch
' space: ev, sRet and dataArray are overwritten during a handler, so their earlier values do not
' survive it. The music handlers read the shared MusicAPIs and MusicPlugs collections, which
' MusicCount fills through Get_Music_Plugs when they are missing.
Option Strict Off
Option Explicit On
Imports Scheduler
Imports System.Web

Partial Class HSTServer

#Region "Commands"
  ''' <summary>
  ''' Walks the host's event enumerator and appends one record per non-null event to sRet, then
  ''' sends everything in a single reply; any exception is only logged, so the client then gets no
  ''' reply.
  ''' </summary>
  Protected Sub EventCommand_GetAllEvents(ByVal Command_Args As Command_Data)
    Try
      Dim en As Object

      en = hs.GetEventEnumerator

      If en Is Nothing Then
        WriteDebug("HSTouch Server Error", "Could not get an enumerator from BravoBex for events.")
        Exit Sub
      End If

      ' Null entries from GetNext are skipped without adding a separator, so the record count
      ' matches the real events.
      Do While Not en.Finished
        Command_Args.ev = en.GetNext

        If Command_Args.ev IsNot Nothing Then

          ' A separator goes in only when sRet already holds text, so the reply never starts with
          ' ChrW(6).
          If Command_Args.sRet.Trim() <> "" Then
            Command_Args.sRet = Command_Args.sRet & ChrW(6)
          End If

          ' Record layout is 1, Name, group, evref, misc, misc2, last_trigger_time; for example an
          ' event named Lights in group Home with evref 12 starts as 1, Lights, Home, 12, each
          ' followed by ChrW(3).
          Command_Args.sRet = Command_Args.sRet & "1" & ChrW(3)

          Command_Args.sRet = Command_Args.sRet & Command_Args.ev.Name & ChrW(3)
          Command_Args.sRet = Command_Args.sRet & Command_Args.ev.group & ChrW(3)
          Command_Args.sRet = Command_Args.sRet & Command_Args.ev.evref.ToString & ChrW(3)
          Command_Args.sRet = Command_Args.sRet & Command_Args.ev.misc.ToString & ChrW(3)
          Command_Args.sRet = Command_Args.sRet & Command_Args.ev.misc2.ToString & ChrW(3)
          Command_Args.sRet = Command_Args.sRet & Command_Args.ev.last_trigger_time.ToString
        End If
      Loop

      ' Sent once after the loop; with no events, the payload is whatever sRet held on entry.
      Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & ChrW(2))
    Catch ex As Exception
      WriteDebug("HSTouch Server Error", "Exception in GetAllEvents: " & ex.Message)
    End Try
  End Sub

  Protected Sub EventCommand_GetEventInfo(ByVal Command_Args As Command_Data)
    '**********************************************************************************************
    'Gets events information from BravoBex using the event reference key.
    '   version 1.8.0 = First release of this code.
    '**********************************************************************************************

    ' GET Event
    Command_Args.ev = Nothing

    Try
      ' Val reads the leading number of the parameter, so "12abc" gives 12 and "abc" or an empty
      ' string gives 0; any lookup failure is treated the same as an event that was not found.
      Command_Args.ev = hs.GetEventByRef(CInt(Val(Command_Args.parms.Trim())))
    Catch ex As Exception
      Command_Args.ev = Nothing
    End Try

    If Command_Args.ev IsNot Nothing Then
      Command_Args.sRet = ""

      Try
        ' Same field order as GetAllEvents, but for a single event and without any ChrW(6).
        Command_Args.sRet = "1" & ChrW(3)

        Command_Args.sRet = Command_Args.sRet & Command_Args.ev.Name & ChrW(3)
        Command_Args.sRet = Command_Args.sRet & Command_Args.ev.group & ChrW(3)
        Command_Args.sRet = Command_Args.sRet & Command_Args.ev.evref.ToString & ChrW(3)
        Command_Args.sRet = Command_Args.sRet & Command_Args.ev.misc.ToString & ChrW(3)
        Command_Args.sRet = Command_Args.sRet & Command_Args.ev.misc2.ToString & ChrW(3)
        Command_Args.sRet = Command_Args.sRet & Command_Args.ev.last_trigger_time.ToString

      Catch ex As Exception
        Command_Args.sRet = "ERROR IN GETEVENTINFO"
        WriteDebug("HSTouch Server Error", "Exception in GETEVENTINFO, " & ex.Message)
      End Try
    Else
      ' The literal NOTHING tells the client that the reference matched no event.
      Command_Args.sRet = "NOTHING"
    End If

    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & ChrW(2))

  End Sub

  Protected Sub EventCommand_TriggerEvent(ByVal Command_Args As Command_Data)
    '**********************************************************************************************
    'Triggers an event in BravoBex using the event reference key.
    'We receive: 
    '   - (1) reference id
    '**********************************************************************************************

    Dim iEvent As Integer
    Dim iStatus As Integer

    Try
      ' Only the first pipe-separated part is used; the later parts are ignored.
      Command_Args.dataArray = Split(Command_Args.parms, "|")
    Catch ex As Exception
      Command_Args.dataArray = Nothing
    End Try

    If Command_Args.dataArray IsNot Nothing Then
      If UBound(Command_Args.dataArray) >= 0 Then
        'Continue
      Else
        WriteDebug("HSTouch Server Error", "(1) TriggerEvent was not provided with a complete set of parameters.")
        Command_Args.sender.SendData(Command_Args.id & "|" & "(1) TriggerEvent was not provided with a complete set of parameters." & ChrW(2))
        Exit Sub
      End If
    Else
      WriteDebug("HSTouch Server Error", "(2) TriggerEvent was not provided with a complete set of parameters.")
      Command_Args.sender.SendData(Command_Args.id & "|" & "(2) TriggerEvent was not provided with a complete set of parameters." & ChrW(2))
      Exit Sub
    End If

    Try
      ' Text that does not start with a number becomes 0 and is rejected below, as are negative
      ' references.
      iEvent = Val(Command_Args.dataArray(0).Trim())
    Catch ex As Exception
      iEvent = 0
    End Try

    If iEvent < 1 Then
      WriteDebug("HSTouch Server Error", "(3) TriggerEvent was passed an invalid event reference.")
      Command_Args.sender.SendData(Command_Args.id & "|" & "(3) TriggerEvent was passed an invalid event reference." & ChrW(2))
      Exit Sub
    End If

    ' GET Event
    Command_Args.ev = Nothing
    Try
      Command_Args.ev = hs.GetEventByRef(iEvent)
    Catch ex As Exception
      Command_Args.ev = Nothing
    End Try

    If Command_Args.ev IsNot Nothing Then
      Dim name As String = ""

      Try
        name = Command_Args.ev.Name
      Catch ex As Exception
        name = ""
      End Try

      If name Is Nothing Then
        name = ""
      End If

      ' The event is fired by its name, not by its reference, so an event with a blank name cannot
      ' be triggered and gets error (5).
      If name.Trim() <> "" Then
        'Have the event, we can trigger it now.

        Try
          ' A status of 0, or an exception, counts as failure; any other value is reported as
          ' success.
          iStatus = hs.TriggerEvent(name)
        Catch ex As Exception
          iStatus = 0
        End Try

        If iStatus = 0 Then
          WriteDebug("HSTouch Server Error", "(6) TriggerEvent failed.")
          Command_Args.sender.SendData(Command_Args.id & "|" & "(6) TriggerEvent failed." & ChrW(2))
        Else
          ReplySuccess(Command_Args)
        End If
      Else
        WriteDebug("HSTouch Server Error", "(5) TriggerEvent could not get the event referenced.")
        Command_Args.sender.SendData(Command_Args.id & "|" & "(5) TriggerEvent could not get the event referenced." & ChrW(2))
      End If

    Else
      WriteDebug("HSTouch Server Error", "(4) TriggerEvent could not get the event referenced.")
      Command_Args.sender.SendData(Command_Args.id & "|" & "(4) TriggerEvent could not get the event referenced." & ChrW(2))
    End If

  End Sub

  Protected Sub MusicCommand_MusicCount(ByVal Command_Args As Command_Data)
    '**********************************************************************************************
    'Gets the number of music plug-ins and music APIs available to control.
    '**********************************************************************************************

    Dim i As Integer
    Dim MAPI As clsMusicAPIHold
    Dim sReturn As String

    ' Get_Music_Plugs is called whenever either collection is missing or the plug list is empty,
    ' which can mean up to three calls in one request.
    If MusicAPIs Is Nothing Then
      Get_Music_Plugs()
    End If

    If MusicPlugs Is Nothing Then
      Get_Music_Plugs()
    End If

    If MusicPlugs.Count = 0 Then
      Get_Music_Plugs()
    End If

    ' With no music APIs, the reply is id|0|0 and the plug count is not sent.
    If MusicAPIs.Count = 0 Then
      Command_Args.sender.SendData(Command_Args.id & "|" & "0" & "|" & "0" & ChrW(2))
      Exit Sub
    End If

    Try
      If MusicAPIs.Count >= 1 Then
        sReturn = ""
        For i = 0 To MusicAPIs.Count - 1
          MAPI = MusicAPIs.GetByIndex(i)
          If MAPI IsNot Nothing Then
            If sReturn.Trim() = "" Then
              ' Each entry is APIName/PINum/APINum/PIName and entries are joined by pipes, so two
              ' APIs give id|plugs|apis|A/1/2/P1|B/1/3/P1.
              sReturn = MAPI.APIName & "/" & MAPI.PINum.ToString() & "/" & MAPI.APINum & "/" & MAPI.PIName
            Else
              sReturn = sReturn & "|" & MAPI.APIName & "/" & MAPI.PINum.ToString() & "/" & MAPI.APINum & "/" & MAPI.PIName
            End If
          End If
        Next

        Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString() & "|" & MusicAPIs.Count.ToString() & "|" & sReturn & ChrW(2))
      Else
        Command_Args.sender.SendData(Command_Args.id & "|" & MusicPlugs.Count.ToString() & "|" & MusicAPIs.Count.ToString() & ChrW(2))
      End If
    Catch ex As Exception
      ' On an exception the client still gets a zero-count reply, so it is never left waiting.
      Command_Args.sender.SendData(Command_Args.id & "|0|0" & ChrW(2))
      WriteDebug("HSTouch Server Warning", "Could not execute remote command MusicCount: " & ex.Message)
    End Try
  End Sub

  Protected Sub MusicCommand_MusicZoneCount(ByVal Command_Args As Command_Data)
    '**********************************************************************************************
    'Gets the number of music zones available to control.
    '**********************************************************************************************

    Dim plugIndex As Integer
    Dim mp As MusicPlug
    Dim zoneCount As Integer
    Dim sReturn As String
    Dim slist() As String

    Try
      ' parts(1) holds the zero-based plug index; a missing or unreadable part becomes -1 and gets
      ' the empty reply below.
      plugIndex = Val(Command_Args.parts(1).Trim())
    Catch ex As Exception
      plugIndex = -1
    End Try

    If plugIndex < 0 Then
      ' The empty-list reply keeps the second pipe followed by a single space, so the client
      ' always sees three fields.
      Command_Args.sender.SendData(Command_Args.id & "|" & "0" & "| " & ChrW(2))
      Exit Sub
    End If

    ' GET Music Ref
    mp = Nothing

    Try
      mp = MusicPlugs.GetByIndex(plugIndex)
    Catch ex As Exception
      mp.MZone = Nothing
    End Try

    If mp.MZone Is Nothing Then
      Command_Args.sender.SendData(Command_Args.id & "|" & "0" & "| " & ChrW(2))
      Exit Sub
    End If

    ' GET Music Count
    Try
      ' A lookup failure counts as zero zones, so the client gets the count with an empty name
      ' list.
      zoneCount = mp.MZone.GetZoneCount()
    Catch ex As Exception
      zoneCount = 0
    End Try

    If zoneCount < 1 Then
      Command_Args.sender.SendData(Command_Args.id & "|" & zoneCount.ToString() & "| " & ChrW(2))
      Exit Sub
    End If

    Try
      slist = mp.MZone.GetZoneNames()
    Catch ex As Exception
      slist = Nothing
    End Try

    If slist Is Nothing Then
      Command_Args.sender.SendData(Command_Args.id & "|" & zoneCount.ToString() & "| " & ChrW(2))
      Exit Sub
    End If

    ' Zone names are joined with a double slash because single pipes already separate the reply
    ' fields; for example Kitchen and Den with a count of 2 give id|2|Kitchen//Den.
    sReturn = Join(slist, "//")

    Command_Args.sender.SendData(Command_Args.id & "|" & zoneCount.ToString() & "|" & sReturn & ChrW(2))

  End Sub
#End Region

End Class
