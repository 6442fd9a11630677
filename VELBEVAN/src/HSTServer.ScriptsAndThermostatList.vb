#Region "Imports"
Imports System.IO
Imports Scheduler
Imports System.Web

#End Region

Partial Friend Class HSTServer

    ''' <summary>
    ''' parms is "script|function|parameters" and must have at least three fields, though the last
    ''' two may be blank. Validation errors are numbered (1) to (4) and reply "id|ERROR (n) message"
    ''' ended by vbStx. A successful call replies "id|result".
    ''' </summary>
    Protected Sub OtherCommand_RunScript(ByVal Command_Args As Command_Data)

        Dim ret As Object = Nothing
        Dim FunctionName As String
        Dim cScript As String

        Try
            ' If parms can't be split, dataArray is left Nothing, and the Else branch below
            ' answers it as error (3).
            Command_Args.dataArray = Split(Command_Args.parms, "|") ' dataArray(0)=ScriptName
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Not Command_Args.dataArray Is Nothing Then
            ' A UBound below 2 means fewer than three fields. For example, "a.vb|Main" has UBound
            ' 1 and is rejected, while "a.vb||" passes with the last two fields empty.
            If UBound(Command_Args.dataArray) < 2 Then
                WriteDebug("HSTouch Server Error", "(1) RunScript was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (1) RunScript was not provided with a complete set of parameters." & vbStx)
                Exit Sub
            End If

            If Command_Args.dataArray(0) Is Nothing Then Command_Args.dataArray(0) = ""
            If Command_Args.dataArray(1) Is Nothing Then Command_Args.dataArray(1) = ""
            ' A blank function name becomes "Main", so "a.vb||" is handled exactly like
            ' "a.vb|Main|".
            If Command_Args.dataArray(1).Trim = "" Then Command_Args.dataArray(1) = "Main"
            If Command_Args.dataArray(2) Is Nothing Then Command_Args.dataArray(2) = ""


            ' Only the script name has to be non-blank. The parameter field may stay empty and
            ' picks the first branch below.
            If Command_Args.dataArray(0).Trim = "" Then
                WriteDebug("HSTouch Server Error", "(2) RunScript was not provided with a complete set of parameters.")
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (2) RunScript was not provided with a complete set of parameters." & vbStx)
                Exit Sub
            End If


            'Check the validity of the command parameter... 
            If Not IsInScriptsFolder(Command_Args.dataArray(0).Trim) OrElse Not System.IO.File.Exists(gEXEPath & "\scripts\" & Command_Args.dataArray(0)) Then
                ' A name that resolves outside the scripts folder and a missing file both get
                ' error (4), so the client can't tell the two cases apart.
                WriteDebug("HSTouch Server Error", "(4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0))
                Command_Args.sender.SendData(Command_Args.id & "|ERROR (4) RunScript was provided with a script file that does not exist: " & Command_Args.dataArray(0) & vbStx)
                Exit Sub
            End If
        Else
            WriteDebug("HSTouch Server Error", "(3) RunScript was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|ERROR (3) RunScript was not provided with a complete set of parameters." & vbStx)
            Exit Sub
        End If

        cScript = Command_Args.dataArray(0).Trim
        FunctionName = Command_Args.dataArray(1).Trim
        WriteDebug("", "Running script: " & cScript)
        ' With no parameters, a function named Main in any case goes to hs.RunEx with Nothing,
        ' always spelled "Main". Any other function gets an empty string as its argument.
        If Command_Args.dataArray(2).Trim = "" Then

            If FunctionName.Trim.ToUpper = "MAIN" Then
                Try
                    ret = hs.RunEx(cScript, "Main", Nothing)
                Catch ex As Exception
                    ' Errors from running the script have their own numbering, (1) to (4),
                    ' separate from the validation errors. They reply without writing a debug log
                    ' entry.
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (1)Error executing script with hs.Run - check the BravoBex log for more information." & vbStx)
                    Exit Sub
                End Try
            Else
                Try
                    ret = hs.RunEx(cScript, FunctionName, "")
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (2)Error executing script with hs.RunEx - check the BravoBex log for more information." & vbStx)
                    Exit Sub
                End Try
            End If
        Else
            ' When parameters are given, a script name ending in ".vb" (any case) gets them split
            ' on vbEot into an array. For example, "1" & vbEot & "on" becomes two elements. Other
            ' scripts get the raw string unsplit.
            If cScript.Trim.ToUpper.EndsWith(".VB") Then
                Dim ParmArray() As Object
                ParmArray = Split(Command_Args.dataArray(2), vbEot)
                Try
                    ret = hs.RunEx(cScript, FunctionName, ParmArray)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (3)Error executing script with hs.RunEx - check the BravoBex log for more information." & vbStx)
                    Exit Sub
                End Try
            Else
                Dim sParmArray As String
                sParmArray = Command_Args.dataArray(2)
                Try
                    ret = hs.RunEx(cScript, FunctionName, sParmArray)
                Catch ex As Exception
                    Command_Args.sender.SendData(Command_Args.id & "|ERROR (4)Error executing script with hs.RunEx - check the BravoBex log for more information." & vbStx)
                    Exit Sub
                End Try
            End If
        End If

        'Prevent errors when scripts return nothing
        If ret Is Nothing Then ret = 0

        ' Last_OK_Trans_ID is updated only on the success path, before the reply is sent.
        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
        ' The result is sent through ToString, so a script that returned nothing replies "id|0"
        ' because of the step above.
        Command_Args.sender.SendData(Command_Args.id & "|" & ret.ToString & vbStx)

        WriteDebug("", "Done running script: " & cScript)


    End Sub
    ''' <summary>
    ''' baseDir ends with a separator, so a sibling folder such as "scripts2" doesn't match the
    ''' prefix. A name like "sub\x.vb" resolves inside and passes, while "..\x.vb" resolves outside
    ''' and fails. Illegal path characters throw, and that counts as outside.
    ''' </summary>
    Private Function IsInScriptsFolder(ByVal scriptName As String) As Boolean
        Try
            Dim baseDir As String = Path.GetFullPath(gEXEPath & "\scripts\")
            Dim fullPath As String = Path.GetFullPath(baseDir & scriptName)
            Return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Every plugin whose Capabilities include all bits of CA_THERM is asked about each of its
    ''' thermostats, and the answers are packed into a single reply string. If no plugin list is
    ''' available, or nothing is found, the reply is "id|NONE". An exception caught at the end sends
    ''' no reply at all.
    ''' </summary>
    Protected Sub ThermCommand_GetAllThermostats(ByVal Command_Args As Command_Data)
        Try
            Dim colPlugins As Collection
            Dim loopPlugin As Object
            Dim capint As Integer
            colPlugins = Nothing
            Try
                ' A failure to get the plugin collection is treated the same as getting no
                ' collection.
                colPlugins = hs.GetPluginsEx
            Catch
                colPlugins = Nothing
            End Try
            If colPlugins Is Nothing Then
                WriteDebug("", "ERROR: Could not get any thermostat plugins.")
                Command_Args.sender.SendData(Command_Args.id & "|NONE" & vbStx)
                Exit Sub
            End If
            Dim ThermData As String
            Dim tempName As String
            Command_Args.sRet = ""
            ThermData = ""
            tempName = ""
            For Each loopPlugin In colPlugins
                If Not loopPlugin Is Nothing Then
                    Try
                        ' A plugin whose Capabilities call throws is given 0 and skipped.
                        capint = loopPlugin.Capabilities
                    Catch
                        capint = 0
                    End Try
                    ' The And mask requires every bit of CA_THERM to be set, not just one of them.
                    If (capint And CA_THERM) = CA_THERM Then
                        tempName = ""
                        Try
                            tempName = loopPlugin.Name
                        Catch
                            tempName = ""
                        End Try
                        WriteDebug("", "Found thermostat plugin: " & tempName)
                        If tempName Is Nothing Then tempName = ""
                        ' A plugin with a blank or missing name is skipped, even though it was
                        ' already logged as found.
                        If tempName.Trim = "" Then
                        Else
                            Dim numstats As Integer
                            Dim numtemps As Integer
                            Try
                                numstats = loopPlugin.NThermostats
                            Catch
                                numstats = 0
                            End Try
                            WriteDebug("", "NumStats: " & numstats.ToString)
                            ' A plugin with zero thermostats adds nothing. Otherwise Chr(5) is
                            ' added first to separate its records from those of earlier plugins.
                            If numstats <> 0 Then
                                If ThermData <> "" Then ThermData &= Chr(5)
                                ' Thermostat indexes start at 1. Each record holds the plugin
                                ' name, thermostat name, location and index, each followed by
                                ' vbEtx, then the temperature count followed by vbEot, then the
                                ' sensor section.
                                For i As Integer = 1 To numstats
                                    If i > 1 Then ThermData &= Chr(5)
                                    ThermData &= tempName & vbEtx
                                    Dim tempStr As String
                                    Try
                                        tempStr = loopPlugin.ThermName(i)
                                    Catch
                                        ' A missing name or location becomes a single space, so
                                        ' the field is never empty.
                                        tempStr = " "
                                    End Try
                                    If tempStr Is Nothing Then tempStr = " "
                                    ThermData &= tempStr & vbEtx
                                    Try
                                        tempStr = loopPlugin.ThermLoc(i)
                                    Catch
                                        tempStr = " "
                                    End Try
                                    If tempStr Is Nothing Then tempStr = " "
                                    ThermData &= tempStr & vbEtx
                                    ThermData &= i.ToString & vbEtx

                                    Try
                                        ' A failed count query gives 0, which produces the
                                        ' placeholder sensor below.
                                        numtemps = loopPlugin.NTemps(i)
                                    Catch
                                        numtemps = 0
                                    End Try
                                    ThermData &= numtemps.ToString & vbEot
                                    WriteDebug("", "NumTemps: " & numtemps.ToString)
                                    If numtemps = 0 Then
                                        ' With no sensors, a placeholder is written: index "0",
                                        ' six False flags and 0 setbacks, ended by vbACK.
                                        ThermData &= "0" & vbEtx & "False" & vbEtx & "False" & vbEtx & "False" & vbEtx & "False" & vbEtx & "False" & vbEtx & "False" & vbEtx & "0" & vbACK
                                    Else
                                        ' Sensor indexes start at 1. Each sensor holds its index,
                                        ' six capability flags (cool set, direct, hold, hold
                                        ' override, aux, operating) and its setback count. Fields
                                        ' are separated by vbEtx, and vbACK goes between sensors
                                        ' but not after the last one. For example, two sensors
                                        ' give "1…0" & vbACK & "2…0".
                                        For n As Integer = 1 To numtemps
                                            If n > 1 Then ThermData &= vbACK
                                            Dim tempBool As Boolean
                                            ThermData &= n.ToString & vbEtx
                                            ' A capability query that throws is reported as False.
                                            ' The same rule applies to each flag below.
                                            Try
                                                tempBool = loopPlugin.SupportsCoolSet(i, n)
                                            Catch
                                                tempBool = False
                                            End Try
                                            ThermData &= tempBool.ToString & vbEtx
                                            Try
                                                tempBool = loopPlugin.SupportsDirect(i, n)
                                            Catch
                                                tempBool = False
                                            End Try
                                            ThermData &= tempBool.ToString & vbEtx
                                            Try
                                                tempBool = loopPlugin.SupportsHold(i, n)
                                            Catch
                                                tempBool = False
                                            End Try
                                            ThermData &= tempBool.ToString & vbEtx
                                            Try
                                                tempBool = loopPlugin.SupportsHoldOverride(i, n)
                                            Catch
                                                tempBool = False
                                            End Try
                                            ThermData &= tempBool.ToString & vbEtx
                                            Try
                                                tempBool = loopPlugin.SupportsAux(i, n)
                                            Catch
                                                tempBool = False
                                            End Try
                                            ThermData &= tempBool.ToString & vbEtx
                                            Try
                                                tempBool = loopPlugin.SupportsOperating(i, n)
                                            Catch
                                                tempBool = False
                                            End Try
                                            ThermData &= tempBool.ToString & vbEtx
                                            Dim numsetbacks As Integer
                                            Try
                                                ' A failed setback query reports 0. This is the last
                                                ' field of the sensor, so no vbEtx follows it.
                                                numsetbacks = loopPlugin.NumSetBacks(i, n)
                                            Catch
                                                numsetbacks = 0
                                            End Try
                                            ThermData &= numsetbacks.ToString

                                            ' This logs the whole string built so far, so it grows
                                            ' with every sensor.
                                            WriteDebug("", "ThermInfo: " & ThermData)
                                        Next

                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            Next

            ' If no plugin produced a thermostat record, ThermData stays empty and the reply is
            ' "NONE".
            If ThermData = "" Then
                Command_Args.sRet = "NONE"
            Else
                Command_Args.sRet = ThermData
            End If

            ' The packed string is sent after "id|" and ended by vbStx.
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbStx)
        Catch ex As Exception
            ' Only the log records the failure. The client gets no reply, so it has to handle the
            ' missing answer itself.
            WriteDebug("HSTouch Server Error", "Exception in GetAllThermostats: " & ex.Message)
        End Try
    End Sub
End Class
