' Models one frame of a byte protocol laid out as STX, TRG, SRC, FNC, DLEN, then DLEN data bytes,
' then a BCC, so a frame is DLEN + 6 bytes long. Messages are built from fields, with the BCC
' either given or computed, or parsed from raw bytes, which checks the BCC. ToPacchettoDati
' serializes a message back to bytes, and LeggiFrame gathers one frame from a stream before
' parsing. The other helpers convert payload text to and from bytes for sending and logging.
Imports System.Text

Namespace RENREVO

Public Class Messaggio

    Public stx As Byte
    Public trg As Byte
    Public src As Byte
    Public fnc As Byte
    Public dlen As Byte
    ''' <summary>
    ''' Payload slots 0–255 fit any DLEN a Byte can carry; only the first dlen entries are
    ''' meaningful.
    ''' </summary>
    Public data(255) As Byte
    Public bcc As Byte

    Public Sub New()
        stx = 2
        trg = &H0
        src = &H0
        fnc = &H0
        dlen = &H0
        data = Nothing
        bcc = &H0
    End Sub

    ''' <summary>
    ''' Copies exactly dlen bytes, so the given array must hold at least dlen entries; the BCC is
    ''' stored as given, not checked.
    ''' </summary>
    Public Sub New(ByVal stx As Byte, _
                   ByVal trg As Byte, _
                   ByVal src As Byte, _
                   ByVal fnc As Byte, _
                   ByVal dlen As Byte, _
                   ByVal data() As Byte, _
                   ByVal bcc As Byte)
        Me.stx = stx
        Me.trg = trg
        Me.src = src
        Me.fnc = fnc
        Me.dlen = dlen
        For ii As Integer = 0 To dlen - 1
            Me.data(ii) = data(ii)
        Next
        Me.bcc = bcc
    End Sub

    Public Sub New(ByVal stx As Byte, _
                   ByVal trg As Byte, _
                   ByVal src As Byte, _
                   ByVal fnc As Byte, _
                   ByVal dlen As Byte, _
                   ByVal data() As Byte)
        ' Starts with a zero BCC and then replaces it, since CalcolaBCC needs the fields and data
        ' already set.
        Me.New(stx, trg, src, fnc, dlen, data, 0)
        Me.bcc = CalcolaBCC()
    End Sub

    ''' <summary>
    ''' The header sits at indexes 0–4, data from index 5, and the BCC at 5 + DLEN. With DLEN 3,
    ''' data is at 5–7 and the BCC is at 8. Any index error becomes an incomplete-packet exception,
    ''' and a stored BCC that differs from the recomputed one throws.
    ''' </summary>
    Public Sub New(ByVal pacchetto_dati() As Byte)
        Dim innerex As Exception = Nothing
        Try
            Me.stx = pacchetto_dati(0)
            Me.trg = pacchetto_dati(1)
            Me.src = pacchetto_dati(2)
            Me.fnc = pacchetto_dati(3)
            Me.dlen = pacchetto_dati(4)
            For ii As Integer = 0 To dlen - 1
                Me.data(ii) = pacchetto_dati(5 + ii)
            Next
            Me.bcc = pacchetto_dati(6 + Me.dlen - 1)
        Catch ex As Exception
            innerex = ex
        End Try
        ' un pacchetto troncato non è un messaggio
        If Not innerex Is Nothing Then Throw New Exception("Messaggio.New : Pacchetto incompleto", innerex)
        If bcc <> CalcolaBCC() Then
            Throw New Exception("Messaggio.New : Errore controllo BCC")
        End If
    End Sub

    ''' <summary>
    ''' Legge da stream in buffer finché il frame (DLEN + 6 byte) è completo o la connessione si
    ''' chiude, al più massimo byte; restituisce i byte letti.
    ''' </summary>
    Public Shared Function LeggiFrame(ByVal stream As IO.Stream, ByVal buffer() As Byte, ByVal massimo As Integer) As Integer
        Dim letti, n As Integer
        ' Reads repeatedly because one read may return only part of a frame. OrElse keeps
        ' buffer(4) unread until the DLEN byte has arrived. With DLEN 3, reading stops at 9 bytes;
        ' a zero-byte read also stops it, so the count can come up short.
        Do
            n = stream.Read(buffer, letti, massimo - letti)
            letti += n
        Loop While n > 0 AndAlso (letti < 5 OrElse letti < buffer(4) + 6)
        Return letti
    End Function

    Public Function ToPacchettoDati() As Byte()
        ' An upper bound of 5 + dlen gives dlen + 6 bytes; with dlen 0 the frame is the five
        ' header bytes plus the BCC.
        Dim pacchetto_dati((6 + dlen - 1)) As Byte
        pacchetto_dati(0) = Me.stx
        pacchetto_dati(1) = Me.trg
        pacchetto_dati(2) = Me.src
        pacchetto_dati(3) = Me.fnc
        pacchetto_dati(4) = Me.dlen
        For ii As Integer = 0 To Me.dlen - 1
            pacchetto_dati(5 + ii) = Me.data(ii)
        Next
        pacchetto_dati(6 + Me.dlen - 1) = Me.bcc
        Return pacchetto_dati
    End Function

    Public Function CalcolaBCC() As Byte
        ' XOR of every header and data byte. For example, STX 2, TRG 1, SRC 0, FNC 3 and DLEN 0
        ' give 2 xor 1 xor 3 = 0.
        Dim cbcc As Byte = stx Xor trg Xor src Xor fnc Xor dlen
        For ii As Integer = 0 To dlen - 1
            cbcc = cbcc Xor data(ii)
        Next
        Return cbcc
    End Function

    ''' <summary>
    ''' Converte una stringa in un array di byte
    ''' la stringa può partire con "%" per cui verrà interpretata come un codice iso espresso in notazione decimale
    ''' es %48-49-50 -> 012, altrimenti verrà usata la codifica a 8 bit
    ''' </summary>
    Public Shared Function String2Byte(ByVal dati As String) As Byte()
        ' An empty or Nothing string yields Nothing, not an empty array.
        If dati = "" Then
            Return Nothing
        Else

            If dati.Substring(0, 1) = "%" Then
                Dim astr As String = dati.Substring(1)
                Dim aastr As String() = astr.Split("-")
                Dim abyt(aastr.Length - 1) As Byte
                For ii As Integer = 0 To aastr.Length - 1
                    ' Each dash-separated part is converted from decimal text to a Byte, so
                    ' "%48-49-50" gives {48, 49, 50}; a part that is not a number in 0–255 makes
                    ' the conversion throw.
                    abyt(ii) = aastr(ii)
                Next
                Return abyt
            Else
                ' Without the prefix the text is UTF-8 encoded, so non-ASCII characters take
                ' several bytes.
                Dim enc As New UTF8Encoding
                Return enc.GetBytes(dati)
            End If

        End If
    End Function

    Public Function Byte2String() As String
        Return Encoding.UTF8.GetString(Me.data, 0, Me.dlen)
    End Function

    Public Function Byte2Barcode() As String
        Dim str1 As String = System.Text.Encoding.UTF8.GetString(data, 0, dlen)
        ' Keeps the text before the first '*'; with no '*' the whole decoded payload is returned.
        Dim res = str1.Split("*")
        If (res Is Nothing) OrElse (res.Length <= 0) Then
            Throw New Exception("Messaggio.Byte2Barcode : Barcode non trovato")
        End If

        Return res(0)
    End Function

    Public Function Data2Hex() As String
        Dim hexstr As New System.Text.StringBuilder
        For ii As Integer = 0 To dlen - 1
            ' Two lowercase hex digits per byte, joined by dashes: {10, 255} gives "0a-ff", and
            ' dlen 0 gives an empty string.
            hexstr.AppendFormat("{0:x2}", data(ii))
            If ii <> dlen - 1 Then
                hexstr.Append("-")
            End If
        Next
        Return hexstr.ToString
    End Function

    Public Overrides Function ToString() As String
        Dim str As String = "STX=" & stx
        str &= ",TRG=" & trg
        str &= ",SRC=" & src
        str &= ",FNC=" & fnc
        str &= ",DLEN=" & dlen
        str &= ",BCC=" & bcc
        str &= ",DATA=" & Data2Hex()

        Return str
    End Function
End Class

End Namespace
