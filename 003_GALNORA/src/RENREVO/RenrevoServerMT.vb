Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Configuration

Namespace RENREVO
Partial Public Class RenrevoServerMT
    ''' <summary>
    ''' Identifier of this server. Every reply built by elaborazioneComandoRENREVO passes it as the
    ''' third constructor argument, right after the requester's src.
    ''' </summary>
    Public ID As Integer
    Public portaTcp As Integer
    Public ip As IPAddress
    ''' <summary>
    ''' Created in the constructor, bound to ip and portaTcp but not yet listening. Ferma stops it.
    ''' Close does the same through Ferma.
    ''' </summary>
    Public serverTcp As TcpListener
    Public portaUdp As Integer
    ''' <summary>
    ''' Created anew by StartUDPListener each time UDP listening begins. It is closed by Close, by
    ''' PausaAccettaUDP and by the listener's own Finally block.
    ''' </summary>
    Public serverUDP As UdpClient
    ''' <summary>
    ''' Combined TCP/UDP acceptance state. AccettaTCP plus a UDP start becomes Accetta. Accetta
    ''' minus TCP becomes AccettaUDP. Accetta minus UDP becomes AccettaTCP. Either single mode minus
    ''' its protocol becomes NonAccetta. Fermo is set only by the constructor and by Ferma.
    ''' </summary>
    Public stato As StatoServer
    ''' <summary>
    ''' True from the moment AccettaUDP starts a listener thread until that thread's Finally runs or
    ''' Close resets it. AccettaUDP checks it so that no second listener is started while the
    ''' previous one is still closing its socket.
    ''' </summary>
    Public statoUDP As Boolean
    Public connessioni As Collection
    ''' <summary>
    ''' Decremented atomically when a controller session or a device transaction ends. The STATO
    ''' controller command reports it together with totConnessioni.
    ''' </summary>
    Public numConnessioni As Integer
    Public totConnessioni As Integer
    Public elencoControllori As String
    ''' <summary>
    ''' The three settings below are read once in the constructor through implicit conversion. A
    ''' missing key converts to 0 or False. A value that is not a number or a Boolean makes the
    ''' constructor throw.
    ''' </summary>
    Public timeout As Integer
    ''' <summary>
    ''' When True, function 66 grants access without consulting serverMT.
    ''' </summary>
    Public autoOK As Boolean
    Public max_delay As Integer
    Public PWS_timeout As Long
    Public MessaggiInElaborazione As SortedList(Of String, PWS.Messaggio)
    ''' <summary>
    ''' Grown one slot at a time by AggiungiContenitore, so an index N is the container's position
    ''' in order of addition. Every device lookup walks all containers and their Dispositivi
    ''' dictionaries, which are keyed by device ID.
    ''' </summary>
    Public Contenitori() As Contenitore
    ''' <summary>
    ''' Not assigned in this class. It must be set before function 66 without autoOK, before
    ''' controller WS commands and before function &amp;H76 arrive. Otherwise the
    ''' NullReferenceException is caught and logged by the calling method.
    ''' </summary>
    Public serverMT As MT.MTserver
    Public sound As Boolean
    ''' <summary>
    ''' Seeded with the current millisecond, so the seed is between 0 and 999.
    ''' </summary>
    Public casuale As New Random(Now.Millisecond)
    Private logger As Microsoft.VisualBasic.Logging.Log
    ''' <summary>
    ''' Convenience overload that binds the TCP listener to every local interface.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal portaTcp As Integer, ByVal portaUdp As Integer, ByVal logger As Microsoft.VisualBasic.Logging.Log)
        Me.New(ID, portaTcp, IPAddress.Any, portaUdp, logger)
    End Sub
    ''' <summary>
    ''' Only prepares state: the listener is built but not started, and stato is Fermo.
    ''' AccettaConnessioni, AccettaUDP or the controller commands must be called to begin accepting
    ''' traffic.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal portaTcp As Integer, ByVal ip As IPAddress, ByVal portaUdp As Integer, ByVal logger As Microsoft.VisualBasic.Logging.Log)
        Me.ID = ID
        Me.portaTcp = portaTcp
        Me.ip = ip
        Me.serverTcp = New TcpListener(ip, portaTcp)
        Me.portaUdp = portaUdp
        Me.stato = StatoServer.Fermo
        Me.statoUDP = False
        Me.connessioni = New Collection
        Me.MessaggiInElaborazione = New System.Collections.Generic.SortedList(Of String, PWS.Messaggio)
        Me.Contenitori = New Contenitore() {}
        Me.numConnessioni = 0
        Me.totConnessioni = 0
        Me.elencoControllori = ""
        Me.logger = logger
        timeout = ConfigurationManager.AppSettings("RENREVO_timeout")
        autoOK = ConfigurationManager.AppSettings("RENREVO_autoOK")
        max_delay = ConfigurationManager.AppSettings("RENREVO_delay")
        Log("RenrevoServerMT.New |" & vbCrLf & " Server Creato - " & ip.ToString & ":" & portaTcp, TraceEventType.Information)
    End Sub

    ''' <summary>
    ''' Single logging point. Every message carries its method name followed by a line break so the
    ''' log entries can be grouped by origin.
    ''' </summary>
    Public Sub Log(ByVal testo As String, ByVal type As TraceEventType, Optional ByVal eventID As Integer = 0)
        logger.WriteEntry(testo, type, eventID)
    End Sub
    ''' <summary>
    ''' Linear search by description across all containers; the first match wins. It returns Nothing
    ''' when no device matches. The controller commands then hit a NullReferenceException inside
    ''' their Try and answer that the device is off or not responding.
    ''' </summary>
    Public Function GetDeviceByName(ByVal name As String) As RenrevoDevice
        For Each c As Contenitore In Me.Contenitori
            For Each d As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                If d.Value.description = name Then
                    Return d.Value
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' The order matters. TCP is stopped first so no new clients arrive. Each connected device is
    ''' then released with newconn cleared before Connetti(False). Finally the UDP socket is closed,
    ''' which makes the listener's blocked Receive throw. Because stato is already Fermo at that
    ''' point, the listener's Catch skips PausaAccettaUDP and its Finally only clears statoUDP.
    ''' </summary>
    Sub [Close]()
        Me.Ferma()
        For Each c As Contenitore In Contenitori
            For Each d As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                If Not d.Value.connection Is Nothing AndAlso d.Value.connection.Connected Then
                    d.Value.newconn = False
                    d.Value.Connetti(False)
                End If
            Next
        Next
        If Not Me.serverUDP Is Nothing Then
            Me.serverUDP.Close()
            Me.statoUDP = False
        End If
    End Sub
    ''' <summary>
    ''' Setting Fermo also ends the read loop in connessione at its next iteration, since that loop
    ''' runs only while stato is not Fermo.
    ''' </summary>
    Sub Ferma()
        If Not Me.serverTcp Is Nothing Then
            Me.serverTcp.Stop()
        End If
        Me.stato = StatoServer.Fermo
        Log("RenrevoServerMT.Ferma |" & vbCrLf & " Server Fermato - " & ip.ToString & ":" & portaTcp, TraceEventType.Information)
    End Sub
    ''' <summary>
    ''' Idempotent while TCP is already accepted. From AccettaUDP it moves to Accetta. From Fermo or
    ''' NonAccetta it moves to AccettaTCP. It then starts Accetta on a new foreground thread named
    ''' "listener", which keeps the process alive until Accetta returns.
    ''' </summary>
    Sub AccettaConnessioni()
        If Me.stato <> StatoServer.Accetta AndAlso Me.stato <> StatoServer.AccettaTCP Then
            If Me.stato = StatoServer.AccettaUDP Then
                Me.stato = StatoServer.Accetta
            Else
                Me.stato = StatoServer.AccettaTCP
            End If
            Dim t As New System.Threading.Thread(AddressOf Accetta)
            t.Name = "listener"
            t.Start()
        End If
    End Sub
    ''' <summary>
    ''' Only changes stato: AccettaTCP becomes NonAccetta and Accetta becomes AccettaUDP. serverTcp
    ''' is left open here, unlike PausaAccettaUDP, which closes its socket.
    ''' </summary>
    Sub PausaAccetta()
        If (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaTCP) Then
            If Me.stato = StatoServer.AccettaTCP Then
                Me.stato = StatoServer.NonAccetta
            ElseIf Me.stato = StatoServer.Accetta Then
                Me.stato = StatoServer.AccettaUDP
            End If
            Log("RenrevoServerMT.PausaAccetta |" & vbCrLf & " Accettazione connessioni sospesa", TraceEventType.Information)
        End If
    End Sub

    ''' <summary>
    ''' Serves one client until the client sends the literal text QUIT, closes its side, stato
    ''' becomes Fermo, or an exception occurs. Each Read is taken as one complete message. The
    ''' buffer has ReceiveBufferSize + 1 elements because a VB array bound is an upper index, so a
    ''' read of ReceiveBufferSize bytes always fits.
    ''' </summary>
    Sub connessione(ByVal tcpClient As System.Net.Sockets.TcpClient)
        Dim networkStream As System.Net.Sockets.NetworkStream = tcpClient.GetStream()
        Dim buffer(tcpClient.ReceiveBufferSize) As Byte
        Dim size As Integer
        Dim str As String
        Dim msg_in As Messaggio
        Dim msg_out As Messaggio
        Dim bOut As Byte()

        Try
            Do While (Not stato = StatoServer.Fermo)
                size = networkStream.Read(buffer, 0, tcpClient.ReceiveBufferSize)
                ' 0 byte: il client ha chiuso la connessione
                If size = 0 Then Exit Do
                ' The ASCII text is used only to compare against "QUIT" and for logging. The
                ' Messaggio itself is parsed from the raw byte buffer.
                str = System.Text.Encoding.ASCII.GetString(buffer, 0, size)
                If Not str = "QUIT" Then
                    msg_in = New Messaggio(buffer)
                    Log("RenrevoServerMT.connessione |" & vbCrLf & " [" & Thread.CurrentThread.Name & "] Ricevuto: " & msg_in.ToString, TraceEventType.Information)
                    ' A Nothing reply, from a code that needs no answer or from a failure, means
                    ' nothing is written back and the loop simply reads again.
                    msg_out = elaborazioneComandoRENREVO(msg_in)
                    If Not msg_out Is Nothing Then
                        bOut = msg_out.ToPacchettoDati
                        networkStream.Write(bOut, 0, bOut.Length)
                        Log("RenrevoServerMT.connessione |" & vbCrLf & " [" & Thread.CurrentThread.Name & "] Inviato: " & msg_out.ToString, TraceEventType.Information)
                    End If
                Else
                    Log("RenrevoServerMT.connessione |" & vbCrLf & " [" & Thread.CurrentThread.Name & "] Ricevuto: " & str, TraceEventType.Information)
                    Exit Do
                End If
                Application.DoEvents()
            Loop

        Catch ex As Exception
            ' The full exception text, stack included, is logged here. The Finally below closes
            ' the client on every exit path.
            Log("RenrevoServerMT.connessione |" & vbCrLf & " " & ex.ToString, TraceEventType.Warning)
        Finally
            tcpClient.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Dispatches a parsed frame on its function code and returns the reply frame, or Nothing when
    ''' no reply is due. The sending device is looked up by src first; an unknown src gives Nothing.
    ''' Any exception, such as a null device or a null serverMT, is logged and turns into a Nothing
    ''' reply.
    ''' </summary>
    Function elaborazioneComandoRENREVO(ByVal mex_IN As Messaggio) As Messaggio
        Dim mex_OUT As Messaggio = Nothing
        Try
            Dim d As RenrevoDevice = Dispositivo(mex_IN.src)
            Select Case mex_IN.fnc
                ' serverMT.controlla must return an array in which element 0 equal to 1 means the
                ' check completed and element 2 equal to 1 means access is granted. Any other
                ' element 2 is forwarded as the third data byte of the denial. For example, {1, x,
                ' 3} yields function 86 with data {21, 5, 3}. A Nothing result sends no reply.
                ' Note that 86 and &H56 are the same code.
                Case 66
                    'CERCA TICKET nel DB mdtican e fornisce risposta a Renrevo
                    Dim result As Object()
                    If autoOK Then
                        ' Shaped like a granting result, so autoOK always produces the opening
                        ' reply.
                        result = {1, "autoOK", 1}
                    Else
                        result = serverMT.controlla(mex_IN.Byte2Barcode, 0, d.description, 0, True)

                    End If

                    If Not result Is Nothing Then
                        If result(0) = 1 Then
                            If result(2) = 1 Then
                                '17 - apertura OK
                                mex_OUT = New Messaggio(2, mex_IN.src, ID, 86, 2, {17, 5})
                            Else
                                '21 - apertura Negata
                                mex_OUT = New Messaggio(2, mex_IN.src, ID, 86, 3, {21, 5, result(2)})
                            End If
                        Else
                            'EO - errore di comunicazione 0x83
                            mex_OUT = New Messaggio(2, mex_IN.src, ID, &H56, 2, {0, 6})
                        End If
                    End If
                ' Answered with function &H4B carrying a single zero data byte.
                Case &H43
                    mex_OUT = New Messaggio(2, mex_IN.src, ID, &H4B, 0, {0})

                ' Listed with an empty body so that this code gets no reply instead of falling
                ' into Case Else.
                Case &H4B

                ' Two 16-bit counters sent high byte first in data(1..4); data(0) is ignored. For
                ' example, data(1)=1 and data(2)=44 give 1*256+44 = 300 entries. They replace the
                ' device's counters, are saved only when serverMT has a local connection string,
                ' and produce no reply.
                Case &H76
                    Dim Entrati As Integer = mex_IN.data(1) * 256 + mex_IN.data(2)
                    Dim Usciti As Integer = mex_IN.data(3) * 256 + mex_IN.data(4)
                    d.Entrati = Entrati
                    d.Usciti = Usciti
                    If Not String.IsNullOrWhiteSpace(serverMT.LocalConnString) Then
                        serverMT.AggiornaPresentiDispositivo(mex_IN.src, Entrati, Usciti, DateTime.Now)
                    End If
                Case Else
                    ' Every code not handled above is answered with function &H3F and no data.
                    mex_OUT = New Messaggio(2, mex_IN.src, ID, &H3F, 0, Nothing)

            End Select

        Catch ex As Exception
            Log("RenrevoServerMT.ElaborazioneComandoRENREVO |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
        End Try

        Return mex_OUT
    End Function


    Shared Function AccessoAvvenutoCausale(ByVal Identificativo As String, ByVal IDTurno As Integer) As ArrayList

        Dim connSQL As New SqlClient.SqlConnection(ConfigurationManager.ConnectionStrings("MidaTickConnectionSiae").ConnectionString)
        Dim commSQL As New SqlClient.SqlCommand("MT_AccessoAvvenutoCausale", connSQL)
        commSQL.CommandType = CommandType.StoredProcedure
        Dim causale, descrizione As SqlClient.SqlParameter
        Dim pIdentificativo As New SqlClient.SqlParameter("@Identificativo", SqlDbType.NVarChar, 50)
        pIdentificativo.Value = Identificativo
        commSQL.Parameters.Add(pIdentificativo)
        Dim pIDTurno As New SqlClient.SqlParameter("@IDTurno", SqlDbType.Int)
        pIDTurno.Value = IDTurno
        commSQL.Parameters.Add(pIDTurno)
        causale = New SqlClient.SqlParameter("@Causale", SqlDbType.Int)
        causale.Direction = ParameterDirection.Output
        commSQL.Parameters.Add(causale)
        descrizione = New SqlClient.SqlParameter("@Descrizione", SqlDbType.NVarChar, 50)
        descrizione.Direction = ParameterDirection.Output
        commSQL.Parameters.Add(descrizione)
        Dim result As New ArrayList
        connSQL.Open()
        Try
            commSQL.ExecuteNonQuery()
        Catch ex As Exception
            result = Nothing
        End Try

        connSQL.Close()
        If Not result Is Nothing Then
            ' Output parameters are read only after ExecuteNonQuery has finished. They can hold
            ' DBNull if the procedure did not set them.
            result.Add((causale.Value))
            result.Add(descrizione.Value)
        End If
        Return result
    End Function


    ''' <summary>
    ''' Returns Entrati minus Usciti of the first container whose Codice matches; for example, 120
    ''' and 45 give 75. An unknown code returns 0, which looks the same as an empty container.
    ''' </summary>
    Public Function Presenti(ByVal CodiceContenitore As String) As Integer
        For Each c As Contenitore In Contenitori
            If c.Codice = CodiceContenitore Then Return c.Entrati - c.Usciti
        Next
        Return 0
    End Function
#Region " SERVER TCP MID@TICK "
    ''' <summary>
    ''' "?" yields an empty string; anything else is echoed back with a prefix. For example, "abc"
    ''' becomes "ECHO|abc".
    ''' </summary>
    Shared Function _elaborazioneDati(ByVal clientdata As String) As String
        Dim result As String = ""
        Select Case clientdata
            Case "?"

            Case Else
                result = "ECHO|" & clientdata
        End Select
        Return result
    End Function
    ''' <summary>
    ''' Parses a semicolon-separated command whose first field is the verb. Only the fields each
    ''' verb reads are used and extra fields are ignored. An empty input gives a single empty field,
    ''' which falls to "comando non riconosciuto".
    ''' </summary>
    Shared Function elaborazioneDati(ByVal clientdata As String) As String
        Dim result As String = ""
        Dim params() As String = clientdata.Split(";"c)
        If params.Length > 0 Then
            Dim t As DateTime = Date.Now
            Select Case params(0)
                ' "OGGI" gives the full date and time, "OGGI;d" only the short date, "OGGI;o" only
                ' the long time; any other second field is an error.
                Case "OGGI"
                    If params.Length = 1 Then
                        result = "RISPOSTA;" & t.ToString
                    ElseIf params(1) = "d" Then
                        result = "RISPOSTA;" & t.ToShortDateString
                    ElseIf params(1) = "o" Then
                        result = "RISPOSTA;" & t.ToLongTimeString
                    Else
                        result = "ERRORE|parametro non valido"
                    End If
                Case "DATA"
                    If params.Length > 1 Then
                        ' IsNumeric accepts decimals, and assigning one to an Integer rounds it.
                        ' "DATA;-1" returns this time yesterday.
                        If IsNumeric(params(1)) Then
                            Dim giorni As Integer = params(1)
                            result = "RISPOSTA;" & t.AddDays(giorni).ToString
                        Else
                            result = "ERRORE|parametro non valido"
                        End If
                    Else
                        result = "ERRORE|parametro mancante"
                    End If
                Case "GIORNI"
                    If params.Length > 1 Then
                        ' The reply is a TimeSpan from the given date to now. For example, a date
                        ' two days back at midnight, queried at 06:00, gives "2.06:00:00" plus
                        ' fractional seconds.
                        If IsDate(params(1)) Then
                            Dim d As DateTime = CDate(params(1))
                            result = "RISPOSTA;" & t.Subtract(d).ToString
                        Else
                            result = "ERRORE|parametro non valido"
                        End If
                    Else
                        result = "ERRORE|parametro mancante"
                    End If
                Case "ECHO"
                    If params.Length > 1 Then
                        ' Only the second field is echoed, so "ECHO;a;b" answers "RISPOSTA; echo:
                        ' a".
                        result = "RISPOSTA; echo: " & params(1)
                    Else
                        result = "ERRORE|parametro mancante"
                    End If
                Case Else
                    result = "ERRORE|comando non riconosciuto"
            End Select
        Else
            result = "ERRORE|comando mancante"
        End If
        Return result
    End Function

    ''' <summary>
    ''' Session loop for a controller connection. Each read is decoded as ISO-8859-1, split on ";"
    ''' and answered, until a zero-byte read or a first field of QUIT. ISO-8859-1 is used both ways
    ''' so the accented replies fit in single bytes. The Finally closes the client and decrements
    ''' numConnessioni exactly once per session, however it ends.
    ''' </summary>
    Sub EseguiTransazioneController(ByVal conn As System.Net.Sockets.TcpClient)

        Dim size As Integer
        Dim str As String
        Dim params As String()
        Dim msgToSend As String()
        Dim returndata As Byte()
        Dim networkStream As System.Net.Sockets.NetworkStream
        Dim bOut As Byte()
        params = New String() {}
        msgToSend = New String() {}
        returndata = New Byte() {}

        Try

            Dim quit_required As Boolean = False
            Do While Not quit_required
                networkStream = conn.GetStream()
                ' A fresh buffer of exactly ReceiveBufferSize bytes on each cycle, so no bytes
                ' from a previous read remain in it.
                ReDim returndata(conn.ReceiveBufferSize - 1)
                size = networkStream.Read(returndata, 0, conn.ReceiveBufferSize)
                str = System.Text.Encoding.GetEncoding("iso-8859-1").GetString(returndata, 0, size)
                params = str.Split(";"c)
                Dim send_string As String = ""
                ' 0 byte: il controllore ha chiuso la connessione senza QUIT
                If size > 0 AndAlso Not params(0) = "QUIT" Then
                    msgToSend = elaborazioneComandoController(params)
                    ' The reply parts are joined with no separator. A WS result of {a, b, c} is
                    ' sent as "abc".
                    For index As Integer = 0 To msgToSend.Length - 1
                        send_string &= msgToSend(index)
                    Next
                    bOut = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(send_string)
                    networkStream.Write(bOut, 0, bOut.Length)

                    Log("RenrevoServerMT.EseguiTransazioneController |" & vbCrLf & " [" & System.Threading.Thread.CurrentThread.Name & "] Ricevuto: " & str & " --> Inviato: " & send_string, TraceEventType.Information)

                    ' Pause between exchanges with the same controller.
                    Thread.Sleep(100)
                Else
                    quit_required = True
                End If
            Loop

        Catch ex As Exception
            Log("RenrevoServerMT.EseguiTransazioneController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
        Finally
            conn.Close()
            conn = Nothing
            Interlocked.Decrement(numConnessioni)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a controller command, split into fields, to reply strings. dati(1) to dati(3) are read
    ''' without length checks. When a missing field is read outside a per-device Try, the
    ''' IndexOutOfRangeException reaches EseguiTransazioneController and closes the session.
    ''' </summary>
    Function elaborazioneComandoController(ByVal dati As String()) As String()
        Dim result As String() = {}
        Dim esito As Object() = {}
        Select Case dati(0)

            Case "STATO"
                ReDim result(0)
                result(0) = "NC = " & numConnessioni & " , TC = " & totConnessioni
                Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Stato connessioni server: " & result(0), TraceEventType.Information)
            ' A second field of "0" passes False as controlla's last argument and anything else
            ' passes True. The third field is the code to check and the fourth is the device
            ' description. If controlla returns Nothing, reading its Length throws and the session
            ' ends.
            Case "WS"
                If dati(1) = "0" Then
                    esito = serverMT.controlla(dati(2), 0, dati(3), 0, False)
                Else
                    esito = serverMT.controlla(dati(2), 0, dati(3), 0, True)
                End If
                For n As Integer = 0 To esito.Length - 1
                    ReDim Preserve result(n)
                    result(n) = esito(n)
                Next
            ' Subcommands 0 to 6 act on the device named in dati(2). Each reports success only
            ' when the device call returns 0. Any other value, an exception, or an unknown name
            ' produces the "not responding" text. An unknown subcommand leaves result(0) as
            ' Nothing, which concatenates as an empty string, so zero bytes are written back.
            Case "RENREVO"
                ReDim result(0)
                Select Case dati(1)
                    Case "0"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            Dim e As Integer = d.Check()
                            If e = 0 Then
                                result(0) = "Dispositivi pronto"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Check " & dati(2) & ": " & result(0), TraceEventType.Information)
                    Case "1"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            ' Subcommands 1 and 3 send the same &HFF transaction and differ only
                            ' in the text they report.
                            Dim e As Integer = d.EseguiTransazione(&HFF, 0, 0)
                            If e = 0 Then
                                result(0) = "Reset dispositivo effettuato"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Reset " & dati(2) & ": " & result(0), TraceEventType.Information)
                    Case "2"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            Dim e As Integer = d.Apri()
                            If e = 0 Then
                                result(0) = "Apertura forzata"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Open " & dati(2) & ": " & result(0), TraceEventType.Information)
                    Case "3"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            Dim e As Integer = d.EseguiTransazione(&HFF, 0, 0)
                            If e = 0 Then
                                result(0) = "Sbarra sbloccata"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Unblock " & dati(2) & ": " & result(0), TraceEventType.Information)
                    Case "4"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            Dim e As Integer = d.EseguiTransazione(&H4B, 0, 0)
                            If e = 0 Then
                                result(0) = "Acknowledge inviato"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Acknowledge " & dati(2) & ": " & result(0), TraceEventType.Information)
                    Case "5"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            ' Subcommands 5 and 6 both send function &H56 and differ only in the
                            ' payload string passed to EseguiTransazione.
                            Dim e As Integer = d.EseguiTransazione(&H56, 2, "%17-0")
                            If e = 0 Then
                                result(0) = "Test effettuato con successo"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Test Accesso OK " & dati(2) & ": " & result(0), TraceEventType.Information)
                    Case "6"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            Dim e As Integer = d.EseguiTransazione(&H56, 2, "%32-6")
                            If e = 0 Then
                                result(0) = "Test effettuato con successo"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Test Accesso Negato " & dati(2) & ": " & result(0), TraceEventType.Information)

                End Select
            ' Same device lookup and error handling as RENREVO, but only subcommands 0 and 1
            ' exist. Any other value gives the empty reply described there.
            Case "PWS"
                ReDim result(0)
                Select Case dati(1)
                    Case "0"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            Dim e As Integer = d.Check()
                            If e = 0 Then
                                result(0) = "Dispositivo pronto"
                            Else
                                result(0) = "Il dispositivo è spento o non risponde"
                            End If
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Il dispositivo è spento o non risponde"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Check " & dati(2) & ": " & result(0), TraceEventType.Information)
                    Case "1"
                        Try
                            Dim d As RenrevoDevice = GetDeviceByName(dati(2))
                            ' Reboot is requested by posting the form field Submit=Reboot to the
                            ' device's own web page. Success is reported as soon as the POST
                            ' returns; HTTP error statuses raise WebException and land in the
                            ' Catch.
                            Using client As New System.Net.WebClient()
                                Dim reqparm As New System.Collections.Specialized.NameValueCollection()
                                Dim url As String = "http://" & d.ip.ToString & "/Forms/reboot_1"
                                reqparm.Add("Submit", "Reboot")
                                client.UploadValues(url, "POST", reqparm)
                            End Using
                            result(0) = "Il dispositivo si sta riavviando"
                        Catch ex As Exception
                            Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                            result(0) = "Errore durante il tentativo di riavviare il dispositivo"
                        End Try
                        Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Restart " & dati(2) & ": " & result(0), TraceEventType.Information)
                End Select
            Case "GETDEVICES"
                ReDim result(0)
                ' Descriptions are prefixed with ";" and the leading one is trimmed. For example,
                ' devices A and B give ";A;B" and then "A;B".
                For Each c As Contenitore In Contenitori
                    For Each d As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                        result(0) &= ";" & d.Value.description
                    Next
                Next
                result(0) = result(0).TrimStart(";"c)
                Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Dispositivi: " & result(0), TraceEventType.Information)
            Case "SERVERSTART"
                ReDim result(0)
                ' Only from Fermo. AccettaConnessioni then moves to AccettaTCP; UDP must be
                ' enabled separately with UDPSTART.
                If Me.stato = StatoServer.Fermo Then
                    AccettaConnessioni()
                    result(0) = "Il server è stato avviato"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Server avviato", TraceEventType.Information)
                Else
                    result(0) = "Il server è già operativo"
                End If
            Case "SERVERSTOP"
                ReDim result(0)
                If Me.stato <> StatoServer.Fermo Then
                    [Close]()
                    result(0) = "Il server è stato fermato"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Server fermato", TraceEventType.Information)
                Else
                    result(0) = "Il server è già fermo"
                End If
            Case "SERVERSTATE"
                ReDim result(0)
                result(0) = "Stato server: " & Me.stato.ToString
            Case "TCPSTART"
                ReDim result(0)
                ' Allowed only in NonAccetta or AccettaUDP. In Fermo it is refused, so a stopped
                ' server has to go through SERVERSTART.
                If Not (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaTCP OrElse Me.stato = StatoServer.Fermo) Then
                    AccettaConnessioni()
                    result(0) = "La ricezione delle connessioni TCP è stata abilitata"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Ricezione delle connessioni TCP abilitata", TraceEventType.Information)
                Else
                    If (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaTCP) Then
                        result(0) = "La ricezione delle connessioni TCP è già ablitatata"
                    Else
                        result(0) = "Il server è fermo"
                    End If

                End If
            Case "TCPSTOP"
                ReDim result(0)
                ' The double negative means that stato is Accetta or AccettaTCP.
                If Not (Me.stato <> StatoServer.Accetta AndAlso Me.stato <> StatoServer.AccettaTCP) Then
                    PausaAccetta()
                    result(0) = "La ricezione delle connessioni TCP è stata disabilitata"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Ricezione delle connessioni TCP disabilitata", TraceEventType.Information)
                Else
                    If (Me.stato = StatoServer.NonAccetta OrElse Me.stato = StatoServer.AccettaUDP) Then
                        result(0) = "La ricezione delle connessioni TCP è già disablitatata"
                    Else
                        result(0) = "Il server è fermo"
                    End If
                End If
            Case "TCPSTATE"
                ReDim result(0)
                If Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaTCP Then
                    result(0) = "Le connessione TCP vengono accettate"
                Else
                    result(0) = "Le connessioni TCP vengono ignorate"
                End If
                Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Stato TCP: " & result(0), TraceEventType.Information)
            Case "UDPSTART"
                ReDim result(0)
                ' Allowed only in NonAccetta or AccettaTCP, so UDP can be enabled only after the
                ' server has been started.
                If Not (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaUDP OrElse Me.stato = StatoServer.Fermo) Then
                    AccettaUDP()
                    result(0) = "La ricezione delle connessioni UDP è stata abilitata"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Ricezioni delle connessioni UDP abilitata", TraceEventType.Information)
                Else
                    If (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaUDP) Then
                        result(0) = "La ricezione delle connessioni UDP è già ablitatata"
                    Else
                        result(0) = "Il server è fermo"
                    End If

                End If
            Case "UDPSTOP"
                ReDim result(0)
                ' The double negative means that stato is Accetta or AccettaUDP.
                If Not (Me.stato <> StatoServer.Accetta AndAlso Me.stato <> StatoServer.AccettaUDP) Then
                    PausaAccettaUDP()
                    result(0) = "La ricezione delle connessioni UDP è stata disabilitata"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Ricezione delle connessioni UDP disabilitata", TraceEventType.Information)
                Else
                    If (Me.stato = StatoServer.NonAccetta OrElse Me.stato = StatoServer.AccettaUDP) Then
                        result(0) = "La ricezione delle connessioni UDP è già disablitatata"
                    Else
                        result(0) = "Il server è fermo"
                    End If
                End If
            Case "UDPSTATE"
                ReDim result(0)
                If Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaUDP Then
                    result(0) = "Le connessione UDP vengono accettate"
                Else
                    result(0) = "Le connessioni UDP vengono ignorate"
                End If
                Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Stato UDP: " & result(0), TraceEventType.Information)
            Case "CLIENTMODECONNECT"
                ReDim result(0)
                If Me.stato <> StatoServer.Fermo Then
                    For Each c As Contenitore In Contenitori
                        For Each d As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                            ' Acts only on devices whose description starts with "Base"
                            ' (case-sensitive) and whose stato is False. Devices already connected
                            ' are left alone, so repeating the command is harmless.
                            If d.Value.description.StartsWith("Base") AndAlso Not d.Value.stato Then
                                d.Value.Connetti(True)
                            End If
                        Next
                    Next
                    result(0) = "La connessione con i dispositivi server è stata impostata"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Connessione con i dispositivi server impostata", TraceEventType.Information)
                Else
                    result(0) = "Il server è fermo"
                End If
            Case "CLIENTMODEDISCONNECT"
                ReDim result(0)
                If Me.stato <> StatoServer.Fermo Then
                    For Each c As Contenitore In Contenitori
                        For Each d As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                            ' The mirror of CLIENTMODECONNECT: only "Base" devices whose stato is
                            ' True are disconnected.
                            If d.Value.description.StartsWith("Base") AndAlso d.Value.stato Then
                                d.Value.Disconnetti()
                            End If
                        Next
                    Next
                    result(0) = "I dispositivi server sono stati disconnessi"
                    Log("RenrevoServerMT.elaborazioneComandoController |" & vbCrLf & " Dispositivi server disconnessi", TraceEventType.Information)
                Else
                    result(0) = "Il server è fermo"
                End If
            Case Else
                ReDim result(0)
                result(0) = "Comando non configurato"
        End Select
        Return result
    End Function


    ''' <summary>
    ''' Handles one inbound frame on a device's TCP connection. LeggiFrame reads the frame, and the
    ''' reply goes out through the device. The connection is then dropped with Connetti(False) if
    ''' still open. The work after the read runs under the device's _lock, so it cannot interleave
    ''' with other code on the same device that takes that lock.
    ''' </summary>
    Sub EseguiTransazioneRENREVO(ByVal d As RenrevoDevice)

        Dim mex_out As Messaggio
        Dim networkStream As System.Net.Sockets.NetworkStream
        Dim size As Integer
        Dim mex_in As Messaggio
        Dim buffer As Byte()
        Try
            networkStream = d.connection.GetStream()
            ReDim buffer(d.connection.ReceiveBufferSize - 1)
            size = Messaggio.LeggiFrame(networkStream, buffer, d.connection.ReceiveBufferSize)
            mex_in = New Messaggio(buffer)
            SyncLock d._lock
                d.numOperazioni += 1
                ' The casts to IPEndPoint hold because the endpoints belong to a TCP socket. The
                ' log shows the device ID, the local port and the remote port.
                Log("RenrevoServerMT.EseguiTransazioneRENREVO |" & vbCrLf & " (op." & d.numOperazioni & ") [" & d.ID & "-" & DirectCast(d.connection.Client.LocalEndPoint, IPEndPoint).Port & "-" & DirectCast(d.connection.Client.RemoteEndPoint, IPEndPoint).Port & "] Ricevuto: " & mex_in.ToString, TraceEventType.Information)

                mex_out = elaborazioneComandoRENREVO(mex_in)
                If Not mex_out Is Nothing Then
                    d.InviaComandoRENREVO(mex_out)
                End If
                If Not d.connection Is Nothing AndAlso d.connection.Connected Then
                    d.Connetti(False)
                End If
                Interlocked.Decrement(numConnessioni)
            End SyncLock
        Catch ex As Exception
            ' An exception raised while reading, before the lock is taken, skips the
            ' numConnessioni decrement above.
            Log("RenrevoServerMT.EseguiTransazioneRENREVO |" & vbCrLf & " (op." & d.numOperazioni & ") " & ex.Message, TraceEventType.Warning)
        End Try
    End Sub


#End Region





#Region " SERVER UDP "

    ''' <summary>
    ''' Refused while UDP is already accepted or a previous listener has not yet cleared statoUDP.
    ''' From AccettaTCP it moves to Accetta; from any other allowed state, including Fermo on a
    ''' direct call, it moves to AccettaUDP.
    ''' </summary>
    Sub AccettaUDP()
        If Not (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaUDP OrElse Me.statoUDP) Then
            If Me.stato = StatoServer.AccettaTCP Then
                Me.stato = StatoServer.Accetta
            Else
                Me.stato = StatoServer.AccettaUDP
            End If
            Me.statoUDP = True
            Dim t As New System.Threading.Thread(AddressOf StartUDPListener)
            t.Name = "UDP_listener"
            t.Start()
        End If
    End Sub

    ''' <summary>
    ''' Binds portaUdp on every interface and handles one datagram per loop. Receive blocks, so the
    ''' loop condition is only checked after a datagram arrives. PausaAccettaUDP and Close therefore
    ''' close the socket, which makes Receive throw and ends the loop.
    ''' </summary>
    Sub StartUDPListener()
        Dim EP As New IPEndPoint(IPAddress.Any, 0)
        Dim buffer() As Byte
        Dim comandoOK As Boolean
        Try
            serverUDP = New UdpClient(portaUdp)
            serverUDP.EnableBroadcast = True
            Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " In attesa di messaggi UDP sulla porta " & portaUdp & " ...", TraceEventType.Information)
            Do While (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaUDP)
                ' Receive overwrites EP with the sender's address and returns a new array each
                ' time, so each worker thread below gets its own buffer.
                buffer = serverUDP.Receive(EP)
                Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " Ricevuto broadcast da " & EP.ToString, TraceEventType.Information)

                comandoOK = False

                For Each c As Contenitore In Contenitori
                    For Each d As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                        ' Senders are matched to configured devices by the string form of their
                        ' IP. Exit For leaves only the inner device loop, so a device with the
                        ' same IP in another container also receives the datagram.
                        If d.Value.ip.ToString = EP.Address.ToString Then
                            If d.Value.description.Contains("Pistola") Then
                                Dim device As RenrevoDevice = d.Value
                                ' Devices whose description contains "Pistola" get the datagram
                                ' split into PWS messages and handled by the device's own method,
                                ' on a thread named after the device.
                                Dim t As New System.Threading.Thread(AddressOf device.EseguiTransazionePWS_UDP)
                                t.Name = d.Value.description
                                Dim messaggi As PWS.Messaggio() = PWS.Messaggio.GetMessaggi(buffer)
                                t.Start(messaggi)
                                Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " Ricevuto: " & System.Text.Encoding.ASCII.GetString(buffer, 0, buffer.Length), TraceEventType.Information)
                            Else
                                ' la risposta torna al dispositivo per UDP, come per le pistole
                                Dim device As RenrevoDevice = d.Value
                                ' The datagram is handled on its own thread so the listener
                                ' returns to Receive at once. The per-iteration device local lets
                                ' the lambda address the right device. The reply is sent from a
                                ' temporary socket to the device's configured ip and port, not to
                                ' the source port in EP.
                                Dim t As New System.Threading.Thread(Sub(dati)
                                                                         Try
                                                                             Dim mex_in As New Messaggio(CType(dati, Byte()))
                                                                             Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " Ricevuto: " & mex_in.ToString, TraceEventType.Information)
                                                                             Dim mex_out As Messaggio = elaborazioneComandoRENREVO(mex_in)
                                                                             If Not mex_out Is Nothing Then
                                                                                 Dim bOut As Byte() = mex_out.ToPacchettoDati
                                                                                 Using sender As New UdpClient
                                                                                     sender.Send(bOut, bOut.Length, New IPEndPoint(device.ip, device.port))
                                                                                 End Using
                                                                                 Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " Inviato: " & mex_out.ToString, TraceEventType.Information)
                                                                             End If
                                                                         Catch ex As Exception
                                                                             Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                                                                         End Try
                                                                     End Sub)
                                t.Name = d.Value.description
                                t.Start(buffer)
                            End If

                            comandoOK = True
                            Exit For
                        End If
                    Next
                Next

                ' Datagrams from unknown addresses are only logged and dropped.
                If Not comandoOK Then
                    Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " Datagramma UDP da IP non configurato: " & EP.ToString, TraceEventType.Information)
                End If
            Loop
        Catch ex As Exception
            ' un errore, non la sospensione: l'UDP risulta di nuovo non accettato
            If Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaUDP Then
                Log("RenrevoServerMT.StartUDPListener |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
                PausaAccettaUDP()
            End If
        Finally
            ' statoUDP is cleared on every exit, which lets AccettaUDP start a new listener later.
            If Not serverUDP Is Nothing Then serverUDP.Close()
            statoUDP = False
        End Try
    End Sub

    ''' <summary>
    ''' The state is changed before the socket is closed. When the blocked Receive then throws, the
    ''' listener's Catch sees that UDP is no longer accepted and does not call this method a second
    ''' time.
    ''' </summary>
    Sub PausaAccettaUDP()
        If (Me.stato = StatoServer.Accetta OrElse Me.stato = StatoServer.AccettaUDP) Then
            If Me.stato = StatoServer.AccettaUDP Then
                Me.stato = StatoServer.NonAccetta
            ElseIf Me.stato = StatoServer.Accetta Then
                Me.stato = StatoServer.AccettaTCP
            End If
            If Not Me.serverUDP Is Nothing Then Me.serverUDP.Close()
            Log("RenrevoServerMT.PausaAccetta |" & vbCrLf & " Accettazione connessioni sospesa", TraceEventType.Information)
        End If
    End Sub

#End Region


#Region " CONFIGURAZIONI DISPOSTIVI "

    ''' <summary>
    ''' The device is added to every container whose Codice matches, so the container must already
    ''' exist. If none matches, the device is created but kept nowhere. A duplicate ID within a
    ''' container makes Dictionary.Add throw ArgumentException.
    ''' </summary>
    Sub AggiungiDispositivo(ByVal id As String, ByVal ip As String, ByVal port As String, ByVal description As String, ByVal contenitore As String)
        Dim d As New RenrevoDevice(id, ip, port, description, contenitore, Me)
        For Each c As Contenitore In Me.Contenitori
            If contenitore = c.Codice Then
                c.Dispositivi.Add(d.ID, d)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the first device whose ID equals src, or Nothing. The found flag is needed because
    ''' Exit For leaves only the inner loop.
    ''' </summary>
    Function Dispositivo(ByVal src As Integer) As RenrevoDevice
        Dim d As RenrevoDevice = Nothing
        Dim found As Boolean = False
        For Each c As Contenitore In Contenitori
            For Each zd As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                If zd.Value.ID = src Then
                    d = zd.Value
                    found = True
                    Exit For
                End If
            Next
            If found Then Exit For
        Next
        Return d
    End Function

#End Region

#Region " CONFIGURAZIONI CONTENITORI "

    Sub AggiungiContenitore(ByVal id As Integer, ByVal codice As String, ByVal descrizione As String, ByVal soglia As Integer)
        Dim c As New Contenitore(id, codice, descrizione, soglia)
        ' The new upper bound equals the old length, so one slot is added. With 2 containers,
        ' ReDim Preserve to bound 2 gives 3 slots and the new container goes at index 2.
        ReDim Preserve Contenitori(Contenitori.Length)
        Contenitori(Contenitori.Length - 1) = c
    End Sub

    ''' <summary>
    ''' N is the position in Contenitori, not the container id. An out-of-range N throws to the
    ''' caller because it is read before any Try. The manual adjustments are cleared first, then
    ''' each device is asked to reset; a failure on one device is logged and the rest are still
    ''' processed.
    ''' </summary>
    Sub AzzeraContenitore(ByVal N As Integer)
        Contenitori(N).EntratiPlus = 0
        Contenitori(N).UscitiMinus = 0
        For Each dd As KeyValuePair(Of Integer, RenrevoDevice) In Contenitori(N).Dispositivi
            Try
                Dim out As Integer = dd.Value.Azzera
                If out = 0 Then
                    Log("RenrevoServerMT.AzzeraContenitore |" & vbCrLf & " Dispositivo " & dd.Value.description & " azzerato", TraceEventType.Information)
                Else
                    Log("RenrevoServerMT.AzzeraContenitore |" & vbCrLf & " Dispositivo " & dd.Value.description & " non azzerato", TraceEventType.Warning)
                End If
            Catch ex As Exception
                Log("RenrevoServerMT.AzzeraContenitore |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' "+" adds one manual entry and "-" one manual exit. Any other tipo is ignored. Errors such as
    ''' an out-of-range N are swallowed with no log.
    ''' </summary>
    Sub RegolaPresentiContenitore(ByVal N As Integer, ByVal tipo As String)
        Try
            Select Case tipo
                Case "+"
                    Contenitori(N).EntratiPlus += 1
                    Log("RenrevoServerMT.RegolaPresentiContenitore |" & vbCrLf & " Aggiunto un ingresso a " & Contenitori(N).Descrizione, TraceEventType.Information)
                Case "-"
                    Contenitori(N).UscitiMinus += 1
                    Log("RenrevoServerMT.RegolaPresentiContenitore |" & vbCrLf & " Aggiunta un'uscita a " & Contenitori(N).Descrizione, TraceEventType.Information)
            End Select
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
End Namespace
