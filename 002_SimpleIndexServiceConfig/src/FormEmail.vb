Imports Microsoft.Win32
Imports System.Net.Mail

''' <summary>
''' Windows form that edits the SMTP settings stored under the service's Email registry key. A test
''' message must be sent and confirmed before the settings are saved. Registry values are plain
''' strings, with booleans kept as "True" or "False".
''' </summary>
Public Class FormEmail
    ''' <summary>
    ''' Handle opened at load with write access. It is Nothing when the Email key does not exist
    ''' yet, and it is closed when the form closes.
    ''' </summary>
    Friend RegKey As RegistryKey
    ''' <summary>
    ''' The Reg fields hold the values most recently written by EmailKeyUpdate. Nothing else in this
    ''' class assigns them.
    ''' </summary>
    Friend RegServer As String = String.Empty
    Friend RegPort As String = String.Empty
    Friend RegUseSSL As String = String.Empty

    Friend RegUserName As String = String.Empty
    Friend RegPassword As String = String.Empty

    Friend RegFrom As String = String.Empty
    Friend RegTo As String = String.Empty
    Friend RegSubject As String = String.Empty
    Friend RegEnabled As String = String.Empty

    ''' <summary>
    ''' Settings are saved only if the test send succeeds and the user answers OK. If
    ''' CheckEmailSettings returns False, the stored settings and control states stay as they were.
    ''' </summary>
    Private Sub cmdTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        If CheckEmailSettings() Then
            If EmailKeyUpdate() Then
                ' After a successful save, the controls that depend on an existing key become
                ' usable.
                CheckBoxEnable.Enabled = True
                CheckBoxEnable.Checked = True
                LabelMailEnable.Enabled = True
                cmdRemoveEmail.Enabled = True
            Else
                MessageBox.Show("Error Installing Service Email", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
        End If
    End Sub

    Private Sub FormEmail_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' OpenSubKey returns Nothing when the key is missing, which the branch below handles.
            ' An exception here, such as lacking write rights, shows an error and skips the icon
            ' and control setup.
            RegKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", True)
        Catch ex As Exception
            MessageBox.Show("Error Reading Email Settings", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try
        Try
            ' A missing or unreadable icon file is ignored, so the form keeps its default icon.
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\Logo.ico") Then
                Me.Icon = New Icon(My.Application.Info.DirectoryPath & "\Logo.ico")
            End If
        Catch ex As Exception

        End Try

        ' No stored settings yet, so there is nothing to enable, disable or remove until a
        ' successful save.
        If RegKey Is Nothing Then
            LabelMailEnable.Enabled = False
            CheckBoxEnable.Enabled = False
            cmdRemoveEmail.Enabled = False
            Exit Sub
        Else
            If EmailKeyRead() Then
                cmdRemoveEmail.Enabled = True
            Else
                MessageBox.Show("Error Reading Email Settings", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    Private Sub FormEmail_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Releases the registry handle, including after a delete closes the form.
        If RegKey IsNot Nothing Then
            RegKey.Close()
            RegKey = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Sends a real message with the values currently on screen. It returns True only when the send
    ''' succeeds and the user then clicks OK. Any failure, including a non-numeric port rejected by
    ''' CInt, shows the exception message and returns False.
    ''' </summary>
    Private Function CheckEmailSettings() As Boolean
        Me.Cursor = Cursors.WaitCursor
        Try
            Using SendMail As New MailMessage
                SendMail.From = New MailAddress(TextFrom.Text.Trim)
                SendMail.To.Add(TextTo.Text.Trim)
                SendMail.Subject = TextSubject.Text.Trim
                SendMail.Body = TextSubject.Text.Trim
                Using smtp As New SmtpClient(TextServer.Text, CInt(TextPort.Text.Trim))
                    smtp.EnableSsl = CheckBoxSSL.Checked
                    ' Credentials are attached only if either field is non-blank. With both blank,
                    ' the client uses its default credentials setting.
                    If TextUserName.Text.Trim.Length > 0 Or TextPassword.Text.Trim.Length > 0 Then
                        smtp.Credentials = New System.Net.NetworkCredential(TextUserName.Text, TextPassword.Text)
                    End If
                    smtp.Send(SendMail)
                End Using
            End Using
            ' The wait cursor is reset on both the success and failure paths, before any message
            ' box appears.
            Me.Cursor = Cursors.Default
            If MessageBox.Show("Test Message Has Been Sent Successfully To: " & TextTo.Text.Trim & vbNewLine & "Please Click " & Chr(34) & "OK" & Chr(34) & " To Enable Service Email Or " & Chr(34) & "Cancel" & Chr(34) & " To Discard Any Changes.", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Cancel Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MessageBox.Show(ex.Message(), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Base64 text of the password's UTF-8 bytes. For example, "ab" gives bytes 0x61
    ''' 0x62, which become "YWI=". An empty password gives an empty string.
    ''' </summary>
    Private Function base64Encode(ByVal Password As String) As String
        Try

            Dim encData_byte As Byte() = New Byte((Password.Length - 1)) {}
            encData_byte = System.Text.Encoding.UTF8.GetBytes(Password)
            Dim encodedData As [String] = Convert.ToBase64String(encData_byte)
            Return encodedData
        Catch ex As Exception
            Throw New Exception("Error in base64Encode" & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverses base64Encode. Invalid Base64 throws here, and the caller EmailKeyRead turns that
    ''' into a False result. An empty input yields an empty byte array, zero chars and an empty
    ''' string.
    ''' </summary>
    Private Function base64Decode(ByVal Password As String) As String
        Dim base64Decoded As String
        Dim data() As Byte
        Dim utf8 As New System.Text.UTF8Encoding
        Dim unicode As System.Text.Decoder = utf8.GetDecoder()
        data = Convert.FromBase64String(Password)
        ' The char count is computed first so the array matches the decoded length exactly.
        Dim charCount As Integer = unicode.GetCharCount(data, 0, data.Length)
        Dim chars(charCount - 1) As Char
        unicode.GetChars(data, 0, data.Length, chars, 0)
        base64Decoded = New [String](chars)
        Return base64Decoded
    End Function

    ''' <summary>
    ''' Copies the trimmed form values into the Reg fields and writes each one as a string value.
    ''' The subject is the only value stored untrimmed. Any registry failure returns False, and
    ''' values already written stay written.
    ''' </summary>
    Private Function EmailKeyUpdate() As Boolean
        RegServer = TextServer.Text.Trim
        RegPort = TextPort.Text.Trim
        ' Boolean.ToString gives "True" or "False", which matches the comparison in EmailKeyRead.
        RegUseSSL = CheckBoxSSL.Checked.ToString

        RegUserName = TextUserName.Text.Trim
        ' The password is stored in Base64 form, so EmailKeyRead must decode it.
        RegPassword = base64Encode(TextPassword.Text.Trim)

        RegFrom = TextFrom.Text.Trim
        RegTo = TextTo.Text.Trim
        RegSubject = TextSubject.Text
        RegEnabled = "True"
        Try
            ' CreateSubKey creates the key if it is absent. The returned handle is closed at once
            ' because only the key's existence matters before the writes by full path.
            My.Computer.Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email").Close()
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "Server", RegServer)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "Port", RegPort)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "UseSSL", RegUseSSL)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "UserName", RegUserName)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "Password", RegPassword)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "From", RegFrom)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "To", RegTo)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "Subject", RegSubject)
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "Enabled", RegEnabled)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the form from the open key. A missing value makes GetValue return Nothing, and
    ''' ToString then throws, so the method returns False. Fields read before that point remain
    ''' filled.
    ''' </summary>
    Private Function EmailKeyRead() As Boolean
        Try
            ' The checkboxes are only ever set to True here, never cleared, so their designer
            ' defaults apply otherwise.
            If RegKey.GetValue("Enabled").ToString = "True" Then
                CheckBoxEnable.Checked = True
            End If
            TextFrom.Text = RegKey.GetValue("From").ToString
            TextPassword.Text = base64Decode(RegKey.GetValue("Password").ToString)
            TextPort.Text = RegKey.GetValue("Port").ToString
            TextServer.Text = RegKey.GetValue("Server").ToString
            TextSubject.Text = RegKey.GetValue("Subject").ToString
            TextTo.Text = RegKey.GetValue("To").ToString
            TextUserName.Text = RegKey.GetValue("UserName").ToString
            If RegKey.GetValue("UseSSL").ToString = "True" Then
                CheckBoxSSL.Checked = True
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Changes only the Enabled value, leaving the other settings untouched.
    ''' </summary>
    Private Function EmailKeyEnable() As Boolean
        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "Enabled", "True")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function EmailKeyDisable() As Boolean
        Try
            My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", "Enabled", "False")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function EmailKeyDelete() As Boolean
        Try
            ' Passing False means an already absent key is not treated as an error.
            My.Computer.Registry.LocalMachine.DeleteSubKey("SYSTEM\CurrentControlSet\Services\SimpleIndexService\Email", False)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This runs on Click, after Checked has already toggled, so the new state chooses which value
    ''' to write. On failure, the box is flipped back so it still matches the registry.
    ''' </summary>
    Private Sub CheckBoxEnable_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxEnable.Click
        If CheckBoxEnable.Checked Then
            If EmailKeyEnable() = False Then
                MessageBox.Show("Error Enabling Service Email", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                CheckBoxEnable.Checked = False
            End If
        Else
            If EmailKeyDisable() = False Then
                MessageBox.Show("Error Disabling Service Email", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                CheckBoxEnable.Checked = True
            End If
        End If
    End Sub
    Private Sub cmdDeleteEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRemoveEmail.Click
        If MessageBox.Show("Are You Sure To Delete Service Email?", Me.Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.OK Then
            ' After a successful delete, the form closes and the FormClosed handler releases
            ' RegKey.
            If EmailKeyDelete() Then
                Me.Close()
            Else
                MessageBox.Show("Error Deleting Service Email", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub


End Class
