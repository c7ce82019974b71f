' Drives a TCP conversation with one device at a fixed address and port, exchanging Messaggio
' frames and logging each step. Avvia opens the connection and keeps its stream in networkStream.
' EseguiTransazione sends first and then reads a reply, connecting on demand and taking a fresh
' stream on each call. EseguiTransazioneR waits for an incoming frame and then answers it through
' the stream saved by Avvia, so Avvia must run first. Both methods return the BCC of the frame
' they sent, as decimal text.
Imports System.Net
Imports System.Net.Sockets

Namespace RENREVO


''' <summary>
''' Rapprsenta un client do MT, che comunica con i dispositivi Zebra Serie 
''' </summary>
Public Class RenrevoClient

    Public ID As Integer
    Public porta As Integer
    Public ip As IPAddress
    Public connection As TcpClient
    Public stato As StatoClient

    Private networkStream As NetworkStream
    Private logger As Logging.Log

    Public Sub New(ByVal ID As Integer, ByVal porta As Integer, ByVal ip As String, ByVal logger As Logging.Log)

        Me.ID = ID
        Me.porta = porta
        ' Parse throws for text that is not a valid IP address, so a bad address fails here.
        Me.ip = IPAddress.Parse(ip)
        stato = StatoClient.Disconnesso
        Me.logger = logger

        Log("RenrevoClient.New |" & vbCrLf & " Client creato - " & ip & ":" & porta, TraceEventType.Information, 0)

    End Sub

    Public Sub Log(ByVal testo As String, ByVal type As TraceEventType, Optional ByVal eventID As Integer = 0)
        logger.WriteEntry(testo, type, eventID)
    End Sub

    Public Sub Avvia()
        connection = New TcpClient
        Try
            ' A failed connect is only logged, and the method returns with stato still Disconnesso
            ' and networkStream unset.
            connection.Connect(ip, porta)
        Catch ex As Exception
            Log("RenrevoClient.Avvia |" & vbCrLf & " " & ex.ToString, TraceEventType.Warning, 0)
            Exit Sub
        End Try

        networkStream = connection.GetStream()

        If Not networkStream.CanRead Then
            MsgBox("cannot write data to this stream")
            connection.Close()
        Else
            If Not networkStream.CanWrite Then
                MsgBox("cannot read data from this stream")
                connection.Close()
            End If
        End If

        stato = StatoClient.Connesso

        Log("RenrevoClient.Avvia |" & vbCrLf & " Client avviato - " & ip.ToString & ":" & porta, TraceEventType.Information, 0)
    End Sub

    Public Sub Ferma()
        ' Needs a connection already created by Avvia or Connetti.
        connection.Close()
        stato = StatoClient.Disconnesso
        Log("RenrevoClient.Ferma |" & vbCrLf & " Client fermato - " & ip.ToString & ":" & porta, TraceEventType.Information, 0)
    End Sub

    Public Sub Connetti(ByVal confirm As Boolean)

        ' True drops any existing connection and opens a new one, letting connect errors
        ' propagate; False closes the current connection.
        If confirm Then
            If Not connection Is Nothing Then connection.Close()
            connection = New TcpClient
            connection.Connect(ip, porta)
        Else
            connection.Close()
        End If

    End Sub


    Public Overloads Function EseguiTransazione(ByVal stx As Byte, ByVal trg As Byte, ByVal src As Byte, ByVal fnc As Byte, ByVal dlen As Byte, ByVal data As String) As String
        If connection Is Nothing OrElse Not connection.Connected Then Connetti(True)
        Dim netStream As NetworkStream = connection.GetStream
        ' Only the first dlen encoded bytes of data go into the frame, so data must encode to at
        ' least dlen bytes.
        Dim messaggio As New Messaggio(stx, trg, src, fnc, dlen, Messaggio.String2Byte(data))
        Dim pacchettodati() As Byte = messaggio.ToPacchettoDati

        netStream.Write(pacchettodati, 0, pacchettodati.Length)

        Log("RenrevoClient.EseguiTransazione |" & vbCrLf & " Inviato: " & messaggio.ToString, TraceEventType.Information, 0)
        Try
            ' Holds ReceiveBufferSize + 1 bytes, since VB array bounds are inclusive. LeggiFrame's
            ' count is not used, because the Messaggio constructor rejects short or corrupted
            ' frames.
            Dim data_receive As Byte() = New [Byte](connection.Client.ReceiveBufferSize) {}

            RENREVO.Messaggio.LeggiFrame(netStream, data_receive, connection.Client.ReceiveBufferSize)
            Dim messaggio_ricevuto As New Messaggio(data_receive)

            Log("RenrevoClient.EseguiTransazione |" & vbCrLf & " Ricevuto: " & messaggio_ricevuto.ToString, TraceEventType.Information, 0)
        Catch ex As Exception
            Log("RenrevoClient.EseguiTransazione |" & vbCrLf & " [errore di ricezione] " & ex.Message, TraceEventType.Warning, 0)
        End Try

        Return messaggio.bcc.ToString
    End Function

    Public Function EseguiTransazioneR(ByVal stx As Byte, ByVal trg As Byte, ByVal src As Byte, ByVal fnc As Byte, ByVal dlen As Byte, ByVal data As String) As String

        Dim data_receive As Byte() = New [Byte](connection.Client.ReceiveBufferSize) {}

        RENREVO.Messaggio.LeggiFrame(networkStream, data_receive, connection.Client.ReceiveBufferSize)
        Dim messaggio_ricevuto As New Messaggio(data_receive)

        Log("RenrevoClient.EseguiTransazioneR |" & vbCrLf & " Ricevuto: " & messaggio_ricevuto.ToString, TraceEventType.Information, 0)

        ' The answer swaps the received source and target, so it is addressed back to the sender.
        Dim messaggio As New Messaggio(stx, messaggio_ricevuto.src, messaggio_ricevuto.trg, fnc, dlen, Messaggio.String2Byte(data))
        Dim pacchettodati() As Byte = messaggio.ToPacchettoDati

        networkStream.Write(pacchettodati, 0, pacchettodati.Length)
        Log("RenrevoClient.EseguiTransazioneR |" & vbCrLf & " Inviato: " & messaggio.ToString, TraceEventType.Information, 0)
        Return messaggio.bcc.ToString
    End Function

End Class

End Namespace
