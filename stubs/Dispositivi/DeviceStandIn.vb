' STAND-IN: the field devices that this machine lacks. It plays one device at the address and port
' given on its command line, with frames built and read by the project's own RENREVO.Messaggio:
'   tornello  a turnstile: answers the service's frames (Check 0x43, Reset/Sblocca 0xFF, Apri and
'             tests 0x56, Acknowledge 0x4B, Azzera and AllineaContatori 0x76) with an
'             acknowledgement 0x4B, AllineaContatori with a 0x76 frame carrying its counters.
'             Typed lines: <barcode> | contatori <entrati> <usciti> | check, each sent to the service
'             (barcode frame 66 "<barcode>*", counters 0x76, check 0x43); the answer is printed and
'             acknowledged.
'   base      a PowerScan base: the service connects to it; each typed line goes to the service as
'             "<id>#<barcode>" and CR, the display commands that come back are printed; frames are
'             answered as above, the service's keep-alive bytes pass.
'   pistola   a PowerScan gun: each typed line goes by UDP to the service's UDP port ("tcp <barcode>"
'             over TCP to its TCP port); what the service sends back by UDP to <address>:<port> is
'             printed; frames over TCP are answered as above.
' Base and gun also answer POST /Forms/reboot_1 on <address>:80 (the reboot) and print it.
' Start: mono DeviceStandIn.exe <tornello|base|pistola> <address> <port> <id> [server address
'        10.77.0.1] [server id 100] [server UDP port 10026]
Imports System.IO
Imports System.Text
Imports System.Threading
Imports GALNORA.RENREVO

Public Class DeviceStandIn
    Public ReadOnly Tipo As String
    Public ReadOnly Indirizzo As IPAddress
    Public ReadOnly Porta As Integer
    Public ReadOnly ID As Byte
    Public ReadOnly Server As IPEndPoint
    Public ReadOnly ServerID As Byte
    Public ReadOnly PortaUdpServer As Integer
    Public Entrati As Integer
    Public Usciti As Integer
    ''' <summary>Quanto il dispositivo ha stampato, riga per riga.</summary>
    Public ReadOnly Stampati As New Concurrent.ConcurrentQueue(Of String)

    Private tcp As TcpListener
    Private udp As UdpClient
    Private web As HttpListener
    Private collegamento As TcpClient

    Public Sub New(ByVal tipo As String, ByVal indirizzo As String, ByVal porta As Integer, ByVal id As Byte, ByVal server As String, ByVal serverID As Byte, ByVal portaUdpServer As Integer)
        Me.Tipo = tipo
        Me.Indirizzo = IPAddress.Parse(indirizzo)
        Me.Porta = porta
        Me.ID = id
        Me.Server = New IPEndPoint(IPAddress.Parse(server), porta)
        Me.ServerID = serverID
        Me.PortaUdpServer = portaUdpServer
    End Sub

    Private Sub Stampa(ByVal testo As String)
        Stampati.Enqueue(testo)
        Console.WriteLine(testo)
    End Sub

    Private Shared Function Leggibile(ByVal testo As String) As String
        Return testo.Replace(Chr(27), "<ESC>").Replace(vbCr, "<CR>")
    End Function

    Private Shared Sub InSottofondo(ByVal lavoro As ThreadStart)
        Dim t As New Thread(lavoro)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Avvia()
        tcp = New TcpListener(Indirizzo, Porta)
        tcp.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        tcp.Start()
        InSottofondo(AddressOf AscoltaTcp)
        If Tipo = "pistola" Then
            udp = New UdpClient(New IPEndPoint(Indirizzo, Porta))
            InSottofondo(AddressOf AscoltaUdp)
        End If
        If Tipo <> "tornello" Then
            web = New HttpListener
            web.Prefixes.Add("http://" & Indirizzo.ToString & ":80/Forms/")
            web.Start()
            InSottofondo(AddressOf AscoltaWeb)
        End If
        Stampa(Tipo & " " & ID & " in ascolto su " & Indirizzo.ToString & ":" & Porta)
    End Sub

    Public Sub Ferma()
        tcp.Stop()
        If collegamento IsNot Nothing Then collegamento.Close()
        If udp IsNot Nothing Then udp.Close()
        If web IsNot Nothing Then web.Close()
    End Sub

    Private Sub AscoltaTcp()
        Try
            Do
                Dim c As TcpClient = tcp.AcceptTcpClient()
                collegamento = c
                Stampa("Connesso: " & c.Client.RemoteEndPoint.ToString)
                InSottofondo(Sub() Servi(c))
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Legge frame, testo fino a CR e i byte 0 del keep-alive finché la connessione resta aperta.</summary>
    Private Sub Servi(ByVal c As TcpClient)
        Dim stream As NetworkStream = c.GetStream()
        Dim dati As New List(Of Byte)
        Dim buffer(4095) As Byte
        Try
            Do
                Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit Do
                dati.AddRange(buffer.Take(n))
                Do While dati.Count > 0
                    If dati(0) = 0 Then
                        dati.RemoveAt(0)
                    ElseIf dati(0) = 2 Then
                        If dati.Count < 5 OrElse dati.Count < dati(4) + 6 Then Exit Do
                        Dim frame As Byte() = dati.Take(dati(4) + 6).ToArray()
                        dati.RemoveRange(0, frame.Length)
                        Dim risposta As Byte() = Rispondi(New Messaggio(frame)).ToPacchettoDati
                        stream.Write(risposta, 0, risposta.Length)
                    Else
                        Dim fine As Integer = dati.IndexOf(13)
                        If fine < 0 Then Exit Do
                        Stampa("Display: " & Leggibile(Encoding.ASCII.GetString(dati.Take(fine + 1).ToArray())))
                        dati.RemoveRange(0, fine + 1)
                    End If
                Loop
            Loop
        Catch ex As Exception
            Stampa("Errore: " & ex.Message)
        Finally
            c.Close()
            Stampa("Connessione chiusa")
        End Try
    End Sub

    ''' <summary>La risposta del dispositivo a un frame del servizio.</summary>
    Public Function Rispondi(ByVal m As Messaggio) As Messaggio
        Stampa("Ricevuto: " & m.ToString)
        If m.fnc = &H76 AndAlso m.dlen > 0 AndAlso m.data(0) = 48 Then
            Return New Messaggio(2, m.src, ID, &H76, 5, {48, CByte(Entrati \ 256), CByte(Entrati Mod 256), CByte(Usciti \ 256), CByte(Usciti Mod 256)})
        End If
        If m.fnc = &H76 Then
            Entrati = 0
            Usciti = 0
        End If
        Return New Messaggio(2, m.src, ID, &H4B, 0, Nothing)
    End Function

    ''' <summary>Invia un frame al servizio, stampa e conferma la risposta; Nothing se il servizio chiude senza rispondere.</summary>
    Public Function InviaFrame(ByVal fnc As Byte, ByVal dati As String) As Messaggio
        Dim d As Byte() = Messaggio.String2Byte(dati)
        Dim richiesta As Byte() = New Messaggio(2, ServerID, ID, fnc, If(d Is Nothing, 0, d.Length), d).ToPacchettoDati
        Using c As New TcpClient(New IPEndPoint(Indirizzo, 0))
            c.Connect(Server)
            c.ReceiveTimeout = 10000
            Dim stream As NetworkStream = c.GetStream()
            stream.Write(richiesta, 0, richiesta.Length)
            Dim buffer(1023) As Byte
            If stream.Read(buffer, 0, buffer.Length) = 0 Then
                Stampa("Nessuna risposta")
                Return Nothing
            End If
            Dim risposta As New Messaggio(buffer)
            Stampa("Risposta: " & risposta.ToString)
            Dim ack As Byte() = New Messaggio(2, risposta.src, ID, &H4B, 0, Nothing).ToPacchettoDati
            stream.Write(ack, 0, ack.Length)
            ' il servizio chiude la connessione dopo la conferma
            Do While stream.Read(buffer, 0, buffer.Length) > 0
            Loop
            Return risposta
        End Using
    End Function

    ''' <summary>Una lettura PowerScan: dalla base sul collegamento del servizio, dalla pistola per UDP o TCP.</summary>
    Public Sub InviaLettura(ByVal barcode As String, Optional ByVal perTcp As Boolean = False)
        Dim b As Byte() = Encoding.ASCII.GetBytes(ID & "#" & barcode & vbCr)
        If Tipo = "base" Then
            collegamento.GetStream().Write(b, 0, b.Length)
        ElseIf perTcp Then
            Dim c As New TcpClient(New IPEndPoint(Indirizzo, 0))
            c.Connect(Server)
            c.GetStream().Write(b, 0, b.Length)
            InSottofondo(Sub() Servi(c))
        Else
            udp.Send(b, b.Length, New IPEndPoint(Server.Address, PortaUdpServer))
        End If
    End Sub

    Private Sub AscoltaUdp()
        Dim da As New IPEndPoint(IPAddress.Any, 0)
        Try
            Do
                Stampa("Display (UDP): " & Leggibile(Encoding.ASCII.GetString(udp.Receive(da))))
            Loop
        Catch ex As Exception
        End Try
    End Sub

    Private Sub AscoltaWeb()
        Try
            Do
                Dim ctx As HttpListenerContext = web.GetContext()
                Using r As New StreamReader(ctx.Request.InputStream)
                    Stampa("Web: " & ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath & " " & r.ReadToEnd())
                End Using
                Dim ok As Byte() = Encoding.ASCII.GetBytes("Reboot")
                ctx.Response.OutputStream.Write(ok, 0, ok.Length)
                ctx.Response.Close()
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>Una riga scritta dall'utente.</summary>
    Public Sub Riga(ByVal testo As String)
        Dim parti As String() = testo.Trim.Split(" "c)
        Try
            If Tipo <> "tornello" Then
                InviaLettura(parti.Last, parti(0) = "tcp")
            ElseIf parti(0) = "check" Then
                InviaFrame(&H43, "")
            ElseIf parti(0) = "contatori" Then
                Entrati = parti(1)
                Usciti = parti(2)
                InviaFrame(&H76, "%48-" & Entrati \ 256 & "-" & Entrati Mod 256 & "-" & Usciti \ 256 & "-" & Usciti Mod 256)
            Else
                InviaFrame(66, parti(0) & "*")
            End If
        Catch ex As Exception
            Stampa("Errore: " & ex.Message)
        End Try
    End Sub

    Public Shared Sub Main(ByVal args As String())
        Dim d As New DeviceStandIn(args(0), args(1), args(2), args(3), If(args.Length > 4, args(4), "10.77.0.1"), If(args.Length > 5, args(5), 100), If(args.Length > 6, args(6), 10026))
        d.Avvia()
        Dim riga As String = Console.ReadLine()
        Do While riga IsNot Nothing
            If riga.Trim <> "" Then d.Riga(riga)
            riga = Console.ReadLine()
        Loop
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class
