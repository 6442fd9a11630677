' Answers a client's request for one thermostat sensor's state and keeps subscribers informed of
' later changes. The request text is split on "|" into a plugin name, a thermostat number and a
' sensor number. The refresh function reads each value from the plugin through late-bound calls,
' which Option Strict Off permits. It compares the new reading with the last snapshot in
' ThermostatData and, when it differs, stores it and broadcasts a THERMOSTATCHANGE message for the
' matching ThermostatSubscriptions entry. Both tables use the key "plugin~thermostat~sensor";
' replies separate fields with Chr(3), end with Chr(2), and signal failure with NOSTAT or ERROR.
Option Strict Off
Imports System.Collections
Imports System.Web

Partial Friend Class HSTServer



    ''' <summary>
    ''' Expects parms such as "MyPlugin|1|2"; fields after the third are ignored. Each reply is
    ''' prefixed with the request id so the client can match it to its request.
    ''' </summary>
    Protected Sub ThermCommand_GetThermostatInfo(ByVal Command_Args As Command_Data)
        Dim ThisThermostatInfo As ThermostatInfo
        Dim ThermostatSubscriptionItemObject As ThermostatSubscriptionItem
        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            ' A failed split leaves dataArray as Nothing, which the check below turns into a
            ' NOSTAT reply instead of an exception.
            Command_Args.dataArray = Nothing
        End Try
        Try


            Dim plugObject As Object
            If Command_Args.dataArray Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                Exit Sub
            End If
            ' Too few fields, for example "MyPlugin|1" splitting into two elements, is answered
            ' with NOSTAT, so indexes 0 to 2 below are always present.
            If Command_Args.dataArray.Length < 3 Then
                Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                Exit Sub
            End If
            Command_Args.sRet = ""
            plugObject = Nothing
            Dim ThermostatNumber As Integer = -1
            Dim SensorNumber As Integer = -1
            Try
                ' An exception from the plugin lookup is treated the same as a plugin that is not
                ' found.
                plugObject = hs.Plugin(Command_Args.dataArray(0).Trim())
            Catch ex As Exception
                plugObject = Nothing
            End Try
            If plugObject Is Nothing Then
                Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                Exit Sub
            End If
            ThermostatNumber = GetStringNumber(Command_Args.dataArray(1))
            SensorNumber = GetStringNumber(Command_Args.dataArray(2))

            ' Thermostat and sensor numbers start at 1, so a result of 0 or below for either one
            ' is rejected.
            If ThermostatNumber < 1 Or SensorNumber < 1 Then
                'bad input
                Command_Args.sender.SendData(Command_Args.id & "|" & "NOSTAT" & Chr(2))
                Exit Sub

            End If

            ThermostatSubscriptionItemObject = New ThermostatSubscriptionItem
            ThermostatSubscriptionItemObject.ConnectionID = Command_Args.sender.ConnectionID()
            ThermostatSubscriptionItemObject.PluginName = Command_Args.dataArray(0).Trim()
            ThermostatSubscriptionItemObject.ThermostatNumber = ThermostatNumber
            ThermostatSubscriptionItemObject.SensorNumber = SensorNumber
            ' Must be built in the same format as the key in the refresh function, so that one
            ' sensor maps to the same entry in both tables, e.g. "MyPlugin~1~2".
            ThermostatSubscriptionItemObject.KeyValue = ThermostatSubscriptionItemObject.PluginName & "~" & ThermostatSubscriptionItemObject.ThermostatNumber.ToString & "~" & ThermostatSubscriptionItemObject.SensorNumber.ToString
            ' The refresh may broadcast a change before this reply is sent. If it returns Nothing
            ' (plugin gone or a required getter failed), reading its fields below throws, and the
            ' outer handler replies ERROR.
            ThisThermostatInfo = ThermCommand_RefreshThermostatInfo(ThermostatSubscriptionItemObject.PluginName, ThermostatSubscriptionItemObject.ThermostatNumber, ThermostatSubscriptionItemObject.SensorNumber)
            ' Twelve fields, with the last one not followed by Chr(3). The order must match the
            ' THERMOSTATCHANGE message built in the refresh function, because clients parse both
            ' the same way.
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.PluginName & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.ThermostatNumber & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.SensorNumber & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.CurrentTemp.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.HeatSet.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.CoolSet.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.ModeSet.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.FanMode.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.HoldMode.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.CurrentMode.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.CurrentFan.ToString & Chr(3)
            Command_Args.sRet = Command_Args.sRet & ThisThermostatInfo.IsOperating.ToString
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
            ' The key does not include ConnectionID, so there is one entry per plugin, thermostat
            ' and sensor, and it keeps the first requester's ConnectionID. Checking first stops a
            ' repeat request for the same sensor from adding a duplicate key. The entry is added
            ' only after the refresh, so a change found by this first read is not broadcast for
            ' it.
            If ThermostatSubscriptions.Contains(ThermostatSubscriptionItemObject.KeyValue) = False Then
                'add to the watchlist
                ThermostatSubscriptions.Add(ThermostatSubscriptionItemObject.KeyValue, ThermostatSubscriptionItemObject)
            End If
            ' Clearing the local variable leaves the stored entry in place, because the collection
            ' holds its own reference.
            ThermostatSubscriptionItemObject = Nothing
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & "ERROR" & Chr(2))

        End Try

    End Sub

    ''' <summary>
    ''' Returns a fresh snapshot, or Nothing if the plugin is missing or any getter from GetTemp
    ''' through GetCurrentMode throws. CurrentFan and GetOperating are optional: if they fail, the
    ''' snapshot keeps -999 and False.
    ''' </summary>
    Friend Function ThermCommand_RefreshThermostatInfo(ByVal PlugInName As String, ByVal ThermostatNumber As Integer, ByVal SensorNumber As Integer) As ThermostatInfo
        Dim plugObject As Object
        Dim LastThermostat As ThermostatInfo
        Dim ThisThermostatInfo As ThermostatInfo
        Try

            plugObject = Nothing

            Try
                plugObject = hs.Plugin(PlugInName)
            Catch ex As Exception
            End Try
            If plugObject Is Nothing Then
                Return Nothing
            End If
            ThisThermostatInfo = New ThermostatInfo
            ThisThermostatInfo.PluginName = PlugInName
            ThisThermostatInfo.ThermostatNumber = ThermostatNumber
            ThisThermostatInfo.SensorNumber = SensorNumber
            ' Each field is preset before its call. For the required getters, a failure returns
            ' Nothing, so these preset values never reach a caller.
            ThisThermostatInfo.CurrentTemp = -999.999
            Try
                ' The call is late-bound on an Object, so a plugin that lacks the method fails at
                ' run time and is caught here like any other error.
                ThisThermostatInfo.CurrentTemp = plugObject.GetTemp(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "Error accessing thermostat plugin GetTemp" & PlugInName)
                Return Nothing

            End Try
            ThisThermostatInfo.HeatSet = -999.999
            Try
                ThisThermostatInfo.HeatSet = plugObject.GetHeatSet(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "Error accessing thermostat plugin GetHeatSet" & PlugInName)
                Return Nothing
            End Try
            ThisThermostatInfo.CoolSet = -999.999
            Try
                ThisThermostatInfo.CoolSet = plugObject.GetCoolSet(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "Error accessing thermostat plugin GetCoolSet " & PlugInName)
                Return Nothing
            End Try
            ThisThermostatInfo.ModeSet = -999
            Try
                ThisThermostatInfo.ModeSet = plugObject.GetModeSet(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "Error accessing thermostat plugin GetModeSet " & PlugInName)
                Return Nothing
            End Try
            ThisThermostatInfo.FanMode = -999
            Try
                ThisThermostatInfo.FanMode = plugObject.GetFanMode(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "Error accessing thermostat plugin GetFanMode " & PlugInName)
                Return Nothing
            End Try
            ThisThermostatInfo.HoldMode = -999
            Try
                ThisThermostatInfo.HoldMode = plugObject.GetHoldMode(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "Error accessing thermostat plugin GetHoldMode " & PlugInName)
                Return Nothing
            End Try
            ThisThermostatInfo.CurrentMode = -999
            Try
                ThisThermostatInfo.CurrentMode = plugObject.GetCurrentMode(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "Error accessing thermostat plugin GetCurrentMode " & PlugInName)
                Return Nothing
            End Try
            ' This failure is ignored without logging, so clients can receive -999 as CurrentFan.
            ThisThermostatInfo.CurrentFan = -999
            Try
                ThisThermostatInfo.CurrentFan = plugObject.GetCurrentFan(ThermostatNumber, SensorNumber)
            Catch ex As Exception
            End Try
            ThisThermostatInfo.IsOperating = False
            Try
                ' A failure is only logged as a warning, and IsOperating is reported as False.
                ThisThermostatInfo.IsOperating = plugObject.GetOperating(ThermostatNumber, SensorNumber)
            Catch ex As Exception
                WriteDebug("HSTouch Server", "WARNING accessing thermostat plugin IsOperating, may not be supported " & PlugInName)
            End Try

            ThisThermostatInfo.KeyValue = ThisThermostatInfo.PluginName & "~" & ThisThermostatInfo.ThermostatNumber & "~" & ThisThermostatInfo.SensorNumber
            ' When no earlier reading is stored for this key, a blank ThermostatInfo is compared
            ' instead. Whether the first reading counts as a change therefore depends on how
            ' ThermostatInfo.Equals treats a blank instance.
            LastThermostat = New ThermostatInfo
            If (ThermostatData.Contains(ThisThermostatInfo.KeyValue)) Then
                LastThermostat = CType(ThermostatData(ThisThermostatInfo.KeyValue), ThermostatInfo)
            End If
            ' ThermostatInfo.Equals alone decides what counts as a change. An unchanged reading is
            ' neither stored nor broadcast, which keeps repeated polling quiet.
            If ThisThermostatInfo.Equals(LastThermostat) = False Then
                'store in the collection and broadcast
                ThermostatData(ThisThermostatInfo.KeyValue) = ThisThermostatInfo
                WriteDebug("", "THERMOSTAT Change detected")
                Dim DictEnumerator As Collections.IDictionaryEnumerator
                Dim LastStat As DictionaryEntry
                Dim ThermStatItem As ThermostatSubscriptionItem
                ' The match tests the same three parts that make up the subscription key, and keys
                ' are unique, so at most one entry matches and each change is broadcast at most
                ' once.
                DictEnumerator = ThermostatSubscriptions.GetEnumerator
                Do While (DictEnumerator.MoveNext)
                    LastStat = CType(DictEnumerator.Current, DictionaryEntry)
                    ThermStatItem = CType(LastStat.Value, ThermostatSubscriptionItem)
                    If ThermStatItem.PluginName = ThisThermostatInfo.PluginName Then
                        If ThermStatItem.ThermostatNumber = ThisThermostatInfo.ThermostatNumber Then
                            If ThermStatItem.SensorNumber = ThisThermostatInfo.SensorNumber Then
                                'send the data!
                                Dim StatChangeString As String
                                ' The request id used in direct replies is replaced by this fixed
                                ' prefix, followed by the same twelve fields as the
                                ' GetThermostatInfo reply.
                                StatChangeString = "THERMOSTATCHANGE|"
                                StatChangeString = StatChangeString & ThisThermostatInfo.PluginName & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.ThermostatNumber & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.SensorNumber & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.CurrentTemp.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.HeatSet.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.CoolSet.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.ModeSet.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.FanMode.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.HoldMode.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.CurrentMode.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.CurrentFan.ToString & Chr(3)
                                StatChangeString = StatChangeString & ThisThermostatInfo.IsOperating.ToString
                                ' SendToClients receives no connection id, so the subscription's
                                ' ConnectionID does not choose the recipient here. The match only
                                ' decides whether the message is sent.
                                HST_Server.SendToClients(StatChangeString & Chr(2))
                            End If
                        End If
                    End If

                Loop

            End If
            ' The snapshot is returned whether or not it changed, so callers always get the
            ' current values.
            Return ThisThermostatInfo
        Catch ex As Exception
            ' Any other unexpected error also yields Nothing, so every caller has to handle a
            ' Nothing result.
            WriteDebug("HSTouch Server Error", "Exception in GetThermostatInfo: " & ex.Message)
            Return Nothing
        End Try

    End Function

End Class
