''' <summary>Il controllo dei biglietti attraverso il proxy ElneTec e il web service sostitutivo.</summary>
Public Class WebServiceTests
    Inherits ConfigurazioneRipristinata

    ''' <summary>
    ''' Starts a WebServiceStandIn on a free local port that knows only the given ticket codes, and
    ''' returns the URL that MTserver is given, so each test talks to its own fresh service.
    ''' </summary>
    Public Shared Function AvviaWebService(ByVal ParamArray biglietti As String()) As String
        Dim url As String = "http://127.0.0.1:" & PortaLibera() & "/MT/WS/Service.asmx"
        Dim ws As New WebServiceStandIn(url, biglietti)
        ws.Avvia()
        Return url
    End Function

    <Fact>
    Public Sub ControllaEConvalida()
        Dim mt As New MT.MTserver("", Date.Today, AvviaWebService("111", "222"), Logger)
        ' The result is an object array that may hold more than three elements, so only the first
        ' three are compared: status 1, the message, then a third value of 1.
        Dim esito As Object() = mt.controlla("111", 0, "Tornello1", 0, True)
        Assert.Equal(New Object() {1, "ACCESSO VALIDO", 1}, esito.Take(3))
        ' Checking the same code again with the last argument True now gives status 0 and a
        ' "UTILIZZATO" message, so an accepted True check uses up the ticket.
        esito = mt.controlla("111", 0, "Tornello1", 0, True)
        Assert.Equal(0, esito(0))
        Assert.Contains("UTILIZZATO", esito(1))
        Assert.Equal(0, mt.controlla("999", 0, "Tornello1", 0, True)(0))
        ' With the last argument False the message is "NON IMPLEMENTATO", and the next line still
        ' accepts 222, so that call did not use up the ticket.
        Assert.Equal("NON IMPLEMENTATO", mt.controlla("222", 0, "Tornello1", 0, False)(1))
        Assert.Equal(1, mt.controlla("222", 0, "Tornello1", 0, True)(0))
        ' il passepartout solo se impostato: altrimenti lo controlla il web service
        Assert.Equal(0, mt.controlla("00077270", 0, "", 0, True)(0))
        mt.Passepartout = "00077270"
        Assert.Equal(New Object() {1, "PASSEPARTOUT", 1}, mt.controlla("00077270", 0, "", 0, True))
        Assert.Equal(New Object() {9, "TEST OK", 1}, mt.controlla("5", 0, "", 0, True))
        ' senza wsUrl il proxy resta sull'indirizzo predefinito, che non è configurato
        Assert.Null(New MT.MTserver("", Date.Today, Nothing, Logger).controlla("111", 0, "", 0, True))
    End Sub

    <Fact>
    Public Sub KeepAwakeAggiornaUltimaChiamata()
        Dim mt As New MT.MTserver("", Date.Today, AvviaWebService(), Logger)
        mt.KeepAwake()
        ' TimeLastCall is compared with FileTimeUtc, which counts 100 ns ticks, so 50000000 ticks
        ' means the last call was within 5 seconds.
        Assert.True(Date.Now.ToFileTimeUtc - mt.TimeLastCall < 50000000)
        ' Nothing listens on this fresh port, and the failed KeepAwake leaves TimeLastCall at 0.
        Dim spento As New MT.MTserver("", Date.Today, "http://127.0.0.1:" & PortaLibera() & "/", Logger)
        spento.KeepAwake()
        Assert.Equal(0L, spento.TimeLastCall)
    End Sub

End Class
