' Provides the configuration window for the SimpleIndexService Windows service: it installs,
' starts, stops and uninstalls the service and manages the job configuration files the service
' runs. Jobs live in the registry under the service key, where the Jobs subkey maps each job name
' (the file name without its extension) to the file path, and a sibling subkey with the same name
' holds that job's Path, schedule, arguments and run values. GetJobs fills the list view from
' those keys at load, selecting a row loads its settings into the controls through GetJobSettings,
' and Save writes them back through JobSave. A heartbeat timer calls ServiceStatusUpdate on each
' tick, which enables buttons by service state and refreshes each row's status from the file
' system, the process list and the JobRun and JobPID values in each job key. Changes made while
' the service is running are wrapped in a stop and a restart.
Imports Microsoft.Win32
Imports System.IO
Imports System.ComponentModel

Public Class FormMain

    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Get OEM From the Registry
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\SimpleIndex\Registration", "OEMIndexName", Nothing) IsNot Nothing Then
            ' The registered OEM name is used as the caption of most message boxes, and
            ' "SimpleIndex" is used when the Registration key or value is absent.
            strOEM = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\SimpleIndex\Registration", "OEMIndexName", Nothing).ToString
        Else
            strOEM = "SimpleIndex"
        End If

        'Add Images To The ddlServiceAccount
        ImageList1.Images.Add(My.Resources.shield)
        ' The order matters: ddlServiceAccount_DrawItem picks the image by item index, so item 0
        ' gets the shield and item 1 gets the user icon.
        ImageList1.Images.Add(My.Resources.user)

        'Populate ddlRetries
        ddlRetries.SelectedIndex = 0

        'Fix the Cross Thread Exception
        Control.CheckForIllegalCrossThreadCalls = False

        'Frequency Interval For Jobs Set To Minutes and 1 Minute Interval
        ddlDailyUnits.SelectedIndex = 0
        ' Both drop-downs need a selection before UpdateFrequencyDisplay reads their Text.
        ddlFrequency.SelectedIndex = 0

        'Disable All Job Settings Controls Until The Job Will Be Selected
        ButtonsSettingsDisable()

        'Start The Heartbeat Clock And Turn It On
        tmrServiceHeartbeat.Enabled = True

        'Check Service Installation And User Privilegies
        ServiceAccountCheck()

        'Populate Jobs
        GetJobs()

        'Load Application Icon From File If Exists
        Try
            ' The icon is optional, and a missing or unreadable Logo.ico leaves the form's
            ' built-in icon in place because the exception is ignored.
            If System.IO.File.Exists(My.Application.Info.DirectoryPath & "\Logo.ico") Then
                Me.Icon = New System.Drawing.Icon(My.Application.Info.DirectoryPath & "\Logo.ico")
            End If
        Catch ex As Exception

        End Try

        'Get Installation Path
        Dim intCheckStep As Integer
        ' intCheckStep is shown in the error message so a failure can be traced to the step that
        ' raised it; only step 1 is used here.
        Try
            intCheckStep = 1
            ' The trailing backslash lets later code append a bare file name, as
            ' cmdServiceInstall_Click does with SimpleIndexService.exe.
            strPathInstall = My.Application.Info.DirectoryPath & "\"

            'Look For Any Command Line Argument
            If My.Application.CommandLineArgs.Count > 0 Then
                For iCount As Integer = 0 To My.Application.CommandLineArgs.Count - 1
                    ' Arguments are matched exactly, so "/u" and "-u" are recognized but "/U" is
                    ' not.
                    Select Case My.Application.CommandLineArgs.Item(iCount).ToString
                        Case "/u", "-u"
                            ' With /u or -u the form uninstalls the service and End then stops the
                            ' whole process, so the window closes during Load and any later
                            ' arguments are not examined.
                            ServiceUninstall()
                            End
                    End Select
                Next
            End If

        Catch ex As Exception
            ' Errors here are reported and Load still completes, leaving the form open.
            MessageBox.Show(intCheckStep & " - " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a job in three steps: the base name must not already be in the list, CheckPreIndexBatch
    ''' must accept the file, and only then is the row added and the registry keys written.
    ''' </summary>
    Private Sub cmdBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddJobFile.Click

        'Browse For Job Configuration Files
        Dim ofdJobFile As OpenFileDialog = New OpenFileDialog()
        With ofdJobFile
            ' Filter index 1 selects the "*.sic" entry, the first pair in the filter string.
            .InitialDirectory = "c:\"
            .FilterIndex = 1
            .Filter = "Job Config Files (*.sic)|*.sic|All Files (*.*)|*.*"
            .Title = "Job Configuration File"
        End With
        If ofdJobFile.ShowDialog = DialogResult.OK Then
            ' JobAlreadyExists returns False when a listed job has the same file name, with the
            ' folder, extension and case ignored, and True when none does.
            If JobAlreadyExists(ofdJobFile.FileName) = False Then
                MessageBox.Show("Job File: " & Path.GetFileName(ofdJobFile.FileName) & " Already Installed.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            Else
                If CheckPreIndexBatch(ofdJobFile.FileName) = False Then
                    MessageBox.Show("Job File: " & Path.GetFileName(ofdJobFile.FileName) & vbCrLf & "This job file is not able to run unattended. Please check the settings and try again.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                Else
                    ' The row starts as "Unknown" and gets a real status on the next heartbeat
                    ' tick.
                    JobAddToListView("Unknown", ofdJobFile.FileName)
                    ' JobAddNew writes default schedule values, so a newly added job runs daily
                    ' every 5 minutes until the user edits and saves it.
                    JobAddNew(ofdJobFile.FileName)
                    UpdateFrequencyDisplay()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' After uninstalling, the list is cleared and rebuilt from the registry so it shows only the
    ''' jobs whose keys remain.
    ''' </summary>
    Private Sub cmdServiceUninstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdServiceUninstall.Click

        'Uninstall The Service
        ServiceUninstall()

        'Service Account Check
        ServiceAccountCheck()

        'GetJobes
        ListViewJobFiles.Items.Clear()
        ' GetJobs appends rows and does not clear the list, so the Clear call above is needed to
        ' avoid duplicate rows.
        GetJobs()

    End Sub

    ''' <summary>
    ''' Installs the service from SimpleIndexService.exe in the install folder, after recording the
    ''' chosen account.
    ''' </summary>
    Private Sub cmdServiceInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdServiceInstall.Click

        ' The account text is written under the service key before the installer runs;
        ' Registry.SetValue creates the service key if it does not exist yet.
        Try
            'Check The Service Account Type
            If ddlServiceAccount.Text = "" Then
                ' Nothing is written or run until an account is chosen.
                MessageBox.Show("Please Select Service Account.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            If File.Exists(strPathInstall & "SimpleIndexService.exe") Then

                ' The chosen account is stored as text in the ServiceAccount value under the
                ' service key.
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService", "ServiceAccount", ddlServiceAccount.Text)

                ' Shell is called with Wait set to False, so the installer runs hidden and this
                ' method returns at once; the heartbeat later reports the result once ImagePath
                ' appears.
                Shell(Environment.GetEnvironmentVariable("SystemRoot") & "\Microsoft.NET\Framework\v2.0.50727\installutil.exe /LogFile= " & Chr(34) & strPathInstall & "SimpleIndexService.exe" & Chr(34), AppWinStyle.Hide, False, -1)

                'Create Jobs Sub Registry Key
                My.Computer.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\SimpleIndexService\Jobs")

            Else
                ' The executable must sit in the same folder as this program.
                MessageBox.Show("Could Not Find File: " & strPathInstall & "SimpleIndexService.exe", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            ' The first line of the message points the user to the Application event log, and
            ' ex.Message follows on the next line.
            MessageBox.Show("Check The Application Event Log For Detailed Error Messages." & Chr(13) & Chr(10) & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' The timer is stopped first so no heartbeat tick runs while the form is closing.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        'Exit Application
        tmrServiceHeartbeat.Enabled = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' The heartbeat timer updates the buttons and the status bar once the service state changes.
    ''' </summary>
    Private Sub cmdServiceStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdServiceStart.Click

        'Start The Service
        ServiceStart()

    End Sub

    Private Sub cmdServiceStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdServiceStop.Click

        'Stop The Service
        ServiceStop()

    End Sub

    ''' <summary>
    ''' Removes the selected job's registry entries and its row. A running service is stopped around
    ''' the removal and restarted only if jobs remain, so removing the last job leaves the service
    ''' stopped.
    ''' </summary>
    Private Sub cmdRemoveJobFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveJobFile.Click

        'Remove The Job File
        If ListViewJobFiles.SelectedItems.Count = 0 Then Exit Sub

        ' The settings controls belong to the selected row, so they are disabled before that row
        ' goes away.
        ButtonsSettingsDisable()
        If GetServiceStatus() = ServiceStatus.Running Then
            ServiceStop()
            ' The job is identified by the full path held in column 1; the status text is in
            ' column 0.
            JobDelete(ListViewJobFiles.SelectedItems.Item(0).SubItems(1).Text.Trim)
            ListViewJobFiles.Items.RemoveAt(ListViewJobFiles.SelectedItems.Item(0).Index)
            If ListViewJobFiles.Items.Count = 0 Then Exit Sub
            ServiceStart()
        Else
            JobDelete(ListViewJobFiles.SelectedItems.Item(0).SubItems(1).Text.Trim)
            ' The selection is checked again because the row may already have been deselected by
            ' the time JobDelete returns.
            If ListViewJobFiles.SelectedItems.Count <> 0 Then
                ListViewJobFiles.Items.RemoveAt(ListViewJobFiles.SelectedItems.Item(0).Index)
            End If
        End If

    End Sub

    'Get All Job Configuration Files
    Private Function GetJobs() As ArrayList

        ' Collects the value names (job names) under the Jobs key, adds one list row per job, and
        ' returns the names. An absent Jobs key returns an empty list and adds no rows.
        Dim arrList As New ArrayList
        Dim arrListValues As New ArrayList
        Const strJobSubKey As String = "SYSTEM\CurrentControlSet\Services\SimpleIndexService\Jobs"
        Dim RegKey As RegistryKey
        Dim ValueNames As String, valueNameCount As Integer, strFileName As String

        ' The key is opened with write access even though it is only read here.
        RegKey = My.Computer.Registry.LocalMachine.OpenSubKey(strJobSubKey, True)
        If RegKey IsNot Nothing Then
            Try

                ' Each value name is a job name and each value holds that job's file path.
                For Each ValueNames In RegKey.GetValueNames()
                    arrList.Add(ValueNames)
                    arrListValues.Add(RegKey.GetValue(ValueNames))
                Next

                'Populate Listview
                If arrList.Count <> 0 Then
                    For valueNameCount = 0 To arrList.Count - 1
                        ' The row shows the Path value from the job's own subkey, not the value
                        ' stored under Jobs; the two are written from the same path in JobAddNew.
                        strFileName = GetJobFileName(arrList(valueNameCount).ToString)
                        JobAddToListView("Unknown", strFileName)
                    Next
                End If

            Catch RegistryException As Exception
                ' On a registry error the names gathered so far are returned and the Finally block
                ' still closes the key.
                MessageBox.Show("Error: " & RegistryException.Message.ToString, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return arrList
            Finally
                RegKey.Close()
            End Try
        End If

        Return arrList
    End Function

    ''' <summary>
    ''' Returns the Path value of the named job's subkey, or an empty string when the value is
    ''' missing.
    ''' </summary>
    Private Function GetJobFileName(ByVal JobName As String) As String

        Dim strJobFileName As String = String.Empty
        Try
            ' If the job's subkey is missing, Registry.GetValue returns Nothing, which becomes
            ' Nothing in the String variable.
            strJobFileName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & JobName, "Path", "")
        Catch RegistryException As Exception
            MessageBox.Show("Error: " & RegistryException.Message.ToString, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return strJobFileName
        End Try

        Return strJobFileName

    End Function

    'Save Job Configuration File Settings
    Private Function JobAddNew(ByVal JobFilePath As String) As Boolean

        ' The job name is the file name without folder or extension; for example,
        ' C:\Jobs\Invoices.sic gives Invoices, which becomes both the value name under Jobs and
        ' the name of the job's own subkey.
        Dim strJobName As String = Path.GetFileNameWithoutExtension(JobFilePath)

        ' Writes the job under two keys plus the defaults for a new job: daily every 5 minutes
        ' starting now, application log off, and 0 retries before kill. Returns True if all writes
        ' succeed and False after an error message.
        Try
            'Add Job File Name To Jobs Registry Sub Key
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Jobs", strJobName, JobFilePath)

            'Add Job File Path To Jobs FilePath Sub Key
            My.Computer.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName)
            ' The subkey is created before the values are set so the job key exists even if a
            ' later write fails.
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "Path", JobFilePath)

            '----------------
            'Add Schedule
            '----------------
            'Frequency
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "Frequency", "")
            'FrequencyDaily
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "FrequencyDaily", "True")
            'FrequencyUnits
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "FrequencyUnits", "Minutes")
            'FrequencyValue
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "FrequencyValue", "5")
            'StartDate
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "StartDate", Date.Now)
            'StartTime
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "StartTime", Date.Now)

            'Disable Application Log
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "EnableAppLog", "False")

            'Number of Retries Before Kill
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "RetriesBeforeKill", "0")

            ' CmdArguments is not written here, so it stays absent until the first JobSave.
            Return True
        Catch RegistryException As Exception
            MessageBox.Show("Error: " & RegistryException.Message, strOEM & "Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    'Save Job Configuration File Settings
    Private Function JobSave(ByVal JobFilePath As String) As Boolean

        ' Copies the editor controls into the selected job's subkey and returns True, or shows the
        ' error and returns False. The job key comes from the file name without extension, the
        ' same way JobAddNew creates it.
        Dim strCmdArguments As String
        Dim strJobFrequency As String
        Dim strJobStartDaily As String
        Dim strJobFrequencyUnits As String
        Dim strJobFrequencyValue As String
        Dim strJobStartDate As String
        Dim strJobStartTime As String
        Dim strRetriesBeforeKill As String

        Dim strJobName As String = Path.GetFileNameWithoutExtension(JobFilePath)

        'Get Values From The Form
        strJobFrequency = ddlFrequency.Text
        strJobStartDaily = chbDaily.Checked.ToString
        strJobFrequencyUnits = ddlDailyUnits.Text
        strJobFrequencyValue = txtDailyValue.Text.Trim
        ' Assigning the Date to a String stores it as text in the current culture's format, and
        ' GetJobSettings reads it back with DateTime.Parse, so both sides must use the same
        ' culture.
        strJobStartDate = dtpStartDate.Value
        ' Only the time part of dtpStartTime matters to the display, but the full date and time
        ' text is stored.
        strJobStartTime = dtpStartTime.Value
        strCmdArguments = txtCmdArguments.Text.Trim
        strRetriesBeforeKill = ddlRetries.Text

        ' Only the schedule, argument and retry values are written; Path, EnableAppLog and the run
        ' values set elsewhere stay as they were.
        Try
            'Edit Job File Settings
            'Frequency
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "Frequency", strJobFrequency)
            'FrequencyDaily
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "FrequencyDaily", strJobStartDaily)
            'FrequencyUnits
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "FrequencyUnits", strJobFrequencyUnits)
            'FrequencyValue
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "FrequencyValue", strJobFrequencyValue)
            'StartDate
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "StartDate", strJobStartDate)
            'StartTime
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "StartTime", strJobStartTime)
            'Command Line Arguments
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "CmdArguments", strCmdArguments)

            'Number of Retries Before Kill
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "RetriesBeforeKill", strRetriesBeforeKill)

            'Change Focus
            If ListViewJobFiles.SelectedItems.Count > 0 Then
                ' Deselecting the row raises ListViewJobFiles_SelectedIndexChanged with no
                ' selection, which returns early, so the controls keep the saved values.
                ListViewJobFiles.SelectedItems.Item(0).Selected = False
            End If

            ' The retries box goes back to its first entry, ready for the next selection.
            ddlRetries.SelectedIndex = 0

            'Update The Frequency Display
            UpdateFrequencyDisplay()

            Return True
        Catch RegistryException As Exception
            MessageBox.Show("Error: " & RegistryException.Message, strOEM & "Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Daily mode uses the repeat value and units and turns off the start date, start time and
    ''' frequency choices; the other mode does the reverse. This event fires only when the checked
    ''' state changes.
    ''' </summary>
    Private Sub chbDailyFrequency_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chbDaily.CheckedChanged

        If chbDaily.Checked = True Then
            'Disable Date/Time Settings 
            dtpStartDate.Enabled = False
            dtpStartTime.Enabled = False
            ddlFrequency.Enabled = False
            ddlDailyUnits.Enabled = True
            txtDailyValue.ReadOnly = False
        End If

        If chbDaily.Checked = False Then
            'Enable Date/Time Settings 
            dtpStartDate.Enabled = True
            dtpStartTime.Enabled = True
            ddlFrequency.Enabled = True
            ddlDailyUnits.Enabled = False
            txtDailyValue.ReadOnly = True
        End If

        'Update The Frequency Display
        UpdateFrequencyDisplay()

    End Sub

    ''' <summary>
    ''' The controls are disabled even when nothing is selected, so a save always ends with the
    ''' editor locked until a row is selected again.
    ''' </summary>
    Private Sub cmdSaveChanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveChanges.Click

        ButtonsSettingsDisable()
        If ListViewJobFiles.SelectedItems.Count = 0 Then Exit Sub

        ' A running service is stopped before the save and started again afterward, so its next
        ' run picks up the new settings.
        If GetServiceStatus() = ServiceStatus.Running Then
            ServiceStop()
            JobSave(ListViewJobFiles.SelectedItems.Item(0).SubItems(1).Text.Trim)
            ServiceStart()
        Else
            JobSave(ListViewJobFiles.SelectedItems.Item(0).SubItems(1).Text.Trim)
        End If

    End Sub

    ''' <summary>
    ''' Loads a job's stored settings into the editor controls and returns False on any error, such
    ''' as a missing key or an unparsable date. JobName is the file path from column 1 of the row.
    ''' </summary>
    Private Function GetJobSettings(ByVal JobName As String) As Boolean

        Try
            Dim regKey As RegistryKey = GetKey(JobName)

            ' A missing StartDate or StartTime makes DateTime.Parse throw, and the method then
            ' returns False.
            dtpStartDate.Value = DateTime.Parse(regKey.GetValue("StartDate"))
            dtpStartTime.Value = DateTime.Parse(regKey.GetValue("StartTime"))
            txtDailyValue.Text = regKey.GetValue("FrequencyValue")
            ddlDailyUnits.Text = regKey.GetValue("FrequencyUnits")
            ' The stored text "True" or "False" is converted to a Boolean when assigned.
            chbDaily.Checked = regKey.GetValue("FrequencyDaily")
            ddlFrequency.Text = regKey.GetValue("Frequency")
            ' A job that was never saved has no CmdArguments value, and assigning Nothing leaves
            ' the text box empty.
            txtCmdArguments.Text = regKey.GetValue("CmdArguments")
            ' Convert.ToInt16 of a missing value gives 0, so a job without RetriesBeforeKill shows
            ' 0.
            ddlRetries.Text = Convert.ToInt16(regKey.GetValue("RetriesBeforeKill"))

            ' ButtonsSettingsEnable has just enabled every control, and setting chbDaily.Checked
            ' raises CheckedChanged only when the value changes, so the split between daily and
            ' non-daily controls is applied again here.
            If chbDaily.Checked Then
                ddlFrequency.Enabled = False
                dtpStartDate.Enabled = False
                dtpStartTime.Enabled = False
            Else
                txtDailyValue.ReadOnly = True
                ddlDailyUnits.Enabled = False
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Each tick runs RegistryRefresh and then ServiceStatusUpdate, which repaints the buttons and
    ''' every row's status.
    ''' </summary>
    Private Sub tmrServiceHeartbeat_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrServiceHeartbeat.Tick

        'Get Service Status
        RegistryRefresh()
        ServiceStatusUpdate()

    End Sub

    'Get Service Status
    Private Function GetServiceStatus() As ServiceStatus

        'Check If Service Is Installed
        If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService", "ImagePath", Nothing) Is Nothing Then
            ' The service counts as installed when the ImagePath value exists under its registry
            ' key.
            Return ServiceStatus.NotInstalled
        Else
            'Check If Service Running
            If Process.GetProcessesByName("SimpleIndexService").Length > 0 Then
                Return ServiceStatus.Running
            Else
                Return ServiceStatus.NotRunning
            End If
        End If

    End Function

    'Get Job Day Run Status
    Private Function GetJobStatus(ByVal JobPath As String) As String

        ' Builds a row's status text from the JobRun and JobPID values in the job's subkey and
        ' from the processes named SimpleIndex.
        Dim blnRunningStatus As Boolean
        Dim processList() As Process
        Dim processListItem As Process
        Dim strJobName As String
        Dim strJobPID As String
        Dim strJobRun As String

        Try
            strJobName = Path.GetFileNameWithoutExtension(JobPath)
            ' CStr turns a missing key (Nothing) into an empty string, so a job with no run values
            ' is treated as Scheduled.
            strJobRun = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "JobRun", ""))
            strJobPID = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "JobPID", ""))

            'Scheduled
            If strJobRun = "" AndAlso strJobPID = "" Then
                Return JobStatus.Scheduled.ToString
            End If

            'Get Info About Running Processes
            blnRunningStatus = False
            ' A job counts as running only if a SimpleIndex process has the exact id stored in
            ' JobPID, compared as text.
            processList = System.Diagnostics.Process.GetProcessesByName("SimpleIndex")
            For Each processListItem In processList
                If processListItem.Id.ToString = strJobPID Then
                    'Process Running
                    blnRunningStatus = True
                End If
            Next

            'Check Job Run Value
            If IsDate(strJobRun) Then
                'Check If Process Running
                If blnRunningStatus Then
                    'Still Running
                    Return JobStatus.Running.ToString
                Else
                    'Not Running Anymore Pending
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "JobRunCompleted", Date.Now)
                    Return JobStatus.Pending.ToString
                End If
            End If

            ' A number in JobRun is shown after the status as a retry count; for example, JobRun
            ' "3" with no date gives "Running 3".
            If IsNumeric(strJobRun) Then
                'Retry Count
                Return JobStatus.Running.ToString & " " & strJobRun
            End If

            ' Any other combination, such as only JobPID being set, is reported as Unknown.
            Return JobStatus.Unknown.ToString

        Catch ex As Exception
            Return JobStatus.Unknown.ToString
        End Try

    End Function

    'Get Service Status
    Private Sub ServiceStatusUpdate()

        ' Each case sets every service button, the account drop-down, the job add and remove
        ' buttons and the email tool, so the form matches the current state whatever it showed
        ' before.
        Select Case GetServiceStatus()
            Case ServiceStatus.NotRunning
                cmdServiceStart.Enabled = True
                cmdServiceStop.Enabled = False
                cmdServiceUninstall.Enabled = True
                cmdServiceInstall.Enabled = False
                ddlServiceAccount.Enabled = False
                cmdRemoveJobFile.Enabled = True
                cmdAddJobFile.Enabled = True
                ToolsEmail.Enabled = True
                StatusStripService.Text = "Service Status: Not Running"
                ' When the service is stopped, each row shows Missing in red if its job file is
                ' gone, and Stopped otherwise.
                For Each item As ListViewItem In ListViewJobFiles.Items
                    If My.Computer.FileSystem.FileExists(item.SubItems(1).Text.Trim) = False Then
                        'Job File Was Deleted
                        item.SubItems(0).Text = JobStatus.Missing.ToString
                        item.ForeColor = Color.Red
                    Else
                        item.SubItems(0).Text = JobStatus.Stopped.ToString
                        item.ForeColor = Color.Black
                    End If
                    ' DoEvents lets the form handle input and repaint between rows while the list
                    ' is refreshed.
                    Application.DoEvents()
                Next
            Case ServiceStatus.Running
                cmdServiceStart.Enabled = False
                cmdServiceStop.Enabled = True
                cmdServiceUninstall.Enabled = False
                cmdServiceInstall.Enabled = False
                ddlServiceAccount.Enabled = False
                cmdRemoveJobFile.Enabled = True
                cmdAddJobFile.Enabled = True
                ToolsEmail.Enabled = True
                StatusStripService.Text = "Service Status: Running"
                ' When the service is running, rows whose files still exist show the status from
                ' GetJobStatus.
                For Each item As ListViewItem In ListViewJobFiles.Items
                    If My.Computer.FileSystem.FileExists(item.SubItems(1).Text.Trim) = False Then
                        'Job File Was Deleted
                        item.SubItems(0).Text = JobStatus.Missing.ToString
                        item.ForeColor = Color.Red
                    Else
                        'Check Job Status
                        item.SubItems(0).Text = GetJobStatus(item.SubItems(1).Text.Trim)
                        item.ForeColor = Color.Black
                    End If
                    Application.DoEvents()
                Next
            ' Row texts are left as they were because jobs cannot be added or removed until the
            ' service is installed.
            Case ServiceStatus.NotInstalled
                cmdServiceInstall.Enabled = True
                cmdServiceUninstall.Enabled = False
                cmdServiceStart.Enabled = False
                cmdServiceStop.Enabled = False
                ddlServiceAccount.Enabled = True
                cmdRemoveJobFile.Enabled = False
                cmdAddJobFile.Enabled = False
                StatusStripService.Text = "Service Status: Not Installed"
                ToolsEmail.Enabled = False
        End Select

    End Sub

    'Enable All Job Settings
    Private Sub ButtonsSettingsEnable()

        'Enable Frequency, Daily And Time Controls
        dtpStartDate.Enabled = True
        ' Mirrors ButtonsSettingsDisable; GetJobSettings narrows the set afterward according to
        ' the daily check box.
        dtpStartTime.Enabled = True
        ddlDailyUnits.Enabled = True
        ddlFrequency.Enabled = True
        txtDailyValue.ReadOnly = False
        cmdSaveChanges.Enabled = True
        chbDaily.Enabled = True
        txtCmdArguments.Enabled = True
        cmdSaveChanges.Enabled = True
        ddlRetries.Enabled = True

    End Sub

    'Disable All Job Settings
    Private Sub ButtonsSettingsDisable()
        'Disable Frequency, Daily And Time Controls
        dtpStartDate.Enabled = False
        ' The text box is made read-only instead of disabled, so its value stays readable.
        dtpStartTime.Enabled = False
        ddlDailyUnits.Enabled = False
        ddlFrequency.Enabled = False
        txtDailyValue.ReadOnly = True
        cmdSaveChanges.Enabled = False
        chbDaily.Enabled = False
        txtCmdArguments.Enabled = False
        cmdSaveChanges.Enabled = False
        ddlRetries.Enabled = False
    End Sub

    'Check If Job Already Exists
    Private Function JobAlreadyExists(ByVal FileName As String) As Boolean
        ' Matches on the name without extension because that name keys the job's registry entries;
        ' for example, C:\A\Invoices.sic and D:\B\INVOICES.xml would share one job key.
        For JobItem As Integer = 0 To ListViewJobFiles.Items.Count - 1
            If String.Equals(Path.GetFileNameWithoutExtension(FileName), Path.GetFileNameWithoutExtension(ListViewJobFiles.Items.Item(JobItem).SubItems(1).Text.Trim), StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next
        Return True
    End Function

    'Change frequency - Hourly, Daily, Weekly And etc
    Private Sub ddlFrequency_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlFrequency.SelectedIndexChanged

        UpdateFrequencyDisplay()

    End Sub

    'Update The Job Frequency Label
    Private Sub UpdateFrequencyDisplay()

        ' With no rows or no selection, the label is cleared because there are no job settings to
        ' describe.
        If ListViewJobFiles.Items.Count = 0 Then lblFrequencyDisplay.Text = "" : Exit Sub
        If ListViewJobFiles.SelectedItems.Count = 0 Then lblFrequencyDisplay.Text = "" : Exit Sub

        lblFrequencyDisplay.Text = ""

        If chbDaily.Checked = True Then
            ' In daily mode the label combines value and units; for example, 5 and Minutes give
            ' "Run Daily Every 5 Minutes".
            lblFrequencyDisplay.Text = "Run Daily Every " & txtDailyValue.Text.Trim & " " & ddlDailyUnits.Text
        Else
            ' A frequency text not listed here leaves the label empty.
            Select Case ddlFrequency.Text
                Case "Daily"
                    lblFrequencyDisplay.Text = "Run Daily"
                Case "Mon - Fri"
                    lblFrequencyDisplay.Text = "Run Monday - Friday"
                Case "Weekly"
                    ' Weekly uses the weekday of the start date; a start date on a Tuesday gives
                    ' "Run Weekly on Tuesday".
                    lblFrequencyDisplay.Text = "Run Weekly on " & DirectCast(Me.dtpStartDate.Value.DayOfWeek, DayOfWeek).ToString
                Case "Monthly"
                    ' Monthly uses the day of the month; a start date on the 15th gives "Run
                    ' Monthly on 15".
                    lblFrequencyDisplay.Text = "Run Monthly on " & Me.dtpStartDate.Value.Day.ToString
            End Select
        End If

    End Sub

    Private Sub ddlDailyUnits_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlDailyUnits.SelectedIndexChanged

        UpdateFrequencyDisplay()

    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps focus in the box until it holds a number of at least 1; decimals such
    ''' as 2.5 pass, and 0.5 or text are rejected.
    ''' </summary>
    Private Sub txtDailyValue_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtDailyValue.Validating

        If IsNumeric(txtDailyValue.Text.Trim) = False Then
            MessageBox.Show("Should Be A Numerical Value", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
            e.Cancel = True
            Exit Sub
        Else
            If Convert.ToDecimal(txtDailyValue.Text.Trim) < 1 Then
                MessageBox.Show("Should Be Equal Or Greater Than 1", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                e.Cancel = True
                Exit Sub
            Else
                'Update The Frequency Display
                UpdateFrequencyDisplay()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Recolors rows red or black depending on whether each job file in the Jobs key still exists,
    ''' and clears the list when the key has no values. Errors are ignored.
    ''' </summary>
    Public Sub JobCheck()

        Dim arrListValues As New ArrayList
        Const strJobSubKey As String = "SYSTEM\CurrentControlSet\Services\SimpleIndexService\Jobs"
        Dim RegKey As RegistryKey
        Dim ValueNames As String, valueNameCount As Integer

        RegKey = My.Computer.Registry.LocalMachine.OpenSubKey(strJobSubKey, True)
        If RegKey IsNot Nothing Then
            Try

                For Each ValueNames In RegKey.GetValueNames()
                    arrListValues.Add(RegKey.GetValue(ValueNames))
                Next

                'Compare Job Files And Refresh List View Items Color
                If arrListValues.Count <> 0 Then
                    ' Registry values are matched to rows by position, so this relies on the list
                    ' holding the rows in the order GetJobs added them.
                    For valueNameCount = 0 To arrListValues.Count - 1
                        If My.Computer.FileSystem.FileExists(arrListValues(valueNameCount).ToString) = False Then
                            'Job File Was Deleted
                            ListViewJobFiles.Items.Item(valueNameCount).ForeColor = Color.Red
                        Else
                            ListViewJobFiles.Items.Item(valueNameCount).ForeColor = Color.Black
                        End If
                    Next
                Else
                    ' An empty Jobs key means no jobs, so any rows left in the list are removed.
                    ListViewJobFiles.Items.Clear()
                End If

            Catch ex As Exception

            Finally
                RegKey.Close()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Lets callers outside the form run JobCheck.
    ''' </summary>
    Public Sub JobCheckTimer()

        JobCheck()

    End Sub

    Private Sub ddlServiceAccount_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles ddlServiceAccount.DrawItem

        ' The image is picked by item index, so it depends on the order the images were added in
        ' Load. The text starts 18 px in: a 2 px margin plus the 16 px image width set on
        ' ImageList1. With no item chosen, e.Index is -1 and there is nothing to draw.
        If e.Index < 0 Then Exit Sub
        e.Graphics.DrawImage(ImageList1.Images(e.Index), e.Bounds.Left + 2, e.Bounds.Top)

        e.Graphics.DrawString(ddlServiceAccount.Items(e.Index).ToString, ddlServiceAccount.Font, System.Drawing.Brushes.Black, New RectangleF(e.Bounds.X + 18, e.Bounds.Y + 2, e.Bounds.Width, e.Bounds.Height))

    End Sub

    'Row Selection Changed
    Private Sub ListViewJobFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewJobFiles.SelectedIndexChanged

        ' Deselection also raises this event; it returns early and leaves the controls as they
        ' were.
        If ListViewJobFiles.SelectedItems.Count = 0 Then Exit Sub

        'Enable Job Settings Options
        ButtonsSettingsEnable()

        'Get Job Settings
        If GetJobSettings(ListViewJobFiles.SelectedItems.Item(0).SubItems(1).Text.Trim) = False Then
            MessageBox.Show("Error Reading Job File Settings: " & ListViewJobFiles.SelectedItems.Item(0).SubItems(1).Text.Trim, strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        'Update The Frequency Display
        UpdateFrequencyDisplay()

    End Sub

    Private Sub ListViewJobFiles_ItemMouseHover(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ListViewItemMouseHoverEventArgs) Handles ListViewJobFiles.ItemMouseHover

        Dim strJobName As String
        Try
            ' The job key is derived from the path in column 1; any failure to read it skips the
            ' tooltip.
            strJobName = Path.GetFileNameWithoutExtension(e.Item.SubItems(1).Text)
        Catch ex As Exception
            Exit Sub
        End Try

        Dim strJobRunPrevious As String
        Dim strJobRun As String
        Dim strTip As String

        Try
            ' A missing key or value comes back as an empty string through CStr and is shown as
            ' Unknown below.
            strJobRunPrevious = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "JobRunPrevious", ""))
            strJobRun = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\" & strJobName, "JobRun", ""))
        Catch ex As Exception
            strJobRunPrevious = "Unknown"
            strJobRun = strJobRunPrevious
        End Try

        If strJobRun.Length = 0 Then
            strJobRun = "Unknown"
        End If

        If strJobRunPrevious.Length = 0 Then
            strJobRunPrevious = "Unknown"
        End If

        ' A date in JobRun means a run is in progress, so that start is shown as the last run;
        ' otherwise JobRunPrevious is shown.
        If IsDate(strJobRun) Then
            strTip = "Last Run: " & strJobRun & vbCrLf
        Else
            strTip = "Last Run: " & strJobRunPrevious & vbCrLf
        End If

        strTip = strTip & "Job File: " & e.Item.SubItems(1).Text

        ' The tooltip is set on the whole list view, so it changes to the most recently hovered
        ' row.
        ToolTip1.SetToolTip(ListViewJobFiles, strTip)

    End Sub

    Private Sub ToolsEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolsEmail.Click

        ' Shows the email settings form modally through its default instance.
        FormEmail.ShowDialog()

    End Sub

    ''' <summary>
    ''' Requires a whole number of zero or more. For example, "2.5" passes IsNumeric but fails
    ''' Int32.TryParse, which leaves intConverted at 0 and so selects the first entry; "-1" is
    ''' rejected by the last check.
    ''' </summary>
    Private Sub ddlRetries_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ddlRetries.Validating

        Dim strHeader As String = "Retries: " & ddlRetries.Text & vbCrLf
        Dim intConverted As Integer = 0

        If IsNumeric(ddlRetries.Text.Trim) = False Then
            MessageBox.Show(strHeader & "Should Be A Numerical Value.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
            e.Cancel = True
            Exit Sub
        Else
            If Int32.TryParse(ddlRetries.Text.Trim, intConverted) = False Then
                MessageBox.Show(strHeader & "Should Be An Integer Value.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ddlRetries.SelectedIndex = intConverted
                e.Cancel = True
                Exit Sub
            Else
                If Convert.ToInt16(ddlRetries.Text.Trim) < 0 Then
                    MessageBox.Show(strHeader & "Should Be Equal Or Greater Than Zero.", strOEM, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        End If

    End Sub

End Class
