' Stand-in for Optima's COM API (CDNBase), not Optima itself: a plain class library that lets the
' program's code run here. Each company's data lives in a PostgreSQL database with the tables in
' schema cdn; the configuration database (connection "Optima" in App.config) lists the companies.
Imports System.Configuration
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Npgsql

Namespace CDNBase

    Public Class Application
        ''' <summary>Logs in to a company of the configuration database (no password here).</summary>
        Public Function Login(Firma As String) As Login
            Dim Konfiguracja = ConfigurationManager.ConnectionStrings("Optima").ConnectionString
            Using con As New NpgsqlConnection(Konfiguracja), cmd As New NpgsqlCommand("select baz_nazwabazy from cdn.bazy where baz_nazwa = @firma", con)
                cmd.Parameters.AddWithValue("firma", Firma)
                con.Open()
                Dim Baza = cmd.ExecuteScalar()
                If Baza Is Nothing Then Throw New ArgumentException("Brak firmy: " & Firma)
                Return New Login With {.Polaczenie = New NpgsqlConnectionStringBuilder(Konfiguracja) With {.Database = Baza}.ConnectionString}
            End Using
        End Function
    End Class

    Public Class Login
        Friend Polaczenie As String
        Public Function CreateSession() As AdoSession
            Return New AdoSession With {.Polaczenie = Polaczenie}
        End Function
    End Class

    ''' <summary>A unit of work: objects made with AddNew are written by Save, in one transaction.</summary>
    Public Class AdoSession
        Friend Polaczenie As String
        Private ReadOnly Nowe As New List(Of Obiekt)

        Public Function CreateObject(ProgId As String) As Object
            For Each Typ In GetType(AdoSession).Assembly.GetTypes()
                Dim Atrybut As ProgIdAttribute = Typ.GetCustomAttribute(Of ProgIdAttribute)()
                If Atrybut IsNot Nothing AndAlso Atrybut.Value = ProgId Then
                    Dim Obiekt As Obiekt_Sesji = Activator.CreateInstance(Typ)
                    Obiekt.Sesja = Me
                    Return Obiekt
                End If
            Next
            Throw New COMException("Nieznany obiekt: " & ProgId)
        End Function

        Friend Sub Dodaj(Obiekt As Obiekt)
            Nowe.Add(Obiekt)
        End Sub

        Public Sub Save()
            Using con As New NpgsqlConnection(Polaczenie)
                con.Open()
                Using tr = con.BeginTransaction()
                    For Each Obiekt In Nowe
                        Obiekt.Zapisz(con)
                    Next
                    tr.Commit()
                End Using
            End Using
            Nowe.Clear()
        End Sub

        ''' <summary>The rows of a query; values go in as parameters @p0, @p1, ...</summary>
        Friend Function Wybierz(Sql As String, ParamArray Wartosci() As Object) As DataTable
            Using con As New NpgsqlConnection(Polaczenie), cmd As New NpgsqlCommand(Sql, con)
                For i = 0 To Wartosci.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, Wartosci(i))
                Next
                Dim Tabela As New DataTable
                con.Open()
                Tabela.Load(cmd.ExecuteReader())
                Return Tabela
            End Using
        End Function
    End Class

    Public MustInherit Class Obiekt_Sesji
        Friend Sesja As AdoSession
    End Class

    ''' <summary>Maps a property to a column of the object's table.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class Kolumna
        Inherits Attribute
        Public ReadOnly Nazwa As String
        Public Sub New(Nazwa As String)
            Me.Nazwa = Nazwa
        End Sub
    End Class

    ''' <summary>The object's table and its key column.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class Tabela
        Inherits Attribute
        Public ReadOnly Nazwa, Klucz As String
        Public Sub New(Nazwa As String, Klucz As String)
            Me.Nazwa = Nazwa
            Me.Klucz = Klucz
        End Sub
    End Class

    ''' <summary>An object stored as one row; ID is its key.</summary>
    Public MustInherit Class Obiekt
        Inherits Obiekt_Sesji
        Public Property ID As Integer

        Private Function Kolumny() As IEnumerable(Of PropertyInfo)
            Return Me.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Where(Function(p) p.GetCustomAttribute(Of Kolumna)() IsNot Nothing)
        End Function

        Friend Sub Wczytaj(Wiersz As DataRow)
            Dim Tab = Me.GetType().GetCustomAttribute(Of Tabela)()
            ID = Wiersz(Tab.Klucz)
            For Each p In Kolumny()
                Dim Wartosc = Wiersz(p.GetCustomAttribute(Of Kolumna)().Nazwa)
                If p.CanWrite AndAlso Not IsDBNull(Wartosc) Then p.SetValue(Me, Convert.ChangeType(Wartosc, p.PropertyType))
            Next
        End Sub

        Friend Overridable Sub Zapisz(con As NpgsqlConnection)
            Dim Tab = Me.GetType().GetCustomAttribute(Of Tabela)()
            Dim Pola = Kolumny().ToList()
            Using cmd As New NpgsqlCommand("insert into " & Tab.Nazwa & " (" & String.Join(", ", Pola.Select(Function(p) p.GetCustomAttribute(Of Kolumna)().Nazwa)) &
                                           ") values (" & String.Join(", ", Pola.Select(Function(p) "@" & p.Name)) & ") returning " & Tab.Klucz, con)
                For Each p In Pola
                    cmd.Parameters.AddWithValue(p.Name, If(p.GetValue(Me), DBNull.Value))
                Next
                ID = cmd.ExecuteScalar()
            End Using
        End Sub
    End Class

    ''' <summary>The objects of one table: Item runs the filter as the WHERE of a select.</summary>
    Public Class Kolekcja(Of T As {Obiekt, New})
        Inherits Obiekt_Sesji

        Public Function Item(Filtr As String) As T
            Return Znajdz(Filtr)
        End Function

        ''' <summary>The first object that the filter finds; values go in as parameters @p0, @p1, ...</summary>
        Friend Function Znajdz(Filtr As String, ParamArray Wartosci() As Object) As T
            Dim Tab = GetType(T).GetCustomAttribute(Of Tabela)()
            Dim Wiersze = Sesja.Wybierz("select * from " & Tab.Nazwa & " where " & Filtr & " limit 1", Wartosci)
            If Wiersze.Rows.Count = 0 Then Throw New COMException("Nie znaleziono obiektu: " & Filtr)
            Dim Obiekt As New T With {.Sesja = Sesja}
            Obiekt.Wczytaj(Wiersze.Rows(0))
            Return Obiekt
        End Function

        Public Overridable Function AddNew() As T
            Dim Obiekt As New T With {.Sesja = Sesja}
            Sesja.Dodaj(Obiekt)
            Return Obiekt
        End Function
    End Class

End Namespace
