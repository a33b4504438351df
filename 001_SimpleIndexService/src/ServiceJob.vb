Imports System.IO

''' <summary>
''' One job registered under the service's Jobs key. Its settings are the values the config app
''' writes under the job's own key; JobRunCheck, called on every 30-second check, runs the indexing
''' program SimpleIndex.exe when the job is due and writes JobRun, JobPID and JobRunPrevious back.
''' </summary>
Public Class ServiceJob

    Public MyJobName As String
    Public MyJobPath As String
    Private MyIndex As Integer

    Private MyFrequency As String
    Private MyFrequencyDaily As Boolean
    Private MyInterval As TimeSpan
    Private MyStartDate As Date
    Private MyStartTime As Date
    Private MyCmdArguments As String
    Private MyRetriesBeforeKill As Integer
    Private MyEnableAppLog As Boolean

    Private MyNextRun As Date
    Private MyRunStart As Date
    Private MyRetries As Integer
    Private MyProcess As Process

    Public Sub New(ByVal JobName As String, ByVal Index As Integer)
        MyJobName = JobName
        MyIndex = Index

        ' Values the config app has not written yet take the defaults it writes for a new job.
        Dim JobKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey(JobKeyName(JobName))
        Try
            MyJobPath = CStr(JobKey.GetValue("Path", My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & strOEM & "Service\Jobs", JobName, "")))
            MyFrequency = CStr(JobKey.GetValue("Frequency", ""))
            MyFrequencyDaily = (CStr(JobKey.GetValue("FrequencyDaily", "True")) = "True")
            MyStartDate = DateTime.Parse(CStr(JobKey.GetValue("StartDate", Date.Now)))
            MyStartTime = DateTime.Parse(CStr(JobKey.GetValue("StartTime", Date.Now)))
            MyCmdArguments = CStr(JobKey.GetValue("CmdArguments", ""))
            MyRetriesBeforeKill = CInt(Val(JobKey.GetValue("RetriesBeforeKill", "0")))
            MyEnableAppLog = (CStr(JobKey.GetValue("EnableAppLog", "False")) = "True")
            ' The config app accepts no FrequencyValue below 1.
            If CStr(JobKey.GetValue("FrequencyUnits", "Minutes")) = "Hours" Then
                MyInterval = TimeSpan.FromHours(Math.Max(Val(JobKey.GetValue("FrequencyValue", "5")), 1))
            Else
                MyInterval = TimeSpan.FromMinutes(Math.Max(Val(JobKey.GetValue("FrequencyValue", "5")), 1))
            End If
        Finally
            JobKey.Close()
        End Try

        If MyFrequencyDaily Then
            ' Every FrequencyValue minutes or hours, the first run at the start date and time.
            MyNextRun = MyStartDate.Date + MyStartTime.TimeOfDay
        Else
            MyNextRun = NextDayRun(Date.Now)
        End If
    End Sub

    Private Shared Function JobKeyName(ByVal JobName As String) As String
        Return "SYSTEM\CurrentControlSet\Services\" & strOEM & "Service\" & JobName
    End Function

    ''' <summary>
    ''' The first run time after a moment for a job that runs once a day at StartTime, from
    ''' StartDate on: every day (Daily), on weekdays (Mon - Fri), on StartDate's weekday (Weekly)
    ''' or on StartDate's day of the month (Monthly).
    ''' </summary>
    Private Function NextDayRun(ByVal After As Date) As Date
        Dim RunDay As Date = If(After.Date < MyStartDate.Date, MyStartDate.Date, After.Date)
        Do
            If RunDay + MyStartTime.TimeOfDay > After Then
                Select Case MyFrequency
                    Case "Mon - Fri"
                        If RunDay.DayOfWeek <> DayOfWeek.Saturday AndAlso RunDay.DayOfWeek <> DayOfWeek.Sunday Then Exit Do
                    Case "Weekly"
                        If RunDay.DayOfWeek = MyStartDate.DayOfWeek Then Exit Do
                    Case "Monthly"
                        If RunDay.Day = MyStartDate.Day Then Exit Do
                    Case Else
                        Exit Do
                End Select
            End If
            RunDay = RunDay.AddDays(1)
        Loop
        Return RunDay + MyStartTime.TimeOfDay
    End Function

    ''' <summary>
    ''' Runs the job when it is due. A run still going when the job is due again counts a retry in
    ''' JobRun; past RetriesBeforeKill it is killed, logged and emailed.
    ''' </summary>
    Public Sub JobRunCheck()
        SyncLock Me
            If Date.Now < MyNextRun Then Exit Sub
            If MyFrequencyDaily Then
                ' Counted from the due time, not from this check, so a check a moment early
                ' does not put the run off by a whole check.
                MyNextRun = MyNextRun.AddTicks(((Date.Now - MyNextRun).Ticks \ MyInterval.Ticks) * MyInterval.Ticks + MyInterval.Ticks)
            Else
                MyNextRun = NextDayRun(Date.Now)
            End If

            If MyProcess IsNot Nothing AndAlso Not MyProcess.HasExited Then
                MyRetries += 1
                If MyRetries > MyRetriesBeforeKill Then
                    Try
                        MyProcess.Kill()
                    Catch ex As Exception
                    End Try
                    JobAlert("Job Killed After " & MyRetriesBeforeKill & " Retries: " & MyJobPath, EventLogEntryType.Error)
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\" & JobKeyName(MyJobName), "JobRun", CStr(MyRetries))
                End If
                Exit Sub
            End If

            ' JobCheck reports a missing job file; there is nothing to run.
            If Not File.Exists(MyJobPath) Then Exit Sub

            Try
                Dim RunInfo As New ProcessStartInfo(strPathInstall & "SimpleIndex.exe", """" & MyJobPath & """ " & MyCmdArguments)
                ' On Mono the program runs through the copy of mono-sgen named SimpleIndex that
                ' run-service.sh puts in host/, so the config app finds the process by that name.
                Dim HostPath As String = Path.Combine(My.Application.Info.DirectoryPath, "host", "SimpleIndex")
                If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso File.Exists(HostPath) Then
                    RunInfo = New ProcessStartInfo(HostPath, """" & Path.Combine(My.Application.Info.DirectoryPath, "SimpleIndex.exe") & """ " & RunInfo.Arguments)
                End If
                RunInfo.UseShellExecute = False
                RunInfo.WorkingDirectory = My.Application.Info.DirectoryPath

                MyRetries = 0
                MyRunStart = Date.Now
                MyProcess = New Process
                MyProcess.StartInfo = RunInfo
                MyProcess.EnableRaisingEvents = True
                AddHandler MyProcess.Exited, AddressOf JobEnded
                MyProcess.Start()

                Dim JobKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey(JobKeyName(MyJobName))
                JobKey.SetValue("JobRun", MyRunStart)
                JobKey.SetValue("JobPID", CStr(MyProcess.Id))
                JobKey.Close()
                If MyEnableAppLog Then JobAlert("Job Started: " & MyJobPath, EventLogEntryType.Information)
            Catch ex As Exception
                JobAlert("Job Failed To Start: " & MyJobPath & " " & ex.Message, EventLogEntryType.Error)
            End Try
        End SyncLock
    End Sub

    Private Sub JobEnded(ByVal sender As Object, ByVal e As EventArgs)
        SyncLock Me
            Dim JobKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.CreateSubKey(JobKeyName(MyJobName))
            JobKey.SetValue("JobRunPrevious", MyRunStart)
            JobKey.SetValue("JobRun", "")
            JobKey.SetValue("JobPID", "")
            JobKey.Close()
            MyRetries = 0
            If MyEnableAppLog Then JobAlert("Job Ended: " & MyJobPath, EventLogEntryType.Information)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Logs to the Application log; errors are also emailed when email is enabled.
    ''' </summary>
    Private Sub JobAlert(ByVal Message As String, ByVal EntryType As EventLogEntryType)
        Dim MyLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application")
        MyLog.Source = "SimpleIndex Service"
        MyLog.WriteEntry(Message, EntryType)
        MyLog.Close()

        If EntryType = EventLogEntryType.Error AndAlso IsEmailEnabled() Then
            Dim MyEmail As New SimpleIndexService.ServiceEmail

            MyEmail.Body = Message
            MyEmail.Send()
            MyEmail.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Clears a retry count left in JobRun, and JobPID with it.
    ''' </summary>
    Public Sub RetryReset(ByVal JobName As String)
        Dim JobKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(JobKeyName(JobName), True)
        If JobKey Is Nothing Then Exit Sub
        If IsNumeric(JobKey.GetValue("JobRun", "")) Then
            JobKey.SetValue("JobRun", "")
            JobKey.SetValue("JobPID", "")
        End If
        JobKey.Close()
    End Sub

End Class
