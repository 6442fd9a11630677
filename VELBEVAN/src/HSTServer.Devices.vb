' Answers client device requests using the HomeSeer object hs: it reports device status, control
' lists, device details and values, and it sets a value. Each handler takes a Command_Data, builds
' a payload in sRet or a StringBuilder, and sends "id|payload" followed by vbSTX through
' Command_Args.sender. Fields are joined with vbETX. List replies end each device record with
' vbEOT or vbBEL, and controls within a device are separated by vbACK. A failed lookup usually
' gives an empty payload or the text "NOTHING" rather than an error, and exceptions are logged
' through WriteDebug.
Imports System.Text
Imports System.Web.HttpUtility
Imports System.IO

Partial Friend Class HSTServer

#Region "HS Interface Functions"

    ''' <summary>
    ''' Sends one record per device: ref, decoded status and image path. If no enumerator is
    ''' returned, or an exception escapes the loop, nothing is sent to the client and the problem is
    ''' only logged.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceCAPIStatusAll(ByVal Command_Args As Command_Data)

        Dim sReply As New StringBuilder
        Dim sCurData As String

        Dim oEnumerator As Object

        Dim device As Object

        Try

            ' The enumerator is late-bound. It is walked with Finished and GetNext until Finished
            ' turns true.
            oEnumerator = hs.GetDeviceEnumerator()
            If oEnumerator Is Nothing Then
                WriteDebug("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
                Exit Sub
            End If

            Dim Status As Object
            Dim sImg As String

            Do While Not oEnumerator.Finished
                device = oEnumerator.GetNext()
                ' Only devices whose type string is exactly "Z-Wave Root Device" are left out of
                ' the reply.
                If device.dev_type_string <> "Z-Wave Root Device" Then

                    Try
                        ' If the status lookup throws, Continue Do skips that device, so it adds
                        ' no record.
                        Status = hs.CAPIGetStatus(device.ref)
                    Catch ex As Exception
                        Status = Nothing
                        Continue Do
                    End Try

                    sImg = Status.ImageFile

                    ' Relative paths get a leading slash so they can be joined to the html folder
                    ' below. For example, "images/x.gif" becomes "/images/x.gif".
                    If sImg IsNot Nothing AndAlso sImg.StartsWith("/") = False Then
                        sImg = "/" + sImg
                    End If

                    If Not sImg Is Nothing Then
                        ' Any path containing "http", in any letter case, is passed through
                        ' without a file check.
                        If sImg.ToLower.Contains("http") = True Then
                            '//external file, cant check
                        Else
                            ' For example, "/images/x.gif" maps to gEXEPath & "\html\images\x.gif"
                            ' once forward slashes become backslashes. If that file does not
                            ' exist, the default custom.gif path is sent instead.
                            Dim stfullPath As String = HTMLPublic.gEXEPath & "\html" & sImg
                            stfullPath = stfullPath.Replace("/", "\")
                            If (File.Exists(stfullPath)) Then
                                '// its there, do nothing
                            Else
                                sImg = "/images/HomeSeer/custom.gif"
                            End If
                        End If
                    Else
                        ' A device with no image name also gets the default custom.gif path.
                        sImg = "/images/HomeSeer/custom.gif"
                    End If

                    ' The status text is HTML-decoded before sending, so an entity such as "&amp;"
                    ' reaches the client as "&".
                    sCurData = device.Ref.ToString & vbETX & HtmlDecode(Status.Status) & vbETX & sImg

                    sReply.Append(sCurData)
                    ' EOT follows every record, including the last one. An empty device list
                    ' gives an empty payload.
                    sReply.Append(vbEOT)

                End If

            Loop

            Command_Args.sRet = sReply.ToString
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbSTX)

        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception in GetAllDevices: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Sends the controls of the device ref given in parms. Each control is label, type, value and
    ''' data, and controls are separated by vbACK. Val reads only the leading number, so "12abc"
    ''' looks up ref 12 and a non-numeric string looks up ref 0.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceControl(ByVal Command_Args As Command_Data)

        Dim cc As Collection
        Dim ccObj As Object

        Try
            ' If CAPIGetControl throws, cc becomes Nothing, and the client receives "NOTHING"
            ' instead of an error.
            cc = hs.CAPIGetControl(CInt(Val(Command_Args.parms.Trim)))
        Catch ex As Exception
            cc = Nothing
        End Try
        If Not cc Is Nothing Then
            Command_Args.sRet = ""
            Try
                For Each ccObj In cc
                    If Not ccObj Is Nothing Then
                        ' The separator goes before every control except the first. The check
                        ' trims the reply, so no separator is added while the reply is still
                        ' blank.
                        If Command_Args.sRet.Trim <> "" Then Command_Args.sRet &= vbACK
                        ' A missing label is sent as a single space, so the field position stays
                        ' the same.
                        If Not ccObj.Label Is Nothing Then
                            Command_Args.sRet = Command_Args.sRet & ccObj.Label & vbETX
                        Else
                            Command_Args.sRet &= " " & vbETX
                        End If
                        ' The control type is sent as its integer value. A missing type is sent as
                        ' "0".
                        If Not ccObj.ControlType Is Nothing Then
                            Command_Args.sRet = Command_Args.sRet & CInt(ccObj.ControlType).ToString & vbETX
                        Else
                            Command_Args.sRet = Command_Args.sRet & "0" & vbETX
                        End If
                        If Not ccObj.ControlValue Is Nothing Then
                            ' Enum values are sent as their integer, other values through
                            ' ToString, and a missing value as an empty field.
                            If TypeOf (ccObj.controlvalue) Is System.Enum Then
                                Command_Args.sRet = Command_Args.sRet & CType(ccObj.ControlValue, Integer).ToString & vbETX
                            Else
                                Command_Args.sRet = Command_Args.sRet & ccObj.ControlValue.ToString & vbETX
                            End If
                        Else
                            Command_Args.sRet = Command_Args.sRet & vbETX
                        End If
                        If Not ccObj.ControlData Is Nothing Then
                            Command_Args.sRet = Command_Args.sRet & ccObj.ControlData.ToString
                        Else
                            Command_Args.sRet = Command_Args.sRet & vbETX
                        End If
                    End If
                Next
            Catch ex As Exception
                ' An exception while building the controls replaces the whole partial reply with
                ' this marker. The marker is still sent below.
                Command_Args.sRet = "ERROR IN CCobj LOOP"
                WriteDebug("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message)
            End Try
        Else
            Command_Args.sRet = "NOTHING"
        End If
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbSTX)

    End Sub
    ''' <summary>
    ''' Uses the same control encoding as GetDeviceControl, but for every device. Each device record
    ''' starts with its ref and ends with vbBEL. Devices whose control lookup throws or returns
    ''' Nothing are left out. If no enumerator is returned, nothing is sent to the client.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceControlAll(ByVal Command_Args As Command_Data)

        Dim cc As Collection
        Dim ccObj As Object
        Dim sTemp As String = ""
        Dim sReply As New StringBuilder

        Dim oEnumerator As Object = hs.GetDeviceEnumerator()
        If oEnumerator Is Nothing Then
            WriteDebug("HSTouch Server Error", "Could not get an enumerator from HomeSeer for devices.")
            Exit Sub
        End If

        Command_Args.sRet = ""
        Dim o As Object
        Do While Not oEnumerator.Finished
            o = oEnumerator.GetNext
            Try
                cc = hs.CAPIGetControl(o.ref)
            Catch ex As Exception
                cc = Nothing
            End Try
            If Not cc Is Nothing Then
                Try
                    ' sTemp starts with the ref, so it is never empty, and vbACK also separates
                    ' the ref from the first control. For example, ref 5 gives "5", vbACK, then
                    ' label, vbETX, type, and so on.
                    sTemp = o.ref.ToString

                    For Each ccObj In cc
                        If Not ccObj Is Nothing Then
                            If sTemp <> "" Then sTemp &= vbACK
                            If Not ccObj.Label Is Nothing Then
                                sTemp = sTemp & ccObj.Label & vbETX
                            Else
                                sTemp &= " " & vbETX
                            End If
                            If Not ccObj.ControlType Is Nothing Then
                                sTemp = sTemp & CInt(ccObj.ControlType).ToString & vbETX
                            Else
                                sTemp &= "0" & vbETX
                            End If
                            If Not ccObj.ControlValue Is Nothing Then
                                If TypeOf (ccObj.controlvalue) Is System.Enum Then
                                    sTemp = sTemp & CType(ccObj.ControlValue, Integer).ToString & vbETX
                                Else
                                    sTemp = sTemp & ccObj.ControlValue.ToString & vbETX
                                End If
                            Else
                                sTemp &= vbETX
                            End If
                            If Not ccObj.ControlData Is Nothing Then
                                sTemp &= ccObj.ControlData.ToString
                            Else
                                sTemp &= vbETX
                            End If
                        End If
                    Next

                    ' A device's text is appended only after all its controls encode without an
                    ' exception. If one fails, that device's partial text is dropped and the loop
                    ' moves on to the next device.
                    sReply.Append(sTemp)
                    sReply.Append(vbBEL)
                    sTemp = ""

                Catch ex As Exception
                    Command_Args.sRet = "ERROR IN CCobj LOOP"
                    WriteDebug("HSTouch Server Error", "Exception in CCobj loop of GETDEVICECONTROL, " & ex.Message)
                End Try
            End If

        Loop

        ' The reply comes from sReply alone, so it contains only devices that were fully encoded.
        Command_Args.sRet = sReply.ToString
        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbSTX)

    End Sub
    ''' <summary>
    ''' Sends these vbETX-separated fields in a fixed order: "1", name, location, location2, ref,
    ''' hc, dc, can_dim, misc, value, type string and interface. An unknown ref sends an empty
    ''' payload after "id|".
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceInfo(ByVal Command_Args As Command_Data)

        Dim lDV As Integer
        Try

            ' dv is kept on Command_Args. It is cleared first, and a lookup exception also leaves
            ' it Nothing.
            Command_Args.dv = Nothing
            Try
                Command_Args.dv = hs.GetDeviceByRef(CInt(Val(Command_Args.parms.Trim)))
            Catch ex As Exception
                Command_Args.dv = Nothing
            End Try

            Command_Args.sRet = ""
            If Not Command_Args.dv Is Nothing Then
                Command_Args.sRet = Command_Args.sRet & "1" & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Name & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Location & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Location2 & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.Ref.ToString & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.hc & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.dc & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.can_dim.ToString & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.misc.ToString & vbETX
                Try
                    ' The value is looked up by joining the trimmed house code and device code.
                    ' For example, hc "A" and dc "1" give "A1". A failed lookup reports 0.
                    lDV = hs.DeviceValue(Command_Args.dv.hc.ToString.Trim & Command_Args.dv.dc.ToString.Trim)
                Catch ex As Exception
                    lDV = 0
                End Try

                Command_Args.sRet = Command_Args.sRet & lDV.ToString & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.dev_type_string & vbETX
                Command_Args.sRet = Command_Args.sRet & Command_Args.dv.interface
            End If
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbSTX)

        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception in GetDeviceInfo: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Sends only the device's numeric value, found by the joined hc and dc as in GetDeviceInfo. An
    ''' unknown ref sends an empty payload.
    ''' </summary>
    Protected Sub DeviceCommand_GetDeviceValue(ByVal Command_Args As Command_Data)

        Dim lDV As Integer
        Try

            Command_Args.dv = Nothing
            Try
                Command_Args.dv = hs.GetDeviceByRef(CInt(Val(Command_Args.parms.Trim)))
            Catch ex As Exception
                Command_Args.dv = Nothing
            End Try

            Command_Args.sRet = ""
            If Not Command_Args.dv Is Nothing Then
                Try
                    lDV = hs.DeviceValue(Command_Args.dv.hc.ToString.Trim & Command_Args.dv.dc.ToString.Trim)
                Catch ex As Exception
                    lDV = 0
                End Try
                Command_Args.sRet = lDV.ToString
            End If
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & vbSTX)

        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "Exception in GetDeviceValue: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Expects parms as "ref|value". The steps run in this order: split the parms, check the field
    ''' count, look up the device, parse the value, check the device, then set the value. Each
    ''' failed check sends its own error text and exits.
    ''' </summary>
    Protected Sub DeviceCommand_SetDeviceValue(ByVal Command_Args As Command_Data)

        Try
            ' Fields after the second are ignored. For example, "12|50|x" sets device 12 to 50.
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        If Command_Args.dataArray Is Nothing Then
            WriteDebug("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & vbSTX)
            Exit Sub
        ElseIf UBound(Command_Args.dataArray) < 1 Then
            WriteDebug("HSTouch Server Error", "SetDeviceValue was not provided with a complete set of parameters.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was not provided with a complete set of parameters." & vbSTX)
            Exit Sub
        End If

        Command_Args.dv = Nothing
        Try
            Command_Args.dv = hs.GetDeviceByRef(CInt(Val(Command_Args.dataArray(0).Trim)))
        Catch ex As Exception
            Command_Args.dv = Nothing
        End Try

        Dim lDV As Integer
        Dim sDV As String

        Try
            ' Val reads the leading number, so "50%" gives 50 and "abc" gives 0. Assigning the
            ' result to Integer rounds it. A number too large for Integer throws and is reported
            ' as an invalid value.
            lDV = Val(Command_Args.dataArray(1).Trim)
        Catch ex As Exception
            WriteDebug("HSTouch Server Error", "SetDeviceValue was given an invalid device value parameter.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was given an invalid device value parameter." & vbSTX)
            Exit Sub
        End Try

        sDV = ""

        ' The device is checked after the value is parsed, so a bad value is reported before a bad
        ' ref.
        If Command_Args.dv Is Nothing Then
            WriteDebug("HSTouch Server Error", "SetDeviceValue was passed an invalid device reference.")
            Command_Args.sender.SendData(Command_Args.id & "|SetDeviceValue was passed an invalid device reference." & vbSTX)
            Exit Sub
        End If
        sDV = Command_Args.dv.hc.ToString.Trim & Command_Args.dv.dc.ToString.Trim

        ' Sets the value through ExecX10 with the "Value Set" command at the joined hc and dc
        ' address. ReplySuccess is then called without checking any result.
        hs.ExecX10(sDV, "Value Set", lDV, 0, False)
        ReplySuccess(Command_Args)

    End Sub
#End Region

End Class
