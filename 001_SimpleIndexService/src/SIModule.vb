' Reads the list of job files for a service from registry values under its Services Jobs key and
' acts on it. JobCheck reports each listed file that is missing, or stops the service when no jobs
' are listed. GetJobs returns the value names whose files exist, and JobDelete removes one job's
' entry. JobCheckTimer runs JobCheck and then asks each ServiceJob in the shared myJobsCollection
' to check itself. Every error goes to the Application event log, and an email is also sent only
' when IsEmailEnabled reads the registry flag as on.
Imports System.Threading.WaitHandle
Imports System.Collections.ObjectModel

Module SIModule

    'global variables=======================================================
    Public strOEM As String = "SimpleIndex"
    Public strPathInstall As String = My.Application.Info.DirectoryPath & "\"
    ''' <summary>
    ''' Read once when the module loads, with an empty string as the default when the ServiceAccount
    ''' value is absent.
    ''' </summary>
    Public strServiceAccount As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\services\SimpleIndexService", "ServiceAccount", "").ToString
    ''' <summary>
    ''' Shared job list; JobCheckTimer walks it on every call.
    ''' </summary>
    Public myJobsCollection As New Collection(Of ServiceJob)
    Public boolFirstJobCheck As Boolean = True
    '=======================================================================

    Public Sub JobCheckTimer()

        ' vv add application main method calls here vv

        JobCheck(strOEM & "Service")

        ' JobCheck only reports missing files and never removes jobs from this collection, so
        ' every job still gets its JobRunCheck.
        For Each MyJob As ServiceJob In myJobsCollection
            MyJob.JobRunCheck()
        Next

        ' ^^ add application main method calls here ^^
    End Sub

    Public Function IsEmailEnabled() As Boolean
        Dim status As String

        Try
            ' Opened for write, so an account without write access gets an exception here and
            ' email stays off.
            ' Closed after use: on Mono a key left open keeps this process's first copy of it.
            Dim EmailKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & strOEM & "Service\Email", True)
            ' When the Email key is missing, no Return runs and the function returns its default,
            ' False.
            If EmailKey IsNot Nothing Then
                status = CStr(EmailKey.GetValue("Enabled", ""))
                EmailKey.Close()
                ' Only the exact string "True" turns email on; "true", "1" or an empty value all
                ' give False.
                Select Case status
                    Case "True"
                        Return True
                    Case Else
                        Return False
                End Select
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub JobCheck(ByVal ServiceName As String)
        Dim JobsCol As New ArrayList
        Dim ServiceJobsKey As Microsoft.Win32.RegistryKey
        Dim strJobName As String
        Dim intjobpath As Integer

        ' If the Jobs key does not exist, nothing is logged and the service keeps running; only an
        ' existing key with no values stops it.
        If My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName & "\Jobs", True) IsNot Nothing Then
            ' Any exception inside, including a failed email, ends the scan silently and leaves
            ' the remaining entries unchecked.
            Try
                ServiceJobsKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName & "\Jobs", True)
                ' The value names are ignored here; each value's data is treated as a file path.
                For Each strJobName In ServiceJobsKey.GetValueNames
                    JobsCol.Add(ServiceJobsKey.GetValue(strJobName))
                Next
                If JobsCol.Count <> 0 Then
                    For intjobpath = 0 To JobsCol.Count - 1
                        'check if path exists
                        If My.Computer.FileSystem.FileExists(JobsCol.Item(intjobpath).ToString) Then
                            Continue For
                        Else 'report event log
                            ' The loop goes on after a miss, so three missing files give three log
                            ' entries and up to three emails.
                            Dim MyLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application")
                            MyLog.Source = "SimpleIndex Service"
                            MyLog.WriteEntry("Job File Is Missing: " & JobsCol.Item(intjobpath).ToString, EventLogEntryType.Error)
                            MyLog.Close()

                            If IsEmailEnabled() Then
                                Dim MyEmail As New SimpleIndexService.ServiceEmail

                                MyEmail.Body = "Job File Is Missing: " & JobsCol.Item(intjobpath).ToString
                                MyEmail.Send()
                                MyEmail.Dispose()
                            End If
                        End If
                    Next

                Else
                    Dim MyLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application")
                    MyLog.Source = "SimpleIndex Service"
                    MyLog.WriteEntry("There Are No Job Files To Run", EventLogEntryType.Error)
                    MyLog.Close()

                    ' The stop is requested before the email, so the email is still attempted even
                    ' if stopping fails and ServiceStop logs its own error.
                    ServiceStop(ServiceName)

                    If IsEmailEnabled() Then
                        Dim MyEmail As New SimpleIndexService.ServiceEmail

                        MyEmail.Body = "There Are No Job Files To Run. Service Stop."
                        MyEmail.Send()
                        MyEmail.Dispose()
                    End If
                End If

            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub ServiceStop(ByVal ServiceName As String)
        Try
            ' A failure here is reported by log and email and never rethrown.
            ' ServiceController is not implemented on Mono: mono-service stops the service on TERM,
            ' which it handles only once OnStart has returned, so it is sent a few seconds later.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then
                ' For process id 1234 this runs /bin/sh -c "sleep 5; kill -TERM 1234".
                Process.Start("/bin/sh", "-c ""sleep 5; kill -TERM " & Process.GetCurrentProcess.Id & """")
                Exit Sub
            End If
            ' Stop sends the request to the service control manager and returns without waiting
            ' for the Stopped state.
            Dim ServiceMe As New System.ServiceProcess.ServiceController(ServiceName)

            ServiceMe.Stop()
        Catch ex As Exception
            Dim MyLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application")
            MyLog.Source = "SimpleIndex Service"
            MyLog.WriteEntry("Failed Stopping Service", EventLogEntryType.Error)
            MyLog.Close()

            If IsEmailEnabled() Then
                Dim MyEmail As New SimpleIndexService.ServiceEmail

                MyEmail.Body = "Failed Stopping Service"
                MyEmail.Send()
                MyEmail.Dispose()
            End If
        End Try
    End Sub

    Public Function JobDelete(ByVal ServiceName As String, ByVal JobFilePath As String) As Boolean
        Dim SubV As String

        ' For a path such as C:\Jobs\Daily.xml this gives "Daily", which is used both as the value
        ' name under Jobs and as the name of the service's sibling subkey.
        SubV = System.IO.Path.GetFileNameWithoutExtension(JobFilePath)

        'Remove xml value from jobs subkey
        Try
            ' A missing Jobs key or value throws here and gives False.
            My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName & "\Jobs", True).DeleteValue(SubV)
            ' With throwOnMissing set to True, a missing subkey also gives False, even though the
            ' Jobs value has already been deleted.
            My.Computer.Registry.LocalMachine.DeleteSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName & "\" & SubV, True)
            Return True 'success
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function GetJobs(ByVal ServiceName As String) As ArrayList
        Dim MyLog As System.Diagnostics.EventLog
        Dim JobCollection As New ArrayList
        Dim JobKey As Microsoft.Win32.RegistryKey
        Dim SubValue As String

        If My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName & "\Jobs", True) IsNot Nothing Then
            Try
                JobKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & ServiceName & "\Jobs", True)
                ' Unlike JobCheck, this returns the value names rather than their file paths.
                For Each SubValue In JobKey.GetValueNames
                    'check if job file is there 
                    If System.IO.File.Exists(JobKey.GetValue(SubValue)) Then
                        JobCollection.Add(SubValue)
                    Else
                        MyLog = New System.Diagnostics.EventLog("Application")
                        MyLog.Source = "SimpleIndex Service"
                        MyLog.WriteEntry("Job File Is Missing (GetJobs): " & JobKey.GetValue(SubValue), EventLogEntryType.Error)
                        MyLog.Close()

                        If IsEmailEnabled() Then
                            Dim MyEmail As New SimpleIndexService.ServiceEmail

                            MyEmail.Body = "Job File Is Missing (GetJobs): " & JobKey.GetValue(SubValue)
                            MyEmail.Send()
                            MyEmail.Dispose()
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Returns the names gathered before the failure.
                Return JobCollection
            End Try
        End If
        ' Empty when the Jobs key does not exist.
        Return JobCollection
    End Function
End Module
