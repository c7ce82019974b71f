' Installs the service to run under the LocalService account with automatic start, then sets its
' Windows recovery actions through the sc tool. InitializeComponent builds both installers and
' adds them to Installers. The AfterInstall handler then calls SetRecoveryOptions, which runs two
' sc commands in order and stops at the first non-zero exit code. Every exception there is caught
' inside the method, so recovery setup cannot make the install fail.
Imports System.Configuration.Install
Imports System.ServiceProcess

<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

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
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GALNORAServiceProcessInstaller = New System.ServiceProcess.ServiceProcessInstaller()
        Me.GALNORAServiceInstaller = New System.ServiceProcess.ServiceInstaller()
        '
        'GALNORAServiceProcessInstaller
        '
        Me.GALNORAServiceProcessInstaller.Account = System.ServiceProcess.ServiceAccount.LocalService
        Me.GALNORAServiceProcessInstaller.Password = Nothing
        Me.GALNORAServiceProcessInstaller.Username = Nothing
        '
        'GALNORAServiceInstaller
        '
        Me.GALNORAServiceInstaller.Description = "Servizio Controllo Accessi ObladorTicket"
        Me.GALNORAServiceInstaller.DisplayName = "MT2CAservice"
        Me.GALNORAServiceInstaller.ServiceName = "MT2CAservice"
        Me.GALNORAServiceInstaller.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.GALNORAServiceProcessInstaller, Me.GALNORAServiceInstaller})

    End Sub

    Friend WithEvents GALNORAServiceProcessInstaller As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents GALNORAServiceInstaller As System.ServiceProcess.ServiceInstaller

#End Region

    ''' <summary>
    ''' AfterInstall runs once the service is registered, which sc needs because it addresses the
    ''' service by name.
    ''' </summary>
    Private Sub GALNORAServiceInstaller_AfterInstall(sender As Object, e As System.Configuration.Install.InstallEventArgs) Handles GALNORAServiceInstaller.AfterInstall
        SetRecoveryOptions()
    End Sub


    Protected Sub SetRecoveryOptions()
        ' The name comes from a new service instance, so it must match the ServiceName set in
        ' InitializeComponent for sc to find the installed service.
        Dim service As New MT2CAservice

        Try
            Dim exitCode As Integer = -1
            Using p As New Process()
                With p.StartInfo
                    .FileName = "sc"
                    .WindowStyle = ProcessWindowStyle.Hidden
                    ' Delays are in milliseconds: restart after 2 minutes on the first failure, 5
                    ' minutes on the second and 15 minutes on later ones.
                    .Arguments = String.Format("failure ""{0}"" reset= 0 actions= restart/120000/restart/300000/restart/900000", service.ServiceName)
                    p.Start()
                    p.WaitForExit()
                    exitCode = p.ExitCode
                End With
            End Using

            ' A non-zero exit code throws and skips the failureflag command.
            If exitCode <> 0 Then
                Throw New InvalidOperationException
            End If

            exitCode = -1

            Using p As New Process()
                With p.StartInfo
                    .FileName = "sc"
                    .WindowStyle = ProcessWindowStyle.Hidden
                    ' Flag 1 makes the recovery actions also apply when the service stops itself
                    ' with a non-zero exit code, not only when it crashes.
                    .Arguments = String.Format("failureflag ""{0}"" 1", service.ServiceName)
                    p.Start()
                    p.WaitForExit()
                    exitCode = p.ExitCode
                End With
            End Using

            If exitCode <> 0 Then
                Throw New InvalidOperationException
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
