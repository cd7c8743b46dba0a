''' <summary>The library's common functions: settings, messages, the status window and the progress window.</summary>
Public Module Module_JK_Funkcje

    ''' <summary>The settings that the program registers; the options window lists them.</summary>
    Public MyApp_Par_Dodatkowe As New JK_Struktury.MyApp_Par_Dodatkowe_Class

    ''' <summary>An empty statement, a place to stop in the debugger.</summary>
    Public Sub oo()
    End Sub

    ''' <summary>The text ending in the character: it is added when the text doesn't end in it.</summary>
    Public Function JK_LastChar(_Tekst As String, _Znak As String) As String
        Return If(_Tekst.EndsWith(_Znak), _Tekst, _Tekst & _Znak)
    End Function

    ''' <summary>Encodes a text with a key (the library's own when it is empty): each character is shifted
    ''' by a character of the key and written as four hex digits. Only encoding is here.</summary>
    Public Function JK_Kr(_Tekst As String, _Koduj As Boolean, _Klucz As String) As String
        If _Klucz = "" Then _Klucz = "JK_Bibliotekax_4"
        Dim Wynik As New Text.StringBuilder
        For i = 0 To _Tekst.Length - 1
            Wynik.Append(((AscW(_Tekst(i)) + AscW(_Klucz(i Mod _Klucz.Length))) And &HFFFF).ToString("X4"))
        Next
        Return Wynik.ToString
    End Function

    ''' <summary>Shows a message; '|' in the text breaks the line. Each of the three buttons is shown when it
    ''' has a text or an icon; the first gives _Wynik. The durations and width of -1 mean none.</summary>
    Public Function JK_Komunikat(_Tlo As JK_Funkcje_Graficzne._Tlo, _Ikona As JK_Funkcje_Graficzne._Ikona, _Tytul As String, _Tresc As String,
                                 _Przycisk1 As String, _Przycisk1_Ikona As JK_Funkcje_Graficzne._Button_Ikona,
                                 _Przycisk2 As String, _Przycisk2_Ikona As JK_Funkcje_Graficzne._Button_Ikona,
                                 _Modalny As Boolean, _Czas_Wyswietlania As Integer, _Wynik As DialogResult, _Szerokosc As Integer,
                                 _Przycisk3 As String, _Przycisk3_Ikona As JK_Funkcje_Graficzne._Button_Ikona, _Wlasciciel As Form) As DialogResult
        Dim Okno As New Form With {.Text = _Tytul, .BackColor = Kolor_Tla(_Tlo), .StartPosition = FormStartPosition.CenterScreen,
                                   .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False,
                                   .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink, .TopMost = True}
        Dim Uklad As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
        Uklad.Controls.Add(New Label With {.Name = "Label_Tresc", .Text = _Tresc.Replace("|", vbNewLine), .AutoSize = True, .MaximumSize = New Size(500, 0)})
        Dim Przyciski = {(_Przycisk1, _Przycisk1_Ikona, _Wynik), (_Przycisk2, _Przycisk2_Ikona, DialogResult.No), (_Przycisk3, _Przycisk3_Ikona, DialogResult.Cancel)}
        For Each p In Przyciski
            If p.Item1 <> "" OrElse p.Item2 <> JK_Funkcje_Graficzne._Button_Ikona.Brak Then
                Uklad.Controls.Add(New Button With {.Text = If(p.Item1 <> "", p.Item1, "OK"), .DialogResult = p.Item3, .Anchor = AnchorStyles.Right})
            End If
        Next
        Okno.Controls.Add(Uklad)
        If Not _Modalny Then
            Okno.Show(_Wlasciciel)
            Return DialogResult.None
        End If
        Using Okno
            Return Okno.ShowDialog(_Wlasciciel)
        End Using
    End Function

    Private Okno_Statusu As Form_Status

    ''' <summary>The status window, opened when it isn't.</summary>
    Private Function Status() As Form_Status
        If Okno_Statusu Is Nothing OrElse Okno_Statusu.IsDisposed Then
            Okno_Statusu = New Form_Status
            Okno_Statusu.Show()
        End If
        Return Okno_Statusu
    End Function

    ''' <summary>True starts a run: a cleared status window and the wait cursor; False ends it.</summary>
    Public Sub JK_Powiedz(_Start As Boolean)
        If _Start Then
            Status().Opis.Clear()
            Status().Drzewo.Nodes.Clear()
        End If
        Application.UseWaitCursor = _Start
        Cursor.Current = If(_Start, Cursors.WaitCursor, Cursors.Default)
    End Sub

    ''' <summary>Adds a line to the status window. A leading '#' and a letter give its colour:
    ''' C red, P orange, S grey, Z green. The other arguments are the line's bold, font and
    ''' spacing, which the callers leave at their defaults.</summary>
    Public Sub Form_Status_Dodaj_Opis(_Opis As String, _Pogrubiony As Boolean, _Czcionka As String, _Kursywa As Boolean, _Pusta_Linia As Boolean)
        Dim Kolor = Color.Black
        If _Opis.StartsWith("#") AndAlso _Opis.Length > 1 Then
            Select Case _Opis(1)
                Case "C"c : Kolor = Color.Red
                Case "P"c : Kolor = Color.DarkOrange
                Case "S"c : Kolor = Color.Gray
                Case "Z"c : Kolor = Color.Green
            End Select
            _Opis = _Opis.Substring(2)
        End If
        With Status().Opis
            .SelectionStart = .TextLength
            .SelectionColor = Kolor
            .AppendText(_Opis & vbNewLine)
            .Refresh()
        End With
    End Sub

    Public Sub Form_Status_Dodaj_Opis_Debug(_Opis As String, _Pogrubiony As Boolean, _Czcionka As String, _Kursywa As Boolean)
        Form_Status_Dodaj_Opis("#S" & _Opis, _Pogrubiony, _Czcionka, _Kursywa, False)
    End Sub

    ''' <summary>Adds a node to the status window's tree, red for an error, green for OK.</summary>
    Public Sub Form_StatusTree_Opis_AddNew(_Status As JK_TreeView._TN_Status, _Opis As String, _Poziom As JK_TreeView._TN_Poziom, _Indeks As Integer,
                                           _Obraz As JK_Funkcje_Graficzne._TN_Image, _Rozwin As Boolean, _Tlo As JK_Funkcje_Graficzne._Tlo, _Poziom_Nadrzedny As JK_TreeView._TN_Poziom)
        Status().Drzewo.Nodes.Add(New TreeNode(_Opis.Trim) With {.ForeColor = If(_Status = JK_TreeView._TN_Status.Błąd, Color.Red, Color.Green),
                                                                 .BackColor = Kolor_Tla(_Tlo), .ImageKey = _Obraz.ToString})
    End Sub

    ''' <summary>Reports a caught error in the status window: the prefix and the error's message.</summary>
    Public Sub _Bledy_Obsluga_Komunikatow_Catch(_Prefiks As String, _Blad As Exception, _Tlo As JK_Funkcje_Graficzne._Tlo, _Ikona As JK_Funkcje_Graficzne._Ikona)
        Form_Status_Dodaj_Opis(_Prefiks & _Blad.Message, False, "", False, False)
    End Sub

    Public Sub JK_Progres_Pokaz_Center_Form(_Forma As Form, _Progres As JK_Progress)
        _Progres.Location = New Point(_Forma.Left + (_Forma.Width - _Progres.Width) \ 2, _Forma.Top + (_Forma.Height - _Progres.Height) \ 2)
        _Progres.Show()
        _Progres.Refresh()
    End Sub

    Public Sub JK_Progres_Ukryj(_Progres As JK_Progress)
        _Progres.Hide()
    End Sub

End Module

Public Class JK_Reduktor_Pamieci
    ''' <summary>Releases the memory that is no longer used.</summary>
    Public Shared Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
End Class
