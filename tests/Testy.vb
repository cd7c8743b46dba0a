Imports System.Text.RegularExpressions
Imports JK_Bibliotekax_4

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The jobs of Form1, run as a user runs them, against the stand-in databases of stubs/.</summary>
Public Class Testy

    ''' <summary>Products, an attribute, a customer and an imported document in the demo company, put in once.</summary>
    Private Shared ReadOnly Firma As New Lazy(Of DataTable)(Function() Baza(
        "insert into cdn.towary (twr_kod, twr_nazwa) values ('TWR-A', 'Towar A'), ('TWR-B', 'Towar B');
         insert into cdn.twratrybuty (twa_twrid, twa_deaid, twa_wartosctxt) select twr_twrid, dea_deaid, 'Badanie krwi' from cdn.towary, cdn.defatrybuty where twr_kod = 'TWR-A';
         insert into cdn.kontrahenci (knt_kod, knt_nazwa1, knt_nip, knt_nippelny) values ('PIERWSZA', 'Przychodnia Pierwsza', '1111111111', '1111111111');
         insert into cdn.tranag (trn_numerpelny) values ('1/2026')"))

    <Fact>
    Public Sub Start_Listuje_Firmy()
        Using f = Nowy_Form1()
            Assert.Equal(True, f.Tag)
            Assert.Equal({"DEMO"}, f.ComboBox_Bazy_Wielofirmowosc.Items.Cast(Of String))
            Assert.Equal("DEMO", f.ComboBox_Bazy_Wielofirmowosc.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Wczytanie_Faktur_I_Ich_Pozycji()
        Using f = Nowy_Form1()
            ' The click opens the file dialog modally. Odpowiadaj's timer answers it with a
            ' temporary copy of faktury.xml. Because only one answer is given, any further modal
            ' window, such as an error box, fails the test.
            Odpowiadaj(AddressOf f.Button_Wczytaj.PerformClick, Otworz(Plik("faktury.xml")))

            ' The caption gains the number of invoices read, 3 here, and Button_Zapisz is enabled
            ' only once something has been read.
            Assert.Equal("Otwórz plik JPK FA XML, liczba faktur: 3", f.Button_Wczytaj.Text)
            Assert.True(f.Button_Zapisz.Enabled)
            Dim d = Dokumenty(f).Dokumenty_HA
            Assert.Equal({"1/2026", "2/2026", "3/2026"}, d.Select(Function(x) x.NumerPelny))
            ' The line of an invoice that isn't in the file is skipped; the others join their invoices.
            Assert.Equal({"Badanie krwi", "Konsultacja", "Badanie krwi"}, d.Select(Function(x) x.Pozycje.Single().Nazwa))
            ' d(1) is the second invoice; its quantity of 2.5 shows that fractional quantities
            ' survive the read.
            Assert.Equal(2.5D, d(1).Pozycje(0).Ilosc)
            Assert.Equal(23D, d(1).Pozycje(0).StawkaVAT)
            Assert.Equal(JK_Struktury.StawkaVAT_Flaga_Enum.zwolniona, d(2).Pozycje(0).StawkaVAT_FLAGA)
            ' The document date (4 March) and the issue date (3 March) differ by one day, so these
            ' two asserts catch the fields being swapped.
            Assert.Equal(#3/4/2026#, d(1).Data_Dokumentu)
            Assert.Equal(#3/3/2026#, d(1).Data_Wystawienia)
            ' The file writes this NIP as 222-222-22-22 (the next import test replaces that exact
            ' text), so Nip_Pelny holds only its digits.
            Assert.Equal("2222222222", d(1).Platnik.Nip_Pelny)
        End Using
    End Sub

    <Fact>
    Public Sub Wczytanie_Przerwane()
        Using f = Nowy_Form1()
            Dim Komunikat = ""
            ' The second answer is for the message box that follows the rejected file: it reads
            ' the box's Label_Tresc text and then closes the box.
            Odpowiadaj(AddressOf f.Button_Wczytaj.PerformClick, Otworz(Plik("nie_jpk.xml")),
                       Sub(o)
                           Komunikat = o.Controls.Find("Label_Tresc", True)(0).Text
                           o.Close()
                       End Sub)
            Assert.Contains("To nie jest plik JPK_FA!", Komunikat)
            ' After a rejected file, the caption carries no count, saving stays disabled and the
            ' list is empty.
            Assert.Equal("Otwórz plik JPK FA XML", f.Button_Wczytaj.Text)
            Assert.False(f.Button_Zapisz.Enabled)
            Assert.Empty(Dokumenty(f).Dokumenty_HA)

            ' A cancelled dialog reads nothing.
            Odpowiadaj(AddressOf f.Button_Wczytaj.PerformClick, Sub(o) o.CancelButton.PerformClick())
            Assert.Empty(Dokumenty(f).Dokumenty_HA)
            Assert.False(f.Button_Zapisz.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Import_Dokumentow()
        ' Reading Firma.Value runs the seed inserts the first time only; the rows of the returned
        ' table are not needed. DisableTestParallelization keeps the tests from racing on the one
        ' demo database.
        Firma.Value.Clear()
        Using f = Nowy_Form1()
            Odpowiadaj(AddressOf f.Button_Wczytaj.PerformClick, Otworz(Plik("faktury.xml")))
            ' The single prompt asks for a product code for the line whose product cannot be found
            ' by its name. The answer TWR-B is then stored as that product's attribute, as the
            ' query on cdn.twratrybuty checks.
            Odpowiadaj(AddressOf f.Button_Zapisz.PerformClick, Wpisz("TWR-B"))

            Dim s = Status()
            ' The seed's tranag row carries 1/2026, so that invoice is skipped. TWR-A is found
            ' through its seeded attribute 'Badanie krwi'.
            Assert.Contains("Pomijam dokument 1/2026 - istnieje w Optimie!", s)
            Assert.Contains("odszukany kod towaru: TWR-A", s)
            Assert.Contains("Ustawiono nazwę: Konsultacja", s)
            ' Three invoices minus the skipped one leave two built documents, and each brings one
            ' demo notice.
            Assert.Equal(2, Regex.Matches(s, "Wersja demo NIE zapisuje dokumentów do Optimy!").Count)
            Assert.Equal({"Przychodnia Druga", "ul. Długa 5", "00-001", "Warszawa"},
                         Baza("select knt_nazwa1, knt_ulica, knt_kodpocztowy, knt_miasto from cdn.kontrahenci where knt_nippelny = '2222222222'").Rows.Cast(Of DataRow).Single().ItemArray)
            Assert.Single(Baza("select 1 from cdn.twratrybuty join cdn.towary on twa_twrid = twr_twrid where twr_kod = 'TWR-B' and twa_wartosctxt = 'Konsultacja'").Rows)
            ' Only the seeded row remains, so the demo build writes no documents; the customer row
            ' checked above is still created.
            Assert.Single(Baza("select 1 from cdn.tranag").Rows)
            Assert.Equal("Koniec generowania.", f.TSL_Status.Text)
            Assert.False(f.Button_Zapisz.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Import_Bez_Zakladania_Kontrahenta_I_Bez_Kodu_Towaru()
        Firma.Value.Clear()
        Using f = Nowy_Form1()
            ' With this option checked, no customer is created for an unknown NIP, as the query on
            ' 3333333333 checks.
            CType(f.Controls.Find("RadioButton_Nieokreslony", True)(0), RadioButton).Checked = True
            Odpowiadaj(AddressOf f.Button_Wczytaj.PerformClick, Otworz(Plik("faktury.xml", "222-222-22-22", "3333333333", "Konsultacja", "Nieznana usługa")))
            ' An empty answer to the code prompt gives no product. The document for Nieznana
            ' usługa stops there.
            Odpowiadaj(AddressOf f.Button_Zapisz.PerformClick, Wpisz(""))

            Assert.Empty(Baza("select 1 from cdn.kontrahenci where knt_nippelny = '3333333333'").Rows)
            Dim s = Status()
            Assert.Contains("Nie znalazłem kodu dla towaru: Nieznana usługa", s)
            ' That document stops; the next one is still built.
            Assert.Single(Regex.Matches(s, "Wersja demo NIE zapisuje dokumentów do Optimy!"))
        End Using
    End Sub

    <Fact>
    Public Sub Import_Bez_Oryginalnego_Numeru_I_Z_Blednym_Dokumentem()
        Firma.Value.Clear()
        Using f = Nowy_Form1()
            Try
                ' Turning off original numbers makes Optima number the documents itself. The
                ' Finally block sets the key back to Tak and removes the extra row, so that the
                ' other tests, which may run in any order, see the seed unchanged, including the
                ' single tranag row.
                JK_Rejestry.Rejestr_Zapisz("Czy importować dokumenty z ORYGINALNYM numerem", "Nie", False)
                Baza("insert into cdn.tranag (trn_numerobcy) values ('4/2026')")
                ' The first invoice's number becomes 4/2026, which matches the inserted row only
                ' through trn_numerobcy. Renaming Konsultacja to Towar B lets that product be
                ' found by name, so no prompt opens. The invoice dated 2026-03-05 gets USD, a
                ' currency with no row.
                Odpowiadaj(AddressOf f.Button_Wczytaj.PerformClick, Otworz(Plik("faktury.xml", "1/2026", "4/2026", "Konsultacja", "Towar B",
                                                                                "PLN</KodWaluty><P_1>2026-03-05", "USD</KodWaluty><P_1>2026-03-05")))
                ' No answers are given, so any modal window here fails the test.
                Odpowiadaj(AddressOf f.Button_Zapisz.PerformClick)
            Finally
                JK_Rejestry.Rejestr_Zapisz("Czy importować dokumenty z ORYGINALNYM numerem", "Tak", False)
                Baza("delete from cdn.tranag where trn_numerobcy = '4/2026'")
            End Try

            Dim s = Status()
            ' A document imported before under Optima's own number is found by the file's number.
            Assert.Contains("Pomijam dokument 4/2026 - istnieje w Optimie!", s)
            ' The document with an unknown currency follows a complete one and is still not taken as complete.
            Assert.Contains("Nie znaleziono obiektu: WNa_Symbol='USD'", s)
            ' Of the three invoices, one is skipped and one fails on its currency, so only one
            ' notice remains.
            Assert.Single(Regex.Matches(s, "Wersja demo NIE zapisuje dokumentów do Optimy!"))
        End Using
    End Sub

    <Fact>
    Public Sub Opcje_Zmieniaja_Przedrostek_Numeru()
        Using f = Nowy_Form1()
            Dim Poprzednia = ""
            Try
                ' The first item of the top strip opens the options window. The value typed into
                ' the prefix field is saved through its Zapisz button, and Poprzednia keeps the
                ' old text.
                Odpowiadaj(AddressOf f.SS_Gorny.Items(0).PerformClick,
                           Sub(o)
                               Dim Pole = o.Controls.Find("Przedrostek numeru dokumentu", True)(0)
                               Poprzednia = Pole.Text
                               Pole.Text = "abc"
                               CType(o, Form_Opcje).Button_Zapisz.PerformClick()
                           End Sub)
                Odpowiadaj(AddressOf f.Button_Wczytaj.PerformClick, Otworz(Plik("faktury.xml")))
            Finally
                ' BRAK is written back even when the test fails, so later tests number without a
                ' prefix.
                JK_Rejestry.Rejestr_Zapisz("Przedrostek numeru dokumentu", "BRAK", False)
            End Try

            Assert.Equal("BRAK", Poprzednia)
            Dim d = Dokumenty(f).Dokumenty_HA
            ' The prefix abc is applied in capitals, ahead of the number and a slash: 1/2026
            ' becomes ABC/1/2026.
            Assert.Equal({"ABC/1/2026", "ABC/2/2026", "ABC/3/2026"}, d.Select(Function(x) x.NumerPelny))
            Assert.All(d, Sub(x) Assert.Single(x.Pozycje))
        End Using
    End Sub

End Class
