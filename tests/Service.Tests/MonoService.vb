''' <summary>
''' The service as a user runs it: its files copied to a folder of its own, a Properties.xml with
''' two banks, and mono-service started there. Dormenex is a P400 terminal stand-in relaying to the
''' bank-host stand-in; MBank is a terminal stand-in that never answers.
''' </summary>
Public NotInheritable Class MonoService
    Implements IDisposable

    Public Shared ReadOnly Stubs As String = FindStubs()
    ''' <summary>
    ''' The GUID gives each instance its own folder, so instances never share settings, logs or
    ''' device paths.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "svc-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly standIns As New List(Of Process)
    ''' <summary>
    ''' mono-service writes the service's process id into this file, which lives beside the folder
    ''' rather than inside it. Stop reads the file.
    ''' </summary>
    Private ReadOnly lockFile As String = Folder & ".lock"

    Public Sub New()
        Directory.CreateDirectory(Folder)
        For Each name In {"ValtaTroIPPosService.exe", "ValtaTroIPPosService.exe.config", "P400DORMENEX.dll", "Newtonsoft.Json.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(Folder, name))
        Next
        Dim hostPort = FreePort(), tlsPort = FreePort()
        StartStandIn("bankhost.py", String.Format("--port {0} --tls-port {1}", hostPort, tlsPort))
        StartStandIn("terminal.py", String.Format("{0}/dormenex --p400 --host-port {1}", Folder, hostPort))
        StartStandIn("terminal.py", Folder & "/mbank --mode silent")
        File.WriteAllText(Path.Combine(Folder, "Properties.xml"),
            "<Properties><Banks>" &
            "<Bank><Name>Dormenex</Name><Device>P400</Device><Port>" & Folder & "/dormenex</Port></Bank>" &
            "<Bank><Name>MBank</Name><Device>P400</Device><Port>" & Folder & "/mbank</Port></Bank>" &
            "</Banks></Properties>")

        Dim start As New ProcessStartInfo("mono-service", String.Format("-l:{0} -d:{1} ValtaTroIPPosService.exe", lockFile, Folder)) With {.UseShellExecute = False, .WorkingDirectory = Folder}
        ' MONO_IOMAP=all asks Mono to map file paths without regard to case or separators.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("LD_PRELOAD") = Path.Combine(Stubs, "modemlines.so")
        ' mono-service puts the service in the background and its launcher exits. For that reason,
        ' readiness is judged by port 8501 opening, polled up to 200 times at 100 ms, about 20
        ' seconds.
        Process.Start(start).WaitForExit()
        For i = 1 To 200
            If IsPortOpen("localhost", 8501) Then Return
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException("the service did not start")
    End Sub

    Private Sub StartStandIn(script As String, args As String)
        Dim start As New ProcessStartInfo("python3", Path.Combine(Stubs, script) & " " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim standIn = Process.Start(start)
        standIn.StandardOutput.ReadLine() ' the stand-in's "ready" line
        standIns.Add(standIn)
    End Sub

    ''' <summary>
    ''' Stops the service as its user does, by signalling the process in the lock file.
    ''' </summary>
    Public Sub [Stop]()
        ' A missing lock file means the service is not running, so a second call, such as the one
        ' from Dispose after a test's own Stop, returns at once. Otherwise the process is sent
        ' kill's default signal, and the method waits up to 100 × 100 ms for the lock file to
        ' disappear.
        If Not File.Exists(lockFile) Then Return
        Process.Start("kill", File.ReadAllText(lockFile).Trim()).WaitForExit()
        For i = 1 To 100
            If Not File.Exists(lockFile) Then Exit For
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        For Each standIn In standIns
            standIn.Kill()
            standIn.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Sends a request from another origin; an error status is returned like any other.
    ''' </summary>
    Public Shared Function Send(method As String, address As String, Optional body As String = Nothing) As HttpWebResponse
        Dim request = CType(WebRequest.Create("http://localhost:8501" & address), HttpWebRequest)
        request.Method = method
        ' The Origin header makes each request a cross-origin call, which exercises the CORS
        ' handling.
        request.Headers.Add("Origin", "http://shop.example")
        If body IsNot Nothing Then
            request.ContentType = "application/json"
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            request.GetRequestStream().Write(bytes, 0, bytes.Length)
        End If
        Try
            Return CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            Return CType(ex.Response, HttpWebResponse)
        End Try
    End Function

    Public Shared Function Body(response As HttpWebResponse) As String
        Using reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Private Shared Function FreePort() As Integer
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Private Shared Function FindStubs() As String
        Dim dir = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test output folder to the first ancestor whose stubs folder holds
        ' terminal.py.
        Do Until dir Is Nothing OrElse File.Exists(Path.Combine(dir.FullName, "stubs", "terminal.py"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "stubs")
    End Function
End Class
