' Stands in for the maker's library JK_Bibliotekax_4, which can't be had: the names of the EU
' member states by their country codes.
Public Module JK_NIP
    Private ReadOnly Kraje_UE As New Dictionary(Of String, String) From {
        {"AT", "Austria"}, {"BE", "Belgia"}, {"BG", "Bułgaria"}, {"HR", "Chorwacja"}, {"CY", "Cypr"},
        {"CZ", "Czechy"}, {"DK", "Dania"}, {"EE", "Estonia"}, {"FI", "Finlandia"}, {"FR", "Francja"},
        {"EL", "Grecja"}, {"GR", "Grecja"}, {"ES", "Hiszpania"}, {"NL", "Holandia"}, {"IE", "Irlandia"},
        {"LT", "Litwa"}, {"LU", "Luksemburg"}, {"LV", "Łotwa"}, {"MT", "Malta"}, {"DE", "Niemcy"},
        {"PL", "Polska"}, {"PT", "Portugalia"}, {"RO", "Rumunia"}, {"SK", "Słowacja"}, {"SI", "Słowenia"},
        {"SE", "Szwecja"}, {"HU", "Węgry"}, {"IT", "Włochy"}}

    ''' <summary>The Polish name of the EU member state with this code, in any case; "" for any other
    ''' code.</summary>
    Public Function JK_Oddaj_Kraj_UE_Nazwa(ByVal Kod As String) As String
        Dim Nazwa As String = Nothing
        If Kod Is Nothing OrElse Not Kraje_UE.TryGetValue(Kod.Trim.ToUpper, Nazwa) Then Return ""
        Return Nazwa
    End Function
End Module
