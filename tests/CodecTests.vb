Imports System.Text
Imports GALNORA.RENREVO

''' <summary>Frame RENREVO, messaggi PowerScan, contatori dei contenitori e comandi di testo.</summary>
Public Class CodecTests

    <Fact>
    Public Sub FrameRenrevo()
        ' BCC is the XOR of the header and data bytes: 2 Xor 1 Xor 0 Xor 3 Xor 1 Xor &H41 = &H40.
        Dim m As New Messaggio(2, 1, 0, 3, 1, {&H41})
        Assert.Equal(&H40, CInt(m.bcc))
        ' "%17-5" is read as the decimal bytes 17 and 5.
        Dim b As Byte() = New Messaggio(2, 1, 100, &H56, 2, Messaggio.String2Byte("%17-5")).ToPacchettoDati
        ' Packet layout is STX, target, source, function, length, data, then BCC.
        Assert.Equal(New Byte() {2, 1, 100, &H56, 2, 17, 5, 2 Xor 1 Xor 100 Xor &H56 Xor 2 Xor 17 Xor 5}, b)
        Dim r As New Messaggio(b)
        Assert.Equal("17-5", r.data(0) & "-" & r.data(1))
        ' ToString prints the data as two-digit hex, so 17 and 5 become 11-05.
        Assert.Equal("STX=2,TRG=1,SRC=100,FNC=86,DLEN=2,BCC=" & b(7) & ",DATA=11-05", r.ToString)
        b(7) = CByte(b(7) Xor 1)
        ' Flipping one bit of the BCC must make the parsing constructor throw.
        Assert.Throws(Of Exception)(Function() New Messaggio(b))
        Dim codice As New Messaggio(2, 100, 1, 66, 7, Messaggio.String2Byte("123456*"))
        ' Byte2Barcode drops the trailing asterisk of a barcode frame.
        Assert.Equal("123456", New Messaggio(codice.ToPacchettoDati).Byte2Barcode)
        ' An empty string gives Nothing, which InviaFrame in DeviceStandIn sends as a zero-length
        ' frame.
        Assert.Null(Messaggio.String2Byte(""))
    End Sub

    <Fact>
    Public Sub MessaggiPowerScan()
        ' Three CR-ended pieces give two messages: the leading @ and the LF after a CR stay out of
        ' the source, and "rumore", which has no #, yields no message.
        Dim m As PWS.Messaggio() = PWS.Messaggio.GetMessaggi(Encoding.ASCII.GetBytes("@B1#111" & vbCr & vbLf & "P2#222" & vbCr & "rumore" & vbCr))
        Assert.Equal(2, m.Length)
        Assert.Equal("SOURCE=B1,BARCODE=111", m(0).ToString)
        Assert.Equal("SOURCE=P2,BARCODE=222", m(1).ToString)
        ' Serialization gives back source#barcode without the CR.
        Assert.Equal("P2#222", Encoding.ASCII.GetString(m(1).ToPacchettoDati))
        ' Outcome 1 builds the ESC E "Accesso Valido" display command, and outcome 0 builds the
        ' denied one.
        Assert.StartsWith(Chr(27) & "EAccesso Valido", New PWS.Messaggio(m(0), 1).command)
        Assert.StartsWith(Chr(27) & "EAccesso Negato", New PWS.Messaggio(m(0), 0).command)
    End Sub

    <Fact>
    Public Sub ContenitoreSommaDispositiviERettifiche()
        Dim c As New Contenitore(1, "C1", "Ingresso", 100)
        c.Dispositivi.Add(1, New RenrevoDevice With {.Entrati = 10, .Usciti = 4})
        c.Dispositivi.Add(2, New RenrevoDevice With {.Entrati = 5, .Usciti = 1})
        c.EntratiPlus = 3
        c.UscitiMinus = 2
        ' Entrati is 10 + 5 + EntratiPlus 3 = 18.
        Assert.Equal(18, c.Entrati)
        ' Usciti is 4 + 1 + UscitiMinus 2 = 7, so this adjustment is added as well.
        Assert.Equal(7, c.Usciti)
    End Sub

    <Fact>
    Public Sub ComandiDiTesto()
        Assert.StartsWith("RISPOSTA;", RenrevoServerMT.elaborazioneDati("OGGI"))
        Assert.Equal("RISPOSTA;" & Date.Now.ToShortDateString, RenrevoServerMT.elaborazioneDati("OGGI;d"))
        Assert.Equal("ERRORE|parametro non valido", RenrevoServerMT.elaborazioneDati("OGGI;x"))
        ' DATA returns more text after a space; only the date part is compared.
        Assert.Equal("RISPOSTA;" & Date.Today.AddDays(3).ToShortDateString, RenrevoServerMT.elaborazioneDati("DATA;3").Split(" "c)(0))
        Assert.Equal("ERRORE|parametro non valido", RenrevoServerMT.elaborazioneDati("DATA;x"))
        Assert.Equal("ERRORE|parametro mancante", RenrevoServerMT.elaborazioneDati("DATA"))
        Assert.StartsWith("RISPOSTA;", RenrevoServerMT.elaborazioneDati("GIORNI;" & Date.Today.AddDays(-2).ToShortDateString))
        Assert.Equal("ERRORE|parametro non valido", RenrevoServerMT.elaborazioneDati("GIORNI;x"))
        Assert.Equal("ERRORE|parametro mancante", RenrevoServerMT.elaborazioneDati("GIORNI"))
        Assert.Equal("RISPOSTA; echo: ciao", RenrevoServerMT.elaborazioneDati("ECHO;ciao"))
        Assert.Equal("ERRORE|parametro mancante", RenrevoServerMT.elaborazioneDati("ECHO"))
        Assert.Equal("ERRORE|comando non riconosciuto", RenrevoServerMT.elaborazioneDati("PIPPO"))
        ' The underscore variant answers ECHO|<text>, and nothing for "?".
        Assert.Equal("ECHO|ciao", RenrevoServerMT._elaborazioneDati("ciao"))
        Assert.Equal("", RenrevoServerMT._elaborazioneDati("?"))
    End Sub

End Class
