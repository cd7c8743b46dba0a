''' <summary>The base form: a top strip whose button opens the options window, and a bottom strip with the status.</summary>
Public Class Form_Pusta
    Inherits Form
    ''' <summary>
    ''' Both strips start hidden, so a derived form shows neither until it sets Visible. The lower
    ''' strip keeps a StatusStrip's own bottom dock.
    ''' </summary>
    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Visible = False}
    Public TSL_Status As New ToolStripStatusLabel
    ''' <summary>
    ''' Each form has one options window, reused on every click. Pokaz rebuilds its fields each time
    ''' it opens.
    ''' </summary>
    Public _Form_Opcje As New Form_Opcje

    Public Sub New()
        ' The handler passes Me, so the options dialog opens modal to this form.
        SS_Gorny.Items.Add(New ToolStripButton("Opcje", Nothing, Sub() _Form_Opcje.Pokaz(Me)))
        SS_Dolny.Items.Add(TSL_Status)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub
End Class

''' <summary>The options window: the registered settings by group, each with its current value.</summary>
Public Class Form_Opcje
    Inherits Form
    Private ReadOnly Pola As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True}
    Public ReadOnly Button_Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Opcje"
        StartPosition = FormStartPosition.Manual
        Size = New Size(580, 520)
        Controls.Add(Pola)
        Controls.Add(Button_Zapisz)
        AddHandler Button_Zapisz.Click, AddressOf Zapisz
    End Sub

    Public Sub Pokaz(_Wlasciciel As Form)
        Pola.Controls.Clear()
        ' This is the top of the next row. A group heading takes 24 pixels and each setting 26, so
        ' a group of two settings puts its heading at 8, its rows at 32 and 58, and the next group
        ' at 84.
        Dim y = 8
        ' GroupBy keeps the groups in the order each first appears among the registered settings.
        For Each Grupa In MyApp_Par_Dodatkowe.Parametry.GroupBy(Function(p) p.Grupa)
            Pola.Controls.Add(New Label With {.Text = Grupa.Key, .Location = New Point(8, y), .AutoSize = True, .Font = New Font(Font, FontStyle.Bold)})
            y += 24
            For Each Par In Grupa
                Pola.Controls.Add(New Label With {.Text = Par.Nazwa, .Location = New Point(16, y + 3), .Size = New Size(350, 20)})
                ' Reads the program's own key, not the shared one, falling back to the setting's
                ' registered default.
                Dim Wartosc = Rejestr_Odczytaj(Par.Nazwa, False).ToString
                Dim Pole As Control
                If Par.Typ = JK_Struktury.MyApp_Par_Dodatkowe_Class.Par_Dodatkowy.MyApp_Par_Dodatkowe_Enum_Typ_Elementow.ListaRozwijana Then
                    Dim Lista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                    Lista.Items.AddRange(Par.Lista)
                    ' If the value is not one of the list's items, nothing is selected and the
                    ' box's text is empty.
                    Lista.SelectedItem = Wartosc
                    Pole = Lista
                Else
                    Pole = New TextBox With {.Text = Wartosc}
                End If
                ' Zapisz finds each editor by this name, so it must stay the setting's name.
                ' AddNew keeps the names unique.
                Pole.Name = Par.Nazwa
                Pole.SetBounds(370, y, 170, 21)
                Pola.Controls.Add(Pole)
                y += 26
            Next
        Next
        ShowDialog(_Wlasciciel)
    End Sub

    Private Sub Zapisz(sender As Object, e As EventArgs)
        For Each Par In MyApp_Par_Dodatkowe.Parametry
            ' Writes each setting's editor text, from a text box or a drop-down alike, to the
            ' program's own key.
            Rejestr_Zapisz(Par.Nazwa, Pola.Controls(Par.Nazwa).Text, False)
        Next
        ' Setting DialogResult closes the dialog that Pokaz opened with ShowDialog.
        DialogResult = DialogResult.OK
    End Sub
End Class

''' <summary>A prompt for one value: OK or Cancel.</summary>
Public Class JK_Form_Wprowadz
    Inherits Form_Pusta
    Public Label As New Label With {.AutoSize = True, .Location = New Point(12, 32)}
    Public TextBox As New TextBox With {.Location = New Point(12, 80), .Width = 266, .Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom}
    Private ReadOnly Button_OK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(122, 110), .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
    Private ReadOnly Button_Anuluj As New Button With {.Text = "Anuluj", .DialogResult = DialogResult.Cancel, .Location = New Point(203, 110), .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}

    Public Sub New()
        Text = "Podaj wartość"
        ClientSize = New Size(290, 145)
        StartPosition = FormStartPosition.CenterScreen
        Controls.AddRange({Label, TextBox, Button_OK, Button_Anuluj})
        ' Enter presses OK and Escape presses Anuluj. Both buttons set DialogResult, so either one
        ' closes the prompt when it is shown modally.
        AcceptButton = Button_OK
        CancelButton = Button_Anuluj
    End Sub
End Class

''' <summary>The progress window shown while a file is read.</summary>
Public Class JK_Progress
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.Manual
        ShowInTaskbar = False
        Text = "Proszę czekać..."
        ClientSize = New Size(300, 40)
        ' A marquee bar moves without a value, so the window shows only that work is under way.
        Controls.Add(New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Dock = DockStyle.Fill})
    End Sub
End Class

''' <summary>The status window of a run: its lines and its tree.</summary>
Public Class Form_Status
    Inherits Form
    Public ReadOnly Opis As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
    Public ReadOnly Drzewo As New JK_TreeView With {.Dock = DockStyle.Right, .Width = 300}

    Public Sub New()
        Text = "Status"
        Size = New Size(900, 450)
        Controls.Add(Opis)
        ' The fill box is added before the right-docked tree, so the tree is docked first and the
        ' box takes what remains.
        Controls.Add(Drzewo)
    End Sub
End Class
