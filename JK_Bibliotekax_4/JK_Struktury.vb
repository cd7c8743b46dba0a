''' <summary>The structures that the programs fill and read: settings, invoices, payers and addresses.</summary>
Public Module JK_Struktury

    Public Enum Dokument_Typ_NB_Enum
        Netto = 1
        Brutto = 2
    End Enum

    Public Enum StawkaVAT_Flaga_Enum
        zwolniona
        nieopodatkowana
        vat
    End Enum

    ''' <summary>The program's settings: each has a name, a default, a group and an editor.</summary>
    Public Class MyApp_Par_Dodatkowe_Class
        Public ReadOnly Parametry As New List(Of Par_Dodatkowy)

        Public Class Par_Dodatkowy
            Public Enum MyApp_Par_Dodatkowe_Enum_Typ_Elementow
                PoleTekstowe
                ListaRozwijana
            End Enum
            Public Nazwa, Wartosc_Domyslna, Grupa As String
            Public Typ As MyApp_Par_Dodatkowe_Enum_Typ_Elementow
            Public Lista As String()
        End Class

        ''' <summary>Registers a setting; a name registered again replaces the earlier one.</summary>
        Public Sub AddNew(_Nazwa As String, _Wartosc_Domyslna As String, _Grupa As String,
                          Optional _Typ As Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow = Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.PoleTekstowe,
                          Optional _Lista As String() = Nothing)
            Parametry.RemoveAll(Function(p) p.Nazwa = _Nazwa)
            Parametry.Add(New Par_Dodatkowy With {.Nazwa = _Nazwa, .Wartosc_Domyslna = _Wartosc_Domyslna, .Grupa = _Grupa, .Typ = _Typ, .Lista = _Lista})
        End Sub
    End Class

    Public Class Adresy_Class
        Public Class Adres
            Public Ulica As String = ""
            Public KodPocztowy As String = ""
            Public Miasto As String = ""
            Public Kraj As String = ""
            Public AdresDodatkowy As String = ""
        End Class
    End Class

    ''' <summary>The payer of an invoice.</summary>
    Public Class Platnik_Class
        ''' <summary>The length of one of Optima's name fields.</summary>
        Public Const Dlugosc_Nazwy As Integer = 50
        Public Nip_Kraj As String = ""
        Public Nip As String = ""
        Public Kod As String = ""
        Public Nazwa1 As String = ""
        Public Nazwa2 As String = ""
        Public Nazwa3 As String = ""
        Public Adres As New Adresy_Class.Adres

        ''' <summary>The country prefix and the NIP without separators; empty when there is no NIP.</summary>
        Public ReadOnly Property Nip_Pelny As String
            Get
                Dim Cyfry As New String(Nip.Where(Function(z) Char.IsLetterOrDigit(z)).ToArray())
                Return If(Cyfry = "", "", Nip_Kraj.Trim.ToUpper & Cyfry)
            End Get
        End Property

        ''' <summary>Splits a long name at word boundaries into the three name fields.</summary>
        Public Sub Nazwa_rozbij_na_123(_Nazwa As String)
            Dim Czesci() As String = {"", "", ""}
            Dim i As Integer = 0
            For Each Slowo In _Nazwa.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If i < 2 AndAlso Czesci(i) <> "" AndAlso (Czesci(i) & " " & Slowo).Length > Dlugosc_Nazwy Then i += 1
                Czesci(i) = (Czesci(i) & " " & Slowo).Trim
            Next
            Nazwa1 = Left(Czesci(0), Dlugosc_Nazwy)
            Nazwa2 = Left(Czesci(1), Dlugosc_Nazwy)
            Nazwa3 = Left(Czesci(2), Dlugosc_Nazwy)
        End Sub
    End Class

    ''' <summary>A sales document and its positions.</summary>
    Public Class Dokument_HA_Class
        Public Class Pozycja_HA
            Public Nazwa As String = ""
            Public JM As String = ""
            Public Ilosc As Decimal
            Public CenaT As Decimal
            Public StawkaVAT As Decimal
            Public StawkaVAT_FLAGA As StawkaVAT_Flaga_Enum
        End Class

        Public Waluta As String = ""
        Public Data_Dokumentu, Data_Operacji, Data_Wystawienia As Date
        Public FormaPlat, NumerObcyDokumentu, NumerPelny, Korekta_Do_NumerPelny As String
        Public Pochodzenie_Dokumentu, Opis, Rodzaj_Dokumentu As String
        Public Typ_NB As Dokument_Typ_NB_Enum
        Public Korekta As Integer
        Public Platnik As New Platnik_Class
        Public ReadOnly Pozycje As New List(Of Pozycja_HA)

        Public Sub DodajPozycje(_Pozycja As Pozycja_HA)
            Pozycje.Add(_Pozycja)
        End Sub
    End Class

    ''' <summary>The documents read from a file, by index.</summary>
    Public Class Dokumenty_HA_Class
        Public ReadOnly Dokumenty_HA As New Lista_Dokumentow

        ''' <summary>A list whose index gives Nothing where there is no document.</summary>
        Public Class Lista_Dokumentow
            Inherits List(Of Dokument_HA_Class)
            Default Public Shadows Property Item(_Indeks As Integer) As Dokument_HA_Class
                Get
                    Return If(_Indeks >= 0 AndAlso _Indeks < Count, MyBase.Item(_Indeks), Nothing)
                End Get
                Set(value As Dokument_HA_Class)
                    MyBase.Item(_Indeks) = value
                End Set
            End Property
        End Class

        Public Sub AddNew(_Dokument As Dokument_HA_Class)
            Dokumenty_HA.Add(_Dokument)
        End Sub

        ''' <summary>The index of the document with this full number, or -1.</summary>
        Public Function Oddaj_ID_Dokumentu_By_NumerPelny(_NumerPelny As String) As Integer
            Return Dokumenty_HA.FindIndex(Function(d) d.NumerPelny = _NumerPelny)
        End Function

        Public ReadOnly Property Lenght As Integer
            Get
                Return Dokumenty_HA.Count
            End Get
        End Property
    End Class

End Module
