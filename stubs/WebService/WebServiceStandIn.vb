' STAND-IN: the ticketing web service, which can't be had here. A small HttpListener server that
' answers the two SOAP 1.1 document/literal operations that ElneTec.Service calls, in the
' namespace ObladorTicket.ELNETEC:
'   AccessoAvvenuto0  looks the barcode up in a ticket list (one barcode a line): the first time
'                     {1, "ACCESSO VALIDO", 1} and the ticket is marked used, then a refusal
'                     {0, "BIGLIETTO GIA' UTILIZZATO", 0}; an unknown barcode {0, "BIGLIETTO NON VALIDO", 0}
'   AccessoAvvenuto   (the service's keep-awake) a string
' It prints each request and answer.
' Start: mono WebServiceStandIn.exe <url, e.g. http://127.0.0.1:8080/MT/WS/Service.asmx> <ticket list>
Imports System.IO
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance">
Imports <xmlns:xsd="http://www.w3.org/2001/XMLSchema">
Imports <xmlns:et="ObladorTicket.ELNETEC">

Public Class WebServiceStandIn
    Private ReadOnly listener As New HttpListener
    Private ReadOnly validi As New HashSet(Of String)
    Private ReadOnly usati As New HashSet(Of String)

    Public Sub New(ByVal url As String, ByVal biglietti As IEnumerable(Of String))
        listener.Prefixes.Add(New Uri(url).GetLeftPart(UriPartial.Authority) & "/")
        For Each b As String In biglietti
            If b.Trim <> "" Then validi.Add(b.Trim)
        Next
    End Sub

    Public Sub Avvia()
        listener.Start()
        Dim t As New Threading.Thread(AddressOf Ascolta)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub Ferma()
        listener.Close()
    End Sub

    Private Sub Ascolta()
        Try
            Do
                Rispondi(listener.GetContext())
            Loop
        Catch ex As Exception When Not listener.IsListening
        End Try
    End Sub

    Private Sub Rispondi(ByVal ctx As HttpListenerContext)
        Dim richiesta As XDocument
        Using r As New StreamReader(ctx.Request.InputStream)
            richiesta = XDocument.Parse(r.ReadToEnd())
        End Using
        Dim operazione As XElement = richiesta.<soap:Envelope>.<soap:Body>.Elements().First()
        Dim barcode As String = operazione.<et:IDTitoloAccesso>.Value
        Console.WriteLine("<- " & operazione.Name.LocalName & "(" & barcode & ", " & operazione.<et:IDTurno>.Value & ", " & operazione.<et:HostName>.Value & ", " & operazione.<et:IDVarco>.Value & ")")
        Dim risultato As XElement
        If operazione.Name = GetXmlNamespace(et) + "AccessoAvvenuto0" Then
            Dim esito As Object() = Controlla(barcode)
            Console.WriteLine("-> {" & String.Join(", ", esito) & "}")
            risultato = <et:AccessoAvvenuto0Result>
                            <et:anyType xsi:type="xsd:int"><%= esito(0) %></et:anyType>
                            <et:anyType xsi:type="xsd:string"><%= esito(1) %></et:anyType>
                            <et:anyType xsi:type="xsd:int"><%= esito(2) %></et:anyType>
                        </et:AccessoAvvenuto0Result>
        Else
            Console.WriteLine("-> OK")
            risultato = <et:AccessoAvvenutoResult>OK</et:AccessoAvvenutoResult>
        End If
        Dim risposta = <?xml version="1.0" encoding="utf-8"?>
                       <soap:Envelope xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:xsd="http://www.w3.org/2001/XMLSchema">
                           <soap:Body>
                               <<%= operazione.Name.ToString & "Response" %>><%= risultato %></>
                           </soap:Body>
                       </soap:Envelope>
        Dim b As Byte() = Text.Encoding.UTF8.GetBytes(risposta.Declaration.ToString & risposta.ToString)
        ctx.Response.ContentType = "text/xml; charset=utf-8"
        ctx.Response.OutputStream.Write(b, 0, b.Length)
        ctx.Response.Close()
    End Sub

    Private Function Controlla(ByVal barcode As String) As Object()
        SyncLock usati
            If Not validi.Contains(barcode) Then Return {0, "BIGLIETTO NON VALIDO", 0}
            If Not usati.Add(barcode) Then Return {0, "BIGLIETTO GIA' UTILIZZATO", 0}
        End SyncLock
        Return {1, "ACCESSO VALIDO", 1}
    End Function

    Public Shared Sub Main(ByVal args As String())
        Dim servizio As New WebServiceStandIn(args(0), File.ReadAllLines(args(1)))
        servizio.Avvia()
        Console.WriteLine("Web service in ascolto su " & args(0) & " (Ctrl+C per fermare)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
