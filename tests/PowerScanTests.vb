Imports GALNORA.PWS

''' <summary>Basi e pistole PowerScan: il server su 127.0.0.1, la base sostitutiva su 127.0.0.3, la pistola su 127.0.0.4.</summary>
Public Class PowerScanTests
    Inherits ConfigurazioneRipristinata

    Private Shared Function Collega(ByVal imp As Impianto) As RENREVO.RenrevoDevice
        ' CLIENTMODECONNECT makes the server open its own connections to the devices; only the
        ' first reply line is checked, then the Base1 object is returned for state checks.
        Assert.Equal("La connessione con i dispositivi server è stata impostata", imp.Server.elaborazioneComandoController({"CLIENTMODECONNECT"})(0))
        Return imp.Server.GetDeviceByName("Base1")
    End Function

    ''' <summary>Attende sul display del dispositivo una riga che inizia così (ESC scritto come nel dispositivo).</summary>
    Private Shared Function Mostra(ByVal d As DeviceStandIn, ByVal inizio As String, Optional ByVal secondi As Integer = 5) As Boolean
        ' Stampati holds the lines DeviceStandIn has recorded; the check passes as soon as any of
        ' them starts with inizio.
        Return Attendi(Function() d.Stampati.Any(Function(x) x.StartsWith(inizio)), secondi)
    End Function

    <Fact>
    Public Sub BaseCollegataScollegataERicollegata()
        ' No URL, so the web service is never called in this test.
        Using imp As New Impianto
            Dim d As RENREVO.RenrevoDevice = Collega(imp)
            Assert.True(d.connected)
            Assert.True(Mostra(imp.Base, "Connesso: 127.0.0.1:"))
            ' la base riavviata viene ricollegata dal keep-alive
            imp.Base.Ferma()
            ' Same address, port, id and UDP port as the stopped base, so to the server it is the
            ' same device coming back.
            Dim riavviata As New DeviceStandIn("base", "127.0.0.3", imp.Server.portaTcp, 2, "127.0.0.1", 100, imp.Server.portaUdp)
            riavviata.Avvia()
            Try
                ' Fifteen seconds instead of five, since the reconnection depends on the
                ' keep-alive cycle rather than on an explicit command.
                Assert.True(Mostra(riavviata, "Connesso: 127.0.0.1:", 15))
                Assert.Equal("I dispositivi server sono stati disconnessi", imp.Server.elaborazioneComandoController({"CLIENTMODEDISCONNECT"})(0))
                Assert.False(d.connected)
                Assert.True(Mostra(riavviata, "Connessione chiusa"))
            Finally
                ' Impianto.Dispose stops only its own three devices, so this extra instance must
                ' be stopped here.
                riavviata.Ferma()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub LettureDallaBase()
        ' The web service started here is given "111"; in this test "111" is accepted and "999"
        ' denied.
        Using imp As New Impianto(WebServiceTests.AvviaWebService("111"))
            Collega(imp)
            Assert.True(Mostra(imp.Base, "Connesso"))
            imp.Base.InviaLettura("111")
            ' <ESC> and <CR> are how DeviceStandIn writes those control characters; "2#" is the
            ' base's id 2 before the code read.
            Assert.True(Mostra(imp.Base, "Display: 2#111<ESC>EAccesso Valido<ESC>EACCESSO VALIDO<ESC>[6q<CR>"))
            imp.Base.InviaLettura("999")
            Assert.True(Mostra(imp.Base, "Display: 2#999<ESC>EAccesso Negato<ESC>EBIGLIETTO NON VALIDO<ESC>[7q<ESC>[8q<CR>"))
            ' lo stesso biglietto, già fatto entrare: negato con l'ora del primo passaggio
            imp.Base.InviaLettura("111")
            ' Only the prefix is checked, since the time shown after "TU " changes from run to
            ' run.
            Assert.True(Mostra(imp.Base, "Display: 2#111<ESC>E^ Accesso Negato<ESC>ETU "))
            ' due letture in un pacchetto, poi una più corta: la seconda non si rilegge
            imp.Base.InviaLettura("222" & vbCr & "2#333")
            ' Waiting for 333 also proves that both readings in one packet were split at the
            ' carriage return.
            Assert.True(Mostra(imp.Base, "Display: 2#333"))
            imp.Base.InviaLettura("9")
            Assert.True(Mostra(imp.Base, "Display: 2#9<ESC>ETEST OK"))
            ' The pause gives a second, unwanted display of 333 time to appear; Assert.Single then
            ' proves it was shown once.
            Threading.Thread.Sleep(1000)
            Assert.Single(imp.Base.Stampati.Where(Function(x) x.StartsWith("Display: 2#333")))
        End Using
    End Sub

    <Fact>
    Public Sub RegoleDiElaboraEInviaComando()
        ' A listener that is started but never accepts: web service calls to it stay pending,
        ' which the last case needs.
        Dim lento As New TcpListener(IPAddress.Loopback, 0)
        lento.Start()
        Using imp As New Impianto("http://127.0.0.1:" & DirectCast(lento.LocalEndpoint, IPEndPoint).Port & "/")
            Dim d As RENREVO.RenrevoDevice = Collega(imp)
            Assert.True(Mostra(imp.Base, "Connesso"))
            ' Keys are the code plus "-" plus the device id, so "2#AAA" from device 2 is found as
            ' "AAA-2"; each case seeds an entry in a given state and checks what the base
            ' displays.
            Dim attivi As SortedList(Of String, Messaggio) = imp.Server.MessaggiInElaborazione
            ' ancora in elaborazione
            attivi.Add("AAA-2", New Messaggio("2#AAA") With {.stato = Messaggio.StatoMessaggio.InElaborazione})
            d.ElaboraEInviaComando(New Messaggio("2#AAA"))
            Assert.True(Mostra(imp.Base, "Display: 2#AAA<ESC>E** In elaborazione<ESC>[7q<ESC>[8q<CR>"))
            ' risposta già data e non inviata: si rimanda
            attivi.Add("BBB-2", New Messaggio("2#BBB") With {.stato = Messaggio.StatoMessaggio.NonInviato, .command = "2#BBB" & Chr(27) & "EAccesso Valido" & vbCr})
            d.ElaboraEInviaComando(New Messaggio("2#BBB"))
            Assert.True(Mostra(imp.Base, "Display: 2#BBB<ESC>EAccesso Valido<CR>"))
            ' Resending a NonInviato reply moves the stored entry to Salvato.
            Assert.Equal(Messaggio.StatoMessaggio.Salvato, attivi("BBB-2").stato)
            ' accesso valido già salvato: negato con l'ora
            attivi.Add("CCC-2", New Messaggio("2#CCC") With {.stato = Messaggio.StatoMessaggio.Salvato, .command = "2#CCC" & Chr(27) & "EAccesso Valido" & vbCr, .tempo_fine = Date.Now.ToFileTimeUtc})
            d.ElaboraEInviaComando(New Messaggio("2#CCC"))
            Assert.True(Mostra(imp.Base, "Display: 2#CCC<ESC>E^ Accesso Negato<ESC>ETU "))
            ' risposta arrivata in ritardo: segnata con "^"
            attivi.Add("DDD-2", New Messaggio("2#DDD") With {.stato = Messaggio.StatoMessaggio.Timeout, .command = "2#DDD" & Chr(27) & "E* Accesso Negato" & vbCr})
            d.ElaboraEInviaComando(New Messaggio("2#DDD"))
            Assert.True(Mostra(imp.Base, "Display: 2#DDD<ESC>E^* Accesso Negato<CR>"))
            ' il web service non risponde entro PWS_timeout
            imp.Server.PWS_timeout = 300
            Dim nuovo As New Messaggio("2#EEE") With {.stato = Messaggio.StatoMessaggio.InElaborazione}
            ' ElaboraEInviaComando blocks until the call ends, so it runs on a background thread
            ' while the display is checked.
            Dim t As New Threading.Thread(Sub() d.ElaboraEInviaComando(nuovo)) With {.IsBackground = True}
            t.Start()
            Assert.True(Mostra(imp.Base, "Display: 2#EEE<ESC>ETimeout - Riprovare<ESC>[7q<ESC>[8q<CR>"))
            Assert.Equal(Messaggio.StatoMessaggio.Timeout, nuovo.stato)
            ' poi la chiamata fallisce: il messaggio lascia la tabella e la lettura seguente viene ricontrollata
            lento.Stop()
            ' Stopping lento makes the pending call fail; Join waits up to 10 s for the method to
            ' finish before the table is checked.
            Assert.True(t.Join(10000))
            Assert.False(attivi.ContainsKey("EEE-2"))
        End Using
    End Sub

    <Fact>
    Public Sub PistolaPerUdp()
        Using imp As New Impianto(WebServiceTests.AvviaWebService("111", "222"))
            Assert.Equal("La ricezione delle connessioni UDP è stata abilitata", imp.Server.elaborazioneComandoController({"UDPSTART"})(0))
            ' UDPSTART returns before serverUDP exists, so the reading is sent only once it is
            ' set.
            Attendi(Function() imp.Server.serverUDP IsNot Nothing)
            imp.Pistola.InviaLettura("111")
            Assert.True(Mostra(imp.Pistola, "Display (UDP): 3#111<ESC>EAccesso Valido<ESC>EACCESSO VALIDO<ESC>[6q<CR>"))
            imp.Server.elaborazioneComandoController({"UDPSTOP"})
            imp.Pistola.InviaLettura("222")
            ' Assert.False with a two-second wait: after UDPSTOP the reading must get no display
            ' at all.
            Assert.False(Mostra(imp.Pistola, "Display (UDP): 3#222", 2))
        End Using
    End Sub

    <Fact>
    Public Sub PistolaPerTcp()
        Using imp As New Impianto(WebServiceTests.AvviaWebService("111"))
            ' The second argument sends this reading over TCP rather than UDP, as the test name
            ' states.
            imp.Pistola.InviaLettura("111", True)
            Assert.True(Mostra(imp.Pistola, "Display: 3#111<ESC>EAccesso Valido<ESC>EACCESSO VALIDO<ESC>[6q<CR>"))
        End Using
    End Sub

End Class
