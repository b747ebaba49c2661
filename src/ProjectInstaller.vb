Imports System.Configuration.Install
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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

    'NOTE: The following procedure is required by the component designer
    'It can be modified using the component designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalService
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DisplayName = "NorlaDor"
        Me.ServiceInstaller1.ServiceName = "NorlaDor"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceInstaller1, Me.ServiceProcessInstaller1})

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' After install, sets the service's recovery options through sc.
    ''' </summary>
    Private Sub ProjectInstaller_AfterInstall(ByVal sender As Object, ByVal e As InstallEventArgs) Handles Me.AfterInstall
        Dim sc As New Process
        sc.StartInfo.FileName = "cmd.exe"
        ' Three restart actions with 0 ms delay, so the service restarts at once after each
        ' failure; later failures repeat the last action. /c closes cmd once sc ends.
        sc.StartInfo.Arguments = " /c SC failure """ & ServiceInstaller1.ServiceName & """ reset= 0 actions= restart/0/restart/0/restart/0"
        sc.StartInfo.Verb = "runas"
        sc.StartInfo.CreateNoWindow = True
        sc.StartInfo.UseShellExecute = False
        sc.StartInfo.WindowStyle = Diagnostics.ProcessWindowStyle.Hidden
        ' The installer neither waits for sc nor checks its result.
        sc.Start()
        sc.Dispose()

    End Sub
End Class
