Imports System.Threading
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Sockets
Imports Microsoft.Win32

Partial Class HSTServer

    ''' <summary>
    ''' Handles a login whose parameters are "user::password" in plain text. It answers the client
    ''' directly in every case. The steps run in this order: the platform gate, the separator check,
    ''' password validation, then the role check. A failure at any step ends the command with its
    ''' own reply text.
    ''' </summary>
    Protected Sub OtherCommand_Authenticate(ByVal Command_Args As Command_Data)
        'Skip ReplySuccess since this command is handled right here (response given here)
        WriteDebug("", "Got data from " + Command_Args.sender.Name + " : (AUTHENTICATION MESSAGE)")

        ' A mobile client whose platform flag is off is refused before any credentials are read.
        ' The refusal text still goes back under the request id so the client can show it.
        If Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone And Not iPhoneEnabled Then
            WriteDebug("HSTouch Server", "iPhone/iPod Touch connection refused, iPhone plugin not enabled or no license.")
            Command_Args.sender.SendData(Command_Args.id & "|iPhone plugin not enabled or expired" & Chr(2))
            Exit Sub
        ElseIf Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android And Not AndroidEnabled Then
            WriteDebug("HSTouch Server", "Android connection refused, Android plugin not enabled or no license.")
            Command_Args.sender.SendData(Command_Args.id & "|Android plugin not enabled or expired" & Chr(2))
            Exit Sub
        End If

        ' Without "::" there is no user/password pair. The client gets the same "Bad user/pass"
        ' reply as for wrong credentials.
        If Command_Args.parms.Contains("::") = False Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "Bad user/pass" & Chr(2))
            Exit Sub
        End If


        Dim vals() As String
        ' The split is on the first and later "::" separators, and only the first two pieces are
        ' used. "bob::pw" gives {"bob","pw"}, while "a::b::c" validates with password "b".
        vals = Split(Command_Args.parms, "::")

        Dim bGoodPass As Boolean = False

        ' An exception from validation counts as a failed password, so a lookup error never
        ' authenticates.
        Try
            bGoodPass = hs.WebValidateUser(vals(0).Trim(), vals(1).Trim)
        Catch ex As Exception
            bGoodPass = False
        End Try

        If Not bGoodPass Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "Bad user/pass" & Chr(2))
            Exit Sub
        End If

        ' A valid password is not enough, because the user's role is checked next. The role starts
        ' as User_Invalid, so a failing role lookup also ends in rejection.
        Dim u_right As UserRight = UserRight.User_Invalid
        Try
            u_right = HTMLPublic.GetUserRight(vals(0).Trim())
        Catch ex As Exception
            u_right = UserRight.User_Invalid
        End Try

        ' Invalid, guest and local-guest roles get "INVALID LEVEL", and IsAuthenticated is left
        ' unchanged.
        If u_right = UserRight.User_Invalid Or u_right = UserRight.User_Guest Or u_right = UserRight.User_Guest_Local Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "INVALID LEVEL" & Chr(2))
        Else
            Command_Args.sender.IsAuthenticated = True
            ' The success reply repeats the id after "ok". For example, request id 7 gives
            ' "7|ok7".
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))

            ' Mobile clients stop here. Any other client triggers a TIMECHANGE broadcast of the
            ' server's local time, Now.ToString, to every connected client through SendToClients,
            ' not only to the one that logged in.
            If Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone Or _
                Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android Then
                Exit Sub
            End If

            HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & Chr(2))
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps and replies as OtherCommand_Authenticate. The difference is that both
    ''' halves of "user::password" arrive as Base64 AES ciphertext and are decrypted before
    ''' validation.
    ''' </summary>
    Protected Sub OtherCommand_AuthenticateENC(ByVal Command_Args As Command_Data)
        'Skip ReplySuccess since this command is handled right here (response given here)


        If Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone And Not iPhoneEnabled Then
            WriteDebug("HSTouch Server", "iPhone/iPod Touch connection refused, iPhone plugin not enabled or no license.")
            Command_Args.sender.SendData(Command_Args.id & "|iPhone plugin not enabled or expired" & Chr(2))
            Exit Sub
        ElseIf Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android And Not AndroidEnabled Then
            WriteDebug("HSTouch Server", "Android connection refused, Android plugin not enabled or no license.")
            Command_Args.sender.SendData(Command_Args.id & "|Android plugin not enabled or expired" & Chr(2))
            Exit Sub
        End If

        If Command_Args.parms.Contains("::") = False Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "Bad user/pass" & Chr(2))
            Exit Sub
        End If

        Dim aesCrypt As AES
        Dim vals() As String
        vals = Split(Command_Args.parms, "::")

        Dim bGoodPass As Boolean = False
        Dim u_right As UserRight
        Dim username As String = ""
        Dim userpass As String

        Try
            ' Both fields are decrypted with one AES object built from this fixed passphrase, so
            ' the client must encrypt with the same key. Bad Base64, a wrong key or a missing
            ' second field all throw into the catch, which leaves bGoodPass False.
            Dim password As String = "YOUR_SHARED_KEY"
            aesCrypt = New AES(password)

            username = aesCrypt.DecryptFromBase64(vals(0))
            userpass = aesCrypt.DecryptFromBase64(vals(1))

            aesCrypt = Nothing
            ' Validation and the role lookup below both use the decrypted username, not the raw
            ' ciphertext in vals.
            bGoodPass = hs.WebValidateUser(username, userpass)

        Catch ex As Exception
            bGoodPass = False
        End Try

        If Not bGoodPass Then
            ' The username is logged as far as it was decrypted. It stays "" if the first field
            ' could not be decrypted.
            WriteDebug("Error", "Client login refused, bad username/pass, username requested was: " & username)
            Command_Args.sender.SendData(Command_Args.id & "|" & "Bad user/pass" & Chr(2))
            Exit Sub
        End If
        u_right = UserRight.User_Invalid
        Try
            u_right = HTMLPublic.GetUserRight(username)
        Catch ex As Exception
            u_right = UserRight.User_Invalid
        End Try

        If u_right = UserRight.User_Invalid Or u_right = UserRight.User_Guest Or u_right = UserRight.User_Guest_Local Then
            Command_Args.sender.SendData(Command_Args.id & "|" & "INVALID LEVEL" & Chr(2))
        Else
            Command_Args.sender.IsAuthenticated = True
            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))

            If Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_iPhone Or _
                Command_Args.sender.Client_Platform = ClientConnection.Client_Platforms.Client_Platform_Android Then
                Exit Sub
            End If

            HST_Server.SendToClients("TIMECHANGE|" & Now.ToString & Chr(2))
        End If
    End Sub

    ''' <summary>
    ''' Reads the template name, host, local port and remote port from dataArray positions 3 to 6,
    ''' so dataArray must already hold at least seven entries. Only "Neon Blue Small" produces a
    ''' configuration. Any other template sends an empty payload, "id|". CInt throws on non-numeric
    ''' ports, and nothing here catches it.
    ''' </summary>
    Protected Sub OtherCommand_AutoConfig(ByVal Command_Args As Command_Data)

        Dim C As ConfigGenerator
        Dim sConfig As String = ""
        Dim stemplate = Command_Args.dataArray(3)
        Dim sHost = Command_Args.dataArray(4)
        Dim sLport = Command_Args.dataArray(5)
        Dim sRport = Command_Args.dataArray(6)

        Select Case stemplate
            Case "Neon Blue Small"
                C = New NeonBlueConfigGenerator()
                sConfig = C.GenConfig(sHost, CInt(sLport), CInt(sRport))
        End Select

        Command_Args.sender.SendData(Command_Args.id & "|" & sConfig & Chr(2))

    End Sub

    ''' <summary>
    ''' Sets the shared gDebug flag from parms through CBool. "True", "False" or a number work, with
    ''' 0 giving False and any other number True. Other text throws, and the catch logs the error
    ''' without replying.
    ''' </summary>
    Protected Sub OtherCommand_DebugHost(ByVal Command_Args As Command_Data)

        Try

            gDebug = CBool(Command_Args.parms)
            WriteDebug("", "Got DebugHost data from " + Command_Args.sender.Name + " : " + Join(Command_Args.dataArray, "|"))

            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
        Catch ex As Exception
            WriteDebug("HSTouch Server", "ERROR: Exception in DebugHost line " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the same gDebug flag as DebugHost, with the same parsing and the same "ok"+id reply.
    ''' </summary>
    Protected Sub OtherCommand_DebugComm(ByVal Command_Args As Command_Data)

        Try
            gDebug = CBool(Command_Args.parms)
            WriteDebug("", "Got DebugComm data from " + Command_Args.sender.Name + " : " + Join(Command_Args.dataArray, "|"))

            Command_Args.sender.SendData(Command_Args.id & "|ok" & Command_Args.id & Chr(2))
        Catch ex As Exception
            WriteDebug("HSTouch Server", "ERROR: Exception in DebugComm line " & ex.Message)
        End Try
    End Sub

    Protected Sub OtherCommand_GetHSWebSite(ByVal Command_Args As Command_Data)

        Dim sRet As String = ""


        Try
            sRet = "http://" & Mid(hs.LANIP, 1, InStr(hs.LANIP, "(") - 1).Trim & ":" & hs.WebServerPort & Chr(6) & _
                 "http://" & Mid(hs.WANIP, 1, InStr(hs.WANIP, "(") - 1).Trim & ":" & hs.WebServerPort

            Command_Args.sender.SendData(Command_Args.id & "|" & sRet & Chr(2))
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Parameters are Chr(3)-separated: action, source and data are required, and two optional
    ''' extra parameters follow. The work is done by GetRSSData, whose result becomes the payload.
    ''' </summary>
    Protected Sub OtherCommand_RSSData(ByVal Command_Args As Command_Data)

        Dim RSSAction As String = ""
        Dim RSSSource As String = ""
        Dim RSSData As String = ""
        Dim sFinal_Ret As String = ""
        Dim RSSParm1 As String = ""
        Dim RSSParm2 As String = ""

        Try

            Try
                Command_Args.dataArray = Split(Command_Args.parms, Chr(3))
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            ' A missing action, source or data field throws to the outer catch. That catch logs
            ' the error and replies with whatever sRet already holds.
            RSSAction = Command_Args.dataArray(0).Trim()
            RSSSource = Command_Args.dataArray(1).Trim()
            RSSData = Command_Args.dataArray(2).Trim()
            Try
                ' The optional fields stay "" when they are absent.
                RSSParm1 = Command_Args.dataArray(3).Trim()
            Catch ex As Exception

            End Try
            Try
                RSSParm2 = Command_Args.dataArray(4).Trim()
            Catch ex As Exception

            End Try


            ' An empty action skips GetRSSData and replies with the current sRet.
            If RSSAction = "" Then
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                Exit Sub
            End If

            sFinal_Ret = GetRSSData(RSSAction, RSSSource, RSSData, RSSParm1, RSSParm2)

            Command_Args.sender.SendData(Command_Args.id & "|" & sFinal_Ret & Chr(2))
        Catch ex As Exception
            WriteDebug("HSTouch Server", "Error in RSSData: " & ex.Message)
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try

    End Sub

    ''' <summary>
    ''' Sends one file from the application folder as "FILE" followed by Base64 of its bytes. It
    ''' replies "NOTHING" when the path is rejected or the file cannot be read.
    ''' </summary>
    Protected Sub OtherCommand_GetFile(ByVal Command_Args As Command_Data)

        Dim FileName As String

        Try
            Command_Args.dataArray = Split(Command_Args.parms, "|")
        Catch ex As Exception
            Command_Args.dataArray = Nothing
        End Try

        FileName = ""

        Try


            FileName = Command_Args.dataArray(0).Trim()
            FileName = hs.getAppPath & "/" & FileName.Replace("file://", "")

            WriteDebug("", "Requesting normal file: " & FileName)

            ' IsInsideFolder resolves ".." segments, so a name like "../x" that climbs out of the
            ' app path is refused here before any read.
            If Not IsInsideFolder(hs.getAppPath, FileName) Then
                WriteDebug("Error", "File requested by client is outside the application folder: " & FileName)
                Command_Args.sRet = "NOTHING"
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                Exit Sub
            End If

        Catch ex As Exception
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
            Exit Sub
        End Try

        Try
            ' The whole file is read into memory and sent as one message. Any read failure is
            ' logged as "not found", whatever the cause.
            Dim filebuf() As Byte = File.ReadAllBytes(FileName)
            Command_Args.sender.SendData(Command_Args.id & "|" & "FILE" & Convert.ToBase64String(filebuf) & Chr(2))
        Catch ex As Exception
            WriteDebug("Error", "File requested by client was not found: " & FileName)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

        End Try

    End Sub

    ''' <summary>
    ''' Parameters are name|width|height|hires. A name starting with "http:" is downloaded, resized
    ''' if needed and cached per client IP. Any other name is served from the html folder under
    ''' gEXEPath. Every path ends in either "FILE"+Base64 or "NOTHING".
    ''' </summary>
    Protected Sub OtherCommand_GetImage(ByVal Command_Args As Command_Data)

        Dim ImageName As String = ""

        Dim converted_image_data() As Byte = Nothing
        Dim bHires As Boolean = False
        Dim ip As String

        Dim sw As New Stopwatch


        ' The sender's IP is the cache key, so each client holds at most one cached image at a
        ' time.
        ip = Command_Args.sender.RemoteIPAddress.ToString


        Try

            Try
                Command_Args.dataArray = Split(Command_Args.parms, "|")
            Catch ex As Exception
                Command_Args.dataArray = Nothing
            End Try

            ImageName = ""

            Try
                ImageName = Command_Args.dataArray(0).Trim()
                ' "&7C" in the name is turned back into "|", because a literal "|" would have
                ' split the parameters.
                ImageName = ImageName.Replace("&7C", "|")
            Catch ex As Exception

            End Try

            Try
                bHires = CBool(Command_Args.dataArray(3).Trim())
            Catch ex As Exception

            End Try

            If ImageName <> "" Then

                Dim imgwidth As Integer = 0
                Dim imgheight As Integer = 0
                Try
                    imgwidth = CInt(Command_Args.dataArray(1))
                Catch ex As Exception

                End Try
                Try
                    imgheight = CInt(Command_Args.dataArray(2))
                Catch ex As Exception

                End Try

                Dim sFileName As String = ""

                ' The prefix test is case-insensitive and matches "http:" only. An "https:" name
                ' falls through to the local-file path below.
                If ImageName.ToLower.StartsWith("http:") Then
                    Dim de As DictionaryEntry
                    Dim image_data As Object = Nothing
                    Dim image_str As String = ""

                    ' If this client's IP already has an entry, the search is skipped and the
                    ' image is downloaded again. Otherwise other clients' entries are scanned for
                    ' the same URL. One stored within 200 ms is reused, and an older one is
                    ' removed.
                    SyncLock image_cache.SyncRoot

                        If image_cache.Contains(ip) Then
                            GoTo DownloadImage
                        End If


                        For Each de In image_cache
                            Dim ii As image_item
                            ii = de.Value
                            If ii.url = ImageName Then
                                Dim ts As System.TimeSpan
                                ' The age comes from comparing times of day. Stored at
                                ' 10:00:00.100 and checked at 10:00:00.250 gives 150 ms, so the
                                ' cached data is sent.
                                ts = Date.Now.TimeOfDay - ii.timer.TimeOfDay
                                If ts.TotalMilliseconds > 200 Then
                                    image_cache.Remove(de.Key)
                                    Exit For
                                Else
                                    image_str = ii.image_base64_data
                                    GoTo SendImage
                                End If
                            End If
                        Next
                    End SyncLock
' The download is polled about every millisecond while DoEvents pumps the message loop. Exit Try
' leaves with the data. After 10 seconds the download is cancelled and image_data stays Nothing,
' which leads to "NOTHING".
DownloadImage:
                    Try
                        sw.Reset()
                        sw.Start()
                        Dim wf As New MyWebDownloadFile
                        wf.DownloadData(ImageName)
                        Do
                            If wf.busy = False Then
                                image_data = wf.data
                                Exit Try
                            Else
                                Thread.Sleep(1)
                                Application.DoEvents()
                                If sw.ElapsedMilliseconds > 10000 Then
                                    WriteDebug("HSTouch Server", "Downloading image file " & ImageName & " aborted, taking too much time.")
                                    wf.Cancel()
                                    GoTo DownloadEnded
                                End If
                            End If
                        Loop
                    Catch ex As Exception

                    End Try
DownloadEnded:
                    If image_data Is Nothing Then
                        Command_Args.sRet = "NOTHING"
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                        Exit Sub
                    End If

                    'create the image, check if the image needs to be resized, send back response
                    Try

                        ' The bytes are decoded only to read the width and height, and the
                        ' original bytes are sent unchanged unless a resize happens.
                        Dim ms As MemoryStream = New MemoryStream(image_data, 0, image_data.Length)
                        Dim image As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True)
                        Dim imgh, imgw As Integer
                        imgw = image.Width
                        imgh = image.Height

                        ms.Close()


                        ' A resize happens only when both the requested width and height are
                        ' nonzero and the image exceeds either one. It scales to exactly
                        ' width×height, without keeping the aspect ratio.
                        If imgwidth <> 0 And imgheight <> 0 Then
                            If (imgw > imgwidth Or imgh > imgheight) Then
                                Dim newImage As Image
                                newImage = New Bitmap(image, imgwidth, imgheight)


                                Dim msout As New MemoryStream()
                                Dim ext As String = ""
                                Try
                                    ext = IO.Path.GetExtension(ImageName).ToLower
                                Catch ex As Exception

                                End Try
                                ' The output format follows the URL's extension: ".jpg" or ".cgi"
                                ' give JPEG, and png, gif and bmp keep their own format. Any other
                                ' extension is encoded as PNG.
                                If ext.Contains(".jpg") Or ext.Contains(".cgi") Then
                                    newImage.Save(msout, System.Drawing.Imaging.ImageFormat.Jpeg)
                                    image_data = msout.ToArray
                                ElseIf ext = ".png" Then
                                    newImage.Save(msout, System.Drawing.Imaging.ImageFormat.Png)
                                    image_data = msout.ToArray
                                ElseIf ext = ".gif" Then
                                    newImage.Save(msout, System.Drawing.Imaging.ImageFormat.Gif)
                                    image_data = msout.ToArray
                                ElseIf ext = ".bmp" Then
                                    newImage.Save(msout, System.Drawing.Imaging.ImageFormat.Bmp)
                                    image_data = msout.ToArray

                                Else
                                    newImage.Save(msout, System.Drawing.Imaging.ImageFormat.Png)
                                    image_data = msout.ToArray
                                End If
                                newImage.Dispose()

                            End If
                        End If
                        image.Dispose()

                        image_str = Convert.ToBase64String(image_data)

                        ' The Base64 result is stored under the sender's IP, replacing that IP's
                        ' previous entry. A failed Add is ignored, so the reply is still sent.
                        Dim ii As New image_item
                        ii.image_base64_data = image_str
                        ii.ip = ip
                        ii.url = ImageName
                        ii.timer = Date.Now
                        If image_cache.Contains(ii.ip) Then
                            image_cache.Remove(ii.ip)
                        End If
                        Try
                            image_cache.Add(ii.ip, ii)
                        Catch ex As Exception
                        End Try

                    Catch ex As Exception
                        ' Any decode or resize failure empties image_str, which turns into a
                        ' "NOTHING" reply.
                        image_str = ""
                    End Try

