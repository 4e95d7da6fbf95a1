' Stands in for the maker's library JK_Bibliotekax_4, which can't be had: a modal message. This
' stand-in shows the title, the text, the icon and one OK button in a plain message box; the
' background, the other buttons, the time-out and the sizes are taken and not shown.
Public Module JK_Funkcje_Graficzne
    Public Enum _Tlo
        Czerwony
    End Enum

    Public Enum _Ikona
        [Error]
    End Enum

    Public Enum _Button_Ikona
        Brak
        OK
    End Enum

    ''' <summary>Shows the message Tresc under the title Tytul until its button is pressed, and
    ''' returns that button's result.</summary>
    Public Function JK_Komunikat(ByVal Tlo As _Tlo, ByVal Ikona As _Ikona, ByVal Tytul As String, ByVal Tresc As String,
                                 ByVal Przycisk1_Tekst As String, ByVal Przycisk1_Ikona As _Button_Ikona,
                                 ByVal Przycisk2_Tekst As String, ByVal Przycisk2_Ikona As _Button_Ikona,
                                 ByVal Modalny As Boolean, ByVal Czas_Sekundy As Integer, ByVal Wynik_Domyslny As DialogResult,
                                 ByVal Szerokosc As Integer, ByVal Przycisk3_Tekst As String, ByVal Przycisk3_Ikona As _Button_Ikona,
                                 ByVal Wlasciciel As Form) As DialogResult
        Return MessageBox.Show(Wlasciciel, Tresc, Tytul, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Function

    ''' <summary>The marker the parser calls at a tag it does not map; it changes no state.</summary>
    Public Sub oo()
    End Sub
End Module
