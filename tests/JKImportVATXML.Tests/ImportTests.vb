Public Class ImportTests
    Private Const Dwa_Dokumenty As String =
        "<?xml version=""1.0"" encoding=""utf-8""?><ROOT>" &
        "<DOKUMENT><NAGLOWEK><TYP_DOKUMENTU>302</TYP_DOKUMENTU><NUMER_PELNY>FS/1/2024</NUMER_PELNY>" &
        "<PLATNIK><NAZWA>Firma Sp. z o.o.</NAZWA><NIP>PL 123-456-78-90</NIP></PLATNIK></NAGLOWEK>" &
        "<POZYCJE><POZYCJA><STAWKA_VAT><STAWKA>23</STAWKA><FLAGA>2</FLAGA></STAWKA_VAT>" &
        "<WARTOSC_NETTO>100.50</WARTOSC_NETTO><WARTOSC_BRUTTO>123.62</WARTOSC_BRUTTO></POZYCJA></POZYCJE></DOKUMENT>" &
        "<DOKUMENT><NAGLOWEK><TYP_DOKUMENTU>301</TYP_DOKUMENTU><NUMER_PELNY>FZ/7/2024</NUMER_PELNY></NAGLOWEK></DOKUMENT></ROOT>"

    <Fact>
    Public Sub Jeden_plik_DOKUMENT_pokazuje_dokumenty_w_siatce()
        Dim Plik As String = Zapisz("dwa.xml", Dwa_Dokumenty)
        Uruchom(
            Sub(Okno)
                Wczytaj(Okno, Plik)
                Dim D = _Dokumenty.Dokumenty_VAT
                Assert.Equal(2, D.Length)
                Assert.Equal(Dokument_VAT_Class._TypRejestru.Sprzedaz, D(0).TypRejestru)
                Assert.Equal("Sprzedaż", D(0).Rejestr)
                Assert.Equal("PL", D(0).Podmiot.Nip_Kraj)
                Assert.Equal("1234567890", D(0).Podmiot.NIP)
                Assert.Equal(23.12, D(0).Pozycje(0).VAT)
                Assert.Equal(Dokument_VAT_Class._TypRejestru.Zakup, D(1).TypRejestru)
                Assert.Equal("Zakup", D(1).Rejestr)
                Assert.Equal(2, Okno.DataGridView1.RowCount)
                Assert.Equal("FZ/7/2024", Okno.DataGridView1.Rows(1).Cells("NrDokumentu").Value)
                Assert.Equal("Rozpocznij import, liczba dokumentów: 2", Okno.Button_Zapisz.Text)
                Assert.True(Okno.Button_Zapisz.Enabled)
                Assert.Empty(Okna)
            End Sub)
    End Sub

    <Fact>
    Public Sub Plik_bez_poprawnej_struktury_XML_pokazuje_blad_a_nastepny_plik_sie_wczytuje()
        Dim Zly As String = Zapisz("zly.xml", "<ROOT><DOKUMENT></ROOT>")
        Dim Dobry As String = Zapisz("dobry.xml", Dwa_Dokumenty)
        Uruchom(
            Sub(Okno)
                Wczytaj(Okno, Zly)
                Assert.Equal({"Błąd struktury XML"}, Okna)
                Assert.Equal(0, Okno.DataGridView1.RowCount)
                Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)
                Assert.False(Okno.Button_Zapisz.Enabled)
                Wczytaj(Okno, Dobry)
                Assert.Equal(2, Okno.DataGridView1.RowCount)
                Assert.Equal("Rozpocznij import, liczba dokumentów: 2", Okno.Button_Zapisz.Text)
            End Sub)
    End Sub
End Class
