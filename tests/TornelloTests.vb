Imports GALNORA.RENREVO

''' <summary>I tornelli: il server su 127.0.0.1 e il dispositivo sostitutivo su 127.0.0.2.</summary>
Public Class TornelloTests
    Inherits ConfigurazioneRipristinata

    ''' <summary>
    ''' Builds a frame from device 1 to 100; String2Byte returning Nothing gives a frame with length
    ''' 0 and no data.
    ''' </summary>
    Private Shared Function Frame(ByVal fnc As Byte, ByVal dati As String) As Messaggio
        Dim d As Byte() = Messaggio.String2Byte(dati)
        Return New Messaggio(2, 100, 1, fnc, If(d Is Nothing, 0, d.Length), d)
    End Function

    ''' <summary>
    ''' fnc in decimal, then the data in hex: function 86 with bytes 11 and 05 reads "86:11-05".
    ''' </summary>
    Private Shared Function Dati(ByVal m As Messaggio) As String
        Return m.fnc & ":" & m.Data2Hex
    End Function

    <Fact>
    Public Sub BarcodeContatoriECheckDalTornello()
        Using imp As New Impianto(WebServiceTests.AvviaWebService("111"))
            ' The same reading "111*" sent twice: the first gets data 11-05, the second 00-06.
            Assert.Equal("86:11-05", Dati(imp.Tornello.InviaFrame(66, "111*")))
            Assert.Equal("86:00-06", Dati(imp.Tornello.InviaFrame(66, "111*")))
            ' Function &H43 gets a reply with function 75 and &H55 one with 63, both with no data.
            Assert.Equal("75:", Dati(imp.Tornello.InviaFrame(&H43, "")))
            Assert.Equal("63:", Dati(imp.Tornello.InviaFrame(&H55, "")))
            ' This frame gets no reply, yet it sets the counters checked below.
            Assert.Null(imp.Tornello.InviaFrame(&H76, "%48-1-2-0-3"))
            Dim d As RenrevoDevice = imp.Server.GetDeviceByName("Tornello1")
            Assert.Equal("258/3", d.Entrati & "/" & d.Usciti)
            ' 258 in minus 3 out gives 255 present in C1.
            Assert.Equal(255, imp.Server.Presenti("C1"))
        End Using
    End Sub

    <Fact>
    Public Sub RegoleDelleRisposte()
        Dim s As RenrevoServerMT = NuovoServer("Tornello1", "127.0.0.2")
        ' With autoOK any code is answered as accepted, without the web service.
        s.autoOK = True
        Assert.Equal("86:11-05", Dati(s.elaborazioneComandoRENREVO(Frame(66, "123*"))))
        s.autoOK = False
        ' A code equal to Passepartout is accepted even with autoOK off.
        s.serverMT = New MT.MTserver("", Date.Today, Nothing, Logger) With {.Passepartout = "00077270"}
        Assert.Equal("86:11-05", Dati(s.elaborazioneComandoRENREVO(Frame(66, "00077270*"))))
        ' esito diverso da 1 (qui TEST OK, 9): errore
        Assert.Equal("86:00-06", Dati(s.elaborazioneComandoRENREVO(Frame(66, "5*"))))
        ' web service non configurato: nessuna risposta
        Assert.Null(s.elaborazioneComandoRENREVO(Frame(66, "123*")))
        ' A frame with function &H4B gets no reply either.
        Assert.Null(s.elaborazioneComandoRENREVO(Frame(&H4B, "")))
    End Sub

    <Fact>
    Public Sub DispositivoSpento()
        Using imp As New Impianto
            imp.Tornello.Ferma()
            ' With the device stopped, Check returns 2.
            Assert.Equal(2, imp.Server.GetDeviceByName("Tornello1").Check())
            ' collegato ma muto: nessuna risposta entro il timeout
            Dim muto As New TcpListener(IPAddress.Parse("127.0.0.2"), imp.Server.portaTcp)
            ' ReuseAddress lets this listener take the device's address and port; it accepts
            ' connections but never replies.
            muto.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            muto.Start()
            Assert.Equal("Il dispositivo è spento o non risponde", imp.Server.elaborazioneComandoController({"RENREVO", "0", "Tornello1"})(0))
            muto.Stop()
            ' Once nothing listens at all, the message is the same as with the silent device.
            Assert.Equal("Il dispositivo è spento o non risponde", imp.Server.elaborazioneComandoController({"RENREVO", "0", "Tornello1"})(0))
            ' riacceso, risponde di nuovo
            imp.Tornello.Avvia()
            Assert.Equal("Dispositivi pronto", imp.Server.elaborazioneComandoController({"RENREVO", "0", "Tornello1"})(0))
        End Using
    End Sub

    <Fact>
    Public Sub AzzeraAllineaERegolaContatori()
        ' solo il tornello nel contenitore: una base legge anche da sé, e un comando sincrono può perderne la risposta
        Dim s As RenrevoServerMT = NuovoServer("Tornello1", "127.0.0.2")
        ' UDP port 0 here: the device is used only over TCP.
        Dim tornello As New DeviceStandIn("tornello", "127.0.0.2", s.portaTcp, 1, "127.0.0.1", 100, 0)
        tornello.Avvia()
        Try
            Dim d As RenrevoDevice = s.Dispositivo(1)
            tornello.Entrati = 300
            tornello.Usciti = 7
            ' AllineaContatori copies the device's counters into the server's object.
            d.AllineaContatori()
            Assert.Equal("300/7", d.Entrati & "/" & d.Usciti)
            ' Azzera returns 0 and clears the counters both on the server and on the device.
            Assert.Equal(0, d.Azzera())
            Assert.Equal("0/0/0", d.Entrati & "/" & d.Usciti & "/" & tornello.Entrati)
            tornello.Entrati = 5
            d.AllineaContatori()
            s.RegolaPresentiContenitore(0, "+")
            s.RegolaPresentiContenitore(0, "+")
            s.RegolaPresentiContenitore(0, "-")
            ' 5 read from the device, then +1 +1 −1, gives 6.
            Assert.Equal(6, s.Presenti("C1"))
            s.AzzeraContenitore(0)
            ' AzzeraContenitore clears the container's count and the device counters too.
            Assert.Equal("0/0/0", s.Presenti("C1") & "/" & d.Entrati & "/" & tornello.Entrati)
        Finally
            tornello.Ferma()
        End Try
    End Sub

    <Fact>
    Public Sub ClientRenrevo()
        Dim porta As Integer = PortaLibera()
        Dim tornello As New DeviceStandIn("tornello", "127.0.0.2", porta, 1, "127.0.0.1", 100, 0)
        tornello.Avvia()
        Try
            ' No server here: RenrevoClient connects straight to the device at 127.0.0.2.
            Dim c As New RenrevoClient(100, porta, "127.0.0.2", Logger)
            c.Avvia()
            Assert.Equal(StatoClient.Connesso, c.stato)
            ' The expected value is computed from the bcc of a frame identical to the one sent.
            Assert.Equal(New Messaggio(2, 1, 100, &H43, 0, Nothing).bcc.ToString, c.EseguiTransazione(2, 1, 100, &H43, 0, ""))
            ' un frame già confermato dal dispositivo: EseguiTransazioneR ne legge la conferma e le risponde
            Dim b As Byte() = New Messaggio(2, 1, 100, &HFF, 0, Nothing).ToPacchettoDati
            ' Written on the client's own connection, so the device receives it without a
            ' transaction of the client.
            c.connection.GetStream().Write(b, 0, b.Length)
            c.EseguiTransazioneR(2, 0, 0, &H4B, 0, "")
            ' Lines are cut at ",DLEN", so only the header fields are compared.
            Dim ricevuti = Function() tornello.Stampati.Where(Function(x) x.StartsWith("Ricevuto")).Select(Function(x) x.Substring(0, x.IndexOf(",DLEN")))
            Assert.True(Attendi(Function() ricevuti().Count = 3))
            ' In decimal: the &H43 frame, then the &HFF one written by hand, then the &H4B reply
            ' sent by EseguiTransazioneR.
            Assert.Equal({"Ricevuto: STX=2,TRG=1,SRC=100,FNC=67", "Ricevuto: STX=2,TRG=1,SRC=100,FNC=255", "Ricevuto: STX=2,TRG=1,SRC=100,FNC=75"}, ricevuti())
            c.Ferma()
            Assert.Equal(StatoClient.Disconnesso, c.stato)
        Finally
            tornello.Ferma()
        End Try
        ' una richiesta che arriva in due segmenti
        Dim l As New TcpListener(IPAddress.Parse("127.0.0.2"), 0)
        l.Start()
        Dim client As New RenrevoClient(100, DirectCast(l.LocalEndpoint, IPEndPoint).Port, "127.0.0.2", Logger)
        client.Avvia()
        Using peer As TcpClient = l.AcceptTcpClient()
            Dim richiesta As Byte() = New Messaggio(2, 100, 1, 66, 3, {49, 50, 51}).ToPacchettoDati
            ' The first four bytes go now and the rest after 200 ms, so the request arrives in two
            ' segments.
            peer.GetStream().Write(richiesta, 0, 4)
            Dim resto As New Threading.Thread(Sub()
                                                  Threading.Thread.Sleep(200)
                                                  peer.GetStream().Write(richiesta, 4, richiesta.Length - 4)
                                              End Sub)
            resto.Start()
            ' EseguiTransazioneR must wait for the whole frame across both segments before it
            ' replies.
            client.EseguiTransazioneR(2, 0, 0, &H4B, 0, "")
            Dim buf(255) As Byte
            peer.GetStream().Read(buf, 0, buf.Length)
            ' The reply has function 75, no data, and target 1, the request's source.
            Assert.Equal("75:1", Dati(New Messaggio(buf)) & CInt(New Messaggio(buf).trg))
        End Using
        l.Stop()
    End Sub

    <Fact>
    Public Sub TornelloPerUdp()
        Dim s As RenrevoServerMT = NuovoServer("Tornello1", "127.0.0.2")
        Try
            ' la porta UDP già occupata: l'UDP resta non accettato e il servizio continua
            Using occupata As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                ' ReuseAddress off and a bind on every address make the server's own bind on this
                ' port fail.
                occupata.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, False)
                occupata.Bind(New IPEndPoint(IPAddress.Any, s.portaUdp))
                s.AccettaUDP()
                ' The failed bind leaves statoUDP False instead of stopping the server.
                Assert.True(Attendi(Function() Not s.statoUDP))
                Assert.Equal("Le connessioni UDP vengono ignorate", s.elaborazioneComandoController({"UDPSTATE"})(0))
            End Using
            ' Once the socket above is disposed the port is free, so the second attempt succeeds.
            s.AccettaUDP()
            Assert.True(Attendi(Function() s.serverUDP IsNot Nothing))
            Using tornello As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.2"), s.portaTcp))
                tornello.Client.ReceiveTimeout = 5000
                Dim servizio As New IPEndPoint(IPAddress.Loopback, s.portaUdp)
                ' un datagramma guasto (BCC errato) non ferma l'ascolto
                tornello.Send({2, 100, 1, &H43, 0, 99}, 6, servizio)
                Dim check As Byte() = New Messaggio(2, 100, 1, &H43, 0, Nothing).ToPacchettoDati
                tornello.Send(check, check.Length, servizio)
                Dim da As New IPEndPoint(IPAddress.Any, 0)
                ' The valid frame is answered with function 75, so the bad datagram did not stop
                ' the listener.
                Assert.Equal("75:", Dati(New Messaggio(tornello.Receive(da))))
            End Using
        Finally
            s.Close()
        End Try
    End Sub

End Class
