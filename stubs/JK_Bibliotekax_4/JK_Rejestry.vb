' Stands in for the maker's library JK_Bibliotekax_4, which can't be had: the program's settings,
' kept under Software\<product name> in the registry (Mono keeps the registry in files under
' ~/.mono/registry). In every call, Wspolne = True means the key shared by all users of the
' machine (LocalMachine), and False the key of the current user (CurrentUser).
Imports Microsoft.Win32

Public Module JK_Rejestry
    Private Function Klucz(ByVal Wspolne As Boolean) As RegistryKey
        Dim Galaz As RegistryKey = If(Wspolne, Registry.LocalMachine, Registry.CurrentUser)
        Return Galaz.CreateSubKey("Software\" & Application.ProductName)
    End Function

    ''' <summary>The setting's value, or Nothing where it is missing.</summary>
    Public Function Rejestr_Odczytaj(ByVal Nazwa As String, ByVal Wspolne As Boolean) As Object
        Using K As RegistryKey = Klucz(Wspolne)
            Return K.GetValue(Nazwa)
        End Using
    End Function

    Public Sub Rejestr_Zapisz(ByVal Nazwa As String, ByVal Wartosc As Object, ByVal Wspolne As Boolean)
        Using K As RegistryKey = Klucz(Wspolne)
            K.SetValue(Nazwa, Wartosc)
        End Using
    End Sub

    ''' <summary>The user's setting; where it is missing, the default is written first.</summary>
    Public Function Rejestr_Odczytaj_DopiszJakNieMa(ByVal Nazwa As String, ByVal Domyslna As Object) As Object
        If Rejestr_Odczytaj(Nazwa, False) Is Nothing Then Rejestr_Zapisz(Nazwa, Domyslna, False)
        Return Rejestr_Odczytaj(Nazwa, False)
    End Function
End Module
