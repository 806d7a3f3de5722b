''' <summary>The base of the program's windows: a status line at the bottom and the options strip at the top.</summary>
Public Class Form_Pusta
    Inherits Form
    ''' <summary>
    ''' Spring lets the label take all free width of the status strip. The label is public so that
    ''' TSL_Status_Ustaw_IkoneTekst and Wylogowanie can set its text from outside.
    ''' </summary>
    Public ReadOnly TSL_Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft, .ImageAlign = ContentAlignment.MiddleLeft}
    Protected ReadOnly _Pasek_Statusu As New StatusStrip
    Protected ReadOnly _Form_Opcje As New ToolStrip With {.Dock = DockStyle.Top}

    Public Sub New()
        _Pasek_Statusu.Items.Add(TSL_Status)
        _Form_Opcje.Items.Add(New ToolStripButton("Opcje", Nothing, AddressOf Pokaz_Opcje))
        Controls.Add(_Form_Opcje)
        ' The StatusStrip docks at the bottom by its own default, so only the options strip needs
        ' an explicit Dock.
        Controls.Add(_Pasek_Statusu)
    End Sub

    Private Sub Pokaz_Opcje(sender As Object, e As EventArgs)
        ' Using disposes the dialog once ShowDialog returns, because a form shown modally is
        ' hidden, not disposed, when it closes.
        Using Okno As New Form_Opcje
            Okno.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>The status line's icon; Blad shows its text in red; Odswiez repaints it at once.</summary>
    Public Sub TSL_Status_Ustaw_Ikone(Ikona As Image, Optional Blad As Boolean = False, Optional Odswiez As Boolean = True)
        TSL_Status.Image = Ikona
        ' Passing Blad as False puts back the system text colour, so red from an earlier error
        ' does not stay on the line.
        TSL_Status.ForeColor = If(Blad, Color.Red, SystemColors.ControlText)
        ' Refresh repaints the strip at once, so the new text appears even while a long operation
        ' holds the UI thread.
        If Odswiez Then _Pasek_Statusu.Refresh()
    End Sub
End Class

Public Module Form_Pusta_Module
    ''' <summary>Icon and text on the status line of the form (nothing without a form).</summary>
    Public Sub TSL_Status_Ustaw_IkoneTekst(Forma As Form_Pusta, Ikona As Image, Tekst As String, Optional Blad As Boolean = False, Optional Odswiez As Boolean = True)
        ' Callers that have no window pass Nothing and nothing happens.
        If Forma Is Nothing Then Return
        Forma.TSL_Status.Text = Tekst
        Forma.TSL_Status_Ustaw_Ikone(Ikona, Blad, Odswiez)
    End Sub
End Module

''' <summary>Every registered setting by group, with its saved or default value; a choice list where it has one. Zapisz saves them all.</summary>
Public Class Form_Opcje
    Inherits Form

    Public Sub New()
        Text = "Opcje"
        ClientSize = New Size(700, 560)
        StartPosition = FormStartPosition.CenterScreen
        Dim Tabela As New TableLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .ColumnCount = 2}
        Tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        Tabela.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        ' GroupBy keeps the order in which each group first appears among the registered settings,
        ' so headers follow registration order.
        For Each Grupa In MyApp_Par_Dodatkowe.Lista.GroupBy(Function(p) p.Grupa)
            Dim Naglowek As New Label With {.Text = Grupa.Key, .AutoSize = True, .Font = New Font(Font, FontStyle.Bold), .Margin = New Padding(3, 12, 3, 3)}
            Tabela.Controls.Add(Naglowek)
            ' The header spans both columns, so each label and its field that follow stay paired
            ' in one row.
            Tabela.SetColumnSpan(Naglowek, 2)
            For Each Parametr In Grupa
                Dim Wartosc = Rejestr_Odczytaj(Parametr.Nazwa).ToString
                Dim Pole As Control
                If Parametr.Lista_Wartosci IsNot Nothing Then
                    Dim Lista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
                    Lista.Items.AddRange(Parametr.Lista_Wartosci)
                    ' A value that is not among the choices gives IndexOf -1, which leaves no
                    ' choice selected.
                    Lista.SelectedIndex = Array.IndexOf(Parametr.Lista_Wartosci, Wartosc)
                    Pole = Lista
                Else
                    Pole = New TextBox With {.Text = Wartosc}
                End If
                ' The setting's name is also the control's Name, and Zapisz_Ustawienia finds the
                ' field by it through Controls(name).
                Pole.Name = Parametr.Nazwa
                Pole.Dock = DockStyle.Fill
                Tabela.Controls.Add(New Label With {.Text = Parametr.Nazwa, .AutoSize = True})
                Tabela.Controls.Add(Pole)
            Next
        Next
        Dim Zapisz As New Button With {.Text = "Zapisz", .Dock = DockStyle.Bottom}
        AddHandler Zapisz.Click, Sub() Zapisz_Ustawienia(Tabela)
        Controls.Add(Tabela)
        Controls.Add(Zapisz)
    End Sub

    Private Sub Zapisz_Ustawienia(Tabela As TableLayoutPanel)
        For Each Parametr In MyApp_Par_Dodatkowe.Lista
            Dim Pole = Tabela.Controls(Parametr.Nazwa)
            ' A list with nothing selected is skipped, so its saved value stays as it was. A text
            ' box is always written, even when it is empty.
            If TypeOf Pole Is TextBox OrElse CType(Pole, ComboBox).SelectedIndex >= 0 Then Rejestr_Zapisz(Parametr.Nazwa, Pole.Text)
        Next
        ' Setting DialogResult closes the modal window.
        DialogResult = DialogResult.OK
    End Sub
End Class
