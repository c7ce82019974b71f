Namespace PWS
''' <summary>
''' Holds one barcode reading from a device: source and barcode are parsed from text, and a reply
''' built from an outcome code carries the escape-sequence command to send back.
''' </summary>
Public Class Messaggio
    Public Const ESC As String = Chr(27)
    Public Enum StatoMessaggio
        Nuovo
        InElaborazione
        ElaboratoInTempo
        Timeout
        Elaborato
        NonInviato
        Salvato


    End Enum
    Public ID As Integer
    Public source As String
    Public barcode As String
    Public command As String
    Public tempo As Long
    Public tempo_inizio As Long
    Public tempo_fine As Long
    Public stato As StatoMessaggio

    Public Sub New()
        ID = 0
        source = ""
        barcode = ""
        command = ""
        tempo = 0
        tempo_inizio = Date.Now.ToFileTimeUtc
        ' Nothing for a Long is 0, so tempo_fine starts at 0.
        tempo_fine = Nothing
        stato = StatoMessaggio.Nuovo


    End Sub

    Public Sub New(ByVal pacchetto_dati() As Byte)
        Me.New()
        ' senza CR il messaggio è tutto il pacchetto
        Dim fine As Integer = pacchetto_dati.Length
        For i As Integer = 0 To pacchetto_dati.Length - 1

            If pacchetto_dati(i) = 13 Then
                fine = i
                Exit For

            End If
        Next
        Dim stringa As String = System.Text.Encoding.ASCII.GetString(pacchetto_dati, 0, fine)

        Dim s() As String = stringa.Split(New Char() {"@", "#"})
        source = s(1).Trim
        barcode = s(2).Trim
        command = ""
    End Sub

    Public Sub New(ByVal messaggio As String)
        Me.New()
        ' With both markers, '@P1#123' gives source P1 and barcode 123; with only '#', 'P1#123'
        ' gives the same; text with neither leaves both empty.
        If messaggio.Contains("@") AndAlso messaggio.Contains("#") Then
            Dim s() As String = messaggio.Split(New Char() {"@", "#"})
            source = s(1).Trim
            barcode = s(2).Trim

        ElseIf messaggio.Contains("#") Then
            Dim s() As String = messaggio.Split(New Char() {"#"})
            source = s(0).Trim
            barcode = s(1).Trim

        End If

        command = ""

    End Sub

    Public Shared Function GetMessaggi(ByVal pacchetto_dati() As Byte) As Messaggio()
        Dim mex(-1) As Messaggio
        ' LF characters are dropped and everything from the last CR on is removed, discarding a
        ' trailing fragment; e.g. '@A#1' CR LF '@B#2' CR yields two messages, and text without any
        ' CR is kept whole.
        Dim data As String = System.Text.Encoding.ASCII.GetString(pacchetto_dati, 0, pacchetto_dati.Length).Replace(vbLf, "")
        Dim index As Integer = InStrRev(data, vbCr) - 1
        If index > -1 Then
            data = data.Remove(index)
        End If
        For Each s As String In data.Split(New Char() {ControlChars.Cr})

            ' Segments without '#' are skipped, so empty lines yield no message.
            If s.Contains("#") Then
                ReDim Preserve mex(mex.Length)
                mex(mex.Length - 1) = New Messaggio(s)

            End If
        Next
        Return mex

    End Function

    Public Sub New(ByVal mex_IN As Messaggio, ByVal esito As Integer)
        Me.New()
        Me.source = mex_IN.source
        Me.barcode = mex_IN.barcode
        ' Only code 1 builds the accepted command; other positive codes leave command empty, while
        ' zero or negative codes build the denied command.
        If esito > 0 Then
            Select Case esito

                Case 1
                    Me.command = ESC + "EAccesso Valido" +
                                  ESC + "[1q" +
                                  ESC + "[0q" +
                                  ESC + "[0q" +
                                  ESC + "[6q" + vbCr


                    
            End Select

        Else
            'ACCESSO NEGATO
            Me.command = ESC + "EAccesso Negato" +
                         ESC + "[4q" +
                         ESC + "[7q" +
                         ESC + "[8q" + vbCr


        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "SOURCE=" + source + ",BARCODE=" + barcode

    End Function

    Public Function ToPacchettoDati() As Byte()
        ' Chr(35) is '#', so the output 'source#barcode' has no '@' or CR and is read back by the
        ' string constructor's '#'-only branch.
        Dim stringa As String = Me.source + Chr(35) + Me.barcode
        Return System.Text.Encoding.ASCII.GetBytes(stringa)


    End Function

End Class
End Namespace
