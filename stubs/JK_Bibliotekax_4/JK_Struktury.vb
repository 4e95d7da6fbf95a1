' Stands in for the maker's library JK_Bibliotekax_4, which can't be had: the VAT document
' structures that the import fills, with only the members that the program calls. A property
' whose enum type bears its name after an underscore is written out in full: an auto-property's
' hidden field would take the enum's name.
Namespace JK_Struktury

    Public Enum _Tak_Nie
        Tak
        Nie
    End Enum

    Public Enum RodzajTransakcji_Enum
        Krajowa
        IE
        WN
    End Enum

    Public Enum StawkaVAT_Flaga_Enum
        Nie_podlega
        opodatkowana
        Zanizona
        Zwolniona
    End Enum

    ''' <summary>The documents read so far; Dokumenty_VAT stays Nothing while none is added.</summary>
    Public Class Dokumenty_VAT_Class
        Public Property Dokumenty_VAT As Dokument_VAT_Class()

        Public Sub AddNew(ByVal Dokument As Dokument_VAT_Class)
            Dokumenty_VAT = Dopisz(Dokumenty_VAT, Dokument)
        End Sub

        Friend Shared Function Dopisz(Of T)(ByVal Tablica As T(), ByVal Element As T) As T()
            If Tablica Is Nothing Then Return {Element}
            ReDim Preserve Tablica(Tablica.Length)
            Tablica(Tablica.Length - 1) = Element
            Return Tablica
        End Function
    End Class

    Public Class Dokument_VAT_Class
        Public Enum _TypRejestru
            Sprzedaz
            Zakup
        End Enum

        Private Typ As _TypRejestru
        Public Property TypRejestru As _TypRejestru
            Get
                Return Typ
            End Get
            Set(ByVal value As _TypRejestru)
                Typ = value
            End Set
        End Property
        Public Property Rejestr As String
        Public Property NrDokumentu As String
        Public Property DataWystawienia As String
        Public Property DataOperacji As String
        Public Property Termin As String
        Public Property Numer_KSeF As String
        Public Property Data_Repozytorium As String
        Public Property Korekta As _Tak_Nie = _Tak_Nie.Nie
        Public Property KorektaDo As String
        Public Property Podmiot As New Podmiot_Class
        Public Property Kategoria As String
        Public Property Kategoria_Opis As String
        Public Property FormaPlatnosci As String
        Public Property Waluta As String
        Public Property RodzajTransakcji As RodzajTransakcji_Enum
        ''' <summary>The positions; Nothing while none is added.</summary>
        Public Property Pozycje As Pozycja()

        Public Sub Pozycje_AddNew(ByVal Pozycja As Pozycja)
            Pozycje = Dokumenty_VAT_Class.Dopisz(Pozycje, Pozycja)
        End Sub

        Public Class Pozycja
            Public Enum _RodzajZakupu
                Uslugi
                Towary
                Inne
                Nieruchomosci
                Paliwo
                Pojazdy
                Srodki_trwale
            End Enum

            Public Enum _Odliczenia
                Tak
                Nie
            End Enum

            Public Property Kategoria As String
            Public Property Kategoria_Opis As String
            Public Property StawkaVAT As Double
            Public Property StawkaVAT_Flaga As StawkaVAT_Flaga_Enum
            Public Property Netto As Double
            Public Property VAT As Double
            Public Property Netto_Wal As Double
            Public Property VAT_Wal As Double
            Private Rodzaj As _RodzajZakupu
            Public Property RodzajZakupu As _RodzajZakupu
                Get
                    Return Rodzaj
                End Get
                Set(ByVal value As _RodzajZakupu)
                    Rodzaj = value
                End Set
            End Property
            Private Odlicz As _Odliczenia
            Public Property Odliczenia As _Odliczenia
                Get
                    Return Odlicz
                End Get
                Set(ByVal value As _Odliczenia)
                    Odlicz = value
                End Set
            End Property

            Public Overrides Function ToString() As String
                Return StawkaVAT & "%: " & Netto.ToString("N2") & " + " & VAT.ToString("N2")
            End Function
        End Class
    End Class

    ''' <summary>The contractor of a document.</summary>
    Public Class Podmiot_Class
        ''' <summary>How many characters each of Nazwa1 and Nazwa2 holds.</summary>
        Private Const Dlugosc_Nazwy As Integer = 50

        Public Property Kod As String
        Public Property Nazwa1 As String
        Public Property Nazwa2 As String
        Public Property Nazwa3 As String
        Public Property NIP As String
        Public Property Nip_Kraj As String
        Public Property Adres As New Adres_Class

        ''' <summary>Spreads one long name over Nazwa1, Nazwa2 and Nazwa3; Nazwa3 takes the rest.</summary>
        Public Sub Nazwa_rozbij_na_123(ByVal Nazwa As String)
            Nazwa1 = Mid(Nazwa, 1, Dlugosc_Nazwy).Trim
            Nazwa2 = Mid(Nazwa, Dlugosc_Nazwy + 1, Dlugosc_Nazwy).Trim
            Nazwa3 = Mid(Nazwa, 2 * Dlugosc_Nazwy + 1).Trim
        End Sub

        ''' <summary>Puts a leading two-letter country prefix into Nip_Kraj ("" where there is none)
        ''' and the rest into NIP.</summary>
        Public Sub NIP_rozbij_na_NIP_i_kraj(ByVal Tekst As String)
            If Tekst.Length >= 2 AndAlso Char.IsLetter(Tekst(0)) AndAlso Char.IsLetter(Tekst(1)) Then
                Nip_Kraj = Tekst.Substring(0, 2).ToUpper
                NIP = Tekst.Substring(2)
            Else
                Nip_Kraj = ""
                NIP = Tekst
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Trim(Nazwa1 & " " & Nazwa2 & " " & Nazwa3) & " " & Nip_Kraj & NIP
        End Function
    End Class

    Public Class Adres_Class
        Public Property Kraj As String
        Public Property Ulica As String
        Public Property NrDomu As String
        Public Property NrLokalu As String
        Public Property Miasto As String
        Public Property KodPocztowy As String
    End Class

End Namespace
