Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' One state folder for the whole run (Mono reads MONO_REGISTRY_PATH once per AppDomain): registry, event log,
''' SystemRoot with the installutil stand-in, and the service's lock file, as run-config.sh lays them out.
''' </summary>
Public Class ConfigHost
    Implements IDisposable

    Public Const ServiceKey As String = "SYSTEM\CurrentControlSet\Services\SimpleIndexService"
    Public ReadOnly State As String = Path.Combine(Path.GetTempPath(), "sic-tests-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly AppFolder As String = Path.GetDirectoryName(GetType(SimpleIndexServiceConfig.FormMain).Assembly.Location)

    Public Sub New()
        Dim InstallUtilFolder As String = Path.Combine(State, "winroot", "Microsoft.NET", "Framework", "v2.0.50727")
        Directory.CreateDirectory(InstallUtilFolder)
        Directory.CreateDirectory(Path.Combine(State, "registry"))
        File.Copy(Path.Combine(AppFolder, "installutil.exe"), Path.Combine(InstallUtilFolder, "installutil.exe"))
        Environment.SetEnvironmentVariable("SIMPLE_STATE", State)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(State, "registry"))
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Path.Combine(State, "eventlog"))
        Environment.SetEnvironmentVariable("MONO_IOMAP", "all")
        Environment.SetEnvironmentVariable("SystemRoot", Path.Combine(State, "winroot"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SimpleIndexServiceConfig.ServiceStop()
        Try
            Directory.Delete(State, True)
        Catch ex As Exception
        End Try
    End Sub

    'Start Each Test From No Service Key, Written Through To Disk For Other Processes
    Public Sub Reset()
        Registry.LocalMachine.DeleteSubKeyTree(ServiceKey, False)
        Dim Folder As String = Path.Combine(State, "registry", "LocalMachine", "system", "currentcontrolset", "services", "simpleindexservice")
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        SimpleIndexServiceConfig.RegistryRefresh()
    End Sub

    'Values Of A Key Under The Service Key, Flushed So That Child Processes See Them At Once
    Public Sub Seed(ByVal SubKey As String, ParamArray NameValues() As String)
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(ServiceKey & SubKey)
            For i As Integer = 0 To NameValues.Length - 1 Step 2
                Key.SetValue(NameValues(i), NameValues(i + 1))
            Next
            Key.Flush()
        End Using
    End Sub

    Public Sub SeedInstalled()
        Seed("", "ServiceAccount", "System", "ImagePath", Chr(34) & Path.Combine(AppFolder, "SimpleIndexService.exe") & Chr(34))
        Seed("\Jobs")
    End Sub

    'A Job As The Add Button Stores It; The Schedule Lies Ahead So That A Running Service Leaves It Alone
    Public Function SeedJob(ByVal Name As String, Optional ByVal CreateFile As Boolean = True) As String
        Dim JobPath As String = Path.Combine(State, "jobs", Name & ".sic")
        Directory.CreateDirectory(Path.GetDirectoryName(JobPath))
        If CreateFile Then File.WriteAllText(JobPath, "job " & Name)
        Seed("\Jobs", Name, JobPath)
        Seed("\" & Name, "Path", JobPath, "Frequency", "Monthly", "FrequencyDaily", "False", "FrequencyUnits", "Minutes",
             "FrequencyValue", "5", "StartDate", Date.Now.AddYears(1).ToString, "StartTime", Date.Now.ToString,
             "EnableAppLog", "False", "RetriesBeforeKill", "0")
        Return JobPath
    End Function

    'A Value As This Process Sees It
    Public Shared Function Value(ByVal SubKey As String, ByVal Name As String) As Object
        Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey(ServiceKey & SubKey)
            If Key Is Nothing Then Return Nothing
            Return Key.GetValue(Name)
        End Using
    End Function

    'A Value As Stored On Disk By Mono's Registry, Where Other Processes Read It
    Public Function DiskValue(ByVal SubKey As String, ByVal Name As String) As String
        Dim ValuesFile As String = Path.Combine(State, "registry", "LocalMachine", (ServiceKey & SubKey).ToLowerInvariant.Replace("\"c, "/"c), "values.xml")
        If File.Exists(ValuesFile) = False Then Return Nothing
        Return XDocument.Load(ValuesFile).Root.Elements("value").Where(Function(v) v.Attribute("name").Value = Name).Select(Function(v) v.Value).FirstOrDefault
    End Function

    'Waits Up To The Timeout For A Value Another Process Writes (Mono Shows It About 3 s Later)
    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 15) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do
            If Condition() Then Return True
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop While Date.Now < Until
        Return Condition()
    End Function

    Public Shared Function NewForm() As SimpleIndexServiceConfig.FormMain
        Dim Form As New SimpleIndexServiceConfig.FormMain
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    'Calls A Private Handler Of A Form
    Public Shared Function CallPrivate(ByVal Target As Object, ByVal Name As String, ParamArray Args() As Object) As Object
        Return Target.GetType.GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Target, Args)
    End Function

    Public Shared Sub Heartbeat(ByVal Form As SimpleIndexServiceConfig.FormMain)
        CallPrivate(Form, "tmrServiceHeartbeat_Tick", Form, EventArgs.Empty)
    End Sub

End Class

''' <summary>
''' Answers the modal dialogs a handler opens, from a timer on the same thread: a message box gets the next
''' queued result (OK when none) and its text is kept; an open-file dialog gets the next queued file name.
''' </summary>
Public Class DialogAnswers
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Results As New Queue(Of DialogResult)
    Public ReadOnly FileNames As New Queue(Of String)
    Private WithEvents Tick As New Timer With {.Interval = 200}

    Public Sub New()
        Tick.Start()
    End Sub

    Private Sub Tick_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Tick.Tick
        For Each OpenForm As Form In Application.OpenForms.Cast(Of Form).ToList
            Dim FormType As Type = OpenForm.GetType
            If FormType.Name = "MessageBoxForm" Then
                Messages.Add(CStr(FormType.GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(OpenForm)))
                OpenForm.DialogResult = If(Results.Count > 0, Results.Dequeue(), DialogResult.OK)
            ElseIf FormType.Name = "DialogForm" Then
                Dim Owner As Object = FormType.GetField("owner", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(OpenForm)
                If TypeOf Owner Is FileDialog AndAlso FileNames.Count > 0 Then
                    ' As the dialog's Open button leaves it: a file name, and closing not taken for Cancel.
                    CType(Owner, FileDialog).FileName = FileNames.Dequeue()
                    GetType(FileDialog).GetField("disable_form_closed_event", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(Owner, True)
                    OpenForm.DialogResult = DialogResult.OK
                End If
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Tick.Stop()
        Tick.Dispose()
    End Sub

End Class

''' <summary>
''' A loopback SMTP sink: takes one message and keeps what came after DATA.
''' </summary>
Public Class SmtpSink
    Implements IDisposable

    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Worker As Threading.Thread
    Public Data As String = ""

    Public Sub New()
        Listener.Start()
        Worker = New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream(),
              Reader As New StreamReader(Stream), Writer As New StreamWriter(Stream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Writer.WriteLine("220 sink")
            Do
                Dim Line As String = Reader.ReadLine()
                If Line Is Nothing Then Exit Do
                Dim Command As String = Line.ToUpperInvariant
                If Command.StartsWith("EHLO") OrElse Command.StartsWith("HELO") Then
                    Writer.WriteLine("250 sink")
                ElseIf Command.StartsWith("DATA") Then
                    Writer.WriteLine("354 go on")
                    Dim Body As New Text.StringBuilder
                    Do
                        Line = Reader.ReadLine()
                        If Line Is Nothing OrElse Line = "." Then Exit Do
                        Body.AppendLine(Line)
                    Loop
                    Data = Body.ToString
                    Writer.WriteLine("250 queued")
                ElseIf Command.StartsWith("QUIT") Then
                    Writer.WriteLine("221 bye")
                    Exit Do
                Else
                    Writer.WriteLine("250 ok")
                End If
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub

End Class
