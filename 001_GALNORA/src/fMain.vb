' A Windows Forms control panel for a Windows service and for the text command protocol that the
' service accepts over TCP. The service's start, stop, pause and continue go through a
' ServiceController, allowed only for administrators and polled by a timer. Every other command is
' sent as ISO-8859-1 text over one shared TcpClient through connetti, comando and disconnetti, and
' each caller must pair a connetti with a disconnetti. Ticket, RENREVO and PowerScan commands run
' on worker threads and return their results through the Invoke helpers, which apply control
' updates on the UI thread. Replies are judged by substring tests on the service's Italian text,
' such as "Errore", "Fermo" or "accettate".
Imports System.ServiceProcess
Imports System.Net.Sockets
Imports System.Threading

Public Class fMain

    ''' <summary>
    ''' Replaced on each fresh connect in connetti; it and networkStream are only usable while
    ''' connesso is True.
    ''' </summary>
    Private tcpClient As TcpClient
    Private networkStream As NetworkStream
    ''' <summary>
    ''' True from a successful fresh connect until the disconnetti that brings mantieniConnessione
    ''' back to zero.
    ''' </summary>
    Private connesso As Boolean
    ''' <summary>
    ''' Counts connetti calls not yet matched by disconnetti, and the socket is closed only when it
    ''' returns to zero. Example: the Connect button takes it to 1 and a device command takes it to
    ''' 2; that command's disconnetti brings it back to 1, so the manual session stays open.
    ''' </summary>
    Private mantieniConnessione As Integer
    ' The command threads share one connection: one request and its reply at a time.
    Private lockConnessione As New Object
    ''' <summary>
    ''' Shows each run of service failures once: it is set after the first error box and cleared
    ''' after the next successful pass, so repeated timer ticks do not open a box on every tick.
    ''' </summary>
    Private errore As Boolean

    ''' <summary>
    ''' At load, checkState and fillDevices try the TCP service at the address in txtIp and txtPort;
    ''' if it can't be reached, connetti returns False and the captions and lists keep their
    ''' designer state.
    ''' </summary>
    Private Sub fMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        errore = False
        connesso = False
        mantieniConnessione = 0
        btnSend.Enabled = False

        checkState()

        ' The controller has to be bound to a service name before gestisciServiceController calls
        ' Refresh or reads Status.
        GALNORAServiceController.ServiceName = "MT2CAservice"
        ' The polling timer starts only for administrators, because each tick runs
        ' gestisciServiceController, which would otherwise show the permission box on every tick.
        If checkPermission() = False Then
            gbServiceController.Enabled = False
        Else
            fMainTimer.Start()
        End If

        cmbDevicePWS.Items.Clear()
        cmbDeviceWS.Items.Clear()
        cmbDeviceRENREVO.Items.Clear()
        fillDevices()

    End Sub

    ''' <summary>
    ''' The default button is No, so pressing Enter cancels the close. If a manual session is open,
    ''' clicking btnConnection sends QUIT and releases that session's reference before the
    ''' controller is closed.
    ''' </summary>
    Private Sub fMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing

        If MessageBox.Show("Sei sicuro?", "Chiusura", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No Then
            e.Cancel = True
        Else
            If connesso = True Then
                btnConnection.PerformClick()
            End If
            If GALNORAServiceController IsNot Nothing Then
                GALNORAServiceController.Close()
                GALNORAServiceController = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each tick reuses the status button, which is operation 0: refresh and show the status, with
    ''' no action taken.
    ''' </summary>
    Private Sub fMainTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles fMainTimer.Tick

        btnStatus.PerformClick()

    End Sub

#Region "thread"

    ''' <summary>
    ''' The helpers in this region call themselves again through Invoke when used off the UI thread.
    ''' Invoke blocks, so the worker thread waits until the control has been changed.
    ''' </summary>
    Private Delegate Sub AddCmbItemDelegate(ByVal ctrl As ComboBox, ByVal item As Object)
    Private Sub AddCmbItem(ByVal ctrl As ComboBox, ByVal item As Object)
        If Me.InvokeRequired Then
            Dim del As New AddCmbItemDelegate(AddressOf AddCmbItem)
            Me.Invoke(del, New Object() {ctrl, item})
        Else
            ctrl.Items.Add(item)
        End If
    End Sub

    Private Delegate Sub ChangeButtonTextDelegate(ByVal ctrl As Control, ByVal text As String)
    Private Sub ChangeButtonText(ByVal ctrl As Control, ByVal text As String)
        If Me.InvokeRequired Then
            Dim del As New ChangeButtonTextDelegate(AddressOf ChangeButtonText)
            Me.Invoke(del, New Object() {ctrl, text})
        Else
            ctrl.Text = text
        End If
    End Sub

    Private Delegate Sub ChangeTextBoxTextDelegate(ByVal ctrl As Control, ByVal text As String)
    Private Sub ChangeTextBoxText(ByVal ctrl As Control, ByVal text As String)
        If Me.InvokeRequired Then
            Dim del As New ChangeTextBoxTextDelegate(AddressOf ChangeTextBoxText)
            Me.Invoke(del, New Object() {ctrl, text})
        Else
            ctrl.Text = text
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Brings the toggle captions into line with the running service. It only ever sets the
    ''' "running" or "accepting" captions; the opposite captions are set by btnStop and by the
    ''' toggle handlers. It goes through ChangeButtonText because serviceStart calls it from a
    ''' worker thread.
    ''' </summary>
    Protected Sub checkState()

        If connetti() Then

            Dim tmp As String

            tmp = comando("SERVERSTATE", True)
            ' The server counts as running when the reply has the state label and does not say
            ' "Fermo".
            If tmp.Contains("Stato server") AndAlso Not tmp.Contains("Fermo") Then
                ChangeButtonText(btnServer, "Ferma Server")
            End If

            tmp = comando("TCPSTATE", True)
            If tmp.Contains("accettate") Then
                ChangeButtonText(btnTCP, "Ignora connessioni TCP")
            End If

            tmp = comando("UDPSTATE", True)
            If tmp.Contains("accettate") Then
                ChangeButtonText(btnUDP, "Ignora connessioni UDP")
            End If

            disconnetti()

        End If

    End Sub

    ''' <summary>
    ''' Asks the service for a semicolon-separated device list and adds each entry to the combo
    ''' boxes. It never clears them, so callers clear first, as Load and btnStart do. An empty
    ''' reply, a failed connection or a reply containing "Errore" leaves the lists as they are.
    ''' AddCmbItem is used because serviceStart runs this off the UI thread.
    ''' </summary>
    Protected Sub fillDevices()

        Dim devices As String = ""
        Dim devList As String()
        Dim tmp As String

        devList = New String() {}

        If connetti() Then
            devices = comando("GETDEVICES", True)
            disconnetti()
        End If

        If devices <> "" AndAlso Not devices.Contains("Errore") Then
            devList = devices.Split(";"c)
            ' Entries containing "Base" or "Pistola" go to the PowerScan list, all others to RENREVO,
            ' and every entry to the web-service list. Example: "Base1;Pistola2;Gate3" puts two
            ' entries in PWS, one in RENREVO and three in WS.
            For Each tmp In devList
                If tmp.Contains("Base") OrElse tmp.Contains("Pistola") Then
                    AddCmbItem(cmbDevicePWS, tmp)
                Else
                    AddCmbItem(cmbDeviceRENREVO, tmp)
                End If
                AddCmbItem(cmbDeviceWS, tmp)
            Next
        End If

    End Sub

#Region "menu"

    Private Sub EsciToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EsciToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub GuidaToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GuidaToolStripMenuItem.Click
        fGuide.ShowDialog()
    End Sub

    Private Sub InformazioniSuToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InformazioniSuToolStripMenuItem.Click
        fAbout.ShowDialog()
    End Sub

#End Region

#Region "galnora controller"

    ''' <summary>
    ''' The caption itself holds the toggle state. It changes only when gestioneGALNORA returns
    ''' True, which means the reply had no "Errore".
    ''' </summary>
    Private Sub btnServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServer.Click

        If btnServer.Text = "Avvia Server" Then
            If gestioneGALNORA("SERVERSTART") = True Then
                btnServer.Text = "Ferma Server"
            End If
        Else
            If gestioneGALNORA("SERVERSTOP") = True Then
                btnServer.Text = "Avvia Server"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows the service's reply to SERVERSTATE in a message box and changes no caption.
    ''' </summary>
    Private Sub btnServerState_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerState.Click

        gestioneGALNORA("SERVERSTATE")

    End Sub

    Private Sub btnTCP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTCP.Click

        If btnTCP.Text = "Accetta connessioni TCP" Then
            If gestioneGALNORA("TCPSTART") = True Then
                btnTCP.Text = "Ignora connessioni TCP"
            End If
        Else
            If gestioneGALNORA("TCPSTOP") = True Then
                btnTCP.Text = "Accetta connessioni TCP"
            End If
        End If

    End Sub

    Private Sub btnTCPState_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTCPState.Click

        gestioneGALNORA("TCPSTATE")

    End Sub

    Private Sub btnUDP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUDP.Click

        If btnUDP.Text = "Accetta connessioni UDP" Then
            If gestioneGALNORA("UDPSTART") = True Then
                btnUDP.Text = "Ignora connessioni UDP"
            End If
        Else
            If gestioneGALNORA("UDPSTOP") = True Then
                btnUDP.Text = "Accetta connessioni UDP"
            End If
        End If


    End Sub

    Private Sub btnUDPState_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUDPState.Click

        gestioneGALNORA("UDPSTATE")

    End Sub

    ''' <summary>
    ''' Any caption other than the exact "Connetti ai dispositivi server" text takes the disconnect
    ''' branch.
    ''' </summary>
    Private Sub btnServerDevices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnServerDevices.Click

        If btnServerDevices.Text = "Connetti ai dispositivi server" Then
            If gestioneGALNORA("CLIENTMODECONNECT") = True Then
                btnServerDevices.Text = "Disconnetti dai dispositi server"
            End If
        Else
            If gestioneGALNORA("CLIENTMODEDISCONNECT") = True Then
                btnServerDevices.Text = "Connetti ai dispositivi server"
            End If
        End If


    End Sub

    ''' <summary>
    ''' Connects, sends one command, disconnects and shows the reply with an icon picked by
    ''' substring. It returns False only for the Critical icon. Example: if the connection fails,
    ''' the default text contains "Errore", so the icon is Critical and the result is False. A reply
    ''' containing "già" or "fermo" gets Exclamation and still returns True, so the toggle handlers
    ''' flip their caption.
    ''' </summary>
    Protected Function gestioneGALNORA(ByVal cmd As String) As Boolean

        Dim result As String = "Errore di connessione al servizio GALNORA"

        If connetti() Then
            result = comando(cmd, True)
            disconnetti()
        End If

        Dim style As MsgBoxStyle = MsgBoxStyle.Information
        If result.Contains("Errore") Then
            style = MsgBoxStyle.Critical
        ElseIf result.Contains("già") OrElse result.Contains("fermo") Then
            style = MsgBoxStyle.Exclamation
        End If
        MsgBox(result, style, "Gestione GALNORA - " & cmd)

        If style = MsgBoxStyle.Critical Then
            Return False
        Else
            Return True
        End If

    End Function

#End Region

#Region "services controller"

    Private Sub btnStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStatus.Click

        gestisciServiceController(0)

    End Sub

    ''' <summary>
    ''' The lists are cleared because serviceStart refills them. The start request is issued
    ''' synchronously, and then a worker thread waits out StartPending so the form stays responsive.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click

        cmbDevicePWS.Items.Clear()
        cmbDeviceWS.Items.Clear()
        cmbDeviceRENREVO.Items.Clear()

        'avvio il servizio
        gestisciServiceController(1)

        Dim thread As New Thread(AddressOf serviceStart)
        thread.Name = "serviceStart"
        thread.Start()

    End Sub

    ''' <summary>
    ''' The three captions are reset to their "off" text after the stop request, whatever state the
    ''' service reports.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click

        cmbDevicePWS.Items.Clear()
        cmbDeviceWS.Items.Clear()
        cmbDeviceRENREVO.Items.Clear()

        'arresto il servizio
        gestisciServiceController(2)

        ChangeButtonText(btnServer, "Avvia Server")
        ChangeButtonText(btnTCP, "Accetta connessioni TCP")
        ChangeButtonText(btnUDP, "Accetta connessioni UDP")

    End Sub

    Private Sub btnPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPause.Click

        'metto in pausa il servizio
        gestisciServiceController(3)

    End Sub

    Private Sub btnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnContinue.Click

        'riprendo il servizio se messo in pausa
        gestisciServiceController(4)

    End Sub

    ''' <summary>
    ''' The number in the numeric box is passed to the service as its custom control code.
    ''' </summary>
    Private Sub btnCustomCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCustomCommand.Click

        If checkPermission() Then
            GALNORAServiceController.ExecuteCommand(CInt(nudCustomCommand.Value))
        Else
            MsgBox("Sono richiesti i permessi di amministratore!", MsgBoxStyle.Critical, "Permesso negato")
        End If

    End Sub

    ''' <summary>
    ''' operazione codes: 0 only refreshes and shows the status, 1 starts, 2 stops, 3 pauses and 4
    ''' continues; any other value acts like 0. Each action runs only from the matching status, so
    ''' starting a running service just updates the display. Refresh comes first because
    ''' ServiceController caches Status.
    ''' </summary>
    Protected Sub gestisciServiceController(ByVal operazione As Integer)

        Try
            GALNORAServiceController.Refresh()

            'check permission
            If checkPermission() Then

                Select Case operazione
                    Case 1 'Avvio
                        If GALNORAServiceController.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                            GALNORAServiceController.Start()
                            GALNORAServiceController.Refresh()
                        End If
                    Case 2 'Stop
                        If GALNORAServiceController.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            If GALNORAServiceController.CanStop = True Then
                                GALNORAServiceController.Stop()
                                GALNORAServiceController.Refresh()
                            End If
                        End If
                    Case 3 'Pausa
                        If GALNORAServiceController.Status = ServiceProcess.ServiceControllerStatus.Running Then
                            If GALNORAServiceController.CanPauseAndContinue = True Then
                                GALNORAServiceController.Pause()
                                GALNORAServiceController.Refresh()
                            End If
                        End If
                    Case 4 'Riprendi
                        If GALNORAServiceController.Status = ServiceProcess.ServiceControllerStatus.Paused Then
                            If GALNORAServiceController.CanPauseAndContinue = True Then
                                GALNORAServiceController.Continue()
                                GALNORAServiceController.Refresh()
                            End If
                        End If
                End Select

                ' Start and Stop are not waited on, so the text here is often a pending state; a
                ' later timer tick shows the settled one.
                txtStatus.Text = GALNORAServiceController.Status.ToString

                errore = False

            Else
                MsgBox("Sono richiesti i permessi di amministratore!", MsgBoxStyle.Critical, "Permesso negato")
            End If

        Catch msgEx As Exception
            If errore = False Then
                errore = True
                MsgBox("E' stato riscontrato un errore:" & vbNewLine & msgEx.Message, MsgBoxStyle.Critical, "Errore")
                txtStatus.Text = "Errore"
            End If
        End Try

    End Sub

    Protected Function checkPermission() As Boolean

        ' My.User reflects the Windows identity of the running process.
        If My.User.IsInRole(ApplicationServices.BuiltInRole.Administrator) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Runs on the thread started by btnStart. It calls Refresh in a loop until the status leaves
    ''' StartPending, and only a Running result triggers refilling the device lists and syncing the
    ''' captions. It shares errore with gestisciServiceController to keep error boxes to one per
    ''' failure run.
    ''' </summary>
    Private Sub serviceStart()
        Try
            Do
                GALNORAServiceController.Refresh()
            Loop While GALNORAServiceController.Status = ServiceProcess.ServiceControllerStatus.StartPending
            If GALNORAServiceController.Status = ServiceProcess.ServiceControllerStatus.Running Then
                fillDevices()
                checkState()
            End If
            errore = False
        Catch msgEx As Exception
            If errore = False Then
                errore = True
                MsgBox("E' stato riscontrato un errore:" & vbNewLine & msgEx.Message, MsgBoxStyle.Critical, "Errore")
            End If
        End Try
    End Sub

