Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' One run of the built service through run-service.sh, with its state (registry, event log,
''' lock file) in a new temporary folder and its Email settings pointing at a loopback SMTP sink.
''' </summary>
Public Class ServiceHost
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "sis-test-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The script receives this folder as SIMPLE_STATE, and the registry, event log and lock file
    ''' all live under it.
    ''' </summary>
    Public ReadOnly State As String = Path.Combine(Folder, "state")
    ''' <summary>
    ''' The sink thread fills this with each message body. MailText reads it under the same lock.
    ''' </summary>
    Public ReadOnly Mails As New List(Of String)
    ''' <summary>Job processes a test saw; any still running at the end are killed.</summary>
    Public ReadOnly JobPids As New List(Of Integer)
    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, and the constructor reads the chosen port
    ''' back for the Email settings.
    ''' </summary>
    Private ReadOnly Sink As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' The script is found once per test run by walking up the parent folders from the test
    ''' binaries' folder.
    ''' </summary>
    Private Shared ReadOnly Script As String = FindScript()

    Public Sub New()
        Directory.CreateDirectory(State)
        Sink.Start()
        Dim SinkThread As New Thread(AddressOf SinkLoop)
        ' As a background thread, the sink does not keep the test process alive once the run ends.
        SinkThread.IsBackground = True
        SinkThread.Start()
        ' The Email settings point the service at the sink with no SSL or login, so every mail it
        ' sends lands in Mails.
        SetValues("Email", New Dictionary(Of String, String) From {
            {"Server", "127.0.0.1"}, {"Port", CStr(CType(Sink.LocalEndpoint, IPEndPoint).Port)}, {"UseSSL", "False"},
            {"UserName", ""}, {"Password", ""}, {"From", "service@localhost"}, {"To", "admin@localhost"},
            {"Subject", "SimpleIndex Service"}, {"Enabled", "True"}})
    End Sub

    Private Shared Function FindScript() As String
        Dim Dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(Dir.FullName, "run-service.sh"))
            Dir = Dir.Parent
        Loop
        Return Path.Combine(Dir.FullName, "run-service.sh")
    End Function

    ''' <summary>A job registered the way the config app adds and saves it.</summary>
    Public Sub AddJob(ByVal JobPath As String, ByVal Settings As Dictionary(Of String, String))
        ' The job's name is its file name without extension. For example, .../jobs/Daily.sic is
        ' registered as Daily both in the Jobs map and as its own key.
        Dim Name As String = Path.GetFileNameWithoutExtension(JobPath)
        Dim Jobs As Dictionary(Of String, String) = ReadValues("Jobs")
        Jobs(Name) = JobPath
        SetValues("Jobs", Jobs)
        ' The defaults set a start date one day back, a frequency of one minute and zero retries
        ' before kill. Entries in Settings replace these by name.
        Dim Values As New Dictionary(Of String, String) From {
            {"Path", JobPath}, {"Frequency", ""}, {"FrequencyDaily", "True"}, {"FrequencyUnits", "Minutes"},
            {"FrequencyValue", "1"}, {"StartDate", Date.Now.AddDays(-1).ToString}, {"StartTime", Date.Now.ToString},
            {"CmdArguments", ""}, {"EnableAppLog", "False"}, {"RetriesBeforeKill", "0"}}
        For Each Setting In Settings
            Values(Setting.Key) = Setting.Value
        Next
        SetValues(Name, Values)
    End Sub

    Private Function KeyFile(ByVal SubKey As String) As String
        ' The subkey is lowercased in the path, so keys that differ only in case share one file.
        Return Path.Combine(State, "registry", "LocalMachine", "system", "currentcontrolset", "services", "simpleindexservice", SubKey.ToLowerInvariant, "values.xml")
    End Function

    ''' <summary>Writes a key of the service the way Mono's registry keeps it (MONO_REGISTRY_PATH).</summary>
    Public Sub SetValues(ByVal SubKey As String, ByVal Values As Dictionary(Of String, String))
        ' The whole key file is rewritten from Values, so any name left out is dropped. Callers
        ' that change one value read the key first.
        Directory.CreateDirectory(Path.GetDirectoryName(KeyFile(SubKey)))
        Dim Xml As New XElement("values")
        For Each Value In Values
            ' Every value is written with type string.
            Xml.Add(New XElement("value", New XAttribute("name", Value.Key), New XAttribute("type", "string"), Value.Value))
        Next
        Xml.Save(KeyFile(SubKey))
    End Sub

    Public Function ReadValues(ByVal SubKey As String) As Dictionary(Of String, String)
        Dim Values As New Dictionary(Of String, String)
        ' A key with no file reads as an empty dictionary.
        If File.Exists(KeyFile(SubKey)) Then
            For Each Value In XElement.Load(KeyFile(SubKey)).Elements("value")
                Values(Value.@name) = Value.Value
            Next
        End If
        Return Values
    End Function

    Public Function ReadValue(ByVal SubKey As String, ByVal Name As String) As String
        Dim Values As Dictionary(Of String, String) = ReadValues(SubKey)
        ' An absent name gives Nothing, which differs from a stored empty string. Tests that must
        ' tell the two apart use IsNot Nothing.
        Return If(Values.ContainsKey(Name), Values(Name), Nothing)
    End Function

    Public Function EventLogText() As String
        Dim Dir As String = Path.Combine(State, "eventlog", "Application")
        If Not Directory.Exists(Dir) Then Return ""
        ' Joins every .log file in the Application log folder, and returns an empty string when
        ' the service has not logged anything yet.
        Return String.Join(vbLf, Directory.GetFiles(Dir, "*.log").Select(Function(f) File.ReadAllText(f)))
    End Function

    Public Function MailText() As String
        SyncLock Mails
            Return String.Join(vbLf, Mails)
        End SyncLock
    End Function

    Public ReadOnly Property LockFile As String
        Get
            Return Path.Combine(State, "SimpleIndexService.lock")
        End Get
    End Property

    Public Sub Start()
        ' Only the script's exit code is checked, so the service may still be starting when this
        ' returns.
        If RunScript("") <> 0 Then Throw New Exception("run-service.sh did not start the service")
    End Sub

    Public Function RunScript(ByVal Args As String) As Integer
        ' The script path is quoted so that spaces in it survive. The arguments follow unquoted.
        Dim Info As New ProcessStartInfo("/bin/bash", """" & Script & """ " & Args)
        Info.UseShellExecute = False
        Info.EnvironmentVariables("SIMPLE_STATE") = State
        Using Run As Process = Process.Start(Info)
            Run.WaitForExit()
            Return Run.ExitCode
        End Using
    End Function

    ''' <summary>Polls until the condition holds; False when the seconds run out.</summary>
    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer) As Boolean
        ' The condition is tested before each 500 ms sleep. A condition that is already true
        ' returns at once, and a 10-second limit allows about 20 checks.
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do Until Condition()
            If Date.Now > Until Then Return False
            Thread.Sleep(500)
        Loop
        Return True
    End Function

    Private Sub SinkLoop()
        Try
            Do
                ' Clients are served one at a time. Each gets a 220 greeting, and every command
                ' except DATA and QUIT is answered with 250.
                Using Client As TcpClient = Sink.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                    Dim Reader As New StreamReader(Stream)
                    Dim Writer As New StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Writer.WriteLine("220 localhost sink")
                    Do
                        Dim Line As String = Reader.ReadLine()
                        If Line Is Nothing Then Exit Do
                        If Line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                            Writer.WriteLine("354 end with .")
                            Dim Message As New Text.StringBuilder
                            Line = Reader.ReadLine()
                            ' Message lines are collected up to the lone "." that ends DATA, or
                            ' until the client closes the connection.
                            Do Until Line Is Nothing OrElse Line = "."
                                Message.AppendLine(Line)
                                Line = Reader.ReadLine()
                            Loop
                            SyncLock Mails
                                Mails.Add(Message.ToString)
                            End SyncLock
                            Writer.WriteLine("250 OK")
                        ElseIf Line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) Then
                            Writer.WriteLine("221 bye")
                            Exit Do
                        Else
                            Writer.WriteLine("250 OK")
                        End If
                    Loop
                End Using
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The service is stopped before the sink so its last mails still find a listener. Stopping
        ' the listener makes AcceptTcpClient throw, which ends SinkLoop.
        RunScript("stop")
        Sink.Stop()
        ' Job processes may already have exited, so failures to find or kill them are ignored, as
        ' are failures to delete the folder.
        For Each Pid As Integer In JobPids
            Try
                Process.GetProcessById(Pid).Kill()
            Catch ex As Exception
            End Try
        Next
        Try
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub

End Class
