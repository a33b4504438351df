Imports System.IO
Imports Xunit

''' <summary>
''' The built service under mono-service (run-service.sh), against a registry folder made by each
''' test and a loopback SMTP sink. The service checks its jobs every 30 seconds.
''' </summary>
Public Class ServiceTests

    ''' <summary>
    ''' The service only needs a file to exist at the path; its content is a placeholder.
    ''' </summary>
    Private Shared Function JobFile(ByVal Host As ServiceHost, ByVal Name As String) As String
        Dim JobPath As String = Path.Combine(Host.Folder, "jobs", Name & ".sic")
        Directory.CreateDirectory(Path.GetDirectoryName(JobPath))
        File.WriteAllText(JobPath, "job")
        Return JobPath
    End Function

    <Fact>
    Public Sub JobDueEveryMinute_RunsIndexer_WritesAndClearsItsValues()
        Using Host As New ServiceHost
            Dim JobPath As String = JobFile(Host, "Daily")
            ' EnableAppLog is switched on here. The run's log appears next to the job file with a
            ' .log extension.
            Host.AddJob(JobPath, New Dictionary(Of String, String) From {{"CmdArguments", "/wait:8"}, {"EnableAppLog", "True"}})
            Host.Start()

            ' In Visual Basic a Nothing string equals "", so this waits until JobPID is both
            ' present and non-empty. The 60-second limit spans two of the service's 30-second
            ' checks.
            Assert.True(ServiceHost.WaitFor(Function() Host.ReadValue("Daily", "JobPID") <> "", 60), "JobPID was not written")
            Dim Pid As Integer = CInt(Host.ReadValue("Daily", "JobPID"))
            ' The PID is recorded so that Dispose kills the process if the test fails before the
            ' process exits.
            Host.JobPids.Add(Pid)
            Assert.True(IsDate(Host.ReadValue("Daily", "JobRun")))
            ' The config app finds the run by this name and PID.
            Assert.Contains(Process.GetProcessesByName("SimpleIndex"), Function(p) p.Id = Pid)

            ' JobRunPrevious is tested with IsNot Nothing because its mere presence marks the end
            ' of the run.
            Assert.True(ServiceHost.WaitFor(Function() Host.ReadValue("Daily", "JobRunPrevious") IsNot Nothing, 30), "JobRunPrevious was not written")
            ' JobEnded writes JobRun, JobPID and the "Job Ended" entry after JobRunPrevious.
            Assert.True(ServiceHost.WaitFor(Function() Host.ReadValue("Daily", "JobRun") = "" AndAlso Host.ReadValue("Daily", "JobPID") = "", 10), "JobRun and JobPID were not cleared")
            Dim RunLog As String = File.ReadAllText(Path.ChangeExtension(JobPath, ".log"))
            ' The run log records the job path and the CmdArguments that were passed to the job.
            Assert.Contains("job=" & JobPath & " args=/wait:8", RunLog)
            Assert.Contains("end job=", RunLog)
            Assert.Contains("Job Started: " & JobPath, Host.EventLogText)
            Assert.True(ServiceHost.WaitFor(Function() Host.EventLogText.Contains("Job Ended: " & JobPath), 10), "Job Ended was not logged")
        End Using
    End Sub

    <Fact>
    Public Sub JobDueEveryMinute_RunsOnceAcrossTwoChecks()
        Using Host As New ServiceHost
            Dim JobPath As String = JobFile(Host, "Minute")
            ' Due at the first check, 30 s after the start; next due a minute after StartTime, after the second check.
            Host.AddJob(JobPath, New Dictionary(Of String, String) From {{"StartTime", Date.Now.AddSeconds(25).ToString}})
            Host.Start()

            Dim RunLog As String = Path.ChangeExtension(JobPath, ".log")
            Assert.True(ServiceHost.WaitFor(Function() File.Exists(RunLog), 60), "the job did not run")
            ' Waiting 40 seconds after the first run covers the next 30-second check, which must
            ' not start the job again.
            Threading.Thread.Sleep(40000)
            ' Exactly one start line in the run log means the job ran once.
            Assert.Single(File.ReadAllLines(RunLog), Function(l) l.Contains(" start job="))
        End Using
    End Sub

    <Fact>
    Public Sub MissingJobFile_IsLoggedAndMailed()
        Using Host As New ServiceHost
            ' The jobs folder is never created here, so the registered file is missing.
            Dim JobPath As String = Path.Combine(Host.Folder, "jobs", "Gone.sic")
            Host.AddJob(JobPath, New Dictionary(Of String, String))
            Host.Start()

            Assert.True(ServiceHost.WaitFor(Function() Host.MailText.Contains("Job File Is Missing: " & JobPath), 20), "no mail")
            Assert.Contains("Job File Is Missing: " & JobPath, Host.EventLogText)
            ' The subject comes from the Email settings that ServiceHost writes.
            Assert.Contains("Subject: SimpleIndex Service", Host.MailText)
        End Using
    End Sub

    <Fact>
    Public Sub EmailDisabledWhileRunning_MailsNoMore()
        Using Host As New ServiceHost
            Dim JobPath As String = Path.Combine(Host.Folder, "jobs", "Gone.sic")
            Host.AddJob(JobPath, New Dictionary(Of String, String))
            Host.Start()
            ' The first report of the missing file, tagged (GetJobs), shows that mail worked
            ' before it was disabled.
            Assert.True(ServiceHost.WaitFor(Function() Host.MailText.Contains("Job File Is Missing (GetJobs): " & JobPath), 20), "no mail")

            ' As the config app saves it; the missing file is reported again at the next check.
            Dim Email As Dictionary(Of String, String) = Host.ReadValues("Email")
            Email("Enabled") = "False"
            Host.SetValues("Email", Email)
            Dim Mailed As Integer = Host.Mails.Count
            ' The test passes only if the full 40 seconds go by with no new mail. That window
            ' covers at least one 30-second check.
            Assert.False(ServiceHost.WaitFor(Function() Host.Mails.Count > Mailed, 40), "mailed after email was disabled")
        End Using
    End Sub

    <Fact>
    Public Sub EmptyJobsKey_StopsServiceWithLogAndMail()
        Using Host As New ServiceHost
            ' An empty Jobs key is written before the service starts.
            Host.SetValues("Jobs", New Dictionary(Of String, String))
            Host.Start()

            ' The service removes its lock file as it stops.
            Assert.True(ServiceHost.WaitFor(Function() Not File.Exists(Host.LockFile), 30), "the service did not stop")
            Assert.Contains("There Are No Job Files To Run", Host.EventLogText)
            Assert.Contains("There Are No Job Files To Run. Service Stop.", Host.MailText)
            Assert.DoesNotContain("Failed Stopping Service", Host.EventLogText)
        End Using
    End Sub

    <Fact>
    Public Sub JobPastRetriesBeforeKill_IsKilledLoggedAndMailed()
        Using Host As New ServiceHost
            Dim JobPath As String = JobFile(Host, "Hung")
            ' The job waits long enough to still be running at its next due time.
            Host.AddJob(JobPath, New Dictionary(Of String, String) From {{"CmdArguments", "/wait:300"}, {"RetriesBeforeKill", "0"}})
            Host.Start()

            Assert.True(ServiceHost.WaitFor(Function() Host.ReadValue("Hung", "JobPID") <> "", 60), "JobPID was not written")
            Dim Pid As Integer = CInt(Host.ReadValue("Hung", "JobPID"))
            Host.JobPids.Add(Pid)

            ' Due again one minute after it started: still running, past 0 retries, so killed.
            Assert.True(ServiceHost.WaitFor(Function() Host.ReadValue("Hung", "JobRunPrevious") IsNot Nothing, 80), "the job was not killed")
            ' The process is gone by the time JobRunPrevious appears.
            Assert.DoesNotContain(Process.GetProcessesByName("SimpleIndex"), Function(p) p.Id = Pid)
            ' Comparing with "" also holds if the key is absent, since Nothing equals "" in Visual
            ' Basic.
            Assert.True(ServiceHost.WaitFor(Function() Host.ReadValue("Hung", "JobPID") = "", 10), "JobPID was not cleared")
            Assert.Contains("Job Killed After 0 Retries: " & JobPath, Host.EventLogText)
            Assert.True(ServiceHost.WaitFor(Function() Host.MailText.Contains("Job Killed After 0 Retries: " & JobPath), 10), "no mail")
        End Using
    End Sub

    <Fact>
    Public Sub Stop_ResetsRetryCount()
        Using Host As New ServiceHost
            ' A start date one day ahead keeps the job from coming due while the service runs.
            Host.AddJob(JobFile(Host, "Retried"), New Dictionary(Of String, String) From {{"StartDate", Date.Now.AddDays(1).ToString}})
            Dim Values As Dictionary(Of String, String) = Host.ReadValues("Retried")
            ' Leftover values from an earlier run, a count of 2 and a PID, are stored before the
            ' start.
            Values("JobRun") = "2"
            Values("JobPID") = "4242"
            Host.SetValues("Retried", Values)
            Host.Start()

            Assert.Equal(0, Host.RunScript("stop"))
            ' Assert.Equal does not use Visual Basic's rule that Nothing equals "". So the stop
            ' must leave both names present and empty, not removed.
            Assert.Equal("", Host.ReadValue("Retried", "JobRun"))
            Assert.Equal("", Host.ReadValue("Retried", "JobPID"))
        End Using
    End Sub

End Class