#End Region

#Region "tcp controller"

    ''' <summary>
    ''' Connect takes one counted reference and holds it until Disconnect, so commands sent
    ''' meanwhile reuse the same socket.
    ''' </summary>
    Private Sub btnConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnection.Click

        If Not connesso Then
            If connetti() Then
                btnSend.Enabled = True
                btnConnection.Text = "Disconnect"
            Else
                MsgBox("Errore di connessione al servizio GALNORA!", MsgBoxStyle.Critical, "Errore connessione")
            End If
        Else
            Dim Writer As Byte() = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes("QUIT")
            Try
                ' QUIT ends the service's session, so it is sent only when no helper command holds it.
                SyncLock lockConnessione
                    ' A count of 1 means only the manual session holds the connection.
                    If mantieniConnessione = 1 Then
                        networkStream.Write(Writer, 0, Writer.Length)
                        scrivi("Inviato: QUIT")
                    End If
                End SyncLock
            Catch msgEx As Exception
                scrivi("Errore: " & msgEx.Message)
            Finally
                ' Runs in Finally, so the manual reference is released even if writing QUIT
                ' failed.
                If disconnetti() Then
                    btnSend.Enabled = False
                    btnConnection.Text = "Connect"
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The text is uppercased in place. QUIT is routed to the disconnect path rather than sent raw,
    ''' so the reference count stays balanced. Other commands use the manual session's socket
    ''' without calling connetti; if there is none, comando catches the exception and the log shows
    ''' its "Errore: ..." text.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click

        If txtMessage.Text <> "" Then
            txtMessage.Text = txtMessage.Text.ToUpper
            If txtMessage.Text <> "QUIT" Then
                scrivi("Inviato: " & txtMessage.Text)
                Dim reply As String = comando(txtMessage.Text, True)
                scrivi("Ricevuto: " & reply)
            Else
                btnConnection_Click(sender, e)
            End If
        Else
            MsgBox("Inserire un comando da eseguire!", MsgBoxStyle.Exclamation, "Inserire comando!")
        End If

    End Sub

    ''' <summary>
    ''' Enter in the message box acts like the Send button.
    ''' </summary>
    Private Sub txtMessage_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMessage.KeyDown

        If e.KeyCode = Keys.Return Then
            btnSend_Click(sender, e)
        End If

    End Sub

    ''' <summary>
    ''' Under the lock, an existing connection just gains a reference. Otherwise it opens a new one,
    ''' and any failure closes the client and returns False without changing the count. The CInt of
    ''' the port text sits inside the Try, so a non-numeric port such as "abc" throws there and
    ''' gives False.
    ''' </summary>
    Private Function connetti() As Boolean
        SyncLock lockConnessione

            If connesso Then
                mantieniConnessione += 1
                Return True
            End If

            tcpClient = New TcpClient()
            Try
                tcpClient.Connect(txtIp.Text, CInt(txtPort.Text))
            Catch msgEx As Exception
                tcpClient.Close()
                Return False
            End Try

            networkStream = tcpClient.GetStream()

            ' A stream that can't both read and write is dropped, because comando needs both
            ' directions.
            If Not networkStream.CanRead Then
                tcpClient.Close()
                Return False
            End If

            If Not networkStream.CanWrite Then
                tcpClient.Close()
                Return False
            End If

            connesso = True
            mantieniConnessione += 1

            Return True
        End SyncLock

    End Function

    ''' <summary>
    ''' Releases one reference and closes the socket when the count reaches zero. It returns True
    ''' when nothing is connected. It returns False only if Close throws, and then connesso stays
    ''' True with a count of 0.
    ''' </summary>
    Private Function disconnetti() As Boolean
        SyncLock lockConnessione

            If connesso Then
                mantieniConnessione -= 1
                If mantieniConnessione = 0 Then
                    Try
                        tcpClient.Close()
                        connesso = False
                    Catch msgEx As Exception
                        Return False
                    End Try
                End If
            End If

            Return True
        End SyncLock

    End Function

    ''' <summary>
    ''' Writes msg as ISO-8859-1 bytes and, when waitRisp is set, returns whatever a single Read
    ''' delivers as the reply. The buffer declared as Reader(n) has n+1 elements, and at most
    ''' ReceiveBufferSize bytes are read. Any exception comes back as "Errore: " plus its message,
    ''' so callers' "Errore" tests treat it as a failure. It needs an open connection from connetti.
    ''' </summary>
    Private Function comando(ByVal msg As String, ByVal waitRisp As Boolean) As String

        Dim Writer As Byte() = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(msg)

        Try
            ' the request and its reply, with no other thread's in between
            SyncLock lockConnessione
                networkStream.Write(Writer, 0, Writer.Length)
                If waitRisp Then
                    Dim Reader(tcpClient.ReceiveBufferSize) As Byte
                    Dim bytesRead As Integer = networkStream.Read(Reader, 0, tcpClient.ReceiveBufferSize)
                    Return System.Text.Encoding.GetEncoding("iso-8859-1").GetString(Reader, 0, bytesRead)
                Else
                    Return ""
                End If
            End SyncLock
        Catch msgEx As Exception
            Return "Errore: " & msgEx.Message
        End Try

    End Function

    ''' <summary>
    ''' Selecting the last index scrolls the list to the new line, and ClearSelected then removes
    ''' the highlight. Its callers run on the UI thread.
    ''' </summary>
    Private Sub scrivi(ByVal testo As String)

        lbDialog.Items.Add(testo)
        lbDialog.SelectedIndex = lbDialog.Items.Count - 1
        lbDialog.ClearSelected()

    End Sub

#End Region

#Region "web service Ring Driver"

    Private Sub btnVerify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVerify.Click

        txtEsitoWS.Text = "In attesa ..."
        ' False asks the service only to check the ticket; btnValidate passes True.
        controllaBiglietto(False)

    End Sub

    Private Sub btnValidate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnValidate.Click

        txtEsitoWS.Text = "In attesa ..."
        controllaBiglietto(True)

    End Sub

    ''' <summary>
    ''' The barcode is uppercased and stripped of hyphens and written back, so "ab-12-cd" becomes
    ''' "AB12CD". The device and barcode are read on the UI thread before the worker starts, so the
    ''' worker gets plain values instead of reading controls.
    ''' </summary>
    Protected Sub controllaBiglietto(ByVal convalida As Boolean)

        Dim devpar As String
        Dim barcodepar As String

        txtBarcode.Text = txtBarcode.Text.ToUpper.Replace("-", "")
        devpar = cmbDeviceWS.SelectedItem
        barcodepar = txtBarcode.Text

        Dim thread As New Thread(Sub() controllaBigliettoThread(convalida, devpar, barcodepar))
        thread.Name = "controllaBigliettoThread" & txtBarcode.Text
        thread.Start()

    End Sub

    ''' <summary>
    ''' CInt(True) is -1 in VB and CInt(False) is 0. Validating "AB12CD" on device "Gate3" therefore
    ''' sends "WS;-1;AB12CD;Gate3".
    ''' </summary>
    Protected Sub controllaBigliettoThread(ByVal convalida As Boolean, ByVal dev As String, ByVal barcode As String)

        Dim result As String = ""
        Dim incasso As Integer = CInt(convalida)

        Try
            If dev Is Nothing Then
                result = "Selezionare un dispositivo!"
            ElseIf barcode = "" Then
                result = "Inserire un barcode!"
            Else
                If connetti() Then
                    result = comando("WS;" & incasso & ";" & barcode & ";" & dev, True)
                    disconnetti()
                Else
                    result = "Errore di connessione al servizio GALNORA"
                End If
            End If
        Catch msgEx As Exception
            result = msgEx.Message
        End Try

        ' The result is shown whether it is the reply, a validation message or an exception
        ' message.
        ChangeTextBoxText(txtEsitoWS, result)

    End Sub

