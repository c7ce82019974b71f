<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MT2CAservice
    Inherits System.ServiceProcess.ServiceBase

    'UserService esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    ' Il punto di ingresso principale del processo
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' All'interno di uno stesso processo è possibile eseguire più servizi NT.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New MT2CAservice}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Richiesto da Progettazione componenti
    Private components As System.ComponentModel.IContainer

    ' NOTA: la procedura che segue è richiesta da Progettazione componenti
    ' Può essere modificata utilizzando Progettazione componenti.
    ' Non modificarla mediante l'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MT2CAservice))
        Me.GALNORANotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        '
        'GALNORANotifyIcon
        '
        Me.GALNORANotifyIcon.Icon = CType(resources.GetObject("GALNORANotifyIcon.Icon"), System.Drawing.Icon)
        Me.GALNORANotifyIcon.Text = "GALNORA"
        Me.GALNORANotifyIcon.Visible = True
        '
        'MT2CAservice
        '
        Me.ServiceName = "MT2CAservice"

    End Sub

    Friend WithEvents GALNORANotifyIcon As System.Windows.Forms.NotifyIcon

End Class
