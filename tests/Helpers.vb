Imports System.Text
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Server e client di prova sulla loopback.</summary>
Module Helpers
    ''' <summary>
    ''' One log shared by Impianto, NuovoServer, RenrevoClient and the tests, so server-side and
    ''' device-side lines end up together; NuovoLogger gives it its own base file name.
    ''' </summary>
    Public ReadOnly Logger As Logging.Log = NuovoLogger()

    ''' <summary>Un registro con un file suo, accanto a quello del servizio in prova.</summary>
    Private Function NuovoLogger() As Logging.Log
        Dim l As New Logging.Log("GALNORA.Tests")
        l.DefaultFileLogWriter.BaseFileName = "GALNORA.Tests"
        Return l
    End Function

    Public Function PortaLibera() As Integer
        ' Port 0 lets the system choose a free port; it is read from LocalEndpoint and released at
        ' once, so the caller binds it afresh.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = DirectCast(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>Un server su 127.0.0.1 con un contenitore "C1" e i dispositivi dati (descrizione, ip).</summary>
    Public Function NuovoServer(ByVal ParamArray dispositivi As String()) As RENREVO.RenrevoServerMT
        ' Each server gets a new TCP port and a new UDP port, so one test's listeners never meet
        ' the next test's ones.
        Dim s As New RENREVO.RenrevoServerMT(100, PortaLibera(), IPAddress.Loopback, PortaLibera(), Logger)
        s.elencoControllori = "127.0.0.1;"
        s.AggiungiContenitore(1, "C1", "Ingresso", 0)
        For i As Integer = 0 To dispositivi.Length - 1 Step 2
            s.AggiungiDispositivo(CStr(i \ 2 + 1), dispositivi(i + 1), s.portaTcp, dispositivi(i), "C1")
        Next
        Return s
    End Function

    Public Function Connetti(ByVal porta As Integer, Optional ByVal da As String = "127.0.0.1") As TcpClient
        Dim limite As Date = Date.Now.AddSeconds(5)
        Do
            Dim c As New TcpClient(New IPEndPoint(IPAddress.Parse(da), 0))
            Try
                c.Connect(IPAddress.Loopback, porta)
                c.ReceiveTimeout = 5000
                Return c
            Catch ex As SocketException When Date.Now < limite
                c.Close()
                Thread.Sleep(50)
            End Try
        Loop
    End Function

    Public Function Comando(ByVal c As TcpClient, ByVal testo As String) As String
        ' ISO-8859-1 maps each character to one byte and back, so replies with accented letters
        ' such as "è" compare equal to the literals.
        Dim b As Byte() = Encoding.GetEncoding("iso-8859-1").GetBytes(testo)
        c.GetStream().Write(b, 0, b.Length)
        Dim buf(65535) As Byte
        ' One Read only: the reply must arrive in one segment of at most 65536 bytes; n is 0 when
        ' the server has closed, giving an empty string.
        Dim n As Integer = c.GetStream().Read(buf, 0, buf.Length)
        Return Encoding.GetEncoding("iso-8859-1").GetString(buf, 0, n)
    End Function

    ''' <summary>Attende che la condizione diventi vera, al più per i secondi dati.</summary>
    Public Function Attendi(ByVal condizione As Func(Of Boolean), Optional ByVal secondi As Integer = 5) As Boolean
        ' Unlike Dialoghi.AttendiUI this does not pump window messages; it polls every 20 ms and
        ' returns False once the deadline passes with the condition still false.
        Dim limite As Date = Date.Now.AddSeconds(secondi)
        Do Until condizione()
            If Date.Now > limite Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module

''' <summary>Un server su 127.0.0.1 con Tornello1, Base1 e Pistola1, ciascuno col suo dispositivo sostitutivo in ascolto.</summary>
Public Class Impianto
    Implements IDisposable
    ''' <summary>
    ''' Field initializers run in order, so Server exists before Dispositivo reads its ports; ids 1,
    ''' 2 and 3 match the order of the pairs given to NuovoServer.
    ''' </summary>
    Public ReadOnly Server As RENREVO.RenrevoServerMT = NuovoServer("Tornello1", "127.0.0.2", "Base1", "127.0.0.3", "Pistola1", "127.0.0.4")
    Public ReadOnly Tornello As DeviceStandIn = Dispositivo("tornello", "127.0.0.2", 1)
    Public ReadOnly Base As DeviceStandIn = Dispositivo("base", "127.0.0.3", 2)
    Public ReadOnly Pistola As DeviceStandIn = Dispositivo("pistola", "127.0.0.4", 3)

    Public Sub New(Optional ByVal urlWebService As String = Nothing)
        ' urlWebService stays Nothing when the constructor gets no argument.
        Server.serverMT = New MT.MTserver("", Date.Today, urlWebService, Logger)
        Server.PWS_timeout = 5000
        Server.AccettaConnessioni()
        ' Waits for the listener to be bound, so tests that connect right after construction are
        ' not refused.
        Attendi(Function() Server.serverTcp.Server.IsBound)
    End Sub

    Private Function Dispositivo(ByVal tipo As String, ByVal ip As String, ByVal id As Byte) As DeviceStandIn
        Dim d As New DeviceStandIn(tipo, ip, Server.portaTcp, id, "127.0.0.1", 100, Server.portaUdp)
        d.Avvia()
        Return d
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The three devices stop first, then every server-side device is disconnected, then the
        ' server closes its listeners.
        For Each d As DeviceStandIn In {Tornello, Base, Pistola}
            d.Ferma()
        Next
        For Each c As RENREVO.Contenitore In Server.Contenitori
            For Each d As RENREVO.RenrevoDevice In c.Dispositivi.Values
                d.Disconnetti()
            Next
        Next
        Server.Close()
    End Sub
End Class
