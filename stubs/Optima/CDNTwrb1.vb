' Stand-in for Optima's COM API (CDNTwrb1), not Optima itself: products and their attributes,
' read from and written to the company's PostgreSQL database.
Imports System.Runtime.InteropServices
Imports CDNBase

Namespace CDNTwrb1

    <Tabela("cdn.towary", "Twr_TwrId")>
    Public Class Towar
        Inherits Obiekt
        <Kolumna("Twr_Kod")> Public Property Kod As String
        <Kolumna("Twr_Nazwa")> Public Property Nazwa As String

        Public ReadOnly Property Atrybuty As TwrAtrybuty
            Get
                Return New TwrAtrybuty With {.Sesja = Sesja, .Towar = Me}
            End Get
        End Property
    End Class

    <ProgId("CDN.Towary")>
    Public Class Towary
        Inherits Kolekcja(Of Towar)
    End Class

    <Tabela("cdn.twratrybuty", "TwA_TwAId")>
    Public Class TwrAtrybut
        Inherits Obiekt
        <Kolumna("TwA_TwrId")> Friend Property TwrID As Integer
        <Kolumna("TwA_DeAId")> Public Property DeAID As Integer
        <Kolumna("TwA_WartoscTxt")> Public Property Wartosc As String
    End Class

    ''' <summary>The attributes of one product: a new one belongs to that product.</summary>
    Public Class TwrAtrybuty
        Inherits Kolekcja(Of TwrAtrybut)
        Friend Towar As Towar

        Public Overrides Function AddNew() As TwrAtrybut
            AddNew = MyBase.AddNew()
            AddNew.TwrID = Towar.ID
        End Function
    End Class

    <Tabela("cdn.defatrybuty", "DeA_DeAId")>
    Public Class DefAtrybut
        Inherits Obiekt
        <Kolumna("DeA_Kod")> Public Property Kod As String
    End Class

    <ProgId("CDN.DefAtrybuty")>
    Public Class DefAtrybuty
        Inherits Kolekcja(Of DefAtrybut)
    End Class

End Namespace
