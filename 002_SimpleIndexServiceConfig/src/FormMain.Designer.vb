<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.gbConfigFile = New System.Windows.Forms.GroupBox
        Me.ListViewJobFiles = New System.Windows.Forms.ListView
        Me.ColumnJobStatus = New System.Windows.Forms.ColumnHeader
        Me.ColumnJobFilePath = New System.Windows.Forms.ColumnHeader
        Me.cmdRemoveJobFile = New System.Windows.Forms.Button
        Me.cmdAddJobFile = New System.Windows.Forms.Button
        Me.gbServiceAccount = New System.Windows.Forms.GroupBox
        Me.ddlServiceAccount = New System.Windows.Forms.ComboBox
        Me.gbServiceSchedule = New System.Windows.Forms.GroupBox
        Me.ddlRetries = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblFrequencyDisplay = New System.Windows.Forms.Label
        Me.txtCmdArguments = New System.Windows.Forms.TextBox
        Me.lblDailyFrequency = New System.Windows.Forms.Label
        Me.ddlDailyUnits = New System.Windows.Forms.ComboBox
        Me.lblCmdArgs = New System.Windows.Forms.Label
        Me.txtDailyValue = New System.Windows.Forms.TextBox
        Me.chbDaily = New System.Windows.Forms.CheckBox
        Me.lblStartTime = New System.Windows.Forms.Label
        Me.dtpStartTime = New System.Windows.Forms.DateTimePicker
        Me.lblFrequency = New System.Windows.Forms.Label
        Me.lblStartDate = New System.Windows.Forms.Label
        Me.dtpStartDate = New System.Windows.Forms.DateTimePicker
        Me.ddlFrequency = New System.Windows.Forms.ComboBox
        Me.gbServiceControl = New System.Windows.Forms.GroupBox
        Me.cmdServiceStop = New System.Windows.Forms.Button
        Me.cmdServiceStart = New System.Windows.Forms.Button
        Me.cmdServiceInstall = New System.Windows.Forms.Button
        Me.cmdServiceUninstall = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdSaveChanges = New System.Windows.Forms.Button
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.StatusStripService = New System.Windows.Forms.ToolStripStatusLabel
        Me.StatusStripTools = New System.Windows.Forms.ToolStripDropDownButton
        Me.ToolsEmail = New System.Windows.Forms.ToolStripMenuItem
        Me.tmrServiceHeartbeat = New System.Windows.Forms.Timer(Me.components)
        Me.gbSaveChanges = New System.Windows.Forms.GroupBox
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.gbConfigFile.SuspendLayout()
        Me.gbServiceAccount.SuspendLayout()
        Me.gbServiceSchedule.SuspendLayout()
        Me.gbServiceControl.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.gbSaveChanges.SuspendLayout()
        Me.SuspendLayout()
        '
        'gbConfigFile
        '
        Me.gbConfigFile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbConfigFile.Controls.Add(Me.ListViewJobFiles)
        Me.gbConfigFile.Controls.Add(Me.cmdRemoveJobFile)
        Me.gbConfigFile.Controls.Add(Me.cmdAddJobFile)
        Me.gbConfigFile.Location = New System.Drawing.Point(7, 73)
        Me.gbConfigFile.Name = "gbConfigFile"
        Me.gbConfigFile.Size = New System.Drawing.Size(350, 182)
        Me.gbConfigFile.TabIndex = 3
        Me.gbConfigFile.TabStop = False
        Me.gbConfigFile.Text = "Job Configuration File"
        '
        'ListViewJobFiles
        '
        Me.ListViewJobFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListViewJobFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnJobStatus, Me.ColumnJobFilePath})
        Me.ListViewJobFiles.FullRowSelect = True
        Me.ListViewJobFiles.GridLines = True
        Me.ListViewJobFiles.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListViewJobFiles.HideSelection = False
        Me.ListViewJobFiles.Location = New System.Drawing.Point(12, 20)
        Me.ListViewJobFiles.MultiSelect = False
        Me.ListViewJobFiles.Name = "ListViewJobFiles"
        Me.ListViewJobFiles.Size = New System.Drawing.Size(326, 114)
        Me.ListViewJobFiles.TabIndex = 9
        Me.ListViewJobFiles.UseCompatibleStateImageBehavior = False
        Me.ListViewJobFiles.View = System.Windows.Forms.View.Details
        '
        'ColumnJobStatus
        '
        Me.ColumnJobStatus.Text = "Status"
        '
        'ColumnJobFilePath
        '
        Me.ColumnJobFilePath.Text = "Path"
        Me.ColumnJobFilePath.Width = 250
        '
        'cmdRemoveJobFile
        '
        Me.cmdRemoveJobFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveJobFile.Image = My.Resources.delete
        Me.cmdRemoveJobFile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRemoveJobFile.Location = New System.Drawing.Point(178, 140)
        Me.cmdRemoveJobFile.Name = "cmdRemoveJobFile"
        Me.cmdRemoveJobFile.Size = New System.Drawing.Size(160, 30)
        Me.cmdRemoveJobFile.TabIndex = 7
        Me.cmdRemoveJobFile.Text = "&Remove"
        Me.ToolTip1.SetToolTip(Me.cmdRemoveJobFile, "Remove Job File.")
        Me.cmdRemoveJobFile.UseVisualStyleBackColor = True
        '
        'cmdAddJobFile
        '
        Me.cmdAddJobFile.Image = CType(resources.GetObject("cmdAddJobFile.Image"), System.Drawing.Image)
        Me.cmdAddJobFile.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAddJobFile.Location = New System.Drawing.Point(12, 140)
        Me.cmdAddJobFile.Name = "cmdAddJobFile"
        Me.cmdAddJobFile.Size = New System.Drawing.Size(160, 30)
        Me.cmdAddJobFile.TabIndex = 6
        Me.cmdAddJobFile.Tag = ""
        Me.cmdAddJobFile.Text = "&Add Job File"
        Me.ToolTip1.SetToolTip(Me.cmdAddJobFile, "Select and Add Job File.")
        Me.cmdAddJobFile.UseVisualStyleBackColor = True
        '
        'gbServiceAccount
        '
        Me.gbServiceAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbServiceAccount.Controls.Add(Me.ddlServiceAccount)
        Me.gbServiceAccount.Location = New System.Drawing.Point(185, 5)
        Me.gbServiceAccount.Name = "gbServiceAccount"
        Me.gbServiceAccount.Size = New System.Drawing.Size(170, 65)
        Me.gbServiceAccount.TabIndex = 4
        Me.gbServiceAccount.TabStop = False
        Me.gbServiceAccount.Text = "Service Account"
        '
        'ddlServiceAccount
        '
        Me.ddlServiceAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ddlServiceAccount.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable
        Me.ddlServiceAccount.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlServiceAccount.FormattingEnabled = True
        Me.ddlServiceAccount.ItemHeight = 18
        Me.ddlServiceAccount.Items.AddRange(New Object() {"System", "User"})
        Me.ddlServiceAccount.Location = New System.Drawing.Point(6, 25)
        Me.ddlServiceAccount.Name = "ddlServiceAccount"
        Me.ddlServiceAccount.Size = New System.Drawing.Size(154, 24)
        Me.ddlServiceAccount.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.ddlServiceAccount, "Service Will Be Installed With Selected Account Type.")
        '
        'gbServiceSchedule
        '
        Me.gbServiceSchedule.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbServiceSchedule.Controls.Add(Me.ddlRetries)
        Me.gbServiceSchedule.Controls.Add(Me.Label1)
        Me.gbServiceSchedule.Controls.Add(Me.lblFrequencyDisplay)
        Me.gbServiceSchedule.Controls.Add(Me.txtCmdArguments)
        Me.gbServiceSchedule.Controls.Add(Me.lblDailyFrequency)
        Me.gbServiceSchedule.Controls.Add(Me.ddlDailyUnits)
        Me.gbServiceSchedule.Controls.Add(Me.lblCmdArgs)
        Me.gbServiceSchedule.Controls.Add(Me.txtDailyValue)
        Me.gbServiceSchedule.Controls.Add(Me.chbDaily)
        Me.gbServiceSchedule.Controls.Add(Me.lblStartTime)
        Me.gbServiceSchedule.Controls.Add(Me.dtpStartTime)
        Me.gbServiceSchedule.Controls.Add(Me.lblFrequency)
        Me.gbServiceSchedule.Controls.Add(Me.lblStartDate)
        Me.gbServiceSchedule.Controls.Add(Me.dtpStartDate)
        Me.gbServiceSchedule.Controls.Add(Me.ddlFrequency)
        Me.gbServiceSchedule.Location = New System.Drawing.Point(7, 259)
        Me.gbServiceSchedule.Name = "gbServiceSchedule"
        Me.gbServiceSchedule.Size = New System.Drawing.Size(350, 145)
        Me.gbServiceSchedule.TabIndex = 5
        Me.gbServiceSchedule.TabStop = False
        Me.gbServiceSchedule.Text = "Service Schedule"
        '
        'ddlRetries
        '
        Me.ddlRetries.FormattingEnabled = True
        Me.ddlRetries.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9"})
        Me.ddlRetries.Location = New System.Drawing.Point(12, 111)
        Me.ddlRetries.Name = "ddlRetries"
        Me.ddlRetries.Size = New System.Drawing.Size(121, 21)
        Me.ddlRetries.TabIndex = 18
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 95)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 13)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Retries:"
        '
        'lblFrequencyDisplay
        '
        Me.lblFrequencyDisplay.AutoSize = True
        Me.lblFrequencyDisplay.Location = New System.Drawing.Point(64, 16)
        Me.lblFrequencyDisplay.Name = "lblFrequencyDisplay"
        Me.lblFrequencyDisplay.Size = New System.Drawing.Size(0, 13)
        Me.lblFrequencyDisplay.TabIndex = 16
        Me.ToolTip1.SetToolTip(Me.lblFrequencyDisplay, "Selected Job File Will Be Executed According This Schedule.")
        '
        'txtCmdArguments
        '
        Me.txtCmdArguments.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCmdArguments.Location = New System.Drawing.Point(139, 111)
        Me.txtCmdArguments.Name = "txtCmdArguments"
        Me.txtCmdArguments.Size = New System.Drawing.Size(199, 20)
        Me.txtCmdArguments.TabIndex = 15
        Me.ToolTip1.SetToolTip(Me.txtCmdArguments, "Additional Command Line Arguments.")
        '
        'lblDailyFrequency
        '
        Me.lblDailyFrequency.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDailyFrequency.AutoSize = True
        Me.lblDailyFrequency.Location = New System.Drawing.Point(136, 55)
        Me.lblDailyFrequency.Name = "lblDailyFrequency"
        Me.lblDailyFrequency.Size = New System.Drawing.Size(86, 13)
        Me.lblDailyFrequency.TabIndex = 13
        Me.lblDailyFrequency.Text = "Daily Frequency:"
        '
        'ddlDailyUnits
        '
        Me.ddlDailyUnits.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ddlDailyUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlDailyUnits.FormattingEnabled = True
        Me.ddlDailyUnits.Items.AddRange(New Object() {"Minutes", "Hours"})
        Me.ddlDailyUnits.Location = New System.Drawing.Point(226, 71)
        Me.ddlDailyUnits.Name = "ddlDailyUnits"
        Me.ddlDailyUnits.Size = New System.Drawing.Size(112, 21)
        Me.ddlDailyUnits.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.ddlDailyUnits, "Daily Frequency Units.")
        '
        'lblCmdArgs
        '
        Me.lblCmdArgs.AutoSize = True
        Me.lblCmdArgs.Location = New System.Drawing.Point(136, 95)
        Me.lblCmdArgs.Name = "lblCmdArgs"
        Me.lblCmdArgs.Size = New System.Drawing.Size(133, 13)
        Me.lblCmdArgs.TabIndex = 14
        Me.lblCmdArgs.Text = "Command Line Arguments:"
        '
        'txtDailyValue
        '
        Me.txtDailyValue.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDailyValue.Location = New System.Drawing.Point(164, 72)
        Me.txtDailyValue.Name = "txtDailyValue"
        Me.txtDailyValue.Size = New System.Drawing.Size(58, 20)
        Me.txtDailyValue.TabIndex = 11
        Me.txtDailyValue.Text = "1"
        Me.ToolTip1.SetToolTip(Me.txtDailyValue, "Daily Frequency.")
        '
        'chbDaily
        '
        Me.chbDaily.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chbDaily.AutoSize = True
        Me.chbDaily.Location = New System.Drawing.Point(139, 75)
        Me.chbDaily.Name = "chbDaily"
        Me.chbDaily.Size = New System.Drawing.Size(15, 14)
        Me.chbDaily.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.chbDaily, "Daily Service Execution.")
        Me.chbDaily.UseVisualStyleBackColor = True
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(9, 55)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(33, 13)
        Me.lblStartTime.TabIndex = 9
        Me.lblStartTime.Text = "Time:"
        '
        'dtpStartTime
        '
        Me.dtpStartTime.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpStartTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtpStartTime.Location = New System.Drawing.Point(12, 71)
        Me.dtpStartTime.Name = "dtpStartTime"
        Me.dtpStartTime.ShowUpDown = True
        Me.dtpStartTime.Size = New System.Drawing.Size(121, 20)
        Me.dtpStartTime.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.dtpStartTime, "Service Will Start On This Time.")
        '
        'lblFrequency
        '
        Me.lblFrequency.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFrequency.AutoSize = True
        Me.lblFrequency.Location = New System.Drawing.Point(223, 16)
        Me.lblFrequency.Name = "lblFrequency"
        Me.lblFrequency.Size = New System.Drawing.Size(60, 13)
        Me.lblFrequency.TabIndex = 6
        Me.lblFrequency.Text = "Frequency:"
        '
        'lblStartDate
        '
        Me.lblStartDate.AutoSize = True
        Me.lblStartDate.Location = New System.Drawing.Point(9, 16)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(58, 13)
        Me.lblStartDate.TabIndex = 5
        Me.lblStartDate.Text = "Start Date:"
        '
        'dtpStartDate
        '
        Me.dtpStartDate.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtpStartDate.Location = New System.Drawing.Point(12, 32)
        Me.dtpStartDate.Name = "dtpStartDate"
        Me.dtpStartDate.Size = New System.Drawing.Size(208, 20)
        Me.dtpStartDate.TabIndex = 4
        Me.ToolTip1.SetToolTip(Me.dtpStartDate, "Service Will Start On This Date.")
        '
        'ddlFrequency
        '
        Me.ddlFrequency.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ddlFrequency.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ddlFrequency.FormattingEnabled = True
        Me.ddlFrequency.Items.AddRange(New Object() {"Daily", "Mon - Fri", "Weekly", "Monthly"})
        Me.ddlFrequency.Location = New System.Drawing.Point(226, 32)
        Me.ddlFrequency.Name = "ddlFrequency"
        Me.ddlFrequency.Size = New System.Drawing.Size(112, 21)
        Me.ddlFrequency.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.ddlFrequency, "Service Execution Interval.")
        '
        'gbServiceControl
        '
        Me.gbServiceControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbServiceControl.Controls.Add(Me.cmdServiceStop)
        Me.gbServiceControl.Controls.Add(Me.cmdServiceStart)
        Me.gbServiceControl.Controls.Add(Me.cmdServiceInstall)
        Me.gbServiceControl.Controls.Add(Me.cmdServiceUninstall)
        Me.gbServiceControl.Location = New System.Drawing.Point(7, 5)
        Me.gbServiceControl.Name = "gbServiceControl"
        Me.gbServiceControl.Size = New System.Drawing.Size(170, 65)
        Me.gbServiceControl.TabIndex = 10
        Me.gbServiceControl.TabStop = False
        Me.gbServiceControl.Text = "Service Control"
        '
        'cmdServiceStop
        '
        Me.cmdServiceStop.Image = My.Resources.control_stop_blue
        Me.cmdServiceStop.Location = New System.Drawing.Point(48, 22)
        Me.cmdServiceStop.Name = "cmdServiceStop"
        Me.cmdServiceStop.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceStop.TabIndex = 11
        Me.ToolTip1.SetToolTip(Me.cmdServiceStop, "Stop Service.")
        Me.cmdServiceStop.UseVisualStyleBackColor = True
        '
        'cmdServiceStart
        '
        Me.cmdServiceStart.Image = My.Resources.control_play_blue
        Me.cmdServiceStart.Location = New System.Drawing.Point(12, 22)
        Me.cmdServiceStart.Name = "cmdServiceStart"
        Me.cmdServiceStart.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceStart.TabIndex = 10
        Me.ToolTip1.SetToolTip(Me.cmdServiceStart, "Start Service.")
        Me.cmdServiceStart.UseVisualStyleBackColor = True
        '
        'cmdServiceInstall
        '
        Me.cmdServiceInstall.Image = My.Resources.drive_add
        Me.cmdServiceInstall.Location = New System.Drawing.Point(96, 22)
        Me.cmdServiceInstall.Name = "cmdServiceInstall"
        Me.cmdServiceInstall.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceInstall.TabIndex = 7
        Me.ToolTip1.SetToolTip(Me.cmdServiceInstall, "Install Service.")
        Me.cmdServiceInstall.UseVisualStyleBackColor = True
        '
        'cmdServiceUninstall
        '
        Me.cmdServiceUninstall.Image = My.Resources.drive_delete
        Me.cmdServiceUninstall.Location = New System.Drawing.Point(132, 22)
        Me.cmdServiceUninstall.Name = "cmdServiceUninstall"
        Me.cmdServiceUninstall.Size = New System.Drawing.Size(30, 30)
        Me.cmdServiceUninstall.TabIndex = 8
        Me.ToolTip1.SetToolTip(Me.cmdServiceUninstall, "Uninstall Service.")
        Me.cmdServiceUninstall.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.Tag = ""
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.ToolTipTitle = "Information:"
        '
        'cmdSaveChanges
        '
        Me.cmdSaveChanges.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSaveChanges.Image = My.Resources.accept
        Me.cmdSaveChanges.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdSaveChanges.Location = New System.Drawing.Point(12, 15)
        Me.cmdSaveChanges.Name = "cmdSaveChanges"
        Me.cmdSaveChanges.Size = New System.Drawing.Size(326, 30)
        Me.cmdSaveChanges.TabIndex = 12
        Me.cmdSaveChanges.Text = "&Save Changes"
        Me.ToolTip1.SetToolTip(Me.cmdSaveChanges, "Save Changes To The Job File. Service Also Will Be Restarted If Currently Running" & _
                ".")
        Me.cmdSaveChanges.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StatusStripService, Me.StatusStripTools})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 473)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.StatusStrip1.Size = New System.Drawing.Size(364, 24)
        Me.StatusStrip1.TabIndex = 12
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'StatusStripService
        '
        Me.StatusStripService.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.StatusStripService.Name = "StatusStripService"
        Me.StatusStripService.Size = New System.Drawing.Size(160, 19)
        Me.StatusStripService.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.StatusStripService.ToolTipText = "Current Service Status."
        '
        'StatusStripTools
        '
        Me.StatusStripTools.AutoSize = False
        Me.StatusStripTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolsEmail})
        Me.StatusStripTools.Image = My.Resources.hammer_screwdriver
        Me.StatusStripTools.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.StatusStripTools.Name = "StatusStripTools"
        Me.StatusStripTools.Size = New System.Drawing.Size(80, 22)
        Me.StatusStripTools.Text = "Tools"
        Me.StatusStripTools.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolsEmail
        '
        Me.ToolsEmail.Image = My.Resources.email
        Me.ToolsEmail.Name = "ToolsEmail"
        Me.ToolsEmail.Size = New System.Drawing.Size(103, 22)
        Me.ToolsEmail.Text = "&Email"
        '
        'tmrServiceHeartbeat
        '
        Me.tmrServiceHeartbeat.Interval = 2000
        '
        'gbSaveChanges
        '
        Me.gbSaveChanges.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbSaveChanges.Controls.Add(Me.cmdSaveChanges)
        Me.gbSaveChanges.Location = New System.Drawing.Point(7, 408)
        Me.gbSaveChanges.Name = "gbSaveChanges"
        Me.gbSaveChanges.Size = New System.Drawing.Size(350, 55)
        Me.gbSaveChanges.TabIndex = 11
        Me.gbSaveChanges.TabStop = False
        '
        'ImageList1
        '
        Me.ImageList1.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.ImageList1.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(364, 497)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.gbSaveChanges)
        Me.Controls.Add(Me.gbServiceSchedule)
        Me.Controls.Add(Me.gbServiceAccount)
        Me.Controls.Add(Me.gbConfigFile)
        Me.Controls.Add(Me.gbServiceControl)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(380, 535)
        Me.Name = "FormMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Service Control and Options"
        Me.gbConfigFile.ResumeLayout(False)
        Me.gbServiceAccount.ResumeLayout(False)
        Me.gbServiceSchedule.ResumeLayout(False)
        Me.gbServiceSchedule.PerformLayout()
        Me.gbServiceControl.ResumeLayout(False)
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.gbSaveChanges.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents gbConfigFile As System.Windows.Forms.GroupBox
    Friend WithEvents gbServiceAccount As System.Windows.Forms.GroupBox
    Friend WithEvents gbServiceSchedule As System.Windows.Forms.GroupBox
    Friend WithEvents ddlFrequency As System.Windows.Forms.ComboBox
    Friend WithEvents cmdAddJobFile As System.Windows.Forms.Button
    Friend WithEvents cmdServiceInstall As System.Windows.Forms.Button
    Friend WithEvents cmdServiceUninstall As System.Windows.Forms.Button
    Friend WithEvents gbServiceControl As System.Windows.Forms.GroupBox
    Friend WithEvents cmdServiceStart As System.Windows.Forms.Button
    Friend WithEvents cmdServiceStop As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmdRemoveJobFile As System.Windows.Forms.Button
    Friend WithEvents dtpStartDate As System.Windows.Forms.DateTimePicker
    Friend WithEvents lblStartDate As System.Windows.Forms.Label
    Friend WithEvents lblFrequency As System.Windows.Forms.Label
    Friend WithEvents dtpStartTime As System.Windows.Forms.DateTimePicker
    Friend WithEvents chbDaily As System.Windows.Forms.CheckBox
    Friend WithEvents lblStartTime As System.Windows.Forms.Label
    Friend WithEvents ddlDailyUnits As System.Windows.Forms.ComboBox
    Friend WithEvents txtDailyValue As System.Windows.Forms.TextBox
    Friend WithEvents lblDailyFrequency As System.Windows.Forms.Label
    Friend WithEvents tmrServiceHeartbeat As System.Windows.Forms.Timer
    Friend WithEvents txtCmdArguments As System.Windows.Forms.TextBox
    Friend WithEvents lblCmdArgs As System.Windows.Forms.Label
    Friend WithEvents lblFrequencyDisplay As System.Windows.Forms.Label
    Friend WithEvents gbSaveChanges As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSaveChanges As System.Windows.Forms.Button
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusStripService As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ddlServiceAccount As System.Windows.Forms.ComboBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ddlRetries As System.Windows.Forms.ComboBox
    Friend WithEvents ListViewJobFiles As System.Windows.Forms.ListView
    Friend WithEvents ColumnJobStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnJobFilePath As System.Windows.Forms.ColumnHeader
    Friend WithEvents StatusStripTools As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolsEmail As System.Windows.Forms.ToolStripMenuItem

End Class
