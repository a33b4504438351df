Imports System.Net.Mail

''' <summary>
''' An email alert sent with the settings the config app's email form writes under the service's
''' Email key: Server, Port, UseSSL, UserName, Password (base64 of UTF-8), From, To and Subject.
''' </summary>
Public Class ServiceEmail
    Implements IDisposable

    ''' <summary>
    ''' Text of the alert; the caller sets it before Send, as JobAlert does with its log message.
    ''' </summary>
    Public Body As String = ""

    Private MyServer As String = ""
    ''' <summary>
    ''' Kept as the port when the Email key is missing or has no Port value.
    ''' </summary>
    Private MyPort As String = "25"
    Private MyUseSSL As String = ""
    Private MyUserName As String = ""
    Private MyPassword As String = ""
    Private MyFrom As String = ""
    Private MyTo As String = ""
    Private MySubject As String = ""
    Private MySmtp As SmtpClient

    Public Sub New()
        ' When the key is missing, every setting keeps its initial value and Send then fails
        ' inside its Try, so the failure is logged.
        Dim EmailKey As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & strOEM & "Service\Email")
        If EmailKey Is Nothing Then Exit Sub
        MyServer = CStr(EmailKey.GetValue("Server", ""))
        MyPort = CStr(EmailKey.GetValue("Port", "25"))
        MyUseSSL = CStr(EmailKey.GetValue("UseSSL", ""))
        MyUserName = CStr(EmailKey.GetValue("UserName", ""))
        MyPassword = CStr(EmailKey.GetValue("Password", ""))
        MyFrom = CStr(EmailKey.GetValue("From", ""))
        MyTo = CStr(EmailKey.GetValue("To", ""))
        MySubject = CStr(EmailKey.GetValue("Subject", ""))
        EmailKey.Close()
    End Sub

    ''' <summary>
    ''' Sends Body by SMTP. A failure is written to the Application log, never thrown.
    ''' </summary>
    Public Sub Send()
        Try
            Using SendMail As New MailMessage
                SendMail.From = New MailAddress(MyFrom)
                SendMail.To.Add(MyTo)
                SendMail.Subject = MySubject
                SendMail.Body = Body
                ' CInt throws on a Port that is not a number; the Catch below logs it like any
                ' send failure.
                MySmtp = New SmtpClient(MyServer, CInt(MyPort))
                ' SSL is on only for the exact text "True".
                MySmtp.EnableSsl = (MyUseSSL = "True")
                ' A Password that is not valid base64 makes FromBase64String throw a
                ' FormatException, which is logged.
                Dim Password As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(MyPassword))
                ' Credentials are set when either a user name or a password is given; otherwise
                ' the client sends without them.
                If MyUserName.Length > 0 Or Password.Length > 0 Then
                    MySmtp.Credentials = New System.Net.NetworkCredential(MyUserName, Password)
                End If
                MySmtp.Send(SendMail)
            End Using
        Catch ex As Exception
            Dim MyLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog("Application")
            MyLog.Source = "SimpleIndex Service"
            MyLog.WriteEntry("Failed Sending Email: " & ex.Message, EventLogEntryType.Error)
            MyLog.Close()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' MySmtp stays Nothing until Send has built a client, so Dispose before Send does nothing.
        If MySmtp IsNot Nothing Then MySmtp.Dispose()
    End Sub

End Class
