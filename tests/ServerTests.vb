Imports GALNORA.RENREVO

''' <summary>Il protocollo del controllore e i frame dei dispositivi attraverso Accetta.</summary>
Public Class ServerTests

    <Fact>
    Public Sub ProtocolloControllore()
        ' No devices listen here; only the controller side of the protocol is exercised.
        Dim s As RenrevoServerMT = NuovoServer("Tornello1", "127.0.0.2", "Base1", "127.0.0.3")
        s.AccettaConnessioni()
        Try
            Using c As TcpClient = Connetti(s.portaTcp)
                ' Device descriptions come back joined by ";" in the order they were added.
                Assert.Equal("Tornello1;Base1", Comando(c, "GETDEVICES"))
                Assert.Equal("Stato server: AccettaTCP", Comando(c, "SERVERSTATE"))
                Assert.Equal("La ricezione delle connessioni TCP è stata disabilitata", Comando(c, "TCPSTOP"))
                Assert.Equal("Comando non configurato", Comando(c, "PIPPO"))
            End Using
            ' il controllore è servito anche con TCP sospeso, e TCPSTART non lascia due listener
            Using c As TcpClient = Connetti(s.portaTcp)
                Assert.Equal("La ricezione delle connessioni TCP è stata abilitata", Comando(c, "TCPSTART"))
                Assert.Equal("Le connessione TCP vengono accettate", Comando(c, "TCPSTATE"))
                Comando(c, "QUIT")
                ' After QUIT the server closes the connection, so Read returns 0 bytes.
                Assert.Equal(0, c.GetStream().Read(New Byte(9) {}, 0, 10))
            End Using
            Using c As TcpClient = Connetti(s.portaTcp)
                Assert.EndsWith("TC = 3", Comando(c, "STATO"))
            End Using
        Finally
            s.Close()
        End Try
    End Sub

    <Fact>
    Public Sub FrameDaDispositivoEConnessioneIgnorataInPausa()
        Dim s As RenrevoServerMT = NuovoServer("Tornello1", "127.0.0.2")
        s.AccettaConnessioni()
        Try
            Using c As TcpClient = Connetti(s.portaTcp, "127.0.0.2")
                Dim check As Byte() = New Messaggio(2, 100, 1, &H43, 0, Nothing).ToPacchettoDati
                c.GetStream().Write(check, 0, check.Length)
                Dim buf(255) As Byte
                c.GetStream().Read(buf, 0, buf.Length)
                Dim risposta As New Messaggio(buf)
                Assert.Equal(&H4B, CInt(risposta.fnc))
                Assert.Equal(1, CInt(risposta.trg))
                ' The reply swaps the frame's addresses: the frame went from 1 to 100, the reply
                ' goes from 100 to 1.
                Assert.Equal(100, CInt(risposta.src))
            End Using
            ' un client sconosciuto che chiude senza QUIT: il frame si legge una volta sola
            Logger.DefaultFileLogWriter.Flush()
            ' The log length is recorded after a flush, so only lines written from here on are
            ' searched.
            Dim inizio As Long = New IO.FileInfo(Logger.DefaultFileLogWriter.FullLogFileName).Length
            Using c As TcpClient = Connetti(s.portaTcp, "127.0.0.9")
                Dim ack As Byte() = New Messaggio(2, 100, 9, &H4B, 0, Nothing).ToPacchettoDati
                c.GetStream().Write(ack, 0, ack.Length)
            End Using
            ' Gives the server time to read the frame and handle the close before the log is read.
            Threading.Thread.Sleep(500)
            Logger.DefaultFileLogWriter.Flush()
            ' FileShare.ReadWrite lets the file be read while the logger still holds it open.
            Using registro As New IO.StreamReader(New IO.FileStream(Logger.DefaultFileLogWriter.FullLogFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                registro.BaseStream.Seek(inizio, IO.SeekOrigin.Begin)
                ' The tag uses the current totConnessioni, so only lines of this last connection
                ' are counted; exactly one "Ricevuto" must be there.
                Assert.Single(registro.ReadToEnd().Split({vbLf}, StringSplitOptions.None).Where(Function(x) x.Contains("[127.0.0.9 - conn." & s.totConnessioni & "] Ricevuto")))
            End Using
            s.PausaAccetta()
            Using c As TcpClient = Connetti(s.portaTcp, "127.0.0.2")
                Dim check As Byte() = New Messaggio(2, 100, 1, &H43, 0, Nothing).ToPacchettoDati
                c.GetStream().Write(check, 0, check.Length)
                ' After PausaAccetta a device frame gets no reply and the connection is closed, so
                ' Read returns 0.
                Assert.Equal(0, c.GetStream().Read(New Byte(255) {}, 0, 256))
            End Using
        Finally
            s.Close()
        End Try
    End Sub

End Class
