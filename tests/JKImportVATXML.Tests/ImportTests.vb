Imports System.IO
Imports JK_Bibliotekax_4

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
        ' Zapisz puts each file in a new folder named by a fresh GUID, so tests never see one
        ' another's files.
        Dim Plik As String = Zapisz("dwa.xml", Dwa_Dokumenty)
        Uruchom(
            Sub(Okno)
                ' Wczytaj sets the path that the timer in Uzytkownik types into the Open dialog,
                ' then presses the read button, all on the window thread.
                Wczytaj(Okno, Plik)
                ' _Dokumenty keeps the documents of the last read.
                Dim D = _Dokumenty.Dokumenty_VAT
                Assert.Equal(2, D.Length)
                ' TYP_DOKUMENTU 302 is expected to give a sales document and 301 (checked below) a
                ' purchase one.
                Assert.Equal(Dokument_VAT_Class._TypRejestru.Sprzedaz, D(0).TypRejestru)
                Assert.Equal("Sprzedaż", D(0).Rejestr)
                Assert.Equal("PL", D(0).Podmiot.Nip_Kraj)
                ' The NIP "PL 123-456-78-90" is expected to lose its spaces and dashes once the
                ' prefix PL is split off.
                Assert.Equal("1234567890", D(0).Podmiot.NIP)
                ' The expected VAT is WARTOSC_BRUTTO minus WARTOSC_NETTO: 123.62 − 100.50 = 23.12.
                Assert.Equal(23.12, D(0).Pozycje(0).VAT)
                Assert.Equal(Dokument_VAT_Class._TypRejestru.Zakup, D(1).TypRejestru)
                Assert.Equal("Zakup", D(1).Rejestr)
                Assert.Equal(2, Okno.DataGridView1.RowCount)
                ' Columns are generated from the properties, so each column's name is the property
                ' it shows.
                Assert.Equal("FZ/7/2024", Okno.DataGridView1.Rows(1).Cells("NrDokumentu").Value)
                Assert.Equal("Rozpocznij import, liczba dokumentów: 2", Okno.Button_Zapisz.Text)
                Assert.True(Okno.Button_Zapisz.Enabled)
                ' A well-formed file with no document elements.
                Wczytaj(Okno, Zapisz("kontrahenci.xml", "<ROOT><KONTRAHENCI><KONTRAHENT/></KONTRAHENCI></ROOT>"))
                ' The count falls from 2 to 0, so a new read replaces the documents instead of
                ' adding to them.
                Assert.Equal("Rozpocznij import, liczba dokumentów: 0", Okno.Button_Zapisz.Text)
                ' Okna is cleared by Uruchom and leaves out the Open dialog, so an empty list
                ' means no message was shown.
                Assert.Empty(Okna)
            End Sub)
    End Sub

    <Fact>
    Public Sub Plik_bez_poprawnej_struktury_XML_pokazuje_blad_a_nastepny_plik_sie_wczytuje()
        ' The DOKUMENT element is never closed, so this file is not well-formed XML.
        Dim Zly As String = Zapisz("zly.xml", "<ROOT><DOKUMENT></ROOT>")
        Dim Dobry As String = Zapisz("dobry.xml", Dwa_Dokumenty)
        Uruchom(
            Sub(Okno)
                Wczytaj(Okno, Zly)
                ' Each message box title is recorded as the timer closes it with OK.
                Assert.Equal({"Błąd struktury XML"}, Okna)
                Assert.Equal(0, Okno.DataGridView1.RowCount)
                Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)
                Assert.False(Okno.Button_Zapisz.Enabled)
                ' A read that failed must not block the next one.
                Wczytaj(Okno, Dobry)
                Assert.Equal(2, Okno.DataGridView1.RowCount)
                Assert.Equal("Rozpocznij import, liczba dokumentów: 2", Okno.Button_Zapisz.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Folder_wczytuje_pliki_XML_wprost_w_nim_i_zostaje_zapamietany()
        ' The folder of a.xml is new, so it holds only the files written here.
        Dim Folder As String = Path.GetDirectoryName(Zapisz("a.xml", Dwa_Dokumenty))
        File.WriteAllText(Path.Combine(Folder, "b.xml"), Dwa_Dokumenty)
        ' The file in a subfolder is read only if subfolders are searched; the expected 4
        ' documents come from a.xml and b.xml alone, 2 each, and c.xml would make 6.
        Directory.CreateDirectory(Path.Combine(Folder, "pod"))
        File.WriteAllText(Path.Combine(Folder, "pod", "c.xml"), Dwa_Dokumenty)
        ' The spaces, which the program trims, show that the folder is saved anew.
        JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", " " & Folder & " ", False)
        Uruchom(
            Sub(Okno)
                Okno.CheckBox1.Checked = True
                Okno.Button_Wczytaj.PerformClick()
                ' The timer presses OK in the folder dialog, so the folder that the dialog already
                ' shows is taken.
                Assert.Equal({"Browse For Folder"}, Okna)
                Assert.Equal("Rozpocznij import, liczba dokumentów: 4", Okno.Button_Zapisz.Text)
                Assert.Equal(4, Okno.DataGridView1.RowCount)
            End Sub)
        ' The saved path has lost the spaces written above.
        Assert.Equal(Folder, JK_Rejestry.Rejestr_Odczytaj("Ostatnia sciezka", False))
    End Sub

    <Fact>
    Public Sub Rejestr_sprzedazy_daje_dokumenty_z_kwotami_w_walucie_i_w_zlotych()
        ' The second register element says "Rejestr zakupu" inside a sales register.
        Dim D = Czytaj("<ROOT><REJESTRY_SPRZEDAZY_VAT><REJESTR_SPRZEDAZY_VAT><TYP>Rejestr sprzedazy</TYP><REJESTR>SPRZ</REJESTR>" &
            "<DATA_WYSTAWIENIA>2024-02-01</DATA_WYSTAWIENIA><DATA_SPRZEDAZY>2024-01-31</DATA_SPRZEDAZY><NUMER>FV/1</NUMER>" &
            "<PODMIOT>K1</PODMIOT><NAZWA1>Odbiorca</NAZWA1><NIP_KRAJ>DE</NIP_KRAJ><NIP>999</NIP><KRAJ>de</KRAJ><POZYCJE><POZYCJA>" &
            "<STAWKA_VAT>23</STAWKA_VAT><STATUS_VAT>opodatkowana</STATUS_VAT><NETTO>10.00</NETTO><VAT>2.30</VAT>" &
            "<NETTO_SYS>43.21</NETTO_SYS><VAT_SYS>9.94</VAT_SYS><RODZAJ_SPRZEDAZY>towary</RODZAJ_SPRZEDAZY></POZYCJA></POZYCJE>" &
            "</REJESTR_SPRZEDAZY_VAT><REJESTR_SPRZEDAZY_VAT><TYP>Rejestr zakupu</TYP></REJESTR_SPRZEDAZY_VAT></REJESTRY_SPRZEDAZY_VAT></ROOT>")
        Assert.Equal(2, D.Length)
        Assert.Equal(Dokument_VAT_Class._TypRejestru.Sprzedaz, D(0).TypRejestru)
        Assert.Equal({"SPRZ", "2024-02-01", "2024-01-31", "FV/1"}, {D(0).Rejestr, D(0).DataWystawienia, D(0).DataOperacji, D(0).NrDokumentu})
        ' The lower-case country code "de" is expected to give "Niemcy", the name JK_NIP gives DE.
        Assert.Equal({"K1", "Odbiorca", "DE", "999", "Niemcy"},
                     {D(0).Podmiot.Kod, D(0).Podmiot.Nazwa1, D(0).Podmiot.Nip_Kraj, D(0).Podmiot.NIP, D(0).Podmiot.Adres.Kraj})
        Dim P = D(0).Pozycje(0)
        ' NETTO and VAT are the amounts in the document's currency, and NETTO_SYS and VAT_SYS
        ' those in złoty.
        Assert.Equal({23, 10, 2.3, 43.21, 9.94}, {P.StawkaVAT, P.Netto_Wal, P.VAT_Wal, P.Netto, P.VAT})
        Assert.Equal(StawkaVAT_Flaga_Enum.opodatkowana, P.StawkaVAT_Flaga)
        Assert.Equal(Dokument_VAT_Class.Pozycja._RodzajZakupu.Towary, P.RodzajZakupu)
        ' TYP decides the register over the element holding it.
        Assert.Equal(Dokument_VAT_Class._TypRejestru.Zakup, D(1).TypRejestru)
    End Sub

    <Fact>
    Public Sub Rejestr_zakupu_daje_dokumenty_z_kwotami_w_walucie_i_w_zlotych()
        ' The first element has no TYP and is expected to be a purchase; the second says sales and
        ' is expected to be one.
        Dim D = Czytaj("<ROOT><REJESTRY_ZAKUPU_VAT><REJESTR_ZAKUPU_VAT><NUMER>FZ/9</NUMER><DATA_ZAKUPU>2024-03-05</DATA_ZAKUPU>" &
            "<NAZWA1>Dostawca</NAZWA1><NIP>PL5260001234</NIP><POZYCJE><POZYCJA><STAWKA_VAT>8</STAWKA_VAT><NETTO>5.00</NETTO>" &
            "<VAT>0.40</VAT><NETTO_SYS>21.60</NETTO_SYS><VAT_SYS>1.73</VAT_SYS><RODZAJ_ZAKUPU>paliwo</RODZAJ_ZAKUPU>" &
            "<ODLICZENIA_VAT>nie</ODLICZENIA_VAT></POZYCJA></POZYCJE></REJESTR_ZAKUPU_VAT>" &
            "<REJESTR_ZAKUPU_VAT><TYP>Rejestr sprzedazy</TYP></REJESTR_ZAKUPU_VAT></REJESTRY_ZAKUPU_VAT></ROOT>")
        Assert.Equal(2, D.Length)
        Assert.Equal(Dokument_VAT_Class._TypRejestru.Zakup, D(0).TypRejestru)
        Assert.Equal({"FZ/9", "2024-03-05", "Dostawca", "PL", "5260001234"},
                     {D(0).NrDokumentu, D(0).DataOperacji, D(0).Podmiot.Nazwa1, D(0).Podmiot.Nip_Kraj, D(0).Podmiot.NIP})
        Dim P = D(0).Pozycje(0)
        ' The amounts split as in the sales test: 5 and 0.40 in the currency, 21.60 and 1.73 in
        ' złoty.
        Assert.Equal({8, 5, 0.4, 21.6, 1.73}, {P.StawkaVAT, P.Netto_Wal, P.VAT_Wal, P.Netto, P.VAT})
        Assert.Equal(Dokument_VAT_Class.Pozycja._RodzajZakupu.Paliwo, P.RodzajZakupu)
        Assert.Equal(Dokument_VAT_Class.Pozycja._Odliczenia.Nie, P.Odliczenia)
        Assert.Equal(Dokument_VAT_Class._TypRejestru.Sprzedaz, D(1).TypRejestru)
    End Sub

    <Fact>
    Public Sub Plik_ktorego_nie_da_sie_odwzorowac_pokazuje_blad_i_pusta_siatke()
        ' The XML is well-formed, but the rate "abc" is not a number.
        Dim Plik As String = Zapisz("zla_stawka.xml", "<ROOT><DOKUMENT/><REJESTRY_ZAKUPU_VAT><REJESTR_ZAKUPU_VAT><POZYCJE><POZYCJA>" &
            "<STAWKA_VAT>abc</STAWKA_VAT></POZYCJA></POZYCJE></REJESTR_ZAKUPU_VAT></REJESTRY_ZAKUPU_VAT></ROOT>")
        Uruchom(
            Sub(Okno)
                Wczytaj(Okno, Plik)
                ' The message differs from the structure error in the earlier test.
                Assert.Equal({"Błąd dekodowania danych pliku XML"}, Okna)
                ' The grid stays empty although the file also holds a DOKUMENT, so nothing of a
                ' failed file is shown.
                Assert.Equal(0, Okno.DataGridView1.RowCount)
                Assert.False(Okno.Button_Zapisz.Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub Plik_czytany_w_ustawionej_stronie_kodowej()
        ' The file is written in windows-1250, not in the utf-8 that Zapisz uses by default.
        Dim Plik As String = Zapisz("cp1250.xml", "<ROOT><DOKUMENT><NAGLOWEK><PLATNIK><NAZWA>Zakład Łódź Żółć</NAZWA>" &
            "</PLATNIK></NAGLOWEK></DOKUMENT></ROOT>", Text.Encoding.GetEncoding("windows-1250"))
        ' The setting is per user and lives across tests; Form1_Load writes utf-8 only where it is
        ' missing.
        JK_Rejestry.Rejestr_Zapisz("Typ kodowania znaków", "windows-1250", False)
        Try
            Assert.Equal("Zakład Łódź Żółć", Czytaj(Plik:=Plik)(0).Podmiot.Nazwa1)
        Finally
            ' Without this reset, every later test would read its UTF-8 files as windows-1250.
            JK_Rejestry.Rejestr_Zapisz("Typ kodowania znaków", "utf-8", False)
        End Try
    End Sub

    <Fact>
    Public Sub Anulowany_wybor_pliku_nie_daje_dokumentow()
        Dim Plik As String = Zapisz("dwa.xml", Dwa_Dokumenty)
        Uruchom(
            Sub(Okno)
                Wczytaj(Okno, Plik)
                ' Nothing makes the timer press Cancel in the Open dialog.
                Wczytaj(Okno, Nothing)
                ' A cancelled pick drops the documents of the read before it.
                Assert.Null(_Dokumenty.Dokumenty_VAT)
                Assert.Equal(0, Okno.DataGridView1.RowCount)
                Assert.Equal("Rozpocznij import", Okno.Button_Zapisz.Text)
                Assert.False(Okno.Button_Zapisz.Enabled)
            End Sub)
    End Sub

    <Fact>
    Public Sub Rodzaj_transakcji_z_kraju_NIP_a_EKSPORT_po_nim_go_zmienia()
        Dim D = Czytaj("<ROOT>" & Platnik("<NIP>1234567890</NIP>") & Platnik("<NIP>DE123</NIP>") & Platnik("<NIP>US123</NIP>") &
            Platnik("<NIP_KRAJ>FR</NIP_KRAJ><NIP>123</NIP>") & Platnik("<NIP>DE123</NIP>", "<EKSPORT>Nie</EKSPORT>") &
            Platnik("<NIP>PL123</NIP>", "<EKSPORT>Wewnątrzunijny</EKSPORT>") & "</ROOT>")
        ' Traced in order: a bare NIP gives Krajowa, DE123 gives IE, US123 gives WN, NIP_KRAJ FR
        ' gives IE, DE123 with EKSPORT Nie gives Krajowa, and PL123 with EKSPORT Wewnątrzunijny
        ' gives IE.
        Assert.Equal("Krajowa IE WN IE Krajowa IE", String.Join(" ", D.Select(Function(x) x.RodzajTransakcji)))
    End Sub

    <Fact>
    Public Sub Stawka_z_tekstu_STAWKA_przed_kodem_FLAGA()
        ' "np|2", for example, becomes
        ' <POZYCJA><STAWKA_VAT><STAWKA>np</STAWKA><FLAGA>2</FLAGA></STAWKA_VAT></POZYCJA>.
        Dim Pozycje As String = String.Concat({"np|2", "ZW.|2", "23.5|3", "8|1", "23|2"}.Select(
            Function(x) "<POZYCJA><STAWKA_VAT><STAWKA>" & x.Replace("|", "</STAWKA><FLAGA>") & "</FLAGA></STAWKA_VAT></POZYCJA>"))
        Dim P = Czytaj("<ROOT><DOKUMENT><POZYCJE>" & Pozycje & "</POZYCJE></DOKUMENT></ROOT>")(0).Pozycje
        ' The rates np and ZW. are expected to read as 0.
        Assert.Equal({0, 0, 23.5, 8, 23}, P.Select(Function(x) x.StawkaVAT))
        ' Flag 2 gives opodatkowana, 1 Zwolniona and 3 Zanizona, but the texts np and ZW. win over
        ' flag 2 and give Nie_podlega and Zwolniona.
        Assert.Equal("Nie_podlega Zwolniona Zanizona Zwolniona opodatkowana", String.Join(" ", P.Select(Function(x) x.StawkaVAT_Flaga)))
    End Sub

    <Fact>
    Public Sub Korekta_to_1_w_DOKUMENT_a_TAK_w_rejestrach()
        Dim D = Czytaj("<ROOT><DOKUMENT><NAGLOWEK><KOREKTA>1</KOREKTA></NAGLOWEK></DOKUMENT>" &
            "<DOKUMENT><NAGLOWEK><KOREKTA>TAK</KOREKTA></NAGLOWEK></DOKUMENT><REJESTRY_SPRZEDAZY_VAT>" &
            "<REJESTR_SPRZEDAZY_VAT><KOREKTA>tak</KOREKTA></REJESTR_SPRZEDAZY_VAT>" &
            "<REJESTR_SPRZEDAZY_VAT><KOREKTA>1</KOREKTA></REJESTR_SPRZEDAZY_VAT></REJESTRY_SPRZEDAZY_VAT></ROOT>")
        ' In DOKUMENT only 1 means a correction and TAK does not; in a register only tak does and
        ' 1 does not.
        Assert.Equal("Tak Nie Tak Nie", String.Join(" ", D.Select(Function(x) x.Korekta)))
    End Sub

    ''' <summary>A DOKUMENT whose header holds the payer PLATNIK, then the other elements Dalej.</summary>
    Private Shared Function Platnik(ByVal Dane As String, Optional ByVal Dalej As String = "") As String
        Return "<DOKUMENT><NAGLOWEK><PLATNIK>" & Dane & "</PLATNIK>" & Dalej & "</NAGLOWEK></DOKUMENT>"
    End Function

    ''' <summary>Reads one file, of the text Xml or at the path Plik, and gives the documents read.</summary>
    Private Shared Function Czytaj(Optional ByVal Xml As String = Nothing, Optional ByVal Plik As String = Nothing) As Dokument_VAT_Class()
        ' Xml is written only when no path is given, each time into a new folder.
        Plik = If(Plik, Zapisz("plik.xml", Xml))
        Uruchom(Sub(Okno) Wczytaj(Okno, Plik))
        ' The documents stay in _Dokumenty after Uruchom has closed the form, so they are read
        ' here.
        Return _Dokumenty.Dokumenty_VAT
    End Function
End Class
