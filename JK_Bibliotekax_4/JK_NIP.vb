''' <summary>The EU countries by their ISO code and Polish name.</summary>
Public Module JK_NIP

    Private ReadOnly Kraje_UE As String(,) = {
        {"AT", "Austria"}, {"BE", "Belgia"}, {"BG", "Bułgaria"}, {"HR", "Chorwacja"}, {"CY", "Cypr"}, {"CZ", "Czechy"},
        {"DK", "Dania"}, {"EE", "Estonia"}, {"FI", "Finlandia"}, {"FR", "Francja"}, {"GR", "Grecja"}, {"ES", "Hiszpania"},
        {"NL", "Holandia"}, {"IE", "Irlandia"}, {"LT", "Litwa"}, {"LU", "Luksemburg"}, {"LV", "Łotwa"}, {"MT", "Malta"},
        {"DE", "Niemcy"}, {"PL", "Polska"}, {"PT", "Portugalia"}, {"RO", "Rumunia"}, {"SK", "Słowacja"}, {"SI", "Słowenia"},
        {"SE", "Szwecja"}, {"HU", "Węgry"}, {"IT", "Włochy"}}

    ''' <summary>Column 0 (the code) or 1 (the name) of the country given by its code or name, else "".</summary>
    Private Function Kraj_UE(_Kraj As String, _Kolumna As Integer) As String
        For i = 0 To Kraje_UE.GetLength(0) - 1
            If String.Equals(Kraje_UE(i, 0), (_Kraj & "").Trim, StringComparison.CurrentCultureIgnoreCase) OrElse
               String.Equals(Kraje_UE(i, 1), (_Kraj & "").Trim, StringComparison.CurrentCultureIgnoreCase) Then Return Kraje_UE(i, _Kolumna)
        Next
        Return ""
    End Function

    Public Function JK_Oddaj_Kraj_UE_ISO(_Kraj As String) As String
        Return Kraj_UE(_Kraj, 0)
    End Function

    Public Function JK_Oddaj_Kraj_UE_Nazwa(_Kraj As String) As String
        Return Kraj_UE(_Kraj, 1)
    End Function

End Module
