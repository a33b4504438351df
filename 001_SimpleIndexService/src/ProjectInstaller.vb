Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' What installutil installs: the service SimpleIndexService, shown as "SimpleIndex Service",
''' run under the account the config app chose (ServiceAccount "User" or "System").
''' </summary>
<RunInstaller(True)>
Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        Dim MyProcessInstaller As New ServiceProcessInstaller
        Dim MyServiceInstaller As New ServiceInstaller

        If strServiceAccount = "User" Then
            MyProcessInstaller.Account = ServiceAccount.User
        Else
            MyProcessInstaller.Account = ServiceAccount.LocalSystem
        End If
        MyServiceInstaller.ServiceName = "SimpleIndexService"
        MyServiceInstaller.DisplayName = "SimpleIndex Service"

        Installers.Add(MyProcessInstaller)
        Installers.Add(MyServiceInstaller)
    End Sub

End Class
