''' <summary>
''' The status window: the report of a read or an import, one line each. A line may start with a
''' mark of its kind: #Z done, #S detail, #N document saved, #P warning (counted), #C error (counted).
''' </summary>
Public Module Module_Form_Status
    Public Form_Status_Bledow As Integer
    Public Form_Status_Ostrzezen As Integer
    Public Form_Status_Okno As Form_Status

    ''' <summary>Adds a line. Pokaz_Okno brings the window to the front; Do_LOGu also writes the line to the log (Plik_LOG); Czas puts the time before it.</summary>
    Public Sub Form_Status_Dodaj_Opis(Opis As String, Optional Pokaz_Okno As Boolean = True, Optional Plik_LOG As String = "", Optional Do_LOGu As Boolean = False, Optional Czas As Boolean = False)
        Dim Rodzaj = If(Opis.StartsWith("#") AndAlso Opis.Length > 1, Opis.Substring(1, 1), "")
        If Rodzaj = "C" Then Form_Status_Bledow += 1
        If Rodzaj = "P" Then Form_Status_Ostrzezen += 1
        Dim Tekst = If(Czas, Now.ToString("HH:mm:ss "), "") & Form_Status_Bez_Znacznika(Opis)
        Okno(Pokaz_Okno).Dodaj(Tekst, Rodzaj)
        If Do_LOGu Then LOG_Zapisz_do_LOGu(Tekst, Plik_LOG, "Ścieżka do plików LOG")
    End Sub

    ''' <summary>A developer's trace: written to the log, and to the window only when Pokaz_Okno; never counted.</summary>
    Public Sub Form_Status_Dodaj_Opis_Debug(Opis As String, Optional Pokaz_Okno As Boolean = False, Optional Plik_LOG As String = "", Optional Do_LOGu As Boolean = True)
        If Pokaz_Okno Then Okno(True).Dodaj(Form_Status_Bez_Znacznika(Opis), "S")
        If Do_LOGu Then LOG_Zapisz_do_LOGu("(debug) " & Form_Status_Bez_Znacznika(Opis), Plik_LOG, "Ścieżka do plików LOG")
    End Sub

    ''' <summary>Starts a new report: clears the lines and the counters and shows the window.</summary>
    Public Sub Form_Status_Kasuj_Poprzedne_Statusy()
        Form_Status_Bledow = 0
        Form_Status_Ostrzezen = 0
        Okno(True).Lista.Items.Clear()
    End Sub

    Public Function Form_Status_Bez_Znacznika(Opis As String) As String
        Return If(Opis.Length > 1 AndAlso Opis.StartsWith("#") AndAlso "ZSNPC".Contains(Opis(1)), Opis.Substring(2), Opis)
    End Function

    Private Function Okno(Pokaz As Boolean) As Form_Status
        If Form_Status_Okno Is Nothing OrElse Form_Status_Okno.IsDisposed Then Form_Status_Okno = New Form_Status
        If Not Form_Status_Okno.Visible Then Form_Status_Okno.Show()
        If Pokaz Then Form_Status_Okno.BringToFront()
        Return Form_Status_Okno
    End Function
End Module

Public Class Form_Status
    Inherits Form
    Public ReadOnly Lista As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .HeaderStyle = ColumnHeaderStyle.None, .FullRowSelect = True}

    Public Sub New()
        Text = "Status"
        ClientSize = New Size(600, 400)
        Lista.Columns.Add("", 580)
        Controls.Add(Lista)
    End Sub

    Friend Sub Dodaj(Tekst As String, Rodzaj As String)
        Dim Kolor = Color.Black
        Select Case Rodzaj
            Case "Z" : Kolor = Color.Green
            Case "S" : Kolor = Color.Gray
            Case "N" : Kolor = Color.Blue
            Case "P" : Kolor = Color.DarkOrange
            Case "C" : Kolor = Color.Red
        End Select
        Lista.Items.Add(New ListViewItem(Tekst) With {.ForeColor = Kolor}).EnsureVisible()
        Lista.Refresh()
    End Sub
End Class
