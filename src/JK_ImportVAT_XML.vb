' Reads VAT documents from XML into the module-wide _Dokumenty collection and shows them in a
' grid. The one sub picks either a single XML file or every XML file at the top of a chosen
' folder, decodes each file with the encoding named in the registry, parses it into an XmlDocument
' and walks the children of its ROOT element. DOKUMENT elements, with nested NAGLOWEK and POZYCJE
' blocks, and the flat REJESTR_SPRZEDAZY_VAT and REJESTR_ZAKUPU_VAT entries each become one
' Dokument_VAT_Class with its positions, matched by upper-cased element names. An error while
' reading a file empties the collection, and at the end JKDGV is refreshed with whatever is left
' while Button_Zapisz shows the count.
Imports System.Data.Common
Imports System.Text
Imports System.Windows.Forms
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Struktury
Imports System.Xml
''' <summary>
''' The module keeps its state in public fields, so every caller and every run of the import share
''' one collection, one progress window and one grid helper.
''' </summary>
Module JK_ImportVAT_XML
    ''' <summary>
    ''' This field has no initializer here and the import calls it at the end without a check, so it
    ''' must be assigned elsewhere before the import runs.
    ''' </summary>
    Public JKDGV As JK_Bibliotekax_4.JKDGV_Class
    ''' <summary>
    ''' Module-level state shared by every call. Each read and each failed file start it anew.
    ''' </summary>
    Public _Dokumenty As JK_Struktury.Dokumenty_VAT_Class = New JK_Struktury.Dokumenty_VAT_Class
    ''' <summary>
    ''' One progress window is reused for every file: it is shown at the start of each file and
    ''' hidden again at the end of that file, on success and in both error handlers.
    ''' </summary>
    Public JK_Progres As JK_Bibliotekax_4.JK_Progress = New JK_Bibliotekax_4.JK_Progress
    Public Licznik_Application_DoEvents As Integer = 0

    ''' <summary>
    ''' _form is late-bound as Object, so the form passed in must expose a Button_Zapisz control and
    ''' a Refresh method, and a mismatch fails only at run time. The file-or-folder choice, by
    ''' contrast, is read from CheckBox1 on the Form1 default instance, not from _form.
    ''' </summary>
    Public Sub JK_ImportVAT_XML_Wczytaj_PLIK_XML(ByVal _form As Object)
        JK_Bibliotekax_4.Module_Form_Status.Generuj_New_STAT_Identyfikator()
        ' The import button is reset and disabled first, so only a file that is read without error
        ' further down can enable it again.
        _form.Button_Zapisz.Text = "Rozpocznij import"
        _form.Button_Zapisz.Enabled = False
        ' Paths to read. The list stays empty when either dialog is cancelled; the loop is then
        ' skipped and an empty grid is shown.
        Dim Pliki As New List(Of String)
        ' Unchecked means a single file picked in a file dialog; checked means every XML file in
        ' one folder.
        If Form1.CheckBox1.Checked = False Then
            Dim openDialog As New OpenFileDialog
            openDialog.Filter = "Plik XML|*.xml"
            ' The name box is pre-filled with the pattern itself so that the check below can tell
            ' whether a file was picked.
            openDialog.FileName = "*.xml"
            ' The dialog result is not read; only the file name is checked afterwards.
            openDialog.ShowDialog()
            ' When the dialog is cancelled, FileName keeps the pre-filled *.xml and nothing is
            ' added; a real selection replaces it with a full path.
            If openDialog.FileName <> "*.xml" Then
                Pliki.Add(openDialog.FileName)
            End If
        Else
            Dim selectFoldersDialog As New FolderBrowserDialog
            selectFoldersDialog.ShowNewFolderButton = False
            ' The folder dialog opens at the last folder used, read from the registry value
            ' Ostatnia sciezka with an empty default.
            selectFoldersDialog.SelectedPath = JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj_DopiszJakNieMa("Ostatnia sciezka", "").ToString.Trim
            If selectFoldersDialog.ShowDialog() = DialogResult.OK Then
                ' The chosen folder is saved only after OK, so a cancelled dialog keeps the
                ' previous start folder for the next run.
                JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Ostatnia sciezka", selectFoldersDialog.SelectedPath, False)
                ' Only the top level is searched, so XML files in subfolders are not read. Files
                ' are read in the order GetFiles returns them, and that order decides which
                ' documents survive a later failed file.
                For Each _Plik As String In My.Computer.FileSystem.GetFiles(selectFoldersDialog.SelectedPath, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, "*.xml")
                    Pliki.Add(_Plik)
                Next
            End If
        End If

        ' Repaints the form after the dialog closes, before the blocking read of the files begins.
        _form.Refresh()
        ' Each read starts with a new, empty collection, so documents from an earlier run are
        ' dropped, and a collection cleared by a failed file is replaced.
        _Dokumenty = New JK_Struktury.Dokumenty_VAT_Class
        ' The encoding name stored in the registry decides how every file's bytes become text.
        ' This lookup is outside the per-file Try, so a name that Encoding.GetEncoding does not
        ' know raises before any file is read and ends the sub.
        Dim Aktualna_strona_kodowa As String =
        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Odczytaj("Typ kodowania znaków", False).ToString.Trim
        Dim Kodowanie_Znakow As Encoding = Encoding.GetEncoding(Aktualna_strona_kodowa)

        ' Each file is handled on its own: the outer Try covers reading and parsing, the inner one
        ' the walk over the elements. Both handlers empty the collection, and the loop then moves
        ' on to the next file.
        For Each Plik As String In Pliki
            JK_Progres_Pokaz_Center_Form(_form, JK_Progres)
            Try
                ' This StreamReader constructor also checks for a byte order mark, so a file that
                ' starts with one is decoded by that mark rather than by the registry setting.
                Dim sr As New IO.StreamReader(Plik, Kodowanie_Znakow)
                Dim Tekst_XML As String = sr.ReadToEnd()
                sr.Close()
                Dim xmlDoc As New XmlDocument
                ' Because the text is already decoded, LoadXml does not use the encoding named in
                ' the XML declaration; the registry setting and any BOM decide the characters.
                ' Malformed XML raises here and goes to the outer handler.
                xmlDoc.LoadXml(Tekst_XML)
                ' Errors from here on, while the elements are walked, go to the inner handler and
                ' its own message.
                Try

                    ' Enumerating an XmlDocument yields its top-level nodes, such as the XML
                    ' declaration, comments and the document element. The TypeOf test skips every
                    ' node that is not an element, so only an element named ROOT is walked.
                    For Each el As Object In xmlDoc
                        If TypeOf el Is XmlElement Then
                            ' Both sides are upper-cased, so root, Root and ROOT all match. The
                            ' same pattern makes every element-name test below case-insensitive,
                            ' while text values such as TYP are compared as written unless they
                            ' are upper-cased too.
                            If el.Name.ToUpper = "ROOT".ToUpper Then
                                ' Only element children of ROOT are looked at; text and comment
                                ' nodes are skipped by the TypeOf test.
                                For Each el1 As Object In el
                                    If TypeOf el1 Is XmlElement Then
                                        ' Nothing from KONTRAHENCI is stored in any document. The
                                        ' contractor data kept below comes from each document's
                                        ' own PLATNIK block or register fields.
                                        If el1.Name.ToUpper = "KONTRAHENCI".ToUpper Then
                                            oo()
                                        End If
                                        ' This test starts an If chain separate from the
                                        ' KONTRAHENCI test above, so a KONTRAHENCI element also
                                        ' reaches the final Else of this chain. DOKUMENT,
                                        ' REJESTRY_SPRZEDAZY_VAT and REJESTRY_ZAKUPU_VAT are
                                        ' exclusive branches of it.
                                        If el1.Name.ToUpper = "DOKUMENT".ToUpper Then 'dokument VAT
                                            ' Each DOKUMENT gets its own object, which defaults to
                                            ' the sales register. When no TYP_DOKUMENTU child
                                            ' follows, it stays a sale, and Rejestr is set only if
                                            ' a REJESTR element is present.
                                            Dim _Dokument_VAT As New JK_Struktury.Dokument_VAT_Class
                                            _Dokument_VAT.TypRejestru = JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz
                                            For Each el2 As Object In el1
                                                ' The implicit cast expects every child here to be
                                                ' an element. A comment or other non-element node
                                                ' under DOKUMENT raises an InvalidCastException,
                                                ' which the inner handler turns into the decoding
                                                ' message and an emptied collection. Every nested
                                                ' level below that casts the same way follows the
                                                ' same rule.
                                                Dim _el2 As XmlElement = el2
                                                ' NAGLOWEK holds the header and POZYCJE the
                                                ' positions; the header fields are matched one by
                                                ' one in the Select below.
                                                Select Case _el2.Name.ToUpper
                                                    Case "NAGLOWEK".ToUpper
                                                        For Each el3 As Object In _el2
                                                            Dim _el3 As XmlElement = el3
                                                            Select Case _el3.Name.ToUpper
                                                                Case "TYP_DOKUMENTU".ToUpper
                                                                    ' Only the exact trimmed text 302 gives a sale; any
                                                                    ' other value, including an empty one, makes it a
                                                                    ' purchase. Rejestr is then set to a matching label.
                                                                    ' A REJESTR element that comes later in NAGLOWEK
                                                                    ' replaces that label, while one that comes earlier
                                                                    ' is overwritten by it.
                                                                    _Dokument_VAT.TypRejestru =
                                                                        IIf(_el3.InnerText.Trim = "302",
                                                                      JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz,
                                                                      JK_Struktury.Dokument_VAT_Class._TypRejestru.Zakup _
                                                                       )
                                                                    If _Dokument_VAT.TypRejestru = JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz Then
                                                                        _Dokument_VAT.Rejestr = "Sprzedaż"
                                                                    Else
                                                                        _Dokument_VAT.Rejestr = "Zakup"
                                                                    End If
                                                                Case "REJESTR".ToUpper
                                                                    _Dokument_VAT.Rejestr = _el3.InnerText.Trim
                                                                Case "DATA_WYSTAWIENIA".ToUpper
                                                                    _Dokument_VAT.DataWystawienia = _el3.InnerText.Trim
                                                                Case "DATA_OPERACJI".ToUpper
                                                                    _Dokument_VAT.DataOperacji = _el3.InnerText.Trim
                                                                ' The text of DATA_DOKUMENTU_KSEF goes into
                                                                ' Numer_KSeF and that of DATA_DOKUMENTU_KSEF_P1 into
                                                                ' Data_Repozytorium, exactly as these two branches
                                                                ' assign them.
                                                                Case "DATA_DOKUMENTU_KSEF".ToUpper
                                                                    _Dokument_VAT.Numer_KSeF = _el3.InnerText.Trim
                                                                Case "DATA_DOKUMENTU_KSEF_P1".ToUpper : _Dokument_VAT.Data_Repozytorium = _el3.InnerText.Trim
                                                                Case "NUMER_PELNY".ToUpper
                                                                    _Dokument_VAT.NrDokumentu = _el3.InnerText.Trim
                                                                Case "KOREKTA".ToUpper
                                                                    ' In this layout only the text 1 marks a correction.
                                                                    ' The register layouts below use TAK instead, so a 1
                                                                    ' there, or a TAK here, reads as Nie.
                                                                    _Dokument_VAT.Korekta = IIf(_el3.InnerText.Trim.ToUpper = "1",
                                                                                                JK_Struktury._Tak_Nie.Tak,
                                                                                                JK_Struktury._Tak_Nie.Nie)
                                                                Case "KOREKTA_NUMER".ToUpper
                                                                    _Dokument_VAT.KorektaDo = _el3.InnerText.Trim
                                                                ' PLATNIK holds the contractor's fields one level
                                                                ' deeper. The NIP branch below reads Nip_Kraj, so it
                                                                ' relies on NIP_KRAJ coming before NIP inside
                                                                ' PLATNIK. The ADRES branch in turn falls back on
                                                                ' the country that the NIP step left behind.
                                                                Case "PLATNIK".ToUpper
                                                                    For Each el4 As Object In _el3
                                                                        Dim _el4 As XmlElement = el4
                                                                        Select Case _el4.Name.ToUpper
                                                                            Case "KOD".ToUpper
                                                                                _Dokument_VAT.Podmiot.Kod = _el4.InnerText.Trim
                                                                            Case "NAZWA".ToUpper
                                                                                ' The whole name is handed to Podmiot as one string
                                                                                ' here, whereas the register layouts fill Nazwa1,
                                                                                ' Nazwa2 and Nazwa3 from separate elements.
                                                                                _Dokument_VAT.Podmiot.Nazwa_rozbij_na_123(_el4.InnerText.Trim)
                                                                            Case "NIP_KRAJ".ToUpper
                                                                                _Dokument_VAT.Podmiot.Nip_Kraj = _el4.InnerText.Trim
                                                                            Case "NIP".ToUpper
                                                                                ' The country from an earlier NIP_KRAJ element is
                                                                                ' saved first, because the split call below may
                                                                                ' overwrite Nip_Kraj.
                                                                                Dim _NipKRAJ As String = _Dokument_VAT.Podmiot.Nip_Kraj
                                                                                ' Spaces and hyphens are removed before the split,
                                                                                ' so PL 123-456-78-90 is passed on as PL1234567890.
                                                                                _Dokument_VAT.Podmiot.NIP_rozbij_na_NIP_i_kraj(_el4.InnerText.Trim.Replace(" ", "").Replace("-", ""))
                                                                                ' If the split leaves Nip_Kraj blank but not
                                                                                ' Nothing, the country saved above is put back, or
                                                                                ' an empty string when there was none. A Nothing
                                                                                ' result is left as it is.
                                                                                If IsNothing(_Dokument_VAT.Podmiot.Nip_Kraj) = False Then
                                                                                    If _Dokument_VAT.Podmiot.Nip_Kraj.Trim = "" Then
                                                                                        _Dokument_VAT.Podmiot.Nip_Kraj = If(_NipKRAJ Is Nothing, "", _NipKRAJ)
                                                                                    End If
                                                                                End If
                                                                                ' The transaction kind follows the country. Empty,
                                                                                ' PL, or any code whose name from
                                                                                ' JK_Oddaj_Kraj_UE_Nazwa is POLSKA gives Krajowa;
                                                                                ' any other code with a non-empty name gives IE; a
                                                                                ' code with no name gives WN. An EKSPORT element in
                                                                                ' NAGLOWEK also sets RodzajTransakcji, and whichever
                                                                                ' of PLATNIK and EKSPORT is read later decides the
                                                                                ' final value.
                                                                                If _Dokument_VAT.Podmiot.Nip_Kraj = "" Or
                                                                                _Dokument_VAT.Podmiot.Nip_Kraj.ToUpper = "PL" Or
                                                                                JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_Dokument_VAT.Podmiot.Nip_Kraj).Trim.ToUpper = "POLSKA" Then
                                                                                    _Dokument_VAT.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Krajowa
                                                                                ElseIf JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_Dokument_VAT.Podmiot.Nip_Kraj).Trim <> "" And
                                                                                       JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_Dokument_VAT.Podmiot.Nip_Kraj).Trim.ToUpper <> "POLSKA" Then
                                                                                    _Dokument_VAT.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.IE
                                                                                Else
                                                                                    _Dokument_VAT.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.WN
                                                                                End If
                                                                            ' The address sits one level deeper, inside PLATNIK.
                                                                            Case "ADRES".ToUpper
                                                                                For Each el5 As Object In _el4
                                                                                    Dim _el5 As XmlElement = el5
                                                                                    Select Case _el5.Name.ToUpper
                                                                                        Case "KRAJ".ToUpper
                                                                                            ' The country text goes through the same name
                                                                                            ' lookup. When that gives an empty string, the
                                                                                            ' lookup is retried with Nip_Kraj, so an ADRES
                                                                                            ' placed after NIP can still get a country from the
                                                                                            ' tax number.
                                                                                            _Dokument_VAT.Podmiot.Adres.Kraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_el5.InnerText.Trim)
                                                                                            If _Dokument_VAT.Podmiot.Adres.Kraj = "" Then
                                                                                                _Dokument_VAT.Podmiot.Adres.Kraj = JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_Dokument_VAT.Podmiot.Nip_Kraj)
                                                                                            End If
                                                                                        Case "ULICA".ToUpper
                                                                                            _Dokument_VAT.Podmiot.Adres.Ulica = _el5.InnerText.Trim
                                                                                        ' House and flat numbers are accepted but not stored
                                                                                        ' in this layout, while the register layouts keep
                                                                                        ' them in NrDomu and NrLokalu.
                                                                                        Case "NR_DOMU".ToUpper
                                                                                        Case "NR_LOKALU".ToUpper
                                                                                        Case "MIASTO".ToUpper : _Dokument_VAT.Podmiot.Adres.Miasto = _el5.InnerText.Trim
                                                                                        Case "KOD_POCZTOWY".ToUpper : _Dokument_VAT.Podmiot.Adres.KodPocztowy = _el5.InnerText.Trim
                                                                                        Case Else : oo()
                                                                                    End Select
                                                                                Next
                                                                            Case Else : oo()
                                                                        End Select
                                                                    Next
                                                                ' KATEGORIA is a block with KOD and OPIS children
                                                                ' here; in the register layouts it is a single text
                                                                ' element.
                                                                Case "KATEGORIA".ToUpper
                                                                    For Each el4 As Object In _el3
                                                                        Dim _el4 As XmlElement = el4
                                                                        Select Case _el4.Name.ToUpper
                                                                            Case "KOD".ToUpper : _Dokument_VAT.Kategoria = _el4.InnerText.Trim
                                                                            Case "OPIS".ToUpper : _Dokument_VAT.Kategoria_Opis = _el4.InnerText.Trim
                                                                            Case Else : oo()
                                                                        End Select
                                                                    Next
                                                                ' A top-level OPIS and the OPIS inside KATEGORIA
                                                                ' both write Kategoria_Opis, so the one read last in
                                                                ' NAGLOWEK wins.
                                                                Case "OPIS".ToUpper : _Dokument_VAT.Kategoria_Opis = _el3.InnerText.Trim
                                                                ' Payment form and due date come from the PLATNOSC
                                                                ' block, whereas the register layouts take
                                                                ' FORMA_PLATNOSCI and TERMIN as direct elements.
                                                                Case "PLATNOSC".ToUpper
                                                                    For Each el4 As Object In _el3
                                                                        Dim _el4 As XmlElement = el4
                                                                        Select Case _el4.Name.ToUpper
                                                                            Case "FORMA".ToUpper : _Dokument_VAT.FormaPlatnosci = _el4.InnerText.Trim
                                                                            Case "TERMIN".ToUpper : _Dokument_VAT.Termin = _el4.InnerText.Trim
                                                                            Case Else : oo()
                                                                        End Select
                                                                    Next
                                                                ' Only the SYMBOL child is taken as the currency.
                                                                Case "WALUTA".ToUpper
                                                                    For Each el4 As Object In _el3
                                                                        Dim _el4 As XmlElement = el4
                                                                        Select Case _el4.Name.ToUpper
                                                                            Case "SYMBOL".ToUpper : _Dokument_VAT.Waluta = _el4.InnerText.Trim
                                                                            Case Else : oo()
                                                                        End Select
                                                                    Next
                                                                ' EKSPORT sets the transaction kind directly and
                                                                ' overrides what the NIP branch derived if it comes
                                                                ' later. Wewnątrzunijny gives IE, and Nie gives
                                                                ' Krajowa.
                                                                Case "EKSPORT".ToUpper
                                                                    Select Case _el3.InnerText.Trim.ToUpper
                                                                        Case "Wewnątrzunijny".ToUpper : _Dokument_VAT.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.IE
                                                                        Case "Nie".ToUpper : _Dokument_VAT.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Krajowa
                                                                        ' Any other text, including an empty one, also ends
                                                                        ' as Krajowa.
                                                                        Case Else : oo() : _Dokument_VAT.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Krajowa
                                                                    End Select
                                                                Case Else
                                                                    oo()
                                                            End Select
                                                        Next
                                                    ' Only POZYCJA children become positions; other
                                                    ' element names in POZYCJE are passed over, without
                                                    ' the Case Else used elsewhere.
                                                    Case "POZYCJE".ToUpper
                                                        For Each el3 As Object In _el2
                                                            Dim _el3 As XmlElement = el3
                                                            If _el3.Name.ToUpper = "POZYCJA".ToUpper Then
                                                                ' Every position in this layout starts as services
                                                                ' with deduction Tak. RODZAJ_SPRZEDAZY and
                                                                ' UWZ_W_PROPORCJI below replace these defaults only
                                                                ' when present, and for the kind only when the text
                                                                ' matches one of the listed words.
                                                                Dim _Pozycja_Vat As New JK_Struktury.Dokument_VAT_Class.Pozycja
                                                                _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Uslugi
                                                                _Pozycja_Vat.Odliczenia = Dokument_VAT_Class.Pozycja._Odliczenia.Tak
                                                                For Each el4 As Object In _el3
                                                                    Dim _el4 As XmlElement = el4
                                                                    Select Case _el4.Name.ToUpper
                                                                        Case "TOWAR".ToUpper
                                                                            ' From TOWAR only KOD and NAZWA are taken, into the
                                                                            ' position's Kategoria and Kategoria_Opis; other
                                                                            ' TOWAR children are ignored.
                                                                            For Each el5 As Object In _el4
                                                                                Dim _el5 As XmlElement = el5
                                                                                Select Case _el5.Name.ToUpper
                                                                                    Case "KOD".ToUpper : _Pozycja_Vat.Kategoria = _el5.InnerText.Trim
                                                                                    Case "NAZWA".ToUpper : _Pozycja_Vat.Kategoria_Opis = _el5.InnerText.Trim
                                                                                End Select
                                                                            Next
                                                                        ' STAWKA and FLAGA arrive as children of one
                                                                        ' STAWKA_VAT block and are read in a single pass in
                                                                        ' document order.
                                                                        Case "STAWKA_VAT".ToUpper
                                                                            ' Holds the raw STAWKA text so the FLAGA branch can
                                                                            ' test for NP or ZW. It starts empty in each block.
                                                                            Dim _Stawka_Tekst As String = ""
                                                                            For Each el5 As Object In _el4
                                                                                Dim _el5 As XmlElement = el5
                                                                                Select Case _el5.Name.ToUpper
                                                                                    Case "STAWKA".ToUpper
                                                                                        _Stawka_Tekst = _el5.InnerText.Trim
                                                                                        ' A text rate such as "zw" or "np" fails CDbl, so
                                                                                        ' the rate becomes 0. The raw text is still kept in
                                                                                        ' _Stawka_Tekst for the FLAGA branch.
                                                                                        Try
                                                                                            ' The dot is turned into a comma before CDbl, which
                                                                                            ' parses by the current culture. With a comma as the
                                                                                            ' decimal separator, 23.00 becomes 23,00 and then
                                                                                            ' 23.
                                                                                            _Pozycja_Vat.StawkaVAT = CDbl(_el5.InnerText.Trim.Replace(".", ","))
                                                                                        Catch ex As Exception
                                                                                            _Pozycja_Vat.StawkaVAT = 0
                                                                                        End Try
                                                                                    Case "FLAGA".ToUpper
                                                                                        ' A text rate in STAWKA takes priority over the
                                                                                        ' numeric FLAGA code only when STAWKA comes
                                                                                        ' before FLAGA inside STAWKA_VAT, because
                                                                                        ' _Stawka_Tekst is only set when STAWKA is read. The
                                                                                        ' dot forms "NP." and "ZW." are accepted as well.
                                                                                        If _Stawka_Tekst.ToUpper = "NP" Or _Stawka_Tekst.ToUpper = "NP." Then
                                                                                            _Pozycja_Vat.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Nie_podlega
                                                                                        ElseIf _Stawka_Tekst.ToUpper = "ZW" Or _Stawka_Tekst.ToUpper = "ZW." Then
                                                                                            _Pozycja_Vat.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Zwolniona
                                                                                        Else
                                                                                            ' Numeric flags map 1 to Zwolniona, 2 to
                                                                                            ' opodatkowana, 3 to Zanizona and 4 to Nie_podlega;
                                                                                            ' any other value leaves the flag as it was.
                                                                                            Select Case _el5.InnerText.Trim.ToUpper
                                                                                                Case "4".ToUpper : _Pozycja_Vat.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Nie_podlega
                                                                                                Case "2".ToUpper : _Pozycja_Vat.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.opodatkowana
                                                                                                Case "3".ToUpper : _Pozycja_Vat.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Zanizona
                                                                                                Case "1".ToUpper : _Pozycja_Vat.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Zwolniona
                                                                                            End Select
                                                                                        End If
                                                                                    Case Else : oo()
                                                                                End Select
                                                                            Next
                                                                        ' The net amount is stored from its text with the
                                                                        ' dot replaced by a comma, so its conversion follows
                                                                        ' the same culture rule as the rate above.
                                                                        Case "WARTOSC_NETTO".ToUpper : _Pozycja_Vat.Netto = _el4.InnerText.Trim.Replace(".", ",")
                                                                        ' The VAT is not read but derived as gross minus the
                                                                        ' net already stored, rounded to two places with
                                                                        ' halves away from zero: net 100.00 and gross 123.00
                                                                        ' give 23. It therefore needs WARTOSC_NETTO before
                                                                        ' WARTOSC_BRUTTO. In the other order, the gross is
                                                                        ' reduced by whatever Netto held at that moment.
                                                                        Case "WARTOSC_BRUTTO".ToUpper : _Pozycja_Vat.VAT = Math.Round(CDbl(_el4.InnerText.Trim.Replace(".", ",")) - _Pozycja_Vat.Netto, 2, MidpointRounding.AwayFromZero)
                                                                        Case "WARTOSC_NETTO_WAL".ToUpper : _Pozycja_Vat.Netto_Wal = _el4.InnerText.Trim.Replace(".", ",")
                                                                        ' The currency VAT is derived the same way from
                                                                        ' WARTOSC_NETTO_WAL, under the same order rule.
                                                                        Case "WARTOSC_BRUTTO_WAL".ToUpper : _Pozycja_Vat.VAT_Wal = Math.Round(CDbl(_el4.InnerText.Trim.Replace(".", ",")) - _Pozycja_Vat.Netto_Wal, 2, MidpointRounding.AwayFromZero)
                                                                        ' The sale kind is matched on upper-cased Polish
                                                                        ' words. A text that matches none keeps the services
                                                                        ' default set when the position was created.
                                                                        Case "RODZAJ_SPRZEDAZY".ToUpper
                                                                            Select Case _el4.InnerText.Trim.ToUpper
                                                                                Case "usługi".ToUpper : _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Uslugi
                                                                                Case "towary".ToUpper : _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Towary
                                                                                Case "inne".ToUpper : _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Inne
                                                                                Case "nieruchomości".ToUpper : _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Nieruchomosci
                                                                                Case "paliwo".ToUpper : _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Paliwo
                                                                                Case "srodki_transportu".ToUpper : _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Pojazdy
                                                                                Case "srodki_trwale".ToUpper : _Pozycja_Vat.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Srodki_trwale
                                                                            End Select
                                                                        ' Only TAK, in any case, gives deduction Tak; any
                                                                        ' other text, including an empty one, switches the
                                                                        ' default Tak to Nie.
                                                                        Case "UWZ_W_PROPORCJI".ToUpper : _Pozycja_Vat.Odliczenia = IIf(_el4.InnerText.Trim.ToUpper = "TAK",
                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Tak,
                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Nie)
                                                                        Case Else : oo()
                                                                    End Select
                                                                Next
                                                                ' The position is added after all its children are
                                                                ' read, even when none of them matched.
                                                                _Dokument_VAT.Pozycje_AddNew(_Pozycja_Vat)
                                                            End If
                                                        Next
                                                    ' KODY_JPK and ATRYBUTY are recognised and skipped,
                                                    ' so they do not reach Case Else.
                                                    Case "KODY_JPK".ToUpper
                                                    Case "ATRYBUTY".ToUpper
                                                    Case Else : oo()
                                                End Select
                                            Next
                                            ' The document is added once its children are walked.
                                            ' A document with no NAGLOWEK or POZYCJE is still
                                            ' added and keeps only the defaults set above.
                                            _Dokumenty.AddNew(_Dokument_VAT)
                                        ElseIf el1.Name.ToUpper = "REJESTRY_SPRZEDAZY_VAT".ToUpper Then
                                            For Each el2 As Object In el1
                                                Dim _el2 As XmlElement = el2
                                                Select Case _el2.Name.ToUpper
                                                    Case "REJESTR_SPRZEDAZY_VAT".ToUpper
                                                        Dim _Rejestry As New JK_Struktury.Dokument_VAT_Class
                                                        ' Sales is the default, and a TYP element below can
                                                        ' still turn the entry into a purchase.
                                                        _Rejestry.TypRejestru = JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz
                                                        For Each el3 As Object In _el2
                                                            Dim _el3 As XmlElement = el3
                                                            Select Case _el3.Name.ToUpper
                                                                Case "TYP".ToUpper
                                                                    ' The comparison is exact and case-sensitive after
                                                                    ' trimming. Only Rejestr sprzedazy gives a sale; any
                                                                    ' other text, including a different case or
                                                                    ' spelling, gives a purchase.
                                                                    _Rejestry.TypRejestru =
                                                                       IIf(_el3.InnerText.Trim = "Rejestr sprzedazy",
                                                                      JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz,
                                                                      JK_Struktury.Dokument_VAT_Class._TypRejestru.Zakup _
                                                                       )
                                                                Case "REJESTR".ToUpper : _Rejestry.Rejestr = _el3.InnerText.Trim
                                                                Case "DATA_WYSTAWIENIA".ToUpper : _Rejestry.DataWystawienia = _el3.InnerText.Trim
                                                                Case "DATA_SPRZEDAZY".ToUpper : _Rejestry.DataOperacji = _el3.InnerText.Trim
                                                                Case "TERMIN".ToUpper : _Rejestry.Termin = _el3.InnerText.Trim
                                                                Case "NUMER".ToUpper : _Rejestry.NrDokumentu = _el3.InnerText.Trim
                                                                ' Here a correction is marked by TAK in any case,
                                                                ' unlike the 1 used in the DOKUMENT layout.
                                                                Case "KOREKTA".ToUpper : _Rejestry.Korekta = IIf(_el3.InnerText.Trim.ToUpper = "TAK",
                                                                                                 JK_Struktury._Tak_Nie.Tak,
                                                                                                 JK_Struktury._Tak_Nie.Nie)
                                                                Case "KOREKTA_NUMER".ToUpper : _Rejestry.KorektaDo = _el3.InnerText.Trim
                                                                ' The PODMIOT text is taken as the contractor's
                                                                ' code, and the three name parts come straight from
                                                                ' NAZWA1 to NAZWA3.
                                                                Case "PODMIOT".ToUpper : _Rejestry.Podmiot.Kod = _el3.InnerText.Trim
                                                                Case "NAZWA1".ToUpper : _Rejestry.Podmiot.Nazwa1 = _el3.InnerText.Trim
                                                                Case "NAZWA2".ToUpper : _Rejestry.Podmiot.Nazwa2 = _el3.InnerText.Trim
                                                                Case "NAZWA3".ToUpper : _Rejestry.Podmiot.Nazwa3 = _el3.InnerText.Trim
                                                                Case "NIP_KRAJ".ToUpper : _Rejestry.Podmiot.Nip_Kraj = _el3.InnerText.Trim
                                                                ' NIP is handled as in the DOKUMENT layout,
                                                                ' including the restore of an earlier NIP_KRAJ, but
                                                                ' here no transaction kind is derived from the
                                                                ' country. Only EKSPORT sets RodzajTransakcji;
                                                                ' without it, the value stays at whatever a new
                                                                ' Dokument_VAT_Class starts with.
                                                                Case "NIP".ToUpper
                                                                    Dim _NipKRAJ As String = _Rejestry.Podmiot.Nip_Kraj
                                                                    _Rejestry.Podmiot.NIP_rozbij_na_NIP_i_kraj(_el3.InnerText.Trim.Replace(" ", "").Replace("-", ""))
                                                                    If IsNothing(_Rejestry.Podmiot.Nip_Kraj) = False Then
                                                                        If _Rejestry.Podmiot.Nip_Kraj.Trim = "" Then
                                                                            _Rejestry.Podmiot.Nip_Kraj = If(_NipKRAJ Is Nothing, "", _NipKRAJ)
                                                                        End If
                                                                    End If
                                                                ' The country name comes from the lookup alone.
                                                                ' Unlike the DOKUMENT layout, there is no retry with
                                                                ' Nip_Kraj when the lookup gives an empty string.
                                                                Case "KRAJ".ToUpper : _Rejestry.Podmiot.Adres.Kraj =
                                                                    JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_el3.InnerText.Trim)
                                                                Case "ULICA".ToUpper : _Rejestry.Podmiot.Adres.Ulica = _el3.InnerText.Trim
                                                                Case "NR_DOMU".ToUpper : _Rejestry.Podmiot.Adres.NrDomu = _el3.InnerText.Trim
                                                                Case "NR_LOKALU".ToUpper : _Rejestry.Podmiot.Adres.NrLokalu = _el3.InnerText.Trim
                                                                Case "MIASTO".ToUpper : _Rejestry.Podmiot.Adres.Miasto = _el3.InnerText.Trim
                                                                Case "KOD_POCZTOWY".ToUpper : _Rejestry.Podmiot.Adres.KodPocztowy = _el3.InnerText.Trim
                                                                Case "KATEGORIA".ToUpper : _Rejestry.Kategoria = _el3.InnerText.Trim
                                                                Case "OPIS".ToUpper : _Rejestry.Kategoria_Opis = _el3.InnerText.Trim
                                                                Case "FORMA_PLATNOSCI".ToUpper : _Rejestry.FormaPlatnosci = _el3.InnerText.Trim
                                                                Case "WALUTA".ToUpper : _Rejestry.Waluta = _el3.InnerText.Trim
                                                                ' The mapping matches the DOKUMENT layout:
                                                                ' Wewnątrzunijny gives IE, and Nie or any other text
                                                                ' gives Krajowa.
                                                                Case "EKSPORT".ToUpper
                                                                    Select Case _el3.InnerText.Trim.ToUpper
                                                                        Case "Wewnątrzunijny".ToUpper : _Rejestry.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.IE
                                                                        Case "Nie".ToUpper : _Rejestry.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Krajowa
                                                                        Case Else : oo() : _Rejestry.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Krajowa
                                                                    End Select
                                                                Case "POZYCJE".ToUpper
                                                                    For Each el4 As Object In _el3
                                                                        Dim _el4 As XmlElement = el4
                                                                        If _el4.Name.ToUpper = "POZYCJA".ToUpper Then
                                                                            ' Positions in the register layouts are created
                                                                            ' without the services and deduction defaults that
                                                                            ' DOKUMENT positions get, so unset fields keep the
                                                                            ' values of a new Pozycja.
                                                                            Dim _Pozycje As New JK_Struktury.Dokument_VAT_Class.Pozycja
                                                                            For Each el5 As Object In _el4
                                                                                Dim _el5 As XmlElement = el5
                                                                                Select Case _el5.Name.ToUpper
                                                                                    Case "KATEGORIA_POS".ToUpper : _Pozycje.Kategoria_Opis = _el5.InnerText.Trim
                                                                                    ' Unlike the DOKUMENT layout, this conversion is not
                                                                                    ' wrapped in a Try, so a non-numeric rate raises and
                                                                                    ' reaches the decoding handler. The flag then comes
                                                                                    ' from STATUS_VAT as a word rather than from a
                                                                                    ' numeric code.
                                                                                    Case "STAWKA_VAT".ToUpper : _Pozycje.StawkaVAT = CDbl(_el5.InnerText.Trim.Replace(".", ","))
                                                                                    ' STATUS_VAT holds the flag as a word, compared
                                                                                    ' upper-cased; an unknown word leaves the flag as a
                                                                                    ' new Pozycja has it.
                                                                                    Case "STATUS_VAT".ToUpper
                                                                                        Select Case _el5.InnerText.Trim.ToUpper
                                                                                            Case "Nie_podlega".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Nie_podlega
                                                                                            Case "opodatkowana".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.opodatkowana
                                                                                            Case "Zanizona".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Zanizona
                                                                                            Case "Zwolniona".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Zwolniona
                                                                                        End Select
                                                                                    ' Netto and VAT are the currency amounts and go to
                                                                                    ' Netto_Wal and VAT_Wal, while NETTO_SYS and VAT_SYS
                                                                                    ' fill Netto and VAT. Both VAT values are read as
                                                                                    ' given, not derived as in the DOKUMENT layout.
                                                                                    Case "Netto".ToUpper : _Pozycje.Netto_Wal = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    Case "VAT".ToUpper : _Pozycje.VAT_Wal = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    Case "NETTO_SYS".ToUpper : _Pozycje.Netto = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    Case "VAT_SYS".ToUpper : _Pozycje.VAT = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    ' The word list matches the DOKUMENT layout; an
                                                                                    ' unknown word leaves RodzajZakupu as a new Pozycja
                                                                                    ' has it.
                                                                                    Case "RODZAJ_SPRZEDAZY".ToUpper
                                                                                        Select Case _el5.InnerText.Trim.ToUpper
                                                                                            Case "usługi".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Uslugi
                                                                                            Case "towary".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Towary
                                                                                            Case "inne".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Inne
                                                                                            Case "nieruchomości".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Nieruchomosci
                                                                                            Case "paliwo".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Paliwo
                                                                                            Case "srodki_transportu".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Pojazdy
                                                                                            Case "srodki_trwale".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Srodki_trwale
                                                                                        End Select
                                                                                    Case "UWZ_W_PROPORCJI".ToUpper
                                                                                        _Pozycje.Odliczenia = IIf(_el5.InnerText.Trim.ToUpper = "TAK",
                                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Tak,
                                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Nie)
                                                                                    Case Else : oo()
                                                                                End Select
                                                                            Next
                                                                            ' Each POZYCJA is added to its register entry as
                                                                            ' soon as its children are read.
                                                                            _Rejestry.Pozycje_AddNew(_Pozycje)
                                                                        End If
                                                                    Next
                                                                Case "KODY_JPK".ToUpper
                                                                Case "ATRYBUTY".ToUpper
                                                                Case Else : oo()
                                                            End Select
                                                        Next
                                                        ' The entry joins the shared collection after all
                                                        ' its children are walked. It is dropped again if a
                                                        ' later error, in this file or a following one,
                                                        ' clears the collection.
                                                        _Dokumenty.AddNew(_Rejestry)
                                                    Case Else : oo()
                                                End Select
                                            Next
                                        ElseIf el1.Name.ToUpper = "REJESTRY_ZAKUPU_VAT".ToUpper Then
                                            oo()
                                            For Each el2 As Object In el1
                                                Dim _el2 As XmlElement = el2
                                                Select Case _el2.Name.ToUpper
                                                    Case "REJESTR_ZAKUPU_VAT".ToUpper
                                                        Dim _Rejestry As New JK_Struktury.Dokument_VAT_Class
                                                        ' Purchase is the default here.
                                                        _Rejestry.TypRejestru = JK_Struktury.Dokument_VAT_Class._TypRejestru.Zakup
                                                        For Each el3 As Object In _el2
                                                            Dim _el3 As XmlElement = el3
                                                            Select Case _el3.Name.ToUpper
                                                                Case "TYP".ToUpper
                                                                    ' The test still looks for Rejestr sprzedazy, so a
                                                                    ' purchase entry becomes a sale only when TYP
                                                                    ' carries exactly that text; any other text keeps it
                                                                    ' a purchase.
                                                                    _Rejestry.TypRejestru =
                                                                       IIf(_el3.InnerText.Trim = "Rejestr sprzedazy",
                                                                      JK_Struktury.Dokument_VAT_Class._TypRejestru.Sprzedaz,
                                                                      JK_Struktury.Dokument_VAT_Class._TypRejestru.Zakup _
                                                                       )
                                                                Case "REJESTR".ToUpper : _Rejestry.Rejestr = _el3.InnerText.Trim
                                                                Case "DATA_WYSTAWIENIA".ToUpper : _Rejestry.DataWystawienia = _el3.InnerText.Trim
                                                                ' The purchase date fills DataOperacji, the same
                                                                ' field that DATA_SPRZEDAZY fills for sales.
                                                                Case "DATA_ZAKUPU".ToUpper : _Rejestry.DataOperacji = _el3.InnerText.Trim
                                                                Case "TERMIN".ToUpper : _Rejestry.Termin = _el3.InnerText.Trim
                                                                Case "NUMER".ToUpper : _Rejestry.NrDokumentu = _el3.InnerText.Trim
                                                                Case "KOREKTA".ToUpper : _Rejestry.Korekta = IIf(_el3.InnerText.Trim.ToUpper = "TAK",
                                                                                                 JK_Struktury._Tak_Nie.Tak,
                                                                                                 JK_Struktury._Tak_Nie.Nie)
                                                                Case "KOREKTA_NUMER".ToUpper : _Rejestry.KorektaDo = _el3.InnerText.Trim
                                                                Case "PODMIOT".ToUpper : _Rejestry.Podmiot.Kod = _el3.InnerText.Trim
                                                                Case "NAZWA1".ToUpper : _Rejestry.Podmiot.Nazwa1 = _el3.InnerText.Trim
                                                                Case "NAZWA2".ToUpper : _Rejestry.Podmiot.Nazwa2 = _el3.InnerText.Trim
                                                                Case "NAZWA3".ToUpper : _Rejestry.Podmiot.Nazwa3 = _el3.InnerText.Trim
                                                                Case "NIP_KRAJ".ToUpper : _Rejestry.Podmiot.Nip_Kraj = _el3.InnerText.Trim
                                                                Case "NIP".ToUpper
                                                                    Dim _NipKRAJ As String = _Rejestry.Podmiot.Nip_Kraj
                                                                    _Rejestry.Podmiot.NIP_rozbij_na_NIP_i_kraj(_el3.InnerText.Trim.Replace(" ", "").Replace("-", ""))
                                                                    If IsNothing(_Rejestry.Podmiot.Nip_Kraj) = False Then
                                                                        If _Rejestry.Podmiot.Nip_Kraj.Trim = "" Then
                                                                            _Rejestry.Podmiot.Nip_Kraj = If(_NipKRAJ Is Nothing, "", _NipKRAJ)
                                                                        End If
                                                                    End If
                                                                Case "KRAJ".ToUpper : _Rejestry.Podmiot.Adres.Kraj =
                                                                    JK_Bibliotekax_4.JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(_el3.InnerText.Trim)
                                                                Case "ULICA".ToUpper : _Rejestry.Podmiot.Adres.Ulica = _el3.InnerText.Trim
                                                                Case "NR_DOMU".ToUpper : _Rejestry.Podmiot.Adres.NrDomu = _el3.InnerText.Trim
                                                                Case "NR_LOKALU".ToUpper : _Rejestry.Podmiot.Adres.NrLokalu = _el3.InnerText.Trim
                                                                Case "MIASTO".ToUpper : _Rejestry.Podmiot.Adres.Miasto = _el3.InnerText.Trim
                                                                Case "KOD_POCZTOWY".ToUpper : _Rejestry.Podmiot.Adres.KodPocztowy = _el3.InnerText.Trim
                                                                Case "KATEGORIA".ToUpper : _Rejestry.Kategoria = _el3.InnerText.Trim
                                                                Case "OPIS".ToUpper : _Rejestry.Kategoria_Opis = _el3.InnerText.Trim
                                                                Case "FORMA_PLATNOSCI".ToUpper : _Rejestry.FormaPlatnosci = _el3.InnerText.Trim
                                                                Case "WALUTA".ToUpper : _Rejestry.Waluta = _el3.InnerText.Trim
                                                                Case "EKSPORT".ToUpper
                                                                    Select Case _el3.InnerText.Trim.ToUpper
                                                                        Case "Wewnątrzunijny".ToUpper : _Rejestry.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.IE
                                                                        Case "Nie".ToUpper : _Rejestry.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Krajowa
                                                                        Case Else : oo() : _Rejestry.RodzajTransakcji = JK_Struktury.RodzajTransakcji_Enum.Krajowa
                                                                    End Select
                                                                Case "POZYCJE".ToUpper
                                                                    For Each el4 As Object In _el3
                                                                        Dim _el4 As XmlElement = el4
                                                                        If _el4.Name.ToUpper = "POZYCJA".ToUpper Then
                                                                            Dim _Pozycje As New JK_Struktury.Dokument_VAT_Class.Pozycja
                                                                            For Each el5 As Object In _el4
                                                                                Dim _el5 As XmlElement = el5
                                                                                Select Case _el5.Name.ToUpper
                                                                                    Case "KATEGORIA_POS".ToUpper : _Pozycje.Kategoria_Opis = _el5.InnerText.Trim
                                                                                    Case "STAWKA_VAT".ToUpper : _Pozycje.StawkaVAT = CDbl(_el5.InnerText.Trim.Replace(".", ","))
                                                                                    Case "STATUS_VAT".ToUpper
                                                                                        Select Case _el5.InnerText.Trim.ToUpper
                                                                                            Case "Nie_podlega".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Nie_podlega
                                                                                            Case "opodatkowana".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.opodatkowana
                                                                                            Case "Zanizona".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Zanizona
                                                                                            Case "Zwolniona".ToUpper : _Pozycje.StawkaVAT_Flaga = JK_Struktury.StawkaVAT_Flaga_Enum.Zwolniona
                                                                                        End Select
                                                                                    Case "Netto".ToUpper : _Pozycje.Netto_Wal = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    Case "VAT".ToUpper : _Pozycje.VAT_Wal = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    Case "NETTO_SYS".ToUpper : _Pozycje.Netto = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    Case "VAT_SYS".ToUpper : _Pozycje.VAT = _el5.InnerText.Trim.Replace(".", ",")
                                                                                    ' For purchases the kind is read from RODZAJ_ZAKUPU,
                                                                                    ' using the same word list as for sales.
                                                                                    Case "RODZAJ_ZAKUPU".ToUpper
                                                                                        Select Case _el5.InnerText.Trim.ToUpper
                                                                                            Case "usługi".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Uslugi
                                                                                            Case "towary".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Towary
                                                                                            Case "inne".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Inne
                                                                                            Case "nieruchomości".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Nieruchomosci
                                                                                            Case "paliwo".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Paliwo
                                                                                            Case "srodki_transportu".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Pojazdy
                                                                                            Case "srodki_trwale".ToUpper : _Pozycje.RodzajZakupu = JK_Struktury.Dokument_VAT_Class.Pozycja._RodzajZakupu.Srodki_trwale
                                                                                        End Select
                                                                                    Case "UWZ_W_PROPORCJI".ToUpper
                                                                                        _Pozycje.Odliczenia = IIf(_el5.InnerText.Trim.ToUpper = "TAK",
                                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Tak,
                                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Nie)
                                                                                    ' ODLICZENIA_VAT and UWZ_W_PROPORCJI both write
                                                                                    ' Odliczenia under the same TAK rule, so when a
                                                                                    ' position has both, the one read later wins.
                                                                                    Case "ODLICZENIA_VAT".ToUpper
                                                                                        oo()
                                                                                        _Pozycje.Odliczenia = IIf(_el5.InnerText.Trim.ToUpper = "TAK",
                                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Tak,
                                                                                            JK_Struktury.Dokument_VAT_Class.Pozycja._Odliczenia.Nie)
                                                                                    Case Else : oo()
                                                                                End Select
                                                                            Next
                                                                            _Rejestry.Pozycje_AddNew(_Pozycje)
                                                                        End If
                                                                    Next
                                                                Case "KODY_JPK".ToUpper
                                                                Case "ATRYBUTY".ToUpper
                                                                Case Else : oo()
                                                            End Select
                                                        Next
                                                        ' Each purchase entry joins the same collection as
                                                        ' the sales entries and DOKUMENT objects, in the
                                                        ' order they appear.
                                                        _Dokumenty.AddNew(_Rejestry)
                                                    Case Else : oo()
                                                End Select
                                            Next
                                        Else : oo()
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' The count covers every file read so far in this run since the last failed
                    ' file, because the collection is cleared before the loop and by a failed file,
                    ' not per file. A file with no documents gives 0.
                    _form.Button_Zapisz.Text = "Rozpocznij import, liczba dokumentów: " _
                                      & If(_Dokumenty.Dokumenty_VAT Is Nothing, 0, _Dokumenty.Dokumenty_VAT.Length)

                    ' The button is repainted at once so the new text shows before the next file
                    ' is read. The button is enabled only after a file has been walked without
                    ' error.
                    _form.Button_Zapisz.Refresh()
                    ' The enabled state follows the last file. If A reads fine, B fails and C
                    ' reads fine, the button ends enabled with a count that covers C alone,
                    ' because B's handler emptied the collection. If the last file fails, the
                    ' button ends disabled even when earlier files were read.
                    _form.Button_Zapisz.Enabled = True
                    JK_Progres_Ukryj(JK_Progres)

                Catch ex As Exception
                    ' The progress window is hidden before the message is shown, so the two do not
                    ' appear together.
                    JK_Progres_Ukryj(JK_Progres)
                    ' This handler catches errors while the parsed tree is walked, such as a
                    ' failed cast or a rate that CDbl cannot convert, and shows the exception text
                    ' under a decoding title.
                    JK_Bibliotekax_4.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Czerwony,
                                             JK_Funkcje_Graficzne._Ikona.Error,
                                             "Błąd dekodowania danych pliku XML",
                                             ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona.OK,
                                             "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1,
                                             DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
                    ' The button goes back to its starting text and is disabled, so a run that
                    ' ends on a failed file cannot start the import.
                    _form.Button_Zapisz.Text = "Rozpocznij import"
                    _form.Button_Zapisz.Enabled = False
                    ' Clearing the collection drops the documents of this file and of the files
                    ' read before it; the files after it are still read.
                    _Dokumenty = New JK_Struktury.Dokumenty_VAT_Class
                End Try
            Catch ex As Exception
                ' This outer handler catches failures to open or read the file, and XML that
                ' LoadXml rejects, before any document of this file has been added.
                JK_Progres_Ukryj(JK_Progres)
                ' This message puts its own title in front of the exception text, unlike the
                ' decoding message.
                JK_Bibliotekax_4.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Czerwony,
                                             JK_Funkcje_Graficzne._Ikona.Error,
                                             "Błąd struktury XML",
                                             "Błąd struktury XML " & ex.Message,
                                             "", JK_Funkcje_Graficzne._Button_Ikona.OK,
                                             "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1,
                                             DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
                ' The button is reset as in the decoding handler, so the last file decides whether
                ' the import can start.
                _form.Button_Zapisz.Text = "Rozpocznij import"
                _form.Button_Zapisz.Enabled = False
                ' Same as the decoding handler: the collection is cleared.
                _Dokumenty = New JK_Struktury.Dokumenty_VAT_Class
            End Try

        Next
        ' The grid helper is called once after every file has been processed, even when no file
        ' was chosen, so JKDGV has to be set by then.
        JKDGV.Usun_Filtry_DGV()
        ' Dokumenty_VAT is Nothing when nothing was added since the start or the last failed file.
        ' Then an empty grid is shown.
        If IsNothing(_Dokumenty.Dokumenty_VAT) = False Then
            JKDGV.Odswiez_DGV(True, _Dokumenty.Dokumenty_VAT, False)
        Else
            JKDGV.Odswiez_DGV(True, Nothing, False)
        End If
    End Sub

End Module
