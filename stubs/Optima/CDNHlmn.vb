' Stand-in for Optima's COM API (CDNHlmn), not Optima itself: sales documents and their
' elements, written to the company's PostgreSQL database (cdn.tranag, cdn.traelem).
Imports System.Runtime.InteropServices
Imports CDNBase
Imports Npgsql

Namespace CDNHlmn

    <Tabela("cdn.tranag", "Trn_TrnID")>
    Public Class DokumentHaMag
        Inherits Obiekt
        <Kolumna("Trn_Rodzaj")> Public Property Rodzaj As Integer
        <Kolumna("Trn_TypDokumentu")> Public Property TypDokumentu As Integer
        <Kolumna("Trn_NumerNr")> Friend Property NumerNr As Integer
        <Kolumna("Trn_NumerPelny")> Public Property NumerPelny As String
        <Kolumna("Trn_NumerObcy")> Public Property NumerObcy As String
        <Kolumna("Trn_Bufor")> Public Property Bufor As Integer
        <Kolumna("Trn_DataOpe")> Public Property DataSprzedazy As Date
        <Kolumna("Trn_DataDok")> Public Property DataDok As Date
        <Kolumna("Trn_DataWys")> Public Property DataWys As Date
        <Kolumna("Trn_TypNB")> Public Property TypNB As Integer
        <Kolumna("Trn_PodmiotTyp")> Public Property PodmiotTyp As Integer
        <Kolumna("Trn_PodID")> Public Property PodID As Integer
        <Kolumna("Trn_PodNipE")> Public Property PodNipE As String = ""
        <Kolumna("Trn_Uwagi")> Public Property Uwagi As String = ""
        Public ReadOnly Property Numerator As New OP_KASBOLib.NumeratorClass
        Public ReadOnly Property OdbAdres As New Adres
        Public ReadOnly Property Elementy As New ElementyHaMag With {.Dokument = Me}
        Public Property MagazynZrodlowy As CDNHeal.Magazyn
        Public Property FormaPlatnosci As CDNHeal.FormaPlatnosci
        Public Property Waluta As CDNHeal.Waluta

        <Kolumna("Trn_DDfId")> Friend ReadOnly Property DDfID As Integer
            Get
                Return Numerator.DefinicjaDokumentu.ID
            End Get
        End Property
        <Kolumna("Trn_MagZrdID")> Friend ReadOnly Property MagZrdID As Integer?
            Get
                Return MagazynZrodlowy?.ID
            End Get
        End Property
        <Kolumna("Trn_FPlID")> Friend ReadOnly Property FPlID As Integer?
            Get
                Return FormaPlatnosci?.ID
            End Get
        End Property
        <Kolumna("Trn_Waluta")> Friend ReadOnly Property WalutaSymbol As String
            Get
                Return If(Waluta Is Nothing, "PLN", Waluta.Symbol)
            End Get
        End Property

        ''' <summary>Setting the customer fills the document's customer, its NIP and address.</summary>
        Private _Podmiot As CDNHeal.Kontrahent
        Public Property Podmiot As CDNHeal.Kontrahent
            Get
                Return _Podmiot
            End Get
            Set(value As CDNHeal.Kontrahent)
                _Podmiot = value
                PodmiotTyp = value.PodmiotTyp
                PodID = value.ID
                PodNipE = value.NipPelny
                OdbAdres.Ulica = value.Ulica
                OdbAdres.KodPocztowy = value.KodPocztowy
                OdbAdres.Miasto = value.Miasto
                OdbAdres.Kraj = value.Kraj
            End Set
        End Property

        ''' <summary>Numbers the document from its definition's pattern, then writes it and its elements.</summary>
        Friend Overrides Sub Zapisz(con As NpgsqlConnection)
            NumerNr = Numerator.NumerNr
            If NumerNr = 0 Then
                Using cmd As New NpgsqlCommand("select coalesce(max(trn_numernr), 0) + 1 from cdn.tranag where trn_ddfid = @p0 and extract(year from trn_datadok) = @p1", con)
                    cmd.Parameters.AddWithValue("p0", DDfID)
                    cmd.Parameters.AddWithValue("p1", DataDok.Year)
                    NumerNr = cmd.ExecuteScalar()
                End Using
            End If
            NumerPelny = String.Join("/", From Segment In Numerator.DefinicjaDokumentu.Numeracja.Split("/"c) Where Segment <> "@brak"
                                          Select If(Segment = "@numer" OrElse Segment = "@numerS", NumerNr.ToString(), If(Segment = "@rok", DataDok.Year.ToString(), Segment)))
            MyBase.Zapisz(con)
            For Each Element In Elementy.Lista
                Element.TrNID = ID
                Element.Zapisz(con)
            Next
        End Sub
    End Class

    Public Class Adres
        Public Property Ulica As String
        Public Property KodPocztowy As String
        Public Property Miasto As String
        Public Property Kraj As String
    End Class

    <ProgId("CDN.DokumentyHaMag")>
    Public Class DokumentyHaMag
        Inherits Kolekcja(Of DokumentHaMag)
    End Class

    ''' <summary>The elements of one document: they are written when the document is.</summary>
    Public Class ElementyHaMag
        Friend Dokument As DokumentHaMag
        Friend ReadOnly Lista As New List(Of ElementHaMagClass)

        Public Function AddNew() As ElementHaMagClass
            AddNew = New ElementHaMagClass With {.Sesja = Dokument.Sesja}
            Lista.Add(AddNew)
        End Function
    End Class

    <Tabela("cdn.traelem", "TrE_TrEID")>
    Public Class ElementHaMagClass
        Inherits Obiekt
        <Kolumna("TrE_TrNId")> Friend Property TrNID As Integer
        <Kolumna("TrE_TwrId")> Friend Property TwrID As Integer
        <Kolumna("TrE_TwrNazwa")> Public Property TowarNazwa As String
        <Kolumna("TrE_Ilosc")> Public Property Ilosc As Decimal
        <Kolumna("TrE_Cena")> Public Property CenaT As Decimal

        ''' <summary>Setting the code finds the product (an error when there is none) and takes its name.</summary>
        Private _TowarKod As String
        <Kolumna("TrE_TwrKod")> Public Property TowarKod As String
            Get
                Return _TowarKod
            End Get
            Set(value As String)
                Dim Towar = New CDNTwrb1.Towary With {.Sesja = Sesja}.Znajdz("Twr_Kod = @p0", value)
                TwrID = Towar.ID
                TowarNazwa = Towar.Nazwa
                _TowarKod = Towar.Kod
            End Set
        End Property

        Public Sub UstawNazweTowaru(Nazwa As String)
            TowarNazwa = Nazwa
        End Sub
    End Class

End Namespace
