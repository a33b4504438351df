<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormEmail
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormEmail))
        Me.GroupBoxSMTP = New System.Windows.Forms.GroupBox()
        Me.TextPort = New System.Windows.Forms.TextBox()
        Me.CheckBoxSSL = New System.Windows.Forms.CheckBox()
        Me.LabelPort = New System.Windows.Forms.Label()
        Me.TextPassword = New System.Windows.Forms.TextBox()
        Me.TextServer = New System.Windows.Forms.TextBox()
        Me.TextUserName = New System.Windows.Forms.TextBox()
        Me.LabelServer = New System.Windows.Forms.Label()
        Me.LabelPassword = New System.Windows.Forms.Label()
        Me.LabelUserName = New System.Windows.Forms.Label()
        Me.GroupBoxEmail = New System.Windows.Forms.GroupBox()
        Me.LabelSubject = New System.Windows.Forms.Label()
        Me.LabelFrom = New System.Windows.Forms.Label()
        Me.LabelTo = New System.Windows.Forms.Label()
        Me.TextSubject = New System.Windows.Forms.TextBox()
        Me.TextFrom = New System.Windows.Forms.TextBox()
        Me.TextTo = New System.Windows.Forms.TextBox()
        Me.ToolTipEmail = New System.Windows.Forms.ToolTip(Me.components)
        Me.CheckBoxEnable = New System.Windows.Forms.CheckBox()
        Me.cmdRemoveEmail = New System.Windows.Forms.Button()
        Me.LabelMailEnable = New System.Windows.Forms.Label()
        Me.cmdAdd = New System.Windows.Forms.Button()
        Me.GroupBoxSMTP.SuspendLayout()
        Me.GroupBoxEmail.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBoxSMTP
        '
        Me.GroupBoxSMTP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxSMTP.Controls.Add(Me.TextPort)
        Me.GroupBoxSMTP.Controls.Add(Me.CheckBoxSSL)
        Me.GroupBoxSMTP.Controls.Add(Me.LabelPort)
        Me.GroupBoxSMTP.Controls.Add(Me.TextPassword)
        Me.GroupBoxSMTP.Controls.Add(Me.TextServer)
        Me.GroupBoxSMTP.Controls.Add(Me.TextUserName)
        Me.GroupBoxSMTP.Controls.Add(Me.LabelServer)
        Me.GroupBoxSMTP.Controls.Add(Me.LabelPassword)
        Me.GroupBoxSMTP.Controls.Add(Me.LabelUserName)
        Me.GroupBoxSMTP.Location = New System.Drawing.Point(12, 12)
        Me.GroupBoxSMTP.Name = "GroupBoxSMTP"
        Me.GroupBoxSMTP.Size = New System.Drawing.Size(310, 132)
        Me.GroupBoxSMTP.TabIndex = 0
        Me.GroupBoxSMTP.TabStop = False
        Me.GroupBoxSMTP.Text = "SMTP"
        '
        'TextPort
        '
        Me.TextPort.Location = New System.Drawing.Point(81, 45)
        Me.TextPort.Name = "TextPort"
        Me.TextPort.Size = New System.Drawing.Size(50, 20)
        Me.TextPort.TabIndex = 7
        Me.TextPort.Text = "25"
        '
        'CheckBoxSSL
        '
        Me.CheckBoxSSL.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CheckBoxSSL.AutoSize = True
        Me.CheckBoxSSL.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBoxSSL.Location = New System.Drawing.Point(233, 46)
        Me.CheckBoxSSL.Name = "CheckBoxSSL"
        Me.CheckBoxSSL.Size = New System.Drawing.Size(68, 17)
        Me.CheckBoxSSL.TabIndex = 6
        Me.CheckBoxSSL.Text = "Use SSL"
        Me.CheckBoxSSL.UseVisualStyleBackColor = True
        '
        'LabelPort
        '
        Me.LabelPort.AutoSize = True
        Me.LabelPort.Location = New System.Drawing.Point(46, 47)
        Me.LabelPort.Name = "LabelPort"
        Me.LabelPort.Size = New System.Drawing.Size(29, 13)
        Me.LabelPort.TabIndex = 5
        Me.LabelPort.Text = "Port:"
        '
        'TextPassword
        '
        Me.TextPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextPassword.Location = New System.Drawing.Point(81, 97)
        Me.TextPassword.Name = "TextPassword"
        Me.TextPassword.Size = New System.Drawing.Size(220, 20)
        Me.TextPassword.TabIndex = 3
        Me.TextPassword.UseSystemPasswordChar = True
        '
        'TextServer
        '
        Me.TextServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextServer.Location = New System.Drawing.Point(81, 19)
        Me.TextServer.Name = "TextServer"
        Me.TextServer.Size = New System.Drawing.Size(220, 20)
        Me.TextServer.TabIndex = 1
        '
        'TextUserName
        '
        Me.TextUserName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextUserName.Location = New System.Drawing.Point(81, 71)
        Me.TextUserName.Name = "TextUserName"
        Me.TextUserName.Size = New System.Drawing.Size(220, 20)
        Me.TextUserName.TabIndex = 2
        '
        'LabelServer
        '
        Me.LabelServer.AutoSize = True
        Me.LabelServer.Location = New System.Drawing.Point(34, 22)
        Me.LabelServer.Name = "LabelServer"
        Me.LabelServer.Size = New System.Drawing.Size(41, 13)
        Me.LabelServer.TabIndex = 0
        Me.LabelServer.Text = "Server:"
        '
        'LabelPassword
        '
        Me.LabelPassword.AutoSize = True
        Me.LabelPassword.Location = New System.Drawing.Point(19, 100)
        Me.LabelPassword.Name = "LabelPassword"
        Me.LabelPassword.Size = New System.Drawing.Size(56, 13)
        Me.LabelPassword.TabIndex = 1
        Me.LabelPassword.Text = "Password:"
        '
        'LabelUserName
        '
        Me.LabelUserName.AutoSize = True
        Me.LabelUserName.Location = New System.Drawing.Point(12, 74)
        Me.LabelUserName.Name = "LabelUserName"
        Me.LabelUserName.Size = New System.Drawing.Size(63, 13)
        Me.LabelUserName.TabIndex = 0
        Me.LabelUserName.Text = "User Name:"
        '
        'GroupBoxEmail
        '
        Me.GroupBoxEmail.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBoxEmail.Controls.Add(Me.LabelSubject)
        Me.GroupBoxEmail.Controls.Add(Me.LabelFrom)
        Me.GroupBoxEmail.Controls.Add(Me.LabelTo)
        Me.GroupBoxEmail.Controls.Add(Me.TextSubject)
        Me.GroupBoxEmail.Controls.Add(Me.TextFrom)
        Me.GroupBoxEmail.Controls.Add(Me.TextTo)
        Me.GroupBoxEmail.Location = New System.Drawing.Point(12, 150)
        Me.GroupBoxEmail.Name = "GroupBoxEmail"
        Me.GroupBoxEmail.Size = New System.Drawing.Size(310, 104)
        Me.GroupBoxEmail.TabIndex = 1
        Me.GroupBoxEmail.TabStop = False
        Me.GroupBoxEmail.Text = "Email"
        '
        'LabelSubject
        '
        Me.LabelSubject.AutoSize = True
        Me.LabelSubject.Location = New System.Drawing.Point(29, 76)
        Me.LabelSubject.Name = "LabelSubject"
        Me.LabelSubject.Size = New System.Drawing.Size(46, 13)
        Me.LabelSubject.TabIndex = 7
        Me.LabelSubject.Text = "Subject:"
        '
        'LabelFrom
        '
        Me.LabelFrom.AutoSize = True
        Me.LabelFrom.Location = New System.Drawing.Point(42, 50)
        Me.LabelFrom.Name = "LabelFrom"
        Me.LabelFrom.Size = New System.Drawing.Size(33, 13)
        Me.LabelFrom.TabIndex = 5
        Me.LabelFrom.Text = "From:"
        '
        'LabelTo
        '
        Me.LabelTo.AutoSize = True
        Me.LabelTo.Location = New System.Drawing.Point(52, 23)
        Me.LabelTo.Name = "LabelTo"
        Me.LabelTo.Size = New System.Drawing.Size(23, 13)
        Me.LabelTo.TabIndex = 4
        Me.LabelTo.Text = "To:"
        '
        'TextSubject
        '
        Me.TextSubject.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextSubject.Location = New System.Drawing.Point(81, 73)
        Me.TextSubject.Name = "TextSubject"
        Me.TextSubject.Size = New System.Drawing.Size(220, 20)
        Me.TextSubject.TabIndex = 3
        '
        'TextFrom
        '
        Me.TextFrom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextFrom.Location = New System.Drawing.Point(81, 47)
        Me.TextFrom.Name = "TextFrom"
        Me.TextFrom.Size = New System.Drawing.Size(220, 20)
        Me.TextFrom.TabIndex = 1
        '
        'TextTo
        '
        Me.TextTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TextTo.Location = New System.Drawing.Point(81, 20)
        Me.TextTo.Name = "TextTo"
        Me.TextTo.Size = New System.Drawing.Size(220, 20)
        Me.TextTo.TabIndex = 0
        '
        'CheckBoxEnable
        '
        Me.CheckBoxEnable.AutoSize = True
        Me.CheckBoxEnable.Location = New System.Drawing.Point(50, 268)
        Me.CheckBoxEnable.Name = "CheckBoxEnable"
        Me.CheckBoxEnable.Size = New System.Drawing.Size(65, 17)
        Me.CheckBoxEnable.TabIndex = 3
        Me.CheckBoxEnable.Text = "Enabled"
        Me.CheckBoxEnable.UseVisualStyleBackColor = True
        '
        'cmdRemoveEmail
        '
        Me.cmdRemoveEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveEmail.Image = Global.SimpleIndexServiceConfig.My.Resources.Resources.delete
        Me.cmdRemoveEmail.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdRemoveEmail.Location = New System.Drawing.Point(125, 260)
        Me.cmdRemoveEmail.Name = "cmdRemoveEmail"
        Me.cmdRemoveEmail.Size = New System.Drawing.Size(95, 30)
        Me.cmdRemoveEmail.TabIndex = 5
        Me.cmdRemoveEmail.Text = "&Remove"
        Me.cmdRemoveEmail.UseVisualStyleBackColor = True
        '
        'LabelMailEnable
        '
        Me.LabelMailEnable.Image = Global.SimpleIndexServiceConfig.My.Resources.Resources.email_go
        Me.LabelMailEnable.Location = New System.Drawing.Point(12, 264)
        Me.LabelMailEnable.Name = "LabelMailEnable"
        Me.LabelMailEnable.Size = New System.Drawing.Size(32, 32)
        Me.LabelMailEnable.TabIndex = 4
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.Image = Global.SimpleIndexServiceConfig.My.Resources.Resources.add
        Me.cmdAdd.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdAdd.Location = New System.Drawing.Point(226, 260)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(95, 30)
        Me.cmdAdd.TabIndex = 2
        Me.cmdAdd.Text = "&Add"
        Me.cmdAdd.UseVisualStyleBackColor = True
        '
        'FormEmail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(334, 302)
        Me.Controls.Add(Me.cmdRemoveEmail)
        Me.Controls.Add(Me.LabelMailEnable)
        Me.Controls.Add(Me.CheckBoxEnable)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.GroupBoxEmail)
        Me.Controls.Add(Me.GroupBoxSMTP)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(350, 340)
        Me.Name = "FormEmail"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Service Email"
        Me.GroupBoxSMTP.ResumeLayout(False)
        Me.GroupBoxSMTP.PerformLayout()
        Me.GroupBoxEmail.ResumeLayout(False)
        Me.GroupBoxEmail.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBoxSMTP As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxEmail As System.Windows.Forms.GroupBox
    Friend WithEvents LabelServer As System.Windows.Forms.Label
    Friend WithEvents TextPassword As System.Windows.Forms.TextBox
    Friend WithEvents TextUserName As System.Windows.Forms.TextBox
    Friend WithEvents LabelPassword As System.Windows.Forms.Label
    Friend WithEvents LabelUserName As System.Windows.Forms.Label
    Friend WithEvents TextServer As System.Windows.Forms.TextBox
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents TextPort As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxSSL As System.Windows.Forms.CheckBox
    Friend WithEvents LabelPort As System.Windows.Forms.Label
    Friend WithEvents TextSubject As System.Windows.Forms.TextBox
    Friend WithEvents TextFrom As System.Windows.Forms.TextBox
    Friend WithEvents TextTo As System.Windows.Forms.TextBox
    Friend WithEvents ToolTipEmail As System.Windows.Forms.ToolTip
    Friend WithEvents LabelSubject As System.Windows.Forms.Label
    Friend WithEvents LabelFrom As System.Windows.Forms.Label
    Friend WithEvents LabelTo As System.Windows.Forms.Label
    Friend WithEvents CheckBoxEnable As System.Windows.Forms.CheckBox
    Friend WithEvents LabelMailEnable As System.Windows.Forms.Label
    Friend WithEvents cmdRemoveEmail As System.Windows.Forms.Button
End Class
