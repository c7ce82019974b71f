Namespace RENREVO
''' <summary>
''' Represents one networked device reached at ip:port over TCP or UDP. For descriptions starting
''' with "Base", the TCP connection stays open, is read asynchronously and is watched by a
''' keep-alive thread. For other devices, each transaction connects, exchanges frames synchronously
''' and disconnects. Incoming barcode messages are answered through elaborazioneComandoPWS, which
''' races a per-message timeout thread, and repeats are tracked in the server's
''' MessaggiInElaborazione table.
''' </summary>
Public Class RenrevoDevice

#Region "variabili"
    'anagrafica
    Public ID As Integer
    Public ip As Net.IPAddress
    Public port As Integer
    Public description As String
    Public CodiceContenitore As String
    'statistiche
    Public ultimiLetti As New SortedList()
    ''' <summary>
    ''' Counters zeroed by the constructor, and by Azzera only when the device accepts the reset.
    ''' </summary>
    Public Entrati As Integer
    Public Usciti As Integer


    'operazionali
    Public server As RenrevoServerMT
    Public connection As Net.Sockets.TcpClient
    ''' <summary>
    ''' True once a connect has been confirmed by the one-byte write probe; Disconnetti clears it,
    ''' and so does the keep-alive when the link drops.
    ''' </summary>
    Public connected As Boolean = False
    ''' <summary>
    ''' Last connection error logged by MantieniConnessione; an identical error on the next retry is
    ''' not logged again, so a device that stays offline produces one warning rather than one per
    ''' second.
    ''' </summary>
    Public mantieniConnessioneLastMsg As String = ""
    ''' <summary>
    ''' Keep-alive loop flag: Connetti starts MantieniConnessione only while it is False and then
    ''' sets it True; Disconnetti sets it False so the loop ends after its current one-second sleep.
    ''' </summary>
    Public stato As Boolean
    ''' <summary>
    ''' Set when the keep-alive notices a lost link; while it is True, LetturaCompletata issues no
    ''' new BeginRead, and MantieniConnessione clears it after reconnecting.
    ''' </summary>
    Public newconn As Boolean = False
    ''' <summary>
    ''' Set when the link is lost while the local network is reported unavailable; on the next
    ''' attempt with the network back, MantieniConnessione posts a reboot form to the device and
    ''' waits 15 seconds before reconnecting.
    ''' </summary>
    Public rebootBase As Boolean = False

#End Region

    ''' <summary>
    ''' A single delegate reused for every BeginRead, so each completed read re-enters
    ''' LetturaCompletata.
    ''' </summary>
    Public callback As New AsyncCallback(AddressOf LetturaCompletata)
    ''' <summary>
    ''' Shared receive buffer of 65001 elements; each BeginRead asks for at most 65000 bytes, and
    ''' LetturaCompletata copies out what was read before re-arming, because the next read
    ''' overwrites it.
    ''' </summary>
    Public receiveBytes(65000) As Byte
    ''' <summary>
    ''' Running count of received messages and outgoing transactions; its value becomes the ID of
    ''' each PWS message and labels log lines and thread names.
    ''' </summary>
    Public numOperazioni As Integer
    ''' <summary>
    ''' Serializes the sends in EseguiTransazione and the message dispatch in EseguiTransazionePWS
    ''' on this device.
    ''' </summary>
    Public _lock As New Object()

    ''' <summary>
    ''' istanzia un nuovo RenrevoDevice
    ''' </summary>
    Public Sub New()
        Me.New(0, "0.0.0.0", 0, "", "", Nothing)
    End Sub

    ''' <summary>
    ''' istanzia un nuovo RenrevoDevice
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal ip As String, ByVal port As Integer, ByVal description As String, ByVal contenitore As String _
                   , ByVal server As RenrevoServerMT)
        Me.ID = id
        ' IPAddress.Parse throws FormatException for a malformed address, so construction fails
        ' instead of storing it.
        Me.ip = Net.IPAddress.Parse(ip)
        Me.port = port
        Me.description = description
        Me.CodiceContenitore = contenitore
        Me.Entrati = 0
        Me.Usciti = 0
        Me.server = server
        Me.numOperazioni = 0
    End Sub

    ''' <summary>
    ''' Completion handler for the asynchronous read on a connected base. It splits the received
    ''' bytes into PWS messages, numbers each one, marks it InElaborazione and handles it on its own
    ''' background thread, then re-arms the read. Any exception, including one from EndRead, is
    ''' logged, and the read is still re-armed unless newconn is set.
    ''' </summary>
    Public Sub LetturaCompletata(ByVal asyn As IAsyncResult)
        Try

            Dim r As Integer = connection.GetStream.EndRead(asyn)
            ' 0 byte: la base ha chiuso la connessione, la riapre il keep-alive
            If r = 0 Then Exit Sub
            ' Only the r bytes just read are copied (e.g. r = 42 gives a 42-byte array), so
            ' message threads never see later data written into receiveBytes.
            Dim letti(r - 1) As Byte
            Array.Copy(Me.receiveBytes, letti, r)
            ' One read may carry several messages; each one is numbered and handled separately.
            Dim messaggi As PWS.Messaggio() = PWS.Messaggio.GetMessaggi(letti)
            For Each pwsMessaggio As PWS.Messaggio In messaggi
                numOperazioni += 1
                pwsMessaggio.ID = numOperazioni
                server.Log("RenrevoDevice.LetturaCompletata |" & vbCrLf & " (op." & numOperazioni & ") [" & ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] Ricevuto: " & pwsMessaggio.ToString, TraceEventType.Information, 0)
                ' Setting InElaborazione before the thread starts is what lets timeoutThread and
                ' elaborazioneComandoPWS tell which of them finished first.
                pwsMessaggio.stato = PWS.Messaggio.StatoMessaggio.InElaborazione
                ' One thread per message, so a slow check does not delay other barcodes arriving
                ' in the same read.
                Dim t1 As New Threading.Thread(Sub() Me.ElaboraEInviaComando(pwsMessaggio))
                ' Example thread name: "Base 1@4 - op.17". The send methods put this name into
                ' their logs through CurrentThread.Name.
                t1.Name = Me.description & "@" & Me.ID & " - op." & pwsMessaggio.ID
                ' Background threads do not keep the process alive at exit.
                t1.IsBackground = True
                t1.Start()
            Next
        Catch ex As Exception
            server.Log("RenrevoDevice.LetturaCompletata |" & ex.Message, TraceEventType.Warning, 0)
        End Try
        If Me.newconn Then
            'funzione disabilitata con questo if
            'utilizzata in precedenza per ricreare la connessione per gestire il freeze delle centraline
        Else
            Try
                ' A failure here is ignored; the keep-alive detects the dead link and arms a new
                ' read after reconnecting.
                Me.connection.GetStream.BeginRead(Me.receiveBytes, 0, 65000, Me.callback, vbNull)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Chooses the reply for one received barcode by looking up an earlier message with the same
    ''' barcode and source in MessaggiInElaborazione (key barcode-source, e.g. "123-A1"). Depending
    ''' on the earlier message's state, it resends that message's stored reply, rewrites and resends
    ''' it, tells the reader the request is still in progress, or registers this message and runs
    ''' the real check against a timeout thread.
    ''' </summary>
    Public Sub ElaboraEInviaComando(ByVal m As PWS.Messaggio)
        Dim mexConScarto As String

        'controllo messaggi ricevuti in precedenza (per apertura a impulso della base)
        Dim old_m As New PWS.Messaggio
        Dim trovato As Boolean
        SyncLock server.MessaggiInElaborazione
            ' The table is shared by every device's threads, so each read and write of it happens
            ' under a lock on the table itself.
            trovato = server.MessaggiInElaborazione.TryGetValue(m.barcode & "-" & m.source, old_m)
        End SyncLock
        ' The earlier result is ready but has not been delivered (Elaborato after a timeout, or
        ' NonInviato after a failed send): resend the stored reply and record whether it went out.
        If trovato AndAlso _
            old_m.source = m.source AndAlso _
            (old_m.stato = PWS.Messaggio.StatoMessaggio.Elaborato OrElse old_m.stato = PWS.Messaggio.StatoMessaggio.NonInviato) Then
            SyncLock old_m
                ' tempo_fine is in 100-ns file-time ticks, so dividing the difference by 10000
                ' gives milliseconds when tempo_inizio uses the same unit; e.g. 25,000,000 ticks
                ' become 2500.
                m.tempo_fine = Date.Now.ToFileTimeUtc
                m.tempo = (m.tempo_fine - m.tempo_inizio) / 10000
                old_m.tempo = m.tempo
                If Me.InviaComandoPWS(old_m) = 0 Then
                    m.stato = PWS.Messaggio.StatoMessaggio.Salvato
                Else
                    m.stato = PWS.Messaggio.StatoMessaggio.NonInviato
                End If
                old_m.stato = m.stato
            End SyncLock
        ElseIf Not old_m Is Nothing AndAlso _
            old_m.source = m.source AndAlso _
            (old_m.stato = PWS.Messaggio.StatoMessaggio.Salvato OrElse old_m.stato = PWS.Messaggio.StatoMessaggio.Timeout) Then
            ' The earlier message from the same source was already delivered or timed out. A valid
            ' access seen a second time becomes a denial that shows when the first access ended;
            ' any other earlier reply is resent marked with a caret.
            SyncLock old_m
                If old_m.command.Contains("Accesso Valido") Then
                    m.tempo_fine = Date.Now.ToFileTimeUtc
                    m.tempo = (m.tempo_fine - m.tempo_inizio) / 10000
                    old_m.tempo = m.tempo
                    ' The end time of the earlier message, in local time, is written as
                    ' day/month/year hour:minute:second without zero padding, so minute 7 appears
                    ' as ":7".
                    Dim dataScarto = Date.FromFileTimeUtc(old_m.tempo_fine).ToLocalTime
                    old_m.command = old_m.source & "#" & old_m.barcode & PWS.Messaggio.ESC & "E^ Accesso Negato" & PWS.Messaggio.ESC & "E" & _
                        "TU " & dataScarto.Day & "/" & dataScarto.Month & "/" & dataScarto.Year & " " & dataScarto.Hour & ":" & dataScarto.Minute & ":" & dataScarto.Second & _
                        IIf(server.sound, PWS.Messaggio.ESC & "[4q", "") & PWS.Messaggio.ESC & "[7q" & PWS.Messaggio.ESC & "[8q" & vbCr
                    InviaComandoPWS(old_m)
                Else
                    'modifica messaggio arrivato in ritardo, inserendo "rilevato In Tempo" se non presente
                    m.tempo_fine = Date.Now.ToFileTimeUtc
                    m.tempo = (m.tempo_fine - m.tempo_inizio) / 10000
                    old_m.tempo = m.tempo
                    ' The caret goes two characters into the first ESC & "E" marker. A reply
                    ' already marked "* " by the timeout path becomes "^* ", one without that mark
                    ' gets "^ ", and one that already carries "^" is resent unchanged.
                    If Not old_m.command.Contains(PWS.Messaggio.ESC & "E^") AndAlso old_m.command.Contains(PWS.Messaggio.ESC & "E* ") Then
                        old_m.command = old_m.command.Insert(old_m.command.IndexOf(PWS.Messaggio.ESC & "E") + 2, "^")
                    ElseIf Not old_m.command.Contains(PWS.Messaggio.ESC & "E^") Then
                        old_m.command = old_m.command.Insert(old_m.command.IndexOf(PWS.Messaggio.ESC & "E") + 2, "^ ")
                    End If
                    InviaComandoPWS(old_m)
                End If
            End SyncLock
        ElseIf Not old_m Is Nothing AndAlso _
                (old_m.stato = PWS.Messaggio.StatoMessaggio.Nuovo OrElse old_m.stato = PWS.Messaggio.StatoMessaggio.InElaborazione OrElse _
                                             old_m.stato = PWS.Messaggio.StatoMessaggio.ElaboratoInTempo OrElse _
                                                (old_m.stato = PWS.Messaggio.StatoMessaggio.Timeout AndAlso old_m.source <> m.source)) Then
            'avviso che la base è ancora in elaborazione in tempo apertura a impulso70 sec > can2(65 sec) + timeout(5sec)
            'modifica  messaggio con stato "ElaboratoInTempo"
            m.command = m.source & "#" & m.barcode & PWS.Messaggio.ESC & "E** In elaborazione" & IIf(server.sound, PWS.Messaggio.ESC & "[4q", "") & PWS.Messaggio.ESC & "[7q" & PWS.Messaggio.ESC & "[8q" & vbCr
            m.tempo_fine = Date.Now.ToFileTimeUtc
            m.tempo = (m.tempo_fine - m.tempo_inizio) / 10000
            ' Reached when the earlier message is still Nuovo, InElaborazione or ElaboratoInTempo,
            ' or timed out on another source. The in-progress notice goes only to this message and
            ' is not stored, so the earlier message keeps the slot and its own reply.
            InviaComandoPWS(m)

        ElseIf old_m Is Nothing OrElse old_m.stato <> PWS.Messaggio.StatoMessaggio.Timeout Then
            'aggiunge messaggio alla tabella degli "in Elaborazione"
            SyncLock server.MessaggiInElaborazione
                ' There is no earlier message, or one that is not Timeout and that no branch above
                ' took. This message takes the slot for its key and replaces any earlier entry.
                server.MessaggiInElaborazione(m.barcode & "-" & m.source) = m
            End SyncLock
            ' The timeout thread and the check below run in parallel; whichever moves the state
            ' away from InElaborazione first, under a lock on m, decides who answers.
            Dim t1 As New Threading.Thread(Sub() timeoutThread(m))
            t1.Name = Me.description & "-timeout-op(" & m.ID & ")"
            t1.IsBackground = True
            t1.Start()
            'chiama funzione
            mexConScarto = Me.elaborazioneComandoPWS(m)

            ' The timeout won and the reader already received a timeout notice. A late result is
            ' kept as Elaborato with "* " inserted into its marker, so the next scan of the same
            ' barcode gets it through the first branch; with no result, the slot is freed.
            If m.stato = PWS.Messaggio.StatoMessaggio.Timeout Then
                SyncLock m
                    If Not mexConScarto Is Nothing Then
                        m.stato = PWS.Messaggio.StatoMessaggio.Elaborato
                        m.command = mexConScarto.Insert(mexConScarto.IndexOf(PWS.Messaggio.ESC & "E") + 2, "* ")
                        m.tempo_fine = Date.Now.ToFileTimeUtc
                        m.tempo = (m.tempo_fine - m.tempo_inizio) / 10000
                    Else
                        SyncLock server.MessaggiInElaborazione
                            server.MessaggiInElaborazione.Remove(m.barcode & "-" & m.source)
                        End SyncLock
                    End If

                End SyncLock
            ElseIf m.stato = PWS.Messaggio.StatoMessaggio.ElaboratoInTempo Then
                ' The check won, so the reply is sent now. Valid accesses and dated denials stay
                ' in the table so the second branch can catch a repeat scan; other replies free
                ' the slot so the barcode is checked afresh next time.
                SyncLock m
                    If Not mexConScarto Is Nothing Then
                        m.tempo_fine = Date.Now.ToFileTimeUtc
                        m.tempo = (m.tempo_fine - m.tempo_inizio) / 10000
                        If InviaComandoPWS(m) = 0 Then
                            m.stato = PWS.Messaggio.StatoMessaggio.Salvato
                        Else
                            m.stato = PWS.Messaggio.StatoMessaggio.NonInviato
                        End If
                        If Not (m.command.Contains("Accesso Valido") OrElse (m.command.Contains("Accesso Negato") And m.command.Contains(PWS.Messaggio.ESC & "ETU"))) Then
                            SyncLock server.MessaggiInElaborazione
                                server.MessaggiInElaborazione.Remove(m.barcode & "-" & m.source)
                            End SyncLock
                        End If
                    Else
                        SyncLock server.MessaggiInElaborazione
                            server.MessaggiInElaborazione.Remove(m.barcode & "-" & m.source)
                        End SyncLock

                    End If
                End SyncLock
            End If
        End If
        old_m = Nothing
    End Sub

    ''' <summary>
    ''' Waits PWS_timeout milliseconds. If the message is still InElaborazione, it switches it to
    ''' Timeout, records the elapsed time and sends the reader a timeout notice; if the check has
    ''' already set another state, nothing happens. Exceptions are swallowed.
    ''' </summary>
    Public Sub timeoutThread(ByRef m As PWS.Messaggio)
        Threading.Thread.Sleep(Me.server.PWS_timeout)
        Try
            ' Locking m makes this test-and-set atomic with the matching block in
            ' elaborazioneComandoPWS.
            SyncLock m
                If m.stato = PWS.Messaggio.StatoMessaggio.InElaborazione Then
                    m.stato = PWS.Messaggio.StatoMessaggio.Timeout
                    m.tempo_fine = Date.Now.ToFileTimeUtc
                    m.tempo = (m.tempo_fine - m.tempo_inizio) / 10000
                    m.command = m.source & "#" & m.barcode & PWS.Messaggio.ESC & "ETimeout - Riprovare" & IIf(server.sound, PWS.Messaggio.ESC & "[4q", "") & PWS.Messaggio.ESC & "[7q" & PWS.Messaggio.ESC & "[8q" & vbCr
                    InviaComandoPWS(m)
                    server.Log("RenrevoDevice.timeoutThread |" & vbCrLf & "TIMEOUT! [" & Me.ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] " & Threading.Thread.CurrentThread.Name & ": " & m.tempo, TraceEventType.Warning, 0)
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' disconnette
    ''' </summary>
    Public Sub Disconnetti()
        ' Acts only when the one-byte write probe succeeds; clearing stato ends the keep-alive
        ' loop after its current sleep.
        If Me.TCPClientCollegato Then
            Me.stato = False
            connection.Close()
            server.Log("RenrevoDevice.Disconnetti |" & vbCrLf & " Connessione con " & Me.description & " chiusa", TraceEventType.Information, 0)
            connected = False
        End If
    End Sub

    ''' <summary>
    ''' mantiene connessione
    ''' </summary>
    Public Sub MantieniConnessione(ByRef obj)
        ' Keep-alive loop for a base, started by Connetti on its own thread with obj set to this
        ' same device. Once a second it runs a TCP write probe and a ping. When either fails, it
        ' drops the connection (logging only on the change from connected) and, if the network is
        ' available, reconnects and re-arms the asynchronous read. It runs until stato becomes
        ' False.
        Dim dev As RenrevoDevice = CType(obj, RenrevoDevice)
        Do While Me.stato
            System.Threading.Thread.Sleep(1000)
            ' Or, unlike OrElse, evaluates both probes, so the device is pinged every second even
            ' when the TCP probe already failed.
            If Not dev.TCPClientCollegato Or Not dev.Collegato Then 'se non è collegato fisicamente (se base2 c'è solo nt=true in elab sse ack, invia ack e nn c'è più rumore sulla linea)
                If dev.connected Then
                    dev.server.Log("RenrevoDevice.MantieniConnessione |" & vbCrLf & " Connessione con " & dev.description & " interrotta", TraceEventType.Information, 0)
                    ' Dropping the client and setting newconn stops LetturaCompletata from
                    ' re-arming a read on the old stream.
                    dev.connection = Nothing
                    dev.connected = False
                    dev.newconn = True

                    dev.server.Log("RenrevoDevice.MantieniConnessione |" & vbCrLf & " Tenattivo di ristabilire la connessione con " & dev.description, TraceEventType.Information, 0)
                    If Not My.Computer.Network.IsAvailable Then
                        rebootBase = True
                    End If

                End If

                'my.computer.network.ping o me.collegato non ritornano True solo con my.computer.network.ping o isavilable è true eccetto quando viene scollegata/o-rebootata la base senza il reboot da serviceMT, controllo TCP per tenere anche in conto il caso i cui il ping va in onda empre e tcp connection no.
                If My.Computer.Network.IsAvailable Then
                    Try

                        ' The reboot is requested with a form POST to the device's web interface,
                        ' and 15 seconds are allowed before the TCP connect.
                        If rebootBase Then
                            Using client As Net.WebClient = New Net.WebClient
                                Dim values As New Collections.Specialized.NameValueCollection
                                Dim URI As String = "http://" & dev.ip.ToString & "/Forms/reboot_1"

                                values.Add("Submit", "Reboot")

                                client.UploadValues(URI, "POST", values)
                                rebootBase = False
                            End Using
                            System.Threading.Thread.Sleep(15000)
                        End If

                        ' Each attempt uses a fresh TcpClient; a failed one is closed and cleared
                        ' in the Catch, so the next second starts clean.
                        dev.connection = New Net.Sockets.TcpClient
                        dev.connection.Connect(Me.ip, Me.port)
                        ' The write probe and Connected must both agree before the link counts as
                        ' restored.
                        If Me.TCPClientCollegato And connection.Connected Then
                            dev.server.Log("RenrevoDevice.MantieniConnessione |" & vbCrLf & " Connessione con " & dev.description & " ristabilita", TraceEventType.Information, 0)
                            Me.connected = True
                            dev.newconn = False
                            ' Arming the read here restarts the receive chain that
                            ' LetturaCompletata stopped while newconn was set.
                            Me.connection.GetStream.BeginRead(Me.receiveBytes, 0, 65000, Me.callback, vbNull)
                        End If
                    Catch ex As Exception
                        If Not dev.connection Is Nothing Then dev.connection.Close()
                        dev.connection = Nothing
                        ' Identical consecutive errors are logged once; a different message
                        ' replaces the stored one and is logged.
                        If Not dev.mantieniConnessioneLastMsg = "RenrevoDevice.MantieniConnessione |" & vbCrLf & " Errore connessione con " & Me.description & ": " & ex.Message Then
                            dev.mantieniConnessioneLastMsg = "RenrevoDevice.MantieniConnessione |" & vbCrLf & " Errore connessione con " & Me.description & ": " & ex.Message
                            dev.server.Log(dev.mantieniConnessioneLastMsg, TraceEventType.Warning, 0)
                        End If

                    End Try
                End If
            End If
        Loop
    End Sub

    ''' <summary>
    ''' With confirm True, replaces the TcpClient and connects. Base devices get a verified
    ''' connection, a single keep-alive thread and an armed asynchronous read; other devices just
    ''' connect synchronously and are read by the transaction methods. With confirm False, the
    ''' current client is closed.
    ''' </summary>
    Public Sub Connetti(ByVal confirm As Boolean)
        If confirm Then
            If Not Me.connection Is Nothing Then Me.connection.Close()
            Me.connection = New Net.Sockets.TcpClient
            If description.StartsWith("Base") Then
                Try
                    ' A connect exception is logged and leaves connected unchanged; the keep-alive
                    ' started below keeps retrying.
                    Me.connection.Connect(Me.ip, Me.port)
                    If TCPClientCollegato() Then
                        server.Log("RenrevoDevice.Connetti |" & vbCrLf & " Connessione con " & Me.description & " effettuata", TraceEventType.Information, 0)
                        Me.connected = True
                    Else
                        server.Log("RenrevoDevice.Connetti |" & vbCrLf & " Impossibile effettuare la connessione con " & Me.description, TraceEventType.Information, 0)
                        Me.connection = Nothing
                        Me.connected = False
                    End If
                Catch ex As Exception
                    server.Log("RenrevoDevice.Connetti |" & vbCrLf & " Errore connessione con " & Me.description & ": " & ex.Message, TraceEventType.Warning, 0)
                End Try


                ' un keep-alive solo: quello già avviato resta finché stato è True
                If Not Me.stato Then
                    Me.stato = True
                    Dim threadConnessione As New Threading.Thread(Sub() MantieniConnessione(Me))
                    threadConnessione.Name = Me.description
                    threadConnessione.IsBackground = True
                    threadConnessione.Start()
                End If
                ' The read is armed only after a verified connect; otherwise the keep-alive arms
                ' it on reconnection.
                If Me.connected Then
                    Me.connection.GetStream.BeginRead(Me.receiveBytes, 0, 65000, Me.callback, vbNull)
                End If

            Else
                'Se DEVICE_ID non è una base
                connection.Connect(Me.ip, Me.port)
            End If
        Else
            connection.Close()
        End If
    End Sub

#Region "Metodi per colloquio con RENREVO"

    ''' <summary>
    ''' Pings the device once: True only for an IPStatus.Success reply, and False when Send throws.
    ''' </summary>
    Public Function Collegato() As Boolean
        Dim pinger As New Net.NetworkInformation.Ping
        Dim reply As Net.NetworkInformation.PingReply = Nothing
        Try
            reply = pinger.Send(Me.ip)
        Catch ex As Exception
            Return False
        Finally
            pinger.Dispose()
        End Try
        If reply.Status = Net.NetworkInformation.IPStatus.Success Then
            Return True

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Write probe: sends one zero byte (the first of the two-element array) with a 10 ms write
    ''' timeout and returns True if the write does not throw; a missing connection also gives False
    ''' through the exception. The device therefore receives a zero byte at every keep-alive cycle.
    ''' </summary>
    Public Function TCPClientCollegato() As Boolean
        Try
            Dim sendBytes(1) As Byte
            Me.connection.GetStream.WriteTimeout = 10
            Me.connection.GetStream.Write(sendBytes, 0, 1)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Esegue una transazione (sendMessage + getMessage) con il RenrevoDevice
    ''' </summary>
    ''' <param name="fnc">id funzione </param>
    ''' <param name="dlen">lunghezza (caratteri) del messaggio</param>
    ''' <param name="data">messaggio</param>
    ''' <returns> 0 se la transazione si è svolta correttamente, un valore positivo altrimenti</returns>
    ''' <remarks></remarks>
    Public Function EseguiTransazione(ByVal fnc As Byte, ByVal dlen As Byte, ByVal data As String) As Integer
        Dim rc As Integer = 0
        ' Wraps fnc, dlen and the converted data in a Messaggio addressed from server.ID to this
        ' device. It is sent under _lock so concurrent transactions on one device go out in turn,
        ' and non-base devices are disconnected afterwards.
        Dim messaggio As New Messaggio(2, Me.ID, server.ID, fnc, dlen, Messaggio.String2Byte(data))
        SyncLock _lock

            numOperazioni += 1
            rc = InviaComandoRENREVO(messaggio)
        End SyncLock
        If Not description.StartsWith("Base") AndAlso Not connection Is Nothing AndAlso connection.Connected Then Connetti(False)

        Return rc
    End Function

    ''' <summary>
    ''' invia un Messaggio al RenrevoDevice 
    ''' </summary>
    ''' <param name="mex_OUT">il Messaggio da inviare</param>
    ''' <returns>0 se l'invio e' andato bene, un valore positivo altrimenti</returns>
    Public Function InviaComandoRENREVO(ByVal mex_OUT As Messaggio) As Integer
        ' Sends the frame and then polls for a reply for up to server.timeout milliseconds in 20
        ' ms steps, reading at most one frame. An exception triggers one reconnect-and-retry.
        Dim rc As Integer = 0
        Dim i As Integer = 0
        Dim mex_IN As Messaggio
        Dim pacchetto() As Byte = mex_OUT.ToPacchettoDati
        ' The loop repeats only when the previous attempt threw and i is 1: success resets i to 0
        ' and exits, and a second exception makes i 2 and stops it.
        Do
            Try
                ' Connects on demand, so the first send to a non-base device opens its connection
                ' here.
                If connection Is Nothing OrElse Not connection.Connected Then Connetti(True)
                Dim stream As Net.Sockets.NetworkStream = connection.GetStream

                stream.Write(pacchetto, 0, pacchetto.Length)
                i = 0
                server.Log("RenrevoDevice.InviaComandoRENREVO |" & vbCrLf & " (op." & numOperazioni & ") [" & ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] Ha inviato a " & Threading.Thread.CurrentThread.Name & ": " & mex_OUT.ToString, TraceEventType.Information, 0)
                ' ti counts down the wait; e.g. server.timeout = 1000 allows 50 polls of 20 ms,
                ' and server.timeout - ti in the logs is the elapsed wait.
                Dim ti As Integer = server.timeout
                Do
                    If stream Is Nothing Then
                        ti = 0
                    ElseIf stream.DataAvailable Then
                        Dim inStream() As Byte = New [Byte](0 To connection.ReceiveBufferSize - 1) {}
                        Messaggio.LeggiFrame(stream, inStream, connection.ReceiveBufferSize)
                        mex_IN = New Messaggio(inStream)
                        ' An ACK, or a CHECK reply with at least 2 data bytes to a CHECK request,
                        ' keeps rc at 0; any other frame sets rc to -1. Reading any frame ends the
                        ' wait by setting ti to 0.
                        If mex_IN.fnc = Asc("K") Then
                            server.Log("RenrevoDevice.InviaComandoRENREVO |" & vbCrLf & " (op." & numOperazioni & ") [" & ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] Ricevuto ACK (" & server.timeout - ti & "): " & mex_IN.ToString, TraceEventType.Information, 0)
                        ElseIf mex_OUT.fnc = Asc("C") And mex_IN.fnc = Asc("C") And mex_IN.dlen >= 2 Then
                            server.Log("RenrevoDevice.InviaComandoRENREVO |" & vbCrLf & " (op." & numOperazioni & ") [" & ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] Ricevuto CHECK (" & server.timeout - ti & "): " & mex_IN.ToString, TraceEventType.Information, 0)
                        Else
                            server.Log("RenrevoDevice.InviaComandoRENREVO |" & vbCrLf & " (op." & numOperazioni & ") [" & ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] Ricezione imprevista (" & server.timeout - ti & "):" & mex_IN.ToString, TraceEventType.Information, 0)
                            rc = -1
                        End If
                        ti = 0
                    Else
                        Threading.Thread.Sleep(20)
                        ti -= 20
                        ' nessuna risposta entro il timeout (la risposta di una base collegata va alla sua lettura asincrona)
                        If ti <= 0 AndAlso Not description.StartsWith("Base") Then rc = 1
                    End If
                Loop While ti > 0
            Catch ex As Exception
                i += 1
                server.Log("RenrevoDevice.InviaComandoRENREVO |" & vbCrLf & " (op." & numOperazioni & ") Invia comando (" & i & "): " & ex.Message, TraceEventType.Warning, 0)
                If Not connection Is Nothing Then Connetti(False)
                connection = Nothing
            End Try
        Loop While i > 0 And i < 2
        ' After the loop, i is nonzero only when both attempts threw, giving rc = 2; otherwise the
        ' rc from the reply handling stands.
        If i > 0 Then rc = i
        Return rc
    End Function

    ''' <summary>
    ''' invia un pwsMessaggio al RenrevoDevice 
    ''' </summary>
    ''' <param name="m">il pwsMessaggio da inviare</param>
    ''' <returns>0 se l'invio e' andato bene, un valore positivo altrimenti</returns>
    Public Function InviaComandoPWS(ByVal m As PWS.Messaggio) As Integer
        ' Writes the ASCII bytes of m.command on the existing TCP stream without reconnecting.
        ' Returns 0 on success, or 1 after logging the exception (e.g. when connection is
        ' Nothing); characters outside ASCII are encoded as '?'.
        Dim rc As Integer = 0
        Dim stream As Net.Sockets.NetworkStream
        Dim sendBytes() As [Byte] = Text.Encoding.ASCII.GetBytes(m.command)

        Try
            stream = connection.GetStream

            stream.Write(sendBytes, 0, sendBytes.Length)
            rc = 0
            server.Log("RenrevoDevice.InviaComandoPWS |" & vbCrLf & " (op." & numOperazioni & ") [" & Me.ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] Ha inviato a " & Threading.Thread.CurrentThread.Name & ": " & m.command, TraceEventType.Information, 0)

        Catch ex As Exception
            rc += 1
            server.Log("RenrevoDevice.InviaComandoPWS |" & vbCrLf & " (op." & numOperazioni & ") Invia comando (" & rc & "): " & ex.Message, TraceEventType.Warning, 0)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Invia comando Apertura da passepartout
    ''' </summary>
    ''' <returns>0 se l'invio e' andato bene, un valore positivo altrimenti</returns>
    Public Function Apri() As Integer
        Return EseguiTransazione(Asc("V"), 2, "%17-5")
    End Function

    ''' <summary>
    ''' Get Ingressi
    ''' </summary>
    ''' <returns>0 se l'invio e' andato bene, un valore positivo altrimenti</returns>
    Public Function Check() As Integer
        ' CHECK request with no data; InviaComandoRENREVO accepts a 'C' reply with dlen of at
        ' least 2 as its answer.
        Return EseguiTransazione(Asc("C"), 0, "")
    End Function

    ''' <summary>
    ''' Azzera Entrati/Usciti
    ''' </summary>
    ''' <returns>0 se l'invio e' andato bene, un valore positivo altrimenti</returns>
    Public Function Azzera() As Integer
        ' The local counters are cleared only when the transaction returns 0, so a failed send or
        ' an unexpected reply (-1) leaves them unchanged.
        Dim rc As Integer = EseguiTransazione(Asc("v"), 1, "%68")
        If rc = 0 Then
            Entrati = 0
            Usciti = 0
        End If
        Return rc
    End Function

    ''' <summary>
    ''' All Counters
    ''' </summary>
    Public Sub AllineaContatori()
        ' Sends one request frame, reads one reply frame synchronously without the timeout loop of
        ' InviaComandoRENREVO, and passes it to the server's elaborazioneComandoRENREVO. Non-base
        ' devices are disconnected afterwards; any exception is only logged.
        Try
            Dim request As New Messaggio(2, ID, server.ID, 118, 1, New [Byte]() {48})
            Dim ByteToSend() As [Byte] = request.ToPacchettoDati

            If connection Is Nothing OrElse Not connection.Connected Then Connetti(True)
            Dim stream As Net.Sockets.NetworkStream = connection.GetStream

            stream.Write(ByteToSend, 0, ByteToSend.Length)

            Dim outstream() As Byte = New [Byte](0 To connection.ReceiveBufferSize) {}
            Messaggio.LeggiFrame(stream, outstream, connection.ReceiveBufferSize)

            Dim response As New Messaggio(outstream)
            server.elaborazioneComandoRENREVO(response)

            If Not description.StartsWith("Base") AndAlso Not connection Is Nothing AndAlso connection.Connected Then Connetti(False)

        Catch ex As Exception
            server.Log("RenrevoDevice.AllineaContatori |" & vbCrLf & " " & ex.Message, TraceEventType.Warning, 0)

        End Try
    End Sub

    ''' <summary>
    ''' Restituisce una stringa che identifica il RenrevoDevice
    ''' </summary>
    ''' <returns>una stringa che identifica il RenrevoDevice, ovvero [ID - description]</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        ' e.g. ID 4 with description "Base 1" gives "4 - Base 1".
        Return ID & " - " & description
    End Function
