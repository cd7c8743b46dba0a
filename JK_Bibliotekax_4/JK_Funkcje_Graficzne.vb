''' <summary>The colours, icons and hover effects of the library's windows.</summary>
Public Module JK_Funkcje_Graficzne

    Public Enum _Tlo
        Informacja
        Błąd
    End Enum

    Public Enum _Ikona
        Error_20
    End Enum

    Public Enum _Button_Ikona
        Brak
        OK_16
    End Enum

    Public Enum _TN_Image
        _Stop_20
        _Zapisz_20
    End Enum

    ''' <summary>The background of a message of this kind.</summary>
    Friend Function Kolor_Tla(_Rodzaj As _Tlo) As Color
        Return If(_Rodzaj = _Tlo.Błąd, Color.MistyRose, Color.AliceBlue)
    End Function

    ''' <summary>Makes every button of the form show a thicker border while the mouse is over it.</summary>
    Public Sub JK_Dodaj_Handler_MouseEnter_Leave(_Kontrolka As Control)
        For Each Kontrolka As Control In _Kontrolka.Controls
            If TypeOf Kontrolka Is Button Then
                AddHandler Kontrolka.MouseEnter, Sub(s, e) CType(s, Button).FlatAppearance.BorderSize = 2
                AddHandler Kontrolka.MouseLeave, Sub(s, e) CType(s, Button).FlatAppearance.BorderSize = 1
            End If
            JK_Dodaj_Handler_MouseEnter_Leave(Kontrolka)
        Next
    End Sub

End Module
