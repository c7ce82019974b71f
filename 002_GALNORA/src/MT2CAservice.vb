' A Windows service hosts an MT2CAserver, which builds an MT.MTserver and a
' RENREVO.RenrevoServerMT from appSettings and links them through one logger. OnStart creates that
' server, reads the service settings, opens accepting, connects the Base devices, and starts a
' timer that pings the MT server when it has been idle too long. OnPause saves the accept state in
' beforePause and OnContinue reopens from it, so the two run as a pair. Custom command codes reach
' MT2CAserver.CustomCommand, which starts or closes the server, toggles TCP and UDP accepting, or
' connects and disconnects Base devices. OnStop and OnShutdown disconnect the devices, close
' RENREVO and release both inner servers.
Imports System.ServiceProcess
Imports System.Configuration
Imports System.Net
Imports System.Timers
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text

Public Class MT2CAservice

    Dim server As MT2CAserver
    Dim _Debug As Boolean
    Dim Modalita As Integer
    ''' <summary>
    ''' Read from the modws setting; only the value 1 makes the timer ping the MT server.
    ''' </summary>
    Dim ModalitaControlloAccessi As Integer
    ''' <summary>
    ''' Idle threshold in milliseconds, compared against the time since serverMT.TimeLastCall.
    ''' </summary>
    Dim freqPing As Integer
    Private keepAwakeTimer As System.Timers.Timer
    ''' <summary>
    ''' Timer period in milliseconds from FreqAggiornamento; Timers.Timer throws when Interval is
    ''' set to zero or less, which OnStart catches before it stops the service.
    ''' </summary>
    Private timerInterval As Integer
    ''' <summary>
    ''' Holds its default until the first OnPause, so OnContinue compares against that default if no
    ''' pause came first.
    ''' </summary>
    Private beforePause As Integer

    ''' <summary>
    ''' Inizializza must run before the timer is built, because timerInterval is only filled in
    ''' there.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' The server, and so its log, comes before the settings, so that an error in them is logged.
            server = New MT2CAserver
            Inizializza()
            If server IsNot Nothing Then
                server.Log("MT2CAservice.OnStart |" & ControlChars.NewLine _
                           & " Il servizio si sta avviando", TraceEventType.Information)
                Avvia()
                keepAwakeTimer = New System.Timers.Timer
                keepAwakeTimer.Interval = timerInterval
                AddHandler keepAwakeTimer.Elapsed, AddressOf keepAwakeTimer_Elapsed
                keepAwakeTimer.Enabled = True
                keepAwakeTimer.Start()
            Else
                Me.Stop()
            End If
            MyBase.OnStart(args)
        Catch ex As Exception
            server.Log("MT2CAservice.OnStart |" & ControlChars.NewLine _
                       & " Errore durante l'avvio del servizio!" & ControlChars.NewLine _
                       & ex.Message, TraceEventType.Error)
            Me.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' The timer is stopped first because its handler reads server.serverMT, which ascoltoStop sets
    ''' to Nothing.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            server.Log("MT2CAservice.OnStop |" & ControlChars.NewLine _
                       & " Il servizio si sta arrestando", TraceEventType.Information)

            If keepAwakeTimer IsNot Nothing Then keepAwakeTimer.Stop()
            server.ascoltoStop()
            server = Nothing

            MyBase.OnStop()
        Catch ex As Exception
            server.Log("MT2CAservice.OnStop |" & ControlChars.NewLine _
                       & " Errore durante l'arresto del servizio!" & ControlChars.NewLine _
                       & ex.Message, TraceEventType.Error)
            MyBase.OnStop()
        End Try
    End Sub

    ''' <summary>
    ''' Only channels that are open are paused. For example, with beforePause = AccettaUDP, only
    ''' PausaAccettaUDP runs, and any other state pauses nothing but is still saved.
    ''' </summary>
    Protected Overrides Sub OnPause()

        Try
            server.Log("MT2CAservice.OnPause |" & ControlChars.NewLine _
                       & " Il servizio viene sospeso", TraceEventType.Information)
            ' The state is read before either pause call so that OnContinue reopens exactly the
            ' channels that were open. Accetta covers both TCP and UDP, AccettaTCP covers TCP
            ' only, and AccettaUDP covers UDP only.
            beforePause = server.serverRENREVO.stato
            If beforePause = RENREVO.StatoServer.Accetta OrElse beforePause = RENREVO.StatoServer.AccettaTCP Then
                server.serverRENREVO.PausaAccetta()
            End If
            If beforePause = RENREVO.StatoServer.Accetta OrElse beforePause = RENREVO.StatoServer.AccettaUDP Then
                server.serverRENREVO.PausaAccettaUDP()
            End If
            MyBase.OnPause()
        Catch ex As Exception
            server.Log("MT2CAservice.OnPause |" & ControlChars.NewLine _
                       & " Errore durante la sospensione del servizio!" & ControlChars.NewLine _
                       & ex.Message, TraceEventType.Error)
            Me.Stop()
        End Try

    End Sub

    ''' <summary>
    ''' Reads beforePause rather than the current stato, which pausing has changed. If OnPause saw
    ''' AccettaTCP, only AccettaConnessioni runs here and UDP stays closed.
    ''' </summary>
    Protected Overrides Sub OnContinue()

        Try
            server.Log("MT2CAservice.OnContinue |" & ControlChars.NewLine _
                       & " Il servizio viene ripreso dopo la sospensione", TraceEventType.Information)

            If beforePause = RENREVO.StatoServer.Accetta OrElse beforePause = RENREVO.StatoServer.AccettaTCP Then
                server.serverRENREVO.AccettaConnessioni()
            End If
            If beforePause = RENREVO.StatoServer.Accetta OrElse beforePause = RENREVO.StatoServer.AccettaUDP Then
                server.serverRENREVO.AccettaUDP()
            End If
            MyBase.OnContinue()
        Catch ex As Exception
            server.Log("MT2CAservice.OnContinue|" & ControlChars.NewLine _
                       & " Errore durante la ripresa del servizio!" & ControlChars.NewLine _
                       & ex.Message, TraceEventType.Error)
            Me.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' System shutdown takes the same path as a normal stop, so devices are disconnected and
    ''' RENREVO is closed.
    ''' </summary>
    Protected Overrides Sub OnShutdown()
        Me.OnStop()
        MyBase.OnShutdown()
    End Sub

    ''' <summary>
    ''' An exception from a command is logged and the service keeps running rather than stopping.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        Try
            server.CustomCommand(command)
        Catch ex As Exception
            server.Log("MT2CAservice.OnCustomCommand|" & ControlChars.NewLine _
                       & " Errore durante l'invio del comando personalizzato!" & ControlChars.NewLine _
                       & ex.Message, TraceEventType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' DateTime.ToFileTimeUtc counts 100-nanosecond intervals, so dividing the gap by 10000 gives
    ''' milliseconds when TimeLastCall uses the same scale. A gap of 600,000,000 gives 60,000 ms,
    ''' which exceeds a freqPing of 30000 and calls KeepAwake. VB "/" divides in floating point, so
    ''' nothing is truncated.
    ''' </summary>
    Sub keepAwakeTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try

            ' Any modws value other than 1 makes each tick do nothing.
            If ModalitaControlloAccessi = 1 Then
                If (DateTime.Now.ToFileTimeUtc - server.serverMT.TimeLastCall) / 10000 > freqPing Then
                    server.serverMT.KeepAwake()
                End If
            End If

        Catch ex As Exception
            server.Log("MT2CAservice.keepAwakeTimer_Elapsed |" & ControlChars.NewLine _
                       & " Errore! Impossibile mantenere la connessione col server attiva!" & ControlChars.NewLine _
                       & ex.Message, TraceEventType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Call this only after OnStart has created keepAwakeTimer. The value is in milliseconds and
    ''' must be positive.
    ''' </summary>
    Public Sub SetTimer(ByVal newInterval As Integer)
        keepAwakeTimer.Interval = newInterval
    End Sub

    Public Sub New()
        ' Required by the Windows Form Designer
        InitializeComponent()
        ' Without this flag the service control manager does not route pause and continue requests
        ' to OnPause and OnContinue.
        CanPauseAndContinue = True
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    Public Function GetServiceName() As String
        Return Me.ServiceName
    End Function


    ''' <summary>
    ''' Each AppSettings string is converted implicitly to the field's type. A missing key gives 0
    ''' or False, and a non-numeric value raises InvalidCastException, which is caught in OnStart.
    ''' </summary>
    Sub Inizializza()
        _Debug = ConfigurationManager.AppSettings.Item("Debug")
        Modalita = ConfigurationManager.AppSettings.Item("Modalita")
        ModalitaControlloAccessi = ConfigurationManager.AppSettings.Item("modws")
        freqPing = ConfigurationManager.AppSettings.Item("FreqPingServer")
        timerInterval = ConfigurationManager.AppSettings.Item("FreqAggiornamento")

    End Sub

    Sub Avvia()
        ' Devices are connected only from state Fermo, right after accepting starts. The match on
        ' "Base" is a case-sensitive prefix match.
        If server.serverRENREVO.stato = RENREVO.StatoServer.Fermo Then
            server.serverRENREVO.AccettaConnessioni()
            ' Contenitori and each Dispositivi are enumerated as key/value pairs, so the device
            ' object is dev.Value.
            For Each cont In server.serverRENREVO.Contenitori
                For Each dev In cont.Dispositivi
                    If dev.Value.description.StartsWith("Base") Then
                        dev.Value.Connetti(True)
                    End If
                Next
            Next

        End If
    End Sub
End Class

''' <summary>
''' Owns the two linked servers and the shared logger, and gives the service its logging, teardown
''' and custom-command handling.
''' </summary>
Class MT2CAserver
    Public Enum statoServer
        ''' <summary>
        ''' With errore at -1 and fermo at 0, avviato takes the next value, 1.
        ''' </summary>
        errore = -1
        fermo = 0 'Chiusura
        avviato
    End Enum
    Public serverRENREVO As RENREVO.RenrevoServerMT
    Public serverMT As MT.MTserver
    ''' <summary>
    ''' The same instance is passed to both inner servers, so all three write to one log.
    ''' </summary>
    Dim logger As Logging.Log

    ''' <summary>
    ''' An exception is logged and swallowed, so the instance can come back with serverMT or
    ''' serverRENREVO still Nothing. Later calls on them then raise NullReferenceException in the caller.
    ''' </summary>
    Public Sub New()
        Try
            ' The logger is created first so the Catch below can log a failure in any later step.
            logger = New Logging.Log
            ' The MT server receives the date of the day the service object was built.
            serverMT = New MT.MTserver(ConfigurationManager.AppSettings.Item("LocalConnection"), Date.Today, ConfigurationManager.AppSettings.Item("wsUrl"), logger)
            serverRENREVO = New RENREVO.RenrevoServerMT(ConfigurationManager.AppSettings.Item("RENREVOServerID"), ConfigurationManager.AppSettings.Item("RENREVOServerTcpPort"), IPAddress.Any, ConfigurationManager.AppSettings.Item("RENREVOServerUdpPort"), logger)
            serverMT.Passepartout = ConfigurationManager.AppSettings.Item("Passepartout")
            ' Gives the RENREVO server direct access to the MT server that was just created.
            serverRENREVO.serverMT = serverMT
            serverRENREVO.sound = ConfigurationManager.AppSettings.Item("PWS_Sound")
            serverRENREVO.PWS_timeout = ConfigurationManager.AppSettings.Item("PWS_Timeout")
            ConfiguraContenitori()
            ConfiguraControllori()

        Catch ex As Exception
            Log("MT2CAserver.New |" & ControlChars.NewLine & " " & ex.Message, TraceEventType.Error)
        End Try
    End Sub

    Public Sub Log(ByVal testo As String, ByVal type As TraceEventType, Optional ByVal eventID As Integer = 0)
        logger.WriteEntry(testo, type, eventID)
    End Sub

    ''' <summary>
    ''' Settings are numbered from 1. With NumeroContenitori = 2, the loop reads CodiceContenitore1
    ''' and 2, DSCRcontenitore1 and 2 and SogliaContenitore1 and 2, and assigns container IDs 1 and
    ''' 2. A count of 0 gives a loop from 0 to -1, which adds nothing.
    ''' </summary>
    Public Sub ConfiguraContenitori()
        Dim i As Integer
        For i = 0 To ConfigurationManager.AppSettings.Item("NumeroContenitori") - 1
            serverRENREVO.AggiungiContenitore(i + 1, ConfigurationManager.AppSettings.Item("CodiceContenitore" & (i + 1)), ConfigurationManager.AppSettings.Item("DSCRcontenitore" & (i + 1)), ConfigurationManager.AppSettings.Item("SogliaContenitore" & (i + 1)))
        Next
        ' Devices are added after all containers, each naming its container through its
        ' CodiceContenitoredeviceN setting.
        For i = 0 To ConfigurationManager.AppSettings.Item("NumeroDispositivi") - 1
            ' Every device is given the same RENREVOServerTcpPort.
            serverRENREVO.AggiungiDispositivo(ConfigurationManager.AppSettings.Item("IDdevice" & (i + 1)), ConfigurationManager.AppSettings.Item("IPdevice" & (i + 1)), ConfigurationManager.AppSettings.Item("RENREVOServerTcpPort"), ConfigurationManager.AppSettings.Item("DSCRdevice" & (i + 1)), ConfigurationManager.AppSettings.Item("CodiceContenitoredevice" & (i + 1)))
        Next
    End Sub

    ''' <summary>
    ''' Appends each controller followed by a semicolon to whatever elencoControllori already holds,
    ''' so IPControllore1 = A and IPControllore2 = B add "A;B;".
    ''' </summary>
    Public Sub ConfiguraControllori()
        For i As Integer = 0 To ConfigurationManager.AppSettings.Item("NumeroControllori") - 1
            serverRENREVO.elencoControllori &= ConfigurationManager.AppSettings.Item("IPControllore" & (i + 1)) & ";"
        Next
    End Sub

    ''' <summary>
    ''' serverMT is dropped without any call on it. Both steps check for Nothing, so a second call
    ''' does no work.
    ''' </summary>
    Public Sub ascoltoStop()
        If serverMT IsNot Nothing Then
            serverMT = Nothing
        End If
        If serverRENREVO IsNot Nothing Then
            ' The Base devices are disconnected before serverRENREVO is closed and released.
            For Each cont In serverRENREVO.Contenitori
                For Each dev In cont.Dispositivi
                    If dev.Value.description.StartsWith("Base") Then
                        dev.Value.Disconnetti()
                    End If
                Next
            Next

            serverRENREVO.Close()
            serverRENREVO = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Codes 130 and 131 start or close the server, 140 and 141 enable or disable TCP, 150 and 151
    ''' do the same for UDP, and 160 and 161 connect or disconnect Base devices. A command whose
    ''' state check fails is ignored without logging, while 160 and 161 log either way. Unknown
    ''' codes do nothing.
    ''' </summary>
    Public Sub CustomCommand(ByVal command As Integer)
        Select Case command
            Case 130 'avvia
                If serverRENREVO.stato = RENREVO.StatoServer.Fermo Then
                    serverRENREVO.AccettaConnessioni()
                    Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                        & " Server avviato", TraceEventType.Information)
                End If
            Case 131
                ' stato is used as a Boolean here, so any nonzero state passes the check.
                If serverRENREVO.stato Then
                    serverRENREVO.Close()
                    Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                        & " Server fermato", TraceEventType.Information)
                End If
            Case 140
                ' Turns TCP on only when it is off and the server is not Fermo, for example from
                ' AccettaUDP; from Fermo, code 130 is needed.
                If serverRENREVO.stato <> RENREVO.StatoServer.Accetta AndAlso serverRENREVO.stato <> RENREVO.StatoServer.AccettaTCP AndAlso serverRENREVO.stato <> RENREVO.StatoServer.Fermo Then
                    serverRENREVO.AccettaConnessioni()
                    Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                        & " Ricezione delle connessioni TCP abilitata", TraceEventType.Information)
                End If
            Case 141
                If serverRENREVO.stato = RENREVO.StatoServer.Accetta OrElse serverRENREVO.stato = RENREVO.StatoServer.AccettaTCP Then
                    serverRENREVO.PausaAccetta()
                    Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                        & " Ricezione delle connessioni TCP disabilitata", TraceEventType.Information)
                End If

            Case 150
                ' Turns UDP on only when it is off and the server is not Fermo, for example from
                ' AccettaTCP.
                If serverRENREVO.stato <> RENREVO.StatoServer.Accetta AndAlso serverRENREVO.stato <> RENREVO.StatoServer.AccettaUDP AndAlso serverRENREVO.stato <> RENREVO.StatoServer.Fermo Then
                    serverRENREVO.AccettaUDP()
                    Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                        & " Ricezione delle connessioni UDP abilitata", TraceEventType.Information)
                End If

            Case 151
                If serverRENREVO.stato = RENREVO.StatoServer.Accetta OrElse serverRENREVO.stato = RENREVO.StatoServer.AccettaUDP Then
                    serverRENREVO.PausaAccettaUDP()
                    Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                        & " Ricezione delle connessioni UDP disabilitata", TraceEventType.Information)
                End If


            Case 160
                If serverRENREVO.stato Then
                    For Each cont In serverRENREVO.Contenitori
                        For Each dev In cont.Dispositivi
                            If dev.Value.description.StartsWith("Base") Then
                                ' Only Base devices whose stato is False are connected, so devices
                                ' that are already connected are left alone.
                                If dev.Value.stato = False Then
                                    dev.Value.Connetti(True)
                                End If
                            End If
                        Next
                    Next
                End If
                Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                    & " Connessione con i dispositivi server impostata", TraceEventType.Information)
            Case 161
                If serverRENREVO.stato Then

                    For Each cont In serverRENREVO.Contenitori
                        For Each dev In cont.Dispositivi
                            If dev.Value.description.StartsWith("Base") Then
                                ' Only Base devices whose stato is True are disconnected.
                                If dev.Value.stato = True Then
                                    dev.Value.Disconnetti()
                                End If
                            End If
                        Next
                    Next

                End If
                Log("MT2CAserver.CustomCommand |" & ControlChars.NewLine _
                    & " Dispositivi server disconnessi", TraceEventType.Information)
        End Select
    End Sub

    ''' <summary>
    ''' Serves a single connection on port 10025 and then returns. It blocks in AcceptTcpClient,
    ''' makes one Read, decodes it as ISO-8859-1 and echoes it back with the prefix "ricevuto : ".
    ''' Only SocketException is caught, and Finally stops the listener in every case.
    ''' </summary>
    Public Sub AscoltoTCP()
        Dim netStream As NetworkStream
        Dim bytes As Byte()
        Dim bytesRead As Integer
        Dim dataReceived As String
        EventLog.WriteEntry("MT2CAservice", "AscoltoTCP")
        Dim listener As New TcpListener(IPAddress.Any, 10025)
        Try

            listener.Start()

            Dim client As TcpClient = listener.AcceptTcpClient
            EventLog.WriteEntry("MT2CAservice", "CustCmd : " & CType(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString)

            netStream = client.GetStream

            ' ReDim with ReceiveBufferSize allocates one element more than that size, and Read
            ' asks for at most ReceiveBufferSize bytes. Data arriving after the first Read is not
            ' collected.
            ReDim bytes(client.ReceiveBufferSize)
            bytesRead = netStream.Read(bytes, 0, client.ReceiveBufferSize)
            ' ISO-8859-1 maps each byte to exactly one character, so the echoed reply carries the
            ' same bytes back.
            dataReceived = Encoding.GetEncoding("iso-8859-1").GetString(bytes, 0, bytesRead)

            Dim replyBytes = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes("ricevuto : " & dataReceived)
            netStream.Write(replyBytes, 0, replyBytes.Length)

            client.Close()
            client = Nothing

        Catch sockEx As SocketException
            ' The socket error code is written to the event log, and the Finally block still stops
            ' the listener.
            EventLog.WriteEntry("MT2CAservice", "CustCmd : " & sockEx.ErrorCode)
        Finally
            listener.Stop()
        End Try
    End Sub
End Class
