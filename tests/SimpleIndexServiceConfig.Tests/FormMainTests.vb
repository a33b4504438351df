Imports System.IO
Imports SimpleIndexServiceConfig
Imports Xunit

''' <summary>
''' Each job of the config app, driven through the form's own handlers on a registry folder made for the run.
''' </summary>
Public Class FormMainTests
    Implements IClassFixture(Of ConfigHost)

    Private ReadOnly Host As ConfigHost

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test but passes the one shared
    ''' ConfigHost, so every test resets it first and then seeds all the registry state it relies
    ''' on.
    ''' </summary>
    Public Sub New(ByVal Fixture As ConfigHost)
        Host = Fixture
        Host.Reset()
    End Sub

    <Fact>
    Public Sub FirstPaint_WithNoAccountChosen_ShowsTheForm()
        ' Exceptions thrown by paint or other UI handlers while Refresh and DoEvents run go to
        ' Application.ThreadException instead of failing the test, so they are collected here and
        ' asserted once the form is closed.
        Dim PaintErrors As New List(Of Exception)
        Dim OnError As Threading.ThreadExceptionEventHandler = Sub(sender, e) PaintErrors.Add(e.Exception)
        AddHandler Application.ThreadException, OnError
        Try
            Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
                Form.Refresh()
                Application.DoEvents()
                ' Reset removed ServiceAccount, so the account list must come up with nothing
                ' selected (-1) rather than a default.
                Assert.Equal(-1, Form.ddlServiceAccount.SelectedIndex)
                Assert.Equal("Service Status: Not Installed", Form.StatusStripService.Text)
                Assert.Empty(Answers.Messages)
            End Using
        Finally
            ' The handler is removed in Finally so that UI errors from later tests are not added
            ' to this list.
            RemoveHandler Application.ThreadException, OnError
        End Try
        Assert.Empty(PaintErrors)
    End Sub

    <Fact>
    Public Sub Install_NeedsAnAccount_ThenInstallutilWritesTheServiceKey()
        Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
            ' The first click has no account chosen, so it must only prompt and write nothing.
            Form.cmdServiceInstall.PerformClick()
            Assert.Equal({"Please Select Service Account."}, Answers.Messages)
            Assert.Null(ConfigHost.Value("", "ServiceAccount"))

            Form.ddlServiceAccount.SelectedItem = "User"
            Form.cmdServiceInstall.PerformClick()
            ' Installutil runs as another process and writes Mono's registry on disk, so the test
            ' polls the values file instead of this process's registry view.
            Assert.True(ConfigHost.WaitFor(Function() Host.DiskValue("", "ImagePath") IsNot Nothing))
            Assert.Equal("SimpleIndex Service", Host.DiskValue("", "DisplayName"))
            Assert.Equal(".\" & Environment.UserName, Host.DiskValue("", "ObjectName"))
            Assert.Equal("User", Host.DiskValue("", "ServiceAccount"))
            Assert.Contains("SimpleIndexService.exe", Host.DiskValue("", "ImagePath"))

            ' Heartbeat calls the private timer handler directly, so the status strip updates now
            ' rather than on the timer's next tick.
            ConfigHost.Heartbeat(Form)
            Assert.Equal("Service Status: Not Running", Form.StatusStripService.Text)
            Assert.True(Form.cmdServiceStart.Enabled)
            ' The one message is still the earlier prompt, which shows that the install itself
            ' raised no dialog.
            Assert.Single(Answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub StartStop_HeartbeatShowsServiceAndJobStatus()
        Host.SeedInstalled()
        ' The three jobs are one with a file, one that will carry a live PID, and one whose job
        ' file is never written.
        Dim Scheduled As String = Host.SeedJob("scheduled")
        Dim Running As String = Host.SeedJob("running")
        Dim Missing As String = Host.SeedJob("missing", CreateFile:=False)
        ' A process named SimpleIndex whose PID the job holds, as the service's runner leaves it.
        Dim Runner As String = Path.Combine(Host.State, "SimpleIndex")
        ' The copy may overwrite an existing file, so it cannot fail on a leftover runner.
        File.Copy("/bin/sleep", Runner, True)
        ' sleep 60 keeps the PID alive for the whole test; the Finally block kills it so it does
        ' not outlive a failed assertion.
        Using Job As Process = Process.Start(Runner, "60")
            Host.Seed("\running", "JobRun", Date.Now.ToString, "JobPID", Job.Id.ToString)
            Try
                Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
                    Form.cmdServiceStart.PerformClick()
                    ' The service starts as a separate process, so the test waits for its lock
                    ' file to appear in the state folder before reading status.
                    Assert.True(ConfigHost.WaitFor(Function() File.Exists(Path.Combine(Host.State, "SimpleIndexService.lock"))))
                    ConfigHost.Heartbeat(Form)
                    Assert.Equal("Service Status: Running", Form.StatusStripService.Text)
                    ' StatusOf returns statuses in the order the paths are passed, not in the list
                    ' view's row order.
                    Assert.Equal({"Scheduled", "Running", "Missing"}, StatusOf(Form, Scheduled, Running, Missing))

                    Form.cmdServiceStop.PerformClick()
                    ConfigHost.Heartbeat(Form)
                    Assert.Equal("Service Status: Not Running", Form.StatusStripService.Text)
                    ' Once the service is stopped, both existing jobs show Stopped, even the one
                    ' whose PID is still alive, while the job without a file stays Missing.
                    Assert.Equal({"Stopped", "Stopped", "Missing"}, StatusOf(Form, Scheduled, Running, Missing))
                    ' No wait is used here, so the lock file must already be gone when the stop
                    ' click returns.
                    Assert.False(File.Exists(Path.Combine(Host.State, "SimpleIndexService.lock")))
                    Assert.Empty(Answers.Messages)
                End Using
            Finally
                Job.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Each row is matched on its second column (the job path) and its first column (the status) is
    ''' returned; First throws when a path has no row, which fails the test.
    ''' </summary>
    Private Shared Function StatusOf(ByVal Form As FormMain, ParamArray Paths() As String) As String()
        Return Paths.Select(Function(p) Form.ListViewJobFiles.Items.Cast(Of ListViewItem).
                                First(Function(i) i.SubItems(1).Text = p).SubItems(0).Text).ToArray
    End Function

    <Fact>
    Public Sub AddJob_StoresTheJob_AndRefusesADuplicateOrUnreadableFile()
        Host.SeedInstalled()
        ' The duplicate file has the same name in another folder, and the third file has a
        ' different case and extension but the same base name.
        Dim JobPath As String = Path.Combine(Host.State, "add", "Daily.sic")
        Dim SameName As String = Path.Combine(Host.State, "add", "other", "Daily.sic")
        Dim OtherExtension As String = Path.Combine(Host.State, "add", "other", "daily.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(SameName))
        File.WriteAllText(JobPath, "job")
        File.WriteAllText(SameName, "job")
        File.WriteAllText(OtherExtension, "job")

        Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
            ' The DialogAnswers timer puts this name into the open-file dialog and closes it as if
            ' Open were pressed.
            Answers.FileNames.Enqueue(JobPath)
            Form.cmdAddJobFile.PerformClick()
            Assert.Empty(Answers.Messages)
            Assert.Equal(JobPath, ConfigHost.Value("\Jobs", "Daily"))
            Assert.Equal(JobPath, ConfigHost.Value("\Daily", "Path"))
            ' The Add button stores a daily schedule every 5 minutes, unlike the monthly one
            ' SeedJob writes.
            Assert.Equal("True", ConfigHost.Value("\Daily", "FrequencyDaily"))
            Assert.Equal("5", ConfigHost.Value("\Daily", "FrequencyValue"))
            Assert.Equal(1, Form.ListViewJobFiles.Items.Count)

            Answers.FileNames.Enqueue(SameName)
            Form.cmdAddJobFile.PerformClick()
            ' The duplicate check works by file name, so this is the first and only message so far
            ' and the stored path stays the first one.
            Assert.Equal({"Job File: Daily.sic Already Installed."}, Answers.Messages)
            Assert.Equal(JobPath, ConfigHost.Value("\Jobs", "Daily"))
            Assert.Equal(1, Form.ListViewJobFiles.Items.Count)

            ' Another extension or case still names the registry key SimpleIndexService\Daily.
            Answers.FileNames.Enqueue(OtherExtension)
            Form.cmdAddJobFile.PerformClick()
            ' Earlier messages stay in the list, so only the newest is checked.
            Assert.Equal("Job File: daily.xml Already Installed.", Answers.Messages.Last)
            Assert.Equal(JobPath, ConfigHost.Value("\Daily", "Path"))
            Assert.Equal(1, Form.ListViewJobFiles.Items.Count)

            ' A file gone between choosing and adding cannot be read.
            Answers.FileNames.Enqueue(Path.Combine(Host.State, "add", "Gone.sic"))
            ' The path never exists, so the job is refused with the unattended-run message and no
            ' Jobs value is written.
            Form.cmdAddJobFile.PerformClick()
            Assert.Equal("Job File: Gone.sic" & vbCrLf & "This job file is not able to run unattended. Please check the settings and try again.", Answers.Messages.Last)
            Assert.Null(ConfigHost.Value("\Jobs", "Gone"))
            Assert.Equal(1, Form.ListViewJobFiles.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveJob_DeletesTheJobAndItsRow()
        Host.SeedInstalled()
        Dim Kept As String = Host.SeedJob("kept")
        Host.SeedJob("gone")
        Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
            ' The list view is filled from the registry before a row is chosen; rows are found
            ' with EndsWith because the second column holds the full path.
            ConfigHost.Heartbeat(Form)
            Form.ListViewJobFiles.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text.EndsWith("gone.sic")).Selected = True
            Form.cmdRemoveJobFile.PerformClick()

            ' Removal must delete both the entry under Jobs and the job's own key, and leave the
            ' other job and its row in place.
            Assert.Null(ConfigHost.Value("\Jobs", "gone"))
            Assert.Null(ConfigHost.Value("\gone", "Path"))
            Assert.Equal(Kept, ConfigHost.Value("\Jobs", "kept"))
            Assert.Equal({Kept}, Form.ListViewJobFiles.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text).ToArray)
            Assert.Empty(Answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub EditSchedule_SavesTheJob_AndReadsItBack()
        Host.SeedInstalled()
        Host.SeedJob("weekly")
        Host.SeedJob("every5")
        Host.SeedJob("every10")
        ' every5 keeps SeedJob's value of 5, so the two daily jobs differ only in FrequencyValue
        ' (5 against 10).
        Host.Seed("\every5", "FrequencyDaily", "True")
        Host.Seed("\every10", "FrequencyDaily", "True", "FrequencyValue", "10")
        ' A fixed 2030 start keeps the schedule in the future, and with zero seconds the stored
        ' text parses back to an equal Date.
        Dim Start As New Date(2030, 3, 4, 6, 30, 0)
        Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
            ConfigHost.Heartbeat(Form)
            Dim Row As ListViewItem = Form.ListViewJobFiles.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text.EndsWith("weekly.sic"))
            Row.Selected = True
            Form.chbDaily.Checked = False
            Form.ddlFrequency.Text = "Weekly"
            ' Both pickers get the full date and time, and the stored StartDate is expected to
            ' hold 06:30 as well as the date.
            Form.dtpStartDate.Value = Start
            Form.dtpStartTime.Value = Start
            Form.txtCmdArguments.Text = "/batch"
            Form.ddlRetries.Text = "3"
            Form.cmdSaveChanges.PerformClick()

            Assert.Equal("Weekly", ConfigHost.Value("\weekly", "Frequency"))
            Assert.Equal("False", ConfigHost.Value("\weekly", "FrequencyDaily"))
            Assert.Equal("/batch", ConfigHost.Value("\weekly", "CmdArguments"))
            Assert.Equal("3", ConfigHost.Value("\weekly", "RetriesBeforeKill"))
            Assert.Equal(Start, Date.Parse(CStr(ConfigHost.Value("\weekly", "StartDate"))))

            ' The argument box is cleared and the row selected again, so "/batch" can only come
            ' back if selection reloads the job from the registry.
            Form.txtCmdArguments.Text = ""
            Row.Selected = True
            Assert.Equal("Weekly", Form.ddlFrequency.Text)
            Assert.Equal(Start, Form.dtpStartDate.Value)
            Assert.Equal("/batch", Form.txtCmdArguments.Text)
            Assert.Equal("3", Form.ddlRetries.Text)
            ' 4 March 2030 falls on a Monday, which the frequency label names.
            Assert.Equal("Run Weekly on Monday", Form.lblFrequencyDisplay.Text)

            ' A daily job after another that differs only in its value shows its own interval.
            For Each Name As String In {"every5", "every10"}
                ' The jobs are selected in order, every5 then every10, so the label must refresh
                ' even though only the interval differs.
                Form.ListViewJobFiles.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text.EndsWith(Name & ".sic")).Selected = True
            Next
            Assert.Equal("Run Daily Every 10 Minutes", Form.lblFrequencyDisplay.Text)
            Assert.Empty(Answers.Messages)
        End Using
    End Sub

    ''' <summary>
    ''' When JobRun parses as a date it is shown as is; with JobRun "2" the tip shows JobRunPrevious
    ''' instead; with both empty it shows Unknown.
    ''' </summary>
    <Theory>
    <InlineData("2030-01-02 03:04:05", "", "2030-01-02 03:04:05")>
    <InlineData("2", "2029-12-31 23:00:00", "2029-12-31 23:00:00")>
    <InlineData("", "", "Unknown")>
    Public Sub HoverTip_ShowsTheLastRun(ByVal JobRun As String, ByVal JobRunPrevious As String, ByVal Shown As String)
        Host.SeedInstalled()
        Dim JobPath As String = Host.SeedJob("tip")
        Host.Seed("\tip", "JobRun", JobRun, "JobRunPrevious", JobRunPrevious)
        Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
            ' The private hover handler is called directly with the only row, because the tip is
            ' set only on hover.
            ConfigHost.CallPrivate(Form, "ListViewJobFiles_ItemMouseHover", Form.ListViewJobFiles, New ListViewItemMouseHoverEventArgs(Form.ListViewJobFiles.Items(0)))
            Assert.Equal("Last Run: " & Shown & vbCrLf & "Job File: " & JobPath, Form.ToolTip1.GetToolTip(Form.ListViewJobFiles))
        End Using
    End Sub

    <Fact>
    Public Sub Email_AddSendsATestMail_CheckboxToggles_RemoveDeletes()
        Host.SeedInstalled()
        ' The sink listens on loopback port 0, so the system picks a free port and the form is
        ' pointed at it.
        Using Sink As New SmtpSink, Answers As New DialogAnswers, Form As New FormEmail
            Form.Show()
            Form.TextServer.Text = "127.0.0.1"
            Form.TextPort.Text = Sink.Port.ToString
            Form.TextFrom.Text = "service@example.test"
            Form.TextTo.Text = "admin@example.test"
            Form.TextSubject.Text = "SimpleIndex Alert"
            Form.TextPassword.Text = "secret"
            ' Sink.Data is read right after the click without waiting, so the test mail must be
            ' fully sent before the click returns.
            Form.cmdAdd.PerformClick()

            Assert.Contains("SimpleIndex Alert", Sink.Data)
            Assert.StartsWith("Test Message Has Been Sent Successfully To: admin@example.test", Answers.Messages.Single)
            Assert.Equal("127.0.0.1", ConfigHost.Value("\Email", "Server"))
            Assert.Equal(Sink.Port.ToString, ConfigHost.Value("\Email", "Port"))
            ' The password is stored as Base64 of its UTF-8 bytes: "secret" becomes "c2VjcmV0".
            Assert.Equal(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("secret")), ConfigHost.Value("\Email", "Password"))
            Assert.Equal("True", ConfigHost.Value("\Email", "Enabled"))

            ' CheckBox has no PerformClick, so its protected OnClick is invoked by reflection;
            ' each call flips Checked and raises Click, toggling Enabled between False and True.
            ConfigHost.CallPrivate(Form.CheckBoxEnable, "OnClick", EventArgs.Empty)
            Assert.Equal("False", ConfigHost.Value("\Email", "Enabled"))
            ConfigHost.CallPrivate(Form.CheckBoxEnable, "OnClick", EventArgs.Empty)
            Assert.Equal("True", ConfigHost.Value("\Email", "Enabled"))

            Form.cmdRemoveEmail.PerformClick()
            Assert.Null(ConfigHost.Value("\Email", "Server"))
            ' Removing the e-mail settings deletes the Email key and hides the form.
            Assert.False(Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Uninstall_FromTheButton_RemovesTheServiceKey()
        Host.SeedInstalled()
        Host.SeedJob("left")
        Using Answers As New DialogAnswers, Form As FormMain = ConfigHost.NewForm()
            ' The button path raises no confirmation dialog, and it removes the whole service key,
            ' Jobs values included.
            Form.cmdServiceUninstall.PerformClick()
            Assert.Null(ConfigHost.Value("", "ImagePath"))
            Assert.Null(ConfigHost.Value("\Jobs", "left"))
            Assert.Equal("Service Status: Not Installed", Form.StatusStripService.Text)
            Assert.True(Form.cmdServiceInstall.Enabled)
            Assert.Empty(Answers.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Uninstall_FromTheCommandLine_RemovesTheServiceKeyAndEnds()
        Host.SeedInstalled()
        Host.SeedJob("left")
        ' With UseShellExecute off, the child inherits the Mono registry, event log and SystemRoot
        ' variables that ConfigHost set on this process.
        Dim StartInfo As New ProcessStartInfo("mono", Chr(34) & Path.Combine(Host.AppFolder, "SimpleIndexServiceConfig.exe") & Chr(34) & " /u")
        StartInfo.UseShellExecute = False
        Using App As Process = Process.Start(StartInfo)
            ' A hung app is killed after 60 s so the run cannot block; the test then checks its
            ' exit code.
            If App.WaitForExit(60000) = False Then App.Kill()
            Assert.Equal(0, App.ExitCode)
        End Using
        ' The child process wrote Mono's registry on disk, so the on-disk values are checked
        ' rather than this process's view.
        Assert.Null(Host.DiskValue("", "ImagePath"))
        Assert.Null(Host.DiskValue("\Jobs", "left"))
    End Sub

End Class