SendImage:
                    If image_str <> "" Then
                        Command_Args.sender.SendData(Command_Args.id & "|" & "FILE" & image_str & Chr(2))
                    Else
                        Command_Args.sRet = "NOTHING"
                        Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                    End If

                    Exit Sub
                End If

                ' A name starting with "\" is appended to gEXEPath\html. A name that already
                ' begins with the html root, compared case-insensitively, is used as is. Anything
                ' else is prefixed, so "img\a.png" becomes gEXEPath\html\img\a.png.
                If ImageName.StartsWith("\") Then
                    sFileName = HTMLPublic.gEXEPath & "\html" & ImageName
                Else
                    Dim imageRoot As String = HTMLPublic.gEXEPath & "\html\"
                    If ImageName.ToUpper.StartsWith(imageRoot.Trim.ToUpper) Then
                        sFileName = ImageName
                    Else
                        sFileName = HTMLPublic.gEXEPath & "\html\" & ImageName
                    End If

                End If


                ' Native image code (New Bitmap, Save) needs the path in this platform's own form.
                sFileName = IO.Path.GetFullPath(sFileName)
                ' The resolved path must stay inside the html folder and the file must exist.
                ' Otherwise the reply is "NOTHING".
                If IsInsideFolder(HTMLPublic.gEXEPath & "\html", sFileName) AndAlso IO.File.Exists(sFileName) Then

                    ' resize the image if needed here
                    Dim fs As New FileStream(sFileName, FileMode.Open, FileAccess.Read)
                    Dim image As Image = System.Drawing.Image.FromStream(fs)
                    Dim imgh, imgw As Integer
                    imgw = image.Width
                    imgh = image.Height
                    ' The image and stream are released after the dimensions are read, before the
                    ' file is opened again as a Bitmap for resizing.
                    image.Dispose()
                    fs.Close()

                    If imgwidth <> 0 And imgheight <> 0 Then
                        ' The resize draws with bicubic interpolation into a new bitmap of the
                        ' exact requested size. It saves to a temporary file beside the original,
                        ' so "a.png" becomes "a.temp.png", then reads that file back and deletes
                        ' it. A failed delete is ignored. The png, gif and bmp extensions keep
                        ' their format, and every other extension is saved as JPEG.
                        If (imgw > imgwidth Or imgh > imgheight) Then
                            Dim newImage As Image
                            Dim originalImage As Bitmap
                            originalImage = New Bitmap(sFileName)

                            newImage = New Bitmap(imgwidth, imgheight)
                            Dim g As Graphics = Graphics.FromImage(newImage)
                            g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                            g.DrawImage(originalImage, 0, 0, imgwidth, imgheight)

                            Dim ext As String = IO.Path.GetExtension(ImageName).ToLower
                            Dim sTempName As String = IO.Path.ChangeExtension(sFileName, ".temp" & IO.Path.GetExtension(sFileName))
                            If ext = ".jpg then" Then
                                newImage.Save(sTempName, System.Drawing.Imaging.ImageFormat.Jpeg)
                            ElseIf IO.Path.GetExtension(ImageName).ToLower = ".png" Then
                                newImage.Save(sTempName, System.Drawing.Imaging.ImageFormat.Png)
                            ElseIf IO.Path.GetExtension(ImageName).ToLower = ".gif" Then
                                newImage.Save(sTempName, System.Drawing.Imaging.ImageFormat.Gif)
                            ElseIf IO.Path.GetExtension(ImageName).ToLower = ".bmp" Then
                                newImage.Save(sTempName, System.Drawing.Imaging.ImageFormat.Bmp)
                            Else
                                newImage.Save(sTempName, System.Drawing.Imaging.ImageFormat.Jpeg)
                            End If

                            g.Dispose()
                            originalImage.Dispose()
                            newImage.Dispose()
                            converted_image_data = My.Computer.FileSystem.ReadAllBytes(sTempName)

                            Try
                                IO.File.Delete(sTempName)
                            Catch ex As Exception

                            End Try

                            GoTo GotConvertedImage

                        End If

                    End If


                    ' Images that need no resize are read and sent byte for byte. Both paths join
                    ' at GotConvertedImage for the reply.
                    converted_image_data = My.Computer.FileSystem.ReadAllBytes(sFileName)
GotConvertedImage:
                    Command_Args.sender.SendData(Command_Args.id & "|" & "FILE" & Convert.ToBase64String(converted_image_data) & Chr(2))
                Else
                    WriteDebug("", "Image file does not exist, returning empty file: " & sFileName)
                    Command_Args.sRet = "NOTHING"
                    Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
                End If

            Else
                ' An empty or unreadable name replies "NOTHING" without touching the disk or
                ' network.
                WriteDebug("ERROR", "sending back nothing")
                Command_Args.sRet = "NOTHING"
                Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))

            End If

        Catch ex As Exception
            WriteDebug("HSTouch Server", "Error in GetImage: " & ex.Message)
            Command_Args.sRet = "NOTHING"
            Command_Args.sender.SendData(Command_Args.id & "|" & Command_Args.sRet & Chr(2))
        End Try

    End Sub

    ''' <summary>
    ''' Both paths are normalised with GetFullPath, so ".." and relative segments are resolved
    ''' before the comparison. An empty base means the current directory. The trailing separator
    ''' stops "C:\app" from matching "C:\app2\x". The prefix test ignores case. For example, base
    ''' "C:\app" with candidate "C:\app\..\win\x" resolves to "C:\win\x" and gives False.
    ''' </summary>
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim root As String = Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        If Not root.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            root &= Path.DirectorySeparatorChar
        End If
        Dim full As String = Path.GetFullPath(candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Scans the installed image decoders for one whose FormatID equals the format's Guid. It
    ''' returns the first match, or Nothing if none exists.
    ''' </summary>
    Private Function GetEncoder(ByVal format As System.Drawing.Imaging.ImageFormat) As System.Drawing.Imaging.ImageCodecInfo

        Dim codecs() As System.Drawing.Imaging.ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageDecoders()

        Dim codec As System.Drawing.Imaging.ImageCodecInfo
        For Each codec In codecs
            If codec.FormatID = format.Guid Then
                Return codec
            End If
        Next
        Return Nothing
    End Function


    ''' <summary>
    ''' Replies through ReplySuccess and has no other effect.
    ''' </summary>
    Protected Sub OtherCommand_Null(ByVal Command_Args As Command_Data)
        ReplySuccess(Command_Args)
    End Sub


    Protected Sub OtherCommand_Versions(ByVal Command_Args As Command_Data)
        Dim assemblylocation As String = My.Application.Info.DirectoryPath
        Dim version As String = ""

        ' The reply is "id|<version of VELBEVAN.dll in the application directory>|<application
        ' product version>", with the first value taken from GetVersionInfo.
        version = GetVersionInfo(assemblylocation & "\VELBEVAN.dll")

        Command_Args.sender.SendData(Command_Args.id & "|" & version & "|" & Application.ProductVersion() & Chr(2))
    End Sub

End Class
