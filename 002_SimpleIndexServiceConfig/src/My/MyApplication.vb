' Attaches an empty handler to the Visual Basic application framework's Startup event, so startup
' adds no extra work.
Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Friend Class MyApplication
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        End Sub
    End Class
End Namespace
