Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

<Assembly: Xunit.CollectionBehavior(MaxParallelThreads:=2)>

''' <summary>
''' The program as the README starts it: the BravoBex stand-in with both plug-ins, on a copy of the
''' sample root folder that the build puts beside BravoBex.exe, listening on a free port.
''' </summary>
Public Class HostProcess
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "bravobex_" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly Proc As Process
    Private ReadOnly Output As New List(Of String)

    ''' <summary>
    ''' settings: "file:key=value" lines set in the copy's Config folder before the start.
    ''' </summary>
    Public Sub New(ParamArray settings() As String)
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        For Each f As String In Directory.GetFiles(Path.Combine(bin, "root"), "*", SearchOption.AllDirectories)
            Dim target As String = Root & f.Substring(Path.Combine(bin, "root").Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target)
        Next
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        For Each s As String In settings.Concat({"velbeVan.INI:PortNumber=" & Port})
            Dim file As String = Path.Combine(Root, "Config", Split(s, ":")(0)), key As String = Split(Split(s, ":", 2)(1), "=")(0)
            IO.File.WriteAllText(file, Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(file), "(?m)^" & key & "=.*$", Split(s, ":", 2)(1)))
        Next
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(bin, "BravoBex.exe") & """ """ & Root & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Proc = Process.Start(psi)
        AddHandler Proc.OutputDataReceived, Sub(sender, e)
                                                SyncLock Output
                                                    If e.Data IsNot Nothing Then Output.Add(e.Data)
                                                End SyncLock
                                            End Sub
        Proc.BeginOutputReadLine()
    End Sub

    ''' <summary>
    ''' Waits until the host has printed a line containing text; the line, or Nothing.
    ''' </summary>
    Public Function WaitFor(ByVal text As String, Optional ByVal seconds As Double = 20, Optional ByVal from As Integer = 0) As String
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            SyncLock Output
                Dim line As String = Output.Skip(from).FirstOrDefault(Function(o) o.Contains(text))
                If line IsNot Nothing OrElse Now > until Then Return line
            End SyncLock
            Thread.Sleep(50)
        Loop
    End Function

    Public Function Started() As HostProcess
        If WaitFor("Server started on port " & Port) Is Nothing Then Throw New Exception("The host did not start: " & Lines(0))
        Return Me
    End Function

    ''' <summary>
    ''' How many lines the host has printed so far, to look only at what comes after.
    ''' </summary>
    Public Function Mark() As Integer
        SyncLock Output
            Return Output.Count
        End SyncLock
    End Function

    Public Function Lines(ByVal from As Integer) As String
        SyncLock Output
            Return String.Join(vbLf, Output.Skip(from))
        End SyncLock
    End Function

    ''' <summary>
    ''' Types a command into the host and gives what it printed for it.
    ''' </summary>
    Public Function Run(ByVal command As String) As String
        Dim from As Integer
        SyncLock Output
            from = Output.Count
        End SyncLock
        Proc.StandardInput.WriteLine(command)
        Dim done As String = "[done " & Split(command, " ")(0) & "]"
        WaitFor(done, 20, from)
        Return Lines(from).Split({done}, StringSplitOptions.None)(0)
    End Function

    Public Function Exited(ByVal seconds As Integer) As Boolean
        Return Proc.WaitForExit(seconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not Proc.HasExited Then Proc.StandardInput.WriteLine("quit")
            If Not Proc.WaitForExit(10000) Then Proc.Kill()
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' A touch panel: a TCP client that sends "TYPE|id|command" messages ended by Chr(2) and keeps every
''' message the server sends.
''' </summary>
Public Class Panel
    Implements IDisposable

    Private ReadOnly Client As TcpClient
    Private ReadOnly Messages As New List(Of String)
    Private ReadOnly Taken As New HashSet(Of Integer)
    Private NextId As Integer = 10
    Public Closed As Boolean

    Public Sub New(ByVal port As Integer, Optional ByVal name As String = Nothing, Optional ByVal localAddress As String = "127.0.0.1")
        Client = New TcpClient(New IPEndPoint(IPAddress.Parse(localAddress), 0))
        Client.Connect(IPAddress.Loopback, port)
        Dim reader As New Thread(AddressOf Read)
        reader.IsBackground = True
        reader.Start()
        If name IsNot Nothing Then Connect(name)
    End Sub

    Private Sub Read()
        Dim buffer(65535) As Byte, pending As String = ""
        Try
            Do
                Dim n As Integer = Client.GetStream.Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit Do
                pending &= System.Text.Encoding.UTF8.GetString(buffer, 0, n)
                Dim parts() As String = pending.Split(ChrW(2))
                SyncLock Messages
                    Messages.AddRange(parts.Take(parts.Length - 1))
                End SyncLock
                pending = parts.Last
            Loop
        Catch
        End Try
        Closed = True
    End Sub

    Public Sub Send(ByVal text As String)
        Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(text & ChrW(2))
        Client.GetStream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' "client:name[:type:version:platform]"; the server answers "1|ok".
    ''' </summary>
    Public Function Connect(ByVal name As String) As Panel
        Send("CONNECT|1|connect|" & name)
        If WaitFor(Function(m) m = "1|ok") Is Nothing Then Throw New Exception("No answer to CONNECT")
        Return Me
    End Function

    ''' <summary>
    ''' Sends a command with the next id and gives the payload of its reply, or Nothing.
    ''' </summary>
    Public Function Cmd(ByVal command As String, Optional ByVal type As String = "COMMAND", Optional ByVal seconds As Double = 10) As String
        NextId += 1
        Send(type & "|" & NextId & "|" & command)
        Dim reply As String = WaitFor(Function(m) m.StartsWith(NextId & "|"), seconds)
        Return If(reply Is Nothing, Nothing, reply.Substring(Len(NextId & "|")))
    End Function

    Public Function Login(Optional ByVal userpass As String = "user::pass") As Panel
        Dim reply As String = Cmd("authenticate|" & userpass)
        If reply <> "ok" & NextId Then Throw New Exception("Log-in refused: " & reply)
        Return Me
    End Function

    ''' <summary>
    ''' The first message not yet taken that matches, waiting for it; Nothing when none comes.
    ''' </summary>
    Public Function WaitFor(ByVal match As Func(Of String, Boolean), Optional ByVal seconds As Double = 10) As String
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            SyncLock Messages
                For i As Integer = 0 To Messages.Count - 1
                    If Not Taken.Contains(i) AndAlso match(Messages(i)) Then
                        Taken.Add(i)
                        Return Messages(i)
                    End If
                Next
            End SyncLock
            If Now > until Then Return Nothing
            Thread.Sleep(20)
        Loop
    End Function

    Public Function WaitFor(ByVal prefix As String, Optional ByVal seconds As Double = 10) As String
        Return WaitFor(Function(m) m.StartsWith(prefix), seconds)
    End Function

    ''' <summary>
    ''' How many messages so far start with prefix.
    ''' </summary>
    Public Function Count(ByVal prefix As String) As Integer
        SyncLock Messages
            Return Messages.Where(Function(m) m.StartsWith(prefix)).Count
        End SyncLock
    End Function

    Public Function WaitClosed(ByVal seconds As Double) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until Closed OrElse Now > until
            Thread.Sleep(50)
        Loop
        Return Closed
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class

''' <summary>
''' A web server on 127.0.0.1 that serves fixed bodies and counts the requests it gets.
''' </summary>
Public Class WebServer
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener
    Public ReadOnly Url As String
    Public ReadOnly Bodies As New Dictionary(Of String, Byte())
    Public ReadOnly Requests As New List(Of String)

    Public Sub New()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Url = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        Listener.Prefixes.Add(Url)
        Listener.Start()
        Listener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Private Sub Serve(ByVal ar As IAsyncResult)
        Try
            Dim ctx As HttpListenerContext = Listener.EndGetContext(ar)
            Listener.BeginGetContext(AddressOf Serve, Nothing)
            SyncLock Requests
                Requests.Add(ctx.Request.Url.PathAndQuery)
            End SyncLock
            Dim body() As Byte = Nothing
            If Not Bodies.TryGetValue(ctx.Request.Url.AbsolutePath, body) Then ctx.Response.StatusCode = 404 : body = {}
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class

''' <summary>
''' The one host that the tests of the collection "Host" share.
''' </summary>
<Xunit.CollectionDefinition("Host")>
Public Class HostCollection
    Implements Xunit.ICollectionFixture(Of SharedHost)
End Class

Public Class SharedHost
    Inherits HostProcess

    Public Sub New()
        MyBase.New("velbeVan.INI:RSSUpdateInterval=0")
        Started()
    End Sub
End Class

Public Module Protocol
    Public ReadOnly ETX As String = ChrW(3), EOT As String = ChrW(4), ENQ As String = ChrW(5), ACK As String = ChrW(6)
End Module
