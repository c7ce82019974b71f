Imports System.IO

''' <summary>Il gruppo Service Controller sul servizio vero, avviato da mono-service attraverso il sostitutivo.</summary>
Public Class ServiceControllerTests

    <Fact>
    Public Sub AvviaSospendiRiprendiArresta()
        ' una copia del servizio con una porta libera e senza dispositivi
        Dim cartella As String = Path.Combine(Path.GetTempPath(), "galnora-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(cartella)
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll").Concat({Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MT2CAservice.exe")})
            IO.File.Copy(file, Path.Combine(cartella, Path.GetFileName(file)))
        Next
        Dim porta As Integer = PortaLibera()
        Dim config As XDocument = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MT2CAservice.exe.config"))
        Dim valori As New Dictionary(Of String, String) From {{"RENREVOServerTcpPort", porta}, {"RENREVOServerUdpPort", PortaLibera()}, {"NumeroDispositivi", "0"}, {"modws", "0"}}
        For Each voce As XElement In config...<add>.Where(Function(x) valori.ContainsKey(x.@key))
            voce.@value = valori(voce.@key)
        Next
        config.Save(Path.Combine(cartella, "MT2CAservice.exe.config"))
        Dim lock As String = Path.Combine(cartella, "MT2CAservice.lock")
        Environment.SetEnvironmentVariable("GALNORA_SERVICE_EXE", Path.Combine(cartella, "MT2CAservice.exe"))
        Environment.SetEnvironmentVariable("GALNORA_SERVICE_LOCK", lock)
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
            Using f As fMain = WindowTests.Apri(porta), d As New Dialoghi(f)
                Assert.True(Dialoghi.AttendiUI(Function() f.txtStatus.Text = "Stopped"))
                f.btnStart.PerformClick()
                Assert.True(Dialoghi.AttendiUI(Function() f.txtStatus.Text = "Running", 30))
                Assert.True(Dialoghi.AttendiUI(Function() statoTcp().Contains("accettate")))
                f.btnPause.PerformClick()
                Assert.Equal("Paused", f.txtStatus.Text)
                Assert.True(Dialoghi.AttendiUI(Function() statoTcp().Contains("ignorate")))
                f.btnContinue.PerformClick()
                Assert.Equal("Running", f.txtStatus.Text)
                Assert.True(Dialoghi.AttendiUI(Function() statoTcp().Contains("accettate")))
                Assert.Throws(Of InvalidOperationException)(Sub() f.btnCustomCommand.PerformClick())
                f.btnStop.PerformClick()
                Assert.Equal("Stopped", f.txtStatus.Text)
                Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", porta))
            End Using
        Finally
            If IO.File.Exists(lock) Then Process.Start("kill", IO.File.ReadAllText(lock).Trim).WaitForExit()
            Directory.Delete(cartella, True)
        End Try
    End Sub

End Class
