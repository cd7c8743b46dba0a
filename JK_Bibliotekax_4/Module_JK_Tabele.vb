Imports Npgsql

''' <summary>Queries on the current database: the configuration database, or after logging in the company's.</summary>
Public Module Module_JK_Tabele

    Public _Wspolpraca_Z_Optima As Boolean
    Public _Sprawdzac_Wersje As Boolean
    ''' <summary>The connection that Tabela_Select uses.</summary>
    Friend _Polaczenie As String

    Public Function Tabela_Select(_Kolumny As String, _Tabela As String, _Warunek As String, _Sortowanie As String, _Bez_Powtorzen As Boolean, _Ile_Wierszy As Integer) As DataTable
        Dim Sql = "SELECT " & If(_Bez_Powtorzen, "DISTINCT ", "") & _Kolumny & " FROM " & _Tabela &
                  If(_Warunek.Trim <> "", " WHERE " & _Warunek, "") & If(_Sortowanie.Trim <> "", " ORDER BY " & _Sortowanie, "") &
                  If(_Ile_Wierszy > 0, " LIMIT " & _Ile_Wierszy, "")
        Return Wynik_SQL(_Polaczenie, Sql)
    End Function

    ''' <summary>The rows of a query; values go in as parameters @p0, @p1, ...</summary>
    Public Function Wynik_SQL(_Polaczenie As String, _Sql As String, ParamArray _Wartosci() As Object) As DataTable
        Using con As New NpgsqlConnection(_Polaczenie), cmd As New NpgsqlCommand(_Sql, con)
            For i = 0 To _Wartosci.Length - 1
                cmd.Parameters.AddWithValue("p" & i, _Wartosci(i))
            Next
            Dim Tabela As New DataTable
            con.Open()
            Tabela.Load(cmd.ExecuteReader())
            Return Tabela
        End Using
    End Function

End Module
