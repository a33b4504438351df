Imports Microsoft.Win32
Imports System.IO

Module SICModule

    'global variables=======================================================
    ''' <summary>
    ''' Name shown in captions; FormMain_Load reads it from the registry (OEMIndexName).
    ''' </summary>
    Public strOEM As String = "SimpleIndex"
    ''' <summary>
    ''' Folder of this program, always ending in a backslash; the service exe is installed from it.
    ''' </summary>
    Public strPathInstall As String = My.Application.Info.DirectoryPath & "\"
    '=======================================================================

    Private Const strServiceName As String = "SimpleIndexService"
    Private Const strServiceKey As String = "SYSTEM\CurrentControlSet\Services\SimpleIndexService"
    Private Const intServiceWaitSeconds As Integer = 30

    Public Enum ServiceStatus
        NotInstalled
        Running
        NotRunning
    End Enum

    ''' <summary>
    ''' Job row states. Unknown is 3, the number GetJobStatus shows when reading fails.
    ''' </summary>
    Public Enum JobStatus
        Scheduled
        Running
        Pending
        Unknown
        Missing
        Stopped
    End Enum

    Private Function IsMono() As Boolean
        Return Type.GetType("Mono.Runtime") IsNot Nothing
    End Function

    'Install Folder As A Local Path, Without The Trailing Separator
    Private Function ServiceFolder() As String
        Return strPathInstall.Replace("\"c, Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar)
    End Function

    Private Function IsServiceProcessRunning() As Boolean
        Return Process.GetProcessesByName(strServiceName).Length > 0
    End Function

    ''' <summary>
    ''' Starts the service and waits until it runs. On Mono there is no service control manager:
    ''' mono-service runs it as run-service.sh does, through a copy of mono-sgen named
    ''' SimpleIndexService in host\ so that GetServiceStatus finds it by name; the lock file lies in
    ''' SIMPLE_STATE (default: the folder state beside the program).
    ''' </summary>
    Public Sub ServiceStart()
        Try
            If IsMono() Then
                Dim strOut As String = ServiceFolder()
                Dim strMono As String = Process.GetCurrentProcess.MainModule.FileName
                Directory.CreateDirectory(Path.Combine(strOut, "host"))
                Directory.CreateDirectory(Path.GetDirectoryName(ServiceLockFile()))
                If File.Exists(ServiceLockFile()) Then File.Delete(ServiceLockFile())
                For Each strHostName As String In New String() {strServiceName, "SimpleIndex"}
                    If File.Exists(Path.Combine(strOut, "host", strHostName)) = False Then
                        File.Copy(strMono, Path.Combine(strOut, "host", strHostName))
                    End If
                Next
                Dim StartInfo As New ProcessStartInfo(Path.Combine(strOut, "host", strServiceName))
                StartInfo.Arguments = Chr(34) & Path.Combine(Path.GetDirectoryName(GetType(Object).Assembly.Location), "mono-service.exe") & Chr(34) &
                    " -l:" & Chr(34) & ServiceLockFile() & Chr(34) &
                    " -d:" & Chr(34) & strOut & Chr(34) & " " & Chr(34) & Path.Combine(strOut, strServiceName & ".exe") & Chr(34)
                StartInfo.WorkingDirectory = strOut
                StartInfo.UseShellExecute = False
                Process.Start(StartInfo)
                For intWait As Integer = 1 To intServiceWaitSeconds * 10
                    If File.Exists(ServiceLockFile()) AndAlso New FileInfo(ServiceLockFile()).Length > 0 Then Exit For
                    Threading.Thread.Sleep(100)
                Next
                If File.Exists(ServiceLockFile()) = False Then Throw New TimeoutException("The service did not start within " & intServiceWaitSeconds & " seconds.")
            Else
                Using ServiceMe As New ServiceProcess.ServiceController(strServiceName)
                    ServiceMe.Start()
                    ServiceMe.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(intServiceWaitSeconds))
                End Using
            End If
        Catch ex As Exception
            MessageBox.Show("Error Starting Service: " & ex.Message, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function IsProcessAlive(ByVal PID As Integer) As Boolean
        Try
            Return Process.GetProcessById(PID).HasExited = False
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    'Mono: The Lock File Of mono-service, Which Holds The Service's PID
    Private Function ServiceLockFile() As String
        Dim strState As String = Environment.GetEnvironmentVariable("SIMPLE_STATE")
        If String.IsNullOrEmpty(strState) Then strState = Path.Combine(ServiceFolder(), "state")
        Return Path.Combine(strState, strServiceName & ".lock")
    End Function

    ''' <summary>
    ''' Stops the service and waits until it has stopped. On Mono, mono-service stops the service
    ''' (OnStop) on TERM, sent to the PID in its lock file, and removes the lock file.
    ''' </summary>
    Public Sub ServiceStop()
        Try
            If IsMono() Then
                If File.Exists(ServiceLockFile()) Then
                    Dim intPID As Integer = CInt(File.ReadAllText(ServiceLockFile()).Trim)
                    If IsProcessAlive(intPID) Then Process.Start("kill", "-TERM " & intPID).WaitForExit()
                    For intWait As Integer = 1 To intServiceWaitSeconds * 10
                        If IsProcessAlive(intPID) = False Then Exit For
                        Threading.Thread.Sleep(100)
                    Next
                    ' TERM in the first moments after start ends the process before mono-service can
                    ' remove its lock file.
                    If IsProcessAlive(intPID) = False AndAlso File.Exists(ServiceLockFile()) Then File.Delete(ServiceLockFile())
                End If
            Else
                Using ServiceMe As New ServiceProcess.ServiceController(strServiceName)
                    ServiceMe.Stop()
                    ServiceMe.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(intServiceWaitSeconds))
                End Using
            End If
        Catch ex As Exception
            MessageBox.Show("Error Stopping Service: " & ex.Message, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the service if it runs, lets installutil /u remove it, waiting for it, then deletes
    ''' what is left of the service key (the jobs and email settings).
    ''' </summary>
    Public Sub ServiceUninstall()
        Try
            If IsServiceProcessRunning() Then ServiceStop()

            Shell(Environment.GetEnvironmentVariable("SystemRoot") & "\Microsoft.NET\Framework\v2.0.50727\installutil.exe /u /LogFile= " & Chr(34) & strPathInstall & "SimpleIndexService.exe" & Chr(34), AppWinStyle.Hide, True, -1)

            RegistryRefresh()
            If Registry.LocalMachine.OpenSubKey(strServiceKey) IsNot Nothing Then
                Registry.LocalMachine.DeleteSubKeyTree(strServiceKey)
            End If
        Catch ex As Exception
            MessageBox.Show("Check The Application Event Log For Detailed Error Messages." & Chr(13) & Chr(10) & ex.Message, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' On Mono, Registry.GetValue and Registry.SetValue leave their key open, and while a key is open this
    ''' process keeps its first copy of it, so what the service and installutil write would never be seen.
    ''' This writes out pending changes and forgets those copies, so the next read loads each key again.
    ''' Elsewhere it does nothing.
    ''' </summary>
    Public Sub RegistryRefresh()
        Dim KeyHandlerType As Type = GetType(Registry).Assembly.GetType("Microsoft.Win32.KeyHandler")
        If KeyHandlerType Is Nothing Then Exit Sub
        Dim DirToHandler As Hashtable = CType(KeyHandlerType.GetField("dir_to_handler", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Hashtable)
        SyncLock KeyHandlerType
            For Each Handler As Object In DirToHandler.Values
                KeyHandlerType.GetMethod("Flush", Type.EmptyTypes).Invoke(Handler, Nothing)
            Next
            DirToHandler.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The Jobs value name and the per-job subkey name are the file name without extension.
    ''' </summary>
    Public Function JobDelete(ByVal JobFilePath As String) As Boolean
        Dim SubV As String = Path.GetFileNameWithoutExtension(JobFilePath)

        Try
            Using JobsKey As RegistryKey = Registry.LocalMachine.OpenSubKey(strServiceKey & "\Jobs", True)
                JobsKey.DeleteValue(SubV)
            End Using
            Registry.LocalMachine.DeleteSubKey(strServiceKey & "\" & SubV, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The settings key of the job whose file path is given, read only; Nothing when it is missing.
    ''' </summary>
    Public Function GetKey(ByVal JobFilePath As String) As RegistryKey
        Return Registry.LocalMachine.OpenSubKey(strServiceKey & "\" & Path.GetFileNameWithoutExtension(JobFilePath))
    End Function

    ''' <summary>
    ''' The .sic format belongs to the indexing program, so only what this program can know is
    ''' checked: the job file exists and can be read.
    ''' </summary>
    Public Function CheckPreIndexBatch(ByVal JobFilePath As String) As Boolean
        Try
            If File.Exists(JobFilePath) = False Then Return False
            Using JobFile As FileStream = File.OpenRead(JobFilePath)
                JobFile.ReadByte()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
