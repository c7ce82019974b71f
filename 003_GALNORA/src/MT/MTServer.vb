Imports System.Data.SqlClient

Namespace MT
''' <summary>
''' Wraps the local SQL database and the remote access-control web service: device counters go to a
''' stored procedure, ticket checks go to the service, and outcomes are written to the shared
''' logger.
''' </summary>
Public Class MTserver
    ''' <summary>
    ''' Only the value 1 lets controlla call the web service; any other value just logs a warning.
    ''' </summary>
    Public ModalitaCA As Integer = 1
    Public LocalConnString As String
    Public WebConnString As String
    Public wsUrl As String
    Public DateEvento As Date
    Public logger As Logging.Log
    ''' <summary>
    ''' FileTime UTC ticks (100 ns units) of the latest service call, set by controlla before
    ''' calling and by KeepAwake after a successful call.
    ''' </summary>
    Public TimeLastCall As Long
    ' biglietto passepartout (impostazione Passepartout); vuoto, nessun passepartout
    Public Passepartout As String
    Sub New(ByVal connString As String, ByVal dataEvento As Date, ByVal wsUrl As String, ByVal logger As Logging.Log)
        Me.LocalConnString = connString
        Me.DateEvento = dataEvento
        Me.logger = logger
        ' In Visual Basic an empty string equals Nothing here, so an empty or missing URL leaves
        ' wsUrl unset and the proxy keeps its default address.
        If wsUrl <> Nothing Then

            Me.wsUrl = wsUrl

        End If

    End Sub

    Public Sub Log(ByVal testo As String, ByVal type As TraceEventType, Optional ByVal eventID As Integer = Nothing)

        logger.WriteEntry(testo, type, eventID)

    End Sub

    ''' <summary>
    ''' Sends a device's entered and exited counters to the stored procedure; errors are logged and
    ''' never rethrown, so callers cannot tell success from failure.
    ''' </summary>
    Public Sub AggiornaPresentiDispositivo(ByVal id As Integer, ByVal entrati As Integer, ByVal usciti As Integer, ByVal ora As Date)

        Try
            Using con As New SqlConnection(LocalConnString)
                Dim cmd As New SqlCommand("CA_AggiornaPresenti", con)
                cmd.CommandType = Data.CommandType.StoredProcedure
                Dim param As New SqlParameter("@ID", Data.SqlDbType.Int)
                param.Value = id
                cmd.Parameters.Add(param)
                param = New SqlParameter("@Entrati", Data.SqlDbType.Int)
                param.Value = entrati
                cmd.Parameters.Add(param)
                param = New SqlParameter("@Usciti", Data.SqlDbType.Int)
                param.Value = usciti
                cmd.Parameters.Add(param)
                param = New SqlParameter("@OraAggiornamento", Data.SqlDbType.Time, 7)
                ' Only the time of day is sent and the date part is dropped, matching the SQL
                ' time(7) parameter.
                param.Value = ora.TimeOfDay
                cmd.Parameters.Add(param)

                con.Open()
                Dim cnt As Integer = cmd.ExecuteNonQuery
                ' Exactly one changed row is expected; zero or several rows are only logged as a
                ' warning.
                If cnt <> 1 Then
                    'Meseggio in modalità Standalone, in caso di interruzione della connessione
                    Log("MTserver.AggiornaPresentiDispositivo |" + vbCrLf + " Nessun record modificato", TraceEventType.Warning)

                End If
                con.Close()
            End Using

        Catch ex As Exception
            'Log errore
            Log("MTserver.AggiornaPresentiDispositivo |" + vbCrLf + " Errore DB: " + ex.ToString, TraceEventType.Warning)
        End Try


    End Sub

    ''' <summary>
    ''' Returns an object array whose first item is the result code; passepartout and test reads
    ''' return three items at once, while service results get the elapsed milliseconds appended.
    ''' </summary>
    Public Function controlla(ByVal barcode As String, ByVal idTurno As Integer, ByVal hostname As String, ByVal idVarco As Integer, ByVal Convalida As Boolean) As Object()

        'esito
        'TEST OK (9)
        'ACCESSO VALIDO (1)

        If Passepartout <> "" AndAlso String.Compare(barcode, Passepartout) = 0 Then
            Return {1, "PASSEPARTOUT", 1}
        ElseIf barcode.Length < 2 Then
            Return {9, "TEST OK", 1}
        End If


        Dim TimeBeforeCall As Long
        Dim TimeAfterCall As Long
        Dim esito As Object()
        Try
            If Not (ModalitaCA = 1) Then
                Log("MTserver.controlla |" + vbCrLf + " Controllo accessi in locale non abilitato", TraceEventType.Warning)
            Else
                TimeLastCall = Date.Now.ToFileTimeUtc
                Dim ws As New GALNORA.ElneTec.Service
                If (wsUrl <> "") Then

                    ws.Url = wsUrl

                End If
                ' Refuses to call the service while the proxy still points at its built-in default
                ' address, treating that as missing configuration.
                If ws.Url = "http://localhost/MT/WS/Service.asmx" Then
                    Throw New Exception("WebServiceUrl non configurato")

                End If
                TimeBeforeCall = Date.Now.ToFileTimeUtc
                ' Only the validating path reaches the service; without Convalida a fixed code-0
                ' result is built locally.
                If Convalida Then
                    TimeBeforeCall = Date.Now.ToFileTimeUtc
                    esito = ws.AccessoAvvenuto0(barcode, idTurno, hostname, idVarco)
                    TimeAfterCall = Date.Now.ToFileTimeUtc
                Else

                    TimeBeforeCall = Date.Now.ToFileTimeUtc
                    esito = {0, "NON IMPLEMENTATO", 0}
                    TimeAfterCall = Date.Now.ToFileTimeUtc
                End If

            End If

            ' Result code 1 is logged as valid and any other code as not valid; ticks divided by
            ' 10000 give milliseconds, e.g. 35000 ticks is 3.5 ms.
            If esito(0) = 1 Then
                Log("RENREVO.controlla |" + vbCrLf + " " + CStr((TimeAfterCall - TimeBeforeCall) / 10000) + "ms, biglietto " + barcode + " valido" & IIf(Convalida, " e annullato", ""), TraceEventType.Information)
            Else

                Log("RENREVO.controlla |" + vbCrLf + " " + CStr((TimeAfterCall - TimeBeforeCall) / 10000) + "ms, biglietto " + barcode + " non valido", TraceEventType.Information)
            End If
        Catch ex As Exception
            Log("MTserver.Controlla |" + vbCrLf + " " + ex.Message, TraceEventType.Warning)

        End Try

        ' If no result was obtained, esito stays Nothing and Nothing is returned; otherwise the
        ' array grows by one, e.g. from 3 to 4 items, with the call time last.
        If Not esito Is Nothing Then
            ReDim Preserve esito(esito.Length)
            esito(esito.Length - 1) = (TimeAfterCall - TimeBeforeCall) / 10000

        End If

        Return esito


    End Function

    Public Sub KeepAwake()
        Try
            Dim ws As New GALNORA.ElneTec.Service
            If (wsUrl <> "") Then

                ws.Url = wsUrl
            End If


            ' A fixed dummy call to the service; TimeLastCall is updated only when it returns
            ' without an exception.
            ws.AccessoAvvenuto("0123456789", 0, "", 0)
            Log("MTserver.KeepAwake |" + vbCrLf + " Keep awake!", TraceEventType.Verbose)
            TimeLastCall = Date.Now.ToFileTimeUtc

        Catch ex As Exception
            'Log errore
            Log("MTserver.KeepAwake |" + vbCrLf + " " + ex.Message, TraceEventType.Warning)

        End Try

     End Sub

End Class
End Namespace
