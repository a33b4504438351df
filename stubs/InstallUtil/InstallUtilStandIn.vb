' Stands in for the .NET Framework's installutil.exe (%SystemRoot%\Microsoft.NET\Framework\v2.0.50727) together
' with the part of the Windows service control manager that it drives, which Mono does not have.
' "installutil [/LogFile=] <service.exe>" creates each service that the assembly's installer classes
' (RunInstaller(True)) describe: it writes HKLM\SYSTEM\CurrentControlSet\Services\<ServiceName> with ImagePath,
' DisplayName and ObjectName (the account). "installutil /u ... <service.exe>" deletes that key tree.
' Other options (/LogFile=, /LogToConsole=, /ShowCallStack) are accepted and ignored; no log file is kept.
Imports System.Configuration.Install
Imports System.IO
Imports System.ServiceProcess
Imports Microsoft.Win32

Module InstallUtilStandIn

    Private Const strServicesKey As String = "SYSTEM\CurrentControlSet\Services\"

    Function Main(ByVal args() As String) As Integer
        Dim blnUninstall As Boolean = False
        Dim strAssemblyPath As String = Nothing

        For Each strArg As String In args
            If strArg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) OrElse strArg.EndsWith(".dll", StringComparison.OrdinalIgnoreCase) Then
                strAssemblyPath = strArg.Replace("\"c, Path.DirectorySeparatorChar)
            ElseIf strArg.Equals("/u", StringComparison.OrdinalIgnoreCase) OrElse strArg.Equals("-u", StringComparison.OrdinalIgnoreCase) OrElse strArg.Equals("/uninstall", StringComparison.OrdinalIgnoreCase) Then
                blnUninstall = True
            End If
        Next
        If strAssemblyPath Is Nothing Then
            Console.Error.WriteLine("Usage: installutil [/u] [/LogFile=] <assembly>")
            Return 1
        End If

        Try
            ' The service's installer reads ServiceAccount, which the caller writes just before it
            ' starts this program; Mono's registry shows a write to other processes only about 3 s
            ' later, so an install waits for it (at most 10 s).
            If blnUninstall = False Then WaitForServiceAccount(Path.GetFileNameWithoutExtension(strAssemblyPath))

            Dim intServices As Integer = 0
            For Each InstallerType As Type In Reflection.Assembly.LoadFrom(strAssemblyPath).GetTypes()
                Dim RunInstaller As ComponentModel.RunInstallerAttribute = CType(Attribute.GetCustomAttribute(InstallerType, GetType(ComponentModel.RunInstallerAttribute)), ComponentModel.RunInstallerAttribute)
                If RunInstaller Is Nothing OrElse RunInstaller.RunInstaller = False OrElse GetType(Installer).IsAssignableFrom(InstallerType) = False Then Continue For

                Dim MyInstaller As Installer = CType(Activator.CreateInstance(InstallerType), Installer)
                Dim MyProcessInstaller As ServiceProcessInstaller = Nothing
                For Each Item As Installer In MyInstaller.Installers
                    If TypeOf Item Is ServiceProcessInstaller Then MyProcessInstaller = CType(Item, ServiceProcessInstaller)
                Next
                For Each Item As Installer In MyInstaller.Installers
                    If TypeOf Item Is ServiceInstaller Then
                        Dim MyServiceInstaller As ServiceInstaller = CType(Item, ServiceInstaller)
                        If blnUninstall Then
                            Registry.LocalMachine.DeleteSubKeyTree(strServicesKey & MyServiceInstaller.ServiceName, False)
                            Console.WriteLine("Service " & MyServiceInstaller.ServiceName & " removed.")
                        Else
                            Using ServiceKey As RegistryKey = Registry.LocalMachine.CreateSubKey(strServicesKey & MyServiceInstaller.ServiceName)
                                ServiceKey.SetValue("ImagePath", Chr(34) & strAssemblyPath & Chr(34))
                                ServiceKey.SetValue("DisplayName", MyServiceInstaller.DisplayName)
                                ServiceKey.SetValue("ObjectName", AccountName(MyProcessInstaller))
                            End Using
                            Console.WriteLine("Service " & MyServiceInstaller.ServiceName & " installed.")
                        End If
                        intServices += 1
                    End If
                Next
            Next
            If intServices = 0 Then
                Console.Error.WriteLine("No service installer (RunInstaller(True)) found in " & strAssemblyPath)
                Return 1
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
            Return 1
        End Try
    End Function

    Private Sub WaitForServiceAccount(ByVal ServiceName As String)
        For intWait As Integer = 1 To 100
            Using ServiceKey As RegistryKey = Registry.LocalMachine.OpenSubKey(strServicesKey & ServiceName)
                If ServiceKey IsNot Nothing AndAlso ServiceKey.GetValue("ServiceAccount") IsNot Nothing Then Exit Sub
            End Using
            Threading.Thread.Sleep(100)
        Next
    End Sub

    'The Service Manager's Name For The Account The Service Runs Under
    Private Function AccountName(ByVal ProcessInstaller As ServiceProcessInstaller) As String
        If ProcessInstaller Is Nothing Then Return "LocalSystem"
        Select Case ProcessInstaller.Account
            Case ServiceAccount.LocalService
                Return "NT AUTHORITY\LocalService"
            Case ServiceAccount.NetworkService
                Return "NT AUTHORITY\NetworkService"
            Case ServiceAccount.User
                If String.IsNullOrEmpty(ProcessInstaller.Username) Then Return ".\" & Environment.UserName
                Return ProcessInstaller.Username
            Case Else
                Return "LocalSystem"
        End Select
    End Function

End Module
