' Stand-in for Optima's COM API (CDNHeal), not Optima itself: customers, document definitions,
' warehouses, payment forms and currencies, read from the company's PostgreSQL database.
Imports System.Runtime.InteropServices
Imports CDNBase

Namespace CDNHeal

    <Tabela("cdn.kontrahenci", "Knt_KntID")>
    Public Class Kontrahent
        Inherits Obiekt
        <Kolumna("Knt_PodmiotTyp")> Public Property PodmiotTyp As Integer = 1
        <Kolumna("Knt_Kod")> Public Property Akronim As String
        <Kolumna("Knt_Nazwa1")> Public Property Nazwa1 As String
        <Kolumna("Knt_Nazwa2")> Public Property Nazwa2 As String
        <Kolumna("Knt_Nazwa3")> Public Property Nazwa3 As String
        <Kolumna("Knt_NipKraj")> Public Property NipKraj As String = ""
        <Kolumna("Knt_Nip")> Public Property Nip As String = ""
        <Kolumna("Knt_Ulica")> Public Property Ulica As String
        <Kolumna("Knt_KodPocztowy")> Public Property KodPocztowy As String
        <Kolumna("Knt_Miasto")> Public Property Miasto As String
        <Kolumna("Knt_Kraj")> Public Property Kraj As String

        ''' <summary>The country prefix and the NIP without separators, as Optima searches it.</summary>
        <Kolumna("Knt_NipPelny")> Public ReadOnly Property NipPelny As String
            Get
                Return NipKraj & New String(Nip.Where(Function(z) Char.IsLetterOrDigit(z)).ToArray())
            End Get
        End Property
    End Class

    <ProgId("CDN.Kontrahenci")>
    Public Class Kontrahenci
        Inherits Kolekcja(Of Kontrahent)
    End Class

    <Tabela("cdn.defdokumenty", "DDf_DDfID")>
    Public Class DefinicjaDokumentu
        Inherits Obiekt
        <Kolumna("DDf_Symbol")> Public Property Symbol As String
        <Kolumna("DDf_Numeracja")> Public Property Numeracja As String
    End Class

    <ProgId("CDN.DefinicjeDokumentow")>
    Public Class DefinicjeDokumentow
        Inherits Kolekcja(Of DefinicjaDokumentu)
    End Class

    <Tabela("cdn.magazyny", "Mag_MagID")>
    Public Class Magazyn
        Inherits Obiekt
        <Kolumna("Mag_Symbol")> Public Property Symbol As String
    End Class

    <ProgId("CDN.Magazyny")>
    Public Class Magazyny
        Inherits Kolekcja(Of Magazyn)
    End Class

    <Tabela("cdn.formyplatnosci", "FPl_FPlID")>
    Public Class FormaPlatnosci
        Inherits Obiekt
        <Kolumna("FPl_Nazwa")> Public Property Nazwa As String
    End Class

    <ProgId("CDN.FormyPlatnosci")>
    Public Class FormyPlatnosci
        Inherits Kolekcja(Of FormaPlatnosci)
    End Class

    <Tabela("cdn.walnazwy", "WNa_WNaID")>
    Public Class Waluta
        Inherits Obiekt
        <Kolumna("WNa_Symbol")> Public Property Symbol As String
    End Class

    <ProgId("CDN.Waluty")>
    Public Class Waluty
        Inherits Kolekcja(Of Waluta)
    End Class

End Namespace
