Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts once per run what the programs need here (Xvfb, the web stand-in, the S3 stand-in),
''' copies a built program into a folder of its own and starts it with mono as the ERP starts it.
''' </summary>
Public Module Harness
    Public ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)
    Private ReadOnly Config As String = Path.GetFileName(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)))
    Private ReadOnly Started As New List(Of Process)
    Private ReadOnly Folders As New List(Of String)
    Private m_display, m_webDir, m_proxy, m_s3 As String

    Private Function FindRoot(ByVal folder As String) As String
        Do Until Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return folder
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "erp-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Folders.Add(folder)
        Return folder
    End Function

    ''' <summary>The Windows-style form of a path, as the ERP passes it (MONO_IOMAP maps it back).</summary>
    Public Function Win(ByVal unixPath As String) As String
        Return unixPath.Replace("/", "\")
    End Function

    ''' <summary>
    ''' Copies a part's build output into a new folder and answers the exe's path there. Logs of
    ''' earlier runs stay behind, and a file the part ships (GSTR.mdb) comes as shipped.
    ''' </summary>
    Public Function CopyApp(ByVal part As String, ByVal exe As String) As String
        Dim target As String = NewFolder()
        For Each file As String In Directory.GetFiles(Path.Combine(Root, part, "src", "bin", Config, "net48"))
            Dim name As String = Path.GetFileName(file), shipped As String = Path.Combine(Root, part, "src", name)
            If Not name.EndsWith(".log") Then System.IO.File.Copy(If(System.IO.File.Exists(shipped), shipped, file), Path.Combine(target, name))
        Next
        Return Path.Combine(target, exe)
    End Function

    Public Function Example(ByVal part As String, ByVal name As String) As String
        Return System.IO.File.ReadAllText(Path.Combine(Root, part, "examples", name))
    End Function

    Private Function Start(ByVal fileName As String, ByVal args As String, Optional ByVal env As IDictionary(Of String, String) = Nothing,
                           Optional ByVal errors As System.Text.StringBuilder = Nothing) As Process
        Dim info As New ProcessStartInfo(fileName, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        If env IsNot Nothing Then
            For Each pair In env.Where(Function(e) e.Value IsNot Nothing)
                info.EnvironmentVariables(pair.Key) = pair.Value
            Next
        End If
        Dim p As Process = Process.Start(info)
        AddHandler p.ErrorDataReceived, Sub(sender, e) errors?.AppendLine(e.Data)
        p.BeginErrorReadLine()
        Return p
    End Function

    ''' <summary>Runs a short command and answers what it printed.</summary>
    Public Function Output(ByVal fileName As String, ByVal args As String, Optional ByVal env As IDictionary(Of String, String) = Nothing) As String
        Dim p As Process = Start(fileName, args, env)
        Dim text As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return text
    End Function

    Private Function Service(ByVal fileName As String, ByVal args As String) As Process
        Dim p As Process = Start(fileName, args)
        p.BeginOutputReadLine()
        Return Keep(p)
    End Function

    Private Function Keep(ByVal p As Process) As Process
        Started.Add(p)
        Return p
    End Function

    Public Sub CleanUp()
        For Each p As Process In Started
            If Not p.HasExited Then p.Kill()
        Next
        For Each folder As String In Folders
            Directory.Delete(folder, True)
        Next
    End Sub

    Private Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Private Sub WaitForPort(ByVal port As Integer)
        For attempt As Integer = 1 To 300
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return
                End Using
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("Nothing listens on port " & port)
    End Sub

    Public ReadOnly Property Display() As String
        Get
            If m_display Is Nothing Then
                Dim xvfb As Process = Keep(Start("Xvfb", "-displayfd 1 -screen 0 1024x768x24 -nolisten tcp -noreset"))
                m_display = ":" & xvfb.StandardOutput.ReadLine()
            End If
            Return m_display
        End Get
    End Property

    ''' <summary>The web stand-in's folder: its CA, its request log, and the trust of that CA.</summary>
    Public ReadOnly Property WebDir() As String
        Get
            If m_webDir Is Nothing Then
                Dim folder As String = NewFolder()
                Dim port As Integer = FreePort()
                Service("/usr/bin/python3", Path.Combine(Root, "stubs", "webstub", "webstub.py") & " " & port & " " & folder)
                WaitForPort(port)
                Output("cert-sync", "--user " & Path.Combine(folder, "ca.pem"), New Dictionary(Of String, String) From {{"XDG_CONFIG_HOME", Path.Combine(folder, "xdg")}})
                m_proxy = "http://127.0.0.1:" & port
                m_webDir = folder
            End If
            Return m_webDir
        End Get
    End Property

    ''' <summary>The S3 stand-in's address, with the bucket of the settings made.</summary>
    Public ReadOnly Property S3() As String
        Get
            If m_s3 Is Nothing Then
                Dim port As Integer = FreePort()
                Service("python3", "-m moto.server -H 127.0.0.1 -p " & port)
                WaitForPort(port)
                m_s3 = "http://127.0.0.1:" & port
                Http("PUT", m_s3 & "/erp-documents").Close()
            End If
            Return m_s3
        End Get
    End Property

    Public Function Http(ByVal method As String, ByVal url As String) As HttpWebResponse
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = method
        request.Proxy = Nothing
        Return CType(request.GetResponse(), HttpWebResponse)
    End Function

    ''' <summary>The environment the programs run in: the display, Windows-style paths, the stand-ins.</summary>
    Public Function Env(Optional ByVal xdg As String = Nothing) As Dictionary(Of String, String)
        Dim trust As String = Path.Combine(WebDir, "xdg")
        Return New Dictionary(Of String, String) From {
            {"DISPLAY", Display}, {"MONO_IOMAP", "all"}, {"http_proxy", m_proxy}, {"no_proxy", "127.0.0.1"},
            {"XDG_CONFIG_HOME", If(xdg, trust)}, {"AWS_ENDPOINT_URL_S3", m_s3}}
    End Function

    Public Function Quote(ByVal args() As String) As String
        Return String.Join(" ", Array.ConvertAll(args, Function(a) """" & a & """"))
    End Function

    ''' <summary>Starts the program with mono.</summary>
    Public Function Launch(ByVal exe As String, ByVal environment As IDictionary(Of String, String), ByVal errors As System.Text.StringBuilder,
                           ByVal ParamArray args() As String) As Process
        Dim p As Process = Start("mono", Quote({exe}) & " " & Quote(args), environment, errors)
        p.BeginOutputReadLine()
        Return p
    End Function

    ''' <summary>Starts the program with mono and waits for it to end, as it does, with exit code 0.</summary>
    Public Sub Run(ByVal exe As String, ByVal environment As IDictionary(Of String, String), ByVal ParamArray args() As String)
        Dim errors As New System.Text.StringBuilder()
        Dim p As Process = Launch(exe, environment, errors, args)
        If Not p.WaitForExit(120000) Then
            p.Kill()
            Throw New TimeoutException(exe & " did not end")
        End If
        p.WaitForExit()
        If p.ExitCode <> 0 Then Throw New Exception(exe & " ended with " & p.ExitCode & ": " & errors.ToString())
    End Sub

    ''' <summary>Runs the action in the folder, which the programs it starts take as their working directory.</summary>
    Public Sub InFolder(ByVal folder As String, ByVal action As Action)
        Dim before As String = Directory.GetCurrentDirectory()
        Directory.SetCurrentDirectory(folder)
        Try
            action()
        Finally
            Directory.SetCurrentDirectory(before)
        End Try
    End Sub

    ''' <summary>Every request the web stand-in has had, oldest first.</summary>
    Public Function Requests() As List(Of JObject)
        Dim file As String = Path.Combine(WebDir, "requests.jsonl")
        If Not System.IO.File.Exists(file) Then Return New List(Of JObject)
        Return System.IO.File.ReadAllLines(file).Select(Function(line) JObject.Parse(line)).ToList()
    End Function

    ''' <summary>The reply .txt as Name = value pairs.</summary>
    Public Function Reply(ByVal file As String) As Dictionary(Of String, String)
        Return System.IO.File.ReadAllLines(file).Select(Function(line) line.Split({" = "}, 2, StringSplitOptions.None)).
            ToDictionary(Function(pair) pair(0), Function(pair) If(pair.Length > 1, pair(1).Trim(), ""))
    End Function
End Module

''' <summary>Every test class shares the stand-ins; they stop, and the folders go, when all have run.</summary>
<Xunit.CollectionDefinition("programs")>
Public Class Programs
    Implements Xunit.ICollectionFixture(Of Programs), IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        CleanUp()
    End Sub
End Class
