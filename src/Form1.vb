Public Class Form1
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        JKDGV = New JK_Bibliotekax_4.JKDGV_Class(DataGridView1)
        ' The module throws on a missing code page name, so the default is written on first start.
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Typ kodowania znaków", "utf-8")
    End Sub

    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        JK_ImportVAT_XML_Wczytaj_PLIK_XML(Me)
    End Sub
End Class
