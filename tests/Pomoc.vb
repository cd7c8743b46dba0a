Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports Npgsql

''' <summary>The tests' shared steps: the demo company's database, Form1 and its modal windows.</summary>
Module Pomoc

    ''' <summary>The rows of a query on the demo company's database.</summary>
    Function Baza(Sql As String) As DataTable
        Dim Polaczenie As New NpgsqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("Optima").ConnectionString) With {.Database = "cdn_demo"}
        Return JK_Bibliotekax_4.Module_JK_Tabele.Wynik_SQL(Polaczenie.ConnectionString, Sql)
    End Function

    ''' <summary>The data file, or a copy of it with the given texts replaced.</summary>
    Function Plik(Nazwa As String, ParamArray Zamiany() As String) As String
        Dim Tekst = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dane", Nazwa))
        For i = 0 To Zamiany.Length - 1 Step 2
            Tekst = Tekst.Replace(Zamiany(i), Zamiany(i + 1))
        Next
        Dim Kopia = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        File.WriteAllText(Kopia, Tekst)
        Return Kopia
    End Function

    ''' <summary>Runs the action and answers each modal window that it opens with the next answer;
    ''' a window with no answer left fails the test.</summary>
    Sub Odpowiadaj(Akcja As Action, ParamArray Odpowiedzi() As Action(Of Form))
        Dim Kolejka As New Queue(Of Action(Of Form))(Odpowiedzi)
        Dim Odpowiedziane As New HashSet(Of Form)
        Dim Blad As Exception = Nothing
        Using Zegar As New Timer With {.Interval = 150}
            AddHandler Zegar.Tick, Sub()
                                       Dim Okno = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                       If Okno Is Nothing OrElse Not Odpowiedziane.Add(Okno) Then Return
                                       Try
                                           If Kolejka.Count = 0 Then Throw New InvalidOperationException("Nieoczekiwane okno: " & Okno.Text)
                                           Kolejka.Dequeue()(Okno)
                                       Catch ex As Exception
                                           Blad = ex
                                           Okno.Close()
                                       End Try
                                   End Sub
            Zegar.Start()
            Akcja()
        End Using
        If Blad IsNot Nothing Then Throw Blad
        Assert.Empty(Kolejka)
    End Sub

    ''' <summary>Picks the file in Mono's open dialog.</summary>
    Function Otworz(Sciezka As String) As Action(Of Form)
        Return Sub(Okno)
                   Okno.Controls.OfType(Of ComboBox).First(Function(c) c.Text = "*.xml").Text = Sciezka
                   Okno.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
               End Sub
    End Function

    ''' <summary>Types the text into the prompt and confirms it.</summary>
    Function Wpisz(Tekst As String) As Action(Of Form)
        Return Sub(Okno)
                   CType(Okno, JK_Bibliotekax_4.JK_Form_Wprowadz).TextBox.Text = Tekst
                   Okno.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>A shown Form1; its Load has run.</summary>
    Function Nowy_Form1() As Form1
        Nowy_Form1 = New Form1
        Nowy_Form1.Show()
        Application.DoEvents()
    End Function

    ''' <summary>The invoices that Form1 has read.</summary>
    Function Dokumenty(Forma As Form1) As JK_Bibliotekax_4.JK_Struktury.Dokumenty_HA_Class
        Return GetType(Form1).GetField("_Dokumenty_HA", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Forma)
    End Function

    ''' <summary>The status window's lines.</summary>
    Function Status() As String
        Return Application.OpenForms.OfType(Of JK_Bibliotekax_4.Form_Status).Single().Opis.Text
    End Function

End Module
