Imports System.IO
Imports System.Reflection

''' <summary>MT2CAservice e MT2CAserver con le impostazioni di App.config, e l'installatore.</summary>
Public Class ServiceTests
    Inherits ConfigurazioneRipristinata

    ''' <summary>
    ''' Exposes the service's protected handlers through Comando, keyed by event name.
    ''' </summary>
    Private Class ServizioInProva
        Inherits MT2CAservice
        ''' <summary>Il server che il servizio lascia all'arresto, col suo registro.</summary>
        Public Fermato As Object

        Protected Overrides Sub OnStop()
            ' The private server field is read before MyBase.OnStop, so the test still holds the
            ' server whose log ChiudiRegistro must release.
            Fermato = GetType(MT2CAservice).GetField("server", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Me)
            MyBase.OnStop()
        End Sub

        Public Sub Comando(ByVal evento As String, Optional ByVal codice As Integer = 0)
            Select Case evento
                Case "start" : OnStart(New String() {})
                Case "pause" : OnPause()
                Case "continue" : OnContinue()
                Case "custom" : OnCustomCommand(codice)
                Case "stop"
                    OnStop()
                    ' Each stop releases the log, so the next service started in this process can
                    ' open the usual file.
                    ChiudiRegistro(Fermato)
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Only exposes SetRecoveryOptions to the test.
    ''' </summary>
    Private Class InstallerInProva
        Inherits ProjectInstaller
        Public Sub Ripristino()
            SetRecoveryOptions()
        End Sub
    End Class

    ''' <summary>
    ''' Mono's FileLogTraceListener holds its file for itself: when its test ends, the log of each
    ''' MT2CAserver (whose Base threads may still write) moves to a file of its own in the temporary
    ''' folder, so that the next one in this process can open the usual one.
    ''' </summary>
    Private Shared Sub ChiudiRegistro(ByVal server As Object)
        Dim registro As Logging.FileLogTraceListener = DirectCast(server.GetType.GetField("logger", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(server), Logging.Log).DefaultFileLogWriter
        ' The listener is closed before its location and name change; the name gets a GUID so each
        ' released log has its own file.
        registro.Close()
        registro.Location = Logging.LogFileLocation.Custom
        registro.CustomLocation = Path.GetTempPath()
        registro.BaseFileName = "MT2CAserver-" & Guid.NewGuid.ToString("N")
    End Sub

    Private Shared Function Stato(ByVal ParamArray comandi As String()) As String
        ' 18025 is the port these tests expect from the service's configuration; all commands go
        ' over one connection and their replies are joined with "|".
        Using c As TcpClient = Connetti(18025)
            Return String.Join("|", comandi.Select(Function(x) Comando(c, x)))
        End Using
    End Function

    <Fact>
    Public Sub AvvioPausaRipresaKeepAwakeArresto()
        Dim uscita As New StringWriter
        ' The service writes from its own threads, so the writer is synchronized; standard output
        ' is restored at the end.
        Console.SetOut(TextWriter.Synchronized(uscita))
        Dim ws As New WebServiceStandIn("http://127.0.0.1:18088/MT/WS/Service.asmx", {})
        ws.Avvia()
        Using s As New ServizioInProva
            s.Comando("start")
            Assert.Equal("Tornello1;Base1|Stato server: AccettaTCP", Stato("GETDEVICES", "SERVERSTATE"))
            ' Up to ten seconds for the service to print the AccessoAvvenuto call it makes on
            ' start.
            Assert.True(Attendi(Function() uscita.ToString.Contains("<- AccessoAvvenuto(0123456789, 0, , 0)"), 10))
            ' 150, as ComandiPersonalizzati shows, moves the state to Accetta, so TCP and UDP are
            ' both on before pause turns them off.
            s.Comando("custom", 150)
            s.Comando("pause")
            Assert.Equal("Le connessioni TCP vengono ignorate|Le connessioni UDP vengono ignorate", Stato("TCPSTATE", "UDPSTATE"))
            s.Comando("continue")
            ' Polled, since after continue the listeners may take a moment to come back.
            Assert.True(Attendi(Function() Stato("TCPSTATE", "UDPSTATE") = "Le connessione TCP vengono accettate|Le connessione UDP vengono accettate"))
            s.Comando("stop")
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", 18025))
        End Using
        ws.Ferma()
        Console.SetOut(New StreamWriter(Console.OpenStandardOutput()) With {.AutoFlush = True})
    End Sub

    <Fact>
    Public Sub ImpostazioneNonValida()
        ' la configurazione che il sistema di Mono tiene in memoria
        Dim sistema As Object = GetType(Configuration.ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim impostazione As Configuration.KeyValueConfigurationElement = DirectCast(sistema.GetType.GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(sistema), Configuration.Configuration).AppSettings.Settings("FreqPingServer")
        ' An unreadable value for FreqPingServer makes the start fail; Finally sets it to "0"
        ' afterwards.
        impostazione.Value = "x"
        Try
            Using s As New ServizioInProva
                ' l'errore finisce nel registro del servizio, che si ferma
                s.Comando("start")
                ' The file name is read before ChiudiRegistro changes BaseFileName.
                Dim registro As String = DirectCast(s.Fermato.GetType.GetField("logger", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(s.Fermato), Logging.Log).DefaultFileLogWriter.FullLogFileName
                ChiudiRegistro(s.Fermato)
                Assert.Contains("Errore durante l'avvio del servizio!", File.ReadAllText(registro))
            End Using
        Finally
            impostazione.Value = "0"
        End Try
    End Sub

    <Fact>
    Public Sub ComandiPersonalizzati()
        ' il servizio ascolta su tutti gli indirizzi: nessun dispositivo sostitutivo può stare sulla sua porta qui
        Dim srv As New MT2CAserver
        Try
            Dim stati As New List(Of String)
            ' Trace of the list below: 140, 150 and 131 leave Fermo, 130 gives AccettaTCP, 141
            ' NonAccetta, 140 AccettaTCP, 150 Accetta, 151 back to AccettaTCP, 999 changes
            ' nothing, and 131 ends in Fermo.
            For Each codice As Integer In {140, 150, 131, 160, 130, 130, 141, 140, 150, 151, 999, 160, 161, 131}
                srv.CustomCommand(codice)
                ' After 160 the state of Base1 is added too: False the first time, True the
                ' second.
                stati.Add(srv.serverRENREVO.stato.ToString & If(codice = 160, "/" & srv.serverRENREVO.GetDeviceByName("Base1").stato, ""))
            Next
            Assert.Equal({"Fermo", "Fermo", "Fermo", "Fermo/False", "AccettaTCP", "AccettaTCP", "NonAccetta", "AccettaTCP", "Accetta", "AccettaTCP", "AccettaTCP", "AccettaTCP/True", "AccettaTCP", "Fermo"}, stati)
        Finally
            ' The listeners are stopped and the log released even when an assertion fails.
            srv.ascoltoStop()
            ChiudiRegistro(srv)
        End Try
    End Sub

    <Fact>
    Public Sub PresentiNelContenitore()
        Dim s As RENREVO.RenrevoServerMT = NuovoServer("Tornello1", "127.0.0.2", "Tornello2", "127.0.0.3")
        s.AggiungiContenitore(2, "C2", "Uscita", 0)
        s.Dispositivo(1).Entrati = 10
        s.Dispositivo(1).Usciti = 4
        s.Dispositivo(2).Entrati = 5
        s.Dispositivo(2).Usciti = 1
        ' Both turnstiles are in C1: (10 − 4) + (5 − 1) = 10, then +1 and −2 give 9; C2 has no
        ' device and C3 does not exist, so both count 0.
        s.RegolaPresentiContenitore(0, "+")
        s.RegolaPresentiContenitore(0, "-")
        s.RegolaPresentiContenitore(0, "-")
        Assert.Equal(9, s.Presenti("C1"))
        Assert.Equal(0, s.Presenti("C2"))
        Assert.Equal(0, s.Presenti("C3"))
    End Sub

    <Fact>
    Public Sub RipristinoDelServizio()
        Dim registro As String = Path.GetTempFileName()
        ' Putting the stubs folder first in PATH makes a program found there by name run before a
        ' system one; SC_LOG tells it where to write what it receives.
        Environment.SetEnvironmentVariable("SC_LOG", registro)
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs")) & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim installatore As New InstallerInProva
        installatore.Ripristino()
        ' The restart delays are in milliseconds: 2, 5 and 15 minutes.
        Assert.Equal({"failure MT2CAservice reset= 0 actions= restart/120000/restart/300000/restart/900000", "failureflag MT2CAservice 1"}, File.ReadAllLines(registro))
        File.Delete(registro)
    End Sub

End Class
