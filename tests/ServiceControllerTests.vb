Imports System.IO

''' <summary>Il gruppo Service Controller sul servizio vero, avviato dall'host sostitutivo attraverso il sostitutivo del ServiceController.</summary>
Public Class ServiceControllerTests

    <Fact>
    Public Sub AvviaSospendiRiprendiArresta()
        ' una copia del servizio con una porta libera e senza dispositivi
        Dim cartella As String = Path.Combine(Path.GetTempPath(), "galnora-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(cartella)
        ' All DLLs of the test folder plus the service executable, so the copy runs on its own.
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MT2CAservice.exe")})
            IO.File.Copy(file, Path.Combine(cartella, Path.GetFileName(file)))
        Next
        Dim porta As Integer = PortaLibera()
        Dim config As XDocument = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MT2CAservice.exe.config"))
        ' Only these keys are changed: the two new ports, modws set to "0", the device addresses
        ' and the description of device 2.
        Dim valori As New Dictionary(Of String, String) From {{"RENREVOServerTcpPort", porta}, {"RENREVOServerUdpPort", PortaLibera()}, {"modws", "0"},
            {"IPdevice1", "127.0.0.2"}, {"DSCRdevice2", "Pistola2"}, {"IPdevice2", "127.0.0.3"}, {"IPdevice3", "127.0.0.4"}}
        ' The ...<add> axis finds add elements at any depth; only those whose key is in valori get
        ' a new value.
        For Each voce As XElement In config...<add>.Where(Function(x) valori.ContainsKey(x.@key))
            voce.@value = valori(voce.@key)
        Next
        config.Save(Path.Combine(cartella, "MT2CAservice.exe.config"))
        Dim lock As String = Path.Combine(cartella, "MT2CAservice.lock")
        ' These variables are inherited by processes started from this one.
        Environment.SetEnvironmentVariable("GALNORA_SERVICE_EXE", Path.Combine(cartella, "MT2CAservice.exe"))
        Environment.SetEnvironmentVariable("GALNORA_SERVICE_LOCK", lock)
        Environment.SetEnvironmentVariable("GALNORA_SERVICE_HOST", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServiceHostStandIn.exe"))
        ' Returns an empty string while the port refuses connections, so AttendiUI keeps waiting
        ' instead of failing.
        Dim statoTcp = Function()
                           Try
                               Using c As New TcpClient("127.0.0.1", porta)
                                   Return Comando(c, "TCPSTATE")
                               End Using
                           Catch ex As SocketException
                               Return ""
                           End Try
                       End Function
        Try
            ' Dialoghi answers any dialog the form opens, so a message box cannot block the test.
            Using f As fMain = WindowTests.Apri(porta), d As New Dialoghi(f)
                ' AttendiUI pumps the message queue, which the form needs to update its controls.
                Assert.True(Dialoghi.AttendiUI(Function() f.txtStatus.Text = "Stopped"))
                f.btnStart.PerformClick()
                ' Thirty seconds, since starting goes through another executable and a copy of the
                ' service.
                Assert.True(Dialoghi.AttendiUI(Function() f.txtStatus.Text = "Running", 30))
                ' Running vuol dire OnStart finito: liste e pulsanti seguono il servizio
                Assert.True(Dialoghi.AttendiUI(Function() f.btnTCP.Text = "Ignora connessioni TCP"))
                Assert.Equal("Ferma Server", f.btnServer.Text)
                Assert.Equal({"Tornello1"}, f.cmbDeviceRENREVO.Items.Cast(Of String))
                ' The order of the items is part of the check, not only their presence.
                Assert.Equal({"Pistola2", "Pistola1"}, f.cmbDevicePWS.Items.Cast(Of String))
                Assert.Equal({"Tornello1", "Pistola2", "Pistola1"}, f.cmbDeviceWS.Items.Cast(Of String))
                ' 141 then 140 turn TCP to ignored and back to accepted, as ComandiPersonalizzati
                ' also shows, checked through TCPSTATE on the port.
                f.nudCustomCommand.Value = 141
                f.btnCustomCommand.PerformClick()
                Assert.True(Dialoghi.AttendiUI(Function() statoTcp().Contains("ignorate")))
                f.nudCustomCommand.Value = 140
                f.btnCustomCommand.PerformClick()
                Assert.True(Dialoghi.AttendiUI(Function() statoTcp().Contains("accettate")))
                f.btnPause.PerformClick()
                ' The status text changes at once, while the server's state is polled through
                ' statoTcp.
                Assert.Equal("Paused", f.txtStatus.Text)
                Assert.True(Dialoghi.AttendiUI(Function() statoTcp().Contains("ignorate")))
                f.btnContinue.PerformClick()
                Assert.Equal("Running", f.txtStatus.Text)
                Assert.True(Dialoghi.AttendiUI(Function() statoTcp().Contains("accettate")))
                f.btnStop.PerformClick()
                Assert.Equal("Stopped", f.txtStatus.Text)
                ' After stop nothing listens on the port, so a new connection is refused.
                Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", porta))
            End Using
        Finally
            ' If the lock file is still there, its trimmed text is passed to kill before the
            ' folder is removed.
            If IO.File.Exists(lock) Then Process.Start("kill", IO.File.ReadAllText(lock).Trim).WaitForExit()
            Directory.Delete(cartella, True)
        End Try
    End Sub

End Class
