Imports System.Reflection

''' <summary>
''' Risponde ai dialoghi che si aprono sopra la finestra in prova: ne annota titolo e testo e preme
''' il pulsante Risposta (o li chiude).
''' </summary>
Public Class Dialoghi
    Implements IDisposable
    Public ReadOnly Visti As New List(Of String)
    Public Risposta As String = "OK"
    Private ReadOnly principale As Form
    Private ReadOnly timer As New Timer With {.Interval = 100}

    Public Sub New(ByVal principale As Form)
        Me.principale = principale
        AddHandler timer.Tick, AddressOf Rispondi
        timer.Start()
    End Sub

    Private Shared Function Testi(ByVal c As Control) As String
        Dim campo As FieldInfo = c.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If campo IsNot Nothing Then Return CStr(campo.GetValue(c))
        Return String.Join(" ", c.Controls.Cast(Of Control).Select(Function(x) (x.Text & " " & Testi(x)).Trim))
    End Function

    Private Sub Rispondi(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f Is principale OrElse Not f.Visible Then Continue For
            Visti.Add(f.Text & "|" & Testi(f))
            Dim b As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text = Risposta)
            If b IsNot Nothing Then b.PerformClick() Else f.Close()
        Next
    End Sub

    ''' <summary>L'ultimo dialogo visto, dopo averlo atteso.</summary>
    Public Function Ultimo() As String
        AttendiUI(Function() Visti.Count > 0)
        Return Visti.Last
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub

    ''' <summary>Fa girare la coda dei messaggi finché la condizione non è vera, al più per i secondi dati.</summary>
    Public Shared Function AttendiUI(ByVal condizione As Func(Of Boolean), Optional ByVal secondi As Integer = 10) As Boolean
        Dim limite As Date = Date.Now.AddSeconds(secondi)
        Do Until condizione()
            If Date.Now > limite Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function
End Class
