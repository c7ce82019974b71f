Imports System.Reflection
Imports System.Security.Principal

''' <summary>La finestra GALNORA Controller contro un server vero e i dispositivi sostitutivi.</summary>
Public Class WindowTests
    Inherits ConfigurazioneRipristinata

    ''' <summary>fMain collegata alla porta del server, aperta come la apre l'applicazione.</summary>
    Public Shared Function Apri(ByVal porta As Integer) As fMain
        ' My.MyApplication (AuthenticationMode.Windows) mette l'utente Windows sul thread della finestra
        Threading.Thread.CurrentPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
        Dim f As New fMain
        ' The port is written before Show, so whatever the form does as it opens already sees the
        ' server's port.
        f.txtPort.Text = porta
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Clicks the button, then waits until the result box no longer shows the "In attesa ..."
    ''' placeholder, because the outcome only replaces it later. It returns the final text, so a
    ''' test reads the real result and not the placeholder.
    ''' </summary>
    Private Shared Function Esito(ByVal box As TextBox, ByVal pulsante As Button) As String
        pulsante.PerformClick()
        Dialoghi.AttendiUI(Function() box.Text <> "In attesa ...")
        Return box.Text
    End Function

    <Fact>
    Public Sub AvvioEMenu()
        ' la guida si trova accanto al programma, qualunque sia la cartella corrente
        Environment.CurrentDirectory = IO.Path.GetTempPath()
        ' Using disposes in reverse order, so the Dialoghi helper goes first, then the form, and
        ' the Impianto with its server goes last.
        Using imp As New Impianto, f As fMain = Apri(imp.Server.portaTcp), d As New Dialoghi(f)
            Assert.Equal("Ferma Server", f.btnServer.Text)
            Assert.Equal("Ignora connessioni TCP", f.btnTCP.Text)
            Assert.Equal("Accetta connessioni UDP", f.btnUDP.Text)
            ' The device lists differ by group: Tornello1 is only in RENREVO, Base1 and Pistola1
            ' are only in PowerScan, and the web service group lists all three in that order.
            Assert.Equal({"Tornello1"}, f.cmbDeviceRENREVO.Items.Cast(Of String))
            Assert.Equal({"Base1", "Pistola1"}, f.cmbDevicePWS.Items.Cast(Of String))
            Assert.Equal({"Tornello1", "Base1", "Pistola1"}, f.cmbDeviceWS.Items.Cast(Of String))

            f.GuidaToolStripMenuItem.PerformClick()
            ' Dialoghi.Ultimo holds the last dialog as "title|text", so StartsWith checks the
            ' title and Contains checks the body.
            Assert.StartsWith("Guida|", d.Ultimo)
            Assert.Contains("PowerScan", d.Ultimo)
            f.InformazioniSuToolStripMenuItem.PerformClick()
            Assert.Contains("GALNORA Controller", d.Ultimo)
            Assert.StartsWith("Informazioni su ...|", d.Ultimo)

            ' Risposta sets the answer to the next dialog: with "No" the exit is refused and the
            ' form stays visible, and with "Yes" it closes.
            d.Risposta = "No"
            f.EsciToolStripMenuItem.PerformClick()
            Assert.Equal("Chiusura|Sei sicuro?", d.Ultimo)
            Assert.True(f.Visible)
            d.Risposta = "Yes"
            f.EsciToolStripMenuItem.PerformClick()
            Assert.False(f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub GruppoGalnoraController()
        Using imp As New Impianto, f As fMain = Apri(imp.Server.portaTcp), d As New Dialoghi(f)
            f.btnServerState.PerformClick()
            ' The server starts out accepting TCP, and each state button reports through a dialog
            ' titled "Gestione GALNORA - " plus the command.
            Assert.Equal("Gestione GALNORA - SERVERSTATE|Stato server: AccettaTCP", d.Ultimo)
            ' The TCP and UDP buttons toggle, and their caption always names the opposite action,
            ' so a second click restores the starting caption.
            f.btnTCP.PerformClick()
            Assert.Equal("Gestione GALNORA - TCPSTOP|La ricezione delle connessioni TCP è stata disabilitata", d.Ultimo)
            Assert.Equal("Accetta connessioni TCP", f.btnTCP.Text)
            f.btnTCPState.PerformClick()
            Assert.EndsWith("Le connessioni TCP vengono ignorate", d.Ultimo)
            f.btnTCP.PerformClick()
            Assert.Equal("Ignora connessioni TCP", f.btnTCP.Text)
            f.btnUDP.PerformClick()
            Assert.Equal("Ignora connessioni UDP", f.btnUDP.Text)
            f.btnUDPState.PerformClick()
            Assert.EndsWith("Le connessione UDP vengono accettate", d.Ultimo)
            f.btnUDP.PerformClick()
            Assert.Equal("Accetta connessioni UDP", f.btnUDP.Text)

            ' The devices button also toggles: the first click connects the server's devices
            ' (Base1 is checked), and the second disconnects them.
            f.btnServerDevices.PerformClick()
            Assert.EndsWith("La connessione con i dispositivi server è stata impostata", d.Ultimo)
            Assert.Equal("Disconnetti dai dispositi server", f.btnServerDevices.Text)
            Assert.True(imp.Server.GetDeviceByName("Base1").connected)
            f.btnServerDevices.PerformClick()
            Assert.EndsWith("I dispositivi server sono stati disconnessi", d.Ultimo)
            Assert.False(imp.Server.GetDeviceByName("Base1").connected)

            ' fermato il server, solo la connessione tenuta aperta dal gruppo TCP/IP può riavviarlo
            f.btnConnection.PerformClick()
            f.btnServer.PerformClick()
            Assert.EndsWith("Il server è stato fermato", d.Ultimo)
            Assert.Equal("Avvia Server", f.btnServer.Text)
            f.btnServer.PerformClick()
            Assert.EndsWith("Il server è stato avviato", d.Ultimo)
            Assert.Equal("Ferma Server", f.btnServer.Text)
            ' This click on btnConnection closes the connection opened before the server was
            ' stopped, and the state check that follows confirms the restarted server accepts TCP
            ' again.
            f.btnConnection.PerformClick()
            f.btnServerState.PerformClick()
            Assert.EndsWith("Stato server: AccettaTCP", d.Ultimo)
        End Using
    End Sub

    <Fact>
    Public Sub GruppoTcpIp()
        Using imp As New Impianto, f As fMain = Apri(imp.Server.portaTcp), d As New Dialoghi(f)
            f.btnConnection.PerformClick()
            ' The Send button is enabled only while the connection is open.
            Assert.True(f.btnSend.Enabled)
            f.btnSend.PerformClick()
            ' An empty message is not sent and raises a dialog instead.
            Assert.Equal("Inserire comando!|Inserire un comando da eseguire!", d.Ultimo)
            f.txtMessage.Text = "serverstate"
            f.btnSend.PerformClick()
            f.txtMessage.Text = "TCPSTATE"
            ' Calling the protected OnKeyDown through reflection simulates pressing Enter in the
            ' message box, which sends the command just as the Send button does.
            GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.txtMessage, {New KeyEventArgs(Keys.Return)})
            ' The log alternates "Inviato:" and "Ricevuto:" lines, and the commands appear in
            ' upper case even though "serverstate" was typed in lower case.
            Assert.Equal({"Inviato: SERVERSTATE", "Ricevuto: Stato server: AccettaTCP", "Inviato: TCPSTATE", "Ricevuto: Le connessione TCP vengono accettate"}, f.lbDialog.Items.Cast(Of String))
            f.txtMessage.Text = "quit"
            f.btnSend.PerformClick()
            ' After QUIT the Send button is disabled, and the QUIT entry is the fifth in the log,
            ' at index 4.
            Assert.False(f.btnSend.Enabled)
            Assert.Equal("Inviato: QUIT", f.lbDialog.Items(4))
            f.btnConnection.PerformClick()
            ' The two clicks leave the button on "Connect", and the wait confirms that the
            ' server's connection count drops back to 0.
            f.btnConnection.PerformClick()
            Assert.Equal("Connect", f.btnConnection.Text)
            Assert.True(Dialoghi.AttendiUI(Function() imp.Server.numConnessioni = 0))
        End Using
    End Sub

    <Fact>
    Public Sub GruppiRenrevoEPowerScan()
        Using imp As New Impianto, f As fMain = Apri(imp.Server.portaTcp)
            ' Before a device and then a command are chosen, the button only reports what is
            ' missing.
            Assert.Equal("Selezionare un dispositivo!", Esito(f.txtEsitoRENREVO, f.btnCommandRENREVO))
            f.cmbDeviceRENREVO.SelectedIndex = 0
            Assert.Equal("Selezionare un comando!", Esito(f.txtEsitoRENREVO, f.btnCommandRENREVO))
            Dim attesi As String() = {"Dispositivi pronto", "Reset dispositivo effettuato", "Apertura forzata", "Sbarra sbloccata", "Acknowledge inviato", "Test effettuato con successo", "Test effettuato con successo"}
            ' Runs all seven commands, indexes 0 to 6, in list order, and each one has its own
            ' expected message.
            For i As Integer = 0 To 6
                f.cmbCommandRENREVO.SelectedIndex = i
                Assert.Equal(attesi(i), Esito(f.txtEsitoRENREVO, f.btnCommandRENREVO))
            Next
            ' From the turnstile's log, keeps the lines starting with "Ricevuto", takes the fourth
            ' comma-separated field, drops its first four characters and parses the rest as an
            ' integer, giving one code per command in the same order.
            Assert.Equal({67, 255, 86, 255, 75, 86, 86}, imp.Tornello.Stampati.Where(Function(s) s.StartsWith("Ricevuto")).Select(Function(s) CInt(s.Split(","c)(3).Substring(4))))

            Assert.Equal("Selezionare un dispositivo!", Esito(f.txtEsitoPWS, f.btnCheckPWS))
            ' Index 1 is Pistola1, following the list order checked in AvvioEMenu. Reset is
            ' enabled for it, and choosing index 0 (Base1) disables reset again.
            f.cmbDevicePWS.SelectedIndex = 1
            Assert.Equal("Dispositivo pronto", Esito(f.txtEsitoPWS, f.btnCheckPWS))
            Assert.True(f.btnResetPWS.Enabled)
            Assert.Equal("Il dispositivo si sta riavviando", Esito(f.txtEsitoPWS, f.btnResetPWS))
            ' The reset reaches the scanner as a POST to its reboot form.
            Assert.Contains("Web: POST /Forms/reboot_1 Submit=Reboot", imp.Pistola.Stampati)
            f.cmbDevicePWS.SelectedIndex = 0
            Assert.False(f.btnResetPWS.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub GruppoWebService()
        ' Impianto's server gets the URL of a service that knows only ticket 1000000001.
        Using imp As New Impianto(WebServiceTests.AvviaWebService("1000000001")), f As fMain = Apri(imp.Server.portaTcp)
            imp.Server.serverMT.Passepartout = "00077270"
            Assert.Equal("Selezionare un dispositivo!", Esito(f.txtEsitoWS, f.btnValidate))
            f.cmbDeviceWS.SelectedIndex = 0
            Assert.Equal("Inserire un barcode!", Esito(f.txtEsitoWS, f.btnValidate))
            f.txtBarcode.Text = "10000-00001"
            ' The result box joins the array elements with no separator (status, message, third
            ' value), so StartsWith covers any further elements. Validating also rewrites the
            ' barcode without its dash, so "10000-00001" becomes "1000000001".
            Assert.StartsWith("1ACCESSO VALIDO1", Esito(f.txtEsitoWS, f.btnValidate))
            Assert.Equal("1000000001", f.txtBarcode.Text)
            ' A second validation of the same ticket gives status 0 and a third value of 0.
            Assert.StartsWith("0BIGLIETTO GIA' UTILIZZATO0", Esito(f.txtEsitoWS, f.btnValidate))
            ' Verify gives the same "NON IMPLEMENTATO" message as controlla called with False in
            ' WebServiceTests.
            Assert.StartsWith("0NON IMPLEMENTATO0", Esito(f.txtEsitoWS, f.btnVerify))
            f.txtBarcode.Text = "00077270"
            ' The passepartout set on serverMT above is answered as a passepartout, with a third
            ' value of 1.
            Assert.Equal("1PASSEPARTOUT1", Esito(f.txtEsitoWS, f.btnValidate))
            f.txtBarcode.Text = "5"
            Assert.Equal("9TEST OK1", Esito(f.txtEsitoWS, f.btnVerify))
        End Using
    End Sub

End Class
