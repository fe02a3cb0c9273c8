Partial Class KHBlobUploaderInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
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

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.KHBlobUploaderProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.InstallKHBlobUploaderService = New System.ServiceProcess.ServiceInstaller()
        '
        'KHBlobUploaderProcessInstaller
        '
        Me.KHBlobUploaderProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.KHBlobUploaderProcessInstaller.Password = Nothing
        Me.KHBlobUploaderProcessInstaller.Username = Nothing
        '
        'InstallKHBlobUploaderService
        '
        Me.InstallKHBlobUploaderService.Description = "Evlavel Blob Uploader Service"
        Me.InstallKHBlobUploaderService.DisplayName = "Evlavel Blob Uploader Service"
        Me.InstallKHBlobUploaderService.ServiceName = "KHBlobUploaderService"
        '
        'KHBlobUploaderInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.KHBlobUploaderProcessInstaller, Me.InstallKHBlobUploaderService})

    End Sub

    Friend WithEvents KHBlobUploaderProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents InstallKHBlobUploaderService As System.ServiceProcess.ServiceInstaller

End Class