#End Region

#Region "Device RENREVO"

    Private Sub btnCommandRENREVO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCommandRENREVO.Click

        txtEsitoRENREVO.Text = "In attesa ..."
        ' SelectedIndex is -1 when no command is selected; the worker turns that into a message
        ' instead of sending.
        comandoRENREVO(cmbCommandRENREVO.SelectedIndex)

    End Sub

    Protected Sub comandoRENREVO(ByVal val As Integer)

        Dim devpar As String = cmbDeviceRENREVO.SelectedItem
        Dim thread As New Thread(Sub() comandoRENREVOThread(val, devpar))
        thread.Name = "comandoRENREVOThread" & val
        thread.Start()

    End Sub


    ''' <summary>
    ''' Sends "RENREVO;" followed by the command index and device name, so index 2 on "Gate3" gives
    ''' "RENREVO;2;Gate3".
    ''' </summary>
    Protected Sub comandoRENREVOThread(ByVal val As Integer, ByVal dev As String)

        Dim result As String = ""

        Try
            If dev Is Nothing Then
                result = "Selezionare un dispositivo!"
            ElseIf val < 0 Then
                result = "Selezionare un comando!"
            Else
                If connetti() Then
                    result = comando("RENREVO;" & val & ";" & dev, True)
                    disconnetti()
                Else
                    result = "Errore di connessione al servizio GALNORA"
                End If
            End If
        Catch msgEx As Exception
            result = msgEx.Message
        End Try

        ChangeTextBoxText(txtEsitoRENREVO, result)

    End Sub