#End Region

#Region "metodi per elaborazione comandi riveduta"
    'comandi ricevuti
    Public Function elaborazioneComandoPWS(ByRef mex_IN As PWS.Messaggio) As String
        ' Gets a verdict on the barcode from serverMT.controlla, or a fixed positive one when
        ' autoOK is set, and builds the reply for the reader. ris(0) selects the text: 1 for a
        ' valid access, 9 for a message taken from ris(1), anything else for a denial. The reply
        ' is stored on the message only if the timeout has not yet fired, and it is returned
        ' either way so the caller can keep a late result.
        Dim ris() As Object
        Dim comandoPWS As String = Nothing
        Try
            If Me.server.autoOK Then
                ris = {1, "autoOK", 1}
            Else
                ris = server.serverMT.controlla(mex_IN.barcode, 0, Me.description, 0, True)
                ' The last element of the result is added to the message time; with autoOK this
                ' step is skipped.
                mex_IN.tempo += ris(ris.Length - 1)
            End If


            ' If controlla returns Nothing or throws, comandoPWS stays Nothing, and callers treat
            ' the message as having no result.
            If Not ris Is Nothing Then

                If ris(0) = 1 Then
                    ' e.g. source "3", barcode "ABC" and ris(1) "X" give "3#ABC", ESC, "EAccesso
                    ' Valido", ESC, "EX", the sound codes if enabled, then ESC "[6q" and a
                    ' carriage return; when ris(1) is "PASSEPARTOUT", the barcode and its marker
                    ' are left out.
                    comandoPWS = _
                    mex_IN.source & "#" & _
                    IIf(ris(1).ToString = "PASSEPARTOUT", "", mex_IN.barcode & PWS.Messaggio.ESC & "E") & "Accesso Valido" & PWS.Messaggio.ESC & "E" & ris(1).ToString & _
                    IIf(server.sound, PWS.Messaggio.ESC & "[1q" & PWS.Messaggio.ESC & "[0q" & PWS.Messaggio.ESC & "[0q", "") & PWS.Messaggio.ESC & "[6q" & vbCr
                ElseIf ris(0) = 9 Then
                    comandoPWS = _
                    mex_IN.source & "#" & mex_IN.barcode & PWS.Messaggio.ESC & "E" & ris(1).ToString & _
                    IIf(server.sound, PWS.Messaggio.ESC & "[1q" & PWS.Messaggio.ESC & "[0q" & PWS.Messaggio.ESC & "[0q", "") & PWS.Messaggio.ESC & "[6q" & vbCr
                Else
                    comandoPWS = _
                    mex_IN.source & "#" & mex_IN.barcode & PWS.Messaggio.ESC & "EAccesso Negato" & PWS.Messaggio.ESC & "E" & ris(1).ToString & _
                    IIf(server.sound, PWS.Messaggio.ESC & "[4q", "") & PWS.Messaggio.ESC & "[7q" & PWS.Messaggio.ESC & "[8q" & vbCr
                End If

            End If

        Catch ex As Exception
            server.Log("RenrevoDevice.elaborazioneComandoPWS |" & vbCrLf & " " & ex.Message, TraceEventType.Warning, 0)
        End Try

        ' This uses the lock shared with timeoutThread. If the message is still InElaborazione,
        ' the check won and the message becomes ElaboratoInTempo; if it is already Timeout, the
        ' state is left for ElaboraEInviaComando.
        SyncLock mex_IN
            If mex_IN.stato = PWS.Messaggio.StatoMessaggio.InElaborazione Then
                mex_IN.stato = PWS.Messaggio.StatoMessaggio.ElaboratoInTempo
                mex_IN.command = comandoPWS
            End If
        End SyncLock
        Return comandoPWS
    End Function

    'TCP - multithread
    Public Sub EseguiTransazionePWS()
        ' Synchronous counterpart of LetturaCompletata: one blocking Read, then each parsed
        ' message is numbered and handled on its own thread under _lock. For a non-base device it
        ' waits for those threads, disconnects and decrements the server's connection count, so
        ' the connection stays open until each reply has been sent.
        Try
            Dim stream As Net.Sockets.NetworkStream = connection.GetStream
            Dim outstream() As Byte = New [Byte](0 To connection.ReceiveBufferSize - 1) {}
            Dim r As Integer = stream.Read(outstream, 0, connection.ReceiveBufferSize)

            Dim mex_IN As PWS.Messaggio() = PWS.Messaggio.GetMessaggi(outstream)
            Dim avviati As New List(Of Threading.Thread)
            SyncLock _lock
                For Each pwsMessaggio As PWS.Messaggio In mex_IN
                    numOperazioni += 1
                    pwsMessaggio.ID = numOperazioni
                    server.Log("RenrevoDevice.EseguiTransazionePWS |" & vbCrLf & " (op." & numOperazioni & ") [" & Me.ID & "-" & CType(connection.Client.LocalEndPoint, Net.IPEndPoint).Port & "-" & CType(connection.Client.RemoteEndPoint, Net.IPEndPoint).Port & "] Ricevuto: " & pwsMessaggio.ToString, TraceEventType.Information, 0)
                    pwsMessaggio.stato = PWS.Messaggio.StatoMessaggio.InElaborazione
                    Dim t1 As New Threading.Thread(Sub() Me.ElaboraEInviaComando(pwsMessaggio))
                    t1.Name = Me.description & "@" & Me.ID & " - op." & pwsMessaggio.ID
                    t1.IsBackground = True
                    t1.Start()
                    avviati.Add(t1)
                Next
                If Not description.StartsWith("Base") AndAlso Not connection Is Nothing AndAlso connection.Connected Then
                    ' Join comes before Connetti(False) because the worker threads send their
                    ' replies over this connection.
                    avviati.ForEach(Sub(t) t.Join())
                    Connetti(False)
                    ' Interlocked keeps the shared counter consistent when several devices finish
                    ' at once.
                    Threading.Interlocked.Decrement(server.numConnessioni)
                End If
            End SyncLock

        Catch ex As Exception
            server.Log("RenrevoDevice.EseguiTransazionePWS |" & vbCrLf & " (op." & numOperazioni & ") " & ex.Message, TraceEventType.Warning, 0)
        End Try
    End Sub

    'UDP
    Public Sub EseguiTransazionePWS_UDP(ByVal mex_IN() As PWS.Messaggio)
        ' Handles the messages of one UDP datagram one after another on the caller's thread, with
        ' no timeout thread and no repeat table. Each message is checked by
        ' elaborazioneComandoPWS, which sets it to ElaboratoInTempo, and any reply goes back as a
        ' datagram to ip:port.
        Dim mexConScarto As String

        Try
            For Each pwsMessaggio As PWS.Messaggio In mex_IN
                numOperazioni += 1
                pwsMessaggio.ID = numOperazioni
                server.Log("RenrevoDevice.EseguiTransazionePWS_UDP |" & vbCrLf & " (op." & numOperazioni & ") [" & Me.ID & "-" & server.portaUdp & "-" & Me.port & "] Ricevuto: " & pwsMessaggio.ToString, TraceEventType.Information, 0)
                pwsMessaggio.stato = PWS.Messaggio.StatoMessaggio.InElaborazione
                mexConScarto = Me.elaborazioneComandoPWS(pwsMessaggio)
                If Not mexConScarto Is Nothing Then
                    Me.InviaComandoPWS_UDP(pwsMessaggio)
                End If
            Next
            ' Closes any TCP connection left open on this device.
            If Not connection Is Nothing AndAlso connection.Connected Then Connetti(False)
        Catch ex As Exception
            server.Log("RENREVO.EseguiTransazionePWS_UDP |" & vbCrLf & " (op." & numOperazioni & ") " & ex.Message, TraceEventType.Warning, 0)
        End Try
    End Sub

    'UDP:
    '    Refused e' l'errore che si genera quando un pacchetto e' inviato ad un end point senza processi in ascolto
    '    Timeout e' un eccezione che si verifica quando il timeout e' scaduto e non è negoziabile, quindi il pacchetto non e' stato arrivato.
    Public Function InviaComandoPWS_UDP(ByVal mex_OUT As PWS.Messaggio) As Integer
        ' Sends the ASCII reply in one datagram from a new UdpClient, which is closed in Finally;
        ' returns 0 on success, or 1 after logging a send exception.
        Dim rc As Integer = 0
        Dim data As [Byte]() = Text.Encoding.ASCII.GetBytes(mex_OUT.command)

        Dim sender As Net.Sockets.UdpClient
        Dim EndPoint As Net.IPEndPoint

        sender = New Net.Sockets.UdpClient
        EndPoint = New Net.IPEndPoint(Me.ip, Me.port)

        Try
            sender.Send(data, data.Length, EndPoint)
            rc = 0
            server.Log("RenrevoDevice.InviaComandoPWS_UDP |" & vbCrLf & " (op." & mex_OUT.ID & ") [" & Me.ID & "-" & server.portaUdp & "-" & Me.port & "] Ha inviato a " & Threading.Thread.CurrentThread.Name & ": " & mex_OUT.command, TraceEventType.Information, 0)

        Catch ex As Exception
            rc += 1
            server.Log("RenrevoDevice.InviaComandoPWS_UDP |" & vbCrLf & " (op." & mex_OUT.ID & ") Invia comando (" & rc & "): " & ex.Message, TraceEventType.Warning, 0)
        Finally
            sender.Close()
        End Try
        Return rc
    End Function

#End Region

End Class
End Namespace
