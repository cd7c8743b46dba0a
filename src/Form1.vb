' Imports invoices from a JPK_FA XML file into Optima as trade documents. Reading the file
' (Wczytaj_Plik_JPK_FA_do_Dokumenty_HA_Class) fills the form-level _Dokumenty_HA collection with
' invoice headers and their rows, and only then enables the import button. Importing (Zapisz_PLIK,
' then Dodaj_Dokumenty_HA) logs into Optima and, for each invoice not already there, builds a
' document with its numbering, contractor, currency and products, and saves it in its own session.
' The settings registered in the constructor are read back by name at load, read and import time.
' When a product cannot be matched the user is asked for its code, and the file's name is stored
' as a product attribute so later imports match it at the first step.
Imports JK_Bibliotekax_4
Imports JK_Bibliotekax_4.JK_Module_Optima
Imports JK_Bibliotekax_4.JK_Rejestry
Imports JK_Bibliotekax_4.JK_NIP
Imports JK_Bibliotekax_4.JK_Funkcje_Graficzne
Imports JK_Bibliotekax_4.JK_Struktury
Imports JK_Bibliotekax_4.Module_JK_Tabele
Imports JK_Bibliotekax_4.Module_JK_Funkcje


Public Class Form1
    Inherits JK_Bibliotekax_4.Form_Pusta
    Public GenerujDokumenty_BLAD As Boolean = False
    ''' <summary>
    ''' Progress window shown while a file is being read; the reader hides it on each of its exits
    ''' (wrong file type, XML error, normal end).
    ''' </summary>
    Public JK_Progres As New JK_Bibliotekax_4.JK_Progress
    Dim Podmioty



    ''' <summary>
    ''' True during construction and until Form1_Load has run to its end.
    ''' </summary>
    Public _load As Boolean = True

    Dim sesja_KNT As CDNBase.AdoSession
    ''' <summary>
    ''' Replaced by a fresh collection each time a file is opened, so an import always works on the
    ''' invoices of the most recently read file only.
    ''' </summary>
    Private _Dokumenty_HA As JK_Struktury.Dokumenty_HA_Class = New JK_Struktury.Dokumenty_HA_Class
    ''' <summary>
    ''' These import settings are filled from the stored parameters in Zapisz_PLIK and again at the
    ''' start of Dodaj_Dokumenty_HA; a value of 1 in _RO_do_bufora puts documents into the buffer, 0
    ''' saves them outside it.
    ''' </summary>
    Private _RO_do_bufora As Integer
    Private _Z_oryginalnym_Numerem As Boolean
    Private _dokumentHA_Rodzaj As String
    Private _dokumentHA_TypDokumentu As String
    Private _dokumentHA_Symbol_dokumentu As String
    Private _RozliczamPodatekWOSS As Boolean
    Private wersja_XML As String = ""
    ''' <summary>
    ''' Set once in Form1_Load: True takes the document and operation dates from P_6, False takes
    ''' them from P_1; the issue date is always P_1.
    ''' </summary>
    Dim Data_Wystawienie_z_Pola_P6 As Boolean = True

    Public Sub New()
        ' Wywołanie wymagane przez projektanta.
        InitializeComponent()

        ' Each AddNew registers a parameter with its name, default value, group and, for drop-down
        ' entries, the allowed values. The code later reads them with Rejestr_Odczytaj using the
        ' very same name strings, so renaming an entry here means renaming every read of it.
        MyApp_Par_Dodatkowe.AddNew("Kodowanie znaków", "UTF-8", "Usatwienia pliku XML", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ListaRozwijana, {"Windows-1250", "UTF-8"})

        MyApp_Par_Dodatkowe.AddNew("Data Wystawienia pobierana z pola <P1/P6>", "P6", "Usatwienia pliku XML", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ListaRozwijana, {"P1", "P6"})

        MyApp_Par_Dodatkowe.AddNew("Wymagane moduły Optimy <KB;KB+;HA;HA+;KP;KH;KH+>", "KB;HA", "Usatwienia faktury")
        MyApp_Par_Dodatkowe.AddNew("Rozliczam podatek w OSS", "Tak", "Usatwienia faktury", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ListaRozwijana, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Dokumenty do bufora", "Tak", "Usatwienia faktury", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ListaRozwijana, {"Tak", "Nie"})

        MyApp_Par_Dodatkowe.AddNew("Symbol dokumentu", "FA", "Usatwienia faktury")
        MyApp_Par_Dodatkowe.AddNew("Typ Dokumentu", "302", "Usatwienia faktury")
        MyApp_Par_Dodatkowe.AddNew("Rodzaj Dokumentu", "302000", "Usatwienia faktury")

        MyApp_Par_Dodatkowe.AddNew("Symbol magazynu dla dokumentów", "MAGAZYN", "Usatwienia faktury")
        MyApp_Par_Dodatkowe.AddNew("Czy importować dokumenty z ORYGINALNYM numerem", "Tak", "Usatwienia faktury", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ListaRozwijana, {"Tak", "Nie"})
        MyApp_Par_Dodatkowe.AddNew("Domyślny Kontrahent dla sprzedaży", "!NIEOKREŚLONY!", "Usatwienia faktury")

        ' "BRAK" means no prefix; any other value is upper-cased and put in front of every invoice
        ' number and every row's invoice reference read from the file, and that prefixed number is
        ' also what the duplicate check in Optima looks for.
        MyApp_Par_Dodatkowe.AddNew("Przedrostek numeru dokumentu", "BRAK", "Usatwienia faktury")

        ' Only products resolved through a code typed in by the user get their name replaced by
        ' the file's name when "z pliku" is chosen.
        MyApp_Par_Dodatkowe.AddNew("Które nazwy towarów użyć", "z pliku", "Usatwienia faktury", JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ListaRozwijana, {"z pliku", "z Optimy"})
        ' Attribute code under which file product names are stored on Optima products and by which
        ' they are looked up first during import.
        MyApp_Par_Dodatkowe.AddNew("Kod atrybutu z nazwą towaru z systemu Sokaris", "Kod Sokaris", "Usatwienia faktury")

        JK_Funkcje_Graficzne.JK_Dodaj_Handler_MouseEnter_Leave(Me)

        ' Dodaj wszelkie inicjowanie po wywołaniu funkcji InitializeComponent().
        Module_JK_Tabele._Wspolpraca_Z_Optima = True
        Module_JK_Tabele._Sprawdzac_Wersje = True
        Ustal_Connection(Me, True, "KB;KP", True)
        ' When the form's Tag is False after connection setup, End terminates the whole process,
        ' so the form is never shown.
        If Me.Tag = False Then End

    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load

        SS_Dolny.Visible = True
        SS_Gorny.Visible = True

        JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo = JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo

        JK_Bibliotekax_4.JK_Rejestry.Rejestr_Zapisz("Parametry2", JK_Kr(JK_Kr(Now.ToString() & 12345, True, ""), True, ""), False)

        JK_OPT_Wielofirmowosc(Me, False)

        ' Only a stored value of "P6" (after Trim and ToUpper) gives True; "P1" or any other text
        ' selects P_1. The setting is read here only, so a change takes effect after the form is
        ' loaded again.
        Data_Wystawienie_z_Pola_P6 = Rejestr_Odczytaj("Data Wystawienia pobierana z pola <P1/P6>", False).ToString.Trim.ToUpper = "P6"

        ' Lets pending window messages be processed before _load is cleared.
        My.Application.DoEvents()

        _load = False

        TSL_Status.Visible = True
        TSL_Status.Text = ""

    End Sub
    ''' <summary>
    ''' Builds and saves one Optima trade document per invoice in _Dokumenty_HA. It expects
    ''' JK_OPT_Login to be logged in already, as Zapisz_PLIK does, and reports progress through the
    ''' status log and the status strip.
    ''' </summary>
    Public Sub Dodaj_Dokumenty_HA()

        ' With an empty collection nothing is imported and only the closing status text is shown.
        If _Dokumenty_HA.Dokumenty_HA.Count > 0 Then
            ' Any value other than "NIE", including an empty one, sends documents to the buffer.
            _RO_do_bufora = IIf(Rejestr_Odczytaj("Dokumenty do bufora", False).ToString.Trim.ToUpper = "NIE", 0, 1)
            _Z_oryginalnym_Numerem = Rejestr_Odczytaj("Czy importować dokumenty z ORYGINALNYM numerem", False).ToString.Trim.ToUpper = "TAK"

            _dokumentHA_Rodzaj = Rejestr_Odczytaj("Rodzaj Dokumentu", False).ToString.Trim
            _dokumentHA_TypDokumentu = Rejestr_Odczytaj("Typ Dokumentu", False).ToString.Trim
            _dokumentHA_Symbol_dokumentu = Rejestr_Odczytaj("Symbol dokumentu", False).ToString.Trim.ToUpper

            _RozliczamPodatekWOSS = Rejestr_Odczytaj("Rozliczam podatek w OSS", False).ToString.Trim.ToUpper = "TAK"

            Dim KOD_Sokaris As String = Rejestr_Odczytaj("Kod atrybutu z nazwą towaru z systemu Sokaris", False).ToString.Trim

            Dim Definicja_Dokumentu As CDNHeal.DefinicjaDokumentu
            Dim Dokument_Poprawny As Boolean = False
            Dim kraj_ISO As String = ""

            Dim platnik_Domyslny As String = Rejestr_Odczytaj("Domyślny Kontrahent dla sprzedaży", False).ToString.Trim.ToUpper
            Dim Podmiot_Domyslny As CDNHeal.Kontrahent

            ' Both sides are upper-cased, so any casing of "z pliku" in the setting selects names
            ' from the file.
            Dim nazwa_towaru_z_pliku As Boolean = Rejestr_Odczytaj("Które nazwy towarów użyć", False).ToString.Trim.ToUpper = "z pliku".ToUpper
            Dim Podmiot_HA_Nie_odnalezion As Boolean = False


            For Each Dokument As JK_Struktury.Dokument_HA_Class In _Dokumenty_HA.Dokumenty_HA

                ' A new session per invoice means that each Save commits only the objects of that
                ' invoice, and objects of a skipped or failed invoice are not carried into the
                ' next invoice's Save.
                JK_OPT_Sesja = JK_OPT_Login.CreateSession
                Form_Status_Dodaj_Opis("Importowanie dokumentu: " & Dokument.NumerPelny & "...", False, "", False, False)
                TSL_Status.Text = "Importowanie dokumentu: " & Dokument.NumerPelny & "..."

                ' Documents whose full number, including the configured prefix, already exists in
                ' Optima, as its number or as its foreign number, are skipped. This also makes
                ' re-running the same file harmless for invoices already imported.
                Dim Czy_Jest_w_OPT As DataTable = Tabela_Select("trn_trnid", "cdn.tranag", "'" & Replace(Dokument.NumerPelny.ToString, "'", "''") & "' IN (Trn_NumerPelny, Trn_NumerObcy) ", "", False, 0)


                If Czy_Jest_w_OPT.Rows.Count > 0 Then
                    ' Jest taka Faktura w Optimie:
                    Form_Status_Dodaj_Opis("#PPomijam dokument " & Dokument.NumerPelny.ToString & " - istnieje w Optimie!", False, "", False, False)
                Else
                    ' Nie ma takiego dokumentu w Optimie - dodaję:

                    Dim ele As CDNHlmn.ElementHaMagClass
                    Dim Dokument_HA As CDNHlmn.DokumentHaMag
                    Dim dokumenty As CDNHlmn.DokumentyHaMag

                    dokumenty = JK_OPT_Sesja.CreateObject("CDN.DokumentyHaMag")
                    Dokument_HA = dokumenty.AddNew()
                    Dim Generator_Numeratora As OP_KASBOLib.NumeratorClass
                    '============= Wypełniam dokument ==============
                    Dokument_HA.Rodzaj = _dokumentHA_Rodzaj
                    Dokument_HA.TypDokumentu = _dokumentHA_TypDokumentu
                    Generator_Numeratora = Dokument_HA.Numerator
                    ' The definition is taken from active definitions with the configured symbol;
                    ' it drives the numerator and supplies the numbering scheme split below.
                    Definicja_Dokumentu = JK_OPT_Sesja.CreateObject("CDN.DefinicjeDokumentow").item(" DDf_Nieaktywna = 0 and DDf_Symbol='" & _dokumentHA_Symbol_dokumentu & "'")

                    Generator_Numeratora.DefinicjaDokumentu = Definicja_Dokumentu

                    ' With original numbering, the sequence part of the file's number is copied
                    ' into the numerator, found by position in the definition's scheme.
                    If _Z_oryginalnym_Numerem Then
                        ' Podstawiam numer oryginalny:
                        Dim Czesci_Numeru() As String = Dokument.NumerPelny.ToString.Split("/")
                        Dim Czesci_Numeracji() As String = Definicja_Dokumentu.Numeracja.Split("/")

                        ' "@brak" tokens have no counterpart in printed numbers, so they are
                        ' removed before the parts are counted; Except also yields each remaining
                        ' token only once.
                        Czesci_Numeracji = Czesci_Numeracji.Except({"@brak"}).ToArray()

                        ' Example: file number "FA/15/B" has three parts; a scheme that keeps
                        ' three tokens with @numer second matches the count, the second branch is
                        ' taken and NumerNr becomes "15". The first of positions 0 to 3 holding
                        ' @numer or @numerS wins, otherwise position 4 is used.
                        If Czesci_Numeru.Length = Czesci_Numeracji.Length Then
                            If Czesci_Numeracji(0) = "@numerS" OrElse Czesci_Numeracji(0) = "@numer" Then
                                Generator_Numeratora.NumerNr = Czesci_Numeru(0)
                            ElseIf Czesci_Numeracji(1) = "@numerS" OrElse Czesci_Numeracji(1) = "@numer" Then
                                Generator_Numeratora.NumerNr = Czesci_Numeru(1)
                            ElseIf Czesci_Numeracji(2) = "@numerS" OrElse Czesci_Numeracji(2) = "@numer" Then
                                Generator_Numeratora.NumerNr = Czesci_Numeru(2)
                            ElseIf Czesci_Numeracji(3) = "@numerS" OrElse Czesci_Numeracji(3) = "@numer" Then
                                Generator_Numeratora.NumerNr = Czesci_Numeru(3)
                            Else
                                Generator_Numeratora.NumerNr = Czesci_Numeru(4)
                            End If
                        Else
                            Form_Status_Dodaj_Opis("#CZłe dopasowanie formtów numerów z JPK_FA i Optimy! Użyję domyślnej numeracji z Optimy.", False, "", False, False)
                            ' When the part counts differ, Optima numbers the document itself and
                            ' the file's number is kept as the foreign number, which the duplicate
                            ' check also compares against.
                            Dokument_HA.NumerObcy = Dokument.NumerPelny
                        End If

                    Else
                        ' pozostawiam domyślną Optimową numerację dokumentu:
                        Dokument_HA.NumerObcy = Dokument.NumerPelny
                    End If

                    ' 1 places the document in the buffer, 0 saves it outside it, as read from
                    ' "Dokumenty do bufora".
                    Dokument_HA.Bufor = _RO_do_bufora
                    Dokument_HA.DataSprzedazy = Dokument.Data_Operacji
                    Dokument_HA.DataDok = Dokument.Data_Dokumentu
                    Dokument_HA.DataWys = Dokument.Data_Wystawienia
                    Dokument_HA.TypNB = Dokument.Typ_NB

                    ' Ustawiam Magazyn:
                    Dokument_HA.MagazynZrodlowy = JK_OPT_Sesja.CreateObject("CDN.Magazyny").item("Mag_Symbol='" & Rejestr_Odczytaj("Symbol magazynu dla dokumentów", False).ToString.Trim.ToUpper & "'")
                    '========
                    Podmiot_HA_Nie_odnalezion = False
                    ' Stays False if any step before the positions throws, because the outer Catch
                    ' then skips to the save check with the document unsaved.
                    Dokument_Poprawny = False
                    Try
                        ' The checkbox chooses how the payer is found: checked by full NIP,
                        ' unchecked by contractor code.
                        If CheckBox1.Checked Then
                            ' Szukam po nipie:
                            Try
                                ' An empty NIP is replaced by the literal "Pusta wartość", so a
                                ' payer without NIP is not matched to a contractor whose NIP is
                                ' blank; Item throws when nothing matches, which leads into the
                                ' Catch below.
                                Podmiot_Domyslny = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_NipPelny = '" & IIf(Dokument.Platnik.Nip_Pelny = "", "Pusta wartość", Replace(Dokument.Platnik.Nip_Pelny, "'", "''")) & "' ")

                            Catch ex As Exception
                                ' When not found: with "Nieokreślony" selected, or when the payer
                                ' has no NIP, the contractor with ID 1 is used; otherwise a new
                                ' contractor is created from the payer's data and saved with this
                                ' invoice's session.
                                If RadioButton_Nieokreslony.Checked Then
                                    Podmiot_Domyslny = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_KntID = 1 ")
                                Else
                                    If Dokument.Platnik.Nip_Pelny <> vbNullString Then
                                        Podmiot_Domyslny = JK_OPT_Dodaj_KNT(JK_OPT_Login, JK_OPT_Sesja, Dokument.Platnik, False, True)
                                    Else
                                        Podmiot_Domyslny = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_KntID = 1 ")
                                    End If
                                End If


                                ' Marks the payer as not matched, which sets the payment form to
                                ' transfer below.
                                Podmiot_HA_Nie_odnalezion = True
                            End Try
                        Else
                            Try
                                ' Lookup by code follows the same fallback rules as the NIP lookup
                                ' above.
                                Podmiot_Domyslny = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_Kod = '" & Replace(Dokument.Platnik.Kod, "'", "''") & "' ")
                            Catch ex As Exception
                                If RadioButton_Nieokreslony.Checked Then
                                    Podmiot_Domyslny = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_KntID = 1 ")
                                Else
                                    If Dokument.Platnik.Nip_Pelny <> vbNullString Then
                                        Podmiot_Domyslny = JK_OPT_Dodaj_KNT(JK_OPT_Login, JK_OPT_Sesja, Dokument.Platnik, False, True)
                                    Else
                                        Podmiot_Domyslny = JK_OPT_Sesja.CreateObject("CDN.Kontrahenci").Item(" Knt_KntID = 1 ")
                                    End If
                                End If

                                Podmiot_HA_Nie_odnalezion = True
                            End Try
                        End If

                        ' Type, ID and object are all taken from the same contractor, so they stay
                        ' consistent on the document.
                        Dokument_HA.PodmiotTyp = Podmiot_Domyslny.PodmiotTyp
                        Dokument_HA.PodID = Podmiot_Domyslny.ID
                        Dokument_HA.Podmiot = Podmiot_Domyslny

                        If Podmiot_HA_Nie_odnalezion Then
                            ' Only documents whose payer was not matched get the payment form
                            ' named 'przelew'; matched contractors keep whatever the document took
                            ' from them.
                            Dokument_HA.FormaPlatnosci = JK_OPT_Sesja.CreateObject("CDN.FormyPlatnosci").Item("FPl_Nazwa = 'przelew'")
                        End If

                        ' Example: "EUR" looks up the currency with symbol EUR; an empty currency
                        ' or "pln" in any casing leaves the document in the default currency. An
                        ' unknown symbol throws and the invoice is not saved.
                        If Dokument.Waluta.Trim <> "" And Dokument.Waluta.Trim.ToUpper <> "PLN" Then
                            ' NIE jest polska Faktura:

                            Dim Waluta As CDNHeal.Waluta
                            Waluta = JK_OPT_Sesja.CreateObject("CDN.Waluty").Item("WNa_Symbol='" & Replace(Dokument.Waluta.Trim.ToUpper, "'", "''") & "'")
                            Dokument_HA.Waluta = Waluta

                        End If


                        kraj_ISO = JK_OSS_oddaj_Kraj_ISO(Dokument_HA.PodNipE, Dokument_HA.OdbAdres.Kraj)


                        ' The file description is appended after a line break; Trim removes the
                        ' leading break when Uwagi was empty.
                        Dokument_HA.Uwagi = (Dokument_HA.Uwagi & vbNewLine & Dokument.Opis).Trim

                        ' Any position that cannot be matched or added sets this back to False, and
                        ' it is checked before Save.
                        Dokument_Poprawny = True


                        ' Dodaję pozycje:
                        Dim Towary_Ob As CDNTwrb1.Towary
                        ' One product collection object serves every lookup of this invoice's
                        ' positions.
                        Towary_Ob = JK_OPT_Sesja.CreateObject("CDN.Towary")


                        For Each pozycja As JK_Struktury.Dokument_HA_Class.Pozycja_HA In Dokument.Pozycje
                            ' The element is added before its product is known; when no product is
                            ' found the invoice is left unsaved, so the incomplete element is
                            ' never committed.
                            ele = Dokument_HA.Elementy.AddNew()
                            Try
                                Dim Towar As CDNTwrb1.Towar
                                Dim Index_Atrybutu As DataTable
                                Try

                                    ' Step one: find the product whose attribute with code
                                    ' KOD_Sokaris holds the trimmed position name; with no row,
                                    ' Rows(0) throws and the name search below takes over.
                                    Index_Atrybutu = Tabela_Select("TwA_TwrId", "CDN.TwrAtrybuty INNER JOIN CDN.DefAtrybuty ON CDN.TwrAtrybuty.TwA_DeAId = CDN.DefAtrybuty.DeA_DeAId", "(CDN.DefAtrybuty.DeA_Kod = '" & KOD_Sokaris & "') AND (CDN.TwrAtrybuty.TwA_WartoscTxt = N'" & Replace(pozycja.Nazwa.Trim, "'", "''") & "')", "", False, 0)

                                    Towar = Towary_Ob.item(" Twr_TwrId= " & Index_Atrybutu.Rows(0).Item("TwA_TwrId"))

                                    Form_Status_Dodaj_Opis("                          dodaję towar (nazwa): " & pozycja.Nazwa & " ilość: " & pozycja.Ilosc & " cena: " & pozycja.CenaT, False, "", False, False)
                                    ele.TowarKod = Towar.Kod
                                    Form_Status_Dodaj_Opis("                          odszukany kod towaru: " & Towar.Kod, False, "", False, False)
                                    ele.Ilosc = pozycja.Ilosc
                                    ele.CenaT = pozycja.CenaT

                                Catch ex As Exception

                                    Form_Status_Dodaj_Opis("#PBłąd!: Nie znalazłem towaru po atrybucie z wartością: " & pozycja.Nazwa, False, "", False, False)

                                    Try
                                        ' Szukam po nazwie:
                                        Towar = Towary_Ob.Item(" Twr_Nazwa = '" & Replace(pozycja.Nazwa, "'", "''") & "'")

                                        Form_Status_Dodaj_Opis("                          dodaję towar (nazwa): " & pozycja.Nazwa & " ilość: " & pozycja.Ilosc & " cena: " & pozycja.CenaT, False, "", False, False)

                                        ele.TowarKod = Towar.Kod
                                        Form_Status_Dodaj_Opis("                          odszukany kod towaru: " & Towar.Kod, False, "", False, False)
                                        ele.Ilosc = pozycja.Ilosc
                                        ele.CenaT = pozycja.CenaT

                                    Catch exx As Exception

                                        Form_Status_Dodaj_Opis("#PBłąd!: Nie znalazłem nazwy towaru: " & pozycja.Nazwa, False, "", False, False)

                                        ' Step three: the import stops on a dialog until the user
                                        ' enters a product code or cancels; cancelling returns an
                                        ' empty code.
                                        Dim Kod_T = Podaj_Kod_Towaru(pozycja.Nazwa).Trim

                                        ' Example: the user enters " ABC " for a position, the
                                        ' code becomes "ABC", the product with that code is used
                                        ' and the file's name is stored as its attribute.
                                        If Kod_T <> "" Then

                                            Try
                                                ' Szukam po KODZIE:
                                                Towar = Towary_Ob.Item("Twr_KOD = '" & Replace(Kod_T, "'", "''") & "'")

                                                Form_Status_Dodaj_Opis("                          dodaję towar : " & pozycja.Nazwa & vbNewLine & "                               ilość: " & pozycja.Ilosc & " cena: " & pozycja.CenaT, False, "", False, False)

                                                ele.TowarKod = Towar.Kod
                                                Form_Status_Dodaj_Opis("                          odszukany kod towaru: " & Towar.Kod, False, "", False, False)
                                                ele.Ilosc = pozycja.Ilosc
                                                ele.CenaT = pozycja.CenaT

                                                ' Storing the name under KOD_Sokaris lets step one
                                                ' match this product directly in later positions and
                                                ' imports; a failure there is reported inside
                                                ' Dodaj_Atrybut_Towaru and does not stop this
                                                ' position.
                                                Dodaj_Atrybut_Towaru(Towar.ID, KOD_Sokaris, pozycja.Nazwa)

                                                If nazwa_towaru_z_pliku Then
                                                    ' The name is replaced only when it differs from the
                                                    ' file's, ignoring case and surrounding spaces.
                                                    If ele.TowarNazwa.Trim.ToUpper <> pozycja.Nazwa.Trim.ToUpper Then
                                                        ele.UstawNazweTowaru(pozycja.Nazwa)
                                                        Form_Status_Dodaj_Opis("#SUstawiono nazwę: " & pozycja.Nazwa.Trim, False, "", False, False)
                                                    End If
                                                End If

                                            Catch exxx As Exception
                                                Form_Status_Dodaj_Opis("#CBłąd!: Nie znalazłem KOD-u: " & Kod_T, False, "", False, False)
                                                Form_StatusTree_Opis_AddNew(JK_Bibliotekax_4.JK_TreeView._TN_Status.Błąd, "Błąd!: Nie znalazłem KOD-u: " & Kod_T, JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_4, -1, _TN_Image._Stop_20, False, JK_Funkcje_Graficzne._Tlo.Błąd, JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_2)
                                                Dokument_Poprawny = False
                                                ' Exit For stops adding further positions, and with
                                                ' Dokument_Poprawny False the document is not saved.
                                                Exit For
                                            End Try

                                        Else
                                            Form_Status_Dodaj_Opis("#CBłąd!: Nie znalazłem kodu dla towaru: " & pozycja.Nazwa, False, "", False, False)
                                            Form_StatusTree_Opis_AddNew(JK_Bibliotekax_4.JK_TreeView._TN_Status.Błąd, "Błąd!: Nie znalazłem kodu dla towaru: " & pozycja.Nazwa, JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_4, -1, _TN_Image._Stop_20, False, JK_Funkcje_Graficzne._Tlo.Błąd, JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_2)
                                            Dokument_Poprawny = False
                                            ' With no code entered the remaining positions are
                                            ' skipped and the invoice is not saved.
                                            Exit For
                                        End If
                                    End Try
                                End Try


                            Catch ex As Exception
                                ' Errors other than failed lookups mark the invoice invalid, but
                                ' the loop continues with the next position.
                                _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!: ", ex, JK_Funkcje_Graficzne._Tlo.Błąd, _Ikona.Error_20)
                                Dokument_Poprawny = False
                            End Try
                        Next
                    Catch ex As Exception

                        _Bledy_Obsluga_Komunikatow_Catch("#CBłąd!: ", ex, JK_Funkcje_Graficzne._Tlo.Błąd, _Ikona.Error_20)

                    End Try

                    ' Saving happens only when the header and every position succeeded; a document
                    ' that fails is left unsaved with its session, and the loop moves on.
                    If Dokument_Poprawny Then
                        ' In the demo version valid documents are only reported, never written to
                        ' Optima.
                        If JK_Bibliotekax_4.Module_JK_Licencja._Czy_Wersja_Demo Then
                            ' Demo, nie zapisujemy dokumentu:
                            Form_Status_Dodaj_Opis("#CWersja demo NIE zapisuje dokumentów do Optimy!", False, "", False, False)
                            Form_StatusTree_Opis_AddNew(JK_Bibliotekax_4.JK_TreeView._TN_Status.Błąd, "Wersja demo NIE zapisuje dokumentów do Optimy!", JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_4, -1, _TN_Image._Stop_20, False, JK_Funkcje_Graficzne._Tlo.Błąd, JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_0)
                        Else
                            Form_Status_Dodaj_Opis("             Zapisuję dokument...", False, "", False, False)
                            Form_StatusTree_Opis_AddNew(JK_Bibliotekax_4.JK_TreeView._TN_Status.OK, "             Zapisuję dokument...", JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_4, -1, _TN_Image._Zapisz_20, False, JK_Funkcje_Graficzne._Tlo.Informacja, JK_Bibliotekax_4.JK_TreeView._TN_Poziom.Poziom_0)

                            ' Saves the invoice's session, which holds the document and any
                            ' contractor created for it.
                            JK_OPT_Sesja.Save()

                            Form_Status_Dodaj_Opis("#Z             Zapisano dokument: " & Dokument_HA.NumerPelny, False, "", False, False)
                        End If
                    End If
                End If
            Next

        End If


        TSL_Status.Visible = True
        ' Shown after every run, including one with no invoices or one where every invoice was
        ' skipped.
        TSL_Status.Text = "Koniec generowania."

    End Sub
    ''' <summary>
    ''' Adds a text attribute with code _Atrybut_Kod and value _Atrybut_Wartosc to the product with
    ''' ID _Towar_ID. It uses its own session, so its Save commits only the attribute and not the
    ''' document still being built in JK_OPT_Sesja. Errors are reported and not passed on to the
    ''' caller.
    ''' </summary>
    Private Sub Dodaj_Atrybut_Towaru(_Towar_ID As Integer, _Atrybut_Kod As String, _Atrybut_Wartosc As String)

        Try

            Dim Sesja = JK_OPT_Login.CreateSession


            Dim Towar As CDNTwrb1.Towar = Sesja.CreateObject("CDN.Towary").Item(" Twr_TwrID = " & _Towar_ID & " ")

            Dim Twr_Atrybut As CDNTwrb1.TwrAtrybut
            Dim Definicja_Atrybutu As CDNTwrb1.DefAtrybut


            ' Dodaję atrybut:
            Form_Status_Dodaj_Opis_Debug("Dodawanie atrybutu towaru (" & Towar.Kod & "): " & _Atrybut_Kod & " o wartości: " & _Atrybut_Wartosc, False, "", False)
            Twr_Atrybut = Towar.Atrybuty.AddNew()
            ' Item throws when no attribute definition has this code, which ends in the Catch
            ' below with nothing saved.
            Definicja_Atrybutu = Sesja.CreateObject("CDN.DefAtrybuty").Item(" DeA_Kod = '" & _Atrybut_Kod & "' ")
            Twr_Atrybut.DeAID = Definicja_Atrybutu.ID
            ' The value is trimmed, matching the trimmed name that the attribute search in
            ' Dodaj_Dokumenty_HA compares against.
            Twr_Atrybut.Wartosc = _Atrybut_Wartosc.Trim
            Sesja.Save()

        Catch ex As Exception
            _Bledy_Obsluga_Komunikatow_Catch("#CBłąd! (Dodaj_Atrybut_Towaru): ", ex, JK_Funkcje_Graficzne._Tlo.Błąd, _Ikona.Error_20)
        End Try

    End Sub
    ''' <summary>
    ''' Last code entered in Podaj_Kod_Towaru, offered as the starting text of the next prompt for
    ''' as long as the form exists.
    ''' </summary>
    Dim Podaj_Kod_Towaru_Ostatnia_Podana_Wartosc As String = ""
    ''' <summary>
    ''' Asks the user for an Optima product code for the text given in _tekst and returns what was
    ''' typed, or an empty string when the dialog does not close with OK.
    ''' </summary>
    Private Function Podaj_Kod_Towaru(_tekst As String) As String

        Dim _JK_Form_Wprowadz As New JK_Bibliotekax_4.JK_Form_Wprowadz

        _JK_Form_Wprowadz.TopMost = True

        _JK_Form_Wprowadz.TextBox.Text = Podaj_Kod_Towaru_Ostatnia_Podana_Wartosc
        _JK_Form_Wprowadz.Label.Text = "Podaj kod towaru w Optimie dla:" & vbNewLine & _tekst
        ' The dialog is made 50 pixels wider than its label, so a long product name stays
        ' readable.
        _JK_Form_Wprowadz.Width = _JK_Form_Wprowadz.Label.Width + 50
        _JK_Form_Wprowadz.Height = _JK_Form_Wprowadz.Height + 25
        _JK_Form_Wprowadz.SS_Gorny.Visible = True

        _JK_Form_Wprowadz.Refresh()

        If _JK_Form_Wprowadz.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Only a confirmed entry is remembered; cancelling keeps the previous value for the
            ' next prompt.
            Podaj_Kod_Towaru_Ostatnia_Podana_Wartosc = _JK_Form_Wprowadz.TextBox.Text
            Return _JK_Form_Wprowadz.TextBox.Text
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Reads a JPK_FA file chosen by the user into a new _Dokumenty_HA collection. Faktura elements
    ''' become invoice headers and FakturaWiersz elements become positions attached to the header
    ''' with the same prefixed number. The import button is enabled only after the whole file has
    ''' been read without an unhandled error.
    ''' </summary>
    Private Sub Wczytaj_Plik_JPK_FA_do_Dokumenty_HA_Class()

        Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
        _Dokumenty_HA = New JK_Struktury.Dokumenty_HA_Class
        ' The import button stays disabled until a file has been read successfully, so a failed or
        ' cancelled read leaves nothing to import.
        Button_Zapisz.Enabled = False

        OpenFileDialog1.Filter = "Plik XML|*.xml"

        ' "*.xml" works as a marker: when the dialog is cancelled the name stays "*.xml" and the
        ' file is not read.
        OpenFileDialog1.FileName = "*.xml"
        OpenFileDialog1.ShowDialog()
        Me.Refresh()

        Dim Dokument_przedrostek As String = ""

        Dokument_przedrostek = Rejestr_Odczytaj("Przedrostek numeru dokumentu", False).ToString.Trim.ToUpper

        ' "BRAK" in any casing means no prefix.
        If Dokument_przedrostek = "BRAK" Then Dokument_przedrostek = ""

        If Dokument_przedrostek.Trim <> "" Then Dokument_przedrostek = JK_LastChar(Dokument_przedrostek, "/")

        If OpenFileDialog1.FileName <> "*.xml" Then

            JK_Progres_Pokaz_Center_Form(Me, JK_Progres)

            Try
                Dim _plik_pozycje As New System.Xml.XmlDocument
                ' Without a resolver the XmlDocument does not load external DTDs or entities
                ' referenced by the file.
                _plik_pozycje.XmlResolver = Nothing

                _plik_pozycje.Load(OpenFileDialog1.FileName)

                ' Loops over the document's top-level nodes; only the root element is an
                ' XmlElement, so the XML declaration and comments are skipped by the type check
                ' below.
                For Each _Pozycja_XML As Object In _plik_pozycje



                    If TypeOf _Pozycja_XML Is Xml.XmlElement Then

                        ' Example: kodSystemowy "JPK_FA (3)" passes because only its first six
                        ' characters are compared, ignoring case. A file without Naglowek or
                        ' KodFormularza throws and ends in the outer Catch.
                        If Mid(CType(_Pozycja_XML, Xml.XmlElement)("Naglowek")("KodFormularza").Attributes("kodSystemowy").InnerText, 1, 6).ToUpper = "JPK_FA" Then
                            ' The schema version of the last accepted file is kept in wersja_XML.
                            wersja_XML = CType(_Pozycja_XML, Xml.XmlElement)("Naglowek")("KodFormularza").Attributes("wersjaSchemy").InnerText
                        Else
                            JK_Progres_Ukryj(JK_Progres)
                            JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Błąd, _Ikona.Error_20, "Błąd!", _
                      "|To nie jest plik JPK_FA!||Przerywam wczytywanie!", "", _Button_Ikona.OK_16, "", _Button_Ikona.Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                            Button_Wczytaj.Text = "Otwórz plik JPK FA XML"
                            Exit Sub
                        End If

                        ' Children of the root are handled in file order, so when a row is read,
                        ' only invoices that appeared earlier in the file are in _Dokumenty_HA.
                        For Each Pojedyncza_Pozycja_Dokumentu As System.Xml.XmlNode In _Pozycja_XML

                            If Pojedyncza_Pozycja_Dokumentu.Name.ToUpper = "Faktura".ToUpper Then
                                ' Czy to nagłówek faktury:
                                Try
                                    ' Jeśli każdy wymagany element istnieje, to definiuję nową fakturę:
                                    Dim Dokument_nagłówek_HA As New JK_Struktury.Dokument_HA_Class

                                    ' A missing required element such as KodWaluty, P_1,
                                    ' RodzajFaktury, P_2A or P_3A throws here or below; the
                                    ' message is shown and only this invoice is skipped, the rest
                                    ' of the file is still read.
                                    Dokument_nagłówek_HA.Waluta = Pojedyncza_Pozycja_Dokumentu("KodWaluty").InnerText

                                    ' P_6 (or P_1, by setting) fills both the document date and
                                    ' the operation date.
                                    If Data_Wystawienie_z_Pola_P6 Then
                                        Dokument_nagłówek_HA.Data_Dokumentu = Pojedyncza_Pozycja_Dokumentu("P_6").InnerText
                                        Dokument_nagłówek_HA.Data_Operacji = Pojedyncza_Pozycja_Dokumentu("P_6").InnerText
                                    Else
                                        Dokument_nagłówek_HA.Data_Dokumentu = Pojedyncza_Pozycja_Dokumentu("P_1").InnerText
                                        Dokument_nagłówek_HA.Data_Operacji = Pojedyncza_Pozycja_Dokumentu("P_1").InnerText
                                    End If

                                    Dokument_nagłówek_HA.Data_Wystawienia = Pojedyncza_Pozycja_Dokumentu("P_1").InnerText

                                    Dokument_nagłówek_HA.FormaPlat = ""
                                    Dokument_nagłówek_HA.NumerObcyDokumentu = ""
                                    Dokument_nagłówek_HA.Typ_NB = JK_Struktury.Dokument_Typ_NB_Enum.Netto
                                    ' Only RodzajFaktury "KOREKTA", in any casing, marks a
                                    ' correction (1); every other kind gives 0.
                                    Dokument_nagłówek_HA.Korekta = IIf(Pojedyncza_Pozycja_Dokumentu("RodzajFaktury").InnerText.ToUpper = "KOREKTA", 1, 0)
                                    If Not IsNothing(Pojedyncza_Pozycja_Dokumentu("NrFaKorygowanej")) Then
                                        Dokument_nagłówek_HA.Korekta_Do_NumerPelny = Pojedyncza_Pozycja_Dokumentu("NrFaKorygowanej").InnerText & ""
                                    End If

                                    ' Example: prefix "X/" and P_2A "15/B" give NumerPelny
                                    ' "X/15/B", the same form rows are looked up by and the
                                    ' duplicate check uses.
                                    Dokument_nagłówek_HA.NumerPelny = Dokument_przedrostek & Pojedyncza_Pozycja_Dokumentu("P_2A").InnerText

                                    If Not IsNothing(Pojedyncza_Pozycja_Dokumentu("P_5A")) Then
                                        Dokument_nagłówek_HA.Platnik.Nip_Kraj = Pojedyncza_Pozycja_Dokumentu("P_5A").InnerText
                                    End If


                                    If Not IsNothing(Pojedyncza_Pozycja_Dokumentu("P_5B")) Then
                                        Dokument_nagłówek_HA.Platnik.Nip = Pojedyncza_Pozycja_Dokumentu("P_5B").InnerText
                                    End If
                                    ' P_3A is required; the payer's name is split by
                                    ' Nazwa_rozbij_na_123.
                                    Dokument_nagłówek_HA.Platnik.Nazwa_rozbij_na_123(Pojedyncza_Pozycja_Dokumentu("P_3A").InnerText)

                                    If Not IsNothing(Pojedyncza_Pozycja_Dokumentu("P_3B")) Then
                                        ' P_3B is optional; when present it is split into address
                                        ' parts by Dekoduj_Adres_JPK_FA.
                                        Dokument_nagłówek_HA.Platnik.Adres = Dekoduj_Adres_JPK_FA(Pojedyncza_Pozycja_Dokumentu("P_3B").InnerText)
                                    Else
                                        oo()
                                    End If


                                    Dokument_nagłówek_HA.Pochodzenie_Dokumentu = ""
                                    Dokument_nagłówek_HA.Opis = ""
                                    Dokument_nagłówek_HA.Rodzaj_Dokumentu = ""


                                    _Dokumenty_HA.AddNew(Dokument_nagłówek_HA)
                                Catch ex As Exception
                                    JK_Bibliotekax_4.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Błąd, _Ikona.Error_20, "Błąd struktury XML", "Błąd struktury XML " & ex.Message, "", _Button_Ikona.OK_16, "", _Button_Ikona.Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                                End Try
                            ElseIf Pojedyncza_Pozycja_Dokumentu.Name.ToUpper = "FakturaWiersz".ToUpper Then
                                ' Czy to pozycja na fakturze?

                                Dim _numer_Dokumentu_ID As Integer = _Dokumenty_HA.Oddaj_ID_Dokumentu_By_NumerPelny(Dokument_przedrostek & Pojedyncza_Pozycja_Dokumentu("P_2B").InnerText)
                                ' The row's P_2B gets the same prefix as the header's P_2A, so
                                ' rows find their invoice by the full prefixed number.
                                Dim _Dokument As JK_Struktury.Dokument_HA_Class = _Dokumenty_HA.Dokumenty_HA(_numer_Dokumentu_ID)

                                If Not IsNothing(_Dokument) Then
                                    Dim _Pozycja As New JK_Struktury.Dokument_HA_Class.Pozycja_HA

                                    ' Row elements are read without a local Try: a missing P_7,
                                    ' P_8A, P_8B, P_9A or P_12 throws into the outer Catch, which
                                    ' stops reading the whole file and leaves the import button
                                    ' disabled.
                                    _Pozycja.Nazwa = Pojedyncza_Pozycja_Dokumentu("P_7").InnerText
                                    _Pozycja.JM = Pojedyncza_Pozycja_Dokumentu("P_8A").InnerText
                                    ' The file's decimal point is replaced by a comma, e.g. "2.5"
                                    ' becomes "2,5".
                                    _Pozycja.Ilosc = Pojedyncza_Pozycja_Dokumentu("P_8B").InnerText.Trim.Replace(".", ",")
                                    _Pozycja.CenaT = Pojedyncza_Pozycja_Dokumentu("P_9A").InnerText.Trim.Replace(".", ",")

                                    ' Example: P_12 "zw" gives rate 0 flagged exempt, "np" gives 0
                                    ' flagged not taxed, and "23" gives rate 23 flagged as
                                    ' ordinary VAT.
                                    If Pojedyncza_Pozycja_Dokumentu("P_12").InnerText.ToUpper = "ZW" Then
                                        _Pozycja.StawkaVAT = 0
                                        _Pozycja.StawkaVAT_FLAGA = JK_Struktury.StawkaVAT_Flaga_Enum.zwolniona
                                    ElseIf Pojedyncza_Pozycja_Dokumentu("P_12").InnerText.ToUpper = "NP" Then
                                        _Pozycja.StawkaVAT = 0
                                        _Pozycja.StawkaVAT_FLAGA = JK_Struktury.StawkaVAT_Flaga_Enum.nieopodatkowana
                                    Else
                                        _Pozycja.StawkaVAT = Pojedyncza_Pozycja_Dokumentu("P_12").InnerText.Trim.Replace(".", ",")
                                        _Pozycja.StawkaVAT_FLAGA = JK_Struktury.StawkaVAT_Flaga_Enum.vat
                                    End If

                                    _Dokument.DodajPozycje(_Pozycja)
                                    ' The updated invoice is written back at the same index in the
                                    ' collection.
                                    _Dokumenty_HA.Dokumenty_HA(_numer_Dokumentu_ID) = _Dokument

                                Else
                                    oo()

                                End If
                            Else
                                oo()

                            End If

                        Next

                    End If


                Next

                ' The button caption shows the number of invoices read, e.g. "liczba faktur: 3".
                Button_Wczytaj.Text = "Otwórz plik JPK FA XML, liczba faktur: " & _Dokumenty_HA.Lenght
                Button_Zapisz.Refresh()
                Button_Zapisz.Enabled = True

            Catch ex As Exception

                ' Hides the progress window before the error message is shown, so the message is
                ' not hidden behind it.
                JK_Progres_Ukryj(JK_Progres)
                JK_Bibliotekax_4.JK_Komunikat(JK_Funkcje_Graficzne._Tlo.Błąd, _Ikona.Error_20, "Błąd struktury XML", "Błąd struktury XML " & ex.Message, "", _Button_Ikona.OK_16, "", _Button_Ikona.Brak, True, -1, System.Windows.Forms.DialogResult.OK, -1, "", _Button_Ikona.Brak, Nothing)
                Button_Zapisz.Text = "Rozpocznij import"
            End Try

            ' Reached on success and after a handled error, so the progress window is hidden in
            ' both cases.
            JK_Progres_Ukryj(JK_Progres)

        End If

        JK_Reduktor_Pamieci.JK_Redukuj_Pamiec()

    End Sub
    ''' <summary>
    ''' Splits a JPK address of the form "street, postal-code city" into its parts, taking the last
    ''' comma part as postal code and city and the one before it as street. If the text does not
    ''' fit, the whole address goes to AdresDodatkowy, keeping any fields set before the failure.
    ''' </summary>
    Private Function Dekoduj_Adres_JPK_FA(_P_3B As String) As JK_Struktury.Adresy_Class.Adres

        Dim _Adres As New JK_Struktury.Adresy_Class.Adres

        Try
            Dim Czesci_Adresu = _P_3B.Trim.Split(",")

            ' Example: "ul. Długa 5, 00-001 Warszawa" gives city "Warszawa" and, below, postal
            ' code "00-001" and street "ul. Długa 5". A last part without a space makes Mid start
            ' at 0, which throws into the Catch.
            _Adres.Miasto = Mid(Czesci_Adresu(Czesci_Adresu.Length - 1).Trim, InStr(Czesci_Adresu(Czesci_Adresu.Length - 1).Trim, " ")).Trim

            ' With a single comma part the index Length-2 is -1 and this line throws, so the city
            ' set above stays and the full text also goes to AdresDodatkowy.
            If InStrRev(Czesci_Adresu(Czesci_Adresu.Length - 2), " ") > 0 Then
                ' When the street part contains a space, its last word is looked up as an EU
                ' country name.
                _Adres.Kraj = JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(Mid(Czesci_Adresu(Czesci_Adresu.Length - 2), InStrRev(Czesci_Adresu(Czesci_Adresu.Length - 2), " ")).Trim).Trim
            Else
                _Adres.Kraj = ""
                ' Without a space in the street part, each word of the second comma part is
                ' converted to an ISO code and back to a country name; the first word that yields
                ' a country sets Kraj and is removed from the city.
                Dim Slowa() As String = Czesci_Adresu(1).Trim.Split(" ")
                Dim kraj As String = ""
                For Each element In Slowa
                    kraj = JK_NIP.JK_Oddaj_Kraj_UE_ISO(element.Trim).Trim
                    kraj = JK_NIP.JK_Oddaj_Kraj_UE_Nazwa(kraj.Trim).Trim
                    If kraj.Trim <> "" Then
                        _Adres.Kraj = kraj
                        _Adres.Miasto = Replace(_Adres.Miasto, element, "").Trim
                        Exit For
                    End If
                Next
            End If

            ' The street is always the whole second-to-last part, including any word taken as the
            ' country above.
            _Adres.Ulica = Czesci_Adresu(Czesci_Adresu.Length - 2).Trim
            ' The postal code is the text before the first space of the last part.
            _Adres.KodPocztowy = Mid(Czesci_Adresu(Czesci_Adresu.Length - 1).Trim, 1, InStr(Czesci_Adresu(Czesci_Adresu.Length - 1).Trim, " ")).Trim

        Catch ex As Exception
            ' Any failure keeps the raw P_3B text so the address is not lost.
            _Adres.AdresDodatkowy = _P_3B
        End Try


        Return _Adres

    End Function
    ''' <summary>
    ''' Reads a JPK_FA file into the collection used by the import.
    ''' </summary>
    Private Sub Button_Wczytaj_Click(sender As Object, e As EventArgs) Handles Button_Wczytaj.Click
        Wczytaj_Plik_JPK_FA_do_Dokumenty_HA_Class()
    End Sub

    ''' <summary>
    ''' Starts the import of the invoices read from the last file.
    ''' </summary>
    Private Sub Button_Zapisz_Click(sender As Object, e As EventArgs) Handles Button_Zapisz.Click

        Zapisz_PLIK()

    End Sub
    ''' <summary>
    ''' Logs into Optima for the company chosen in ComboBox_Bazy_Wielofirmowosc and, only when the
    ''' login succeeds, imports all read invoices. JK_Powiedz(True) and JK_Powiedz(False) are called
    ''' around the whole step.
    ''' </summary>
    Private Sub Zapisz_PLIK()

        JK_Powiedz(True)

        ' When the login fails nothing is imported and the import button stays enabled, so the
        ' user can try again.
        If JK_Bibliotekax_4.JK_Module_Optima.JK_CDN_Logowanie_OPT("KB;FA", ComboBox_Bazy_Wielofirmowosc, New CDNBase.Application, JK_OPT_Login, False, Nothing, False) Then
            _RO_do_bufora = IIf(Rejestr_Odczytaj("Dokumenty do bufora", False).ToString.Trim.ToUpper = "NIE", 0, 1)
            _Z_oryginalnym_Numerem = Rejestr_Odczytaj("Czy importować dokumenty z ORYGINALNYM numerem", False).ToString.Trim.ToUpper = "TAK"


            _dokumentHA_Rodzaj = Rejestr_Odczytaj("Rodzaj Dokumentu", False).ToString.Trim
            _dokumentHA_TypDokumentu = Rejestr_Odczytaj("Typ Dokumentu", False).ToString.Trim
            _dokumentHA_Symbol_dokumentu = Rejestr_Odczytaj("Symbol dokumentu", False).ToString.Trim.ToUpper

            ' Dodaj_Dokumenty_HA reads the same settings again before it builds any document.
            Dodaj_Dokumenty_HA()

            ' After an import the button stays disabled until a file is read again, so the same
            ' set of invoices is not started twice from the form.
            Button_Zapisz.Enabled = False

        End If


        JK_Powiedz(False)

    End Sub
End Class
