Imports System.Security.Principal

Partial Public Class FormMain

    ''' <summary>
    ''' Installing and controlling the service needs an administrator. The account the service was
    ''' installed with (ServiceAccount) is preselected, then the buttons follow the service state.
    ''' </summary>
    Private Sub ServiceAccountCheck()

        If New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator) = False Then
            MessageBox.Show("Administrator Privileges Are Required To Install And Control The Service.", strOEM & " Service", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            gbServiceAccount.Enabled = False
            gbServiceControl.Enabled = False
        End If

        RegistryRefresh()
        ddlServiceAccount.SelectedIndex = ddlServiceAccount.Items.IndexOf(CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\SimpleIndexService", "ServiceAccount", "")))

        ServiceStatusUpdate()

    End Sub

    'Add A Job Row: Status, Job File Path
    Private Sub JobAddToListView(ByVal Status As String, ByVal JobFilePath As String)

        Dim JobItem As New ListViewItem(Status)
        JobItem.SubItems.Add(JobFilePath)
        ListViewJobFiles.Items.Add(JobItem)

    End Sub

End Class
