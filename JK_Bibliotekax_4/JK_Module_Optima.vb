Imports System.Configuration
Imports Npgsql

''' <summary>The connection to Optima: its database server, the login to a company and its customers.</summary>
Public Module JK_Module_Optima

    Public JK_OPT_Login As CDNBase.Login
    Public JK_OPT_Sesja As CDNBase.AdoSession

    ''' <summary>The configuration database of App.config (connection "Optima").</summary>
    Private Function Polaczenie_Konfiguracji() As String
        Return ConfigurationManager.ConnectionStrings("Optima").ConnectionString
    End Function

    ''' <summary>Opens the database server's connection; the form's Tag tells whether it worked.</summary>
    Public Sub Ustal_Connection(_Forma As Form, _Konfiguracja As Boolean, _Moduly As String, _Komunikat As Boolean)
        Try
            _Polaczenie = Polaczenie_Konfiguracji()
            Using con As New NpgsqlConnection(_Polaczenie)
                con.Open()
            End Using
            _Forma.Tag = True
        Catch ex As Exception
            _Forma.Tag = False
            JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Błąd, JK_Funkcje_Graficzne._Ikona.Error_20, "Błąd!", "|Brak połączenia z serwerem bazy danych!||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona.OK_16, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
        End Try
    End Sub

    ''' <summary>Lists the companies of the configuration database in the form's ComboBox_Bazy_Wielofirmowosc.</summary>
    Public Sub JK_OPT_Wielofirmowosc(_Forma As Form, _Tylko_Aktywne As Boolean)
        Dim Lista As ComboBox = _Forma.Controls.Find("ComboBox_Bazy_Wielofirmowosc", True)(0)
        Lista.Items.Clear()
        For Each Wiersz As DataRow In Tabela_Select("Baz_Nazwa", "cdn.bazy", "", "Baz_Nazwa", False, 0).Rows
            Lista.Items.Add(Wiersz(0))
        Next
        If Lista.Items.Count > 0 Then Lista.SelectedIndex = 0
    End Sub

    ''' <summary>Logs in to the company chosen in the list and points Tabela_Select at its database.</summary>
    Public Function JK_CDN_Logowanie_OPT(_Moduly As String, _Lista_Firm As ComboBox, _Aplikacja As CDNBase.Application, ByRef _Login As CDNBase.Login,
                                         _Pytaj_O_Haslo As Boolean, _Operator As Object, _Komunikat As Boolean) As Boolean
        Try
            _Login = _Aplikacja.Login(_Lista_Firm.Text)
            Dim Baza = Wynik_SQL(Polaczenie_Konfiguracji(), "select baz_nazwabazy from cdn.bazy where baz_nazwa = @p0", _Lista_Firm.Text).Rows(0)(0)
            _Polaczenie = New NpgsqlConnectionStringBuilder(Polaczenie_Konfiguracji()) With {.Database = Baza}.ConnectionString
            Return True
        Catch ex As Exception
            JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Błąd, JK_Funkcje_Graficzne._Ikona.Error_20, "Błąd logowania!", "|Nie można zalogować się do firmy: " & _Lista_Firm.Text & "||" & ex.Message, "", JK_Funkcje_Graficzne._Button_Ikona.OK_16, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, True, -1, DialogResult.OK, -1, "", JK_Funkcje_Graficzne._Button_Ikona.Brak, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>Creates the payer as a customer in a session of its own and saves it at once, so that it
    ''' stays even when the document is not saved; returns it read through the given session.</summary>
    Public Function JK_OPT_Dodaj_KNT(_Login As CDNBase.Login, _Sesja As CDNBase.AdoSession, _Platnik As JK_Struktury.Platnik_Class, _Pokaz_Okno As Boolean, _Komunikat As Boolean) As CDNHeal.Kontrahent
        Dim Sesja_KNT = _Login.CreateSession()
        Dim Kontrahent As CDNHeal.Kontrahent = Sesja_KNT.CreateObject("CDN.Kontrahenci").AddNew()
        Kontrahent.Akronim = If(_Platnik.Kod <> "", _Platnik.Kod, _Platnik.Nip_Pelny)
        Kontrahent.Nazwa1 = _Platnik.Nazwa1
        Kontrahent.Nazwa2 = _Platnik.Nazwa2
        Kontrahent.Nazwa3 = _Platnik.Nazwa3
        Kontrahent.NipKraj = _Platnik.Nip_Kraj.Trim.ToUpper
        Kontrahent.Nip = _Platnik.Nip
        Kontrahent.Ulica = If(_Platnik.Adres.Ulica <> "", _Platnik.Adres.Ulica, _Platnik.Adres.AdresDodatkowy)
        Kontrahent.KodPocztowy = _Platnik.Adres.KodPocztowy
        Kontrahent.Miasto = _Platnik.Adres.Miasto
        Kontrahent.Kraj = _Platnik.Adres.Kraj
        Sesja_KNT.Save()
        If _Komunikat Then Form_Status_Dodaj_Opis("#ZDodano kontrahenta: " & Kontrahent.Akronim, False, "", False, False)
        Return _Sesja.CreateObject("CDN.Kontrahenci").Item("Knt_KntID = " & Kontrahent.ID)
    End Function

    ''' <summary>The EU country of a document: from the letters that prefix its NIP, else from its address.</summary>
    Public Function JK_OSS_oddaj_Kraj_ISO(_NipE As String, _Kraj As String) As String
        Dim Kraj = JK_Oddaj_Kraj_UE_ISO(New String((_NipE & "").TakeWhile(AddressOf Char.IsLetter).ToArray()))
        Return If(Kraj <> "", Kraj, JK_Oddaj_Kraj_UE_ISO(_Kraj))
    End Function

End Module
