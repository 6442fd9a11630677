' Applies a thermostat command from a client to a plugin looked up by name. The pipe-delimited
' parameters are split, validated and then applied as up to five settings in a fixed order: heat
' setpoint, cool setpoint, mode, fan, hold. The plugin object is late-bound, so each Cmd call is
' resolved at run time, and any exception from it is treated as a failure code. Every failure logs
' a debug message and sends the request id with an error text ending in Chr(2), then stops. Only a
' full pass restarts the thermostat update timer and sends the success reply.
Partial Friend Class HSTServer

    Protected Sub ThermCommand_ThermostatCommand(ByVal Command_args As HSTServer.Command_Data)
        'ThermostatCommand|plugin|devID|subID|Heat|Cool|Mode|Fan|Hold
        Try
            ' The parameter string is expected to start at the plugin name, so index 0 is the
            ' plugin, 1 and 2 the IDs, and 3 to 7 the five settings.
            Command_args.dataArray = Split(Command_args.parms, "|")
        Catch ex As Exception
            Command_args.dataArray = Nothing
        End Try
        Try
            If Command_args.dataArray Is Nothing Then
                Command_args.sender.SendData(Command_args.id & "|NOSTAT" & Chr(2))
                Exit Sub
            End If
            ' Eight fields are required so that indexes 0 through 7 exist. For example,
            ' "Plug|5|1|68|||" splits into only 7 fields and is rejected, while
            ' "Plug|5|1|68|-1|-1|-1|-1" has 8 fields and passes.
            If Command_args.dataArray.Length < 8 Then
                'not enough parameters were provided
                WriteDebug("HSTouch Server Error", "(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters.")
                Command_args.sender.SendData(Command_args.id & "|(1-Command_Args.parms) ThermostatCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If

            Dim exitLoop As Boolean
            Command_args.sRet = ""
            Dim plugObject As Object = Nothing
            ' The -1 defaults already fail the "< 1" check below, so an ID is only used if it
            ' parses to 1 or more.
            Dim baseTID As Integer = -1
            Dim baseSID As Integer = -1

            Try
                ' The plugin name is trimmed, so surrounding spaces in the first field do not
                ' affect the lookup; a lookup that throws is treated the same as one that returns
                ' Nothing.
                plugObject = hs.Plugin(Command_args.dataArray(0).Trim)
            Catch ex As Exception
                plugObject = Nothing
            End Try

            If plugObject Is Nothing Then
                'not enough parameters were provided
                WriteDebug("HSTouch Server Error", "(2-PlugName) ThermostatCommand was not provided with a complete set of parameters.")
                Command_args.sender.SendData(Command_args.id & "|(2-PlugName) ThermostatCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If

            baseTID = GetStringNumber(Command_args.dataArray(1))
            baseSID = GetStringNumber(Command_args.dataArray(2))
            ' Both IDs must be positive; either one at zero or below rejects the whole command.
            If baseTID < 1 Or baseSID < 1 Then
                'not enough parameters were provided
                WriteDebug("HSTouch Server Error", "(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters.")
                Command_args.sender.SendData(Command_args.id & "|(3-tID/sID) ThermostatCommand was not provided with a complete set of parameters." & Chr(2))
                Exit Sub
            End If

            exitLoop = True
            If exitLoop = False Then
                WriteDebug("HSTouch Server Error", "(5) ThermostatCommand failed SupportsStat at the specified IDs: " & baseTID.ToString & "/" & baseSID.ToString)
                Command_args.sender.SendData(Command_args.id & "|(5) ThermostatCommand failed SupportsStat at the specified IDs: " & baseTID.ToString & "/" & baseSID.ToString & Chr(2))
                Exit Sub
            End If

            Dim ret As Integer

            Dim heatVal As Double
            ' A negative parsed value, or an exception while parsing, leaves heatVal at or below
            ' zero, which skips the heat setpoint instead of failing the command.
            Try
                ' This commands the heat setpoint
                heatVal = GetStringDouble(Command_args.dataArray(3))
            Catch ex2 As Exception
                heatVal = -1
            End Try

            ' Zero counts as a real value and is sent; only negatives mean "leave unchanged", so a
            ' client skips a field by sending a negative number.
            If heatVal >= 0 Then
                Try
                    ' This commands the heat setpoint
                    ret = plugObject.CmdSetHeat(baseTID, heatVal, baseSID)
                Catch ex2 As Exception
                    ret = -1
                End Try

                ' Any nonzero return is a failure, including the -1 set when the late-bound call
                ' throws; settings applied before this point are not undone.
                If ret <> 0 Then
                    WriteDebug("HSTouch Server Error", "(7) ThermostatCommand setting the heat setpoint failed.")
                    Command_args.sender.SendData(Command_args.id & "|(7) ThermostatCommand setting the heat setpoint failed." & Chr(2))
                    Exit Sub
                End If
            End If

            Dim coolVal As Double
            Try
                coolVal = GetStringDouble(Command_args.dataArray(4))
            Catch ex2 As Exception
                coolVal = -1
            End Try
            ' Same skip rule as heat: the cool setpoint is only sent when the parsed value is zero
            ' or more.
            If coolVal >= 0 Then
                Try
                    ' This commands the cool setpoint
                    ret = plugObject.CmdSetCool(baseTID, coolVal, baseSID)
                Catch ex2 As Exception
                    ret = -1
                End Try

                If ret <> 0 Then
                    WriteDebug("HSTouch Server Error", "(8) ThermostatCommand setting the cool setpoint failed.")
                    Command_args.sender.SendData(Command_args.id & "|(8) ThermostatCommand setting the cool setpoint failed." & Chr(2))
                    Exit Sub
                End If
            End If

            Dim modeval As Integer
            Try
                modeval = GetStringNumber(Command_args.dataArray(5))
            Catch ex2 As Exception
                modeval = -1
            End Try
            ' Mode, fan and hold are parsed as integers rather than doubles, but they follow the
            ' same rule where a negative value skips the setting.
            If modeval >= 0 Then
                Try
                    ' This commands the mode
                    ret = plugObject.CmdSetMode(baseTID, modeval, baseSID)
                Catch ex2 As Exception
                    ret = -1
                End Try

                If ret <> 0 Then
                    WriteDebug("HSTouch Server Error", "(9) ThermostatCommand setting the mode failed.")
                    Command_args.sender.SendData(Command_args.id & "|(9) ThermostatCommand setting the mode failed." & Chr(2))
                    Exit Sub
                End If
            End If

            Dim fanVal As Integer
            Try
                ' This commands the fan mode
                fanVal = GetStringNumber(Command_args.dataArray(6))
            Catch ex2 As Exception
                fanVal = -1
            End Try
            If fanVal >= 0 Then
                Try
                    ret = plugObject.CmdSetFan(baseTID, fanVal, baseSID)
                Catch ex2 As Exception
                    ret = -1
                End Try

                If ret <> 0 Then
                    WriteDebug("HSTouch Server Error", "(10) ThermostatCommand setting the fan mode failed.")
                    Command_args.sender.SendData(Command_args.id & "|(10) ThermostatCommand setting the fan mode failed." & Chr(2))
                    Exit Sub
                End If
            End If

            Dim holdVal As Integer
            Try
                ' This commands the hold mode
                holdVal = GetStringNumber(Command_args.dataArray(7))
            Catch ex2 As Exception
                holdVal = -1
            End Try
            ' Hold is the last setting, so reaching the end of this block means every requested
            ' setting returned 0.
            If holdVal >= 0 Then
                Try
                    ret = plugObject.CmdSetHold(baseTID, holdVal, baseSID)
                Catch ex2 As Exception
                    ret = -1
                End Try

                If ret <> 0 Then
                    WriteDebug("HSTouch Server Error", "(11) ThermostatCommand setting the hold mode failed.")
                    Command_args.sender.SendData(Command_args.id & "|(11) ThermostatCommand setting the hold mode failed." & Chr(2))
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            ' Exceptions not caught by the inner blocks land here; the log keeps ex.Message, while
            ' the client only gets a generic text.
            WriteDebug("HSTouch Server Error", "(12) ThermostatCommand failed - unhandled exception: " & ex.Message)
            Command_args.sender.SendData(Command_args.id & "|(12) ThermostatCommand failed - see the BravoBex log for more information." & Chr(2))
            Exit Sub
        End Try
        ' Stopping before starting resets the countdown, so several commands in a row push the
        ' next timer tick to one second after the last successful one.
        ThermostatUpdateTimer.Stop()
        ThermostatUpdateTimer.Interval = 1000
        ThermostatUpdateTimer.Start()

        'If loop was not exited early, then the command was a success
        ReplySuccess(Command_args)
        ' Every failure path exits before this point, so the success reply is only sent when no
        ' setting failed.
        Exit Sub
    End Sub

End Class
