' Groups devices under one container and totals their in and out counts. The totals combine each
' device's own counters with manual adjustment fields kept on the container.
Option Explicit On

Namespace RENREVO
    Public Class Contenitore
        Public ID As Integer
        Public Codice As String
        Public Descrizione As String
        Public Soglia As Integer
        Public EntratiPlus As Integer
        Public UscitiMinus As Integer
        ''' <summary>
        ''' Devices are keyed by integer and enumerated in ascending key order. The list is created
        ''' empty by the constructor, so the totals start at the adjustment values alone.
        ''' </summary>
        Public Dispositivi As SortedList(Of Integer, RenrevoDevice)


        Public Sub New()
            ' Chains to the full constructor with ID 0, empty strings and Soglia 0.
            Me.New(0, "", "", 0)
        End Sub
        Public Sub New(pId As Integer, pCodice As String, pDescrizione As String, Optional pSoglia As Integer = 0)
            ID = pId
            Codice = pCodice
            Descrizione = pDescrizione
            Soglia = pSoglia
            EntratiPlus = 0
            UscitiMinus = 0
            Dispositivi = New SortedList(Of Integer, RenrevoDevice)
        End Sub

        Public Function Entrati() As Integer
            Dim n As Integer = 0
            For Each d As KeyValuePair(Of Integer, RenrevoDevice) In Dispositivi
                n += d.Value.Entrati
            Next
            ' For example, two devices reporting 3 and 5 entered, with EntratiPlus set to 2, give
            ' a total of 10.
            n += EntratiPlus
            Return n
        End Function
        Public Function Usciti() As Integer
            Dim n As Integer = 0
            For Each d As KeyValuePair(Of Integer, RenrevoDevice) In Dispositivi
                n += d.Value.Usciti
            Next
            n += UscitiMinus
            Return n
        End Function
    End Class
End Namespace