#End Region

#Region "Device POWER SCAN"

    ''' <summary>
    ''' Reset is turned off for entries containing "Base", which leaves only the check command for
    ''' them.
    ''' </summary>
    Private Sub cmbDevicePWS_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDevicePWS.SelectedIndexChanged

        Dim sel As ComboBox = CType(sender, ComboBox)

        If sel.GetItemText(sel.SelectedItem).Contains("Base") Then
            btnResetPWS.Enabled = False
        Else
            btnResetPWS.Enabled = True
        End If

    End Sub

    Private Sub btnCheckPWS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckPWS.Click

        txtEsitoPWS.Text = "In attesa ..."
        comandoPWS(0)

    End Sub

    Private Sub btnResetPWS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResetPWS.Click

        txtEsitoPWS.Text = "In attesa ..."
        comandoPWS(1)

    End Sub

    ''' <summary>
    ''' val is 0 for check and 1 for reset, as set by the two buttons; reset on "Pistola2" sends
    ''' "PWS;1;Pistola2".
    ''' </summary>
    Protected Sub comandoPWS(ByVal val As Integer)

        Dim devpar As String = cmbDevicePWS.SelectedItem
        Dim thread As New Thread(Sub() comandoPWSThread(val, devpar))
        thread.Name = "comandoPWSThread" & val
        thread.Start()

    End Sub

    ''' <summary>
    ''' Only the device is checked, because the buttons always pass 0 or 1.
    ''' </summary>
    Protected Sub comandoPWSThread(ByVal val As Integer, ByVal dev As String)

        Dim result As String = ""

        Try
            If dev Is Nothing Then
                result = "Selezionare un dispositivo!"
            Else
                If connetti() Then
                    result = comando("PWS;" & val & ";" & dev, True)
                    disconnetti()
                Else
                    result = "Errore di connessione al servizio GALNORA"
                End If
            End If
        Catch msgEx As Exception
            result = msgEx.Message
        End Try

        ChangeTextBoxText(txtEsitoPWS, result)

    End Sub

#End Region

End Class
