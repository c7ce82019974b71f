Imports System.IO
Public Class fGuide

    Private Sub fGuide_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' carica la guida dal file rich text
        Dim FILE_NAME As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "guida.rtf")
        ' The file sits beside the program; a missing or non-RTF file throws here.
        rtbGuide.LoadFile(FILE_NAME, RichTextBoxStreamType.RichText)
    End Sub
End Class
