Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace RENREVO
Partial Public Class RenrevoServerMT
    ''' <summary>
    ''' Guards listenerThread, so that concurrent calls to Accetta agree on which thread runs the
    ''' accept loop.
    ''' </summary>
    Private listenerLock As New Object
    Private listenerThread As Thread

    ''' <summary>
    ''' Ascolta sulla porta TCP finché il server non viene fermato. I controllori sono serviti
    ''' sempre; i dispositivi e gli altri client solo mentre le connessioni TCP sono accettate.
    ''' </summary>
    Sub Accetta()
        SyncLock listenerLock
            ' un ciclo ancora in ascolto serve già il nuovo stato (TCPSTOP e poi TCPSTART)
            If listenerThread IsNot Nothing AndAlso listenerThread.IsAlive AndAlso serverTcp.Server.IsBound Then Exit Sub
            ' A previous listener that is dead, or whose socket is no longer bound, is joined
            ' first, so two loops never accept on serverTcp at the same time; Join returns at once
            ' for a thread that has already ended.
            If listenerThread IsNot Nothing Then listenerThread.Join()
            ' The caller becomes the listener and runs the loop itself, so Accetta blocks until
            ' the loop ends.
            listenerThread = Thread.CurrentThread
        End SyncLock
        Try
            serverTcp.Start()
            Log("RenrevoServerMT.Accetta |" & vbCrLf & " In attesa di connessioni sulla porta " & portaTcp & " ...", TraceEventType.Information)
            Do While stato <> StatoServer.Fermo
                Dim client As TcpClient = serverTcp.AcceptTcpClient()
                Dim ipClient As String = DirectCast(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString
                Dim t As Thread
                If (";" & elencoControllori).Contains(";" & ipClient & ";") Then
                    Interlocked.Increment(numConnessioni)
                    t = New Thread(Sub() EseguiTransazioneController(client))
                ElseIf stato = StatoServer.Accetta OrElse stato = StatoServer.AccettaTCP Then
                    Dim d As RenrevoDevice = Nothing
                    For Each c As Contenitore In Contenitori
                        For Each zd As KeyValuePair(Of Integer, RenrevoDevice) In c.Dispositivi
                            ' Keeps the first device with this IP across all containers; later
                            ' matches are skipped.
                            If d Is Nothing AndAlso zd.Value.ip.ToString = ipClient Then d = zd.Value
                        Next
                    Next
                    If d Is Nothing Then
                        ' Unknown IPs get the generic handler and are not added to numConnessioni.
                        t = New Thread(Sub() connessione(client))
                    Else
                        Interlocked.Increment(numConnessioni)
                        d.connection = client
                        If d.description.Contains("Pistola") Then
                            t = New Thread(AddressOf d.EseguiTransazionePWS)
                        Else
                            t = New Thread(Sub() EseguiTransazioneRENREVO(d))
                        End If
                    End If
                Else
                    ' The client is closed and skipped before totConnessioni is incremented, so
                    ' the count and the thread names cover served connections only.
                    Log("RenrevoServerMT.Accetta |" & vbCrLf & " Connessione ignorata da " & ipClient, TraceEventType.Information)
                    client.Close()
                    Continue Do
                End If
                totConnessioni += 1
                t.Name = ipClient & " - conn." & totConnessioni
                t.IsBackground = True
                t.Start()
            Loop
        Catch ex As Exception
            ' A failure while stato is Fermo is taken as the listener shutting down and is not
            ' logged; in either case the loop does not resume.
            If stato <> StatoServer.Fermo Then
                Log("RenrevoServerMT.Accetta |" & vbCrLf & " " & ex.Message, TraceEventType.Warning)
            End If
        End Try
    End Sub
End Class
End Namespace
