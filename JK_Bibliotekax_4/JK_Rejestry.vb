Imports Microsoft.Win32

''' <summary>The settings store: the current user's registry, one key a program.</summary>
Public Module JK_Rejestry

    ''' <summary>The key of this program, or with _Wspolny the key that the library's programs share.</summary>
    Private Function Klucz(_Wspolny As Boolean) As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\JK_Bibliotekax_4" & If(_Wspolny, "", "\" & Application.ProductName))
    End Function

    Public Sub Rejestr_Zapisz(_Nazwa As String, _Wartosc As String, _Wspolny As Boolean)
        Using k = Klucz(_Wspolny)
            k.SetValue(_Nazwa, _Wartosc)
        End Using
    End Sub

    ''' <summary>The stored value, else the default of the setting registered under that name, else "".</summary>
    Public Function Rejestr_Odczytaj(_Nazwa As String, _Wspolny As Boolean) As Object
        Using k = Klucz(_Wspolny)
            Dim Domyslny = MyApp_Par_Dodatkowe.Parametry.Find(Function(p) p.Nazwa = _Nazwa)
            Return k.GetValue(_Nazwa, If(Domyslny Is Nothing, "", Domyslny.Wartosc_Domyslna))
        End Using
    End Function

End Module
