''' <summary>
''' An about dialog that shows the product name and the assembly version prefixed with "Versione"
''' when it loads; the OK button closes it.
''' </summary>
Public Class fAbout

    Private Sub fAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' nome e versione del prodotto dalle informazioni dell'assembly
        lblProdotto.Text = My.Application.Info.ProductName
        lblVersione.Text = "Versione " & My.Application.Info.Version.ToString
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub
End Class
